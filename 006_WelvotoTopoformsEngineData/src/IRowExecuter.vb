''' <summary>
''' Something that acts on the row(s) it is bound to: update, undo, add, copy, delete, refresh.
''' The ByRef cancel of UpdateRow and DeleteRow tells the caller the action was cancelled.
''' </summary>
Public Interface IRowExecuter
    Sub UpdateRow(ByRef cancel As Boolean)
    Sub UndoRow()
    Sub AddRow()
    Sub CopyRow(ByVal pRowToCopy As IRow)
    Sub DeleteRow(ByRef cancel As Boolean)
    Sub RefreshRow()
    Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object
    Sub Locate()
    Sub AddToSelection()
    Sub SetRelated(ByVal relatedRow As IRow)
    Function GetBindedRows() As IRow()
End Interface
