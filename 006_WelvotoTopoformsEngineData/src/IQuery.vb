''' <summary>
''' A query that finds, creates and links rows starting from a given row (same shape as Tool.IRowRequest).
''' </summary>
Public Interface IQuery
    Inherits IDataObject

    Function GetRow(ByVal pRow As IRow) As IRow
    Function GetRows(ByVal pRow As IRow) As IRow()
    Function CreateRow(ByVal pRow As IRow) As IRow
    Sub UpdateRelation(ByVal pRow1 As IRow, ByVal pRow2 As IRow)
End Interface
