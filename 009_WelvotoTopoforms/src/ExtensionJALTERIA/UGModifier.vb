' An ArcMap tool that, on mouse-up, picks the UG feature under the click and opens the
' frmModifierUG dialog for it. It is enabled under the same extension and edit-session conditions
' as the merge command. The click point is widened into a box by the selection search tolerance,
' and the UG layers are searched in order. The first feature found must belong to the active
' gestionnaire; it is made the only selected feature, and then the dialog opens modally. On an
' error the saved selection of that layer is put back, and the wait cursor is reset in the end.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.ESRI.Data
Imports Welvoto.Topoforms.Engine.API

Namespace ExtensionJALTERIA
''' <summary>
''' The map tool exposed to COM and registered in the same way as the merge command.
''' </summary>
<ComClass(UGModifier.ClassId, UGModifier.InterfaceId, UGModifier.EventsId)> _
<ProgId("Welvoto.Topoforms.ExtensionJALTERIA.UGModifier")> _
Public NotInheritable Class UGModifier
	Inherits BaseTool

#Region "COM GUIDs"
	''' <summary>
	''' These GUIDs fix the tool's COM identity for registration.
	''' </summary>
	Public Const ClassId As String = "8eac9632-de3f-4615-ba18-7ef98a6e1b52"
	Public Const InterfaceId As String = "8c30caa5-4607-47b2-979b-0e73cd2bf5c4"
	Public Const EventsId As String = "2dca49c9-367d-4681-8c03-160c82c02cc5"
#End Region

