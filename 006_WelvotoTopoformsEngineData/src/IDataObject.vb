''' <summary>
''' An engine object of the data layer: an IObject that reaches its workspace through its parent.
''' </summary>
Public Interface IDataObject
    Inherits IObject

    ReadOnly Property Workspace() As IWorkspace
End Interface
