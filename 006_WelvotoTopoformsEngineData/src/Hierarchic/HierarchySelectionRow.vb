' Extends a hierarchy link row with a selection id, read and written through the column named by
' the owning table's selection_id_field_name attribute; saving and everything else is inherited
' from HierarchyRow.
Namespace Hierarchic
#Region "Commentaires"
    ''' <exclude/>
#End Region
    Public Class HierarchySelectionRow
        Inherits HierarchyRow
        Implements IHierarchySelectionRow


        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub


        Public Property SelectionID() As Decimal Implements IHierarchySelectionRow.SelectionID
            Get
                Return Me(m_pParent.Attribute("selection_id_field_name", Nothing))
            End Get
            Set(ByVal Value As Decimal)
                Me(m_pParent.Attribute("selection_id_field_name", Nothing)) = Value
            End Set
        End Property


    End Class
End Namespace
