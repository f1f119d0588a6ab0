Imports B = Welvoto.Topoforms.Engine.Control.Button.BehaviourType

''' <summary>Buttons whose data sender leads to the form (a probe here): each behaviour and its
''' confirmations, validation and row creation.</summary>
Public Class ButtonTests
    ''' <summary>
    ''' A RelationInterpretor element on relation PC. Callers append a direction attribute and use
    ''' it as the create_row_node child element.
    ''' </summary>
    Private Const Rel As String = "assembly_name=""WelvotoTopoformsEngineData"" class_name=""Welvoto.Topoforms.Engine.Tool.RelationInterpretor"" relation_name=""PC"" "

    Private m_host As HostForm
    ''' <summary>
    ''' Every button's data sender delivers to this probe, so its Calls list is what each test
    ''' asserts on.
    ''' </summary>
    Private m_probe As New Probe
    ''' <summary>
    ''' Stands in for App.InfoMsgBox. It returns Answer to every question and records each message
    ''' shown.
    ''' </summary>
    Private m_user As New Answers
    ''' <summary>
    ''' A running counter so every button built in one test gets a distinct name, for example btn1,
    ''' btn2, btn3.
    ''' </summary>
    Private m_count As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test, so host, probe, answers and counter start fresh
    ''' every time.
    ''' </summary>
    Public Sub New()
        m_host = NewHost()
        ' Registers the probe under the name "form", which Sender("ds", "form") in Click refers
        ' to.
        Welvoto.Topoforms.Engine.Binding.DataReceiverCollection.AddDataReceiver("form", m_probe)
        App.InfoMsgBox = m_user
        App.CurrentDataChangedState = True
    End Sub

    ''' <summary>
    ''' nodes is spliced into the opening control tag before its closing "&gt;". For example,
    ''' passing create_row_node="cr"&gt;&lt;cr ... direction="child"/ produces &lt;control
    ''' data_sender_node="ds" create_row_node="cr"&gt;&lt;cr .../&gt; followed by the sender
    ''' element.
    ''' </summary>
    Private Function Click(ByVal behaviour As B, ByVal rows As IRow(), Optional ByVal nodes As String = "", Optional ByVal confirm As String = "") As C.Button
        m_count += 1
        Dim btn As New C.Button With {.Name = "btn" & m_count, .Behaviour = behaviour, .ConfirmMessage = confirm}
        BindControl(m_host, btn, "<control data_sender_node=""ds"" " & nodes & ">" & Sender("ds", "form") & "</control>").BindData(rows)
        btn.Click()
        Return btn
    End Function

    <Fact>
    Public Sub OkValidatesSavesAndClosesAndAnInvalidRowIsNotSaved()
        Dim row = Rows(m_host, "PARENT", "ID = 1")
        Click(B.OK, row)
        ' OK runs validation, then the save, then an unbind. The transaction argument is logged as
        ' its integer value.
        Assert.Equal({"GetInfoRow:IsValid", "UpdateRow", "UnbindData:2"}, m_probe.Calls)
        m_probe.Calls.Clear()
        ' A non-Nothing result from GetInfoRow counts as invalid. Update then stops after
        ' validation and shows this text to the user.
        m_probe.InvalidMessage = "NAME manque"
        Click(B.Update, row)
        Assert.Equal({"GetInfoRow:IsValid"}, m_probe.Calls)
        Assert.StartsWith("NAME manque", m_user.Shown.Single())
    End Sub

    <Fact>
    Public Sub CancelHideAndUndoLeaveOrRefreshTheRows()
        Dim row = Rows(m_host, "PARENT", "ID = 1")
        Click(B.Cancel, row)
        Click(B.Undo, row)
        m_user.Answer = DialogResult.Cancel
        Click(B.Hide, row, confirm:="Quitter ?")
        ' Together the three clicks log exactly these calls in this order. Hide's confirmation,
        ' answered Cancel, is the only message shown.
        Assert.Equal({"RefreshRow", "UnbindData:3", "RefreshRow"}, m_probe.Calls)
        Assert.Equal("Quitter ?", m_user.Shown.Single())
    End Sub

    <Fact>
    Public Sub DeleteAsksForConfirmationFirst()
        Dim row = Rows(m_host, "PARENT", "ID = 2")
        m_user.Answer = DialogResult.Cancel
        Click(B.Delete, row, confirm:="Supprimer ?")
        ' Refusing the confirmation leaves the receiver untouched: not even validation is called.
        Assert.Empty(m_probe.Calls)
        m_user.Answer = DialogResult.OK
        Click(B.Delete, row, confirm:="Supprimer ?")
        Assert.Equal({"DeleteRow"}, m_probe.Calls)
    End Sub

    <Fact>
    Public Sub AddCreatesARelatedRowAndBindsItNew()
        Dim parent = Rows(m_host, "PARENT", "ID = 1")
        Click(B.Add, parent, "create_row_node=""cr""><cr " & Rel & "direction=""child""/")
        ' Add creates a CHILD row through the child-direction relation and hands it over with
        ' BindNewData. Its PID is taken from the parent's ID 1.
        Assert.Equal("BindNewData", m_probe.Calls.Single())
        Assert.Equal(1, m_probe.LastRows.Single()("PID"))
    End Sub

    <Fact>
    Public Sub AddAndCopyFromParentCopiesTheParentValuesAndSaves()
        Dim parent = Rows(m_host, "PARENT", "ID = 1")
        parent(0)("FLAG") = "X"
        Click(B.AddAndCopyFromParent, parent, "create_row_node=""cr""><cr " & Rel & "direction=""child""/")
        Dim copy = m_probe.LastRows.Single()
        Assert.Equal("X", copy("FLAG"))
        Assert.NotEqual(DataRowState.Added, CType(copy, DataRow).RowState)   ' saved once
        ' The copy is found again by querying CHILD rows with PID = 1, so it was stored under the
        ' parent.
        Assert.Contains(copy, Rows(m_host, "CHILD", "PID = 1"))
    End Sub

    <Fact>
    Public Sub PropertiesAndSelectParentHandTheRowsToTheChildForm()
        Dim row = Rows(m_host, "CHILD", "CID = '10'")
        Click(B.Properties, row)
        Click(B.SelectParent, row)
        Assert.Equal({"BindData:Properties", "BindData:SelectParent"}, m_probe.Calls)
        ' The exact bound row object is passed on, not a copy.
        Assert.Same(row(0), m_probe.LastRows.Single())
        ' With no rows bound, the button shows the INF_NO_ROW resource text instead of calling the
        ' receiver.
        Click(B.Properties, {})
        Assert.Contains(m_user.Shown, Function(s) s.StartsWith(ControlRes("INF_NO_ROW")))
    End Sub

    <Fact>
    Public Sub SetParentRelatesAndUnSetParentDetachesTheParent()
        Dim child = Rows(m_host, "CHILD", "CID = '10'")
        Click(B.SetParent, child)
        Assert.Same(child(0), m_probe.LastRows.Single())
        Click(B.UnSetParent, child, "create_row_node=""cr""><cr " & Rel & "direction=""parent""/")
        Assert.Equal(DBNull.Value, child(0)("PID"))
        ' SetParent logs SetRelated with the child row. UnSetParent, through the parent-direction
        ' relation, clears PID to DBNull, then unbinds and rebinds with an empty behaviour.
        Assert.Equal({"SetRelated", "UnbindData:0", "BindData:"}, m_probe.Calls)
    End Sub

    <Fact>
    Public Sub OkAndAddSavesAndBindsACopyOfTheRow()
        Dim row = Rows(m_host, "PARENT", "ID = 2")
        row(0)("FLAG") = "Z"
        Click(B.OkAndAdd, row)
        Assert.Equal({"GetInfoRow:IsValid", "UpdateRow", "BindNewData"}, m_probe.Calls)
        Assert.Equal("Z", m_probe.LastRows.Single()("FLAG"))
        ' OkAndAdd saves, then binds a new row carrying FLAG "Z". NotSame shows it is a different
        ' object from the saved row.
        Assert.NotSame(row(0), m_probe.LastRows.Single())
    End Sub
End Class
