' Shows data rows as items of a Windows Forms list view and carries editing, selection and
' relation commands through to those rows. Create builds three parts from referenced XML nodes:
' the column headers, an optional filler manager, and the item-class receiver that turns a row
' into a ListItem. Destroy tears the same three down. BindData resets the sorter, clears the list
' and refills it, through the filler manager when exactly one row is given, otherwise row by row,
' then sorts. Every row enters through AddItem. The row that Populate keeps in m_pParentRow lets
' AddRow and CopyRow create rows through the filler manager.
Option Explicit On

Imports Welvoto.Topoforms.Engine
Imports System.Data
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding.Type


Namespace Control.ListView
<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.ListView))> _
Public Class ListView
    Inherits System.Windows.Forms.ListView
    Implements IListView

#Region "Membres"
    ''' <summary>
    ''' Owner passed to Create; Workspace reads the workspace through it when it is an IDataObject.
    ''' </summary>
    Protected m_parent As IObject
    Protected m_xmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Name-to-value table read by Attribute; a lookup that misses falls back to the caller's
    ''' default.
    ''' </summary>
    Protected m_pAttributes As Hashtable
    Protected m_bAlwaysDisabled As Boolean = False
    ''' <summary>
    ''' Row last handed to Populate, possibly Nothing. AddRow and CopyRow take the filler-manager
    ''' path only while both this and m_fillerManager are set. BindData's row-by-row branch leaves
    ''' it unchanged.
    ''' </summary>
    Protected m_pParentRow As IRow
    ''' <summary>
    ''' Set only when the XML has a filler_manager_node. While it is Nothing, Populate does nothing
    ''' and a single bound row is added like any other.
    ''' </summary>
    Protected m_fillerManager As Control.Filler.IManager
    ''' <summary>
    ''' Receiver that turns one row into a ListItem in AddItem and takes the UnbindData and
    ''' GetInfoRow calls.
    ''' </summary>
    Protected m_listItemClasses As Binding.IDataReceiver
    ''' <summary>
    ''' Sorter shared with the control: BindData replaces it, and ColumnClick changes its column and
    ''' order in place before calling Sort.
    ''' </summary>
    Protected m_listViewComparer As ListViewItemComparer
    Private m_iSubItemSelected As Short
    Private m_iPosX As Short
    Private m_iPosY As Short
    ''' <summary>
    ''' Set by MouseDown for a two-click press and read by MouseUp to decide whether a double click
    ''' landed on empty space.
    ''' </summary>
    Private m_bDoubleClick As Boolean = False
    ''' <summary>
    ''' Cleared by VisibleChanged while it selects an item itself, so the SelectedIndexChanged
    ''' handler does not also raise OnClick for that selection.
    ''' </summary>
    Private m_bRaiseSelectedChanged As Boolean = True
#End Region

#Region "API IObject"
    Public Sub New()
        MyBase.New()
        m_pAttributes = New Hashtable
    End Sub

    ''' <summary>
    ''' The three nodes are read in this order. The filler node is loaded with its second flag
    ''' False, unlike the other two. When that node yields no element, the list has no filler
    ''' manager and is filled only from the rows given to BindData.
    ''' </summary>
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_parent = Parent
        m_xmlElement = XMLElement
        Dim pXml As New API.XML(XMLElement)

        'Colonnes
        CreateColumnHeaders(CType(pXml.LoadReferenceTag("column_headers_node", True, False, True), System.Xml.XmlElement))

        'Gestion du remplissage indépendant des données
        CreateFillerManager(CType(pXml.LoadReferenceTag("filler_manager_node", False, False, True), System.Xml.XmlElement))

        'Classes d'items
        CreateListItemClasses(CType(pXml.LoadReferenceTag("list_item_classes_node", True, False, True), System.Xml.XmlElement))
    End Sub

    ''' <summary>
    ''' Headers that do not implement IObject are skipped. The headers are destroyed but stay in
    ''' Columns. The filler manager and item-class receiver are destroyed only if Create built them.
    ''' </summary>
    Public Sub Destroy() Implements IObject.Destroy
        If Columns IsNot Nothing Then
            For Each pHeader As ColumnHeader In Columns
                If TypeOf pHeader Is IObject Then CType(pHeader, IObject).Destroy()
            Next
        End If


        If m_fillerManager IsNot Nothing Then CType(m_fillerManager, IObject).Destroy()
        If m_listItemClasses IsNot Nothing Then CType(m_listItemClasses, IObject).Destroy()
    End Sub

    ReadOnly Property Identifier() As String Implements IBindable.Identifier
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' An absent name, or a lookup that throws (as Hashtable.Contains does for a null Name), yields
    ''' [default].
    ''' </summary>
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If Not m_pAttributes.Contains(Name) Then
                    Return [default]
                Else
                    Return m_pAttributes(Name)
                End If
            Catch
                Return [default]
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Nothing when there is no parent or the parent is not an IDataObject.
    ''' </summary>
    ReadOnly Property Workspace() As Data.IWorkspace Implements Data.IDataObject.Workspace
        Get
            'Retourne le workspace de la fiche (correspond normalement à celui d'edb).
            If m_parent Is Nothing Then Return Nothing
            If Not TypeOf m_parent Is Data.IDataObject Then Return Nothing
            Return CType(m_parent, Data.IDataObject).Workspace
        End Get
    End Property
