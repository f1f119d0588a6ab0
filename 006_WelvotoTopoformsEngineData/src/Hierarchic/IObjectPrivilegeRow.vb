' Privilege row that pairs a group id and a role id with an object. Its Update overloads write
' those values and then save.
Namespace Hierarchic
    Public Interface IObjectPrivilegeRow
        Inherits IRow

        ReadOnly Property IdGroup() As Decimal
        ReadOnly Property IdRole() As Decimal

        Overloads Function Update(ByVal IdGroup As Decimal, ByVal IdRole As Decimal, ByVal propagateChildren As Boolean, ByVal objectRow As IObjectRow) As Integer
        Overloads Function Update(ByVal objectID As Decimal) As Integer
    End Interface
End Namespace
