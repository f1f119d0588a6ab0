Imports System.Xml

Namespace Global.Welvoto.ConnectWorkspace

''' <summary>
''' Reads the server connection properties of a connection element: SERVER, DATABASE, INSTANCE,
''' USER, VERSION and PASSWORD, each an attribute named by the key in lower case (server,
''' database, ...). A missing one throws, so that the caller builds the property set from the
''' attributes that are there.
''' </summary>
Public Class clsConnect

    Private Shared ReadOnly m_instance As New clsConnect

    Public Shared ReadOnly Property Instance() As clsConnect
        Get
            Return m_instance
        End Get
    End Property

    Public Function GetKeyValuePropertySetConnect(ByVal connectionElement As XmlElement) As Dictionary(Of String, String)
        Dim pConnect As New Dictionary(Of String, String)
        For Each key As String In New String() {"SERVER", "DATABASE", "INSTANCE", "USER", "VERSION", "PASSWORD"}
            If Not connectionElement.HasAttribute(key.ToLower()) Then Throw New ArgumentException("Propriété de connexion '" & key & "' absente de '" & connectionElement.Name & "'")
            pConnect(key) = connectionElement.GetAttribute(key.ToLower())
        Next
        Return pConnect
    End Function
End Class

End Namespace
