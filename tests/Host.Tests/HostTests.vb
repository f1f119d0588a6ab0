Imports Microsoft.Win32
Imports ArcMapHost
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports Welvoto.Topoforms.ExtensionJALTERIA

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The host started as its command line starts it, on a copy of the shipped thematic.
''' Message boxes shown meanwhile are read and closed, as a user would.</summary>
Public Class HostTests
    Implements IDisposable

    ''' <summary>
    ''' The per-user application key under the current user. StartHost deletes it before each start,
    ''' so an actor or manager chosen in an earlier test is not carried into the next. The combo
    ''' test reads the stored choices back from it.
    ''' </summary>
    Private Const UserKey As String = "SOFTWARE\Welvoto\TopoForms\Application"
    ''' <summary>Spelt as App.Delay spells it (Mono's registry caches keys by that text).</summary>
    Private Const LicenceKey As String = "SYSTEM\\CurrentControlSet\\Hardware Profiles\\Security\TPFRMS"
    ''' <summary>
    ''' Text of each message box the timer closed, in the order they were closed. Tests assert it is
    ''' empty to show that no message appeared, or read its single entry.
    ''' </summary>
    Private ReadOnly m_shown As New List(Of String)
    ''' <summary>
    ''' A Windows Forms timer ticks only while the UI thread pumps messages. It therefore fires
    ''' inside a modal box's message loop or during DoEvents, while the test thread is blocked, and
    ''' acts like a user clicking the box away every 200 ms.
    ''' </summary>
    Private ReadOnly m_user As New Timer With {.Interval = 200}

    ''' <summary>
    ''' Runs once before the first instance is built. The GUID gives each test run a fresh folder,
    ''' so registry values written by an earlier run are never seen.
    ''' </summary>
    Shared Sub New()
        ' A machine registry of its own (Mono's file registry): the machine's values, the licence's among them, are left alone.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Path.GetTempPath(), "host-tests-" & Guid.NewGuid().ToString("N"), "registry"))
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own timer and its own
    ''' empty list of shown texts.
    ''' </summary>
    Public Sub New()
        AddHandler m_user.Tick, Sub()
                                    ' The open forms are copied to a list first, because Close
                                    ' removes a form from Application.OpenForms while the loop
                                    ' walks it.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        If TypeOf f Is Welvoto.Topoforms.Engine.InfoMsgBox AndAlso f.Visible Then
                                            ' Find with searchAllChildren set to True also looks
                                            ' inside nested containers of the box.
                                            m_shown.Add(f.Controls.Find("lblText", True)(0).Text)
                                            f.Close()
                                        End If
                                    Next
                                End Sub
        m_user.Start()
    End Sub

    ''' <summary>
    ''' xUnit calls this after each test. The timer is stopped first so that no tick touches forms
    ''' after the test. The licence values are then removed, so only ExpiredLicenceRefusesToStart
    ''' runs with an expired licence.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_user.Dispose()
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(LicenceKey, True)
            ' OpenSubKey gives Nothing when the key does not exist. DeleteValue with False does
            ' not throw when a value is absent.
            If key IsNot Nothing Then key.DeleteValue("Delay", False) : key.DeleteValue("First", False)
        End Using
        ' With False, a missing key tree is not an error, so this is harmless after tests that
        ' never created it.
        Registry.LocalMachine.DeleteSubKeyTree(LicenceKey, False)
    End Sub

    ''' <summary><paramref name="edit"/>, when given, rewrites the copied workspace file's text before the start;
    ''' an empty <paramref name="thematic"/> starts the extension with no thematic chosen.</summary>
    Private Shared Function StartHost(Optional ByVal edit As Func(Of String, String) = Nothing, Optional ByVal thematic As String = "Demo") As MapHost
        ' Each start works on its own copy of the shipped ThematicsJALTERIA folder under a new
        ' temporary root. Edits and writes made by one test therefore never reach the build output
        ' or another test.
        Dim root As String = Path.Combine(Path.GetTempPath(), "host-tests-" & Guid.NewGuid().ToString("N"))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ThematicsJALTERIA"), Path.Combine(root, "ThematicsJALTERIA"))
        Dim data As String = Path.Combine(root, "ThematicsJALTERIA", "Demo", "Data", "JALTERIA.xml")
        ' The whole file text goes through edit, and its result replaces the file. For example, a
        ' Replace call can drop elements before the host ever reads them.
        If edit IsNot Nothing Then File.WriteAllText(data, edit(File.ReadAllText(data)))
        ' Clearing the user key means the host starts with no stored actor or manager.
        Registry.CurrentUser.DeleteSubKeyTree(UserKey, False)
        ' The data file, the copied root and the thematic name are passed in that order. An empty
        ' thematic is passed through unchanged.
        Dim host As MapHost = MapHost.Start({data, root, thematic})
        host.Show()
        ' Lets window messages queued by showing the host run before the test reads toolbars,
        ' nodes or shown boxes.
        Application.DoEvents()
        Return host
    End Function

    ''' <summary>
    ''' The toolbar item is found at item + 1, so item 0 of toolbar 0 is Items(1), the control host
    ''' the first test checks for. Single throws unless the hosted control holds exactly one
    ''' ComboBox.
    ''' </summary>
    Private Shared Function Combo(ByVal host As MapHost, ByVal toolbar As Integer, ByVal item As Integer) As ComboBox
        Dim control As Control = CType(host.Toolbars(toolbar).Items(item + 1), ToolStripControlHost).Control
        Return control.Controls.OfType(Of ComboBox)().Single()
    End Function

    Private Shared Function Listed(ByVal node As TreeNode) As String()
        ' The texts are sorted, so assertions do not depend on the order in which the tree was
        ' filled.
        Return node.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ExtensionStartsWithItsToolbarsAndLayers()
        Dim host As MapHost = StartHost()
        Try
            Dim ext As Extension = CType(host.Extension, Extension)
            Assert.Equal(esriExtensionState.esriESEnabled, ext.State)
            Assert.Equal({"ARBRE", "INTERVENTION", "UG"}, Listed(ext.ConsultationNode))
            ' Each toolbar's item count minus one, the same offset Combo uses, for four toolbars
            ' in order: 3, 6, 3 and 3.
            Assert.Equal({3, 6, 3, 3}, host.Toolbars.Select(Function(t) t.Items.Count - 1))
            Assert.IsAssignableFrom(Of ToolStripControlHost)(host.Toolbars(0).Items(1))
            host.Editor.StartEditing(host.Workspace)
            Assert.Equal({"ARBRE", "INTERVENTION", "UG"}, Listed(ext.EditionNode))
            ' False ends the session without saving, so the copied workspace is left as it was
            ' copied.
            host.Editor.StopEditing(False)
            Assert.Empty(m_shown)
        Finally
            host.Close()
        End Try
    End Sub

    ''' <summary>With no thematic chosen the extension is enabled without forms: an edit undone and the
    ''' session stopped rebuild the selector's two empty nodes.</summary>
    <Fact>
    Public Sub UndoAndStopEditingWithoutThematicRebuildTheSelector()
        Dim host As MapHost = StartHost(thematic:="")
        Try
            Dim ext As Extension = CType(host.Extension, Extension)
            host.Editor.StartEditing(host.Workspace)
            ' The reference is kept so that NotSame can later prove the node object was replaced,
            ' not merely changed in place.
            Dim before As Object = ext.EditionNode
            Dim arbre As IFeature = CType(host.Workspace, IFeatureWorkspace).OpenFeatureClass("ARBRE").GetFeature(1)
            host.Editor.StartOperation()
            ' Setting CREE and storing it inside an operation gives the session one edit that can
            ' then be undone.
            arbre.Value(arbre.Fields.FindField("CREE")) = 1
            arbre.Store()
            host.Editor.StopOperation("Cree")
            ' The undo goes through the workspace's edit interface rather than the editor.
            CType(host.Workspace, IWorkspaceEdit).UndoEditOperation()
            host.Editor.StopEditing(False)
            Assert.NotSame(before, ext.EditionNode)
            Assert.Empty(m_shown)
        Finally
            host.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DeletingAFeatureWithoutThematicDeletesIt()
        Dim host As MapHost = StartHost(thematic:="")
        Try
            host.Editor.StartEditing(host.Workspace)
            Dim arbres As IFeatureClass = CType(host.Workspace, IFeatureWorkspace).OpenFeatureClass("ARBRE")
            host.Editor.StartOperation()
            arbres.GetFeature(5).Delete()
            host.Editor.StopOperation("Delete")
            ' Four features remaining after one delete means the copied demo's ARBRE class is
            ' expected to start with five.
            Assert.Equal(4, arbres.FeatureCount(Nothing))
            Assert.Empty(m_shown)
        Finally
            ' In Finally, so the edit session ends before Close even when an assertion fails.
            host.Editor.StopEditing(False)
            host.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ActeurAndGestionnaireCombosListTheirTablesAndStoreTheChoice()
        Dim host As MapHost = StartHost()
        Try
            Assert.Empty(m_shown)
            Dim acteur As ComboBox = Combo(host, 0, 0)
            ' The expected items are in this order, as the combo lists them.
            Assert.Equal({"Dupont - Marie", "Favre - Luc"}, acteur.Items.Cast(Of String)())
            acteur.SelectedItem = "Favre - Luc"
            Dim gestionnaire As ComboBox = Combo(host, 0, 1)
            Assert.Equal({"Canton", "Ville"}, gestionnaire.Items.Cast(Of String)())
            gestionnaire.SelectedItem = "Ville"
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(UserKey)
                ' The registry holds "2" for "Favre - Luc" and "VILLE" for "Ville", not the
                ' displayed texts.
                Assert.Equal("2", CStr(key.GetValue("Acteur")))
                Assert.Equal("VILLE", CStr(key.GetValue("Gestionnaire")))
            End Using
            Assert.Empty(m_shown)
        Finally
            host.Close()
        End Try
    End Sub

    ''' <summary>An actor without EDITION and a manager without STATUT are left out; the others are still listed.</summary>
    <Fact>
    Public Sub ActeurAndGestionnaireWithoutEditionOrStatutAreLeftOut()
        ' Every EDITION element equal to 0 and every STATUT element equal to 0 is removed from the
        ' workspace XML text before the start.
        Dim host As MapHost = StartHost(Function(xml) xml.Replace("<EDITION>0</EDITION>", "").Replace("<STATUT>0</STATUT>", ""))
        Try
            ' The lists still equal those of the unedited data in the combo test.
            Assert.Equal({"Dupont - Marie", "Favre - Luc"}, Combo(host, 0, 0).Items.Cast(Of String)())
            Assert.Equal({"Canton", "Ville"}, Combo(host, 0, 1).Items.Cast(Of String)())
            Assert.Empty(m_shown)
        Finally
            host.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ExpiredLicenceRefusesToStart()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(LicenceKey)
            key.SetValue("Delay", "1")
            ' The "d" format writes the short date of the current culture, one year back from
            ' today. Together with Delay "1", this is the expired licence the test name describes.
            key.SetValue("First", Date.Today.AddYears(-1).ToString("d"))
        End Using
        ' The values are written before StartHost, so the licence is read with them already in
        ' place.
        Dim host As MapHost = StartHost()
        Try
            Dim resources As New Resources.ResourceManager("Welvoto.Zenvelin.ExtensionJALTERIA", GetType(Extension).Assembly)
            ' The message is taken from the extension's resources, so the check does not depend on
            ' the UI language. Contains allows other text around it, and Single requires that
            ' exactly one box was shown.
            Assert.Contains(resources.GetString("ERR_INVALID_LICENCE"), m_shown.Single())
            ' Only requires that the extension is not enabled; no particular other state is
            ' expected.
            Assert.NotEqual(esriExtensionState.esriESEnabled, CType(host.Extension, Extension).State)
        Finally
            host.Close()
        End Try
    End Sub
End Class