#Region "COM Registration Function(s)"
	''' <summary>
	''' Adds the class to the MxCommands category when the assembly is registered.
	''' </summary>
	<ComRegisterFunction(), ComVisible(False)>
	Public Shared Sub RegisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryRegistration(registerType)
	End Sub

	<ComUnregisterFunction, ComVisible(False)>
	Public Shared Sub UnregisterFunction(ByVal registerType As Type)
		' Required for ArcGIS Component Category Registrar support
		ArcGISCategoryUnregistration(registerType)
	End Sub

#Region "ArcGIS Component Category Registrar generated code"
	Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
		' The doubled braces produce a key such as HKEY_CLASSES_ROOT\CLSID\{g} for a GUID g.
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Register(sKey)
	End Sub
	Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
		Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
		MxCommands.Unregister(sKey)
	End Sub

#End Region
#End Region

    ''' <summary>
    ''' Taken from the hook in OnCreate and handed to the dialog.
    ''' </summary>
    Private m_application As IApplication

    ''' <summary>
    ''' Resource captions are set first; a bitmap that fails to load is only traced.
    ''' </summary>
    Public Sub New()
        MyBase.m_category = ResMan.GetString("IDS_TLBUG_CATEGORY")
        MyBase.m_caption = ResMan.GetString("IDS_TLB_MODIFIERUG_CAPTION")
        MyBase.m_message = ResMan.GetString("IDS_TLB_MODIFIERUG_MESSAGE")
        MyBase.m_toolTip = ResMan.GetString("IDS_TLB_MODIFIERUG_TOOLTYPE")
        MyBase.m_name = ResMan.GetString("IDS_TLB_MODIFIERUG_NAME")
        Try
            MyBase.m_bitmap = New Bitmap(Me.GetType().Assembly.GetManifestResourceStream("Welvoto.Topoforms.UGModifier.bmp"))
        Catch ex As Exception
            Trace.WriteLine(ex.Message, "Invalid Bitmap")
        End Try
    End Sub

	''' <summary>
	''' Loads the cursor from the embedded .cur resource each time it is read; if loading fails, the
	''' empty Catch falls through and the property yields 0, the Integer default.
	''' </summary>
	Public Overrides ReadOnly Property Cursor() As Integer
		Get
			Try
                Dim csCursor As New Windows.Forms.Cursor(Me.GetType.Assembly.GetManifestResourceStream("Welvoto.Topoforms.IdentifyExtended_select.cur"))
                Return csCursor.Handle.ToInt32
            Catch ex As Exception
            End Try
        End Get
    End Property

	''' <summary>
	''' The tool is available only with the extension enabled and an edit session open.
	''' </summary>
	Public Overrides ReadOnly Property Enabled() As Boolean
		Get
			If (modGlobalJALTERIA.Extension.State <> ESRI.ArcGIS.esriSystem.esriExtensionState.esriESEnabled) Then Return False
			If (Editor.EditState <> esriEditState.esriStateEditing) Then Return False
			Return True
		End Get
	End Property

	Public Overrides Sub OnCreate(ByVal hook As Object)
		If hook Is Nothing Then Exit Sub
		m_application = hook
	End Sub

    ''' <summary>
    ''' OnClick, OnMouseDown and OnMouseMove do nothing; all the work happens in OnMouseUp.
    ''' </summary>
    Public Overrides Sub OnClick()
        
    End Sub

    Public Overrides Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
    End Sub

    Public Overrides Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer)
        Dim ciCursor As IFeatureCursor = Nothing
        Dim ciFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = Nothing
        Dim ciOldCursor As System.Windows.Forms.Cursor = Nothing
        Dim pMxDoc As IMxDocument = Nothing
        Dim selsSel As ISelectionSet = Nothing
        Dim ctblselection As ITableSelection = Nothing
        Try
            ' The current cursor is saved so that Finally can restore it, and DoEvents lets the
            ' wait cursor appear before the search.
            ciOldCursor = System.Windows.Forms.Cursor.Current
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            System.Windows.Forms.Application.DoEvents()
            Dim ciMxApp As IMxApplication = ArcMAP
            pMxDoc = ArcMAP.Document
            Dim ciSelectionEnvironment As ISelectionEnvironment = ciMxApp.SelectionEnvironment


            ' The click is turned into a map point, and its zero-size envelope is grown on each
            ' side by the search tolerance, converted from pixels to map units.
            Dim ciPoint As IPoint = pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y)
            Dim gEnveloppe As IEnvelope = ciPoint.Envelope
            gEnveloppe.Expand(ConvertPixelsToMapUnits(pMxDoc.ActiveView, ciSelectionEnvironment.SearchTolerance), ConvertPixelsToMapUnits(pMxDoc.ActiveView, ciSelectionEnvironment.SearchTolerance), False)

            Dim iciFLUG As ESRI.ArcGIS.Geodatabase.IFeatureClass
            Dim tUg As Engine.ESRI.Data.ITable = modGlobalJALTERIA.Extension.Workspace.Dataset(String.Empty).Tables("UG")
            Dim Layers() As ESRI.ArcGIS.Carto.IFeatureLayer = Engine.ESRI.Data.modGlobal.GetLayers(tUg.SourceName)
            If Layers Is Nothing OrElse Layers.Length = 0 Then _
            Throw New AppException(ResMan.GetString("ERR_LAYER_NOTLOADED_").Replace("%0", tUg.SourceName))
            iciFLUG = Layers(0).FeatureClass

            Dim iFieldIndex_ValueGestionnaire As Integer = iciFLUG.FindField(tUg("CODE_GESTIONNAIRE").SourceColumnName)
            ' The filter uses the first layer's shape field name for every layer and matches
            ' features that intersect the box.
            Dim qfSpatial As ISpatialFilter = New SpatialFilter
            With qfSpatial
                .GeometryField = iciFLUG.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .Geometry = gEnveloppe
            End With

            For i As Integer = 0 To Layers.Length - 1
                Dim ciUGLayer As ESRI.ArcGIS.Carto.IGeoFeatureLayer = Layers(i)
                ' Only the first feature returned by each layer's search is examined.
                ciCursor = ciUGLayer.Search(qfSpatial, False)
                ciFeatureLayer = ciUGLayer
                Dim ciFeature As IFeature = ciCursor.NextFeature
                If Not ciFeature Is Nothing Then
                    Dim sCodeGestionnaire As String = modGlobalJALTERIA.Extension.Gestionnaire.GetCode()
                    ' This check comes before the selection is touched, so a refused UG leaves
                    ' ctblselection Nothing.
                    If ciFeature.Value(iFieldIndex_ValueGestionnaire) <> sCodeGestionnaire Then _
                        Throw New AppException("L'UG sélectionnée doit appartenir au gestionnaire actif.")

                    ' The layer's selection set is saved before it is cleared, so the Catch can
                    ' restore it. The partial refreshes before and after the change redraw both
                    ' the old and the new selection.
                    ctblselection = ciUGLayer
                    selsSel = ctblselection.SelectionSet
                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                    pMxDoc.FocusMap.ClearSelection()
                    ctblselection.Clear()
                    ctblselection.SelectionSet.Add(ciFeature.OID)
                    ctblselection.SelectionChanged()
                    pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
                    System.Windows.Forms.Application.DoEvents()
                    UpdateSelectionContentsView(pMxDoc)

                    ' The dialog gets the application, the chosen feature and its layer.
                    Dim frm As New frmModifierUG
                    frm.Application = m_application
                    frm.FeatUG = ciFeature
                    frm.FLUG = ciUGLayer
                    ' Whatever the dialog result, the handler stops here, so later layers are not
                    ' searched after the first hit.
                    If Not frm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then _
                        Exit For
                    Exit Sub
                End If
            Next

        Catch ex As Exception
            ' Every failure, including the ownership refusal, is wrapped and shown in a message
            ' box.
            With New AppException(ex)
                .ShowMsg(ResMan.GetString("IDS_MSG_TITLE"))
            End With
            'clearing the selection (only once it was saved: a refused UG leaves it untouched):
            If ctblselection Is Nothing Then Exit Try
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, ciFeatureLayer, Nothing)
            ctblselection.SelectionSet = selsSel
            pMxDoc.ActiveView.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, ciFeatureLayer, Nothing)
            System.Windows.Forms.Application.DoEvents()
            Exit Try
        Finally
            ' Only the cursor from the last layer searched is still referenced here; it and the
            ' document are released, and then the saved mouse cursor is restored.
            If Not ciCursor Is Nothing Then _
            If System.Runtime.InteropServices.Marshal.IsComObject(ciCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ciCursor)
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            If Not pMxDoc Is Nothing Then _
            If System.Runtime.InteropServices.Marshal.IsComObject(pMxDoc) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pMxDoc)
            System.Windows.Forms.Cursor.Current = ciOldCursor
        End Try
    End Sub
End Class
End Namespace
