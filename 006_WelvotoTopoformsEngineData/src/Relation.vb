' Links a parent table's key columns to a child table's on top of DataRelation and adds the
' engine's IRelation behaviour. Create must run after construction: it stores the owning object
' and XML element, fills the shared attribute table and sets cascade deletion on the child key
' constraint. CreateRow adds a new related row in either direction, recursing over RowEnum
' collections. UpdateRelation links two existing rows by copying key values through the protected
' copy helpers.
Imports Welvoto.Topoforms.Engine.API.Assembly

Public Class Relation
    Inherits DataRelation
    Implements IRelation

#Region "Members"
    Protected m_pParent As IObject
    Protected m_pXmlElement As System.Xml.XmlElement
    ''' <summary>
    ''' Created with the instance, so Attribute returns defaults instead of failing when read before
    ''' Create.
    ''' </summary>
    Protected m_pAttributes As Hashtable = New Hashtable
#End Region

#Region "Constructors"
    Sub New(ByVal relationName As String, ByVal parentColumn As DataColumn, ByVal childColumn As DataColumn, ByVal createConstraints As Boolean)
        MyBase.New(relationName, parentColumn, childColumn, createConstraints)
    End Sub

    Sub New(ByVal relationName As String, ByVal parentsColumn() As DataColumn, ByVal childsColumn() As DataColumn, ByVal createConstraints As Boolean)
        MyBase.New(relationName, parentsColumn, childsColumn, createConstraints)
    End Sub
#End Region

#Region "IDataObset Members"

    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement
        ' The relation name is stored under "name" before the XML-driven attributes are set.
        m_pAttributes("name") = RelationName

        Dim oAPIXml As API.XML = New API.XML(m_pXmlElement)
        ' Default 0 leaves IsChildMustExist false unless the XML supplies a larger cardinality.
        oAPIXml.SetAttribute(m_pAttributes, "child_cardinality", 0, "empty")
        oAPIXml.SetAttribute(m_pAttributes, "create_reverse", False, "boolean")

        ' ChildKeyConstraint is Nothing when the relation was built with createConstraints False,
        ' so the rules are skipped then.
        If Not ChildKeyConstraint Is Nothing Then
            ' Deleting a parent row deletes its child rows, while parent key changes are not
            ' pushed to children.
            ChildKeyConstraint.DeleteRule = Rule.Cascade
            ChildKeyConstraint.AcceptRejectRule = AcceptRejectRule.None
            ChildKeyConstraint.UpdateRule = Rule.None
        End If

        Nested = False
    End Sub

    Public Overridable Sub Destroy() Implements IObject.Destroy

    End Sub

    ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
        Get
            ' Workspace comes from the owner only when the owner is an IDataObject; otherwise it
            ' is Nothing.
            If m_pParent Is Nothing Then Return Nothing
            If Not TypeOf m_pParent Is IDataObject Then Return Nothing
            Return CType(m_pParent, IDataObject).Workspace
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            ' Any failure during lookup falls back to the caller's default.
            Try
                If m_pAttributes.Contains(Name) = False Then Return [default]
                Return m_pAttributes(Name)
            Catch
                Return [default]
            End Try
        End Get
    End Property

    ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            Return CStr(Attribute("identifier", Nothing))
        End Get
    End Property

    ReadOnly Property Dataset() As IDataset Implements IRelation.Dataset
        Get
            Return CType(MyBase.DataSet, IDataset)
        End Get
    End Property

    ReadOnly Property Name() As String Implements IRelation.Name
        Get
            Return RelationName
        End Get
    End Property

#End Region

