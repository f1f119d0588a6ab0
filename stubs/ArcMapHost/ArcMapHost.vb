' Stand-in for ArcMap: a plain host program, not ArcMap. It plays only the host's part for the
' JALTERIA extension (009) on the ArcObjects stand-in (stubs/ESRI.ArcGIS.Data and
' stubs/ESRI.ArcGIS.Host): it writes the installation's registry values from its command line
' (as an installer would; never the licence values), opens a workspace file and works in its
' folder, puts its feature classes in the map as layers and its tables as standalone tables, makes
' the editor and a feature template per layer, creates the extension and enables it, shows the
' extension's toolbars with their commands, tools and controls, forwards clicks and map mouse
' events to the commands and the current tool, offers start/stop editing and full extent, draws the features
' plainly (selection highlighted). Messages go through the engine's InfoMsgBox form.
' Command line: ArcMapHost <workspace file> [<thematics root> <thematic name>]
Imports System.Data
Imports Microsoft.Win32
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports Engine = Welvoto.Topoforms.Engine

Public Module Program
    <STAThread>
    Public Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            MessageBox.Show("ArcMapHost <workspace file> [<thematics root> <thematic name>]", "ArcMap stand-in")
            Return
        End If
        Application.Run(MapHost.Start(args))
    End Sub
End Module

