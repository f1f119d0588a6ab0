Imports System.Xml

''' <summary>
''' An engine object created from an XML element: Create reads the element, Attribute returns
''' its values and Identifier names it within its parent.
''' </summary>
Public Interface IObject
    Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement)
    Sub Destroy()
    ReadOnly Property Identifier() As String
    ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object
End Interface
