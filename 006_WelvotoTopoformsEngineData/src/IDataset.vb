' Contract for the dataset the data layer rests on. It gives tables by name or by source name,
' relations by name, the privilege table and a constraint switch. Transactions work at two levels:
' per table through Begin, Commit and Rollback, and as a master transaction bound to a connection,
' whose commit and rollback can also clear rows.
Imports Welvoto.Topoforms.Engine.Reflection

''' <summary>
''' Cette interface définit le Dataset commun sur laquel va se baser toutes la couche 
''' technique
''' </summary>
Public Interface IDataset
   Inherits IDataObject

   Default ReadOnly Property Table(ByVal TableName As String) As ITable
   ReadOnly Property Privilege() As IPrivilegeTable
   Property EnableConstraint() As Boolean
   ReadOnly Property InMasterTransaction() As Boolean
   Property FillState() As Boolean

 ReadOnly Property SourceTable(ByVal SourceTableName As String) As ITable
 ReadOnly Property Relation(ByVal RelationName As String) As IRelation
 ReadOnly Property Tables() As DataTableCollection
   Sub AddTable(ByVal pTable As ITable)
   Sub Fill()
   Sub Refresh()
   ''' <exclude />
   Sub ForceEnableConstraint()
   Sub BeginTransaction(ByVal table As ITable)
   Sub CommitTransaction(ByVal table As ITable)
   Sub RollbackTransaction(ByVal table As ITable)

   Function BeginMasterTransaction(ByVal connection As IConnection) As Boolean
   Sub CommitMasterTransaction(ByVal connection As IConnection, ByVal clearRows As Boolean)
   Sub RollbackMasterTransaction(ByVal connection As IConnection, ByVal clearRows As Boolean)

End Interface