''' <summary>The main window: toolbars above, the map below.</summary>
Public Class MapHost
    Inherits Form

    ''' <summary>The extension's toolbars, as ArcMap lists them once the extension is installed.</summary>
    Public Shared ReadOnly ToolbarIds() As String = {"Welvoto.Topoforms.ExtensionJALTERIA.ToolbarJALTERIA",
        "Welvoto.Topoforms.ExtensionJALTERIA.ToolbarUG", "Welvoto.Topoforms.ExtensionJALTERIA.ToolbarRAP",
        "Welvoto.Topoforms.ExtensionJALTERIA.ToolbarINT"}
    Public Const ExtensionId As String = "Welvoto.Topoforms.ExtensionJALTERIA.Extension"

    Public ReadOnly MxApp As New MxApplication
    Public ReadOnly Workspace As IWorkspace
    Public ReadOnly Editor As Editor
    Public ReadOnly Extension As IExtension
    Public ReadOnly Toolbars As New List(Of ToolStrip)
    Private ReadOnly m_items As New Dictionary(Of ToolStripItem, ICommandItem)
    Private ReadOnly m_map As New MapPanel
    Private ReadOnly m_status As New StatusStrip
    Private ReadOnly m_timer As New Timer With {.Interval = 300}

    ''' <summary>Writes the installation's values when given, then opens the workspace file.</summary>
    Public Shared Function Start(ByVal args() As String) As MapHost
        If args.Length >= 3 Then Install(args(1), args(2))
        Engine.App.InfoMsgBox = New Engine.InfoMsgBox
        Return New MapHost(IO.Path.GetFullPath(args(0)))
    End Function

    ''' <summary>HKLM Software\Welvoto\TopoForms\Version M.m\Application: Path (thematics root), JALTERIA (thematic).</summary>
    Public Shared Sub Install(ByVal root As String, ByVal thematic As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Welvoto\TopoForms\Version " & Engine.App.GetTopoFormsVersion() & "\Application")
            key.SetValue("Path", IO.Path.GetFullPath(root).TrimEnd("/"c, "\"c) & "\")
            key.SetValue("JALTERIA", thematic)
        End Using
    End Sub

    Private Shared Function Uid(ByVal value As String) As UID
        Dim u As New UIDClass
        u.Value = value
        Return u
    End Function

    Private ReadOnly Property Map() As Map
        Get
            Return CType(CType(MxApp.Document, IMxDocument).FocusMap, Map)
        End Get
    End Property

    Private Sub New(ByVal workspaceFile As String)
        Text = "ArcMap stand-in - " & workspaceFile
        Size = New Size(1100, 750)
        ' Relative paths of the opened document are taken from its folder, as in ArcMap.
        Directory.SetCurrentDirectory(IO.Path.GetDirectoryName(workspaceFile))
        Workspace = New FileGDBWorkspaceFactoryClass().OpenFromFile(workspaceFile, 0)
        MxApp.hWnd = Handle.ToInt32()
        Editor = CType(MxApp.FindExtensionByCLSID(Uid("esriEditor.Editor")), Editor)
        AddLayersAndTables(workspaceFile)

        Dim top As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        m_map.Dock = DockStyle.Fill
        Controls.Add(m_map)
        Controls.Add(top)
        m_status.Items.Add(New ToolStripStatusLabel)
        Controls.Add(m_status)
        top.Controls.Add(EditorToolbar())

        Reflection.Assembly.Load("WelvotoTopoforms")
        Extension = MxApp.FindExtensionByCLSID(Uid(ExtensionId))
        CType(Extension, IExtensionConfig).State = esriExtensionState.esriESEnabled
        For Each id As String In ToolbarIds
            Dim strip As ToolStrip = ExtensionToolbar(id)
            Toolbars.Add(strip)
            top.Controls.Add(strip)
        Next
        CType(MxApp.Document, MxDocument).RaiseOpenDocument()

        AddHandler Map.ViewRefreshed, Sub() m_map.Invalidate()
        AddHandler Map.SelectionChanged, Sub() m_map.Invalidate()
        AddHandler m_map.Paint, AddressOf PaintMap
        AddHandler m_map.Resize, AddressOf MapResized
        AddHandler m_map.MouseDown, Sub(s, e) ForwardMouse(e, 0)
        AddHandler m_map.MouseMove, Sub(s, e) ForwardMouse(e, 1)
        AddHandler m_map.MouseUp, Sub(s, e) ForwardMouse(e, 2)
        AddHandler m_map.DoubleClick, Sub() If CurrentTool() IsNot Nothing Then CurrentTool().OnDblClick()
        AddHandler m_timer.Tick, AddressOf UpdateItems
        m_timer.Start()
        MapResized(Nothing, Nothing)
        Map.Extent = FullExtent()
    End Sub

    ''' <summary>Feature classes become layers (points above lines above polygons), other tables standalone tables.</summary>
    Private Sub AddLayersAndTables(ByVal workspaceFile As String)
        Dim schema As New DataSet
        schema.ReadXmlSchema(workspaceFile)
        Dim fws As IFeatureWorkspace = CType(Workspace, IFeatureWorkspace)
        Dim templates As New ArrayClass
        Dim classes = schema.Tables.Cast(Of DataTable)().Where(Function(t) CStr(t.ExtendedProperties("DatasetType")) = "FeatureClass").
            Select(Function(t) fws.OpenFeatureClass(t.TableName)).OrderBy(Function(fc) fc.ShapeType)
        For Each fc As IFeatureClass In classes
            Dim layer As New FeatureLayer
            layer.FeatureClass = fc
            Map.AddLayer(layer)
            templates.Add(New EditTemplate(layer))
        Next
        Editor.AddTemplates(templates)
        For Each t As DataTable In schema.Tables
            If CStr(t.ExtendedProperties("DatasetType")) = "Table" AndAlso Not t.TableName.StartsWith("GDB_") Then
                Map.AddStandaloneTable(New StandaloneTable(fws.OpenTable(t.TableName)))
            End If
        Next
    End Sub

    ''' <summary>ArcMap's own tools: select, sketch, the current template, start and stop editing, full extent.</summary>
    Private Function EditorToolbar() As ToolStrip
        Dim strip As New ToolStrip With {.Dock = DockStyle.None, .GripStyle = ToolStripGripStyle.Hidden, .Text = "ArcMap"}
        AddItem(strip, MxApp.Document.CommandBars.Find(Uid("esriCore.SelectFeaturesTool")))
        AddItem(strip, MxApp.Document.CommandBars.Find(Uid("esriEditor.SketchTool")))
        Dim template As New ToolStripComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        For i As Integer = 0 To Editor.TemplateCount - 1
            template.Items.Add(Editor.Template(i).Layer.Name)
        Next
        AddHandler template.SelectedIndexChanged, Sub() Editor.CurrentTemplate = Editor.Template(template.SelectedIndex)
        ' Choosing the template shown again chooses it again (it gives the create task back).
        AddHandler template.DropDownClosed, Sub() If template.SelectedIndex >= 0 Then Editor.CurrentTemplate = Editor.Template(template.SelectedIndex)
        If Editor.TemplateCount > 0 Then template.SelectedIndex = Editor.TemplateCount - 1
        strip.Items.Add(template)
        ' As in ArcMap, Start Editing is offered only while no edit session is open.
        Dim start As ToolStripItem = strip.Items.Add("Start Editing", Nothing, Sub() If Editor.EditState <> esriEditState.esriStateEditing Then Editor.StartEditing(Workspace))
        AddHandler m_timer.Tick, Sub() start.Enabled = Editor.EditState <> esriEditState.esriStateEditing
        strip.Items.Add("Stop Editing", Nothing, AddressOf StopEditing)
        strip.Items.Add("Full Extent", Nothing, Sub()
                                                   Map.Extent = FullExtent()
                                                   Map.Refresh()
                                               End Sub)
        Return strip
    End Function

    Private Sub StopEditing()
        If Editor.EditState <> esriEditState.esriStateEditing Then Return
        Select Case MessageBox.Show(Me, "Save your edits?", Text, MessageBoxButtons.YesNoCancel)
            Case DialogResult.Yes : Editor.StopEditing(True)
            Case DialogResult.No : Editor.StopEditing(False)
        End Select
        m_map.Invalidate()
    End Sub

    ''' <summary>A toolbar from its definition: each item is found (made and created) by its ProgId.</summary>
    Private Function ExtensionToolbar(ByVal id As String) As ToolStrip
        Dim definition As IToolBarDef = CType(MxApp.Document.CommandBars.Find(Uid(id)), CommandBar).Definition
        Dim strip As New ToolStrip With {.Dock = DockStyle.None, .GripStyle = ToolStripGripStyle.Hidden, .Name = definition.Name, .Text = definition.Caption}
        strip.Items.Add(New ToolStripLabel(definition.Caption) With {.Font = New Font(strip.Font, FontStyle.Bold)})
        For i As Integer = 0 To definition.ItemCount - 1
            Dim itemDef As New ItemDef
            definition.GetItemInfo(i, itemDef)
            If itemDef.Group Then strip.Items.Add(New ToolStripSeparator)
            AddItem(strip, MxApp.Document.CommandBars.Find(Uid(itemDef.ID)))
        Next
        Return strip
    End Function

    ''' <summary>A tool control shows its own window; a command or tool is a button.</summary>
    Private Sub AddItem(ByVal strip As ToolStrip, ByVal item As ICommandItem)
        Dim command As ICommand = item.Command
        Dim control As ToolStripItem
        If TypeOf command Is IToolControl Then
            control = New ToolWindow(Windows.Forms.Control.FromHandle(New IntPtr(CType(command, IToolControl).hWnd)))
        Else
            control = New ToolStripButton(command.Caption) With {.ToolTipText = command.Tooltip}
            AddHandler control.Click, Sub() ClickItem(item)
        End If
        m_items(control) = item
        strip.Items.Add(control)
    End Sub

    Public Sub ClickItem(ByVal item As ICommandItem)
        If TypeOf item.Command Is ITool Then MxApp.CurrentTool = item
        item.Command.OnClick()
        m_map.Invalidate()
    End Sub

    Private Sub UpdateItems(ByVal sender As Object, ByVal e As EventArgs)
        m_status.Items(0).Text = MxApp.StatusBar.Message(0)
        For Each entry In m_items
            Try
                entry.Key.Enabled = entry.Value.Command.Enabled
                If TypeOf entry.Key Is ToolStripButton Then
                    CType(entry.Key, ToolStripButton).Checked = entry.Value.Command.Checked OrElse MxApp.CurrentTool Is entry.Value
                End If
            Catch
                entry.Key.Enabled = False
            End Try
        Next
    End Sub

    Private Function CurrentTool() As ITool
        If MxApp.CurrentTool Is Nothing Then Return Nothing
        Return TryCast(MxApp.CurrentTool.Command, ITool)
    End Function

    ''' <summary>Button: 1 left, 2 right, 4 middle; Shift: 1 shift, 2 ctrl, 4 alt; X/Y in the map's pixels.</summary>
    Private Sub ForwardMouse(ByVal e As MouseEventArgs, ByVal kind As Integer)
        Dim tool As ITool = CurrentTool()
        If tool Is Nothing Then Return
        Dim button As Integer = If(e.Button = MouseButtons.Left, 1, 0) Or If(e.Button = MouseButtons.Right, 2, 0) Or If(e.Button = MouseButtons.Middle, 4, 0)
        Dim shift As Integer = If((ModifierKeys And Keys.Shift) <> 0, 1, 0) Or If((ModifierKeys And Keys.Control) <> 0, 2, 0) Or If((ModifierKeys And Keys.Alt) <> 0, 4, 0)
        Select Case kind
            Case 0 : tool.OnMouseDown(button, shift, e.X, e.Y)
            Case 1 : tool.OnMouseMove(button, shift, e.X, e.Y)
            Case 2 : tool.OnMouseUp(button, shift, e.X, e.Y)
        End Select
        If kind <> 1 Then m_map.Invalidate()
    End Sub

    Private Sub MapResized(ByVal sender As Object, ByVal e As EventArgs)
        Dim frame As New tagRECT With {.right = Math.Max(m_map.ClientSize.Width, 1), .bottom = Math.Max(m_map.ClientSize.Height, 1)}
        Map.ScreenDisplay.DisplayTransformation.DeviceFrame = frame
        m_map.Invalidate()
    End Sub

    Private Function FullExtent() As IEnvelope
        Dim all As IEnvelope = Nothing
        For i As Integer = 0 To Map.LayerCount - 1
            Dim cursor As IFeatureCursor = CType(Map.Layer(i), IFeatureLayer).FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                If all Is Nothing Then all = f.Extent Else all.Union(f.Extent)
                f = cursor.NextFeature()
            End While
        Next
        If all Is Nothing Then all = New EnvelopeClass : all.PutCoords(0, 0, 100, 100)
        all.Expand(1.5, 1.5, True)
        Return all
    End Function

    ''' <summary>Polygons and lines as outlines, points as dots; selected features in cyan; the sketch in red.</summary>
    Private Sub PaintMap(ByVal sender As Object, ByVal e As PaintEventArgs)
        Dim t As ESRI.ArcGIS.Display.IDisplayTransformation = Map.ScreenDisplay.DisplayTransformation
        For i As Integer = Map.LayerCount - 1 To 0 Step -1
            Dim layer As IFeatureLayer = CType(Map.Layer(i), IFeatureLayer)
            If Not CType(layer, ILayer).Visible Then Continue For
            Dim selected As New HashSet(Of Integer)
            Dim ids As ESRI.ArcGIS.Geodatabase.IEnumIDs = CType(layer, IFeatureSelection).SelectionSet.IDs
            Dim id As Integer = ids.Next()
            While id <> -1
                selected.Add(id)
                id = ids.Next()
            End While
            Dim cursor As IFeatureCursor = layer.FeatureClass.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                Draw(e.Graphics, t, f.Shape, If(selected.Contains(f.OID), Color.Cyan, If(TypeOf f.Shape Is IPoint, Color.DarkGreen, Color.SaddleBrown)))
                f = cursor.NextFeature()
            End While
        Next
        If Editor.EditState = esriEditState.esriStateEditing AndAlso Editor.Geometry IsNot Nothing Then Draw(e.Graphics, t, Editor.Geometry, Color.Red)
    End Sub

    Private Shared Sub Draw(ByVal g As Graphics, ByVal t As ESRI.ArcGIS.Display.IDisplayTransformation, ByVal shape As IGeometry, ByVal color As Color)
        If shape Is Nothing OrElse shape.IsEmpty Then Return
        Dim x, y As Integer
        If TypeOf shape Is IPoint Then
            t.FromMapPoint(CType(shape, IPoint), x, y)
            Using b As New SolidBrush(color)
                g.FillEllipse(b, x - 4, y - 4, 9, 9)
            End Using
            Return
        End If
        Using pen As New Pen(color, 2)
            Dim parts As IGeometryCollection = CType(shape, IGeometryCollection)
            For p As Integer = 0 To parts.GeometryCount - 1
                Dim points As IPointCollection = CType(parts.Geometry(p), IPointCollection)
                Dim pixels As New List(Of Drawing.Point)
                For k As Integer = 0 To points.PointCount - 1
                    t.FromMapPoint(points.Point(k), x, y)
                    pixels.Add(New Drawing.Point(x, y))
                Next
                If pixels.Count > 1 AndAlso TypeOf shape Is IPolygon Then
                    g.DrawPolygon(pen, pixels.ToArray())
                ElseIf pixels.Count > 1 Then
                    g.DrawLines(pen, pixels.ToArray())
                End If
            Next
        End Using
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        m_timer.Stop()
        MxApp.Shutdown()
        MyBase.OnFormClosed(e)
    End Sub

    Private Class ItemDef
        Implements IItemDef
        Public Property ID() As String Implements IItemDef.ID
        Public Property Group() As Boolean Implements IItemDef.Group
    End Class

    ''' <summary>A tool control's window on a toolbar keeps its width (at least the one it was made with).</summary>
    Private Class ToolWindow
        Inherits ToolStripControlHost
        Private ReadOnly m_size As Size
        Public Sub New(ByVal window As Control)
            MyBase.New(window)
            m_size = window.Size
        End Sub
        Public Overrides Function GetPreferredSize(ByVal constrainingSize As Size) As Size
            Return New Size(Math.Max(m_size.Width, Control.Width), m_size.Height)
        End Function
    End Class

    Private Class MapPanel
        Inherits Panel
        Public Sub New()
            DoubleBuffered = True
            BackColor = Color.White
        End Sub
    End Class
End Class
