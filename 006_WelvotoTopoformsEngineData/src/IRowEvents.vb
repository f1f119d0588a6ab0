''' <summary>
''' Row events come in pairs. Updating and Deleting carry a CancelEventArgs, whose Cancel flag
''' handlers can set, while Update, Delete and Undo carry plain EventArgs.
''' </summary>
Public Interface IRowEvents
   Event OnRowUpdating As OnRowUpdatingEventHandler
   Event OnRowUpdate As OnRowUpdateEventHandler
   Event OnRowDeleting As OnRowDeletingEventHandler
   Event OnRowDelete As OnRowDeleteEventHandler
   Event OnRowUndo As OnRowUndoEventHandler
   Delegate Sub OnRowDeleteEventHandler(ByVal sender As Object, ByVal e As EventArgs)
   Delegate Sub OnRowDeletingEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
   Delegate Sub OnRowUndoEventHandler(ByVal sender As Object, ByVal e As EventArgs)
   Delegate Sub OnRowUpdateEventHandler(ByVal sender As Object, ByVal e As EventArgs)
   Delegate Sub OnRowUpdatingEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
End Interface
