''' <summary>Status strings of tables and rows, and the dataset's privilege table (type masks).</summary>
Public Class PrivilegeTests
    ''' <summary>
    ''' A RIGHTS row grants a type bit mask for a category and an object name, optionally tied to a
    ''' user.
    ''' </summary>
    Private Const Rights As String = "<RIGHTS name=""RIGHTS"" columns_node=""columns"" default=""#/root/d/table"" class_name=""Welvoto.Topoforms.Engine.Data.PrivilegeTable""><columns>" &
        "<USER_NAME type=""System.String"" default=""#/root/d/col""/><USER_DOMAINE type=""System.String"" default=""#/root/d/col""/>" &
        "<CATEGORIE type=""System.String"" default=""#/root/d/col""/><OBJECT_NAME type=""System.String"" default=""#/root/d/col""/>" &
        "<type type=""System.Int32"" default=""#/root/d/col""/></columns></RIGHTS>"

    <Fact>
    Public Sub PrivilegeTableMasksAndStatusStrings()
        ' privilege_table is spliced into the dataset element, which makes ds.Privilege the RIGHTS
        ' table.
        Dim ds = Config.Open(Config.Xml(Rights).Replace("<dataset ", "<dataset privilege_table=""RIGHTS"" ")).Dataset()
        ' This row has no USER_NAME and still applies to the current user; mask 6 sets bits 2 and
        ' 4.
        Config.Add(ds("RIGHTS"), "CATEGORIE", "object", "OBJECT_NAME", "parent", "type", 6)
        Config.Add(ds("RIGHTS"), "USER_NAME", "someone-else", "CATEGORIE", "object", "OBJECT_NAME", "child", "type", 7)
        Assert.Same(ds("RIGHTS"), ds.Privilege)
        Dim parent As ITable = ds("PARENT")
        ' 6 And 2 = 2, so every bit asked for is held.
        Assert.True(parent.Status("priv|object|2|PARENT"))
        Assert.True(parent.Status("priv|object|6|"))          ' empty object name: this table
        Assert.False(parent.Status("priv|object|3|PARENT"))   ' 6 And 3 = 2: not every bit
        Assert.False(ds("CHILD").Status("priv|object|1|CHILD")) ' the row is for another user
        Assert.True(parent.Status("columnexist|NAME"))
        Assert.False(parent.Status("columnexist|NOPE"))

        Dim row = Config.Add(parent, "ID", 1, "NAME", "Bern")
        ' The value list splits on ';' and holds if any entry equals NAME.
        Assert.True(row.Status("columnvalue|NAME|Genf;Bern"))
        Assert.False(row.Status("columnvalue|NAME|Genf"))
        Assert.True(row.Status("notcolumnvalue|NAME|Null"))
    End Sub
End Class
