Imports Welvoto.Topoforms.Engine.Binding
Imports EData = Welvoto.Topoforms.Engine.Data

''' <summary>The map selection form (the features selected on the map, listed) and the selection
''' form (a finder opened to pick a parent row).</summary>
Public Class SelectionFormTests
    <Fact>
    Public Sub MapSelectionFormListsTheFeaturesSelectedOnTheMap()
        ' RowList's markup is patched by plain string replacement: the control tag gains
        ' filler_manager_node, and a filler manager with a SelectionInterpretor on PARCEL is
        ' inserted before the lic element. If the markup lacks either exact substring, Replace
        ' leaves it unchanged.
        Dim list = RowList("lvwSel").Replace("<control column_headers_node=""cols""", "<control filler_manager_node=""fm"" column_headers_node=""cols""").Replace("<lic ",
            "<fm " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Filler.Manager"" fillers_node=""f""><f assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            "<sel assembly_name=""WelvotoTopoformsEngineESRIData"" class_name=""Welvoto.Topoforms.Engine.Tool.SelectionInterpretor"" selection_table=""PARCEL""/></f></fm><lic ")
        Load(Form("mapsel", EMask, "Welvoto.Topoforms.Engine.ESRI.Mask.MapSelectionFormClass", "title=""Sélection""",
            Element("lvwSel", "ListView.ListView", "<View value=""Details""/><Height value=""150""/><Width value=""300""/>"), list))
        ' Features 1 and 3 are selected on the map, but only row 1 is bound. Since the list shows
        ' both names, it is filled from the map selection, not from the bound rows.
        SelectOnMap(0, "OBJECTID IN (1, 3)")
        Dim mapsel = CType(Receiver("mapsel"), Form)
        CType(mapsel, IDataReceiver).BindData(Parcels("OBJECTID = 1"), "")
        Assert.True(mapsel.Visible)
        Assert.Equal("Sélection", mapsel.Text)
        Assert.Equal("Alpha Nord,Gamma Nord", Listed(Find(mapsel, "lvwSel")))
        mapsel.Hide()
        ' Showing the form with an empty row array leaves it hidden.
        CType(mapsel, Welvoto.Topoforms.Engine.Mask.IFormClass).Show(New EData.IRow() {})
        Assert.False(mapsel.Visible)                             ' no row, nothing shown
        mapsel.Close()
    End Sub

    <Fact>
    Public Sub SelectionFormOpensToPickAParentAndSearches()
        Load(Form("selparcel", EMask, "Welvoto.Topoforms.Engine.ESRI.Mask.SelectionFormClass", Names & "form_type=""form.selection"" query_columns=""NAME""",
            Element("txtSearch", "TextBox", "<Top value=""10""/>") & SearchControls(), RowList("lvwFound")))
        Dim selection = CType(Receiver("selparcel"), Form)
        ' The form is bound with a WELL row and the SelectParent mode. It then searches NAME for
        ' "nord", which matches "Alpha Nord" and "Gamma Nord" despite the different case, and
        ' shows no message.
        Dim well = Ws.Dataset()("WELL").Select("OBJECTID = 2")
        CType(selection, IDataReceiver).BindData(well, "SelectParent")
        Assert.True(selection.Visible)
        Find(selection, "txtSearch").Text = "nord"
        CType(Find(selection, "btnFind"), Button).PerformClick()
        Assert.Equal("Alpha Nord,Gamma Nord", Listed(Find(selection, "lvwFound")))
        Assert.Empty(User.Shown)
        selection.Close()
    End Sub
End Class
