Imports System.IO
Imports Welvoto.Topoforms.Engine.API
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports EData = Welvoto.Topoforms.Engine.Data

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A small workspace file in the ArcObjects stand-in's format, the engine configuration
''' that opens it through an ESRI connection element, and an ArcMap stand-in showing its layers.</summary>
Public Module Gdb
    ''' <summary>
    ''' Each fragment ends with a space so it can be joined directly to further attributes in one
    ''' tag. EsriAsm and Dat name the engine's two assemblies, and Factory names the ArcObjects
    ''' Access workspace factory that opens the workspace file.
    ''' </summary>
    Public Const EsriAsm As String = "assembly_name=""WelvotoTopoformsEngineESRIData"" "
    Public Const EsriRow As String = "row_assembly_name=""WelvotoTopoformsEngineESRIData"" row_class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Row"" "
    Public Const Dat As String = "assembly_name=""WelvotoTopoformsEngineData"" "
    Public Const Factory As String = "workspace_factory_assembly_name=""ESRI.ArcGIS.Data"" workspace_factory_class_name=""ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass"" "

    ''' <summary>
    ''' Each column spec is name:Type or name:Type:FieldType. For example,
    ''' OBJECTID:Int32:esriFieldTypeOID gives an Int32 column whose FieldType extended property is
    ''' esriFieldTypeOID. The table's DatasetType property records its kind, and all extended
    ''' properties end up in the schema NewFile writes.
    ''' </summary>
    Private Function Table(ByVal ds As DataSet, ByVal name As String, ByVal kind As String, ByVal ParamArray cols() As String) As DataTable
        Dim dt As DataTable = ds.Tables.Add(name)
        dt.ExtendedProperties("DatasetType") = kind
        For Each c As String In cols
            Dim p() As String = c.Split(":"c)
            Dim col As DataColumn = dt.Columns.Add(p(0), System.Type.GetType("System." & p(1)))
            If p.Length > 2 Then col.ExtendedProperties("FieldType") = p(2)
        Next
        Return dt
    End Function

    ''' <summary>PARCELS (polygons, subtype KIND, ZONE on the coded-value domain ZONES), OWNERS
    ''' (PID -> PARCELS), WELLS (points), ROADS (network edges between NODES), ZONES_R (ZONE domain of subtype 2), SEQ_GLOBALE (counter), ELEV (raster).</summary>
    Public Function NewFile() As String
        Dim ds As New DataSet("Workspace")
        ' The parcels are 10 by 10 squares at x 0, 20 and 40, spanning y 0 to 10. Their NO values
        ' 10, 11 and 12 make 12 the maximum for UniqueIDByMax, so GeneratorTests expects 13 and
        ' then 14. CODE values 12 and 1201 are the parents that CreateParentCode extends.
        Dim parcels = Table(ds, "PARCELS", "FeatureClass", "OBJECTID:Int32:esriFieldTypeOID", "NAME:String", "ZONE:String", "KIND:Int32", "AREA:Double", "CODE:String", "NO:Int32", "SHAPE:String:esriFieldTypeGeometry")
        parcels.ExtendedProperties("ShapeField") = "SHAPE"
        parcels.ExtendedProperties("ShapeType") = "esriGeometryPolygon"
        parcels.ExtendedProperties("SubtypeField") = "KIND"
        parcels.ExtendedProperties("DefaultSubtype") = "1"
        parcels.Columns("ZONE").ExtendedProperties("Domain") = "ZONES"
        ' Rows added without a zone get R, a code that appears in both ZONES and ZONES_R.
        parcels.Columns("ZONE").DefaultValue = "R"
        parcels.Rows.Add(1, "A", "R", 1, 100.0, "12", 10, "POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))")
        parcels.Rows.Add(2, "B", "C", 2, 50.0, "1201", 11, "POLYGON ((20 0, 30 0, 30 10, 20 10, 20 0))")
        parcels.Rows.Add(3, "C", "R", 1, 70.0, "P3", 12, "POLYGON ((40 0, 50 0, 50 10, 40 10, 40 0))")
        Dim owners = Table(ds, "OWNERS", "Table", "OBJECTID:Int32:esriFieldTypeOID", "PID:Int32", "NAME:String", "SHARE:Double")
        ' Parcel 1 has two owners with shares summing to 1.0, and parcel 2 has one. Counting and
        ' summing over PID = [KIND] with KIND 1 therefore gives 2 and 1.0.
        owners.Rows.Add(1, 1, "Ann", 0.5)
        owners.Rows.Add(2, 1, "Bob", 0.5)
        owners.Rows.Add(3, 2, "Cid", 1.0)
        Dim wells = Table(ds, "WELLS", "FeatureClass", "OBJECTID:Int32:esriFieldTypeOID", "NAME:String", "PARCEL:String", "ROADID:Int32", "WNO:Int32", "SHAPE:String:esriFieldTypeGeometry")
        wells.ExtendedProperties("ShapeField") = "SHAPE"
        wells.ExtendedProperties("ShapeType") = "esriGeometryPoint"
        ' Only W1 carries a WNO, 1201, which is the one existing child of parcel A's code 12; a
        ' new well in A therefore gets 1202. Every well has ROADID 1, the road OBJECTID that
        ' relation WR links it to.
        wells.Rows.Add(1, "W1", DBNull.Value, 1, 1201, "POINT (5 5)")
        wells.Rows.Add(2, "W2", DBNull.Value, 1, DBNull.Value, "POINT (25 12)")
        wells.Rows.Add(3, "W3", DBNull.Value, 1, DBNull.Value, "POINT (45 5)")
        Dim roads = Table(ds, "ROADS", "FeatureClass", "OBJECTID:Int32:esriFieldTypeOID", "NAME:String", "SHAPE:String:esriFieldTypeGeometry")
        roads.ExtendedProperties("ShapeField") = "SHAPE"
        roads.ExtendedProperties("ShapeType") = "esriGeometryPolyline"
        ' R1 runs east from (0 -1) to (10 -1), then north to (10 9). The angle tests depend on
        ' these two directions.
        roads.Rows.Add(1, "R1", "LINESTRING (0 -1, 10 -1, 10 9)")
        roads.ExtendedProperties("FeatureType") = "SimpleEdge"
        roads.ExtendedProperties("JunctionClass") = "NODES"
        Dim nodes = Table(ds, "NODES", "FeatureClass", "OBJECTID:Int32:esriFieldTypeOID", "NODEID:String", "SHAPE:String:esriFieldTypeGeometry")
        nodes.ExtendedProperties("ShapeField") = "SHAPE"
        nodes.ExtendedProperties("ShapeType") = "esriGeometryPoint"
        nodes.ExtendedProperties("FeatureType") = "SimpleJunction"
        ' The two junctions sit on R1's ends. Keeping the text after the last slash gives J17 and
        ' J18.
        nodes.Rows.Add(1, "NET/J17", "POINT (0 -1)")
        nodes.Rows.Add(2, "NET/J18", "POINT (10 9)")
        Dim seq = Table(ds, "SEQ_GLOBALE", "Table", "OBJECTID:Int32:esriFieldTypeOID", "NEXTVALUE:Int32")
        ' UniqueID reads 41, hands out 42 and writes 42 back to this row.
        seq.Rows.Add(1, 41)
        Dim elev = Table(ds, "ELEV", "Raster", "Pixels:String")
        ' The grid is 3 by 2 cells of 10 units, starting at x 0 and running down from y 20. A
        ' point at (10, 8) lies in column 1 (x 10 to 20) and row 1 (y 10 down to 0), whose value
        ' is 2.
        elev.ExtendedProperties("XMin") = "0"
        elev.ExtendedProperties("YMax") = "20"
        elev.ExtendedProperties("CellSize") = "10"
        elev.ExtendedProperties("NoData") = "-1"
        elev.Rows.Add("7 8 9")
        elev.Rows.Add("1 2 3")
        ' Coded-value domains, one row per code: ZONES holds R and C, while ZONES_R holds only R.
        Dim cv = Table(ds, "GDB_CodedValues", "Table", "DomainName:String", "Description:String", "FieldType:String", "Code:String", "Name:String")
        cv.Rows.Add("ZONES", "Zones", "esriFieldTypeString", "R", "Residential")
        cv.Rows.Add("ZONES", "Zones", "esriFieldTypeString", "C", "Commercial")
        cv.Rows.Add("ZONES_R", "Rural zones", "esriFieldTypeString", "R", "Residential")
        Dim st = Table(ds, "GDB_Subtypes", "Table", "TableName:String", "SubtypeCode:Int32", "SubtypeName:String", "FieldName:String", "DomainName:String", "DefaultValue:String")
        st.Rows.Add("PARCELS", 1, "Urban", "", "", "")
        st.Rows.Add("PARCELS", 2, "Rural", "", "", "")
        ' Unlike the two rows above, this row fills FieldName and DomainName, naming ZONE and
        ' ZONES_R for subtype 2 of PARCELS.
        st.Rows.Add("PARCELS", 2, "Rural", "ZONE", "ZONES_R", "")
        ' A fresh directory per call gives each test its own file, so rows one test writes never
        ' reach another.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "esridata-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "gdb.xml")
        ' WriteSchema keeps the column types and extended properties, so a reader using
        ' ReadSchema, as FileValue does, gets them back.
        ds.WriteXml(file, XmlWriteMode.WriteSchema)
        Return file
    End Function

    ''' <summary>
    ''' Each spec is name:Type or name:Type:attributes. For example, OBJECTID:Int32:key="true" gives
    ''' &lt;OBJECTID type="System.Int32" key="true" default="#/root/d/col"/&gt;, where the default
    ''' points at the col element that Xml places under root/d.
    ''' </summary>
    Private Function Cols(ByVal ParamArray defs() As String) As String
        Dim s As String = "<columns>"
        For Each d As String In defs
            Dim p() As String = d.Split(":"c)
            s &= "<" & p(0) & " type=""System." & p(1) & """" & If(p.Length > 2, " " & p(2), "") & " default=""#/root/d/col""/>"
        Next
        Return s & "</columns>"
    End Function

    ''' <summary>The configuration: connection "gdb" on the file, tables PARCEL (layer table on
    ''' PARCELS, filter KIND = 1 unless given), OWNER (table), WELL, ROAD and the relation PO
    ''' (PARCEL.OBJECTID -> OWNER.PID). extraParcelCols goes into PARCEL's columns, extra into the tables.</summary>
    Public Function Xml(ByVal file As String, Optional ByVal connection As String = Nothing, Optional ByVal extraParcelCols As String = "", Optional ByVal extra As String = "", Optional ByVal parcelFilter As String = "KIND = 1", Optional ByVal extraOwnerCols As String = "", Optional ByVal extraWellCols As String = "", Optional ByVal extraRoadCols As String = "") As String
        ' Without a given element, the connection opens the file through the Access factory with
        ' auto_start_edit on. ConnectionTests passes its own elements to drop that flag or to use
        ' ServerFactory.
        If connection Is Nothing Then connection = "<gdb name=""gdb"" " & EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Connection"" " & Factory & "connection_file=""" & file & """ auto_start_edit=""true""/>"
        ' Each table's default points at a shared element under root/d: PARCEL uses the layer
        ' table l, and the others use the plain table t with its empty commands adapter. Extra
        ' columns replace the single closing columns tag, so they follow the listed ones. WR joins
        ' ROAD.OBJECTID to WELL.ROADID, the relation that RelatedSegmentAngle is given.
        Return "<root><d>" &
            "<t " & EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Table"" row_assembly_name=""WelvotoTopoformsEngineESRIData"" row_class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Row"" connection_name=""gdb"" adapter_node=""adapter""><adapter commands_node=""commands""><commands/></adapter></t>" &
            "<l " & EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.LayerTable"" row_assembly_name=""WelvotoTopoformsEngineESRIData"" row_class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Row"" connection_name=""gdb""/>" &
            "<col " & Dat & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/>" &
            "<rel " & Dat & "class_name=""Welvoto.Topoforms.Engine.Data.Relation"" create_constraints=""true""/></d>" &
            "<workspace " & Dat & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" connections_node=""connections"" dataset_node=""dataset"">" &
            "<connections>" & connection & "</connections>" &
            "<dataset " & Dat & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<PARCEL name=""PARCEL"" source_table_name=""PARCELS"" filter=""" & parcelFilter & """ columns_node=""columns"" default=""#/root/d/l"">" &
            Cols("OBJECTID:Int32:key=""true""", "NAME:String", "ZONE:String", "KIND:Int32", "AREA:Double", "CODE:String").Replace("</columns>", extraParcelCols & "</columns>") & "</PARCEL>" &
            "<OWNER name=""OWNER"" source_table_name=""OWNERS"" relation_to_locate=""PO"" columns_node=""columns"" default=""#/root/d/t"">" &
            Cols("OBJECTID:Int32:key=""true""", "PID:Int32", "NAME:String", "SHARE:Double").Replace("</columns>", extraOwnerCols & "</columns>") & "</OWNER>" &
            "<WELL name=""WELL"" source_table_name=""WELLS"" columns_node=""columns"" default=""#/root/d/t"">" & Cols("OBJECTID:Int32:key=""true""", "NAME:String", "PARCEL:String", "ROADID:Int32").Replace("</columns>", extraWellCols & "</columns>") & "</WELL>" &
            "<ROAD name=""ROAD"" source_table_name=""ROADS"" columns_node=""columns"" default=""#/root/d/t"">" & Cols("OBJECTID:Int32:key=""true""", "NAME:String").Replace("</columns>", extraRoadCols & "</columns>") & "</ROAD>" &
            extra & "</tables><relations>" &
            "<PO name=""PO"" parent_table=""PARCEL"" parent_columns=""OBJECTID"" child_table=""OWNER"" child_columns=""PID"" default=""#/root/d/rel""/>" &
            "<WR name=""WR"" parent_table=""ROAD"" parent_columns=""OBJECTID"" child_table=""WELL"" child_columns=""ROADID"" default=""#/root/d/rel""/>" &
            "</relations></dataset></workspace></root>"
    End Function

    ''' <summary>Creates the workspace from the configuration text, as the thematic configuration does.</summary>
    Public Function Open(ByVal xmlText As String) As EData.Workspace
        ' The configuration text is written to its own temporary file, because the document is
        ' loaded from a path.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "esridata-cfg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "cfg.xml")
        System.IO.File.WriteAllText(file, xmlText)
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)
        ' Initialize runs on every Open, and all calls log to the same file in the temp folder.
        App.Initialize("ESRIData.Tests", Path.Combine(Path.GetTempPath(), "esridata-tests.log"))
        Dim ws As New EData.Workspace
        ' Error messages are turned off only while the workspace is created. Finally turns them
        ' back on even when Create throws, so a failed Open does not leave them off for later
        ' tests.
        App.ShowErrorMessage = False
        Try
            ' Create gets no parent and the workspace child element rather than the document root.
            ws.Create(Nothing, doc.DocumentElement("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        Return ws
    End Function

    ''' <summary>A column element with a value generator of the given class and attributes.</summary>
    Public Function GenCol(ByVal name As String, ByVal type As String, ByVal generator As String, Optional ByVal attributes As String = "") As String
        ' For example, GenCol("UID", "Int32", "UniqueID") gives a UID column whose
        ' value_generator_node names the inner g element. That element has class
        ' Welvoto.Topoforms.Engine.Data.UniqueID from the EsriAsm assembly, and attributes are
        ' copied into g exactly as written.
        Return "<" & name & " type=""System." & type & """ default=""#/root/d/col"" value_generator_node=""g""><g " & EsriAsm &
            "class_name=""Welvoto.Topoforms.Engine.Data." & generator & """ " & attributes & "/></" & name & ">"
    End Function

    ''' <summary>An ArcMap stand-in whose map shows a feature layer for each named feature class
    ''' of the workspace file and the raster ELEV; it becomes the application the ESRI data layer works with.</summary>
    Public Function Map(ByVal file As String, ByVal ParamArray featureClasses() As String) As MxApplication
        Dim app As New MxApplication()
        ' The file is opened directly through the Access factory, apart from the engine's
        ' connection, so the layers' feature classes come from that separate workspace.
        Dim fws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass().OpenFromFile(file, 0), IFeatureWorkspace)
        Dim doc As IMxDocument = CType(app.Document, IMxDocument)
        For Each fc As String In featureClasses
            Dim layer As New FeatureLayer()
            layer.FeatureClass = fws.OpenFeatureClass(fc)
            doc.FocusMap.AddLayer(layer)
        Next
        ' ELEV is always added, after the feature layers, whatever names are passed.
        doc.FocusMap.AddLayer(New ElevLayer With {.Raster = CType(fws, ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2).OpenRasterDataset("ELEV").CreateDefaultRaster()})
        ' This application stays shared by all later code until a test replaces or clears it. That
        ' works only because the assembly attribute above disables parallel test runs.
        Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ArcMap = app
        Return app
    End Function

    ''' <summary>The raster layer ELEV as a user adds it to ArcMap's map.</summary>
    Private Class ElevLayer
        Implements IRasterLayer
        ''' <summary>
        ''' Map sets this from ELEV's default raster. The other members have fixed values, so the
        ''' layer is always named ELEV, visible and valid.
        ''' </summary>
        Public Property Raster As IRaster Implements IRasterLayer.Raster
        Public Property Name As String = "ELEV" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public ReadOnly Property Valid As Boolean = True Implements ILayer.Valid
    End Class
End Module
