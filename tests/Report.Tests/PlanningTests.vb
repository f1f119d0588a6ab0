Imports Welvoto.Topoforms
Imports Path = System.IO.Path

''' <summary>Rapport and BilanPlantation: modeless single-instance report windows.</summary>
Public Class PlanningTests
    ''' <summary>
    ''' The fixture's rows plan intervention 1 twice on UG 1, one planning with a done date, and
    ''' intervention 2 once; only the plannings of "Abattage tilleuls" belong to the chosen
    ''' category, so exactly two lines are expected.
    ''' </summary>
    <Fact>
    Public Sub PlanningReportListsPlannedAndDoneInterventionsOfTheCategory()
        Dim host = StartHost()
        Try
            Choose(host, "Dupont - Marie", "Ville", "Abattage")
            ClickReport(host, 1)
            Dim f = OpenForm(Of frmRapport)()
            ' The first picker is the period start and the second its end, in the form's control
            ' order.
            Dim dates = f.Controls.OfType(Of DateTimePicker)().ToArray()
            dates(0).Value = New Date(2024, 1, 1)
            dates(1).Value = New Date(2024, 12, 31)
            f.Controls.OfType(Of Button)().Single().PerformClick()
            ' Dates use the current culture's short pattern, as the list shows them, so the
            ' expectation holds under any culture.
            Dim d = Function(y As Integer, m As Integer, day As Integer) New Date(y, m, day).ToShortDateString
            ' The row not yet done has no done date, hence the empty field between the bars.
            Assert.Equal({d(2024, 3, 4) & "|" & d(2024, 3, 6) & "|Abattage tilleuls|UG_VILLE_ALIGNEMENT_000001|Réalisé",
                          d(2024, 9, 2) & "||Abattage tilleuls|UG_VILLE_ALIGNEMENT_000001|Planifié"}, Lines(f.Controls.OfType(Of ListView)().Single()))
            ' A second click must bring back the window already open, not a new one.
            ClickReport(host, 1)
            Assert.Same(f, OpenForm(Of frmRapport)())            ' single instance
            f.Close()
        Finally
            host.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Under manager Canton and year 2015, only tree 5 is listed, and the form's last label counts
    ''' one tree.
    ''' </summary>
    <Fact>
    Public Sub PlantationSummaryListsTheManagersTreesPlantedInTheYear()
        Dim host = StartHost()
        Try
            Choose(host, "Dupont - Marie", "Canton", "Abattage")
            ClickReport(host, 2)
            Dim f = OpenForm(Of frmPlantation)()
            f.Controls.OfType(Of NumericUpDown)().Single().Value = 2015
            f.Controls.OfType(Of Button)().Single().PerformClick()
            Assert.Equal({"5|A0005|" & New Date(2015, 4, 1).ToShortDateString & "|Acer platanoides 'Crimson King'"}, Lines(f.Controls.OfType(Of ListView)().Single()))
            Assert.Contains("1 arbre(s)", f.Controls.OfType(Of Label)().Last().Text)
            f.Close()
        Finally
            host.Close()
        End Try
    End Sub
End Class

Public Class PendingEditsTests
    ''' <summary>
    ''' Tree 5's inventory number is changed and stored but not saved. The report click must ask to
    ''' save the session. Answering OK writes B0005 to the workspace file, and editing goes on.
    ''' </summary>
    <Fact>
    Public Sub ReportCommandsOfferToSavePendingEditsFirst()
        Dim host = StartHost()
        Try
            host.Editor.StartEditing(host.Workspace)
            Dim tree = CType(host.Workspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenFeatureClass("ARBRE").GetFeature(5)
            tree.Value(tree.Fields.FindField("NO_INVENTAIRE")) = "B0005"
            tree.Store()
            Dim asked As New List(Of String)
            ' Because T is InfoMsgBox itself, every such box reaches this handler, so its text
            ' goes to asked and its visible OK button is pressed.
            WithDialogs(Of Welvoto.Topoforms.Engine.InfoMsgBox)(Sub() ClickReport(host, 2), Sub(f)
                                                                                               asked.Add(f.Controls.Find("lblText", True)(0).Text)
                                                                                               f.Controls.OfType(Of Button)().Single(Function(b) b.Visible AndAlso b.Text = "OK").PerformClick()
                                                                                           End Sub)
            Assert.Contains("sauvegarder la session", asked.Single())
            Assert.Contains("B0005", File.ReadAllText(Path.Combine(Root, "ThematicsJALTERIA", "Demo", "Data", "JALTERIA.xml")))
            Assert.True(host.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing)
            OpenForm(Of frmPlantation)().Close()
        Finally
            host.Close()
        End Try
    End Sub
End Class
