Imports System.Xml
Imports Welvoto.Topoforms.Engine.API

Namespace Hierarchic

	''' <summary>
	''' Class that gathers IItems, rows, properties of a specific class.
	''' </summary>
	''' <remarks>This class inherits from ObjectCustomTable and implements IObjectCustomGroupTable.</remarks>
        Public Class ObjectCustomGroupTable
            Inherits ObjectCustomTable
            Implements IObjectCustomGroupTable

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

            ' ObjectClassTable.Status reads this column on the group's custom row when checking
            ' priv|role statuses.
            clsXML.SetAttribute(Me.m_pAttributes, "id_role_field_name", "id_role", "empty")

        End Sub

    End Class

End Namespace
