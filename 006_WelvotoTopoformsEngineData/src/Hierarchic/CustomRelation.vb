Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Data
Imports Welvoto.Topoforms.Engine.API


Namespace Hierarchic
		''' <summary>
		''' This class inherited from Relation class overrides Create() and Destroy() methods.
		''' It also provides two methods to get or create a row of the ChildTable which allow
		''' loading Custom Class Tables typed (GUID) depending on the relative ParentTable row.
		''' </summary>
	Public Class CustomRelation
			Inherits Relation
			Implements ICustomRelation

			''' <summary>
			''' Constructor of the Relation.
			''' </summary>
			''' <param name="relationName">Name of the relation object.</param>
			''' <param name="parentColumn">ParentColumn column in the ParentTable used to build the relation.</param>
			''' <param name="childColumn">ChildColumn column in the ChildTable used to build the relation.</param>
			''' <param name="createConstraints">Can add constraints in the DataTable columns to affect action on related rows on changes.</param>
		Public Sub New(ByVal relationName As String, ByVal parentColumn As DataColumn, ByVal childColumn As DataColumn, ByVal createConstraints As Boolean)
			' Both constructors only pass their arguments to Relation; the class_guid attribute is
			' set later by Create.
			MyBase.New(relationName, parentColumn, childColumn, createConstraints)
		End Sub

			''' <summary>
			''' Constructor of the Relation.
			''' </summary>
			''' <param name="relationName">Name of the relation object.</param>
			''' <param name="parentsColumn">ParentColumn columns in the ParentTable used to build the relation.</param>
			''' <param name="childsColumn">ChildColumn columns in the ChildTable used to build the relation.</param>
			''' <param name="createConstraints">Can add constraints in the DataTable columns to affect action on related rows on changes.</param>
		Public Sub New(ByVal relationName As String, ByVal parentsColumn() As DataColumn, ByVal childsColumn() As DataColumn, ByVal createConstraints As Boolean)
			MyBase.New(relationName, parentsColumn, childsColumn, createConstraints)
		End Sub

			''' <summary>
			''' Creates/initialize an instance of the Relation class.
			''' </summary>
			''' <param name="Parent"> Parent object.</param>
			''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
			''' <remarks></remarks>
		Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
			MyBase.Create(Parent, XMLElement)

			'Create the XML object, created from the XML element.
			Dim clsXML As XML = New XML(XMLElement)

			' GetCustomRow and CreateCustomRow read class_guid. When it is Nothing they return
			' Nothing for every class, and when it is empty they accept any classGUID.
			clsXML.SetAttribute(Me.m_pAttributes, "class_guid", Nothing, "empty")
		End Sub

			''' <summary>
			''' Release all references held by the object.
			''' </summary>
		Public Overrides Sub Destroy()
			MyBase.Destroy()
		End Sub

			''' <summary>
			''' Retrieve the custom row associated to the row (ParentRow) in the ParentTable depending
			''' on the ClassGUID attribute.
			''' </summary>
			''' <param name="pObjectRow">Row in the ParentTable.</param>
			''' <param name="classGUID">ClassGUID (GUID).</param>
			''' <returns>The custom row associated to the row in the ParentTable depending on the
			''' classGUID attribute.</returns>
		Public Overridable Function GetCustomRow(ByVal pObjectRow As IObjectRow, ByVal classGUID As String) As IRow Implements ICustomRelation.GetCustomRow
			' Match rule: an empty class_guid matches any classGUID, including Nothing. A
			' non-empty one matches only an equal classGUID. For example, class_guid "A" matches
			' "A" but not "B" or Nothing.
			If Not Me.Attribute("class_guid") Is Nothing AndAlso _
			   (Me.Attribute("class_guid") = String.Empty _
				Or (Not classGUID Is Nothing AndAlso _
				classGUID = Me.Attribute("class_guid"))) _
			   Then
				Return pObjectRow.GetChildRow(Me.RelationName)
			End If
			Return Nothing
		End Function

			''' <summary>
			''' Create the custom row associated to the row (ParentRow) in the ParentTable depending
			''' on the ClassGUID attribute.
			''' </summary>
			''' <param name="pObjectRow">Row in the ParentTable.</param>
			''' <param name="classGUID">ClassGUID (GUID).</param>
			''' <returns>The custom row associated to the row in the ParentTable.</returns>
		Public Overridable Function CreateCustomRow(ByVal pObjectRow As IObjectRow, ByVal classGUID As String) As IRow Implements ICustomRelation.CreateCustomRow
			Dim pObjectCustomRow As IObjectCustomRow = Nothing
			' Same match rule as GetCustomRow. A Nothing pObjectRow still gets a new custom row,
			' but that row is not linked to any object row.
			If Not Me.Attribute("class_guid") Is Nothing AndAlso _
			   (Me.Attribute("class_guid") = String.Empty _
				Or (Not classGUID Is Nothing AndAlso _
				classGUID = Me.Attribute("class_guid"))) _
			   Then
				' Custom tables should always have object tables
				Dim pObjectCustomTable As IObjectCustomTable = CType(Me.ChildTable, IObjectCustomTable)

				'Add a custom row.
				Try
                    ' An InvalidCastException raised from here on is traced, and the method
                    ' returns whatever row was already created, possibly Nothing.
                    pObjectCustomRow = pObjectCustomTable.AddNewCustomRow

                    If Not pObjectRow Is Nothing AndAlso Not pObjectCustomRow Is Nothing Then
                        ' Copy ParentColumns in the pObjectCustomRow to allow automatic linking to the pObjectRow.
                        UpdateRelationValue(pObjectRow, pObjectCustomRow)

                        ' The new row keeps a reference to the relation that created it.
                        pObjectCustomRow.CustomRelation = Me
                    End If

                Catch pException As InvalidCastException
                    ' The Child Table is not a Custom Table.
                    App.Trace(ResMan.GetString("ERR_REL_CUSTOM_ROW_WRONG_TYPE_"), App.logSeverity.Error, Nothing, Nothing, pObjectCustomTable.Name, "Hierarchic.IObjectCustomRow")
                End Try
            End If

            ' Return the row created.
            Return pObjectCustomRow
        End Function

        ''' <summary>
        ''' Copies each parent column value into the child column at the same index, so
        ''' ParentColumns and ChildColumns must pair up in order. For example, an object_id of 42 in
        ''' the object row gives object_id 42 in the custom row. If either row is Nothing, nothing
        ''' is done.
        ''' </summary>
        Public Overridable Sub UpdateRelationValue(ByVal pObjectRow As IObjectRow, ByVal pCustomRow As IObjectCustomRow) Implements ICustomRelation.UpdateRelationValue
            If Not pObjectRow Is Nothing AndAlso Not pCustomRow Is Nothing Then
                Dim i As Integer
                Dim pParentColumn As IColumn
                Dim pChildColumn As IColumn
                For i = 0 To ParentColumns.Length - 1
                    pParentColumn = ParentColumns(i)
                    pChildColumn = ChildColumns(i)

                    pCustomRow.Item(pChildColumn.ColumnName) = pObjectRow.Item(pParentColumn.ColumnName)
                Next
            End If
        End Sub

    End Class
End Namespace
