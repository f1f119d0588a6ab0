Imports Welvoto.Topoforms.Engine.Binding
Imports EData = Welvoto.Topoforms.Engine.Data

''' <summary>The ESRI finder over the parcels layer: words found by the layer's Find, within the
''' map selection when asked, several terms over the query columns joined.</summary>
Public Class FinderTests
    ''' <summary>
    ''' query_columns names the columns searched, NAME by default; chkSel asks for the search to be
    ''' done within the map selection.
    ''' </summary>
    Private Shared Function FinderForm(Optional ByVal columns As String = "NAME") As String
        Return Form("finder", EMask, "Welvoto.Topoforms.Engine.ESRI.Mask.FinderFormClass", Names & "query_columns=""" & columns & """",
            Element("txtSearch", "TextBox", "<Top value=""10""/>") & Element("chkSel", "CheckBox", "<Top value=""10""/><Left value=""150""/>") & SearchControls(),
            RowList("lvwFound"))
    End Function

    ''' <summary>
    ''' Types the text, clicks find and returns the names listed, sorted and joined with commas.
    ''' </summary>
    Private Shared Function Search(ByVal finder As Form, ByVal text As String) As String
        Find(finder, "txtSearch").Text = text
        CType(Find(finder, "btnFind"), Button).PerformClick()
        Return Listed(Find(finder, "lvwFound"))
    End Function

    <Fact>
    Public Sub FinderSearchesTheLayerAndWithinTheMapSelection()
        Load(FinderForm())
        Dim finder = CType(Receiver("finder"), Form)
        ' Binding an empty array of rows opens and shows the finder.
        CType(finder, IDataReceiver).BindData(New EData.IRow() {}, "")
        Assert.True(finder.Visible)
        Assert.Equal("Alpha Nord,Gamma Nord", Search(finder, "nord"))
        Assert.Equal("Nombre d'entités trouvées: 2", Find(finder, "lblFound").Text)

        ' Parcels 2 and 3 are selected; with chkSel checked, "Nord" keeps only Gamma Nord (3),
        ' because Beta Sud (2) does not match.
        SelectOnMap(0, "OBJECTID IN (2, 3)")
        CType(Find(finder, "chkSel"), CheckBox).Checked = True
        Assert.Equal("Gamma Nord", Search(finder, "Nord"))
        Assert.Equal("2,3", Selected(0))                          ' the user's selection stays

        CType(Find(finder, "btnClear"), Button).PerformClick()
        Assert.Equal("", Listed(Find(finder, "lvwFound")))
        Assert.Equal("", Find(finder, "txtSearch").Text)
        Assert.Empty(User.Shown)
        finder.Close()
    End Sub

    <Fact>
    Public Sub SeveralTermsMustAllAppearInTheirOrderAndAFileGdbTakesAtMostTwoColumns()
        Load(FinderForm("NAME,ZONE"))
        Dim finder = CType(Receiver("finder"), Form)
        CType(finder, IDataReceiver).BindData(New EData.IRow() {}, "")
        Assert.Equal("Alpha Nord", Search(finder, "alpha nord"))
        Assert.Equal("", Search(finder, "nord alpha"))
        Assert.Empty(User.Shown)
        CType(Find(finder, "chkSel"), CheckBox).Checked = True
        ' This Load starts a new map, so no selection exists.
        Search(finder, "nord")
        Assert.Equal("Aucune sélection active.", User.Shown.Single())
        finder.Close()

        ' Load again writes a new folder and configuration for the three-column form.
        Load(FinderForm("NAME,ZONE,DAY"))
        finder = CType(Receiver("finder"), Form)
        CType(finder, IDataReceiver).BindData(New EData.IRow() {}, "")
        Assert.Equal("", Search(finder, "alpha nord"))
        Assert.Contains("au maximum deux colonnes", User.Shown.Single())
        finder.Close()
    End Sub
End Class
