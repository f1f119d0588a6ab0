Namespace Type
    ''' <summary>
    ''' A binding type: receives the rows of one binding class and keeps one control in step with
    ''' them.
    ''' </summary>
    Public Interface IObject
        Inherits Binding.IDataReceiver

        Property AlwaysDisabled() As Boolean
    End Interface
End Namespace
