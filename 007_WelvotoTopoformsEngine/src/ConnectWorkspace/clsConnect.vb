Imports System.Xml

Namespace Global.Welvoto.ConnectWorkspace

''' <summary>
''' Reads the server connection properties of a connection element: SERVER, DATABASE, INSTANCE,
''' USER, VERSION and PASSWORD, each written as a child element named by the key in lower case
''' (&lt;server&gt;, &lt;database&gt;, ...). A missing one throws, so that the caller uses the
''' element's attributes instead.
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
            Dim pNode As XmlNode = connectionElement.SelectSingleNode(key.ToLower())
            If pNode Is Nothing Then Throw New ArgumentException("Propriété de connexion '" & key & "' absente de '" & connectionElement.Name & "'")
            pConnect(key) = pNode.InnerText
        Next
        Return pConnect
    End Function
End Class

End Namespace
