' Hierarchy table whose new link rows also carry a selection id, which is given when the row is
' created.
Namespace Hierarchic
    Public Interface IHierarchySelectionTable
        Inherits IHierarchyTable

        Overloads Function AddNewRow(ByVal pParentRow As IObjectRow, ByVal pChildRow As IObjectRow, ByVal iSelectionId As Decimal) As IHierarchySelectionRow
    End Interface
End Namespace
