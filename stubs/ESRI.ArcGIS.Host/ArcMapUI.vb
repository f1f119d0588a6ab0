' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.ArcMapUI): the ArcMap application and its map
' document, as plain objects a host program creates and the project's code reaches through
' IApplication. Nothing is drawn here; the host draws the map if it wants to.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxApplication
        ReadOnly Property SelectionEnvironment() As ISelectionEnvironment
    End Interface

    Public Interface IContentsView
        ReadOnly Property Name() As String
        Property Visible() As Boolean
    End Interface

    Public Interface IMxDocument
        ReadOnly Property FocusMap() As IMap
        Property ActiveView() As IActiveView
        ReadOnly Property PageLayout() As IPageLayout
        ReadOnly Property Maps() As IMaps
        ReadOnly Property CurrentContentsView() As IContentsView
        Sub UpdateContents()
    End Interface

    Public Interface IDocumentEvents_Event
        Event OpenDocument()
        Event NewDocument()
        Event ActiveViewChanged()
    End Interface

    Public Interface ITableWindow
        Sub Refresh()
    End Interface

    Public Interface ITableWindow3
        Sub FindOpenTableWindows(ByRef tableWindows As ISet)
    End Interface

    ''' <summary>ArcMap's table windows; the host shows none, so none are found open.</summary>
    Public Class TableWindowClass
        Implements ITableWindow, ITableWindow3

        Public Sub FindOpenTableWindows(ByRef tableWindows As ISet) Implements ITableWindow3.FindOpenTableWindows
            tableWindows = New SetClass
        End Sub

        Public Sub Refresh() Implements ITableWindow.Refresh
        End Sub
    End Class

    Public Class ContentsView
        Implements IContentsView

        Private ReadOnly m_name As String
        Private m_visible As Boolean

        Public Sub New(ByVal name As String, ByVal visible As Boolean)
            m_name = name
            m_visible = visible
        End Sub

        Public ReadOnly Property Name() As String Implements IContentsView.Name
            Get
                Return m_name
            End Get
        End Property

        Public Property Visible() As Boolean Implements IContentsView.Visible
            Get
                Return m_visible
            End Get
            Set(ByVal value As Boolean)
                m_visible = value
            End Set
        End Property
    End Class

    ''' <summary>The map document: one focus map, shown in the data view, and a page layout
    ''' holding a frame on it.</summary>
    Public Class MxDocument
        Implements IDocument, IMxDocument, IDocumentEvents_Event

        Private ReadOnly m_application As IApplication
        Private ReadOnly m_commandBars As CommandBars
        Private ReadOnly m_map As Map
        Private ReadOnly m_maps As Maps
        Private ReadOnly m_pageLayout As PageLayout
        Private ReadOnly m_contentsView As New ContentsView("Display", True)
        Private m_activeView As IActiveView

        Public Event OpenDocument() Implements IDocumentEvents_Event.OpenDocument
        ''' <summary>
        ''' Nothing in this class raises NewDocument. ActiveViewChanged is raised by the ActiveView
        ''' setter, and OpenDocument is raised only through RaiseOpenDocument.
        ''' </summary>
        Public Event NewDocument() Implements IDocumentEvents_Event.NewDocument
        Public Event ActiveViewChanged() Implements IDocumentEvents_Event.ActiveViewChanged

        Public Sub New(ByVal application As IApplication)
            m_application = application
            m_commandBars = New CommandBars(application)
            m_map = New Map()
            m_maps = New Maps(m_map)
            m_pageLayout = New PageLayout(m_map)
            m_activeView = m_map
        End Sub

        Public ReadOnly Property CommandBars() As ICommandBars Implements IDocument.CommandBars
            Get
                Return m_commandBars
            End Get
        End Property

        Public ReadOnly Property Parent() As IApplication Implements IDocument.Parent
            Get
                Return m_application
            End Get
        End Property

        Public ReadOnly Property FocusMap() As IMap Implements IMxDocument.FocusMap
            Get
                Return m_map
            End Get
        End Property

        Public Property ActiveView() As IActiveView Implements IMxDocument.ActiveView
            Get
                Return m_activeView
            End Get
            Set(ByVal value As IActiveView)
                If value Is m_activeView Then Return
                m_activeView = value
                RaiseEvent ActiveViewChanged()
            End Set
        End Property

        Public ReadOnly Property PageLayout() As IPageLayout Implements IMxDocument.PageLayout
            Get
                Return m_pageLayout
            End Get
        End Property

        Public ReadOnly Property Maps() As IMaps Implements IMxDocument.Maps
            Get
                Return m_maps
            End Get
        End Property

        Public ReadOnly Property CurrentContentsView() As IContentsView Implements IMxDocument.CurrentContentsView
            Get
                Return m_contentsView
            End Get
        End Property

        ''' <summary>
        ''' Does nothing here; in ArcMap it refreshes the table of contents to show changes to the
        ''' map's layers.
        ''' </summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub

        ''' <summary>Called by the host once it has put a document's layers in the map.</summary>
        Public Sub RaiseOpenDocument()
            RaiseEvent OpenDocument()
        End Sub
    End Class

    ''' <summary>ArcMap's application object: document, status bar, current tool, and the
    ''' extensions, made and started the first time they are looked up by class.</summary>
    Public Class MxApplication
        Implements IApplication, IMxApplication

        Private ReadOnly m_document As MxDocument
        Private ReadOnly m_statusBar As New StatusBar
        Private ReadOnly m_selectionEnvironment As New SelectionEnvironment
        Private ReadOnly m_extensions As New List(Of IExtension)
        Private m_currentTool As ICommandItem
        Private m_hWnd As Integer

        Public Sub New()
            m_document = New MxDocument(Me)
        End Sub

        Public ReadOnly Property Document() As IDocument Implements IApplication.Document
            Get
                Return m_document
            End Get
        End Property

        ''' <summary>Setting a tool deactivates the previous one (when it lets go).</summary>
        Public Property CurrentTool() As ICommandItem Implements IApplication.CurrentTool
            Get
                Return m_currentTool
            End Get
            Set(ByVal value As ICommandItem)
                If m_currentTool IsNot Nothing AndAlso m_currentTool IsNot value AndAlso TypeOf m_currentTool.Command Is SystemUI.ITool Then
                    If Not CType(m_currentTool.Command, SystemUI.ITool).Deactivate() Then Return
                End If
                m_currentTool = value
            End Set
        End Property

        Public ReadOnly Property StatusBar() As IStatusBar Implements IApplication.StatusBar
            Get
                Return m_statusBar
            End Get
        End Property

        ''' <summary>The main window's handle; the host sets it to its own window.</summary>
        Public Property hWnd() As Integer Implements IApplication.hWnd
            Get
                Return m_hWnd
            End Get
            Set(ByVal value As Integer)
                m_hWnd = value
            End Set
        End Property

        Public ReadOnly Property SelectionEnvironment() As ISelectionEnvironment Implements IMxApplication.SelectionEnvironment
            Get
                Return m_selectionEnvironment
            End Get
        End Property

        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            If extensionCLSID Is Nothing Then Return Nothing
            ' Unlike ArcMap, which loads its registered extensions itself, an extension here is
            ' made only the first time it is looked up. Existing ones are checked through Matches;
            ' otherwise the class is resolved and created with its parameterless constructor, and
            ' a class that is not found or is not an IExtension gives Nothing.
            Dim u As UIDClass = Identifier(extensionCLSID)
            For Each ext As IExtension In m_extensions
                If u.Matches(ext.GetType()) Then Return ext
            Next
            Dim t As Type = FindType(extensionCLSID)
            If t Is Nothing OrElse Not GetType(IExtension).IsAssignableFrom(t) Then Return Nothing
            Dim created As IExtension = CType(Activator.CreateInstance(t), IExtension)
            ' The extension is listed before Startup runs, so a lookup of the same class from
            ' inside its Startup returns this instance rather than creating a second one. Startup
            ' gets the application as its hook.
            m_extensions.Add(created)
            Dim hook As Object = Me
            created.Startup(hook)
            Return created
        End Function

        ''' <summary>Shuts the extensions down, as ArcMap does when it closes.</summary>
        Public Sub Shutdown()
            For Each ext As IExtension In m_extensions
                ext.Shutdown()
            Next
            m_extensions.Clear()
        End Sub
    End Class

    ''' <summary>ArcMap's select features tool: a click selects the features of the visible,
    ''' selectable feature layers within the search tolerance of the point (Shift adds to the
    ''' selection), then tells the map its selection changed.</summary>
    <Runtime.InteropServices.ProgId("esriCore.SelectFeaturesTool")>
    Public Class SelectFeaturesTool
        Implements SystemUI.ICommand, SystemUI.ITool

        Private m_application As IApplication

        Public ReadOnly Property Bitmap() As Integer Implements SystemUI.ICommand.Bitmap
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements SystemUI.ICommand.Caption
            Get
                Return "Select Features"
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements SystemUI.ICommand.Category
            Get
                Return "Selection"
            End Get
        End Property

        Public ReadOnly Property Checked() As Boolean Implements SystemUI.ICommand.Checked
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Enabled() As Boolean Implements SystemUI.ICommand.Enabled
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property HelpContextID() As Integer Implements SystemUI.ICommand.HelpContextID
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property HelpFile() As String Implements SystemUI.ICommand.HelpFile
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Message() As String Implements SystemUI.ICommand.Message
            Get
                Return "Selects features by clicking"
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements SystemUI.ICommand.Name
            Get
                Return "Query_SelectFeatures"
            End Get
        End Property

        Public ReadOnly Property Tooltip() As String Implements SystemUI.ICommand.Tooltip
            Get
                Return Caption
            End Get
        End Property

        Public Sub OnClick() Implements SystemUI.ICommand.OnClick
        End Sub

        Public Sub OnCreate(ByVal hook As Object) Implements SystemUI.ICommand.OnCreate
            m_application = CType(hook, IApplication)
        End Sub

        Public ReadOnly Property Cursor() As Integer Implements SystemUI.ITool.Cursor
            Get
                Return 0
            End Get
        End Property

        Public Function Deactivate() As Boolean Implements SystemUI.ITool.Deactivate
            Return True
        End Function

        Public Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements SystemUI.ITool.OnContextMenu
            Return False
        End Function

        Public Sub OnDblClick() Implements SystemUI.ITool.OnDblClick
        End Sub

        Public Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements SystemUI.ITool.OnKeyDown
        End Sub

        Public Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements SystemUI.ITool.OnKeyUp
        End Sub

        Public Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements SystemUI.ITool.OnMouseDown
        End Sub

        Public Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements SystemUI.ITool.OnMouseMove
        End Sub

        ''' <summary>
        ''' Selection happens on release, at the release point only. OnMouseDown and OnMouseMove do
        ''' nothing, so unlike ArcMap's tool no box can be dragged.
        ''' </summary>
        Public Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements SystemUI.ITool.OnMouseUp
            Dim document As IMxDocument = CType(m_application.Document, IMxDocument)
            Dim map As Map = CType(document.FocusMap, Map)
            Dim transformation As Display.IDisplayTransformation = map.ScreenDisplay.DisplayTransformation
            ' The search tolerance in pixels becomes map units through the map units per pixel
            ' across the visible width. For example, 3 pixels with bounds 1000 units wide on a
            ' 500-pixel frame gives 3 * 1000 / 500 = 6 units. Math.Max keeps a zero-width frame
            ' from dividing by zero.
            Dim tolerance As Double = CType(m_application, IMxApplication).SelectionEnvironment.SearchTolerance * transformation.VisibleBounds.Width / Math.Max(transformation.DeviceFrame.right - transformation.DeviceFrame.left, 1)
            Dim area As Geometry.IEnvelope = transformation.ToMapPoint(X, Y).Envelope
            area.Expand(tolerance, tolerance, False)
            ' Bit 1 of Shift is the Shift key, which adds to each layer's current selection;
            ' without it each layer's selection is replaced.
            Dim method As esriSelectionResultEnum = If((Shift And 1) = 1, esriSelectionResultEnum.esriSelectionResultAdd, esriSelectionResultEnum.esriSelectionResultNew)
            Dim layers As IEnumLayer = map.Layers(Nothing, True)
            Dim layer As ILayer = layers.Next()
            While layer IsNot Nothing
                If TypeOf layer Is IFeatureLayer AndAlso layer.Visible AndAlso CType(layer, IFeatureLayer).Selectable AndAlso layer.Valid Then
                    Dim filter As ISpatialFilter = New SpatialFilterClass
                    filter.Geometry = area
                    filter.GeometryField = CType(layer, IFeatureLayer).FeatureClass.ShapeFieldName
                    filter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    CType(layer, IFeatureSelection).SelectFeatures(filter, method, False)
                End If
                layer = layers.Next()
            End While
            map.PartialRefresh(esriViewDrawPhase.esriViewGeoSelection, Nothing, Nothing)
            map.OnSelectionChanged()
        End Sub

        Public Sub Refresh(ByVal hDC As Integer) Implements SystemUI.ITool.Refresh
        End Sub
    End Class

End Namespace
