' Table of object rows: create one of a given class under a parent, fetch one by id, or get the
' group object row.
Namespace Hierarchic
    Public Interface IObjectTable
        Inherits IArborescenceTable

        Overloads Function AddNewRow(ByVal pClassRow As IObjectClassRow, ByVal pParentRow As IObjectRow) As IObjectRow
        Function GetObjectRow(ByVal objectId As Decimal) As IObjectRow
        Function GetGroupObjectRow() As IObjectRow
    End Interface
End Namespace
