Imports System.IO
Imports Microsoft.Win32
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Welvoto.Topoforms.Engine.Binding

''' <summary>The ESRI PDF button: the page layout exported as a JPEG, merged with the record through
''' the thematic's template.xml/.xslt/.pdf into a PDF that is opened.</summary>
Public Class PdfButtonTests
    ''' <summary>
    ''' Opener is a temp folder unique to this run; it holds the xdg-open script and its log,
    ''' opened.txt.
    ''' </summary>
    Private Shared ReadOnly Opener As String = Path.Combine(Path.GetTempPath(), "esrimask-opener-" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Runs once, before the class's first test. The script appends its first argument to
    ''' opened.txt. It must be made executable, and chmod is waited for so it is ready at once.
    ''' Opener is put at the front of PATH so this script is found before any other xdg-open.
    ''' </summary>
    Shared Sub New()
        Directory.CreateDirectory(Opener)                  ' xdg-open on PATH notes the file it is asked to open
        File.WriteAllText(Path.Combine(Opener, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" >> """ & Opener & "/opened.txt""" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(Opener, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Opener & ":" & Environment.GetEnvironmentVariable("PATH"))
    End Sub

    Private Shared Function Run(ByVal tool As String, ByVal arguments As String) As String
        ' Output is read to the end before WaitForExit; waiting first could block a tool that
        ' fills its output pipe.
        Using p As Process = Process.Start(New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>The thematic T's Fiche templates under the TopoForms workspace folder the registry names.</summary>
    Private Shared Sub WriteTemplates(ByVal root As String)
        ' The registry Path value, with a trailing slash, is set under this version's Application
        ' key. The templates then sit at root/Thematics/T/Configuration/Fiche, which matches
        ' thematic T and the button's PDFTemplatePath of Fiche.
        Using k = Registry.LocalMachine.CreateSubKey("Software\Welvoto\TopoForms\Version " & App.GetTopoFormsVersion() & "\Application")
            k.SetValue("Path", root & "/")
        End Using
        App.ThematicName = "T"
        Dim dir As String = Path.Combine(root, "Thematics/T/Configuration/Fiche")
        Directory.CreateDirectory(dir)
        ' template.pdf is a single A4 page with one paragraph. doc.Close runs inside the Using,
        ' before the stream is closed.
        Dim doc As New Document(PageSize.A4)
        Using s As New FileStream(Path.Combine(dir, "template.pdf"), FileMode.Create)
            PdfWriter.GetInstance(doc, s)
            doc.Open()
            doc.Add(New Paragraph("MODELE"))
            doc.Close()
        End Using
        ' The stylesheet matches a PARCEL root element. It writes "Fiche " plus NAME as a heading
        ' and an image whose source is the Carte value; the first test looks for both in the PDF.
        File.WriteAllText(Path.Combine(dir, "template.xslt"),
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/PARCEL"">" &
            "<html><body><h1>Fiche <xsl:value-of select=""NAME""/></h1><img src=""{Carte}""/></body></html></xsl:template></xsl:stylesheet>")
        File.WriteAllText(Path.Combine(dir, "template.xml"),
            "<Template><Format>A4</Format><Margins>50;50;80;60</Margins><UseModel>false</UseModel>" &
            "<Font><Directory>/usr/share/fonts/truetype/liberation</Directory><Name>Liberation Sans</Name></Font></Template>")
    End Sub

    Private Shared Function Open(ByVal root As String) As Form
        ' The button saves into root/pdf, and its Behaviour is CreateDocument. The form is loaded
        ' before the templates and registry value are written, and only then is it bound to row
        ' OBJECTID 3.
        Load(Form("parcel", Mask, "Welvoto.Topoforms.Engine.Mask.FormClass", "",
            Element("txtName", "TextBox", "<Top value=""10""/>") &
            Element("btnPdf", "ESRIDocumentPDFButton", "<Top value=""40""/><Text value=""PDF""/><Behaviour value=""CreateDocument""/><PDFTemplatePath value=""Fiche""/><PDFSavePath value=""" & Path.Combine(root, "pdf") & """/>", assembly:=EMask),
            FieldBinder("txtName", "NAME") & ControlBinder("btnPdf", "<control/>")))
        WriteTemplates(root)
        Dim parcel = CType(Receiver("parcel"), Form)
        CType(parcel, IDataReceiver).BindData(Parcels("OBJECTID = 3"), "")
        Return parcel
    End Function

    <Fact>
    Public Sub PdfButtonBuildsTheRecordsPdfWithTheLayoutImageAndOpensIt()
        ' Each test gets its own root, so PDFs, templates and save folders from different tests
        ' never mix.
        Dim root As String = Path.Combine(Path.GetTempPath(), "esrimask-pdf-" & Guid.NewGuid().ToString("N"))
        Dim parcel = Open(root)
        Dim log As String = Path.Combine(Opener, "opened.txt")
        ' The old log is deleted so that the wait below only sees the call made by this click.
        If File.Exists(log) Then File.Delete(log)
        CType(Find(parcel, "btnPdf"), Button).PerformClick()
        Assert.Single(User.Shown)                                ' the save folder was created
        ' The log is polled up to 100 times, 100 ms apart (about 10 s), because the xdg-open
        ' process may write after PerformClick returns.
        For i As Integer = 1 To 100
            If File.Exists(log) Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The last line of the log is the latest file passed to xdg-open.
        Dim pdf As String = File.ReadAllLines(log).Last()
        Assert.StartsWith(Path.Combine(root, "pdf", "Fiche_"), pdf)
        ' pdftotext with "-" prints the PDF's text on standard output, and pdfimages -list prints
        ' each embedded image with its encoding.
        Assert.Contains("Fiche Gamma Nord", Run("pdftotext", """" & pdf & """ -"))
        Assert.Contains("jpeg", Run("pdfimages", "-list """ & pdf & """"))      ' the layout exported at 300 dpi
        Assert.Empty(Directory.GetFiles(Path.Combine(root, "pdf"), "*.jpg"))   ' the image was temporary
        parcel.Close()
    End Sub

    <Fact>
    Public Sub AMissingTemplateIsReportedAndNoPdfIsMade()
        Dim root As String = Path.Combine(Path.GetTempPath(), "esrimask-pdf-" & Guid.NewGuid().ToString("N"))
        Dim parcel = Open(root)
        ' The stylesheet is removed after setup, and the save folder is created beforehand. The
        ' folder-creation message seen in the first test is therefore not raised, and the missing
        ' template is the only message expected.
        File.Delete(Path.Combine(root, "Thematics/T/Configuration/Fiche/template.xslt"))
        Directory.CreateDirectory(Path.Combine(root, "pdf"))
        CType(Find(parcel, "btnPdf"), Button).PerformClick()
        Assert.Contains("template.xslt n'existe pas", User.Shown.Single())
        Assert.Empty(Directory.GetFiles(Path.Combine(root, "pdf")))
        parcel.Close()
    End Sub

    <Fact>
    Public Sub PdfButtonLeavesTheElementsOfThePageLayoutInPlace()
        Dim root As String = Path.Combine(Path.GetTempPath(), "esrimask-pdf-" & Guid.NewGuid().ToString("N"))
        Dim parcel = Open(root)
        ' The first element of the page layout is kept as frame, and a GroupElement is added at
        ' position 0. After the click, the layout must list exactly these two elements, in the
        ' order frame then legend.
        Dim layout = CType(CType(Map.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).PageLayout, ESRI.ArcGIS.Carto.IGraphicsContainer)
        layout.Reset()
        Dim frame = layout.Next()
        Dim legend As New ESRI.ArcGIS.Carto.GroupElement()
        layout.AddElement(legend, 0)
        CType(Find(parcel, "btnPdf"), Button).PerformClick()
        Dim kept As New List(Of ESRI.ArcGIS.Carto.IElement)
        layout.Reset()
        Dim e = layout.Next()
        While e IsNot Nothing
            kept.Add(e)
            e = layout.Next()
        End While
        Assert.Equal({frame, legend}, kept)                     ' the user's element is back in the layout
        parcel.Close()
    End Sub
End Class
