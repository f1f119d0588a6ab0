' Table of extension rows, where AddNewCustomRow returns a new one.
Namespace Hierarchic
    Public Interface IObjectCustomTable
        Inherits IArborescenceTable

        Function AddNewCustomRow() As IObjectCustomRow
    End Interface
End Namespace
