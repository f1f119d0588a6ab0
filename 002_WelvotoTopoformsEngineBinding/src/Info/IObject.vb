Namespace Info

    ' -------------------------------------------------------------------------------------------
    ' -------------------------------------------------------------------------------------------
    ' BINDING INFO

    ' binding object
    Public Interface IObject
        Inherits Engine.IObject

        ' get/set binding item info
        Property ItemValue(ByVal bindingObject As Object) As Object
        ReadOnly Property Description(ByVal row As Data.IRow) As String
        ''' <summary>
        ''' Type.Object forwards its own GetInfoRow here, with its bound row and binding object in
        ''' params.
        ''' </summary>
        Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object
        Property BindingValue(ByVal pRow As Data.IRow, Optional ByVal autoUpdate As Boolean = True) As Object
        ReadOnly Property BindingNullValue() As Object
    End Interface

    ''' <summary>
    ''' Binding info of one row value: the row side (BindingPropertyParameter) and the control
    ''' property with its change event.
    ''' </summary>
    Public Interface IField
        Inherits Info.IObject

        ReadOnly Property BindingPropertyParameter() As String
        ReadOnly Property ItemPropertyName() As String
        ReadOnly Property ItemPropertyChangeEvent() As String
    End Interface

    ''' <summary>
    ''' Adds parameters per binding object to the field info.
    ''' </summary>
    Public Interface IProperty
        Inherits Info.IField

        ' item parameters
        ReadOnly Property ItemPropertyParameters(ByVal bindingObject As Object) As Object()
    End Interface
End Namespace
