Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API

''' <summary>The binding jobs, each through a Manager created from XML and bound to the form's controls.</summary>
Public Class BindingJobTests
    <Fact>
    Public Sub BindsRowToControlsAndBack()
        Dim f As New Fixture
        Dim row = f.AddRow(1, "Bern", True)
        f.Manager.BindData(New IRow() {row})
        ' AddRow stores 1 August 1191 in FOUNDED, and the txtFounded binder shows it through its
        ' day.month.year format as 01.08.1191.
        Assert.Equal({"Bern", "01.08.1191"}, {f.TxtName.Text, f.TxtFounded.Text})
        Assert.True(f.ChkActive.Checked)
        ' AddRow ends with Update, so the row starts clean and binding it must not mark it dirty.
        Assert.False(row.Dirty)

        f.TxtName.Text = "Berne" : f.ChkActive.Checked = False : f.TxtFounded.Text = "15.12.2026"
        Assert.Equal("Berne", row("NAME"))
        Assert.Equal(False, row("ACTIVE"))
        ' The text 15.12.2026 is read through the same day.month.year format into 15 December
        ' 2026.
        Assert.Equal(New Date(2026, 12, 15), row("FOUNDED"))

        ' DBNull shows as null_value (read with the culture, shown with the format); the null text writes DBNull
        row("FOUNDED") = DBNull.Value : row.ValueUpdated()
        ' Here null_value 12/25/2000 is read in en-US as 25 December 2000 and shown as 25.12.2000.
        Assert.Equal("25.12.2000", f.TxtFounded.Text)
        ' The text first changes to another date, so that the second assignment is a real change
        ' to the null text.
        f.TxtFounded.Text = "01.01.2001" : f.TxtFounded.Text = "25.12.2000"
        Assert.IsType(Of DBNull)(row("FOUNDED"))
    End Sub

    <Fact>
    Public Sub SavesUndoesRefreshesAndDeletesThroughTheManager()
        Dim f As New Fixture
        Dim row = f.AddRow(1, "Bern")
        f.Manager.BindData(New IRow() {row})
        f.TxtName.Text = "Basel"
        Dim cancel As Boolean
        f.Manager.UpdateRow(cancel)
        Assert.False(cancel)
        ' Log holds only what the shared connection received since this Fixture installed a fresh
        ' one, which here is the save.
        Assert.Equal("BC", f.Log)
        Assert.Equal(DataRowState.Unchanged, CType(row, DataRow).RowState)

        f.TxtName.Text = "Genf" : f.Manager.UndoRow()
        ' UndoRow restores the last saved value, Basel, not the original Bern, in both the row and
        ' the control.
        Assert.Equal({"Basel", "Basel"}, {CStr(row("NAME")), f.TxtName.Text})
        f.TxtName.Text = "Sion" : f.Manager.RefreshRow()
        Assert.Equal({"Basel", "Basel"}, {CStr(row("NAME")), f.TxtName.Text})

        f.Manager.DeleteRow(cancel)
        ' DeleteRow removes the row from the in-memory table, so Select with no filter finds
        ' nothing.
        Assert.Empty(f.Table.Select())
    End Sub

    <Fact>
    Public Sub ValidationNamesTheInvalidField()
        Dim f As New Fixture
        Dim row = f.AddRow(1, "Bern")
        f.Manager.BindData(New IRow() {row})
        f.TxtName.Text = "  "
        Dim propagate As Boolean = True
        ' NAME is mandatory and its field has validate set, so text of blanks counts as a null
        ' value, and the message names the field by its description, Nom.
        Assert.Equal("Nom n'est pas valide (valeur nulle)", f.Manager.GetInfoRow("IsValid", propagate))
        Assert.False(propagate)
    End Sub

    <Fact>
    Public Sub DataSenderRoutesRowsToReceiversByIdentifier()
        Dim f As New Fixture("data_sender_node=""sender""",
            "<sender " & Fixture.B & "class_name=""Welvoto.Topoforms.Engine.Binding.DataSender""><to receiver_identifier=""echo""/></sender>" &
            "<receivers " & Fixture.B & "class_name=""Welvoto.Topoforms.Engine.Binding.DataReceiverCollection"">" &
            Fixture.Binder("lblEcho", "binding_field_name=""NAME"" property_name=""Text""", "echo") & "</receivers>")
        Dim echo As New Label With {.Name = "lblEcho"}
        f.Form.Controls.Add(echo)
        Dim receivers As XmlElement = f.Doc.DocumentElement("manager")("receivers")
        ' The receivers are built by hand from their assembly_name and class_name after lblEcho is
        ' on the form, so their binder can reach it.
        CType(New XML(receivers).CreateInstance(), IObject).Create(f.Form, receivers)

        f.Manager.BindData(New IRow() {f.AddRow(1, "Bern")})
        Assert.Equal("Bern", echo.Text)
        Assert.Equal("", f.TxtName.Text)   ' the sender takes the place of the binders
    End Sub
End Class
