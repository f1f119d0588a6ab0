''' <summary>Rich text box, date picker, radio button and operator combo bound through Binder.</summary>
Public Class SimpleControlTests
    <Fact>
    Public Sub RichTextBoxShowsTheFieldAndKeepsItsRows()
        Dim host = NewHost()
        Dim box As New C.RichTextBox With {.Name = "rtfName"}
        Dim row = Rows(host, "PARENT", "ID = 1")(0)
        ' With no prop given, NAME is shown in Text and written back on TextChanged.
        BindControl(host, box, "<control/>", "NAME").BindData({row})
        Assert.Equal("Bern", box.Text)
        box.Text = "Thun"
        Assert.Equal("Thun", row("NAME"))
        ' The binder is expected to hand back the same row object it was given, not a copy.
        Assert.Same(row, box.GetBindedRows().Single())
    End Sub

    <Fact>
    Public Sub DatePickerStoresTheDateAndDBNullWhenCleared()
        Dim host = NewHost()
        Dim picker As New C.DateTimePicker With {.Name = "dtpDay", .ShowCheckBox = True}
        Dim row = Rows(host, "PARENT", "ID = 1")(0)
        ' DateValue is bound instead of Value because it must also be able to hold DBNull for an
        ' empty field.
        BindControl(host, picker, "<control/>", "DAY", "DateValue", "ValueChanged").BindData({row})
        Assert.False(picker.Checked)                    ' DAY is null
        picker.Checked = True                           ' the user ticks the box and picks a day
        picker.Value = New Date(2020, 5, 17)
        Assert.Equal(New Date(2020, 5, 17), CDate(row("DAY")))
        picker.Checked = False                          ' and clears it; the native control then
        Raise(picker, "OnValueChanged", EventArgs.Empty) ' notifies a change (Mono's does not)
        Assert.IsType(Of DBNull)(picker.DateValue)
        Assert.IsType(Of DBNull)(row("DAY"))
    End Sub

    <Fact>
    Public Sub DatePickerOpenedOnARecordLeavesItsDateAsStored()
        Dim host = NewHost()
        Dim picker As New C.DateTimePicker With {.Name = "dtpDay", .ShowCheckBox = True}
        Dim binder = BindControl(host, picker, "<control/>", "DAY", "DateValue", "ValueChanged")
        ' Record 1 keeps a null DAY and record 2 gets a stored date, so binding is tested against
        ' both cases.
        Dim records = {Rows(host, "PARENT", "ID = 1")(0), Rows(host, "PARENT", "ID = 2")(0)}
        records(1)("DAY") = New Date(2020, 5, 17)
        records(1).Update()
        For Each row In records                         ' each record opened, then saved
            binder.BindData({row})
            row.Update()
        Next
        ' Only binding and updating took place, so the picker must not have written its own
        ' current date into the empty record.
        Assert.IsType(Of DBNull)(records(0)("DAY"))
        Assert.Equal(New Date(2020, 5, 17), CDate(records(1)("DAY")))
        binder.BindData({records(0)})                   ' the user ticks the empty record's box
        ' The press is made at x = 4, halfway down the picker, over the check box at its left
        ' edge. Ticking it is expected to store the date the picker is showing.
        Raise(picker, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 4, picker.Height \ 2, 0))
        Assert.True(picker.Checked)
        Assert.Equal(picker.Value, CDate(records(0)("DAY")))
        binder.BindData({records(1)})                   ' Space unticks the dated record, then ticks it again
        ' Focus comes before the key presses, the same order as when a user tabs in and presses
        ' Space.
        Raise(picker, "OnGotFocus", EventArgs.Empty)
        Raise(picker, "OnKeyPress", New KeyPressEventArgs(" "c))
        ' The first Space is expected to clear DAY to DBNull, and the second to bring back the
        ' earlier date, so the control must keep that date while it is unticked.
        Assert.IsType(Of DBNull)(records(1)("DAY"))
        Raise(picker, "OnKeyPress", New KeyPressEventArgs(" "c))
        Assert.Equal(New Date(2020, 5, 17), CDate(records(1)("DAY")))
    End Sub

    <Fact>
    Public Sub RadioButtonWithoutSenderNodesShowsAndWritesItsField()
        Dim host = NewHost()
        Dim radio As New C.RadioButton With {.Name = "optFlag"}
        Dim row = Rows(host, "PARENT", "ID = 2")(0)
        ' FLAG is a string column. "True" turns into Checked = True, and unchecking writes back
        ' the string "False".
        row("FLAG") = "True"
        BindControl(host, radio, "<control/>", "FLAG", "Checked", "CheckedChanged").BindData({row})
        Assert.True(radio.Checked)
        radio.Checked = False
        Assert.Equal("False", row("FLAG"))
    End Sub

    <Fact>
    Public Sub OperatorComboOffersOperatorsForTheFieldKind()
        Dim host = NewHost()
        Dim ops As New C.ComboBoxOperator With {.Name = "cboOp"}
        Dim binder = BindControl(host, ops, "<control filled_for_string=""true""/>")
        ' Every PARENT row is bound. With filled_for_string set, the combo is expected to list the
        ' four string operators and select "=" first.
        binder.BindData(Rows(host, "PARENT"))
        Assert.Equal({"=", "<>", "like", "not like"}, ops.Items.Cast(Of String)().ToArray())
        Assert.Equal("=", ops.SelectedItem)
    End Sub
End Class
