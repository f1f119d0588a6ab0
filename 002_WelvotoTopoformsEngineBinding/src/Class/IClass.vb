Namespace [Class]
    ''' <summary>
    ''' Type.Object treats its parent as this interface and reads and writes control values through
    ''' ItemValue.
    ''' </summary>
    Public Interface IClass
        Inherits Data.IDataObject

        'get/set item value
        Property ItemValue(ByVal bindingObject As Object) As Object
        Function GetRow(ByVal pRow As Data.IRow) As Data.IRow
        Function GetRows(ByVal pRow As Data.IRow) As Data.IRow()

        ' create binding object
        Function CreateBindingType(ByVal pObject As Object) As Binding.Type.IObject

    End Interface
End Namespace
