' Request resolved from a given row: fetch one or several related rows, create one, or update the
' link between two rows.
Imports Welvoto.Topoforms.Engine.Data
Namespace Global.Welvoto.Topoforms.Engine.Tool
   Public Interface IRowRequest
      Inherits IDataObject

      Function GetRow(ByVal pRow As IRow) As IRow
      Function GetRows(ByVal pRow As IRow) As IRow()
      Function CreateRow(ByVal pRow As IRow) As IRow
      Sub UpdateRelation(ByVal pRow1 As IRow, ByVal pRow2 As IRow)
   End Interface
End Namespace
