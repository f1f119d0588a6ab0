Option Strict Off
Option Explicit On 

Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Windows.Forms
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

''' <summary>
''' Table is a DataTable configured from an XML element. Create reads its settings, builds the
''' command collection, the OLE DB adapter and the columns, and may fill the table at once. Later
''' selects and relation walks go through BeforeSelect, which loads on demand only the rows a where
''' clause needs. Update sends edited rows back through the adapter.
''' </summary>
Public Class Table
    Inherits DataTable
    Implements ITable

    ''' <summary>
    ''' The object that created this table. Workspace is resolved through it when it is an
    ''' IDataObject. Clone hands the same parent to the copy.
    ''' </summary>
    Protected m_pParent As IObject
    ''' <summary>
    ''' The element this table was built from. NewRowFromBuilder also passes it to every row's
    ''' Create, and clones share it.
    ''' </summary>
    Protected m_pXmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Named settings read through Attribute: the values loaded from XML plus the "status:" flags
    ''' added by ReadStatus. Clone assigns this same Hashtable to the copy, so changing a setting on
    ''' one table changes it on both.
    ''' </summary>
    Protected m_pAttributes As System.Collections.Hashtable
    ''' <summary>
    ''' Filled by xmlCreateCommands, looked up by name in Command and destroyed in Destroy. It stays
    ''' Nothing when the XML has no commands node.
    ''' </summary>
    Protected m_commands As Collection.Hashtable
    ''' <summary>
    ''' Exists only when the XML has an adapter node. While it is Nothing, Open and BeforeSelect
    ''' return at once and Update only accepts changes in memory.
    ''' </summary>
    Protected m_dataAdapter As System.Data.IDbDataAdapter
    ''' <summary>
    ''' Rows recorded by OnRowChanged as they are added. AfterFill then fills their parent relation
    ''' rows and empties the list.
    ''' </summary>
    Protected m_lastRowsAdded As ArrayList
    ''' <summary>
    ''' Where clauses already loaded by BeforeSelect, so the same clause does not query the database
    ''' twice. ClearRows empties it.
    ''' </summary>
    Protected m_fillClauses As Specialized.StringCollection
    ''' <summary>
    ''' Set by xmlCreateDataAdapter from the connection of the insert, update or delete command, in
    ''' that order of priority.
    ''' </summary>
    Protected m_transactionConnection As IConnection = Nothing
    ''' <summary>
    ''' Exposed through DeletedRows. Nothing in this class adds to it; callers fill and read it
    ''' through that property.
    ''' </summary>
    Protected m_deletedRows As New ArrayList
    ''' <summary>
    ''' Relation name written by xmlCreateAggregateColumn, either on this table or on a parent
    ''' table, when an aggregate expression names that relation. It is empty until then.
    ''' </summary>
    Protected m_sRelationToSetModified As String = String.Empty

    '----------------------------------------------------------------------------
    '                        TABLE CREATION
    '----------------------------------------------------------------------------
    Public Sub New()
        MyBase.New()
        ' These three collections exist before Create runs, so Attribute, BeforeSelect, ClearRows
        ' and OnRowChanged find them ready on a table that was never configured.
        m_pAttributes = New Hashtable
        m_fillClauses = New Specialized.StringCollection
        m_lastRowsAdded = New ArrayList
    End Sub
    ''' <summary>
    ''' The order of steps matters. The table name comes first because several defaults and the
    ''' column mapping use it. The adapter is built before the columns, because a column mapping is
    ''' only made when m_dataAdapter exists. "edit" is set before ReadStatus, which copies it. Open
    ''' runs last, and only when "fill" is true.
    ''' </summary>
    Public Overridable Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement

        Dim xml As New Welvoto.Topoforms.Engine.API.Xml(XMLElement)
        ' The table name seeds the values passed below. For example, a table named ORDERS gives
        ' source_table_name ORDERS, identifier ORDERS and sequence_name ORDERS_S.
        Me.TableName = xml.LoadTag("name", "string", True, , True) 'XML : Name of the table
        xml.SetAttribute(m_pAttributes, "source_table_name", Me.TableName)
        xml.SetAttribute(m_pAttributes, "auto_number_column_name")
        xml.SetAttribute(m_pAttributes, "sequence_name", Me.TableName & "_S")
        xml.SetAttribute(m_pAttributes, "identifier", Me.TableName)
        xml.SetAttribute(m_pAttributes, "row_assembly_name")
        xml.SetAttribute(m_pAttributes, "row_class_name")
        xml.SetAttribute(m_pAttributes, "rowenum_class_name", "Welvoto.Topoforms.Engine.Data.RowEnum")
        ' When fill is true, Create loads every row now, and BeforeSelect skips on-demand loading
        ' for the rest of the table's life.
        xml.SetAttribute(m_pAttributes, "fill", False, "boolean")

        ' When refresh_on_select is true, BeforeSelect never records the clauses it runs, so every
        ' select on the same clause queries the database again.
        xml.SetAttribute(m_pAttributes, "refresh_on_select", False, "boolean")

        xml.SetAttribute(m_pAttributes, "relation_to_locate", String.Empty)

        ' The adapter must be built before the columns, because xmlCreateTableColumns only adds
        ' the "Mapping" table mapping when m_dataAdapter is not Nothing.
        Me.xmlCreateCommands(xml.LoadReferenceTag("commands_node"))
        Me.xmlCreateDataAdapter(xml.LoadReferenceTag("adapter_node"))
        Me.xmlCreateTableColumns(xml.LoadReferenceTag("columns_node", True))

        ' This must be set before ReadStatus, which copies "edit" into "status:edit".
        xml.SetAttribute(m_pAttributes, "edit", "true", "boolean")

        ' ReadStatus uses Hashtable.Add, so running Create a second time on the same table throws
        ' on the duplicate "status:" keys.
        Me.ReadStatus()

        'IF FILL => OPEN
        If CBool(Attribute("fill", False)) = True Then Me.Open()
    End Sub
    ''' <summary>
    ''' Teardown runs in this order: the commands, then the aggregate columns, then the rows, then
    ''' Dispose.
    ''' </summary>
    Public Overridable Sub Destroy() Implements IObject.Destroy
        App.Trace("tfDLLXmlDATA-Table-Destroy:" & TableName, App.logSeverity.Debug)
        'COMMANDS
        If m_commands IsNot Nothing Then
            Call m_commands.Destroy()
        End If

        'COLUMNS
        For i As Integer = Columns.Count - 1 To 0 Step -1 'Columns are removed from the index 0 so there is an index shift  
            If TypeOf Columns.Item(i) Is IColumn Then
                Dim xCol As IColumn = Columns.Item(i)
                ' Only columns flagged as aggregate are removed here. The other columns stay until
                ' Dispose.
                If xCol.IsAggregate Then
                    Me.Columns.Remove(xCol.ColumnName)
                End If
            End If
        Next

        'ROWS

        Try
            ' Any exception from Clear is swallowed, so Dispose still runs.
            Me.Clear()
        Catch
        End Try

        Me.Dispose()
    End Sub

    '----------------------------------------------------------------------------
    '                        ITABLE INTERFACE
    '----------------------------------------------------------------------------
    ReadOnly Property Identifier() As String Implements ITable.Identifier
        Get
            ' This is the "identifier" setting, which Create seeds with the table name.
            Return Attribute("identifier")
        End Get
    End Property
    ''' <summary>
    ''' A missing key or any lookup error returns the default. Keys must match exactly as stored,
    ''' for example the lowercase "status:" keys.
    ''' </summary>
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Try
                If (Not m_pAttributes.Contains(Name)) Then
                    Return [default]
                End If
                Return m_pAttributes.Item(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Link to the Workspace object
    ''' </summary>
    ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            ' The workspace is not held here. Each call asks the parent, so it comes from up the
            ' chain of parents, or is Nothing when there is no IDataObject parent.
            If m_pParent Is Nothing OrElse TypeOf (m_pParent) IsNot IDataObject Then
                Return Nothing
            Else
                Return CType(m_pParent, IDataObject).Workspace
            End If
        End Get
    End Property


    ReadOnly Property DataAdapter() As System.Data.IDbDataAdapter Implements ITable.DataAdapter
        Get
            Return m_dataAdapter
        End Get
    End Property
    Shadows Property Name() As String Implements ITable.Name
        Get
            Return MyBase.TableName
        End Get
        Set(ByVal Value As String)
            MyBase.TableName = Value
        End Set
    End Property
    Property SourceName() As String Implements ITable.SourceName
        Get
            ' When no "source_table_name" is stored, the table name is used instead.
            Return CType(Attribute("source_table_name", MyBase.TableName), String)
        End Get
        Set(ByVal value As String)
            ' The setter writes straight into the shared settings. Because a clone shares the same
            ' Hashtable, the change also shows on clones.
            m_pAttributes.Item("source_table_name") = (value)
        End Set
    End Property
    Overridable ReadOnly Property TransactionConnection() As IConnection Implements ITable.TransactionConnection
        Get
            Return m_transactionConnection
        End Get
    End Property
    Overloads ReadOnly Property Column(ByVal Name As String) As IColumn Implements ITable.Column
        Get
            ' Looks the name up in the DataColumnCollection, which returns Nothing for an unknown
            ' name.
            Return Me.Columns(Name)
        End Get
    End Property
    Private ReadOnly Property ITable_Item(ByVal Name As String) As IColumn Implements ITable.Item
        Get
            Return Me.Columns(Name)
        End Get
    End Property
    Private Property ITable_TableName() As String Implements ITable.TableName
        Get
            Return MyBase.TableName
        End Get
        Set(ByVal Value As String)
            MyBase.TableName = Value
        End Set
    End Property
    Private ReadOnly Property ITable_ChildRelations() As DataRelationCollection Implements ITable.ChildRelations
        Get
            Return MyBase.ChildRelations
        End Get
    End Property
    Private ReadOnly Property ITable_ParentRelations() As DataRelationCollection Implements ITable.ParentRelations
        Get
            Return MyBase.ParentRelations
        End Get
    End Property
    ReadOnly Property Command(ByVal Name As String) As System.Data.IDbCommand Implements ITable.Command
        Get
            Try
                ' Any failure returns Nothing. This covers a commands collection that was never
                ' created, an unknown name, and an item that is not an IDbCommand.
                Return CType(m_commands.Item(Name), IDbCommand)
            Catch ae As Engine.API.AppException
                Return Nothing
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ReadOnly Property Dataset() As IDataset Implements ITable.Dataset
        Get
            ' A DataSet that does not implement IDataset raises a cast error here. The protected
            ' IDataset property returns Nothing in that case instead.
            Return CType(MyBase.DataSet, IDataset)
        End Get
    End Property

    Overridable ReadOnly Property DeletedRows() As System.Collections.ArrayList Implements ITable.DeletedRows
        Get
            Return m_deletedRows
        End Get
    End Property
    Property RelationToSetModified() As String Implements ITable.RelationToSetModified
        Get
            Return m_sRelationToSetModified
        End Get
        Set(ByVal Value As String)
            m_sRelationToSetModified = Value
        End Set
    End Property
    ''' <summary>
    ''' The status name is split on "|". The first part chooses the check: "priv" asks the privilege
    ''' object, "columnexist" tests for a column, and any other name reads a stored "status:" flag.
    ''' </summary>
    Overridable ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean Implements ITable.Status
        Get
            Dim tempParams As String()
            Dim tempCategorie As String, tempObjectName As String
            Dim tempType As Decimal
            Dim tempArgument As String = statusName

            Try
                ' For example, "ColumnExist|PRICE" splits into two parts and tests
                ' Columns.Contains("PRICE"). "Insert" splits into one part and falls through to
                ' the stored flag.
                tempParams = tempArgument.Split("|"c) 'Cut the status name in an array of string
                If (tempParams.Length > 0) Then
                    Select Case tempParams(0).ToLower
                        'STATUS PRIVILEGE CASE
                        Case "priv"
                            'status="Priv|Column|3013|Colonne1"
                            tempCategorie = String.Empty : tempObjectName = String.Empty
                            ' A malformed privilege string, or a DataSet without a privilege
                            ' object, leaves the Try and returns the default.
                            If (Not GetStatus_Priv(tempParams, tempCategorie, tempType, tempObjectName)) OrElse Me.IDataset.Privilege Is Nothing Then Exit Try
                            Return (Me.IDataset.Privilege.HasPrivilege(tempCategorie, tempType, tempObjectName, [default]))

                            'STATUS COLUMN CASE
                            'xxx.[status]="ColumnExist|ColumnName"
                        Case "columnexist"
                            ' "ColumnExist" without a second part raises an index error. It is
                            ' caught below and the default is returned.
                            Return Me.Columns.Contains(tempParams(1))

                            'STATUS DATABASE CASE
                        Case Else
                            ' The whole argument is lowercased to build the key. "Update"
                            ' therefore reads "status:update", which ReadStatus sets to True.
                            Return CBool(Attribute("status:" & tempArgument.ToLower, [default]))
                    End Select
                End If

            Catch
            End Try
            ' This is reached for every caught error and for a privilege string that
            ' GetStatus_Priv rejects.
            Return [default]
        End Get
    End Property

    '----------------------------------------------------------------------------
    '                        ITable INTERFACE
    '----------------------------------------------------------------------------
    Overridable ReadOnly Property IsEditable() As Boolean Implements ITable.IsEditable
        Get
            ' The base table always reports itself editable. Subclasses can override this.
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Adds the aggregate columns after the table exists. xmlCreateAggregateColumn ignores
    ''' non-aggregate elements, so only "Field.Aggregate" entries become columns here.
    ''' </summary>
    Public Sub AddAggregateColumns(ByVal pXMLElement As System.Xml.XmlElement) Implements ITable.AddAggregateColumns

        Dim xmlNode As System.Xml.XmlNode
        Dim xmlMapping As DataTableMapping

        If pXMLElement Is Nothing Then Exit Sub

        ' create columns from XML
        If Not pXMLElement.HasChildNodes Then Exit Sub

        xmlMapping = Nothing
        If Not m_dataAdapter Is Nothing Then
            ' Reuses the mapping that xmlCreateTableColumns made, so the aggregate column mappings
            ' join the same "Mapping" entry.
            If m_dataAdapter.TableMappings.Contains("Mapping") Then
                xmlMapping = m_dataAdapter.TableMappings.Item("Mapping")
            Else
                xmlMapping = m_dataAdapter.TableMappings.Add("Mapping", TableName)
            End If
        End If

        ' create a Column object for each <column> element
        For Each xmlNode In pXMLElement.ChildNodes
            If xmlNode.NodeType = XmlNodeType.Element Then
                xmlCreateAggregateColumn(xmlNode, xmlMapping)
            End If
        Next

    End Sub
    Public Overridable Sub Open() Implements ITable.Open
        ' Holds the previous EnforceConstraints setting. True is kept when the table has no
        ' DataSet, and then it is never applied.
        Dim lock = True

        If m_dataAdapter Is Nothing Then Exit Sub
        If m_dataAdapter.SelectCommand Is Nothing Then Exit Sub


        ' Constraint checks are turned off during the fill, so checks against other tables of the
        ' DataSet cannot stop it. Finally restores the previous setting whatever happens.
        If MyBase.DataSet IsNot Nothing Then
            lock = MyBase.DataSet.EnforceConstraints
            MyBase.DataSet.EnforceConstraints = False
        End If

        Try
            App.Trace("tfDLLXmlDATA-Table-Open:" & m_dataAdapter.SelectCommand.CommandText, App.logSeverity.Debug)
            ' Fill merges the loaded rows into the table, updating rows whose primary key matches.
            ' AfterFill then fills parent relation rows for the new rows recorded by OnRowChanged.
            CType(m_dataAdapter, System.Data.Common.DbDataAdapter).Fill(Me)
            AfterFill()

        Catch ex As Engine.API.AppException
            ' On failure, rows flagged with errors are traced and removed before the exception is
            ' thrown again, so they do not stay in the table.
            Dim oRow As Row
            Dim tabErrors As DataRow() = MyBase.GetErrors
            App.TraceRow(tabErrors)
            For Each oRow In tabErrors
                oRow.Remove()
            Next
            Throw ex
        Catch ex As Exception
            Dim oRow As Row
            Dim tabErrors As DataRow() = MyBase.GetErrors
            App.TraceRow(tabErrors)
            For Each oRow In tabErrors
                oRow.Remove()
            Next
            Throw ex
        Finally
            ' Runs after success and after failure alike, so EnforceConstraints is always put back
            ' when a DataSet exists.
            If MyBase.DataSet IsNot Nothing Then MyBase.DataSet.EnforceConstraints = lock
        End Try
    End Sub
    Public Overridable Sub Refresh() Implements ITable.Refresh
        ' Refresh runs the unfiltered select command again and merges the result. It neither
        ' clears existing rows nor resets the recorded fill clauses.
        Me.Open()
    End Sub

    Public Overridable Sub ClearRows() Implements ITable.ClearRows
        App.Trace("tfDLLXmlDATA-Table-ClearRows:" & TableName, App.logSeverity.Debug)
        ' The recorded clauses are cleared together with the rows. Otherwise BeforeSelect would
        ' skip clauses whose rows are no longer loaded.
        Me.Rows.Clear()
        m_fillClauses.Clear()
    End Sub
    ''' <summary>
    ''' BeforeSelect first loads the matching rows from the database, unless they were loaded before
    ''' or fill is on. DataTable.Select then filters in memory. The same clause is used as SQL and
    ''' as a DataTable filter expression, so it must be valid in both.
    ''' </summary>
    Overridable Overloads Function [Select](Optional ByVal WhereClause As String = "", Optional ByVal SortOrder As String = "", Optional ByVal maxRow As Integer = -1) As IRow() Implements ITable.Select
        Me.BeforeSelect(WhereClause)
        Return Engine.API.Data.GenerateIRows(MyBase.Select(WhereClause, SortOrder), maxRow)
    End Function
    ''' <summary>
    ''' The Oracle-syntax clause is only used for the database load. The plain clause filters in
    ''' memory, which lets the two syntaxes differ.
    ''' </summary>
    Overloads Function SelectOracle(ByVal WhereClause As String, ByVal WhereClauseOracle As String, Optional ByVal SortOrder As String = "", Optional ByVal maxRow As Integer = -1) As IRow() Implements ITable.SelectOracle
        Me.BeforeSelect(WhereClauseOracle)
        Return Engine.API.Data.GenerateIRows(MyBase.Select(WhereClause, SortOrder), maxRow)
    End Function
    Overridable Function AddNewRow() As IRow Implements ITable.AddNewRow
        Dim pRow As IRow
        Try
            App.Trace("tfDLLXmlDATA-Table-AddNewRow:" & TableName, App.logSeverity.Debug)
            ' NewRow goes through NewRowFromBuilder, which builds the configured row class and
            ' runs its Create. Rows.Add raises OnRowChanged, which records the row for AfterFill.
            pRow = CType(NewRow(), IRow)
            If pRow IsNot Nothing Then
                Rows.Add(CType(pRow, DataRow))
            End If
            AfterFill()
            Return pRow
        Catch ex As Engine.API.AppException
            Throw ex
        Catch ex As Exception
            ' Any other exception is wrapped in an AppException. Its message has "%0" replaced
            ' with the table name.
            Throw New Engine.API.AppException(ex, ResMan.GetString("ERR_ADD_NEWROW_").Replace("%0", TableName))
        End Try
    End Function
    Overridable Function Clone() As ITable Implements ITable.Clone
        Dim pTable As Table
        Dim pColumn As Column
        Dim i As Integer

        ' MyBase.Clone copies the schema into a new instance of this type, but does not run
        ' Create. Only these four fields are carried over, and all four are shared references.
        pTable = CType(MyBase.Clone, Table)
        pTable.m_pXmlElement = m_pXmlElement
        pTable.m_pParent = m_pParent
        pTable.m_pAttributes = m_pAttributes
        pTable.m_dataAdapter = m_dataAdapter
        'Update Column m_pTable
        For i = 0 To pTable.Columns.Count - 1
            If TypeOf pTable.Columns(i) Is Column Then
                pColumn = CType(pTable.Columns(i), Column)
                ' Each cloned column copies settings from the column at the same index in this
                ' table, which relies on Clone keeping the column order.
                pColumn.Copy(CType(Me.Columns(i), Column))
            End If
        Next
        Return pTable
    End Function

    '------------------------------------------------------------------------------------
    '               ITABLE : RELATED TABLE & RELATED COLUMN
    '------------------------------------------------------------------------------------
    Public Function FindRelatedTable(ByVal relatedTableName As String) As ITable Implements ITable.FindRelatedTable
        Dim parentTable As ITable
        Dim childTable As ITable
        Dim relation As DataRelation

        For Each relation In ParentRelations
            ' Each related table is cast to ITable.
            parentTable = CType(relation.ParentTable, ITable)
            If parentTable.Name = relatedTableName Then
                Return parentTable
            End If
        Next
        For Each relation In ChildRelations
            childTable = CType(relation.ChildTable, ITable)
            If childTable.Name = relatedTableName Then
                Return childTable
            End If
        Next
        Return Nothing
    End Function
    Public Function FindRelation(ByVal relatedTableName As String) As DataRelation Implements ITable.FindRelation
        Dim parentTable As ITable
        Dim childTable As ITable
        Dim relation As DataRelation

        For Each relation In ParentRelations
            parentTable = CType(relation.ParentTable, ITable)
            ' Unlike FindRelatedTable, names are compared case-insensitively, so "orders" matches
            ' a table named ORDERS.
            If LCase(parentTable.Name) = LCase(relatedTableName) Then
                Return relation
            End If
        Next
        For Each relation In ChildRelations
            childTable = CType(relation.ChildTable, ITable)
            If LCase(childTable.Name) = LCase(relatedTableName) Then
                Return relation
            End If
        Next
        Return Nothing
    End Function

    '----------------------------------------------------------------------------
    '                        ITABLE PRIVATE
    '----------------------------------------------------------------------------
    Protected Overridable Function GetStatus_Priv(ByVal params As String(), ByRef categorie As String, ByRef type As Decimal, ByRef objectName As String) As Boolean
        Try
            If params.Length = 4 AndAlso params(0).ToLower = "priv" Then
                categorie = params(1).ToLower
                type = Convert.ToDecimal(params(2))
                If params(3) = String.Empty Then
                    objectName = TableName
                Else
                    objectName = params(3).ToLower
                End If
                Return True
            End If
        Catch
        End Try
        Return False
    End Function
    Protected ReadOnly Property IDataset() As IDataset
        Get
            Try
                ' A DataSet that is missing or not an IDataset gives Nothing, so callers test for
                ' Nothing instead of catching.
                Return CType(MyBase.DataSet, IDataset)
            Catch
                Return Nothing
            End Try
        End Get
    End Property
    Protected Overridable Sub ReadStatus()
        ' The base flags all grant access. Overrides can store other values, and Status reads them
        ' under the same "status:" keys.
        m_pAttributes.Add("status:select", True)
        m_pAttributes.Add("status:insert", True)
        m_pAttributes.Add("status:update", True)
        m_pAttributes.Add("status:delete", True)
        m_pAttributes.Add("status:edit", Attribute("edit"))
        ' "status:select" was added just above, so the view flag is True here.
        m_pAttributes.Add("status:view", Attribute("status:select"))
    End Sub

    '----------------------------------------------------------------------------
    '                        DATATABLE CALL BACK
    '----------------------------------------------------------------------------
    Protected Overrides Sub OnRowChanging(ByVal e As System.Data.DataRowChangeEventArgs)
        ' called by MyBase.EndEdit

    End Sub
    ''' <summary>
    ''' RowChanged runs after a row is added or committed. An Add whose row is still in the Added
    ''' state is recorded for AfterFill. A Commit on an engine Row is passed to that row's
    ''' OnRowChanging_TF. The base call comes last, so subscribers to the RowChanged event run after
    ''' this bookkeeping.
    ''' </summary>
    Protected Overrides Sub OnRowChanged(ByVal e As System.Data.DataRowChangeEventArgs)
        ' called by MyBase.EndEdit

        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Added Then
            Trace.WriteLine("TABLE (" & TableName & ") : Row added ")
            m_lastRowsAdded.Add(e.Row)
        ElseIf e.Action = DataRowAction.Commit AndAlso TypeOf (e.Row) Is Row Then
            Dim pRow As Row = CType(e.Row, Row)
            pRow.OnRowChanging_TF()
        End If
        MyBase.OnRowChanged(e)

    End Sub
    '----------------------------------------------------------------------------
    '                        CLASS PROTECTED
    '----------------------------------------------------------------------------

    Protected Friend Overridable Sub AfterFill()
        Dim pRow As Row

        If m_lastRowsAdded Is Nothing Then Exit Sub

        '* Fill Parents relations for each added row*
        Try
            For Each pRow In m_lastRowsAdded
                ' Rows that have since been detached, for example removed after a failed Open, are
                ' skipped.
                If pRow.RowState <> DataRowState.Detached Then
                    pRow.FillParentsRelationRow("")
                End If
            Next
            ' The list is only cleared after every row succeeds. If a row throws, the remaining
            ' rows are still listed for the next AfterFill.
            m_lastRowsAdded.Clear()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    Protected Friend Overridable Sub BeforeGetChildRows(ByVal pRow As IRow, ByVal pRelation As Relation)
        If pRelation Is Nothing Then Exit Sub
        ' The clause is built from the parent row's values on ParentColumns and names this table's
        ' ChildColumns. For example, a parent ID of 5 and a child source column ORDER_ID give
        ' "ORDER_ID = 5" before loading.
        Me.BeforeSelect(Me.GenerateWhereClause(pRow, pRelation.ParentColumns, pRelation.ChildColumns))
    End Sub
    Protected Friend Overridable Function BeforeHasChildren(ByVal pRow As IRow, ByVal pRelation As Relation) As Boolean
        ' The base table never reports children ahead of a load. Overrides can answer without
        ' querying.
        Return False
    End Function
    Protected Friend Overridable Sub BeforeGetParentRows(ByVal pRow As Row, ByVal pRelation As Relation)
        If pRelation Is Nothing Then Exit Sub
        ' Same as BeforeGetChildRows with the direction reversed. The child row's values filter
        ' this parent table.
        Me.BeforeSelect(Me.GenerateWhereClause(pRow, pRelation.ChildColumns, pRelation.ParentColumns))
    End Sub
    Protected Friend Overridable Sub BeforeSelect(ByVal WhereClause As String)

        Dim strQuery As String

        If m_dataAdapter Is Nothing Then Exit Sub
        If m_dataAdapter.SelectCommand Is Nothing Then Exit Sub

        ' Fill using SelectCommand SQL
        If CBool(Attribute("fill", False)) OrElse m_fillClauses.Contains(WhereClause) Then Exit Sub

        ' The clause is recorded before the query runs. The Catch blocks remove it again, so a
        ' failed load is retried on the next select.
        If Not Attribute("refresh_on_select", False) Then
            m_fillClauses.Add(WhereClause)
        End If

        ' The select command is shared by all clauses. Its original text is saved here and
        ' restored in Finally, so filters never accumulate on it.
        strQuery = m_dataAdapter.SelectCommand.CommandText

        Try
            'Same datasettables for differents customised requests
            m_dataAdapter.SelectCommand.CommandText = UpdateQuery(m_dataAdapter.SelectCommand.CommandText, WhereClause)
            Me.Open()
        Catch ex As Engine.API.AppException
            m_fillClauses.Remove(WhereClause)
            ' The always-false assertion reports the error and its stack trace to the Trace
            ' listeners, then the error is thrown again.
            Trace.Assert(0 = 1, "BEFORE SELECT ERROR : " & ex.Message & vbCrLf & ex.StackTrace)
            Throw
        Catch ex As Exception
            m_fillClauses.Remove(WhereClause)
            Trace.Assert(0 = 1, "BEFORE SELECT ERROR : " & ex.Message & vbCrLf & ex.StackTrace)
            Throw
        Finally
            m_dataAdapter.SelectCommand.CommandText = strQuery
        End Try
    End Sub
    Protected Friend Overridable Function Update(ByVal rows() As IRow) As Integer

        Dim row As Row
        Dim xAdap As System.Data.Common.DbDataAdapter

        ' A missing or empty array returns 0 without touching anything.
        If rows Is Nothing OrElse rows.Length = 0 Then Return 0

        If m_dataAdapter Is Nothing Then
            ' A row already out of the table (an added row that Delete detached, a deleted row
            ' an earlier save removed) has nothing left to accept.
            For Each row In rows
                App.Trace("tfDLLXmlDATA-Table-Update: " & row.Table.TableName, App.logSeverity.Debug)
                ' AcceptChanges only marks the row as committed in memory. No database command
                ' runs.
                If row.RowState <> DataRowState.Detached Then row.AcceptChanges()
            Next
        ElseIf m_dataAdapter.UpdateCommand Is Nothing Then
            App.Trace("tfDLLXmlData-Table-Update: No update adapter", App.logSeverity.Debug)
            For Each row In rows
                App.Trace("tfDLLXmlDATA-Table-Update: " & row.Table.TableName, App.logSeverity.Debug)
                If row.RowState <> DataRowState.Detached Then row.AcceptChanges()
            Next
        Else
            ' The IRow array is copied into a DataRow array for DbDataAdapter.Update. Update runs
            ' the insert, update or delete command according to each row's state.
            Dim drRows(rows.Length - 1) As DataRow
            rows.CopyTo(drRows, 0)
            App.Trace("tfDLLXmlData-Table-Update: " & m_dataAdapter.UpdateCommand.CommandText, App.logSeverity.Debug)
            xAdap = CType(m_dataAdapter, System.Data.Common.DbDataAdapter)
            xAdap.Update(drRows)
        End If
        ' Returns the number of rows passed in, not the count reported by the adapter.
        Return rows.Length
    End Function
    Friend Sub RemoveConstraints()

        Dim lCounter As Integer
        Dim pConstraint As Constraint
        lCounter = 0
        ' Removing a constraint shifts later ones down, so the index advances only past
        ' constraints that cannot be removed. For example, [A removable, B kept, C removable]
        ' removes A, moves to index 1 past B, removes C, and ends with [B].
        While (Me.Constraints.Count > lCounter)
            pConstraint = Me.Constraints.Item(lCounter)
            If Me.Constraints.CanRemove(pConstraint) = True Then
                Me.Constraints.Remove(pConstraint)
            Else
                lCounter = lCounter + 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Builds an SQL filter that pairs sourceColumns(i) with destColumns(i). Missing inputs return
    ''' an empty string, as does any failure such as a column that is not an IColumn. BeforeSelect
    ''' treats an empty string as no filter.
    ''' </summary>
    Protected Function GenerateWhereClause(ByVal sourceRow As IRow, ByVal sourceColumns As DataColumn(), ByVal destColumns As DataColumn()) As String

        Dim i As Integer
        Dim srcColumn, destColumn As IColumn
        Dim sourceValue As Object

        If sourceRow Is Nothing Then Return String.Empty
        If sourceColumns Is Nothing OrElse sourceColumns.Length = 0 Then Return String.Empty
        If destColumns Is Nothing OrElse destColumns.Length = 0 Then Return String.Empty
        Try
            Dim whereClause As String = String.Empty

            For i = 0 To sourceColumns.Length - 1
                srcColumn = CType(sourceColumns(i), IColumn)
                destColumn = CType(destColumns(i), IColumn)

                'GET THE VALUE OF THE SOURCE ROW
                sourceValue = sourceRow.Item(srcColumn.ColumnName)
                ' Uses the destination's database column name, not its DataTable name, because the
                ' clause runs against the database.
                whereClause &= destColumn.SourceColumnName 'GET THE NAME OF THE TARGET TABLE COLUMN

                If TypeOf (sourceValue) Is DBNull Then
                    ' A DBNull value becomes "Is Null", since "= NULL" would match nothing in SQL.
                    whereClause &= " Is Null AND "
                Else
                    If destColumn.DataType Is System.Type.GetType("System.String") OrElse _
                    destColumn.DataType Is System.Type.GetType("System.TimeSpan") OrElse _
                    destColumn.DataType Is System.Type.GetType("System.DateTime") Then
                        ' Strings, times and dates are quoted, and embedded quotes are doubled.
                        ' For example, O'Brien becomes 'O''Brien'. Convert.ToString uses the
                        ' current culture here.
                        whereClause += " = '" & Convert.ToString(sourceValue).Replace("'", "''") & "' AND "

                    Else
                        ' Other values use the invariant culture, so 2.5 is written "2.5" even
                        ' where the current culture uses a decimal comma.
                        whereClause += " = " & Convert.ToString(sourceValue, System.Globalization.CultureInfo.InvariantCulture) & " AND "
                    End If
                End If
            Next

            If whereClause <> String.Empty Then
                ' Strips the trailing " AND ", which is five characters. For example, "A = 1 AND B
                ' Is Null AND " becomes "A = 1 AND B Is Null".
                whereClause = whereClause.Substring(0, whereClause.Length - 5)
            End If

            Return whereClause

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Appends the clause with WHERE, or with AND when the query already contains " WHERE " in any
    ''' case. For example, "SELECT * FROM T" plus "X = 1" gives "SELECT * FROM T WHERE X = 1". An
    ''' empty clause or any error returns the query unchanged.
    ''' </summary>
    Protected Function UpdateQuery(ByVal originalQuery As String, ByVal whereClause As String) As String
        Try
            Dim sReturn As String
            If whereClause = String.Empty Then
                sReturn = originalQuery
            Else
                If InStr(originalQuery.ToUpper, " WHERE ") > 0 Then
                    sReturn = originalQuery & " AND " & whereClause
                Else
                    sReturn = originalQuery & " WHERE " & whereClause
                End If
            End If
            Return sReturn
        Catch ex As Exception
            Return originalQuery
        End Try
    End Function
    ''' <summary>
    ''' The row class is named by the row_assembly_name and row_class_name settings, and its
    ''' constructor receives the builder. When the instance cannot be made, the error is traced and
    ''' Nothing is returned.
    ''' </summary>
    Protected Overrides Function NewRowFromBuilder(ByVal builder As DataRowBuilder) As DataRow

        Dim pRow As IRow
        Dim strAssembly As String
        Dim strClass As String
        If builder Is Nothing Then Return Nothing

        strAssembly = Attribute("row_assembly_name")
        strClass = Attribute("row_class_name")

        pRow = CType(Engine.API.Assembly.CreateInstance(strAssembly, strClass, New Object() {builder}), IRow)
        If pRow Is Nothing Then
            Trace.Assert(False)
            App.Trace(ResMan.GetString("ERR_TABLE_CAN_NOT_CREATE_TABLE_TYPE_"), App.logSeverity.Error, Nothing, m_pXmlElement, Attribute("row_assembly_name"), Attribute("row_class_name"))
        Else
            ' Every row is created with this table as parent and with the table's own XML element.
            pRow.Create(CType(Me, IObject), m_pXmlElement)
        End If
        Return pRow
    End Function
    '----------------------------------------------------------------------------
    '                        CLASS PRIVATE
    '----------------------------------------------------------------------------
    Private Sub xmlCreateCommands(ByVal pXMLElement As System.Xml.XmlElement)

        Dim pXML As Welvoto.Topoforms.Engine.API.Xml

        If pXMLElement Is Nothing Then Exit Sub

        ' create command
        pXML = New Welvoto.Topoforms.Engine.API.Xml(pXMLElement)
        ' The collection class comes from the node's assembly_name and class_name. Create is only
        ' called when that instance exists.
        m_commands = CType(pXML.CreateInstance("assembly_name", "class_name"), Collection.Hashtable)

        If m_commands Is Nothing Then Exit Sub
        Call m_commands.Create(CType(Me, IObject), pXMLElement)

    End Sub
    Private Sub xmlCreateDataAdapter(ByVal pXMLElement As System.Xml.XmlElement)

        Dim pXML As Welvoto.Topoforms.Engine.API.Xml
        Dim oCommand As ICommand
        Dim commandsNode As System.Xml.XmlNode
        Dim childNode As System.Xml.XmlNode
        Dim insertConnection, updateConnection, deleteConnection As IConnection

        If pXMLElement Is Nothing Then Exit Sub

        ' The adapter is always an OleDbDataAdapter. Its commands come from the command objects
        ' created below.
        m_dataAdapter = New System.Data.OleDb.OleDbDataAdapter

        pXML = New Welvoto.Topoforms.Engine.API.Xml(pXMLElement)
        ' The commands are read from a node referenced by the adapter element. This is separate
        ' from the table-level commands node read by xmlCreateCommands.
        commandsNode = pXML.LoadReferenceTag("commands_node")

        insertConnection = Nothing
        updateConnection = Nothing
        deleteConnection = Nothing

        ' create a Command object for each <command> element
        If (Not commandsNode Is Nothing) AndAlso commandsNode.HasChildNodes Then
            For Each childNode In commandsNode
                If childNode.NodeType = XmlNodeType.Element Then
                    ' The same Xml helper is pointed at each command element in turn before
                    ' creating its instance.
                    pXML.XMLElement = CType(childNode, XmlElement)
                    oCommand = CType(pXML.CreateInstance("assembly_name", "class_name"), ICommand)
                    If Not oCommand Is Nothing Then
                        CType(oCommand, IObject).Create(CType(Me, IObject), CType(childNode, XmlElement))

                        ' Commands whose identifier is not select, insert, update or delete are
                        ' created but not attached to the adapter.
                        Select Case oCommand.Identifier.ToLower
                            Case "select"
                                m_dataAdapter.SelectCommand = oCommand.NestedCommand
                            Case "insert"
                                m_dataAdapter.InsertCommand = oCommand.NestedCommand
                                insertConnection = oCommand.Connection
                            Case "update"
                                m_dataAdapter.UpdateCommand = oCommand.NestedCommand
                                updateConnection = oCommand.Connection
                            Case "delete"
                                m_dataAdapter.DeleteCommand = oCommand.NestedCommand
                                deleteConnection = oCommand.Connection
                        End Select

                    End If

                End If
            Next
        End If
        'The transactionconnection corresponds to the first transactionconnection, regarding this priority list : insert, update, delete
        If insertConnection IsNot Nothing Then
            Me.m_transactionConnection = insertConnection
        ElseIf updateConnection IsNot Nothing Then
            Me.m_transactionConnection = updateConnection
        ElseIf deleteConnection IsNot Nothing Then
            Me.m_transactionConnection = deleteConnection
        End If
    End Sub
    Private Sub xmlCreateTableColumns(ByVal pXMLElement As System.Xml.XmlElement)
        Dim xmlNode As System.Xml.XmlNode
        Dim xmlMapping As DataTableMapping

        If pXMLElement Is Nothing Then Exit Sub

        ' create columns from XML
        If Not pXMLElement.HasChildNodes Then Exit Sub

        xmlMapping = Nothing
        If Not m_dataAdapter Is Nothing Then
            ' The mapping named "Mapping" targets this table. Each column below adds a
            ' source-to-column pair to it, so Fill places database columns into the right
            ' DataColumns.
            xmlMapping = m_dataAdapter.TableMappings.Add("Mapping", TableName)
        End If

        ' create a Column object for each <column> element
        For Each xmlNode In pXMLElement.ChildNodes
            If xmlNode.NodeType = XmlNodeType.Element Then
                xmlCreateTableColumn(xmlNode, xmlMapping)
            End If
        Next
    End Sub
    Private Sub xmlCreateTableColumn(ByVal pXMLElement As System.Xml.XmlElement, ByVal pMappingTable As System.Data.Common.DataTableMapping)
        Dim pColumn As IColumn
        Dim pPrimaryKey() As System.Data.DataColumn
        Dim pXml As Engine.API.Xml
        Dim column_type As String
        Dim message As String

        If pXMLElement Is Nothing Then Exit Sub
        pXml = New Engine.API.Xml(pXMLElement)
        ' An element without field_type is treated as a simple field.
        column_type = "Field.Simple"

        If pXMLElement.HasAttribute("field_type") Then column_type = CType(pXml.LoadTag("field_type", "string", True, , True), String)

        ' do not create a column for Aggregate types
        If column_type = "Field.Aggregate" Then Exit Sub

        pColumn = CType(pXml.CreateInstance("assembly_name", "class_name"), IColumn)
        If pColumn Is Nothing Then
            ' When no column object can be made, the error is traced with the element's "name"
            ' attribute.
            App.Trace(modGlobal.ResMan.GetString("ERR_TABLE_CAN_NOT_CREATE_COLUMN_"), App.logSeverity.Error, Nothing, pXMLElement, pXMLElement.Attributes.Item("name").Value)
        Else
            Try
                pColumn.Create(CType(Me, Engine.IObject), pXMLElement)
                If pColumn IsNot Nothing Then
                    Me.Columns.Add(CType(pColumn, DataColumn))
                    If pColumn.IsPartOfKey Then
                        ' The key array grows by one, with the new column first and the existing
                        ' key after it. Keys [A] followed by key column B give [B, A].
                        ReDim pPrimaryKey(PrimaryKey.Length)
                        pPrimaryKey(0) = pColumn
                        Me.PrimaryKey.CopyTo(pPrimaryKey, 1)
                        Me.PrimaryKey = pPrimaryKey
                        ' Setting PrimaryKey makes the key columns non-nullable, so this column's
                        ' AllowDBNull is set back to True afterwards.
                        pColumn.AllowDBNull = True
                    End If
                    If pMappingTable IsNot Nothing Then pMappingTable.ColumnMappings.Add(pColumn.SourceColumnName, pColumn.ColumnName)
                End If
            Catch ex As Exception
                message = modGlobal.ResMan.GetString("ERR_COLUMN_ADD_TABLE_ERROR_")
                ' Errors during column setup are traced with the column and table names. The
                ' column may already have been added before the failure.
                App.Trace(message, App.logSeverity.Error, ex, pXMLElement, pColumn.ColumnName, Me.TableName, ex.Message)
            End Try
        End If
    End Sub
    Private Sub xmlCreateAggregateColumn(ByVal pXML As System.Xml.XmlElement, ByVal pMappingTable As System.Data.Common.DataTableMapping)
        '* Create Aggregate Column *
        Dim pTempXML As Welvoto.Topoforms.Engine.API.Xml
        Dim pColumn As IColumn
        Dim strExpression As String
        Dim strRelationName As String
        Dim pRelation As DataRelation
        Dim pPrimaryKey() As System.Data.DataColumn
        Dim pColModified As IColumn
        Dim column_type As String
        Dim message As String

        If pXML Is Nothing Then Exit Sub

        pTempXML = New Engine.API.Xml(pXML)
        column_type = "Field.Simple"

        If pXML.HasAttribute("field_type") Then column_type = CType(pTempXML.LoadTag("field_type", "string", True, , True), String)

        ' Only "Field.Aggregate" elements are handled. Any other type is ignored without a
        ' message.
        If column_type = "Field.Aggregate" Then

            pColumn = CType(pTempXML.CreateInstance("assembly_name", "class_name"), IColumn)

            If pColumn Is Nothing Then
                App.Trace(modGlobal.ResMan.GetString("ERR_TABLE_CAN_NOT_CREATE_COLUMN_TYPE_"), App.logSeverity.Error, Nothing, pXML, _
                          CType(pTempXML.LoadTag("assembly_name", "string"), String), _
                          CType(pTempXML.LoadTag("class_name", "string"), String))
            Else
                Try
                    pColumn.Create(CType(Me, Engine.IObject), pXML)

                    If Not pColumn Is Nothing Then
                        ' Destroy removes columns with this flag.
                        pColumn.IsAggregate = True
                        Me.Columns.Add(CType(pColumn, DataColumn))
                        If pColumn.IsPartOfKey Then
                            ReDim pPrimaryKey(PrimaryKey.Length)
                            pPrimaryKey(0) = pColumn
                            Me.PrimaryKey.CopyTo(pPrimaryKey, 1)
                            Me.PrimaryKey = pPrimaryKey
                            pColumn.AllowDBNull = True
                        End If
                        If Not pMappingTable Is Nothing Then
                            pMappingTable.ColumnMappings.Add(pColumn.SourceColumnName, pColumn.ColumnName)
                        End If

                        'Set the flag to relation to signal that it modifies its related parent table (set relation as m_aggregateRelation in relation)
                        strExpression = pColumn.Expression
                        strRelationName = strExpression.Substring(strExpression.LastIndexOf(".") + 1)

                        For Each pRelation In Me.ParentRelations
                            ' The relation name must appear after position 0 of the expression, as
                            ' in "Sum(Child(FK_ORDER).AMOUNT)". Only the first match in each loop
                            ' is marked.
                            If strExpression.LastIndexOf(pRelation.RelationName) > 0 Then
                                ' For a parent relation the child table is this table, so this
                                ' table is marked.
                                CType(pRelation.ChildTable, ITable).RelationToSetModified = pRelation.RelationName
                                Exit For
                            End If
                        Next
                        For Each pRelation In Me.ChildRelations
                            If strExpression.LastIndexOf(pRelation.RelationName) > 0 Then
                                ' For a child relation, the child table is the one marked.
                                CType(pRelation.ChildTable, ITable).RelationToSetModified = pRelation.RelationName
                                Exit For
                            End If
                        Next

                        'In case of shared aggregate column, create the column "aggregate_modified" which enables the shared aggregate columns to comute update recursively
                        If Me.Columns("AGGREGATE_MODIFIED") Is Nothing Then
                            pColModified = New Column("AGGREGATE_MODIFIED", System.Type.GetType("System.Decimal"), "")
                            ' The default of 0 gives every new row a starting value in this
                            ' column.
                            pColModified.DefaultValue = 0
                            Me.Columns.Add(CType(pColModified, DataColumn))
                        End If
                    End If

                Catch ex As Exception
                    message = modGlobal.ResMan.GetString("ERR_COLUMN_ADD_TABLE_ERROR_")
                    App.Trace(message, App.logSeverity.Error, ex, pXML, _
                              pColumn.ColumnName, Me.TableName, ex.Message)
                End Try
            End If
        End If
    End Sub

End Class
