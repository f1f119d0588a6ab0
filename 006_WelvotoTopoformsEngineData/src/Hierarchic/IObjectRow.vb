' Contract for a node of the object tree: an object row with an id and a name, whose parent and
' child links live in hierarchy and selection rows. It offers navigation to children and parents,
' including filters by class id, and edits of the tree: copy, move with an optional position, link
' under another parent, and delete relative to one parent. It also gives access to the row's
' class, its custom extension and its privilege rows.
Namespace Hierarchic
    Public Interface IObjectRow
        Inherits IRow

        Property ObjectID() As Decimal
        Property Name() As String

        Function GenerateUniqueName(ByVal parentRow As IObjectRow, ByVal classRow As IObjectClassRow, Optional ByVal name As String = "", Optional ByVal commandName As String = "child_name_exist") As String
        Overloads Function GetChildRows() As IRow()
        Overloads Function GetParentRows() As IRow()
        Function GetChildSelectionRows() As IRow()
        Function GetParentSelectionRows() As IRow()
        Function GetHierarchyRows() As IRow()
        Function GetHierarchySelectionRows() As IRow()
        Function GetParentRowsByClassId(ByVal classID As Integer) As IObjectRow()
        Function GetParentArrayByClassId(ByVal classID As Integer) As ArrayList
        Function GetPrivilegeRows() As IRow()
        Function GetCustomRow() As IObjectCustomRow
        Function GetObjectClassRow() As IObjectClassRow
        Function GetChildRowsByClassId(ByVal classID As Integer) As IObjectRow()
        Function Copy(ByVal parent As IObjectRow) As IObjectRow
        Function Move(ByVal oldParent As IObjectRow, ByVal newParent As IObjectRow) As IObjectRow
        Function Move(ByVal oldParent As IObjectRow, ByVal newParent As IObjectRow, ByVal newIndex As Integer) As IObjectRow
        Function Link(ByVal parent As IObjectRow) As IObjectRow
        ''' <summary>
        ''' The result comes back through the ByRef array rather than a return value, so callers
        ''' pass in a variable to be filled.
        ''' </summary>
        Sub FindParentRows(ByRef parentRows() As IObjectRow, ByVal classID As Integer)
        Overloads Sub Delete(ByVal parent As IObjectRow)
    End Interface
End Namespace
