''' <summary>
''' Row that receives a set of rows through SetRows.
''' </summary>
Public Interface IRowEnum
   Inherits IRow

   Sub SetRows(ByVal pRows() As IRow)
End Interface
