Namespace Hierarchic
    ''' <summary>
    ''' Declares no members of its own and only narrows IObjectCustomTable.
    ''' </summary>
    Public Interface IObjectCustomGroupTable
        Inherits IObjectCustomTable
    End Interface
End Namespace
