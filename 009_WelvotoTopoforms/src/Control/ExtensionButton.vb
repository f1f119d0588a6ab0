' Provides buttons that add a species to the ESPECE_FAVORITE table or remove it from there. A
' click on a FavoriteButton first resets the previously clicked button and records itself as the
' last one clicked. Its Behaviour flag then selects AddFavorite or ClearFavorite, which acts on
' the first row of m_pRows. Both routines raise AppException for expected problems and wrap any
' other error in one. On success they pass the species row back to m_pDataSender.BindData, and
' OnClick shows any error as a message under the button's name.
Imports Welvoto.Topoforms.Engine.Binding
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports Welvoto.Topoforms.Engine.Control
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.Display

Namespace Control

Public Class ExtensionButton
    Inherits Welvoto.Topoforms.Engine.Control.Button

    ''' <summary>
    ''' Shadows the base enum, so this class exposes only None.
    ''' </summary>
    Public Shadows Enum BehaviourType
        None = 0
    End Enum

    Public Sub New()
    End Sub

    Public ReadOnly Property ArcMap() As ESRI.ArcGIS.Framework.IApplication
        Get
            ' Reads the module-level modGlobalJALTERIA.ARCMAP value on each call, so every button
            ' returns the same shared application object.
            Return modGlobalJALTERIA.ARCMAP
        End Get
    End Property

End Class

Partial Public Class FavoriteButton
    Inherits ExtensionButton

    ''' <summary>
    ''' The values are distinct bits (1 and 2), so IsBehaviour can test them with a bitwise And.
    ''' </summary>
    Public Shadows Enum BehaviourType
        None = 0
        Add = 1
        Clear = 2
    End Enum

    Public Sub New()
    End Sub

    Public Overloads Property Behaviour() As FavoriteButton.BehaviourType
        Get
            Return m_behaviour
        End Get
        Set(ByVal Value As FavoriteButton.BehaviourType)
            m_behaviour = Value
        End Set
    End Property

    Public Function IsBehaviour(ByVal behaviourToTest As FavoriteButton.BehaviourType) As Boolean
        ' None needs its own test because x And 0 is always 0, so the general check below would
        ' report None for every behaviour.
        If behaviourToTest = BehaviourType.None Then
            Return Me.Behaviour = BehaviourType.None
        End If
        ' Example: with Behaviour = Add (1), testing Clear (2) gives 1 And 2 = 0, which is not 2,
        ' so the result is False. Testing Add gives 1 = 1, so the result is True.
        Return (Me.Behaviour And behaviourToTest) = behaviourToTest
    End Function

    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        ' The previous button is reset before this one takes its place as the last clicked.
        If Not LastButtonClicked Is Nothing Then
            LastButtonClicked.Reset()
        End If
        LastButtonClicked = Me
        Cursor.Current = Windows.Forms.Cursors.WaitCursor

        Try
            ' Exit Sub inside the Try still runs the Finally block, so the wait cursor is restored
            ' even when there are no rows to act on.
            If m_pRows.Length = 0 Then Exit Sub

            ' With Behaviour None, neither branch runs and the click only updates
            ' LastButtonClicked and the cursor.
            If Me.IsBehaviour(FavoriteButton.BehaviourType.Add) Then
                Call AddFavorite()
            ElseIf Me.IsBehaviour(FavoriteButton.BehaviourType.Clear) Then
                Call ClearFavorite()
            End If

        Catch ex As Engine.API.AppException
            ' Expected errors already carry their own message and are shown as they are. Anything
            ' else is wrapped with a generic message first.
            ex.ShowMsg(Me.Name)
        Catch ex As Exception
            Dim pError As New Engine.API.AppException(ex, "Impossible de copier le dernier enregistrement.")
            pError.ShowMsg(Me.Name)
        Finally
            Cursor.Current = Windows.Forms.Cursors.Default
        End Try
    End Sub

    Private Sub AddFavorite()
        Try
            Dim pEspece As Welvoto.Topoforms.Engine.Data.IRow = m_pRows(0)
            Dim pEspeceTable As Welvoto.Topoforms.Engine.Data.ITable = pEspece.Table
            Dim pFavoriteTable As Welvoto.Topoforms.Engine.Data.ITable = pEspeceTable.Workspace.Dataset("").Table("ESPECE_FAVORITE")
            ' Looks for an existing favorite with the same ID_TAXON, so a duplicate stops the add
            ' before any row is created.
            Dim pFavoris As Welvoto.Topoforms.Engine.Data.IRow() = pFavoriteTable.Select("ID_TAXON=" & pEspece.Item("ID_TAXON"), "", -1)
            If Not pFavoris Is Nothing AndAlso pFavoris.Length <> 0 Then
                Throw New Welvoto.Topoforms.Engine.API.AppException("Cette espèce est déjà dans la liste des espèces favorites.")
            End If
            Dim pNewRow As Welvoto.Topoforms.Engine.Data.IRow = pFavoriteTable.AddNewRow()
            pNewRow.Item("ID_TAXON") = pEspece.Item("ID_TAXON")
            ' If no taxonomy row has this ID_TAXON, rows(0) fails and the error is reported as
            ' unexpected.
            Dim rows As DataRow() = TaxonomieDataTable.Select("ID_TAXON=" & pEspece.Item("ID_TAXON"))
            pNewRow.Item("NOM_COMPLET") = rows(0)("NOM_COMPLET")
            ' Saves the new favorite, then rebinds the species row so the sender receives it again
            ' after the change.
            pNewRow.Update(False)
            Me.m_pDataSender.BindData(New Engine.Data.IRow() {pEspece}, "")

        Catch ex As Welvoto.Topoforms.Engine.API.AppException
            Throw ex
        Catch ex As Exception
            Throw New Welvoto.Topoforms.Engine.API.AppException(ex, "Une erreur inattendue s'est produite lors de l'ajout d'une espèce favorite. ", Windows.Forms.MessageBoxIcon.Hand)
        End Try
    End Sub

    Private Sub ClearFavorite()
        Try
            Dim pEspece As Welvoto.Topoforms.Engine.Data.IRow = m_pRows(0)
            Dim pEspeceTable As Welvoto.Topoforms.Engine.Data.ITable = pEspece.Table
            Dim pFavoriteTable As Welvoto.Topoforms.Engine.ESRI.Data.ITable = pEspeceTable.Workspace.Dataset("").Table("ESPECE_FAVORITE")
            ' When ID_TAXON is null, nothing is deleted and the method only rebinds the row.
            If Not TypeOf (pEspece.Item("ID_TAXON")) Is DBNull Then
                Dim pFavoris As Welvoto.Topoforms.Engine.Data.IRow() = pFavoriteTable.Select("ID_TAXON = " & pEspece.Item("ID_TAXON"), "", -1)
                If pFavoris Is Nothing OrElse pFavoris.Length = 0 Then
                    Throw New Welvoto.Topoforms.Engine.API.AppException("Cette espèce n'est pas présente dans la liste des espèces favorites.")
                End If
                ' Removes the first match through the row API. It then deletes every remaining row
                ' with that ID_TAXON directly on the underlying table, so duplicate favorites are
                ' cleared too.
                Dim pFavorite As Welvoto.Topoforms.Engine.Data.IRow = pFavoris(0)
                pFavorite.Delete()
                pFavorite.Update(False)
                Dim pQueryFilter As IQueryFilter = New QueryFilter
                pQueryFilter.WhereClause = "ID_TAXON = " & pEspece.Item("ID_TAXON")
                pFavoriteTable.ESRITable.DeleteSearchedRows(pQueryFilter)
                ' The species row's ID_TAXONFAVORI is set to null, but no Update is called on that
                ' row here.
                pEspece.Item("ID_TAXONFAVORI") = DBNull.Value
            End If
            Me.m_pDataSender.BindData(New Engine.Data.IRow() {pEspece}, "")

        Catch ex As Welvoto.Topoforms.Engine.API.AppException
            Throw ex
        Catch ex As Exception
            Throw New Welvoto.Topoforms.Engine.API.AppException(ex, "Une erreur inattendue s'est produite lors de la suppression des espèces favorites.", Windows.Forms.MessageBoxIcon.Hand)
        End Try
    End Sub

End Class

End Namespace
