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
End Class
