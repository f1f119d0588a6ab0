' A date picker bound to data rows, whose value can be empty through its check box. Create builds
' two optional helpers from referenced XML nodes: a data sender, and a row request that, when
' present, turns the first incoming row into the rows the picker keeps. DateValue maps between the
' picker and a row value, with DBNull standing for an unchecked box. The mouse and key overrides
' report check box toggles as value changes. Enabled, together with AlwaysDisabled, switches the
' control to its own painting in OnPaint.
Imports Welvoto.Topoforms.Engine.Binding
Imports Welvoto.Topoforms.Engine.Data
Imports System.Xml
Imports Welvoto.Topoforms.Engine.Tool
Imports Welvoto.Topoforms.Engine.API

Namespace Control
	<ToolboxBitmap(GetType(System.Windows.Forms.DateTimePicker))> Public Class DateTimePicker
		Inherits System.Windows.Forms.DateTimePicker
		Implements Control.IDateTimePicker

		Protected m_pParent As IObject
		Protected m_pXmlElement As XmlElement
		Protected m_pAttributes As New Hashtable
		Protected m_bAlwaysDisabled As Boolean = False
		''' <summary>
		''' Receiver created from data_sender_node with this picker as its parent; it stays Nothing
		''' when the node is absent or no instance results.
		''' </summary>
		Protected m_pDataSender As IDataReceiver = Nothing
		''' <summary>
		''' When set, the bind methods ask it for rows from the first incoming row instead of
		''' keeping the incoming array.
		''' </summary>
		Protected m_pRowRequest As IRowRequest
		''' <summary>
		''' What GetBindedRows hands out. Create starts it as a zero-length array.
		''' </summary>
		Protected m_pRows() As Data.IRow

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

			' Both nodes are optional; a missing one leaves its helper Nothing and the picker
			' works without it.
			CreateDataSender(CType(pXml.LoadReferenceTag("data_sender_node", False, False, True), XmlElement))
			CreateRequestRow(CType(pXml.LoadReferenceTag("request_row_node", False, False, True), XmlElement))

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
			' An empty array returns early without replacing m_pRows, so earlier rows stay bound.
			' Length is read first, so pRows must not be Nothing.
			If pRows.Length = 0 Then Return Nothing

			If Not m_pRowRequest Is Nothing Then
				' Only pRows(0) reaches the row request: with three rows passed in, GetRows sees
				' the first, and whatever it returns replaces m_pRows.
				m_pRows = m_pRowRequest.GetRows(pRows(0))
			Else
				m_pRows = pRows
			End If

			Return Nothing
		End Function

		Public Function BindNewData(ByVal pRows() As IRow) As Object Implements Binding.IDataReceiver.BindNewData
			' Same logic as BindData, for newly created rows.
			If pRows.Length = 0 Then Return Nothing

			If Not m_pRowRequest Is Nothing Then
				m_pRows = m_pRowRequest.GetRows(pRows(0))
			Else
				m_pRows = pRows
			End If

			Return Nothing
		End Function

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

		Public Function GetBindedRows() As Data.IRow() Implements Binding.IDataReceiver.GetBindedRows
			' Returns the stored array itself, the same instance the bind methods assigned.
			Return m_pRows
		End Function

		Public Property DateValue() As Object Implements IDateTimePicker.DateValue
			Get
				' Without a check box the result is always the picker's Value, never DBNull; with
				' one, an unchecked box reads as DBNull.
				If Not ShowCheckBox Then Return Me.Value
				If Me.Checked Then
					Return Me.Value
				Else
					Return DBNull.Value
				End If
			End Get
			Set(ByVal Value As Object)
				' The date shown is only a placeholder. Unchecking is what marks the value as
				' empty. Checked is set before Value, so the change Value notifies reads the
				' new state and the binding does not write the previous one into the row.
				If TypeOf Value Is DBNull Then
					Me.Checked = False
					Me.Value = Now
				ElseIf TypeOf Value Is Date Then
					Me.Checked = True
					Me.Value = CType(Value, Date)
				ElseIf Value = String.Empty Then
					Me.Checked = False
					Me.Value = Now
				Else
					' Any other value is converted. A string that is not a date, such as "abc",
					' throws, so the box ends unchecked and Value keeps its previous date.
					Try
						Me.Checked = True
						Me.Value = CType(Value, Date)
					Catch
						Me.Checked = False
					End Try
				End If
			End Set
		End Property

		Public Property AlwaysDisabled() As Boolean Implements Binding.Type.IObject.AlwaysDisabled
			Get
				Return m_bAlwaysDisabled
			End Get
			Set(ByVal Value As Boolean)
				m_bAlwaysDisabled = Value
			End Set
		End Property

		''' <summary>
		''' Overloads hides the base Enabled, so only calls made through this type run the setter.
		''' Enabling always turns UserPaint off; disabling turns it on only for an AlwaysDisabled
		''' picker, and otherwise leaves the style as it was.
		''' </summary>
		Public Overloads Property Enabled() As Boolean
			Get
				Return MyBase.Enabled
			End Get
			Set(ByVal Value As Boolean)
				If Value = True Then
					SetStyle(ControlStyles.UserPaint, False)
				ElseIf AlwaysDisabled Then
					SetStyle(ControlStyles.UserPaint, True)
				End If

				MyBase.Enabled = Value
			End Set
		End Property

		Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
			' A click on the check box changes Checked, which Mono's picker does not notify as a
			' change of value (the native control does), so the binding would not store it.
			Dim bChecked As Boolean = Me.Checked
			MyBase.OnMouseDown(e)
			If Me.Checked <> bChecked Then OnValueChanged(EventArgs.Empty)
		End Sub

		Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
			' Space on the focused check box changes Checked too, and is notified as the click is.
			Dim bChecked As Boolean = Me.Checked
			MyBase.OnKeyPress(e)
			If Me.Checked <> bChecked Then OnValueChanged(EventArgs.Empty)
		End Sub

		Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
			' After the base painting, fills the visible area with the application's disabled
			' background, then draws the text at the top left in the disabled foreground. An
			' unchecked picker draws an empty string, so it shows no date. Each brush is disposed
			' after use.
			MyBase.OnPaint(e)

			Dim pBrush As New SolidBrush(App.BackDisabledColor)
			e.Graphics.FillRectangle(pBrush, e.Graphics.VisibleClipBounds)
			pBrush.Dispose()

			pBrush = New SolidBrush(App.ForeDisabledColor)
			If Me.Checked = False Then
				e.Graphics.DrawString("", Me.Font, pBrush, 0, 0)
			Else
				e.Graphics.DrawString(Me.Text, Me.Font, pBrush, 0, 0)
			End If
			pBrush.Dispose()
		End Sub

		''' <summary>
		''' CreateInstance receives the node's assembly_name and class_name keys. The resulting
		''' receiver is then created with this picker as parent and the same node.
		''' </summary>
		Protected Sub CreateDataSender(ByVal pXMLElement As XmlElement)
			If pXMLElement Is Nothing Then Exit Sub

			Dim pXML As New API.XML(pXMLElement)
			m_pDataSender = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), Binding.IDataReceiver)
			If Not m_pDataSender Is Nothing Then
				m_pDataSender.Create(Me, pXMLElement)
			End If
		End Sub

		''' <summary>
		''' Same pattern as CreateDataSender, producing the row request that BindData consults.
		''' </summary>
		Protected Sub CreateRequestRow(ByVal pXMLElement As XmlElement)
			If pXMLElement Is Nothing Then Exit Sub

			Dim pXML As New API.XML(pXMLElement)
			m_pRowRequest = CType(pXML.CreateInstance("assembly_name", "class_name", Nothing), IRowRequest)
			If Not m_pRowRequest Is Nothing Then
				m_pRowRequest.Create(Me, pXMLElement)
			End If
		End Sub
	End Class
End Namespace
