' Extends DataRow with application behaviour: cancelable and after events around update, delete
' and undo, cascading of deletes and undos to child rows, relation navigation, column validation,
' generated values, dirty tracking and autonumber handling around inserts. Delete calls Update
' right away. Update raises the cancelable event, inserts pending parents first, writes through
' Table.Update and then notifies listeners and the parent named by RelationToSetModified. Every
' assignment goes through the Item setter, which skips equal values, regenerates dependent columns
' and recomputes Dirty against a value snapshot kept in m_dirtyValues. While m_currentProcessing
' is Undo, assignments are ignored, so handlers running during Undo cannot write values back.
#Region " Imports "
Imports System.ComponentModel
#End Region

Public Class Row
    Inherits DataRow
    Implements IRow
    Implements IRowEvents

#Region "Nested types"
#Region "Enum"
    ''' <summary>
    ''' Within this class only Undo is tested: while m_currentProcessing holds it, the Item setter
    ''' drops every assignment. None is the default value of the field.
    ''' </summary>
    Public Enum [Processing]
        None = 0
        Insert = 1
        Update = 2
        [Delete] = 3
        Undo = 4
    End Enum
#End Region
#End Region

#Region " Delegates "
    ''' <summary>
    ''' Raised only through the *_TF methods and OnRowDeleted. OnRowUpdating and OnRowDeleting carry
    ''' a CancelEventArgs, and Update rolls the row back with Undo when a handler sets Cancel.
    ''' </summary>
    Public Event OnRowUpdating As IRowEvents.OnRowUpdatingEventHandler Implements IRowEvents.OnRowUpdating
    Public Event OnRowUpdate As IRowEvents.OnRowUpdateEventHandler Implements IRowEvents.OnRowUpdate
    Public Event OnRowDeleting As IRowEvents.OnRowDeletingEventHandler Implements IRowEvents.OnRowDeleting
    Public Event OnRowDelete As IRowEvents.OnRowDeleteEventHandler Implements IRowEvents.OnRowDelete
    Public Event OnRowUndo As IRowEvents.OnRowUndoEventHandler Implements IRowEvents.OnRowUndo
#End Region

