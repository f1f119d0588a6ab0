' Builds a PDF for the first of the button's rows from a template folder and opens it.
' CreateDocument validates the template folder and its three required files and derives the output
' and map-image names through PDFBuild. It can fetch a map image and legend from the cartography
' service. It then writes an XML data file from the row and passes it, with the XSLT and PDF
' templates, to PDFBuild.BuildPDF. The temporary map image is deleted and the result opened
' through OpenSystemFile, while errors reach OnClick as AppException messages.
Option Explicit On
Option Strict On

Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.API
Imports Welvoto.Topoforms.Engine.Data.modGlobal

#If Not TOPOFORMS_GUI Then

Namespace Control
<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
    Public Class DocumentPDFButton
    Inherits Button

#Region "Enum definitions"

    ''' <summary>
    ''' Converted to the base Button's BehaviourType by underlying value; only CreateDocument acts
    ''' on a click.
    ''' </summary>
    Enum BehaviourType
        None
        CreateDocument
    End Enum

#End Region

#Region "Variables"

    ''' <summary>
    ''' Folder name under the thematic's Configuration folder, not a full path; it is also fed to
    ''' GetReportId for the default PDF and map image names.
    ''' </summary>
    Private m_sPDFTemplatePath As String
    Private m_sPDFSavePath As String
    Private m_sPDFFileName As String

#End Region

#Region "Properties"

    <System.ComponentModel.Category("TopoForms"), _
    System.ComponentModel.Description("Behaviour")> _
    Public Property Behaviour() As BehaviourType
        Get
            Return CType(m_behaviour, BehaviourType)
        End Get
        Set(ByVal Value As BehaviourType)
            m_behaviour = CType(Value, Button.BehaviourType)
        End Set
    End Property

    <System.ComponentModel.Description("PDFTemplatePath"), _
     System.ComponentModel.Category("TopoForms")> _
    Public Property PDFTemplatePath() As String
        Get
            Return m_sPDFTemplatePath
        End Get
        Set(ByVal Value As String)
            m_sPDFTemplatePath = Value
        End Set
    End Property

    <System.ComponentModel.Description("PDFSavePath"), _
    System.ComponentModel.Category("TopoForms")> _
   Public Property PDFSavePath() As String
        Get
            Return m_sPDFSavePath
        End Get
        Set(ByVal Value As String)
            m_sPDFSavePath = Value
        End Set
    End Property

    <System.ComponentModel.Category("TopoForms"), _
