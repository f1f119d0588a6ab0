' Adds an ArcMap command that draws one square UG polygon around each tree point that has ACTUEL =
' 1 and the current manager code, and links each new UG to its tree in UG_ARBRE. OnClick finds the
' ARBRE, UG and UG_ARBRE tables and their layers, and builds the tree filter. It then takes either
' the union of the selected tree features or, after the user confirms, every matching tree, and
' passes a feature cursor to CreerAllUg. CreerAllUg reads the buffer size and UG type from TYPE_UG
' and opens one edit operation. For each tree that has no UG yet, it calls CreerUg (which fills
' diagnostic fields through CreerParamDendro) and then CreerLienUgArbre.
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms

Namespace ExtensionJALTERIA
''' <summary>
''' ArcMap command, exposed to COM under the fixed GUIDs below and registered in the ArcMap commands
''' category so it can be placed on a toolbar.
''' </summary>
<ComClass(UGArbreCreer.ClassId, UGArbreCreer.InterfaceId, UGArbreCreer.EventsId), _
ProgId("Welvoto.Topoforms.ExtensionJALTERIA.UGArbreCreer")> _
Public NotInheritable Class UGArbreCreer
    Inherits ESRI.ArcGIS.ADF.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "ff301242-cff2-4283-b655-b9b6d5258616"
    Public Const InterfaceId As String = "3e15439d-e6b7-46f3-9183-81029bf92e6d"
    Public Const EventsId As String = "1c695d1b-8290-4767-9e92-c76ac429bef6"
#End Region

#Region "COM Registration"
    ' Cette fonction est appelée pour enregistrer l'objet dans la "catégorie Mx" spécifique
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces are escapes in String.Format, so a GUID g gives the key
        ' HKEY_CLASSES_ROOT\CLSID\{g}.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    ' Cette fonction est appelée pour supprimer de la "catégorie Mx" spécifique l'enregistrement 
    ' de l'objet
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

