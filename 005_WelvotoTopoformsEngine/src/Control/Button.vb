' A Windows Forms button whose click runs one data action, chosen by its Behaviour property,
' against a data receiver built from the button's XML definition. Create reads up to three
' optional reference elements and builds a data sender, a row requester and a row creator from
' them. BindData, BindNewData and UnbindData store the rows the button acts on, mapped through the
' row requester when one exists. OnClick checks its preconditions, asks for confirmation where
' configured, then adds, deletes, validates and saves, commits or rolls back, relinks parent or
' child rows, or hides the form. The wait cursor and App.CancelEvents are held for the whole click
' and restored in Finally, and every error ends as a shown AppException message instead of leaving
' the handler.
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.[Class]
Imports Welvoto.Topoforms.Engine.Binding.Info
Imports Welvoto.Topoforms.Engine.Binding.Events
Imports Welvoto.Topoforms.Engine.Binding.Type
Imports Welvoto.Topoforms.Engine.Tool
Imports Welvoto.Topoforms.Engine.API

Namespace Control
''' <summary>
''' The toolbox shows the standard Windows Forms Button bitmap for this control.
''' </summary>
<System.Drawing.ToolboxBitmapAttribute(GetType(System.Windows.Forms.Button))> _
Public Class Button : Inherits System.Windows.Forms.Button : Implements IButton

    ''' <summary>
    ''' Owner passed to Create; Workspace and BindingClass read it through IDataObject and IClass.
    ''' </summary>
    Protected m_pParent As IObject
    ''' <summary>
    ''' Definition element kept so error messages raised from OnClick can point at this button's
    ''' XML, and as the Identifier fallback.
    ''' </summary>
    Protected m_pXmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Looked up by Identifier and Attribute; created empty in the constructor so those lookups
    ''' never meet a null table.
    ''' </summary>
    Protected m_pAttributes As Hashtable
    Protected m_bAlwaysDisabled As Boolean = False

    ''' <summary>
    ''' Receiver of every action OnClick performs; stays Nothing when no data_sender_node is given,
    ''' which only the None behaviour tolerates.
    ''' </summary>
    Protected m_pDataSender As IDataReceiver = Nothing
    ''' <summary>
    ''' When set, each bind call replaces the incoming rows with the rows this object derives from
    ''' the first incoming row.
    ''' </summary>
    Protected m_pRowRequest As IRowRequest
    ''' <summary>
    ''' Row creator for the Add and AddAndCopyFromParent behaviours; its direction and relation_name
    ''' attributes also drive Delete and UnSetParent.
    ''' </summary>
    Protected m_pRowCreate As IRowRequest

    ''' <summary>
    ''' Rows the button acts on; kept as an empty array rather than Nothing after Create and
    ''' UnbindData, so Length checks are valid. Several behaviours index element 0 and need at least
    ''' one row.
    ''' </summary>
    Protected m_pRows() As IRow
    ''' <summary>
    ''' Selects the branch OnClick runs; None makes the click a rebind of the current rows.
    ''' </summary>
    Protected m_behaviour As BehaviourType = BehaviourType.None

    ''' <summary>
    ''' The numeric values have gaps and are what a stored Behaviour setting holds, so existing
    ''' members must keep their numbers when members are added.
    ''' </summary>
    Public Enum BehaviourType
        None = 0
        Undo = 2
        Cancel = 3
        Update = 4
        OK = 5
        Add = 6
        Delete = 7
        RebindAndHide = 9
        Recovery = 10
        SelectParent = 11
        SetParent = 12
        SetParentAndHide = 13
        UnSetParent = 14
        Properties = 15
        Hide = 16
        UpdateAndHide = 17
        OkAndAdd = 18
        UpdateAndBind = 19
        AddAndCopyFromParent = 20

    End Enum

    ''' <summary>
    ''' Non-empty text turns on an OK/Cancel prompt before the action; Cancel ends the click with
    ''' nothing changed.
    ''' </summary>
    Protected m_ConfirmMessage As String = String.Empty
    ''' <summary>
    ''' Shown after the action only when the confirmation prompt was actually displayed and
    ''' accepted.
    ''' </summary>
    Protected m_InfoMessage As String = String.Empty

    Public Sub New()


        m_pAttributes = New Hashtable

    End Sub

    ''' <summary>
    ''' The three factory calls run before the row list is reset, and each passes Me as owner to the
    ''' object it builds. Each reference tag is optional; a missing one leaves its field Nothing.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement

        With New XML(XMLElement)

            CreateDataSender(.LoadReferenceTag("data_sender_node", False, False, True))
            CreateRequestRow(.LoadReferenceTag("request_row_node", False, False, True))
            CreateCreateRow(.LoadReferenceTag("create_row_node", False, False, True))

        End With


        ' ReDim to -1 gives a zero-length array, the "no rows" state the rest of the class tests
        ' with Length.
        ReDim m_pRows(-1)

    End Sub

    Public Sub Destroy() Implements IObject.Destroy

        ' Passing Nothing takes UnbindData's clearing path, leaving the button with no bound rows.
        UnbindData(Nothing, transactionAction.None)

    End Sub

    ''' <summary>
    ''' Lookup order is the "identifier" attribute, then "name", then the XML element name. An
    ''' element named button with neither attribute therefore gives "button".
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get

            If m_pAttributes.Contains("identifier") Then

                Return CType(m_pAttributes("identifier"), String)

            ElseIf m_pAttributes.Contains("name") Then

                Return CType(m_pAttributes("name"), String)

            Else

                Return m_pXmlElement.Name

            End If

        End Get
    End Property

    ''' <summary>
    ''' Any failure during the lookup also yields the default, so callers never see an exception
    ''' from this property.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get

            Try

                If m_pAttributes.Contains(Name) = False Then Return [default]

                Return m_pAttributes(Name)

            Catch

                Return [default]

            End Try

        End Get
    End Property

    Public Overridable ReadOnly Property Workspace() As IWorkspace Implements IButton.Workspace
        Get

            ' A parent that is not an IDataObject gives Nothing instead of a cast error.
            If m_pParent Is Nothing OrElse TypeOf m_pParent Is IDataObject = False Then Return Nothing

            Return CType(m_pParent, IDataObject).Workspace

        End Get
    End Property


    ''' <summary>
    ''' pRows must not be Nothing, because Length is read first. An empty array leaves the current
    ''' rows untouched and only re-enables the button for Add or None, so a user can still start a
    ''' new record with nothing bound. With a row requester, only pRows(0) is used to derive the
    ''' stored rows.
    ''' </summary>
    Public Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements IButton.BindData

        If pRows.Length = 0 Then

            If Me.IsBehaviour(BehaviourType.Add) Or Me.IsBehaviour(BehaviourType.None) Then Me.Enabled = True
            Return Nothing

        End If

        If m_pRowRequest Is Nothing = False Then

            m_pRows = m_pRowRequest.GetRows(pRows(0))

        Else

            m_pRows = pRows

        End If

    End Function


    ''' <summary>
    ''' Same storing rules as BindData: an empty array only re-enables Add and None buttons, and a
    ''' row requester maps from the first row alone.
    ''' </summary>
    Public Function BindNewData(ByVal pRows() As IRow) As Object Implements IButton.BindNewData

        If pRows.Length = 0 Then

            If IsBehaviour(BehaviourType.Add) Or IsBehaviour(BehaviourType.None) Then Me.Enabled = True
            Return Nothing

        End If

        If m_pRowRequest Is Nothing = False Then

            m_pRows = m_pRowRequest.GetRows(pRows(0))

        Else

            m_pRows = pRows

        End If

    End Function

    ''' <summary>
    ''' Nothing or an empty array clears the bound rows. A non-empty array is stored, or mapped
    ''' through the row requester, exactly as in BindData, so unbinding with rows leaves the button
    ''' bound to them.
    ''' </summary>
    Public Overridable Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As transactionAction) Implements IButton.UnbindData


        If pRows Is Nothing OrElse pRows.Length = 0 Then

            ReDim m_pRows(-1)

        Else

            If m_pRowRequest Is Nothing = False Then

                m_pRows = m_pRowRequest.GetRows(pRows(0))

            ElseIf pRows.Length > 0 Then

                m_pRows = pRows

            Else

                ReDim m_pRows(-1)

            End If

        End If
    End Sub

    ''' <summary>
    ''' Empty body; row edits started by this button go through m_pDataSender inside OnClick
    ''' instead.
    ''' </summary>
    Public Sub UpdateRow(ByRef cancel As Boolean) Implements IButton.UpdateRow


    End Sub


    Public Overridable Sub UndoRow() Implements IButton.UndoRow

    End Sub

    Public Sub AddRow() Implements IButton.AddRow

    End Sub

    Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements IButton.CopyRow

    End Sub

    Public Sub DeleteRow(ByRef cancel As Boolean) Implements IButton.DeleteRow

    End Sub

    Public Overridable Sub RefreshRow() Implements IButton.RefreshRow

    End Sub

    ''' <summary>
    ''' Returns Nothing for every name and leaves propagate unchanged. OnClick treats a Nothing
    ''' answer to an "IsValid" query as "no validation message".
    ''' </summary>
    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IButton.GetInfoRow

        Return Nothing

    End Function

    Public Sub Locate() Implements IButton.Locate

    End Sub

    Public Sub AddToSelection() Implements IButton.AddToSelection

    End Sub

    Public Sub SetRelated(ByVal relatedRow As IRow) Implements IButton.SetRelated

    End Sub

    ''' <summary>
    ''' Returns the field itself, so callers share the same array that OnClick indexes.
    ''' </summary>
    Public Function GetBindedRows() As IRow() Implements IButton.GetBindedRows

        Return m_pRows

    End Function

    ''' <summary>
    ''' Lets code trigger the button through the same OnClick path as a user click, including the
    ''' Click event raised at its end.
    ''' </summary>
    Public Sub [Click]() Implements IButton.Click

        Dim e As New System.EventArgs
        Me.OnClick(e)

    End Sub

    ''' <summary>
    ''' Empty here; OnClick calls Reset on the previously clicked button before this button becomes
    ''' LastButtonClicked.
    ''' </summary>
    Public Overridable Sub Reset() Implements IButton.Reset

    End Sub

    ''' <summary>
    ''' Only stored and returned; no code in this class reads it.
    ''' </summary>
    Public Property AlwaysDisabled() As Boolean Implements IButton.AlwaysDisabled
        Get
            Return Me.m_bAlwaysDisabled
        End Get
        Set(ByVal Value As Boolean)

            m_bAlwaysDisabled = Value

        End Set
    End Property

    <System.ComponentModel.Category("TopoForms"), System.ComponentModel.Description("Behaviour")> _
    Public Property Behaviour() As BehaviourType
        Get
            Return m_behaviour
        End Get
        Set(ByVal Value As BehaviourType)
            m_behaviour = Value
        End Set
    End Property

    <System.ComponentModel.Description("Confirmation Message"), System.ComponentModel.Category("TopoForms")> _
    Public Property ConfirmMessage() As String
        Get
            Return Me.m_ConfirmMessage
        End Get
        Set(ByVal Value As String)
            Me.m_ConfirmMessage = Value
        End Set
    End Property

    <System.ComponentModel.Category("TopoForms")> _
    <System.ComponentModel.Description("Info message")> _
    Public Property InfoMessage() As String
        Get
            Return Me.m_InfoMessage
        End Get
        Set(ByVal Value As String)
            Me.m_InfoMessage = Value
        End Set
    End Property


    ''' <summary>
    ''' Plain equality test against the current Behaviour; both branches give the same result,
    ''' including for None.
    ''' </summary>
    Public Function IsBehaviour(ByVal behaviourToTest As BehaviourType) As Boolean
        If behaviourToTest = BehaviourType.None Then
            Return Me.Behaviour = BehaviourType.None
        Else
            Return Me.Behaviour = behaviourToTest

        End If

    End Function


    ''' <summary>
    ''' Every exit passes through Finally, which restores App.CancelEvents and the cursor. The Click
    ''' event is raised at the end or just before an early exit on a refused confirmation. Exits for
    ''' open child forms in OkAndAdd and UpdateAndBind, and for sender exceptions in Properties and
    ''' SelectParent, leave without raising it. DeleteSilent is the ByRef cancel flag handed to the
    ''' sender's DeleteRow and UpdateRow.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Dim DeleteSilent As Boolean = False

        Try
            ' And evaluates both sides, which is harmless here. Only None may run without a
            ' sender; every other branch calls m_pDataSender directly. The %0 placeholder in the
            ' message becomes this control's Name.
            If m_pDataSender Is Nothing And Behaviour <> BehaviourType.None Then
                Throw New AppSenderException(ResMan.GetString("ERR_NO_DATASENDER_").Replace("%0", Me.Name), m_pXmlElement)
            End If

            Cursor.Current = Cursors.WaitCursor

            ' Raised for the whole click so other event handlers can see an action is in progress;
            ' Finally lowers it on every exit path.
            App.CancelEvents = True

            ' If the same button is clicked twice in a row, it resets itself before becoming
            ' LastButtonClicked again.
            If LastButtonClicked Is Nothing = False Then LastButtonClicked.Reset()

            LastButtonClicked = Me


            ' Snapshot taken before any branch acts, so the confirm, validation and
            ' commit-or-rollback decisions reflect the state at the moment of the click. Changes
            ' made during the click do not alter them.
            Dim bDataChanged As Boolean = App.CurrentDataChangedState

            Dim bInteracted As Boolean = False


            Select Case Behaviour

                Case BehaviourType.Add
                    ' New rows may only be started while this form owns no child forms.
                    If Me.FindForm.OwnedForms Is Nothing OrElse Me.FindForm.OwnedForms.Length = 0 Then

                        If m_pRowCreate Is Nothing = False Then


                            ' Set before creating the row, so anything the creator or sender opens
                            ' can find this form as its parent.
                            App.ParentForm = Me.FindForm

                            Dim pNewRow As IRow

                            ' With no bound row, the creator gets Nothing. Otherwise it gets the
                            ' first bound row, which is also marked Dirty.
                            If m_pRows.Length = 0 Then
                                pNewRow = m_pRowCreate.CreateRow(Nothing)
                            Else
                                pNewRow = m_pRowCreate.CreateRow(m_pRows(0))
                                m_pRows(0).Dirty = True
                            End If

                            If pNewRow Is Nothing Then Throw New AppException(ResMan.GetString("ERR_CREATE_ROW"), m_pXmlElement, MessageBoxIcon.Asterisk)

                            ' The new row goes to the sender as a one-element array through
                            ' BindNewData, not BindData.
                            m_pDataSender.BindNewData(New IRow() {pNewRow})


                        Else

                            ' Without a row creator, the sender creates the new row itself.
                            m_pDataSender.AddRow()

                        End If

                    Else

                        Throw New AppException(ResMan.GetString("INFO_CLOSE_CHILDFIRSTADD"), MessageBoxIcon.Asterisk)

                    End If

                    ' Runs after either Add path, but is skipped when one of the throws above
                    ' fires.
                    App.ShowTrace(ResMan.GetString("ERR_LOAD_FORM"))

                Case BehaviourType.Cancel
                    ' Reads OwnedForms.Length without the Nothing test used by Add and Delete.
                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If

                    ' Refresh runs before the transaction is closed.
                    m_pDataSender.RefreshRow()
                    If bDataChanged Then
                        ' The transaction code depends only on the snapshot taken at the start:
                        ' Rollback if data had changed then, Commit otherwise.
                        m_pDataSender.UnbindData(Nothing, transactionAction.Rollback)
                    Else
                        m_pDataSender.UnbindData(Nothing, transactionAction.Commit)
                    End If

                Case BehaviourType.Delete

                    If Me.FindForm.OwnedForms Is Nothing OrElse Me.FindForm.OwnedForms.Length = 0 Then


                        If m_ConfirmMessage.Length > 0 Then
                            bInteracted = True
                            If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                                Cursor.Current = Cursors.Default
                                MyBase.OnClick(e)
                                Exit Sub
                            End If
                        End If

                        If m_pRowCreate Is Nothing = False Then

                            ' Direction is compared case-insensitively here, unlike UnSetParent. A
                            ' value other than parent or child does nothing. These paths need at
                            ' least one bound row.
                            If LCase(m_pRowCreate.Attribute("direction")) = "parent" Then

                                Dim pParentRow As IRow = m_pRows(0).GetParentRow(m_pRowCreate.Attribute("relation_name"))

                                If pParentRow Is Nothing Then

                                    Throw New AppException(ResMan.GetString("INF_PARENT_NOTEXIST").Replace("%0", m_pRowCreate.Attribute("relation_name")), m_pXmlElement, MessageBoxIcon.Asterisk)

                                End If

                                ' The bound row is detached from the relation before its parent
                                ' row is deleted.
                                m_pRows(0).SetParent(Nothing, m_pRowCreate.Attribute("relation_name"))

                                pParentRow.Delete()

                                ' Unbinding and then rebinding the same rows makes the sender pick
                                ' up the changed relation.
                                m_pDataSender.UnbindData(m_pRows, transactionAction.None)
                                m_pDataSender.BindData(m_pRows)

                            ElseIf LCase(m_pRowCreate.Attribute("direction")) = "child" Then

                                Dim pChildRow As IRow = m_pRows(0).GetChildRow(m_pRowCreate.Attribute("relation_name"))

                                If pChildRow Is Nothing Then

                                    Throw New AppException(ResMan.GetString("INF_CHILD_NOTEXIST").Replace("%0", m_pRowCreate.Attribute("relation_name")), m_pXmlElement, MessageBoxIcon.Asterisk)

                                End If

                                ' The child is detached from the relation first, then deleted.
                                pChildRow.SetParent(Nothing, m_pRowCreate.Attribute("relation_name"))

                                pChildRow.Delete()

                                m_pDataSender.UnbindData(m_pRows, transactionAction.None)
                                m_pDataSender.BindData(m_pRows)

                            End If

                        Else
                            Try

                                ' AppException passes through unchanged. InvalidOperationException
                                ' becomes a "nothing selected" message, and any other failure
                                ' becomes a delete error; all are shown by the outer handlers.
                                m_pDataSender.DeleteRow(DeleteSilent)

                            Catch e1 As AppException
                                Throw e1
                            Catch ex As InvalidOperationException
                                Throw New AppException(ex, ResMan.GetString("INF_NOTHING_SELECTED"), MessageBoxIcon.Asterisk)
                            Catch ex As Exception
                                Throw New AppException(ex, ResMan.GetString("ERR_DELETE_ROW"), MessageBoxIcon.Asterisk)
                            End Try

                        End If

                    Else

                        Throw New AppException(ResMan.GetString("INFO_CLOSE_CHILDFIRSTADD"), MessageBoxIcon.Asterisk)

                    End If

                Case BehaviourType.Hide

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    ' Same flow as Cancel without RefreshRow: confirm only when data had changed,
                    ' then roll back if it had and commit otherwise.
                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If

                    If bDataChanged Then
                        m_pDataSender.UnbindData(Nothing, transactionAction.Rollback)
                    Else
                        m_pDataSender.UnbindData(Nothing, transactionAction.Commit)
                    End If

                Case BehaviourType.None

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    ' None is the one behaviour allowed past the sender check without a sender, so
                    ' it must test for one here.
                    If m_pDataSender Is Nothing = False Then

                        m_pDataSender.UnbindData(m_pRows, transactionAction.None)

                        ' Unbinding then rebinding the current rows refreshes the sender's display
                        ' of them.
                        m_pDataSender.BindData(m_pRows, 0)

                    End If

                Case BehaviourType.OK

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If
                    ' update   
                    If bDataChanged Or App.AlwaysValidateOnUpdate Then

                        Dim bSilent As Boolean = True

                        ' Status is Validating while the check runs and goes back to Other before
                        ' the throw when validation fails.
                        App.CurrentFormStatus = App.enumFormStatus.IsValidating

                        Dim Msg As Object = m_pDataSender.GetInfoRow("IsValid", bSilent, Nothing)

                        If Msg Is Nothing = False Then

                            App.CurrentFormStatus = App.enumFormStatus.Other

                            ' The sender's message is followed on a new line by the "update not
                            ' done" text.
                            Dim sMsg As String = Msg + vbCrLf + ResMan.GetString("INF_UPDATE_NOTDONE")

                            Throw New AppException(sMsg, MessageBoxIcon.Exclamation)

                        End If

                    End If

                    ' Status is IsSaving even when validation was skipped.
                    App.CurrentFormStatus = App.enumFormStatus.IsSaving

                    m_pDataSender.UpdateRow(DeleteSilent)

                    ' Commits only when the sender left the ByRef cancel flag False after
                    ' UpdateRow.
                    If DeleteSilent = False Then m_pDataSender.UnbindData(Nothing, transactionAction.Commit)

                Case BehaviourType.OkAndAdd

                    ' Here the confirmation comes before the child-form check, the reverse of OK
                    ' and Update.
                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        ' Informs the user and leaves instead of throwing, so InfoMessage is not
                        ' shown and Click is not raised.
                        App.InfoMsgBox.Show(ResMan.GetString("INF_CLOSE_CHILDFIRST"), ResMan.GetString("INF_OK_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                        Exit Sub

                    Else

                        If bDataChanged Or App.AlwaysValidateOnUpdate Then

                            Dim bSilent As Boolean = True

                            Dim Msg As Object = m_pDataSender.GetInfoRow("IsValid", bSilent, Nothing)

                            If Msg Is Nothing = False Then

                                Dim sMsg As String = Msg + vbCrLf + ResMan.GetString("INF_UPDATE_NOTDONE")

                                ' A validation failure is shown, not thrown. The save still
                                ' proceeds unless the sender set bSilent to False, which started
                                ' as True and was passed ByRef.
                                App.InfoMsgBox.Show(sMsg, ResMan.GetString("INF_NOTVALID_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                                If bSilent = False Then Exit Sub

                            End If

                        End If

                        m_pDataSender.UpdateRow(DeleteSilent)

                        ' Needs at least one bound row. The new row comes from the first row's
                        ' table and copies its values before being bound as new data, so the user
                        ' continues from a copy of the just-saved record.
                        Dim pNewRow As IRow = m_pRows(0).Table.AddNewRow()

                        pNewRow.CopyItemValue(m_pRows(0), False)

                        m_pDataSender.BindNewData(New IRow() {pNewRow})

                    End If

                Case BehaviourType.UpdateAndBind

                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        App.InfoMsgBox.Show(ResMan.GetString("INF_CLOSE_CHILDFIRST"), ResMan.GetString("INF_OK_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                        Exit Sub

                    Else

                        If bDataChanged Or App.AlwaysValidateOnUpdate Then

                            Dim bSilent As Boolean = True

                            ' Same validation and bSilent rule as OkAndAdd.
                            Dim Msg As Object = m_pDataSender.GetInfoRow("IsValid", bSilent, Nothing)

                            If Msg Is Nothing = False Then

                                Dim sMsg As String = Msg + vbCrLf + ResMan.GetString("INF_UPDATE_NOTDONE")

                                App.InfoMsgBox.Show(sMsg, ResMan.GetString("INF_NOTVALID_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                                If bSilent = False Then Exit Sub

                            End If

                        End If

                        m_pDataSender.UpdateRow(DeleteSilent)


                        ' Rebinding the same rows after the save refreshes the sender instead of
                        ' opening a new row.
                        m_pDataSender.BindData(m_pRows)


                    End If

                Case BehaviourType.Properties
                    ' At least one bound row is required before the properties view is opened.
                    If m_pRows.Length = 0 Then
                        Throw New AppException(ResMan.GetString("INF_NO_ROW"), MessageBoxIcon.Asterisk)
                    Else
                        App.ParentForm = Me.FindForm
                        Try



                            ' The behaviour's name, "Properties", is passed as the bind mode.
                            m_pDataSender.BindData(m_pRows, Me.Behaviour.ToString)

                        Catch ex As AppSenderException
                            ' A sender error is shown here and the click ends; Finally still
                            ' restores state.
                            ex.ShowMsg()
                            Exit Sub
                        Catch ex As AppException
                            Throw ex
                        Catch ex As Exception
                            Throw New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"), MessageBoxIcon.Asterisk)
                        End Try

                        App.ShowTrace(ResMan.GetString("ERR_LOAD_FORM"))

                    End If

                Case BehaviourType.RebindAndHide

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    ' Binds with an empty mode, then always rolls back, regardless of the
                    ' data-changed snapshot.
                    m_pDataSender.BindData(m_pRows, "")

                    m_pDataSender.UnbindData(Nothing, transactionAction.Rollback)

                Case BehaviourType.Recovery

                    Dim msgConfirm As String = String.Empty

                    ' Without changes at click start, Recovery does nothing. With changes, it
                    ' requires no child forms, confirms, then refreshes the row.
                    If bDataChanged = True Then

                        If Me.FindForm.OwnedForms.Length > 0 Then


                            Throw New AppException(ResMan.GetString("INF_RECOVERY_CHILDFIRST"), MessageBoxIcon.Asterisk)

                        End If

                        If m_ConfirmMessage.Length > 0 Then
                            bInteracted = True
                            If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                                Cursor.Current = Cursors.Default
                                MyBase.OnClick(e)
                                Exit Sub
                            End If
                        End If

                        m_pDataSender.RefreshRow()

                    End If



                Case BehaviourType.SelectParent

                    If m_pRows.Length = 0 Then

                        Throw New AppException(ResMan.GetString("INF_NO_ROW"), MessageBoxIcon.Asterisk)

                    Else
                        Try



                            App.ParentForm = Me.FindForm

                            ' Same flow as Properties, with "SelectParent" as the bind mode.
                            m_pDataSender.BindData(m_pRows, Me.Behaviour.ToString)


                        Catch ex As AppSenderException

                            ex.ShowMsg()

                            Exit Sub

                        Catch ex As AppException

                            Throw ex

                        Catch ex As Exception

                            Throw New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"), MessageBoxIcon.Asterisk)

                        End Try

                        App.ShowTrace(ResMan.GetString("ERR_LOAD_FORM"))

                    End If


                Case BehaviourType.SetParent

                    ' Needs at least one bound row; the first one is handed to the sender as the
                    ' related row.
                    m_pDataSender.SetRelated(m_pRows(0))

                Case BehaviourType.SetParentAndHide

                    m_pDataSender.SetRelated(m_pRows(0))


                    ' Ownership is dropped only when this form is the owner's single owned form.
                    ' That keeps the hidden form out of the owner's OwnedForms, which the
                    ' child-form checks in OnClick read.
                    If Me.FindForm.Owner Is Nothing = False AndAlso Me.FindForm.Owner.OwnedForms.Length = 1 AndAlso Me.FindForm.Owner.OwnedForms(0) Is Me.FindForm Then
                        Me.FindForm.Owner.RemoveOwnedForm(Me.FindForm)
                    End If



                    ' The form is hidden only when the button sits inside a parent control.
                    If Me.Parent Is Nothing = False Then Me.FindForm.Hide()


                Case BehaviourType.Undo

                    m_pDataSender.RefreshRow()

                Case BehaviourType.UnSetParent

                    If m_pRowCreate Is Nothing = False Then

                        ' Compared exactly, without LCase, so any value other than "parent",
                        ' including "Parent", takes the child path below.
                        If m_pRowCreate.Attribute("direction") = "parent" Then

                            Dim pParentRow As IRow = m_pRows(0).GetParentRow(m_pRowCreate.Attribute("relation_name"))

                            If pParentRow Is Nothing Then

                                ' The confirmation is asked only after the parent row is known to
                                ' exist.
                                Throw New AppException(ResMan.GetString("INF_PARENT_NOTEXIST").Replace("%0", m_pRowCreate.Attribute("relation_name")), MessageBoxIcon.Asterisk)

                            ElseIf m_ConfirmMessage.Length > 0 Then
                                bInteracted = True
                                If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                                    Cursor.Current = Cursors.Default
                                    MyBase.OnClick(e)
                                    Exit Sub
                                End If
                            End If

                            ' Only the link is removed; unlike Delete, the parent row itself is
                            ' kept.
                            m_pRows(0).SetParent(Nothing, m_pRowCreate.Attribute("relation_name"))

                            m_pDataSender.UnbindData(m_pRows, transactionAction.None)
                            m_pDataSender.BindData(m_pRows)

                        Else

                            Dim pChildRow As IRow = m_pRows(0).GetChildRow(m_pRowCreate.Attribute("relation_name"))

                            If pChildRow Is Nothing Then

                                Throw New AppException(ResMan.GetString("INF_CHILD_NOTEXIST").Replace("%0", m_pRowCreate.Attribute("relation_name")), MessageBoxIcon.Asterisk)

                            ElseIf m_ConfirmMessage.Length > 0 Then
                                bInteracted = True
                                If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                                    Cursor.Current = Cursors.Default
                                    MyBase.OnClick(e)
                                    Exit Sub
                                End If
                            End If

                            Dim pRow As IRow = m_pRows(0).GetChildRow(m_pRowCreate.Attribute("relation_name"))

                            pRow.SetParent(Nothing, m_pRowCreate.Attribute("relation_name"))

                            ' The detached child row is updated; the parent path has no matching
                            ' update.
                            pRow.Update(False)

                            m_pDataSender.UnbindData(m_pRows, transactionAction.None)
                            m_pDataSender.BindData(m_pRows)

                        End If

                    End If


                Case BehaviourType.Update

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If


                    ' Status moves to IsValidating for the check and to IsSaving only when
                    ' validation ran and passed. Unlike OK, no commit follows the save.
                    If bDataChanged Or App.AlwaysValidateOnUpdate Then

                        App.CurrentFormStatus = App.enumFormStatus.IsValidating

                        Dim bSilent As Boolean = True

                        Dim Msg As Object = m_pDataSender.GetInfoRow("IsValid", bSilent, Nothing)

                        If Msg Is Nothing = False Then

                            App.CurrentFormStatus = App.enumFormStatus.Other

                            Dim sMsg As String = Msg + vbCrLf + ResMan.GetString("INF_UPDATE_NOTDONE")

                            Throw New AppException(sMsg, MessageBoxIcon.Exclamation)

                        End If

                        App.CurrentFormStatus = App.enumFormStatus.IsSaving

                    End If

                    m_pDataSender.UpdateRow(DeleteSilent)

                Case BehaviourType.UpdateAndHide

                    If Me.FindForm.OwnedForms.Length > 0 Then

                        Throw New AppException(ResMan.GetString("INF_CLOSE_CHILDFIRST"), MessageBoxIcon.Asterisk)

                    End If

                    If m_ConfirmMessage.Length > 0 And bDataChanged Then
                        bInteracted = True
                        If App.InfoMsgBox.Show(m_ConfirmMessage, "Confirmation", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Cancel Then
                            Cursor.Current = Cursors.Default
                            MyBase.OnClick(e)
                            Exit Sub
                        End If
                    End If

                    If bDataChanged Or App.AlwaysValidateOnUpdate Then


                        App.CurrentFormStatus = App.enumFormStatus.IsValidating

                        Dim bSilent As Boolean = True

                        Dim Msg As Object = m_pDataSender.GetInfoRow("IsValid", bSilent, Nothing)

                        If Msg Is Nothing = False Then

                            App.CurrentFormStatus = App.enumFormStatus.Other

                            Dim sMsg As String = Msg + vbCrLf + ResMan.GetString("INF_UPDATE_NOTDONE")

                            Throw New AppException(sMsg, MessageBoxIcon.Exclamation)

                        End If

                        App.CurrentFormStatus = App.enumFormStatus.IsSaving

                    End If

                    ' Saves without a commit, then drops form ownership and hides exactly as
                    ' SetParentAndHide does.
                    m_pDataSender.UpdateRow(DeleteSilent)


                    If Me.FindForm.Owner Is Nothing = False AndAlso Me.FindForm.Owner.OwnedForms.Length = 1 AndAlso Me.FindForm.Owner.OwnedForms(0) Is Me.FindForm Then
                        Me.FindForm.Owner.RemoveOwnedForm(Me.FindForm)
                    End If

                    If Me.Parent Is Nothing = False Then Me.FindForm.Hide()

                Case BehaviourType.AddAndCopyFromParent

                    ' Like Add, but does nothing except the trace when no row creator is
                    ' configured.
                    If Me.FindForm.OwnedForms Is Nothing OrElse Me.FindForm.OwnedForms.Length = 0 Then

                        If m_pRowCreate Is Nothing = False Then

                            App.ParentForm = Me.FindForm

                            Dim pNewRow As IRow

                            If m_pRows.Length = 0 Then
                                pNewRow = m_pRowCreate.CreateRow(Nothing)
                            Else
                                pNewRow = m_pRowCreate.CreateRow(m_pRows(0))
                                m_pRows(0).Dirty = True
                            End If

                            If pNewRow Is Nothing Then Throw New AppException(ResMan.GetString("ERR_CREATE_ROW"), m_pXmlElement, MessageBoxIcon.Asterisk)

                            ' Copies from the first bound row when there is one.
                            If m_pRows.Length > 0 Then pNewRow.CopyParentItemValue(m_pRows(0), False)
                            ' The new row is updated before the sender receives it.
                            pNewRow.Update(False)

                            m_pDataSender.BindNewData(New IRow() {pNewRow})

                        End If


                    Else

                        Throw New AppException(ResMan.GetString("INFO_CLOSE_CHILDFIRSTADD"), MessageBoxIcon.Asterisk)

                    End If

                    App.ShowTrace(ResMan.GetString("ERR_LOAD_FORM"))

            End Select


            ' bInteracted is True only when a confirmation dialog was shown and accepted, because
            ' refusing it leaves the method earlier.
            If m_InfoMessage.Length > 0 And bInteracted Then

                App.InfoMsgBox.Show(m_InfoMessage, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

            End If

        Catch ex As AppException
            ex.ShowMsg()

        Catch ex2 As System.Data.InvalidConstraintException
            ' A constraint violation from the data layer is shown with the foreign-key message.
            Dim ex As New AppException(ex2, ResMan.GetString("ERR_FOREIGN_KEY_CONSTRAINT"))
            ex.ShowMsg()

        Catch ex As Exception

            Dim ex2 As New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))

            ex2.ShowMsg()

        Finally
            App.CancelEvents = False
            Cursor.Current = Cursors.Default
        End Try

        ' Raises the Click event for attached handlers after the behaviour ran, also after a
        ' handled exception.
        MyBase.OnClick(e)


    End Sub


    ''' <summary>
    ''' Builds the sender from the element's assembly_name and class_name, then calls its Create
    ''' with this button as owner. A created object that is not an IDataReceiver fails the CType
    ''' conversion.
    ''' </summary>
    Protected Sub CreateDataSender(ByVal pXMLElement As System.Xml.XmlElement)

        If pXMLElement Is Nothing Then Exit Sub

        With New XML(pXMLElement)

            m_pDataSender = CType(.CreateInstance("assembly_name", "class_name", Nothing), IDataReceiver)

            If m_pDataSender Is Nothing = False Then m_pDataSender.Create(Me, pXMLElement)

        End With

    End Sub

    ''' <summary>
    ''' The requester built here maps an incoming first row to the rows stored by the bind methods.
    ''' </summary>
    Protected Sub CreateRequestRow(ByVal pXMLElement As System.Xml.XmlElement)

        If pXMLElement Is Nothing Then Exit Sub

        With New XML(pXMLElement)

            m_pRowRequest = CType(.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

            If m_pRowRequest Is Nothing = False Then m_pRowRequest.Create(Me, pXMLElement)

        End With

    End Sub

    ''' <summary>
    ''' Built the same way as the other two factory objects, but typed IRowRequest; OnClick uses its
    ''' CreateRow and its direction and relation_name attributes.
    ''' </summary>
    Protected Sub CreateCreateRow(ByVal pXMLElement As System.Xml.XmlElement)

        If pXMLElement Is Nothing Then Exit Sub

        With New XML(pXMLElement)

            m_pRowCreate = CType(.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)

            If m_pRowCreate Is Nothing = False Then m_pRowCreate.Create(Me, pXMLElement)

        End With

    End Sub

    Protected ReadOnly Property BindingClass() As IClass
        Get

            ' Relies on the parent given to Create also being an IClass; the implicit conversion
            ' fails otherwise.
            Return m_pParent

        End Get
    End Property

    Protected ReadOnly Property BindingInfo() As IField
        Get

            ' Delegates to the parent class's binding information, so it needs a parent.
            Return BindingClass.BindingInfo

        End Get
    End Property
End Class
End Namespace
