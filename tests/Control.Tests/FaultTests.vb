''' <summary>Error paths and rules the jobs rest on.</summary>
Public Class FaultTests
    <Fact>
    Public Sub AButtonWithoutDataSenderSaysSoAndDoesNothing()
        Dim host = NewHost()
        ' NewHost put an Answers instance into App.InfoMsgBox, so this cast gets it back and lets
        ' the test read the messages the button showed without a real message box appearing.
        Dim user = CType(App.InfoMsgBox, Answers)
        Dim btn As New C.Button With {.Name = "btnSave", .Behaviour = C.Button.BehaviourType.Update}
        ' The control XML has no data_sender_node, so the Update button has no sender to route its
        ' click to.
        BindControl(host, btn, "<control/>").BindData(Rows(host, "PARENT", "ID = 1"))
        btn.Click()
        ' The resource text holds a %0 placeholder, which is filled with the button's name here;
        ' StartsWith still passes if the shown message adds text after it.
        Assert.StartsWith(ControlRes("ERR_NO_DATASENDER_").Replace("%0", "btnSave"), user.Shown.Single())
        ' A missing sender is expected to report itself without cancelling the application's
        ' events.
        Assert.False(App.CancelEvents)
    End Sub

    <Fact>
    Public Sub ACombosRowOperationsOutsideItsListAreRefusedWithItsName()
        Dim host = NewHost()
        Dim combo As New C.ComboBox.ComboBox With {.Name = "cboParent"}
        BindControl(host, combo, ComboBoxTests.ComboXml("")).BindData(Rows(host, "CHILD", "CID = '10'"))
        ' Row operations on the combo are expected to throw NotSupportedException, and the message
        ' must contain the control's name.
        Dim ex = Assert.Throws(Of NotSupportedException)(Sub() combo.AddRow())
        Assert.Contains("cboParent", ex.Message)
        Assert.Throws(Of NotSupportedException)(Sub() combo.Locate())
    End Sub

    <Fact>
    Public Sub ALabelGivesBackTheRowsItHolds()
        Dim host = NewHost()
        Dim label As New C.Label With {.Name = "lblName"}
        Dim binder = BindControl(host, label, "<control/>", "NAME")
        binder.BindData(Rows(host, "PARENT", "ID = 2"))
        Assert.Equal("Aarau", label.Text)
        Assert.Equal("Aarau", binder.GetBindedRows().Single()("NAME"))
    End Sub

    <Fact>
    Public Sub AMalformedPatternMakesEveryNonEmptyTextInvalid()
        ' "[A-" is not a valid pattern, so any non-empty text is expected to be invalid, while an
        ' empty text still counts as valid.
        Dim box As New C.RegExTextBox With {.RegularExpression = "[A-"}
        box.Text = "A"
        Assert.False(box.Valid)
        box.Text = ""
        Assert.True(box.Valid)
    End Sub
End Class
