' XmlElement that carries a line number and position, implementing IXmlLineInfo so code walking
' the tree can report where an element came from. Both values start at 0 and change only through
' the Friend SetLineInfo, which XmlLineInfoDocument calls while loading.
Imports System.Xml

Namespace API

Public Class XmlLineInfoElement
    Inherits XmlElement
    Implements IXmlLineInfo

#Region "Declarations"

    Private m_lineNumber As Integer = 0
    Private m_linePosition As Integer = 0

#End Region

#Region "Constructeur"

    Friend Sub New(ByVal prefix As String, ByVal localName As String, ByVal namespaceURI As String, ByVal doc As XmlDocument)

        MyBase.New(prefix, localName, namespaceURI, doc)
    End Sub

#End Region

#Region "Interface IXmlLineInfo"

    Public ReadOnly Property LineNumber() As Integer Implements IXmlLineInfo.LineNumber

        Get
            Return m_lineNumber
        End Get
    End Property
    Public ReadOnly Property LinePosition() As Integer Implements IXmlLineInfo.LinePosition

        Get
            Return m_linePosition
        End Get
    End Property
    ''' <summary>
    ''' Returns True even when no position was recorded, so 0/0 is the only sign that an element was
    ''' created outside Load.
    ''' </summary>
    Public Function HasLineInfo() As Boolean Implements IXmlLineInfo.HasLineInfo

        Return True
    End Function

#End Region

#Region "Public Methods"

    Friend Sub SetLineInfo(ByVal lineNum As Integer, ByVal linePos As Integer)
        m_lineNumber = lineNum
        m_linePosition = linePos
    End Sub

#End Region

End Class

End Namespace
