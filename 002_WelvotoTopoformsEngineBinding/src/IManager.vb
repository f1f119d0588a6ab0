''' <summary>
''' The binding manager a form creates from its XML: it receives the form's rows and hands every
''' row request on to its control binders or data sender.
''' </summary>
Public Interface IManager
    Inherits IDataReceiver
End Interface
