' Wraps a data row of a hierarchy link table, where each record ties a child object (ObjectID) to
' a parent object (ParentID) and also holds its own id and an order value. Each property reads its
' column name from an attribute of the owning table on every call, so one class serves tables
' whose columns are named differently. UpdateRelationID fills both ends of the link from object
' rows without saving. Move rewrites only the parent end and saves at once through the Update
' override.
Imports System.Runtime.InteropServices


Namespace Hierarchic
#Region "Commentaires"
    ''' <exclude/>
#End Region
    Public Class HierarchyRow
        Inherits Row
        Implements IHierarchyRow


        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        ''' <summary>
        ''' Whatever bUpdateOnDirty the caller passes, the base update always runs with False, so
        ''' Move and every other caller share one save path. The returned count comes straight from
        ''' the base.
        ''' </summary>
        Public Overrides Function Update(Optional bUpdateOnDirty As Boolean = False) As Integer
            Dim bNew As Boolean = (Me.RowState = DataRowState.Added)

            Dim intUpdated As Integer

            intUpdated = MyBase.Update(False) 'Pas de check de Dirty>> le resultat ne sert à rien

            Return intUpdated
        End Function

        ''' <summary>
        ''' Reading converts the stored object to Decimal implicitly, so a DBNull value in the
        ''' column raises a cast error rather than returning zero; the other Decimal properties here
        ''' behave the same way.
        ''' </summary>
        Public Property HierarchyID() As Decimal
            Get
                Return Me(m_pParent.Attribute("hierarchy_id_field_name", Nothing))
            End Get
            Set(ByVal Value As Decimal)
                Me(m_pParent.Attribute("hierarchy_id_field_name", Nothing)) = Value
            End Set
        End Property

        Public Property ParentID() As Decimal Implements IHierarchyRow.ParentID
            Get
                Return Me(m_pParent.Attribute("parent_id_field_name", Nothing))
            End Get
            Set(ByVal Value As Decimal)
                Me(m_pParent.Attribute("parent_id_field_name", Nothing)) = Value
            End Set
        End Property

        Public Property ObjectID() As Decimal
            Get
                Return Me(m_pParent.Attribute("object_id_field_name", Nothing))
            End Get
            Set(ByVal Value As Decimal)
                Me(m_pParent.Attribute("object_id_field_name", Nothing)) = Value
            End Set
        End Property

        Public Property TreeOrder() As Decimal
            Get
                Return Me(m_pParent.Attribute("tree_order_field_name", Nothing))
            End Get
            Set(ByVal Value As Decimal)
                Me(m_pParent.Attribute("tree_order_field_name", Nothing)) = Value
            End Set
        End Property

#Region "Method"
        ''' <summary>
        ''' Passing Nothing for either argument leaves that end of the link unchanged, so passing
        ''' only a parent row changes ParentID alone. Values change only in memory and are not saved
        ''' until Update is called.
        ''' </summary>
        Public Sub UpdateRelationID(ByVal pParentRow As IObjectRow, ByVal pChildRow As IObjectRow) Implements IHierarchyRow.UpdateRelationID

            If Not pParentRow Is Nothing Then
                Me.ParentID = pParentRow.ObjectID
            End If

            If Not pChildRow Is Nothing Then
                Me.ObjectID = pChildRow.ObjectID
            End If

        End Sub

        ''' <summary>
        ''' ObjectID and TreeOrder are left as they were, so the row keeps its child and its order
        ''' and points only at the new parent.
        ''' </summary>
        Public Overridable Sub Move(ByVal newParent As IObjectRow) Implements IHierarchyRow.Move
            If newParent Is Nothing Then Return

            Me.ParentID = newParent.ObjectID

            Update()
        End Sub
#End Region

    End Class
End Namespace
