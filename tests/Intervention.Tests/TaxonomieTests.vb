Imports System.Data
Imports System.Drawing
Imports ArcMapHost
Imports Welvoto.Topoforms

''' <summary>The taxonomy selection form's filtering once the TAXONOMIE cache holds rows (the
''' cache is read through OLE DB, which does not run here: it is filled from the workspace's rows).</summary>
Public Class TaxonomieTests
    Private Shared ReadOnly GlobalModule As Type = GetType(frmSelectTaxonomie).Assembly.GetType("Welvoto.Topoforms.modGlobalJALTERIA")

    Private Shared Sub SetGlobal(ByVal name As String, ByVal value As Object)
        GlobalModule.GetProperty(name).SetValue(Nothing, value, Nothing)
    End Sub

    ''' <summary>The cache as the OLE DB query fills it, from the workspace's TAXONOMIE rows, plus
    ''' Tilia cordata in the broad sense (214) beside its strict sense (215).</summary>
    Private Shared Sub FillCache(ByVal h As MapHost)
        Dim t As New DataTable("TAXONOMIE")
        For Each c As String In {"ID_TAXON", "NOM_COMPLET", "NOM_FAMILLE", "NOM_GENRE", "NOM_ESPECE", "NOM_INFRA_SP", "NOM_CULTIVAR", "SENS", "ID_NOM", "ID_CULTIVAR"}
            t.Columns.Add(c, If(c.StartsWith("NOM_"), GetType(String), GetType(Integer)))
        Next
        For Each r In Rows(h, "TAXONOMIE")
            Dim row As DataRow = t.NewRow()
            For Each c As DataColumn In t.Columns
                row(c) = r.Value(r.Fields.FindField(c.ColumnName))
            Next
            t.Rows.Add(row)
        Next
        t.Rows.Add(9, "Tilia cordata", "Malvaceae", "Tilia", "cordata", DBNull.Value, DBNull.Value, 214, 1, DBNull.Value)
        SetGlobal("TaxonomieDataTable", t)
    End Sub

    ''' <summary>Fills the cache and returns the tree <paramref name="id"/> of the workspace.</summary>
    Private Shared Function CachedTree(ByVal h As MapHost, ByVal id As Integer) As Engine.Data.IRow
        FillCache(h)
        Dim arbres As Engine.Data.ITable = CType(h.Extension, ExtensionJALTERIA.Extension).Workspace.Dataset("").Tables("ARBRE")
        Return arbres.Select("ID_ARBRE=" & id, "", -1)(0)
    End Function

    Private Shared Function Items(ByVal f As Form, ByVal name As String) As String()
        Return CType(Find(f, name), ComboBox).Items.Cast(Of Object)().Select(Function(o) CStr(o)).ToArray()
    End Function

    Private Shared Function Open(ByVal h As MapHost) As frmSelectTaxonomie
        Dim arbre = CachedTree(h, 1)
        arbre("ID_TAXON") = DBNull.Value
        Dim f As New frmSelectTaxonomie
        f.FormLoad(arbre, Nothing)
        f.Show()
        Return f
    End Function

    ''' <summary>Choosing a family narrows the genus and species lists; the cultivar names the taxon.</summary>
    <Fact>
    Public Sub ListsCascadeAndTheNameGivesTheTaxon()
        Dim h As MapHost = StartHost()
        Try
            Dim f = Open(h)
            Assert.Equal({"Acer", "Platanus", "Tilia"}, Items(f, "cmbGenre").Where(Function(s) s <> "").OrderBy(Function(s) s))
            CType(Find(f, "cmbFamille"), ComboBox).SelectedItem = "Sapindaceae"
            Assert.Equal({"Acer"}, Items(f, "cmbGenre").Where(Function(s) s <> ""))
            Assert.Equal({"platanoides"}, Items(f, "cmbEspece").Where(Function(s) s <> ""))
            CType(Find(f, "cmbCultivar"), ComboBox).SelectedItem = "Crimson King"
            Assert.Equal(4, f.IDTaxon)
            Assert.Equal("Acer platanoides 'Crimson King'", f.NomComplet)
            f.Close()
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>A name in both senses: the strict one (215) by default, the broad one (214) when
    ''' the preference asks for it.</summary>
    <Theory>
    <InlineData("", 1)>
    <InlineData("SensLarge", 9)>
    Public Sub SensPreferenceChoosesBetweenTwoTaxa(ByVal preference As String, ByVal expected As Integer)
        Dim h As MapHost = StartHost()
        Try
            SetGlobal("SensStrict", preference)
            Dim f = Open(h)
            CType(Find(f, "cmbGenre"), ComboBox).SelectedItem = "Tilia"
            CType(Find(f, "cmbEspece"), ComboBox).SelectedItem = "cordata"
            Assert.Equal(expected, f.IDTaxon)
            f.Close()
        Finally
            SetGlobal("SensStrict", "")
            h.Close()
        End Try
    End Sub

    ''' <summary>The autocomplete combo gives the tree the ID_TAXON of the name typed, the broad
    ''' sense (214) when the name stands in both; an unknown name clears it.</summary>
    <Theory>
    <InlineData("Tilia cordata", 9)>
    <InlineData("Platanus x hispanica", 2)>
    <InlineData("Quercus", Nothing)>
    Public Sub AutoCompleteNameGivesTheTaxon(ByVal name As String, ByVal expected As Object)
        Dim h As MapHost = StartHost()
        Try
            Dim arbre = CachedTree(h, 4)
            Dim combo As New Control.ComboBox.AutoCompleteComboTaxonomie
            Dim f As New Form
            f.Controls.Add(combo)
            f.Show()
            Dim type As Type = GetType(Control.ComboBox.AutoCompleteComboTaxonomie)
            type.GetField("m_pRows", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(combo, New Engine.Data.IRow() {arbre})
            combo.Text = name
            type.GetMethod("OnLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(combo, {EventArgs.Empty})
            Assert.Equal(If(expected, DBNull.Value), arbre("ID_TAXON"))
            f.Close()
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>Enter after the text is shortened below two characters, which hides the
    ''' suggestions, keeps the typed text and the tree's taxon.</summary>
    <Fact>
    Public Sub AutoCompleteEnterWithSuggestionsHiddenKeepsTheText()
        Dim h As MapHost = StartHost()
        Try
            Dim arbre = CachedTree(h, 4)
            arbre("ID_TAXON") = 2
            Dim combo As New Control.ComboBox.AutoCompleteComboTaxonomie
            Dim f As New Form
            f.Controls.Add(combo)
            f.Show()
            Dim type As Type = GetType(Control.ComboBox.AutoCompleteComboTaxonomie)
            Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            type.GetField("m_pRows", flags).SetValue(combo, New Engine.Data.IRow() {arbre})
            type.GetMethod("Fill", flags).Invoke(combo, Nothing)
            combo.Text = "Ti"
            combo.Text = "T"
            type.GetMethod("OnKeyDown", flags).Invoke(combo, {New KeyEventArgs(Keys.Enter)})
            Assert.Equal("T", combo.Text)
            Assert.Equal(2, arbre("ID_TAXON"))
            f.Close()
        Finally
            h.Close()
        End Try
    End Sub

    ''' <summary>In a group box the suggestions open just below the text box.</summary>
    <Fact>
    Public Sub AutoCompleteSuggestionsOpenBelowTheTextBoxInAGroupBox()
        Dim combo As New Control.ComboBox.AutoCompleteComboTaxonomie With {.Location = New Point(20, 30)}
        Dim group As New GroupBox With {.Location = New Point(100, 120), .Size = New Size(200, 100)}
        group.Controls.Add(combo)
        Dim f As New Form With {.ClientSize = New Size(400, 400)}
        f.Controls.Add(group)
        f.Show()
        Try
            GetType(Control.ComboBox.AutoCompleteComboTaxonomie).GetField("m_pAutoCompleteList", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(combo, {"Tilia cordata"}.ToList())
            combo.Text = "Ti"
            Dim box As Rectangle = group.RectangleToScreen(combo.Bounds)
            Dim panel As Rectangle = f.RectangleToScreen(f.Controls("SuggestionPanel").Bounds)
            Assert.Equal(New Point(box.Left + 10, box.Bottom + 10), panel.Location)
            Assert.Equal(f.RectangleToScreen(f.ClientRectangle).Bottom + 10, panel.Bottom)
        Finally
            f.Close()
        End Try
    End Sub

    ''' <summary>Without a filler manager node the combo still takes the bound row: it shows
    ''' the tree's taxon name and keeps the row.</summary>
    <Fact>
    Public Sub AutoCompleteWithoutFillerManagerBindsTheRow()
        Dim h As MapHost = StartHost()
        Try
            Dim arbre = CachedTree(h, 4)
            arbre("ID_TAXON") = 2
            Dim combo As New Control.ComboBox.AutoCompleteComboTaxonomie
            combo.BindData(New Engine.Data.IRow() {arbre})
            Assert.Equal("Platanus x hispanica", combo.Text)
            Assert.Same(arbre, combo.GetBindedRows().Single())
        Finally
            h.Close()
        End Try
    End Sub
End Class
