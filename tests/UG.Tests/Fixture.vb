Imports Microsoft.Win32
Imports ArcMapHost
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI
Imports Welvoto.Topoforms.Engine

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The host started as its command line starts it (the path Host.Tests takes) on a copy of
''' the shipped thematic, manager VILLE chosen, an edit session open; the user at the message boxes
''' answers <see cref="Answer"/> and each text is kept in <see cref="Shown"/>.</summary>
Public Class Session
    Implements IInfoMsgBox, IDisposable

    Public ReadOnly Host As MapHost
    Public ReadOnly Shown As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK

    Shared Sub New()
        ' A machine registry of its own (Mono's file registry), so that other test runs at the same time keep their thematic path.
        Dim own As String = IO.Path.Combine(IO.Path.GetTempPath(), "ug-tests-registry-" & Process.GetCurrentProcess().Id)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", own)
    End Sub

    Public Sub New()
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), "ug-tests-" & Guid.NewGuid().ToString("N"))
        My.Computer.FileSystem.CopyDirectory(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ThematicsJALTERIA"), IO.Path.Combine(root, "ThematicsJALTERIA"))
        Host = MapHost.Start({IO.Path.Combine(root, "ThematicsJALTERIA", "Demo", "Data", "JALTERIA.xml"), root, "Demo"})
        Host.Show()
        Application.DoEvents()
        App.InfoMsgBox = Me
        Combo(1).SelectedItem = "Dupont - Marie"
        Combo(2).SelectedItem = "Ville"
        Host.Editor.StartEditing(Host.Workspace)
    End Sub

    Public Function Combo(ByVal item As Integer) As ComboBox
        Return CType(Host.Toolbars(0).Items(item), ToolStripControlHost).Control.Controls.OfType(Of ComboBox)().Single()
    End Function

    ''' <summary>A command of the extension, as the host made it (created with OnCreate).</summary>
    Public Function Item(ByVal name As String) As ICommandItem
        Dim id As New UIDClass
        id.Value = "Welvoto.Topoforms.ExtensionJALTERIA." & name
        Return Host.MxApp.Document.CommandBars.Find(id)
    End Function

    Public Sub Click(ByVal name As String)
        Host.ClickItem(Item(name))
        Application.DoEvents()
    End Sub

    ''' <summary>A click with the current tool at map coordinates x, y (down then up, left button).</summary>
    Public Sub ClickMap(ByVal x As Double, ByVal y As Double)
        Dim p As New PointClass
        p.PutCoords(x, y)
        Dim px, py As Integer
        CType(Host.MxApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).ActiveView.ScreenDisplay.DisplayTransformation.FromMapPoint(p, px, py)
        Dim tool As ITool = CType(Host.MxApp.CurrentTool.Command, ITool)
        tool.OnMouseDown(1, 0, px, py)
        tool.OnMouseUp(1, 0, px, py)
        Application.DoEvents()
    End Sub

    Public Function Layer(ByVal name As String) As IFeatureLayer
        Dim map As IMap = CType(Host.MxApp.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        For i As Integer = 0 To map.LayerCount - 1
            If map.Layer(i).Name = name Then Return CType(map.Layer(i), IFeatureLayer)
        Next
        Return Nothing
    End Function

    Public Sub SelectFeatures(ByVal layerName As String, ByVal ParamArray oids() As Integer)
        Dim selection As IFeatureSelection = CType(Layer(layerName), IFeatureSelection)
        For Each oid As Integer In oids
            selection.SelectionSet.Add(oid)
        Next
        selection.SelectionChanged()
    End Sub

    ''' <summary>Rows of a table of the workspace (all of them when where is Nothing).</summary>
    Public Function Rows(ByVal table As String, Optional ByVal where As String = Nothing) As List(Of IRow)
        Dim filter As IQueryFilter = Nothing
        If where IsNot Nothing Then filter = New QueryFilterClass With {.WhereClause = where}
        Dim cursor As ICursor = CType(Host.Workspace, IFeatureWorkspace).OpenTable(table).Search(filter, False)
        Dim result As New List(Of IRow)
        Dim row As IRow = cursor.NextRow()
        While row IsNot Nothing
            result.Add(row)
            row = cursor.NextRow()
        End While
        Return result
    End Function

    Public Shared Function Value(ByVal row As IRow, ByVal field As String) As Object
        Return row.Value(row.Fields.FindField(field))
    End Function

    ''' <summary>A UG of the manager VILLE, type ALIGNEMENT, drawn as a rectangle in one edit operation.</summary>
    Public Function AddUG(ByVal xmin As Double, ByVal ymin As Double, ByVal xmax As Double, ByVal ymax As Double) As IFeature
        Dim envelope As New EnvelopeClass
        envelope.PutCoords(xmin, ymin, xmax, ymax)
        Dim shape As New PolygonClass
        CType(shape, ISegmentCollection).SetRectangle(envelope)
        Dim edit As IWorkspaceEdit = CType(Host.Workspace, IWorkspaceEdit)
        edit.StartEditOperation()
        Dim ug As IFeature = Layer("UG").FeatureClass.CreateFeature()
        ug.Shape = shape
        ug.Value(ug.Fields.FindField("CODE_GESTIONNAIRE")) = "VILLE"
        ug.Value(ug.Fields.FindField("CODE_TY_UG")) = "ALIGNEMENT"
        ug.Store()
        edit.StopEditOperation()
        Return ug
    End Function

    ''' <summary>Runs the action on the first visible form of type T while a modal loop is open.</summary>
    Public Shared Sub OnForm(Of T As Form)(ByVal action As Action(Of T))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim f As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Return
                                   timer.Dispose()
                                   action(f)
                               End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Host.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then Host.Editor.StopEditing(False)
        Host.Close()
    End Sub

    Public Property Caption As String Implements IInfoMsgBox.Caption
    Public Property Owner As IntPtr Implements IInfoMsgBox.Owner
    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Shown.Add(text.TrimEnd())
        Return Answer
    End Function
    Public Function Show(ByVal hWnd As IntPtr, ByVal text As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Return Show(hWnd, text, "", buttons, icon, defaultButton)
    End Function
    Public Function Show(ByVal text As String, ByVal caption As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Return Show(IntPtr.Zero, text, caption, buttons, icon, defaultButton)
    End Function
    Public Function Show(ByVal text As String, ByVal buttons As MessageBoxButtons, ByVal icon As MessageBoxIcon, Optional ByVal defaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1) As DialogResult Implements IInfoMsgBox.Show
        Return Show(IntPtr.Zero, text, "", buttons, icon, defaultButton)
    End Function
End Class
