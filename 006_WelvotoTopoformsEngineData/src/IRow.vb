''' <summary>
''' Contract for every data row: column access by name, its table, and dirty and transaction flags.
''' Lifecycle calls cover update, delete, remove, undo, refresh and reload. Update's optional flag
''' defaults to False, and the Hierarchic rows override Update so the base always receives False.
''' Navigation to parent and child rows goes through relation names. It also covers column
''' validation, privilege checks by role id and copying values from another row, with or without key
''' columns.
''' </summary>
Public Interface IRow
   Inherits IDataObject

   Default Property Item(ByVal ColumnName As String) As Object
   ReadOnly Property Table() As ITable
   Property Dirty() As Boolean
   ReadOnly Property TableID() As String
   ReadOnly Property PrimaryQuery(Optional ByVal Separator As String = ", ") As String
   Sub Remove()
   Property AddedInTransaction() As Boolean
   Property DeletedInTransaction() As Boolean

   ReadOnly Property Status(ByVal statusName As String, Optional ByVal [default] As Boolean = False) As Boolean
   Sub Delete()
   Function Update(Optional ByVal bUpdateOnDirty As Boolean = False) As Integer
   Sub Undo()
   Sub Refresh()
   Sub Reload()
   Sub CopyItemValue(ByVal rowToCopy As IRow, Optional ByVal withKey As Boolean = False)
   Sub CopyParentItemValue(ByVal parentRowToCopy As IRow, Optional ByVal withKey As Boolean = False)
   Sub Locate()
   Sub AddToSelection()
   Sub SetParent(ByVal parentRow As IRow, ByVal relationName As String)
   Sub ValueUpdated()
   Sub OnRowDeleted()
   Function GetChildRow(ByVal relationName As String) As IRow
   Function GetChildRows(ByVal relationName As String) As IRow()
   Function HasChildren(ByVal relationName As String) As Boolean
   Function GetParentRow(ByVal relationName As String) As IRow
   Function GetParentRows(ByVal relationName As String) As IRow()
   Function IsValid(ByVal columnName As String, ByVal Value As Object, ByRef msgError As String) As Boolean
   Function IsDeleted(Optional ByVal autoDelete As Boolean = False) As Boolean
   Function HasPrivilege(ByVal IdRole As Decimal) As Boolean
End Interface
