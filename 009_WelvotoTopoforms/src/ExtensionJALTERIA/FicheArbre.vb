' Implements an ArcMap map tool. On a click over the tree layer it selects the tree feature under
' the cursor, asks the user for a French name and remarks, builds a PDF tree sheet and opens it
' with the system viewer. OnMouseUp drives the flow by calling GenerateFicheArbreData, BuildXml,
' BuildReportPDF and OpenSystemFile in that order. GenerateFicheArbreData walks the tree row's
' related tables, then calls GenererExport. GenererExport swaps the page layout graphics for a
' title block from GetCartouche and exports a JPEG map, whose path is stored in the sheet data.
' The PDF layout comes from an XML template read by GetTemplate and GetTemplateZone, and the JPEG
' is deleted once the PDF exists.
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports iTextSharp.text
Imports System.IO

Imports Welvoto.Pdf.Report

Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports IElement = ESRI.ArcGIS.Carto.IElement
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Output

Imports Welvoto.Topoforms.Engine.ESRI.Data

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.App
Imports Welvoto.Topoforms.Engine.ESRI

Namespace ExtensionJALTERIA
''' <summary>
''' Exposed as a COM class so ArcMap can create the tool as a command. The three GUID constants
''' below feed the ComClass attribute, so changing any of them registers a different COM component.
''' </summary>
<ComClass(FicheArbre.ClassId, FicheArbre.InterfaceId, FicheArbre.EventsId)> _
<ProgId("Welvoto.Topoforms.ExtensionJALTERIA.FicheArbre")> _
Public NotInheritable Class FicheArbre
    Inherits BaseTool

#Region "COM GUIDs"
    Public Const ClassId As String = "d7b8c1cd-8a80-46ff-ae5e-435b08a352c4"
    Public Const InterfaceId As String = "3c6e726e-beef-4fc3-8b78-3abee16c135a"
    Public Const EventsId As String = "401dc6d0-4687-41dc-82e8-0e44629937ac"
