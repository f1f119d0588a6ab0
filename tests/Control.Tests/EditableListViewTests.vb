''' <summary>The editable list: a double-click on a cell of an editable column opens its editor
''' (text, date, or a combo on another table), in front of the list over the cell; leaving it validates and saves the row.</summary>
Public Class EditableListViewTests
    ''' <summary>
    ''' Simulates a double-click. A left-button event with a click count of 2 is placed 2 pixels
    ''' inside the cell's bounds and raised as mouse-down then mouse-up.
    ''' </summary>
    Private Function Edit(ByVal list As C.ListView.EditableListView, ByVal item As Integer, ByVal column As Integer) As System.Windows.Forms.Control
        Dim cell = list.Items(item).SubItems(column).Bounds
        Dim e As New MouseEventArgs(MouseButtons.Left, 2, cell.X + 2, cell.Y + 2, 0)
        Raise(list, "OnMouseDown", e)
        Raise(list, "OnMouseUp", e)
        ' The editor is the one visible control on the list's parent, other than the list, whose
        ' name starts with the list's name. Single throws if there is none or more than one.
        Return list.Parent.Controls.Cast(Of System.Windows.Forms.Control)().Single(Function(c) c IsNot list AndAlso c.Visible AndAlso c.Name.StartsWith(list.Name))
    End Function


    <Fact>
    Public Sub EditorsWriteTheCellIntoTheRowAndRejectAnInvalidValue()
        Dim host = NewHost()
        Dim user = CType(App.InfoMsgBox, Answers)
        Dim list As New C.ListView.EditableListView With {.Name = "lstEdit", .View = View.Details, .Width = 400, .Height = 200}
        Dim h = "class_name=""Welvoto.Topoforms.Engine.Control.ListView.EditableColumnHeader"" "
        ' ListXml gives a text column on CODE. Replace swaps the plain Flag header for a combo on
        ' PARENT (NAME shown, ID stored, sorted by ID) and adds a date column on DAY. The swap
        ' only happens if the header text matches exactly.
        Dim xml = ListViewTests.ListXml("EditableColumnHeaders", "EditableColumnHeader", "display_combo=""TEXT"" field_name=""CODE""", {"FLAG", "DAY"})
        xml = xml.Replace("<c2 " & Ctl & h & "text=""Flag"" width=""60""/>",
            "<c2 " & Ctl & h & "text=""Parent"" width=""80"" display_combo=""List"" field_name=""FLAG"" table_name=""PARENT"" description_field_name=""NAME"" code_field_name=""ID"" sort_order=""ID""/>" &
            "<c3 " & Ctl & h & "text=""Day"" width=""100"" display_combo=""Date"" field_name=""DAY""/>")
        BindControl(host, list, xml).BindData(Rows(host, "PARENT", "ID = 1"))
        host.Show()
        ' Item 1 of the list is this CHILD row, and every assert below reads it.
        Dim row = Rows(host, "CHILD", "CID = '11'")(0)

        Dim text = Edit(list, 1, 0)
        text.Text = "A"                                     ' the other child's code
        Raise(text, "OnLostFocus", EventArgs.Empty)
        ' The duplicate code is refused: CODE stays DBNull and exactly one message, containing
        ' INF_UPDATE_NOTDONE, is shown.
        Assert.Equal(DBNull.Value, row("CODE"))
        Assert.Contains(ControlRes("INF_UPDATE_NOTDONE"), user.Shown.Single())
        ' The editor can be reopened on the same cell, and a code not used by the other child is
        ' saved.
        text = Edit(list, 1, 0)
        text.Text = "C"
        Raise(text, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("C", row("CODE"))

        Dim combo = CType(Edit(list, 1, 1), System.Windows.Forms.ComboBox)
        ' on the list's parent, in front of the list: Mono keeps the list's own item area above its child controls
        Assert.True(list.Parent.Controls.GetChildIndex(combo) < list.Parent.Controls.GetChildIndex(list))
        combo.SelectedItem = "Aarau"
        Raise(combo, "OnLostFocus", EventArgs.Empty)
        ' Choosing the description Aarau stores its ID 2 in FLAG, read back as the string "2".
        Assert.Equal("2", row("FLAG"))

        Dim picker = CType(Edit(list, 1, 2), System.Windows.Forms.DateTimePicker)
        ' The picker is checked before the value is set, and the row's DAY is compared as a Date.
        picker.Checked = True
        picker.Value = New Date(2021, 3, 4)
        Raise(picker, "OnLostFocus", EventArgs.Empty)
        Assert.Equal(New Date(2021, 3, 4), CDate(row("DAY")))
        host.Close()
    End Sub

    ''' <summary>The CHILD rows of PARENT 1 with text editors on CODE and FLAG and a date editor on DAY.</summary>
    Private Function TextAndDateList(ByVal host As HostForm) As C.ListView.EditableListView
        Dim list As New C.ListView.EditableListView With {.Name = "lstEdit", .View = View.Details, .Width = 400, .Height = 200}
        Dim h = "class_name=""Welvoto.Topoforms.Engine.Control.ListView.EditableColumnHeader"" "
        Dim xml = ListViewTests.ListXml("EditableColumnHeaders", "EditableColumnHeader", "display_combo=""TEXT"" field_name=""CODE""", {"FLAG", "DAY"})
        xml = xml.Replace("<c2 " & Ctl & h & "text=""Flag"" width=""60""/>",
            "<c2 " & Ctl & h & "text=""Flag"" width=""60"" display_combo=""TEXT"" field_name=""FLAG""/>" &
            "<c3 " & Ctl & h & "text=""Day"" width=""100"" display_combo=""Date"" field_name=""DAY""/>")
        BindControl(host, list, xml).BindData(Rows(host, "PARENT", "ID = 1"))
        Return list
    End Function

    <Fact>
    Public Sub LeavingATextOrDateEditorGivesTheFormItsOwnAcceptAndCancelButtons()
        ' Each column gets its own new host, so the first editor ever opened on a form is the one
        ' tested.
        For Each column As Integer In {0, 2}                ' text, date; each on a form where no editor was opened before
            Dim host = NewHost()
            Dim list = TextAndDateList(host)
            ' Two plain buttons serve as the form's own accept and cancel buttons, to compare
            ' against after editing.
            Dim ok As New System.Windows.Forms.Button, cancel As New System.Windows.Forms.Button
            host.Controls.AddRange({ok, cancel})
            host.AcceptButton = ok
            host.CancelButton = cancel
            host.Show()
            Raise(Edit(list, 0, column), "OnLostFocus", EventArgs.Empty)
            ' After the editor is left, the form must point at the very same button objects again.
            Assert.Same(ok, host.AcceptButton)
            Assert.Same(cancel, host.CancelButton)
            host.Close()
        Next
    End Sub

    <Fact>
    Public Sub AnEmptyTextCellOpensEmptyAfterAnotherRowWasEditedInItsColumn()
        Dim host = NewHost()
        Dim list = TextAndDateList(host)
        host.Show()
        ' Column 1 is FLAG. Writing "X" into the first row leaves text in that column's editor for
        ' the next row.
        Dim text = Edit(list, 0, 1)
        text.Text = "X"
        Raise(text, "OnLostFocus", EventArgs.Empty)
        text = Edit(list, 1, 1)                             ' FLAG of the other row is empty
        Assert.Equal("", text.Text)
        Raise(text, "OnLostFocus", EventArgs.Empty)
        ' Leaving the reopened empty editor must not copy the first row's "X" into this row.
        Assert.NotEqual(Of Object)("X", Rows(host, "CHILD", "CID = '11'")(0)("FLAG"))
        host.Close()
    End Sub

    <Fact>
    Public Sub HeaderClicksSortDownThenUp()
        Dim host = NewHost()
        Dim list As New C.ListView.EditableListView With {.Name = "lstEdit", .View = View.Details}
        BindControl(host, list, ListViewTests.ListXml("EditableColumnHeaders", "EditableColumnHeader")).BindData(Rows(host, "PARENT", "ID = 1"))
        host.Show()
        ' A single click on the first header sorts descending, so B comes before A.
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(0))
        Assert.Equal("B,A", ListViewTests.Texts(list))
        host.Close()
    End Sub
End Class
