' Contract for a link row: read and write its parent id, set both link ends, or move it under
' another parent.
Namespace Hierarchic
    Public Interface IHierarchyRow
        Inherits IRow

        Property ParentID() As Decimal

        Sub UpdateRelationID(ByVal pParentRow As IObjectRow, ByVal pChildRow As IObjectRow)
        Sub Move(ByVal newParent As IObjectRow)
    End Interface
End Namespace