#End Region

    ''' <summary>
    ''' Set by OnCreate from the hook and handed to each new frmFicheArbre. It stays Nothing if
    ''' ArcMap creates the tool without a hook.
    ''' </summary>
    Private m_application As IApplication
    Private m_pfrmFicheArbre As frmFicheArbre

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Called when the assembly is registered for COM. It delegates to ArcGISCategoryRegistration
    ''' so the tool is listed in the ArcMap command category.
    ''' </summary>
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ' Required for ArcGIS Component Category Registrar support
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces in the format string produce literal braces, so a GUID g gives
        ' HKEY_CLASSES_ROOT\CLSID\{g}, which is the key handed to MxCommands.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(regKey)
    End Sub

    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        ' Builds exactly the same key as registration, so the entry removed is the one that
        ' registration added.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Loads the category, caption, status message, tooltip and name that ArcMap shows from the
    ''' resource manager, then the toolbar bitmap from an embedded resource. A missing or unreadable
    ''' bitmap is only written to the trace, so the tool still loads without an icon.
    ''' </summary>
    Public Sub New()
        Me.m_category = ResMan.GetString("IDS_TLBRAP_CATEGORY")
        Me.m_caption = ResMan.GetString("IDS_TLB_FICHEARBRE_CAPTION")
        Me.m_message = ResMan.GetString("IDS_TLB_FICHEARBRE_MESSAGE")
        Me.m_toolTip = ResMan.GetString("IDS_TLB_FICHEARBRE_TOOLTYPE")
        Me.m_name = ResMan.GetString("IDS_TLB_FICHEARBRE_NAME")
        Try
            Me.m_bitmap = New System.Drawing.Bitmap(Me.[GetType]().Assembly.GetManifestResourceStream("Welvoto.Topoforms.FicheArbre.bmp"))
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try

    End Sub


    ''' <summary>
    ''' Builds the tool cursor from an embedded .cur resource each time ArcMap asks for it, and
    ''' returns the Win32 handle as an Integer. Any exception while reading the resource is caught
    ''' inside the property.
    ''' </summary>
    Public Overrides ReadOnly Property Cursor() As Integer
        Get
            Try
                Dim cur As System.Windows.Forms.Cursor
                cur = New System.Windows.Forms.Cursor(Me.[GetType]().Assembly.GetManifestResourceStream("Welvoto.Topoforms.IdentifyExtended_select.cur"))
                Return cur.Handle.ToInt32
            Catch ex As Exception
            End Try
        End Get
    End Property

    ''' <summary>
    ''' ArcMap passes the application object as the hook. It is kept so the form opened in OnMouseUp
    ''' can be given it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        If hook IsNot Nothing Then
            m_application = CType(hook, IApplication)
        End If
    End Sub

    ''' <summary>
    ''' The tool is enabled only while the extension state is esriESEnabled, so switching the
    ''' extension off in ArcMap greys the tool out.
    ''' </summary>
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            If modGlobalJALTERIA.Extension.State <> ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled Then Return False
            Return True
        End Get
    End Property

    Public Overrides Sub OnClick()

    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)

    End Sub

    ''' <summary>
    ''' Handles the whole click. It turns the screen point into a search box, replaces the map
    ''' selection with the first tree found, asks for the French name and remarks, and builds and
    ''' opens the sheet. On any failure the message is shown and the selection set read earlier is
    ''' assigned back. The finally block releases the COM cursor and the document, then restores the
    ''' mouse cursor.
    ''' </summary>
    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim pCursor As IFeatureCursor
        Dim pPolygonLayer As IFeatureLayer
        Dim pPreviousCursor As System.Windows.Forms.Cursor
        Dim pDoc As IMxDocument
        Dim pArbreSelectionSet As ISelectionSet = Nothing
        Dim pSelLayer As ITableSelection
        Try
            ' The previous mouse cursor is saved first so the finally block can put it back.
            ' DoEvents lets the wait cursor appear before the search starts.
            pPreviousCursor = System.Windows.Forms.Cursor.Current
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            System.Windows.Forms.Application.DoEvents()

            'Création du polygone de recherche avec la tolerance
            Dim pMxApp As ESRI.ArcGIS.ArcMapUI.IMxApplication = CType(ArcMAP, ESRI.ArcGIS.ArcMapUI.IMxApplication)
            pDoc = CType(ArcMAP.Document, IMxDocument)
            Dim pSelectionEnvironment As SelectionEnvironment = pMxApp.SelectionEnvironment

            ' X and Y are device pixels from the mouse event. ToMapPoint turns them into
            ' coordinates of the active view's map.
            Dim pPt As IPoint = pDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)

            ' A point's envelope has zero size, so it must be grown by the tolerance before it can
            ' catch anything.
            Dim pEnv As IEnvelope = pPt.Envelope

            ' SearchTolerance is a pixel count, so it is converted for the current view scale.
            ' Expand with asRatio False widens the envelope by that absolute distance on each
            ' side. A tolerance worth 1.5 map units therefore gives a 3 by 3 box centred on the
            ' click.
            pEnv.Expand(ConvertPixelsToMapUnits(pDoc.ActiveView, pSelectionEnvironment.SearchTolerance), ConvertPixelsToMapUnits(pDoc.ActiveView, pSelectionEnvironment.SearchTolerance), False)

            ' The ARBRE engine table supplies the source name of the tree feature class, which
            ' GetLayers uses to find the map layers that draw it.
            Dim pEngTableArbres As Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE")
            Dim pFeatLayerArray As IFeatureLayer() = GetLayers(pEngTableArbres.SourceName)

            ' If no map layer shows the tree table, nothing can be searched. An AppException is
            ' raised with the source name put in place of %0, and the catch block shows it.
            If pFeatLayerArray Is Nothing OrElse pFeatLayerArray.Length = 0 Then
                Throw New AppException(ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", pEngTableArbres.SourceName))
            End If

            ' The filter is built once from the first layer's feature class and its shape field.
            ' The intersects relation keeps any tree whose geometry touches the search box.
            Dim pESRIFeatureClass As IFeatureClass = pFeatLayerArray(0).FeatureClass
            Dim pFilter As ISpatialFilter
            pFilter = New SpatialFilterClass
            With pFilter
                .GeometryField = pESRIFeatureClass.ShapeFieldName
                .SpatialRel = ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects
                .Geometry = pEnv
            End With

            ' Each pass either leaves the Sub when the search finds nothing or ends with Exit For,
            ' so only the first layer in the array is actually searched.
            For i As Integer = 0 To pFeatLayerArray.Length - 1
                Dim pGeoFeatureLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer = CType(pFeatLayerArray(i), ESRI.ArcGIS.Carto.IGeoFeatureLayer)
                ' Search with recycling True reuses one feature object across NextFeature calls.
                ' Only the first feature is read here.
                pCursor = pGeoFeatureLayer.Search(pFilter, True)

                Dim pFeature As IFeature = pCursor.NextFeature
                ' A click over empty ground ends the method without touching the current
                ' selection. The finally block still runs and releases the cursor.
                If pFeature Is Nothing Then Exit Sub

                pSelLayer = pFeatLayerArray(i)
                ' The current selection set is kept so the catch block can assign it back if
                ' building the sheet fails.
                pArbreSelectionSet = pSelLayer.SelectionSet

                ' The first refresh invalidates the old selection drawing. Then ClearSelection
                ' empties every layer of the focus map, and Clear empties this layer's own table
                ' selection.
                pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                pDoc.FocusMap.ClearSelection()
                pSelLayer.Clear()

                ' Only the clicked feature's OID is selected. SelectionChanged notifies listeners
                ' before the view is refreshed to draw it.
                pSelLayer.SelectionSet.Add(pFeature.OID)
                pSelLayer.SelectionChanged()

                'Display the selected feature
                pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                System.Windows.Forms.Application.DoEvents()

                'Update geometries counter and selection sets view.
                UpdateSelectionContentsView(pDoc)

                Dim pFrmFicheArbre As frmFicheArbre
                ' A new modal form is created for each click and receives the application. If the
                ' user cancels, no report is built, but the new selection stays in place.
                pFrmFicheArbre = New frmFicheArbre
                pFrmFicheArbre.Application = Me.m_application
                If pFrmFicheArbre.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                    Dim sNomFrancais As String = pFrmFicheArbre.NomFrancais
                    Dim sRemarques As String = pFrmFicheArbre.Remarques
                    Dim sReportName As String
                    Dim sReportPath As String
                    Dim sReportBasePath As String
                    Dim sReportResultFullName As String
                    Dim sXsltTemplate As String
                    Dim sPdfTemplate As String
                    Dim sXmlTemplate As String
                    Dim sXMLDataString As String

                    ' prepare folders
                    sReportBasePath = String.Concat(App.GetTopoFormsWorkspacePath, "ThematicsJALTERIA\", App.ThematicName, "\Configuration\")

                    ' The save folder comes from the fichearbre_savepath preference. It is created
                    ' on first use, and the user is told where sheets will be written.
                    sReportPath = CType(Preferences.Property("fichearbre_savepath"), String)

                    If Not Directory.Exists(sReportPath) Then
                        Directory.CreateDirectory(sReportPath)
                        App.InfoMsgBox.Show("La fiche arbre sera sauvegardée dans le répertoire " + sReportPath, "Fiche arbre", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                    End If

                    'prepare template
                    sXsltTemplate = CType(sReportBasePath & Preferences.Property("fichearbre_templatexslt"), String)
                    sPdfTemplate = CType(sReportBasePath & Preferences.Property("fichearbre_templatepdf"), String)
                    sXmlTemplate = CType(sReportBasePath & Preferences.Property("fichearbre_templatexml"), String)

                    ' This call also exports the situation map to a JPEG and stores its path in
                    ' carte, so that path is part of the serialized data handed to the XSLT.
                    Dim ficheArbreToReport As FicheArbreData = GenerateFicheArbreData(pDoc.ActiveView, pFeature, sReportBasePath, sNomFrancais, sRemarques)

                    sXMLDataString = BuildXml(ficheArbreToReport)

                    sReportName = String.Empty

                    'nom du fichier
                    If ficheArbreToReport.noInventaire = String.Empty Or ficheArbreToReport.noInventaire = "Non définie" Then
                        sReportName = String.Concat(GetReportId(ficheArbreToReport.idArbre), ".pdf")
                    Else
                        sReportName = String.Concat(GetReportId(ficheArbreToReport.noInventaire), ".pdf")
                    End If

                    'Build report to pdf
                    sReportResultFullName = BuildReportPDF(sXMLDataString, sReportBasePath, sReportPath, sReportName, sXsltTemplate, sPdfTemplate, sXmlTemplate, PageSize.A4)

                    ' The JPEG map only feeds the PDF, so it is deleted once the PDF has been
                    ' built. The PDF is then opened with the program the system associates with
                    ' it.
                    Dim sCarte As String = ficheArbreToReport.carte

                    If File.Exists(sCarte) Then
                        File.Delete(sCarte)
                    End If

                    OpenSystemFile(New FileInfo(sReportResultFullName))

                End If

                Exit For
            Next

        Catch ex As Exception
            ' Errors from the form, the data gathering, the map export or the PDF generation all
            ' arrive here. The user sees the message, and the saved selection set is assigned back
            ' between two refreshes so the map redraws it.
            Dim ae As New AppException(ex)
            ae.ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            'Roll back to the previous selection and return
            pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pPolygonLayer, Nothing)
            If pSelLayer IsNot Nothing Then
                pSelLayer.SelectionSet = pArbreSelectionSet
            End If
            pDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, pPolygonLayer, Nothing)
            System.Windows.Forms.Application.DoEvents()
        Finally
            ' The search cursor and the document are released explicitly, because a COM object
            ' held by a .NET wrapper otherwise stays alive until garbage collection. The finally
            ' block runs whether the method returned early, failed or completed.
            If Not pCursor Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            End If

            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            If pDoc IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pDoc) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pDoc)
            End If
            System.Windows.Forms.Cursor.Current = pPreviousCursor
        End Try
    End Sub

    ''' <summary>
    ''' Opens a file with its associated program and returns the started process. A missing file
    ''' raises an AppException, which is passed on to the caller unchanged.
    ''' </summary>
    Private Function OpenSystemFile(ByVal fileInfo As System.IO.FileInfo) As Process
        Try
            If Not fileInfo.Exists Then Throw New AppException("Le fichier " & fileInfo.FullName & " n'existe pas.")

            ' Mono on Linux hands no document to the desktop's opener, so xdg-open is started with it.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Return Process.Start("xdg-open", """" & fileInfo.FullName.Replace("\"c, "/"c) & """")
            Return Process.Start(fileInfo.FullName)

        Catch ae As AppException
            Throw ae
        Catch ex As System.ComponentModel.Win32Exception
            ' If rundll32 itself cannot be started, the inner catch returns Nothing. The caller
            ' then gets no process and no error.
            Try
                ' Win32 error 1155 means no program is associated with the file extension. The
                ' shell "Open With" dialog is shown instead. Any other Win32 error is rethrown.
                If ex.NativeErrorCode = 1155 Then
                    Return Process.Start(System.Environment.SystemDirectory & "\rundll32.exe", System.Environment.SystemDirectory & "\shell32.dll,OpenAs_RunDLL " & fileInfo.FullName)
                End If
            Catch
                Return Nothing
            End Try
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Gathers every field of the sheet from the clicked tree and its related rows. Taxonomy comes
    ''' from a parent relation, and damage details and the photo come from the first linked UG. UG
    ''' names and interventions come with their earliest planning, followed by the latest
    ''' circumference, environment and diagnostic observations. Coded values are turned into labels
    ''' by selecting PARAMETRE on ID_PARAM. The method ends by exporting the map, which fills carte
    ''' and titreCarte.
    ''' </summary>
    Private Function GenerateFicheArbreData(ByVal activeView As IActiveView, ByVal featArbre As IFeature, ByVal ReportPath As String, ByVal sNomFrancais As String, ByVal sRemarques As String) As FicheArbreData

        Dim ficheData As FicheArbreData

        ' Columns are always addressed through Column(name).SourceColumnName, so the logical names
        ' used in this code are mapped to the field names of the underlying source.
        Dim pEngTableArbres As Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ARBRE")
        Dim pEngTableDiagnostic As Engine.ESRI.Data.ITable
        Dim pEngTableEtat As Engine.ESRI.Data.ITable
        Dim pEngTableEnvironnement As Engine.ESRI.Data.ITable
        Dim pEngTableCirconference As Engine.ESRI.Data.ITable
        Dim pEngDocument As Engine.ESRI.Data.ITable
        Dim pEngTableTaxonomie As Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("TAXONOMIE")
        Dim pEngTableUGST As Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("UG")
        Dim pEngParametres As Engine.ESRI.Data.ITable
        Dim pEngTableIntervention As Engine.ESRI.Data.ITable
        Dim pEngTablePlanning As Engine.ESRI.Data.ITable


        pEngTableCirconference = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("CIRCONFERENCE")

        'Récupération des données
        pEngTableIntervention = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("INTERVENTION")

        pEngTablePlanning = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("PLANNING_INTERVENTION")

        pEngDocument = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("DOCUMENT")

        'Récupération des données
        pEngParametres = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("PARAMETRE")

        pEngTableDiagnostic = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("DIAGNOSTIC")

        pEngTableEtat = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ETAT")

        pEngTableEnvironnement = modGlobalJALTERIA.Extension.Workspace.Dataset("").Tables("ENVIRONNEMENT")


        'Récupération des données
        Dim rowArbre As Engine.ESRI.Data.IRow = CType(pEngTableArbres, Engine.ESRI.Data.LayerTable).LoadData(featArbre, True, False)
        rowArbre.Locate()

        ficheData = New FicheArbreData()
        With ficheData
            ' ID_ARBRE is cast without a default, so it must hold a value. It is the fallback name
            ' for both the PDF and the JPEG.
            .idArbre = CType(rowArbre(pEngTableArbres.Column("ID_ARBRE").SourceColumnName), String)
            .genereLe = Today.ToLongDateString

            ' The remaining fields go through GetValue or GetValueDate, so a null value gives Non
            ' définie. GetValue also turns an empty text or a lone dash into Non définie.
            .noInventaire = GetValue(rowArbre, pEngTableArbres.Column("NO_INVENTAIRE").SourceColumnName, "Non définie")
            .parcelle = GetValue(rowArbre, pEngTableArbres.Column("PARCELLE").SourceColumnName, "Non définie")
            .dtPlantation = GetValueDate(rowArbre, pEngTableArbres.Column("DT_PLANTATION").SourceColumnName, "Non définie")
            .dtPlantationEstimee = GetValue(rowArbre, pEngTableArbres.Column("DT_PLANT_ESTIMEE").SourceColumnName, "Non définie")
            .remarques = sRemarques

            ' nomComplet is set only when the tree has a parent row in the taxonomy relation. The
            ' map title built later in GenererExport uses it.
            Dim taxo As Engine.Data.IRow = rowArbre.GetParentRow("REL_TAXONOMIE_ARBRE")
            If Not taxo Is Nothing Then
                .nomComplet = GetValue(taxo, pEngTableTaxonomie.Column("NOM_COMPLET").SourceColumnName, "Non définie")
            End If
            ' The French name and the remarks come from the form, not from the database.
            .nomFrancais = sNomFrancais


            'Gestion des dommages
            'recupération des renseignements sur les UG
            Dim ArrChildrowsUg As Engine.Data.IRow() = rowArbre.GetChildRows("REL_ARBRE_UG")
            'Lecture des données sur les UG touchées
            If Not ArrChildrowsUg Is Nothing AndAlso ArrChildrowsUg.Length > 0 Then
                Dim rowUg As Engine.Data.IRow = ArrChildrowsUg(0)
                .adresse = GetValue(rowUg, pEngTableUGST.Column("ADRESSE").SourceColumnName, "Non définie")
                .routeCantonale = GetValue(rowUg, pEngTableUGST.Column("ROUTE_CANTONALE").SourceColumnName, "Non définie")
                .noRequeteAb = GetValue(rowUg, pEngTableUGST.Column("NO_REQUETE_ABATTAGE").SourceColumnName, "Non définie")

                ' TY_DOMMAGE holds an ID_PARAM value that is put straight into the filter text, so
                ' an id of 12 gives ID_PARAM=12. The first matching PARAMETRE row supplies the
                ' label. A separate message for no match tells a missing parameter apart from an
                ' unset damage type.
                Dim strIdTyDommage As String = GetValue(rowUg, pEngTableUGST.Column("TY_DOMMAGE").SourceColumnName, "")
                If (strIdTyDommage <> String.Empty) Then
                    Dim listParm() As Engine.Data.IRow = pEngParametres.Select(pEngParametres.Column("ID_PARAM").SourceColumnName & "=" & strIdTyDommage, "", -1)
                    If listParm IsNot Nothing AndAlso listParm.Length > 0 Then
                        .typeDommage = GetValue(listParm(0), pEngParametres.Column("LIBELLE").SourceColumnName, "Non définie")
                    Else
                        .typeDommage = "Valeur non définie dans les paramètres"
                    End If
                Else
                    .typeDommage = "Non définie"
                End If

                .dtDommage = GetValueDate(rowUg, pEngTableUGST.Column("DT_DOMMAGE").SourceColumnName, "Non définie")


                ' Every document row is visited. The path is taken from a row whose REFERENCE is
                ' 1, or from the current row while photoRef is still empty. For references 3, 1
                ' and 2 in that order, the first row sets the path, the second replaces it and the
                ' third is skipped.
                Dim arrIRowDocument As Engine.Data.IRow() = rowUg.GetChildRows("REL_UG_DOCUMENT")

                If Not arrIRowDocument Is Nothing AndAlso arrIRowDocument.Length > 0 Then
                    Dim iRowDocument As Engine.Data.IRow
                    Dim iRef As Integer
                    'Récupére la photo ayant le 1er rang
                    For Each iRowDocument In arrIRowDocument
                        iRef = CInt(GetValue(iRowDocument, pEngDocument.Column("REFERENCE").SourceColumnName, "0"))

                        If iRef = 1 Or .photoRef = String.Empty Then
                            ' When App.DocumentPath is set, CHEMIN is treated as relative to it
                            ' and joined with a backslash. Otherwise CHEMIN is used as stored.
                            If Not (App.DocumentPath = String.Empty) Then
                                .photoRef = App.DocumentPath + "\" + CType(GetValue(iRowDocument, pEngDocument.Column("CHEMIN").SourceColumnName, "Non définie"), String)
                            Else
                                .photoRef = CType(GetValue(iRowDocument, pEngDocument.Column("CHEMIN").SourceColumnName, "Non définie"), String)
                            End If
                        End If
                    Next
                End If
            End If

            ' These two lists cover every UG linked through the UGARBRE link table, unlike the
            ' damage block above, which reads only REL_ARBRE_UG.
            Dim listUgs As New List(Of String)
            Dim listInter As New List(Of InterventionData)
            'Recupération des renseignements sur les UG où se trouve l'arbre
            Dim ArrChildrowsUgArbre As Engine.Data.IRow() = rowArbre.GetChildRows("REL_ARBRE_UGARBRE")
            'Boucle sur les UG de l'arbre
            Dim rowUgArbre As Engine.Data.IRow
            For Each rowUgArbre In ArrChildrowsUgArbre
                Dim rowUg As Engine.Data.IRow = rowUgArbre.GetParentRow("REL_UG_UGARBRE")
                'Recuperation du nom des UGs seulement si elles sont en concept et donc elle ne sont pas abatues en cours ou differé
                If Not TypeOf (rowUg(pEngTableUGST.Column("NOM").SourceColumnName)) Is DBNull AndAlso rowUg(pEngTableUGST.Column("STATUT").SourceColumnName) = 300 Then
                    listUgs.Add(rowUg(pEngTableUGST.Column("NOM").SourceColumnName))
                End If

                'Récuperation des interventions des UGs
                Dim arrIRowUgInter As Engine.Data.IRow() = rowUg.GetChildRows("REL_UG_UGINTERVENTION")
                If Not arrIRowUgInter Is Nothing AndAlso arrIRowUgInter.Length > 0 Then
                    Dim rowUgInter As Engine.Data.IRow
                    For Each rowUgInter In arrIRowUgInter
                        ' Each UG-intervention link row with an existing parent intervention gives
                        ' one InterventionData. Its dates come from the planning rows linked to
                        ' that link row.
                        Dim arrIRowPlan As Engine.Data.IRow() = rowUgInter.GetChildRows("REL_UGINTERVENTION_PLANNING")
                        Dim rowIntervention As Engine.Data.IRow = rowUgInter.GetParentRow("REL_INTERVENTION_UG")
                        If Not rowIntervention Is Nothing Then

                            Dim InterventionToAdd As New InterventionData

                            'Recuperation des informations du planning. 
                            'Dans le cas de plusieurs planning on retiendra celui avec la date "à faire" la plus ancienne
                            Dim rowPlan As Engine.Data.IRow
                            For Each rowPlan In arrIRowPlan
                                ' recuperation de la date au plus tot parmi toutes les interventions
                                Dim dateToCompare As String = GetValueDateShort(rowPlan, pEngTablePlanning.Column("DT_PLANIFIE").SourceColumnName, "")
                                ' The short-date strings are compared as dates, so the oldest
                                ' planned date is kept. If a planning row has no DT_PLANIFIE,
                                ' dtAFaire stays empty and the next row is treated as the first
                                ' one.
                                If InterventionToAdd.dtAFaire <> String.Empty Then
                                    ' CDate reads both strings back in the current culture, the
                                    ' same culture ToShortDateString used to write them. dtAFaire
                                    ' and dtEffectuee are always assigned together, so the
                                    ' completion date belongs to the planning row that was kept.
                                    If Not dateToCompare = "" AndAlso CDate(InterventionToAdd.dtAFaire) > CDate(dateToCompare) Then
                                        'la date de l'intervention planifiée ancienne est retenue
                                        InterventionToAdd.dtAFaire = GetValueDateShort(rowPlan, pEngTablePlanning.Column("DT_PLANIFIE").SourceColumnName, "")
                                        InterventionToAdd.dtEffectuee = GetValueDateShort(rowPlan, pEngTablePlanning.Column("DT_REALISE").SourceColumnName, "")
                                    End If
                                Else
                                    ' première exécution de la boucle
                                    InterventionToAdd.dtAFaire = GetValueDateShort(rowPlan, pEngTablePlanning.Column("DT_PLANIFIE").SourceColumnName, "")
                                    InterventionToAdd.dtEffectuee = GetValueDateShort(rowPlan, pEngTablePlanning.Column("DT_REALISE").SourceColumnName, "")
                                End If
                            Next

                            'Detail de l'intervention
                            InterventionToAdd.nom = GetValue(rowIntervention, pEngTableIntervention.Column("NOM").SourceColumnName, "Non définie")

                            Dim idIntervention As String = GetValue(rowIntervention, pEngTableIntervention.Column("TY_INTERVENTION").SourceColumnName, "")
                            ' The intervention type and status are both resolved through
                            ' PARAMETRE. If none is set or no row matches, the field keeps its default value.
                            Dim foundRows() As Engine.Data.IRow = Nothing
                            If idIntervention <> String.Empty Then foundRows = pEngParametres.Select(pEngParametres.Column("ID_PARAM").SourceColumnName & "=" & idIntervention, "", -1)
                            If Not foundRows Is Nothing AndAlso foundRows.Length > 0 Then
                                InterventionToAdd.type = GetValue(foundRows(0), pEngParametres.Column("LIBELLE").SourceColumnName, "Non définie")
                            End If


                            Dim idStatutIntervention As String = GetValue(rowIntervention, pEngTableIntervention.Column("STATUT").SourceColumnName, "")
                            foundRows = Nothing
                            If idStatutIntervention <> String.Empty Then foundRows = pEngParametres.Select(pEngParametres.Column("ID_PARAM").SourceColumnName & "=" & idStatutIntervention, "", -1)
                            If Not foundRows Is Nothing AndAlso foundRows.Length > 0 Then
                                InterventionToAdd.statut = GetValue(foundRows(0), pEngParametres.Column("LIBELLE").SourceColumnName, "Non définie")
                            End If
                            listInter.Add(InterventionToAdd)
                        End If
                    Next
                End If
            Next
            ' The names are joined with commas and no spaces, so UGs A and B give A,B. When no UG
            ' qualifies, listUg is an empty string.
            .listUg = String.Join(",", listUgs.ToArray)
            .Interventions = listInter

            ' Gestion des circonférences
            Dim strDtDeniereCirconference As String = "", dtDeniereCirconference As Date = Nothing
            ' The date starts at Date.MinValue, so the first dated observation wins. Each later
            ' observation replaces it only if strictly newer, and CIRC_1M is taken from the newest
            ' one.
            Dim ArrChildrowsCirconference() As Engine.Data.IRow = rowArbre.GetChildRows("REL_ARBRE_CIRCONFERENCE")
            If Not ArrChildrowsCirconference Is Nothing AndAlso ArrChildrowsCirconference.Length > 0 Then
                Dim rowCirconference As Engine.Data.IRow
                For Each rowCirconference In ArrChildrowsCirconference
                    If dtDeniereCirconference < rowCirconference(pEngTableCirconference.Column("DT_OBSERVATION").SourceColumnName) Then
                        dtDeniereCirconference = CDate(rowCirconference(pEngTableCirconference.Column("DT_OBSERVATION").SourceColumnName))
                        strDtDeniereCirconference = GetValue(rowCirconference, pEngTableCirconference.Column("CIRC_1M").SourceColumnName, "Non définie")
                    End If
                Next

                ' If the tree has no circumference rows at all, neither circonference nor
                ' dtCirconference is assigned here.
                If strDtDeniereCirconference <> String.Empty Then
                    .circonference = strDtDeniereCirconference
                    .dtCirconference = dtDeniereCirconference.ToShortDateString
                Else
                    .circonference = "Non définie"
                End If
            End If


            ' Gestion des environnements
            Dim strDtDeniereEnvironnement As String = "", dtDeniereEnvironnement As Date = Nothing
            ' Uses the same newest-observation scan as circumference, but reads CONDUITE, a
            ' PARAMETRE id that is resolved to a label. modeGestion gets a default only when
            ' environment rows exist.
            Dim ArrChildrowsEnvironnement() As Engine.Data.IRow = rowArbre.GetChildRows("REL_ARBRE_ENVIRONNEMENT")
            If Not ArrChildrowsEnvironnement Is Nothing AndAlso ArrChildrowsEnvironnement.Length > 0 Then
                Dim rowEnvironnement As Engine.Data.IRow
                For Each rowEnvironnement In ArrChildrowsEnvironnement
                    If dtDeniereEnvironnement < rowEnvironnement(pEngTableEnvironnement.Column("DT_OBSERVATION").SourceColumnName) Then
                        dtDeniereEnvironnement = CDate(rowEnvironnement(pEngTableEnvironnement.Column("DT_OBSERVATION").SourceColumnName))
                        strDtDeniereEnvironnement = GetValue(rowEnvironnement, pEngTableEnvironnement.Column("CONDUITE").SourceColumnName, "Non définie")
                    End If
                Next
                .modeGestion = "Non défini"
                If strDtDeniereEnvironnement <> String.Empty AndAlso strDtDeniereEnvironnement <> "Non définie" Then
                    Dim listParm() As Engine.Data.IRow = pEngParametres.Select(pEngParametres.Column("ID_PARAM").SourceColumnName & "=" & strDtDeniereEnvironnement, "", -1)
                    If listParm IsNot Nothing AndAlso listParm.Length > 0 Then
                        .modeGestion = GetValue(listParm(0), pEngParametres.Column("LIBELLE").SourceColumnName, "Non définie")
                    End If
                End If
            End If


            ' gerer la date dans le rapport originel
            Dim strDtDeniere As String = "", strDtMax As String = "", dtDerniereObs As DateTime = Nothing
            ' The newest DIAGNOSTIC observation is looked up through its ETAT child row. Crown
            ' diameter and total height come from that ETAT row and are both dated with the
            ' observation date. If no ETAT row is found, both fields read Non définie.
            Dim ArrChildrowsObsEtat() As Engine.Data.IRow = rowArbre.GetChildRows("REL_ARBRE_DIAGNOSTIC")
            If Not ArrChildrowsObsEtat Is Nothing AndAlso ArrChildrowsObsEtat.Length > 0 Then
                Dim iRowObsEtat As Engine.Data.IRow, iRowEtat As Engine.Data.IRow
                For Each iRowObsEtat In ArrChildrowsObsEtat
                    If dtDerniereObs < iRowObsEtat.Item(pEngTableDiagnostic.Column("DT_OBSERVATION").SourceColumnName) Then
                        dtDerniereObs = CDate(iRowObsEtat.Item(pEngTableDiagnostic.Column("DT_OBSERVATION").SourceColumnName))
                        iRowEtat = iRowObsEtat.GetChildRow("REL_DIAGNOSTIC_ETAT")
                        If Not iRowEtat Is Nothing Then
                            strDtDeniere = GetValue(iRowEtat, pEngTableEtat.Column("DIAM_COURONNE").SourceColumnName, "Non définie")
                            strDtMax = GetValue(iRowEtat, pEngTableEtat.Column("HAUTEUR_TOTALE").SourceColumnName, "Non définie")
                        End If
                    End If
                Next

                If strDtDeniere <> String.Empty Then
                    .tailleCouronne = strDtDeniere
                    .dttailleCouronne = dtDerniereObs.ToShortDateString

                Else
                    .tailleCouronne = "Non définie"
                End If

                If strDtMax <> String.Empty Then
                    .hauteurTotale = strDtMax
                    .dthauteurTotale = dtDerniereObs.ToShortDateString
                Else
                    .hauteurTotale = "Non définie"
                End If

            End If


            'Generation de l'export
            GenererExport(activeView, ficheData)

        End With

        Return ficheData

    End Function

    ''' <summary>
    ''' Returns the field as text. DBNull, an empty text and a lone dash all map to defaultValue, so
    ''' a PARCELLE of - returns Non définie. Non-string values go through CType, so a number comes
    ''' back in its default string form.
    ''' </summary>
    Public Function GetValue(ByVal row As Engine.Data.IRow, ByVal fieldName As String, ByVal defaultValue As String) As String
        If Not (TypeOf (row(fieldName)) Is DBNull) Then
            If row(fieldName).ToString = String.Empty OrElse row(fieldName).ToString = "-" Then
                Return defaultValue
            Else

                Return CType(row(fieldName), String)
            End If
        Else
            Return defaultValue
        End If
    End Function

    ''' <summary>
    ''' Only DBNull gives the default. Any other value goes through CDate and is written as a long
    ''' date in the current culture, so a field holding something other than a date throws.
    ''' </summary>
    Public Function GetValueDate(ByVal row As Engine.Data.IRow, ByVal fieldName As String, ByVal defaultValue As String) As String
        If TypeOf (row(fieldName)) Is DBNull Then
            Return defaultValue
        Else
            Return CDate(row(fieldName)).ToLongDateString
        End If
    End Function

    ''' <summary>
    ''' Works like GetValueDate but writes the short-date format. The planning comparison reads that
    ''' format back with CDate.
    ''' </summary>
    Public Function GetValueDateShort(ByVal row As Engine.Data.IRow, ByVal fieldName As String, ByVal defaultValue As String) As String
        If TypeOf (row(fieldName)) Is DBNull Then
            Return defaultValue
        Else
            Return CDate(row(fieldName)).ToShortDateString
        End If
    End Function

    ''' <summary>
    ''' Serializes the sheet data with XmlSerializer under a Report root element. The resulting text
    ''' is what BuildReportPDF loads and transforms with the XSLT.
    ''' </summary>
    Private Function BuildXml(ByVal data As FicheArbreData) As String
        Dim result As String

        Dim attribs As New XmlRootAttribute("Report")


        Dim sb As New StringBuilder
        Dim s As New XmlSerializer(data.GetType, attribs)
        s.Serialize(XmlWriter.Create(sb), data)

        result = sb.ToString

        ' Every escaped "<" that is not followed by "br" is wrapped in a CDATA section. For
        ' example "&lt;5" becomes "<![CDATA[&lt;]]>5", while "&lt;br/&gt;" is left as it is.
        Dim rx As New Regex("(&lt;)(?!(br))")
        result = rx.Replace(result, "<![CDATA[&lt;]]>")


        Return result

    End Function

    ''' <summary>
    ''' Appends the current local time as yyyyMMdd-HHmmss after an underscore, so the name A12 at
    ''' 14:05:09 gives A12_ followed by the day and -140509. Two reports for the same tree within
    ''' one second get the same name.
    ''' </summary>
    Private Function GetReportId(ByVal nom As String) As String
        Dim dtNow As DateTime = DateTime.Now
        Dim Str As String = dtNow.ToString("yyyyMMdd-HHmmss")

        Dim KEY_TEMPLATE As String = "{0}_{1}"

        Return String.Format(KEY_TEMPLATE, New Object() {nom, Str})

    End Function

    ''' <summary>
    ''' Loads the XML data and reads the layout template, then creates a PdfReport with the
    ''' template's format and margins and registers the template font. It adds the date, page-number
    ''' and fixed text zones, and lets PdfReport apply the XSLT and write reportName into
    ''' reportSavePath. The returned path is combined from those same two values.
    ''' </summary>
    Private Function BuildReportPDF(ByVal xmlData As String, ByVal reportXmlPath As String, ByVal reportSavePath As String, ByVal reportName As String, ByVal xsltName As String, ByVal templatePDF As String, ByVal templateXml As String, ByVal pageFormat As iTextSharp.text.Rectangle) As String
        Dim xmlDoc As New XmlDocument
        ' Lecture des données
        xmlDoc.LoadXml(xmlData)

        Dim rTemplate As FicheArbreTemplate
        rTemplate = GetTemplate(templateXml)
        Dim iPdfRep As Welvoto.Pdf.Report.PdfReport
        iPdfRep = New Welvoto.Pdf.Report.PdfReport(rTemplate.Format, rTemplate.MarginLeft, rTemplate.MarginRight, rTemplate.MarginTop, rTemplate.MarginBottom)
        ' The PDF background is applied only when UseModel is set in the XML template. Otherwise
        ' templatePDF is never read.
        If rTemplate.UseModel Then iPdfRep.SetTemplate(templatePDF)

        ' taille police
        iTextSharp.text.FontFactory.RegisterDirectory(rTemplate.Font.FontDirectory)
        ' The font directory is registered so GetFont can find the template font by name. Cp1252
        ' selects the Windows Latin encoding, and True embeds the font in the PDF.
        Dim arialFont As iTextSharp.text.pdf.BaseFont = iTextSharp.text.FontFactory.GetFont(rTemplate.Font.FontName, "Cp1252", True).BaseFont

        ' Date du rapport
        Dim iFdateTemplateZone As FicheArbreTemplateZone
        Dim iDateZone As TextZone
        For Each iFdateTemplateZone In rTemplate.TextDateZones

            Dim dateNow As DateTime = DateTime.Now
            ' A date zone's Text is used as a DateTime format string, so a zone text of dd/MM/yyyy
            ' prints the current date in that pattern.
            iDateZone = New TextZone(dateNow.ToString(iFdateTemplateZone.Text), arialFont, iFdateTemplateZone.FontSize)
            iDateZone.SetPosition(iFdateTemplateZone.Alignement, iFdateTemplateZone.PositionX, iFdateTemplateZone.PositionY, iFdateTemplateZone.Rotation)
            ' FontColor holds three components, passed as red, green and blue in that order.
            iDateZone.SetRGBColorFill(iFdateTemplateZone.FontColor(0), iFdateTemplateZone.FontColor(1), iFdateTemplateZone.FontColor(2))
            iPdfRep.AddTextZone(iDateZone)
        Next

        ' Numero de page
        Dim iFPageTemplateZone As FicheArbreTemplateZone
        Dim iPageZone As TextZone
        For Each iFPageTemplateZone In rTemplate.TextPageZones
            iPageZone = New TextZone(iFPageTemplateZone.Text, arialFont, iFPageTemplateZone.FontSize)
            iPageZone.SetPosition(iFPageTemplateZone.Alignement, iFPageTemplateZone.PositionX, iFPageTemplateZone.PositionY, iFPageTemplateZone.Rotation)
            iPageZone.SetRGBColorFill(iFPageTemplateZone.FontColor(0), iFPageTemplateZone.FontColor(1), iFPageTemplateZone.FontColor(2))
            ' Page zones keep their Text unformatted and are handed over through AddTextPageZone,
            ' not AddTextZone.
            iPdfRep.AddTextPageZone(iPageZone)
        Next

        'Ajout des textes
        Dim iFTemplateZone As FicheArbreTemplateZone
        Dim iZone As TextZone
        For Each iFTemplateZone In rTemplate.TextZones

            iZone = New TextZone(iFTemplateZone.Text, arialFont, iFTemplateZone.FontSize)
            iZone.SetPosition(iFTemplateZone.Alignement, iFTemplateZone.PositionX, iFTemplateZone.PositionY, iFTemplateZone.Rotation)
            iZone.SetRGBColorFill(iFTemplateZone.FontColor(0), iFTemplateZone.FontColor(1), iFTemplateZone.FontColor(2))
            iPdfRep.AddTextZone(iZone)
        Next

        ' Both readers are disposed once GeneratePdf returns, which also closes the XSLT file.
        Using nodeR As New XmlNodeReader(xmlDoc)
            Using reader As New XmlTextReader(xsltName)
                iPdfRep.GeneratePdf(nodeR, reader, reportSavePath, reportName)
            End Using
        End Using

        Return System.IO.Path.Combine(reportSavePath, reportName)

    End Function


    ''' <summary>
    ''' Reads the XML layout template: Format, Margins and UseModel under /Template, the font
    ''' directory and name under Template/Font, and one zone per TextDateZone, TextPageZone and
    ''' TextZone element. InnerText is read without null checks, so every one of these nodes must be
    ''' present.
    ''' </summary>
    Private Function GetTemplate(ByVal templateFile As String) As FicheArbreTemplate

        Dim result As New FicheArbreTemplate

        'Lecture de la configuration de base
        Dim xTemplate As New XmlDocument
        xTemplate.Load(templateFile)


        'Specification du format et des marges
        result.SetFormat(xTemplate.SelectSingleNode("/Template/Format").InnerText)
        result.SetMargins(xTemplate.SelectSingleNode("/Template/Margins").InnerText)
        result.SetUseModel(xTemplate.SelectSingleNode("/Template/UseModel").InnerText)


        'Specification de la taille de police
        Dim fontNode As XmlNode = xTemplate.SelectSingleNode("Template/Font")
        result.Font.SetFontDirectory(fontNode.SelectSingleNode("Directory").InnerText)
        result.Font.SetFontName(fontNode.SelectSingleNode("Name").InnerText)

        'Definition des zones de textes et dates
        Dim textDateZoneNode As XmlNode
        ' Zones are read after the format and margins are set, because GetTemplateZone passes the
        ' template's Format and Dimensions to each zone.
        For Each textDateZoneNode In xTemplate.SelectNodes("/Template/TextDateZones/TextDateZone")
            result.TextDateZones.Add(GetTemplateZone(result, textDateZoneNode))
        Next

        Dim textPageZoneNode As XmlNode
        For Each textPageZoneNode In xTemplate.SelectNodes("/Template/TextPageZones/TextPageZone")
            result.TextPageZones.Add(GetTemplateZone(result, textPageZoneNode))
        Next

        Dim textZoneNode As XmlNode
        For Each textZoneNode In xTemplate.SelectNodes("/Template/TextZones/TextZone")
            result.TextZones.Add(GetTemplateZone(result, textZoneNode))
        Next

        Return result

    End Function

    ''' <summary>
    ''' Builds one zone from its child elements Text, FontSize, Alignement, HorizontalPosition,
    ''' VerticalPosition, Rotation and Color. The two position elements carry a from attribute that
    ''' is passed along with their value. Each zone is created with the template's format and
    ''' dimensions.
    ''' </summary>
    Private Function GetTemplateZone(ByVal template As FicheArbreTemplate, ByVal node As XmlNode) As FicheArbreTemplateZone
        Dim result As New FicheArbreTemplateZone(template.Format, template.Dimensions)
        'Contenu de la zone de texte
        result.Text = node.SelectSingleNode("Text").InnerText

        'Définition de la police de caractére
        result.SetFontSize(node.SelectSingleNode("FontSize").InnerText)
        result.SetAlignement(node.SelectSingleNode("Alignement").InnerText)

        'Définition de la position en X
        Dim xNode As XmlNode = node.SelectSingleNode("HorizontalPosition")
        result.SetPositionX(xNode.Attributes("from").Value, xNode.InnerText)

        'Définition de la position en Y
        Dim yNode As XmlNode = node.SelectSingleNode("VerticalPosition")
        result.SetPositionY(yNode.Attributes("from").Value, yNode.InnerText)


        result.SetRotation(node.SelectSingleNode("Rotation").InnerText)
        result.SetFontColor(node.SelectSingleNode("Color").InnerText)

        Return result
    End Function

    ''' <summary>
    ''' Switches to layout view, removes every page layout element that is not a map frame, and
    ''' inserts the title block from GetCartouche. It then exports the layout as a JPEG, whose path
    ''' and title are written into ficheData. The finally block runs on success and on failure
    ''' alike.
    ''' </summary>
    Private Function GenererExport(ByVal activeView As IActiveView, ByVal ficheData As FicheArbreData)
        Dim pDoc As IMxDocument = CType(ArcMAP.Document, IMxDocument)
        Dim currentActiveView As IActiveView = pDoc.ActiveView
        Dim deletedElements As New System.Collections.Generic.List(Of IElement)
        Dim addedCartouche As IElement = Nothing

        Try

            If Not (pDoc.ActiveView Is pDoc.PageLayout) Then
                ' The data view's rotation is set to 0 before the active view is switched to the
                ' page layout.
                pDoc.ActiveView.ScreenDisplay.DisplayTransformation.Rotation = 0
                pDoc.ActiveView = pDoc.PageLayout
            End If

            'Suppression des éléments de la carte
            Dim pGraphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pDoc.PageLayout
            Dim pElt As ESRI.ArcGIS.Carto.IElement
            ' After each deletion the container is reset, so enumeration starts again from the
            ' first element. Map frames are skipped and stay in place, so the loop ends once only
            ' map frames remain.
            pGraphicsContainer.Reset()
            pElt = pGraphicsContainer.Next
            While Not pElt Is Nothing
                If TypeOf (pElt) Is ESRI.ArcGIS.Carto.IMapFrame = False Then
                    ' Deleted elements are collected in order so the finally block can add them
                    ' back to the layout.
                    deletedElements.Add(pElt)
                    pGraphicsContainer.DeleteElement(pElt)
                    pGraphicsContainer.Reset()
                End If
                pElt = pGraphicsContainer.Next
            End While

            'Ajoute du cartouche 
            'Récupération du cartouche
            Dim pCartouche As IElement = GetCartouche(ficheData)

            'Ajout de l'élément
            pGraphicsContainer.AddElement(pCartouche, 0)
            addedCartouche = pCartouche


            'Export de la carte
            Dim pExport As IExport = New ExportJPEG
            Dim pPrntExport As New ESRI.ArcGIS.Carto.PrintAndExport

            Dim reportSavePath As String
            ' The JPEG goes to the folder in the report_save_path preference, which is separate
            ' from the PDF folder. The path is concatenated directly, so the preference must end
            ' with a separator.
            reportSavePath = CType(Preferences.Property("report_save_path"), String)
            If ficheData.noInventaire = String.Empty Or ficheData.noInventaire = "Non définie" Then
                pExport.ExportFileName = String.Concat(reportSavePath, GetReportId(ficheData.idArbre), ".jpg")
            Else
                pExport.ExportFileName = String.Concat(reportSavePath, GetReportId(ficheData.noInventaire), ".jpg")
            End If

            ' The third argument is the output resolution. True clips the output to the graphics
            ' extent of the layout.
            pPrntExport.Export(pDoc.ActiveView, pExport, 300, True, Nothing)
            ficheData.carte = pExport.ExportFileName
            ' The title reads Plan de situation de, the full name and n°, followed by the same
            ' inventory-or-id choice used for the file name.
            ficheData.titreCarte = "Plan de situation de " & ficheData.nomComplet & " n° "
            If ficheData.noInventaire = String.Empty Or ficheData.noInventaire = "Non définie" Then
                ficheData.titreCarte = ficheData.titreCarte & ficheData.idArbre
            Else
                ficheData.titreCarte = ficheData.titreCarte & ficheData.noInventaire
            End If

            pExport.Cleanup()

        Catch ex As Exception
            Throw ex
        Finally
            ' The title block is taken out and the deleted elements are put back.
            Dim pLayoutContainer As ESRI.ArcGIS.Carto.IGraphicsContainer = pDoc.PageLayout
            If Not addedCartouche Is Nothing Then pLayoutContainer.DeleteElement(addedCartouche)
            For Each pDeleted As IElement In deletedElements
                pLayoutContainer.AddElement(pDeleted, 0)
            Next
            'Retablit la projection dans la vue activeView d'origine
            pDoc.ActiveView = currentActiveView
        End Try

    End Function

    ''' <summary>
    ''' Opens the map document named by the fichearbre_cartouche preference through GxMap, walks its
    ''' page layout and returns the first group element. If the layout holds no group element,
    ''' Nothing is returned. A missing file, or any other error, is raised as an AppException.
    ''' </summary>
    Private Function GetCartouche(ByVal ficheData As FicheArbreData) As IElement
        Try
            Dim grobj As IGxFile = New GxMapClass
            Dim cartPath As String = String.Concat(App.GetTopoFormsWorkspacePath, "ThematicsJALTERIA\", App.ThematicName, "\Configuration\")
            Dim cartPath_nom As String = CType(cartPath & Preferences.Property("fichearbre_cartouche"), String)

            If Not File.Exists(cartPath_nom) Then
                Throw New AppException("Le fichier " & cartPath_nom & " n'existe pas.")
            End If

            grobj.Path = cartPath_nom
            Dim pGrCont As IGraphicsContainer : pGrCont = CType(grobj, IGxMapPageLayout).PageLayout
            Dim pGrContGroup As IGroupElement = Nothing
            Dim pElement As IElement : pGrCont.Reset()
            pElement = pGrCont.Next
            ' Enumeration stops at the first IGroupElement, so any later groups in the document's
            ' layout are never looked at.
            While Not pElement Is Nothing
                If TypeOf (pElement) Is IGroupElement Then
                    pGrContGroup = CType(pElement, IGroupElement) : Exit While
                End If
                pElement = pGrCont.Next
            End While

            'Retourne l'élément sélectionné
            Return pGrContGroup

        Catch ae As AppException
            Throw ae
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Function

End Class
End Namespace
