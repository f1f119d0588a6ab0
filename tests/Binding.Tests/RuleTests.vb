Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API

''' <summary>The rules the binding jobs rest on: transactions, rebinding, errors, validation gates, sender.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Cancelling the row's updating event has to reach the caller through the ByRef flag. The edit
    ''' "Basel" then has to be undone in both the row and the text box.
    ''' </summary>
    <Fact>
    Public Sub CancelledRowSaveRollsBackAndReportsCancel()
        Dim f As New Fixture
        Dim row = f.AddRow(1, "Bern")
        f.Manager.BindData(New IRow() {row})
        ' The cancel handler is attached through IRowEvents after BindData. It sets e.Cancel on
        ' every update attempt of this row.
        AddHandler CType(row, IRowEvents).OnRowUpdating, Sub(s, e) e.Cancel = True
        f.TxtName.Text = "Basel"
        Dim cancel As Boolean
        f.Manager.UpdateRow(cancel)
        Assert.True(cancel)
        ' The fixture's log is compared as a whole string, so any extra or missing step recorded
        ' during the cancelled save fails the test.
        Assert.Equal("BR", f.Log)
        Assert.Equal({"Bern", "Bern"}, {CStr(row("NAME")), f.TxtName.Text})
    End Sub

    <Fact>
    Public Sub RebindingDetachesThePreviousRow()
        Dim f As New Fixture
        Dim first = f.AddRow(1, "Bern"), second = f.AddRow(2, "Chur")
        f.Manager.BindData(New IRow() {first})
        ' The second BindData replaces the first row. From then on, edits in the text box go only
        ' to the second row.
        f.Manager.BindData(New IRow() {second})
        f.TxtName.Text = "Thun"
        Assert.Equal({"Bern", "Thun"}, {CStr(first("NAME")), CStr(second("NAME"))})
        ' ValueUpdated is raised on the detached row. The text box keeping "Thun" shows that the
        ' first row no longer pushes its values to the control.
        first("NAME") = "Biel" : first.ValueUpdated()
        Assert.Equal("Thun", f.TxtName.Text)
    End Sub

    <Fact>
    Public Sub UnreadableColumnShowsTheNullValueAndMissingBindersFailCreation()
        ' Two extra managers are added. "other" has a binders table with one binder from txtNope
        ' to column NOPE with null_value "?". "broken" names the same Manager class but has no
        ' control_binders_node attribute.
        Dim f As New Fixture(more:="<other " & Fixture.B & "class_name=""Welvoto.Topoforms.Engine.Binding.Manager"" control_binders_node=""b"">" &
            "<b assembly_name=""WelvotoTopoformsEngine"" class_name=""Welvoto.Topoforms.Engine.Collection.Hashtable"">" &
            Fixture.Binder("txtNope", "binding_field_name=""NOPE"" property_name=""Text"" null_value=""?""") & "</b></other><broken " & Fixture.B &
            "class_name=""Welvoto.Topoforms.Engine.Binding.Manager""/>")
        Dim nope As New TextBox With {.Name = "txtNope"}
        f.Form.Controls.Add(nope)
        ' The row only carries ID and NAME from AddRow, so the NOPE binder reads nothing and the
        ' box must show the null_value "?" instead.
        f.CreateManager(f.Doc.DocumentElement("manager")("other")).BindData(New IRow() {f.AddRow(1, "Bern")})
        Assert.Equal("?", nope.Text)

        ' Creating the manager from the element without control_binders_node must fail with
        ' AppException and this exact French message.
        Dim ex = Assert.Throws(Of AppException)(Sub() f.CreateManager(f.Doc.DocumentElement("manager")("broken")))
        Assert.Equal("Impossible de créer le gestionnaire de liaison.", ex.Message)
    End Sub

    <Fact>
    Public Sub ValidationSkipsCleanRowsAndDisabledControlsAndKeepsCallerParams()
        Dim f As New Fixture
        Dim row = f.AddRow(1, "Bern")
        f.Manager.BindData(New IRow() {row})
        ' A freshly bound, unchanged row passes validation, which is reported as Nothing.
        Assert.Null(f.Manager.GetInfoRow("IsValid", True))
        f.TxtName.Text = ""
        ' Once the text is emptied, the message names the field caption "Nom" and the null-value
        ' reason. The extra "silent" argument passed through ParamArray does not change it.
        Assert.Equal("Nom n'est pas valide (valeur nulle)", f.Manager.GetInfoRow("IsValid", True, "silent"))
        f.TxtName.Enabled = False
        ' The same empty field on a disabled control is skipped, so validation returns Nothing
        ' again.
        Assert.Null(f.Manager.GetInfoRow("IsValid", True))
    End Sub

    <Fact>
    Public Sub DataSenderWithoutReceiversRefusesToBind()
        ' data_sender_node points at a DataSender element that lists no receivers. The failure
        ' comes at BindData, not at creation.
        Dim f As New Fixture("data_sender_node=""sender""", "<sender " & Fixture.B & "class_name=""Welvoto.Topoforms.Engine.Binding.DataSender""/>")
        Dim ex = Assert.Throws(Of AppSenderException)(Sub() f.Manager.BindData(New IRow() {f.AddRow(1, "Bern")}))
        Assert.Equal("Aucun destinataire n'est défini pour l'envoi des données.", ex.Message)
    End Sub
End Class
