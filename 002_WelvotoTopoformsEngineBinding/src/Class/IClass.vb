' Contract a binding class offers its binding objects: a control's item value, rows got from a
' given row, its binding info, and a row's bound value and null value.
Namespace [Class]
    Public Interface IClass
        Inherits Data.IDataObject

        'get/set item value
        Property ItemValue(ByVal bindingObject As Object) As Object
        Function GetRow(ByVal pRow As Data.IRow) As Data.IRow
        Function GetRows(ByVal pRow As Data.IRow) As Data.IRow()

        ' create binding object
        Function CreateBindingType(ByVal pObject As Object) As Binding.Type.IObject

        ReadOnly Property BindingInfo() As Info.IObject
        ''' <summary>
        ''' Being the default property, it is read and written as obj(row, autoUpdate).
        ''' </summary>
        Default Property BindingValue(ByVal pRow As Data.IRow, Optional ByVal autoUpdate As Boolean = True) As Object
        ReadOnly Property BindingNullValue() As Object

    End Interface
End Namespace