#Region "Constructeur"
    ''' <summary>
    ''' Caption, tooltip, category and name come from resource strings, so the command's text
    ''' follows the loaded resources.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_category = ResMan.GetString("IDS_TLBUG_CATEGORY")
        m_caption = ResMan.GetString("IDS_TLB_CREERUGARBRE_CAPTION")
        m_message = ResMan.GetString("IDS_TLB_CREERUGARBRE_MESSAGE")
        m_toolTip = ResMan.GetString("IDS_TLB_CREERUGARBRE_TOOLTYPE")
        m_name = ResMan.GetString("IDS_TLB_CREERUGARBRE_NAME")

        'Chargement de la bitmap de la classe à partir des ressources avec protection en cas d'erreurs
        Try
            ' The icon is an embedded resource; if it is missing, the error is only traced and the
            ' command is still created with no bitmap.
            m_bitmap = New System.Drawing.Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.UGArbreCreer.bmp"))
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub
#End Region

    Private m_application As IApplication

    ''' <summary>
    ''' Enabled only when the JALTERIA extension is enabled and an edit session is open. CreerAllUg
    ''' needs that edit session to start its edit operation.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If modGlobalJALTERIA.Extension.State <> esriExtensionState.esriESEnabled Then Return False
            If Editor.EditState = esriEditState.esriStateEditing Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' ArcMap passes the application as the hook; OnClick later reads the active document from it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If Not hook Is Nothing Then
            m_application = CType(hook, IApplication)
        End If
    End Sub

    ''' <summary>
    ''' Runs the whole creation: gathers trees, asks for confirmation when nothing is selected,
    ''' creates the UGs, reports the count, then clears the map selection. AppException messages are
    ''' shown as they are; any other error is wrapped with the ERR_CREER_UGARBRE text.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim pCursor As ICursor = Nothing
        Dim pFC As IFeatureCursor = Nothing
        Try
            Dim tblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE")
            Dim tblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG")
            Dim tblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG_ARBRE")
            Dim pFLArbre() As IFeatureLayer
            ' More than one layer can show the ARBRE source, so the selection is gathered from all
            ' of them. The first layer's feature class is used for the unselected case.
            pFLArbre = GetLayers(tblArbre.SourceName)
            If pFLArbre Is Nothing OrElse pFLArbre.Length = 0 Then Throw New AppException(ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", tblArbre.SourceName))
            Dim pFLUG As IFeatureLayer = GetLayer(tblUG.SourceName)
            If pFLUG Is Nothing Then Throw New AppException(ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", tblUG.SourceName))

            'Pas de différents projets donc on prend le 1er de la liste
            Dim sCodeGest As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()
            Dim sCodeActeur As String = modGlobalJALTERIA.Extension.Acteur.GetCode()

            'Définition du QueryFilter pour ne sélectionner que les arbres valides pour la création d'ug
            Dim pQueryFilter As IQueryFilter = New QueryFilter
            ' Single quotes in the manager code are doubled for SQL, so a code A'B becomes 'A''B'.
            ' Trees with a null ID_ARBRE are excluded because the ID names and links the UG.
            pQueryFilter.WhereClause = tblArbre.Column("ACTUEL").SourceColumnName & " =  1 AND " & tblArbre.Column("CODE_GESTIONNAIRE").SourceColumnName & "='" & Replace(sCodeGest, "'", "''") & "' AND " & tblArbre.Column("ID_ARBRE").SourceColumnName & " is not null"

            'on recupere les arbres selectionnes
            Dim iSelSet As ISelectionSet = Nothing
            ' Unions the selection sets of every tree layer, so trees selected in any copy of the
            ' layer are all processed; layers with an empty selection are skipped.
            For i As Integer = 0 To pFLArbre.Length() - 1
                Dim pFSel As IFeatureSelection = pFLArbre(i)
                If pFSel.SelectionSet.Count > 0 Then
                    If iSelSet Is Nothing Then
                        iSelSet = pFSel.SelectionSet
                    Else
                        iSelSet.Combine(pFSel.SelectionSet, esriSetOperation.esriSetUnion, iSelSet)
                    End If
                End If
            Next

            'réalise l'UG sur les arbres sélectionnés en filtrant en fonction du code gestionnaire dans la requête
            Dim pSelSet As ISelectionSet = Nothing
            Dim pMxDoc As IMxDocument = CType(m_application.Document, IMxDocument)
            Dim pFClass As IFeatureClass = Nothing
            Dim iNbATraiter As Integer = 0

            If Not (iSelSet Is Nothing) AndAlso iSelSet.Count > 0 Then
                ' The where clause is applied inside the selection, so selected trees from another
                ' manager or no longer current are not processed.
                iSelSet.Search(pQueryFilter, False, pCursor)
                ' This count sets the progress bar maximum only; it does not decide which trees
                ' are handled.
                iNbATraiter = iSelSet.Count
                pFC = pCursor
            Else
                iNbATraiter = pFLArbre(0).FeatureClass.FeatureCount(pQueryFilter)
                ' With no selection, the user sees the count of all matching trees before the
                ' whole base is processed; Cancel leaves without changes.
                If InfoMsgBox.Show("Aucun arbre n'est sélectionné. La création des UG arbres sera effectuée sur toute la base (environ " & iNbATraiter & " arbres). Voulez-vous continuer ?", "Créer UG Arbre", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then Exit Sub

                pFC = pFLArbre(0).FeatureClass.Search(pQueryFilter, False)
            End If
            ' UgCreerType is set to Arbre only for the duration of the creation. It is reset to
            ' Autre both here and in the Finally block, so it returns to Autre even after an
            ' error.
            UgCreerType = enmUgCreerType.Arbre
            Dim myUg As Long = CreerAllUg(iNbATraiter, pFC, pFLArbre(0), tblArbre, pFLUG, tblUG, tblUGArbre, sCodeGest, sCodeActeur)
            ' The message picks singular or plural text; zero is reported when every matching tree
            ' already has a UG.
            If myUg = 0 Then
                InfoMsgBox.Show(ResMan.GetString("INF_AUCUNE_UG_CREEE"), "Créer UG Arbre", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            ElseIf myUg = 1 Then
                InfoMsgBox.Show(ResMan.GetString("INF_UNE_UG_CREEE"), "Créer UG Arbre", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            Else
                InfoMsgBox.Show(ResMan.GetString("INF_NB_UG_CREEE_").Replace("%0", CStr(myUg)), "Créer UG Arbre", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            End If
            pMxDoc.FocusMap.ClearSelection()
            pMxDoc.ActiveView.Refresh()
            UgCreerType = enmUgCreerType.Autre
        Catch ex As AppException
            ex.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Catch ex As Exception
            Dim ex2 As New AppException(ex, ResMan.GetString("ERR_CREER_UGARBRE"))
            ex2.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
        Finally
            UgCreerType = enmUgCreerType.Autre
            If Not pFC Is Nothing Then
                ' Cursors are COM objects; releasing them and forcing a collection frees the
                ' underlying database cursor now rather than at a later garbage collection.
                If Runtime.InteropServices.Marshal.IsComObject(pFC) Then Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
                pFC = Nothing
                GC.Collect() : GC.WaitForPendingFinalizers()
            End If
            If Not pCursor Is Nothing Then
                If Runtime.InteropServices.Marshal.IsComObject(pCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
                GC.Collect() : GC.WaitForPendingFinalizers()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of UGs created. Trees with a null ID, or that already appear in a UG's
    ''' ID_ARBRE field, are skipped and not counted.
    ''' </summary>
    Private Function CreerAllUg(ByVal iNbATraiter As Integer, ByVal pFC As IFeatureCursor, ByVal pFLArbre As IFeatureLayer, ByVal pTblArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal pFLUG As IFeatureLayer, ByVal pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal pTblUGArbre As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal sCodeGestionnaire As String, ByVal sCodeActeur As String) As Long
        ' pour afficher la barre de progression
        Dim pProgress As frmProgressBar = Nothing
        Dim pPreviousCursor As System.Windows.Forms.Cursor = Nothing

        Dim tblTypeUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("TYPE_UG")
        ' Exactly one TYPE_UG row with UG_ARBRE = 1 must exist for the manager. Zero or several
        ' rows stop the run before any edit starts, because the buffer and type code would be
        ' missing or ambiguous.
        Dim pRowsTypeUG = tblTypeUG.Select("UG_ARBRE=1 AND CODE_GESTIONNAIRE='" & Replace(sCodeGestionnaire, "'", "''") & "'", "", -1)
        If pRowsTypeUG.Length = 0 Then Throw New AppException(ResMan.GetString("ERR_NO_UGTYPEARBRE_").Replace("%0", sCodeGestionnaire))
        If pRowsTypeUG.Length > 1 Then Throw New AppException(ResMan.GetString("ERR_MANY_UGTYPEARBRE_").Replace("%0", sCodeGestionnaire))
        ' Half the side of the square UG, in map units; CreerUg adds and subtracts it from the
        ' tree's X and Y.
        Dim dUGBuffer As Double = CDbl(pRowsTypeUG(0).Item("BUFFER"))
        Dim pWkpEdit As IWorkspaceEdit
        Dim sCodeTypeUg As String = CStr(pRowsTypeUG(0).Item("CODE_TY_UG"))

        pPreviousCursor = System.Windows.Forms.Cursor.Current
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        pProgress = New frmProgressBar
        pProgress.Text = "Création des UG arbres "
        ' DoEvents lets the progress form paint and lets its cancel button be read while the loop
        ' runs on the UI thread.
        pProgress.Show()
        pProgress.Maximum = iNbATraiter
        System.Windows.Forms.Application.DoEvents()
        Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset = pFLArbre.FeatureClass
        pWkpEdit = pDS.Workspace
        Dim bEditing As Boolean = False

        Try
            ' All features and link rows go into one edit operation, so an error or a cancel
            ' undoes every UG made in this run, not only the last one. bEditing tells the Catch
            ' block whether there is an operation to abort.
            pWkpEdit.StartEditOperation()
            bEditing = True
            'Creation du buffer autour de chaque arbre

            Dim iNbCrees As Long = 0
            Dim iFldArbre_ID As Integer = pFLArbre.FeatureClass.FindField(pTblArbre.Column("ID_ARBRE").SourceColumnName)
            Dim iFldArbre_IDTaxon As Integer = pFLArbre.FeatureClass.FindField(pTblArbre.Column("ID_TAXON").SourceColumnName)

            ' Although named for the actor, this index is for the UG's ID_ARBRE column; CreerUg
            ' receives it as iIFldUG_IDArbre. The ID_ACTEUR index is iFldUG_ActeurID.
            Dim iFldUG_Acteur As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("ID_ARBRE").SourceColumnName)
            Dim iFldUG_CodeGest As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("CODE_GESTIONNAIRE").SourceColumnName)
            Dim iFldUG_CodeTypeUg As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("CODE_TY_UG").SourceColumnName)
            Dim iFldUG_Nom As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("NOM").SourceColumnName)
            Dim iFldUG_ActeurID As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("ID_ACTEUR").SourceColumnName)
            Dim iFldUG_NbPresent As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("NB_ARBRE_PRESENT").SourceColumnName)
            Dim iFldUG_NbCalcule As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("NB_CALCULE").SourceColumnName)
            Dim iFldUG_ID As Integer = pFLUG.FeatureClass.FindField(pTblUG.Column("ID_UG").SourceColumnName)

            Dim ITableUG_Arbre As ESRI.ArcGIS.Geodatabase.ITable = pTblUGArbre.ESRITable
            Dim iFldUGArbre_IDUG As Integer = ITableUG_Arbre.FindField(pTblUGArbre.Column("ID_UG").SourceColumnName)
            Dim iFldUGArbre_IDArbre As Integer = ITableUG_Arbre.FindField(pTblUGArbre.Column("ID_ARBRE").SourceColumnName)
            Dim iFldUGArbre_DtDebut As Integer = ITableUG_Arbre.FindField(pTblUGArbre.Column("DT_DEBUT_ATTACHEMENT").SourceColumnName)
            ' FindField returns -1 if CREE is absent from UG_ARBRE; CreerLienUgArbre then skips
            ' that field.
            Dim iFldUGArbre_Cree As Integer = ITableUG_Arbre.FindField(pTblUGArbre.Column("CREE").SourceColumnName)

            Dim pFeature As IFeature = pFC.NextFeature()
            While Not pFeature Is Nothing
                If Not TypeOf pFeature.Value(iFldArbre_ID) Is System.DBNull Then
                    pProgress.Title = "Traitement de l'arbre " & pFeature.Value(iFldArbre_ID)
                    pProgress.Increment(1)
                    System.Windows.Forms.Application.DoEvents()
                    'Vérif qu'il n'y a pas d'UG avec cet arbre
                    Dim pQueryFilter As IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilterClass
                    ' Checks every UG, not only this manager's, for a row already bound to this
                    ' tree. Running the command twice therefore creates nothing the second time.
                    pQueryFilter.WhereClause = pTblUG.Column("ID_ARBRE").SourceColumnName & " = " & pFeature.Value(iFldArbre_ID)
                    If pTblUG.ESRITable.RowCount(pQueryFilter) = 0 Then
                        ' A null taxon becomes 0, which CreerParamDendro reads as no taxon and so
                        ' skips the genus lookup.
                        Dim lIDTaxon As Long = CLng(IIf(TypeOf pFeature.Value(iFldArbre_IDTaxon) Is System.DBNull, 0, pFeature.Value(iFldArbre_IDTaxon)))
                        Dim lIDUG As Long = CreerUg(pFLUG.FeatureClass, pTblUG, iFldUG_Acteur, iFldUG_CodeGest, iFldUG_ActeurID, iFldUG_CodeTypeUg, iFldUG_Nom, iFldUG_NbPresent, iFldUG_NbCalcule, iFldUG_ID, pFeature, pFeature.Value(iFldArbre_ID), lIDTaxon, dUGBuffer, sCodeGestionnaire, sCodeActeur, sCodeTypeUg)
                        ' The link is written only after CreerUg returns the stored ID_UG, since
                        ' the link row needs that key.
                        CreerLienUgArbre(ITableUG_Arbre, iFldUGArbre_IDUG, iFldUGArbre_IDArbre, iFldUGArbre_DtDebut, iFldUGArbre_Cree, lIDUG, pFeature.Value(iFldArbre_ID))
                        iNbCrees += 1
                    End If
                End If
                pFeature = pFC.NextFeature()

                ' Cancel is checked after each feature. The thrown AppException reaches the Catch
                ' below, which aborts the edit operation, and OnClick then shows the cancellation
                ' message.
                If pProgress.Canceled Then
                    pProgress.Close()
                    System.Windows.Forms.Application.DoEvents()
                    Throw New AppException("Création annulée")
                End If
            End While

            ' The edit operation is closed before the count is returned, so the new UGs and links
            ' form one undo step in the edit session.
            pWkpEdit.StopEditOperation()
            bEditing = False
            pProgress.Title = "Fin des traitements "
            System.Windows.Forms.Application.DoEvents()
            Return iNbCrees
        Catch ex As Exception
            If bEditing Then pWkpEdit.AbortEditOperation()
            ' Rethrowing after the abort lets OnClick report the error; the Finally block still
            ' restores the mouse cursor and closes the progress form.
            Throw ex
        Finally
            If Not pPreviousCursor Is Nothing Then System.Windows.Forms.Cursor.Current = pPreviousCursor
            If Not pProgress Is Nothing Then
                pProgress.Close()
                pProgress = Nothing
            End If
            System.Windows.Forms.Application.DoEvents()
        End Try
    End Function

    ''' <summary>
    ''' Writes one UG_ARBRE row linking a UG to its tree. The link start date is today's date
    ''' without a time. CREE is set to 1 only when that column exists.
    ''' </summary>
    Private Sub CreerLienUgArbre(ByVal pTBUGArbre As ESRI.ArcGIS.Geodatabase.ITable, ByVal iFldUGArbre_IDUG As Integer, ByVal iFldUGArbre_IDArbre As Integer, ByVal iFldUGArbre_DtDebut As Integer, ByVal iFldUGArbre_Cree As Integer, ByVal idUG As Long, ByVal idArbre As Long)
        Try
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pTBUGArbre.CreateRow()
            pRow.Value(iFldUGArbre_IDUG) = idUG
            pRow.Value(iFldUGArbre_IDArbre) = idArbre
            pRow.Value(iFldUGArbre_DtDebut) = Today
            If iFldUGArbre_Cree <> -1 Then pRow.Value(iFldUGArbre_Cree) = 1
            pRow.Store()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates the UG feature for one tree and returns its ID_UG after the store. The field indexes
    ''' are computed once by CreerAllUg and passed in, so the loop does not look them up again for
    ''' each tree.
    ''' </summary>
    Private Function CreerUg(ByVal pFCUG As IFeatureClass, ByVal pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal iIFldUG_IDArbre As Integer, ByVal iFldUG_CodeGest As Integer, ByVal iFldUG_Acteur As Integer, ByVal iFldUG_CodeTypeUG As Integer, ByVal iFldUG_Nom As Integer, ByVal iFldUG_NbPresent As Integer, ByVal iFldUG_NbCalcule As Integer, ByVal iFldUG_ID As Integer, ByVal pFArbre As IFeature, ByVal idArbre As Long, ByVal idTaxon As Long, ByVal dBuffer As Double, ByVal sCodeGestionnaire As String, ByVal sCodeActeur As String, ByVal sCodeTypeUg As String) As Long
        Dim pFUG As IFeature
        Try
            'Buffer rond autour de l'arbre
            Dim pPointArbre As IPoint = pFArbre.Shape
            Dim pEnveloppe As IEnvelope = New Envelope
            ' Square envelope centred on the tree: a point at (100, 200) with buffer 5 gives
            ' corners (95, 195) and (105, 205), a 10 by 10 square.
            pEnveloppe.PutCoords(pPointArbre.X - dBuffer, pPointArbre.Y - dBuffer, pPointArbre.X + dBuffer, pPointArbre.Y + dBuffer)
            Dim pPolycol As ISegmentCollection = New Polygon
            pPolycol.SetRectangle(pEnveloppe)
            Dim pGeom As IGeometry = CType(pPolycol, IGeometry)

            'Création de l'UG Arbre autour de l'arbre
            pFUG = pFCUG.CreateFeature
            Try
                pFUG.Shape = pGeom
                pFUG.Value(iFldUG_CodeGest) = sCodeGestionnaire
                pFUG.Value(iFldUG_Acteur) = sCodeActeur
                pFUG.Value(iIFldUG_IDArbre) = idArbre    'redondant mais peut être pratique pour les XY dessous
                pFUG.Value(iFldUG_CodeTypeUG) = sCodeTypeUg
                ' Name built from manager, type and zero-padded tree ID: manager G1, type T and
                ' tree 42 give UG_G1_T_000042. IDs above 999999 keep all their digits.
                pFUG.Value(iFldUG_Nom) = "UG_" & sCodeGestionnaire & "_" & sCodeTypeUg & "_" & Format(idArbre, "000000")
                ' Each UG made here stands for a single tree, so both the present and the computed
                ' counts start at 1.
                pFUG.Value(iFldUG_NbPresent) = 1
                pFUG.Value(iFldUG_NbCalcule) = 1
                ' Diagnostic fields are filled before Store so the feature is written once with
                ' all its values.
                CreerParamDendro(pFCUG, pTblUG, pFUG, pFArbre, idArbre, idTaxon)
            Catch ex As Exception
                Throw ex
            End Try

            pFUG.Store()
            ' ID_UG is read back only after Store. If it is still null, the error aborts the whole
            ' edit operation in CreerAllUg instead of writing a link with no UG key.
            If TypeOf pFUG.Value(iFldUG_ID) Is System.DBNull Then
                Throw New AppException("Une erreur s'est produite lors de la génération du numéro unique de l'UG. Veuillez vérifier que toutes les couches et tables sont bien chargées dans le projet.")
            End If

            CreerUg = pFUG.Value(iFldUG_ID)

        Catch ex2 As AppException
            Throw ex2
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Copies data about the tree onto the new UG: the genus from TAXONOMIE, the latest DIAGNOSTIC
    ''' values and the latest ENVIRONNEMENT conduite. Missing rows leave the matching UG fields
    ''' unset.
    ''' </summary>
    Private Sub CreerParamDendro(ByVal pFCUG As IFeatureClass, ByVal pTblUG As Welvoto.Topoforms.Engine.ESRI.Data.ITable, ByVal pFUG As IFeature, ByVal pFArbre As IFeature, ByVal idArbre As Long, ByVal idTaxon As Long)
        Try
            Dim iFldUG_ConditEn As Integer = pFCUG.FindField(pTblUG.Column("PDEN_GENRE_1").SourceColumnName)
            Dim iFldUG_StadeDev As Integer = pFCUG.FindField(pTblUG.Column("PDEN_STADE_DEVELOP").SourceColumnName)
            Dim iFldUG_EtatGene As Integer = pFCUG.FindField(pTblUG.Column("PDEN_ETAT_GENERAL").SourceColumnName)
            Dim iFldUG_EtatMeca As Integer = pFCUG.FindField(pTblUG.Column("PDEN_ETAT_MECANIQUE").SourceColumnName)
            Dim iFldUG_Conduite As Integer = pFCUG.FindField(pTblUG.Column("PDEN_CONDUITE").SourceColumnName)
            Dim iFldUGVitalite As Integer = pFCUG.FindField(pTblUG.Column("PDEN_VITALITE").SourceColumnName)
            Dim iFldUGConserv As Integer = pFCUG.FindField(pTblUG.Column("PDEN_CONSERVATION").SourceColumnName)

            'Remplir les champs de diagnostic avec ceux de l'arbre sur lequel on se trouve
            If Not idTaxon = 0 Then
                Dim tblTaxo As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("TAXONOMIE")
                ' The taxon ID is numeric and is put straight into the filter text; only the first
                ' matching row is used.
                Dim pTaxoRows() = tblTaxo.Select("ID_TAXON=" & idTaxon, "", -1)
                If Not pTaxoRows Is Nothing AndAlso pTaxoRows.Length > 0 Then
                    pFUG.Value(iFldUG_ConditEn) = pTaxoRows(0).Item("NOM_GENRE")
                End If
            End If

            Dim tblDiag As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("DIAGNOSTIC")
            ' Rows are requested ordered by DT_OBSERVATION and the last element is used, so with
            ' an ascending sort the values come from the most recent observation.
            Dim pDiagRows() = tblDiag.Select("ID_ARBRE=" & idArbre, "DT_OBSERVATION", -1)
            If Not pDiagRows Is Nothing AndAlso pDiagRows.Length > 0 Then
                ' ETAT_PHYSIOLOGIQUE goes to the vitality field and ETAT_GLOBAL to the
                ' general-state field; the column names differ between the two tables.
                pFUG.Value(iFldUG_StadeDev) = pDiagRows(pDiagRows.Length - 1).Item("STADE_DEVELOP")
                pFUG.Value(iFldUG_EtatMeca) = pDiagRows(pDiagRows.Length - 1).Item("ETAT_MECANIQUE")
                pFUG.Value(iFldUGVitalite) = pDiagRows(pDiagRows.Length - 1).Item("ETAT_PHYSIOLOGIQUE")
                pFUG.Value(iFldUG_EtatGene) = pDiagRows(pDiagRows.Length - 1).Item("ETAT_GLOBAL")
            End If

            Dim tblEnviro As Welvoto.Topoforms.Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ENVIRONNEMENT")
            ' Same rule as the diagnostic lookup: ordered by observation date, and only the last
            ' row's CONDUITE is copied.
            Dim pEnviroRows() = tblEnviro.Select("ID_ARBRE=" & idArbre, "DT_OBSERVATION", -1)
            If Not pEnviroRows Is Nothing AndAlso pEnviroRows.Length > 0 Then
                pFUG.Value(iFldUG_Conduite) = pEnviroRows(pEnviroRows.Length - 1).Item("CONDUITE")
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
End Class
End Namespace
