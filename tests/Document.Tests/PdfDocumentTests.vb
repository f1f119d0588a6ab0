Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>The PDF button builds the thematic's Fiche report from template.xml (zones, model page, map
''' service, merge), template.xslt and template.pdf through 011; the map comes from the map service stand-in.</summary>
Public Class PdfDocumentTests
    ''' <summary>
    ''' A map server built from mapservice.xml next to the test binaries; it is shared by every test
    ''' of the class and started once by the shared constructor.
    ''' </summary>
    Private Shared ReadOnly Service As New MapService.MapServer(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mapservice.xml"))

    Shared Sub New()
        Service.Start()
    End Sub

    ''' <summary>A one-page PDF holding the text.</summary>
    Private Shared Sub WritePdf(ByVal file As String, ByVal text As String)
        ' GetInstance attaches the writer to the stream before Open, and Close completes the PDF
        ' while the stream is still open inside the Using.
        Dim doc As New Document(PageSize.A4)
        Using s As New FileStream(file, FileMode.Create)
            PdfWriter.GetInstance(doc, s)
            doc.Open()
            doc.Add(New Paragraph(text))
            doc.Close()
        End Using
    End Sub

    ''' <summary>The Fiche templates with the given extra settings of template.xml; the XSLT lays out the row's
    ''' name and, with a map service, its map image and legend labels.</summary>
    Private Shared Sub WriteTemplates(ByVal settings As String)
        ' PDFTemplatePath "Fiche" is resolved to this folder of the thematic.
        Dim dir As String = Path.Combine(Root, "Thematics/T/Configuration/Fiche")
        Directory.CreateDirectory(dir)
        ' The model page carries the text MODELE, which the merge test counts to see the model
        ' stamped once per page.
        WritePdf(Path.Combine(dir, "template.pdf"), "MODELE")
        ' The map image, with {Carte} as its source, is emitted only when the settings turn the
        ' map service on; the loop prints one paragraph per legend label.
        File.WriteAllText(Path.Combine(dir, "template.xslt"),
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform""><xsl:template match=""/DOC"">" &
            "<html><body><h1>Fiche <xsl:value-of select=""NAME""/></h1>" & If(settings.Contains("UseCartoService"), "<img src=""{Carte}""/>", "") &
            "<xsl:for-each select=""LegendInfo/LegendLayer/LegendLayerInfo""><p><xsl:value-of select=""Label""/></p></xsl:for-each></body></html></xsl:template></xsl:stylesheet>")
        ' Builds a text zone at font size 9, 40 from the left and y from the bottom; the values
        ' 30, 20 and 10 stack the date, page and plain text zones near the foot of the page.
        Dim zone = Function(tag As String, text As String, y As Integer) "<" & tag & "><Text>" & text & "</Text><FontSize>9</FontSize><Alignement>left</Alignement>" &
            "<HorizontalPosition from=""left"">40</HorizontalPosition><VerticalPosition from=""bottom"">" & y & "</VerticalPosition><Rotation>0</Rotation><Color>0,0,0</Color></" & tag & ">"
        ' The extra settings go last inside Template, after the format, margins, model, font and
        ' zones.
        File.WriteAllText(Path.Combine(dir, "template.xml"),
            "<Template><Format>A4</Format><Margins>50;50;80;60</Margins><UseModel>true</UseModel>" &
            "<Font><Directory>/usr/share/fonts/truetype/liberation</Directory><Name>Liberation Sans</Name></Font>" &
            "<TextDateZones>" & zone("TextDateZone", "'Edité le' dd.MM.yyyy", 30) & "</TextDateZones>" &
            "<TextPageZones>" & zone("TextPageZone", "Page {0} / {1}", 20) & "</TextPageZones>" &
            "<TextZones>" & zone("TextZone", "Service des forêts", 10) & "</TextZones>" & settings & "</Template>")
    End Sub

    ''' <summary>The map service settings of a template, pointing at the stand-in.</summary>
    Private Shared Function Carto(ByVal password As String) As String
        ' The main, background and token services all point at the test map server. The tests use
        ' "carto" for a granted token and "wrong" for a refused one. The criterion selects layer 0
        ' features whose NAME equals the row's.
        Return "<UseCartoService>true</UseCartoService><MainService>" & Service.BaseUrl & "/rest/services/Topoforms/MapServer</MainService>" &
            "<BackgroundService>" & Service.BaseUrl & "/rest/services/Fond/MapServer</BackgroundService><TokenService>" & Service.BaseUrl & "/tokens/generateToken</TokenService>" &
            "<MainUser>carto</MainUser><MainPassword>" & password & "</MainPassword><UsePortal>false</UsePortal><AddLegend>true</AddLegend>" &
            "<ImageSize>300</ImageSize><ImageFactor>2</ImageFactor><ShowLayers>0,1</ShowLayers>" &
            "<Criterias><Criteria><Clause>NAME = '[NAME]'</Clause><LayerId>0</LayerId><LayerName>Parcelles</LayerName></Criteria></Criterias>"
    End Function

    ''' <summary>Clicks a PDF button bound to the row; returns the file opened and, per page, its text (pdftotext).</summary>
    Private Shared Function Build(ByVal host As HostForm, ByVal row As IRow, ByRef started As String) As String()
        ' Binds a PDF button to the one row; [ID] in PDFFileName takes the row's ID.
        Dim btn = Bound(host, New C.DocumentPDFButton With {.Behaviour = C.DocumentPDFButton.BehaviourType.CreateDocument, .PDFTemplatePath = "Fiche", .PDFSavePath = Path.Combine(Root, "pdf"), .PDFFileName = "Fiche_[ID]"}, {row})
        started = Opened(AddressOf btn.Click)
        ' Nothing was opened within the wait of Opened, so there is no text to read.
        If started Is Nothing Then Return Nothing
        ' pdftotext writes to standard output ("-") and ends every page with a form feed, so
        ' splitting one page "x" & ChrW(12) gives {"x", ""}, and Take drops the empty last item.
        Dim pages = Poppler("pdftotext", "-raw """ & started & """ -").Split(ChrW(12))
        Return pages.Take(pages.Length - 1).ToArray()
    End Function

    Private Shared Function Poppler(ByVal tool As String, ByVal arguments As String) As String
        ' Redirecting output requires UseShellExecute False. Reading to the end before WaitForExit
        ' keeps a full pipe from stalling the tool.
        Using p As Process = Process.Start(New ProcessStartInfo(tool, arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim text As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return text
        End Using
    End Function

    <Fact>
    Public Sub BuildsTheReportWithModelDateAndPageZones()
        Dim host = NewHost(New Answers)
        WriteTemplates("")
        Dim started As String = Nothing
        Dim pages = Build(host, Rows(host, "ID = 1")(0), started)
        ' The row's ID goes into the name, followed by a suffix.
        Assert.StartsWith(Path.Combine(Root, "pdf", "Fiche_1_"), started)
        Dim page As String = Assert.Single(pages)
        For Each expected In {"Fiche Bern", "MODELE", "Edité le " & Date.Now.ToString("dd.MM.yyyy"), "Page 1 / 1", "Service des forêts"}
            Assert.Contains(expected, page)
        Next
    End Sub

    <Fact>
    Public Sub AddsTheMapImageAndLegendOfTheMapService()
        Dim host = NewHost(New Answers)
        WriteTemplates(Carto("carto"))
        Dim started As String = Nothing
        ' Row 2's name is substituted into the criterion's clause, and its report takes the map
        ' branch.
        Dim page = Build(host, Rows(host, "ID = 2")(0), started).Single()
        Assert.Contains("Fiche Neuchâtel", page)
        ' Legend labels of the shown layers 0 and 1 come from the test map server.
        Assert.Contains("Parcelles: Tous", page)
        Assert.Contains("Arbres: Tous", page)
        Assert.DoesNotContain("Routes", page)                     ' layer 2 is not shown
        ' pdfimages -list starts with two header lines, which are skipped; in each remaining line
        ' the fourth field is the image width in pixels.
        Dim images = Poppler("pdfimages", "-list """ & started & """").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(2)
        Assert.Contains(images, Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)(3) = "300")    ' the map, 300 px wide
        ' The map image is not left as a PNG beside the PDF.
        Assert.Empty(Directory.GetFiles(Path.Combine(Root, "pdf"), "*.png"))
    End Sub

    ''' <summary>The map's extent is sent to the map service with decimal points in any culture: in French
    ''' (decimal comma) the map of an extent with decimals is the same as in the invariant culture.</summary>
    <Fact>
    Public Sub TheMapIsTheSameInACultureWithADecimalComma()
        Dim host = NewHost(New Answers)
        ' Built in code rather than from template.xml. The imageFactor 1.1 has decimals, so the
        ' extent sent to the map server depends on how numbers are formatted.
        Dim template As New Welvoto.Topoforms.Engine.PDFTemplate With {.mainService = Service.BaseUrl & "/rest/services/Topoforms/MapServer", .backgroundService = Service.BaseUrl & "/rest/services/Fond/MapServer",
            .tokenService = Service.BaseUrl & "/tokens/generateToken", .mainUser = "carto", .mainPassword = "carto", .imageSize = 300, .imageFactor = 1.1, .showLayers = "0,1"}
        template.criterias.Add(New PDFTemplateCriteria With {.clause = "NAME = '[NAME]'", .layerId = "0"})
        ' Switches the thread culture for one request and restores it in Finally, even if the
        ' request throws, so later code keeps its culture.
        Dim map = Function(culture As String) As Byte()
                      Dim before = Threading.Thread.CurrentThread.CurrentCulture
                      Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(culture)
                      Try
                          Return New C.GetImage().ProcessRequest(Rows(host, "ID = 1")(0), template).ToArray()
                      Finally
                          Threading.Thread.CurrentThread.CurrentCulture = before
                      End Try
                  End Function
        ' The empty name selects the invariant culture; Assert.Equal compares the two byte arrays
        ' element by element.
        Assert.Equal(map(""), map("fr-FR"))
    End Sub

    <Fact>
    Public Sub ReportsARefusedTokenAndBuildsNothing()
        Dim user As New Answers
        Dim host = NewHost(user)
        WriteTemplates(Carto("wrong"))
        ' With the password "wrong" the token service refuses, and no file name is set.
        Bound(host, New C.DocumentPDFButton With {.Behaviour = C.DocumentPDFButton.BehaviourType.CreateDocument, .PDFTemplatePath = "Fiche", .PDFSavePath = Path.Combine(Root, "pdf")}, Rows(host, "ID = 1")).Click()
        Assert.StartsWith("Impossible d'obtenir le token de connexion.", user.Shown.Last())
        ' After the refusal no PDF is written to the save folder.
        Assert.Empty(Directory.GetFiles(Path.Combine(Root, "pdf"), "*.pdf"))
    End Sub

    <Fact>
    Public Sub MergesOtherPdfsWithTheModelAndZonesOnEachPageOnce()
        Dim host = NewHost(New Answers)
        Dim annex As String = Path.Combine(Root, "annexe.pdf")
        WritePdf(annex, "ANNEXE")
        ' Merges the annex after the report and applies the template, with its model and zones, to
        ' the merged pages too.
        WriteTemplates("<MergePDF>true</MergePDF><AddTemplateToMergePDF>true</AddTemplateToMergePDF><PDFNames><PDFName>" & annex & "</PDFName></PDFNames>")
        Dim started As String = Nothing
        Dim pages = Build(host, Rows(host, "ID = 1")(0), started)
        ' The report page comes first, then the annex page.
        Assert.Equal(2, pages.Length)
        Assert.Contains("Fiche Bern", pages(0))
        Assert.Contains("ANNEXE", pages(1))
        For i As Integer = 0 To 1
            ' The page zone counts both pages. "/ 1" would mean a page was numbered before the
            ' merge.
            Assert.Contains("Page " & (i + 1) & " / 2", pages(i))
            Assert.DoesNotContain("/ 1", pages(i))
            ' Splitting on MODELE gives one more piece than there are occurrences, so exactly 1
            ' means the model is stamped once per page.
            Assert.Equal(1, pages(i).Split({"MODELE"}, StringSplitOptions.None).Length - 1)
        Next
    End Sub
End Class
