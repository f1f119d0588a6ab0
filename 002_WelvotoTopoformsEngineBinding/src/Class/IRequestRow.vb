Namespace [Class]
    ''' <summary>
    ''' A binding class whose rows are fetched through a row request.
    ''' </summary>
    Public Interface IRequestRow
        Inherits IClass

        ReadOnly Property RowRequest() As Engine.Tool.IRowRequest
    End Interface
End Namespace
