Imports System.Windows.Forms

''' <summary>The receiver behind a data sender (the form in the program): records each call.</summary>
Public Class Probe
    Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver

    ''' <summary>
    ''' Every receiver call in order. Tests compare it element by element, so any extra call fails
    ''' them.
    ''' </summary>
    Public Calls As New List(Of String)
    ''' <summary>
    ''' Rows from the last call that carried rows: BindData, BindNewData or SetRelated. It stays
    ''' Nothing until one of them runs.
    ''' </summary>
    Public LastRows As IRow()
    ''' <summary>
    ''' Returned from every GetInfoRow call whatever the name. Nothing means the row passes
    ''' validation in the button tests.
    ''' </summary>
    Public InvalidMessage As Object

    ''' <summary>
    ''' With rows Nothing, the previous LastRows is kept, so calls such as UnbindData or UpdateRow
    ''' do not clear it.
    ''' </summary>
    Private Sub Log(ByVal s As String, Optional ByVal rows As IRow() = Nothing)
        Calls.Add(s)
        If rows IsNot Nothing Then LastRows = rows
    End Sub
    Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
    End Sub
    Public Sub Destroy() Implements IObject.Destroy
    End Sub
    Public ReadOnly Property Identifier As String Implements IObject.Identifier
        Get
            Return "probe"
        End Get
    End Property
    ''' <summary>
    ''' Answers every attribute name with the caller's default.
    ''' </summary>
    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            Return [default]
        End Get
    End Property
    Public ReadOnly Property Workspace As IWorkspace Implements Welvoto.Topoforms.Engine.Data.IDataObject.Workspace
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The behaviour name is appended, giving for example "BindData:Properties", or "BindData:"
    ''' when empty.
    ''' </summary>
    Public Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindData
        Log("BindData:" & Behaviour, pRows)
        Return Nothing
    End Function
    Public Function BindNewData(ByVal pRows() As IRow) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.BindNewData
        Log("BindNewData", pRows)
        Return Nothing
    End Function
    ''' <summary>
    ''' Only the transaction is logged, as its integer. pRows is not recorded.
    ''' </summary>
    Public Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As Welvoto.Topoforms.Engine.Binding.transactionAction) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UnbindData
        Log("UnbindData:" & CInt(eTransaction))
    End Sub
    ''' <summary>
    ''' cancel is never set, so saving here never reports a cancellation. DeleteRow works the same
    ''' way.
    ''' </summary>
    Public Sub UpdateRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UpdateRow
        Log("UpdateRow")
    End Sub
    Public Sub UndoRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.UndoRow
        Log("UndoRow")
    End Sub
    Public Sub AddRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.AddRow
        Log("AddRow")
    End Sub
    Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.CopyRow
        Log("CopyRow")
    End Sub
    Public Sub DeleteRow(ByRef cancel As Boolean) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.DeleteRow
        Log("DeleteRow")
    End Sub
    Public Sub RefreshRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.RefreshRow
        Log("RefreshRow")
    End Sub
    ''' <summary>
    ''' propagate and params are left untouched. Only the name is logged.
    ''' </summary>
    Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.GetInfoRow
        Log("GetInfoRow:" & name)
        Return InvalidMessage
    End Function
    Public Sub Locate() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.Locate
        Log("Locate")
    End Sub
    Public Sub AddToSelection() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.AddToSelection
        Log("AddToSelection")
    End Sub
    Public Sub SetRelated(ByVal RelatedRow As IRow) Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.SetRelated
        Log("SetRelated", {RelatedRow})
    End Sub
    ''' <summary>
    ''' Returns whatever LastRows holds: the rows of the latest bind, or the single row from
    ''' SetRelated.
    ''' </summary>
    Public Function GetBindedRows() As IRow() Implements Welvoto.Topoforms.Engine.Binding.IDataReceiver.GetBindedRows
        Return LastRows
    End Function
End Class

