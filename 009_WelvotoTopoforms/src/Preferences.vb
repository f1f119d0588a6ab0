''' <summary>
''' Keeps application preferences read from an XML element in a table shared by all instances.
''' Create stores the parent and the element, then copies every attribute of that element into the
''' shared table through Engine.API.XML.LoadTag. The shared Property reads and writes that table by
''' name, and Xmlfile returns the document that owns the last element passed to Create. Because the
''' table and element are shared and never cleared, each Create overwrites entries with the same
''' name and keeps the rest.
''' </summary>
Public Class Preferences
	Implements Engine.IObject
	Protected Shared m_pAttributes As New Hashtable

#Region "Service Object"
	Protected m_pParent As Engine.IObject
	Protected Shared m_pXmlElement As Xml.XmlElement

    Public Sub Create(ByVal Parent As Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Engine.IObject.Create
        m_pParent = Parent
        m_pXmlElement = XMLElement

        AddCustomAttributes()
    End Sub

    Public Sub Destroy() Implements Engine.IObject.Destroy

    End Sub

    Public ReadOnly Property Identifier() As String Implements Engine.IObject.Identifier
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Engine.IObject.Attribute
        Get
            Return [default]
        End Get
    End Property

    ''' <summary>
    ''' A missing name yields Nothing from the Hashtable; String.Empty comes back only when the
    ''' lookup throws, such as for a Nothing name.
    ''' </summary>
    Public Shared Property [Property](ByVal name As String) As Object
        Get
            Try
                Return m_pAttributes.Item(name)

            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As Object)
            m_pAttributes.Item(name) = value
        End Set
    End Property

#End Region

    Public Shared ReadOnly Property Xmlfile() As Xml.XmlDocument
        Get
            Try
                Return m_pXmlElement.OwnerDocument

            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

	Protected Sub AddCustomAttributes()
        If m_pXmlElement Is Nothing Then Exit Sub
		Dim pXml As New Engine.API.XML(m_pXmlElement)
		For iAtt As Integer = 0 To m_pXmlElement.Attributes.Count - 1
			Dim sAttName As String = m_pXmlElement.Attributes.Item(iAtt).Name
			m_pAttributes.Item(sAttName) = pXml.LoadTag(sAttName, "empty", False, False, True, Nothing)
		Next

	End Sub

End Class
