Imports System.ComponentModel
Imports System.Xml
Imports DocumentFormat.OpenXml.Packaging
Imports Welvoto.Topoforms.Engine.Data
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml

Namespace Control

    ''' <summary>
    ''' In CreateDocument mode, merges the first bound row into template.docx through template.xslt,
    ''' saves the result under WordSavePath and opens it with the system handler.
    ''' </summary>
    <ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
    Public Class DocumentWordButton
        Inherits Button

        Public Sub New()

        End Sub

#Region "EnumType"

        Public Enum BehaviourType As Int32
            None = 0
            CreateDocument = 1
        End Enum

#End Region

#Region "Properties"

        ''' <summary>
        ''' Shadows the base property but stores its value in the base field by number. Keep None=0
        ''' and CreateDocument=1 matching the intended members of Button.BehaviourType.
        ''' </summary>
        <Category("TopoForms"), Description("Behaviour")> _
        Public Shadows Property Behaviour() As BehaviourType
            Get
                Return CType(MyBase.m_behaviour, BehaviourType)
            End Get
            Set(ByVal value As BehaviourType)
                MyBase.m_behaviour = CType(value, Button.BehaviourType)
            End Set
        End Property

        Dim m_sWordTemplatePath As String
        <Description("WordTemplatePath"), Category("TopoForms")> Public Property WordTemplatePath() As String
            Get
                Return m_sWordTemplatePath
            End Get
            Set(ByVal Value As String)
                m_sWordTemplatePath = Value
            End Set
        End Property

        Dim m_sWordSavePath As String
        <Description("WordSavePath"), Category("TopoForms")> Public Property WordSavePath() As String
            Get
                Return m_sWordSavePath
            End Get
            Set(ByVal Value As String)
                m_sWordSavePath = Value
            End Set
        End Property

        Dim m_sWordFileName As String
        <Description("WordFileName"), Category("TopoForms")> Public Property WordFileName() As String
            Get
                Return m_sWordFileName
            End Get
            Set(ByVal Value As String)
                m_sWordFileName = Value
            End Set
        End Property

