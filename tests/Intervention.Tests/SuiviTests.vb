Imports ArcMapHost

''' <summary>The follow-up of an intervention (009 Control.InventaireButton: SuiviIntervention, the
''' follow-up form's Realiser/Abandonner Selection/Tout, ValiderSuivi) on the thematic's forms. Dates
''' are typed as a Swiss user types them.</summary>
Public Class SuiviTests
    Private Const Toolbar As Integer = 3

    Private Shared Function Start(ByVal category As String) As MapHost
        ' Under fr-CH, dates are typed and listed as dd.MM.yyyy, as the expected strings show.
        ' Finish resets the culture to InvariantCulture, not to the culture found here.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-CH")
        Dim h As MapHost = StartHost()
        ' This is Host.Prepare, since the class has no Prepare of its own; UG 1 is then selected
        ' so the intervention can be planned on it.
        Prepare(h, category)
        SelectFeatures(h, "UG", "ID_UG = 1")
        Return h
    End Function

    ''' <summary>
    ''' Runs from each test's Finally: editing stops without saving, the host closes, and the
    ''' culture is reset even after a failed assertion.
    ''' </summary>
    Private Shared Sub Finish(ByVal h As MapHost)
        h.Editor.StopEditing(False)
        h.Close()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
    End Sub

    Private Shared Sub Press(ByVal f As Form, ByVal name As String)
        CType(Find(f, name), Button).PerformClick()
    End Sub

    ''' <summary>Fills the intervention form (March 2026, intervenant 2), clicks Suivi and returns
    ''' the follow-up form.</summary>
    Private Shared Function OpenSuivi(ByVal f As Form, ByVal frequence As String) As Form
        Find(f, "txtDT_DEBUT").Text = "02.03.2026"
        Find(f, "txtDT_FIN").Text = "30.03.2026"
        ' The frequence is typed as given; callers pass an empty string for a one-off
        ' intervention.
        Find(f, "txtFREQUENCE").Text = frequence
        Find(f, "txtID_INTERVENANT_PREVU").Text = "2"
        Press(f, "btnSuivi")
        ' The follow-up form is found among all open forms by its title; Single fails if no
        ' visible form, or more than one, bears that title.
        Return Application.OpenForms.Cast(Of Form)().Single(Function(o) o.Visible AndAlso o.Text = "Suivi de l'intervention")
    End Function

    ''' <summary>Column <paramref name="i"/> of lsvPlanning (0 planned, 1 status, 2 realised, 3 intervenant).</summary>
    Private Shared Function Planning(ByVal s As Form, ByVal i As Integer) As String
        ' Joins column i of every row with commas, in list order, for example
        ' 02.03.2026,16.03.2026,30.03.2026 for column 0 of a 14-day plan. An empty cell leaves two
        ' commas side by side.
        Return String.Join(",", CType(Find(s, "lsvPlanning"), ListView).Items.Cast(Of ListViewItem)().Select(Function(x) x.SubItems(i).Text))
    End Function

    Private Shared Sub SelectOnly(ByVal s As Form, ByVal index As Integer)
        Dim list As ListView = CType(Find(s, "lsvPlanning"), ListView)
        ' Earlier selections are cleared first, so the Selection buttons act on the row at index
        ' alone.
        list.SelectedItems.Clear()
        list.Items(index).Selected = True
    End Sub

    ''' <summary>Every 14 days (361) from DT_DEBUT to DT_FIN: three planning rows for the UG link,
    ''' stored with the planned intervenant and listed on the follow-up form, which validates with
    ''' none of them realised yet.</summary>
    <Fact>
    Public Sub SuiviPlansTheLinksByFrequency()
        Dim h As MapHost = Start("Taille")
        Try
            Dim listed As String = Nothing
            Dim stored As List(Of ESRI.ArcGIS.Geodatabase.IRow) = Nothing
            Dim validated As Boolean = False
            Dim messages = Answering("Intervention", Sub(f)
                                                         Dim s As Form = OpenSuivi(f, "361")
                                                         listed = Planning(s, 0)
                                                         ' Read before ValiderSuivi while the follow-up form
                                                         ' is still open, because the planning rows are
                                                         ' already stored once Suivi is pressed.
                                                         stored = Rows(h, "PLANNING_INTERVENTION")
                                                         Press(s, "btnValiderSuivi")
                                                         validated = Not s.Visible
                                                         ' If ValiderSuivi left the follow-up form open,
                                                         ' Cancel closes it so that OK can still end the
                                                         ' intervention form.
                                                         If s.Visible Then Press(s, "btnCancel")
                                                         Press(f, "btnOK")
                                                     End Sub, Sub() Click(h, Toolbar, 1))
            Assert.Empty(messages)
            Assert.True(validated)
            ' Starting from day 2 in steps of 14 days gives 2, 16 and 30; one more step would pass
            ' DT_FIN.
            Assert.Equal("02.03.2026,16.03.2026,30.03.2026", listed)
            Assert.Equal({New Date(2026, 3, 2), New Date(2026, 3, 16), New Date(2026, 3, 30)}, stored.Select(Function(r) CDate(r.Value(r.Fields.FindField("DT_PLANIFIE")))).OrderBy(Function(d) d))
            Assert.All(stored, Sub(r) Assert.Equal(2, CInt(r.Value(r.Fields.FindField("ID_INTERVENANT_PLANIFIE")))))
        Finally
            Finish(h)
        End Try
    End Sub

    ''' <summary>Realiser sets 425 with the planned date and intervenant, Abandonner 426 and clears
    ''' them; the Selection buttons act on the selected rows, the Tout buttons on every row.</summary>
    <Fact>
    Public Sub RealiserAndAbandonnerActOnTheSelectionOrOnEveryRow()
        Dim h As MapHost = Start("Taille")
        Try
            Dim seen As New List(Of String)
            Answering("Intervention", Sub(f)
                                          Dim s As Form = OpenSuivi(f, "361")
                                          SelectOnly(s, 0)
                                          Press(s, "btnRealiserSelection")
                                          ' After Realiser on row 0 only, the statuses are
                                          ' 425,420,420. Row 0 alone gets its planned date as the
                                          ' realised date and intervenant 2.
                                          seen.Add(Planning(s, 1) & "/" & Planning(s, 2) & "/" & Planning(s, 3))
                                          SelectOnly(s, 1)
                                          Press(s, "btnAbandonnerSelection")
                                          ' Row 1 is abandoned with 426, while row 0 keeps its
                                          ' 425.
                                          seen.Add(Planning(s, 1))
                                          Press(s, "btnRealiserTout")
                                          ' Realiser Tout overrides the abandon on row 1: all
                                          ' three rows become 425, each with its planned date as
                                          ' the realised date.
                                          seen.Add(Planning(s, 1) & "/" & Planning(s, 2))
                                          Press(s, "btnAbandonnerTout")
                                          ' Abandonner Tout sets every row to 426 and empties each
                                          ' realised date, including row 0's.
                                          seen.Add(Planning(s, 1) & "/" & Planning(s, 2))
                                          Press(s, "btnCancel")
                                          Press(f, "btnCancel")
                                      End Sub, Sub() Click(h, Toolbar, 1))
            Assert.Equal({"425,420,420/02.03.2026,,/2,,", "425,426,420", "425,425,425/02.03.2026,16.03.2026,30.03.2026", "426,426,426/,,"}, seen)
        Finally
            Finish(h)
        End Try
    End Sub

    ''' <summary>A felling (318) realised in full, reopened through the finder: ValiderSuivi gives it
    ''' STATUT 422, marks the trees of its UG gone and deactivates the UG, which carries a tree.</summary>
    <Fact>
    Public Sub ValiderSuiviOfACompleteFellingMarksTheTreesGone()
        Dim h As MapHost = Start("Abattage")
        Try
            Dim ug = Rows(h, "UG", "ID_UG = 1")(0)
            ' UG 1 is given tree 1 before planning, so the UG carries a tree when the follow-up is
            ' validated.
            ug.Value(ug.Fields.FindField("ID_ARBRE")) = 1
            ug.Store()
            ' The felling is planned with PlanAndOK, which sets the start date and intervenant 1.
            ' It is then reopened through the finder for the follow-up.
            Answering("Intervention", AddressOf PlanAndOK, Sub() Click(h, Toolbar, 1))
            Dim messages = Modify(h, Sub(f)
                                         Dim s As Form = OpenSuivi(f, "")
                                         Press(s, "btnRealiserTout")
                                         Press(s, "btnValiderSuivi")
                                         Press(f, "btnOK")
                                     End Sub)
            Assert.Empty(messages)
            Dim felling = Rows(h, "INTERVENTION", "CATEGORIE = 318").Single()
            Assert.Equal(422, CInt(felling.Value(felling.Fields.FindField("STATUT"))))
            ' Trees 1 to 3 are the ones expected in UG 1. Each must get SOUCHE 1, a DT_DISPARITION
            ' date and the cause Abattage - Intervention Abattage.
            Dim trees = Rows(h, "ARBRE", "ID_ARBRE <= 3")
            Assert.Equal(3, trees.Count)
            Assert.All(trees, Sub(t)
                                  Assert.Equal(1, CInt(t.Value(t.Fields.FindField("SOUCHE"))))
                                  Assert.IsType(Of Date)(t.Value(t.Fields.FindField("DT_DISPARITION")))
                                  Assert.Equal("Abattage - Intervention Abattage", t.Value(t.Fields.FindField("CAUSE_DISPARITION")))
                              End Sub)
            Dim other = Rows(h, "ARBRE", "ID_ARBRE = 4").Single()
            ' Tree 4 keeps SOUCHE 0, so only the UG's trees are marked.
            Assert.Equal(0, CInt(other.Value(other.Fields.FindField("SOUCHE"))))
            ug = Rows(h, "UG", "ID_UG = 1")(0)
            Assert.Equal(301, CInt(ug.Value(ug.Fields.FindField("STATUT"))))
        Finally
            Finish(h)
        End Try
    End Sub

    ''' <summary>A felling planned on UGs 1 and 2, both then removed from it (Retirer with both
    ''' selected): its follow-up has nothing planned, so ValiderSuivi leaves it planned (420).</summary>
    <Fact>
    Public Sub ValiderSuiviOfAnInterventionWithoutUgLeavesItPlanned()
        ' The culture is set here because Start would plan on UG 1 alone, while this test adds UG
        ' 2 and selects both UGs; Finish still resets the culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("fr-CH")
        Dim h As MapHost = StartHost()
        Try
            ' UG 2 is given manager VILLE, the same as UG 1, so both can be linked to one
            ' intervention.
            InterventionLinkTests.AddUG(h, 2, "VILLE")
            Prepare(h, "Abattage")
            SelectFeatures(h, "UG", "ID_UG <= 2")
            Answering("Intervention", AddressOf PlanAndOK, Sub() Click(h, Toolbar, 1))
            Dim messages = Modify(h, Sub(f)
                                         For Each i As ListViewItem In CType(Find(f, "lsvUG"), ListView).Items
                                             ' Every row is selected at once, so a single DetachUG
                                             ' press acts on both links. The empty message list
                                             ' checked below shows that no last-link refusal
                                             ' arose.
                                             i.Selected = True
                                         Next
                                         Press(f, "btnDetachUG")
                                         ' With both links gone, the follow-up opens with nothing
                                         ' planned and is validated at once.
                                         Press(OpenSuivi(f, ""), "btnValiderSuivi")
                                         Press(f, "btnOK")
                                     End Sub)
            Assert.Empty(messages)
            Dim felling = Rows(h, "INTERVENTION", "CATEGORIE = 318").Single()
            Assert.Equal(420, CInt(felling.Value(felling.Fields.FindField("STATUT"))))
        Finally
            Finish(h)
        End Try
    End Sub

    ''' <summary>A one-off intervention (no FREQUENCE), validated, then reopened through Modifier
    ''' and made weekly: Valider replaces its single planning row by the weekly series.</summary>
    <Fact>
    Public Sub ValiderReplansAOneOffInterventionMadeWeekly()
        Dim h As MapHost = Start("Taille")
        Try
            ' No frequence is typed, so this Valider plans the single row checked just below.
            Dim messages = Answering("Intervention", Sub(f)
                                                         Find(f, "txtDT_DEBUT").Text = "02.03.2026"
                                                         Find(f, "txtDT_FIN").Text = "30.03.2026"
                                                         Find(f, "txtID_INTERVENANT_PREVU").Text = "2"
                                                         Press(f, "btnValider")
                                                     End Sub, Sub() Click(h, Toolbar, 1))
            Assert.Single(Rows(h, "PLANNING_INTERVENTION"))
            ' The messages from the reopening are added to those from the first form, so the check
            ' below covers both steps.
            messages.AddRange(Modify(h, Sub(f)
                                            Find(f, "txtFREQUENCE").Text = "360"
                                            Press(f, "btnValider")
                                        End Sub))
            Assert.Empty(messages)
            ' Steps of 7 days from day 2 to day 30 give 2, 9, 16, 23 and 30. If the one-off row on
            ' day 2 had been kept, 2 would appear twice.
            Assert.Equal({2, 9, 16, 23, 30}, Rows(h, "PLANNING_INTERVENTION").Select(Function(r) CDate(r.Value(r.Fields.FindField("DT_PLANIFIE"))).Day).OrderBy(Function(d) d))
        Finally
            Finish(h)
        End Try
    End Sub
End Class
