Imports System.Xml

Namespace Control.Menu

    ''' <summary>
    ''' Menu entry created from XML (item_assembly_name/item_class_name of a MenuItemClass, or a
    ''' child of a ContextMenu). Its text comes from the "text" attribute or from the binding types
    ''' bound to its row; GenerateMenu links it to the list item or tree node it acts on.
    ''' </summary>
    Public Class MenuItem
        Inherits System.Windows.Forms.MenuItem
        Implements IMenuItem

        Protected m_pParent As IObject
        Protected m_pXmlElement As XmlElement
        Protected m_pAttributes As New Hashtable
        Protected m_pBinderTypes As New ArrayList
        Protected m_pLinkedControl As IControlItem
        Private m_pRow As Data.IRow

        Public Overridable Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
            m_pParent = Parent
            m_pXmlElement = XMLElement
            Dim xml As New API.XML(XMLElement)
            xml.SetAttribute(m_pAttributes, "text", Nothing, "empty")
            If Me.Attribute("text") IsNot Nothing Then Me.Text = CStr(Me.Attribute("text"))
        End Sub

        ''' <summary>
        ''' Destroys the binding types and takes the item out of the menu that holds it.
        ''' </summary>
        Public Overridable Sub Destroy() Implements IObject.Destroy
            For Each pBinder As Binding.Type.IObject In m_pBinderTypes
                pBinder.Destroy()
            Next
            m_pBinderTypes.Clear()
            If Me.Parent IsNot Nothing Then Me.Parent.MenuItems.Remove(Me)
            m_pLinkedControl = Nothing
        End Sub

        Public ReadOnly Property Identifier() As String Implements IObject.Identifier
            Get
                If m_pXmlElement Is Nothing Then Return String.Empty
                Return m_pXmlElement.Name
            End Get
        End Property

        Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
            Get
                If Not m_pAttributes.Contains(Name) Then Return [default]
                Return m_pAttributes(Name)
            End Get
        End Property

        ''' <summary>
        ''' The row this entry stands for (a child class row for MenuItems).
        ''' </summary>
        Public Property Data() As Data.IRow
            Get
                Return m_pRow
            End Get
            Set(ByVal value As Data.IRow)
                m_pRow = value
            End Set
        End Property

        Public Sub AddBinderType(ByVal pBinderType As Binding.Type.IObject) Implements IMenuItem.AddBinderType
            m_pBinderTypes.Add(pBinderType)
        End Sub

        Public Overridable Sub GenerateMenu(ByVal linkedControl As IControlItem) Implements IMenuItem.GenerateMenu
            m_pLinkedControl = linkedControl
        End Sub

        ''' <summary>
        ''' The list item or tree node the menu was opened on.
        ''' </summary>
        Public ReadOnly Property LinkedControl() As IControlItem
            Get
                Return m_pLinkedControl
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Deletes the row of the linked tree node (after the node's confirmation) or list item. The
    ''' Delete key of the tree view clicks it.
    ''' </summary>
    Public Class MenuItemDelete
        Inherits MenuItem

        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            MyBase.OnClick(e)
            If TypeOf m_pLinkedControl Is TreeView.ITreeNode Then
                CType(m_pLinkedControl, TreeView.ITreeNode).RemoveFromKeyBoard()
            ElseIf TypeOf m_pLinkedControl Is ListView.ListItem Then
                CType(m_pLinkedControl, ListView.ListItem).DeleteRow()
            End If
        End Sub

    End Class

End Namespace
