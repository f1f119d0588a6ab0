''' <summary>Combo boxes filled through a filler manager (QueryTable on PARENT) and item classes
''' (ID as Code, NAME as Text), their selection bound to CHILD.PID.</summary>
Public Class ComboBoxTests
    ''' <summary>
    ''' Builds the combo's control XML. A filler manager holds one QueryTable on PARENT, filtered by
    ''' where and sorted by ID. The item classes turn each row into a ComboItem. attributes lands
    ''' inside the opening control tag.
    ''' </summary>
    Friend Shared Function ComboXml(ByVal attributes As String, Optional ByVal where As String = "") As String
        ' One binding class element, named after the ComboItem property it fills, whose Field info
        ' copies the given column into that property.
        Dim item = Function(field As String, prop As String) "<" & prop & " " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Class.Class"" binding_type_assembly_name=""WelvotoTopoformsEngineBinding"" binding_type_class_name=""Welvoto.Topoforms.Engine.Binding.Type.Object"" binding_info_node=""i"">" &
            "<i " & Bind & "class_name=""Welvoto.Topoforms.Engine.Binding.Info.Field"" binding_field_name=""" & field & """ property_name=""" & prop & """/></" & prop & ">"
        Return "<control filler_manager_node=""fm"" binding_item_classes_node=""items"" " & attributes & ">" &
            "<fm " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.Filler.Manager"" fillers_node=""f""><f assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            "<q " & Data & "class_name=""Welvoto.Topoforms.Engine.Tool.QueryTable"" table_name=""PARENT"" query_node=""qf""><qf " & Data & "class_name=""Welvoto.Topoforms.Engine.Tool.QueryFilter"" where_clause=""" & where & """ sort_order=""ID""/></q></f></fm>" &
            "<items " & Ctl & "class_name=""Welvoto.Topoforms.Engine.Control.ComboBox.BindingItemClasses"" combo_item_assembly_name=""WelvotoTopoformsEngineControl"" combo_item_class_name=""Welvoto.Topoforms.Engine.Control.ComboBox.ComboItem"">" &
            item("ID", "Code") & item("NAME", "Text") & "</items></control>"
    End Function

    ''' <summary>
    ''' Joins the item texts with commas. An empty null item shows up as a leading comma, as in
    ''' ",Bern,Aarau".
    ''' </summary>
    Private Shared Function Items(ByVal combo As C.ComboBox.ComboBox) As String
        Return String.Join(",", combo.Items.Cast(Of C.ComboBox.ComboItem)().Select(Function(i) CStr(i.Text)))
    End Function

    <Fact>
    Public Sub ComboFilledFromATableSelectsTheRowValueAndWritesTheChoice()
        Dim host = NewHost()
        Dim combo As New C.ComboBox.ComboBox With {.Name = "cboParent"}
        Dim child = Rows(host, "CHILD", "CID = '10'")(0)
        ' add_null_item puts an empty item first. Sorting by ID gives Bern (ID 1) then Aarau (ID
        ' 2), and the child's PID of 1 selects Bern's code.
        BindControl(host, combo, ComboXml("add_null_item=""true"""), "PID", "SelectedCode", "SelectedIndexChanged").BindData({child})
        Assert.Equal(",Bern,Aarau", Items(combo))
        Assert.Equal(1, combo.SelectedCode)
        combo.SelectedIndex = 2
        ' Index 2 is Aarau, so its code 2 is written into PID through SelectedIndexChanged.
        Assert.Equal(2, child("PID"))
        combo.SelectedIndex = 0                          ' the null item
        ' Choosing the empty item writes DBNull rather than an empty string.
        Assert.Equal(DBNull.Value, child("PID"))
    End Sub

    <Fact>
    Public Sub DomainComboKeepsItsItemsAndSelectsALoneItem()
        Dim host = NewHost()
        Dim combo As New C.ComboBox.ComboBox With {.Name = "cboDomain"}
        Dim child = Rows(host, "CHILD", "CID = '11'")(0)
        child("PID") = DBNull.Value
        ' filled_with_domain together with the filter ID = 2 leaves Aarau as the only item. The
        ' child's PID was cleared beforehand, so any selection comes from the combo itself.
        Dim binder = BindControl(host, combo, ComboXml("filled_with_domain=""true""", "ID = 2"), "PID", "SelectedCode", "SelectedIndexChanged")
        binder.BindData({child})
        Assert.Equal("Aarau", Items(combo))
        Assert.Equal(2, combo.SelectedCode)              ' select_if_one_item
        ' Unbinding without a transaction keeps the domain-filled items in the list.
        binder.UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.None)
        Assert.Equal("Aarau", Items(combo))
    End Sub

    <Fact>
    Public Sub SaveAndUnbindLeaveTheBoundFieldAsTheRowHasIt()
        Dim host = NewHost()
        Dim combo As New C.ComboBox.ComboBox With {.Name = "cboKeep"}
        Dim child = Rows(host, "CHILD", "CID = '10'")(0)
        child("PID") = 2                                 ' Aarau, the second item
        ' Saving first makes the row Unchanged, so any later write shows up in RowState.
        child.Update()
        Dim binder = BindControl(host, combo, ComboXml(""), "PID", "SelectedCode", "SelectedIndexChanged")
        binder.BindData({child})
        Dim cancel As Boolean
        binder.UpdateRow(cancel)                         ' the form saves: the combo refills itself
        Assert.Equal(2, child("PID"))
        binder.UnbindData(Nothing, Welvoto.Topoforms.Engine.Binding.transactionAction.None)   ' as Undo and Annuler do
        ' Neither the refill during UpdateRow nor the unbind wrote back to the row: PID is still 2
        ' and the row is still Unchanged.
        Assert.Equal({2, DataRowState.Unchanged}, {child("PID"), CType(child, DataRow).RowState})
    End Sub

    <Fact>
    Public Sub SaveAfterTheChosenRowLeftTheListSelectsNoOtherItem()
        Dim host = NewHost()
        Dim combo As New C.ComboBox.ComboBox With {.Name = "cboGone"}
        Dim child = Rows(host, "CHILD", "CID = '10'")(0)
        ' The list is limited to the names Bern and Aarau, so renaming Aarau drops it from the
        ' next fill.
        Dim binder = BindControl(host, combo, ComboXml("", "NAME IN ('Bern', 'Aarau')"), "PID", "SelectedCode", "SelectedIndexChanged")
        binder.BindData({child})
        combo.SelectedIndex = 1                          ' Aarau
        Rows(host, "PARENT", "ID = 2")(0)("NAME") = "Zug"   ' no longer listed, by code or by text
        Dim cancel As Boolean
        binder.UpdateRow(cancel)
        ' After the refill, the missing code 2 is not replaced by Bern's 1, the only item left.
        Assert.Equal(2, child("PID"))                    ' not Bern, the last item left
    End Sub
End Class
