' Table of object classes that can be found by GUID or by numeric id. Status answers a named flag
' for a class and takes a fallback default; ObjectClassRow.Status forwards its calls here.
Namespace Hierarchic
    Public Interface IObjectClassTable
        Inherits IArborescenceTable

        ReadOnly Property ClassRow(ByVal classGUID As String) As IObjectClassRow
        ReadOnly Property ClassRow(ByVal classID As Decimal) As IObjectClassRow

        Overloads ReadOnly Property Status(ByVal statusName As String, ByVal classGUID As String, Optional ByVal [default] As Boolean = False) As Boolean
    End Interface
End Namespace
