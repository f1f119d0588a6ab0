Imports Welvoto.Topoforms

''' <summary>The thematic's form controls of 009 (copy, favourites, documents, editable list,
''' auto-complete combo) on the forms the host opens.</summary>
Public Class FormControlTests
    Private Const Arbre As String = "{e1dc6765-6eb6-43b1-856b-eddd6d4ee4d3}"
    Private Const Environnement As String = "{b0546164-e0df-4a12-a895-05fcc4da31fd}"

    Private Shared Function Form(ByVal s As Session, ByVal guid As String) As Form
        Return CType(CType(s.Host.Extension, ExtensionJALTERIA.Extension).FormByGuid(guid), Form)
    End Function

    ''' <summary>The tree under the click opened in its form (UGConsulter).</summary>
    Private Shared Function OpenTree(ByVal s As Session, ByVal x As Double, ByVal y As Double) As Form
        s.Host.MxApp.CurrentTool = s.Item("UGConsulter")
        s.ClickMap(x, y)
        Return Form(s, Arbre)
    End Function

    ''' <summary>UG 1 opened in its form (IdentifyToolExtended, the UG chosen among the hits).</summary>
    Private Shared Function OpenUG(ByVal s As Session) As Form
        Session.OnForm(Of FormIdentifyExtended)(Sub(f)
                                                    CType(f.Controls.Find("lvwObjects", True)(0), ListView).Items.Cast(Of ListViewItem)().First(Function(i) i.Text = "UG").Selected = True
                                                    CType(f.Controls.Find("btnOK", True)(0), Button).PerformClick()
                                                End Sub)
        s.Host.MxApp.CurrentTool = s.Item("IdentifyToolExtended")
        s.ClickMap(110, 100)
        Return CType(CType(s.Host.Extension, ExtensionJALTERIA.Extension).SelectedForm, Form)
    End Function

    ''' <summary>Runs the action on the next modal dialog (file or folder dialog) once it shows.</summary>
    Private Shared Sub AtDialog(ByVal action As Action(Of Form))
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso x.Modal)
                                   If f Is Nothing Then Return
                                   timer.Dispose()
                                   action(f)
                               End Sub
        timer.Start()
    End Sub

    Private Shared Iterator Function Descendants(ByVal c As System.Windows.Forms.Control) As IEnumerable(Of System.Windows.Forms.Control)
        For Each child As System.Windows.Forms.Control In c.Controls
            Yield child
            For Each d In Descendants(child)
                Yield d
            Next
        Next
    End Function

    Private Shared Sub Click(ByVal f As Form, ByVal name As String)
        CType(f.Controls.Find(name, True)(0), Button).PerformClick()
        Application.DoEvents()
    End Sub

    ''' <summary>Tree 1's environment form with its last environment copied, constraints included.</summary>
    Private Shared Function CopyLastEnvironment(ByVal s As Session) As Form
        Click(OpenTree(s, 100, 100), "btnEnvironnement")
        Dim env As Form = Form(s, Environnement)
        s.Answer = DialogResult.Yes
        Click(env, "btnCopier")
        Return env
    End Function

    ''' <summary>The constraint types stored for tree 1's new environment, in order.</summary>
    Private Shared Function SavedConstraints(ByVal s As Session) As IEnumerable(Of Integer)
        Dim saved = s.Rows("ENVIRONNEMENT", "ID_ARBRE = 1 AND ID_ENVIRONNEMENT <> 1").Single()
        Return s.Rows("CONTRAINTE", "ID_ENVIRONNEMENT = " & CStr(Session.Value(saved, "ID_ENVIRONNEMENT"))).Select(Function(r) CInt(Session.Value(r, "TY_CONTRAINTE"))).OrderBy(Function(v) v)
    End Function

    <Fact>
    Public Sub CopyButtonCopiesTheTreesLastEnvironmentAndItsConstraints()
        Using s As New Session
            Dim env As Form = CopyLastEnvironment(s)
            Assert.Equal("Forme libre", env.Controls.Find("cboCONDUITE", True)(0).Text)
            Assert.Equal(2, CType(env.Controls.Find("lsvContraintes", True)(0), ListView).Items.Count)
            Click(env, "btnOK")
            Assert.Equal(380, CInt(Session.Value(s.Rows("ENVIRONNEMENT", "ID_ARBRE = 1 AND ID_ENVIRONNEMENT <> 1").Single(), "CONDUITE")))
            Assert.Equal({370, 371}, SavedConstraints(s))
            Assert.Equal({"Voulez-vous copier les contraintes ?"}, s.Shown)
        End Using
    End Sub
    ''' <summary>A tree without an earlier environment has nothing to copy: the user is told, the row stays empty.</summary>
    <Fact>
    Public Sub CopyButtonTellsWhenTheTreeHasNoEarlierRecord()
        Using s As New Session
            Click(OpenTree(s, 110, 100), "btnEnvironnement")
            Dim env As Form = Form(s, Environnement)
            Click(env, "btnCopier")
            Assert.Equal({"Impossible de récupérer le dernier enregistrement créé."}, s.Shown)
            Assert.Equal("", env.Controls.Find("cboCONDUITE", True)(0).Text)
        End Using
    End Sub

    ''' <summary>The tree's taxon added to ESPECE_FAVORITE (its name from the taxonomy cache, which OLE DB
    ''' fills in ArcMap: filled here by hand), refused twice, then cleared, refused when absent.</summary>
    <Fact>
    Public Sub FavoriteButtonAddsAndClearsTheTreesTaxon()
        Dim cache = GetType(ExtensionJALTERIA.Extension).Assembly.GetType("Welvoto.Topoforms.modGlobalJALTERIA").GetProperty("TaxonomieDataTable")
        Dim taxa As New System.Data.DataTable("TAXONOMIE")
        taxa.Columns.Add("ID_TAXON", GetType(Integer))
        taxa.Columns.Add("NOM_COMPLET", GetType(String))
        taxa.Rows.Add(1, "Tilia cordata")
        cache.SetValue(Nothing, taxa, Nothing)
        Using s As New Session
            Dim tree = OpenTree(s, 100, 100)
            Click(tree, "btnFavori")
            Assert.Equal("Tilia cordata", Session.Value(s.Rows("ESPECE_FAVORITE", "ID_TAXON = 1").Single(), "NOM_COMPLET"))
            Click(tree, "btnFavori")
            Click(tree, "btnFavoriRetirer")
            Assert.Empty(s.Rows("ESPECE_FAVORITE"))
            Click(tree, "btnFavoriRetirer")
            Assert.Equal({"Cette espèce est déjà dans la liste des espèces favorites.", "Cette espèce n'est pas présente dans la liste des espèces favorites."}, s.Shown)
        End Using
        cache.SetValue(Nothing, Nothing, Nothing)
    End Sub

    ''' <summary>The UG's document (REL_UG_DOCUMENT): a file picked in the dialog goes into CHEMIN and its
    ''' name into REFERENCE, Ouvrir hands it to the desktop's opener (xdg-open, replaced by a script that
    ''' notes it), a folder picked replaces it; the list saves the row with the form.</summary>
    <Fact>
    Public Sub DocumentButtonsPickAFileOrAFolderForTheUGAndOpenIt()
        Dim opener As String = Path.Combine(Path.GetTempPath(), "ug-tests-opener-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(opener)
        File.WriteAllText(Path.Combine(opener, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & opener & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(opener, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", opener & ":" & Environment.GetEnvironmentVariable("PATH"))
        Dim picked As String = Path.Combine(opener, "plan.txt")
        File.WriteAllText(picked, "plan")
        Using s As New Session
            Dim ug As Form = OpenUG(s)
            Dim list = CType(ug.Controls.Find("lsvDocuments", True)(0), ListView)
            Assert.Equal("Plan de plantation", list.Items(0).Text)
            AtDialog(Sub(f)
                         Dim box = Descendants(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown)
                         box.Text = picked
                         f.AcceptButton.PerformClick()
                     End Sub)
            Click(ug, "btnChoisirDocument")
            Assert.Equal({"plan.txt", picked}, {list.Items(0).Text, list.Items(0).SubItems(1).Text})
            Click(ug, "btnOuvrirDocument")
            Dim opened As String = Path.Combine(opener, "opened.txt")
            For i As Integer = 1 To 100
                If File.Exists(opened) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.Equal(picked, File.ReadAllText(opened).Trim())

            Welvoto.Topoforms.Engine.App.DocumentPath = opener           ' where the folder dialog starts
            AtDialog(Sub(f) f.AcceptButton.PerformClick())
            Click(ug, "btnChoisirDossier")
            Welvoto.Topoforms.Engine.App.DocumentPath = ""
            Click(ug, "btnOK")
            Dim doc = s.Rows("DOCUMENT", "ID_UG = 1").Single()
            Assert.Equal("", Session.Value(doc, "REFERENCE"))
            Assert.Equal(opener, Session.Value(doc, "CHEMIN"))
            Assert.Empty(s.Shown)
        End Using
    End Sub

    ''' <summary>A UG without a document: Ajouter lists a new document row, which the file picked with
    ''' Choisir un fichier fills and the form saves for the UG.</summary>
    <Fact>
    Public Sub AjouterGivesAUGWithoutDocumentOne()
        Dim picked As String = Path.Combine(Path.GetTempPath(), "ug-tests-plan-" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(picked, "plan")
        Using s As New Session
            Dim edit = CType(s.Host.Workspace, ESRI.ArcGIS.Geodatabase.IWorkspaceEdit)
            edit.StartEditOperation()
            s.Rows("DOCUMENT", "ID_UG = 1").Single().Delete()
            edit.StopEditOperation()
            Dim ug As Form = OpenUG(s)
            Click(ug, "btnAjouterDocument")
            Assert.Equal(1, CType(ug.Controls.Find("lsvDocuments", True)(0), ListView).Items.Count)
            AtDialog(Sub(f)
                         Descendants(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = picked
                         f.AcceptButton.PerformClick()
                     End Sub)
            Click(ug, "btnChoisirDocument")
            Click(ug, "btnOK")
            Assert.Equal(picked, Session.Value(s.Rows("DOCUMENT", "ID_UG = 1").Single(), "CHEMIN"))
            Assert.Empty(s.Shown)
        End Using
    End Sub

    ''' <summary>An editable list (009) with the given column headers over the given rows, on the form f
    ''' (bound as the thematic's lists are, item double-click sending to the intervention form).</summary>
    Private Shared Function EditableList(ByVal f As Form, ByVal columns As String, ByVal field As String, ByVal rows As Welvoto.Topoforms.Engine.Data.IRow()) As Welvoto.Topoforms.Control.ListView.EditableListView
        Dim list As New Welvoto.Topoforms.Control.ListView.EditableListView With {.Name = "lsvRules", .View = View.Details, .Width = 400, .Height = 120}
        f.Controls.Add(list)
        list.BringToFront()
        Const C As String = "assembly_name=""WelvotoTopoformsEngineControl"" class_name=""Welvoto.Topoforms.Engine."
        Const B As String = "assembly_name=""WelvotoTopoformsEngineBinding"" class_name=""Welvoto.Topoforms.Engine.Binding."
        Const L As String = "assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList"""
        Dim doc As New Xml.XmlDocument
        doc.LoadXml("<binder name=""lsvRules"" binding_classes_node=""classes""><classes " & L & "><ctl " & C & "Binding.Class.BindedControl"" binded_control_node=""list"">" &
            "<list column_headers_node=""cols"" list_item_classes_node=""lic""><cols assembly_name=""WelvotoTopoforms"" class_name=""Welvoto.Topoforms.Control.ListView.EditableColumnHeaders"">" & columns & "</cols>" &
            "<lic " & C & "Control.ListView.ListItemClasses""><row " & C & "Control.ListView.ListItemClass"" row_class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Row"" item_assembly_name=""WelvotoTopoformsEngineControl"" item_class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItem"" binding_classes_node=""bc"" sub_list_item_classes_node=""subs"" data_sender_node=""ds"">" &
            "<bc " & L & "><field " & B & "Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object"" binding_info_node=""i""><i " & B & "Info.Field"" binding_field_name=""" & field & """ property_name=""Text""/></field></bc>" &
            "<subs " & C & "Control.ListView.SubListItemClasses""/><ds " & B & "DataSender""><r receiver_identifier=""{fcf2b0a9-43e2-4d69-8bf1-a94482b19e0c}""/></ds></row></lic></list></ctl></classes></binder>")
        Dim binder As New Welvoto.Topoforms.Engine.Binding.Control.Binder
        binder.Create(CType(f, Welvoto.Topoforms.Engine.IObject), doc.DocumentElement)
        binder.BindData(rows)
        Return list
    End Function

    ''' <summary>A double-click on the first cell of the list's item (the first unless told); the editor it shows, if any.</summary>
    Private Shared Function DoubleClick(ByVal list As ListView, Optional ByVal item As Integer = 0) As System.Windows.Forms.Control
        Dim cell = list.Items(item).Bounds
        Dim e As New MouseEventArgs(MouseButtons.Left, 2, cell.X + 2, cell.Y + 2, 0)
        For Each m As String In {"OnMouseDown", "OnMouseUp"}
            list.GetType().GetMethod(m, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {e})
        Next
        Return list.Parent.Controls.Cast(Of System.Windows.Forms.Control)().FirstOrDefault(Function(c) c IsNot list AndAlso c.Visible AndAlso c.Name.StartsWith(list.Name))
    End Function

    ''' <summary>The dataset of the row bound to the tree form.</summary>
    Private Shared Function TreeDataset(ByVal tree As Form) As Welvoto.Topoforms.Engine.Data.IDataset
        Return CType(tree, Welvoto.Topoforms.Engine.Mask.FormClass).GetBindedRows()(0).Table.Workspace.Dataset("")
    End Function

    ''' <summary>Leaves the list's editor through the list's handler exitMethod (ExitCombobox, ExitDatePicker), as its focus loss does.</summary>
    Private Shared Sub LeaveEditor(ByVal list As ListView, ByVal exitMethod As String, ByVal editor As System.Windows.Forms.Control)
        list.GetType().GetMethod(exitMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {editor, EventArgs.Empty})
    End Sub


    ''' <summary>The JALTERIA rules of the editable list: a UG's type is offered for edit only while the UG
    ''' is new (CREE = 1), among the chosen manager's types (%CODE_GESTIONNAIRE% in the filter); an
    ''' intervention opens only when the actor has its category.</summary>
    <Fact>
    Public Sub EditableListViewKeepsJalteriaRules()
        Using s As New Session
            Dim tree As Form = OpenTree(s, 100, 100)
            Dim dataset = TreeDataset(tree)
            Dim ug = dataset.Table("UG").Select("ID_UG = 1", "", -1)
            Dim list = EditableList(tree, "<c1 assembly_name=""WelvotoTopoforms"" class_name=""Welvoto.Topoforms.Control.ListView.EditableColumnHeader"" text=""Type"" width=""150"" display_combo=""List"" field_name=""CODE_TY_UG"" table_name=""TYPE_UG"" where_clause=""CODE_GESTIONNAIRE = '%CODE_GESTIONNAIRE%'"" description_field_name=""CODE_TY_UG"" code_field_name=""CODE_TY_UG"" sort_order=""CODE_TY_UG""/>", "CODE_TY_UG", ug)
            Assert.Null(DoubleClick(list))
            ug(0)("CREE") = 1
            Dim combo = CType(DoubleClick(list), ComboBox)
            Assert.Equal({"ALIGNEMENT", "ARBRE"}, combo.Items.Cast(Of Object)().Select(Function(i) CStr(i)))
            combo.SelectedIndex = -1                                    ' left without a choice

            s.Combo(1).SelectedItem = "Favre - Luc"                      ' taille and dessouchage only
            Dim intervention = dataset.Table("INTERVENTION").AddNewRow()
            intervention("CATEGORIE") = 318
            list = EditableList(tree, "<c1 assembly_name=""WelvotoTopoformsEngineControl"" class_name=""Welvoto.Topoforms.Engine.Control.ListView.ColumnHeader"" text=""Catégorie"" width=""150""/>", "CATEGORIE", {intervention})
            DoubleClick(list)
            Assert.Equal({"Impossible de modifier cette intervention, vous n'avez pas les droits pour modifier cette catégorie d'intervention."}, s.Shown)
            intervention("CATEGORIE") = 320
            DoubleClick(list)
            Assert.True(Form(s, "{fcf2b0a9-43e2-4d69-8bf1-a94482b19e0c}").Visible)
        End Using
    End Sub

    ''' <summary>Leaving the editable list's date editor, with no combo opened before on the form, gives the
    ''' form its own accept and cancel buttons back, so Enter and Escape still press them.</summary>
    <Fact>
    Public Sub EditableListViewDateEditorGivesTheFormItsButtonsBack()
        Using s As New Session
            Dim tree As Form = OpenTree(s, 100, 100)
            Dim ok = tree.AcceptButton, cancel = tree.CancelButton
            Assert.NotNull(ok)
            Dim dataset = TreeDataset(tree)
            Dim ug = dataset.Table("UG").Select("ID_UG = 1", "", -1)
            ug(0)("CREE") = 1
            Dim list = EditableList(tree, "<c1 assembly_name=""WelvotoTopoforms"" class_name=""Welvoto.Topoforms.Control.ListView.EditableColumnHeader"" text=""Désactivation"" width=""150"" display_combo=""Date"" field_name=""DT_DESACTIVATION""/>", "DT_DESACTIVATION", ug)
            Dim picker = CType(DoubleClick(list), DateTimePicker)
            LeaveEditor(list, "ExitDatePicker", picker)
            Assert.Same(ok, tree.AcceptButton)
            Assert.Same(cancel, tree.CancelButton)
        End Using
    End Sub

    ''' <summary>An empty combo cell opens with no choice, not with the one made on the row edited before in
    ''' its column (the combo is shared by the column's rows).</summary>
    <Fact>
    Public Sub EditableListViewComboOfAnEmptyCellOpensWithoutTheLastChoice()
        Using s As New Session
            Dim tree As Form = OpenTree(s, 100, 100)
            Dim dataset = TreeDataset(tree)
            Dim trees = dataset.Table("ARBRE").Select("ID_ARBRE IN (1, 2)", "ID_ARBRE", -1)
            For Each t In trees
                t("CREE") = 1
            Next
            Dim list = EditableList(tree, "<c1 assembly_name=""WelvotoTopoforms"" class_name=""Welvoto.Topoforms.Control.ListView.EditableColumnHeader"" text=""Type"" width=""150"" display_combo=""List"" field_name=""CAUSE_DISPARITION"" table_name=""TYPE_UG"" where_clause=""CODE_GESTIONNAIRE = '%CODE_GESTIONNAIRE%'"" description_field_name=""CODE_TY_UG"" code_field_name=""CODE_TY_UG"" sort_order=""CODE_TY_UG""/>", "CAUSE_DISPARITION", trees)
            Dim combo = CType(DoubleClick(list), ComboBox)
            combo.SelectedItem = "ARBRE"
            LeaveEditor(list, "ExitCombobox", combo)
            Assert.Equal("ARBRE", list.Items(0).Text)
            combo = CType(DoubleClick(list, 1), ComboBox)      ' the other tree's cell is empty
            Dim shown As Integer = combo.SelectedIndex
            LeaveEditor(list, "ExitCombobox", combo)
            Assert.Equal(-1, shown)
            Assert.Equal(DBNull.Value, trees(1)("CAUSE_DISPARITION"))
        End Using
    End Sub

    ''' <summary>A combo column with no where_clause lists every row of its table.</summary>
    <Fact>
    Public Sub EditableListViewComboWithoutAFilterListsTheWholeTable()
        Using s As New Session
            Dim tree As Form = OpenTree(s, 100, 100)
            Dim dataset = TreeDataset(tree)
            Dim trees = dataset.Table("ARBRE").Select("ID_ARBRE = 1", "", -1)
            trees(0)("CREE") = 1
            Dim list = EditableList(tree, "<c1 assembly_name=""WelvotoTopoforms"" class_name=""Welvoto.Topoforms.Control.ListView.EditableColumnHeader"" text=""Gestionnaire"" width=""150"" display_combo=""List"" field_name=""CODE_GESTIONNAIRE"" table_name=""GESTIONNAIRE"" description_field_name=""NOM"" code_field_name=""CODE_GESTIONNAIRE"" sort_order=""NOM""/>", "CODE_GESTIONNAIRE", trees)
            Dim combo = CType(DoubleClick(list), ComboBox)
            Assert.Empty(s.Shown)
            Assert.Equal({"Ancien gestionnaire privé", "Canton", "Ville"}, combo.Items.Cast(Of Object)().Select(Function(i) CStr(i)))
        End Using
    End Sub

    ''' <summary>A combo column whose default_value names a field still empty, as on a new constraint,
    ''' opens with no choice.</summary>
    <Fact>
    Public Sub EditableListViewComboWithADefaultOpensOnANewRow()
        Using s As New Session
            Dim tree As Form = OpenTree(s, 100, 100)
            Dim dataset = TreeDataset(tree)
            Dim constraint = dataset.Table("CONTRAINTE").AddNewRow()
            Dim list = EditableList(tree, "<c1 assembly_name=""WelvotoTopoforms"" class_name=""Welvoto.Topoforms.Control.ListView.EditableColumnHeader"" text=""Contrainte"" width=""150"" display_combo=""List"" field_name=""TY_CONTRAINTE"" table_name=""PARAMETRE"" where_clause=""COLONNE = 'CONTRAINTE_TY_CONTRAINTE'"" description_field_name=""LIBELLE"" code_field_name=""ID_PARAM"" sort_order=""ORDRE"" default_value=""TY_CONTRAINTE""/>", "TY_CONTRAINTE", {constraint})
            Dim combo = CType(DoubleClick(list), ComboBox)
            Assert.Empty(s.Shown)
            Assert.Equal(-1, combo.SelectedIndex)
        End Using
    End Sub

    ''' <summary>The environment form's management mode (AutoCompleteComboBox on PARAMETRE): typed letters
    ''' show the matching modes below the box, Enter takes the one shown and the choice is saved.</summary>
    <Fact>
    Public Sub AutoCompleteComboBoxSuggestsAndTakesTheTypedMode()
        Using s As New Session
            Click(OpenTree(s, 100, 100), "btnEnvironnement")
            Dim env As Form = Form(s, Environnement)
            Dim combo = CType(env.Controls.Find("cboCONDUITE", True)(0), ComboBox)
            Dim suggestions = env.Controls.OfType(Of ListBox)().Single()
            combo.Focus()
            combo.Text = "archi"
            Assert.True(suggestions.Visible)
            Assert.Equal({"Forme architecturée"}, suggestions.Items.Cast(Of String)())
            suggestions.SelectedIndex = 0
            combo.GetType().GetMethod("OnPreviewKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(combo, {New PreviewKeyDownEventArgs(Keys.Enter)})
            Assert.False(suggestions.Visible)
            Click(env, "btnOK")
            Assert.Equal(381, CInt(Session.Value(s.Rows("ENVIRONNEMENT", "ID_ENVIRONNEMENT <> 1").Single(), "CONDUITE")))
        End Using
    End Sub
    ''' <summary>The constraints are listed by their labels, and the combo opens on the cell's. A constraint
    ''' chosen in the list's combo is saved at once, with the new environment it
    ''' belongs to; the saved rows are not loaded a second time as if the user had drawn them. The combo lies
    ''' on the list's parent in front of the list, not under the list's item area.</summary>
    <Fact>
    Public Sub EditableListViewSavesTheConstraintChosenInACopiedEnvironment()
        Using s As New Session
            Dim env As Form = CopyLastEnvironment(s)
            Dim list = CType(env.Controls.Find("lsvContraintes", True)(0), ListView)
            Dim labels = Function() list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(l) l)
            Assert.Equal({"Ligne aérienne", "Réseau souterrain"}, labels())   ' the constraints by their labels
            Dim combo = CType(DoubleClick(list), ComboBox)
            Assert.True(list.Parent.Controls.GetChildIndex(combo) < list.Parent.Controls.GetChildIndex(list))
            Assert.Equal(list.Items(0).Text, combo.SelectedItem)           ' the cell's constraint preselected
            combo.SelectedIndex = 0                                     ' Réseau souterrain in the place of Ligne aérienne
            LeaveEditor(list, "ExitCombobox", combo)
            Assert.Equal({"Réseau souterrain", "Réseau souterrain"}, labels())
            Click(env, "btnOK")
            Assert.Equal({370, 370}, SavedConstraints(s))
        End Using
    End Sub
End Class
