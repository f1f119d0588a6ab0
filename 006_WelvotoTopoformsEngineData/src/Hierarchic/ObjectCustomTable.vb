Imports System.Xml
Imports System.Runtime.InteropServices
Imports System.Data
Imports Welvoto.Topoforms.Engine.API

Namespace Hierarchic
 
    ''' <summary>
    ''' This class inherited from Table class holds the custom rows of an object class.
    ''' </summary>
    Public Class ObjectCustomTable
            Inherits Table
			Implements IObjectCustomTable

			''' <summary>
			''' Create/initialize an instance of the table.
             ''' </summary>
        ''' <param name="Parent">Parent object.</param>
        ''' <param name="XMLElement">XML node to load to initialize the object properties.</param>
        ''' <remarks></remarks>
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
            MyBase.Create(Parent, XMLElement)

            'Create the XML object, created from the XML element.
            Dim clsXML As XML = New XML(XMLElement)

            clsXML.SetAttribute(Me.m_pAttributes, "object_table_name", "TOPOCMS_OBJECT", "empty")
            clsXML.SetAttribute(Me.m_pAttributes, "object_class_table_name", "TOPOCMS_OBJECT_CLASS", "empty")

            ' class_guid decides what AddNewRow creates; the object and class table names default
            ' to TOPOCMS_OBJECT and TOPOCMS_OBJECT_CLASS.
            clsXML.SetAttribute(Me.m_pAttributes, "class_guid", Nothing, "empty")
        End Sub

			''' <summary>
			''' Release all references held by the object.
             ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub Destroy()
			MyBase.Destroy()
		End Sub

        ''' <summary>
        ''' Create a ObjectCustomRow object and add it to the Rows collection and 
        ''' return a pointer on the row.
        ''' </summary>
        ''' <returns>A ObjectCustomRow object which is a  NewRow of this table.</returns>
        ''' <remarks></remarks>
        Public Function AddNewCustomRow() As IObjectCustomRow Implements IObjectCustomTable.AddNewCustomRow
            ' Calls Table.AddNewRow directly, bypassing the override below, so this adds a row to
            ' this table rather than a new object row.
            Return CType(MyBase.AddNewRow(), IObjectCustomRow)
        End Function

        ''' <summary>
        ''' Create a new object row of the class given by the class_guid attribute.
        ''' Used to AddNewCustomRow in the table.
        ''' </summary>
        ''' <returns>The row created.</returns>
        ''' <remarks></remarks>
        Public Overrides Function AddNewRow() As IRow
            ' Without class_guid the table behaves as a plain table.
            If Me.Attribute("class_guid") Is Nothing Then
                Return MyBase.AddNewRow()
            End If

            Dim pObjectTable As IObjectTable
            Dim pObjectClassTable As IObjectClassTable
            Dim pObjectClassRow As IObjectClassRow
            Dim strClassGUID As String

            ' Both tables are looked up in this table's own DataSet; if either is missing, no row
            ' is created.
            pObjectTable = CType(CType(Me.DataSet, IDataset)(CStr(Attribute("object_table_name"))), IObjectTable)
            If pObjectTable Is Nothing Then Return Nothing
            pObjectClassTable = CType(CType(Me.DataSet, IDataset)(CStr(Attribute("object_class_table_name"))), IObjectClassTable)
            If pObjectClassTable Is Nothing Then Return Nothing
            strClassGUID = CStr(Attribute("class_guid"))
            pObjectClassRow = pObjectClassTable.ClassRow(strClassGUID)
            ' Returns the new object row, not a row of this table. ObjectTable.AddNewRow returns
            ' Nothing when no class row matches the GUID, and otherwise creates the matching
            ' custom rows itself.
            Return pObjectTable.AddNewRow(pObjectClassRow, Nothing)
        End Function

    End Class
End Namespace
