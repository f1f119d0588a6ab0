' Stand-in for ArcMap/ArcObjects (ESRI.ArcGIS.Editor): ArcMap's editor extension. An edit
' session runs on a workspace of the geodatabase stand-in; the workspace's edit hook and edit
' events are raised again as the editor's events. The sketch tool builds a sketch from map clicks
' and, with an edit task, stores it as a new feature of the target layer.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

Namespace ESRI.ArcGIS.Editor

    ''' <summary>
    ''' ArcObjects also has esriStateEditingUnfocused, for a session whose map is not the focused
    ''' map. This stub defines only these two states and reports only these two.
    ''' </summary>
    Public Enum esriEditState
        esriStateNotEditing = 0
        esriStateEditing = 1
    End Enum

    Public Interface IEditTask
        ReadOnly Property Name() As String
    End Interface

    Public Interface IEditor
        ReadOnly Property EditWorkspace() As IWorkspace
        ReadOnly Property EditState() As esriEditState
        ReadOnly Property Map() As IMap
        Property CurrentTask() As IEditTask
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StartOperation()
        Sub StopOperation(ByVal menuText As String)
        Sub AbortOperation()
    End Interface

    Public Interface IEditor3
        ReadOnly Property TemplateCount() As Integer
        ReadOnly Property Template(ByVal Index As Integer) As IEditTemplate
        Property CurrentTemplate() As IEditTemplate
        Sub AddTemplates(ByVal templates As IArray)
    End Interface

    Public Interface IEditLayers
        ReadOnly Property CurrentLayer() As IFeatureLayer
        Sub SetCurrentLayer(ByVal Layer As IFeatureLayer, ByVal subtype As Integer)
    End Interface

    Public Interface IEditSketch
        Property GeometryType() As esriGeometryType
        Property Geometry() As IGeometry
        Sub AddPoint(ByVal point As IPoint, ByVal allowUndo As Boolean)
        Sub FinishSketch()
    End Interface

    Public Interface IEditEvents_Event
        Event OnCreateFeature(ByVal obj As IObject)
        Event OnChangeFeature(ByVal obj As IObject)
        Event OnDeleteFeature(ByVal obj As IObject)
        Event OnStartEditing()
        Event OnStopEditing(ByVal save As Boolean)
        Event OnUndo()
        Event OnRedo()
        Event OnCurrentLayerChanged()
        Event OnSketchFinished()
    End Interface

    Public Interface IEditEvents2_Event
        Event BeforeStopOperation()
    End Interface

    Friend Class CreateNewFeatureTask
        Implements IEditTask
        Public ReadOnly Property Name() As String Implements IEditTask.Name
            Get
                Return "Create New Feature"
            End Get
        End Property
    End Class

    <ProgId("esriEditor.Editor")>
    Public Class Editor
        Implements IExtension, IEditor, IEditor3, IEditLayers, IEditSketch, IEditEvents_Event, IEditEvents2_Event

        Private m_application As IApplication
        Private m_workspace As IWorkspace
        Private m_currentTask As IEditTask = New CreateNewFeatureTask
        Private ReadOnly m_templates As New List(Of IEditTemplate)
        Private m_currentTemplate As IEditTemplate
        Private m_currentLayer As IFeatureLayer
        Private m_sketchType As esriGeometryType = esriGeometryType.esriGeometryPolygon
        Private m_sketch As IGeometry
        Private ReadOnly m_sketchPoints As New List(Of IPoint)

        Public Event OnCreateFeature(ByVal obj As IObject) Implements IEditEvents_Event.OnCreateFeature
        Public Event OnChangeFeature(ByVal obj As IObject) Implements IEditEvents_Event.OnChangeFeature
        Public Event OnDeleteFeature(ByVal obj As IObject) Implements IEditEvents_Event.OnDeleteFeature
        Public Event OnStartEditing() Implements IEditEvents_Event.OnStartEditing
        Public Event OnStopEditing(ByVal save As Boolean) Implements IEditEvents_Event.OnStopEditing
        Public Event OnUndo() Implements IEditEvents_Event.OnUndo
        Public Event OnRedo() Implements IEditEvents_Event.OnRedo
        Public Event OnCurrentLayerChanged() Implements IEditEvents_Event.OnCurrentLayerChanged
        Public Event OnSketchFinished() Implements IEditEvents_Event.OnSketchFinished
        Public Event BeforeStopOperation() Implements IEditEvents2_Event.BeforeStopOperation

        ' ---- IExtension ----

        Public ReadOnly Property Name() As String Implements IExtension.Name
            Get
                ' ArcMap's editor extension reports its name as "ESRI Object Editor". This stub
                ' returns "Editor" instead.
                Return "Editor"
            End Get
        End Property

        Public Sub Startup(ByRef initializationData As Object) Implements IExtension.Startup
            m_application = TryCast(initializationData, IApplication)
        End Sub

        Public Sub Shutdown() Implements IExtension.Shutdown
            If EditState = esriEditState.esriStateEditing Then StopEditing(False)
        End Sub

        ' ---- edit session ----

        Public ReadOnly Property EditWorkspace() As IWorkspace Implements IEditor.EditWorkspace
            Get
                Return m_workspace
            End Get
        End Property

        ''' <summary>Editing while the session's workspace is being edited.</summary>
        Public ReadOnly Property EditState() As esriEditState Implements IEditor.EditState
            Get
                If m_workspace IsNot Nothing AndAlso CType(m_workspace, IWorkspaceEdit).IsBeingEdited() Then Return esriEditState.esriStateEditing
                Return esriEditState.esriStateNotEditing
            End Get
        End Property

        Public ReadOnly Property Map() As IMap Implements IEditor.Map
            Get
                Return CType(m_application.Document, ArcMapUI.IMxDocument).FocusMap
            End Get
        End Property

        Public Property CurrentTask() As IEditTask Implements IEditor.CurrentTask
            Get
                Return m_currentTask
            End Get
            Set(ByVal value As IEditTask)
                m_currentTask = value
            End Set
        End Property

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If EditState = esriEditState.esriStateEditing Then Throw New COMException("An edit session is already started.")
            m_workspace = workspace
            Dim edit As IWorkspaceEdit = CType(workspace, IWorkspaceEdit)
            If Not edit.IsBeingEdited() Then edit.StartEditing(True)
            Dim hook As IWorkspaceEditHook = CType(workspace, IWorkspaceEditHook)
            AddHandler hook.RowCreated, AddressOf RowCreated
            AddHandler hook.RowChanged, AddressOf RowChanged
            AddHandler hook.RowDeleted, AddressOf RowDeleted
            AddHandler hook.BeforeStopEditOperation, AddressOf BeforeStopEditOperation
            Dim events As IWorkspaceEditEvents_Event = CType(workspace, IWorkspaceEditEvents_Event)
            AddHandler events.OnUndoEditOperation, AddressOf UndoEditOperation
            AddHandler events.OnRedoEditOperation, AddressOf RedoEditOperation
            RaiseEvent OnStartEditing()
            ' As in ArcMap, the session starts on the chosen template: its layer is the current layer.
            CurrentTemplate = m_currentTemplate
        End Sub

        ''' <summary>Ends the session, saving the workspace's edits or not.</summary>
        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If m_workspace Is Nothing Then Return
            Dim edit As IWorkspaceEdit = CType(m_workspace, IWorkspaceEdit)
            If edit.IsBeingEdited() Then edit.StopEditing(saveChanges)
            Dim hook As IWorkspaceEditHook = CType(m_workspace, IWorkspaceEditHook)
            RemoveHandler hook.RowCreated, AddressOf RowCreated
            RemoveHandler hook.RowChanged, AddressOf RowChanged
            RemoveHandler hook.RowDeleted, AddressOf RowDeleted
            RemoveHandler hook.BeforeStopEditOperation, AddressOf BeforeStopEditOperation
            Dim events As IWorkspaceEditEvents_Event = CType(m_workspace, IWorkspaceEditEvents_Event)
            RemoveHandler events.OnUndoEditOperation, AddressOf UndoEditOperation
            RemoveHandler events.OnRedoEditOperation, AddressOf RedoEditOperation
            m_workspace = Nothing
            RaiseEvent OnStopEditing(saveChanges)
        End Sub

        Public Sub StartOperation() Implements IEditor.StartOperation
            CType(m_workspace, IWorkspaceEdit).StartEditOperation()
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            ' The menu text is ignored here. In ArcMap it labels the operation on the Undo and
            ' Redo menus.
            CType(m_workspace, IWorkspaceEdit).StopEditOperation()
        End Sub

        Public Sub AbortOperation() Implements IEditor.AbortOperation
            CType(m_workspace, IWorkspaceEdit).AbortEditOperation()
        End Sub

        Private Sub RowCreated(ByVal obj As IObject)
            RaiseEvent OnCreateFeature(obj)
        End Sub

        Private Sub RowChanged(ByVal obj As IObject)
            RaiseEvent OnChangeFeature(obj)
        End Sub

        Private Sub RowDeleted(ByVal obj As IObject)
            RaiseEvent OnDeleteFeature(obj)
        End Sub

        Private Sub BeforeStopEditOperation()
            RaiseEvent BeforeStopOperation()
        End Sub

        Private Sub UndoEditOperation()
            RaiseEvent OnUndo()
        End Sub

        Private Sub RedoEditOperation()
            RaiseEvent OnRedo()
        End Sub

        ' ---- templates and target layer ----

        Public ReadOnly Property TemplateCount() As Integer Implements IEditor3.TemplateCount
            Get
                Return m_templates.Count
            End Get
        End Property

        Public ReadOnly Property Template(ByVal Index As Integer) As IEditTemplate Implements IEditor3.Template
            Get
                Return m_templates(Index)
            End Get
        End Property

        Public Property CurrentTemplate() As IEditTemplate Implements IEditor3.CurrentTemplate
            Get
                Return m_currentTemplate
            End Get
            Set(ByVal value As IEditTemplate)
                ' As in ArcMap, choosing a template makes its layer the editor's current layer
                ' and gives back the create task (a command may have set the task to Nothing).
                m_currentTemplate = value
                If value IsNot Nothing Then m_currentTask = New CreateNewFeatureTask
                If value IsNot Nothing AndAlso TypeOf value.Layer Is IFeatureLayer Then SetCurrentLayer(CType(value.Layer, IFeatureLayer), 0)
            End Set
        End Property

        Public Sub AddTemplates(ByVal templates As IArray) Implements IEditor3.AddTemplates
            For i As Integer = 0 To templates.Count - 1
                m_templates.Add(CType(templates.Element(i), IEditTemplate))
            Next
        End Sub

        Public ReadOnly Property CurrentLayer() As IFeatureLayer Implements IEditLayers.CurrentLayer
            Get
                Return m_currentLayer
            End Get
        End Property

        Public Sub SetCurrentLayer(ByVal Layer As IFeatureLayer, ByVal subtype As Integer) Implements IEditLayers.SetCurrentLayer
            ' The subtype argument is ignored here. ArcMap also makes it the current subtype for
            ' new features. Only a change of layer raises OnCurrentLayerChanged.
            If Layer Is m_currentLayer Then Return
            m_currentLayer = Layer
            RaiseEvent OnCurrentLayerChanged()
        End Sub

        ''' <summary>Where a finished sketch goes: the current template's layer, else the current layer.</summary>
        Private ReadOnly Property TargetLayer() As IFeatureLayer
            Get
                If m_currentTemplate IsNot Nothing AndAlso TypeOf m_currentTemplate.Layer Is IFeatureLayer Then Return CType(m_currentTemplate.Layer, IFeatureLayer)
                Return m_currentLayer
            End Get
        End Property

        ' ---- sketch ----

        Public Property GeometryType() As esriGeometryType Implements IEditSketch.GeometryType
            Get
                Return m_sketchType
            End Get
            Set(ByVal value As esriGeometryType)
                m_sketchType = value
                m_sketchPoints.Clear()
            End Set
        End Property

        ''' <summary>The sketch finished last, or the one being drawn.</summary>
        Public Property Geometry() As IGeometry Implements IEditSketch.Geometry
            Get
                If m_sketchPoints.Count > 0 Then Return BuildSketch()
                Return m_sketch
            End Get
            Set(ByVal value As IGeometry)
                m_sketch = value
                m_sketchPoints.Clear()
            End Set
        End Property

        ''' <summary>Adds a vertex. The first vertex of a sketch under an edit task takes the
        ''' target layer's geometry type; a point sketch finishes at once.</summary>
        Public Sub AddPoint(ByVal point As IPoint, ByVal allowUndo As Boolean) Implements IEditSketch.AddPoint
            If m_sketchPoints.Count = 0 AndAlso m_currentTask IsNot Nothing AndAlso TargetLayer IsNot Nothing Then
                m_sketchType = TargetLayer.FeatureClass.ShapeType
            End If
            ' allowUndo is ignored here. ArcMap can undo each added vertex one by one when it is
            ' True, but vertices added to this stub's sketch cannot be undone.
            m_sketchPoints.Add(point)
            If m_sketchType = esriGeometryType.esriGeometryPoint Then FinishSketch()
        End Sub

        Private Function BuildSketch() As IGeometry
            If m_sketchType = esriGeometryType.esriGeometryPoint Then Return m_sketchPoints(m_sketchPoints.Count - 1)
            Dim shape As IPointCollection
            If m_sketchType = esriGeometryType.esriGeometryPolyline Then shape = New PolylineClass Else shape = New PolygonClass
            For Each p As IPoint In m_sketchPoints
                shape.AddPoint(p)
            Next
            Return CType(shape, IGeometry)
        End Function

        ''' <summary>Ends the sketch and raises OnSketchFinished; with an edit task, the sketch
        ''' is then stored as a new feature of the target layer (with the template's defaults)
        ''' in one operation, and becomes the map's selection.</summary>
        Public Sub FinishSketch() Implements IEditSketch.FinishSketch
            If m_sketchPoints.Count = 0 Then Return
            m_sketch = BuildSketch()
            m_sketchPoints.Clear()
            RaiseEvent OnSketchFinished()
            Dim layer As IFeatureLayer = TargetLayer
            If m_currentTask Is Nothing OrElse layer Is Nothing OrElse EditState <> esriEditState.esriStateEditing Then Return
            StartOperation()
            Try
                Dim feature As IFeature = layer.FeatureClass.CreateFeature()
                If TypeOf m_currentTemplate Is EditTemplate AndAlso m_currentTemplate.Layer Is layer Then
                    For Each d As KeyValuePair(Of String, Object) In CType(m_currentTemplate, EditTemplate).FieldDefaults
                        Dim i As Integer = feature.Fields.FindField(d.Key)
                        If i >= 0 Then feature.Value(i) = d.Value
                    Next
                End If
                feature.Shape = m_sketch
                feature.Store()
                StopOperation("Create")
                Map.ClearSelection()
                Dim selection As IFeatureSelection = CType(layer, IFeatureSelection)
                selection.Add(feature)
                selection.SelectionChanged()
            Catch
                AbortOperation()
                Throw
            End Try
        End Sub
    End Class

    ''' <summary>ArcMap's sketch tool: a left click adds a vertex at the clicked map point, a
    ''' double click finishes the sketch.</summary>
    <ProgId("esriEditor.SketchTool")>
    Public Class SketchTool
        Implements ICommand, ITool

        Private m_application As IApplication

        Private ReadOnly Property Editor() As IEditSketch
            Get
                Dim u As New UID
                u.Value = "esriEditor.Editor"
                Return CType(m_application.FindExtensionByCLSID(u), IEditSketch)
            End Get
        End Property

        Public ReadOnly Property Bitmap() As Integer Implements ICommand.Bitmap
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property Caption() As String Implements ICommand.Caption
            Get
                Return "Sketch Tool"
            End Get
        End Property

        Public ReadOnly Property Category() As String Implements ICommand.Category
            Get
                Return "Editor"
            End Get
        End Property

        Public ReadOnly Property Checked() As Boolean Implements ICommand.Checked
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Enabled() As Boolean Implements ICommand.Enabled
            Get
                Return CType(Editor, IEditor).EditState = esriEditState.esriStateEditing
            End Get
        End Property

        Public ReadOnly Property HelpContextID() As Integer Implements ICommand.HelpContextID
            Get
                Return 0
            End Get
        End Property

        Public ReadOnly Property HelpFile() As String Implements ICommand.HelpFile
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Message() As String Implements ICommand.Message
            Get
                Return "Draws a sketch on the map"
            End Get
        End Property

        Public ReadOnly Property Name() As String Implements ICommand.Name
            Get
                Return "Editor_SketchTool"
            End Get
        End Property

        Public ReadOnly Property Tooltip() As String Implements ICommand.Tooltip
            Get
                Return Caption
            End Get
        End Property

        Public Sub OnClick() Implements ICommand.OnClick
        End Sub

        Public Sub OnCreate(ByVal hook As Object) Implements ICommand.OnCreate
            m_application = CType(hook, IApplication)
        End Sub

        Public ReadOnly Property Cursor() As Integer Implements ITool.Cursor
            Get
                Return 0
            End Get
        End Property

        Public Function Deactivate() As Boolean Implements ITool.Deactivate
            Return True
        End Function

        Public Function OnContextMenu(ByVal X As Integer, ByVal Y As Integer) As Boolean Implements ITool.OnContextMenu
            ' Returns False, so no menu appears. ArcMap's sketch tool shows its sketch context
            ' menu on a right click, with Finish Sketch among the items.
            Return False
        End Function

        Public Sub OnDblClick() Implements ITool.OnDblClick
            Editor.FinishSketch()
        End Sub

        ''' <summary>
        ''' No keys are handled here. In ArcMap's sketch tool, F2 finishes the sketch.
        ''' </summary>
        Public Sub OnKeyDown(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyDown
        End Sub

        Public Sub OnKeyUp(ByVal keyCode As Integer, ByVal Shift As Integer) Implements ITool.OnKeyUp
        End Sub

        Public Sub OnMouseDown(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseDown
            If Button <> 1 Then Return
            Dim view As IActiveView = CType(m_application.Document, ArcMapUI.IMxDocument).ActiveView
            ' The clicked point is used as is. ArcMap's sketch tool snaps it to nearby features
            ' when snapping is on, and this stub does not.
            Editor.AddPoint(view.ScreenDisplay.DisplayTransformation.ToMapPoint(X, Y), True)
        End Sub

        Public Sub OnMouseMove(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseMove
        End Sub

        Public Sub OnMouseUp(ByVal Button As Integer, ByVal Shift As Integer, ByVal X As Integer, ByVal Y As Integer) Implements ITool.OnMouseUp
        End Sub

        Public Sub Refresh(ByVal hDC As Integer) Implements ITool.Refresh
        End Sub
    End Class

End Namespace