#End Region

#Region "API IBindable"
    ''' <summary>
    ''' Items are cleared before the receiver is told, so the list is already empty even if the
    ''' receiver throws. pRows may be Nothing, as BindData passes it.
    ''' </summary>
    Public Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Binding.transactionAction) Implements IBindable.UnbindData
        Items.Clear()
        If m_listItemClasses IsNot Nothing Then m_listItemClasses.UnbindData(pRows, eTransaction)
    End Sub

    ''' <summary>
    ''' Returns Nothing in every case. A new ascending comparer replaces the old one on each call,
    ''' so a sort chosen by clicking a column is dropped on rebinding. Columns(0) is read, so the
    ''' list needs at least one column.
    ''' </summary>
    Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements IBindable.BindData
        m_listViewComparer = Nothing
        Me.ListViewItemSorter = Nothing
        'Comparaison si première colonne inactive
        If Me.Columns(0).Width = 0 And Me.Columns.Count > 1 Then
            ' Reached when the first column is hidden by a width of 0 and another column exists.
            ' With three columns of widths 0, 80 and 120, the list sorts on column 1; with widths
            ' 80, 80 and 120, it sorts on column 0.
            m_listViewComparer = New ListViewItemComparer(1, SortOrder.Ascending)
        Else
            m_listViewComparer = New ListViewItemComparer(0, SortOrder.Ascending)
        End If
        Me.ListViewItemSorter = m_listViewComparer

        ' Clears the current items and unbinds the item-class receiver before refilling; Populate
        ' relies on this because it never clears the list itself.
        UnbindData(Nothing, Binding.transactionAction.None)
        ' The Finally pairs EndUpdate with this call so drawing resumes even when filling throws.
        BeginUpdate()
        Try

            ' One row with a filler manager present: the row is treated as the parent. Populate
            ' stores it in m_pParentRow and adds the child rows the manager supplies.
            If m_fillerManager IsNot Nothing AndAlso pRows IsNot Nothing AndAlso pRows.Length = 1 Then
                'Remplissage automatique
                Populate(pRows(0))
            Else
                ' Nothing or an empty array: with a filler manager, Populate(Nothing) clears
                ' m_pParentRow and adds whatever GetRows(Nothing) returns; without one, the list
                ' stays empty. Several rows, or one row without a manager, are added directly
                ' without selection, skipping rows flagged DeletedInTransaction.
                If pRows Is Nothing OrElse pRows.Length = 0 Then
                    'Empty
                    Populate(Nothing)
                Else
                    'Filling manuel
                    For Each pRow As IRow In pRows
                        'pour simuler MDBVIEW
                        If Not pRow.DeletedInTransaction Then AddItem(pRow, False)
                    Next
                End If
            End If

        Finally
            EndUpdate()
        End Try

        'Ajout d'un sort automatique après chaque sélection d'une nouvelle relation
        Sort()

        Return Nothing
    End Function

    ''' <summary>
    ''' Each row is added with selection, so every new item in turn becomes the sole selection. The
    ''' block after the loop reselects and scrolls to the item returned for the last row. It does
    ''' nothing when that last row produced no item.
    ''' </summary>
    Public Overridable Function BindNewData(ByVal pRows() As IRow) As Object Implements IBindable.BindNewData
        BeginUpdate()
        Dim item As ListItem = Nothing

        For Each pRow As IRow In pRows
            item = CType(AddItem(pRow, True), ListItem)
        Next

        EndUpdate()

        If item IsNot Nothing Then
            SelectedItems.Clear()
            item.Selected = True
            item.EnsureVisible()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' cancel is never set here, and nothing runs while CausesValidation is False. Items are walked
    ''' from last to first. Each item's row must sit in a DataTable, whose child relations give the
    ''' related rows that are updated first.
    ''' </summary>
    Public Overridable Sub UpdateRow(ByRef cancel As Boolean) Implements IEditable.UpdateRow
        If Not Me.CausesValidation Then Exit Sub

        Dim i As Integer
        For i = Items.Count - 1 To 0 Step -1
            Dim pItem As ListItem = CType(Items.Item(i), ListItem)
            Dim pRow As IRow = pItem.Data

            'Update first other related table
            For Each pRelation As IRelation In CType(pRow.Table, DataTable).ChildRelations
                Dim pOtherRow As IRow = pRow.GetChildRow(pRelation.Name)
                If pOtherRow IsNot Nothing Then pOtherRow.Update(False)
            Next

            'pour simuler MDBVIEW
            If pRow.AddedInTransaction And CType(pRow, DataRow).RowState = DataRowState.Unchanged Then
                ' A row added in the current transaction whose DataRow state is Unchanged after
                ' the child updates loses its AddedInTransaction flag.
                pRow.AddedInTransaction = False
            End If
        Next
    End Sub

    Public Sub UndoRow() Implements IEditable.UndoRow

    End Sub
    'Tiré de DBListView
    'Optimisé apres
    Public Sub AddRow() Implements IEditable.AddRow
        ' Filler path: the new row comes from the filler manager for the stored parent row, is
        ' marked dirty, added without selection and opened at once through the item's double-click
        ' handler. Otherwise the dataset and table names come from the form's query_dataset_name
        ' and query_table_name attributes, so the form must implement IObject.
        If m_fillerManager IsNot Nothing And m_pParentRow IsNot Nothing Then
            'Remplissage automatique
            Dim pRow As IRow = m_fillerManager.CreateRow(m_pParentRow)
            pRow.Dirty = True
            Dim item As ListItem = CType(AddItem(pRow, False), ListItem)
            item.OnDoubleClick(Me.FindForm)
        Else
            Dim DatasetName As String = CStr(CType(Me.FindForm, IObject).Attribute("query_dataset_name", Nothing))
            Dim TableName As String = CStr(CType(Me.FindForm, IObject).Attribute("query_table_name", Nothing))

            Dim pTable As Data.ITable = Workspace.Dataset(DatasetName).Table(TableName)

            If pTable IsNot Nothing Then
                Dim pRow As IRow = pTable.AddNewRow

                Dim item As ListItem = CType(AddItem(pRow, False), ListItem)

                ' The existing selection is not cleared first, unlike in CopyRow, so in a
                ' multi-select list the new item joins it.
                item.Selected = True
                item.EnsureVisible()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Both paths copy the source row's values with CopyItemValue, add the item with selection and
    ''' open it through OnDoubleClick. Without a filler manager or a parent row, the copy goes into
    ''' the source row's own table.
    ''' </summary>
    Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements IEditable.CopyRow
        If m_fillerManager IsNot Nothing And m_pParentRow IsNot Nothing Then

            'Remplissage automatique
            Dim pRow As IRow = m_fillerManager.CreateRow(m_pParentRow)
            pRow.CopyItemValue(pRowToCopy, False)
            ' Only the filler path sets Dirty explicitly.
            pRow.Dirty = True
            Dim item As ListItem = CType(AddItem(pRow, True), ListItem)
            item.OnDoubleClick(Me.FindForm)

        Else
            Dim pTable As ITable = pRowToCopy.Table

            If pTable IsNot Nothing Then
                Dim pRow As IRow = pTable.AddNewRow
                pRow.CopyItemValue(pRowToCopy, False)
                Dim item As ListItem = CType(AddItem(pRow, True), ListItem)
                SelectedItems.Clear()
                item.Selected = True
                item.EnsureVisible()
                item.OnDoubleClick(Me.FindForm)
            End If
        End If
    End Sub


    ''' <summary>
    ''' cancel is never set here. A single selected ListItem is deleted directly. With several
    ''' selected, Items is walked from the end so that an item removed by its own DeleteRow does not
    ''' shift indices still to be visited; selected items that are not ListItems are skipped. No
    ''' selection, or a single selection that is not a ListItem, throws InvalidOperationException.
    ''' </summary>
    Public Sub DeleteRow(ByRef cancel As Boolean) Implements IEditable.DeleteRow
        If SelectedItems.Count = 1 AndAlso (TypeOf SelectedItems(0) Is ListItem) Then
            Dim pItem As ListItem = CType(SelectedItems(0), ListItem)
            pItem.DeleteRow()
        ElseIf SelectedItems.Count > 1 Then
            'Multi-selection
            For i As Integer = Items.Count - 1 To 0 Step -1
                If Items(i).Selected AndAlso TypeOf (Items(i)) Is ListItem Then
                    Dim pItem As ListItem = CType(Items(i), ListItem)
                    pItem.DeleteRow()
                End If
            Next
        Else
            Throw New InvalidOperationException("Nothing to delete")
        End If
    End Sub

    ''' <summary>
    ''' For each item, from last to first, the child rows reached through the row table's child
    ''' relations are refreshed. The row itself is then deleted if it was added in the transaction
    ''' and is still Unchanged; otherwise it is undone and refreshed. Items stay in the list in both
    ''' cases.
    ''' </summary>
    Public Sub RefreshRow() Implements IEditable.RefreshRow
        Dim i As Integer
        For i = Items.Count - 1 To 0 Step -1
            Dim pItem As ListItem = CType(Items(i), ListItem)
            Dim pRow As IRow = pItem.Data

            'Update first other related table
            For Each pRelation As IRelation In CType(pRow.Table, DataTable).ChildRelations
                Dim pOtherRow As IRow = pRow.GetChildRow(pRelation.Name)
                If pOtherRow IsNot Nothing Then pOtherRow.Refresh()
            Next

            'pour simuler MDBVIEW
            If pRow.AddedInTransaction And CType(pRow, DataRow).RowState = DataRowState.Unchanged Then
                pRow.Delete()
                pRow.AddedInTransaction = False
            Else
                pItem.Data.Undo()
                pItem.Data.Refresh()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Delegates to the item-class receiver, which must exist. propagate is passed by reference, so
    ''' the receiver can change it for the caller.
    ''' </summary>
    Public Overridable Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IEditable.GetInfoRow
        Return m_listItemClasses.GetInfoRow(name, propagate, params)
    End Function

