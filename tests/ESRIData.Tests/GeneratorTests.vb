Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports EEsri = Welvoto.Topoforms.Engine.ESRI.Data

''' <summary>The ESRI value generators, run by Row.Update on rows of the workspace file.</summary>
Public Class GeneratorTests
    ''' <summary>
    ''' Reads the file again from disk, so the result is what was stored rather than what the engine
    ''' holds in memory. Returns Nothing when no row has that OBJECTID.
    ''' </summary>
    Friend Shared Function FileValue(ByVal file As String, ByVal table As String, ByVal oid As Integer, ByVal column As String) As Object
        Dim ds As New DataSet()
        ds.ReadXml(file, XmlReadMode.ReadSchema)
        Dim r = ds.Tables(table).Select("OBJECTID = " & oid)
        Return If(r.Length = 0, Nothing, r(0)(column))
    End Function

    ''' <summary>A WELL feature at (x, y) on road 1, made as the map's editor makes one (shape first)
    ''' and handed to the table by LoadData, as on a create-feature event.</summary>
    Friend Shared Function NewWell(ByVal ds As Welvoto.Topoforms.Engine.Data.IDataset, ByVal x As Double, ByVal y As Double) As Welvoto.Topoforms.Engine.Data.IRow
        ' The buffer comes from the ESRI table behind WELL. The shape is set before any value, and
        ' ROADID 1 makes R1 the well's parent through WR.
        Dim table = CType(ds("WELL"), EEsri.ITable)
        Dim feature = CType(table.ESRITable.CreateRowBuffer(), IFeature)
        Dim pt As IPoint = New PointClass()
        pt.PutCoords(x, y)
        feature.Shape = pt
        feature.Value(feature.Fields.FindField("ROADID")) = 1
        Return table.LoadData(feature, False, True)
    End Function

    <Fact>
    Public Sub TableGeneratorsCountSumAndNumber()
        Dim file = Gdb.NewFile()
        ' With KIND 1, PID = [KIND] selects owners Ann and Bob, so the count is 2 and the shares
        ' sum to 0.5 + 0.5 = 1.0.
        Dim cols = Gdb.GenCol("NOWN", "Int32", "TableCount", "table_name=""OWNER"" where_clause=""PID = [KIND]""") &
            Gdb.GenCol("SHARES", "Double", "TableStatistics", "table_name=""OWNER"" where_clause=""PID = [KIND]"" column_name=""SHARE"" statistic=""sum""") &
            Gdb.GenCol("UID", "Int32", "UniqueID") & Gdb.GenCol("NO", "Int32", "UniqueIDByMax")
        Dim ds = Gdb.Open(Gdb.Xml(file, extraParcelCols:=cols)).Dataset()
        ' Sets the shared ArcMap application before Update runs the generators.
        Gdb.Map(file, "PARCELS")
        Dim row = ds("PARCEL").AddNewRow()
        row("KIND") = 1
        row.Update()
        Assert.Equal(2, row("NOWN"))
        Assert.Equal(1.0, row("SHARES"))
        Assert.Equal(42, row("UID"))
        Assert.Equal(42, FileValue(file, "SEQ_GLOBALE", 1, "NEXTVALUE"))   ' the counter row is stored
        ' UniqueIDByMax: the highest NO in PARCELS is 12, giving 13.
        Assert.Equal(13, row("NO"))
        Dim other = ds("PARCEL").AddNewRow()
        other("KIND") = 2
        other.Update()
        Assert.Equal(14, other("NO"))                                       ' the unsaved 13 is not handed out again
        Assert.Equal(43, other("UID"))
    End Sub

    <Fact>
    Public Sub SpatialGeneratorsReadTheShapeTheLayersAndTheRaster()
        Dim file = Gdb.NewFile()
        Dim cols = Gdb.GenCol("X", "Double", "SpatialInfo", "spatial_field=""x""") &
            Gdb.GenCol("ELEV", "Double", "PixelValue", "raster_name=""ELEV""") &
            Gdb.GenCol("INPARCEL", "String", "SpatialQuery", "table_name=""PARCEL"" column_name=""NAME""") &
            Gdb.GenCol("NEAR", "String", "SpatialQuery", "table_name=""PARCEL"" column_name=""NAME"" buffer=""16""") &
            Gdb.GenCol("WNO", "Int32", "CreateParentCode", "table_name=""PARCEL"" column_name=""CODE""") &
            Gdb.GenCol("SCALE", "Double", "MapScale", "factor=""100""") &
            Gdb.GenCol("ANGLE", "Double", "RelatedSegmentAngle", "relation=""WR""")
        Dim ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=cols)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        Dim map = CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        ' SCALE is expected to be 25000 divided by the factor 100, which is 250.
        map.MapScale = 25000
        ' Selecting road 1 brings R1 into ROAD, the parent row that WR finds for the well's
        ' ROADID.
        ds("ROAD").Select("OBJECTID = 1")
        ' (10, 8) lies on R1's northward leg and on parcel A's east edge. A buffer of 16 reaches
        ' B, 10 away, but not C, 30 away.
        Dim well = NewWell(ds, 10, 8)
        well.Update()
        Assert.Equal(10.0, well("X"))
        Assert.Equal(2.0, well("ELEV"))                   ' column 1, row 1 of the raster
        Assert.Equal("A", well("INPARCEL"))
        Assert.Equal("A,B", well("NEAR"))                  ' buffered by 16
        Assert.Equal(1202, well("WNO"))                    ' parcel A's code 12, after the child 1201
        Assert.Equal(250.0, well("SCALE"))
        Assert.Equal(90.0, well("ANGLE"))                  ' the northward segment of road R1
    End Sub

    <Fact>
    Public Sub SequenceAndStoredProcedureFailuresNameTheirSource()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=Gdb.GenCol("SEQ", "Int32", "UniqueIDBySequence", "sequence_name=""SEQ_WELL"""))).Dataset()
        ds("ROAD").Select("OBJECTID = 1")
        ' Each failing generator's source name must appear in the AppException raised by Update.
        Dim ex = Assert.Throws(Of Welvoto.Topoforms.Engine.API.AppException)(Sub() NewWell(ds, 5, 5).Update())
        Assert.Contains("SEQ_WELL", ex.Message)
        ' A second workspace on the same file, this time configured with a stored-procedure
        ' generator.
        ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=Gdb.GenCol("SP", "Int32", "UniqueIDByStoredProc", "stored_procedure_name=""NEXT_ID"" stored_table_name=""SEQ_GLOBALE"""))).Dataset()
        ds("ROAD").Select("OBJECTID = 1")
        ex = Assert.Throws(Of Welvoto.Topoforms.Engine.API.AppException)(Sub() NewWell(ds, 5, 5).Update())
        Assert.Contains("NEXT_ID", ex.Message)
    End Sub

    <Fact>
    Public Sub NoOrSeveralMatchesGiveTheInvalidValue()
        Dim file = Gdb.NewFile()
        Dim cols = Gdb.GenCol("INPARCEL", "String", "SpatialQuery", "table_name=""PARCEL"" column_name=""NAME"" unique=""true""") &
            Gdb.GenCol("NEAR", "String", "SpatialQuery", "table_name=""PARCEL"" column_name=""NAME"" unique=""true"" buffer=""16""") &
            Gdb.GenCol("WNO", "Int32", "CreateParentCode", "table_name=""PARCEL"" column_name=""CODE""")
        Dim ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=cols)).Dataset()
        Gdb.Map(file, "PARCELS")
        ds("ROAD").Select("OBJECTID = 1")
        ' (15, 5) lies between A (x up to 10) and B (x from 20), 5 from each, so it is inside
        ' neither. Both fall within buffer 16, while C, 25 away, does not.
        Dim well = NewWell(ds, 15, 5)
        well.Update()
        Assert.Equal("-99999", well("INPARCEL"))                    ' no parcel under the well
        Assert.Equal("-99999", well("NEAR"))                        ' two parcels within the buffer
        Assert.Equal(-99999, well("WNO"))
    End Sub

    <Fact>
    Public Sub AngleNextToTheFirstVertexUsesTheFirstSegment()
        Dim file = Gdb.NewFile()
        ' Geographic style gives bearings, so the eastward first segment is expected to read 90.
        Dim ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=Gdb.GenCol("ANGLE", "Double", "RelatedSegmentAngle", "relation=""WR"" rotation_style=""Geographic"""))).Dataset()
        ds("ROAD").Select("OBJECTID = 1")
        ' (1, 0) is 1 from the eastward segment and 9 from the northward one.
        Dim well = NewWell(ds, 1, 0)
        well.Update()
        Assert.Equal(90.0, well("ANGLE"))                            ' the eastward first segment, as a bearing
    End Sub

    <Fact>
    Public Sub AngleInsideASegmentUsesThatSegment()
        Dim file = Gdb.NewFile()
        Dim data As New DataSet()
        data.ReadXml(file, XmlReadMode.ReadSchema)
        ' Stretching the northward leg to y 199 lets a point lie next to that segment while far
        ' from every vertex.
        data.Tables("ROADS").Rows(0)("SHAPE") = "LINESTRING (0 -1, 10 -1, 10 199)"
        data.WriteXml(file, XmlWriteMode.WriteSchema)
        Dim ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=Gdb.GenCol("ANGLE", "Double", "RelatedSegmentAngle", "relation=""WR"""))).Dataset()
        ds("ROAD").Select("OBJECTID = 1")
        ' (11, 100) is 1 from the northward segment but 99 from (10, 199) and 101 from (10, -1).
        Dim far = NewWell(ds, 11, 100)
        far.Update()
        Assert.Equal(90.0, far("ANGLE"))                             ' the northward segment, 99 from its vertices
        ' (9, 1) is about 2.24 from the corner (10, -1) and 9.2 from (0, -1). It is 1 from the
        ' northward segment and 2 from the eastward one, so segment distance decides, not the
        ' nearest vertex.
        Dim nearCorner = NewWell(ds, 9, 1)
        nearCorner.Update()
        Assert.Equal(90.0, nearCorner("ANGLE"))                      ' nearest to the corner vertex, but on the northward segment
    End Sub

    <Fact>
    Public Sub ParentCodeCountsWithinItsOwnParent()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file, extraWellCols:=Gdb.GenCol("WNO", "Int32", "CreateParentCode", "table_name=""PARCEL"" column_name=""CODE"""))).Dataset()
        Gdb.Map(file, "PARCELS")
        ds("ROAD").Select("OBJECTID = 1")
        ' Parcel B's code 1201 has no child yet, so the first child appends 01.
        Dim inB = NewWell(ds, 25, 5)
        inB.Update()
        Assert.Equal(120101, inB("WNO"))                             ' parcel B's code 1201
        Dim inA = NewWell(ds, 5, 5)
        inA.Update()
        Assert.Equal(1202, inA("WNO"))                               ' parcel A's code 12, after its child 1201
    End Sub

    <Fact>
    Public Sub ConnectedJunctionJoinsTheEndJunctionsOfAnEdge()
        Dim file = Gdb.NewFile()
        ' Each end's NODEID (NET/J17, NET/J18) keeps the part after its last slash, and the two
        ' are joined with the dash separator. This test calls no Gdb.Map, and ENDS is read
        ' straight from the selected row.
        Dim ds = Gdb.Open(Gdb.Xml(file, extraRoadCols:=Gdb.GenCol("ENDS", "String", "ConnectedJunction", "fromfield_name=""NODEID"" fromlast_part=""/"" tofield_name=""NODEID"" tolast_part=""/"" separator=""-"""))).Dataset()
        Dim road = ds("ROAD").Select("OBJECTID = 1").Single()
        Assert.Equal("J17-J18", road("ENDS"))
    End Sub
End Class
