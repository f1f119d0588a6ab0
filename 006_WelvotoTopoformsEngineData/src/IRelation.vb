''' <summary>
''' Named relation in a dataset that can create a related row and update the link between two rows
''' in a given direction.
''' </summary>
Public Interface IRelation
   Inherits IDataObject

   ReadOnly Property Dataset() As IDataset
   ReadOnly Property Name() As String

   Function IsChildMustExist() As Boolean
   Function CreateRow(ByVal row As IRow, ByVal direction As String) As IRow
   Sub UpdateRelation(ByVal row1 As IRow, ByVal row2 As IRow, ByVal direction As String)
End Interface
