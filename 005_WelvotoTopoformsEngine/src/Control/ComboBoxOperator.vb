' A combo box that lists comparison operators rather than data values, for composing a condition.
' Create reads the filled_for_string and linked_control settings from its XML element into
' m_pAttributes. BindData ignores the rows it receives and fills the list according to
' filled_for_string, then selects "=". The remaining data receiver members do nothing or return
' Nothing, so the control holds no bound rows.
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports System.Xml

Namespace Control
	<ToolboxBitmap(GetType(System.Windows.Forms.ComboBox))> Public Class ComboBoxOperator
		Inherits System.Windows.Forms.ComboBox
		Implements Control.IComboBoxOperator

		Protected m_pParent As IObject
		Protected m_pXmlElement As XmlElement
		Protected m_pAttributes As New Hashtable
		Protected m_bAlwaysDisabled As Boolean = False
		Protected m_pRows() As Data.IRow

		''' <summary>
		''' Plain cast of the parent; it throws for any other parent type, and BindingInfo builds on
		''' it, so both need a parent implementing Binding.Class.IClass.
		''' </summary>
		Protected ReadOnly Property BindingClass() As Binding.Class.IClass
			Get
				Return CType(m_pParent, Binding.Class.IClass)
			End Get
		End Property

		Protected ReadOnly Property BindingInfo() As Binding.Info.IField
			Get
				Return CType(BindingClass().BindingInfo, Binding.Info.IField)
			End Get
		End Property

		Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As XmlElement) Implements IObject.Create
			m_pParent = Parent
			m_pXmlElement = XMLElement

			Dim pXml As New Welvoto.Topoforms.Engine.API.XML(XMLElement)

			' When the XML omits them, filled_for_string defaults to False, read as a boolean, and
			' linked_control defaults to an empty string.
			pXml.SetAttribute(m_pAttributes, "filled_for_string", False, "boolean")
			pXml.SetAttribute(m_pAttributes, "linked_control", String.Empty, "empty")

			' A zero-length array rather than Nothing, so code reading m_pRows sees no rows.
			ReDim m_pRows(-1)
		End Sub

		Public Sub Destroy() Implements IObject.Destroy
			UnbindData(Nothing, Nothing)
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
		''' Returns the default when the key is absent or the lookup throws, as for a Nothing name.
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
				If m_pParent Is Nothing OrElse Not TypeOf m_pParent Is IDataObject Then Return Nothing

				Return CType(m_pParent, IDataObject).Workspace
			End Get
		End Property

		Public Function BindData(ByVal pRows() As Data.IRow, Optional ByVal Behaviour As String = "") As Object Implements Binding.IDataReceiver.BindData
			' Clearing first keeps repeated binds from stacking: two calls still leave six
			' entries, not twelve.
			Items.Clear()

			' Late-bound comparison of the stored setting with True. Text fields get the equality
			' and pattern operators (four entries); other fields get the six ordering comparisons.
			If m_pAttributes("filled_for_string") = True Then
				Items.Add("=")
				Items.Add("<>")
				Items.Add("like")
				Items.Add("not like")
			Else
				Items.Add("=")
				Items.Add("<>")
				Items.Add(">")
				Items.Add(">=")
				Items.Add("<")
				Items.Add("<=")
			End If

			' "=" heads both lists, so every bind starts on equality whichever list was built.
			SelectedItem = "="

			Return Nothing
		End Function

		Public Function BindNewData(ByVal pRows() As IRow) As Object Implements Binding.IDataReceiver.BindNewData
			' New rows produce exactly the same operator list.
			Return BindData(pRows)
		End Function

		''' <summary>
		''' Empty, so the call from Destroy has no effect.
		''' </summary>
		Public Sub UnbindData(ByVal pRows() As Data.IRow, ByVal eTransaction As Binding.transactionAction) Implements Binding.IDataReceiver.UnbindData
		End Sub

		Public Sub UpdateRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.UpdateRow
		End Sub

		Public Sub UndoRow() Implements Binding.IDataReceiver.UndoRow
		End Sub

		Public Sub AddRow() Implements Binding.IDataReceiver.AddRow
		End Sub

		Public Sub CopyRow(ByVal pRowToCopy As Data.IRow) Implements Binding.IDataReceiver.CopyRow
		End Sub

		Public Sub DeleteRow(ByRef cancel As Boolean) Implements Binding.IDataReceiver.DeleteRow
		End Sub

		Public Sub RefreshRow() Implements Binding.IDataReceiver.RefreshRow
		End Sub

		Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements Binding.IDataReceiver.GetInfoRow
			Return Nothing
		End Function

		Public Sub Locate() Implements Binding.IDataReceiver.Locate
		End Sub

		Public Sub AddToSelection() Implements Binding.IDataReceiver.AddToSelection
		End Sub

		Public Sub SetRelated(ByVal relatedRow As Data.IRow) Implements Binding.IDataReceiver.SetRelated
		End Sub

		''' <summary>
		''' Returns Nothing rather than the empty m_pRows, so callers get no array at all.
		''' </summary>
		Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
			Return Nothing
		End Function

		Public Property AlwaysDisabled() As Boolean Implements Binding.Type.IObject.AlwaysDisabled
			Get
				Return m_bAlwaysDisabled
			End Get
			Set(ByVal Value As Boolean)
				m_bAlwaysDisabled = Value
			End Set
		End Property
	End Class
End Namespace
