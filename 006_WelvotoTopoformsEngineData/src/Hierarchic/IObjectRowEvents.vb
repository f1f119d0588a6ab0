' Events raised around changes to the children of an object row. They fire before and after a
' child is added, the later one with its index, and before and after a removal, the later one with
' no arguments. A separate event fires when a child is updated.
Namespace Hierarchic
    Public Interface IObjectRowEvents
        Event OnChildAdd As OnChildAddEventHandler
        Event OnChildAddAfter As OnChildAddAfterEventHandler
        Event OnChildRemove As OnChildRemoveEventHandler
        Event OnChildRemoved As OnChildRemovedEventHandler
        Event OnChildUpdate As OnChildUpdateEventHandler
        Delegate Sub OnChildAddAfterEventHandler(ByVal childRow As IObjectRow, ByVal newIndex As Integer)
        Delegate Sub OnChildAddEventHandler(ByVal childRow As IObjectRow)
        Delegate Sub OnChildRemoveEventHandler(ByVal childRow As IObjectRow)
        Delegate Sub OnChildRemovedEventHandler()
        Delegate Sub OnChildUpdateEventHandler(ByVal childRow As IObjectRow)
    End Interface
End Namespace
