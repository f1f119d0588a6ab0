Namespace Hierarchic
    Public Interface IObjectClassRow
        Inherits IRow

        Property ClassID() As Decimal
        Property ClassGUID() As String
        Property ClassName() As String
        Property Hierarchy() As Byte
        Property HierarchyTableName() As String
        ''' <summary>
        ''' Reads a Boolean status by name for the given class GUID. If the caller omits the default
        ''' argument, False is passed.
        ''' </summary>
        Overloads ReadOnly Property Status(ByVal statusName As String, ByVal classGUID As String, Optional ByVal [default] As Boolean = False) As Boolean
    End Interface
End Namespace
