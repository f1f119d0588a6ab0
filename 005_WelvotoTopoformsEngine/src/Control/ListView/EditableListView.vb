' A ListView subclass that lets users edit bound rows in place: double-clicking a cell in an
' editable column lays a date picker, text box or combo box over the cell, and when that editor
' loses focus the value is written to the cell text and to the row behind the item. ShowCombo
' creates each editor once on the list's parent, or reuses it, and wires it up. Validated or
' SelectedValueChanged hides the editor, and LostFocus runs the matching Exit handler, which
' commits the value. The edited item and column index are shared state, set by OnMouseUp or
' BindNewData before ShowCombo runs. The form's accept and cancel buttons are saved when an editor
' opens and put back when it closes.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding

Namespace Control.ListView
    <ToolboxBitmap(GetType(System.Windows.Forms.ListView))> _
    Public Class EditableListView
        Inherits ListView

        ''' <summary>
        ''' Win32 scroll message codes, checked in WndProc.
        ''' </summary>
        Private Const WM_HSCROLL As Integer = &H114
        Private Const WM_VSCROLL As Integer = &H115

        Private m_pComboBox As System.Windows.Forms.ComboBox()
        ''' <summary>
        ''' Item under edit, set by the OnMouseUp hit test or by BindNewData and read by ShowCombo
        ''' and every Exit handler.
        ''' </summary>
        Private m_pListViewItem As ListItem
        ''' <summary>
        ''' Column index of the edited cell. Index 0 means the item's own Text and higher indexes
        ''' mean subitems; -1 means no editable column was found, and ShowCombo and ExitCombobox
        ''' then do nothing.
        ''' </summary>
        Private m_iSubItemSelected As Short
        Private m_iPosX As Short
        Private m_iPosY As Short

        ''' <summary>
        ''' One map per column from a shown description to its code value, filled when a combo is
        ''' loaded; ExitCombobox looks up the combo text here to get the value it stores in the row.
        ''' </summary>
        Private m_pListCombo As Hashtable()
        ''' <summary>
        ''' True when the last mouse press was the second click of a double click; OnMouseUp opens
        ''' an editor only in that case.
        ''' </summary>
        Private m_bDoubleClick As Boolean = False

        ''' <summary>
        ''' Form buttons saved when an editor opens, so the Exit handlers can put them back after
        ''' the combo path clears them.
        ''' </summary>
        Private m_pAcceptButton As System.Windows.Forms.Control
        Private m_pCancelButton As System.Windows.Forms.Control

        ''' <summary>
        ''' Moving focus to the list on any scroll takes focus from an open editor, which raises its
        ''' LostFocus handler and commits the edit before the cell moves away from under it.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef msg As System.Windows.Forms.Message)
            If (msg.Msg = WM_VSCROLL) Or (msg.Msg = WM_HSCROLL) Then
                Me.Focus()
            End If

            MyBase.WndProc(msg)
        End Sub

        Public Sub New()
            MyBase.New()

            m_pAttributes = New Hashtable
        End Sub

        ''' <summary>
        ''' Only "IsValid" is handled. Items are walked from last to first and columns from right to
        ''' left, and each editable column that has a field_name asks the row to validate its stored
        ''' value. The first failure sets propagate to False and returns a message built from the
        ''' column header text. An empty string means every check passed or the name was not
        ''' recognised.
        ''' </summary>
        Public Overrides Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object
            Dim iLoopItems As Integer
            Dim iLoopColumns As Integer
            Dim pListItem As ListItem
            Dim sMsg As String
            Dim sFieldName As String
            Dim pRow As IRow
            Dim pEditableColumn As EditableColumnHeader
            Select Case name
                Case "IsValid"
                    sMsg = String.Empty
                    For iLoopItems = Items.Count - 1 To 0 Step -1
                        pListItem = Items(iLoopItems)
                        pRow = pListItem.Data

                        For iLoopColumns = Columns.Count - 1 To 0 Step -1
                            ' Plain columns, and editable columns without a field_name, are not
                            ' validated.
                            If TypeOf Columns(iLoopColumns) Is EditableColumnHeader Then
                                pEditableColumn = Columns(iLoopColumns)
                                sFieldName = pEditableColumn.Attribute("field_name")
                                If sFieldName IsNot Nothing Then
                                    If Not pRow.IsValid(sFieldName, pRow(sFieldName), sMsg) Then
                                        propagate = False
                                        ' The validator's message is added in parentheses only
                                        ' when it returned one.
                                        If sMsg = String.Empty Then
                                            Return pEditableColumn.Text & " n'est pas valide."
                                        Else
                                            Return pEditableColumn.Text & " n'est pas valide (" & sMsg & ")"
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    Next

            End Select
            Return String.Empty
        End Function

        ''' <summary>
        ''' Adding the rows between BeginUpdate and EndUpdate makes the list repaint once. The last
        ''' item added becomes the only selection and is scrolled into view. An empty array adds
        ''' nothing, so nothing is selected. The method always returns Nothing.
        ''' </summary>
        Public Overrides Function BindNewData(ByVal pRows As IRow()) As Object
            BeginUpdate()
            Dim pNewListItem As ListItem = Nothing
            Dim pRow As IRow

            For Each pRow In pRows
                pNewListItem = AddItem(pRow, True)
            Next

            EndUpdate()

            If pNewListItem IsNot Nothing Then
                SelectedItems.Clear()
                pNewListItem.Selected = True
                pNewListItem.EnsureVisible()

                ' When exactly one row is added, its first editable cell opens for editing
                ' straight away, as if it had been double-clicked.
                If pRows.Length = 1 Then
                    m_pListViewItem = pNewListItem
                    m_iSubItemSelected = -1
                    Dim iLoopSubItems As Integer
                    ' Finds the first editable column; for example, columns [plain, editable,
                    ' editable] give index 1.
                    For iLoopSubItems = 0 To Columns.Count - 1
                        If TypeOf (Columns(iLoopSubItems)) Is EditableColumnHeader Then
                            m_iSubItemSelected = iLoopSubItems
                            Exit For
                        End If
                    Next
                    If m_iSubItemSelected <> -1 Then
                        Dim pSubItem As ListViewItem.ListViewSubItem = m_pListViewItem.SubItems.Item(m_iSubItemSelected)
                        Dim pRectangle As Rectangle = pSubItem.Bounds
                        ' Passes the left and right x of the cell, which ShowCombo uses for the
                        ' editor's position and width.
                        ShowCombo(pRectangle.X, pRectangle.X + pRectangle.Width)
                        ' Cleared so that a later mouse-up does not treat an earlier double click
                        ' as a new one.
                        m_bDoubleClick = False
                    End If
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Each row whose Dirty flag is set is saved. Then every child row reached through its
        ''' table's child relations is saved, whether or not it changed. Items are walked from last
        ''' to first. AppException passes through unchanged, and any other exception is wrapped in
        ''' one with a generic message. cancel is never set here.
        ''' </summary>
        Public Overrides Sub UpdateRow(ByRef cancel As Boolean)
            Dim iLoopItems As Integer
            Dim pListItem As ListItem
            Dim pRow As IRow
            Dim pChildRow As IRow
            Dim pRelation As IRelation
            Try
                For iLoopItems = Items.Count - 1 To 0 Step -1
                    pListItem = Items(iLoopItems)
                    pRow = pListItem.Data

                    If pRow.Dirty Then
                        pRow.Update(False)
                    End If

                    For Each pRelation In pRow.Table.ChildRelations
                        pChildRow = pRow.GetChildRow(pRelation.Name)
                        If pChildRow IsNot Nothing Then
                            pChildRow.Update(False)
                        End If
                    Next

                    ' `And` does not short-circuit, so the DataRow cast runs for every row; each
                    ' row must be a DataRow or the cast throws and is wrapped below. A row added
                    ' in a transaction loses that flag once the save leaves it Unchanged.
                    If pRow.AddedInTransaction And DirectCast(pRow, System.Data.DataRow).RowState = DataRowState.Unchanged Then
                        pRow.AddedInTransaction = False
                    End If
                Next
            Catch ex As AppException
                Throw ex
            Catch ex As Exception
                Throw New AppException(ex, "Une erreur s'est produite lors de la mise à jour.")
            End Try
        End Sub

        ''' <summary>
        ''' Hiding the combo after a pick moves focus off it, which raises LostFocus and so runs
        ''' ExitCombobox to commit the choice. Errors here are ignored.
        ''' </summary>
        Private Sub SelectedChangedCombobox(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                If TypeOf sender Is System.Windows.Forms.ComboBox Then
                    Dim pComboBox As System.Windows.Forms.ComboBox = sender
                    pComboBox.Visible = False
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Commits a combo edit. The cell always shows the combo text. The row field changes only
        ''' when that text is a key in this column's map; for example, with {"Oui" → 1} the text
        ''' "Oui" stores 1, while typed text that matches no key leaves the row untouched. Errors
        ''' are shown to the user, not rethrown.
        ''' </summary>
        Private Sub ExitCombobox(ByVal sender As Object, ByVal e As System.EventArgs)
            If m_pListViewItem Is Nothing Then
                Exit Sub
            End If
            If m_iSubItemSelected = -1 Then
                Exit Sub
            End If

            If Not TypeOf sender Is System.Windows.Forms.ComboBox Then
                Exit Sub
            End If

            Dim pComboBox As System.Windows.Forms.ComboBox = sender

            Try
                App.CurrentDataChangedState = True

                ' Column 0 is the item's own Text; every other column is a subitem.
                If m_iSubItemSelected = 0 Then
                    m_pListViewItem.Text = pComboBox.Text
                Else
                    Dim pNewSubItem As SubListItem = m_pListViewItem.SubItems.Item(m_iSubItemSelected)
                    pNewSubItem.Text = pComboBox.Text
                End If

                Dim pListItem As IListItem = m_pListViewItem
                Dim pRow As IRow = pListItem.Data

                Dim pEditableColumn As EditableColumnHeader = Columns(m_iSubItemSelected)

                If m_pListCombo(m_iSubItemSelected).Item(pComboBox.Text) IsNot Nothing Then
                    Dim sOldValue As Object = pRow.Item(pEditableColumn.Attribute("field_name"))
                    pRow.Item(pEditableColumn.Attribute("field_name")) = m_pListCombo(m_iSubItemSelected).Item(pComboBox.Text)

                    Dim sMsg As String = String.Empty
                    ' Validation runs after the mapped code has already been written to the row.
                    Dim bValid As Boolean = pRow.IsValid(pEditableColumn.Attribute("field_name"), m_pListCombo(m_iSubItemSelected).Item(pComboBox.Text), sMsg)
                    If Not bValid Then
                        Dim sErr As String = sMsg & vbCrLf & ResMan.GetString("INF_UPDATE_NOTDONE")
                        App.InfoMsgBox.Show(sErr, ResMan.GetString("INF_NOTVALID_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                        ' An invalid code is replaced by DBNull and saved, but the cell keeps the
                        ' description that was picked.
                        pRow.Item(pEditableColumn.Attribute("field_name")) = DBNull.Value
                        pRow.Update(False)
                    Else
                        pRow.Update(False)
                    End If
                End If

            Catch ex As Exception
                pComboBox.Visible = False
                Dim pAppEx As New AppException(ex, "Une erreur s'est produite lors de la fermeture de la liste déroulante")
                pAppEx.ShowMsg()
            Finally
                pComboBox.Visible = False
                ' FindForm is Nothing when the list is not on a form; the buttons are then left as
                ' they are.
                If Me.FindForm IsNot Nothing Then
                    Me.FindForm.AcceptButton = m_pAcceptButton
                    Me.FindForm.CancelButton = m_pCancelButton
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Hides the picker once it validates, which moves focus away and runs ExitDatePicker.
        ''' </summary>
        Private Sub ValidatedDatePicker(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                If TypeOf sender Is DateTimePicker Then
                    Dim pDateTimePicker As DateTimePicker = sender
                    pDateTimePicker.Visible = False
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Commits a date edit. A checked picker stores its date as a culture short-date string in
        ''' both the cell and the row. An unchecked picker shows an empty cell and stores DBNull. No
        ''' validation is done, and exceptions propagate after the Finally block hides the picker.
        ''' </summary>
        Private Sub ExitDatePicker(ByVal sender As Object, ByVal e As System.EventArgs)
            If m_pListViewItem Is Nothing Then
                Exit Sub
            End If

            If Not TypeOf sender Is DateTimePicker Then
                Exit Sub
            End If

            Dim pDateTimePicker As DateTimePicker = sender

            Try
                Dim sValue As String = String.Empty
                If pDateTimePicker.Checked Then
                    sValue = pDateTimePicker.Value.ToShortDateString
                End If

                App.CurrentDataChangedState = True

                If m_iSubItemSelected = 0 Then
                    m_pListViewItem.Text = sValue
                Else
                    Dim pNewSubItem As SubListItem = m_pListViewItem.SubItems.Item(m_iSubItemSelected)
                    pNewSubItem.Text = sValue
                End If

                Dim pListItem As IListItem = m_pListViewItem
                Dim pRow As IRow = pListItem.Data

                Dim pEditableColumn As EditableColumnHeader = Columns(m_iSubItemSelected)


                If pDateTimePicker.Checked Then
                    ' The row receives the date as text, not as a Date value.
                    pRow.Item(pEditableColumn.Attribute("field_name")) = sValue
                Else
                    pRow.Item(pEditableColumn.Attribute("field_name")) = DBNull.Value
                End If
                pRow.Update(False)

            Catch ex As Exception
                Throw ex
            Finally
                pDateTimePicker.Visible = False
                If Me.FindForm IsNot Nothing Then
                    Me.FindForm.AcceptButton = m_pAcceptButton
                    Me.FindForm.CancelButton = m_pCancelButton
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Hides the text box once it validates, which moves focus away and runs ExitTextBox.
        ''' </summary>
        Private Sub ValidatedTextBox(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                If TypeOf sender Is TextBox Then
                    Dim pTextbox As TextBox = sender
                    pTextbox.Visible = False
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Commits a text edit. The text goes into the cell and the row field, and then the row
        ''' validates it. If the text is invalid, a warning is shown, the field is set to DBNull and
        ''' saved, and the cell keeps the text. If it is valid, the row is saved.
        ''' </summary>
        Private Sub ExitTextBox(ByVal sender As Object, ByVal e As System.EventArgs)
            If m_pListViewItem Is Nothing Then
                Exit Sub
            End If

            If Not TypeOf sender Is TextBox Then
                Exit Sub
            End If

            Dim pTextbox As TextBox = sender

            Try
                Dim bRetour As Boolean
                Dim sValue As String = String.Empty

                App.CurrentDataChangedState = True

                If m_iSubItemSelected = 0 Then
                    m_pListViewItem.Text = pTextbox.Text
                Else
                    Dim pNewSubItem As SubListItem = m_pListViewItem.SubItems.Item(m_iSubItemSelected)
                    pNewSubItem.Text = pTextbox.Text
                End If

                Dim pListItem As IListItem = m_pListViewItem
                Dim pRow As IRow = pListItem.Data

                Dim pEditableColumn As EditableColumnHeader = Columns(m_iSubItemSelected)
                pRow.Item(pEditableColumn.Attribute("field_name")) = pTextbox.Text

                Dim sMsg As String
                sMsg = String.Empty
                bRetour = pRow.IsValid(pEditableColumn.Attribute("field_name"), pTextbox.Text, sMsg)
                If Not bRetour Then
                    Dim sErr As String = sMsg & vbCrLf & ResMan.GetString("INF_UPDATE_NOTDONE")
                    App.InfoMsgBox.Show(sErr, ResMan.GetString("INF_NOTVALID_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                    pRow.Item(pEditableColumn.Attribute("field_name")) = DBNull.Value
                    pRow.Update(False)
                    ' Finally still runs on this early exit, so the box is hidden and the buttons
                    ' are put back.
                    Exit Sub
                End If

                pRow.Update(False)

            Catch ex As Exception
                Throw ex
            Finally
                pTextbox.Visible = False
                If Me.FindForm IsNot Nothing Then
                    Me.FindForm.AcceptButton = m_pAcceptButton
                    Me.FindForm.CancelButton = m_pCancelButton
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Left empty without calling the base method, so the DoubleClick event is not raised;
        ''' double clicks are handled through OnMouseDown and OnMouseUp instead.
        ''' </summary>
        Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)

        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            ' The second press of a double click reports Clicks = 2. The base method is not
            ' called, so the MouseDown event is not raised.
            m_bDoubleClick = IIf(e.Clicks = 2, True, False)
        End Sub

        ''' <summary>
        ''' Acts only after a double click. On empty space it clicks the add button, looked up on
        ''' the parent and then on the grandparent, if that button is enabled. On an item it opens
        ''' an editor when both the column and the row's table are editable; otherwise it passes the
        ''' double click to the item. Errors are shown as a message.
        ''' </summary>
        Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
            Try
                If m_bDoubleClick Then
                    Dim pListViewItemClicked As ListViewHitTestInfo = HitTest(e.X, e.Y)
                    m_pListViewItem = pListViewItemClicked.Item

                    If m_pListViewItem Is Nothing Then
                        Dim m_pButtonAdd As Button = GetControlAdd(Me.Parent)

                        If m_pButtonAdd Is Nothing Then
                            m_pButtonAdd = GetControlAdd(Me.Parent.Parent)
                        End If

                        If m_pButtonAdd Is Nothing OrElse Not m_pButtonAdd.Enabled Then
                            Exit Sub
                        End If

                        If m_pButtonAdd IsNot Nothing AndAlso m_pButtonAdd.Enabled Then
                            'Une fois fait le clic du bouton, on reset la valeur à False 
                            m_bDoubleClick = False
                            m_pButtonAdd.PerformClick()
                        End If

                        Exit Sub
                    End If

                    Dim iLoopSubItems As Integer
                    ' Finds the clicked subitem's index by reference. If none matches, the earlier
                    ' index is kept.
                    For iLoopSubItems = 0 To m_pListViewItem.SubItems.Count - 1
                        If m_pListViewItem.SubItems(iLoopSubItems) Is pListViewItemClicked.SubItem Then
                            m_iSubItemSelected = iLoopSubItems
                            Exit For
                        End If
                    Next

                    Dim pRow As IRow = m_pListViewItem.Data
                    Dim pRectangle As Rectangle = pListViewItemClicked.SubItem.Bounds

                    ' The column and the row's table must both be editable; otherwise the item's
                    ' own double-click action runs.
                    If TypeOf Columns(m_iSubItemSelected) Is EditableColumnHeader And pRow.Table.IsEditable Then
                        ShowCombo(pRectangle.X, pRectangle.X + pRectangle.Width)
                        Exit Sub
                    End If

                    m_pListViewItem.OnDoubleClick(Me.FindForm)
                End If
            Catch ex As Exception
                Dim pAppEx As New AppException(ex, "Une erreur s'est produite lors de l'édition dans la liste.")
                pAppEx.ShowMsg()
            End Try
        End Sub

        ''' <summary>
        ''' When the list regains focus, it hides any visible combo named after this list with
        ''' "Cbo". Date pickers and text boxes are not hidden here.
        ''' </summary>
        Private Sub EditableListView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus

            Dim pControl As System.Windows.Forms.Control
            For Each pControl In Me.Parent.Controls
                If TypeOf pControl Is System.Windows.Forms.ComboBox AndAlso pControl.Name.StartsWith(Me.Name & "Cbo") Then
                    If pControl.Visible = True Then
                        pControl.Hide()
                    End If
                End If
            Next

        End Sub

        ''' <summary>
        ''' Runs the item's click action only when exactly one ListItem is selected.
        ''' </summary>
        Private Sub ListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
            If SelectedItems.Count = 1 AndAlso TypeOf SelectedItems(0) Is ListItem Then
                Dim pItem As ListItem = SelectedItems(0)
                pItem.OnClick(Me.FindForm)
            End If
        End Sub

        ''' <summary>
        ''' Clicking column 2 sorts it ascending, clicking it again sorts descending, and then
        ''' clicking column 3 sorts that column ascending. Setting ListViewItemSorter the first time
        ''' sorts the list at once.
        ''' </summary>
        Private Sub ListView_ColumnClick(ByVal sender As Object, _
           ByVal e As System.Windows.Forms.ColumnClickEventArgs)

            ' Determine whether the column is the same as the last column clicked.
            If m_listViewComparer Is Nothing Then
                ' Create a comparer.
                m_listViewComparer = New ListViewItemComparer(e.Column, _
                    SortOrder.Ascending)

                ' Attach the comparer to the ListView control.
                Me.ListViewItemSorter = m_listViewComparer
            ElseIf m_listViewComparer.sortColumn = e.Column Then
                ' Determine what the last sort order was and change it.
                If m_listViewComparer.sortOrder = SortOrder.Ascending Then
                    m_listViewComparer.sortOrder = SortOrder.Descending
                Else
                    m_listViewComparer.sortOrder = SortOrder.Ascending
                End If

                ' Call the sort method to manually sort.
                Me.Sort()
            Else
                ' Set the column number that is to be sorted; default to ascending.
                m_listViewComparer.sortColumn = e.Column
                m_listViewComparer.sortOrder = SortOrder.Ascending

                ' Call the sort method to manually sort.
                Me.Sort()
            End If
        End Sub

        ''' <summary>
        ''' The column's display_combo attribute picks the editor, compared without case: "DATE"
        ''' gives a date picker, "TEXT" a text box, "NONE" (the default) nothing, and any other
        ''' value a combo filled from a lookup table. iStartPos and iEndPos are the cell's left and
        ''' right x. Exceptions are rethrown to the caller.
        ''' </summary>
        Private Sub ShowCombo(ByVal iStartPos As Short, ByVal iEndPos As Short)
            Try

                If m_iSubItemSelected = -1 Then
                    Exit Sub
                End If

                Dim pRow As IRow = m_pListViewItem.Data
                Dim pEditableColumn As EditableColumnHeader = DirectCast(Columns(m_iSubItemSelected), EditableColumnHeader)
                Dim sDate As String = pEditableColumn.Attribute("display_combo", "None")

                If sDate.ToUpper = "DATE" Then
                    Dim pDateTimePicker As DateTimePicker = Nothing
                    Dim pControl As System.Windows.Forms.Control
                    For Each pControl In Me.Parent.Controls
                        ' Editors are cached per column on the list's parent (see CellLocation) by
                        ' the list's name and the column index, such as "lstDtp2". Handlers are
                        ' attached only when an editor is first created, so each editor has them
                        ' once.
                        If pControl.Name.EndsWith(Me.Name & "Dtp" & CStr(m_iSubItemSelected)) Then
                            pDateTimePicker = pControl
                            Exit For
                        End If
                    Next

                    If pDateTimePicker Is Nothing Then
                        pDateTimePicker = New DateTimePicker
                        Dim pRectangle As New Rectangle(iStartPos, m_pListViewItem.Bounds.Y, iEndPos, m_pListViewItem.Bounds.Bottom)
                        ' The size is set only when the editor is created. For example, a cell
                        ' from x=100 to x=180 in a row from y=40 to y=57 gives an 80×17 editor,
                        ' and a reused editor keeps its first size.
                        pDateTimePicker.Size = New Drawing.Size(iEndPos - iStartPos, m_pListViewItem.Bounds.Bottom - m_pListViewItem.Bounds.Top)
                        pDateTimePicker.Visible = False
                        pDateTimePicker.Format = DateTimePickerFormat.Short
                        pDateTimePicker.ShowCheckBox = True
                        ' The check box lets the user leave the date empty; ExitDatePicker stores
                        ' DBNull when it is unchecked.
                        pDateTimePicker.Checked = False
                        pDateTimePicker.Name = Me.Name & "Dtp" & CStr(m_iSubItemSelected)
                        Me.Parent.Controls.Add(pDateTimePicker)
                        AddHandler pDateTimePicker.Validated, AddressOf ValidatedDatePicker
                        AddHandler pDateTimePicker.LostFocus, AddressOf ExitDatePicker
                    End If

                    ' The start value comes from the cell text, parsed with CDate, which throws on
                    ' text it cannot read. Without cell text it comes from the row field named by
                    ' default_value. Otherwise the picker starts unchecked.
                    If m_iSubItemSelected = 0 And m_pListViewItem.Text <> String.Empty Then
                        pDateTimePicker.Value = CDate(m_pListViewItem.Text)
                        pDateTimePicker.Checked = True
                    ElseIf m_iSubItemSelected > 0 And m_pListViewItem.SubItems(m_iSubItemSelected).Text <> String.Empty Then
                        pDateTimePicker.Value = CDate(m_pListViewItem.SubItems(m_iSubItemSelected).Text)
                        pDateTimePicker.Checked = True
                    ElseIf pEditableColumn.Attribute("default_value", "") <> String.Empty Then
                        pDateTimePicker.Value = CDate(pRow(pEditableColumn.Attribute("default_value", "")))
                        pDateTimePicker.Checked = True
                    Else
                        pDateTimePicker.Checked = False
                    End If

                    ' The picker is placed at the cell's left and the item's top, then shown,
                    ' raised above the list and focused so that its LostFocus will fire later.
                    pDateTimePicker.Location = CellLocation(iStartPos, m_pListViewItem.Bounds.Y)
                    pDateTimePicker.Visible = True
                    pDateTimePicker.BringToFront()
                    pDateTimePicker.Focus()

                    ' The form's buttons are kept for ExitDatePicker, which puts them back.
                    If Me.FindForm IsNot Nothing Then
                        m_pAcceptButton = Me.FindForm.AcceptButton
                        m_pCancelButton = Me.FindForm.CancelButton
                    End If
                ElseIf sDate.ToUpper = "TEXT" Then
                    Dim pTextbox As TextBox = Nothing
                    Dim pControl As System.Windows.Forms.Control
                    For Each pControl In Me.Parent.Controls
                        If pControl.Name.EndsWith(Me.Name & "Txt" & CStr(m_iSubItemSelected)) Then
                            pTextbox = pControl
                            Exit For
                        End If
                    Next

                    If pTextbox Is Nothing Then
                        pTextbox = New TextBox
                        Dim pRectangle As New Rectangle(iStartPos, m_pListViewItem.Bounds.Y, iEndPos, m_pListViewItem.Bounds.Bottom)
                        pTextbox.Size = New Drawing.Size(iEndPos - iStartPos, m_pListViewItem.Bounds.Bottom - m_pListViewItem.Bounds.Top)
                        pTextbox.Visible = False
                        pTextbox.Name = Me.Name & "Txt" & CStr(m_iSubItemSelected)
                        Me.Parent.Controls.Add(pTextbox)
                        AddHandler pTextbox.Validated, AddressOf ValidatedTextBox
                        AddHandler pTextbox.LostFocus, AddressOf ExitTextBox
                    End If

                    If m_iSubItemSelected = 0 And m_pListViewItem.Text <> String.Empty Then
                        pTextbox.Text = m_pListViewItem.Text
                    ElseIf m_iSubItemSelected > 0 And m_pListViewItem.SubItems(m_iSubItemSelected).Text <> String.Empty Then
                        pTextbox.Text = m_pListViewItem.SubItems(m_iSubItemSelected).Text
                    ElseIf pEditableColumn.Attribute("default_value", "") <> String.Empty Then
                        ' default_value names a row field, and that field's value fills the box.
                        pTextbox.Text = pRow(pEditableColumn.Attribute("default_value", ""))
                    Else
                        pTextbox.Text = String.Empty
                    End If

                    ' Placed, shown, raised and focused the same way as the date picker.
                    pTextbox.Location = CellLocation(iStartPos, m_pListViewItem.Bounds.Y)
                    pTextbox.Visible = True
                    pTextbox.BringToFront()
                    pTextbox.Focus()

                    ' The form's buttons are kept for ExitTextBox, which puts them back.
                    If Me.FindForm IsNot Nothing Then
                        m_pAcceptButton = Me.FindForm.AcceptButton
                        m_pCancelButton = Me.FindForm.CancelButton
                    End If
                ElseIf sDate.ToUpper <> "NONE" Then
                    ' Lookup settings, with defaults: sort "ORDRE", description field "LIBELLE",
                    ' code field "ID_PARAM", reload off.
                    Dim sTableName As String = pEditableColumn.Attribute("table_name")
                    Dim sWhereClause As String = pEditableColumn.Attribute("where_clause")
                    Dim sOrderBy As String = pEditableColumn.Attribute("sort_order", "ORDRE")

                    Dim sDescriptionField As String = pEditableColumn.Attribute("description_field_name", "LIBELLE")
                    Dim sCodeField As String = pEditableColumn.Attribute("code_field_name", "ID_PARAM")
                    Dim bReload As Boolean = pEditableColumn.Attribute("reload", False)

                    ' A where clause that contains "[" is rewritten by UpdateWhereClause from the
                    ' current row before the query.
                    If sWhereClause IsNot Nothing AndAlso sWhereClause.Contains("[") Then
                        sWhereClause = UpdateWhereClause(pRow, sWhereClause)
                    End If

                    ' The lookup table comes from the same dataset as the row's table. It is
                    ' queried on every open, even when a cached combo is not refilled.
                    Dim pTable As ITable = pRow.Table.Dataset.Tables(sTableName)
                    Dim pRows As IRow() = pTable.Select(sWhereClause, sOrderBy, -1)

                    Dim pComboBox As System.Windows.Forms.ComboBox = Nothing
                    Dim pControl As System.Windows.Forms.Control
                    For Each pControl In Me.Parent.Controls
                        If pControl.Name.EndsWith(Me.Name & "Cbo" & CStr(m_iSubItemSelected)) Then
                            pComboBox = pControl
                            Exit For
                        End If
                    Next

                    If pComboBox Is Nothing Then
                        pComboBox = New System.Windows.Forms.ComboBox
                        Dim pRectangle As New Rectangle(iStartPos, m_pListViewItem.Bounds.Y, iEndPos, m_pListViewItem.Bounds.Bottom)
                        pComboBox.Size = New Drawing.Size(iEndPos - iStartPos, m_pListViewItem.Bounds.Bottom - m_pListViewItem.Bounds.Top)
                        pComboBox.Visible = False
                        pComboBox.Name = Me.Name & "Cbo" & CStr(m_iSubItemSelected)
                        Me.Parent.Controls.Add(pComboBox)
                        AddHandler pComboBox.SelectedValueChanged, AddressOf SelectedChangedCombobox
                        AddHandler pComboBox.LostFocus, AddressOf ExitCombobox

                        ' The map array is made once, for all columns, the first time any combo is
                        ' created.
                        If m_pListCombo Is Nothing Then
                            ReDim m_pListCombo(Me.Columns.Count)
                            Dim iLoopItems As Short
                            For iLoopItems = 0 To Me.Columns.Count - 1
                                m_pListCombo(iLoopItems) = New Hashtable
                            Next
                        End If

                        m_pListCombo(m_iSubItemSelected).Clear()

                        ' Alphabetical sorting applies only when sort_order is set to an empty
                        ' string, since a missing attribute defaults to "ORDRE".
                        If sOrderBy = String.Empty Then
                            pComboBox.Sorted = True
                        End If

                        For iLoopItems As Short = 0 To pRows.Length - 1
                            ' Hashtable.Add throws when two lookup rows share a description, or
                            ' when a description is Nothing; ShowCombo then rethrows.
                            m_pListCombo(m_iSubItemSelected).Add(pRows(iLoopItems).Item(sDescriptionField), pRows(iLoopItems).Item(sCodeField))
                            pComboBox.Items.Add(pRows(iLoopItems).Item(sDescriptionField))
                        Next

                        ' Only the exact text "AutoComplete" gives an editable drop-down with
                        ' suggestions; every other mode limits the choice to the list.
                        If pEditableColumn.Attribute("display_combo", "None") = "AutoComplete" Then
                            pComboBox.DropDownStyle = ComboBoxStyle.DropDown
                            pComboBox.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                            pComboBox.AutoCompleteSource = AutoCompleteSource.ListItems
                        Else
                            pComboBox.DropDownStyle = ComboBoxStyle.DropDownList
                            pComboBox.AutoCompleteMode = AutoCompleteMode.None
                            pComboBox.AutoCompleteSource = AutoCompleteSource.None
                        End If

                    ElseIf bReload Then
                        With pComboBox
                            m_pListCombo(m_iSubItemSelected).Clear()
                            .Items.Clear()

                            If sOrderBy = String.Empty Then
                                pComboBox.Sorted = True
                            End If

                            For iLoopItems As Short = 0 To pRows.Length - 1
                                m_pListCombo(m_iSubItemSelected).Add(pRows(iLoopItems).Item(sDescriptionField), pRows(iLoopItems).Item(sCodeField))
                                .Items.Add(pRows(iLoopItems).Item(sDescriptionField))
                            Next
                        End With
                    End If

                    ' The selection is cleared first, so a cell whose text is not in the list
                    ' opens with nothing selected.
                    pComboBox.SelectedIndex = -1

                    If m_iSubItemSelected = 0 Then
                        pComboBox.Text = m_pListViewItem.Text
                    Else
                        pComboBox.SelectedItem = m_pListViewItem.SubItems(m_iSubItemSelected).Text
                    End If
                    pComboBox.Location = CellLocation(iStartPos, m_pListViewItem.Bounds.Y)
                    pComboBox.Visible = True
                    pComboBox.BringToFront()
                    pComboBox.Focus()

                    If Me.FindForm IsNot Nothing Then
                        m_pAcceptButton = Me.FindForm.AcceptButton
                        m_pCancelButton = Me.FindForm.CancelButton

                        ' While the combo is open, Enter and Escape do not trigger the form's
                        ' default buttons; ExitCombobox restores the saved ones.
                        Me.FindForm.AcceptButton = Nothing
                        Me.FindForm.CancelButton = Nothing
                    End If
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
    End Class

End Namespace
