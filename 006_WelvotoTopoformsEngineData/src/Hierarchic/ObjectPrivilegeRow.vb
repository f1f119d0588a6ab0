' Wraps a privilege row that links a group and a role to an object id. Three read-only properties
' read those columns through names looked up from attributes of the owning table. Both Update
' overloads write the columns first and then save through the base update: the first sets all
' three values, the second only the object id.
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Namespace Hierarchic
#Region "Commentaires"
    ''' <exclude/>
#End Region
    Public Class ObjectPrivilegeRow
        Inherits Row
        Implements IObjectPrivilegeRow


        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property IdGroup() As Decimal Implements IObjectPrivilegeRow.IdGroup
            Get
                Return Me(m_pParent.Attribute("id_group_field_name", Nothing))
            End Get
        End Property

        Public ReadOnly Property IdRole() As Decimal Implements IObjectPrivilegeRow.IdRole
            Get
                Return Me(m_pParent.Attribute("id_role_field_name", Nothing))
            End Get
        End Property

        Public ReadOnly Property ObjectId() As Decimal
            Get
                Return Me(m_pParent.Attribute("object_id_field_name", Nothing))
            End Get
        End Property

        ''' <summary>
        ''' objectRow must not be Nothing, because its ObjectID is read before the save. The base
        ''' Update runs with its default argument.
        ''' </summary>
        Public Function Update(ByVal IdGroup As Decimal, ByVal IdRole As Decimal, ByVal propagateChildren As Boolean, _
                                ByVal objectRow As IObjectRow) As Integer Implements IObjectPrivilegeRow.Update
            Me(m_pParent.Attribute("id_group_field_name", Nothing)) = IdGroup

            Me(m_pParent.Attribute("id_role_field_name", Nothing)) = IdRole

            Me(m_pParent.Attribute("object_id_field_name", Nothing)) = objectRow.ObjectID

            Return MyBase.Update()
        End Function
        Public Function Update(ByVal objectId As Decimal) As Integer Implements IObjectPrivilegeRow.Update
            Me(m_pParent.Attribute("object_id_field_name", Nothing)) = objectId
            Return MyBase.Update()
        End Function
    End Class
End Namespace
