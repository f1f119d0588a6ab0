' Lets the user edit cells of a bound list in place. A double click on a cell in an
' EditableColumnHeader column opens a date picker or a combo box over that cell. The combo is
' filled from a lookup table. When the editor loses focus, the choice is written to both the cell
' and the item's data row, and the row is updated. A double click elsewhere either presses an Add
' button or passes to the item's own double-click handling. OnMouseUp sets m_pListViewItem and
' m_iSubItemSelected, which ShowCombo and the exit handlers read; the form's accept and cancel
' buttons are saved when an editor opens and put back when it closes.
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Control.ListView
Imports Welvoto.Topoforms.Engine.Data
Imports System.Drawing
Imports System.Collections

Namespace Control.ListView

  ''' <summary>
  ''' The designer toolbox shows the standard ListView icon for this control.
  ''' </summary>
  <ToolboxBitmap(GetType(System.Windows.Forms.ListView))> _
      Public Class EditableListView
    Inherits Engine.Control.ListView.ListView

#Region "Constantes"
    ''' <summary>
    ''' Windows horizontal and vertical scroll messages, watched by WndProc.
    ''' </summary>
    Private Const WM_HSCROLL As Integer = 276
    Private Const WM_VSCROLL As Integer = 277

#End Region

#Region "Variables privées"
    Private m_pComboBox() As System.Windows.Forms.ComboBox
    ''' <summary>
    ''' Item under the last double click; the editors write into it and into its data row when they
    ''' lose focus.
    ''' </summary>
    Private m_pListViewItem As ListItem
    ''' <summary>
    ''' Column of the cell being edited, 0 meaning the item's own text; -1 makes ShowCombo and
    ''' ExitCombobox do nothing.
    ''' </summary>
    Private m_iSubItemSelected As Short
    Private m_iPosX As Short
    Private m_iPosY As Short
    ''' <summary>
    ''' One table per column, mapping each description shown in the combo to its code; ExitCombobox
    ''' looks up the chosen text here to get the value stored in the row.
    ''' </summary>
    Private m_pListCombo() As Hashtable
    ''' <summary>
    ''' Set on the second press of a double click and consumed on release by OnMouseUp, so editing
    ''' starts when the mouse button comes up.
    ''' </summary>
    Private m_bDoubleClick As Boolean = False
    ''' <summary>
    ''' Form's AcceptButton and CancelButton saved while an editor is open, restored by ExitCombobox
    ''' and ExitDatePicker.
    ''' </summary>
    Private m_pAcceptButton As System.Windows.Forms.Control
    Private m_pCancelButton As System.Windows.Forms.Control
    ''' <summary>
    ''' Direction of the current sort column, flipped by repeated clicks on the same header.
    ''' </summary>
    Private m_pSortOrder As System.Windows.Forms.SortOrder = SortOrder.Ascending
#End Region

#Region "Redéfinition de WND_PROC pour cacher la combo box lors du scroll"

    ''' <summary>
    ''' Taking focus back to the list on a scroll makes an open editor lose focus, so its exit
    ''' handler commits and hides it before the rows move under it.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef msg As System.Windows.Forms.Message)
      If (msg.Msg = WM_VSCROLL Or msg.Msg = WM_HSCROLL) Then
        Me.Focus()
      End If
      MyBase.WndProc(msg)
    End Sub

