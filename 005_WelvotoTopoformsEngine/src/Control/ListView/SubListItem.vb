' Represents one cell of a list-view row that can carry a data row, binder types and a link to its
' owning list item. Setting Data writes the row's "champ1" field into the cell text. Setting Text,
' when the value really changes, re-assigns the owning item's text unchanged so that the item's
' own setter runs. The link set through ListItem is what lets a cell edit reach its row; without
' it, only the cell changes.
Imports System.Windows.Forms.Control
Imports System.ComponentModel

Namespace Control.ListView

Public Class SubListItem
    Inherits System.Windows.Forms.ListViewItem.ListViewSubItem
    Implements Welvoto.Topoforms.Engine.IObject, Welvoto.Topoforms.Engine.IControlItem, Welvoto.Topoforms.Engine.Control.ISubListItem

    Protected m_pParent As IObject
    Protected m_pxmlElement As System.Xml.XmlElement
    Protected m_pAttributes As Hashtable

    Private m_row As Welvoto.Topoforms.Engine.Data.IRow
    Private m_binderTypes As ArrayList
    ''' <summary>
    ''' Must be a ListViewItem for Text changes to reach the row. Any other IListItem is kept but
    ''' ignored by the Text setter.
    ''' </summary>
    Protected m_listItem As Welvoto.Topoforms.Engine.Control.IListItem

    Public Sub New()
        MyBase.New()

        m_pAttributes = New Hashtable

    End Sub

#Region "Implémentation des méthodes de l'interface IObject"
    Public Overridable Sub Create(ByVal Parent As Welvoto.Topoforms.Engine.IObject, ByVal XMLElement As System.Xml.XmlElement) Implements Welvoto.Topoforms.Engine.IObject.Create

        m_pParent = Parent
        m_pxmlElement = XMLElement

    End Sub

    Public Overridable Sub Destroy() Implements Welvoto.Topoforms.Engine.IObject.Destroy
    End Sub

    Public Overridable ReadOnly Property Identifier() As String Implements Welvoto.Topoforms.Engine.IObject.Identifier
        Get
            If m_pAttributes.Contains("identifier") Then
                Return m_pAttributes("identifier")
            ElseIf m_pAttributes.Contains("name") Then
                Return m_pAttributes("name")
            Else
                ' Nothing in this class writes "identifier" or "name", so the element's name is
                ' the usual result, and Create must have run first.
                Return m_pxmlElement.Name
            End If
        End Get
    End Property

    Public Overridable ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements Welvoto.Topoforms.Engine.IObject.Attribute
        Get
            Try
                ' A missing key yields Nothing from the Hashtable, so presence is checked before
                ' the lookup and the default comes back when the key is absent.
                If m_pAttributes.Contains(Name) Then
                    Attribute = m_pAttributes(Name)
                Else
                    Attribute = [default]
                End If
            Catch
                Attribute = [default]
            End Try
        End Get
    End Property

#End Region

#Region "Implémentation des méthodes de l'interface IControlitem"
    Public Overridable ReadOnly Property Workspace() As Welvoto.Topoforms.Engine.Data.IWorkspace Implements Welvoto.Topoforms.Engine.IControlItem.Workspace
        Get
            If m_pParent Is Nothing Then Return Nothing
            If TypeOf m_pParent Is Welvoto.Topoforms.Engine.Data.IDataObject Then Return DirectCast(m_pParent, Welvoto.Topoforms.Engine.Data.IDataObject).Workspace
            Return Nothing
        End Get
    End Property

    Public Overridable Property Data() As Welvoto.Topoforms.Engine.Data.IRow Implements Welvoto.Topoforms.Engine.IControlItem.Data
        Get
            ' Unlike ListItem.Data, no detached-row reload happens here; the row comes back
            ' exactly as it was set.
            Return m_row
        End Get
        Set(ByVal Value As Welvoto.Topoforms.Engine.Data.IRow)
            m_row = Value
            ' Me.Text goes through the Text property below, so loading a row whose "champ1"
            ' differs from the current text also refreshes the owning item. Value must not be
            ' Nothing, and its "champ1" value must not be Nothing, or this line throws.
            Me.Text = m_row("champ1").ToString
        End Set
    End Property

    Public ReadOnly Property Name() As String Implements Welvoto.Topoforms.Engine.IControlItem.Name
        Get
            Return Me.Text
        End Get
    End Property

    Public Overridable ReadOnly Property ParentItem() As Welvoto.Topoforms.Engine.IControlItem Implements Welvoto.Topoforms.Engine.IControlItem.ParentItem
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property ChildClasses() As Welvoto.Topoforms.Engine.Data.IRow() Implements Welvoto.Topoforms.Engine.IControlItem.ChildClasses
        Get
            Throw New System.NotImplementedException("ListItem.ChildClasses")
        End Get
    End Property

#End Region

#Region "Implémentation des méthodes de l'interface ISubListItem"

    ''' <summary>
    ''' Add a new BinderType
    ''' </summary>
    Public Sub AddBinderType(ByVal pBinderType As Welvoto.Topoforms.Engine.Binding.Type.IObject) Implements IControlItem.AddBinderType
        If m_binderTypes Is Nothing Then
            m_binderTypes = New ArrayList
        End If
        m_binderTypes.Add(pBinderType)
    End Sub

    Public Property ListItem() As IListItem Implements ISubListItem.ListItem
        Get
            Return m_listItem
        End Get
        Set(ByVal Value As IListItem)
            m_listItem = Value
        End Set
    End Property

    ''' <summary>
    ''' Propriété Text - Fire une modification sur le ListItem associé lorsque le texte est changé 
    ''' </summary>
    ''' <remarks>Permet d'enregistrer la modification dans la grille</remarks>
    Public Property Text() As String
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As String)
            ' The comparison is case-sensitive, so changing "abc" to "ABC" counts as a change,
            ' while setting the same text does nothing and fires no refresh. This property shadows
            ' the base Text, so code holding the cell as a plain ListViewSubItem reaches the base
            ' setter and skips this step.
            If String.Compare(Text, Value, False) <> 0 Then
                MyBase.Text = Value
                If TypeOf m_listItem Is System.Windows.Forms.ListViewItem Then
                    With DirectCast(m_listItem, System.Windows.Forms.ListViewItem)
                        ' Appending an empty string re-assigns the item's text to its own value,
                        ' which runs its setter without altering what it shows.
                        .Text &= ""
                    End With
                End If
            End If
        End Set
    End Property

    Public Overridable Sub OnAdding(ByRef cancel As Boolean) Implements ISubListItem.OnAdding
    End Sub

    Public Overridable Sub OnAdd() Implements ISubListItem.OnAdd
    End Sub

#End Region

End Class


End Namespace
