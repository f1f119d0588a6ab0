Namespace Hierarchic
    ''' <summary>
    ''' A custom object row that also exposes a read-only Decimal IdRole.
    ''' </summary>
    Public Interface IObjectCustomGroupRow
        Inherits IObjectCustomRow

        ReadOnly Property IdRole() As Decimal
    End Interface
End Namespace
