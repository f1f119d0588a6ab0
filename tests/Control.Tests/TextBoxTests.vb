''' <summary>Text boxes bound to a PARENT row: the field shows in Text and edits go back to the row;
''' the bound rows go on to the data sender.</summary>
Public Class TextBoxTests
    <Fact>
    Public Sub TextBoxShowsAndWritesTheFieldAndForwardsItsRows()
        Dim host = NewHost()
        Dim probe As New C.TextBox With {.Name = "probe"}
        ' A second TextBox is the receiver registered as "probe". Create with an empty p element
        ' readies it to take rows.
        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver("probe", probe)
        probe.Create(Nothing, Load("<p/>"))
        Dim box As New C.TextBox With {.Name = "txtName"}
        ' The data sender routes to "probe", so the rows bound to txtName are forwarded to the
        ' other text box.
        Dim binder = BindControl(host, box, "<control data_sender_node=""ds"">" & Sender("ds", "probe") & "</control>", "NAME")
        Dim row = Rows(host, "PARENT", "ID = 1")(0)

        binder.BindData({row})
        Assert.Equal("Bern", box.Text)
        box.Text = "Basel"
        Assert.Equal("Basel", row("NAME"))
        ' Validated is the step expected to forward the bound rows, and the receiver must then
        ' hold the same row object.
        Raise(box, "OnValidated", EventArgs.Empty)
        Assert.Same(row, probe.GetBindedRows().Single())
    End Sub

    <Fact>
    Public Sub RegExTextBoxChecksThePatternAndKeepsFocusOnAMismatch()
        Dim host = NewHost()
        ' The pattern asks for two capital letters and a digit. KeepFocus makes a mismatch cancel
        ' validation.
        Dim box As New C.RegExTextBox With {.Name = "txtCode", .RegularExpression = "[A-Z]{2}\d", .KeepFocus = True}
        BindControl(host, box, "<control/>", "NAME").BindData(Rows(host, "PARENT", "ID = 2"))
        ' "Aarau" does not fit the pattern, so the box is invalid right after binding and shows
        ' InvalidColor.
        Assert.False(box.Valid)                       ' "Aarau"
        Assert.Equal(box.InvalidColor, box.ForeColor)
        box.Text = "AB1"
        Assert.True(box.Valid)
        Dim e As New ComponentModel.CancelEventArgs
        ' "AB12" starts with a match but has an extra digit. Cancel is expected to be set, so the
        ' whole text must fit the pattern.
        box.Text = "AB12"
        Raise(box, "OnValidating", e)
        Assert.True(e.Cancel)
    End Sub

    <Fact>
    Public Sub RegExTextBoxWritesTheTypedTextToTheRow()
        Dim host = NewHost()
        Dim box As New C.RegExTextBox With {.Name = "txtCode", .RegularExpression = "[A-Z]{2}\d"}
        Dim row = Rows(host, "PARENT", "ID = 2")(0)
        BindControl(host, box, "<control/>", "NAME").BindData({row})
        ' A valid typed text is expected to reach the NAME field of the bound row.
        box.Text = "AB1"
        Assert.Equal("AB1", row("NAME"))
    End Sub
End Class
