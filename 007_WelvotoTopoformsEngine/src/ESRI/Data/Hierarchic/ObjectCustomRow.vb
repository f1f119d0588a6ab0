' Wraps a row tied to a custom relation, adding a link to an ICustomRelation on top of the base
' Row behaviour. Update with an object row first has that relation update its relation value from
' the object row and this row, then saves through the base Update. GetObjectRow goes the other way
' and returns the parent row reached through the table's first custom parent relation.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Data.Hierarchic

Namespace ESRI.Data.Hierarchic
Public Class ObjectCustomRow
    Inherits Row
    Implements IObjectCustomRow, IRow

#Region "Members"
    Protected m_customRelation As ICustomRelation
#End Region

#Region "Constructor"
    Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
    End Sub
#End Region

#Region "Create"
    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IRow.Create
        MyBase.Create(Parent, XMLElement)
    End Sub
#End Region

#Region "Destroy"
    Public Overrides Sub Destroy() Implements IRow.Destroy
        MyBase.Destroy()
    End Sub
#End Region

#Region "Update"
    Public Overrides Function Update(Optional ByVal bUpdateOnDirty As Boolean = False) As Integer Implements IRow.Update
        ' The flag is not passed on, so the base Update runs with its own default argument.
        Return MyBase.Update()
    End Function
    Public Overloads Function Update(ByVal objectRow As IObjectRow) As Integer Implements IObjectCustomRow.Update
        ' With no relation set, this is a plain Update.
        If Not CustomRelation Is Nothing Then CustomRelation.UpdateRelationValue(objectRow, Me)
        Return Update()
    End Function
#End Region

#Region "CustomRelation"
    Public Property CustomRelation() As ICustomRelation Implements IObjectCustomRow.CustomRelation
        Get
            Return m_customRelation
        End Get
        Set(ByVal value As ICustomRelation)
            m_customRelation = value
        End Set
    End Property

    Public Function GetObjectRow() As IObjectRow Implements IObjectCustomRow.GetObjectRow
        Try
            ' Returns through the first ICustomRelation found; if there is none, or any error
            ' occurs, the result is Nothing.
            For Each relation As IRelation In Me.Table.ParentRelations
                If TypeOf relation Is ICustomRelation Then
                    Return Me.GetParentRow(relation.Name)
                End If
            Next
        Catch ex As AppException

        Catch ex As Exception

        End Try
        Return Nothing
    End Function
#End Region
End Class
End Namespace
