Imports System.Xml
Imports System.Collections
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.API

Namespace Hierarchic

	''' <summary>
	''' Class HierarchyRowCompare derived from interface IComparer allows to Sort a HierarchyTable.
	''' </summary>
	Public Class HierarchyRowCompare
		Implements System.Collections.IComparer
		''' <summary>
		''' Compare the TreeOrder attribute of two HierarchyRows
		''' </summary>
		''' <param name="row1">HierarchyRow1</param>
		''' <param name="row2">HierarchyRow2</param>
		''' <returns>0 if the two HierarchyRows are equals; 1 if HierarchyRow1.TreeOrder>HierarchyRow2.TreeOrder, -1 otherwise.</returns>
		''' <remarks>This Function is called when a Sort method is executed</remarks>
		Public Function Compare(ByVal row1 As Object, ByVal row2 As Object) As Integer Implements System.Collections.IComparer.Compare
			' If either argument is not a HierarchyRow, no branch returns, so the function returns
			' 0 and the pair sorts as equal.
			If TypeOf row1 Is HierarchyRow And TypeOf row2 Is HierarchyRow Then
				Dim drHierarchyRow1 As HierarchyRow, drHierarchyRow2 As HierarchyRow
				drHierarchyRow1 = CType(row1, HierarchyRow)
				drHierarchyRow2 = CType(row2, HierarchyRow)
				' Ascending TreeOrder. For example, row1 with 3 and row2 with 5 gives -1, so row1
				' sorts first.
				If drHierarchyRow2.TreeOrder = drHierarchyRow1.TreeOrder Then
					Return 0
				ElseIf drHierarchyRow2.TreeOrder > drHierarchyRow1.TreeOrder Then
					Return -1
				ElseIf drHierarchyRow2.TreeOrder < drHierarchyRow1.TreeOrder Then
					Return 1
				End If
			End If
		End Function
	End Class

    ''' <summary>
    ''' This class inherited from HierarchyTable class adds a SelectionID column
    ''' to the hierarchy rows.
    ''' </summary>
    Public Class HierarchySelectionTable
        Inherits HierarchyTable
        Implements IHierarchySelectionTable

        ''' <summary>
        ''' Create/initialize an instance of the table.
        ''' </summary>
        ''' <param name="Parent"> Parent object.</param>
        ''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            ' Base attributes load first; selection_id_field_name is added on top and defaults to
            ' selection_id.
            MyBase.Create(Parent, XMLElement)

            'Create the XML object, created from the XML element.
            Dim clsXML As XML = New XML(XMLElement)

            '<attribute name="selection_id_field_name" value="selection_id" default_value="empty" />

            clsXML.SetAttribute(Me.m_pAttributes, "selection_id_field_name", "selection_id", "empty")
        End Sub

        ''' <summary>
        ''' Create a HierarchySelectionRow object and add it to the Rows collection and 
        ''' return a pointer on the row.
        ''' </summary>
        ''' <param name="pParentRow">Parent Row in the relation.</param>
        ''' <param name="pChildRow">Child Row in the relation.</param>
        ''' <param name="iSelectionId">Value if the SelectionID column of the HierarchySelection.</param>
        ''' <returns>A HierarchySelectionRow object which is a NewRow of this table.</returns>
        ''' <remarks></remarks>
        Public Shadows Function AddNewRow(ByVal pParentRow As IObjectRow, ByVal pChildRow As IObjectRow, ByVal iSelectionId As Decimal) As IHierarchySelectionRow Implements IHierarchySelectionTable.AddNewRow
            ' If either row is Nothing, no row is added to the table.
            If pParentRow Is Nothing OrElse pChildRow Is Nothing Then Return Nothing

            ' Shadows hides every inherited AddNewRow overload from callers holding this class
            ' type. Calls through IHierarchyTable still reach the two-argument HierarchyTable
            ' version, which is why ObjectTable tests for IHierarchySelectionTable first.
            Dim pHierarchySelectionRow As IHierarchySelectionRow = CType(MyBase.AddNewRow, IHierarchySelectionRow)
            If Not pHierarchySelectionRow Is Nothing Then
                pHierarchySelectionRow.UpdateRelationID(pParentRow, pChildRow)
            End If

            ' Column name comes from selection_id_field_name; ObjectTable passes 0 for a direct
            ' link and the parent's SelectionID for inherited selections.
            If Not pHierarchySelectionRow Is Nothing Then pHierarchySelectionRow.Item(CType(Me.Attribute("selection_id_field_name"), String)) = iSelectionId

            Return pHierarchySelectionRow
        End Function

    End Class

    ''' <summary>
    ''' This class inherited from Table class holds the hierarchy rows linking
    ''' parent and child object rows.
    ''' </summary>
    Public Class HierarchyTable
        Inherits Table
        Implements IHierarchyTable

        ''' <summary>
        ''' Create/initialize an instance of the table.
        ''' </summary>
        ''' <param name="Parent"> Parent object.</param>
        ''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            ' Each field name is configurable and falls back to the default shown when the XML
            ' does not give it.
            MyBase.Create(Parent, XMLElement)
            '<attribute name="hierarchy_id_field_name" value="hierarchy_id" default_value="empty" />
            '<attribute name="parent_id_field_name" value="parent_id" default_value="empty" />
            '<attribute name="object_id_field_name" value="object_id" default_value="empty" />
            '<attribute name="tree_order_field_name" value="tree_order" default_value="empty" />

            'Create the XML object, created from the XML element.
            Dim clsXML As XML = New XML(XMLElement)

            clsXML.SetAttribute(Me.m_pAttributes, "hierarchy_id_field_name", "hierarchy_id", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "parent_id_field_name", "parent_id", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "object_id_field_name", "object_id", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "tree_order_field_name", "tree_order", "empty")

        End Sub

        ''' <summary>
        ''' Release all references held by the object.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Destroy()
            MyBase.Destroy()
        End Sub

        ''' <summary>
        ''' Create a HierarchyRow object and add it to the Rows collection and 
        ''' return a pointer on the row.
        ''' </summary>
        ''' <param name="pParentRow">Parent Row in the relation.</param>
        ''' <param name="pChildRow">Child Row in the relation.</param>
        ''' <returns>A HierarchyRow object which is a NewRow of this table.</returns>
        ''' <remarks></remarks>
        Public Overloads Function AddNewRow(ByVal pParentRow As IObjectRow, ByVal pChildRow As IObjectRow) As IHierarchyRow Implements IHierarchyTable.AddNewRow
            If pParentRow Is Nothing OrElse pChildRow Is Nothing Then Return Nothing

            ' Calls the inherited parameterless AddNewRow, then casts the result; a row that is
            ' not an IHierarchyRow gives Nothing.
            Dim pHierarchyRow As IHierarchyRow = CType(Me.AddNewRow(), IHierarchyRow)
            If Not pHierarchyRow Is Nothing Then
                ' Both object rows are handed to the new row only after it exists, so a failed add
                ' links nothing.
                pHierarchyRow.UpdateRelationID(pParentRow, pChildRow)
            End If

            Return pHierarchyRow
        End Function
    End Class
End Namespace