#Region "IDataset Members"

    Public Function IsChildMustExist() As Boolean Implements IRelation.IsChildMustExist
        ' True only for a stored cardinality above zero, e.g. 1; the default of 0 gives False.
        Return (Attribute("child_cardinality", Nothing) > 0)
    End Function

    Public Function CreateRow(ByVal row As IRow, _
                              ByVal direction As String) As IRow Implements IRelation.CreateRow
        If row Is Nothing Then Return Nothing
        ' A RowEnum is handled row by row through recursion, and the results are wrapped in a new
        ' RowEnum.
        If TypeOf row Is RowEnum Then
            Dim oRowEnum As RowEnum = row
            ' Slots stay Nothing where the recursive call found no matching table, so the array
            ' may contain gaps.
            Dim pChildArray(oRowEnum.GetRows.Length - 1) As IRow
            Dim i As Integer = 0
            For Each oRow As IRow In oRowEnum.GetRows
                Dim pChildRow As IRow = CreateRow(oRow, direction)
                pChildArray(i) = pChildRow
                i += 1
            Next
            Dim pFirstRow As IRow = Nothing
            For Each pItem As IRow In pChildArray
                If pFirstRow Is Nothing Then pFirstRow = pItem
            Next
            If Not pFirstRow Is Nothing Then
                ' The RowEnum class is created from the first non-null result's table attributes
                ' "row_assembly_name" and "rowenum_class_name".
                Dim pChildRowEnum As RowEnum = CreateInstance(CStr(pFirstRow.Table.Attribute("row_assembly_name", Nothing)), CStr(pFirstRow.Table.Attribute("rowenum_class_name", Nothing)), Nothing)
                pChildRowEnum.SetRows(pChildArray)
                Return pChildRowEnum
            Else
                Return Nothing
            End If
        End If

        Dim pNewRow As IRow = Nothing
        ' Comparison ignores case; any value other than "parent" takes the child branch.
        If direction.ToLower() = "parent" Then
            'Return parent row
            If ChildTable Is row.Table Or CType(ChildTable, ITable).SourceName = row.Table.SourceName Then
                ' The row's table matches either by reference or by equal SourceName.
                Dim pParentTable As ITable = ParentTable
                pNewRow = pParentTable.AddNewRow
                ' The existing row becomes the child of the newly added parent row.
                row.SetParent(pNewRow, RelationName)
            End If
        Else
            'Return child row
            If ParentTable Is row.Table Or CType(ParentTable, ITable).SourceName = row.Table.SourceName Then
                Dim pChildTable As ITable = ChildTable
                pNewRow = pChildTable.AddNewRow
                pNewRow.SetParent(row, RelationName)
            End If
        End If
        ' Marked not dirty, so the new row does not count as a user change.
        If Not pNewRow Is Nothing Then pNewRow.Dirty = False
        Return pNewRow

    End Function

    Public Sub UpdateRelation(ByVal row1 As IRow, ByVal row2 As IRow, ByVal direction As String) Implements IRelation.UpdateRelation
        ' If either row is Nothing, nothing is linked.
        If row1 Is Nothing Or row2 Is Nothing Then Exit Sub
        ' With "parent", row1 is the child and row2 the parent; otherwise row1 is the parent and
        ' row2 the child.
        If direction.ToLower() = "parent" Then
            'Return row1 parent row = row2
            If ChildTable Is row1.Table Or CType(ChildTable, ITable).SourceName = row1.Table.SourceName Then
                SetChildParentRelationRow(row1, row2)
            End If
        Else
            'Return row1 child row =row2
            If ParentTable Is row1.Table Or CType(ParentTable, ITable).SourceName = row1.Table.SourceName Then
                SetParentChildRelationRow(row1, row2)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes the same value into every child key column, for example clearing or setting a
    ''' single-column link.
    ''' </summary>
    Friend Sub SetChildRelationRow(ByVal childRow As IRow, ByVal value As Object)
        If childRow Is Nothing Then Exit Sub
        Dim pChildColumn As IColumn
        For j As Integer = 0 To ParentColumns.Length - 1
            pChildColumn = ChildColumns(j)
            childRow(pChildColumn.ColumnName) = value
        Next
    End Sub

    Protected Sub SetParentChildRelationRow(ByVal parentRow As IRow, ByVal childRow As IRow)
        If parentRow Is Nothing Then Exit Sub
        If childRow Is Nothing Then Exit Sub
        Dim pParentColumn As IColumn
        Dim pChildColumn As IColumn
        ' Columns pair by position: for a composite key (A, B) to (X, Y), A is copied to X and B
        ' to Y.
        For j As Integer = 0 To ParentColumns.Length - 1
            pParentColumn = ParentColumns(j)
            pChildColumn = ChildColumns(j)
            childRow(pChildColumn.ColumnName) = parentRow(pParentColumn.ColumnName)
        Next

    End Sub

    Protected Sub SetChildParentRelationRow(ByVal childRow As IRow, ByVal parentRow As IRow)
        If childRow Is Nothing Then Exit Sub
        If parentRow Is Nothing Then Exit Sub
        Dim pParentColumn As IColumn
        Dim pChildColumn As IColumn

        ' Performs the same copy as SetParentChildRelationRow, with the arguments taken child
        ' first.
        For j As Integer = 0 To ChildColumns.Length - 1
            pChildColumn = ChildColumns(j)
            pParentColumn = ParentColumns(j)
            ' This copies from the parent's key columns into the child's, linking the child
            ' to the parent.
            childRow(pChildColumn.ColumnName) = parentRow(pParentColumn.ColumnName)
        Next

    End Sub

#End Region

End Class
