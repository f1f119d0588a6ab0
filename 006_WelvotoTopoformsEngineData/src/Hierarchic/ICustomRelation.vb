' Relation that looks up or creates a custom row for an object row and a class GUID;
' ObjectCustomRow.Update calls UpdateRelationValue before it saves.
Namespace Hierarchic

    Public Interface ICustomRelation
        Inherits IRelation

        Function GetCustomRow(ByVal pObjectRow As IObjectRow, ByVal classGUID As String) As IRow
        Function CreateCustomRow(ByVal pObjectRow As IObjectRow, ByVal classGUID As String) As IRow

        Sub UpdateRelationValue(ByVal pObjectRow As IObjectRow, ByVal pCustomRow As IObjectCustomRow)

    End Interface
End Namespace