#End Region

        Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
            ' The wait cursor is restored in Finally even on error. AppException messages are
            ' shown as they are, and any other exception is wrapped in a generic message.
            Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Try
                Select Case Behaviour
                    Case BehaviourType.CreateDocument
                        CreateDocument()
                End Select
            Catch ex As API.AppException
                ex.ShowMsg()
            Catch ex As Exception
                ' Envoyr un message d'erreur à l'utilisateur
                Dim _ex As New API.AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
                _ex.ShowMsg()
            Finally
                Windows.Forms.Cursor.Current = Cursors.Default
            End Try
        End Sub

        Private Sub CreateDocument()

            ' With no bound rows the click does nothing and shows no message.
            If m_pRows Is Nothing OrElse m_pRows.Length = 0 Then Exit Sub

            ' 1. Vérifier que l'ensemble des services sont là pour créer le document Word

            Try

                ' In Visual Basic, Nothing = String.Empty is True, so an unset property is
                ' rejected here too.
                If WordTemplatePath = String.Empty Then Throw New API.AppException("Le répertoire contenant les templates pour générer le fichier Word n'est pas défini.")

                ' For example, WordTemplatePath "Invoice" gives
                ' <workspace>Thematics\<thematic>\Configuration\Invoice\. The trailing backslash
                ' lets the template file names be appended directly.
                Dim _templatePath As String = App.GetTopoFormsWorkspacePath() & "Thematics\" & App.ThematicName & "\Configuration\" & WordTemplatePath & "\"
                If Not IO.Directory.Exists(_templatePath) Then Throw New API.AppException("Le répertoire " & _templatePath & " contenant les templates pour générer le document Word n'existe pas.")

                ' Vérifier que le nom du répertoire à sauvegarder est défini.
                If WordSavePath = String.Empty Then Throw New API.AppException("Le répertoire contenant les documents Word générés n'est pas défini.")

                ' Créer le répertoire s'il n'existe pas.
                If Not IO.Directory.Exists(WordSavePath) Then IO.Directory.CreateDirectory(WordSavePath) : App.InfoMsgBox.Show("Le document sera sauvegardé dans le répertoire " & WordSavePath, "Création du fichier Word", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)

                ' Vérifier que le template avec le template expexté du document Word existe bien.
                Dim _templatePathXslt As String = _templatePath & "template.xslt"
                If Not IO.File.Exists(_templatePathXslt) Then Throw New API.AppException("Le fichier " & _templatePathXslt & " n'existe pas.")
                Dim _templatePathDocx As String = _templatePath & "template.docx"
                If Not IO.File.Exists(_templatePathDocx) Then Throw New API.AppException("Le fichier " & _templatePathDocx & " n'existe pas.")

                ' Créer les données XML sources
                Dim _pdfBuild As New PDFBuild
                ' Génerer le fichier data.xml dans le dossier de sortie
                Dim _dataXmlFullPath As String = WordSavePath & "\data.xml"
                ' The transform reads data.xml from this path, so the file must be written before
                ' the transform runs.
                Dim _strDataXML As String = _pdfBuild.CreateXmlData(m_pRows(0), String.Empty, Nothing, _dataXmlFullPath)
                ' On passe toujours la première row
                ' 2. Créer le document Word

                ' Définir le nom de sauvegarde du document Word
                Dim _wordFullName As String = String.Empty
                ' Without WordFileName the name comes from the template path. Otherwise
                ' WordFileName is resolved against the first row before the report id is taken.
                ' The same name twice replaces the earlier document.
                If WordFileName = String.Empty Then
                    _wordFullName = WordSavePath & "\" & _pdfBuild.GetReportId(WordTemplatePath) & ".docx"
                Else
                    Dim _strWhereClause As String = Data.UpdateWhereClause(m_pRows(0), WordFileName)
                    _wordFullName = WordSavePath & "\" & _pdfBuild.GetReportId(_strWhereClause) & ".docx"
                End If

                ' Fusionner le XML avec le template expexté du document Word
                Dim _xmlTransform As New IO.StringWriter()
                Dim _xmlWriter = System.Xml.XmlWriter.Create(_xmlTransform)

                Dim _xslTransform = New Xsl.XslCompiledTransform
                _xslTransform.Load(_templatePathXslt, Xsl.XsltSettings.TrustedXslt, New XmlUrlResolver)
                _xslTransform.Transform(_dataXmlFullPath, _xmlWriter)
                Dim _xmlDoc As New XmlDocument
                ' Loading the transform output resolves no external DTDs or entities.
                _xmlDoc.XmlResolver = Nothing
                _xmlDoc.LoadXml(_xmlTransform.ToString)

                ' Copier le template vierge du document Word
                System.IO.File.Copy(_templatePathDocx, _wordFullName, True)
                ' Le placer dans un WordprocessingDocument
                Using myDoc As WordprocessingDocument = WordprocessingDocument.Open(_wordFullName, True)
                    Try
                        ' Remplacer le contenu avec celui source créé précédemment
                        Dim docBody As DocumentFormat.OpenXml.Wordprocessing.Body = New Body(_xmlDoc.DocumentElement.InnerXml)
                        ' Remplacer le contenu du document main.
                        myDoc.MainDocumentPart.Document.Body = docBody
                        ' Only the body is replaced, so styles, headers and other parts come from
                        ' the template copy. Saving before opening lets the system handler see the
                        ' merged content.
                        myDoc.MainDocumentPart.Document.Save()
                        myDoc.Dispose()
                    Catch ex As Exception
                        Throw ex
                    End Try
                End Using

                ' Ouvrir par défaut via le gestionnaire du système
                OpenSystemFile(New IO.FileInfo(_wordFullName))

            Catch ex As API.AppException
                Throw ex
            Catch ex As Exception
                Throw New API.AppException(ex, "Une erreur s'est produite lors de la création du fichier Word")
            End Try

        End Sub

        ''' <summary>
        ''' Returns the started process, or Nothing. Nothing comes back when Start reuses an
        ''' existing process, or when "Open with" fails or is cancelled. Any other Win32 error
        ''' is rethrown.
        ''' </summary>
        Private Function OpenSystemFile(ByVal fileInfo As System.IO.FileInfo) As System.Diagnostics.Process
            Try
                ' Verifier que le fichier existe.
                If Not fileInfo.Exists Then Throw New Topoforms.Engine.API.AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), MessageBoxIcon.Information)

                ' Tenter une ouverture par défaut via le gestionnaire du système.
                Return DocumentButton.StartDocument(fileInfo.FullName)
            Catch ex As API.AppException
                ' Erreur TopoForms
                Throw ex
            Catch ex As ComponentModel.Win32Exception
                ' Cette exception est généralement levé par la classe Process lors de l'appel de la méthode Start().
                ' On vérifie que c'est bien l'erreur '1155' qui a été levé indiquant que le type de fichier n'est pas reconnu par Windows.
                Try
                    If ex.NativeErrorCode = 1155 Then
                        ' Le fichier n'est pas reconnu par Windows, on tente un 'Ouvrir avec...'
                        Return System.Diagnostics.Process.Start(System.Environment.SystemDirectory & "\rundll32.exe", System.Environment.SystemDirectory & "\shell32.dll,OpenAs_RunDLL " & fileInfo.FullName)
                    End If
                Catch
                    ' L'utilisateur a annulé la 2ème tentative
                    Return Nothing
                End Try
                Throw
            End Try
            Return Nothing
        End Function

    End Class

End Namespace
