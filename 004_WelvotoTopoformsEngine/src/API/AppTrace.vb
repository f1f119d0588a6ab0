' Writes a Unicode trace log. The constructor overwrites the file and writes a banner, Write fills
' %0, %1… placeholders and logs the message with exception and XML-location details according to
' App.ErrorMessageType, and Close writes a closing banner. When the file name is empty or opening
' fails, the writer is Nothing and every write does nothing. Write also sets App.HasTraced.
Imports System.IO

Namespace API

Public Class AppTrace
    Private m_pStreamWriter As StreamWriter

    Public Sub New(ByVal Title As String, ByVal LogFilename As String)
        If LogFilename <> String.Empty Then
            Try
                ' False means any existing file is overwritten, not appended to.
                m_pStreamWriter = New IO.StreamWriter(LogFilename, False, System.Text.Encoding.Unicode)
                Title = "** " & Title & " - " & Date.Now.ToString("dd.MM.yyyy HH:mm:ss") & " "
                ' Pads the banner with asterisks to 120 characters. For example, title "Run" gives
                ' a 29-character prefix followed by 91 asterisks; a prefix longer than 120 gets no
                ' padding.
                m_pStreamWriter.WriteLine(Title & New String("*"c, CInt(IIf(Title.Length > 120, 0, 120 - Title.Length))))
                m_pStreamWriter.AutoFlush = True
            Catch exc As Exception
                ' The failure is swallowed, so tracing just stays off and LogWrite returns early.
                m_pStreamWriter = Nothing
            End Try
        End If
    End Sub

    Public Sub Close()
        If Not m_pStreamWriter Is Nothing Then
            Dim str As String

            str = "** " & Date.Now.ToString("dd.MM.yyyy HH:mm:ss") & " "
            ' The prefix here is 23 characters, so the closing line gets 97 asterisks.
            m_pStreamWriter.WriteLine(str & New String("*"c, CInt(IIf(str.Length > 120, 0, 120 - str.Length))))
            m_pStreamWriter.Close()
        End If
    End Sub

    Public Sub Write(ByVal Message As String)
        ' Passing Nothing for the ParamArray makes list Nothing, so the placeholder loop is
        ' skipped.
        Write(Message, Nothing, Nothing, Nothing)
    End Sub

    Public Sub Write(ByVal Message As String, ByVal exc As Exception)
        Write(Message, exc, Nothing, Nothing)
    End Sub

    Public Sub Write(ByVal Message As String, ByVal exc As Exception, ByVal pXMLElement As System.Xml.XmlElement, ByVal ParamArray list() As String)
        If Not list Is Nothing Then
            Dim i As Integer

            ' Placeholders are replaced in ascending index order. For example, "Load %0 at %1"
            ' with ("a.xml", "3") becomes "Load a.xml at 3".
            For i = 0 To list.Length - 1
                Message = Message.Replace("%" & i.ToString, list(i))
            Next
        End If

        Select Case App.ErrorMessageType
            Case 1, 2               ' trace détaillé avec détail de stackTrace & Exception
                LogWrite(Message, exc, pXMLElement, True)
                App.HasTraced = True
            Case Else               ' trace court avec informations essentielles (devient implicitement le cas 0)
                LogWrite(Message, exc, pXMLElement, False)
                ' In short mode, HasTraced is set only when the message contains none of INFORM,
                ' WARN or DEBUG, and the check is case-sensitive; detailed mode always sets it.
                If Not (Message.Contains("INFORM") Or Message.Contains("WARN") Or Message.Contains("DEBUG")) Then
                    App.HasTraced = True
                End If
        End Select
    End Sub

    ''' <summary>
    ''' In short mode the exception is ignored completely. The XML location line uses the same
    ''' format as AppException's, without the trailing CRLF.
    ''' </summary>
    Private Sub LogWrite(ByVal Message As String, ByVal exc As Exception, ByVal pXMLElement As System.Xml.XmlElement, ByVal Stack As Boolean)
        'impossible d'écrire vers un flux non valide
        If m_pStreamWriter Is Nothing Then
            Return
        ElseIf m_pStreamWriter.BaseStream Is Nothing Then
            ' After Close, BaseStream is Nothing, so later writes are skipped here.
            Return
        End If

        m_pStreamWriter.WriteLine(Message)

        If Not exc Is Nothing Then
            If Stack Then
                m_pStreamWriter.WriteLine("   Err: " & exc.Message)
                m_pStreamWriter.WriteLine(exc.StackTrace)
            End If
        End If
        If Not pXMLElement Is Nothing Then
            If TypeOf pXMLElement Is System.Xml.IXmlLineInfo Then
                Dim sFileName As String

                Dim xmlDoc As XmlLineInfoDocument = pXMLElement.OwnerDocument
                If xmlDoc.DocName <> String.Empty Then
                    sFileName = xmlDoc.DocName
                Else
                    sFileName = pXMLElement.BaseURI
                End If
                Dim xline As System.Xml.IXmlLineInfo = pXMLElement
                If Not xline Is Nothing AndAlso xline.HasLineInfo Then
                    m_pStreamWriter.WriteLine("   XML File : " & sFileName & " ( line : " & xline.LineNumber.ToString & " / pos : " & xline.LinePosition.ToString & " )")
                End If
            End If
        End If
        m_pStreamWriter.Flush()
    End Sub

End Class

End Namespace
