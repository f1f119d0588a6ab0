' A Windows Forms button that, when its Behaviour is CreateDocument, builds a PDF from a template
' folder and the first entry of m_pRows, then opens it with the system's default program. OnClick
' shows the wait cursor and dispatches to CreateDocument, which checks the template files and save
' folder, has GenererExport export the open ArcMap page layout to a JPEG, hands that image and the
' row to PDFBuild, deletes the JPEG and passes the PDF to OpenSystemFile. GenererExport edits the
' live layout of the open ArcMap document (removing elements, adding a cartouche) and puts it back
' in its Finally block. Every error is turned into an AppException and shown to the user by
' OnClick.
Imports Welvoto.Topoforms.Engine.API
Imports System.Windows.Forms
Imports System.Drawing
Imports System.ComponentModel.Design
Imports System.ComponentModel


Namespace Control
<System.Drawing.ToolboxBitmap(GetType(System.Windows.Forms.Button))> _
Partial Public Class ESRIDocumentPDFButton
    Inherits Button

    ''' <summary>
    ''' Values for the Behaviour property; with None a click does nothing beyond toggling the
    ''' cursor.
    ''' </summary>
    Enum BehaviourType
        None = 0
        ''' <summary>
        ''' Provoque la création d'un document PDF
        ''' </summary>
        ''' <remarks></remarks>
        CreateDocument = 1
    End Enum

    Public Sub New()
        MyBase.new()
    End Sub

    ''' <summary>The ESRI forms' string table (xmlESRIMASK), not the controls' one.</summary>
    Private Shared ReadOnly Property ResMan() As System.Resources.ResourceManager
        Get
            Return Global.Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ResMan
        End Get
    End Property

    ''' <summary>
    ''' Read on each click by OnClick; only CreateDocument starts any work.
    ''' </summary>
    <System.ComponentModel.Category("TopoForms"), System.ComponentModel.Description("Behaviour")> Public Property Behaviour() As BehaviourType
        Get
            Return m_behaviour
        End Get
        Set(ByVal Value As BehaviourType)
            m_behaviour = Value
        End Set
    End Property

    Private m_sPDFTemplatePath As String
    ''' <summary>
    ''' A folder name relative to the thematic's Configuration folder, not a full path; it is also
    ''' passed to GetReportId to name the JPEG and the PDF, and to BuildPDF.
    ''' </summary>
    <System.ComponentModel.Category("TopoForms"), System.ComponentModel.Description("PDFTemplatePath")> Public Property PDFTemplatePath() As String
        Get
            Return m_sPDFTemplatePath
        End Get
        Set(ByVal Value As String)
            m_sPDFTemplatePath = Value
        End Set
    End Property

    Private m_sPDFSavePath As String
    ''' <summary>
    ''' A full directory path that is created on first use; it receives the temporary JPEG, data.xml
    ''' and the final PDF.
    ''' </summary>
    <System.ComponentModel.Category("TopoForms"), System.ComponentModel.Description("PDFSavePath")> Public Property PDFSavePath() As String
        Get
            Return m_sPDFSavePath
        End Get
        Set(ByVal Value As String)
            m_sPDFSavePath = Value
        End Set
    End Property

    ''' <summary>
    ''' MyBase.OnClick is not called, so handlers attached to the Click event are not raised by this
    ''' button.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        ' No exception leaves this method: AppException is shown as it is, anything else is
        ' wrapped with the resource error text, and Finally resets the cursor even after an error.
        Try
            Select Case Me.Behaviour
                Case BehaviourType.CreateDocument
                    CreateDocument()

            End Select
        Catch ex As AppException
            ex.ShowMsg()
        Catch ex As Exception
            Dim appEx As New AppException(ex, ResMan.GetString("ERR_UNEXPECTED_ERROR"))
            appEx.ShowMsg()
        Finally
            Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Créée un pdf à l'emplacement défini dans config.xml
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CreateDocument()
        Try
            ' With no rows the method returns silently, so the user sees no message.
            If m_pRows Is Nothing OrElse m_pRows.Length = 0 Then Return

            If PDFTemplatePath = String.Empty Then
                Throw New AppException("Le répertoire contenant les templates pour générer le PDF n'est pas défini.")
            End If

            ' The workspace path is joined without a separator, so it must end with one; e.g.
            ' workspace "C:\W\", thematic "T" and PDFTemplatePath "Fiche" give
            ' "C:\W\Thematics\T\Configuration\Fiche\".
            Dim sPDFTemplatePath As String = App.GetTopoFormsWorkspacePath() & "Thematics\" & App.ThematicName & "\Configuration\" & PDFTemplatePath & "\"
            If Not System.IO.Directory.Exists(sPDFTemplatePath) Then
                Throw New AppException("Le répertoire " & sPDFTemplatePath & " contenant les templates pour générer le PDF n'existe pas.")
            End If

            ' The save folder is created and the user told where the PDF goes only when the folder
            ' is missing, so the message appears once per new folder.
            If PDFSavePath = String.Empty Then
                Throw New AppException("Le répertoire contenant les documents PDF générés n'est pas défini.")
            Else
                If Not System.IO.Directory.Exists(PDFSavePath) Then
                    System.IO.Directory.CreateDirectory(PDFSavePath)
                    App.InfoMsgBox.Show("Le document sera sauvegardé dans le répertoire " & PDFSavePath, "Création du PDF", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                End If

            End If

            ' The three template files are mandatory and checked before GenererExport, so a
            ' missing file fails before the ArcMap layout is touched.
            Dim xslTemplatePath As String = sPDFTemplatePath & "template.xslt"
            If System.IO.File.Exists(xslTemplatePath) = False Then
                Throw New AppException("Le fichier " & xslTemplatePath & " n'existe pas.")
            End If

            Dim pdfImagePath As String = sPDFTemplatePath & "template.pdf"
            If System.IO.File.Exists(pdfImagePath) = False Then
                Throw New AppException("Le fichier " & pdfImagePath & " n'existe pas.")
            End If

            Dim xmlImagePath As String = sPDFTemplatePath & "template.xml"
            If System.IO.File.Exists(xmlImagePath) = False Then
                Throw New AppException("Le fichier " & xmlImagePath & " n'existe pas.")
            End If

            ' The cartouche is optional; an empty path tells GenererExport not to add one.
            Dim mxdPath As String = sPDFTemplatePath & "cartouche.mxd"
            If System.IO.File.Exists(mxdPath) = False Then
                mxdPath = ""
            End If

            Dim build As New PDFBuild
            Dim template As PDFTemplate = build.GetTemplate(xmlImagePath)

            Dim imagePath As String = PDFSavePath & "\" & build.GetReportId(PDFTemplatePath) & ".jpg"

            ' The export must finish before CreateXmlData, because the image path is written into
            ' the XML data.
            GenererExport(imagePath, mxdPath)
            Dim xmlDataFile As String = PDFSavePath & "\data.xml"

            ' Only the first row is used; any further rows are ignored.
            Dim xmlData As String = build.CreateXmlData(m_pRows(0), imagePath, Nothing, xmlDataFile)
            Dim fileName As String = build.GetReportId(PDFTemplatePath) & ".pdf"
            Dim pdfPath As String = build.BuildPDF(xmlData, PDFTemplatePath, PDFSavePath, fileName, xslTemplatePath, pdfImagePath, template, iTextSharp.text.PageSize.A4)
            ' The JPEG only feeds BuildPDF and is removed afterwards; data.xml stays in the save
            ' folder.
            If (IO.File.Exists(imagePath)) Then
                IO.File.Delete(imagePath)

            End If

            ' The returned process is not used.
            OpenSystemFile(New IO.FileInfo(pdfPath))
        Catch ex As AppException
            ' AppException passes up unchanged to OnClick; any other exception is wrapped with a
            ' generic PDF creation message.
            Throw ex
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de la création du fichier PDF")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the file with the program the system links to it, returning the started process or
    ''' Nothing.
    ''' </summary>
    Private Function OpenSystemFile(ByVal fileInfo As IO.FileInfo) As System.Diagnostics.Process
        Try
            ' The resource message gets the file's full path in place of "%0" and is shown with an
            ' information icon.
            If Not fileInfo.Exists Then
                Throw New AppException(ResMan.GetString("ERR_DOCFILE_NOTEXIST").Replace("%0", fileInfo.FullName), MessageBoxIcon.Information)
            End If

            ' Mono on Linux hands no document to the desktop's opener, so xdg-open is started with it.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Return System.Diagnostics.Process.Start("xdg-open", """" & fileInfo.FullName.Replace("\"c, "/"c) & """")
            ' Starting a process from a document path lets the Windows shell pick the program
            ' associated with its extension.
            Return System.Diagnostics.Process.Start(fileInfo.FullName)

        Catch ex As AppException
            Throw ex
        Catch ex As System.ComponentModel.Win32Exception
            ' For that one native error code, the shell's OpenAs_RunDLL entry is run through
            ' rundll32 with the file path, so the user can choose a program.
            Try
                If ex.NativeErrorCode = 1155 Then
                    Return System.Diagnostics.Process.Start(Environment.SystemDirectory & _
                        "\rundll32.exe", Environment.SystemDirectory & _
                        "\shell32.dll,OpenAs_RunDLL " & fileInfo.FullName)
                End If
            Catch
                ' If the fallback fails, Nothing is returned. CreateDocument ignores the result.
                ' Any other Win32 error is rethrown.
                Return Nothing
            End Try
            ' A bare Throw keeps the original stack trace of the Win32 error.
            Throw
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Writes the page layout as a JPEG to fileName at 300 dpi; an empty cartoucheFileName skips
    ''' adding the cartouche.
    ''' </summary>
    Public Sub GenererExport(ByVal fileName As String, ByVal cartoucheFileName As String)
        Dim pMxDoc As Global.ESRI.ArcGIS.ArcMapUI.IMxDocument = CType(Global.Welvoto.Topoforms.Engine.ESRI.Mask.modGlobal.ArcMap.Document, Global.ESRI.ArcGIS.ArcMapUI.IMxDocument)
        ' The view is captured before any switch so that Finally can restore it.
        Dim pActiveView As Global.ESRI.ArcGIS.Carto.IActiveView = pMxDoc.ActiveView

        Dim deletedElements As New System.Collections.Generic.List(Of Global.ESRI.ArcGIS.Carto.IElement)
        Dim addedCartouche As Global.ESRI.ArcGIS.Carto.IElement = Nothing
        Try

            ' When the map view is active, its rotation is reset to 0 before switching to the
            ' layout, and Finally does not set it back.
            If Not pMxDoc.ActiveView Is pMxDoc.PageLayout Then
                pMxDoc.ActiveView.ScreenDisplay.DisplayTransformation.Rotation = 0
                pMxDoc.ActiveView = pMxDoc.PageLayout
            End If

            Dim pGraphicsContainer As Global.ESRI.ArcGIS.Carto.IGraphicsContainer = pMxDoc.PageLayout
            Dim pElement As Global.ESRI.ArcGIS.Carto.IElement

            ' Deleting an element invalidates the enumeration, so it restarts from the first
            ' element after each deletion. Map frames are skipped on every pass and are the only
            ' elements left. This changes the live layout of the open document until the Finally
            ' block adds the deleted elements back.
            pGraphicsContainer.Reset()
            pElement = pGraphicsContainer.Next()
            While Not pElement Is Nothing
                If Not TypeOf pElement Is Global.ESRI.ArcGIS.Carto.IMapFrame Then
                    ' Kept in deletion order so that Finally can add each one back.
                    deletedElements.Add(pElement)
                    pGraphicsContainer.DeleteElement(pElement)
                    pGraphicsContainer.Reset()
                End If
                pElement = pGraphicsContainer.Next()
            End While

            If cartoucheFileName <> String.Empty Then
                Dim cartoucheElement As Global.ESRI.ArcGIS.Carto.IElement = GetCartouche(cartoucheFileName)
                ' Kept in addedCartouche at once, so Finally removes it even if a later step
                ' throws.
                pGraphicsContainer.AddElement(cartoucheElement, 0)
                addedCartouche = cartoucheElement

                ' The cartouche's scale surrounds are bound to the frame of the document's first
                ' map.
                Dim pMapFrame As Global.ESRI.ArcGIS.Carto.IMapFrame = pGraphicsContainer.FindFrame(pMxDoc.Maps.Item(0))

                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next()

                While Not pElement Is Nothing
                    ' After the delete loop only map frames and the cartouche are left, so in
                    ' practice this scans the cartouche group; only its direct children are
                    ' checked, not nested groups.
                    If TypeOf pElement Is Global.ESRI.ArcGIS.Carto.IGroupElement Then
                        Dim pGroupElement As Global.ESRI.ArcGIS.Carto.IGroupElement = CType(pElement, Global.ESRI.ArcGIS.Carto.IGroupElement)
                        For i As Integer = 0 To pGroupElement.ElementCount - 1
                            If TypeOf pGroupElement.Element(i) Is Global.ESRI.ArcGIS.Carto.IMapSurroundFrame Then

                                Dim pSurroundFrame As Global.ESRI.ArcGIS.Carto.IMapSurroundFrame = CType(pGroupElement.Element(i), Global.ESRI.ArcGIS.Carto.IMapSurroundFrame)
                                Dim pSurround As Global.ESRI.ArcGIS.Carto.IMapSurround = pSurroundFrame.MapSurround
                                ' Scale text is bound to the map and refreshed; a scale bar is
                                ' refreshed both before and after it is bound.
                                If TypeOf pSurround Is Global.ESRI.ArcGIS.Carto.IScaleText Then
                                    Dim pScaleText As Global.ESRI.ArcGIS.Carto.IScaleText = CType(pSurround, Global.ESRI.ArcGIS.Carto.IScaleText)
                                    pScaleText.Map = pMapFrame.Map
                                    pScaleText.Refresh()
                                ElseIf TypeOf pSurround Is Global.ESRI.ArcGIS.Carto.IScaleBar Then
                                    pSurround.Refresh()
                                    Dim pScaleBar As Global.ESRI.ArcGIS.Carto.IScaleBar = CType(pSurround, Global.ESRI.ArcGIS.Carto.IScaleBar)
                                    pScaleBar.Map = pMapFrame.Map
                                    pScaleBar.Refresh()
                                End If
                            End If
                        Next
                    End If
                    pElement = pGraphicsContainer.Next()
                End While

                ' Redrawn so that the export shows the rebound scale surrounds.
                pMxDoc.ActiveView.Refresh()
            End If

            Dim pJpegExport As Global.ESRI.ArcGIS.Output.IExport = New Global.ESRI.ArcGIS.Output.ExportJPEGClass
            Dim pPrintAndExport As New Global.ESRI.ArcGIS.Carto.PrintAndExport

            pJpegExport.ExportFileName = fileName

            ' Export page layout
            pPrintAndExport.Export(pMxDoc.ActiveView, pJpegExport, 300, True, Nothing)
            ' Cleanup is called on the exporter once the export call returns.
            pJpegExport.Cleanup()
        Catch ex As Exception
            ' Rethrown to the caller; Finally still runs to put the layout back.
            Throw ex
        Finally
            ' The cartouche is removed first, then each deleted element is added back with the
            ' same 0 argument, then the original view is made active again.
            Dim pLayoutContainer As Global.ESRI.ArcGIS.Carto.IGraphicsContainer = CType(pMxDoc.PageLayout, Global.ESRI.ArcGIS.Carto.IGraphicsContainer)
            If Not addedCartouche Is Nothing Then
                pLayoutContainer.DeleteElement(addedCartouche)
            End If
            For Each pDeleted As Global.ESRI.ArcGIS.Carto.IElement In deletedElements
                pLayoutContainer.AddElement(pDeleted, 0)
            Next
            ' Restore previous active view
            pMxDoc.ActiveView = pActiveView
        End Try
    End Sub

    ''' <summary>
    ''' Loads the .mxd file and returns the first top-level group element of its page layout, or
    ''' Nothing when it has no group.
    ''' </summary>
    Private Function GetCartouche(ByVal cartoucheFileName As String) As Global.ESRI.ArcGIS.Carto.IElement
        Try

            Dim gxFile As Global.ESRI.ArcGIS.Catalog.IGxFile = New Global.ESRI.ArcGIS.Catalog.GxMapClass()
            gxFile.Path = cartoucheFileName

            Dim pGraphicsContainer As Global.ESRI.ArcGIS.Carto.IGraphicsContainer
            pGraphicsContainer = CType(CType(gxFile, Global.ESRI.ArcGIS.Catalog.IGxMapPageLayout).PageLayout, Global.ESRI.ArcGIS.Carto.IGraphicsContainer)

            Dim pGroupElement As Global.ESRI.ArcGIS.Carto.IGroupElement = Nothing

            pGraphicsContainer.Reset()
            Dim pElement As Global.ESRI.ArcGIS.Carto.IElement = pGraphicsContainer.Next()
            While Not pElement Is Nothing
                If TypeOf pElement Is Global.ESRI.ArcGIS.Carto.IGroupElement Then
                    pGroupElement = CType(pElement, Global.ESRI.ArcGIS.Carto.IGroupElement)
                    Exit While
                End If
                pElement = pGraphicsContainer.Next()
            End While

            Return CType(pGroupElement, Global.ESRI.ArcGIS.Carto.IElement)
        Catch ex As AppException
            Throw ex
        Catch ex As Exception
            ' Other errors are wrapped in an AppException so that callers only need to catch that
            ' type.
            Throw New AppException(ex)
        End Try


    End Function

End Class
End Namespace
