' Keeps one registry of data receivers, keyed by identifier and shared by every instance. Create
' copies each entry it loaded into the registry, AddDataReceiver adds one directly, and
' DataReceiver returns the receiver that senders look up by name.
Imports Welvoto.Topoforms.Engine

Public Class DataReceiverCollection
	Inherits Welvoto.Topoforms.Engine.Collection.Hashtable

	Private Shared m_pDataReceivers As New Hashtable

	Public Sub New()
	End Sub

	Public Overrides Sub Create(ByVal Parent As IObject, ByVal XMLElement As System.Xml.XmlElement)

		MyBase.Create(Parent, XMLElement)

		Dim pDataReceiver As IObject
		Dim Item As DictionaryEntry
		For Each Item In Me

			pDataReceiver = Item.Value

			m_pDataReceivers.Item(pDataReceiver.Identifier) = pDataReceiver

		Next

	End Sub

	Public Overrides Sub Destroy()

		MyBase.Destroy()

	End Sub

	Public Shared ReadOnly Property DataReceiver(ByVal Identifier As String) As IDataReceiver
		Get

			Return m_pDataReceivers.Item(Identifier)

		End Get
	End Property

	Public Shared Sub AddDataReceiver(ByVal Identifier As String, ByVal pDataReceiver As IDataReceiver)

		' Returns without storing only when the identifier is empty and the receiver is Nothing;
		' otherwise an existing entry for the identifier is overwritten.
		If Identifier = String.Empty Then
			If pDataReceiver Is Nothing Then
				Exit Sub
			End If
		End If

		m_pDataReceivers.Item(Identifier) = pDataReceiver

	End Sub

End Class
