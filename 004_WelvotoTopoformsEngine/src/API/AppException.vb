' An exception that carries a message-box icon and, optionally, the XML element where a problem
' was found, and that formats itself as text for the user. Every constructor chains down to the
' (Exception, String, MessageBoxIcon) overload, which alone calls the base constructor and stores
' the icon; the overloads that take an element assign it after that chain returns. GetMsg builds
' the text from Message, the inner exception and GetXmlMessage, with the amount of detail set by
' App.ErrorMessageType. ShowMsg passes that text to App.InfoMsgBox, and AppSenderException adds
' only a constructor.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace API

Public Class AppException
    Inherits System.Exception

    ''' <summary>
    ''' These wrap the inner message and stack trace in GetMsg: three spaces and an opening quote
    ''' before, a closing quote after.
    ''' </summary>
    Private Const c_sStartSpace As String = "   '"
    Private Const c_sEndSpace As String = "'"

    ''' <summary>
    ''' Set on every constructor path, Exclamation unless given; it can be changed through MsIcon
    ''' before ShowMsg is called.
    ''' </summary>
    Private m_msIcon As System.Windows.Forms.MessageBoxIcon
    ''' <summary>
    ''' Stays Nothing unless an element overload was used, in which case GetXmlMessage adds no
    ''' location line.
    ''' </summary>
    Private m_pXmlElement As System.Xml.XmlElement

    Public Sub New(ByVal sMsg As String)
        Me.New(CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), MessageBoxIcon.Exclamation)
    End Sub

    Public Sub New(ByVal sMsg As String, ByVal msIcon As System.Windows.Forms.MessageBoxIcon)
        ' Nothing is passed for both the inner exception and the element, so the four-argument
        ' overload stores Nothing in m_pXmlElement.
        Me.New(Nothing, CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), Nothing, msIcon)
    End Sub

    Public Sub New(ByVal sMsg As String, ByVal pXmlElement As System.Xml.XmlElement)
        Me.New(CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), MessageBoxIcon.Exclamation)
        ' The element is assigned only after the chained call returns, because the chained
        ' overload has no element parameter.
        m_pXmlElement = pXmlElement
    End Sub

    Public Sub New(ByVal pExc As Exception)
        ' An empty message, not Nothing, is passed, so no resource text is substituted and GetMsg
        ' uses the generic heading.
        Me.New(pExc, String.Empty, MessageBoxIcon.Exclamation)
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal msIcon As System.Windows.Forms.MessageBoxIcon)
        Me.New(pExc, String.Empty, msIcon)
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal sMsg As String)
        Me.New(pExc, CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), MessageBoxIcon.Exclamation)
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal sMsg As String, ByVal msIcon As System.Windows.Forms.MessageBoxIcon)
        ' The Nothing check is repeated here because this is the only constructor that reaches the
        ' base class, so direct callers get the same substitution.
        MyBase.New(CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), pExc)
        m_msIcon = msIcon
    End Sub

    Public Sub New(ByVal sMsg As String, ByVal pXmlElement As System.Xml.XmlElement, ByVal msIcon As System.Windows.Forms.MessageBoxIcon)
        Me.New(CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), msIcon)
        m_pXmlElement = pXmlElement
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal sMsg As String, ByVal pXmlElement As System.Xml.XmlElement)
        Me.New(pExc, CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), MessageBoxIcon.Exclamation)
        m_pXmlElement = pXmlElement
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal sMsg As String, ByVal pXmlElement As System.Xml.XmlElement, ByVal msIcon As System.Windows.Forms.MessageBoxIcon)
        Me.New(pExc, CStr(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg)), msIcon)
        m_pXmlElement = pXmlElement
    End Sub

    ''' <summary>
    ''' ECRITICAL selects the Error icon and any other level selects Exclamation. Source and HResult
    ''' are set after the chained call because no other overload accepts them.
    ''' </summary>
    Public Sub New(ByVal sMsg As String, ByVal sSource As String, ByVal pXmlElement As System.Xml.XmlElement, ByVal nErrNumber As Integer, ByVal sErrDescription As String, ByVal eLevel As ErrorLevel)
        ' The Err number and description of an On Error handler become the inner exception.
        Me.New(New Exception(sErrDescription), sMsg, pXmlElement, CType(IIf(eLevel = ErrorLevel.ECRITICAL, MessageBoxIcon.Error, MessageBoxIcon.Exclamation), MessageBoxIcon))
        Me.Source = sSource
        Me.HResult = nErrNumber
    End Sub

    Public Property MsIcon() As MessageBoxIcon
        Get
            Return m_msIcon
        End Get
        Set(ByVal value As MessageBoxIcon)
            m_msIcon = value
        End Set
    End Property

    Public ReadOnly Property XmlElement() As System.Xml.XmlElement
        Get
            Return m_pXmlElement
        End Get
    End Property

    Public Sub ShowMsg()
        ShowMsg(String.Empty)
    End Sub

    ' Show a message for user
    ' When sTitle is Empty or Nothing then App.ProductNameExtended is taken for Msg Title
    Public Sub ShowMsg(ByVal sTitle As String)
        Dim sMsg As String = GetMsg()

        If sTitle = String.Empty Then
            sTitle = App.GetProductNameExtended
            ' Both branches show the same OK dialog with the stored icon and the first button as
            ' default; only the title differs.
            App.InfoMsgBox.Show(sMsg, sTitle, MessageBoxButtons.OK, m_msIcon, MessageBoxDefaultButton.Button1)
        Else
            App.InfoMsgBox.Show(sMsg, sTitle, MessageBoxButtons.OK, m_msIcon, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    ''' <summary>
    ''' The result has one of four shapes. App.ErrorMessageType 1 or 2 gives detailed text, and any
    ''' other value gives short text. Within each, an empty Message is replaced by a generic
    ''' heading, and empty inner details are either replaced or left out.
    ''' </summary>
    Public Function GetMsg() As String
        Dim sMsgInner As String
        Dim sTraceInner As String

        ' With no inner exception both parts stay empty, which selects the NO_VALUE sections or
        ' the short forms.
        If InnerException Is Nothing Then
            sMsgInner = String.Empty
            sTraceInner = String.Empty
        Else
            ' For a COM exception the error code is appended, so message "Failed" with code -1
            ' becomes "Failed (-1)". Its stack trace is wrapped with the stack-trace heading and
            ' quote markers, which end up inside the HISTORIQUE section.
            If TypeOf InnerException Is COMException Then
                Dim ce As COMException

                ce = InnerException
                sMsgInner = ce.Message & " (" & ce.ErrorCode & ")"
                sTraceInner = String.Empty

                If InnerException.StackTrace <> String.Empty Then
                    sTraceInner += vbCrLf + vbCrLf + ResMan.GetString("IDS_GENERIC_MSG_STACKTRACE") + vbCrLf + c_sStartSpace + InnerException.StackTrace + c_sEndSpace
                End If
            Else
                sMsgInner = InnerException.Message
                ' StackTrace is Nothing for an exception that was never thrown, such as the one
                ' built in the error-number constructor. VB comparisons and string concatenation
                ' treat Nothing as empty.
                sTraceInner = InnerException.StackTrace
            End If
        End If

        Select Case App.ErrorMessageType
            ' The detailed modes always output DESCRIPTION and HISTORIQUE sections and fill both
            ' with NO_VALUE when the inner message and trace are empty.
            Case 1, 2
                If Message = String.Empty Then
                    If sMsgInner <> String.Empty Or sTraceInner <> String.Empty Then
                        Return ResMan.GetString("IDS_GENERIC_MSG_FULL") + vbCrLf + _
                               GetXmlMessage() + _
                               ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") + vbCrLf + c_sStartSpace + _
                               sMsgInner + c_sEndSpace + vbCrLf + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") + vbCrLf + c_sStartSpace + _
                               sTraceInner + c_sEndSpace
                    Else
                        Return ResMan.GetString("IDS_GENERIC_MSG_EMPTY") + vbCrLf + _
                               GetXmlMessage() + _
                               ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE") + vbCrLf + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE")
                    End If
                Else
                    If sMsgInner <> String.Empty Or sTraceInner <> String.Empty Then
                        Return Message + vbCrLf + _
                               GetXmlMessage() + _
                               ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") + vbCrLf + c_sStartSpace + _
                               sMsgInner + c_sEndSpace + vbCrLf + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") + vbCrLf + c_sStartSpace + _
                               sTraceInner + c_sEndSpace
                    Else
                        Return Message + vbCrLf + _
                               GetXmlMessage() + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE") + vbCrLf + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") + vbCrLf + _
                               ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE")
                    End If
                End If
            ' The short modes never show a stack trace and add DESCRIPTION only when there is an
            ' inner message. For example, Message "Save failed" with inner "Disk full" gives "Save
            ' failed", the XML line if any, DESCRIPTION, then "   'Disk full'".
            Case Else
                If Message = String.Empty Then
                    If sMsgInner <> String.Empty Then
                        Return ResMan.GetString("IDS_GENERIC_MSG_FULL") + vbCrLf + _
                               GetXmlMessage() + _
                               ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") + vbCrLf + c_sStartSpace + _
                               sMsgInner + c_sEndSpace
                    Else
                        Return ResMan.GetString("IDS_GENERIC_MSG_EMPTY") + vbCrLf + GetXmlMessage()
                    End If
                Else
                    If sMsgInner <> String.Empty Then
                        Return Message + vbCrLf + _
                               GetXmlMessage() + _
                               ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") + vbCrLf + c_sStartSpace + _
                               sMsgInner + c_sEndSpace
                    Else
                        Return Message + vbCrLf + GetXmlMessage()
                    End If
                End If
        End Select
    End Function

    ''' <summary>
    ''' Returns an empty string unless the element implements IXmlLineInfo and has line information.
    ''' The file name comes from DocName, or from BaseURI when DocName is empty, and the line ends
    ''' with CRLF so the next section can follow it directly.
    ''' </summary>
    Private Function GetXmlMessage() As String
        Dim sFileName As String = String.Empty
        Dim sMsg As String = String.Empty

        If Not m_pXmlElement Is Nothing Then
            If TypeOf m_pXmlElement Is System.Xml.IXmlLineInfo Then
                ' This requires the owner document to be an XmlLineInfoDocument, because the
                ' implicit conversion fails for any other document type.
                Dim xmlDoc As XmlLineInfoDocument = m_pXmlElement.OwnerDocument
                If xmlDoc.DocName <> String.Empty Then
                    sFileName = xmlDoc.DocName
                Else
                    sFileName = m_pXmlElement.BaseURI
                End If
                Dim xline As System.Xml.IXmlLineInfo = m_pXmlElement
                If Not xline Is Nothing AndAlso xline.HasLineInfo Then
                    sMsg = "   XML File : " & sFileName & " ( line : " & xline.LineNumber.ToString & " / pos : " & xline.LinePosition.ToString & " )" + vbCrLf
                End If
            End If
        End If
        Return sMsg
    End Function
End Class

' Own exception class for Senders Apps
Public Class AppSenderException
    Inherits AppException

    ''' <summary>
    ''' Chains to the (message, element) overload, so the icon is Exclamation and there is no inner
    ''' exception.
    ''' </summary>
    Public Sub New(ByVal sMsg As String, ByVal pXmlElement As System.Xml.XmlElement)
        MyBase.New(sMsg, pXmlElement)
    End Sub
End Class

End Namespace
