''' <summary>The editable list: a double-click on a cell of an editable column opens its editor
''' (text, date, or a combo on another table), seen over the cell; leaving it validates and saves the row.</summary>
Public Class EditableListViewTests
    Private Function Edit(ByVal list As C.ListView.EditableListView, ByVal item As Integer, ByVal column As Integer) As System.Windows.Forms.Control
        Dim cell = list.Items(item).SubItems(column).Bounds
        Dim e As New MouseEventArgs(MouseButtons.Left, 2, cell.X + 2, cell.Y + 2, 0)
        Raise(list, "OnMouseDown", e)
        Raise(list, "OnMouseUp", e)
        Return list.Parent.Controls.Cast(Of System.Windows.Forms.Control)().Single(Function(c) c IsNot list AndAlso c.Visible AndAlso c.Name.StartsWith(list.Name))
    End Function

    ''' <summary>Whether the screen shows the control where it lies, not a window above it: nine tenths of
    ''' the pixels there are the ones it draws.</summary>
    Private Shared Function Seen(ByVal c As System.Windows.Forms.Control) As Boolean
        Application.DoEvents()
        Dim r = c.Parent.RectangleToScreen(c.Bounds)
        Using screen As New Drawing.Bitmap(r.Width, r.Height), own As New Drawing.Bitmap(r.Width, r.Height)
            Using g = Drawing.Graphics.FromImage(screen)
                g.CopyFromScreen(r.Location, Drawing.Point.Empty, r.Size)
            End Using
            c.DrawToBitmap(own, New Drawing.Rectangle(Drawing.Point.Empty, r.Size))
            Return Enumerable.Range(0, r.Width * r.Height).Count(Function(i) screen.GetPixel(i Mod r.Width, i \ r.Width) = own.GetPixel(i Mod r.Width, i \ r.Width)) > r.Width * r.Height * 0.9
        End Using
    End Function

    <Fact>
    Public Sub EditorsWriteTheCellIntoTheRowAndRejectAnInvalidValue()
        Dim host = NewHost()
        Dim user = CType(App.InfoMsgBox, Answers)
        Dim list As New C.ListView.EditableListView With {.Name = "lstEdit", .View = View.Details, .Width = 400, .Height = 200}
        Dim h = "class_name=""Welvoto.Topoforms.Engine.Control.ListView.EditableColumnHeader"" "
        Dim xml = ListViewTests.ListXml("EditableColumnHeaders", "EditableColumnHeader", "display_combo=""TEXT"" field_name=""CODE""", {"FLAG", "DAY"})
        xml = xml.Replace("<c2 " & Ctl & h & "text=""Flag"" width=""60""/>",
            "<c2 " & Ctl & h & "text=""Parent"" width=""80"" display_combo=""List"" field_name=""FLAG"" table_name=""PARENT"" description_field_name=""NAME"" code_field_name=""ID"" sort_order=""ID""/>" &
            "<c3 " & Ctl & h & "text=""Day"" width=""100"" display_combo=""Date"" field_name=""DAY""/>")
        BindControl(host, list, xml).BindData(Rows(host, "PARENT", "ID = 1"))
        host.Show()
        Dim row = Rows(host, "CHILD", "CID = '11'")(0)

        Dim text = Edit(list, 1, 0)
        text.Text = "A"                                     ' the other child's code
        Raise(text, "OnLostFocus", EventArgs.Empty)
        Assert.Equal(DBNull.Value, row("CODE"))
        Assert.Contains(ControlRes("INF_UPDATE_NOTDONE"), user.Shown.Single())
        text = Edit(list, 1, 0)
        text.Text = "C"
        Raise(text, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("C", row("CODE"))

        Dim combo = CType(Edit(list, 1, 1), System.Windows.Forms.ComboBox)
        Assert.True(Seen(combo))                            ' over its cell, not under the list's item area
        combo.SelectedItem = "Aarau"
        Raise(combo, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("2", row("FLAG"))

        Dim picker = CType(Edit(list, 1, 2), System.Windows.Forms.DateTimePicker)
        picker.Checked = True
        picker.Value = New Date(2021, 3, 4)
        Raise(picker, "OnLostFocus", EventArgs.Empty)
        Assert.Equal(New Date(2021, 3, 4), CDate(row("DAY")))
        host.Close()
    End Sub

    <Fact>
    Public Sub HeaderClicksSortDownThenUp()
        Dim host = NewHost()
        Dim list As New C.ListView.EditableListView With {.Name = "lstEdit", .View = View.Details}
        BindControl(host, list, ListViewTests.ListXml("EditableColumnHeaders", "EditableColumnHeader")).BindData(Rows(host, "PARENT", "ID = 1"))
        host.Show()
        Raise(list, "OnColumnClick", New ColumnClickEventArgs(0))
        Assert.Equal("B,A", ListViewTests.Texts(list))
        host.Close()
    End Sub
End Class
