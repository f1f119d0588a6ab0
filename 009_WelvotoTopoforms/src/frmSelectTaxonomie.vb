' Lets the user pick one taxonomy record by narrowing five linked combo boxes (cmbFamille,
' cmbGenre, cmbEspece, cmbSousEspece, cmbCultivar) and a chkSensStrict check box, all filtered in
' memory against the DataTable held in modGlobalJALTERIA.TaxonomieDataTable. FormLoad fills that
' table through LoadTable when it is missing or empty, using an OLE DB connection built from the
' workspace's connection properties. It then either restores the combos from the row's ID_TAXON or
' leaves them unfiltered. Each combo change stores the choice in its m_s field, refills all five
' combos through BuildWhereClause, SelectDistinct and PopulateCombo, and calls PopulateIds to
' resolve the matching row into m_iIDTaxon and m_sNomComplet. The m_bRaiseEvent flag is cleared
' around every programmatic refill so that the SelectedIndexChanged handlers do not cascade into
' one another. IDTaxon holds the chosen identifier once the form closes, and btnAnnuler resets it
' to zero before closing.
Imports Welvoto.Topoforms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Data.OleDb

Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App

Namespace Global.Welvoto.Topoforms
''' <summary>
''' State is split between the m_s fields, which hold the last chosen text per level, and the combo
''' boxes themselves, whose SelectedItem BuildWhereClause reads directly, so both must be kept in
''' step whenever either is changed.
''' </summary>
Public Class frmSelectTaxonomie

    ' Construction.
    '--------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
        '
        ' Cet appel requis par le concepteur.
        '
        InitializeComponent()
        '
        ' Ajoutez un traitement d'initialisation après l'appel InitializeComponent()
        '
    End Sub

    ' Membres prives.
    '--------------------------------------------------------------------------
    Private m_pRow As Engine.Data.IRow
    ''' <summary>
    ''' Identifier of the resolved row. Zero means no row is chosen; it keeps btnOk disabled or
    ''' blocked and is what btnAnnuler leaves behind.
    ''' </summary>
    Private m_iIDTaxon As Integer
    ''' <summary>
    ''' Set from NOM_COMPLET by SetValue and PopulateIds. PopulateIds leaves it unchanged when no
    ''' row matches, so it can still hold an earlier name while m_iIDTaxon is zero.
    ''' </summary>
    Private m_sNomComplet As String
    ''' <summary>
    ''' Re-entrancy guard. While False, the SelectedIndexChanged and CheckedChanged handlers return
    ''' at once, so setting SelectedItem or Checked from code does not start another refill.
    ''' </summary>
    Private m_bRaiseEvent As Boolean = True
    ''' <summary>
    ''' Last chosen value per level, with String.Empty meaning no choice. PopulateCombo receives
    ''' these fields ByRef and may overwrite them when a list narrows to one entry or no longer
    ''' contains the stored value.
    ''' </summary>
    Private m_sFamille As String = String.Empty
    Private m_sGenre As String = String.Empty
    Private m_sEspece As String = String.Empty
    ''' <summary>
    ''' Mirrors whether the resolved row has SENS equal to 215; written by SetValue and PopulateIds
    ''' alongside chkSensStrict.Checked.
    ''' </summary>
    Private m_bSensStrict As Boolean = False
    Private m_sSousEspece As String = String.Empty
    Private m_sCultivar As String = String.Empty

    ' Membres publics.
    '--------------------------------------------------------------------------
    Public ReadOnly Property IDTaxon() As Integer
        Get
            Return Me.m_iIDTaxon
        End Get
    End Property
    Public ReadOnly Property NomComplet() As String
        Get
            Return Me.m_sNomComplet
        End Get
    End Property
    ''' <summary>
    ''' Must be called before the form is shown. row must expose an ID_TAXON column and a Table that
    ''' casts to Engine.ESRI.Data.ITable, because the ESRI dataset behind it supplies the workspace
    ''' for LoadTable. btnRetablir calls it again with the stored row and no parent form.
    ''' </summary>
    Public Sub FormLoad(ByVal row As Engine.Data.IRow, _
                        ByVal pFormParent As Form)
        '
        'Initialise le formulaire.
        '
        Cursor.Current = Cursors.WaitCursor
        Try
            '
            'Paramétrer le formulaire.
            '
            If Not pFormParent Is Nothing Then
                ' Skipped when pFormParent is Nothing, as on the btnRetablir path, so a reset
                ' keeps the dialog where it is.
                Me.Location = pFormParent.Location
            End If
            '
            'Initialiser les variables.
            '
            Dim pDataset As IDataset = CType(CType(row.Table, Engine.ESRI.Data.ITable).ESRITable, IDataset)
            '
            'Initialiser la table des espèces.
            '
            If modGlobalJALTERIA.TaxonomieDataTable Is Nothing OrElse _
               modGlobalJALTERIA.TaxonomieDataTable.Rows.Count = 0 Then
                ' The table is shared through modGlobalJALTERIA, so the database is read only when
                ' the table is missing or empty. Later openings of the dialog reuse the rows
                ' already loaded.
                LoadTable(pDataset.Workspace, pDataset)
            End If
            '
            'S'il y a un enregistrement sélectionné.
            '
            Me.m_pRow = row
            ' A null ID_TAXON means the row has no taxon yet, so the Else branch opens every combo
            ' with the full table.
            If Not row("ID_TAXON") Is System.DBNull.Value Then
                ' SetValue reads only the first row of the Select result, so an ID_TAXON that is
                ' absent from the cached table makes it fail, and the exception reaches the caller
                ' through the Catch below.
                Me.m_iIDTaxon = CType(row("ID_TAXON"), Integer)
                '
                'Renseigner le sens strict et la sous-espèce.
                'Les autres listes sont paramètrées à son changement
                '
                Me.SetValue( _
                   modGlobalJALTERIA.TaxonomieDataTable.Select(String.Concat("ID_TAXON = ", CStr(Me.m_iIDTaxon))))
                '
                'Renseigner les combos.
                '
                Me.m_bRaiseEvent = False
                ' Each combo first gets only its stored value so that SelectedItem can be set
                ' before the Populate calls. BuildWhereClause reads SelectedItem, so each list is
                ' then filtered on the others. cmbFamille gets a leading blank, matching the blank
                ' that PopulateCombo inserts for that combo only.
                If Me.m_sFamille <> String.Empty Then
                    Me.cmbFamille.Items.Clear()
                    Me.cmbFamille.Items.Add("")
                    Me.cmbFamille.Items.Add(Me.m_sFamille)
                    Me.cmbFamille.SelectedItem = Me.m_sFamille
                End If
                If Me.m_sGenre <> String.Empty Then
                    Me.cmbGenre.Items.Add(Me.m_sGenre)
                    Me.cmbGenre.SelectedItem = Me.m_sGenre
                End If
                If Me.m_sEspece <> String.Empty Then
                    Me.cmbEspece.Items.Add(Me.m_sEspece)
                    Me.cmbEspece.SelectedItem = Me.m_sEspece
                End If
                If Me.m_sSousEspece <> String.Empty Then
                    Me.cmbSousEspece.Items.Add(Me.m_sSousEspece)
                    Me.cmbSousEspece.SelectedItem = Me.m_sSousEspece
                End If
                If Me.m_sCultivar <> String.Empty Then
                    Me.cmbCultivar.Items.Add(Me.m_sCultivar)
                    Me.cmbCultivar.SelectedItem = Me.m_sCultivar
                End If
                ' Refills run from cultivar up to genre, each filtering on the selections restored
                ' above. cmbFamille is not refilled on this path and keeps only the blank and the
                ' stored value.
                Me.PopulateCultivarCombo(False)
                Me.PopulateSousEspeceCombo(False)
                Me.PopulateEspeceCombo(False)
                Me.PopulateGenreCombo(False)
                Me.m_bRaiseEvent = True
                '
                Me.btnOk.Enabled = True

            Else
                '
                'Renseigner les combos.
                '
                Me.m_bRaiseEvent = False
                ' SetSensStrict restores the check box from the shared SensStrict string. The box
                ' is then disabled, so the Populate calls add no SENS filter.
                Me.SetSensStrict()
                Me.chkSensStrict.Enabled = False
                ' With nothing selected and bAll False, every BuildWhereClause returns an empty
                ' string, so Select returns every row and each combo lists all distinct values. A
                ' level that has a single value gets it selected automatically by PopulateCombo.
                Me.PopulateFamilleCombo(False)
                Me.PopulateGenreCombo(False)
                Me.PopulateEspeceCombo(False)
                Me.PopulateSousEspeceCombo(False)
                Me.PopulateCultivarCombo(False)
                '
                Me.btnOk.Enabled = False
                '
                Me.m_bRaiseEvent = True
            End If

        Catch ex As Exception
            ' Errors go to the caller instead of a message box, unlike the event handlers below.
            Throw ex
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' The guard returns at once when a refill is under way; otherwise it clears the flag so the
    ''' Populate calls below, which change SelectedItem on every combo, do not fire this handler or
    ''' the others. Finally sets the flag back even on error.
    ''' </summary>
    Private Sub cmbFamille_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbFamille.SelectedIndexChanged
        If Not Me.m_bRaiseEvent Then
            Exit Sub
        Else
            Me.m_bRaiseEvent = False
        End If
        '
        'Populer les combos filles.
        '
        Cursor.Current = Cursors.WaitCursor
        Try
            ' SelectedItem returns String.Empty for Nothing and DBNull, so picking the blank entry
            ' lands in the reset branch.
            Me.m_sFamille = Me.SelectedItem(Me.cmbFamille)
            ' Choosing the blank family resets every level. The fields, items, Text and
            ' SelectedItem of the lower combos are cleared so that the refill below starts from
            ' the full table.
            If Me.m_sFamille = String.Empty Then
                Me.cmbFamille.Items.Clear()
                '
                Me.m_sGenre = String.Empty
                Me.cmbGenre.Items.Clear()
                Me.cmbGenre.Text = String.Empty
                Me.cmbGenre.SelectedItem = Nothing
                '
                Me.m_sEspece = String.Empty
                Me.cmbEspece.Items.Clear()
                Me.cmbEspece.Text = String.Empty
                Me.cmbEspece.SelectedItem = Nothing
                '
                Me.SetSensStrict()
                Me.chkSensStrict.Enabled = False
                '
                Me.m_sSousEspece = String.Empty
                Me.cmbSousEspece.Items.Clear()
                Me.cmbSousEspece.Text = String.Empty
                Me.cmbSousEspece.SelectedItem = Nothing
                '
                Me.m_sCultivar = String.Empty
                Me.cmbCultivar.Items.Clear()
                Me.cmbCultivar.Text = String.Empty
                Me.cmbCultivar.SelectedItem = Nothing
            End If
            '
            Me.PopulateFamilleCombo(False)
            Me.PopulateGenreCombo(False)
            Me.PopulateEspeceCombo(False)
            Me.PopulateSousEspeceCombo(False)
            Me.PopulateCultivarCombo(False)
            '
            Me.PopulateIds()

        Catch ex As Exception
            ' The error is shown and not rethrown, so the form stays open with whatever the refill
            ' reached.
            Dim eAppExeption As New AppException(ex, "Impossible de modifier la famille.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Me.m_bRaiseEvent = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    ''' <summary>
    ''' On leaving the combo, typed text that matches a list item becomes the selection, which
    ''' raises SelectedIndexChanged. Otherwise the text reverts to the current selection, or to
    ''' empty when nothing is selected.
    ''' </summary>
    Private Sub cmbFamille_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbFamille.Leave
        '
        'S'il y a eu modif de la value sans sélection.
        '
        If Me.cmbFamille.SelectedItem = Me.cmbFamille.Text Then Exit Sub

        If Me.cmbFamille.Items.Contains(Me.cmbFamille.Text) Then
            Me.cmbFamille.SelectedItem = Me.cmbFamille.Text
        Else
            Me.cmbFamille.Text = CType(Me.cmbFamille.SelectedItem, String)
        End If
    End Sub


    ''' <summary>
    ''' Same guard and full refill as cmbFamille_SelectedIndexChanged, but choosing the blank entry
    ''' only clears m_sGenre; the other levels keep their choices and are refilled around it.
    ''' </summary>
    Private Sub cmbGenre_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGenre.SelectedIndexChanged
        If Not Me.m_bRaiseEvent Then
            Exit Sub
        Else
            Me.m_bRaiseEvent = False
        End If
        '
        'Populer les combos filles.
        '
        Cursor.Current = Cursors.WaitCursor
        Try
            Me.m_sGenre = Me.SelectedItem(Me.cmbGenre)
            Me.PopulateFamilleCombo(False)
            Me.PopulateGenreCombo(False)
            Me.PopulateEspeceCombo(False)
            Me.PopulateSousEspeceCombo(False)
            Me.PopulateCultivarCombo(False)
            '
            Me.PopulateIds()

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de modifier le genre.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Me.m_bRaiseEvent = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    Private Sub cmbGenre_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbGenre.Leave
        '
        'S'il y a eu modif de la value sans sélection.
        '
        If Me.cmbGenre.SelectedItem = Me.cmbGenre.Text Then Exit Sub

        If Me.cmbGenre.Items.Contains(Me.cmbGenre.Text) Then
            Me.cmbGenre.SelectedItem = Me.cmbGenre.Text
        Else
            Me.cmbGenre.Text = CType(Me.cmbGenre.SelectedItem, String)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the genre handler, then enables chkSensStrict according to how many
    ''' sub-level values remain after the refill.
    ''' </summary>
    Private Sub cmbEspece_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbEspece.SelectedIndexChanged
        If Not Me.m_bRaiseEvent Then
            Exit Sub
        Else
            Me.m_bRaiseEvent = False
        End If
        '
        'Populer les combos filles.
        '
        Cursor.Current = Cursors.WaitCursor
        Try
            Me.m_sEspece = Me.SelectedItem(Me.cmbEspece)
            Me.PopulateFamilleCombo(False)
            Me.PopulateGenreCombo(False)
            Me.PopulateEspeceCombo(False)
            Me.PopulateSousEspeceCombo(False)
            Me.PopulateCultivarCombo(False)
            '
            If Me.cmbSousEspece.Items.Count > 1 Then
                ' Reached when cmbSousEspece lists more than one item after the refill, for
                ' example a blank from a null NOM_INFRA_SP plus one named value. With one item or
                ' none, the box is disabled. PopulateIds may change the state again.
                Me.chkSensStrict.Enabled = True
            Else
                Me.chkSensStrict.Enabled = False
            End If
            '
            Me.PopulateIds()

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de modifier l'espèce.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Me.m_bRaiseEvent = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    Private Sub cmbEspece_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbEspece.Leave
        '
        'S'il y a eu modif de la value sans sélection.
        '
        If Me.cmbEspece.SelectedItem = Me.cmbEspece.Text Then Exit Sub

        If Me.cmbEspece.Items.Contains(Me.cmbEspece.Text) Then
            Me.cmbEspece.SelectedItem = Me.cmbEspece.Text
        Else
            Me.cmbEspece.Text = CType(Me.cmbEspece.SelectedItem, String)
        End If
    End Sub
    Private Sub cmbSousEspece_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSousEspece.SelectedIndexChanged
        If Not Me.m_bRaiseEvent Then
            Exit Sub
        Else
            Me.m_bRaiseEvent = False
        End If
        '
        'Populer les combos filles.
        '
        Cursor.Current = Cursors.WaitCursor
        Try
            Me.m_sSousEspece = Me.SelectedItem(Me.cmbSousEspece)
            Me.PopulateFamilleCombo(False)
            Me.PopulateGenreCombo(False)
            Me.PopulateEspeceCombo(False)
            Me.PopulateSousEspeceCombo(False)
            Me.PopulateCultivarCombo(False)
            '
            If Me.m_sSousEspece <> String.Empty Then
                ' A chosen value enables the box and checks it when a cultivar is also chosen.
                ' Because m_bRaiseEvent is False, chkSensStrict_CheckedChanged does not run. The
                ' combos above were filtered with the previous check state; only PopulateIds below
                ' sees this one.
                Me.chkSensStrict.Enabled = True
                If Me.m_sCultivar <> String.Empty Then
                    Me.chkSensStrict.Checked = True
                Else
                    Me.chkSensStrict.Checked = False
                End If
            Else
                ' Clearing the sub-level disables the box, so PopulateIds adds no SENS condition.
                Me.chkSensStrict.Enabled = False
            End If
            '
            Me.PopulateIds()

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de modifier la sous-espèce.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Me.m_bRaiseEvent = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    Private Sub cmbSousEspece_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbSousEspece.Leave
        '
        'S'il y a eu modif de la value sans sélection.
        '
        If Me.cmbSousEspece.SelectedItem = Me.cmbSousEspece.Text Then Exit Sub

        If Me.cmbSousEspece.Items.Contains(Me.cmbSousEspece.Text) Then
            Me.cmbSousEspece.SelectedItem = Me.cmbSousEspece.Text
        Else
            Me.cmbSousEspece.Text = CType(Me.cmbSousEspece.SelectedItem, String)
        End If
    End Sub

    ''' <summary>
    ''' Same guard, store, full refill and PopulateIds as the other combo handlers; it does not
    ''' touch chkSensStrict.
    ''' </summary>
    Private Sub cmbCultivar_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbCultivar.SelectedIndexChanged
        If Not Me.m_bRaiseEvent Then
            Exit Sub
        Else
            Me.m_bRaiseEvent = False
        End If
        '
        'Populer les combos filles.
        '
        Cursor.Current = Cursors.WaitCursor
        Try
            Me.m_sCultivar = Me.SelectedItem(Me.cmbCultivar)
            Me.PopulateFamilleCombo(False)
            Me.PopulateGenreCombo(False)
            Me.PopulateEspeceCombo(False)
            Me.PopulateSousEspeceCombo(False)
            Me.PopulateCultivarCombo(False)
            '
            Me.PopulateIds()

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de modifier le cultivar.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Me.m_bRaiseEvent = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    Private Sub cmbCultivar_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCultivar.Leave
        '
        'S'il y a eu modif de la value sans sélection.
        '
        If Me.cmbCultivar.SelectedItem = Me.cmbCultivar.Text Then Exit Sub

        If Me.cmbCultivar.Items.Contains(Me.cmbCultivar.Text) Then
            Me.cmbCultivar.SelectedItem = Me.cmbCultivar.Text
        Else
            Me.cmbCultivar.Text = CType(Me.cmbCultivar.SelectedItem, String)
        End If
    End Sub

    ''' <summary>
    ''' m_iIDTaxon stays zero until FormLoad or PopulateIds resolves a row, so the message blocks
    ''' closing without a choice even if btnOk is enabled.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        '
        'Validation du formulaire.
        '
        Try
            Cursor.Current = Cursors.WaitCursor
            '
            If Me.m_iIDTaxon = 0 Then
                App.InfoMsgBox.Show("Veuillez sélectionner au moins un nom dans les listes déroulantes.", _
                                "Taxonomie", _
                                MessageBoxButtons.OK, _
                                MessageBoxIcon.Information, _
                                MessageBoxDefaultButton.Button1)
                Exit Sub
            End If
            ' Closing leaves m_iIDTaxon set, which is what IDTaxon then returns.
            Me.Close()

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de retrouver l'identifiant de la taxonomie.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Clears every field, combo and identifier box while events are off, then runs FormLoad again
    ''' with the original row. The combos therefore return to the values stored in that row, not to
    ''' the last selections. The shared table is not reloaded because it is already filled.
    ''' </summary>
    Private Sub btnRetablir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRetablir.Click
        '
        'Rétablir les valeurs.
        '
        Try
            Cursor.Current = Cursors.WaitCursor
            Me.m_bRaiseEvent = False
            '
            Me.m_sFamille = String.Empty
            Me.cmbFamille.SelectedItem = Nothing
            Me.cmbFamille.Text = String.Empty
            '
            Me.m_sGenre = String.Empty
            Me.cmbGenre.SelectedItem = Nothing
            Me.cmbGenre.Text = String.Empty
            '
            Me.m_sEspece = String.Empty
            Me.cmbEspece.SelectedItem = Nothing
            Me.cmbEspece.Text = String.Empty
            '
            Me.m_sSousEspece = String.Empty
            Me.cmbSousEspece.SelectedItem = Nothing
            Me.cmbSousEspece.Text = String.Empty
            '
            Me.m_sCultivar = String.Empty
            Me.cmbCultivar.SelectedItem = Nothing
            Me.cmbCultivar.Text = String.Empty
            '
            Me.txtIdNom.Text = String.Empty
            Me.txtIdCultivar.Text = String.Empty
            '
            Me.m_bRaiseEvent = True
            Me.FormLoad(Me.m_pRow, Nothing)

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de rétablir les listes.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Cursor.Current = Cursors.Default
        End Try
    End Sub
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAnnuler.Click
        ' Zero tells the caller, through IDTaxon, that no taxon was chosen.
        Me.m_iIDTaxon = 0
        Me.Close()
    End Sub

    ' Gestion des évènements de la form.
    '--------------------------------------------------------------------------
    Private Sub frmSelectTaxonomie_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        '
        'Sauvegarde des paramètres de la form.
        '
        Dim pFormClassMng As New Mask.FormClassMng(Me, _
                                                   modGlobalJALTERIA.ResMan.GetString("IDS_APPLICATION_NAME"))
        ' Pairs with InitializePosition in frmSelectTaxonomie_Load. Both build Mask.FormClassMng
        ' with the application name from ResMan, so the position is saved and restored under the
        ' same name.
        pFormClassMng.SavePosition()
    End Sub
    Private Sub frmSelectTaxonomie_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim pFormClassMng As New Mask.FormClassMng(Me, _
                                                   modGlobalJALTERIA.ResMan.GetString("IDS_APPLICATION_NAME"))
        pFormClassMng.InitializePosition()
    End Sub
    ''' <summary>
    ''' The shared SensStrict string is written only while it is still empty, so the first manual
    ''' choice becomes the default that SetSensStrict and PopulateIds use in later calls. Later
    ''' toggles only change the current filter.
    ''' </summary>
    Private Sub chkSensStrict_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSensStrict.CheckedChanged
        If Not Me.m_bRaiseEvent Then
            Exit Sub
        End If
        Try
            If modGlobalJALTERIA.SensStrict = String.Empty Then
                If Me.chkSensStrict.Checked Then
                    modGlobalJALTERIA.SensStrict = "SensStrict"
                Else
                    modGlobalJALTERIA.SensStrict = "SensLarge"
                End If
            End If
            '
            Me.m_bRaiseEvent = False
            ' The guard is cleared here, not on entry, so the refill below does not run the combo
            ' handlers again. The sub-level and cultivar lists then filter on the new check state.
            Me.PopulateFamilleCombo(False)
            Me.PopulateGenreCombo(False)
            Me.PopulateEspeceCombo(False)
            Me.PopulateSousEspeceCombo(False)
            Me.PopulateCultivarCombo(False)
            Me.PopulateIds()

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de modifier le sens.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
            Me.m_bRaiseEvent = True
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ' Méthodes privées.
    '--------------------------------------------------------------------------
    Private Sub SetSensStrict()
        ' An empty SensStrict leaves the check box as it is. Any value other than "SensStrict"
        ' unchecks it.
        If modGlobalJALTERIA.SensStrict = String.Empty Then Exit Sub

        If modGlobalJALTERIA.SensStrict = "SensStrict" Then
            Me.chkSensStrict.Checked = True
        Else
            Me.chkSensStrict.Checked = False
        End If
    End Sub
    ''' <summary>
    ''' Copies the first row's names into the m_s fields, sets chkSensStrict from SENS, and fills
    ''' txtIdNom and txtIdCultivar. It reads only pDataRows(0), so an empty array throws.
    ''' </summary>
    Private Sub SetValue(ByVal pDataRows() As DataRow)
        Dim pDataRow As DataRow = pDataRows(0)
        Me.m_sNomComplet = CType(pDataRow("NOM_COMPLET"), String)

        If pDataRow("NOM_FAMILLE") Is DBNull.Value Then
            Me.m_sFamille = String.Empty
        Else
            Me.m_sFamille = CType(pDataRow("NOM_FAMILLE"), String)
        End If
        If pDataRow("NOM_GENRE") Is DBNull.Value Then
            Me.m_sGenre = String.Empty
        Else
            Me.m_sGenre = CType(pDataRow("NOM_GENRE"), String)
        End If
        If pDataRow("NOM_ESPECE") Is DBNull.Value Then
            Me.m_sEspece = String.Empty
        Else
            Me.m_sEspece = CType(pDataRow("NOM_ESPECE"), String)
        End If
        If pDataRow("NOM_INFRA_SP") Is DBNull.Value Then
            Me.m_sSousEspece = String.Empty
        Else
            Me.m_sSousEspece = CType(pDataRow("NOM_INFRA_SP"), String)
        End If
        '
        Me.m_bRaiseEvent = False
        ' The box stays disabled only when SENS is null and there is no NOM_INFRA_SP. For example,
        ' a null SENS with a NOM_INFRA_SP value enables the box unchecked, and SENS 215 enables it
        ' checked.
        If pDataRow("SENS") Is DBNull.Value And Me.m_sSousEspece = String.Empty Then
            Me.chkSensStrict.Enabled = False
            Me.m_bSensStrict = False
        Else
            Me.chkSensStrict.Enabled = True
            ' AndAlso skips the late-bound comparison with 215 when SENS is null.
            If Not pDataRow("SENS") Is DBNull.Value AndAlso _
               pDataRow("SENS") = 215 Then
                Me.m_bSensStrict = True
                Me.chkSensStrict.Checked = True
            Else
                Me.m_bSensStrict = False
                Me.chkSensStrict.Checked = False
            End If
        End If
        ' Turned back on before the combos are touched; FormLoad clears the flag again before
        ' setting them.
        Me.m_bRaiseEvent = True
        If pDataRow("NOM_CULTIVAR") Is DBNull.Value Then
            Me.m_sCultivar = String.Empty
        Else
            Me.m_sCultivar = CType(pDataRow("NOM_CULTIVAR"), String)
        End If
        '
        If pDataRow("ID_NOM") Is DBNull.Value Then
            Me.txtIdNom.Text = String.Empty
        Else
            ' The raw column value is assigned to Text through late-bound conversion to String.
            Me.txtIdNom.Text = pDataRow("ID_NOM")
        End If
        If pDataRow("ID_CULTIVAR") Is DBNull.Value Then
            Me.txtIdCultivar.Text = String.Empty
        Else
            Me.txtIdCultivar.Text = pDataRow("ID_CULTIVAR")
        End If
    End Sub
    ''' <summary>
    ''' Resolves the current selections to one table row and updates the identifier boxes,
    ''' m_iIDTaxon, m_sNomComplet, chkSensStrict and btnOk. Every combo handler calls it last, after
    ''' its refills.
    ''' </summary>
    Private Sub PopulateIds()
        '
        'Ajuster les valeurs pour les identifiants.
        '
        Try
            Dim sWhere As String
            Dim pDataRows() As DataRow
            '
            sWhere = Me.BuildWhereClause(Me.cmbFamille, "NOM_FAMILLE", True)
            sWhere = Me.BuildWhereClause(Me.cmbGenre, "NOM_GENRE", sWhere, True)
            sWhere = Me.BuildWhereClause(Me.cmbEspece, "NOM_ESPECE", sWhere, True)
            sWhere = Me.BuildWhereClause(Me.cmbSousEspece, "NOM_INFRA_SP", sWhere, True)
            sWhere = Me.BuildWhereClause(Me.cmbCultivar, "NOM_CULTIVAR", sWhere, True)
            ' The SENS condition applies only while the box is enabled: 215 when it is checked,
            ' null or 214 otherwise.
            If Me.chkSensStrict.Enabled Then
                If Me.chkSensStrict.Checked Then
                    sWhere = sWhere & " AND SENS=215"
                Else
                    sWhere = sWhere & " AND (SENS IS Null OR SENS=214 )"
                End If
            End If
            '
            pDataRows = modGlobalJALTERIA.TaxonomieDataTable.Select(sWhere)
            ' No match clears both identifier boxes and sets m_iIDTaxon to zero, which disables
            ' btnOk below.
            If pDataRows.Length = 0 Then
                txtIdNom.Text = String.Empty
                txtIdCultivar.Text = String.Empty
                Me.chkSensStrict.Enabled = False
                Me.m_iIDTaxon = 0
            Else
                Dim pDataRow As DataRow = pDataRows(0)
                ' Two matches whose first row has a SENS value are treated as a pair that differs
                ' by SENS. With SensStrict empty or "SensStrict", the row with 215 wins; otherwise
                ' the row with 214 wins. If neither row has the wanted value, the first row is
                ' kept. Three or more matches, or a null first SENS, also keep the first row.
                If pDataRows.Length = 2 AndAlso Not pDataRows(0)("SENS") Is DBNull.Value Then
                    If modGlobalJALTERIA.SensStrict = String.Empty Or _
                       modGlobalJALTERIA.SensStrict = "SensStrict" Then
                        If pDataRows(0)("SENS") = 215 Then
                            pDataRow = pDataRows(0)
                        ElseIf pDataRows(1)("SENS") = 215 Then
                            pDataRow = pDataRows(1)
                        End If
                    Else
                        If pDataRows(0)("SENS") = 214 Then
                            pDataRow = pDataRows(0)
                        ElseIf pDataRows(1)("SENS") = 214 Then
                            pDataRow = pDataRows(1)
                        End If
                    End If
                End If
                If pDataRow("ID_NOM") Is DBNull.Value Then
                    Me.txtIdNom.Text = String.Empty
                Else
                    Me.txtIdNom.Text = pDataRow("ID_NOM")
                End If
                If pDataRow("ID_CULTIVAR") Is DBNull.Value Then
                    Me.txtIdCultivar.Text = String.Empty
                Else
                    Me.txtIdCultivar.Text = pDataRow("ID_CULTIVAR")
                End If
                ' A null SENS leaves the check box's enabled state untouched. A non-null SENS
                ' enables the box, sets it to match the row, and refills the last two combos so
                ' that their SENS filter agrees.
                If pDataRow("SENS") Is DBNull.Value Then
                    m_bSensStrict = False
                Else
                    Me.chkSensStrict.Enabled = True
                    If pDataRow("SENS") = 215 Then
                        Me.m_bSensStrict = True
                        Me.chkSensStrict.Checked = True
                    Else
                        Me.m_bSensStrict = False
                        Me.chkSensStrict.Checked = False
                    End If
                    '
                    Me.PopulateSousEspeceCombo(False)
                    Me.PopulateCultivarCombo(False)
                End If
                ' ID_TAXON and NOM_COMPLET are cast directly, without a DBNull check.
                Me.m_iIDTaxon = CType(pDataRow("ID_TAXON"), Integer)
                Me.m_sNomComplet = CType(pDataRow("NOM_COMPLET"), String)
            End If
            If Me.m_iIDTaxon = 0 Then
                Me.btnOk.Enabled = False
            Else
                Me.btnOk.Enabled = True
            End If

        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Each Populate method filters on the other four combos but never on its own, so its list
    ''' shows every value still compatible with them. bAll True would add null-or-empty conditions
    ''' for unselected levels; every caller in this class passes False.
    ''' </summary>
    Private Sub PopulateFamilleCombo(ByVal bAll As Boolean)
        Try
            Dim pDataRows() As DataRow
            Dim sWhere As String = Me.BuildWhereClause(Me.cmbGenre, "NOM_GENRE", bAll)
            sWhere = Me.BuildWhereClause(Me.cmbEspece, "NOM_ESPECE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbSousEspece, "NOM_INFRA_SP", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbCultivar, "NOM_CULTIVAR", sWhere, bAll)
            ' An empty sWhere makes Select return every row, so the list holds all distinct
            ' families.
            pDataRows = Me.SelectDistinct(modGlobalJALTERIA.TaxonomieDataTable, sWhere, "NOM_FAMILLE")
            Me.PopulateCombo(Me.cmbFamille, pDataRows, "NOM_FAMILLE", Me.m_sFamille)
            If Me.m_sFamille = String.Empty Then
                Me.cmbFamille.SelectedItem = Nothing
            End If

        Catch ex As Exception
            ' Unlike the other Populate methods, errors here propagate to the calling handler,
            ' which shows its own message.
            Throw ex
        Finally
        End Try
    End Sub
    Private Sub PopulateGenreCombo(ByVal bAll As Boolean)
        Try
            Dim pDataRows() As DataRow
            Dim sWhere As String = Me.BuildWhereClause(Me.cmbFamille, "NOM_FAMILLE", bAll)
            sWhere = Me.BuildWhereClause(Me.cmbEspece, "NOM_ESPECE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbSousEspece, "NOM_INFRA_SP", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbCultivar, "NOM_CULTIVAR", sWhere, bAll)
            pDataRows = Me.SelectDistinct(modGlobalJALTERIA.TaxonomieDataTable, sWhere, "NOM_GENRE")
            Me.PopulateCombo(Me.cmbGenre, pDataRows, "NOM_GENRE", Me.m_sGenre)

        Catch ex As Exception
            ' The error is shown and swallowed, so the caller goes on to refill the next combo.
            Dim eAppExeption As New AppException(ex, "Impossible de remplir la liste des genres.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
        End Try
    End Sub
    Private Sub PopulateEspeceCombo(ByVal bAll As Boolean)
        Try
            Dim pDataRows() As DataRow
            Dim sWhere As String = Me.BuildWhereClause(Me.cmbFamille, "NOM_FAMILLE", bAll)
            sWhere = Me.BuildWhereClause(Me.cmbGenre, "NOM_GENRE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbSousEspece, "NOM_INFRA_SP", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbCultivar, "NOM_CULTIVAR", sWhere, bAll)
            pDataRows = Me.SelectDistinct(modGlobalJALTERIA.TaxonomieDataTable, sWhere, "NOM_ESPECE")
            Me.PopulateCombo(Me.cmbEspece, pDataRows, "NOM_ESPECE", Me.m_sEspece)

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de remplir la liste des espèces.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Also adds the SENS condition from chkSensStrict while the box is enabled, as PopulateIds
    ''' does. Only this list, the cultivar list and PopulateIds depend on the box.
    ''' </summary>
    Private Sub PopulateSousEspeceCombo(ByVal bAll As Boolean)
        Try
            Dim pDataRows() As DataRow
            Dim sWhere As String = Me.BuildWhereClause(Me.cmbFamille, "NOM_FAMILLE", bAll)
            sWhere = Me.BuildWhereClause(Me.cmbGenre, "NOM_GENRE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbEspece, "NOM_ESPECE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbCultivar, "NOM_CULTIVAR", sWhere, bAll)
            If Me.chkSensStrict.Enabled Then
                If Me.chkSensStrict.Checked Then
                    sWhere = sWhere & " AND SENS=215"
                Else
                    sWhere = sWhere & " AND (SENS IS Null OR SENS=214 )"
                End If
            End If
            '
            If sWhere.StartsWith(" AND ") Then sWhere = sWhere.Substring(5)
            ' When no combo added a condition, sWhere starts with the SENS condition's " AND ", so
            ' that five-character prefix is stripped before Select. For example, " AND SENS=215"
            ' becomes "SENS=215".
            pDataRows = Me.SelectDistinct(modGlobalJALTERIA.TaxonomieDataTable, sWhere, "NOM_INFRA_SP")
            Me.PopulateCombo(Me.cmbSousEspece, pDataRows, "NOM_INFRA_SP", Me.m_sSousEspece)

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de remplir la liste des sous-espèces.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Same as PopulateSousEspeceCombo, with the roles of NOM_INFRA_SP and NOM_CULTIVAR swapped.
    ''' </summary>
    Private Sub PopulateCultivarCombo(ByVal bAll As Boolean)
        Try
            Dim pDataRows() As DataRow
            Dim sWhere As String = Me.BuildWhereClause(Me.cmbFamille, "NOM_FAMILLE", bAll)
            sWhere = Me.BuildWhereClause(Me.cmbGenre, "NOM_GENRE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbEspece, "NOM_ESPECE", sWhere, bAll)
            sWhere = Me.BuildWhereClause(Me.cmbSousEspece, "NOM_INFRA_SP", sWhere, bAll)
            If Me.chkSensStrict.Enabled Then
                If Me.chkSensStrict.Checked Then
                    sWhere = sWhere & " AND SENS=215"
                Else
                    sWhere = sWhere & " AND (SENS IS Null OR SENS=214 )"
                End If
            End If
            '
            If sWhere.StartsWith(" AND ") Then sWhere = sWhere.Substring(5)
            pDataRows = Me.SelectDistinct(modGlobalJALTERIA.TaxonomieDataTable, sWhere, "NOM_CULTIVAR")
            Me.PopulateCombo(Me.cmbCultivar, pDataRows, "NOM_CULTIVAR", Me.m_sCultivar)

        Catch ex As Exception
            Dim eAppExeption As New AppException(ex, "Impossible de remplir la liste des cultivars.")
            eAppExeption.ShowMsg(Me.Name)
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the item list from distinct rows, writing DBNull as an empty entry, then restores
    ''' sSelected if it is still listed. sSelected is ByRef, so passing a field such as m_sGenre
    ''' lets this method overwrite the stored choice when it auto-selects or clears.
    ''' </summary>
    Private Sub PopulateCombo(ByVal cmbCombo As ComboBox, ByVal pDataRows() As DataRow, ByVal sColumnName As String, ByRef sSelected As String)
        Dim pDataRow As DataRow
        Try
            cmbCombo.Items.Clear()
            '
            For Each pDataRow In pDataRows
                If pDataRow(sColumnName) Is DBNull.Value Then
                    cmbCombo.Items.Add("")
                Else
                    cmbCombo.Items.Add(pDataRow(sColumnName))
                End If
            Next
            ' Only cmbFamille gets a leading blank, the entry that lets
            ' cmbFamille_SelectedIndexChanged reset all levels. A single family therefore shows as
            ' two items, which the ElseIf below selects.
            If cmbCombo.Name = "cmbFamille" Then
                cmbCombo.Items.Insert(0, "")
                If Not sSelected = String.Empty And cmbCombo.Items.Contains(sSelected) Then
                    cmbCombo.SelectedItem = sSelected
                ElseIf cmbCombo.Items.Count = 2 And cmbCombo.Items(0) = String.Empty Then
                    cmbCombo.SelectedItem = cmbCombo.Items(1)
                    sSelected = cmbCombo.Items(1)
                Else
                    cmbCombo.SelectedItem = Nothing
                    cmbCombo.Text = String.Empty
                    sSelected = String.Empty
                End If

            Else
                If Not sSelected = String.Empty And cmbCombo.Items.Contains(sSelected) Then
                    cmbCombo.SelectedItem = sSelected
                ElseIf cmbCombo.Items.Count = 1 Then
                    cmbCombo.SelectedItem = cmbCombo.Items(0)
                    sSelected = cmbCombo.Items(0)
                Else
                    cmbCombo.SelectedItem = Nothing
                    cmbCombo.Text = String.Empty
                    sSelected = String.Empty
                End If
            End If
            '
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Treats Nothing and DBNull alike as no choice and returns String.Empty. Because PopulateCombo
    ''' stores nulls as "", a blank entry also yields an empty result.
    ''' </summary>
    Private Function SelectedItem(ByVal cmbCombo As ComboBox) As String
        '
        'Retourner la sélection du combo.
        '
        Try
            If cmbCombo.SelectedItem Is Nothing Then
                Return String.Empty
            ElseIf TypeOf cmbCombo.SelectedItem Is DBNull Then
                Return String.Empty
            Else
                Return CType(cmbCombo.SelectedItem, String)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns one condition for a single combo. A selected value gives an exact match with quotes
    ''' doubled, so d'Or becomes NOM_GENRE='d''Or'. Nothing or a blank selection gives a
    ''' null-or-empty test when bAddEmpty is set, and otherwise an empty string, meaning no
    ''' constraint.
    ''' </summary>
    Private Function BuildWhereClause(ByVal cmbCombo As ComboBox, _
                                           ByVal sColumnName As String, _
                                           ByVal bAddEmpty As Boolean) As String
        '
        'Créer la clause where.
        '
        Dim sWhere As String = String.Empty

        If Not cmbCombo.SelectedItem Is Nothing Then
            If TypeOf cmbCombo.SelectedItem Is DBNull Or _
               cmbCombo.SelectedItem = String.Empty Then
                If bAddEmpty Then
                    sWhere = "(" & sColumnName & " IS Null OR " & sColumnName & "= '' )"
                End If
            Else
                sWhere = sColumnName & "='" & cmbCombo.SelectedItem.Replace("'", "''") & "'"
            End If
        ElseIf bAddEmpty Then
            sWhere = "(" & sColumnName & " IS Null OR " & sColumnName & "= '' )"
        End If
        '
        Return sWhere
    End Function
    ''' <summary>
    ''' Appends to sBeginWhereClause, inserting " AND " only when the prefix is not empty, so an
    ''' empty prefix never gets a leading AND. For example, prefix NOM_FAMILLE='F' with genre G
    ''' gives NOM_FAMILLE='F' AND NOM_GENRE='G'. With nothing to add, it returns the prefix
    ''' unchanged.
    ''' </summary>
    Private Function BuildWhereClause(ByVal cmbCombo As ComboBox, _
                                      ByVal sColumnName As String, _
                                      ByVal sBeginWhereClause As String, _
                                      ByVal bAddEmpty As Boolean) As String
        '
        'Créer la clause where.
        '
        Dim sWhere As String = String.Empty

        If Not cmbCombo.SelectedItem Is Nothing Then
            If TypeOf cmbCombo.SelectedItem Is DBNull Or _
                cmbCombo.SelectedItem = String.Empty Then
                If bAddEmpty Then
                    If Not sBeginWhereClause = String.Empty Then
                        sWhere = sBeginWhereClause & " AND "
                    End If
                    sWhere = sWhere & "(" & sColumnName & " IS Null OR " & sColumnName & "= '')"
                Else
                    sWhere = sBeginWhereClause
                End If
            Else
                If Not sBeginWhereClause = String.Empty Then
                    sWhere = sBeginWhereClause & " AND "
                End If
                sWhere = sWhere & sColumnName & "='" & cmbCombo.SelectedItem.Replace("'", "''") & "'"
            End If
        ElseIf bAddEmpty Then
            If Not sBeginWhereClause = String.Empty Then
                sWhere = sBeginWhereClause & " AND "
            End If
            sWhere = sWhere & "(" & sColumnName & " IS Null OR " & sColumnName & "= '')"
        Else
            sWhere = sBeginWhereClause
        End If
        '
        Return sWhere
    End Function
    ''' <summary>
    ''' Fills modGlobalJALTERIA.TaxonomieDataTable with the TAXONOMIE table through the ESRI OLE DB
    ''' provider. The connection string is built from the workspace's properties and differs for a
    ''' remote database workspace and for any other type.
    ''' </summary>
    Private Sub LoadTable(ByVal pWorkspace As IWorkspace, _
                          ByVal pDataset As ESRI.ArcGIS.Geodatabase.IDataset)
        Cursor.Current = Cursors.WaitCursor
        Dim pConnection As OleDb.OleDbConnection = Nothing
        Dim Server, Instance, User, Password, Version As String
        Try
            Dim pDataAdapter As New OleDb.OleDbDataAdapter
            Dim bConnected As Boolean = False
            '
            'Initialiser la connection.
            '
            Dim pPropSet As IPropertySet = pWorkspace.ConnectionProperties
            Dim Key, Value As System.Object
            ' GetAllProperties returns parallel arrays of names and values, which the loops below
            ' index together.
            pPropSet.GetAllProperties(Key, Value)
            '
            'Ajouter le datatable à la base.
            '
            If pWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                Dim i As Integer
                For i = 0 To pPropSet.Count - 1
                    ' UCase makes the property names match regardless of their case; properties
                    ' other than these four are ignored.
                    Select Case UCase(Key(i))
                        Case "SERVER" : Server = CType(Value(i), String)
                        Case "INSTANCE" : Instance = CType(Value(i), String)
                        Case "USER" : User = CType(Value(i), String)
                        Case "VERSION" : Version = CType(Value(i), String)
                    End Select
                Next
                ' The dialog repeats while Password is empty and the box was not left blank. A
                ' failed Open clears Password and relabels the dialog, so the loop asks again.
                ' Submitting an empty box sets bPasswordEmpty and ends the loop without
                ' connecting, so the method throws below.
                Dim bPasswordEmpty As Boolean = False
                Dim frmPassword As New frmPassword
                frmPassword.FormLoad(Me)
                frmPassword.Text = "Entrer le mot de passe pour la connexion SDE"
                Do
                    Cursor.Current = Cursors.Default
                    frmPassword.ShowDialog(Me)
                    If Not frmPassword.txtPassword.Text = String.Empty Then
                        Password = frmPassword.txtPassword.Text
                    Else
                        bPasswordEmpty = True
                    End If
                    Cursor.Current = Cursors.WaitCursor

                    If Not bPasswordEmpty Then
                        Dim sConnection As String = "Provider=ESRI.GeoDB.OleDB.1;" & _
                                         "Location=" & Server & ";" & _
                                         "User Id=" & User & ";" & _
                                         "Password=" & Password & ";" & _
                                         "Instance=" & Instance & ";" & _
                                         "Version=" & Version & ";" & _
                                         "Extended Properties=" & _
                                         "workspacetype=esriCore.SdeWorkspaceFactory.1;" & _
                                         "Geometry=OBJECT;"
                        pConnection = _
                                New OleDb.OleDbConnection(sConnection)
                        ' The schema prefix is the part of the dataset name before its first dot,
                        ' so OWNER.PARCELS gives OWNER.TAXONOMIE. A name with no dot makes IndexOf
                        ' return -1 and Substring throw.
                        Dim sQuery As String = _
                            "SELECT * FROM " & pDataset.Name.Substring(0, pDataset.Name.IndexOf(".")) & ".TAXONOMIE"
                        pDataAdapter.SelectCommand = New OleDb.OleDbCommand(sQuery, pConnection)
                        Try
                            pConnection.Open()
                            bConnected = True
                        Catch bugConnection As Exception
                            Password = String.Empty
                            frmPassword.Text = "Mot de passe invalide, entrer un nouveau mot de passe"
                            frmPassword.txtPassword.Text = String.Empty
                        End Try
                    End If
                Loop While Password = String.Empty And bPasswordEmpty = False
                '
                frmPassword.Dispose()
                frmPassword = Nothing
            Else
                Dim sFileName As String = String.Empty
                Dim i As Integer
                For i = 0 To pPropSet.Count - 1
                    ' This builds name=value pairs, drops the trailing semicolon, drops the last
                    ' pair, and keeps the text after the first "=". For example, DATABASE=C:\a.mdb
                    ' and X=1 give "DATABASE=C:\a.mdb;X=1;", then "DATABASE=C:\a.mdb;X=1", then
                    ' "DATABASE=C:\a.mdb", then "C:\a.mdb". With a single property, there is no
                    ' last pair to drop.
                    sFileName += Key(i).ToString + "=" + Value(i) + ";"
                Next
                sFileName = sFileName.Substring(0, sFileName.Length - 1)
                If sFileName.LastIndexOf(";") >= 0 Then
                    sFileName = sFileName.Substring(0, sFileName.LastIndexOf(";"))
                End If
                sFileName = sFileName.Substring(sFileName.IndexOf("=") + 1)
                pConnection = _
                    New OleDb.OleDbConnection( _
                        "Provider=ESRI.GeoDB.OleDB.1;" & _
                        "Data Source=" & sFileName & ";" & _
                        "Extended Properties=" & _
                        "workspacetype=esriDataSourcesGDB.AccessWorkspaceFactory.1;" & _
                        "Geometry=WKB;")
                Dim sQuery As String = _
                        "SELECT * FROM TAXONOMIE WHERE ID_TAXON"
                pDataAdapter.SelectCommand = New OleDb.OleDbCommand(sQuery, pConnection)
                ' Open is not retried on this path; a failure goes straight to the Catch and up to
                ' FormLoad.
                pConnection.Open()
                bConnected = True
            End If
            '
            'Récupérer les données.
            '
            If bConnected Then
                ' A new DataTable replaces the previous one before Fill, so an empty cached table
                ' from an earlier call is discarded.
                modGlobalJALTERIA.TaxonomieDataTable = New DataTable("TAXONOMIE")
                pDataAdapter.Fill(modGlobalJALTERIA.TaxonomieDataTable)
            Else
                Throw New Exception("La table TAXONOMIE n'a pas été initialisée.")
            End If

        Catch ex As Exception
            Throw ex
        Finally
            '
            'Fermer la connection.
            '
            If Not pConnection Is Nothing AndAlso _
                pConnection.State = ConnectionState.Open Then
                ' Runs whether or not Fill succeeded. The adapter leaves a connection open if it
                ' was already open before Fill, so it is closed here explicitly.
                pConnection.Close()
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Selects the matching rows sorted on sFieldName, then keeps a value only when it differs from
    ''' the last kept one. This works because equal values are adjacent after sorting: sorted A, A,
    ''' B gives rows A and B, and repeated nulls collapse into one row through ColumnEqual.
    ''' </summary>
    Private Function SelectDistinct(ByVal pSourceTable As DataTable, _
                                    ByVal sWhereClause As String, _
                                    ByVal sFieldName As String) As DataRow()
        '
        'Retourner un jeu distinct de valeur pour une clause where pour un champs.
        '
        Dim pTargetTable As DataTable = New DataTable("TEMP_TABLE")
        ' The single column copies the source column's type, so values are added without
        ' conversion.
        pTargetTable.Columns.Add(sFieldName, pSourceTable.Columns(sFieldName).DataType)
        ' Nothing marks the start and differs from DBNull.Value, so the first row is always added,
        ' even when its value is null.
        Dim sLastValue As Object = Nothing
        Dim pDataRows() As DataRow = pSourceTable.Select(sWhereClause, sFieldName)
        For Each dr As DataRow In pDataRows
            If sLastValue Is Nothing OrElse Not ColumnEqual(sLastValue, dr(sFieldName)) Then
                sLastValue = dr(sFieldName)
                pTargetTable.Rows.Add(New Object() {sLastValue})
            End If
        Next
        ' The returned rows belong to the temporary table and hold only the sFieldName column,
        ' which is all PopulateCombo reads.
        pDataRows = pTargetTable.Select()
        Return pDataRows
    End Function
    ''' <summary>
    ''' Treats two nulls as equal and a null paired with a value as unequal, so SelectDistinct can
    ''' pass database nulls without calling Equals on them.
    ''' </summary>
    Private Function ColumnEqual(ByVal A As Object, ByVal B As Object) As Boolean
        '
        'Comparer les valeurs d'un champs.
        '
        If IsDBNull(A) AndAlso _
           IsDBNull(B) Then
            Return True ' Both are DBNull.Value.
        End If
        If IsDBNull(A) OrElse _
           IsDBNull(B) Then
            Return False ' Only one is DBNull.Value.
        End If
        Return A.Equals(B) ' Value type standard comparison
    End Function
End Class
End Namespace
