Namespace Hierarchic
    ''' <summary>
    ''' Extends IHierarchyRow with a Decimal SelectionID that callers can read and write.
    ''' </summary>
    Public Interface IHierarchySelectionRow
        Inherits IHierarchyRow

        Property SelectionID() As Decimal
    End Interface
End Namespace
