' Lets new rows of this table be created through a linked object table when a class_guid attribute
' is set. Create reads three attributes from the XML element: the object table name, the object
' class table name and the class guid, supplying "object", "object_class" and Nothing for them.
' AddNewRow makes a plain row when no guid is set. Otherwise it looks up both named tables in the
' owning dataset and asks the object table for a row of the class found by that guid.
Imports System.Xml 
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Data.Hierarchic

Namespace ESRI.Data.Hierarchic

Public Class ObjectCustomTable 
	Inherits Table 
	Implements IObjectCustomTable

    Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
	    MyBase.Create(Parent, XMLElement)
	    Dim xml As New Welvoto.Topoforms.Engine.API.XML(XMLElement)
        xml.SetAttribute(m_pAttributes, "object_table_name", "object", "empty")
        xml.SetAttribute(m_pAttributes, "object_class_table_name", "object_class", "empty")
        xml.SetAttribute(m_pAttributes, "class_guid", Nothing, "empty")
    End Sub

    Public Overrides Sub Destroy()
		    MyBase.Destroy()
	    End Sub

#Region "IObjectCustomTable"

    Public Function AddNewCustomRow() As IObjectCustomRow Implements IObjectCustomTable.AddNewCustomRow
	    ' MyBase calls the inherited AddNewRow directly, so the class_guid path in the override
	    ' below is not taken from here.
	    Return MyBase.AddNewRow()
    End Function

#End Region
    Public Overrides Function AddNewRow() As Welvoto.Topoforms.Engine.Data.IRow
        Dim sClassGuid As String = Me.Attribute("class_guid", Nothing)

        If sClassGuid Is Nothing Then
            Return MyBase.AddNewRow()
        Else
            Dim l_pObject As IObjectTable
            Dim l_pObjectClassTable As IObjectClassTable
            Dim ObjectClass As IObjectClassRow

            l_pObject = CType(DataSet, Welvoto.Topoforms.Engine.Data.IDataset).Table(CStr(Attribute("object_table_name", Nothing)))
            ' Returns Nothing when either named table is missing from the dataset, so callers must
            ' handle a null row.
            If l_pObject Is Nothing Then Return Nothing

            l_pObjectClassTable = CType(DataSet, Welvoto.Topoforms.Engine.Data.IDataset).Table(CStr(Attribute("object_class_table_name", Nothing)))
            If l_pObjectClassTable Is Nothing Then Return Nothing

            ObjectClass = l_pObjectClassTable.ClassRow(CType(sClassGuid, String))
            Return l_pObject.AddNewRow(ObjectClass, Nothing)
        End If
    End Function

End Class 

End Namespace
