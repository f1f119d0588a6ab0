Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports Welvoto.Topoforms.Engine.API
Imports EData = Welvoto.Topoforms.Engine.Data

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A workspace file in the ArcObjects stand-in's format (parcels and their wells), the
''' configuration (shared defaults, the ESRI workspace, the form collection the test gives),
''' ArcMap showing both layers, and the forms created as the extension creates them.</summary>
Public Module Fixture
    ''' <summary>
    ''' Each fragment ends with a space, so it can be joined straight before class_name or another
    ''' attribute.
    ''' </summary>
    Public Const EMask As String = "assembly_name=""WelvotoTopoformsEngineESRIMask"" "
    Public Const Mask As String = "assembly_name=""WelvotoTopoformsEngineMask"" "
    Public Const Ctl As String = "assembly_name=""WelvotoTopoformsEngineControl"" "
    Public Const Bind As String = "assembly_name=""WelvotoTopoformsEngineBinding"" "
    Private Const Data As String = "assembly_name=""WelvotoTopoformsEngineData"" "
    Private Const EsriAsm As String = "assembly_name=""WelvotoTopoformsEngineESRIData"" "
    ''' <summary>
    ''' The ESRI row class, used as row_class_name by the layer tables, the forms and the list
    ''' items.
    ''' </summary>
    Public Const EsriRow As String = "Welvoto.Topoforms.Engine.ESRI.Data.Row"

    ''' <summary>
    ''' Shared state set by each Load and replaced by the next one; the assembly attribute turns off
    ''' parallel tests because every test uses these module-level fields.
    ''' </summary>
    Public Ws As EData.IWorkspace
    Public Map As MxApplication
    Public User As Answers
    Public Folder As String

    ''' <summary>
    ''' Each column is given as "NAME:Type[:FieldType]", with Type a name under System:
    ''' "DAY:DateTime:esriFieldTypeDate" gives a DateTime column with the FieldType property
    ''' esriFieldTypeDate, while "NAME:String" gets no FieldType. The table is marked as a feature
    ''' class with the shape field SHAPE.
    ''' </summary>
    Private Function Table(ByVal ds As DataSet, ByVal name As String, ByVal shape As String, ByVal ParamArray cols() As String) As DataTable
        Dim dt As DataTable = ds.Tables.Add(name)
        dt.ExtendedProperties("DatasetType") = "FeatureClass"
        dt.ExtendedProperties("ShapeField") = "SHAPE"
        dt.ExtendedProperties("ShapeType") = shape
        For Each c As String In cols
            Dim p() As String = c.Split(":"c)
            Dim col As DataColumn = dt.Columns.Add(p(0), System.Type.GetType("System." & p(1)))
            If p.Length > 2 Then col.ExtendedProperties("FieldType") = p(2)
        Next
        Return dt
    End Function

    ''' <summary>PARCELS 1 Alpha Nord, 2 Beta Sud, 3 Gamma Nord (polygons, a day each) and WELLS
    ''' W1 in parcel 1 (PID 1), W2 in parcel 2 without parcel.</summary>
    Private Function NewGdb() As String
        ' The rows are given in column order: OBJECTID, NAME, ZONE, DAY, SHAPE for parcels, and
        ' OBJECTID, NAME, PID, SHAPE for wells.
        Dim ds As New DataSet("Workspace")
        Dim parcels = Table(ds, "PARCELS", "esriGeometryPolygon", "OBJECTID:Int32:esriFieldTypeOID", "NAME:String", "ZONE:String", "DAY:DateTime:esriFieldTypeDate", "SHAPE:String:esriFieldTypeGeometry")
        parcels.Rows.Add(1, "Alpha Nord", "R", New Date(2020, 1, 15), "POLYGON ((0 0, 10 0, 10 10, 0 10, 0 0))")
        parcels.Rows.Add(2, "Beta Sud", "C", New Date(2021, 6, 1), "POLYGON ((20 0, 30 0, 30 10, 20 10, 20 0))")
        parcels.Rows.Add(3, "Gamma Nord", "R", New Date(2022, 3, 10), "POLYGON ((40 0, 50 0, 50 10, 40 10, 40 0))")
        Dim wells = Table(ds, "WELLS", "esriGeometryPoint", "OBJECTID:Int32:esriFieldTypeOID", "NAME:String", "PID:Int32", "SHAPE:String:esriFieldTypeGeometry")
        wells.Rows.Add(1, "W1", 1, "POINT (5 5)")
        ' W2 has DBNull as PID, so no parcel is its parent through PW.
        wells.Rows.Add(2, "W2", DBNull.Value, "POINT (25 5)")
        Dim file As String = Path.Combine(Folder, "parcels.gdb")
        ' XmlWriteMode.WriteSchema writes the schema with the rows, so the column types are kept
        ' when the file is read back.
        ds.WriteXml(file, XmlWriteMode.WriteSchema)
        Return file
    End Function

    Private Function Defaults() As String
        ' Shared defaults under <d>, which other nodes name as "#/root/d/<tag>"; for example,
        ' default="#/root/d/col" makes a column take the col node. The l node makes every managed
        ' table a LayerTable of ESRI rows on connection gdb.
        Return "<d><l " & EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.LayerTable"" row_assembly_name=""WelvotoTopoformsEngineESRIData"" row_class_name=""" & EsriRow & """ connection_name=""gdb""/>" &
            "<col " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/>" &
            "<rel " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Relation"" create_constraints=""false""/>" &
            "<hash assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<list assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.ArrayList""/>" &
            "<receivers " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.DataReceiverCollection""/>" &
            "<binder " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Control.Binder""/>" &
            "<cls " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object""/>" &
            "<field " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field"" property_name=""Text"" property_change_event=""TextChanged"" validate=""true""/>" &
            "<manager " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Manager""/>" &
            "<binded " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.BindedControl""/></d>"
    End Function

    Private Function WorkspaceXml(ByVal file As String) As String
        ' One connection "gdb" opens the file through the FileGDB workspace factory with
        ' auto_start_edit; PARCEL reads PARCELS and WELL reads WELLS, both as layer tables, and
        ' the relation PW links a parcel's OBJECTID to a well's PID.
        Return "<workspace " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" connections_node=""connections"" dataset_node=""dataset"">" &
            "<connections><gdb name=""gdb"" " & EsriAsm & "class_name=""Welvoto.Topoforms.Engine.ESRI.Data.Connection"" workspace_factory_assembly_name=""ESRI.ArcGIS.Data"" " &
            "workspace_factory_class_name=""ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass"" connection_file=""" & file & """ auto_start_edit=""true""/></connections>" &
            "<dataset " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" tables_node=""tables"" relations_node=""relations""><tables>" &
            "<PARCEL name=""PARCEL"" source_table_name=""PARCELS"" columns_node=""columns"" default=""#/root/d/l""><columns>" &
            "<OBJECTID type=""System.Int32"" key=""true"" default=""#/root/d/col""/><NAME type=""System.String"" mandatory=""true"" default=""#/root/d/col""/>" &
            "<ZONE type=""System.String"" default=""#/root/d/col""/><DAY type=""System.DateTime"" default=""#/root/d/col""/></columns></PARCEL>" &
            "<WELL name=""WELL"" source_table_name=""WELLS"" columns_node=""columns"" default=""#/root/d/l""><columns>" &
            "<OBJECTID type=""System.Int32"" key=""true"" default=""#/root/d/col""/><NAME type=""System.String"" default=""#/root/d/col""/>" &
            "<PID type=""System.Int32"" default=""#/root/d/col""/></columns></WELL></tables>" &
            "<relations><PW name=""PW"" parent_table=""PARCEL"" parent_columns=""OBJECTID"" child_table=""WELL"" child_columns=""PID"" default=""#/root/d/rel""/></relations></dataset></workspace>"
    End Function

    ''' <summary>A binder showing a column of the bound row in a property of the control; registered
    ''' as "form.control" when the form is given.</summary>
    Public Function FieldBinder(ByVal control As String, ByVal column As String, Optional ByVal prop As String = "Text", Optional ByVal form As String = Nothing) As String
        ' For example, FieldBinder("dtpDay", "DAY", "Value", "query") binds DAY to the picker's
        ' Value and registers it as "query.dtpDay"; without a form, no identifier attribute is
        ' written.
        Return "<" & control & " name=""" & control & """" & If(form Is Nothing, "", " identifier=""" & form & "." & control & """") & " default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" &
            "<cls default=""#/root/d/cls"" binding_info_node=""i""><i default=""#/root/d/field"" binding_field_name=""" & column & """ property_name=""" & prop & """/></cls></c></" & control & ">"
    End Function

    ''' <summary>A binder that creates the control from its own XML (BindedControl) and binds rows to it.</summary>
    Public Function ControlBinder(ByVal control As String, ByVal controlXml As String) As String
        ' binded_control_node is "control", so the root element of controlXml has to be named
        ' control.
        Return "<" & control & " name=""" & control & """ default=""#/root/d/binder"" binding_classes_node=""c""><c default=""#/root/d/list"">" &
            "<b default=""#/root/d/binded"" binded_control_node=""control"">" & controlXml & "</b></c></" & control & ">"
    End Function

    ''' <summary>A control the form creates: class (of 005 unless the assembly is given) and properties.</summary>
    Public Function Element(ByVal name As String, ByVal className As String, Optional ByVal props As String = "", Optional ByVal children As String = Nothing, Optional ByVal assembly As String = Ctl) As String
        ' For example, Element("lvwFound", "ListView.ListView") gives the class
        ' Welvoto.Topoforms.Engine.Control.ListView.ListView; Name is written before the other
        ' properties, and the elements node is written only when children are given.
        Return "<" & name & " " & assembly & "class_name=""Welvoto.Topoforms.Engine.Control." & className & """ properties_node=""p""" &
            If(children Is Nothing, "", " elements_node=""e""") & "><p><Name value=""" & name & """/>" & props & "</p>" &
            If(children Is Nothing, "", "<e>" & children & "</e>") & "</" & name & ">"
    End Function

    ''' <summary>A form of the collection on a table: its class, controls and the binders of its binding manager.</summary>
    Public Function Form(ByVal identifier As String, ByVal assembly As String, ByVal className As String, ByVal attributes As String, ByVal elements As String, ByVal binders As String, Optional ByVal table As String = "PARCEL") As String
        ' The form manages PARCEL unless another table is given, uses ESRI rows, is 420 by 420,
        ' sizable and titled with its identifier; the binders are placed in a receiver collection
        ' under the binding manager.
        Return "<" & identifier & " identifier=""" & identifier & """ " & assembly & "class_name=""" & className & """ managed_table_name=""" & table & """ " &
            "row_class_name=""" & EsriRow & """ form_ref_node=""form"" binder_ref_node=""binder"" " & attributes & ">" &
            "<form properties_node=""p"" elements_node=""e""><p><Text value=""" & identifier & """/><FormBorderStyle value=""Sizable""/><Width value=""420""/><Height value=""420""/></p><e>" & elements & "</e></form>" &
            "<binder binding_manager_node=""m""><m default=""#/root/d/manager"" control_binders_node=""b""><b default=""#/root/d/receivers"">" & binders & "</b></m></binder></" & identifier & ">"
    End Function

    ''' <summary>A list of rows of the managed table showing their name (a list item class on ESRI rows).</summary>
    Public Function RowList(ByVal control As String, Optional ByVal receiver As String = Nothing) As String
        ' Each list item shows the row's NAME under the column "Nom"; when a receiver is given,
        ' each item also gets a DataSender to that receiver. ESRIButtonTests edits this text by
        ' Replace, so its opening tags are relied on.
        Return ControlBinder(control, "<control column_headers_node=""cols"" list_item_classes_node=""lic"">" &
            "<cols " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ColumnHeaders""><c1 " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ColumnHeader"" text=""Nom"" width=""150""/></cols>" &
            "<lic " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItemClasses""><row " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItemClass"" row_class_name=""" & EsriRow & """ " &
            "item_assembly_name=""WelvotoTopoformsEngineControl"" item_class_name=""Welvoto.Topoforms.Engine.Control.ListView.ListItem"" binding_classes_node=""bc"" sub_list_item_classes_node=""subs""" &
            If(receiver Is Nothing, "", " data_sender_node=""ds""") & "><bc default=""#/root/d/list""><cls default=""#/root/d/cls"" binding_info_node=""i""><i default=""#/root/d/field"" binding_field_name=""NAME""/></cls></bc>" &
            "<subs " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ListView.SubListItemClasses""/>" &
            If(receiver Is Nothing, "", "<ds " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.DataSender""><r receiver_identifier=""" & receiver & """/></ds>") & "</row></lic></control>")
    End Function

    ''' <summary>The search controls of a finder: find and clear buttons, count label and result list.</summary>
    Public Function SearchControls() As String
        ' The control names match those in Names, which a finder form reads to find them.
        Return Element("btnFind", "Button", "<Top value=""40""/><Text value=""Chercher""/>") & Element("btnClear", "Button", "<Top value=""40""/><Left value=""90""/><Text value=""Effacer""/>") &
            Element("lblFound", "Label", "<Top value=""70""/><Width value=""200""/>") & Element("lvwFound", "ListView.ListView", "<Top value=""100""/><View value=""Details""/><Height value=""120""/><Width value=""300""/>")
    End Function

    Public Const Names As String = "search_control_name=""btnFind"" clear_control_name=""btnClear"" list_control_name=""lvwFound"" label_control_name=""lblFound"" "

    ''' <summary>Writes the workspace file and the configuration (defaults, workspace, the
    ''' collection of the given forms) in a new folder, opens ArcMap on both layers, binds the
    ''' managed tables to them as the extension does, and creates the collection.</summary>
    Public Function Load(ByVal forms As String) As Welvoto.Topoforms.Engine.Binding.IDataReceiver
        ' App is set up before the configuration is created; a new Answers per Load means
        ' User.Shown starts empty in each test.
        App.Initialize("ESRIMask.Tests", Path.Combine(Path.GetTempPath(), "esrimask-tests.log"))
        App.CurrentFormStatus = App.enumFormStatus.Other
        App.ParentForm = Nothing
        User = New Answers
        App.InfoMsgBox = User
        ' A new GUID per Load gives each test its own folder, so the files of one test never meet
        ' those of another.
        Folder = Path.Combine(Path.GetTempPath(), "esrimask-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Dim gdb As String = NewGdb()
        Dim file As String = Path.Combine(Folder, "main.xml")
        System.IO.File.WriteAllText(file, "<root>" & Defaults() & WorkspaceXml(gdb) &
            "<forms identifier=""forms"" " & Mask & "class_name=""Welvoto.Topoforms.Engine.Mask.FormClasses"" forms_node=""f""><f>" & forms & "</f></forms></root>")
        Dim doc As New XmlLineInfoDocument(file)
        doc.Load(file)

        ' The layers are added in the order PARCELS then WELLS, so Layer(0) is the parcels and
        ' Layer(1) the wells everywhere in the tests.
        Map = New MxApplication()
        Dim fws As IFeatureWorkspace = CType(New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass().OpenFromFile(gdb, 0), IFeatureWorkspace)
        For Each fc As String In {"PARCELS", "WELLS"}
            CType(Map.Document, IMxDocument).FocusMap.AddLayer(New FeatureLayer() With {.FeatureClass = fws.OpenFeatureClass(fc), .Name = fc})
        Next
        ' Both engine modules get the same application, so data and forms act on one map.
        Welvoto.Topoforms.Engine.ESRI.Data.modGlobal.ArcMap = Map
        Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ArcMap = Map

        Dim w As New EData.Workspace
        App.ShowErrorMessage = False                          ' the optional nodes are traced, as the program loads them
        Try
            ' Finally restores ShowErrorMessage even when Create throws.
            w.Create(Nothing, doc.DocumentElement("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        Ws = w
        ' The tables are bound to the layers only after the workspace exists and the layers are in
        ' the map.
        CType(Ws.Dataset()("PARCEL"), Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).SetLayerTable(CType(Layer(0), ITable))
        CType(Ws.Dataset()("WELL"), Welvoto.Topoforms.Engine.ESRI.Data.LayerTable).SetLayerTable(CType(Layer(1), ITable))

        Dim element As XmlElement = doc.DocumentElement("forms")
        ' The collection's class comes from its XML node; Create then receives a host form
        ' carrying the workspace.
        Dim c = CType(New XML(element).CreateInstance(), Welvoto.Topoforms.Engine.Binding.IDataReceiver)
        c.Create(New HostForm With {.Ws = Ws, .Name = "host"}, element)
        Return c
    End Function

    Public Function Layer(ByVal index As Integer) As IFeatureLayer
        Return CType(CType(Map.Document, IMxDocument).FocusMap.Layer(index), IFeatureLayer)
    End Function

    ''' <summary>Selects the features of the layer that the where clause gives, as a map selection.</summary>
    Public Sub SelectOnMap(ByVal index As Integer, ByVal where As String)
        CType(Layer(index), IFeatureSelection).SelectFeatures(New QueryFilterClass() With {.WhereClause = where}, esriSelectionResultEnum.esriSelectionResultNew, False)
    End Sub

    Public Function Selected(ByVal index As Integer) As String
        ' IDs.Next returns a negative value at the end; the ids are sorted, so a selection of 3
        ' and 2 gives "2,3", and an empty one gives "".
        Dim ids = CType(Layer(index), IFeatureSelection).SelectionSet.IDs
        Dim found As New List(Of Integer)
        ids.Reset()
        Dim id As Integer = ids.Next()
        While id >= 0
            found.Add(id)
            id = ids.Next()
        End While
        found.Sort()
        Return String.Join(",", found)
    End Function

    Public Function Parcels(Optional ByVal where As String = "") As EData.IRow()
        ' The rows are sorted by OBJECTID.
        Return Ws.Dataset()("PARCEL").Select(where, "OBJECTID")
    End Function

    Public Function Receiver(ByVal identifier As String) As Object
        Return Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.DataReceiver(identifier)
    End Function

    Public Function Find(ByVal parent As System.Windows.Forms.Control, ByVal name As String) As System.Windows.Forms.Control
        ' Controls.Find searches child controls too; with no match, indexing the empty array
        ' throws IndexOutOfRangeException.
        Return parent.Controls.Find(name, True)(0)
    End Function

    Public Function Listed(ByVal list As System.Windows.Forms.Control) As String
        ' The item texts are sorted before joining, so the order in the list does not matter.
        Return String.Join(",", CType(list, System.Windows.Forms.ListView).Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(s) s))
    End Function

    ''' <summary>Calls a non-public method of the form, as its event handler does for a user action.</summary>
    Public Sub Invoke(ByVal target As Object, ByVal method As String, ParamArray args() As Object)
        ' Each type up the base chain is searched with DeclaredOnly, because GetMethod does not
        ' return private methods declared in a base type; a method found nowhere throws
        ' MissingMethodException.
        Dim t As Type = target.GetType()
        While t IsNot Nothing
            Dim m = t.GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.DeclaredOnly)
            If m IsNot Nothing Then m.Invoke(target, args) : Return
            t = t.BaseType
        End While
        Throw New MissingMethodException(method)
    End Sub
End Module
