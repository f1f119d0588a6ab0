Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports EEsri = Welvoto.Topoforms.Engine.ESRI.Data
Imports ETool = Welvoto.Topoforms.Engine.Tool

''' <summary>Row requests over the map (selection, subtype domains, spatial relations) and the map tools (locate, select, flash).</summary>
Public Class ToolTests
    ''' <summary>
    ''' Parses the XML and returns its root element, which is what IRowRequest.Create takes as its
    ''' settings.
    ''' </summary>
    Private Shared Function Element(ByVal xml As String) As XmlElement
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' Layer by position in the focus map, in the order Gdb.Map added the layers.
    ''' </summary>
    Private Shared Function Layer(ByVal app As MxApplication, ByVal index As Integer) As IFeatureLayer
        Return CType(CType(app.Document, IMxDocument).FocusMap.Layer(index), IFeatureLayer)
    End Function

    ''' <summary>The parcels on the map, with the domain table ZONES_R.</summary>
    Private Shared Function ZonedParcels() As Welvoto.Topoforms.Engine.Data.IDataset
        ' Uses a fresh workspace file per call, so requests in one test cannot see rows another
        ' test created.
        Dim file = Gdb.NewFile()
        ' The domain table ZONES_R sets add_null_value to false; the subtype query below expects
        ' B's domain to list "Residential" as its single row.
        Dim extra = "<ZONES_R name=""ZONES_R"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.DomainTable"" " & Gdb.EsriRow & "connection_name=""gdb"" domain_name=""ZONES_R"" add_null_value=""false"" columns_node=""columns"">" &
            "<columns><CODE type=""System.String"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/><ORD type=""System.Int32"" default=""#/root/d/col""/></columns></ZONES_R>"
        ' parcelFilter gives PARCEL the filter KIND > 0.
        Dim ds = Gdb.Open(Gdb.Xml(file, extra:=extra, parcelFilter:="KIND > 0")).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        ' PARCEL is bound to the first map layer before the dataset is handed to the tests.
        CType(ds("PARCEL"), EEsri.LayerTable).SetLayerTable(CType(Layer(app, 0), ITable))
        Return ds
    End Function

    <Fact>
    Public Sub SelectionInterpretorReturnsTheRowsOfTheMapSelection()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        Dim filter As IQueryFilter = New QueryFilterClass() With {.WhereClause = "NAME = 'B'"}
        ' esriSelectionResultNew leaves only B selected on the parcel layer.
        CType(Layer(app, 0), IFeatureSelection).SelectFeatures(filter, esriSelectionResultEnum.esriSelectionResultNew, False)
        Dim request As ETool.IRowRequest = New ETool.SelectionInterpretor()
        request.Create(ds("PARCEL"), Element("<r selection_table=""PARCEL""/>"))
        Assert.Equal("B", request.GetRows(Nothing).Single()("NAME"))
        ' The single-row form returns Nothing for this request; only GetRows gives the selection.
        Assert.Null(request.GetRow(Nothing))
    End Sub

    <Fact>
    Public Sub QuerySubTypeListsTheDomainOfTheRowsSubtype()
        Dim ds = ZonedParcels()
        Dim b = ds("PARCEL").Select("NAME = 'B'").Single()
        Dim request As ETool.IRowRequest = New ETool.QuerySubType()
        request.Create(ds("PARCEL"), Element("<r subtype_field_name=""KIND"" field_name=""ZONE""/>"))
        Assert.Equal("Residential", request.GetRows(b).Single()("NAME"))
    End Sub

    <Fact>
    Public Sub QuerySubTypeFilterKeepsItsPlaceholdersAfterARowWithoutDomainTable()
        Dim ds = ZonedParcels()
        Dim request As ETool.IRowRequest = New ETool.QuerySubType()
        ' The filter holds the placeholder [ZONE], filled from the row passed to GetRows; the
        ' first call on A stops early because A's domain has no table, and the second call on B
        ' must still find the placeholder to fill it from B.
        request.Create(ds("PARCEL"), Element("<r subtype_field_name=""KIND"" field_name=""ZONE"" query_node=""f""><f " & Gdb.Dat & "class_name=""Welvoto.Topoforms.Engine.Tool.QueryFilter"" where_clause=""CODE &lt;&gt; '[ZONE]'""/></r>"))
        Assert.Empty(request.GetRows(ds("PARCEL").Select("NAME = 'A'").Single()))     ' subtype 1's domain ZONES has no table
        Assert.Equal("Residential", request.GetRows(ds("PARCEL").Select("NAME = 'B'").Single()).Single()("NAME"))
    End Sub

    <Fact>
    Public Sub SpatialRelationInterpretorCreatesChildrenFromIntersectingFeatures()
        Dim file = Gdb.NewFile()
        Dim ws = Gdb.Open(Gdb.Xml(file))
        Dim ds = ws.Dataset()
        Gdb.Map(file, "PARCELS", "WELLS")
        ' The transaction is opened before the request, which creates rows.
        ws.Connection("gdb").BeginTransaction()
        Dim c = ds("PARCEL").Select("NAME = 'C'").Single()
        Dim request As ETool.IRowRequest = New ETool.SpatialRelationInterpretor()
        request.Create(ds("PARCEL"), Element("<r relation_name=""PO"" auto_create=""true"" spatial_table_name=""WELL"" spatial_column_name=""NAME"" column_name=""NAME""/>"))
        Dim owners = request.GetRows(c)
        Assert.Equal("W3", owners.Single()("NAME"))
        ' PID 3 is parcel C's OID, set by the relation PO.
        Assert.Equal(3, owners.Single()("PID"))
        Dim a = ds("PARCEL").Select("NAME = 'A'").Single()
        Assert.Equal(2, request.GetRows(a).Length)                 ' existing children: nothing created
    End Sub

    <Fact>
    Public Sub RowEnumSelectsFeaturesInLayoutView()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        Dim doc = CType(app.Document, IMxDocument)
        doc.ActiveView = CType(doc.PageLayout, IActiveView)
        Call New EEsri.RowEnum({ds("PARCEL").Select("NAME = 'C'").Single()}).AddToSelection()
        Assert.Equal(1, CType(Layer(app, 0), IFeatureSelection).SelectionSet.Count)
    End Sub

    <Fact>
    Public Sub LocateZoomsToTheFeatureAndAddToSelectionSelectsIt()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        Dim c = ds("PARCEL").Select("NAME = 'C'").Single()
        c.Locate()
        Dim extent = CType(app.Document, IMxDocument).ActiveView.Extent
        Assert.InRange(extent.XMin, 36, 40)                          ' 40..50 with 2 % more, fitted to the view
        Assert.InRange(extent.XMax, 50, 54)
        c.AddToSelection()
        Dim sel = CType(Layer(app, 0), IFeatureSelection).SelectionSet
        Assert.Equal(1, sel.Count)
        Dim ids = sel.IDs
        ' The enumerator has to be reset before the first Next.
        ids.Reset()
        Assert.Equal(3, ids.Next())
    End Sub

    <Fact>
    Public Sub RowEnumSelectsAndLocatesFeaturesAndRowsThroughTheirRelation()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        Dim view = CType(app.Document, IMxDocument).ActiveView
        Dim c = ds("PARCEL").Select("NAME = 'C'").Single()
        Dim w3 = ds("WELL").Select("NAME = 'W3'").Single()       ' its layer is not in the map
        Call New EEsri.RowEnum({c, w3}).AddToSelection()
        ' Only C is selected: W3 has no layer in the map, and the call does not fail on it.
        Assert.Equal(1, CType(Layer(app, 0), IFeatureSelection).SelectionSet.Count)

        Dim bob = ds("PARCEL").Select("NAME = 'A'").Single().GetChildRows("PO").First(Function(o) CStr(o("NAME")) = "Bob")
        Call New EEsri.RowEnum({bob}).Locate()                          ' an owner is located by its parcel
        ' The extent is around parcel A, Bob's parent through PO.
        Assert.InRange(view.Extent.XMin, -4, 0)
        Assert.InRange(view.Extent.XMax, 10, 14)

        ' With "5000:ScaleRatio", Locate sets the map scale to 5000 and centres on the feature: C
        ' spans 40 to 50, so the centre x is 45. The setting is shared, so Finally clears it and
        ' later tests keep the default zoom.
        EEsri.modGlobal.SelectedZoomFactor = "5000:ScaleRatio"
        Try
            c.Locate()
            Assert.Equal(5000.0, CType(app.Document, IMxDocument).FocusMap.MapScale, 6)
            Assert.InRange((view.Extent.XMin + view.Extent.XMax) / 2, 44.999, 45.001)
        Finally
            EEsri.modGlobal.SelectedZoomFactor = Nothing
        End Try
    End Sub
End Class
