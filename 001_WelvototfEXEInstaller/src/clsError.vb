''' <summary> 
''' The clsError class is used for exceptions
''' </summary>
Public Class clsError
    Inherits Exception
    'Begin MULTILINGUAL_SUPPORT 
    Private Const c_sStartSpace As String = "   '"
    Private Const c_sEndSpace As String = "'"
    Private Const c_sApplicationName As String = "Welvoto.Common"
    'End MULTILINGUAL_SUPPORT 
    Private m_msStyle As MsgBoxStyle
    ''' <summary>
    ''' Each clsError creates its own manager. The per-user settings file is read again on every
    ''' GetMsg or ShowMsg call.
    ''' </summary>
    Private gbl_pXmlDocManager As New XmlManagement.clsXmlDocMng
    '+
    '-
    '+
    ' The Class Constructor is the routine that carries out any initialization tasks that 
    ' need to be done before you can use the object.  Visual Basic calls the Class Constructor
    ' automatically when an instance of the class is created.
    ' A real advantage of creating our own subclass from Exception is that we can provide 
    ' another overloaded Constructor that makes it easy to throw a clsError without an 
    ' exception object like a COMException is thrown.
    ' "Inherits" below indicates that the subclass inherits from Exception and thus inherits
    ' all of the properties of an Exception like Message.  As long as we call MyBase, we
    ' don't have to do anything more to get access to them.  Since we pass along to MyBase
    ' just the parameter pExc, all that this subclass is doing is making it easy to throw
    ' exceptions when you don't already have one.
    ' The message can be written directly to the overloaded constructor or it can be specified
    ' by using a Resource String
    '+
    '-
    '''/// <overloads>
    '''/// The constructor for the clsError class
    '''/// </overloads>
    '''/// <param name="sMsg" type="String">The error message</param>
    Public Sub New(ByVal sMsg As String)
        ' IIf evaluates both of its arguments, so the resource lookup runs even when sMsg is
        ' given. A Nothing message is replaced by the resource text, but an empty string is kept
        ' as it is.
        Me.new(CType(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg), String), MsgBoxStyle.Exclamation)
    End Sub

    Public Sub New(ByVal sMsg As String, ByVal msStyle As MsgBoxStyle)
        Me.new(Nothing, _
                    CType(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg), String), _
                    msStyle)
    End Sub

    Public Sub New(ByVal pExc As Exception)
        ' Passing String.Empty rather than Nothing leaves Message empty. GetMsg then builds the
        ' text from the generic resource strings and the inner exception.
        Me.new(pExc, String.Empty, MsgBoxStyle.Exclamation)
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal msStyle As MsgBoxStyle)
        Me.new(pExc, String.Empty, msStyle)
    End Sub

    Public Sub New(ByVal pExc As Exception, ByVal sMsg As String)
        Me.new(pExc, _
                    CType(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg), String), _
                    MsgBoxStyle.Exclamation)
    End Sub


    Public Sub New(ByVal pExc As Exception, ByVal sMsg As String, ByVal msStyle As MsgBoxStyle)
        ' Every overload ends here. This is the only place the base Message and InnerException are
        ' set, and the only place m_msStyle is stored.
        MyBase.New(CType(IIf(sMsg Is Nothing, ResMan.GetString("ERR_EMPTY_MESSAGE"), sMsg), String), pExc)
        m_msStyle = msStyle
    End Sub

    '+
    '-
    '''/// <overloads>
    '''/// display error message
    '''/// </overloads>
    Public Sub ShowMsg()
        ' An empty title makes ShowMsg use the IDS_DIALOG_DEFAULT caption.
        Me.ShowMsg(String.Empty)
    End Sub

    Public Sub ShowMsg(ByVal sTitle As String)

        Dim pXmlDoc As System.Xml.XmlDocument = Nothing
        ' GetMsg runs outside the Try below. An exception it raises while reading or creating the
        ' settings file leaves ShowMsg without showing any box.
        Dim sMsg As String = Me.GetMsg
        Dim sWindowType As String

        Try
            ' Any failure while reading WindowType is ignored and the message box is still shown.
            pXmlDoc = gbl_pXmlDocManager.GetXmlDocForCurrentUser(ResMan.GetString("XML_ERROR_FILENAME"), c_sApplicationName)
            If Not pXmlDoc Is Nothing Then
                sWindowType = pXmlDoc.SelectSingleNode("/Error/Properties/Property[@key='WindowType']").Attributes("value").Value
            Else
                sWindowType = "0"
            End If

        Catch
            'Do Nothing
        End Try

        ' VB compares Nothing as equal to String.Empty, so a Nothing title also gets the default
        ' caption.
        If sTitle = String.Empty Then
            MsgBox(sMsg, m_msStyle, ResMan.GetString("IDS_DIALOG_DEFAULT"))
        Else
            MsgBox(sMsg, m_msStyle, sTitle)
        End If
    End Sub

    Public Function GetMsg() As String
        Dim pXmlDoc As System.Xml.XmlDocument = Nothing
        Dim sInnerExceptionDescription As String
        Dim sInnerExceptionStackTrace As String
        Dim sMessageType As String
        Dim sMsg As String

        ' Without an inner exception both parts stay empty, so the text is built only from Message
        ' or the generic resource strings.
        If InnerException Is Nothing Then
            sInnerExceptionDescription = String.Empty
            sInnerExceptionStackTrace = String.Empty
        ElseIf TypeOf InnerException Is System.Runtime.InteropServices.COMException Then
            ' A COM error gets its numeric code appended, for example a message "X" with code 5
            ' becomes "X (5)".
            sInnerExceptionDescription = _
                CType(InnerException, System.Runtime.InteropServices.COMException).Message & _
                " (" & CType(CType(InnerException, System.Runtime.InteropServices.COMException).ErrorCode, String) & ")"
            sInnerExceptionStackTrace = String.Empty
            ' An inner exception that was never thrown has no stack trace. It compares equal to
            ' String.Empty here, so no stack-trace section is appended.
            If Not InnerException.StackTrace = String.Empty Then
                sInnerExceptionStackTrace = _
                        sInnerExceptionStackTrace & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_STACKTRACE") & vbCrLf & c_sStartSpace & InnerException.StackTrace & c_sEndSpace
            End If

        Else
            sInnerExceptionDescription = InnerException.Message
            sInnerExceptionStackTrace = InnerException.StackTrace
        End If

        Try
            pXmlDoc = gbl_pXmlDocManager.GetXmlDocForCurrentUser(ResMan.GetString("XML_ERROR_FILENAME" _
                                                                                                     ), c_sApplicationName)
        Catch
            'Do Nothing
        End Try

        ' When no settings file can be read, a default one is written and sMessageType stays
        ' Nothing. This call then uses the short form under Case Else.
        If pXmlDoc Is Nothing Then
            CreateXmlErrorDoc()
        Else
            ' The file must contain a MessageType property with a value attribute. This read is
            ' outside any Try.
            sMessageType = pXmlDoc.SelectSingleNode("/Error/Properties/Property[@key='MessageType']").Attributes("value").Value
        End If

        ' "1" and "2" select the detailed text with a description and a history section. Every
        ' other value, including the "0" written by default, selects the short text.
        Select Case sMessageType
            Case "1", "2"
                If Message = String.Empty Then
                    If sInnerExceptionDescription <> String.Empty Or sInnerExceptionStackTrace <> String.Empty Then
                        sMsg = ResMan.GetString("IDS_GENERIC_MSG_FULL") & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") & vbCrLf & c_sStartSpace & sInnerExceptionDescription & c_sEndSpace & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") & vbCrLf & "   '" & sInnerExceptionStackTrace & c_sEndSpace
                    Else
                        sMsg = ResMan.GetString("IDS_GENERIC_MSG_EMPTY") & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE") & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE")
                    End If
                Else
                    If sInnerExceptionDescription <> String.Empty Or sInnerExceptionStackTrace <> String.Empty Then
                        sMsg = Message & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") & vbCrLf & c_sStartSpace & sInnerExceptionDescription & c_sEndSpace & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") & vbCrLf & "   '" & sInnerExceptionStackTrace & c_sEndSpace
                    Else
                        sMsg = Message & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE") & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_HISTORIQUE") & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_NO_VALUE")
                    End If
                End If
            ' In the short form, the inner exception appears only when Message is empty. A
            ' non-empty Message is returned alone.
            Case Else
                If Message = String.Empty Then
                    If sInnerExceptionDescription <> String.Empty Then
                        sMsg = ResMan.GetString("IDS_GENERIC_MSG_FULL") & vbCrLf & vbCrLf & ResMan.GetString("IDS_GENERIC_MSG_DESCRIPTION") & vbCrLf & c_sStartSpace & sInnerExceptionDescription & c_sEndSpace
                    Else
                        sMsg = ResMan.GetString("IDS_GENERIC_MSG_EMPTY")
                    End If
                Else
                    sMsg = Message
                End If
        End Select


        Return sMsg

    End Function

    '+
    '-
    Private Sub CreateXmlErrorDoc()
        ' The default file holds MessageType and WindowType, both set to "0". Any other keys must
        ' be added here to exist after a first run.
        Try
            Dim pXmlDeclar As System.Xml.XmlDeclaration
            Dim pXmlDoc As New Xml.XmlDocument
            Dim pXmlNode As Xml.XmlNode
            Dim pXmlElmt As Xml.XmlElement
            Dim pXmlAttrib As Xml.XmlAttribute

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            'Ajout de l'entête: <?xml version="1.0" encoding="utf-8" ?>
            pXmlDeclar = pXmlDoc.CreateXmlDeclaration("1.0", "utf-8", Nothing)
            pXmlDoc.AppendChild(pXmlDeclar)

            'Création du noeud racine <Error>
            pXmlElmt = pXmlDoc.CreateElement("Error")
            pXmlDoc.AppendChild(pXmlElmt)

            '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            'Création du noeud <Properties>
            pXmlElmt = pXmlDoc.CreateElement("Properties")
            pXmlDoc.SelectSingleNode("/Error").AppendChild(pXmlElmt)


            '-------------------
            'Création du noeud <Property key="MessageType" value="0">
            pXmlNode = pXmlDoc.SelectSingleNode("/Error/Properties")

            pXmlElmt = pXmlDoc.CreateElement("Property")

            pXmlAttrib = pXmlDoc.CreateAttribute("key")
            pXmlAttrib.Value = "MessageType"
            pXmlElmt.Attributes.Append(pXmlAttrib)

            pXmlAttrib = pXmlDoc.CreateAttribute("value")
            pXmlAttrib.Value = "0"
            pXmlElmt.Attributes.Append(pXmlAttrib)

            pXmlNode.AppendChild(pXmlElmt)


            '-------------------
            'Création du noeud <Property key="WindowType" value="0">
            pXmlElmt = pXmlDoc.CreateElement("Property")

            pXmlAttrib = pXmlDoc.CreateAttribute("key")
            pXmlAttrib.Value = "WindowType"
            pXmlElmt.Attributes.Append(pXmlAttrib)

            pXmlAttrib = pXmlDoc.CreateAttribute("value")
            pXmlAttrib.Value = "0"
            pXmlElmt.Attributes.Append(pXmlAttrib)

            pXmlNode.AppendChild(pXmlElmt)

            ' The document is only saved here. The values used by the current GetMsg call are not
            ' re-read from it.
            gbl_pXmlDocManager.CreateInCurrentUser(pXmlDoc, ResMan.GetString("XML_ERROR_FILENAME"), c_sApplicationName)
        Catch pErr As clsError
            ' An existing clsError is rethrown as is, so it is not wrapped a second time by the
            ' handler below.
            Throw pErr
        Catch pExc As Exception
            Throw New clsError(pExc)
        End Try
    End Sub
End Class
