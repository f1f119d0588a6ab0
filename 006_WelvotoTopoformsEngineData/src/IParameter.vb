''' <summary>
''' A command parameter wrapping the provider's own ADO.NET parameter.
''' </summary>
Public Interface IParameter
    Inherits IDataObject

    Property ParameterName() As String
    Property ParamaterValue() As Object
    ReadOnly Property NestedParameter() As IDbDataParameter
End Interface