#End Region

#Region "API ISelectable"
    ''' <summary>
    ''' Three cases: one selected item locates its own row; several selected items are gathered into
    ''' a row enumerator; with nothing selected every item is used, and an empty list does nothing.
    ''' Each item must be a ListItem, and the one-item case needs its data to be a Row.
    ''' </summary>
    Public Sub Locate() Implements ISelectable.Locate
        If SelectedItems.Count = 1 Then
            Dim item As ListItem = CType(SelectedItems(0), ListItem)
            Dim rows() As Row = {CType(item.Data, Row)}
            rows(0).Locate()
        ElseIf SelectedItems.Count > 1 Then
            Dim pRows(SelectedItems.Count - 1) As IRow
            For i As Integer = 0 To SelectedItems.Count - 1
                Dim item As ListItem = CType(SelectedItems(i), ListItem)
                pRows(i) = item.Data
            Next
            Dim pTable As ITable = pRows(0).Table
            ' The enumerator class comes from the row_assembly_name and rowenum_class_name
            ' attributes of the first row's table, so all rows go to the enumerator of that one
            ' table.
            Dim re As RowEnum = CType(API.Assembly.CreateInstance(CStr(CType(pTable, IObject).Attribute("row_assembly_name", Nothing)), CStr(CType(pTable, IObject).Attribute("rowenum_class_name", Nothing)), Nothing), RowEnum)
            re.SetRows(pRows)
            re.Locate()
        ElseIf Items.Count > 0 Then
            'Aucun  -> tous
            Dim pRows(Items.Count - 1) As IRow
            For i As Integer = 0 To Items.Count - 1
                Dim item As ListItem = CType(Items(i), ListItem)
                pRows(i) = item.Data
            Next
            Dim pTable As ITable = pRows(0).Table
            Dim re As RowEnum = CType(API.Assembly.CreateInstance(CStr(CType(pTable, IObject).Attribute("row_assembly_name", Nothing)), CStr(CType(pTable, IObject).Attribute("rowenum_class_name", Nothing)), Nothing), RowEnum)
            re.SetRows(pRows)
            re.Locate()
        End If

    End Sub
    ''' <summary>
    ''' Same three cases and the same enumerator construction as Locate, ending in AddToSelection
    ''' instead.
    ''' </summary>
    Public Sub AddToSelection() Implements ISelectable.AddToSelection
        If SelectedItems.Count = 1 Then
            Dim item As ListItem = CType(SelectedItems(0), ListItem)
            Dim rows() As Row = {CType(item.Data, Row)}
            rows(0).AddToSelection()
        ElseIf SelectedItems.Count > 1 Then
            Dim pRows(SelectedItems.Count - 1) As IRow
            For i As Integer = 0 To SelectedItems.Count - 1
                Dim item As ListItem = CType(SelectedItems(i), ListItem)
                pRows(i) = item.Data
            Next
            Dim pTable As ITable = pRows(0).Table
            Dim re As RowEnum = CType(API.Assembly.CreateInstance(CStr(CType(pTable, IObject).Attribute("row_assembly_name", Nothing)), CStr(CType(pTable, IObject).Attribute("rowenum_class_name", Nothing)), Nothing), RowEnum)
            re.SetRows(pRows)
            re.AddToSelection()
        ElseIf Items.Count > 0 Then
            'Aucun  -> tous
            Dim pRows(Items.Count - 1) As IRow
            For i As Integer = 0 To Items.Count - 1
                Dim item As ListItem = CType(Items(i), ListItem)
                pRows(i) = item.Data
            Next
            Dim pTable As ITable = pRows(0).Table
            Dim re As RowEnum = CType(API.Assembly.CreateInstance(CStr(CType(pTable, IObject).Attribute("row_assembly_name", Nothing)), CStr(CType(pTable, IObject).Attribute("rowenum_class_name", Nothing)), Nothing), RowEnum)
            re.SetRows(pRows)
            re.AddToSelection()
        End If
    End Sub
#End Region

#Region "API IRelatedDataTarget"
    ''' <summary>
    ''' A hidden list holding exactly one item relates that item even when it is unselected.
    ''' Otherwise the selected items are used, and with none selected nothing happens. pRows holds
    ''' the list items themselves, and .Data on them is resolved late-bound.
    ''' </summary>
    Public Sub SetRelated(ByVal relatedRow As IRow) Implements IRelatedDataTarget.SetRelated
        Dim pRows As New ArrayList
        Dim bAlreadyOnse As Boolean = False
        If Items.Count = 1 AndAlso Not Me.Visible Then
            pRows.Add(Items.Item(0))
        Else
            If SelectedItems.Count = 0 Then
                Exit Sub
            Else
                For i As Integer = 0 To SelectedItems.Count - 1
                    pRows.Add(SelectedItems.Item(i))
                Next
            End If
        End If
        Dim pParentRow As Row = CType(pRows.Item(0).Data, Row)
        Dim pTable As DataTable = pParentRow.Table
        ' The related row's table is searched for a relation named after the list rows' table.
        ' Finding one means parents are set directly; finding none means link rows are built in
        ' SetMultipleRelation.
        Dim pRelation As Relation = CType(relatedRow.Table.FindRelation(CType(pParentRow.Table, ITable).Name), Relation)

        If pRelation IsNot Nothing Then
            'La relation existe dans dmd
            For i As Integer = 0 To pRows.Count - 1
                ' The relation's direction decides which side becomes the parent. Either the list
                ' rows take the related row as parent, or the related row takes the first list row
                ' as parent and the loop stops.
                Dim pRow As Row = CType(pRows.Item(i).Data, Row)
                If pRelation.ParentTable.TableName = relatedRow.Table.Name Then
                    pRow.SetParent(relatedRow, pRelation.Name)
                Else
                    relatedRow.SetParent(pRow, pRelation.Name)
                    ' Shown only in the reverse direction, where the loop stops after the first
                    ' item. The message says only the first selected item will be linked to its
                    ' parent.
                    If SelectedItems.Count > 1 Then
                        Const msg As String = "Attention, seul le premier élément sélectionné sera associé à son parent."
                        App.InfoMsgBox.Show(msg, "SetRelated", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                    End If
                    Exit For
                End If
            Next
        Else
            ' ok 19/10/2007 pour modif section FR2 traitement des relations
            For i As Integer = 0 To pRows.Count - 1
                ' Each chosen item gets its own link rows.
                SetMultipleRelation(CType(pRows(i), ListItem), pTable, relatedRow)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rows come from RequestData rather than Data. One or several selected items give their rows;
    ''' with nothing selected, all items are returned; an empty list returns Nothing rather than an
    ''' empty array. The Row array is returned as IRow() through array covariance.
    ''' </summary>
    Public Function GetBindedRows() As IRow() Implements IRelatedDataTarget.GetBindedRows
        Dim pRows() As Row = Nothing
        If SelectedItems.Count = 1 Then
            Dim pItem As ListItem = CType(SelectedItems(0), ListItem)
            ReDim pRows(0)
            pRows(0) = CType(pItem.RequestData, Row)
        ElseIf SelectedItems.Count > 1 Then
            ReDim pRows(SelectedItems.Count - 1)
            For i As Integer = 0 To SelectedItems.Count - 1
                Dim pItem As ListItem = CType(SelectedItems(i), ListItem)
                pRows(i) = CType(pItem.RequestData, Row)
            Next
        Else
            If Items.Count > 0 Then
                'Aucun  -> tous
                ReDim pRows(Items.Count - 1)
                For i As Integer = 0 To Items.Count - 1
                    Dim pItem As ListItem = CType(Items(i), ListItem)
                    pRows(i) = CType(pItem.RequestData, Row)
                Next
            End If
        End If
        Return pRows
    End Function
#End Region

#Region "Filler"
    ''' <summary>
    ''' Does nothing without a filler manager. The row is stored as the parent even when it is
    ''' Nothing. The manager's rows are appended without clearing Items first, so callers clear the
    ''' list beforehand, as BindData does.
    ''' </summary>
    Public Sub Populate(ByVal row As IRow) Implements IListView.Populate
        If m_fillerManager Is Nothing Then Exit Sub
        m_pParentRow = row

        For Each r As IRow In m_fillerManager.GetRows(row)
            Dim pItem As IListItem = AddItem(r, False)
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when the row is Nothing, there is no item-class receiver, IsFiltered rejects
    ''' the row, or the receiver returns no item. The receiver gets a one-element array, and its
    ''' result must be a ListItem. The item's Data is set before it is added, so the adding events
    ''' can read the row.
    ''' </summary>
    Public Function AddItem(ByVal row As IRow, ByVal bSelect As Boolean) As IListItem Implements IListView.AddItem
        ' add une ligne à la liste à partir d'une IRow.
        ' le moteur de rendu sera assemblyname.classname selon le contenu d'un child de la table "list_item_classes"
        If row Is Nothing OrElse m_listItemClasses Is Nothing Then Return Nothing
        Dim pItem As ListItem = Nothing
        If IsFiltered(row) Then
            pItem = CType(m_listItemClasses.BindData(New IRow() {row}, ""), ListItem)
            If pItem Is Nothing = False Then
                pItem.Data = row
                Me.AddItem(pItem)
            End If
        End If
        If bSelect AndAlso pItem IsNot Nothing Then
            SelectedItems.Clear()
            pItem.Selected = True
            pItem.EnsureVisible()
        End If
        Return pItem
    End Function

    ''' <summary>
    ''' OnAdding runs before insertion and may set cancel; the item's Remove is then called and
    ''' nothing is inserted. Inserting at Items.Count appends. An AppException from insertion or
    ''' OnAdd passes through unchanged; any other exception is wrapped in an AppException.
    ''' </summary>
    Public Sub AddItem(ByVal item As ListItem) Implements IListView.AddItem
        'Raises a row adding event
        If item Is Nothing Then Exit Sub
        Dim cancel As Boolean = False
        item.OnAdding(cancel)
        If cancel Then
            item.Remove()
            Exit Sub
        End If

        Try
            Me.Items.Insert(Me.Items.Count, item)
            item.OnAdd()
        Catch ae As AppException
            Throw ae
        Catch ex As Exception
            Throw New AppException(ex)
        End Try
    End Sub

#End Region

#Region "Events"
    Property AlwaysDisabled() As Boolean Implements IListView.AlwaysDisabled
        Get
            Return m_bAlwaysDisabled
        End Get
        Set(ByVal Value As Boolean)
            m_bAlwaysDisabled = Value
        End Set
    End Property
    ''' <summary>
    ''' Only a single selected ListItem is opened; a double click with several items selected does
    ''' nothing here.
    ''' </summary>
    Private Sub ListView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        If SelectedItems.Count = 1 AndAlso (TypeOf SelectedItems(0) Is ListItem) Then
            Dim item As ListItem = CType(SelectedItems(0), ListItem)
            item.OnDoubleClick(Me.FindForm)
        End If
    End Sub
    ''' <summary>
    ''' Clicks is 2 only on the second press of a double click, so any other press clears the flag.
    ''' The coordinates go through CShort, which throws OverflowException outside the Int16 range.
    ''' </summary>
    Private Sub ListView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        If e.Clicks = 2 Then
            m_bDoubleClick = True
        Else
            m_bDoubleClick = False
        End If
        m_iPosX = CShort(e.X)
        m_iPosY = CShort(e.Y)
    End Sub
    ''' <summary>
    ''' A double click over empty space presses the form's add button, found through
    ''' modGlobal.GetControlAdd on the parent and then on the grandparent. It does so only when the
    ''' button exists and is enabled, and the flag is cleared before PerformClick. An item under the
    ''' pointer that is not a ListItem makes the cast throw, and the handler rethrows it.
    ''' </summary>
    Private Sub ListView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        Dim I As Int16
        Dim iColumn As Int16 = 0
        I = 0
        Dim item As ListItem
        Try
            item = CType(GetItemAt(e.X, e.Y), ListItem)

            If m_bDoubleClick And item Is Nothing Then
                Dim cmd As Button = modGlobal.GetControlAdd(Me.Parent)
                If cmd Is Nothing AndAlso Me.Parent.Parent IsNot Nothing Then cmd = modGlobal.GetControlAdd(Me.Parent.Parent)

                If cmd IsNot Nothing AndAlso cmd.Enabled Then
                    m_bDoubleClick = False
                    cmd.PerformClick()
                End If
            End If
        Catch e2 As Exception
            Throw (e2)
        End Try
    End Sub
    ''' <summary>
    ''' Raises OnClick only for a single selected ListItem; multiple selection and deselection raise
    ''' nothing.
    ''' </summary>
    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.SelectedIndexChanged
        If Not m_bRaiseSelectedChanged Then Exit Sub
        If SelectedItems.Count = 1 AndAlso (TypeOf SelectedItems(0) Is ListItem) Then
            Dim item As ListItem = CType(SelectedItems(0), ListItem)
            item.OnClick(Me.FindForm)
        End If
    End Sub
    ''' <summary>
    ''' Example: on a list sorted by column 0, clicking column 2 sorts it ascending; clicking column
    ''' 2 again switches to descending, and a third click goes back to ascending. When no comparer
    ''' exists yet, one is created ascending on the clicked column and installed as the sorter.
    ''' </summary>
    Private Sub ListView_ColumnClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnClickEventArgs) Handles Me.ColumnClick
        If m_listViewComparer Is Nothing Then
            m_listViewComparer = New ListViewItemComparer(e.Column, SortOrder.Ascending)
            Me.ListViewItemSorter = m_listViewComparer
        ElseIf m_listViewComparer.sortColumn = e.Column Then
            If m_listViewComparer.sortOrder = SortOrder.Ascending Then
                m_listViewComparer.sortOrder = SortOrder.Descending
            Else
                m_listViewComparer.sortOrder = SortOrder.Ascending
            End If
            Me.Sort()
        Else
            m_listViewComparer.sortColumn = e.Column
            m_listViewComparer.sortOrder = SortOrder.Ascending
            Me.Sort()
        End If
    End Sub
    ''' <summary>
    ''' When the list becomes visible with items and no selection, the last item is selected. Its
    ''' OnClick is raised once, directly through CallSelectedIndexChanged, while the event handler
    ''' is muted.
    ''' </summary>
    Private Sub ListView_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        'Selection du dernier item visible (carte p&j)
        If Items.Count > 0 And Visible And SelectedItems.Count = 0 Then
            m_bRaiseSelectedChanged = False
            Dim item As ListItem = CType(Items.Item(Items.Count - 1), ListItem)
            item.Selected = True
            item.EnsureVisible()
            CallSelectedIndexChanged(item)
            m_bRaiseSelectedChanged = True
        End If
    End Sub
#End Region

#Region "Custom"

    Private Sub CallSelectedIndexChanged(ByVal listItemSelected As ListItem)
        listItemSelected.OnClick(Me.FindForm)
    End Sub

    ''' <summary>
    ''' A point of the list in its parent's coordinates. The editable lists' editors lie on the
    ''' parent, over their cell and brought in front of the list, since Mono keeps a list view's
    ''' own item area above the controls placed in the list.
    ''' </summary>
    Protected Function CellLocation(ByVal x As Integer, ByVal y As Integer) As System.Drawing.Point
        ' Maps list-client coordinates through the screen. With the list's client area at (100,
        ' 40) in the parent's client area, (10, 5) becomes (110, 45). The list must have a parent.
        Return Me.Parent.PointToClient(Me.PointToScreen(New System.Drawing.Point(x, y)))
    End Function

    'renvoie si le sous-item du listview est visible ou non
    '   true si il est visible, false sinon
    Protected Overridable Function IsFiltered(ByVal row As IRow) As Boolean
        ' Always True here, so AddItem keeps every row; a subclass overrides this to drop rows.
        Return True
    End Function

    ''' <summary>
    ''' The class named by the node's assembly_name and class_name gets this list as its constructor
    ''' argument, then Create(Me, element). The instance is not kept here; ColumnHeaders, for one,
    ''' adds the columns to the list during its Create. Nothing happens when the node or the
    ''' instance is missing.
    ''' </summary>
    Protected Sub CreateColumnHeaders(ByVal xmlElement As System.Xml.XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Dim pXml As New API.XML(xmlElement)
        Dim nodeManager As IObject = CType(pXml.CreateInstance("assembly_name", "class_name", New Object() {Me}), IObject)
        If nodeManager IsNot Nothing Then nodeManager.Create(Me, xmlElement)
    End Sub
    ''' <summary>
    ''' Built with no constructor arguments; its Create receives this list as its parent.
    ''' </summary>
    Protected Sub CreateFillerManager(ByVal xmlElement As System.Xml.XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Dim pXml As New API.XML(xmlElement)
        m_fillerManager = CType(pXml.CreateInstance("assembly_name", "class_name", Nothing), Control.Filler.IManager)
        If m_fillerManager IsNot Nothing Then CType(m_fillerManager, IObject).Create(Me, xmlElement)
    End Sub
    ''' <summary>
    ''' Same pattern as CreateFillerManager. Without this node, AddItem returns Nothing for every
    ''' row.
    ''' </summary>
    Protected Sub CreateListItemClasses(ByVal xmlElement As System.Xml.XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Dim pXml As New API.XML(xmlElement)
        m_listItemClasses = CType(pXml.CreateInstance("assembly_name", "class_name", Nothing), Binding.IDataReceiver)
        If m_listItemClasses IsNot Nothing Then CType(m_listItemClasses, IObject).Create(Me, xmlElement)
    End Sub


    'Attribue la relation n:n manuellement entre les 2 objets
    Protected Sub SetMultipleRelation(ByVal listItemSelected As ListItem, ByVal pTable As DataTable, ByVal relatedRow As IRow)
        ' For each child relation of the list row's table, the child table's parent relations are
        ' searched for one coming from the related row's table; that child table is the link
        ' table. Example: list table A with relation A to L on L.A_ID, relation B to L on L.B_ID,
        ' and a related row from B. A new L row gets A_ID from the list row and B_ID from the
        ' related row. Exit For leaves only the inner loop, so further child relations of A can
        ' add more link rows.
        Dim pParentRow As Row = CType(listItemSelected.Data, Row)
        Dim pRelation As Relation = Nothing
        For Each pRelation In pTable.ChildRelations
            'Pas le sens de la relation
            'Ce cas est réglé par la forme ou l'object qui a l'attribut relation_name non vide
            For Each pParentRelation As Relation In pRelation.ChildTable.ParentRelations
                If pParentRelation.ParentTable.TableName = relatedRow.Table.Name Then
                    Dim pRelationRow As IRow = CType(pParentRelation.ChildTable, ITable).AddNewRow
                    For i As Integer = 0 To pRelation.ChildColumns.Length - 1
                        pRelationRow.Item(pRelation.ChildColumns(i).ColumnName) = pParentRow.Item(pRelation.ParentColumns(i).ColumnName)
                    Next
                    For i As Integer = 0 To pParentRelation.ChildColumns.Length - 1
                        pRelationRow.Item(pParentRelation.ChildColumns(i).ColumnName) = relatedRow.Item(pParentRelation.ParentColumns(i).ColumnName)
                    Next
                    Try
                        ' The link row is saved before it is marked dirty, so an update failure
                        ' leaves the dirty flag unset.
                        pRelationRow.Update(False)
                        'Ajout d'un dirty
                        pRelationRow.Dirty = True
                    Catch ae As AppException
                        Throw ae
                    Catch ex As Runtime.InteropServices.COMException
                        ' This error code becomes a French message saying the relation already
                        ' exists. Other COM errors and other exceptions are wrapped in
                        ' AppException.
                        If ex.ErrorCode = -2147467259 Then 'Indexes not unique
                            Throw New AppException("Impossible de créer la relation entre " & relatedRow.Table.Name & " à " & pParentRow.Table.TableName & ". Elle existe déjà.")
                        Else
                            Throw New AppException(CType(ex, System.Exception))
                        End If
                    Catch ex As Exception
                        Throw New AppException(ex)
                    End Try

                    'Relation reverse
                    If pParentRelation.Attribute("create_reverse", Nothing) = True Then
                        ' The reverse row swaps the sides: the child columns of pRelation take the
                        ' related row's values, and those of pParentRelation take the list row's.
                        ' Columns are matched by position, so the two relations need the same
                        ' number of columns.
                        Dim pReverseRelation As IRow = CType(pParentRelation.ChildTable, ITable).AddNewRow

                        'parent pParentRelation->child pRelation
                        For i As Integer = 0 To pRelation.ChildColumns.Length - 1
                            pReverseRelation(pRelation.ChildColumns(i).ColumnName) = relatedRow.Item(pParentRelation.ParentColumns(i).ColumnName)
                        Next
                        'child pParentRelation->no relation
                        For i As Integer = 0 To pParentRelation.ChildColumns.Length - 1
                            pReverseRelation(pParentRelation.ChildColumns(i).ColumnName) = pParentRow.Item(pRelation.ParentColumns(i).ColumnName)
                        Next
                        ' When the link table has a GID_COPIE column, each of the two link rows
                        ' stores the other's GID. The first row, already saved, is updated again
                        ' to keep its new value.
                        If pReverseRelation.Table.Column("GID_COPIE") IsNot Nothing Then
                            pReverseRelation.Item("GID_COPIE") = pRelationRow.Item("GID")
                            pRelationRow.Item("GID_COPIE") = pReverseRelation.Item("GID")
                            pRelationRow.Update(False)
                        End If

                        Try
                            pReverseRelation.Update(False)
                            'Ajout d'un dirty
                            pReverseRelation.Dirty = True
                        Catch ae As AppException
                            Throw ae
                        Catch ex As Runtime.InteropServices.COMException
                            If ex.ErrorCode = -2147467259 Then 'Indexes not unique
                                Throw New AppException("Impossible de créer la relation entre " & relatedRow.Table.Name & " à " & pParentRow.Table.TableName & ". Elle existe déjà.")
                            Else
                                Throw New AppException(CType(ex, System.Exception))
                            End If
                        Catch ex As Exception
                            Throw New AppException(ex)
                        End Try
                    End If
                    Exit For
                End If
            Next
        Next

    End Sub

#End Region
End Class

End Namespace
