' Builds an in-memory dataset of engine tables, relations and aggregates from an XML
' configuration, and coordinates database transactions for its tables. Create reads the dataset
' attributes, then tables, domains, subtypes, relations and aggregates, in that order, from the
' main element and then from each active subdataset, so relations and aggregates only find tables
' created earlier. Transactions are counted per connection in a shared table: table-level begin
' and commit calls nest, and a master transaction claims a connection exclusively. Tables touched
' inside a transaction are remembered so their rows can be cleared when a master transaction ends.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Xml
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.API.Common

''' <summary>
''' Tables and relations are real DataTable and DataRelation objects, because AddTable and relation
''' creation cast engine objects to those types before adding them to the base collections.
''' </summary>
Public Class Dataset
  Inherits System.Data.DataSet
  Implements IDataset

  ''' <summary>
  ''' Owner passed to Create, and exposed as Workspace only when it implements IWorkspace.
  ''' </summary>
  Protected m_pParent As IObject
  ''' <summary>
  ''' Configuration element given to Create. It stays Nothing if Create is called without one.
  ''' </summary>
  Protected m_pXmlElement As XmlElement
  ''' <summary>
  ''' Dataset attributes read by Create through SetAttribute, each with its own default, and read
  ''' back through the Attribute property.
  ''' </summary>
  Protected m_pAttributes As Collections.Hashtable

  ''' <summary>
  ''' Set to True in the Finally block of Fill, so it is True after any Fill attempt, including one
  ''' that threw.
  ''' </summary>
  Private m_bFilling As Boolean
  ''' <summary>
  ''' Maps each connection to a nesting count. A connection is present only while a database
  ''' transaction is open on it.
  ''' </summary>
  Private m_transactions As Hashtable
  ''' <summary>
  ''' Non-hierarchic tables that joined a transaction, without duplicates. Master commit and
  ''' rollback may clear their rows and then empty the list.
  ''' </summary>
  Protected m_tableChangeInTransaction As ArrayList

  ''' <summary>
  ''' True between a successful BeginMasterTransaction and the next master commit or rollback.
  ''' </summary>
  Private m_bInMasterTransaction As Boolean = False

  '   *****************
  '   CONSTRUCTOR
  '   *****************

  Public Sub New()

    m_pAttributes = New Hashtable()
    m_transactions = New Hashtable()
    m_tableChangeInTransaction = New ArrayList()

  End Sub

  '   **************************
  '   IObject Interface
  '   **************************

  Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create

    ' Without an element nothing is read, and parent, element and attributes stay unset.
    If XMLElement Is Nothing Then
      Return
    End If

    m_pParent = Parent
    m_pXmlElement = XMLElement

    Dim pXmlNode As XmlElement

    Dim pXml As XML = New XML(m_pXmlElement)

    ' Each attribute is stored in m_pAttributes under its own name. The third argument is the
    ' default: the privilege flag gets True and the table-name attributes get Nothing.
    pXml.SetAttribute(m_pAttributes, "privilege_table", Nothing, "empty")
    pXml.SetAttribute(m_pAttributes, "privilege", True, "empty")
    pXml.SetAttribute(m_pAttributes, "object_table_name", Nothing, "empty")
    pXml.SetAttribute(m_pAttributes, "object_class_table_name", Nothing, "empty")
    pXml.SetAttribute(m_pAttributes, "hierarchy_table_name", Nothing, "empty")
    pXml.SetAttribute(m_pAttributes, "hierarchy_selection_table_name", Nothing, "empty")

    ' Create the tables of the dataset
    xmlCreateDatasetTables(pXml.LoadReferenceTag("tables_node", True, False))
    ' Create the domains of the dataset
    xmlCreateDatasetTables(pXml.LoadReferenceTag("domains_node", False, False))
    ' Create the subtypes of the dataset
    xmlCreateDatasetTables(pXml.LoadReferenceTag("subtypes_node", False, False))
    ' Create the relations of the dataset
    xmlCreateDatasetRelations(pXml.LoadReferenceTag("relations_node", True, False))
    ' Create the aggregates of the dataset
    xmlCreateDatasetAggregates(pXml.LoadReferenceTag("tables_node", True, False))

    ' Now load all subdatasets
    pXmlNode = pXml.LoadReferenceTag("subdatasets_node", False, False)
    ' Each non-comment child of subdatasets_node is one subdataset, and it is processed only when
    ' its active tag is True.
    If Not pXmlNode Is Nothing Then
      If pXmlNode.HasChildNodes Then
        Dim i As Integer
        For i = 0 To pXmlNode.ChildNodes.Count - 1
          If pXmlNode.ChildNodes.Item(i).NodeType <> XmlNodeType.Comment Then
            Dim pSubXmlNode As XmlElement = CType(pXmlNode.ChildNodes.Item(i), XmlElement)

            Dim pSubXml As XML = New XML(pSubXmlNode)
            ' The cast above means any non-comment child, text included, must be an element.
            Dim act As Boolean = pSubXml.LoadTag("active", "boolean", False, False, True, True)

            ' Subdataset objects join the same Tables and Relations as the main dataset, so names
            ' must be unique across all of them.
            If act = True Then

              ' Create the tables of the subdataset
              xmlCreateDatasetTables(pSubXml.LoadReferenceTag("tables_node", True, False))
              ' Create the domains of the subdataset
              xmlCreateDatasetTables(pSubXml.LoadReferenceTag("domains_node", True, False))
              ' Create the subtypes of the subdataset
              xmlCreateDatasetTables(pSubXml.LoadReferenceTag("subtypes_node", True, False))
              ' Create the relations of the subdataset
              xmlCreateDatasetRelations(pSubXml.LoadReferenceTag("relations_node", True, False))
              ' Create the aggregates of the subdataset
              xmlCreateDatasetAggregates(pSubXml.LoadReferenceTag("tables_node", True, False))

            End If

          End If
        Next
      End If
    End If

  End Sub

  Public Sub Destroy() Implements IObject.Destroy

    ' Turning constraint enforcement off first lets relations and tables be torn down without
    ' constraint checks firing midway.
    EnforceConstraints = False

    ' Destroy relations
    Dim pRelation As IRelation

    ' Relations are destroyed and cleared before the tables, because they reference the tables'
    ' columns.
    For Each pRelation In Relations
      pRelation.Destroy()
    Next
    Relations.Clear()

    ' Destroy tables
    Dim pTable As Table
    Dim i As Integer
    ' Counting down keeps the lower indexes valid if a table leaves the collection during its own
    ' Destroy.
    For i = Tables.Count - 1 To 0 Step -1
      pTable = CType(Tables(i), Table)
      ' Constraints are removed before each table is destroyed so no other table still depends on
      ' it.
      pTable.RemoveConstraints()
      pTable.Destroy()
    Next
    Tables.Clear()

    ' Destroy the dataset
    Clear()

  End Sub

  Public ReadOnly Property Relation(ByVal RelationName As String) As IRelation Implements IDataset.Relation
    Get
      ' Lookup is by relation name in the base DataRelationCollection, and the cast requires every
      ' stored relation to implement IRelation.
      Return CType(Relations(RelationName), IRelation)
    End Get
  End Property

  Public ReadOnly Property Table(ByVal TableName As String) As ITable Implements IDataset.Table
    Get
      ' Lookup is by DataTable name, not by source name. SourceTable searches by source name.
      Return CType(Tables(TableName), ITable)
    End Get
  End Property

  Public ReadOnly Property SourceTable(ByVal SourceTableName As String) As ITable Implements IDataset.SourceTable
    Get
      Dim pTable As ITable

      ' Compares in upper case, so "Parcel" matches "PARCEL". It returns the first match, or
      ' Nothing when no table matches.
      For Each pTable In Tables
        If pTable.SourceName.ToUpper() = SourceTableName.ToUpper() Then
          Return pTable
        End If
      Next

      Return Nothing
    End Get
  End Property

  Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
    Get
      ' Any other kind of parent yields Nothing rather than a cast error.
      If m_pParent Is Nothing OrElse (Not TypeOf m_pParent Is IWorkspace) Then
        Return Nothing
      End If

      Return CType(m_pParent, IWorkspace)
    End Get
  End Property

  Public ReadOnly Property Privilege() As IPrivilegeTable Implements IDataset.Privilege
    Get
      Dim pTable As IPrivilegeTable
      Try
        ' Any failure, such as a missing table or a table that is not an IPrivilegeTable, yields
        ' Nothing.
        pTable = CType(Table(CType(Attribute("privilege_table"), String)), IPrivilegeTable)
      Catch
        pTable = Nothing
      End Try
      Return pTable
    End Get
  End Property

  Public Sub AddTable(ByVal pTable As ITable) Implements IDataset.AddTable
    ' The cast requires each ITable implementation to derive from DataTable.
    Tables.Add(CType(pTable, DataTable))
  End Sub

  Public ReadOnly Property Tables() As DataTableCollection Implements IDataset.Tables
    Get
      Return MyBase.Tables
    End Get
  End Property

  Public Property EnableConstraint() As Boolean Implements IDataset.EnableConstraint
    Get
      ' Maps to DataSet.EnforceConstraints. Setting it to True validates all existing rows and
      ' throws if any constraint is broken.
      Return EnforceConstraints
    End Get
    Set(ByVal Value As Boolean)
      EnforceConstraints = Value
    End Set
  End Property

  ''' <summary>
  ''' Opens every table in collection order. Each table must be a Table, or the loop's cast throws.
  ''' </summary>
  Public Sub Fill() Implements IDataset.Fill

    Try
      '   Desactivate all tables optimizations
      m_bFilling = False

      Dim pTable As Table

      For Each pTable In Tables
        pTable.Open()
      Next
    Catch ex As AppException
      '   Trace the fatal errror
      System.Diagnostics.Trace.Assert(False)
      ' Trace.Assert(False) reports the failure through the trace listeners, and the exception
      ' then reaches the caller unchanged.
      Throw
    Catch ex As System.Exception
      '   Trace the fatal errror
      System.Diagnostics.Trace.Assert(False)
      Throw
    Finally
      '   Activate all tables optimization
      m_bFilling = True
    End Try

  End Sub

  ''' <summary>
  ''' Reports whether Fill has run. Assigning any value stores False.
  ''' </summary>
  Public Property FillState() As Boolean Implements IDataset.FillState
    Get
      Return m_bFilling
    End Get
    Set(ByVal Value As Boolean)
      m_bFilling = False
    End Set
  End Property

  ''' <summary>
  ''' Refresh is simply a full Fill of every table.
  ''' </summary>
  Public Sub Refresh() Implements IDataset.Refresh
    Fill()
  End Sub

  ''' <summary>
  ''' Discards every row that carries an error until constraints can be enabled. Each discarded row
  ''' is logged with its table name and row error.
  ''' </summary>
  Public Sub ForceEnableConstraint() Implements IDataset.ForceEnableConstraint
    Dim bRemoved As Boolean = False
    Try
      Dim pTable As Table
      Dim pRow As Row
      Dim i As Integer

      App.Trace("FORCED TO ENABLE CONSTRAINT : See the following line to detect row error", App.logSeverity.Error)
      ' Only tables that report errors are scanned, so clean tables are not walked.
      For Each pTable In Me.Tables
        If pTable.HasErrors Then
          i = 0
          ' The index advances only past clean rows, so after a row is removed the same index is
          ' read again.
          Do While i < pTable.Rows.Count
            pRow = CType(pTable.Rows(i), Row)

            If pRow.HasErrors Then
              App.Trace("--ForceEnableConstraint on table -> " & pTable.TableName & " : " & pRow.RowError, App.logSeverity.Error)
              ' AcceptChanges after the removal makes the deletion final in memory, so the row is
              ' not kept as a pending change.
              pRow.Remove()
              bRemoved = True
              pRow.AcceptChanges()
            Else
              i = i + 1
            End If

          Loop
        End If
      Next
      ' Enabling can still throw here. An exception restarts the whole pass when this pass
      ' removed a row, and is rethrown otherwise.
      EnableConstraint = True
    Catch ex As AppException
      If Not bRemoved Then Throw
      ForceEnableConstraint()
    Catch ex As System.Exception
      If Not bRemoved Then Throw
      ForceEnableConstraint()
    End Try
  End Sub

  ''' <summary>
  ''' Returns the default when the name is absent or the lookup throws. For example, a missing
  ''' "privilege_table" key returns Nothing unless a default is passed.
  ''' </summary>
  Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IDataset.Attribute
    Get
      Try
        If m_pAttributes.Contains(Name) = False Then
          Return [default]
        Else
          Return m_pAttributes(Name)
        End If
      Catch ex As System.Exception
        Return [default]
      End Try
    End Get
  End Property

  Public ReadOnly Property Identifier() As String Implements IDataset.Identifier
    Get
      Return CType(Attribute("identifier"), String)
    End Get
  End Property

  ''' <summary>
  ''' Starts at most one database transaction per connection and counts nested calls. A table
  ''' without a transaction connection is ignored.
  ''' </summary>
  Public Sub BeginTransaction(ByVal table As ITable) Implements IDataset.BeginTransaction
    Dim connection As IConnection

    If table Is Nothing Then Return
    connection = table.TransactionConnection
    If connection Is Nothing Then Return

    '   Hierarchic tables are not recorded as changed in the transaction
    If Not TypeOf table Is Hierarchic.IArborescenceTable AndAlso Not m_tableChangeInTransaction.Contains(table) Then m_tableChangeInTransaction.Add(table)

    ' Only the first call for a connection opens the database transaction, and the count starts
    ' from 0.
    If Me.m_transactions.Contains(connection) = False Then
      connection.BeginTransaction()
      Me.m_transactions(connection) = 0
    End If
    ' For example, two BeginTransaction calls on tables sharing one connection leave the count at
    ' 2.
    m_transactions(connection) += 1
  End Sub

  ''' <summary>
  ''' Decrements the connection's count and commits only when it reaches zero. With a count of 2,
  ''' the first commit leaves 1 and the second commits.
  ''' </summary>
  Public Sub CommitTransaction(ByVal table As ITable) Implements IDataset.CommitTransaction
    Dim connection As IConnection

    If table Is Nothing Then Return
    connection = table.TransactionConnection
    If connection Is Nothing Then Return

    If m_transactions.Contains(connection) Then
      m_transactions(connection) -= 1
      ' An unknown connection is ignored, so an unmatched commit does nothing.
      If m_transactions(connection) = 0 Then
        m_transactions.Remove(connection)
        connection.CommitTransaction()
      End If
    End If
  End Sub

  ''' <summary>
  ''' A rollback ends the transaction at any depth. The connection is removed outright, so later
  ''' commits for it become no-ops.
  ''' </summary>
  Public Sub RollbackTransaction(ByVal table As ITable) Implements IDataset.RollbackTransaction
    Dim connection As IConnection

    If table Is Nothing Then Return
    connection = table.TransactionConnection
    If connection Is Nothing Then Return

    If m_transactions.Contains(connection) Then
      ' Removing the entry before rolling back means a later BeginTransaction on this connection
      ' opens a fresh transaction.
      m_transactions.Remove(connection)
      connection.RollbackTransaction()
    End If
  End Sub

  '   **********************************
  '   Master transaction
  '  **********************************

  Public ReadOnly Property InMasterTransaction() As Boolean Implements IDataset.InMasterTransaction
    Get
      Return m_bInMasterTransaction
    End Get
  End Property

  ''' <summary>
  ''' Rolls back the connection's transaction and, if requested, clears the rows of tables that
  ''' joined it. Nothing happens when no master transaction is active.
  ''' </summary>
  Public Sub RollbackMasterTransaction(ByVal connection As IConnection, ByVal clearRows As Boolean) Implements IDataset.RollbackMasterTransaction
    If (m_bInMasterTransaction = False) Then Return

    Try
      ' The table list is only emptied when the connection still had an open transaction.
      If m_transactions.Contains(connection) Then
        m_transactions.Remove(connection)
        connection.RollbackTransaction()
        ' Clearing rows discards in-memory changes that the rolled-back database work no longer
        ' backs.
        If clearRows Then
          Dim itb As ITable
          For Each itb In m_tableChangeInTransaction
            itb.ClearRows()
          Next
        End If

        m_tableChangeInTransaction.Clear()
      End If

    Catch ae As AppException
    Catch ex As System.Exception
    Finally
      ' The master flag is reset in Finally, so it is cleared even if rollback or ClearRows
      ' throws. Those exceptions are swallowed by the empty Catch blocks.
      m_bInMasterTransaction = False
    End Try

  End Sub

  ''' <summary>
  ''' Returns True only when it opened the transaction. Returns False for a Nothing connection, an
  ''' active master transaction, or a connection that already has a table-level transaction.
  ''' </summary>
  Public Function BeginMasterTransaction(ByVal connection As IConnection) As Boolean Implements IDataset.BeginMasterTransaction
    If connection Is Nothing Then Return False

    '   if a transaction is not already in progress start one
    If m_bInMasterTransaction = True Or m_transactions.Contains(connection) = True Then
      ' Because a False result means no master transaction was started, callers should only commit
      ' or roll back after a True result.
      Return False
    End If

    ' The count is set to 1 directly. Table-level BeginTransaction calls on the same connection
    ' then nest on top of it without opening another database transaction.
    connection.BeginTransaction()

    '   mark this transaction
    m_transactions(connection) = 1
    ' Set only after BeginTransaction returns, so a failure there leaves no master state behind.
    m_bInMasterTransaction = True

    '   Return true to indicate that the transaction was started
    Return True
  End Function

  ''' <summary>
  ''' Decrements the connection's count and commits at zero, clearing the touched tables' rows if
  ''' requested.
  ''' </summary>
  Public Sub CommitMasterTransaction(ByVal connection As IConnection, ByVal clearRows As Boolean) Implements IDataset.CommitMasterTransaction
    If (m_bInMasterTransaction = False) Then Return

    ' With a count of 1 and no open nested table transactions, this commits. With a count of 2, it
    ' only decrements to 1.
    If m_transactions.Contains(connection) Then
      m_transactions(connection) -= 1
      If m_transactions(connection) = 0 Then
        m_transactions.Remove(connection)
        connection.CommitTransaction()
        If clearRows Then
          Dim itb As ITable
          For Each itb In m_tableChangeInTransaction
            itb.ClearRows()
          Next
        End If
        m_tableChangeInTransaction.Clear()
      End If
    End If

    ' The master flag is cleared on every path past the first check, whether or not a commit
    ' happened.
    m_bInMasterTransaction = False
  End Sub
  '   ***************************
  '   XML 
  '   ***************************

  Public Sub xmlCreateDatasetTables(ByVal pXmlElement As XmlElement)
    Dim pXmlNode As XmlElement

    ' A Nothing or childless element creates nothing. Each non-comment child is handed to
    ' xmlCreateDatasetTable as one table definition.
    If pXmlElement Is Nothing Then Exit Sub

    If Not pXmlElement.HasChildNodes Then Exit Sub

    Dim i As Integer
    For i = 0 To pXmlElement.ChildNodes.Count - 1
      If pXmlElement.ChildNodes.Item(i).NodeType <> XmlNodeType.Comment Then
        pXmlNode = CType(pXmlElement.ChildNodes.Item(i), XmlElement)
        xmlCreateDatasetTable(pXmlNode)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Creates one table from its element. Failures are logged and not thrown, so one bad table does
  ''' not stop the rest of the load.
  ''' </summary>
  Public Sub xmlCreateDatasetTable(ByVal pXmlElement As XmlElement)
    If pXmlElement Is Nothing Then Exit Sub

    Dim pXML As New XML(pXmlElement)
    Dim newTable As IObject
    Dim tailleOk As Boolean = False

    Try

      ' The I8 version of TopoForms allow configuration of tables
      If App.GetTopoFormsType() = TopoForms_Type.I8 Then
        ' For the I8 type, a table is created only when its name is in App.ManagedTables. For
        ' every other type, all tables pass.
        Dim strTable As String = CStr(pXML.LoadTag("name", "string", True))
        Dim varTable As Collections.ArrayList
        varTable = CType(App.ManagedTables, Collections.ArrayList)
        ' If tables are listed, I8 is configured and new tables are not allowed
        If varTable.Contains(strTable) Then
          ' The name must match a ManagedTables entry exactly, as ArrayList.Contains uses Equals.
          tailleOk = True
        Else
          tailleOk = False
        End If
      Else ' For other versions (I3, INDEX) table management is by class manager
        tailleOk = True
      End If


      ' IF the table is defined in a managed class (managed in TOPO_CLASSE or defined in a specific de-synchronized case) and the taille option is defined in the application
      ' table is not created
      If Not tailleOk Then
        ' Rejected tables are logged with the name attribute of the element and skipped.
        App.Trace(ResMan.GetString("ERR_DATASET_TABLE_NOT_ALLOWED_"), App.logSeverity.Error, Nothing, pXML.XMLElement, pXmlElement.Attributes("name").Value)
        Exit Sub
      End If


      ' The table class is created by reflection from the element's assembly_name and class_name
      ' tags.
      newTable = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IObject)

      If Not newTable Is Nothing Then
        ' The table is added to the dataset before its own Create runs, so Create receives a
        ' dataset that already contains it.
        AddTable(CType(newTable, ITable))
        newTable.Create(Me, pXmlElement)
      Else
        App.Trace(ResMan.GetString("ERR_DATASET_CAN_NOT_CREATE_TABLE_"), App.logSeverity.Error, Nothing, pXML.XMLElement, pXmlElement.Attributes("name").Value)
      End If

    Catch ex As System.Exception

      App.Trace(ResMan.GetString("ERR_DATASET_CAN_NOT_CREATE_TABLE_"), App.logSeverity.Error, ex, pXML.XMLElement, pXmlElement.Attributes("name").Value)

    End Try

  End Sub

  ''' <summary>
  ''' Walks the relation tree recursively. An element with children is treated as a group and
  ''' descended into. A childless element becomes a relation unless it is named "relationships" or
  ''' "relationdomains".
  ''' </summary>
  Public Sub xmlCreateDatasetRelations(ByVal pXmlElement As XmlElement)
    Dim pXmlNode As XmlElement

    If pXmlElement Is Nothing Then Exit Sub

    If Not pXmlElement.HasChildNodes Then Exit Sub

    Dim i As Integer
    For i = 0 To pXmlElement.ChildNodes.Count - 1
      If pXmlElement.ChildNodes.Item(i).NodeType <> XmlNodeType.Comment Then
        pXmlNode = CType(pXmlElement.ChildNodes.Item(i), XmlElement)

        If pXmlNode.HasChildNodes Then
          xmlCreateDatasetRelations(pXmlNode)
        ElseIf pXmlNode.Name <> "relationships" And pXmlNode.Name <> "relationdomains" Then
          ' For example, a childless element such as <Owns parent_table=... /> becomes a relation
          ' named Owns when it has no name attribute.
          xmlCreateDatasetRelation(pXmlNode)
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Builds one relation from its element. Every lookup failure is logged and the relation is
  ''' skipped without throwing.
  ''' </summary>
  Public Sub xmlCreateDatasetRelation(ByVal pXmlElement As XmlElement)
    If pXmlElement Is Nothing Then Exit Sub

    Dim pXML As New XML(pXmlElement)

    Try

      Dim relationName As String
      ' The relation name comes from the name attribute when present, and otherwise from the
      ' element name.
      If pXmlElement.HasAttribute("name") Then
        relationName = CStr(pXML.LoadTag("name", "string", True))
      Else
        relationName = pXmlElement.Name
      End If

      Dim parentTableName As String
      parentTableName = CStr(pXML.LoadTag("parent_table", "string", True))
      Dim parentColumnNames As String
      parentColumnNames = CStr(pXML.LoadTag("parent_columns", "string", True))

      Dim childTableName As String
      childTableName = CStr(pXML.LoadTag("child_table", "string", True))
      Dim childColumnNames As String
      childColumnNames = CStr(pXML.LoadTag("child_columns", "string", True))

      ' Both tables must already exist, which is why relations are created after all tables in
      ' Create.
      Dim parentTable As DataTable = Me.Tables(parentTableName)

      If parentTable Is Nothing Then
        App.Trace(ResMan.GetString("ERR_REL_PARENT_TABLE_NOT_FOUND_"), App.logSeverity.Error, Nothing, pXML.XMLElement, relationName, parentTableName)
        Exit Sub
      End If

      ' Column lists are split on commas with no trimming, so "ID,CODE" yields the names "ID" and
      ' "CODE", and each must match a column name exactly.
      Dim sColumnNames() As String = parentColumnNames.Split(CChar(","))

      ' Holds one column per name. A single missing column aborts the whole relation.
      Dim parentColumns(sColumnNames.Length - 1) As DataColumn
      Dim i As Integer
      For i = 0 To sColumnNames.Length - 1
        Dim pDataColumn As DataColumn
        pDataColumn = parentTable.Columns(sColumnNames(i))
        If pDataColumn Is Nothing Then
          App.Trace(ResMan.GetString("ERR_REL_COLUMN_NOT_FOUND_"), App.logSeverity.Error, Nothing, pXML.XMLElement, relationName, sColumnNames(i), parentTableName)
          Exit Sub
        Else
          parentColumns(i) = pDataColumn
        End If
      Next

      Dim childTable As DataTable = Me.Tables(childTableName)

      If childTable Is Nothing Then
        App.Trace(ResMan.GetString("ERR_REL_CHILD_TABLE_NOT_FOUND_"), App.logSeverity.Error, Nothing, pXML.XMLElement, relationName, childTableName)
        Exit Sub
      End If

      sColumnNames = childColumnNames.Split(CChar(","))

      Dim childColumns(sColumnNames.Length - 1) As DataColumn
      For i = 0 To sColumnNames.Length - 1
        Dim pDataColumn As DataColumn
        pDataColumn = childTable.Columns(sColumnNames(i))
        If pDataColumn Is Nothing Then
          App.Trace(ResMan.GetString("ERR_REL_COLUMN_NOT_FOUND_"), App.logSeverity.Error, Nothing, pXML.XMLElement, relationName, sColumnNames(i), childTableName)
          Exit Sub
        Else
          childColumns(i) = pDataColumn
        End If
      Next

      ' Parent and child keys must have the same number of columns. For example, "ID,CODE" against
      ' "PARENT_ID" is rejected.
      If childColumns.Length <> parentColumns.Length Then
        App.Trace(ResMan.GetString("ERR_REL_COLUMN_NUMBER_"), App.logSeverity.Error, Nothing, pXML.XMLElement, relationName)
        Exit Sub
      End If

      ' Whether the relation object also creates the matching constraints, passed to its
      ' constructor.
      Dim bCreateConstraint As Boolean
      bCreateConstraint = CBool(pXML.LoadTag("create_constraints", "boolean", False, , True, True))

      Dim pRelation As IObject
      ' Single-column relations get scalar DataColumn constructor arguments, while multi-column
      ' ones get arrays, so the created class needs both constructor forms.
      If (childColumns.Length = 1) Then
        pRelation = CType(pXML.CreateInstance("assembly_name", "class_name", New Object() { _
          relationName, _
          parentColumns(0), _
          childColumns(0), _
          bCreateConstraint _
        }), IObject)
      Else
        pRelation = CType(pXML.CreateInstance("assembly_name", "class_name", New Object() { _
          relationName, _
          parentColumns, _
          childColumns, _
          bCreateConstraint _
        }), IObject)
      End If


      ' The relation joins Relations before its own Create runs, matching the order used for
      ' tables.
      If Not pRelation Is Nothing Then
        Relations.Add(CType(pRelation, DataRelation))
        pRelation.Create(Me, pXmlElement)
      Else
        App.Trace(ResMan.GetString("ERR_REL_CAN_NOT_CREATE_REL_"), App.logSeverity.Error, Nothing, pXML.XMLElement, relationName)
      End If

    Catch ae As AppException
      ' Exceptions are logged using the raw name attribute, which may be empty when the name came
      ' from the element name.
      App.Trace(ResMan.GetString("ERR_REL_CAN_NOT_CREATE_REL_"), App.logSeverity.Error, ae, pXML.XMLElement, pXmlElement.GetAttribute("name"))
    Catch ex As System.Exception
      App.Trace(ResMan.GetString("ERR_REL_CAN_NOT_CREATE_REL_"), App.logSeverity.Error, ex, pXML.XMLElement, pXmlElement.GetAttribute("name"))
    End Try

  End Sub

  ''' <summary>
  ''' Reads the tables_node a second time, after relations exist. Only elements with children are
  ''' treated as aggregate definitions.
  ''' </summary>
  Public Sub xmlCreateDatasetAggregates(ByVal pXmlElement As XmlElement)
    Dim pXmlNode As XmlElement

    If pXmlElement Is Nothing Then Exit Sub

    If Not pXmlElement.HasChildNodes Then Exit Sub

    Dim i As Integer
    For i = 0 To pXmlElement.ChildNodes.Count - 1
      If pXmlElement.ChildNodes.Item(i).NodeType <> XmlNodeType.Comment Then
        pXmlNode = CType(pXmlElement.ChildNodes.Item(i), XmlElement)
        If pXmlNode.HasChildNodes Then xmlCreateDatasetAggregate(pXmlNode)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Adds aggregate columns from the columns_node of an element to the table named by it.
  ''' </summary>
  Public Sub xmlCreateDatasetAggregate(ByVal pXmlElement As XmlElement)
    If pXmlElement Is Nothing Then Exit Sub

    Dim pXml As XML = New XML(pXmlElement)
    Dim aggregateName As String
    ' The name is resolved the same way as relation names: the name attribute first, then the
    ' element name.
    If pXmlElement.HasAttribute("name") Then
      aggregateName = CStr(pXml.LoadTag("name", "string", True))
    Else
      aggregateName = pXmlElement.Name
    End If

    ' The table must already exist. If it does not, the error is logged and nothing is added.
    Dim pTable As ITable = CType(Tables(aggregateName), ITable)

    If pTable Is Nothing Then
      App.Trace(ResMan.GetString("ERR_TABLE_NOT_FOUND_"), App.logSeverity.Error, Nothing, pXml.XMLElement, aggregateName)
      Exit Sub
    End If

    ' The table itself builds the aggregate columns from the columns_node element.
    pTable.AddAggregateColumns(CType(pXml.LoadReferenceTag("columns_node", True, False), XmlElement))
  End Sub
End Class
