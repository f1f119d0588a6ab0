Imports Welvoto.Topoforms
Imports Path = System.IO.Path

''' <summary>The tree sheet: click a tree with the FicheArbre tool, answer frmFicheArbre, the PDF is built and opened.</summary>
Public Class FicheArbreTests
    <Fact>
    Public Sub TreeSheetPdfHoldsTheTreesDataAndInterventions()
        Dim host = StartHost()
        Try
            ClickReport(host, 0)
            ' Opened is read once before the map click. After the click, Single() expects exactly
            ' one opened file.
            Opened()
            Dim shown = WithDialogs(Of frmFicheArbre)(Sub() ClickMap(host, 100, 100),
                Sub(f)
                    ' The first two text boxes of the dialog, in control order, receive the
                    ' answers typed here.
                    Dim boxes = f.Controls.OfType(Of TextBox)().ToArray()
                    boxes(0).Text = "Tilleul à petites feuilles"
                    boxes(1).Text = "Tronc creux"
                    CType(f.AcceptButton, Button).PerformClick()
                End Sub)
            Dim pdf As String = Opened().Single()
            Assert.Contains("Rapports", shown.Single())
            ' pdftotext with "-layout" and "-" writes the PDF's text to standard output for the
            ' checks below.
            Dim text As String = Run("pdftotext", "-layout """ & pdf & """ -")
            ' Values the sheet must show, including both answers typed into the dialog.
            For Each s In {"A0001", "Tilia cordata", "Tilleul à petites feuilles", "Tronc creux", "UG_VILLE_ALIGNEMENT_000001", "87", "6.5", "14", "Taille d'entretien", "Abattage tilleuls", "Abattage complet", "En cours", "Taille hiver", "JALTERIA - Fiche arbre"}
                Assert.Contains(s, text)
            Next
        Finally
            host.Close()
        End Try
    End Sub
End Class

Public Class FicheArbreCancelTests
    <Fact>
    Public Sub CancelMakesNothingAndAPointWithoutTreeAsksNothing()
        Dim host = StartHost()
        Try
            ClickReport(host, 0)
            Opened()
            Dim asked As Integer = 0
            ' The click at 100,100 opens the dialog once, and the test cancels it.
            WithDialogs(Of frmFicheArbre)(Sub() ClickMap(host, 100, 100), Sub(f)
                                                                             asked += 1
                                                                             CType(f.CancelButton, Button).PerformClick()
                                                                         End Sub)
            ' The click at 160,160 finds no tree: the handler never runs, so asked stays 1.
            WithDialogs(Of frmFicheArbre)(Sub() ClickMap(host, 160, 160), Sub(f) asked += 1)
            Assert.Equal(1, asked)
            Assert.Empty(Opened())
            ' Cancelling leaves no PDF and no Rapports folder under Root.
            Assert.False(Directory.Exists(Path.Combine(Root, "ThematicsJALTERIA", "Demo", "Rapports")))
        Finally
            host.Close()
        End Try
    End Sub
End Class

Public Class FicheArbreNameTests
    <Fact>
    Public Sub SheetOfATreeWithoutInventoryNumberIsNamedByItsId()
        Dim host = StartHost()
        Try
            host.Editor.StartEditing(host.Workspace)
            ' Clears NO_INVENTAIRE on feature 2 inside an edit session and stores it before the
            ' sheet is asked for.
            Dim tree = CType(host.Workspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenFeatureClass("ARBRE").GetFeature(2)
            tree.Value(tree.Fields.FindField("NO_INVENTAIRE")) = DBNull.Value
            tree.Store()
            ClickReport(host, 0)
            Opened()
            WithDialogs(Of frmFicheArbre)(Sub() ClickMap(host, 110, 100), Sub(f) CType(f.AcceptButton, Button).PerformClick())
            Dim pdf As String = Opened().Single()
            ' Without an inventory number, the file name starts with the feature ID, 2.
            Assert.StartsWith("2_", Path.GetFileName(pdf))
            Assert.Contains("Plan de situation de Tilia cordata n° 2", Run("pdftotext", """" & pdf & """ -"))
        Finally
            host.Close()
        End Try
    End Sub
End Class

Public Class FicheArbreDateTests
    <Fact>
    Public Sub TheOldestPlannedDateIsToDo()
        Dim host = StartHost()
        Try
            host.Editor.StartEditing(host.Workspace)
            Dim planning = CType(host.Workspace, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenTable("PLANNING_INTERVENTION")
            ' Two planning rows get planned dates. Row 2's date is the earlier one.
            For Each p In {New With {.Oid = 1, .Day = #1/3/2027#}, New With {.Oid = 2, .Day = #12/20/2026#}}
                Dim row = planning.GetRow(p.Oid)
                row.Value(row.Fields.FindField("DT_PLANIFIE")) = p.Day
                row.Store()
            Next
            ClickReport(host, 0)
            Opened()
            WithDialogs(Of frmFicheArbre)(Sub() ClickMap(host, 100, 100), Sub(f) CType(f.AcceptButton, Button).PerformClick())
            Dim text As String = Run("pdftotext", "-layout """ & Opened().Single() & """ -")
            ' Only the earlier planned date appears on the sheet. The later one is absent.
            Assert.Contains(#12/20/2026#.ToShortDateString(), text)
            Assert.DoesNotContain(#1/3/2027#.ToShortDateString(), text)
        Finally
            host.Close()
        End Try
    End Sub
End Class