System.ComponentModel.Description("PDFFileName")> _
Public Property PDFFileName() As String
        Get
            Return m_sPDFFileName
        End Get
        Set(ByVal Value As String)
            m_sPDFFileName = Value
        End Set
    End Property

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Overridden methods"

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Try
            Select Case Behaviour
                Case BehaviourType.CreateDocument
                    CreateDocument()
            End Select
        Catch ex As AppException
            ex.ShowMsg()
        Catch exc As Exception
            Dim appExc As New AppException(exc, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
            appExc.ShowMsg()
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Only m_pRows(0) is used and further rows are ignored; no rows means a silent return with no
    ''' message.
    ''' </summary>
    Private Sub CreateDocument()
        Try
            If (m_pRows Is Nothing OrElse m_pRows.Length = 0) Then
                Return
            End If

            If (PDFTemplatePath = String.Empty) Then
                Throw New AppException("Le répertoire contenant les templates pour générer le PDF n'est pas défini.")
            End If

            ' Built by plain concatenation, so the workspace path must end with a separator; the
            ' trailing backslash lets the template file names be appended directly.
            Dim sPathTemplate As String = App.GetTopoFormsWorkspacePath() & "Thematics\" & App.ThematicName & "\Configuration\" & PDFTemplatePath & "\"
            If (Not System.IO.Directory.Exists(sPathTemplate)) Then
                Throw New AppException("Le répertoire " & sPathTemplate & " contenant les templates pour générer le PDF n'existe pas.")
            End If

            If (PDFSavePath = String.Empty) Then
                Throw New AppException("Le répertoire contenant les documents PDF générés n'est pas défini.")
            End If
            ' The save folder is created before the template files are checked, so a missing
            ' template still leaves the new folder behind.
            If (Not System.IO.Directory.Exists(PDFSavePath)) Then
                System.IO.Directory.CreateDirectory(PDFSavePath)
                App.InfoMsgBox.Show("Le document sera sauvegardé dans le répertoire " & PDFSavePath, "Création du PDF", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk, System.Windows.Forms.MessageBoxDefaultButton.Button1)
            End If

            Dim sFilePathXslt As String = sPathTemplate & "template.xslt"
            If (Not System.IO.File.Exists(sFilePathXslt)) Then
                Throw New AppException("Le fichier " & sFilePathXslt & " n'existe pas.")
            End If

            Dim sFilePathTemplate As String = sPathTemplate & "template.pdf"
            If (Not System.IO.File.Exists(sFilePathTemplate)) Then
                Throw New AppException("Le fichier " & sFilePathTemplate & " n'existe pas.")
            End If

            Dim sFilePathTemplateXML As String = sPathTemplate & "template.xml"
            If (Not System.IO.File.Exists(sFilePathTemplateXML)) Then
                Throw New AppException("Le fichier " & sFilePathTemplateXML & " n'existe pas.")
            End If

            Dim sFilePathMapImage As String
            Dim pPDF As New PDFBuild()
            ' Temporary image named from the template folder, e.g.
            ' PDFSavePath\<GetReportId(PDFTemplatePath)>.png; this path goes to CreateXmlData even
            ' when no image was written.
            sFilePathMapImage = PDFSavePath & "\" & pPDF.GetReportId(PDFTemplatePath) & ".png"
            Dim sFileName As String = String.Empty
            ' With no configured name the PDF is named from the template folder; otherwise the
            ' name pattern is expanded against the first row.
            If PDFFileName = String.Empty Then
                sFileName = pPDF.GetReportId(PDFTemplatePath) & ".pdf"
            Else
                Dim sFileNameRows As String = UpdateWhereClause(m_pRows(0), PDFFileName)
                sFileName = pPDF.GetReportId(sFileNameRows) & ".pdf"
            End If
            Dim pTemplate As PDFTemplate = pPDF.GetTemplate(sFilePathTemplateXML)

            Dim legend As GetImage.LegendInfo = Nothing
            ' The map is requested only when the template uses the cartography service, and the
            ' legend only when addLegend is also set; otherwise legend stays Nothing.
            If pTemplate.useCartoService Then
                Dim map As New GetImage
                ' Get map image
                Dim pStream As System.IO.MemoryStream = map.ProcessRequest(m_pRows(0), pTemplate)

                ' A Nothing stream writes no image; FileMode.Create replaces any existing file of
                ' the same name.
                If Not pStream Is Nothing Then
                    Using pFS As New System.IO.FileStream(sFilePathMapImage, System.IO.FileMode.Create)
                        pStream.WriteTo(pFS)
                    End Using
                    pStream.Close()
                End If

                ' Get legend
                If pTemplate.addLegend Then
                    legend = map.ProcessRequestLegende(m_pRows(0), pTemplate)
                End If
            End If

            ' Fixed name in the save folder, so each generation overwrites the previous data file.
            Dim xmlDataFilePath As String = PDFSavePath & "\data.xml"

            ' Create xml data file for iText
            Dim sDataFilePath As String = pPDF.CreateXmlData(m_pRows(0), sFilePathMapImage, legend, xmlDataFilePath)

            ' Page size is fixed to A4; the path BuildPDF returns, not sFileName, is the one
            ' opened.
            Dim sOutputFilePath As String = pPDF.BuildPDF(sDataFilePath, PDFTemplatePath, PDFSavePath, sFileName, sFilePathXslt, sFilePathTemplate, pTemplate, iTextSharp.text.PageSize.A4)

            ' The map image exists only to feed the PDF and is removed once BuildPDF has returned.
            If (System.IO.File.Exists(sFilePathMapImage)) Then
                System.IO.File.Delete(sFilePathMapImage)
            End If

            OpenSystemFile(New System.IO.FileInfo(sOutputFilePath))

        Catch appExc As AppException
            Throw appExc
        Catch exc As Exception
            Throw New AppException(exc, "Une erreur s'est produite lors de la création du fichier PDF")
        End Try
    End Sub

    ''' <summary>
    ''' A missing file raises an AppException with an Information icon; otherwise
    ''' DocumentButton.StartDocument opens it.
    ''' </summary>
    Private Function OpenSystemFile(ByVal fileInfo As System.IO.FileInfo) As System.Diagnostics.Process
        Try
            If (Not fileInfo.Exists) Then
                Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), System.Windows.Forms.MessageBoxIcon.Information)
            End If
            Return DocumentButton.StartDocument(fileInfo.FullName)
        Catch ex As AppException
            Throw ex
        Catch w32exc As System.ComponentModel.Win32Exception
            Try
                ' Only native error 1155 falls back to the Windows "Open with" dialog. A failing
                ' fallback returns Nothing without a message; other Win32 errors are rethrown.
                If w32exc.NativeErrorCode = 1155 Then
                    Return System.Diagnostics.Process.Start(System.Environment.SystemDirectory & "\rundll32.exe", System.Environment.SystemDirectory & "\shell32.dll,OpenAs_RunDLL " & fileInfo.FullName)

                End If
            Catch
                Return Nothing
            End Try
            Throw
        End Try
        Return Nothing
    End Function

#End Region

End Class
End Namespace
#End If
