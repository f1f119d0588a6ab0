' Builds a list view's column headers from the child elements of one XML element. Create keeps the
' parent and the element. Each element child names an assembly and a class, which is instantiated,
' initialised with this collection as its parent and added to the parent list view's Columns.
' Destroy tears the columns down again one at a time. The parent passed to Create must be a
' System.Windows.Forms.ListView, because each new column is added through that cast.
Namespace Control.ListView

''' <summary>
''' Classe des entêtes editables d'un listview etendu
''' </summary>
Public Class EditableColumnHeaders
    Inherits System.Windows.Forms.ListView.ColumnHeaderCollection
    Implements Welvoto.Topoforms.Engine.IObject


    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable

    Public Sub New(ByVal owner As EditableListView)
        MyBase.New(owner)
        m_pAttributes = New Hashtable
    End Sub

#Region "Implémentation des méthodes de l'interface IObject"


    Public Overridable Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.IObject.Create
        m_pParent = Parent
        m_pxmlElement = XMLElement
        CreateColumnHeaders()
    End Sub

    Public Overridable Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy
        ' Always removing index 0 until the count reaches zero empties the collection without the
        ' index shifts a forward loop would hit. Each column that is an IObject is destroyed
        ' before it is removed.
        While Me.Count > 0
            If TypeOf Me.Item(0) Is Welvoto.Topoforms.Engine.IObject Then
                DirectCast(Me.Item(0), Welvoto.Topoforms.Engine.IObject).Destroy()
            End If
            Me.RemoveAt(0)
        End While
    End Sub

    Public Overridable ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
        Get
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
                ' A missing key gives the default, as does a lookup that throws, as for a Nothing
                ' name.
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Attribute = m_pAttributes(Name)
            Catch
                Attribute = [default]
            End Try
        End Get
    End Property

#End Region

    Private Sub CreateColumnHeaders()
        If Not (m_pxmlElement.HasChildNodes) Then Exit Sub
        Dim itemNode As System.Xml.XmlNode
        Dim xmlAPI As New Welvoto.Topoforms.Engine.API.XML(Nothing)
        For Each itemNode In m_pxmlElement.ChildNodes
            ' Comments, text and other non-element nodes are skipped, so the node passed on is
            ' always an element and its conversion to XmlElement succeeds.
            If (itemNode.NodeType = Xml.XmlNodeType.Element) Then CreateColumnHeader(itemNode)
        Next
    End Sub

    Private Sub CreateColumnHeader(ByVal xmlElement As System.Xml.XmlElement)
        If xmlElement Is Nothing Then Exit Sub
        Dim pObject As Welvoto.Topoforms.Engine.IObject
        Dim xmlAPI As New Welvoto.Topoforms.Engine.API.XML(xmlElement)
        ' The class to create comes from the element's assembly_name and class_name tags. When no
        ' instance results, the child is skipped without any error.
        pObject = xmlAPI.CreateInstance("assembly_name", "class_name", Nothing)
        If pObject Is Nothing Then Exit Sub
        pObject.Create(Me, xmlElement)
        ' The new object must also be a ColumnHeader, or this cast throws after Create has already
        ' run on it.
        CType(m_pParent, System.Windows.Forms.ListView).Columns.Add(CType(pObject, System.Windows.Forms.ColumnHeader))
    End Sub
End Class

End Namespace
