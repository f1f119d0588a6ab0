' Table of privilege rows, where AddNewRow takes the group, the role, a propagation flag and the
' object row.
Namespace Hierarchic
    Public Interface IObjectPrivilegeTable
        Inherits IArborescenceTable

        Overloads Function AddNewRow(ByVal IdGroup As Decimal, ByVal IdRole As Decimal, ByVal propagateChildren As Boolean, ByVal pObjectRow As IObjectRow) As IObjectPrivilegeRow
    End Interface
End Namespace
