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

    <Fact>
    Public Sub CopyButtonCopiesTheTreesLastEnvironmentAndItsConstraints()
        Using s As New Session
            Click(OpenTree(s, 100, 100), "btnEnvironnement")
            Dim env As Form = Form(s, Environnement)
            s.Answer = DialogResult.Yes
            Click(env, "btnCopier")
            Assert.Equal("2", env.Controls.Find("txtCONDUITE", True)(0).Text)
            Assert.Equal(2, CType(env.Controls.Find("lsvContraintes", True)(0), ListView).Items.Count)
            Click(env, "btnOK")
            Dim saved = s.Rows("ENVIRONNEMENT", "ID_ARBRE = 1 AND ID_ENVIRONNEMENT <> 1").Single()
            Assert.Equal(2, CInt(Session.Value(saved, "CONDUITE")))
            Dim constraints = s.Rows("CONTRAINTE", "ID_ENVIRONNEMENT = " & CStr(Session.Value(saved, "ID_ENVIRONNEMENT")))
            Assert.Equal({370, 371}, constraints.Select(Function(r) CInt(Session.Value(r, "TY_CONTRAINTE"))).OrderBy(Function(v) v))
            Assert.Equal({"Voulez-vous copier les contraintes ?"}, s.Shown)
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
End Class
