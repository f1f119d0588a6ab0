Namespace Hierarchic
    ''' <summary>
    ''' A table of the object tree (objects, classes, links, custom data, rights).
    ''' </summary>
    Public Interface IArborescenceTable
        Inherits ITable
    End Interface
End Namespace
