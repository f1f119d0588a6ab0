' Custom extension row that adds a read-only role id, read from the column named by the owning
' table's id_role_field_name attribute; saving and relation handling come from ObjectCustomRow.
Imports System.ComponentModel

Namespace Hierarchic
#Region "Commentaires"
    ''' <exclude/>
    ''' <date>2011/01/25</date>
    ''' <history>Creation de l'objet</history>
#End Region
    Public Class ObjectCustomGroupRow
        Inherits ObjectCustomRow
        Implements IObjectCustomGroupRow


        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public ReadOnly Property IdRole() As Decimal Implements IObjectCustomGroupRow.IdRole
            Get
                Return Me(m_pParent.Attribute("id_role_field_name", Nothing))
            End Get
        End Property

    End Class
End Namespace