#End Region

    ''' <summary>
    ''' Gives the inherited attribute field an empty Hashtable.
    ''' </summary>
    Public Sub New()
      m_pAttributes = New Hashtable
    End Sub

#Region "Méthodes IControlInfo"


    ''' <summary>
    ''' Only the "IsValid" query is answered; any other name returns Nothing. Items and columns are
    ''' walked from last to first. The first failing field sets propagate to False and returns a
    ''' message naming the column header. When every field passes, the result is Nothing.
    ''' </summary>
    Public Overrides Function GetInfoRow( _
        ByVal name As String, _
        ByRef propagate As Boolean, _
        ByVal ParamArray params() As Object _
        ) As Object

      Select Case name
        Case "IsValid"

          Dim sMsg As String = String.Empty
          For i As Integer = Me.Items.Count - 1 To 0 Step -1

            Dim pRow As Engine.Data.IRow = CType(Me.Items(i), ListItem).Data

            For iColumn As Integer = Me.Columns.Count - 1 To 0 Step -1
              If TypeOf Me.Columns(iColumn) Is EditableColumnHeader Then
                Dim column As EditableColumnHeader = CType(Me.Columns(iColumn), EditableColumnHeader)
                ' Columns without a "field_name" attribute are skipped.
                Dim sFieldName As String = CStr(column.Attribute("field_name"))

                If Not sFieldName Is Nothing Then
                  ' IsValid receives the field's current value and may fill sMsg with a reason.
                  If Not pRow.IsValid(sFieldName, pRow.Item(sFieldName), sMsg) Then

                    propagate = False
                    ' For a header "Date" with no reason the text is "Date n'est pas valide.";
                    ' with reason "vide" it is "Date n'est pas valide (vide)".
                    If (sMsg = String.Empty) Then
                      Return column.Text + " n'est pas valide."
                    Else
                      Return column.Text + " n'est pas valide (" + sMsg + ")"
                    End If

                  End If
                End If
              End If

            Next

          Next
      End Select

    End Function

#End Region

#Region "UpdateRow"
    'Gestion de l'ajout de ligne
        Public Overrides Sub UpdateRow(ByRef cancel As Boolean)
            ' Each item's row, last to first, is updated only when dirty, then every child row
            ' reached through its table's child relations is updated whatever its state.
            ' AppExceptions pass through; any other error is wrapped with a generic message.
            Try
                For i As Integer = Me.Items.Count - 1 To 0 Step -1
                    Dim item As ListItem = CType(Me.Items(i), ListItem)
                    Dim row As Engine.Data.IRow = item.Data
                    If row.Dirty Then
                        row.Update()
                    End If

                    'Maj des enfants
                    For Each relation As Engine.Data.IRelation In CType(row.Table, System.Data.DataTable).ChildRelations
                        ' A relation yields at most one child row here; Nothing means no child and
                        ' is skipped.
                        Dim rowChild As Engine.Data.IRow = row.GetChildRow(relation.Name)
                        If Not rowChild Is Nothing Then
                            rowChild.Update()
                        End If
                    Next

                    'Maj de l'indicateur d'ajout dans le cas d'un ajout de ligne dans une transaction
                    If row.AddedInTransaction And CType(row, System.Data.DataRow).RowState = System.Data.DataRowState.Unchanged Then
                        'Debug des éventuelles mises à jour intermédiaire dans un fenêtre avec transaction
                        row.AddedInTransaction = False
                    End If


                Next
            Catch ex As AppException
                Throw ex
            Catch ex As System.Exception
                Throw New AppException(ex, "Une erreur s'est produite lors de la mise à jour.")
            End Try

        End Sub
#End Region