#Region " Members "

    ''' <summary>
    ''' Set by Create. Workspace uses it only when it is an IDataObject, and Status reads it as an
    ''' ITable.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pXmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Created empty in the constructor. Attribute returns the caller's default for any name it
    ''' does not hold.
    ''' </summary>
    Protected m_pAttributes As Hashtable
    Protected m_currentProcessing As Processing
    Private m_rowUpdatedInTransaction As Row       'as a result of transaction
    ''' <summary>
    ''' Backing field of Dirty. The constructor starts it False, and Update treats an Unchanged row
    ''' that is still dirty as needing a write.
    ''' </summary>
    Private m_dirty As Boolean
    ''' <summary>
    ''' Snapshot of column values taken when Dirty goes from True to False. SetDirty compares
    ''' current values against it and falls back to the Original row version while it is Nothing or
    ''' empty.
    ''' </summary>
    Private m_dirtyValues As Hashtable

    ''' <summary>
    ''' Set only from outside. Update keeps a detached row dirty when DeletedInTransaction is True.
    ''' </summary>
    Protected m_bAddedInTransaction As Boolean = False
    Protected m_bDeletedInTransaction As Boolean = False

#End Region
#Region " Shared Methods "
#End Region
#Region " Class Methods "

    ''' <summary>
    ''' The DataRowBuilder comes from the table's row creation, so rows are built by the table, not
    ''' by callers. The row starts clean, and m_dirtyValues stays Nothing until the first snapshot.
    ''' </summary>
    Public Sub New(ByVal rb As DataRowBuilder)
        MyBase.New(rb)
        Trace.WriteLine("Custom ROW created : " & Me.GetType().FullName)
        Me.m_pAttributes = New Hashtable
        Me.m_dirty = False
    End Sub
#End Region
#Region " Class Interface Methods "

#Region "   Implements IRow "

    ''' <summary>
    ''' Only stores the references. The XML element is kept for subclasses and is not read anywhere
    ''' in this class.
    ''' </summary>
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IRow.Create
        Me.m_pParent = Parent
        Me.m_pXmlElement = XMLElement
    End Sub

    Public Overridable Sub Destroy() Implements IRow.Destroy
        Return
    End Sub

    Public ReadOnly Property Workspace() As IWorkspace Implements IRow.Workspace
        Get
            ' Returns Nothing when the row has no parent or the parent is not an IDataObject, so
            ' callers must handle a missing workspace.
            If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is IDataObject Then Return Nothing
            Return CType(m_pParent, IDataObject).Workspace
        End Get
    End Property

#End Region

#Region "   Implements IDataRowLevel "

    Public Property AddedInTransaction() As Boolean Implements IRow.AddedInTransaction
        Get
            Return m_bAddedInTransaction
        End Get
        Set(ByVal Value As Boolean)
            m_bAddedInTransaction = Value
        End Set
    End Property

    Public Property DeletedInTransaction() As Boolean Implements IRow.DeletedInTransaction
        Get
            Return m_bDeletedInTransaction
        End Get
        Set(ByVal Value As Boolean)
            m_bDeletedInTransaction = Value
        End Set
    End Property

    ''' <summary>
    ''' Delete de la ligne
    ''' </summary>
    Public Overridable Sub Delete() Implements IRow.Delete
        ' A detached row is not in any table, so it returns without cascading, writing or raising
        ' events.
        If Me.RowState = DataRowState.Detached Then Exit Sub
        Dim relatedRow As IRow = Nothing
        ' Verifier la relation pour ne pas "modifier faussement" une ligne
        If CType(MyBase.Table, ITable).RelationToSetModified <> String.Empty Then
            relatedRow = GetParentRow(CType(MyBase.Table, ITable).RelationToSetModified)
        End If

        ' Children are deleted while this row is still current, because GetChildRows returns an
        ' empty array for Deleted rows. Each child's Delete runs its own cascade and Update, so
        ' the deepest rows are written first.
        Me.DeleteChildRows()
        App.Trace(CStr("tfDLLxmlData-Row-Delete-" & MyBase.Table.TableName & "-" & Me.ItemArray(0)), App.logSeverity.Debug)
        ' Marks an existing row Deleted, or detaches a row that was only Added.
        MyBase.Delete()

        Me.Dirty = True
        App.CurrentDataChangedState = True

        ' The delete is written immediately. If an OnRowDeleting handler cancels, Update calls
        ' Undo, which restores the row.
        Me.Update()

        ' Modifier le champ "Aggrege_modifié" de la ligne parent
        If Not relatedRow Is Nothing Then
            ' Runs only when the parent's table has the counter column. DBNull becomes 1 and any
            ' other value is increased by one, for example 3 becomes 4. The parent is then flagged
            ' dirty and raises OnRowUpdate without being written.
            If relatedRow.Table("AGGREGATE_MODIFIED") IsNot Nothing Then
                If TypeOf relatedRow("AGGREGATE_MODIFIED") Is DBNull Then
                    relatedRow("AGGREGATE_MODIFIED") = 1
                Else
                    relatedRow("AGGREGATE_MODIFIED") = relatedRow("AGGREGATE_MODIFIED") + 1
                End If
            End If
            relatedRow.Dirty = True
            relatedRow.ValueUpdated()
        End If
    End Sub

    ''' <summary>
    ''' Suppression des lignes enfants
    ''' </summary>
    Private Sub DeleteChildRows()
        Try
            Dim Relation As Relation
            ' Only relations with a child key constraint cascade, so rows linked through plain
            ' relations are left untouched.
            For Each Relation In MyBase.Table.ChildRelations
                If Relation.ChildKeyConstraint IsNot Nothing Then
                    Dim rowChilds() As IRow = Me.GetChildRows(Relation.Name)

                    'deleting children rows
                    Dim childRow As IRow
                    For Each childRow In rowChilds
                        childRow.Delete()
                    Next
                End If
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Returns the count reported by Table.Update. It returns 1 without writing for an Unchanged,
    ''' clean row, and 0 when a handler cancels.
    ''' </summary>
    Public Overridable Function Update(Optional ByVal bUpdateOnDirty As Boolean = False) As Integer Implements IRow.Update
        Dim nbRowChanged As Integer = 0

        ' With bUpdateOnDirty an Unchanged row still regenerates its on-update values and raises
        ' OnRowUpdate. A generated change makes the row Modified, and the state read below sees
        ' that. An Unchanged row that is dirty falls through to a write.
        If Me.RowState = DataRowState.Unchanged Then
            If bUpdateOnDirty Then
                Me.SetValueByGeneratorOnUpdate()
                OnRowUpdate_TF()
            End If
            If Not m_dirty Then Return 1
        End If

        Dim Table As Table = CType(MyBase.Table, Table)
        Dim State As DataRowState = Me.RowState

        ' Deleted rows raise OnRowDeleting. Modified and Added rows raise OnRowUpdating, which
        ' first runs the on-update generators. Detached or Unchanged rows raise neither before the
        ' write.
        Dim eventArg As New CancelEventArgs(False)
        If State = DataRowState.Deleted Then
            Me.OnRowDeleting_TF(eventArg)
        ElseIf State = DataRowState.Modified Or State = DataRowState.Added Then
            Me.OnRowUpdating_TF(eventArg)
        End If
        ' A cancelled operation is rolled back in memory and nothing is written.
        If eventArg.Cancel Then
            Me.Undo()
            Return nbRowChanged
        End If

        Dim bInsert As Boolean = (Me.RowState = DataRowState.Added)
        If bInsert Then
            Dim parentRow As IRow = Nothing
            ' Parents that are still Added are written first so their keys exist in the store
            ' before this child. Each parent's own Update repeats this, so ancestors are inserted
            ' from the top down.
            For Each parentRelation As Relation In Table.ParentRelations
                parentRow = Me.GetParentRow(parentRelation.RelationName)
                If parentRow IsNot Nothing AndAlso CType(parentRow, DataRow).RowState = DataRowState.Added Then parentRow.Update()
            Next
            ' The sequence-based provider gets its number before the insert, and the
            ' identity-based providers read theirs right after it, on the same insert connection.
            Me.SetAutoNumberGenerated()
            nbRowChanged = Table.Update(New IRow() {Me})
            'get the autonumber for new row
            Me.GetAutoNumberGenerated()
        Else
            nbRowChanged = Table.Update(New IRow() {Me})
        End If

        ' Clearing Dirty also snapshots the written values as the new baseline. A row detached by
        ' a delete inside a transaction stays dirty instead.
        If Me.RowState = DataRowState.Detached And Me.DeletedInTransaction Then
            Me.Dirty = True ' On garde la ligne en état modifié pour tenir compte de la transaction.
        Else
            Me.Dirty = False
        End If
        ' The state captured before the write decides the after-event, because a written row's
        ' RowState has changed by now. Detached rows, such as a deleted Added row, also raise
        ' OnRowDelete.
        If State = DataRowState.Deleted Or State = DataRowState.Detached Then
            OnRowDelete_TF()
        ElseIf State = DataRowState.Modified Or State = DataRowState.Added Then
            OnRowUpdate_TF()

            ' Modifier le parent
            Dim relatedRow As IRow = Nothing
            If CType(MyBase.Table, ITable).RelationToSetModified <> String.Empty Then
                relatedRow = GetParentRow(CType(MyBase.Table, ITable).RelationToSetModified)
                If Not relatedRow Is Nothing Then relatedRow.ValueUpdated()
            End If

        End If
        Return nbRowChanged
    End Function

    ''' <summary>
    ''' Raises OnRowUpdate without writing anything. Child rows use it to tell a parent that derived
    ''' values may have changed.
    ''' </summary>
    Public Overridable Sub ValueUpdated() Implements IRow.ValueUpdated
        Me.OnRowUpdate_TF()
    End Sub

    ''' <summary>
    ''' The table attribute relation_to_locate names a relation, which is looked up first among the
    ''' child relations and then among the parent relations. The related rows go to a RowEnum
    ''' created from the related table's row_assembly_name and rowenum_class_name attributes. An
    ''' empty name or a missing relation does nothing. Other exceptions are wrapped in AppException.
    ''' </summary>
    Public Overridable Sub Locate() Implements IRow.Locate
        Try
            Dim currentTable As ITable = CType(MyBase.Table, ITable)
            Dim relationName As String = CStr(currentTable.Attribute("relation_to_locate"))
            If relationName = String.Empty Then
            Else
                Dim locateRelation As IRelation = MyBase.Table.ChildRelations.Item(relationName)
                If locateRelation IsNot Nothing Then
                    Dim rows() As IRow = Me.GetChildRows(locateRelation.Name)
                    If rows IsNot Nothing AndAlso rows.Length > 0 Then
                        Dim rowEnumerator As RowEnum = CType(API.Assembly.CreateInstance(CStr(rows(0).Table.Attribute("row_assembly_name")), _
                                                                           CStr(rows(0).Table.Attribute("rowenum_class_name")), Nothing), RowEnum)
                        rowEnumerator.SetRows(rows)
                        rowEnumerator.Locate()
                    End If
                Else
                    locateRelation = MyBase.Table.ParentRelations.Item(relationName)
                    If locateRelation IsNot Nothing Then
                        Dim rows() As IRow = Me.GetParentRows(locateRelation.Name)
                        If rows IsNot Nothing AndAlso rows.Length > 0 Then
                            Dim rowEnumerator As RowEnum = CType(API.Assembly.CreateInstance(CStr(rows(0).Table.Attribute("row_assembly_name")), _
                                                                               CStr(rows(0).Table.Attribute("rowenum_class_name")), Nothing), RowEnum)
                            rowEnumerator.SetRows(rows)
                            rowEnumerator.Locate()
                        End If
                    End If
                End If
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets outside code raise OnRowDelete directly, without running Update.
    ''' </summary>
    Public Sub OnRowDeleted() Implements IRow.OnRowDeleted
        RaiseEvent OnRowDelete(Me, New System.EventArgs)
    End Sub

    Public Overridable Sub AddToSelection() Implements IRow.AddToSelection
    End Sub

    '''<summary>
    ''' Return the first child row 
    ''' </summary>
    Public Function GetChildRow(ByVal RelationName As String) As IRow Implements IRow.GetChildRow
        ' Detached rows return Nothing. The navigation pattern shared with the other relation
        ' methods works like this: dataset constraints are switched off, and the child table's
        ' BeforeGetChildRows runs before the base lookup. The flag is restored in Finally, before
        ' the rows are read.
        If Me.RowState = DataRowState.Detached Then Return Nothing

        Dim bEnableConstraintBeforeOperation As Boolean
        Dim rowDataset As IDataset = CType(MyBase.Table.DataSet, IDataset)
        bEnableConstraintBeforeOperation = rowDataset.EnableConstraint
        Try
            rowDataset.EnableConstraint = False
            Dim Relation As Relation = MyBase.Table.ChildRelations(RelationName)

            If Relation Is Nothing Then
                ' The placeholders %0 and %1 take the relation and table names. A name that
                ' belongs to a parent relation gets its own warning, since it points the wrong
                ' way.
                If MyBase.Table.ParentRelations(RelationName) IsNot Nothing Then
                    App.Trace("La relation '%0' n'a pas pour parent la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                Else
                    App.Trace("La relation '%0' n'est pas définie pour la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                End If
                Return Nothing
            Else
                'raise event BeforeGetChildRows on the child table
                CType(Relation.ChildTable, Table).BeforeGetChildRows(Me, Relation)
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la récupération des lignes enfants pour la relation " & RelationName & ".")
        Finally
            rowDataset.EnableConstraint = bEnableConstraintBeforeOperation
        End Try
        ' The base lookup runs after Finally, so it runs with the caller's original constraint
        ' setting.
        Return API.Data.GenerateIRow(MyBase.GetChildRows(RelationName))
    End Function

    Public Function GetChildRows(ByVal RelationName As String) As IRow() Implements IRow.GetChildRows
        ' Detached and Deleted rows return an empty array, never Nothing, so callers can loop over
        ' the result directly.
        If Me.RowState = DataRowState.Detached OrElse Me.RowState = DataRowState.Deleted Then Return New IRow() {}

        Dim bEnableConstraintBeforeOperation As Boolean
        Dim rowDataset As IDataset = CType(MyBase.Table.DataSet, IDataset)
        bEnableConstraintBeforeOperation = rowDataset.EnableConstraint
        Try
            rowDataset.EnableConstraint = False
            Dim Relation As Relation = MyBase.Table.ChildRelations(RelationName)

            If Relation Is Nothing Then
                If MyBase.Table.ParentRelations(RelationName) IsNot Nothing Then
                    App.Trace("La relation '%0' n'a pas pour parent la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                Else
                    App.Trace("La relation '%0' n'est pas définie pour la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                End If
                Return New IRow() {}
            Else
                'raise event BeforeGetChildRows on the child table
                CType(Relation.ChildTable, Table).BeforeGetChildRows(Me, Relation)
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la récupération des lignes enfants pour la relation " & RelationName & ".")
        Finally
            rowDataset.EnableConstraint = bEnableConstraintBeforeOperation
        End Try
        Return API.Data.GenerateIRows(MyBase.GetChildRows(RelationName), -1)
    End Function

    Public Function HasChildren(ByVal RelationName As String) As Boolean Implements IRow.HasChildren
        ' The answer comes entirely from the child table's BeforeHasChildren. No rows are read
        ' here, and the Finally still restores the constraint flag after the Return.
        If Me.RowState = DataRowState.Detached Then Return False

        Dim bEnableConstraintBeforeOperation As Boolean
        Dim rowDataset As IDataset = CType(MyBase.Table.DataSet, IDataset)
        bEnableConstraintBeforeOperation = rowDataset.EnableConstraint
        Try
            rowDataset.EnableConstraint = False
            Dim Relation As Relation = MyBase.Table.ChildRelations(RelationName)

            If Relation Is Nothing Then
                If MyBase.Table.ParentRelations(RelationName) IsNot Nothing Then
                    App.Trace("La relation '%0' n'a pas pour parent la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                Else
                    App.Trace("La relation '%0' n'est pas définie pour la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                End If
                Return False
            Else
                'raise event BeforeGetChildRows on the child table
                Return CType(Relation.ChildTable, Table).BeforeHasChildren(Me, Relation)
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la récupération des lignes enfants pour la relation " & RelationName & ".")
        Finally
            rowDataset.EnableConstraint = bEnableConstraintBeforeOperation
        End Try
    End Function

    ''' <summary>
    ''' With an empty relation name the base SetParentRow picks the relation between the two tables.
    ''' A named relation that is not a parent relation is skipped silently, yet generators,
    ''' OnRowUpdate and the dirty flags still run.
    ''' </summary>
    Public Sub SetParent(ByVal parentRow As IRow, ByVal relationName As String) Implements IRow.SetParent
        Try
            If relationName = String.Empty Then
                SetParentRow(CType(parentRow, DataRow))
            Else
                Dim Relation As Relation = MyBase.Table.ParentRelations(relationName)
                If Relation IsNot Nothing Then
                    BeginEdit()
                    SetParentRow(CType(parentRow, DataRow), Relation)
                    EndEdit()
                End If
            End If
            SetValueByGeneratorOnUpdate()
            OnRowUpdate_TF()
            Me.Dirty = True
            App.CurrentDataChangedState = True
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Impossible de mettre à jour le parent")
        End Try
    End Sub

    Public Function GetParentRow(ByVal RelationName As String) As IRow Implements IRow.GetParentRow
        ' Unlike the child methods, this one works when the table has no dataset: the constraint
        ' flag is only touched when a dataset exists. Deleted rows are not excluded here.
        If Me.RowState = DataRowState.Detached Then Return Nothing

        Dim bEnableConstraintBeforeOperation As Boolean
        Dim rowDataset As IDataset = CType(MyBase.Table.DataSet, IDataset)
        If Not rowDataset Is Nothing Then
            bEnableConstraintBeforeOperation = rowDataset.EnableConstraint
            rowDataset.EnableConstraint = False
        End If
        Try
            Dim Relation As Relation = MyBase.Table.ParentRelations(RelationName)
            If Relation Is Nothing Then
                If MyBase.Table.ChildRelations(RelationName) IsNot Nothing Then
                    App.Trace("La relation '%0' n'a pas pour enfant la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                Else
                    App.Trace("La relation '%0' n'est pas définie pour la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                End If
                Return Nothing
            Else
                'raise event BeforeGetChildRows on the child table
                CType(Relation.ParentTable, Table).BeforeGetParentRows(Me, Relation)
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la récupération des lignes parents pour la relation " & RelationName & ".")
        Finally
            If Not rowDataset Is Nothing Then rowDataset.EnableConstraint = bEnableConstraintBeforeOperation

        End Try
        Return CType(MyBase.GetParentRow(RelationName), IRow)
    End Function

    ''' <summary>
    ''' Only Detached rows return early, so a Deleted row still reaches the base lookup.
    ''' </summary>
    Public Function GetParentRows(ByVal RelationName As String) As IRow() Implements IRow.GetParentRows
        If Me.RowState = DataRowState.Detached Then Return New IRow() {}

        Dim bEnableConstraintBeforeOperation As Boolean
        Dim rowDataset As IDataset = CType(MyBase.Table.DataSet, IDataset)
        If Not rowDataset Is Nothing Then
            bEnableConstraintBeforeOperation = rowDataset.EnableConstraint
            rowDataset.EnableConstraint = False
        End If
        Try
            Dim Relation As Relation = MyBase.Table.ParentRelations(RelationName)
            If Relation Is Nothing Then
                If MyBase.Table.ChildRelations(RelationName) IsNot Nothing Then
                    App.Trace("La relation '%0' n'a pas pour enfant la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                Else
                    App.Trace("La relation '%0' n'est pas définie pour la table '%1'.", App.logSeverity.Warning, Nothing, Nothing, RelationName, MyBase.Table.TableName)
                End If
                Return New IRow() {}
            Else
                'raise event BeforeGetChildRows on the child table
                CType(Relation.ParentTable, Table).BeforeGetParentRows(Me, Relation)
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de la récupération des lignes parents pour la relation " & RelationName & ".")
        Finally
            If Not rowDataset Is Nothing Then rowDataset.EnableConstraint = bEnableConstraintBeforeOperation
        End Try
        Return API.Data.GenerateIRows(MyBase.GetParentRows(RelationName), -1)
    End Function

    ''' <summary>
    ''' Any exception while reading the table identifier yields an empty string instead of
    ''' propagating.
    ''' </summary>
    Public ReadOnly Property TableID() As String Implements IRow.TableID
        Get
            Try
                Return Table.Identifier
            Catch
                Return String.Empty
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Checks run in this order: type conversion, mandatory value, the DBNull exit, uniqueness
    ''' within a parent relation, and parent existence. The mandatory, uniqueness and parent checks
    ''' apply only while the row is dirty or App.AlwaysValidateOnUpdate is set.
    ''' </summary>
    Public Overridable Function IsValid(ByVal columnName As String, ByVal Value As Object, ByRef msgError As String) As Boolean Implements IRow.IsValid
        Try
            ' A value that cannot convert to the type of the current cell throws and so fails.
            ' When the cell or the value is null, no conversion is tried.
            Dim valueTypeCode As TypeCode = Convert.GetTypeCode(Me.Item(columnName))
            Dim newValue As Object
            If Not valueTypeCode = TypeCode.DBNull AndAlso Not TypeOf Value Is DBNull AndAlso Value IsNot Nothing Then newValue = Convert.ChangeType(Value, valueTypeCode)

            ' Vérifier si la colonne champs obligatoire si en mode insert et édit ou le paramètre AlwaysValidateOnUpdate est à True
            If CType(MyBase.Table.Columns(columnName), IColumn).IsMandatory And (Me.Dirty Or App.AlwaysValidateOnUpdate) Then
                ' Column is not filled if it's empty string or null or dbnull
                If (TypeOf Value Is DBNull) OrElse (Value Is Nothing) Then
                    msgError = "valeur nulle"
                    Return False
                End If
                ' A string of only spaces counts as empty, so "   " fails like null.
                If TypeOf Value Is String AndAlso Trim(CStr(Value)) = String.Empty Then
                    msgError = "valeur nulle"
                    Return False
                End If
            End If

            'Liste
            If TypeOf Value Is DBNull Then Return True

            ' Vérifier si la colonne a le champs "Unique par Dossier" à True, s'il est en mode insert et edit 
            ' ou le paramètre AlwaysValidateOnUpdate est à True
            Dim relationName As String
            ' The DBNull exit above means only non-null values get this far, although Nothing
            ' still continues. IsUniqueInRelation names a parent relation, and uniqueness is
            ' judged only among rows that share this row's foreign key values in it.
            relationName = CType(MyBase.Table.Columns(columnName), IColumn).IsUniqueInRelation
            If (relationName <> String.Empty) And (Me.Dirty Or App.AlwaysValidateOnUpdate) Then
                ' An unknown relation name skips the uniqueness check.
                Dim pRelation As IRelation = CType(MyBase.Table.ParentRelations(relationName), IRelation)
                If pRelation IsNot Nothing Then
                    Dim count As Integer
                    Dim where As String = String.Empty
                    Dim iCol As Integer
                    'Construction du critère de sélectuion pour vérifier l'unicité
                    For iCol = 0 To CType(pRelation, DataRelation).ChildColumns.Length - 1
                        Dim RelColumn As IColumn
                        If iCol > 0 Then
                            where += " AND "
                        End If
                        ' Strings are quoted with single quotes doubled, dates are written as
                        ' #month/day/year# literals, and other values are written as their raw
                        ' text. For example, child column DOSSIER_ID 12 and CODE "A'B" give the
                        ' filter "DOSSIER_ID = 12 AND CODE = 'A''B'".
                        RelColumn = CType(CType(pRelation, DataRelation).ChildColumns(iCol), IColumn)
                        If RelColumn.DataType Is System.Type.GetType("System.String") Then
                            where += RelColumn.ColumnName & " = '" & Me.Item(RelColumn.ColumnName).ToString.Replace("'", "''") & "'"
                        ElseIf RelColumn.DataType Is System.Type.GetType("System.DateTime") Then
                            ' Only month, day and year go into the literal, in that order.
                            Dim mydate As Date = CType(Me.Item(RelColumn.ColumnName), Date)
                            where += RelColumn.ColumnName & " = #" & mydate.Month & "/" & mydate.Day & "/" & mydate.Year & "#"
                        Else
                            where += RelColumn.ColumnName & " = " & Me.Item(RelColumn.ColumnName)
                        End If
                    Next iCol

                    ' The condition on the candidate value is appended last. msgError is preset
                    ' here, so it already holds the failure text when the count is checked.
                    Dim DataColumn As IColumn
                    DataColumn = CType(MyBase.Table.Columns(columnName), IColumn)
                    If DataColumn.DataType Is System.Type.GetType("System.String") Then
                        where += " AND " & DataColumn.ColumnName & " = '" & Replace(CStr(Value), "'", "''") & "'"
                        msgError = "Une saisie existe déja pour la valeur spécifiée"
                    ElseIf DataColumn.DataType Is System.Type.GetType("System.DateTime") Then
                        Dim mydate As Date = CType(Value, Date)
                        where += " AND " & DataColumn.ColumnName & " = #" & mydate.Month & "/" & mydate.Day & "/" & mydate.Year & "#"
                        msgError = "Une saisie existe déja pour la date spécifiée"
                    Else
                        where += " AND " & DataColumn.ColumnName & " = " & Value
                        msgError = "Une saisie existe déja pour la valeur spécifiée"
                    End If

                    Dim foundRows() As DataRow
                    ' DataTable.Select with a filter returns current rows only, so deleted rows
                    ' never count as duplicates.
                    foundRows = MyBase.Table.Select(where)
                    count = foundRows.Count(Function(r) r IsNot Me)
                    ' Any other row holding the value fails; this row itself, when it already
                    ' holds the value, does not count. msgError keeps its message on failure
                    ' and is cleared on success.
                    If count > 0 Then
                        Return False
                    Else
                        msgError = ""
                    End If
                End If
            End If

            ' S'il y a une clé étrangère sans valeur par défaut et que la valeur est null, alors lever une exception
            If CType(MyBase.Table.Columns(columnName), IColumn).ParentMustExist And (Me.Dirty Or App.AlwaysValidateOnUpdate) Then
                Dim fkey As IColumn
                Dim parentRelation As Relation
                ' Every parent relation whose child columns include this column is checked; names
                ' are compared in lowercase. Exit For leaves only the inner loop. A missing parent
                ' returns False without setting msgError, and GetParentRows also triggers the
                ' parent table's BeforeGetParentRows.
                For Each parentRelation In MyBase.Table.ParentRelations
                    For Each fkey In parentRelation.ChildColumns
                        If Welvoto.Topoforms.Engine.API.Data.IsEqual(fkey.ColumnName.ToLower, columnName.ToLower) Then
                            If Me.GetParentRows(parentRelation.Name).Length = 0 Then
                                Return False
                            End If
                            Exit For
                        End If
                    Next
                Next
            End If
            Return True
        Catch ex As API.AppException
            ' Any exception returns False and leaves msgError as it was, for example when the
            ' value cannot convert to the cell's type.
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsDeleted(Optional ByVal autoDelete As Boolean = False) As Boolean Implements IRow.IsDeleted
        ' Deleted or detached rows count as deleted, and Added rows as not yet stored. Any other
        ' row is looked up in the store by primary key, and the result is True when the store no
        ' longer holds it.
        If Me.RowState = DataRowState.Detached OrElse Me.RowState = DataRowState.Deleted Then Return True
        If Me.RowState = DataRowState.Added Then Return False
        Dim actualTable As ITable = Me.GetActualRowInTable
        If autoDelete AndAlso actualTable Is Nothing Then Synchronize(Nothing)
        Return actualTable Is Nothing
    End Function

    ''' <summary>
    ''' Indexer property (read and write) with given columnName
    ''' </summary>
    Default Public Overridable Property Item(ByVal ColumnName As String) As Object Implements IRow.Item
        Get
            ' Reads go straight to the base row with no processing.
            Return MyBase.Item(ColumnName)
        End Get
        Set(ByVal Value As Object)
            ' Nothing is stored as DBNull.Value. During Undo the whole assignment is ignored.
            If Value Is Nothing Then Value = DBNull.Value
            If Me.m_currentProcessing <> Processing.Undo Then

                Dim b As Boolean
                Try
                    ' EnforceConstraints is off while the value and its dependents change, and
                    ' Finally restores it. When there is no dataset, b stays False and nothing is
                    ' restored.
                    If MyBase.Table.DataSet IsNot Nothing Then
                        b = MyBase.Table.DataSet.EnforceConstraints
                        MyBase.Table.DataSet.EnforceConstraints = False
                    End If

                    ' An equal value changes nothing: no regeneration, no default update and no
                    ' dirty change.
                    If Not Welvoto.Topoforms.Engine.API.Data.IsEqual(MyBase.Item(ColumnName), Value) Then
                        Try
                            MyBase.Item(ColumnName) = Value

                            Dim Column As Column

                            Column = MyBase.Table.Columns(ColumnName)

                            ' Unless ResetDefaultValue is set, the value just entered becomes the
                            ' column default. Setting CITY to "X" makes new rows in this table
                            ' start with "X".
                            If Not Column.ResetDefaultValue Then
                                Column.DefaultValue = Value
                            End If

                            ' SetParentDirty only raises the Dirty flag of each parent row. It
                            ' does not write them or raise events.
                            If CType(MyBase.Table.Columns(ColumnName), IColumn).SetParentDirty Then
                                Me.SetParentDirty()
                            End If

                            ' Gestion des champs boutons (changement de valeur)
                            CType(MyBase.Table.Columns(ColumnName), IColumn).IsChanging = True
                            ' ExpressionColumn lists comma-separated targets to regenerate
                            ' after this change. "parent.COL" uses the first parent relation,
                            ' "parent(REL).COL" the named one, and "child(REL).COL" acts only
                            ' when exactly one child row exists; a bare name is a column of
                            ' this row. Example: "parent(R1).TOTAL,LABEL" regenerates TOTAL on
                            ' the R1 parent row and LABEL here. A row without parent row (null
                            ' foreign key) skips its parent targets. IsChanging marks the
                            ' source column while this runs.
                            Try
                                Dim strExpression As String
                                strExpression = CType(MyBase.Table.Columns(ColumnName), IColumn).ExpressionColumn
                                If strExpression <> String.Empty Then
                                    ' Targets are not trimmed, so "A, B" looks up a column named "
                                    ' B".
                                    Dim arrColName() As String = strExpression.Split(","c)
                                    For i As Integer = 0 To arrColName.Length - 1
                                        Dim strParentColumnName As String
                                        If arrColName(i).StartsWith("parent") Then
                                            ' The column name is everything after the first dot,
                                            ' and the relation name sits between the first "(" and
                                            ' the first ")".
                                            strParentColumnName = arrColName(i).Substring(arrColName(i).IndexOf(".") + 1)
                                            Dim j, l As Integer
                                            Dim strParentRelationName As String
                                            Dim prel As IRelation
                                            If arrColName(i).Contains("(") Then
                                                j = arrColName(i).IndexOf("(") + 1
                                                l = arrColName(i).IndexOf(")") - j
                                                strParentRelationName = arrColName(i).Substring(j, l)
                                                prel = MyBase.Table.ParentRelations(strParentRelationName)
                                            Else
                                                ' A bare "parent.COL" uses the first parent
                                                ' relation. On a table with no parent relation this
                                                ' index throws, and the catch below handles it.
                                                prel = MyBase.Table.ParentRelations(0)
                                            End If
                                            If Not prel Is Nothing Then
                                                Dim parentRow As IRow = Me.GetParentRow(prel.Name)
                                                If Not parentRow Is Nothing Then
                                                    ' An unknown column skips generation, but the parent
                                                    ' still raises OnRowUpdate.
                                                    Dim prcol As IColumn = parentRow.Table.Item(strParentColumnName)
                                                    If Not prcol Is Nothing Then prcol.GenerateValueOnUpdate(parentRow)
                                                    parentRow.ValueUpdated()
                                                End If
                                            End If
                                        ElseIf arrColName(i).StartsWith("child") Then
                                            Dim strRelationName As String = arrColName(i).Substring(arrColName(i).IndexOf("(") + 1, arrColName(i).IndexOf(")") - arrColName(i).IndexOf("(") - 1)
                                            Dim chl As IRelation = MyBase.Table.ChildRelations(strRelationName)
                                            If Not chl Is Nothing Then
                                                Dim rows() As IRow = Me.GetChildRows(chl.Name)
                                                ' With zero child rows or more than one, the child
                                                ' target is skipped entirely.
                                                If Not rows Is Nothing AndAlso rows.Length = 1 Then
                                                    Dim chcol As IColumn = rows(0).Table.Item(arrColName(i).Substring(arrColName(i).IndexOf(".") + 1))
                                                    If Not chcol Is Nothing Then chcol.GenerateValueOnUpdate(rows(0))
                                                    rows(0).ValueUpdated()
                                                End If
                                            End If
                                        Else ' column value
                                            ' DataColumnCollection returns Nothing for an unknown
                                            ' name, so a misspelled target is ignored.
                                            Dim srcCol As IColumn = MyBase.Table.Columns(arrColName(i))
                                            If Not srcCol Is Nothing Then srcCol.GenerateValueOnUpdate(Me)
                                        End If
                                    Next
                                    ' Raised once after all targets, and only when
                                    ' ExpressionColumn is set.
                                    Me.OnRowUpdate_TF()
                                End If
                            Finally
                                CType(MyBase.Table.Columns(ColumnName), IColumn).IsChanging = False

                                ' Added rows are always dirty after a change. For other rows
                                ' SetDirty keeps an already dirty row dirty and otherwise compares
                                ' against the snapshot.
                                If Me.RowState = DataRowState.Added Then
                                    Me.Dirty = True
                                Else
                                    Me.SetDirty()
                                End If
                            End Try
                        Catch AppEx As API.AppException
                            ' An error in the assignment or the regeneration is passed on to
                            ' the caller after EndEdit closes any edit still open. A value
                            ' already stored stays, and the Finally above has cleared IsChanging
                            ' and updated Dirty for it.
                            Me.EndEdit()
                            Throw
                        Catch ex As Exception
                            Me.EndEdit()
                            Throw
                        End Try
                    End If
                Finally
                    If MyBase.Table.DataSet IsNot Nothing Then
                        MyBase.Table.DataSet.EnforceConstraints = b
                    End If
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Goes through every parent relation, not only the one holding the changed column.
    ''' </summary>
    Protected Sub SetParentDirty()
        Dim pRelation As IRelation
        Dim pRow As IRow
        For Each pRelation In MyBase.Table.ParentRelations
            pRow = Me.GetParentRow(pRelation.Name)
            If Not pRow Is Nothing Then pRow.Dirty = True
        Next
    End Sub

    ''' <summary>
    ''' Once dirty, a row stays dirty here, so changing a value back does not clear the flag.
    ''' Without a snapshot the Original version is the baseline. A loaded row whose NAME goes from
    ''' "a" to "b" differs from Original "a" and becomes dirty. Exceptions are swallowed and leave
    ''' the flag unchanged.
    ''' </summary>
    Protected Sub SetDirty()
        Dim col As IColumn
        Try
            If Me.Dirty Then Exit Sub
            If Me.RowState = DataRowState.Added Then
                If m_dirtyValues Is Nothing OrElse m_dirtyValues.Count = 0 Then
                    SetDirtyValue()
                End If
            End If
            If m_dirtyValues Is Nothing OrElse m_dirtyValues.Count = 0 Then
                For Each col In MyBase.Table.Columns
                    If Not Welvoto.Topoforms.Engine.API.Data.IsEqual(MyBase.Item(col.ColumnName), MyBase.Item(col.ColumnName, DataRowVersion.Original)) Then
                        Me.Dirty = True
                        Exit Sub
                    End If
                Next col
            Else
                For Each col In MyBase.Table.Columns
                    If Not Welvoto.Topoforms.Engine.API.Data.IsEqual(MyBase.Item(col.ColumnName), m_dirtyValues(col.ColumnName)) Then
                        Me.Dirty = True
                        Exit Sub
                    End If
                Next col
            End If
            Me.Dirty = False
        Catch ex As API.AppException
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub SetDirtyValue()
        Dim i As Integer
        ' A detached row gets an empty snapshot, so SetDirty falls back to the Original version.
        If Me.RowState = DataRowState.Detached Then
            m_dirtyValues = New Hashtable
            Exit Sub
        End If
        If m_dirtyValues Is Nothing Then m_dirtyValues = New Hashtable
        If MyBase.Table IsNot Nothing Then
            ' Only IColumn columns are captured, keyed by column name and read through Item.
            For i = 0 To MyBase.Table.Columns.Count - 1
                If TypeOf MyBase.Table.Columns(i) Is IColumn Then
                    Dim pCol As IColumn = CType(MyBase.Table.Columns(i), IColumn)
                    m_dirtyValues(pCol.ColumnName) = Me.Item(pCol.ColumnName)
                End If
            Next i
        Else
            m_dirtyValues = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Copies only editable IColumn columns that are not marked IgnoreWhenCopy and that exist in
    ''' the source table. Key columns are copied only with withKey. Each copy goes through the Item
    ''' setter, so regeneration, default updates and dirty tracking run for every column.
    ''' </summary>
    Public Overridable Overloads Sub CopyItemValue(ByVal rowToCopy As IRow, Optional ByVal withKey As Boolean = False) Implements IRow.CopyItemValue
        If rowToCopy Is Nothing Then Exit Sub
        For i As Integer = 0 To MyBase.Table.Columns.Count - 1
            If TypeOf MyBase.Table.Columns(i) Is IColumn Then
                Dim pCol As IColumn = CType(MyBase.Table.Columns(i), IColumn)
                If Not pCol.IsPartOfKey OrElse withKey Then
                    If Not pCol.IgnoreWhenCopy AndAlso pCol.IsEditable AndAlso rowToCopy.Table(pCol.ColumnName) IsNot Nothing Then
                        Me.Item(pCol.ColumnName) = rowToCopy(pCol.ColumnName)
                    End If
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Same rules as CopyItemValue except that IgnoreWhenCopy is not consulted, so columns excluded
    ''' from ordinary copies are still taken from the parent row.
    ''' </summary>
    Public Overridable Overloads Sub CopyParentItemValue(ByVal parentRowToCopy As IRow, Optional ByVal withKey As Boolean = False) Implements IRow.CopyParentItemValue
        Dim i As Integer
        If parentRowToCopy Is Nothing Then Exit Sub
        For i = 0 To MyBase.Table.Columns.Count - 1
            If TypeOf MyBase.Table.Columns(i) Is IColumn Then
                Dim pCol As IColumn = CType(MyBase.Table.Columns(i), IColumn)
                If Not pCol.IsPartOfKey OrElse withKey Then
                    If pCol.IsEditable AndAlso parentRowToCopy.Table(pCol.ColumnName) IsNot Nothing Then
                        Me.Item(pCol.ColumnName) = parentRowToCopy(pCol.ColumnName)
                    End If
                End If
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Return a reference to the table editing the row.
    ''' </summary>
    Public ReadOnly Property Table() As ITable Implements IRow.Table
        Get
            Return CType(MyBase.Table, ITable)
        End Get
    End Property

#Region "   Attributes "

    ''' <summary>
    ''' Return the requested attribute of the row
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IRow.Attribute
        Get
            Try
                ' Both an absent name and any failure return the caller's default.
                If Not Me.m_pAttributes.Contains(Name) Then Return [default]
                Return Me.m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Specifies the identifier of the table
    ''' </summary>
    Public ReadOnly Property Identifier() As String Implements IRow.Identifier
        Get
            Return CStr(Me.Attribute("identifier"))
        End Get
    End Property

    ''' <summary>
    ''' The keyword is case-insensitive, but value comparisons are case-sensitive.
    ''' "columnvalue|STATE|A;B" is True when STATE's text is "A" or "B". The plain forms first
    ''' require the parent ITable to report "edit", while the "visible" variants skip that check.
    ''' "Null" matches empty or blank text, which includes DBNull. Any other keyword is passed whole
    ''' to the parent table, and an exception returns the default.
    ''' </summary>
    Public Overridable ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean Implements IRow.Status
        Get
            Dim arrStatus() As String    'tableau recevant le status cherché
            Try
                '
                'status de type  columnvalue|?fieldNameSource|ValeurAComparer
                '                columnvalue|?fieldNameSource|ValeurAComparer
                '                columnvalue|?fieldNameSource
                '                notcolumnvalue|?fieldNameSource|Null
                '                (On peut aussi ajouter le mot clé Not devant le nom de status)
                arrStatus = statusName.Split("|"c)
                If arrStatus.Length > 0 Then
                    Select Case arrStatus(0).ToLower
                        Case "columnvalue", "columnvaluevisible"
                            If arrStatus(0).ToLower = "columnvalue" AndAlso Not (TypeOf Me.m_pParent Is ITable AndAlso CType(Me.m_pParent, ITable).Status("edit", [default])) Then Return False
                            If arrStatus.Length = 2 Then
                                ' With two parts the column text must convert to Boolean; text
                                ' that cannot convert throws and yields the default.
                                Return CType(Me(arrStatus(1)).ToString, Boolean)
                            ElseIf arrStatus.Length = 3 Then
                                Dim strColValue As String = Me(arrStatus(1)).ToString
                                If arrStatus(2) = "Null" Then Return strColValue.Trim = String.Empty
                                Dim arrColValues() As String = arrStatus(2).Split(";"c)
                                If arrColValues.Length = 1 Then
                                    Return (strColValue = arrStatus(2))
                                Else
                                    For i As Integer = 0 To arrColValues.Length - 1
                                        If strColValue = arrColValues(i) Then Return True
                                    Next
                                    Return False
                                End If
                            End If
                        Case "notcolumnvalue", "notcolumnvaluevisible"
                            If arrStatus(0).ToLower = "notcolumnvalue" AndAlso Not (TypeOf Me.m_pParent Is ITable AndAlso CType(Me.m_pParent, ITable).Status("edit", [default])) Then Return False
                            If arrStatus.Length = 2 Then
                                Dim bColValue As Boolean = CBool(Me(arrStatus(1)).ToString)
                                Return (Not (bColValue))
                            ElseIf arrStatus.Length = 3 Then
                                Dim strColValue As String = Me(arrStatus(1)).ToString
                                If arrStatus(2) = "Null" Then Return Not (strColValue.Trim = String.Empty)
                                Dim arrColValues() As String = arrStatus(2).Split(";"c)
                                If arrColValues.Length = 1 Then
                                    Return Not (strColValue = arrStatus(2))
                                Else
                                    For i As Integer = 0 To arrColValues.Length - 1
                                        If strColValue = arrColValues(i) Then Return False
                                    Next
                                    Return True
                                End If
                            End If
                        Case Else
                            Return CType(Me.m_pParent, ITable).Status(statusName, [default])
                    End Select
                End If
            Catch
                Return [default]
            End Try
            ' Reached when a column form has one part or more than three, so those return False.
            Return False
        End Get
    End Property
#End Region

    Public Property Dirty() As Boolean Implements IRow.Dirty
        Get
            Return Me.m_dirty
        End Get
        Set(ByVal Value As Boolean)
            ' Only a change from dirty to clean snapshots the current values. Setting True, or
            ' clearing an already clean row, leaves the snapshot alone.
            If Not Value AndAlso Me.m_dirty Then
                Me.SetDirtyValue()
            End If
            Me.m_dirty = Value
        End Set
    End Property

    ''' <summary>
    ''' Grants every role here; subclasses may override it.
    ''' </summary>
    Public Overridable Function HasPrivilege(ByVal IdRole As Decimal) As Boolean Implements IRow.HasPrivilege
        Return True
    End Function

    ''' <summary>
    ''' Annule les modifications effectuées.
    ''' </summary>
    Public Overridable Sub Undo() Implements IRow.Undo
        ' The Undo mode blocks Item assignments made by handlers while values are rolled back.
        ' Child rows are undone first, and OnRowUndo fires before RejectChanges, so handlers still
        ' see the pending values.
        If Me.RowState = DataRowState.Detached Then Exit Sub
        Dim oldProcessing As Processing = Me.m_currentProcessing
        Try
            Me.m_currentProcessing = Processing.Undo
            Me.UndoChildRows()
            Dim State As DataRowState = Me.RowState
            OnRowUndo_TF()
            ' RejectChanges restores a Modified or Deleted row to its original values and detaches
            ' an Added row.
            MyBase.RejectChanges()
            Me.Dirty = False
            ' The mode is restored before the after-events so their handlers can assign again. A
            ' Modified row raises OnRowUpdate, an Added one OnRowDelete, and a Deleted row gets no
            ' after-event. Finally covers exceptions.
            Me.m_currentProcessing = oldProcessing
            If State = DataRowState.Modified Then
                Me.OnRowUpdate_TF()
            ElseIf State = DataRowState.Added Then
                Me.OnRowDelete_TF()
            End If
        Finally
            Me.m_currentProcessing = oldProcessing
        End Try
    End Sub

    ''' <summary>
    ''' Annule les modifications effectuées sur les lignes enfants.
    ''' </summary>
    Private Sub UndoChildRows()
        Dim childRelation As Relation
        Dim rows() As IRow
        Try
            ' Uses the same relations as the delete cascade: only those with a child key
            ' constraint.
            For Each childRelation In MyBase.Table.ChildRelations
                If childRelation.ChildKeyConstraint IsNot Nothing Then
                    rows = Me.GetChildRows(childRelation.Name)
                    For Each childRow As IRow In rows
                        childRow.Undo()
                    Next childRow
                End If
            Next childRelation
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Rafraichit la ligne
    ''' </summary>
    Public Overridable Sub Refresh() Implements IRow.Refresh
        ' Deleted, detached and Unchanged rows are not reloaded. Others are read back from the
        ' store by primary key into a clone and merged into the dataset, which overwrites pending
        ' values and clears Dirty.
        If Me.RowState = DataRowState.Deleted OrElse Me.RowState = DataRowState.Detached Then Exit Sub
        If Me.RowState = DataRowState.Unchanged Then
        Else
            Dim rowTable As ITable = Me.Table.Clone
            Dim selectCommand As String = rowTable.DataAdapter.SelectCommand.CommandText
            Try
                rowTable.DataAdapter.SelectCommand.CommandText = GetRowSelectCommand(rowTable.DataAdapter.SelectCommand)
                rowTable.Open()
                Synchronize(CType(rowTable, Table))

                Me.Dirty = False
            Finally
                ' The original select text goes back in Finally, so the narrowed query is not kept
                ' when Open fails.
                rowTable.DataAdapter.SelectCommand.CommandText = selectCommand
            End Try
        End If
    End Sub

    Public Overridable Sub Reload() Implements IRow.Reload
    End Sub

    ''' <summary>
    ''' Returns a clone of the table filled with the stored row matching this row's key, or Nothing
    ''' when the store has none.
    ''' </summary>
    Protected Overridable Function GetActualRowInTable() As ITable

        If Me.RowState = DataRowState.Deleted OrElse Me.RowState = DataRowState.Detached Then Return Nothing
        Dim rowTable As Table = CType(Me.Table.Clone, Table)
        Dim selectCommand As String = rowTable.DataAdapter.SelectCommand.CommandText
        Try
            rowTable.DataAdapter.SelectCommand.CommandText = GetRowSelectCommand(rowTable.DataAdapter.SelectCommand)
            rowTable.Open()

        Finally
            rowTable.DataAdapter.SelectCommand.CommandText = selectCommand
        End Try
        If rowTable.Rows.Count = 0 Then rowTable = Nothing

        Return rowTable
    End Function

    ''' <summary>
    ''' Method called when the row is modified.
    ''' </summary>
    Protected Overridable Sub SetValueByGenerator()
        ' Asks every IColumn to generate its value for this row; OnRowChanging_TF triggers it.
        If MyBase.Table IsNot Nothing AndAlso MyBase.Table.Columns IsNot Nothing _
        AndAlso Not Me.RowState = DataRowState.Deleted AndAlso Not Me.RowState = DataRowState.Detached Then
            Dim Column As DataColumn
            Dim Columns As DataColumnCollection = MyBase.Table.Columns
            For Each Column In Columns
                If TypeOf Column Is IColumn Then CType(Column, IColumn).GenerateValue(Me)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Method called when row modified for change default value on column
    ''' </summary>
    Protected Overridable Sub SetValueByGeneratorOnUpdate()
        ' After GenerateValueOnUpdate, a column whose OnChangeDefaultValue is not DBNull is
        ' assigned that value through the Item setter. That assignment runs the full setter logic,
        ' dependent regeneration included. Update, OnRowUpdating_TF and SetParent use it.
        If MyBase.Table IsNot Nothing AndAlso MyBase.Table.Columns IsNot Nothing _
        AndAlso Not Me.RowState = DataRowState.Deleted AndAlso Not Me.RowState = DataRowState.Detached Then
            Dim col As DataColumn
            For Each col In MyBase.Table.Columns
                If TypeOf col Is IColumn Then
                    CType(col, IColumn).GenerateValueOnUpdate(Me)
                    If Not TypeOf CType(col, IColumn).OnChangeDefaultValue Is DBNull Then
                        Me.Item(col.ColumnName) = CType(col, IColumn).OnChangeDefaultValue
                    End If
                End If
            Next
        End If
    End Sub

    Protected Friend Sub OnRowChanging_TF()
        SetValueByGenerator()
    End Sub

    ''' <summary>
    ''' Generators run before the handlers so the handlers see final values when deciding to cancel.
    ''' </summary>
    Protected Overridable Sub OnRowUpdating_TF(ByVal e As CancelEventArgs)
        SetValueByGeneratorOnUpdate()
        RaiseEvent OnRowUpdating(Me, e)
    End Sub

    Protected Friend Sub OnRowUpdate_TF() ' Il faut appeler cette méthode à partir du ExtendedDatabin pour l'appliquer
        Dim e As EventArgs = New EventArgs
        RaiseEvent OnRowUpdate(Me, e)

    End Sub

    Protected Overridable Sub OnRowDeleting_TF(ByVal e As CancelEventArgs)
        RaiseEvent OnRowDeleting(Me, e)
    End Sub

    Protected Overridable Sub OnRowDelete_TF()
        Dim e As EventArgs = New EventArgs
        RaiseEvent OnRowDelete(Me, e)
    End Sub

    Protected Overridable Sub OnRowUndo_TF()
        Dim e As EventArgs = New EventArgs
        RaiseEvent OnRowUndo(Me, e)
    End Sub

    Protected Sub GetAutoNumberGenerated()
        If Me.Table Is Nothing Then Return
        If CType(Me.Table, ITable).Attribute("auto_number_column_name") Is Nothing Then Exit Sub '// La table n'a pas de colonne AutoInc
        Try
            If Me.Table.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("Microsoft.Jet.OLEDB") <> -1 _
            Or Me.Table.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("SQLOLEDB") <> -1 Then
                Dim getAutoNumberCmd As New System.Data.OleDb.OleDbCommand("SELECT @@IDENTITY", CType(Me.Table.DataAdapter.InsertCommand.Connection, System.Data.OleDb.OleDbConnection), Nothing)
                If Not getAutoNumberCmd Is Nothing Then
                    Me.Item(CStr(CType(Me.Table, ITable).Attribute("auto_number_column_name"))) = getAutoNumberCmd.ExecuteScalar
                    getAutoNumberCmd.Dispose()
                    '// Mettre à jour la ligne
                    Me.AcceptChanges()
                    Me.Refresh()
                End If
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Impossible de générer le numéro unique pour la table " & Me.Table.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Runs before the insert for the sequence-based provider. The next value of the sequence named
    ''' by the sequence_name attribute becomes the row's autonumber while constraints are off. Child
    ''' rows get the number first, because GetChildRows finds them by the old parent key.
    ''' </summary>
    Protected Sub SetAutoNumberGenerated()
        If Me.Table Is Nothing Then Return
        If CType(Me.Table, ITable).Attribute("auto_number_column_name") Is Nothing Then Exit Sub '// La table n'a pas de colonne AutoInc
        Try
            If Me.Table.DataAdapter.InsertCommand.Connection.ConnectionString.IndexOf("OraOLEDB.Oracle") <> -1 Then
                'recuperation de la prochaine valeur de la sequence Oracle.
                Dim getAutoNumberCmd As New System.Data.OleDb.OleDbCommand("SELECT " & CType(Me.Table, ITable).Attribute("sequence_name") & ".NEXTVAL FROM SYS.DUAL", CType(Me.Table.DataAdapter.InsertCommand.Connection, System.Data.OleDb.OleDbConnection), Nothing)
                If Not getAutoNumberCmd Is Nothing Then
                    Dim newNumber As Object
                    Dim bEnableConstraintBeforeOperation As Boolean
                    newNumber = getAutoNumberCmd.ExecuteScalar
                    'Mettre les contraintes hors service
                    Dim rowDataset As IDataset = CType(MyBase.Table.DataSet, IDataset)
                    bEnableConstraintBeforeOperation = rowDataset.EnableConstraint
                    rowDataset.EnableConstraint = False
                    'Mettre à jour les numeros dans les relations filles
                    UpdateChildRelations(newNumber)
                    'Affectation du numéro obtenu
                    Me.Item(CStr(CType(Me.Table, ITable).Attribute("auto_number_column_name"))) = newNumber
                    'Remetre les contraints dans lê service
                    rowDataset.EnableConstraint = bEnableConstraintBeforeOperation
                End If
            End If
        Catch ex As API.AppException
            Throw ex
        Catch ex As Exception
            Throw New API.AppException(ex, "Impossible de générer le numéro unique pour la table " & Me.Table.Name)
        End Try
    End Sub

    ''' <summary>
    ''' Relations of type Hierarchic.CustomRelation are skipped. For parent columns matching the
    ''' autonumber column (compared in lowercase), the paired child column takes the new number:
    ''' parent ID paired with child PARENT_ID sets PARENT_ID to newNumber. The child's earlier Dirty
    ''' is then restored; when it was clean, restoring it also snapshots the new value.
    ''' </summary>
    Protected Sub UpdateChildRelations(ByVal newNumber As Object)
        Try
            Dim childRelation As Relation
            For Each childRelation In MyBase.Table.ChildRelations
                If Not TypeOf childRelation Is Hierarchic.CustomRelation Then
                    Dim rowChilds() As IRow = Me.GetChildRows(childRelation.Name)
                    For Each rowChild As IRow In rowChilds
                        Dim idxColumn As Integer
                        For idxColumn = 0 To childRelation.ParentColumns.Length - 1
                            Dim ParColumn As IColumn = childRelation.ParentColumns(idxColumn)
                            If ParColumn.ColumnName.ToLower = CType(MyBase.Table, ITable).Attribute("auto_number_column_name").ToString.ToLower Then
                                Dim lastDirty As Boolean = rowChild.Dirty
                                rowChild(childRelation.ChildColumns(idxColumn).ColumnName) = newNumber
                                rowChild.Dirty = lastDirty
                            End If
                        Next idxColumn
                    Next rowChild
                End If
            Next childRelation
        Catch ex As Exception
            Throw New API.AppException(ex, "Une erreur s'est produite lors de mise à jour des relations" & _
                  " de la table " & Me.Table.Name)
        End Try

    End Sub

    '''<summary>
    ''' Synchronize the edited rows with the row in the datatable.
    ''' </summary>
    Protected Sub Synchronize(ByVal synchronizeTable As Table)
        '--  merge the loading table with the origin
        If Not synchronizeTable Is Nothing Then
            ' DataSet.Merge matches rows by primary key, and by default the incoming values
            ' overwrite the current ones. Nothing means no merge.
            MyBase.Table.DataSet.Merge(CType(synchronizeTable, DataTable))
        End If
    End Sub

    ''' <summary>
    ''' Deleted or detached rows throw InvalidOperationException before the Try, so the exception
    ''' reaches the caller. Each key is written as its source column name and value. Strings,
    ''' TimeSpan and DateTime values are quoted with single quotes doubled, and dates use their
    ''' default text form. Keys ID 5 and CODE "O'K" with " AND " give "ID = 5 AND CODE = 'O''K'".
    ''' </summary>
    Public Overridable ReadOnly Property PrimaryQuery(Optional ByVal Separator As String = ", ") As String Implements IRow.PrimaryQuery
        Get
            If Me.RowState = DataRowState.Deleted OrElse Me.RowState = DataRowState.Detached Then
                Trace.Assert(False)
                Throw New InvalidOperationException("Invalid row state ( row state = '" & Me.RowState.ToString & "' )")
            End If
            Try
                Dim result As String = String.Empty
                Dim key As IColumn
                For Each key In MyBase.Table.PrimaryKey

                    result &= key.SourceColumnName & " = "
                    If key.DataType Is System.Type.GetType("System.String") Or _
                      key.DataType Is System.Type.GetType("System.TimeSpan") Or _
                      key.DataType Is System.Type.GetType("System.DateTime") Then
                        result &= "'" & Item(key.ColumnName).ToString.Replace("'", "''") & "'"
                    Else
                        result &= Item(key.ColumnName).ToString
                    End If
                    result &= Separator
                Next key
                ' Removes the trailing separator. A table without a primary key yields an empty
                ' string, as does any exception.
                If result.Length > 0 Then result = result.Substring(0, result.Length - Separator.Length)
                Return result
            Catch exc As API.AppException
                Return String.Empty
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Appends this row's key condition to the adapter's select text, with AND when "WHERE" appears
    ''' in it and WHERE otherwise. "SELECT * FROM T" and key ID 5 give "SELECT * FROM T WHERE ID =
    ''' 5". An empty command or key gives an empty string.
    ''' </summary>
    Protected Function GetRowSelectCommand(ByVal pSelectCommand As IDbCommand) As String
        If pSelectCommand Is Nothing OrElse pSelectCommand.CommandText = String.Empty Then Return String.Empty
        Dim Primary As String = Me.PrimaryQuery(" AND ")
        If Primary = String.Empty Then Return String.Empty
        If InStr(pSelectCommand.CommandText.ToUpper, "WHERE") > 0 Then
            Return pSelectCommand.CommandText & " AND " & Primary
        Else
            Return pSelectCommand.CommandText & " WHERE " & Primary
        End If
    End Function

    '''<summary>
    ''' Remove the current row from the table in Datacache
    ''' </summary>
    Public Sub Remove() Implements IRow.Remove
        ' Only marks the row deleted in memory: no child cascade, no write, no events and no dirty
        ' change, unlike Delete.
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Calls GetParentRows only for its side effect of running each parent table's
    ''' BeforeGetParentRows, and discards the rows. An empty column name covers every parent
    ''' relation. Otherwise only relations whose child columns include that column are covered.
    ''' </summary>
    Friend Sub FillParentsRelationRow(Optional ByVal columnName As String = "")
        If MyBase.Table Is Nothing Then Exit Sub
        Dim parentRelation As Relation
        For Each parentRelation In MyBase.Table.ParentRelations
            If columnName = String.Empty Then
                Me.GetParentRows(parentRelation.Name)
            Else
                Dim fkey As IColumn
                For Each fkey In parentRelation.ChildColumns
                    If Welvoto.Topoforms.Engine.API.Data.IsEqual(fkey.ColumnName.ToLower, columnName.ToLower) Then
                        Me.GetParentRows(parentRelation.Name)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub
#End Region

#End Region

End Class
