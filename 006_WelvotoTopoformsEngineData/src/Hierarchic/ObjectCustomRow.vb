' Wraps an extension row that belongs to one object row. A custom relation is assigned from
' outside and kept in a field. Update(objectRow) lets that relation write its values into the row
' and then saves. GetObjectRow finds the owner through the first parent relation of the table that
' is an ICustomRelation.
Imports System.Runtime.InteropServices

Namespace Hierarchic
#Region "Commentaires"
    ''' <exclude/>
#End Region
    Public Class ObjectCustomRow
        Inherits Row
        Implements IObjectCustomRow

        ''' <summary>
        ''' Held only in memory and Nothing until it is assigned.
        ''' </summary>
        Private m_customRelation As ICustomRelation

        Public Sub New(ByVal rb As DataRowBuilder)
            MyBase.New(rb)
        End Sub

        Public Overrides Function Update(Optional bUpdateOnDirty As Boolean = False) As Integer
            Dim updated As Integer = MyBase.Update(False)

            Return updated
        End Function

        ''' <summary>
        ''' When no relation has been assigned, objectRow is ignored and the row is saved as it is.
        ''' The save goes through the override above, which skips the dirty check.
        ''' </summary>
        Public Overloads Function Update(ByVal objectRow As IObjectRow) As Integer Implements IObjectCustomRow.Update
            If (Not Me.CustomRelation Is Nothing) Then
                Me.CustomRelation.UpdateRelationValue(objectRow, Me)
            End If
            Return Me.Update()
        End Function

        Public Property CustomRelation() As ICustomRelation Implements IObjectCustomRow.CustomRelation
            Get
                Return m_customRelation
            End Get
            Set(ByVal Value As ICustomRelation)
                m_customRelation = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing both when no parent relation is an ICustomRelation and when any
        ''' exception occurs, so a caller cannot tell a missing owner from a failure.
        ''' </summary>
        Public Function GetObjectRow() As IObjectRow Implements IObjectCustomRow.GetObjectRow
            Try
                Dim relation As IRelation
                For Each relation In Me.Table.ParentRelations
                    If TypeOf relation Is ICustomRelation Then
                        Return Me.GetParentRow(relation.Name)
                    End If
                Next
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Function


    End Class
End Namespace