#Region "Méthodes privées et gestion des evenements"
    ''' <summary>
    ''' Hides the combo as soon as a value is picked; hiding the focused combo moves focus away, so
    ''' ExitCombobox commits the choice. Errors here are ignored.
    ''' </summary>
    Private Sub SelectedChangedCombobox(ByVal sender As Object, ByVal e As EventArgs)
      Try
        If TypeOf sender Is System.Windows.Forms.ComboBox Then

          Dim cbo As System.Windows.Forms.ComboBox = CType(sender, System.Windows.Forms.ComboBox)

          cbo.Visible = False

        End If
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Commits a combo edit on focus loss. The chosen text goes into the cell. The code mapped to
    ''' that text is written to the row field named by the column's "field_name", and the row is
    ''' updated. Text missing from the map, such as free text typed in AutoComplete mode, changes
    ''' the cell but not the row.
    ''' </summary>
    Private Sub ExitCombobox(ByVal sender As Object, ByVal e As EventArgs)
      If m_pListViewItem Is Nothing Then Return
      If m_iSubItemSelected = -1 Then Return
      If Not (TypeOf sender Is System.Windows.Forms.ComboBox) Then Return

      Dim cbo As System.Windows.Forms.ComboBox = CType(sender, System.Windows.Forms.ComboBox)

      Try
        ' Marks the application data as changed before the cell and row are touched.
        Welvoto.Topoforms.Engine.App.CurrentDataChangedState = True
        ' Column 0 is the item's own text; other columns are sub-items.
        If m_iSubItemSelected = 0 Then
          m_pListViewItem.Text = cbo.Text
        Else
          Dim subitem As SubListItem = CType(m_pListViewItem.SubItems(m_iSubItemSelected), SubListItem)
          subitem.Text = cbo.Text
        End If

        Dim item As IControlItem = m_pListViewItem
        Dim myRow As Engine.Data.IRow = item.Data

        If TypeOf Me.Columns(m_iSubItemSelected) Is EditableColumnHeader Then
          Dim pHeaderCallBack As EditableColumnHeader = CType(Me.Columns(m_iSubItemSelected), EditableColumnHeader)
          ' A Hashtable lookup returns Nothing for an unknown key, which skips the row write.
          If Not m_pListCombo(m_iSubItemSelected)(cbo.Text) Is Nothing Then
            Dim old As Object = myRow.Item(CStr(pHeaderCallBack.Attribute("field_name")))
            myRow.Item(CStr(pHeaderCallBack.Attribute("field_name"))) = m_pListCombo(m_iSubItemSelected)(cbo.Text)

            'Ajout vérification integrité
            Dim sMsg As String = String.Empty
            ' A rejected value is reported, then the field is set to DBNull and the row is still
            ' updated, so the invalid code is not kept.
            Dim bIsValid As Boolean = myRow.IsValid(CStr(pHeaderCallBack.Attribute("field_name")), m_pListCombo(m_iSubItemSelected)(cbo.Text), sMsg)
            If Not bIsValid Then
              Dim sSupMsg As String = sMsg & vbCrLf & Engine.Control.modGlobal.ResMan.GetString("INF_UPDATE_NOTDONE")
              Welvoto.Topoforms.Engine.App.InfoMsgBox.Show(sSupMsg, Engine.Control.modGlobal.ResMan.GetString("INF_NOTVALID_TITLE"), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
              myRow.Item(CStr(pHeaderCallBack.Attribute("field_name"))) = DBNull.Value
              myRow.Update()
            Else
              myRow.Update()
            End If
          End If
        End If

      Catch ex As Exception
        Throw ex
      Finally
        ' Whatever happened, the combo is hidden and the saved form buttons are put back.
        cbo.Visible = False
        If Not Me.FindForm Is Nothing Then
          Me.FindForm.AcceptButton = m_pAcceptButton
          Me.FindForm.CancelButton = m_pCancelButton
        End If
      End Try
    End Sub

    ''' <summary>
    ''' Hides the picker once it has passed validation; exceptions are ignored.
    ''' </summary>
    Private Sub ValidatedDatePicker(ByVal sender As Object, ByVal e As EventArgs)
      Try
        If TypeOf sender Is System.Windows.Forms.DateTimePicker Then

          Dim dtp As System.Windows.Forms.DateTimePicker = CType(sender, System.Windows.Forms.DateTimePicker)

          dtp.Visible = False

        End If
      Catch ex As Exception
      End Try

    End Sub


    ''' <summary>
    ''' Commits a date edit on focus loss. A checked picker writes its short date text to both the
    ''' cell and the row field. An unchecked one empties the cell and sets the field to DBNull. The
    ''' row is updated each time, with no validity check, unlike the combo path.
    ''' </summary>
    Private Sub ExitDatePicker(ByVal sender As Object, ByVal e As EventArgs)
      If m_pListViewItem Is Nothing Then Return

      If TypeOf sender Is System.Windows.Forms.DateTimePicker Then

        Dim dtp As System.Windows.Forms.DateTimePicker = CType(sender, System.Windows.Forms.DateTimePicker)

        Try
          Dim sDate As String = String.Empty
          If dtp.Checked Then
            ' ToShortDateString follows the current culture, so the stored text depends on it.
            sDate = dtp.Value.ToShortDateString
          End If
          Welvoto.Topoforms.Engine.App.CurrentDataChangedState = True

          If m_iSubItemSelected = 0 Then
            m_pListViewItem.Text = sDate
          Else
            Dim subitem As SubListItem = CType(m_pListViewItem.SubItems(m_iSubItemSelected), SubListItem)
            subitem.Text = sDate
          End If

          Dim item As IControlItem = m_pListViewItem
          Dim myRow As Engine.Data.IRow = item.Data
          ' The cast relies on ShowCombo having opened the picker only for an EditableColumnHeader
          ' column.
          Dim pHeaderCallBack As EditableColumnHeader = CType(Me.Columns(m_iSubItemSelected), EditableColumnHeader)
          If dtp.Checked Then
            myRow.Item(CStr(pHeaderCallBack.Attribute("field_name"))) = sDate
          Else
            myRow.Item(CStr(pHeaderCallBack.Attribute("field_name"))) = DBNull.Value
          End If

          myRow.Update()

        Catch ex As Exception
          Throw ex
        Finally
          dtp.Visible = False
          If Not Me.FindForm Is Nothing Then

            Me.FindForm.AcceptButton = m_pAcceptButton
            Me.FindForm.CancelButton = m_pCancelButton
          End If
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Left empty so the base double-click handling does not run; OnMouseUp acts on double clicks
    ''' instead.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
      ' e.Clicks is 2 on the second press of a double click; any other press clears the flag.
      m_bDoubleClick = IIf(e.Clicks = 2, True, False)
    End Sub

    ''' <summary>
    ''' On release after a double click, the hit test decides. On empty space, an enabled Add button
    ''' is pressed. On a cell of an editable column in an editable table, ShowCombo opens an editor.
    ''' Otherwise the item's OnDoubleClick runs. Errors are shown to the user, not rethrown.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
      Try
        If m_bDoubleClick = True Then
          m_bDoubleClick = False
          'Controle de l'item sur lequel on applique le double click
          Dim info As ListViewHitTestInfo = Me.HitTest(e.X, e.Y)
          m_pListViewItem = CType(info.Item, ListItem)

          If (m_pListViewItem Is Nothing) Then
            ' Looks under the parent first, then one level higher when nothing is found.
            Dim btnAdd As Welvoto.Topoforms.Engine.Control.Button = GetControlAdd(Me.Parent)
            If btnAdd Is Nothing AndAlso Me.Parent.Parent IsNot Nothing Then
              btnAdd = GetControlAdd(Me.Parent.Parent)
            End If
            If btnAdd Is Nothing OrElse Not btnAdd.Enabled Then Exit Sub

            ' Appuyer sur le bouton d'ajout
            If Not btnAdd Is Nothing AndAlso btnAdd.Enabled Then
              m_bDoubleClick = False
              btnAdd.PerformClick()
            End If

          Else

            'recherche du sub item selectionné
            For iSubItem As Integer = 0 To m_pListViewItem.SubItems.Count - 1 Step 1
              ' Sub-item 0 is the item itself, so a click in the first column selects index 0; if
              ' nothing matches, the previous index stays.
              If (m_pListViewItem.SubItems.Item(iSubItem) Is info.SubItem) Then
                m_iSubItemSelected = CShort(iSubItem)
                Exit For
              End If
            Next
            'on ne peut editer que si la table est eedtable (test dans PopulateList)

            Dim currentDataRow As Engine.Data.IRow
            currentDataRow = m_pListViewItem.Data
            Dim pRect As Rectangle
            ' The cell's left and right edges become ShowCombo's start and end positions.
            pRect = info.SubItem.Bounds

            If TypeOf Me.Columns(m_iSubItemSelected) Is EditableColumnHeader And currentDataRow.Table.IsEditable Then
              'inspections

              ShowCombo(CShort(pRect.X), CShort(pRect.X + pRect.Width))

            Else
              'il faut verifier le type de la table pour obtenir le bon drtour ds la fonct de conc changemObservAddClicked
              If currentDataRow.Table.Name.ToLower() = "intervention" Then
                ' For an intervention row outside the editable path, the item opens only when its
                ' CATEGORIE is in the list GetListActeurIntervention returns; otherwise a message
                ' is shown and nothing opens.
                Dim kk As ArrayList = Extension.Intervention.GetListActeurIntervention()
                If Not kk.Contains(currentDataRow("CATEGORIE").ToString) Then
                  Welvoto.Topoforms.Engine.App.InfoMsgBox.Show("Impossible de modifier cette intervention, vous n'avez pas les droits pour modifier cette catégorie d'intervention.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                  Exit Sub
                End If

              End If

              m_pListViewItem.OnDoubleClick(Me.FindForm)
            End If
          End If
        End If
      Catch ex As AppException
        ex.ShowMsg()
      Catch ex As System.Exception
        Dim appEx As New AppException(ex, "Une erreur s'est produite lors de l'édition dans la liste.")
        appEx.ShowMsg()
      End Try
    End Sub

    ''' <summary>
    ''' When the list regains focus, visible combos on the parent whose names start with this list's
    ''' name plus "Cbo" are hidden; date pickers are not touched here.
    ''' </summary>
    Private Sub EditableListView_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
      For Each pControl As Windows.Forms.Control In Me.Parent.Controls
        If TypeOf pControl Is System.Windows.Forms.ComboBox AndAlso pControl.Visible AndAlso pControl.Name.StartsWith(Me.Name & "Cbo") Then
          pControl.Hide()
        End If
      Next
    End Sub

    ''' <summary>
    ''' With exactly one ListItem selected, the form is recorded as the application's parent form
    ''' and the item's click handling runs; empty or multiple selections do nothing.
    ''' </summary>
    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SelectedIndexChanged
      If Me.SelectedItems.Count = 1 AndAlso TypeOf Me.SelectedItems(0) Is Welvoto.Topoforms.Engine.Control.ListView.ListItem Then
        Dim SelectedItem As Welvoto.Topoforms.Engine.Control.ListView.ListItem = CType(Me.SelectedItems(0), Welvoto.Topoforms.Engine.Control.ListView.ListItem)

        Welvoto.Topoforms.Engine.App.ParentForm = Me.FindForm()
        SelectedItem.OnClick(Me.FindForm)
      End If
    End Sub

    ''' <summary>
    ''' The first header click creates the comparer, ascending on that column, and installs it as
    ''' sorter. A click on the same column flips the direction; a different column restarts
    ''' ascending. Clicking one column three times gives ascending, descending, ascending.
    ''' </summary>
    Private Sub ListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles MyBase.ColumnClick
      If m_listViewComparer Is Nothing Then
        m_listViewComparer = New Welvoto.Topoforms.Engine.Control.ListView.ListViewItemComparer(e.Column, System.Windows.Forms.SortOrder.Ascending)
        MyBase.ListViewItemSorter = m_listViewComparer
      ElseIf m_listViewComparer.SortColumn = e.Column Then
        If m_pSortOrder = SortOrder.Ascending Then
          m_listViewComparer.SortOrder = SortOrder.Descending
          m_pSortOrder = SortOrder.Descending
        Else
          m_listViewComparer.SortOrder = SortOrder.Ascending
          m_pSortOrder = SortOrder.Ascending
        End If
        Me.Sort()
      Else
        m_listViewComparer.SortColumn = e.Column
        m_listViewComparer.SortOrder = SortOrder.Ascending
        m_pSortOrder = SortOrder.Ascending
        Me.Sort()
      End If
    End Sub

    ''' <summary>
    ''' Opens an editor over the selected cell of an EditableColumnHeader column. This happens only
    ''' when the row's table has no CREE column or the row passes the "columnValue|CREE|1" status
    ''' check. "display_combo" chooses: "Date" gives a checkable date picker, "None" gives nothing,
    ''' and any other value gives a combo filled from the "table_name" table.
    ''' </summary>
    Private Sub ShowCombo(ByVal iStartPos As Short, ByVal iEndPos As Short)
      Try

        If m_iSubItemSelected = -1 Then Exit Sub

        Dim currentRow As Engine.Data.IRow
        currentRow = m_pListViewItem.Data
        'chercher si déjà fait

        If TypeOf Me.Columns(m_iSubItemSelected) Is EditableColumnHeader Then

          Dim pHeaderCallBack As EditableColumnHeader = CType(Me.Columns(m_iSubItemSelected), EditableColumnHeader)
          'Mode dateTimepicker:
          If pHeaderCallBack.Attribute("display_combo", "None") = "Date" Then

            If currentRow.Table.Column("CREE") Is Nothing OrElse currentRow.Status("columnValue|CREE|1") Then
              Dim dtp As System.Windows.Forms.DateTimePicker = Nothing

              For Each pControl As Windows.Forms.Control In Me.Parent.Controls

                ' Editors are kept on the list's parent (see CellLocation), named after the list
                ' with "Dtp" or "Cbo" plus the column index, and are reused, so a column has at
                ' most one picker and one combo.
                If pControl.Name.EndsWith(Me.Name & "Dtp" & m_iSubItemSelected) Then
                  dtp = CType(pControl, System.Windows.Forms.DateTimePicker)
                  Exit For
                End If

              Next
              If dtp Is Nothing Then

                dtp = New System.Windows.Forms.DateTimePicker()
                Dim rect As New Rectangle(iStartPos, Me.m_pListViewItem.Bounds.Y, iEndPos, Me.m_pListViewItem.Bounds.Bottom)
                ' The size spans the cell width and the item height; start 100, end 220 and a
                ' 17-pixel-tall item give 120 by 17.
                dtp.Size = New Size(iEndPos - iStartPos, Me.m_pListViewItem.Bounds.Bottom - Me.m_pListViewItem.Bounds.Top)

                dtp.Visible = False
                dtp.Format = DateTimePickerFormat.Short
                ' The checkbox lets the date be left empty; ExitDatePicker stores DBNull when it
                ' is unchecked.
                dtp.ShowCheckBox = True
                dtp.Checked = False
                ' The name lets the search above find this picker again; list "lvA" and column 3
                ' give "lvADtp3".
                dtp.Name = Me.Name & "Dtp" & m_iSubItemSelected

                Me.Parent.Controls.Add(dtp)

                ' Validated hides the picker; LostFocus commits it.
                AddHandler dtp.Validated, AddressOf ValidatedDatePicker
                AddHandler dtp.LostFocus, AddressOf ExitDatePicker

              End If

              'on ajoute validée

              If m_iSubItemSelected = 0 And Me.m_pListViewItem.Text <> String.Empty Then
                ' Existing cell text comes first, parsed with CDate, then the row field named by
                ' "default_value"; when both are empty, the picker opens unchecked.
                dtp.Value = CDate(Me.m_pListViewItem.Text)
                dtp.Checked = True
              ElseIf m_iSubItemSelected > 0 And Me.m_pListViewItem.SubItems(m_iSubItemSelected).Text <> String.Empty Then
                dtp.Value = CDate(Me.m_pListViewItem.SubItems(m_iSubItemSelected).Text)
                dtp.Checked = True
              ElseIf pHeaderCallBack.Attribute("default_value", "") <> String.Empty Then
                dtp.Value = CDate(currentRow.Item(CStr(pHeaderCallBack.Attribute("default_value", ""))))
                dtp.Checked = True
              Else
                dtp.Checked = False
              End If
              dtp.Location = CellLocation(iStartPos, Me.m_pListViewItem.Bounds.Y)
              dtp.Visible = True
              dtp.BringToFront()
              dtp.Focus()

              ' The form's buttons are kept for ExitDatePicker, which puts them back.
              If Not Me.FindForm() Is Nothing Then
                ' Unlike the combo path, AcceptButton and CancelButton stay active while the
                ' picker is open.
                m_pAcceptButton = Me.FindForm.AcceptButton
                m_pCancelButton = Me.FindForm.CancelButton
              End If

            End If
            Return
          End If


          ' Any "display_combo" value other than "None" builds a combo; "Date" has already
          ' returned above.
          If pHeaderCallBack.Attribute("display_combo", "None") <> "None" Then

            'Création de la combobox
            If currentRow.Table.Column("CREE") Is Nothing OrElse currentRow.Status("columnValue|CREE|1") Then
              ' The defaults apply when attributes are absent: sort "ORDRE", description
              ' "LIBELLE", code "ID_PARAM", and an empty filter.
              Dim info As String = CStr(pHeaderCallBack.Attribute("table_name"))
              Dim sWhere As String = CStr(pHeaderCallBack.Attribute("where_clause", ""))
              Dim sSort As String = CStr(pHeaderCallBack.Attribute("sort_order", "ORDRE"))
              Dim sDescription As String = CStr(pHeaderCallBack.Attribute("description_field_name", "LIBELLE"))
              Dim sCode As String = CStr(pHeaderCallBack.Attribute("code_field_name", "ID_PARAM"))

              Dim pTable As ITable
              pTable = currentRow.Table.Dataset.Tables(info)
              ' The placeholder is replaced by the code from Extension.Gestionnaire before
              ' filtering.
              If sWhere.Contains("%CODE_GESTIONNAIRE%") Then
                Dim code As String = Extension.Gestionnaire.GetCode()
                sWhere = sWhere.Replace("%CODE_GESTIONNAIRE%", code)
              End If

              ' The rows are read on each opening, but only a newly created combo is filled from
              ' them, so its list stays as first loaded.
              Dim pRows() As Engine.Data.IRow = pTable.Select(sWhere, sSort, -1)
              Dim cbo As System.Windows.Forms.ComboBox = Nothing

              For Each pControl As Windows.Forms.Control In Me.Parent.Controls

                If pControl.Name.EndsWith(Me.Name & "Cbo" & m_iSubItemSelected) Then
                  cbo = CType(pControl, System.Windows.Forms.ComboBox)
                  Exit For
                End If

              Next

              If cbo Is Nothing Then

                cbo = New System.Windows.Forms.ComboBox
                Dim rect As New Rectangle(iStartPos, Me.m_pListViewItem.Bounds.Y, iEndPos, Me.m_pListViewItem.Bounds.Bottom)
                cbo.Size = New Size(iEndPos - iStartPos, Me.m_pListViewItem.Bounds.Bottom - Me.m_pListViewItem.Bounds.Top)

                cbo.Visible = False
                cbo.Name = Me.Name & "Cbo" & m_iSubItemSelected
                Me.Parent.Controls.Add(cbo)
                AddHandler cbo.SelectedValueChanged, AddressOf SelectedChangedCombobox
                AddHandler cbo.LostFocus, AddressOf ExitCombobox

                'on cree la hashtable associée
                If m_pListCombo Is Nothing Then
                  ' The per-column tables are created once for all columns, the first time any
                  ' combo is built.
                  ReDim m_pListCombo(Me.Columns.Count)
                  For i As Short = 0 To Me.Columns.Count - 1 Step 1
                    m_pListCombo(i) = New Hashtable
                  Next
                End If

                m_pListCombo(m_iSubItemSelected).Clear()
                'on trie
                If sSort = String.Empty Then cbo.Sorted = True

                ' Each description maps to its code; Hashtable.Add throws on a duplicate
                ' description, and OnMouseUp shows that error.
                For i As Short = 0 To pRows.Length - 1 Step 1
                  m_pListCombo(m_iSubItemSelected).Add(pRows(i).Item(sDescription), pRows(i).Item(sCode))
                  cbo.Items.Add(pRows(i).Item(sDescription))

                Next

                ' AutoComplete lets the user type and suggests matches; other modes restrict the
                ' choice to the list.
                If pHeaderCallBack.Attribute("display_combo", "None") = "AutoComplete" Then
                  cbo.DropDownStyle = ComboBoxStyle.DropDown
                  cbo.AutoCompleteMode = AutoCompleteMode.SuggestAppend
                  cbo.AutoCompleteSource = AutoCompleteSource.ListItems
                Else
                  cbo.DropDownStyle = ComboBoxStyle.DropDownList
                  cbo.AutoCompleteMode = AutoCompleteMode.None
                  cbo.AutoCompleteSource = AutoCompleteSource.None
                End If
              End If

              ' The choice made on the row edited before is cleared, so an empty cell opens empty.
              cbo.SelectedIndex = -1

              ' Preselects the entry whose code equals the row field named by "default_value",
              ' unless that field is empty. Existing cell text, applied below, takes precedence.
              If pHeaderCallBack.Attribute("default_value", "") <> String.Empty AndAlso Not TypeOf currentRow.Item(CStr(pHeaderCallBack.Attribute("default_value"))) Is DBNull Then
                ' Compares each code with the default field's value; if several codes match, the
                ' last one wins.
                For Each entry As DictionaryEntry In m_pListCombo(m_iSubItemSelected)
                  If entry.Value = currentRow.Item(CStr(pHeaderCallBack.Attribute("default_value"))) Then
                    cbo.SelectedItem = entry.Key
                  End If
                Next
              End If

              ' Existing cell text overrides the default preselection: column 0 sets the text
              ' directly, while sub-items select the matching entry.
              If m_iSubItemSelected = 0 And Me.m_pListViewItem.Text <> String.Empty Then
                cbo.SelectedIndex = -1
                cbo.Text = Me.m_pListViewItem.Text
              ElseIf m_pListViewItem.SubItems(m_iSubItemSelected).Text <> String.Empty Then
                cbo.SelectedIndex = -1
                cbo.SelectedItem = Me.m_pListViewItem.SubItems(m_iSubItemSelected).Text
              End If

              ' The combo is placed over the cell, shown on top of the list and given focus, so
              ' its LostFocus will later commit the choice.
              cbo.Location = CellLocation(iStartPos, Me.m_pListViewItem.Bounds.Y)
              cbo.Visible = True
              cbo.BringToFront()
              cbo.Focus()

              If Not Me.FindForm() Is Nothing Then
                m_pAcceptButton = Me.FindForm.AcceptButton
                m_pCancelButton = Me.FindForm.CancelButton

                ' With the form's buttons cleared, Enter and Escape stay in the combo instead of
                ' pressing them; ExitCombobox restores them.
                Me.FindForm.AcceptButton = Nothing
                Me.FindForm.CancelButton = Nothing
              End If

            End If
          End If
        End If
      Catch ex As Exception
        Throw ex
      End Try
    End Sub


    ''' <summary>
    ''' Depth-first search below controlParent for the first engine Button whose Behaviour is Add;
    ''' each control is tested before its own children, and Nothing is returned when none is found.
    ''' </summary>
    Private Function GetControlAdd(ByVal controlParent As Windows.Forms.Control) As Welvoto.Topoforms.Engine.Control.Button
      For Each c As Windows.Forms.Control In controlParent.Controls
        If TypeOf c Is Welvoto.Topoforms.Engine.Control.Button Then
          Dim btn As Welvoto.Topoforms.Engine.Control.Button = CType(c, Welvoto.Topoforms.Engine.Control.Button)
          If btn.Behaviour = Welvoto.Topoforms.Engine.Control.Button.BehaviourType.Add Then
            Return btn
          End If
        End If

        Dim controlResult As Windows.Forms.Control = GetControlAdd(c)
        If Not controlResult Is Nothing Then
          Return controlResult
        End If
      Next
      Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' The fields follow the Win32 SCROLLINFO structure: size, mask, range, page, position and
    ''' track position.
    ''' </summary>
    Public Class SCROLLINFO
      Public cbSize As Integer
      Public fMask As Integer
      Public nMin As Integer
      Public nMax As Integer
      Public nPage As Integer
      Public nPos As Integer
      Public nTrackPos As Integer
    End Class

  End Class

End Namespace
