' transaction enumerator
Public Enum transactionAction
    ''' <summary>
    ''' Type.Object passes None both when rebinding and on Destroy.
    ''' </summary>
    None = 0
    Open = 1
    Commit = 2
    Rollback = 3
End Enum


' Interface used from binding object with binding classes
Public Interface IDataReceiver
    Inherits Welvoto.Topoforms.Engine.Data.IDataObject



    ' data binding interface

    Function BindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, Optional ByVal Behaviour As String = "") As Object
    ''' <summary>
    ''' Type.Object simply routes this to BindData, so new rows are bound like any other.
    ''' </summary>
    Function BindNewData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow) As Object
    ''' <summary>
    ''' Type.Object ignores both arguments and detaches only its currently bound row.
    ''' </summary>
    Sub UnbindData(ByVal pRows() As Welvoto.Topoforms.Engine.Data.IRow, ByVal eTransaction As transactionAction)

    ' row data interface

    Sub UpdateRow(ByRef cancel As Boolean)
    Sub UndoRow()
    Sub AddRow()
    Sub CopyRow(ByVal pRowToCopy As Welvoto.Topoforms.Engine.Data.IRow)
    Sub DeleteRow(ByRef cancel As Boolean)
    Sub RefreshRow()

    ' row info interface & extend

    Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object

    ' row tf-data interface

    Sub Locate()
    Sub AddToSelection()
    Sub SetRelated(ByVal RelatedRow As Welvoto.Topoforms.Engine.Data.IRow)

    ' row bind interface

    Function GetBindedRows() As Welvoto.Topoforms.Engine.Data.IRow()

End Interface
