Imports Microsoft.Win32
Imports ArcMapHost
Imports ESRI.ArcGIS.Geodatabase

''' <summary>ToolbarINT: the category combo, planning an intervention on selected UGs, the finder.</summary>
Public Class ToolbarIntTests
    ''' <summary>
    ''' Index of ToolbarINT among the host's toolbars: Combo(h, Toolbar, 0) is the category combo,
    ''' Click(h, Toolbar, 1) plans an intervention and Click(h, Toolbar, 2) opens the finder.
    ''' </summary>
    Private Const Toolbar As Integer = 3

    ''' <summary>
    ''' Reads the value named Intervention under UserKey in HKEY_CURRENT_USER, where the chosen
    ''' category is stored as its ID, for example 319 for Dessouchage.
    ''' </summary>
    Private Shared Function Stored() As String
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(UserKey)
            Return CStr(key.GetValue("Intervention"))
        End Using
    End Function

    ''' <summary>
    ''' Dupont - Marie is offered three categories and Favre - Luc two, so the category list is
    ''' rebuilt whenever the actor combo changes; the selection is written to the registry as soon
    ''' as it is made.
    ''' </summary>
    <Fact>
    Public Sub CategoriesFollowTheActorsRightsAndTheChoiceIsStored()
        Dim h As MapHost = StartHost()
        Try
            Dim acteur As ComboBox = Combo(h, 0, 0)
            Dim categories As ComboBox = Combo(h, Toolbar, 0)
            acteur.SelectedItem = "Dupont - Marie"
            Assert.Equal({"Abattage", "Dessouchage", "Taille"}, categories.Items.Cast(Of String)())
            categories.SelectedItem = "Dessouchage"
            Assert.Equal("319", Stored())
            acteur.SelectedItem = "Favre - Luc"
            Assert.Equal({"Dessouchage", "Taille"}, categories.Items.Cast(Of String)())
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>While no extension is known (ArcMap not yet given to it), the category combo is disabled.</summary>
    <Fact>
    Public Sub CategoriesAreDisabledWithoutTheExtension()
        ' The global ArcMAP value is saved and set to Nothing, then restored in Finally so that
        ' the later tests still see the host's value.
        Dim arcMap = GetType(Welvoto.Topoforms.ExtensionJALTERIA.Intervention).Assembly.GetType("Welvoto.Topoforms.modGlobalJALTERIA").GetProperty("ArcMAP")
        Dim known As Object = arcMap.GetValue(Nothing, Nothing)
        arcMap.SetValue(Nothing, Nothing, Nothing)
        Try
            ' Enabled is read through the ICommand interface, and the Using block disposes the
            ' command after the check.
            Using categories As New Welvoto.Topoforms.ExtensionJALTERIA.Intervention
                Assert.False(CType(categories, ESRI.ArcGIS.SystemUI.ICommand).Enabled)
            End Using
        Finally
            arcMap.SetValue(Nothing, known, Nothing)
        End Try
    End Sub

    ''' <summary>Felling (318) of type 354 on the active UG: the intervention with the name typed in
    ''' its form, its link, and the stump removal (319) made with it.</summary>
    <Fact>
    Public Sub PlanifierCreatesTheInterventionItsLinkAndTheStumpRemoval()
        Dim h As MapHost = StartHost()
        Try
            Prepare(h, "Abattage")
            SelectFeatures(h, "UG", "ID_UG = 1")
            Dim shown As New List(Of String)
            ' The handler runs once for each Intervention form shown: only the felling form (318)
            ' gets the name Lot A, and shown records category/type pairs in the order the forms
            ' appear.
            Dim messages = Answering("Intervention", Sub(f)
                                                         If Find(f, "txtCATEGORIE").Text = "318" Then Find(f, "txtNOM").Text = "Lot A"
                                                         shown.Add(Find(f, "txtCATEGORIE").Text & "/" & Find(f, "txtTY_INTERVENTION").Text)
                                                         PlanAndOK(f)
                                                     End Sub, Sub() Click(h, Toolbar, 1))
            ' Messages collected during the click are joined into the failure text, so an
            ' unexpected message box is reported by its content.
            Assert.True(messages.Count = 0, String.Join(vbLf, messages))
            Assert.Equal({"318/354", "319/357"}, shown)
            Dim interventions = Rows(h, "INTERVENTION")
            ' The stump removal's name, Lot A-Dessouchage, is built from the felling's typed name.
            Assert.Equal({"318/Lot A", "319/Lot A-Dessouchage"},
                interventions.Select(Function(r) r.Value(r.Fields.FindField("CATEGORIE")) & "/" & r.Value(r.Fields.FindField("NOM"))).OrderBy(Function(s) s))
            Dim links = Rows(h, "UG_INTERVENTION")
            ' Each intervention gets its own link, and both links point to UG 1.
            Assert.Equal(2, links.Count)
            Assert.All(links, Sub(r) Assert.Equal(1, CInt(r.Value(r.Fields.FindField("ID_UG")))))
        Finally
            ' StopEditing(False) discards the edit session, so the rows created here are not
            ' saved.
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling the first form writes neither an intervention nor a link.
    ''' </summary>
    <Fact>
    Public Sub CancelOnTheFormAbortsThePlanning()
        Dim h As MapHost = StartHost()
        Try
            Prepare(h, "Taille")
            SelectFeatures(h, "UG", "ID_UG = 1")
            Answering("Intervention", Sub(f) CType(Find(f, "btnCancel"), Button).PerformClick(), Sub() Click(h, Toolbar, 1))
            Assert.Empty(Rows(h, "INTERVENTION"))
            Assert.Empty(Rows(h, "UG_INTERVENTION"))
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub

    ''' <summary>Cancel on the stump removal (319) offered after a felling (318) drops only the
    ''' stump removal: the felling and its link stay.</summary>
    <Fact>
    Public Sub CancelOnTheStumpRemovalKeepsTheFelling()
        Dim h As MapHost = StartHost()
        Try
            Prepare(h, "Abattage")
            SelectFeatures(h, "UG", "ID_UG = 1")
            Answering("Intervention", Sub(f)
                                          ' The form is told apart by txtCATEGORIE: the felling
                                          ' (318) is confirmed and every other form is cancelled.
                                          If Find(f, "txtCATEGORIE").Text = "318" Then PlanAndOK(f) Else CType(Find(f, "btnCancel"), Button).PerformClick()
                                      End Sub, Sub() Click(h, Toolbar, 1))
            Assert.Equal({"318"}, Rows(h, "INTERVENTION").Select(Function(r) CStr(r.Value(r.Fields.FindField("CATEGORIE")))))
            Assert.Single(Rows(h, "UG_INTERVENTION"))
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub

    ''' <summary>
    ''' With Canton chosen as the manager, planning on UG 1 is refused with a message, and no
    ''' intervention is written.
    ''' </summary>
    <Fact>
    Public Sub PlanifierWithoutAnActiveUgOfTheManagerIsRefused()
        Dim h As MapHost = StartHost()
        Try
            Prepare(h, "Taille")
            Combo(h, 0, 1).SelectedItem = "Canton"
            SelectFeatures(h, "UG", "ID_UG = 1")
            ' No form handler is given, because the refusal is expected before any Intervention
            ' form opens.
            Dim messages = Answering("Intervention", Nothing, Sub() Click(h, Toolbar, 1))
            Assert.Contains(messages, Function(m) m.Contains("au moins une UG active"))
            Assert.Empty(Rows(h, "INTERVENTION"))
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub

    ''' <summary>The finder lists only the interventions of the chosen category and opens one.</summary>
    <Fact>
    Public Sub ModifierFindsTheCategorysInterventionsAndOpensOne()
        Dim h As MapHost = StartHost()
        Try
            Prepare(h, "Abattage")
            SelectFeatures(h, "UG", "ID_UG = 1")
            ' PlanAndOK is used without typing a name, so the intervention keeps the name its form
            ' proposes, which the finder then lists as Abattage.
            Answering("Intervention", AddressOf PlanAndOK, Sub() Click(h, Toolbar, 1))
            Dim found As String() = Nothing
            Dim opened As String = Nothing
            Answering("Recherche d'interventions",
                Sub(f)
                    CType(Find(f, "btnFind"), Button).PerformClick()
                    Dim list As ListView = CType(Find(f, "lvwFound"), ListView)
                    found = list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray()
                    list.Items(0).Selected = True
                    ' OnDoubleClick is protected on Control, so it is invoked through reflection
                    ' on the list to simulate the double click that opens the selected
                    ' intervention.
                    GetType(Control).GetMethod("OnDoubleClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(list, {EventArgs.Empty})
                    ' opened takes txtNOM from the first visible form titled Intervention, or
                    ' stays Nothing if none is open.
                    opened = Application.OpenForms.Cast(Of Form)().Where(Function(o) o.Visible AndAlso o.Text = "Intervention").Select(Function(o) Find(o, "txtNOM").Text).FirstOrDefault()
                    f.Close()
                End Sub, Sub() Click(h, Toolbar, 2), Function() opened IsNot Nothing)
            Assert.Equal({"Abattage"}, found)
            Assert.Equal("Abattage", opened)
        Finally
            h.Editor.StopEditing(False)
            h.Close()
        End Try
    End Sub
End Class
