Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Binding.Type
Imports System.Xml

Namespace Control.ComboBox

    ''' <summary>
    ''' Combo item list whose binding object is an instance of a class named in its own XML
    ''' attributes.
    ''' </summary>
    Public Class BindingItemClasses
        Inherits ItemClasses

        Public Sub New()
            MyBase.New()

        End Sub


#Region "IObject"
        Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)
            MyBase.Create(Parent, XMLElement)

            Dim pTool As New XML(XMLElement)
            ' Registers both attributes from the element, passing "empty" as the last argument;
            ' GetBindingObject reads them back.
            pTool.SetAttribute(m_pAttributes, "combo_item_assembly_name", Nothing, "empty")
            pTool.SetAttribute(m_pAttributes, "combo_item_class_name", Nothing, "empty")

        End Sub

        Public Overrides Sub Destroy()

            MyBase.Destroy()
        End Sub

#End Region

        Protected Overrides Function GetBindingObject() As Object

            ' Creates the item from the assembly and class names, returning Nothing if no instance
            ' results. Otherwise the item is initialised with this object's parent and XML
            ' element, so it is configured from the same element.
            Dim pItemObject As IComboItem = API.Assembly.CreateInstance(Me.Attribute("combo_item_assembly_name", Nothing), Me.Attribute("combo_item_class_name", Nothing), Nothing)
            If pItemObject Is Nothing Then Return Nothing
            pItemObject.Create(m_pParent, m_pXmlElement)

            Return pItemObject
        End Function


    End Class

End Namespace
