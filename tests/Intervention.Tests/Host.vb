Imports Microsoft.Win32
Imports ArcMapHost
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>The host started as its command line starts it (Host.Tests' start path), on a copy of
''' the shipped thematic; helpers to answer the forms the commands open.</summary>
Public Module Host
    Public Const UserKey As String = "SOFTWARE\Welvoto\TopoForms\Application"

    ''' <summary>A registry of its own (Mono's file registry), so that other test runs at the same
    ''' time do not move the thematics path, set a licence or see this run's values.</summary>
    Public Sub OwnRegistry()
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "intervention-tests-" & Guid.NewGuid().ToString("N"), "registry"))
        End If
    End Sub

    Public Function StartHost() As MapHost
        Dim root As String = Path.Combine(Path.GetTempPath(), "intervention-tests-" & Guid.NewGuid().ToString("N"))
        OwnRegistry()
        My.Computer.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ThematicsJALTERIA"), Path.Combine(root, "ThematicsJALTERIA"))
        Registry.CurrentUser.DeleteSubKeyTree(UserKey, False)
        Dim h As MapHost = Nothing
        Dim messages = Answering(Nothing, Nothing, Sub()
                                                       h = MapHost.Start({Path.Combine(root, "ThematicsJALTERIA", "Demo", "Data", "JALTERIA.xml"), root, "Demo"})
                                                       h.Show()
                                                   End Sub)
        If messages.Count > 0 Then Throw New InvalidOperationException(String.Join(vbLf, messages))
        Return h
    End Function

    Public Function Combo(ByVal h As MapHost, ByVal toolbar As Integer, ByVal item As Integer) As ComboBox
        Dim c As Control = CType(h.Toolbars(toolbar).Items(item + 1), ToolStripControlHost).Control
        Return c.Controls.OfType(Of ComboBox)().Single()
    End Function

    Public Sub Click(ByVal h As MapHost, ByVal toolbar As Integer, ByVal item As Integer)
        h.Toolbars(toolbar).Items(item + 1).PerformClick()
    End Sub

    Public Function Layer(ByVal h As MapHost, ByVal name As String) As IFeatureLayer
        Dim map As IMap = CType(h.MxApp.Document, IMxDocument).FocusMap
        For i As Integer = 0 To map.LayerCount - 1
            If map.Layer(i).Name = name Then Return CType(map.Layer(i), IFeatureLayer)
        Next
        Return Nothing
    End Function

    Public Sub SelectFeatures(ByVal h As MapHost, ByVal layerName As String, ByVal where As String)
        Dim qf As New QueryFilter With {.WhereClause = where}
        CType(Layer(h, layerName), IFeatureSelection).SelectFeatures(qf, esriSelectionResultEnum.esriSelectionResultNew, False)
    End Sub

    ''' <summary>Rows of a workspace table (ESRI side) matching a where clause.</summary>
    Public Function Rows(ByVal h As MapHost, ByVal table As String, Optional ByVal where As String = Nothing) As List(Of IRow)
        Dim t As ITable = CType(h.Workspace, IFeatureWorkspace).OpenTable(table)
        Dim qf As IQueryFilter = Nothing
        If where IsNot Nothing Then qf = New QueryFilter With {.WhereClause = where}
        Dim c As ICursor = t.Search(qf, False)
        Dim list As New List(Of IRow)
        Dim r As IRow = c.NextRow
        While r IsNot Nothing
            list.Add(r)
            r = c.NextRow
        End While
        Return list
    End Function

    ''' <summary>Runs <paramref name="action"/> on each visible form titled <paramref name="title"/>
    ''' (modal forms included) while <paramref name="body"/> runs, then until <paramref name="until"/> holds (at most 10 s); returns the texts of the messages shown.</summary>
    Public Function Answering(ByVal title As String, ByVal action As Action(Of Form), ByVal body As Action, Optional ByVal until As Func(Of Boolean) = Nothing) As List(Of String)
        Dim messages As New List(Of String)
        Dim done As New HashSet(Of Form)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If Not f.Visible OrElse done.Contains(f) Then Continue For
                                       If TypeOf f Is Welvoto.Topoforms.Engine.InfoMsgBox Then
                                           messages.Add(String.Join(vbLf, f.Controls.Cast(Of Control)().Select(Function(c) c.Text)) & f.Controls.Find("lblText", True)(0).Text)
                                           f.Close()
                                       ElseIf f.Text = title AndAlso action IsNot Nothing Then
                                           done.Add(f)
                                           f.BeginInvoke(New MethodInvoker(Sub()
                                                                               action(f)
                                                                               done.Remove(f)
                                                                           End Sub))
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            body()
            Dim limit As Date = Date.Now.AddSeconds(10)
            Do
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            Loop While until IsNot Nothing AndAlso Not until() AndAlso Date.Now < limit
        Finally
            timer.Dispose()
        End Try
        Return messages
    End Function

    Public Function Find(ByVal f As Form, ByVal name As String) As Control
        Return f.Controls.Find(name, True)(0)
    End Function

    ''' <summary>Actor Dupont, manager Ville, the intervention category (interventions toolbar), editing started.</summary>
    Public Sub Prepare(ByVal h As MapHost, ByVal category As String)
        Combo(h, 0, 0).SelectedItem = "Dupont - Marie"
        Combo(h, 0, 1).SelectedItem = "Ville"
        Combo(h, 3, 0).SelectedItem = category
        h.Editor.StartEditing(h.Workspace)
    End Sub

    ''' <summary>Types the intervention form's required start date (1.3.2026) and intervenant (1), then OK.</summary>
    Public Sub PlanAndOK(ByVal f As Form)
        Find(f, "txtDT_DEBUT").Text = "01.03.2026"
        Find(f, "txtID_INTERVENANT_PREVU").Text = "1"
        CType(Find(f, "btnOK"), Button).PerformClick()
    End Sub

    ''' <summary>Modifier intervention: finds the category's interventions, opens the first listed and
    ''' runs <paramref name="job"/> on its form, then closes the form (if still open) and the finder;
    ''' returns the messages shown.</summary>
    Public Function Modify(ByVal h As MapHost, ByVal job As Action(Of Form)) As List(Of String)
        Dim done As Boolean = False
        Return Answering("Recherche d'interventions",
            Sub(finder)
                CType(Find(finder, "btnFind"), Button).PerformClick()
                Dim list As ListView = CType(Find(finder, "lvwFound"), ListView)
                list.Items(0).Selected = True
                GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(list, {EventArgs.Empty})
                Dim intervention As Form = finder.OwnedForms.Single(Function(o) o.Text = "Intervention")
                job(intervention)
                If intervention.Visible Then intervention.Hide()
                finder.Hide()
                done = True
            End Sub, Sub() Click(h, 3, 2), Function() done)
    End Function
End Module
