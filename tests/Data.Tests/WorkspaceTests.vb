Public Class WorkspaceTests
    <Fact>
    Public Sub OpenBuildsDatasetTablesColumnsAndRelations()
        Dim ws = Config.Open()
        Dim ds = ws.Dataset()
        Assert.Equal(2, ds.Tables.Count)
        Dim child As ITable = ds("CHILD")
        Assert.True(child("PID").ParentMustExist)
        Assert.Equal("PC", child("CODE").IsUniqueInRelation)
        Assert.True(ds("PARENT")("NAME").IsMandatory)
        Assert.Equal("ID", CType(ds("PARENT"), DataTable).PrimaryKey(0).ColumnName)
        Dim rel As IRelation = ds.Relation("PC")
        Assert.Same(ds, rel.Dataset)
        Assert.NotNull(CType(rel, DataRelation).ChildKeyConstraint)
    End Sub
End Class
