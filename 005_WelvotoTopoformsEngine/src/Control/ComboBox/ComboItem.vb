' Represents one entry of a combo box: a display text, an associated code value, an optional data
' row, and binder objects attached to it. Create stores the owning combo box. Setting Text and
' calling Remove both cast that parent to ComboBox and call back into it, so Create must run with
' a ComboBox parent first. Text feeds Name and ToString, so the list shows whatever Text holds.
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports System.Xml

Namespace Control.ComboBox
	Public Class ComboItem
		Implements IComboItem

		Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)

		Protected m_pParent As IObject
		Protected m_pXmlElement As System.Xml.XmlElement
		''' <summary>
		''' Keyed by attribute name. Identifier prefers "identifier", then "name", and otherwise
		''' falls back to the XML element's own name.
		''' </summary>
		Protected m_pAttributes As New Hashtable
		Private m_pBinderTypes As ArrayList
		Private m_pRow As Data.IRow
		Private m_oCode As Object
		Private m_sText As String

		Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create
			m_pParent = Parent
			m_pXmlElement = XMLElement
		End Sub

		Public Sub Destroy() Implements IObject.Destroy
			Me.ComboBox.RemoveItem(Me)
		End Sub

		Public ReadOnly Property Identifier() As String Implements IObject.Identifier
			Get
				If m_pAttributes.Contains("identifier") Then
					Return CType(m_pAttributes("identifier"), String)
				ElseIf m_pAttributes.Contains("name") Then
					Return CType(m_pAttributes("name"), String)
				Else
					Return m_pXmlElement.Name
				End If

			End Get
		End Property

		''' <summary>
		''' Returns the default when the key is absent or the lookup throws, e.g. for a Nothing
		''' name, which Hashtable rejects.
		''' </summary>
		Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
			Get
				Try
					If Not m_pAttributes.Contains(Name) Then Return [default]
					Return m_pAttributes(Name)
				Catch
					Return [default]
				End Try
			End Get
		End Property

		Public Overridable ReadOnly Property Workspace() As IWorkspace Implements Data.IDataObject.Workspace
			Get
				' Nothing when there is no parent or the parent is not a data object; otherwise
				' the parent's workspace is passed through.
				If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is IDataObject Then Return Nothing

				Return CType(m_pParent, IDataObject).Workspace
			End Get
		End Property

		Public Property Data() As Data.IRow Implements IComboItem.Data
			Get
				Data = m_pRow
			End Get
			Set(ByVal Value As Data.IRow)
				m_pRow = Value
			End Set
		End Property

		Public Overridable ReadOnly Property Name() As String Implements IControlItem.Name
			Get
				Return Text
			End Get
		End Property

		Public ReadOnly Property ParentItem() As IControlItem Implements IControlItem.ParentItem
			Get
				Return Nothing
			End Get
		End Property

		Public ReadOnly Property ChildClasses() As Data.IRow() Implements IControlItem.ChildClasses
			Get
				' Dim rows(-1) yields a zero-length array, a new one on each read: a combo entry
				' has no children and, per ParentItem, no parent.
				Dim rows(-1) As Data.IRow
				Return rows
			End Get
		End Property

		Protected ReadOnly Property ComboBox() As ComboBox
			Get
				Return CType(m_pParent, ComboBox)
			End Get
		End Property

		Public Sub AddBinderType(ByVal pBinderType As Type.IObject) Implements IControlItem.AddBinderType
			' The list is created on the first add, so it stays Nothing for items that never get a
			' binder type.
			If m_pBinderTypes Is Nothing Then
				m_pBinderTypes = New ArrayList
			End If

			m_pBinderTypes.Add(pBinderType)
		End Sub

		Public Property Code() As Object Implements IComboItem.Code
			Get
				Return m_oCode
			End Get
			Set(ByVal Value As Object)
				m_oCode = Value
			End Set
		End Property

		Public Property Text() As Object Implements IComboItem.Text
			Get
				Text = m_sText
			End Get
			Set(ByVal Value As Object)
				' The text is stored before the refresh and the event, so RefreshItem and
				' TextChanged handlers both read the new value.
				m_sText = CType(Value, String)

				ComboBox.RefreshItem(Me)
				RaiseEvent TextChanged(Me, New System.EventArgs)
			End Set
		End Property

		Public Sub Remove() Implements IComboItem.Remove
			' Each binder type is destroyed before the list is cleared, then the entry leaves
			' ComboBox.Items; Destroy takes the other route, through ComboBox.RemoveItem.
			If Not m_pBinderTypes Is Nothing Then
				Dim pBinderType As Type.IObject
				For Each pBinderType In m_pBinderTypes
					pBinderType.Destroy()
				Next

				m_pBinderTypes.Clear()
			End If
			ComboBox.Items.Remove(Me)

		End Sub

		Public Overrides Function ToString() As String
			Return CType(Me.Text, String)
		End Function

	End Class
End Namespace
