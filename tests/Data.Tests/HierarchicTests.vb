Imports Welvoto.Topoforms.Engine.Data.Hierarchic

''' <summary>Object tree: classes, objects, hierarchy links, custom rows and rights, all in memory.</summary>
Public Class HierarchicTests
    ''' <summary>
    ''' Namespace prefix for the Hierarchic table, row and relation class names.
    ''' </summary>
    Private Const H As String = "Welvoto.Topoforms.Engine.Data.Hierarchic."

    ''' <summary>
    ''' Extra attributes are placed before the shared column default.
    ''' </summary>
    Private Shared Function Col(ByVal name As String, ByVal type As String, Optional ByVal extra As String = "") As String
        Return "<" & name & " type=""System." & type & """ " & extra & " default=""#/root/d/col""/>"
    End Function

    ''' <summary>
    ''' Each table names its class and row class from the Hierarchic namespace; inner holds child
    ''' elements such as request nodes.
    ''' </summary>
    Private Shared Function Tbl(ByVal name As String, ByVal cls As String, ByVal row As String, ByVal attrs As String, ByVal cols As String, Optional ByVal inner As String = "") As String
        Return "<" & name & " name=""" & name & """ default=""#/root/d/table"" columns_node=""columns"" class_name=""" & H & cls & """ row_class_name=""" & H & row & """ " & attrs & ">" &
            "<columns>" & cols & "</columns>" & inner & "</" & name & ">"
    End Function

    ''' <summary>
    ''' Unlike Config.Xml's default relation, these relations ask for no constraints; extra carries
    ''' class_name and class_guid for the custom relations.
    ''' </summary>
    Private Shared Function Rel(ByVal name As String, ByVal parent As String, ByVal pcol As String, ByVal child As String, ByVal ccol As String, Optional ByVal extra As String = "") As String
        Return "<" & name & " name=""" & name & """ parent_table=""" & parent & """ parent_columns=""" & pcol & """ child_table=""" & child & """ child_columns=""" & ccol & """ create_constraints=""false"" default=""#/root/d/rel"" " & extra & "/>"
    End Function

    ''' <summary>
    ''' A request follows its first relation toward the child table, then its sub relation toward
    ''' the parent table. Starting from an object, rc runs along c_fk_parent_hierarchy to the HIER
    ''' rows with that parent_id, then along c_fk_object_hierarchy to the objects those rows name,
    ''' which are its children. rp swaps the two relations and reaches the parents.
    ''' </summary>
    Private Shared Function Request(ByVal tag As String, ByVal first As String, ByVal second As String) As String
        Const RI As String = "assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Tool.RelationInterpretor"""
        Return "<" & tag & " " & RI & " relation_name=""" & first & """ direction=""child""><sub " & RI & " relation_name=""" & second & """ direction=""parent""/></" & tag & ">"
    End Function

    ''' <summary>
    ''' Builds an in-memory object tree: CLASS rows describe classes, OBJECT rows are the objects,
    ''' HIER rows link parent to child and PRIV rows hold rights. Each class guid selects its custom
    ''' table through a CustomRelation.
    ''' </summary>
    Public Shared Function Tree() As IDataset
        ' Object, hierarchy and privilege ids auto-increment from 1, while custom tables take the
        ' object's id as their key.
        Dim idCol = Col("object_id", "Decimal", "key=""true"" auto_increment=""true"" auto_increment_seed=""1"" auto_increment_step=""1""")
        Dim custom = Col("object_id", "Decimal", "key=""true""")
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
            Tbl("FOLDERDATA", "ObjectCustomTable", "ObjectCustomRow", "", custom & Col("note", "String")) &
            Tbl("GROUPDATA", "ObjectCustomGroupTable", "ObjectCustomGroupRow", "", custom & Col("id_role", "Decimal")) &
            Tbl("USERDATA", "ObjectCustomTable", "ObjectCustomRow", "class_guid=""G-USER""", custom)
        Dim relations =
            Rel("c_fk_object_class", "CLASS", "class_id", "OBJECT", "class_id") &
            Rel("c_fk_object_hierarchy", "OBJECT", "object_id", "HIER", "object_id") &
            Rel("c_fk_parent_hierarchy", "OBJECT", "object_id", "HIER", "parent_id") &
            Rel("c_folder", "OBJECT", "object_id", "FOLDERDATA", "object_id", "class_name=""" & H & "CustomRelation"" class_guid=""G-FOLDER""") &
            Rel("c_group", "OBJECT", "object_id", "GROUPDATA", "object_id", "class_name=""" & H & "CustomRelation"" class_guid=""G-GROUP""") &
            Rel("c_user", "OBJECT", "object_id", "USERDATA", "object_id", "class_name=""" & H & "CustomRelation"" class_guid=""G-USER""")
        ' These shared defaults leave class_name to each table and constraints to each relation,
        ' and the dataset names CLASS as its object class table.
        Dim xml = "<root><d><table " & Config.Asm & "row_assembly_name=""WelvotoTopoformsEngineData"" commands_node=""#/root/d/commands""/>" &
            "<col " & Config.Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Column""/><commands assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable""/>" &
            "<rel " & Config.Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Relation""/></d>" &
            "<workspace " & Config.Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Workspace"" dataset_node=""dataset"">" &
            "<dataset " & Config.Asm & "class_name=""Welvoto.Topoforms.Engine.Data.Dataset"" object_class_table_name=""CLASS"" tables_node=""tables"" relations_node=""relations"">" &
            "<tables>" & tables & "</tables><relations>" & relations & "</relations></dataset></workspace></root>"
        Dim ds = Config.Open(xml).Dataset()
        ' Three classes, all using HIER: 1 Folder, 2 Group, 3 User; these ids are what the tests
        ' pass as classId.
        Config.Add(ds("CLASS"), "class_id", 1D, "class_guid", "G-FOLDER", "class_name", "Folder", "hierarchy", 1, "hierarchy_table_name", "HIER")
        Config.Add(ds("CLASS"), "class_id", 2D, "class_guid", "G-GROUP", "class_name", "Group", "hierarchy", 1, "hierarchy_table_name", "HIER")
        Config.Add(ds("CLASS"), "class_id", 3D, "class_guid", "G-USER", "class_name", "User", "hierarchy", 1, "hierarchy_table_name", "HIER")
        ' Accepted so the class rows count as saved before any object refers to them.
        CType(ds("CLASS"), DataTable).AcceptChanges()
        Return ds
    End Function

    ''' <summary>
    ''' Looks up the class row by id, adds the object under parent (or as a root when parent is
    ''' Nothing), names it and saves it with Update.
    ''' </summary>
    Private Shared Function NewObject(ByVal ds As IDataset, ByVal classId As Decimal, ByVal name As String, ByVal parent As IObjectRow) As IObjectRow
        Dim objects = CType(ds("OBJECT"), IObjectTable)
        Dim row = objects.AddNewRow(CType(ds("CLASS"), IObjectClassTable).ClassRow(classId), parent)
        row.Name = name
        row.Update()
        Return row
    End Function

    <Fact>
    Public Sub ObjectsAreCreatedLinkedCopiedMovedAndDeleted()
        Dim ds = Tree()
        Dim root = NewObject(ds, 1, "root", Nothing)
        Dim a = NewObject(ds, 1, "a", root)
        Dim b = NewObject(ds, 1, "b", root)
        Dim leaf = NewObject(ds, 1, "leaf", a)
        ' Creating a Folder object also created its FOLDERDATA row.
        Assert.NotNull(leaf.GetCustomRow())
        Assert.Equal({"a", "b"}, root.GetChildRows().Cast(Of IObjectRow).Select(Function(r) r.Name).OrderBy(Function(s) s).ToArray())
        Assert.Same(a, leaf.GetParentRows().Single())

        ' Move takes the old parent first, then the new one.
        leaf.Move(a, b)
        Assert.Same(b, leaf.GetParentRows().Single())
        Assert.Empty(a.GetChildRows())

        leaf.Link(a)                                        ' a second parent: referenced twice
        Assert.Equal(2, leaf.GetParentRows().Length)
        leaf.Delete(a)                                      ' only the link to a goes
        Assert.Same(b, leaf.GetParentRows().Single())

        Dim copy = b.Copy(a)                                ' b and its child leaf copied under a
        Assert.Single(copy.GetChildRows())
        Assert.NotSame(leaf, copy.GetChildRows()(0))

        ' Counted before the delete: leaf now has b as its only parent, so deleting b removes two
        ' objects.
        Dim objects = ds("OBJECT").Select().Length
        b.Delete()                                          ' b, leaf and their links and custom rows
        Assert.Equal(objects - 2, ds("OBJECT").Select().Length)
        Assert.Single(root.GetChildRows())
        ' The custom rows left together with their objects, so the two counts still match.
        Assert.Equal(ds("OBJECT").Select().Length, ds("FOLDERDATA").Select().Length)
    End Sub

    <Fact>
    Public Sub RightsComeFromObjectPrivilegesOrTheUsersGroup()
        Dim ds = Tree()
        ' Group objects keep id_role in GROUPDATA; 3 is the role the current user gets through
        ' this group.
        Dim group = NewObject(ds, 2, "admins", Nothing)
        group.GetCustomRow()("id_role") = 3D
        ' A User object named after the current Windows user in lower case, placed under the
        ' group.
        NewObject(ds, 3, LCase(System.Windows.Forms.SystemInformation.UserName), group)
        Dim folder = NewObject(ds, 1, "f", Nothing)
        Dim granted = NewObject(ds, 1, "g", Nothing)
        ' Gives g its own privilege row for the group with role 2; f gets none and falls back to
        ' the group's role.
        CType(ds("PRIV"), IObjectPrivilegeTable).AddNewRow(group.ObjectID, 2D, False, granted).Update()

        ' Each role meets its own level but not the next one up: 2 on g, 3 on f.
        Assert.True(granted.HasPrivilege(2)) : Assert.False(granted.HasPrivilege(3))   ' its own right row
        Assert.True(folder.HasPrivilege(3)) : Assert.False(folder.HasPrivilege(4))     ' the group's role
        ' The priv|role|n status strings give the same answers as HasPrivilege(n).
        Assert.True(folder.Status("priv|role|3")) : Assert.False(folder.Status("priv|role|4"))
        ' The CLASS table itself resolves to the group's role 3.
        Assert.True(ds("CLASS").Status("priv|role|3"))
        Dim child = NewObject(ds, 1, "g1", granted)                                      ' rights copied to new children
        Assert.Equal(2D, CType(child.GetPrivilegeRows().Single(), IObjectPrivilegeRow).IdRole)
    End Sub
End Class
