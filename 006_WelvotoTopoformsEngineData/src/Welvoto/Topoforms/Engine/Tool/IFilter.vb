' Filter that holds a where clause and a sort order and tests a single row with IsFiltered.
Imports Welvoto.Topoforms.Engine.Data
Namespace Global.Welvoto.Topoforms.Engine.Tool
   Public Interface IFilter
      Inherits IDataObject

      Property WhereClause() As String
      Property SortOrder() As String

      Function IsFiltered(ByVal pRow As IRow) As Boolean
   End Interface
End Namespace
