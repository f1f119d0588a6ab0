' Describes one list-view column from an XML element. Create puts the header's text, alignment and
' width straight into the column. It stores the binding settings (field, table, filter, sort
' order, code and description fields, validation, reload and default value) in a private attribute
' table, and other code reads them back through Attribute. Identifier and Attribute both read that
' table, and Identifier falls back to the element's name, so Create must run before Identifier is
' read.
Namespace Control.ListView

Public Class EditableColumnHeader
    Inherits System.Windows.Forms.ColumnHeader
    Implements Welvoto.Topoforms.Engine.IObject


    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable

    Sub New()
        MyBase.New()
        m_pAttributes = New Hashtable
    End Sub

#Region "Implémentation des méthodes de l'interface IObject"


    Public Overridable Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.IObject.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
        Dim xmlAPI As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

        Me.Text = xmlAPI.LoadTag("text", "string", True, False, True, Nothing)
        ' The alignment tag is read as a string that defaults to "Left" and is then converted to a
        ' HorizontalAlignment member, so its text must match one of that enum's names.
        Me.TextAlign = xmlAPI.LoadType(GetType(System.Windows.Forms.HorizontalAlignment), xmlAPI.LoadTag("text_align", "string", False, False, True, "Left"))
        Me.Width = xmlAPI.LoadTag("width", "long", True, False, True, Nothing)

        ' Every key from here on is written whatever the tag holds, so Contains is true for each
        ' one after Create. Attribute still treats a stored Nothing as missing.
        m_pAttributes("display_combo") = xmlAPI.LoadTag("display_combo", "String", False, False, True, Nothing)

        'affect bind data
        m_pAttributes("field_name") = xmlAPI.LoadTag("field_name", "String", False, False, True, Nothing)
        m_pAttributes("table_name") = xmlAPI.LoadTag("table_name", "String", False, False, True, Nothing)
        m_pAttributes("where_clause") = xmlAPI.LoadTag("where_clause", "String", False, False, True, Nothing)
        m_pAttributes("sort_order") = xmlAPI.LoadTag("sort_order", "String", False, False, True, Nothing)
        m_pAttributes("description_field_name") = xmlAPI.LoadTag("description_field_name", "String", False, False, True, Nothing)
        m_pAttributes("code_field_name") = xmlAPI.LoadTag("code_field_name", "String", False, False, True, Nothing)
        m_pAttributes("validate") = xmlAPI.LoadTag("validate", "Boolean", False, False, True, Nothing)
        m_pAttributes("reload") = xmlAPI.LoadTag("reload", "Boolean", False, False, True, Nothing)
        m_pAttributes("default_value") = xmlAPI.LoadTag("default_value", "String", False, False, True, Nothing)
    End Sub

    Public Overridable Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy
    End Sub

    Public Overridable ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
        Get
            ' Nothing in this class writes "identifier" or "name" to the table, so unless other
            ' code adds them the element's name is returned.
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes("name")
            Else
                Return m_pxmlElement.Name
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
        Get
            Try
                ' A stored Nothing counts as absent and gives the default. A Nothing name makes
                ' the Hashtable lookup throw, and the Catch turns that into the default as well.
                If m_pAttributes(Name) Is Nothing Then
                    Return [default]
                Else
                    Attribute = m_pAttributes(Name)
                End If
            Catch
                Attribute = [default]
            End Try
        End Get
    End Property


#End Region
End Class

End Namespace
