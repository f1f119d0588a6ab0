''' <summary>Check boxes bound to PARENT rows: the plain box writes its field, the add/delete box
''' creates and deletes CHILD rows through its create_row_node, the cascade box writes a value into
''' the row and its CHILD rows.</summary>
Public Class CheckBoxTests
    Private Const Children As String = "assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Tool.RelationInterpretor"" relation_name=""PC"" direction=""child"""

    <Fact>
    Public Sub CheckBoxWritesItsFieldOnAUserClickOnly()
        Dim host = NewHost()
        Dim box As New C.CheckBox With {.Name = "chkFlag"}
        Dim row = Rows(host, "PARENT", "ID = 1")(0)
        BindControl(host, box, "<control/>", "FLAG", "Checked", "CheckedChanged").BindData({row})
        box.Checked = True
        Assert.Equal("True", row("FLAG"))
        App.CurrentFormStatus = App.enumFormStatus.IsLoading   ' while a form loads, changes are not written
        box.Checked = False
        Assert.Equal("True", row("FLAG"))
    End Sub

    <Fact>
    Public Sub AddDeleteBoxCreatesAChildOnTickAndDeletesItOnUntickSavedOrNot()
        Dim host = NewHost()
        Dim box As New C.CheckBoxAddDelete With {.Name = "chkChild"}
        Dim parent = Rows(host, "PARENT", "ID = 2")(0)
        BindControl(host, box, "<control create_row_node=""cr""><cr " & Children & "/></control>").BindData({parent})
        box.Checked = True
        box.Checked = False                                     ' unticked before saving
        Assert.Empty(parent.GetChildRows("PC"))
        box.Checked = True
        parent.GetChildRows("PC").Single().Update()            ' the form saves it
        box.Checked = False
        Assert.Empty(parent.GetChildRows("PC"))
        Assert.Equal(2, Rows(host, "CHILD").Length)              ' the children of 1 stay
    End Sub

    <Fact>
    Public Sub CascadeBoxWritesTheValueIntoTheRowAndItsDescendants()
        Dim host = NewHost()
        Dim box As New C.CheckBoxCascade With {.Name = "chkAll"}
        Dim parent = Rows(host, "PARENT", "ID = 1")(0)
        BindControl(host, box, "<control binding_field_name=""FLAG"" val_checked=""Y"" val_unchecked=""N"" update_on_uncheck=""true""/>").BindData({parent})
        box.Checked = True
        Assert.Equal({"Y", "Y", "Y"}, {parent("FLAG"), parent.GetChildRows("PC")(0)("FLAG"), parent.GetChildRows("PC")(1)("FLAG")})
        Assert.Equal(DBNull.Value, Rows(host, "PARENT", "ID = 2")(0)("FLAG"))
        box.Checked = False
        Assert.Equal("N", parent.GetChildRows("PC")(1)("FLAG"))
    End Sub
End Class
