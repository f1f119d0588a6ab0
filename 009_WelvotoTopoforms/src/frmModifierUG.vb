' A WinForms dialog that edits which trees are attached to one management unit (UG) feature, using
' three list views: currently associated, present in the perimeter but unattached, and detached.
' On load it reads the active UG_ARBRE links and the trees lying within the UG shape, then fills
' the lists; a tree's background colour records its state. The move buttons shift items between
' lists under colour rules, and the flash button highlights the selected features' shapes on the
' map. On OK, inside one edit operation, detached trees get an end date, newly attached trees get
' new link rows, and the UG feature's counters are updated. The caller must set Application,
' FeatUG and FLUG before the form loads, because Load dereferences all three.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.Mask

Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry


Public Class frmModifierUG

    'Constantes Win32 utiles pour l'utilisation de la forme comme feuille modal d'ArcGIS
    Private Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hwnd As Int32, ByVal nIndex As Int32, ByVal dwNewLong As Int32) As Int32
    ''' <summary>
    ''' On 64-bit processes window handles are pointer-sized, so Load calls this variant there and
    ''' SetWindowLong otherwise.
    ''' </summary>
    Private Declare Function SetWindowLongPtr Lib "user32" Alias "SetWindowLongPtrA" (ByVal hwnd As IntPtr, ByVal nIndex As Int32, ByVal dwNewLong As IntPtr) As IntPtr
    ''' <summary>
    ''' Index passed to SetWindowLong(Ptr) to replace the form's owner window; Load sets it to the
    ''' ArcMap main window so the dialog stays above it.
    ''' </summary>
    Private Const GWL_HWNDPARENT As Integer = -8

    ''' <summary>
    ''' Host application; its hWnd becomes the owner of this form during Load.
    ''' </summary>
    Private m_pApplication As IApplication
    ''' <summary>
    ''' UG feature being edited; supplies the ID used in every UG_ARBRE query, the shape for the
    ''' spatial search, and receives the updated counters on OK.
    ''' </summary>
    Private m_pFeatUG As IFeature
    ''' <summary>
    ''' Layer holding FeatUG; its feature class is used to find field indexes and to reach the
    ''' workspace edited on OK.
    ''' </summary>
    Private m_pFLUG As IFeatureLayer

    Public Property Application() As IApplication
        Get
            Return m_pApplication
        End Get
        Set(ByVal Value As IApplication)
            m_pApplication = Value
        End Set
    End Property
    Public Property FeatUG() As IFeature
        Get
            Return Me.m_pFeatUG
        End Get
        Set(ByVal Value As IFeature)
            m_pFeatUG = Value
        End Set
    End Property
    Public Property FLUG() As IFeatureLayer
        Get
            Return Me.m_pFLUG
        End Get
        Set(ByVal Value As IFeatureLayer)
            m_pFLUG = Value
        End Set
    End Property

    ''' <summary>
    ''' Persists the window position under the application name, matching the InitializePosition
    ''' call in Load.
    ''' </summary>
    Private Sub frmModifierUG_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        'Sauvegarde la position de la fenêtre
        Dim pPosClass As FormClassMng

        pPosClass = New FormClassMng(Me, ResMan.GetString("IDS_APPLICATION_NAME"))
        pPosClass.SavePosition()
    End Sub
    Private Sub frmModifierUG_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The wait cursor stays until the Finally block resets it, whether loading succeeds or
        ' fails.
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
        ' Declared outside Try so the Finally block can release whichever cursor is still open.
        Dim pOrigFCursor As IFeatureCursor = Nothing
        Try
            Dim pFormClass As FormClassMng

            pFormClass = New FormClassMng(Me, ResMan.GetString("IDS_APPLICATION_NAME"))
            pFormClass.InitializePosition()

            ' IntPtr.Size is 8 only in a 64-bit process, which selects the pointer-sized API.
            If IntPtr.Size = 8 Then
                SetWindowLongPtr(Me.Handle, GWL_HWNDPARENT, CType(m_pApplication.hWnd, System.IntPtr))
            Else
                SetWindowLong(Me.Handle.ToInt32, GWL_HWNDPARENT, CInt(m_pApplication.hWnd))
            End If

            Dim pFCUG As IFeatureClass
            ' Field indexes are looked up by the source column names mapped in the engine dataset,
            ' so the logical names UG, ID_UG and NOM may differ from the real field names.
            pFCUG = m_pFLUG.FeatureClass

            Dim pTblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            Dim pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            Dim pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            Dim pTblTaxon As Welvoto.Topoforms.Engine.ESRI.Data.ITable
            Dim pFLArbre As IFeatureLayer
            Dim pFCArbre As IFeatureClass

            pTblUG = Extension.Workspace.Dataset.Tables.Item("UG")
            Dim iFldUG_ID As Integer = pFCUG.FindField(pTblUG.Column("ID_UG").SourceColumnName)
            Dim iFldUG_Nom As Integer = pFCUG.FindField(pTblUG.Column("NOM").SourceColumnName)

            pTblUGArbre = Extension.Workspace.Dataset.Tables.Item("UG_ARBRE")

            pTblArbre = Extension.Workspace.Dataset.Tables.Item("ARBRE")
            ' The tree feature class is reached through the map layer whose name matches the ARBRE
            ' table's source name.
            pFLArbre = Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.GetLayer(pTblArbre.SourceName)
            pFCArbre = pFLArbre.FeatureClass
            Dim iFldArbre_ID As Integer = pFCArbre.FindField(pTblArbre.Column("ID_ARBRE").SourceColumnName)
            Dim iFldArbre_IDTAXON As Integer = pFCArbre.FindField(pTblArbre.Column("ID_TAXON").SourceColumnName)

            pTblTaxon = Extension.Workspace.Dataset.Tables.Item("TAXONOMIE")

            Me.lblNomUG.Text = "Nom de l'UG : " & m_pFeatUG.Value(iFldUG_Nom)

            Dim listArbresAssocies As List(Of String)
            Dim listArbresSpatial As List(Of String)
            Dim listArbresPresents As List(Of String)

            ' Both helpers throw AppException on failure, which the first Catch below shows as is.
            listArbresAssocies = GetArbresAssocies(pTblUGArbre, iFldUG_ID)
            listArbresSpatial = GetArbresSpatial(pTblArbre, pFCArbre, iFldArbre_ID)

            ' Present trees are those inside the perimeter and not yet associated; for example,
            ' associated {1,2} and spatial {2,3} give present {3}.
            listArbresPresents = New List(Of String)

            For Each arbreID As String In listArbresSpatial
                If Not listArbresAssocies.Contains(arbreID) Then
                    listArbresPresents.Add(arbreID)
                End If
            Next

            Dim pQFSearch As IQueryFilter
            pQFSearch = New QueryFilterClass
            ' Skipped when empty, since "in ()" would be an invalid clause; IDs are joined without
            ' quotes, so they are inserted as bare literals.
            If listArbresAssocies.Count > 0 Then
                pQFSearch.WhereClause = pTblArbre.Column("ID_ARBRE").SourceColumnName & " in (" & String.Join(",", listArbresAssocies.ToArray) & ")"
                ' Search with recycling False returns a distinct feature object per row, which
                ' matters because each feature is kept in an item's Tag.
                pOrigFCursor = pFCArbre.Search(pQFSearch, False)
            End If

            Dim pFOrig As IFeature
            Dim pLVI As ListViewItem
            Dim pArbreTaxons() As Welvoto.Topoforms.Engine.Data.IRow

            ' Associated trees get default colour, or LightPink when they are linked but not
            ' within the perimeter; in the example above tree 1 turns pink and tree 2 keeps the
            ' default.
            If Not (pOrigFCursor Is Nothing) Then
                pFOrig = pOrigFCursor.NextFeature
                Do While Not (pFOrig Is Nothing)
                    pLVI = Me.lsvAssocies.Items.Add(pFOrig.Value(iFldArbre_ID))
                    ' The first matching taxonomy row supplies the full name shown in the second
                    ' column.
                    pArbreTaxons = pTblTaxon.Select("ID_TAXON=" & pFOrig.Value(iFldArbre_IDTAXON))
                    pLVI.SubItems.Add(pArbreTaxons(0).Item("NOM_COMPLET"))
                    If Not (listArbresSpatial.Contains(pFOrig.Value(iFldArbre_ID))) Then 'si l'arbre est associé mais pas dans le périmètre
                        pLVI.BackColor = Color.LightPink
                    End If
                    ' The Tag keeps the feature so the flash button can read its shape later.
                    pLVI.Tag = pFOrig
                    pFOrig = pOrigFCursor.NextFeature
                Loop
            End If

            If listArbresPresents.Count > 0 Then
                pQFSearch.WhereClause = pTblArbre.Column("ID_ARBRE").SourceColumnName & " in (" & String.Join(",", listArbresPresents.ToArray) & ")"
                ' The first cursor is released before being replaced so it is not left open; the
                ' Finally block then only has to release the last one.
                If pOrigFCursor IsNot Nothing Then
                    If Marshal.IsComObject(pOrigFCursor) Then Marshal.ReleaseComObject(pOrigFCursor)
                    pOrigFCursor = Nothing
                End If
                pOrigFCursor = pFCArbre.Search(pQFSearch, False)

                If Not (pOrigFCursor Is Nothing) Then
                    pFOrig = pOrigFCursor.NextFeature
                    Do While Not (pFOrig Is Nothing)
                        pLVI = Me.lsvPresents.Items.Add(pFOrig.Value(iFldArbre_ID))
                        pArbreTaxons = pTblTaxon.Select("ID_TAXON=" & pFOrig.Value(iFldArbre_IDTAXON))
                        pLVI.SubItems.Add(pArbreTaxons(0).Item("NOM_COMPLET"))
                        pLVI.Tag = pFOrig
                        pFOrig = pOrigFCursor.NextFeature
                    Loop
                End If
            End If

        Catch appEx As AppException
            ' AppException is already worded for the user, so it is shown directly; any other
            ' exception is wrapped with a load-specific message.
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim appEx As New AppException(ex, "Une erreur s'est produite lors du chargement du formulaire.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            ' Releasing the COM cursor explicitly frees the underlying geodatabase cursor without
            ' waiting for garbage collection.
            If pOrigFCursor IsNot Nothing Then
                If Marshal.IsComObject(pOrigFCursor) Then Marshal.ReleaseComObject(pOrigFCursor)
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Only LightBlue items, i.e. trees moved into Associated during this session and not yet
    ''' saved, can go back to Present; previously linked trees keep their colour and are ignored.
    ''' </summary>
    Private Sub btnAssociesToPresents_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAssociesToPresents.Click
        Try

            ' With a selection only selected items move; with none, every eligible item moves.
            If Me.lsvAssocies.SelectedItems.Count > 0 Then
                ' Iterates over a copy because MoveListItem removes items from the collection
                ' being enumerated.
                For Each LI As ListViewItem In New ArrayList(Me.lsvAssocies.SelectedItems)
                    'Déplace seulement si c'est un arbre issu du périmètre spatial
                    If LI.BackColor = Color.LightBlue Then
                        MoveListItem(Me.lsvAssocies, Me.lsvPresents, LI, Color.White)
                    End If
                Next
            Else
                For Each LI As ListViewItem In New ArrayList(Me.lsvAssocies.Items)
                    'Déplace seulement si c'est un arbre issu du périmètre spatial
                    If LI.BackColor = Color.LightBlue Then
                        MoveListItem(Me.lsvAssocies, Me.lsvPresents, LI, Color.White)
                    End If
                Next
            End If
            ' Clears the selection in the destination list, including the items just moved into
            ' it.
            Me.lsvPresents.SelectedItems.Clear()
        Catch appEx As AppException
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim appEx As New AppException(ex, "Une erreur s'est produite lors du déplacements des arbres associés vers présents.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try
    End Sub

    ''' <summary>
    ''' Any present tree may be moved; it is marked LightBlue, which is the colour btnOK_Click uses
    ''' to create a new UG_ARBRE link.
    ''' </summary>
    Private Sub btnPresentsToAssocies_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnPresentsToAssocies.Click
        Try

            If Me.lsvPresents.SelectedItems.Count > 0 Then
                For Each LI As ListViewItem In New ArrayList(Me.lsvPresents.SelectedItems)
                    MoveListItem(Me.lsvPresents, Me.lsvAssocies, LI, Color.LightBlue)
                Next
            Else
                For Each LI As ListViewItem In New ArrayList(Me.lsvPresents.Items)
                    MoveListItem(Me.lsvPresents, Me.lsvAssocies, LI, Color.LightBlue)
                Next
            End If
            ' Clears the selection in Associated, including the items just moved into it.
            Me.lsvAssocies.SelectedItems.Clear()
        Catch appEx As AppException
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch eEx As Exception
            Dim appEx As New AppException(eEx, "Une erreur s'est produite lors du déplacements des arbres présents vers associés.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try
    End Sub

    ''' <summary>
    ''' Collects the shapes of selected items from all three lists and flashes them together on the
    ''' map.
    ''' </summary>
    Private Sub btnFlash_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFlash.Click
        Dim origCursor As System.Windows.Forms.Cursor

        Try
            ' The current cursor is saved so the Finally block can restore it instead of forcing
            ' the default.
            origCursor = System.Windows.Forms.Cursor.Current
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            ' Lets the UI process pending messages so the wait cursor is shown before the map work
            ' starts.
            System.Windows.Forms.Application.DoEvents()

            ' Uses non-short-circuit And, so all three counts are read; the message appears only
            ' when nothing is selected anywhere.
            If Me.lsvAssocies.SelectedItems.Count = 0 And Me.lsvPresents.SelectedItems.Count = 0 And Me.lsvSupprimes.SelectedItems.Count = 0 Then
                InfoMsgBox.Show("Aucun objet sélectionné dans les listes.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            Dim flash As clsMapFlashing
            flash = New clsMapFlashing(ArcMAP)

            'Met en évidence les entités sélectionnées dans ArcMap.
            Dim li As ListViewItem
            Dim pFeature As IFeature

            ' Every Tag holds the IFeature stored during Load, so the cast relies on items only
            ' ever coming from Load and MoveListItem.
            For Each li In Me.lsvAssocies.SelectedItems
                pFeature = CType(li.Tag, IFeature)
                flash.ShapeCollection.Add(pFeature.Shape)
            Next

            For Each li In Me.lsvPresents.SelectedItems
                pFeature = CType(li.Tag, IFeature)
                flash.ShapeCollection.Add(pFeature.Shape)
            Next

            For Each li In Me.lsvSupprimes.SelectedItems
                pFeature = CType(li.Tag, IFeature)
                flash.ShapeCollection.Add(pFeature.Shape)
            Next

            ' Refresh is called after flashing to redraw the map display.
            flash.FlashObjects()
            flash.Refresh()

        Catch ex As Exception
            Dim appEx As New AppException(ex, "Une erreur s'est produite lors la mise en évidence des entités sélectionnées.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            System.Windows.Forms.Cursor.Current = origCursor
        End Try
    End Sub

    ''' <summary>
    ''' Only LightPink items, linked trees lying outside the perimeter, can be detached; they turn
    ''' White in the Deleted list.
    ''' </summary>
    Private Sub btnAssociesToSupprimes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAssociesToSupprimes.Click
        Try

            If Me.lsvAssocies.SelectedItems.Count > 0 Then
                For Each LI As ListViewItem In New ArrayList(Me.lsvAssocies.SelectedItems)
                    ' Items with default colour (linked and inside the perimeter) and LightBlue
                    ' items (pending links) are skipped here.
                    If LI.BackColor = Color.LightPink Then
                        MoveListItem(Me.lsvAssocies, Me.lsvSupprimes, LI, Color.White)
                    End If
                Next
            Else
                For Each LI As ListViewItem In New ArrayList(Me.lsvAssocies.Items)
                    If LI.BackColor = Color.LightPink Then
                        MoveListItem(Me.lsvAssocies, Me.lsvSupprimes, LI, Color.White)
                    End If
                Next
            End If
            Me.lsvSupprimes.SelectedItems.Clear()
        Catch appEx As AppException
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim appEx As New AppException(ex, "Une erreur s'est produite lors du déplacements des arbres associés vers supprimés.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try
    End Sub

    ''' <summary>
    ''' Any detached tree may be restored; it goes back as LightPink, so it is again a linked tree
    ''' outside the perimeter and is not ended on OK.
    ''' </summary>
    Private Sub btnSupprimesToAssocies_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSupprimesToAssocies.Click
        Try

            If Me.lsvSupprimes.SelectedItems.Count > 0 Then
                For Each LI As ListViewItem In New ArrayList(Me.lsvSupprimes.SelectedItems)
                    MoveListItem(Me.lsvSupprimes, Me.lsvAssocies, LI, Color.LightPink)
                Next
            Else
                For Each LI As ListViewItem In New ArrayList(Me.lsvSupprimes.Items)
                    MoveListItem(Me.lsvSupprimes, Me.lsvAssocies, LI, Color.LightPink)
                Next
            End If
            Me.lsvAssocies.SelectedItems.Clear()
        Catch appEx As AppException
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim appEx As New AppException(ex, "Une erreur s'est produite lors du déplacements des arbres supprimés vers associés.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        End Try
    End Sub

    ''' <summary>
    ''' Validates the lists, writes the link changes in one edit operation, updates the UG feature,
    ''' then closes the form.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim EditActive As Boolean

        Dim pCursor As ICursor = Nothing

        ' The workspace of the UG feature class is the one edited; the UG_ARBRE table is written
        ' through the same edit operation.
        Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset = Me.FLUG.FeatureClass
        Dim pWorkspaceEdit As IWorkspaceEdit = pDataset.Workspace

        ' Tracks whether an edit operation is open so the Catch blocks abort only an operation
        ' that was actually started.
        EditActive = False

        Try
            Dim msgComp As String = String.Empty

            ' The warnings are built into one message, one sentence per condition, joined by a
            ' line break.
            If Me.lsvPresents.Items.Count > 0 Then
                msgComp = "Attention, la liste des arbres présents contient encore des arbres qui sont contenus dans le périmètre de l'UG mais ne seront pas attachés à celle-ci."
            End If

            ' Exit For stops at the first LightPink item, since one is enough to trigger the
            ' warning.
            For Each li As ListViewItem In Me.lsvAssocies.Items
                If li.BackColor = Color.LightPink Then
                    If msgComp <> String.Empty Then
                        msgComp &= vbCrLf
                    End If
                    msgComp &= "La liste des arbres associés contient encore des arbres qui sont ne sont pas contenus dans le périmètre de l'UG et qui sont attachés à celle-ci."
                    Exit For
                End If
            Next

            ' The warning box has only an OK button, so saving continues whatever the user
            ' answers.
            If msgComp <> String.Empty Then
                InfoMsgBox.Show(msgComp, ResMan.GetString("IDS_MSG_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
            End If

            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

            'Demmare une session
            pWorkspaceEdit.StartEditOperation()
            EditActive = True

            ' Set when at least one link row is ended or created; only then is the UG feature
            ' itself rewritten.
            Dim bAddUG As Boolean = False


            'Ajoute la ligne dans la table de liaison UG_ARBRE
            Dim pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable = Extension.Workspace.Dataset.Tables.Item("UG")
            Dim pFCULG As IFeatureClass = Me.FLUG.FeatureClass

            ' FindField returns -1 for a missing field; the CREE indexes are checked before use,
            ' so those columns are written only when present.
            Dim iFld_UG_ID As Integer = pFCULG.FindField(pTblUG.Column("ID_UG").SourceColumnName)
            Dim iFld_UG_GeoMod As Integer = pFCULG.FindField(pTblUG.Column("GEOMETRIE_MODIFIEE").SourceColumnName)
            Dim iFld_UG_Cree As Integer = pFCULG.FindField(pTblUG.Column("CREE").SourceColumnName)
            Dim iFld_UG_NbArbre As Integer = pFCULG.FindField(pTblUG.Column("NB_ARBRE_PRESENT").SourceColumnName)

            Dim pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable = Extension.Workspace.Dataset.Tables.Item("UG_ARBRE")
            Dim pTUG_A As ESRI.ArcGIS.Geodatabase.ITable = pTblUGArbre.ESRITable
            Dim iFld_UG_Arbre_UGID As Integer = pTUG_A.FindField(pTblUGArbre.Column("ID_UG").SourceColumnName)
            Dim iFld_UG_Arbre_AID As Integer = pTUG_A.FindField(pTblUGArbre.Column("ID_ARBRE").SourceColumnName)
            Dim iFld_UG_Arbre_DtDebut As Integer = pTUG_A.FindField(pTblUGArbre.Column("DT_DEBUT_ATTACHEMENT").SourceColumnName)
            Dim iFld_UG_Arbre_DtFin As Integer = pTUG_A.FindField(pTblUGArbre.Column("DT_FIN_ATTACHEMENT").SourceColumnName)
            Dim iFld_UG_Arbre_Cree As Integer = pTUG_A.FindField(pTblUGArbre.Column("CREE").SourceColumnName)


            ' Every tree in the Deleted list is collected; their link rows are closed, not
            ' deleted.
            Dim listASupprimer As List(Of String)
            listASupprimer = New List(Of String)
            For Each LI As ListViewItem In Me.lsvSupprimes.Items
                listASupprimer.Add(LI.Text)
            Next

            If listASupprimer.Count > 0 Then
                Dim pQFSearch As IQueryFilter
                pQFSearch = New QueryFilterClass
                ' Only links of this UG for the listed trees are matched; for example UG 7 with
                ' trees 3 and 5 gives ID_UG=7 AND ID_ARBRE IN (3,5).
                pQFSearch.WhereClause = pTblUGArbre.Column("ID_UG").SourceColumnName & "=" & m_pFeatUG.Value(iFld_UG_ID) & _
                                        " AND " & pTblUGArbre.Column("ID_ARBRE").SourceColumnName & " IN (" & String.Join(",", listASupprimer.ToArray) & ")"
                pCursor = pTUG_A.Search(pQFSearch, False)

                If pCursor IsNot Nothing Then
                    Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pCursor.NextRow
                    Do While Not (pRow Is Nothing)
                        ' Setting the end date to today ends the attachment, so GetArbresAssocies
                        ' no longer returns this row, since it selects only rows whose end date is
                        ' null.
                        pRow.Value(iFld_UG_Arbre_DtFin) = Today
                        If iFld_UG_Arbre_Cree <> -1 Then
                            pRow.Value(iFld_UG_Arbre_Cree) = 1
                        End If

                        pRow.Store()
                        pRow = pCursor.NextRow
                        ' The flag is raised only when a matching row was actually stored.
                        bAddUG = True
                    Loop

                End If
            End If

            ' Only LightBlue items, those moved from Present in this session, get a new link row
            ' with today as start date and no end date.
            Dim listAAjouter As List(Of String)
            listAAjouter = New List(Of String)
            For Each LI As ListViewItem In Me.lsvAssocies.Items
                If LI.BackColor = Color.LightBlue Then
                    'Attache
                    Dim pRowBuff As ESRI.ArcGIS.Geodatabase.IRow = pTUG_A.CreateRow()
                    pRowBuff.Value(iFld_UG_Arbre_UGID) = m_pFeatUG.Value(iFld_UG_ID)
                    pRowBuff.Value(iFld_UG_Arbre_AID) = LI.Text
                    pRowBuff.Value(iFld_UG_Arbre_DtDebut) = Today
                    If iFld_UG_Arbre_Cree <> -1 Then
                        pRowBuff.Value(iFld_UG_Arbre_Cree) = 1
                    End If
                    pRowBuff.Store()
                    bAddUG = True
                End If
            Next

            ' GEOMETRIE_MODIFIEE is reset to 0 and NB_ARBRE_PRESENT becomes the number of items in
            ' Associated, which counts LightPink trees that remain linked.
            If bAddUG Then
                m_pFeatUG.Value(iFld_UG_GeoMod) = 0
                If iFld_UG_Cree <> -1 Then
                    m_pFeatUG.Value(iFld_UG_Cree) = 1
                End If
                'Synchronise le nombre d'arbre présents dans la table ug
                m_pFeatUG.Value(iFld_UG_NbArbre) = Me.lsvAssocies.Items.Count

                m_pFeatUG.Store()
            End If

            'Arrete l'édition 
            pWorkspaceEdit.StopEditOperation()
            ' Cleared after a successful stop so a later exception is not followed by an abort.
            EditActive = False

            ' The form closes only after a successful save; on error it stays open with the lists
            ' unchanged.
            Me.Close()

        Catch appEx As AppException
            ' Aborting the operation rolls back the row stores made since StartEditOperation.
            If EditActive = True Then
                pWorkspaceEdit.AbortEditOperation()
            End If
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            If EditActive = True Then
                pWorkspaceEdit.AbortEditOperation()
            End If
            Dim appEx As New AppException(ex, "Une erreur s'est produite lors de la validation du formulaire.")
            appEx.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            ' pCursor is set only when trees were detached; it is released here on every path.
            If pCursor IsNot Nothing Then
                If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            End If
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Closing without saving discards all list moves, since nothing is written until OK.
    ''' </summary>
    Private Sub btnAnnuler_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAnnuler.Click
        Me.Close()
    End Sub
    ''' <summary>
    ''' The item is removed first because a ListViewItem can belong to only one ListView at a time;
    ''' its colour is then set to mark its new state.
    ''' </summary>
    Private Sub MoveListItem(ByVal lsvOrig As ListView, ByVal lsvDest As ListView, ByVal listItem As ListViewItem, ByVal bColor As Color)
        lsvOrig.Items.Remove(listItem)
        listItem.BackColor = bColor
        lsvDest.Items.Add(listItem)
    End Sub
    ''' <summary>
    ''' Returns the tree IDs, as strings, of the active links of FeatUG; an empty list means the UG
    ''' has no active links.
    ''' </summary>
    Private Function GetArbresAssocies(ByVal pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal iFldUG_ID As Integer) As List(Of String)
        Dim pOrigFCursor As ICursor = Nothing
        Try
            Dim pTUG_A As ESRI.ArcGIS.Geodatabase.ITable
            pTUG_A = pTblUGArbre.ESRITable
            Dim iFld_UG_Arbre_UGID As Integer = pTUG_A.FindField(pTblUGArbre.Column("ID_UG").SourceColumnName)
            Dim iFld_UG_Arbre_AID As Integer = pTUG_A.FindField(pTblUGArbre.Column("ID_ARBRE").SourceColumnName)

            Dim pQFSearch As IQueryFilter
            pQFSearch = New QueryFilterClass
            ' iFldUG_ID is a field index on the UG feature class, used to read this UG's ID; a
            ' link is active while its end date is null.
            pQFSearch.WhereClause = pTblUGArbre.Column("ID_UG").SourceColumnName & "=" & m_pFeatUG.Value(iFldUG_ID) & _
                                    " AND " & pTblUGArbre.Column("DT_FIN_ATTACHEMENT").SourceColumnName & " IS NULL"

            Dim listAssocies As List(Of String)
            Dim pFOrig As ESRI.ArcGIS.Geodatabase.IRow
            listAssocies = New List(Of String)
            pOrigFCursor = pTUG_A.Search(pQFSearch, False)
            If Not (pOrigFCursor Is Nothing) Then
                pFOrig = pOrigFCursor.NextRow
                Do While Not (pFOrig Is Nothing)
                    ' Converting to string lets these IDs be compared with those from
                    ' GetArbresSpatial and joined into IN clauses.
                    listAssocies.Add(CStr(pFOrig.Value(iFld_UG_Arbre_AID)))
                    pFOrig = pOrigFCursor.NextRow
                Loop
            End If

            Return listAssocies
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produte lors de la récupération des arbres associés.")
        Finally
            If pOrigFCursor IsNot Nothing Then
                If Marshal.IsComObject(pOrigFCursor) Then Marshal.ReleaseComObject(pOrigFCursor)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the IDs of current trees of the active manager whose shape lies within the UG shape.
    ''' </summary>
    Private Function GetArbresSpatial(ByVal pTblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal pFCArbre As IFeatureClass, ByVal iFldArbre_ID As Integer) As List(Of String)
        Dim pOrigFCursor As IFeatureCursor = Nothing
        Try
            Dim sGestionnaire As String
            Dim sWhereClauseA As String
            Dim pOrigG As IGeometry
            Dim pOrigS_Feature As IFeature
            Dim pOrigS_Filter As ISpatialFilter
            Dim pQueryFilter As IQueryFilter

            Dim pFGeom As IGeometry
            Dim pFGeomRelOp As IRelationalOperator
            'Récupération de l'identifiant du gestionnaire courant
            sGestionnaire = Extension.Gestionnaire.GetCode

            'définition du filtre attributaire
            sWhereClauseA = pTblArbre.Column("ACTUEL").SourceColumnName & " =  1 AND " _
                            & pTblArbre.Column("CODE_GESTIONNAIRE").SourceColumnName & "='" & Replace(sGestionnaire, "'", "''") & "' AND " & pTblArbre.Column("ID_ARBRE").SourceColumnName & " is not null"

            'Récupération de la géométrie initiale 
            pOrigG = m_pFeatUG.Shape

            'Définition de la classe de filtre spatial
            pOrigS_Filter = New SpatialFilter

            ' The attribute clause keeps trees with ACTUEL = 1, the current manager's code and a
            ' non-null ID; quotes in the code are doubled, so ab'c becomes ab''c.
            With pOrigS_Filter
                .Geometry = pOrigG
                .GeometryField = pFCArbre.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .WhereClause = sWhereClauseA
            End With

            ' The spatial filter is passed through its IQueryFilter interface to Search.
            pQueryFilter = pOrigS_Filter

            Dim listPresents As List(Of String)
            listPresents = New List(Of String)

            ' The intersects search is a broad first pass; the Within test below keeps only trees
            ' fully inside the UG shape, so points on its boundary are excluded.
            pOrigFCursor = pFCArbre.Search(pQueryFilter, False)

            pOrigS_Feature = pOrigFCursor.NextFeature
            Do Until pOrigS_Feature Is Nothing

                ' Vérifie si le point est contenu dans la zone
                pFGeom = pOrigS_Feature.Shape
                pFGeomRelOp = pFGeom
                ' For example a tree lying exactly on the UG outline intersects the shape but is
                ' not within it, so it is not listed.
                If pFGeomRelOp.Within(pOrigG) Then
                    listPresents.Add(CStr(pOrigS_Feature.Value(iFldArbre_ID)))
                End If
                pOrigS_Feature = pOrigFCursor.NextFeature
            Loop

            Return listPresents

        Catch ex As Exception
            ' Wrapped as AppException so Load shows this message instead of its generic one.
            Throw New AppException(ex, "Une erreur s'est produite lors de la requête spatiale permettant de retrouver les arbres.")
        Finally
            If pOrigFCursor IsNot Nothing Then
                If Marshal.IsComObject(pOrigFCursor) Then Marshal.ReleaseComObject(pOrigFCursor)
            End If
        End Try
    End Function
End Class
