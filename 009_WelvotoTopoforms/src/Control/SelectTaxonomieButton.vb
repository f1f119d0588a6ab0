Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Map
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.DAL.DataBinding
Imports Welvoto.Topoforms.Engine.Layout
Imports Welvoto.ArcGIS.Geodatabase
Imports Welvoto.Topoforms.DAL
Imports Welvoto.Topoforms.Engine.GUI
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.BLL
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine
Imports ESRI.ArcGIS.esriSystem
Imports Welvoto.Topoforms.DAL.API
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports Welvoto.Topoforms.Engine.IO


Namespace Control
Public Class SelectTaxonomieButton
    Inherits ExtensionButton

    ''' -----------------------------------------------
    ''' <summary>
    ''' Behavior of the current button
    ''' </summary>
    ''' <remarks></remarks>
    ''' -----------------------------------------------
    Public Enum BehaviourType
        None = 0
        ''' <summary>
        ''' In VB, ^ is exponentiation, so 1 ^ 0 gives 1. Further members should also be powers of
        ''' two so that IsBehaviour can combine and test them with And.
        ''' </summary>
        ShowSelectTaxonomie = 1 ^ 0
    End Enum

    Private m_behaviour As BehaviourType

    '/// <summary>
    '/// Behavior of the current button
    '/// </summary>
    '/// <value></value>
    '/// <remarks></remarks>
    Public Property Behaviour() As BehaviourType
        Get
            Return m_behaviour
        End Get
        Set(ByVal value As BehaviourType)
            m_behaviour = value
        End Set
    End Property

    '/// <summary>
    '/// Function to test bahavior given in parameter
    '/// </summary>
    '/// <param name="behaviourToTest"></param>
    '/// <returns></returns>
    '/// <remarks></remarks>
    Public Function IsBehaviour(ByVal behaviourToTest As BehaviourType) As Boolean
        'In case of none
        If behaviourToTest = BehaviourType.None Then
            ' None is 0, and any value And 0 equals 0, so the flag test below would always be
            ' true; None must be compared for equality instead.
            Return (Me.Behaviour = BehaviourType.None)
        End If

        'If at least those behaviour are actived
        Return CBool(((Me.Behaviour And behaviourToTest) = behaviourToTest))
    End Function

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)

        'Make the only one highlighted button
        If Not LastButtonClicked Is Nothing Then
            LastButtonClicked.Reset()
        End If
        LastButtonClicked = Me

        Cursor.Current = Cursors.WaitCursor
        Try

            ' Only rows selected in the form can be edited, and the dialog reads m_pRows(0). The
            ' Finally block still restores the cursor on this early exit.
            If m_pRows.Length = 0 Then
                Exit Sub
            End If

            'ShowSelectTaxonomie
            If IsBehaviour(BehaviourType.ShowSelectTaxonomie) Then
                ShowSelectTaxonomie()
            End If

        Catch ex As Exception
            Dim Ex2 As New AppException(ex, "Impossible d'afficher la fenêtre de sélection des taxonomies.")
            Ex2.ShowMsg(Name)
        Finally
            Cursor.Current = Cursors.Default
        End Try

    End Sub


    ''' <summary>
    ''' Only the first selected row is changed, even when several rows are selected.
    ''' </summary>
    Private Sub ShowSelectTaxonomie()

        Using frm As New frmSelectTaxonomie

        'Initialize the form with the selected row
        frm.FormLoad(m_pRows(0), Me.FindForm)

        ' ShowDialog blocks until the form closes, so IDTaxon holds the user's final choice.
        frm.ShowDialog(Me.FindForm)

        'Retreive the id_taxon
        Dim idTaxon As Integer = frm.IDTaxon

        'If the idTaxon is different of 0 then we have to set the new value
        If idTaxon <> 0 Then

            'Set the new idTaxon
            m_pRows(0).Item("ID_TAXON") = idTaxon

            'Set the new nom_complet
            m_pRows(0).Item("NOM_COMPLET") = frm.NomComplet

            'Set the row value as updated to save the new value
            m_pRows(0).ValueUpdated()

            'Refresh data
            If Not m_pDataSender Is Nothing Then
                m_pDataSender.BindData(m_pRows, "")
            End If

        End If

        End Using

    End Sub

End Class
End Namespace
