' Table of parent-child link rows, where AddNewRow builds a link from two object rows.
Namespace Hierarchic
    Public Interface IHierarchyTable
        Inherits IArborescenceTable

        Overloads Function AddNewRow(ByVal pParentRow As IObjectRow, ByVal pChildRow As IObjectRow) As IHierarchyRow
    End Interface
End Namespace
