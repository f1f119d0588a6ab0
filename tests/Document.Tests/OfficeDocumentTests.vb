Imports ClosedXML.Excel
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

''' <summary>The Excel button writes the bound rows through 010 clsExcel (and the Excel stand-in); the
''' Word button fills the thematic's template.docx with the row through template.xslt.</summary>
Public Class OfficeDocumentTests
    <Fact>
    Public Sub ExportsTheBoundRowsToExcel()
        Dim user As New Answers
        Dim host = NewHost(user)
        Dim dir As String = Path.Combine(Root, "xls")
        ' An Excel button set to create a document, saving files named after "Liste" in dir, bound
        ' to both rows.
        Dim btn = Bound(host, New C.DocumentExcelButton With {.Behaviour = C.DocumentExcelButton.BehaviourType.CreateDocument, .ExcelSavePath = dir, .ExcelFileName = "Liste"}, Rows(host))
        ' Opened runs the click and returns the path given to the desktop opener.
        Dim started As String = Opened(AddressOf btn.Click)
        ' The first message shown to the user is the save notice, with the folder put in place of
        ' %0.
        Assert.StartsWith(ControlRes("INF_SAVEEXCEL").Replace("%0", dir), user.Shown(0))
        ' The file name gets a suffix after "Liste_", and exactly one workbook must be written.
        Dim saved As String = Directory.GetFiles(dir, "Liste_*.xlsx").Single()
        Assert.Equal(saved, started)
        Using book As New XLWorkbook(saved)
            Dim sheet = book.Worksheet("DOC")
            ' The sheet is named after the table. Headers come from the column descriptions of the
            ' save_excel columns, so FILE, which has no description, is left out.
            Assert.Equal({"No", "Nom", "Date"}, {1, 2, 3}.Select(Function(c) sheet.Cell(1, c).GetString()))
            Assert.True(sheet.Cell(1, 2).Style.Font.Bold)
            ' Each header cell is bold and filled light gray.
            Assert.Equal(XLColor.FromColor(Drawing.Color.LightGray), sheet.Cell(1, 3).Style.Fill.BackgroundColor)
            ' Rows follow ID order: ID 1 is on sheet row 2.
            Assert.Equal({"1", "Bern"}, {1, 2}.Select(Function(c) sheet.Cell(2, c).GetString()))
            Assert.Equal(#3/14/2024#, CDate(sheet.Cell(2, 3).GetString()))        ' the short date of the culture
            ' Row 2 has DBNull in DAY, which is written as an empty cell.
            Assert.Equal({"2", "Neuchâtel", ""}, {1, 2, 3}.Select(Function(c) sheet.Cell(3, c).GetString()))
        End Using
    End Sub

    <Fact>
    Public Sub FillsTheWordTemplateWithTheRow()
        Dim host = NewHost(New Answers)
        ' The template folder is the thematic's Configuration folder plus WordTemplatePath.
        Dim dir As String = Path.Combine(Root, "Thematics/T/Configuration/Lettre")
        Directory.CreateDirectory(dir)
        ' A minimal template whose text "modèle" must not survive, since the saved body holds only
        ' the XSLT output.
        Using doc = WordprocessingDocument.Create(Path.Combine(dir, "template.docx"), DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            doc.AddMainDocumentPart().Document = New W.Document(New W.Body(New W.Paragraph(New W.Run(New W.Text("modèle")))))
        End Using
        ' The stylesheet matches a root DOC element, the row with one child element per column,
        ' and emits a WordprocessingML body showing NAME.
        File.WriteAllText(Path.Combine(dir, "template.xslt"),
            "<xsl:stylesheet version=""1.0"" xmlns:xsl=""http://www.w3.org/1999/XSL/Transform"" xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"">" &
            "<xsl:template match=""/DOC""><w:document><w:body><w:p><w:r><w:t>Lieu : <xsl:value-of select=""NAME""/></w:t></w:r></w:p></w:body></w:document></xsl:template></xsl:stylesheet>")
        Dim save As String = Path.Combine(Root, "word")
        ' [ID] in WordFileName takes the bound row's ID, giving Lettre_2.
        Dim btn = Bound(host, New C.DocumentWordButton With {.Behaviour = C.DocumentWordButton.BehaviourType.CreateDocument, .WordTemplatePath = "Lettre", .WordSavePath = save, .WordFileName = "Lettre_[ID]"}, Rows(host, "ID = 2"))
        Dim started As String = Opened(AddressOf btn.Click)
        ' A suffix follows Lettre_2_, and exactly one document must be written.
        Dim saved As String = Directory.GetFiles(save, "Lettre_2_*.docx").Single()
        Assert.Equal(saved, started)
        Using doc = WordprocessingDocument.Open(saved, False)
            Assert.Equal("Lieu : Neuchâtel", doc.MainDocumentPart.Document.Body.InnerText)
        End Using
    End Sub
End Class
