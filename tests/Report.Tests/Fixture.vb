Imports Path = System.IO.Path
Imports Microsoft.Win32
Imports ArcMapHost
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SystemUI

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The host started as its command line starts it (as in Host.Tests), on a copy of the shipped
''' thematic whose workspace file gets the test's intervention rows; xdg-open replaced on PATH by a
''' script that notes the file it is asked to open; modal windows answered by a timer.</summary>
Public Module Fixture
    Public ReadOnly Opener As String = Path.Combine(Path.GetTempPath(), "report-opener-" & Guid.NewGuid().ToString("N"))
    Public Root As String

    ''' <summary>Intervention "Abattage tilleuls" (category 318, type 354) on UG 1, planned twice (one done); a circumference, a diagnostic with its state and a later environment of tree 1 (the shipped data holds one of 2020); an environment without CONDUITE of tree 2.</summary>
    Private Const Rows As String =
        "<INTERVENTION><OBJECTID>1</OBJECTID><ID_INTERVENTION>1</ID_INTERVENTION><NOM>Abattage tilleuls</NOM><ID_ACTEUR>1</ID_ACTEUR><CATEGORIE>318</CATEGORIE><TY_INTERVENTION>354</TY_INTERVENTION><STATUT>421</STATUT><CODE_GESTIONNAIRE>VILLE</CODE_GESTIONNAIRE><CREE>0</CREE></INTERVENTION>" &
        "<INTERVENTION><OBJECTID>2</OBJECTID><ID_INTERVENTION>2</ID_INTERVENTION><NOM>Taille hiver</NOM><ID_ACTEUR>1</ID_ACTEUR><CATEGORIE>320</CATEGORIE><CODE_GESTIONNAIRE>VILLE</CODE_GESTIONNAIRE><CREE>0</CREE></INTERVENTION>" &
        "<UG_INTERVENTION><OBJECTID>1</OBJECTID><ID_UG_INTERVENTION>1</ID_UG_INTERVENTION><ID_UG>1</ID_UG><ID_INTERVENTION>1</ID_INTERVENTION><CREE>0</CREE></UG_INTERVENTION>" &
        "<UG_INTERVENTION><OBJECTID>2</OBJECTID><ID_UG_INTERVENTION>2</ID_UG_INTERVENTION><ID_UG>1</ID_UG><ID_INTERVENTION>2</ID_INTERVENTION><CREE>0</CREE></UG_INTERVENTION>" &
        "<PLANNING_INTERVENTION><OBJECTID>1</OBJECTID><ID_UG_INTERVENTION>1</ID_UG_INTERVENTION><STATUT>425</STATUT><DT_PLANIFIE>2024-03-04T00:00:00+00:00</DT_PLANIFIE><DT_REALISE>2024-03-06T00:00:00+00:00</DT_REALISE><CREE>0</CREE></PLANNING_INTERVENTION>" &
        "<PLANNING_INTERVENTION><OBJECTID>2</OBJECTID><ID_UG_INTERVENTION>1</ID_UG_INTERVENTION><STATUT>424</STATUT><DT_PLANIFIE>2024-09-02T00:00:00+00:00</DT_PLANIFIE><CREE>0</CREE></PLANNING_INTERVENTION>" &
        "<PLANNING_INTERVENTION><OBJECTID>3</OBJECTID><ID_UG_INTERVENTION>2</ID_UG_INTERVENTION><STATUT>424</STATUT><DT_PLANIFIE>2024-05-06T00:00:00+00:00</DT_PLANIFIE><CREE>0</CREE></PLANNING_INTERVENTION>" &
        "<CIRCONFERENCE><OBJECTID>1</OBJECTID><ID_ARBRE>1</ID_ARBRE><DT_OBSERVATION>2023-06-01T00:00:00+00:00</DT_OBSERVATION><CIRC_1M>87</CIRC_1M></CIRCONFERENCE>" &
        "<DIAGNOSTIC><OBJECTID>1</OBJECTID><ID_DIAGNOSTIC>1</ID_DIAGNOSTIC><ID_ARBRE>1</ID_ARBRE><DT_OBSERVATION>2023-06-01T00:00:00+00:00</DT_OBSERVATION></DIAGNOSTIC>" &
        "<ETAT><OBJECTID>1</OBJECTID><ID_DIAGNOSTIC>1</ID_DIAGNOSTIC><DIAM_COURONNE>6.5</DIAM_COURONNE><HAUTEUR_TOTALE>14</HAUTEUR_TOTALE></ETAT>" &
        "<ENVIRONNEMENT><OBJECTID>2</OBJECTID><ID_ENVIRONNEMENT>2</ID_ENVIRONNEMENT><ID_ARBRE>1</ID_ARBRE><DT_OBSERVATION>2023-06-01T00:00:00+00:00</DT_OBSERVATION><CONDUITE>358</CONDUITE></ENVIRONNEMENT>" &
        "<ENVIRONNEMENT><OBJECTID>3</OBJECTID><ID_ENVIRONNEMENT>3</ID_ENVIRONNEMENT><ID_ARBRE>2</ID_ARBRE><DT_OBSERVATION>2023-06-01T00:00:00+00:00</DT_OBSERVATION></ENVIRONNEMENT>"

    Sub New()
        Directory.CreateDirectory(Opener)
        File.WriteAllText(Path.Combine(Opener, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Opener & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(Opener, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Opener & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Public Function StartHost() As MapHost
        Root = Path.Combine(Path.GetTempPath(), "report-tests-" & Guid.NewGuid().ToString("N"))
        My.Computer.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ThematicsJALTERIA"), Path.Combine(Root, "ThematicsJALTERIA"))
        Dim data As String = Path.Combine(Root, "ThematicsJALTERIA", "Demo", "Data", "JALTERIA.xml")
        File.WriteAllText(data, File.ReadAllText(data).Replace("</Workspace>", Rows & "</Workspace>"))
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\Welvoto\TopoForms\Application", False)
        Dim host As MapHost = MapHost.Start({data, Root, "Demo"})
        host.Show()
        Application.DoEvents()
        Return host
    End Function

    ''' <summary>Clicks the report toolbar's item (0 FicheArbre, 1 Rapport, 2 BilanPlantation).</summary>
    Public Sub ClickReport(ByVal host As MapHost, ByVal item As Integer)
        host.Toolbars(2).Items(item + 1).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>The current tool released at the map point (x, y).</summary>
    Public Sub ClickMap(ByVal host As MapHost, ByVal x As Double, ByVal y As Double)
        Dim pt As New PointClass
        pt.PutCoords(x, y)
        Dim px, py As Integer
        CType(host.MxApp.Document, IMxDocument).ActiveView.ScreenDisplay.DisplayTransformation.FromMapPoint(pt, px, py)
        CType(host.MxApp.CurrentTool.Command, ITool).OnMouseUp(1, 0, px, py)
    End Sub

    ''' <summary>Runs action while a timer hands each modal window of type T to answer (InfoMsgBoxes are noted and closed).</summary>
    Public Function WithDialogs(Of T As Form)(ByVal action As Action, ByVal answer As Action(Of T)) As List(Of String)
        Dim shown As New List(Of String)
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                       If Not f.Visible Then Continue For
                                       If TypeOf f Is T Then
                                           answer(CType(f, T))
                                       ElseIf TypeOf f Is Welvoto.Topoforms.Engine.InfoMsgBox Then
                                           shown.Add(f.Controls.Find("lblText", True)(0).Text)
                                           f.Close()
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Dispose()
        End Try
        Return shown
    End Function

    ''' <summary>The files xdg-open was asked to open since the last call (waits up to 3 s for one).</summary>
    Public Function Opened() As String()
        Dim log As String = Path.Combine(Opener, "opened.txt")
        For i As Integer = 1 To 30
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        If Not File.Exists(log) Then Return New String() {}
        Dim lines As String() = File.ReadAllLines(log)
        File.Delete(log)
        Return lines
    End Function

    Public Function Run(ByVal tool As String, ByVal arguments As String) As String
        Using p As Process = Process.Start(New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function
End Module

Public Module Toolbars
    ''' <summary>Chooses the actor, manager and intervention category in the toolbar combos.</summary>
    Public Sub Choose(ByVal host As MapHost, ByVal acteur As String, ByVal gestionnaire As String, ByVal categorie As String)
        Combo(host, 0, 0).SelectedItem = acteur
        Combo(host, 0, 1).SelectedItem = gestionnaire
        Combo(host, 3, 0).SelectedItem = categorie
        Application.DoEvents()
    End Sub

    Private Function Combo(ByVal host As MapHost, ByVal toolbar As Integer, ByVal item As Integer) As ComboBox
        Dim control As Control = CType(host.Toolbars(toolbar).Items(item + 1), ToolStripControlHost).Control
        Return control.Controls.OfType(Of ComboBox)().Single()
    End Function

    ''' <summary>The single open form of type T.</summary>
    Public Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().Single()
    End Function

    Public Function Lines(ByVal list As ListView) As String()
        Return list.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(s) s.Text))).ToArray()
    End Function
End Module
