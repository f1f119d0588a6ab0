' Forwards data-binding calls to a list of receivers named by identifier, while acting as a
' receiver itself. Create stores the parent and element, then reads each child element's
' receiver_identifier into the inherited string list. Each receiver method walks that list in
' order and resolves every name through the shared DataReceiverCollection registry at call time.
' Names not registered yet are skipped, and the call is relayed to the rest. UpdateRow, DeleteRow
' and GetInfoRow pass a ByRef flag along the chain, so one receiver can stop the others.
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Collection
Imports System.Xml

''' <summary>
''' Each string in the collection is one receiver identifier; duplicates are kept, so a name listed
''' twice receives every call twice.
''' </summary>
Public Class DataSender
	Inherits System.Collections.Specialized.StringCollection
	Implements IDataReceiver

	Protected m_pParent As IObject
	Protected m_pXmlElement As XmlElement
	Protected m_pAttributes As New System.Collections.Hashtable

#Region "IObject"

	Public Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement) Implements IObject.Create

		' Both fields must be set before CreateReceiverCollection, which reads m_pXmlElement and
		' does nothing when it is Nothing.
		m_pParent = Parent
		m_pXmlElement = XMLElement

		CreateReceiverCollection()

	End Sub

	Public Sub Destroy() Implements IObject.Destroy

	End Sub

	Public ReadOnly Property Identifier() As String Implements IObject.Identifier
		Get
			Return String.Empty
		End Get
	End Property

	Public ReadOnly Property Attribute(ByVal Name As String, Optional ByVal [default] As Object = Nothing) As Object Implements IObject.Attribute
		Get
			' Any failure in the lookup, such as a Nothing name that Hashtable rejects, also
			' yields the default.
			Try
				If m_pAttributes.Contains(Name) = False Then Return [default]
				Return m_pAttributes.Item(Name)
			Catch
				Return [default]
			End Try
		End Get
	End Property

	Public ReadOnly Property Workspace() As IWorkspace Implements IDataObject.Workspace
		Get

			' A workspace comes only from a parent that is itself an IDataObject; any other parent
			' gives Nothing.
			If m_pParent Is Nothing Then Return Nothing

			If TypeOf m_pParent Is IDataObject Then
				Return CType(m_pParent, IDataObject).Workspace
			End If

			Return Nothing

		End Get
	End Property

#End Region

#Region " IDataReceiver"

	Public Function BindData(ByVal pRows() As IRow, Optional ByVal Behaviour As String = "") As Object Implements IDataReceiver.BindData

		' Unlike the other relays, which do nothing on an empty list, BindData treats a sender
		' with no receivers as a configuration error and throws.
		If (Me.Count = 0) Then
			Throw New AppSenderException(ResMan.GetString("ERR_NO_DATASENDER"), m_pXmlElement)
		End If

		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver

		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.BindData(pRows, Behaviour)
		Next

	End Function

	Public Function BindNewData(ByVal pRows() As IRow) As Object Implements IDataReceiver.BindNewData

		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver

		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If Not pDataReceiver Is Nothing Then
				pDataReceiver.BindNewData(pRows)
			End If
			' When a single row is bound and it is Detached after this step, the remaining
			' receivers are skipped; pRows(0) must be a DataRow here, or the cast throws.
			If pRows.Length = 1 Then
				If CType(pRows(0), System.Data.DataRow).RowState = System.Data.DataRowState.Detached Then
					Exit For
				End If
			End If
		Next

	End Function

	Public Sub UnbindData(ByVal pRows() As IRow, ByVal eTransaction As transactionAction) Implements IDataReceiver.UnbindData

		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver

		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.UnbindData(pRows, eTransaction)
		Next

	End Sub

	Public Sub UpdateRow(ByRef cancel As Boolean) Implements IDataReceiver.UpdateRow
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me

			' The flag is checked before each receiver, so if the second of three receivers sets
			' cancel, the third is never called; a cancel already True on entry calls none.
			If cancel Then Exit For

			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.UpdateRow(cancel)
		Next
	End Sub

	Public Sub UndoRow() Implements IDataReceiver.UndoRow
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.UndoRow()
		Next
	End Sub

	Public Sub AddRow() Implements IDataReceiver.AddRow
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.AddRow()
		Next
	End Sub

	Public Sub CopyRow(ByVal pRowToCopy As IRow) Implements IDataReceiver.CopyRow
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.CopyRow(pRowToCopy)
		Next
	End Sub

	Public Sub DeleteRow(ByRef cancel As Boolean) Implements IDataReceiver.DeleteRow
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me

			' Same stop rule as UpdateRow: once a receiver sets cancel, later receivers are not
			' asked to delete.
			If cancel = True Then
				Exit For
			End If

			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.DeleteRow(cancel)
		Next
	End Sub

	Public Sub RefreshRow() Implements IDataReceiver.RefreshRow
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.RefreshRow()
		Next
	End Sub

	Public Function GetInfoRow(ByVal name As String, ByRef propagate As Boolean, ByVal ParamArray params() As Object) As Object Implements IDataReceiver.GetInfoRow

		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		Dim pResult As Object = Nothing
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			' Checked only after the name resolves. A propagate already False on entry returns
			' Nothing, and once a receiver clears it the loop stops with that receiver's result:
			' with receivers A and B, if A sets propagate False, B is skipped and A's value is
			' returned.
			If propagate = False Then Exit For
			pResult = pDataReceiver.GetInfoRow(name, propagate, params)
		Next

		' When several receivers run with propagate left True, only the last one's result is
		' returned.
		Return pResult
	End Function

	Public Sub Locate() Implements IDataReceiver.Locate
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.Locate()
		Next
	End Sub

	Public Sub AddToSelection() Implements IDataReceiver.AddToSelection
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.AddToSelection()
		Next
	End Sub

	Public Sub SetRelated(ByVal relatedRow As IRow) Implements IDataReceiver.SetRelated
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			pDataReceiver.SetRelated(relatedRow)
		Next
	End Sub

	Public Function GetBindedRows() As IRow() Implements IDataReceiver.GetBindedRows
		Dim receiverIdentifier As String
		Dim pDataReceiver As IDataReceiver
		For Each receiverIdentifier In Me
			pDataReceiver = DataReceiverCollection.DataReceiver(receiverIdentifier)
			If pDataReceiver Is Nothing Then
				Continue For
			End If
			' Only the first receiver that resolves supplies the rows; the result is Nothing when
			' none resolves.
			Return pDataReceiver.GetBindedRows()
		Next
		Return Nothing
	End Function

#End Region

	'## PROTECTED

	Protected Sub CreateReceiverCollection()

		If m_pXmlElement Is Nothing Then Exit Sub

		Dim Item As XmlNode
		Dim pAPIXML As New Engine.API.XML(Nothing)
		Dim receiverIdentifier As String
		For Each Item In m_pXmlElement.ChildNodes
			' Comment, text and whitespace nodes are skipped, so only element children yield
			' identifiers.
			If Not Item.NodeType = XmlNodeType.Element Then
				Continue For
			End If
			pAPIXML.XMLElement = Item
			If pAPIXML.XMLElement Is Nothing Then
				Continue For
			End If
			receiverIdentifier = pAPIXML.LoadTag("receiver_identifier", "string", True, False, True, Nothing)
			' Identifiers are appended in document order, which is the order in which every relay
			' later calls the receivers.
			Me.Add(receiverIdentifier)
		Next
	End Sub

End Class
