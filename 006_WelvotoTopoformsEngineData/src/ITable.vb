' Contract for a table of the data layer: named columns, its dataset, parent and child relations,
' named commands, a data adapter and the connection of any running transaction. Rows come from
' Select, which takes an optional where clause, sort order and maximum row count; SelectOracle
' adds a second where clause. AddAggregateColumns takes its definition from an XML element, and
' Clone, FindRelatedTable and FindRelation work with other tables.
Imports System.Xml

Public Interface ITable
   Inherits IDataObject

   Default ReadOnly Property Item(ByVal Name As String) As IColumn
   ReadOnly Property DataAdapter() As System.Data.IDbDataAdapter
   Property Name() As String
   Property TableName() As String
   Property SourceName() As String
   ReadOnly Property TransactionConnection() As IConnection
   ReadOnly Property Column(ByVal Name As String) As IColumn
   ReadOnly Property ChildRelations() As DataRelationCollection
   ReadOnly Property ParentRelations() As DataRelationCollection
   ReadOnly Property DeletedRows() As System.Collections.ArrayList
   Property RelationToSetModified() As String
   ReadOnly Property IsEditable() As Boolean

   ReadOnly Property Command(ByVal Name As String) As IDbCommand
   ReadOnly Property Dataset() As IDataset
   ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
   Sub AddAggregateColumns(ByVal pXMLElement As XmlElement)
   Sub Open()
   Sub Refresh()
   Sub ClearRows()
   Function [Select](Optional ByVal WhereClause As String = "", Optional ByVal SortOrder As String = "", Optional ByVal maxRow As Integer = -1) As IRow()
   Function SelectOracle(ByVal WhereClause As String, ByVal WhereClauseOracle As String, Optional ByVal SortOrder As String = "", Optional ByVal maxRow As Integer = -1) As IRow()
   Function AddNewRow() As IRow
   Function Clone() As ITable
   Function FindRelatedTable(ByVal relatedTableName As String) As ITable
   Function FindRelation(ByVal relatedTableName As String) As DataRelation
End Interface
