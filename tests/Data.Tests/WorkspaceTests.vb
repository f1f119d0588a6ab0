''' <summary>A table that cannot be opened, as when its source is unreachable.</summary>
Public Class OfflineTable
    Inherits Table
    ''' <summary>
    ''' Throws on every Open, so whatever opens this table receives the exception.
    ''' </summary>
    Public Overrides Sub Open()
        Throw New InvalidOperationException("offline")
    End Sub
End Class

Public Class WorkspaceTests
    <Fact>
    Public Sub OpenBuildsDatasetTablesColumnsAndRelations()
        Dim ws = Config.Open()
        Dim ds = ws.Dataset()
        ' The default configuration holds two tables, PARENT and CHILD.
        Assert.Equal(2, ds.Tables.Count)
        Dim child As ITable = ds("CHILD")
        Assert.True(child("PID").ParentMustExist)
        Assert.Equal("PC", child("CODE").IsUniqueInRelation)
        Assert.True(ds("PARENT")("NAME").IsMandatory)
        ' PARENT's key column becomes the primary key of the underlying DataTable.
        Assert.Equal("ID", CType(ds("PARENT"), DataTable).PrimaryKey(0).ColumnName)
        Dim rel As IRelation = ds.Relation("PC")
        Assert.Same(ds, rel.Dataset)
        ' Relation PC is a DataRelation that carries a foreign-key constraint on the child side.
        Assert.NotNull(CType(rel, DataRelation).ChildKeyConstraint)
    End Sub

    <Fact>
    Public Sub UnnamedRelationThatCannotBeBuiltIsSkipped()
        ' Two parent columns against one child column cannot form a relation; the test expects it
        ' to be left out while PC is still built.
        Dim bad = "<BAD parent_table=""PARENT"" parent_columns=""ID,NAME"" child_table=""CHILD"" child_columns=""PID"" default=""#/root/d/rel""/>"
        Dim ds = Config.Open(Config.Xml(extraRelations:=bad)).Dataset()
        Assert.Null(ds.Relation("BAD"))
        Assert.NotNull(ds.Relation("PC"))
    End Sub

    <Fact>
    Public Sub RefreshPassesOnATableThatFailsToOpen()
        Dim ds = Config.Open(Config.Xml().Replace("<CHILD name=""CHILD""", "<CHILD name=""CHILD"" assembly_name=""Data.Tests"" class_name=""Data.Tests.OfflineTable""")).Dataset()
        ' Refresh lets the exception from the failing Open reach the caller.
        Assert.Throws(Of InvalidOperationException)(Sub() ds.Refresh())
    End Sub

    <Fact>
    Public Sub ForcedEnablingRethrowsAFailureThatRemovesNoRow()
        Dim ds = Config.Open().Dataset()
        ds.EnableConstraint = False
        Config.Add(ds("CHILD"), "CID", 10, "PID", 99)          ' no parent 99
        Assert.ThrowsAny(Of Exception)(Sub() ds.EnableConstraint = True)
        ' The handler makes every deletion fail, so the forced enabling cannot remove the orphan
        ' row with PID 99, and the deletion's exception reaches the caller.
        AddHandler CType(ds("CHILD"), DataTable).RowDeleting, Sub(s, e) Throw New InvalidOperationException("locked")
        Assert.Throws(Of InvalidOperationException)(Sub() ds.ForceEnableConstraint())
    End Sub
End Class
