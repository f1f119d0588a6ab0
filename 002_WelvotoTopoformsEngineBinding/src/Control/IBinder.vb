' Contract for a data receiver that also reports its row class, its bound object and its binding
' classes.
Namespace Control
    Public Interface IBinder
        Inherits Binding.IDataReceiver

        Function IsClassName(ByVal pRow As Data.IRow) As Boolean
        ReadOnly Property RowClassName() As String
        ReadOnly Property BindingObject() As Object
        ReadOnly Property BindingClasses() As Object

    End Interface

End Namespace
