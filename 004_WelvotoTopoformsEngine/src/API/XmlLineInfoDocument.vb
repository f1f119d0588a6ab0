' XmlDocument whose elements record the line and position where they were read. Load holds the
' reader in a field during the base load, and CreateElement, which the base loader calls for each
' element, copies the reader's current position into the new XmlLineInfoElement.
Imports System.Xml

Namespace API

Public Class XmlLineInfoDocument
    Inherits XmlDocument

#Region "Declarations"

    ''' <summary>
    ''' Set only while Load runs and cleared in Finally, so elements created afterwards get no stale
    ''' position.
    ''' </summary>
    Private reader As XmlReader
    Private m_sDocName As String

#End Region

#Region "Constructeur"

    Public Sub New(ByVal docName As String)

        m_sDocName = docName
    End Sub

    Public Sub New()

    End Sub

#End Region

#Region "Overrides"

    Public ReadOnly Property DocName() As String
        Get
            Return m_sDocName
        End Get
    End Property

    Public Overrides Sub Load(ByVal reader As XmlReader)
        Me.reader = reader
        Try
            MyBase.Load(Me.reader)
        Finally
            Me.reader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Outside Load, lineInfo is Nothing and the element keeps 0/0.
    ''' </summary>
    Public Overrides Function CreateElement(ByVal prefix As String, ByVal localName As String, ByVal namespaceURI As String) As XmlElement

        Dim elem As New XmlLineInfoElement(prefix, localName, namespaceURI, Me)
        If elem.HasLineInfo Then
            ' The reader passed to Load must implement IXmlLineInfo, otherwise this cast throws.
            Dim lineInfo As IXmlLineInfo = CType(reader, IXmlLineInfo)
            If Not lineInfo Is Nothing Then
                elem.SetLineInfo(lineInfo.LineNumber, lineInfo.LinePosition)
            End If
        End If
        Return elem
    End Function

#End Region

End Class

End Namespace
