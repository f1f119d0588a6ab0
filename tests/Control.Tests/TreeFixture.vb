Imports Welvoto.Topoforms.Engine.Data.Hierarchic

''' <summary>An in-memory object tree of 006 (classes, objects, hierarchy links, custom rows,
''' rights): top > a > leaf, top > b; the current user belongs to a group with role 3.</summary>
Public Module TreeFixture
    ''' <summary>
    ''' H is the namespace prefix placed before every Hierarchic table, row and relation class name
    ''' below.
    ''' </summary>
    Private Const H As String = "Welvoto.Topoforms.Engine.Data.Hierarchic."

    ''' <summary>
    ''' "System." is put in front of type, so callers pass short names such as "Decimal". extra goes
    ''' in before the default reference.
    ''' </summary>
    Private Function Col(ByVal name As String, ByVal type As String, Optional ByVal extra As String = "") As String
        Return "<" & name & " type=""System." & type & """ " & extra & " default=""#/root/d/col""/>"
    End Function

    ''' <summary>
    ''' The element and the name attribute are both the table name. inner holds nested nodes, such
    ''' as the request nodes of OBJECT.
    ''' </summary>
    Private Function Tbl(ByVal name As String, ByVal cls As String, ByVal row As String, ByVal attrs As String, ByVal cols As String, Optional ByVal inner As String = "") As String
        Return "<" & name & " name=""" & name & """ default=""#/root/d/table"" columns_node=""columns"" class_name=""" & H & cls & """ row_class_name=""" & H & row & """ " & attrs & ">" &
            "<columns>" & cols & "</columns>" & inner & "</" & name & ">"
    End Function

    ''' <summary>
    ''' Every relation here is created with create_constraints="false", unlike PC in Fixture. extra
    ''' carries the custom relation class and class GUID.
    ''' </summary>
    Private Function Rel(ByVal name As String, ByVal parent As String, ByVal pcol As String, ByVal child As String, ByVal ccol As String, Optional ByVal extra As String = "") As String
        Return "<" & name & " name=""" & name & """ parent_table=""" & parent & """ parent_columns=""" & pcol & """ child_table=""" & child & """ child_columns=""" & ccol & """ create_constraints=""false"" default=""#/root/d/rel"" " & extra & "/>"
    End Function

    ''' <summary>Object rows reached through two relations (child, then parent).</summary>
    Public Function Request(ByVal tag As String, ByVal first As String, ByVal second As String) As String
        ' Take rp as an example. From an OBJECT row, following c_fk_object_hierarchy in the child
        ' direction gives the HIER rows whose object_id is that object. Following
        ' c_fk_parent_hierarchy in the parent direction then gives the OBJECT rows named by those
        ' rows' parent_id, which are the parents. rc swaps the two relations to reach the
        ' children.
        Const RI As String = "assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Tool.RelationInterpretor"""
        Return "<" & tag & " " & RI & " relation_name=""" & first & """ direction=""child""><sub " & RI & " relation_name=""" & second & """ direction=""parent""/></" & tag & ">"
    End Function

    Public Function NewTreeHost() As HostForm
        ' OBJECT numbers its own keys from 1 in steps of 1. The custom tables instead key on
        ' object_id, the column their relations join to OBJECT.
        Dim idCol = Col("object_id", "Decimal", "key=""true"" auto_increment=""true"" auto_increment_seed=""1"" auto_increment_step=""1""")
        Dim custom = Col("object_id", "Decimal", "key=""true""")
        ' OBJECT points to HIER for its hierarchy, PRIV for privileges and USERDATA for users
        ' through its attributes. USERDATA's class_guid matches both the c_user relation and CLASS
        ' row 3.
        Dim tables =
            Tbl("CLASS", "ObjectClassTable", "ObjectClassRow", "object_table_name=""OBJECT""",
                Col("class_id", "Decimal", "key=""true""") & Col("class_guid", "String") & Col("class_name", "String") & Col("hierarchy", "Int32") & Col("hierarchy_table_name", "String")) &
            Tbl("OBJECT", "ObjectTable", "ObjectRow", "hierarchy_table_name=""HIER"" object_privilege_table_name=""PRIV"" user_table_name=""USERDATA"" request_parent_rows_node=""rp"" request_child_rows_node=""rc"" request_parent_selection_rows_node=""rps""",
                idCol & Col("class_id", "Decimal") & Col("created_by", "String") & Col("created", "DateTime") & Col("name", "String") & Col("reference", "Int32", "default_value=""1""") & Col("statut", "Int32"),
                Request("rp", "c_fk_object_hierarchy", "c_fk_parent_hierarchy") & Request("rc", "c_fk_parent_hierarchy", "c_fk_object_hierarchy") &
                Request("rps", "no_selection_relation", "none")) &
            Tbl("HIER", "HierarchyTable", "HierarchyRow", "",
                Col("hierarchy_id", "Decimal", "key=""true"" auto_increment=""true"" auto_increment_seed=""1"" auto_increment_step=""1""") & Col("parent_id", "Decimal") & Col("object_id", "Decimal") & Col("tree_order", "Decimal", "default_value=""0""")) &
            Tbl("PRIV", "ObjectPrivilegeTable", "ObjectPrivilegeRow", "",
                Col("priv_id", "Decimal", "key=""true"" auto_increment=""true"" auto_increment_seed=""1"" auto_increment_step=""1""") & Col("object_id", "Decimal") & Col("id_groupe", "Decimal") & Col("id_role", "Decimal")) &
            Tbl("FOLDERDATA", "ObjectCustomTable", "ObjectCustomRow", "", custom) &
            Tbl("GROUPDATA", "ObjectCustomGroupTable", "ObjectCustomGroupRow", "", custom & Col("id_role", "Decimal")) &
            Tbl("USERDATA", "ObjectCustomTable", "ObjectCustomRow", "class_guid=""G-USER""", custom)
        Dim relations =
            Rel("c_fk_object_class", "CLASS", "class_id", "OBJECT", "class_id") &
            Rel("c_fk_object_hierarchy", "OBJECT", "object_id", "HIER", "object_id") &
            Rel("c_fk_parent_hierarchy", "OBJECT", "object_id", "HIER", "parent_id") &
            Rel("c_folder", "OBJECT", "object_id", "FOLDERDATA", "object_id", "class_name=""" & H & "CustomRelation"" class_guid=""G-FOLDER""") &
            Rel("c_group", "OBJECT", "object_id", "GROUPDATA", "object_id", "class_name=""" & H & "CustomRelation"" class_guid=""G-GROUP""") &
            Rel("c_user", "OBJECT", "object_id", "USERDATA", "object_id", "class_name=""" & H & "CustomRelation"" class_guid=""G-USER""")
        ' The shared table default has no class_name, because each Tbl sets its own Hierarchic
        ' class.
        Dim xml = "<root><d><table " & Data & "row_assembly_name=""WelvotoTopoformsEngineData"" commands_node=""#/root/d/commands""/>" &
            "<col " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<rel " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Relation""/></d>" &
            "<workspace " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Data & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" object_class_table_name=""CLASS"" tables_node=""tables"" relations_node=""relations"">" &
            "<tables>" & tables & "</tables><relations>" & relations & "</relations></dataset></workspace></root>"
        ' NewHost still sets up the App state and the form. Its PARENT/CHILD workspace is then
        ' replaced by this tree workspace.
        Dim host = NewHost()
        Dim ws As New Workspace
        App.ShowErrorMessage = False
        Try
            ws.Create(Nothing, Load(xml)("workspace"))
        Finally
            App.ShowErrorMessage = True
        End Try
        host.Ws = ws
        Dim ds = ws.Dataset()
        ' The class GUIDs match the class_guid of the custom relations: Folder goes with
        ' FOLDERDATA, Group with GROUPDATA and User with USERDATA. All three use HIER as their
        ' hierarchy table.
        Add(ds("CLASS"), "class_id", 1D, "class_guid", "G-FOLDER", "class_name", "Folder", "hierarchy", 1, "hierarchy_table_name", "HIER")
        Add(ds("CLASS"), "class_id", 2D, "class_guid", "G-GROUP", "class_name", "Group", "hierarchy", 1, "hierarchy_table_name", "HIER")
        Add(ds("CLASS"), "class_id", 3D, "class_guid", "G-USER", "class_name", "User", "hierarchy", 1, "hierarchy_table_name", "HIER")
        ' The class rows are committed directly through DataTable.AcceptChanges rather than
        ' through Update, as objects are.
        CType(ds("CLASS"), DataTable).AcceptChanges()
        Dim group = NewObject(host, 2, "users", Nothing)
        ' The group's custom row gets role 3, which is the role the current user receives through
        ' membership.
        group.GetCustomRow()("id_role") = 3D
        ' The user object is named after the lower-cased Windows user name and placed under the
        ' group, so the current user belongs to that group.
        NewObject(host, 3, LCase(SystemInformation.UserName), group)
        Dim root = NewObject(host, 1, "top", Nothing)
        ' The inner call runs first, creating a under top so that it can be the parent of leaf.
        NewObject(host, 1, "leaf", NewObject(host, 1, "a", root))
        NewObject(host, 1, "b", root)
        Return host
    End Function

    Public Function NewObject(ByVal host As HostForm, ByVal classId As Decimal, ByVal name As String, ByVal parent As IObjectRow) As IObjectRow
        Dim ds = host.Ws.Dataset()
        ' The new object row is built from its class row and its parent. Nothing makes it a root.
        Dim row = CType(ds("OBJECT"), IObjectTable).AddNewRow(CType(ds("CLASS"), IObjectClassTable).ClassRow(classId), parent)
        row.Name = name
        row.Update()
        Return row
    End Function

    Public Function Obj(ByVal host As HostForm, ByVal name As String) As IObjectRow
        ' Single throws unless exactly one object carries the name, so every object name in the
        ' tree must be distinct.
        Return CType(Rows(host, "OBJECT", "name = '" & name & "'").Single(), IObjectRow)
    End Function
End Module
