''' <summary>Rows of in-memory tables: select, navigation, validation, save, delete, undo, transactions.</summary>
Public Class RowTests
    ''' <summary>
    ''' Each call opens a new workspace with parents 1 Bern, 2 Aarau and 3 Chur, and children 10 A
    ''' and 11 B, both under parent 1.
    ''' </summary>
    Private Shared Function Filled() As IDataset
        Dim ds = Config.Open().Dataset()
        Dim p1 = Config.Add(ds("PARENT"), "ID", 1, "NAME", "Bern")
        Config.Add(ds("PARENT"), "ID", 2, "NAME", "Aarau")
        Config.Add(ds("PARENT"), "ID", 3, "NAME", "Chur")
        Config.Add(ds("CHILD"), "CID", 10, "PID", 1, "CODE", "A")
        Config.Add(ds("CHILD"), "CID", 11, "PID", 1, "CODE", "B")
        Return ds
    End Function

    <Fact>
    Public Sub SelectFiltersSortsAndLimits()
        ' ID > 1 keeps Aarau and Chur, sorting by NAME puts Aarau first, and the limit of 1 keeps
        ' only Aarau.
        Dim rows = Filled()("PARENT").Select("ID > 1", "NAME", 1)
        Assert.Equal("Aarau", rows.Single()("NAME"))
        Assert.Equal(3, Filled()("PARENT").Select().Length)
    End Sub

    <Fact>
    Public Sub WalksParentAndChildRows()
        Dim ds = Filled()
        Dim parent = ds("PARENT").Select("ID = 1")(0)
        Assert.Equal({"A", "B"}, parent.GetChildRows("PC").Select(Function(r) CStr(r("CODE"))).OrderBy(Function(s) s).ToArray())
        Assert.True(parent.HasChildren("PC") OrElse parent.GetChildRow("PC") IsNot Nothing)
        Assert.Same(parent, ds("CHILD").Select("CID = 10")(0).GetParentRow("PC"))
        Dim orphan = ds("CHILD").AddNewRow()
        ' SetParent copies the parent's ID into the child's PID, here 3.
        orphan.SetParent(ds("PARENT").Select("ID = 3")(0), "PC")
        Assert.Equal(3, orphan("PID"))
    End Sub

    <Fact>
    Public Sub ValidatesMandatoryUniqueInRelationAndParent()
        Dim ds = Filled()
        Dim msg As String = ""
        Dim newParent = ds("PARENT").AddNewRow()
        newParent("ID") = 4
        ' Whitespace alone counts as empty for the mandatory NAME.
        Assert.False(newParent.IsValid("NAME", "  ", msg))
        Assert.Equal("valeur nulle", msg)
        Assert.True(newParent.IsValid("NAME", "Sion", msg))

        ' Child 12 sits under parent 1, like A and B.
        Dim child = Config.Add(ds("CHILD"), "CID", 12, "PID", 1)
        Assert.False(child.IsValid("CODE", "A", msg))      ' another child of parent 1 holds A
        Assert.True(child.IsValid("CODE", "C", msg))
        Assert.True(ds("CHILD").Select("CID = 10")(0).IsValid("CODE", "A", msg)) ' its own value
        Assert.True(child.IsValid("PID", 1, msg))
        Dim orphan = Config.Add(ds("CHILD"), "CID", 13)
        Assert.False(orphan.IsValid("PID", 99, msg))       ' the row has no parent
    End Sub

    <Fact>
    Public Sub ValidatesClearingAnOptionalNumber()
        Dim msg As String = ""
        Assert.True(Filled()("CHILD").Select("CID = 10")(0).IsValid("PID", DBNull.Value, msg))   ' PID holds 1
    End Sub

    <Fact>
    Public Sub UpdateSavesDeleteCascadesUndoReverts()
        Dim ds = Filled()
        Dim parent = ds("PARENT").Select("ID = 1")(0)
        Dim updated As Integer = 0
        ' Counts OnRowUpdate calls, showing that one Update raises the event once.
        AddHandler CType(parent, IRowEvents).OnRowUpdate, Sub(s, e) updated += 1
        parent("NAME") = "Basel"
        Assert.True(parent.Dirty)
        parent.Update()
        Assert.False(parent.Dirty)
        ' Update accepts the changes, so the DataRow is back to Unchanged.
        Assert.Equal(DataRowState.Unchanged, CType(parent, DataRow).RowState)
        Assert.Equal(1, updated)

        parent("NAME") = "Genf"
        ' Undo returns to the last saved value, Basel, not the first one, Bern.
        parent.Undo()
        Assert.Equal("Basel", parent("NAME"))

        ' PC's cascading constraint removes both children of parent 1 along with it.
        parent.Delete()
        Assert.Empty(ds("CHILD").Select())
        Assert.Equal(2, ds("PARENT").Select().Length)
    End Sub

    <Fact>
    Public Sub CancelledUpdateUndoesTheRow()
        Dim ds = Filled()
        Dim parent = ds("PARENT").Select("ID = 2")(0)
        ' Saved first, so the row is Unchanged before the cancelled calls.
        parent.Update()
        AddHandler CType(parent, IRowEvents).OnRowUpdating, Sub(s, e) e.Cancel = True
        parent("NAME") = "Olten"
        ' A cancelled update returns 0 and restores Aarau.
        Assert.Equal(0, parent.Update())
        Assert.Equal("Aarau", parent("NAME"))
        AddHandler CType(parent, IRowEvents).OnRowDeleting, Sub(s, e) e.Cancel = True
        parent.Delete()
        Assert.Equal(DataRowState.Unchanged, CType(parent, DataRow).RowState)
    End Sub

    <Fact>
    Public Sub AssignmentSkipsAMissingParentAndReportsErrors()
        ' NOTE regenerates the parent's NAME; CODE2 regenerates DUE, whose generator lacks its date column
        Dim cols As String = "<NOTE type=""System.String"" expression_column=""parent.NAME"" default=""#/root/d/col""/>" &
            "<CODE2 type=""System.String"" expression_column=""DUE"" default=""#/root/d/col""/>" &
            Config.GenCol("DUE", "DateTime", "AddToDate", "on_update_only=""true"" number_of_days=""1""")
        Dim ds = Config.Open(Config.Xml(childCols:=cols)).Dataset()
        Dim orphan = Config.Add(ds("CHILD"), "CID", 12)       ' PID null: no parent row
        ' Cleared so that the next assignment is what sets Dirty.
        orphan.Dirty = False
        orphan("NOTE") = "x"
        Assert.True(orphan.Dirty)
        ' The changing flag resets even though NOTE finds no parent row.
        Assert.False(ds("CHILD").Column("NOTE").IsChanging)

        ' a value the column cannot take, or a failed regeneration, reaches the caller
        Assert.ThrowsAny(Of Exception)(Sub() orphan("CID") = "abc")
        ' A rejected value leaves CID at 12.
        Assert.Equal(12, orphan("CID"))
        orphan.Dirty = False
        Assert.ThrowsAny(Of Exception)(Sub() orphan("CODE2") = "y")
        ' The assigned value stays even though the regeneration after it failed, and the changing
        ' flag is still reset.
        Assert.Equal("y", orphan("CODE2"))
        Assert.True(orphan.Dirty)
        Assert.False(ds("CHILD").Column("CODE2").IsChanging)
    End Sub
End Class
