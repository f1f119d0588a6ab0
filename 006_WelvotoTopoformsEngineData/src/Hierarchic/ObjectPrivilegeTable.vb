Imports System.Xml
Imports System.Runtime.InteropServices
Imports Welvoto.Topoforms.Engine.API

Namespace Hierarchic

	''' <summary>
	''' This class is created from the XML Node.
	''' </summary>
    Public Class ObjectPrivilegeTable
        Inherits Table
			Implements IObjectPrivilegeTable
			
			''' <summary>
			''' Create/initialize an instance of the table.
			''' </summary>
			''' <param name="Parent"> Parent object.</param>
			''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
			''' <remarks></remarks>
		Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
			MyBase.Create(Parent, XMLElement)
			'<attribute name="id_group_field_name" value="id_groupe" default_value="empty" />
			'<attribute name="id_role_field_name" value="id_role" default_value="empty" />
			'<attribute name="object_id_field_name" value="object_id" default_value="empty" />

			'Create the XML object, created from the XML element.
			Dim clsXML As XML = New XML(XMLElement)

			' Field names fall back to id_groupe, id_role and object_id when the XML does not give
			' them.
			clsXML.SetAttribute(Me.m_pAttributes, "id_group_field_name", "id_groupe", "empty")
			clsXML.SetAttribute(Me.m_pAttributes, "id_role_field_name", "id_role", "empty")
			clsXML.SetAttribute(Me.m_pAttributes, "object_id_field_name", "object_id", "empty")
		End Sub


			''' <summary>
			''' Release all references held by the object.
			''' </summary>
			''' <remarks></remarks>
		Public Overrides Sub Destroy()
			MyBase.Destroy()
		End Sub

			''' <summary>
			''' Create an ObjectPrivilegeRow object and add it to the Rows collection and 
			''' return a pointer on the row.
			''' </summary>
			''' <param name="IdGroup">Decimal value of the Group column.</param>
			''' <param name="IdRole">Decimal value of the Role column.</param>
			''' <param name="pObjectRow">ObjectRow in which the Privileges are added.</param>
			''' <returns>An ObjectPrivilegeRow object which is a NewRow of this table.</returns>
			''' <remarks>Privileges are applied to the relative datable object row.</remarks>
        Public Function AddNewRow(ByVal IdGroup As Decimal, ByVal IdRole As Decimal, ByVal propagateChildren As Boolean, ByVal pObjectRow As IObjectRow) As IObjectPrivilegeRow Implements IObjectPrivilegeTable.AddNewRow
            ' Add the privilege row to the privilege table.
            Dim pObjectPrivilegeRow As IObjectPrivilegeRow = CType(MyBase.AddNewRow, IObjectPrivilegeRow)
            ' Each call adds a new row and never checks for an existing row with the same group,
            ' role and object.
            If Not pObjectPrivilegeRow Is Nothing Then
                pObjectPrivilegeRow.Item(CType(Me.Attribute("id_group_field_name"), String)) = IdGroup ' copy group
                pObjectPrivilegeRow.Item(CType(Me.Attribute("id_role_field_name"), String)) = IdRole ' copy role
                ' ObjectID is read at this moment; a later change to the object's ID does not
                ' reach this row.
                pObjectPrivilegeRow.Item(CType(Me.Attribute("object_id_field_name"), String)) = pObjectRow.ObjectID   'copy object_id
            End If

            'Now, return a pointer on the new row.
            Return pObjectPrivilegeRow
        End Function

    End Class

End Namespace
