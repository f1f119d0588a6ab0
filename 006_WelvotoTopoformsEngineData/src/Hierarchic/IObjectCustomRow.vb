' Extension row tied to an object row through a custom relation and saved with Update(objectRow).
Namespace Hierarchic
    Public Interface IObjectCustomRow
        Inherits IRow

        Property CustomRelation() As ICustomRelation

        Overloads Function Update(ByVal objectRow As IObjectRow) As Integer
        Function GetObjectRow() As IObjectRow
    End Interface
End Namespace
