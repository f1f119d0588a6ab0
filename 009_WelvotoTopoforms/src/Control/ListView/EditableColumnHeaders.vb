' Builds ListView column headers from an XML description and gives them the IObject lifecycle of
' Create, Identifier, Attribute and Destroy. EditableColumnHeaders.Create stores its parent and
' XML element, then walks that element's child elements. For each child, it asks the XML helper to
' create an instance using assembly_name and class_name, initialises it with Create and adds it to
' the parent list view's Columns. Each EditableColumnHeader reads its caption, alignment and width
' from its element and keeps the other tags as named attributes. Create must run before
' Identifier, because Identifier's last fallback reads the stored element.
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine
Imports Welvoto.Topoforms.Engine.API.XML
Imports System.Xml
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Binding
Imports System.Windows.Forms
Imports Welvoto.Topoforms.Engine.API

Namespace Control.ListView

Public Class EditableColumnHeaders
    Inherits System.Windows.Forms.ListView.ColumnHeaderCollection
    Implements IObject

    ''' <summary>
    ''' Set by Create. CreateColumnHeader casts it to a ListView, so the parent passed to Create
    ''' must be one.
    ''' </summary>
    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    ''' <summary>
    ''' Lookup table for Identifier and Attribute. It is created empty in the constructor, so
    ''' lookups work before Create.
    ''' </summary>
    Protected m_pAttributes As Hashtable

    Public Sub New(ByVal owner As EditableListView)
        MyBase.New(owner)
        m_pAttributes = New Hashtable()
    End Sub
    ''' <summary>
    ''' Initialisation de l'objet
    ''' </summary>
    ''' <param name="Parent">Objet parent</param>
    ''' <param name="XMLElement">Element XML</param>
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        'RAZ de l'objet
        m_pParent = Parent
        m_pxmlElement = XMLElement

        ' Headers are built at once, so the element must be stored before this call.
        CreateColumnHeaders()
    End Sub
    ''' <summary>
    ''' Destruction de l'objet
    ''' </summary>
    Public Overridable Sub Destroy() Implements IObject.Destroy
        ' Always removes index 0 until the collection is empty, which avoids skipping items as
        ' later ones shift down. Headers that are IObject get Destroy before they are removed.
        Do While Me.Count > 0
            'Suppression des controls
            If TypeOf (Me.Item(0)) Is IObject Then
                DirectCast(Me.Item(0), IObject).Destroy()
            End If

            'Suppression du control
            RemoveAt(0)
        Loop
    End Sub
    ''' <summary>
    ''' Identifiant de l'objet
    ''' </summary>
    Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            ' Lookup order is identifier, then name, then the XML element's tag name.
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes.Item("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes.Item("name")
            Else
                Return m_pxmlElement.Name
            End If
        End Get
    End Property
    ''' <summary>
    ''' Cette méthode retourne la valeur d'un attribut connu à la compilation 
    ''' <paramref name="Name"></paramref>
    ''' </summary>
    ''' <param name="Name">Nom de l'attribut recherché</param>
    ''' <value><paramref name="default">Valeur par defaut</paramref></value>
    Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            ' Hashtable returns Nothing for a missing key rather than throwing, so a Nothing
            ' value yields the caller's default, as does a failed lookup.
            Try
                If m_pAttributes.Item(Name) Is Nothing Then Return [default]
                Return m_pAttributes.Item(Name)
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property

    Private Sub CreateColumnHeaders()
        ' An element with no children leaves the collection empty. Non-element nodes, such as
        ' comments or text, are skipped.
        If Not m_pxmlElement.HasChildNodes Then Exit Sub
        Dim pXmlNode As XmlNode
        For Each pXmlNode In m_pxmlElement.ChildNodes
            If pXmlNode.NodeType = XmlNodeType.Element Then CreateColumnHeader(CType(pXmlNode, System.Xml.XmlElement))
        Next
    End Sub

    Private Sub CreateColumnHeader(ByVal xmlElement As XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Dim pColumnHeader As IObject
        Dim pInstantiator As New API.XML(xmlElement)
        ' A Nothing result skips this column silently instead of raising an error.
        pColumnHeader = pInstantiator.CreateInstance("assembly_name", "class_name", Nothing)
        If pColumnHeader Is Nothing Then Exit Sub
        ' The header is initialised with this collection as its parent before it is added, so its
        ' text and width are set before it joins the columns.
        pColumnHeader.Create(Me, xmlElement)
        ' The CType fails if the created object is not a ColumnHeader.
        CType(m_pParent, System.Windows.Forms.ListView).Columns.Add(CType(pColumnHeader, ColumnHeader))
    End Sub

End Class

Public Class EditableColumnHeader
    Inherits ColumnHeader
    Implements IObject

    Protected m_pParent As IObject
    Protected m_pxmlElement As XmlElement
    Protected m_pAttributes As Hashtable

    ''' <summary>
    ''' The attribute table exists from construction, so Attribute returns defaults even before
    ''' Create.
    ''' </summary>
    Public Sub New()
        m_pAttributes = New Hashtable()
    End Sub
    ''' <summary>
    ''' Initialisation de l'objet
    ''' </summary>
    ''' <param name="Parent">Objet parent</param>
    ''' <param name="XMLElement">Element XML</param>    
    Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
        'Save Parent & xmlElement information
        m_pParent = Parent
        m_pxmlElement = XMLElement

        Dim pXML As New Welvoto.Topoforms.Engine.API.XML(XMLElement)
        ' text and width are loaded as string and long. text_align defaults to Left and is
        ' converted to a HorizontalAlignment value.
        Me.Text = pXML.LoadTag("text", "string", True, False, True, Nothing)
        Me.TextAlign = CType(pXML.LoadType(GetType(HorizontalAlignment), pXML.LoadTag("text_align", "string", False, False, True, "Left")), HorizontalAlignment)
        Me.Width = pXML.LoadTag("width", "long", True, False, True, Nothing)

        ' The remaining tags are stored under their own names. A tag that yields Nothing makes
        ' Attribute return the caller's default instead.
        m_pAttributes("display_combo") = pXML.LoadTag("display_combo", "String", False, False, True, Nothing)

        m_pAttributes("field_name") = pXML.LoadTag("field_name", "String", False, False, True, Nothing)
        m_pAttributes("table_name") = pXML.LoadTag("table_name", "String", False, False, True, Nothing)
        m_pAttributes("where_clause") = pXML.LoadTag("where_clause", "String", False, False, True, Nothing)
        m_pAttributes("sort_order") = pXML.LoadTag("sort_order", "String", False, False, True, Nothing)
        m_pAttributes("description_field_name") = pXML.LoadTag("description_field_name", "String", False, False, True, Nothing)
        m_pAttributes("code_field_name") = pXML.LoadTag("code_field_name", "String", False, False, True, Nothing)
        ' validate is the only stored tag loaded as Boolean rather than String.
        m_pAttributes("validate") = pXML.LoadTag("validate", "Boolean", False, False, True, Nothing)

        m_pAttributes("default_value") = pXML.LoadTag("default_value", "String", False, False, True, Nothing)
    End Sub
    ''' <summary>
    ''' Destruction de l'objet
    ''' </summary>
    Public Overridable Sub Destroy() Implements IObject.Destroy
    End Sub
    ''' <summary>
    ''' Identifiant de l'objet
    ''' </summary>
    Public Overridable ReadOnly Property Identifier() As String Implements IObject.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes.Item("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes.Item("name")
            Else
                Return m_pxmlElement.Name
            End If
        End Get
    End Property
    ''' <summary>
    ''' Cette méthode retourne la valeur d'un attribut connu à la compilation 
    ''' <paramref name="Name"></paramref>
    ''' </summary>
    ''' <param name="Name">Nom de l'attribut recherché</param>
    ''' <value><paramref name="default">Valeur par defaut</paramref></value>
    Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
        Get
            ' A Nothing Name makes the Hashtable indexer throw ArgumentNullException, which the
            ' Catch turns into the default. A missing key returns Nothing and also yields the
            ' default.
            Try
                If m_pAttributes.Item(Name) Is Nothing Then
                    Return [default]
                End If
                Return m_pAttributes.Item(Name)
            Catch ex As Exception
                Return [default]
            End Try
        End Get
    End Property


End Class

End Namespace
