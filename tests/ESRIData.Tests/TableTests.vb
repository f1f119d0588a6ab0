Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports EData = Welvoto.Topoforms.Engine.Data
Imports EEsri = Welvoto.Topoforms.Engine.ESRI.Data

''' <summary>Connection, tables, layer tables, relations, domains and subtypes over the workspace file.</summary>
Public Class TableTests
    ''' <summary>
    ''' Reads the workspace file back from disk, with its schema, so the value is what was written
    ''' and not what the in-memory tables hold. It returns Nothing when no row has that OBJECTID,
    ''' which lets a test check a deletion with Assert.Null. Each call reads the whole file again.
    ''' </summary>
    Private Shared Function FileValue(ByVal file As String, ByVal table As String, ByVal oid As Integer, ByVal column As String) As Object
        Dim ds As New DataSet()
        ds.ReadXml(file, XmlReadMode.ReadSchema)
        ' The oid is joined into the filter expression as text, so only integer ids are passed
        ' here.
        Dim r = ds.Tables(table).Select("OBJECTID = " & oid)
        Return If(r.Length = 0, Nothing, r(0)(column))
    End Function

    <Fact>
    Public Sub ConnectionOpensTheFileAndRunsEditTransactions()
        Dim file = Gdb.NewFile()
        Dim ws = Gdb.Open(Gdb.Xml(file))
        Gdb.Map(file, "PARCELS")
        Dim cnx = CType(ws.Connection("gdb"), EEsri.IConnection)
        Assert.True(cnx.IsOpen)
        Assert.Equal("DATABASE=" & file, cnx.ConnectionString)
        Dim owners = cnx.OpenTable("OWNERS")

        ' After the commit the edit session has ended and the file must already hold "Zed", before
        ' any rollback is tried.
        cnx.BeginTransaction()
        Assert.True(cnx.IsEditing)
        Dim r = owners.GetRow(1) : r.Value(r.Fields.FindField("NAME")) = "Zed" : r.Store()
        cnx.CommitTransaction()
        Assert.False(cnx.IsEditing)
        Assert.Equal("Zed", FileValue(file, "OWNERS", 1, "NAME"))

        cnx.BeginTransaction()
        r = owners.GetRow(1) : r.Value(r.Fields.FindField("NAME")) = "Yan" : r.Store()
        ' The rollback has to undo "Yan" both in the row the table already loaded and in the file;
        ' the next two asserts check both places.
        cnx.RollbackTransaction()
        Assert.False(cnx.IsEditing)
        ' Reads by position: index 2 is expected to be the NAME field set in both blocks.
        Assert.Equal("Zed", owners.GetRow(1).Value(2))
        Assert.Equal("Zed", FileValue(file, "OWNERS", 1, "NAME"))
    End Sub

    <Fact>
    Public Sub TableLoadsByWhereClauseAndFilterAndFollowsRelations()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim parcels = ds("PARCEL").Select("AREA > 40")
        Assert.Equal({"A", "C"}, parcels.Select(Function(p) CStr(p("NAME"))).OrderBy(Function(n) n).ToArray())   ' filter KIND = 1 drops B
        Dim a = parcels.First(Function(p) CStr(p("NAME")) = "A")
        Dim owners = a.GetChildRows("PO")
        Assert.Equal({"Ann", "Bob"}, owners.Select(Function(o) CStr(o("NAME"))).OrderBy(Function(n) n).ToArray())
        ' Assert.Same checks that the relation hands back the loaded parcel object itself, not a
        ' second instance.
        Assert.Same(a, owners(0).GetParentRow("PO"))
        Dim esriRow = CType(owners(0), EEsri.IRow).ESRIRow
        Assert.Equal(owners(0)("OBJECTID"), esriRow.OID)
        ' GetRow by OID must return the owner row that is already loaded, so a row has a single
        ' instance.
        Assert.Same(owners(0), CType(ds("OWNER"), EEsri.ITable).GetRow(esriRow.OID))

        Dim added = ds("OWNER").AddNewRow()
        ' A row that has not been stored yet has OID -1.
        Assert.Equal(-1, CType(added, EEsri.IRow).ESRIRow.OID)
        Dim parcelRow = ds("PARCEL").AddNewRow()
        Assert.Equal("R", parcelRow("ZONE"))                 ' the field default of the geodatabase
    End Sub

    <Fact>
    Public Sub LayerTableFindsAndFillsFromTheLayerAndItsSelection()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        Dim layer = CType(CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap.Layer(0), ESRI.ArcGIS.Carto.IFeatureLayer)
        Dim table = CType(ds("PARCEL"), EEsri.LayerTable)
        table.SetLayerTable(CType(layer, ITable))
        Dim found = table.Find("B", False, Nothing)
        Assert.Equal("B", found.Single()("NAME"))

        Dim filter As IQueryFilter = New QueryFilterClass() With {.WhereClause = "NAME = 'C'"}
        ' esriSelectionResultNew replaces any earlier selection, so the selection set holds only
        ' C.
        CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectFeatures(filter, ESRI.ArcGIS.Carto.esriSelectionResultEnum.esriSelectionResultNew, False)
        Dim rows = table.Fill(CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet)
        Assert.Equal("C", rows.Single()("NAME"))
    End Sub

    <Fact>
    Public Sub DeleteChildRowsRemovesTheDeletedChildrenFromTheGeodatabase()
        Dim file = Gdb.NewFile()
        Dim ws = Gdb.Open(Gdb.Xml(file))
        Gdb.Map(file, "PARCELS")
        Dim a = ws.Dataset()("PARCEL").Select("NAME = 'A'").Single()
        Dim ann = a.GetChildRows("PO").First(Function(o) CStr(o("NAME")) = "Ann")
        Dim owner = CType(ws.Dataset()("OWNER"), EEsri.ITable)
        owner.DeletedRows.Add(CType(ann, EEsri.IRow).ESRIRow.OID)
        CType(ws.Dataset()("PARCEL"), EEsri.ITable).DeleteChildRows()
        Assert.Empty(owner.DeletedRows)
        ' Ann's row (OID 1) is gone from the file and Bob's (OID 2) is still there, so only the
        ' queued child was deleted.
        Assert.Null(FileValue(file, "OWNERS", 1, "NAME"))
        Assert.Equal("Bob", FileValue(file, "OWNERS", 2, "NAME"))
    End Sub

    <Fact>
    Public Sub DomainAndSubtypeTablesListCodesAndNames()
        Dim file = Gdb.NewFile()
        ' Declares two more tables by class name on connection gdb: a DomainTable over the domain
        ' ZONES and a SubTypeTable over the subtypes of PARCEL, their columns taking the shared
        ' column default.
        Dim extra = "<ZONES name=""ZONES"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.DomainTable"" " & Gdb.EsriRow & "connection_name=""gdb"" domain_name=""ZONES"" columns_node=""columns"">" &
            "<columns><CODE type=""System.String"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/><ORD type=""System.Int32"" default=""#/root/d/col""/></columns></ZONES>" &
            "<KINDS name=""KINDS"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.SubTypeTable"" " & Gdb.EsriRow & "connection_name=""gdb"" table_name=""PARCEL"" columns_node=""columns"">" &
            "<columns><CODE type=""System.Int32"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/></columns></KINDS>"
        Dim ds = Gdb.Open(Gdb.Xml(file, extra:=extra)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        CType(ds("PARCEL"), EEsri.LayerTable).SetLayerTable(CType(CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap.Layer(0), ITable))
        ' An empty filter with the sort column ORD gives the codes in ORD order.
        Dim zones = ds("ZONES").Select("", "ORD")
        Assert.Equal({"<Null>", "Residential", "Commercial"}, zones.Select(Function(z) CStr(z("NAME"))).ToArray())
        Assert.Throws(Of NotSupportedException)(Function() ds("ZONES").AddNewRow())
        Dim kinds = ds("KINDS").Select()
        Assert.Equal({"Urban", "Rural"}, kinds.Select(Function(k) CStr(k("NAME"))).ToArray())
    End Sub

    <Fact>
    Public Sub DomainAndSubtypeTablesListTheirCodesAgainAfterClearRows()
        Dim file = Gdb.NewFile()
        Dim extra = "<ZONES name=""ZONES"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.DomainTable"" " & Gdb.EsriRow & "connection_name=""gdb"" domain_name=""ZONES"" columns_node=""columns"">" &
            "<columns><CODE type=""System.String"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/><ORD type=""System.Int32"" default=""#/root/d/col""/></columns></ZONES>" &
            "<KINDS name=""KINDS"" " & Gdb.EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.SubTypeTable"" " & Gdb.EsriRow & "connection_name=""gdb"" table_name=""PARCEL"" columns_node=""columns"">" &
            "<columns><CODE type=""System.Int32"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/></columns></KINDS>"
        Dim ds = Gdb.Open(Gdb.Xml(file, extra:=extra)).Dataset()
        Dim app = Gdb.Map(file, "PARCELS")
        CType(ds("PARCEL"), EEsri.LayerTable).SetLayerTable(CType(CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap.Layer(0), ITable))
        ' Loading before clearing ensures the later Select has to rebuild rows that were once
        ' present, not load them for the first time.
        For Each name As String In {"ZONES", "KINDS"}
            ds(name).Select()
            ds(name).ClearRows()                                 ' as an undo, redo or refresh does
        Next
        Assert.Equal({"<Null>", "Residential", "Commercial"}, ds("ZONES").Select("", "ORD").Select(Function(z) CStr(z("NAME"))).ToArray())
        Assert.Equal({"Urban", "Rural"}, ds("KINDS").Select().Select(Function(k) CStr(k("NAME"))).ToArray())
    End Sub

    <Fact>
    Public Sub UndoRevertsTheRowAndItsChildrenAndCopyGivesAShapeCopy()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim a = ds("PARCEL").Select("NAME = 'A'").Single()
        Dim bob = a.GetChildRows("PO").First(Function(o) CStr(o("NAME")) = "Bob")
        a("AREA") = 1.0
        bob("SHARE") = 0.9
        ' Undo is called on the parcel only; Bob's SHARE going back to 0.5 shows it reaches the
        ' children through PO.
        a.Undo()
        Assert.Equal(100.0, a("AREA"))
        Assert.Equal(0.5, bob("SHARE"))

        Dim copy = ds("PARCEL").AddNewRow()
        copy.CopyItemValue(a)
        Dim shape = CType(CType(copy, EEsri.IRow).ESRIRow, IFeature).Shape
        Dim original = CType(CType(a, EEsri.IRow).ESRIRow, IFeature).Shape
        ' NotSame together with IRelationalOperator.Equals means a separate geometry object with
        ' the same shape, so editing one shape leaves the other unchanged.
        Assert.NotSame(original, shape)
        Assert.True(CType(shape, ESRI.ArcGIS.Geometry.IRelationalOperator).Equals(original))
        Assert.Equal("A", copy("NAME"))
    End Sub

    <Fact>
    Public Sub SavedRowsAreWrittenToTheGeodatabase()
        Dim file = Gdb.NewFile()
        Dim ds = Gdb.Open(Gdb.Xml(file)).Dataset()
        Dim a = ds("PARCEL").Select("NAME = 'A'").Single()
        Dim added = ds("OWNER").AddNewRow()
        added("PID") = a("OBJECTID") : added("NAME") = "Dan"
        ' After Update the new row has a real OID, which the OBJECTID column and the geodatabase
        ' row report alike, instead of -1.
        added.Update()
        Dim oid = CInt(added("OBJECTID"))
        Assert.Equal(oid, CType(added, EEsri.IRow).ESRIRow.OID)
        Assert.Equal("Dan", FileValue(file, "OWNERS", oid, "NAME"))

        Dim bob = a.GetChildRows("PO").First(Function(o) CStr(o("NAME")) = "Bob")
        bob("SHARE") = 0.25
        ' Bob's changed SHARE is expected in the file under OID 2.
        bob.Update()
        Assert.Equal(0.25, FileValue(file, "OWNERS", 2, "SHARE"))

        ' Delete reaches the file directly, without an explicit transaction.
        added.Delete()
        Assert.Null(FileValue(file, "OWNERS", oid, "NAME"))
    End Sub
End Class
