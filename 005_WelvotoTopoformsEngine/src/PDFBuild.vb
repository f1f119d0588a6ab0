' Turns a data row, with its related parent and child rows, into XML, then renders that XML
' through an XSLT file into a PDF with PdfReport, and can append further PDF files to the result.
' GetTemplate reads layout, font, text zones and merge settings from a template XML file into a
' PDFTemplate. CreateXmlData builds the XML through the recursive WriteXmlTable, which calls
' WriteXmlValue for the columns of each row. BuildPDF takes such an XML string and a template, and
' returns the path of the PDF it wrote.
Imports System.Text
Imports System.IO
Imports System.Xml
Imports Welvoto.Topoforms.Engine.Control
Imports Welvoto.Topoforms.Engine.Data
Imports Welvoto.Topoforms.Engine.Control.GetImage
Imports Welvoto.Topoforms.Engine.API
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Welvoto.Pdf.Report

''' <summary>
''' The class has no fields, so each method works only from its arguments.
''' </summary>
Public Class PDFBuild

    'pour avoir un nom de fichier unique
    Public Function GetReportId(ByVal nom As String) As String
        ' Uses local time to the second, so "Fiche" becomes "Fiche_yyyyMMdd-HHmmss". Two calls
        ' with the same name in the same second return the same id.
        Dim result As String
        Dim dateToday As Date = Date.Now
        result = dateToday.ToString("yyyyMMdd-HHmmss")
        Return String.Format("{0}_{1}", nom, result)
    End Function

    'permet de créer de créer la structure du fichier xml en fonction des informations contenues dans le modèle de fiche pdf
    Public Function CreateXmlData(ByVal pRow As Data.IRow, ByVal imgFileName As String, ByVal legend As LegendInfo, ByVal xmlFileName As String) As String
        ' The same tree is written twice: once into the returned string and once into xmlFileName.
        ' A failure while writing the file is ignored, so the string is still returned. A failure
        ' while building the string is wrapped in AppException.
        Try
            Dim pTable As Data.ITable = pRow.Table
            Dim result As New StringBuilder
            Dim xmlWriter As XmlWriter = XmlWriter.Create(result)
            xmlWriter.WriteStartDocument()
            ' Passing Nothing as the relation marks the root row, so every parent relation is
            ' written, and the image and legend are attached here only.
            WriteXmlTable(xmlWriter, pTable, pRow, Nothing, imgFileName, legend)
            xmlWriter.WriteEndDocument()
            xmlWriter.Flush()
            xmlWriter.Close()
            Try
                ' Any existing file is removed first, so a write that fails partway leaves no
                ' stale copy from an earlier run.
                If File.Exists(xmlFileName) Then
                    File.Delete(xmlFileName)
                End If
                Dim xmlWriterFile As XmlWriter = XmlWriter.Create(xmlFileName)
                xmlWriterFile.WriteStartDocument()
                WriteXmlTable(xmlWriterFile, pTable, pRow, Nothing, imgFileName, legend)
                xmlWriterFile.WriteEndDocument()
                xmlWriterFile.Flush()
                xmlWriterFile.Close()
            Catch ex As Exception
                'fichier xml pas généré
            End Try
            Return result.ToString()
        Catch ex As Exception
            Throw New AppException(ex, "Une erreur s'est produite lors de la génération du fichier xml pour la création du PDF.")
        End Try
    End Function

    'permet de renseigner dans le fichier xml les données qui serviront à créer le pdf
    Private Sub WriteXmlTable(ByVal pWriter As XmlWriter, ByVal pTable As Data.ITable, ByVal pRow As Data.IRow, ByVal pRelation As DataRelation, ByVal imgFileName As String, ByVal finalLegend As LegendInfo)
        ' Writes one element named after the table, containing the row's columns, the optional
        ' Carte and LegendInfo, one element per parent row, and one wrapper per child relation
        ' that holds the child rows, each written recursively.
        Try
            Dim pLegendLayer As GetImage.LegendLayer
            Dim pLegendLayerInfo As GetImage.LegendLayerInfo
            pWriter.WriteStartElement(pTable.Name)
            WriteXmlValue(pWriter, pTable, pRow)
            'on ajoute l'image de la carte
            If imgFileName <> String.Empty Then
                pWriter.WriteElementString("Carte", imgFileName)
            End If
            'on ajoute la légende
            If finalLegend IsNot Nothing Then
                pWriter.WriteStartElement("LegendInfo")
                For Each pLegendLayer In finalLegend.layers
                    pWriter.WriteStartElement("LegendLayer")
                    pWriter.WriteElementString("LayerId", pLegendLayer.layerId)
                    pWriter.WriteElementString("LayerName", pLegendLayer.layerName)
                    For Each pLegendLayerInfo In pLegendLayer.legend
                        pWriter.WriteStartElement("LegendLayerInfo")
                        pWriter.WriteElementString("Label", pLegendLayerInfo.label)
                        pWriter.WriteElementString("Url", pLegendLayerInfo.url)
                        pWriter.WriteElementString("Height", pLegendLayerInfo.height)
                        pWriter.WriteElementString("Width", pLegendLayerInfo.width)
                        pWriter.WriteEndElement() 'LegendLayerInfo
                    Next
                    pWriter.WriteEndElement() 'LegendLayer
                Next
                pWriter.WriteEndElement() 'LegendInfo
            End If
            Dim pParentRelation As DataRelation
            Dim pParentTable As Data.ITable
            Dim pParentRow As Data.IRow
            'Ajout des données parents
            For Each pParentRelation In CType(pTable, DataTable).ParentRelations
                ' And binds tighter than Or, so this reads as (came through a relation other than
                ' this one) or (root). A Lot row reached through relation Parcelle_Lot therefore
                ' skips the Parcelle parent it came from, but still writes a Commune parent
                ' reached through another relation. Parent rows are written one level deep only,
                ' with their columns and without their own relations.
                If pRelation IsNot Nothing AndAlso pParentRelation.RelationName <> pRelation.RelationName Or pRelation Is Nothing Then
                    pParentTable = pParentRelation.ParentTable
                    pParentRow = pRow.GetParentRow(pParentRelation.RelationName)
                    If pParentRow IsNot Nothing Then
                        pWriter.WriteStartElement(pParentTable.Name)
                        WriteXmlValue(pWriter, pParentTable, pParentRow)
                        pWriter.WriteEndElement()
                    End If
                End If
            Next
            'Ajout des données enfants
            Dim pChildRelation As DataRelation
            Dim pChildTable As Data.ITable
            Dim pChildRows As Data.IRow()
            Dim pChildRow As DataRow
            For Each pChildRelation In CType(pTable, DataTable).ChildRelations
                pChildTable = pChildRelation.ChildTable
                pChildRows = pRow.GetChildRows(pChildRelation.RelationName)
                ' A relation with no child rows produces no wrapper element at all.
                If pChildRows IsNot Nothing AndAlso pChildRows.Length > 0 Then
                    pWriter.WriteStartElement(pChildRelation.RelationName)
                    For Each pChildRow In pChildRows
                        ' Child rows receive no image and no legend, and pass their relation so
                        ' that its parent is not written again.
                        WriteXmlTable(pWriter, pChildTable, pChildRow, pChildRelation, String.Empty, Nothing)
                    Next
                    pWriter.WriteEndElement()
                End If
            Next
            pWriter.WriteEndElement()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    'permet de renseigner dans le fichier xml les données qui serviront à créer le pdf
    Private Sub WriteXmlValue(ByVal pWriter As XmlWriter, ByVal pTable As DataTable, ByVal pRow As DataRow)
        ' Each column becomes an element named after the column, so column names must be valid XML
        ' names or the writer throws.
        Try
            Dim pColumn As DataColumn
            For Each pColumn In pTable.Columns
                ' DBNull is written as an empty element, so in the XML a null cannot be told apart
                ' from an empty string.
                If TypeOf (pRow.Item(pColumn.ColumnName)) Is System.DBNull Then
                    pWriter.WriteElementString(pColumn.ColumnName, String.Empty)
                Else
                    ' The value is converted to text by Visual Basic's implicit conversion before
                    ' it is written.
                    pWriter.WriteElementString(pColumn.ColumnName, pRow.Item(pColumn.ColumnName))
                End If

            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' permet de créer le pdf
    ''' </summary>                  
    ''' <param name="xmlData">les données enregsitrées dans un fichier temporaire</param>                     
    ''' <param name="reportXmlPath">chemin d'accès au fichier xml à utiliser</param>
    ''' <param name="reportSavePath">chemin d'accès où sera sauvegardé le rapport pdf</param>
    ''' <param name="xsltName">nom du fichier xslt à utiliser</param>
    ''' <param name="templatePDF">nom du modèle de fiche à utiliser</param>
    ''' <param name="template">le template de pdf</param>
    ''' <returns>le chemin du fichier pdf</returns>        
    Public Function BuildPDF(ByVal xmlData As String, ByVal reportXmlPath As String, ByVal reportSavePath As String, ByVal reportName As String, ByVal xsltName As String, ByVal templatePDF As String, ByVal template As PDFTemplate, ByVal format As Rectangle) As String
        Try
            Dim xdoc As New XmlDocument()
            ' With no resolver, external entities and DTDs in the data are not fetched while it is
            ' loaded.
            xdoc.XmlResolver = Nothing
            xdoc.LoadXml(xmlData)
            ' This report holds the page model and the text zones. It is the one used unless the
            ' merge is asked to add the template.
            Dim pdfReport As New Welvoto.Pdf.Report.PdfReport(template.Format, template.MarginLeft, template.MarginRight, template.MarginTop, template.MarginBottom)
            If template.UseModel Then
                pdfReport.SetTemplate(templatePDF)
            End If
            ' Fonts are registered from the template's directory, and the named font is loaded
            ' with Cp1252 encoding and set to be embedded.
            FontFactory.RegisterDirectory(template.Font.FontDirectory)
            Dim baseFont As BaseFont = FontFactory.GetFont(template.Font.FontName, "Cp1252", True).BaseFont
            'textDateZone
            For Each textZone As PDFTemplateZone In template.TextDateZones
                Dim textZoneP As New Welvoto.Pdf.Report.TextZone(Date.Now.ToString(textZone.Text), baseFont, textZone.FontSize)
                textZoneP.SetPosition(textZone.Alignement, textZone.PositionX, textZone.PositionY, textZone.Rotation)
                ' FontColor is read as red, green and blue at indexes 0 to 2, so it must hold at
                ' least three values.
                textZoneP.SetRGBColorFill(textZone.FontColor(0), textZone.FontColor(1), textZone.FontColor(2))
                pdfReport.AddTextZone(textZoneP)
            Next
            'TextPageZone
            For Each textZone As PDFTemplateZone In template.TextPageZones
                Dim textZoneP As New Welvoto.Pdf.Report.TextZone(textZone.Text, baseFont, textZone.FontSize)
                textZoneP.SetPosition(textZone.Alignement, textZone.PositionX, textZone.PositionY, textZone.Rotation)
                textZoneP.SetRGBColorFill(textZone.FontColor(0), textZone.FontColor(1), textZone.FontColor(2))
                pdfReport.AddTextPageZone(textZoneP)
            Next
            'TextZone
            For Each textZone As PDFTemplateZone In template.TextZones
                Dim textZoneP As New Welvoto.Pdf.Report.TextZone(textZone.Text, baseFont, textZone.FontSize)
                textZoneP.SetPosition(textZone.Alignement, textZone.PositionX, textZone.PositionY, textZone.Rotation)
                textZoneP.SetRGBColorFill(textZone.FontColor(0), textZone.FontColor(1), textZone.FontColor(2))
                pdfReport.AddTextZone(textZoneP)
            Next
            Using xmlReader As New XmlNodeReader(xdoc)
                ' The XSLT is opened from the path or URI in xsltName, with external resolution
                ' turned off as well.
                Using xsltReader As New XmlTextReader(xsltName)
                    xsltReader.XmlResolver = Nothing
                    ' The PDF is written as reportName inside reportSavePath, the same path
                    ' returned below. When the merge adds the template, the report is generated
                    ' bare, so template and zones are laid once on its pages.
                    If template.mergePDF AndAlso template.addTemplateToMergePDF Then
                        Dim pdfReportBare As New Welvoto.Pdf.Report.PdfReport(template.Format, template.MarginLeft, template.MarginRight, template.MarginTop, template.MarginBottom)
                        pdfReportBare.GeneratePdf(xmlReader, xsltReader, reportSavePath, reportName)
                    Else
                        pdfReport.GeneratePdf(xmlReader, xsltReader, reportSavePath, reportName)
                    End If
                End Using
            End Using
            If template.mergePDF Then
                ' The generated report is put first so merged files follow it; a copy of
                ' template.pdfNames is used, so a later call with the same template starts
                ' from the original list.
                Dim pdfNames As New List(Of String)(template.pdfNames)
                pdfNames.Insert(0, Path.Combine(reportSavePath, reportName))
                ' Each field name is an XPath run against the data XML. The inner text of each
                ' child node of every match is added as a file path, so the order is: report,
                ' fixed template files, then these. A leaf such as <Doc>a.pdf</Doc> adds "a.pdf"
                ' through its text node.
                For Each fieldName As String In template.pdfFieldNames
                    Dim myList As XmlNodeList = xdoc.SelectNodes(fieldName)
                    For i As Integer = 0 To myList.Count - 1
                        For Each n As XmlNode In myList.Item(i)
                            pdfNames.Add(n.InnerText)
                        Next
                    Next
                Next
                Try
                    ' When adding the template, the merge goes through the report that carries the
                    ' template and zones. Otherwise it goes through a fresh report with the same
                    ' format and margins.
                    If template.addTemplateToMergePDF Then
                        pdfReport.MergePdfFiles(pdfNames, reportSavePath, reportName)
                    Else
                        Dim pdfReportMerge As New Welvoto.Pdf.Report.PdfReport(template.Format, template.MarginLeft, template.MarginRight, template.MarginTop, template.MarginBottom)
                        pdfReportMerge.MergePdfFiles(pdfNames, reportSavePath, reportName)
                    End If
                Catch ex As IOException
                    Dim appExc As New AppException(ex, "Un des fichiers à intégrer dans le pdf n'existe pas.")
                    appExc.ShowMsg()
                Catch ex As Exception
                    Throw ex
                End Try
            End If
            Return Path.Combine(reportSavePath, reportName)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'permet de renvoyer le modèle de pdf à créer
    Public Function GetTemplate(ByVal templateFile As String) As PDFTemplate
        ' Format, Margins, UseModel and Font with its Directory and Name must exist, or reading
        ' InnerText throws NullReferenceException. The sections read through GetInnerText may be
        ' left out.
        Dim template As New PDFTemplate
        Dim xdoc As New XmlDocument()
        xdoc.XmlResolver = Nothing
        xdoc.Load(templateFile)
        template.SetFormat(xdoc.SelectSingleNode("/Template/Format").InnerText)
        template.SetMargins(xdoc.SelectSingleNode("/Template/Margins").InnerText)
        template.SetUseModel(xdoc.SelectSingleNode("/Template/UseModel").InnerText)

        ' This path has no leading slash, so it is resolved from the document node, which reaches
        ' the same root Template element.
        Dim nodeFont As XmlNode = xdoc.SelectSingleNode("Template/Font")
        template.Font.SetFontDirectory(nodeFont.SelectSingleNode("Directory").InnerText)
        template.Font.SetFontName(nodeFont.SelectSingleNode("Name").InnerText)

        For Each node As XmlNode In xdoc.SelectNodes("/Template/TextDateZones/TextDateZone")
            template.TextDateZones.Add(GetTemplateZone(template, node))
        Next
        For Each node As XmlNode In xdoc.SelectNodes("/Template/TextPageZones/TextPageZone")
            template.TextPageZones.Add(GetTemplateZone(template, node))
        Next
        For Each node As XmlNode In xdoc.SelectNodes("/Template/TextZones/TextZone")
            template.TextZones.Add(GetTemplateZone(template, node))
        Next
        ' CBool accepts "True", "False" or a numeric string. Any other text throws, and a missing
        ' node leaves the cartography settings off.
        If xdoc.SelectSingleNode("/Template/UseCartoService") IsNot Nothing AndAlso CBool(xdoc.SelectSingleNode("/Template/UseCartoService").InnerText) Then
            template.useCartoService = True
            template.backgroundService = GetInnerText(xdoc, "/Template/BackgroundService")
            template.mainService = GetInnerText(xdoc, "/Template/MainService")
            template.mainUser = GetInnerText(xdoc, "/Template/MainUser")
            template.mainPassword = GetInnerText(xdoc, "/Template/MainPassword")
            template.referer = GetInnerText(xdoc, "/Template/Referer")
            template.tokenService = GetInnerText(xdoc, "/Template/TokenService")
            template.usePortal = GetInnerBool(xdoc, "/Template/UsePortal")
            template.addLegend = GetInnerBool(xdoc, "/Template/AddLegend")
            ' A missing ImageSize or ImageFactor gives an empty string, and CInt or CDbl then
            ' throws. CDbl reads the decimal separator of the current culture.
            template.imageSize = CInt(GetInnerText(xdoc, "/Template/ImageSize"))
            template.imageFactor = CDbl(GetInnerText(xdoc, "/Template/ImageFactor"))
            template.showLayers = GetInnerText(xdoc, "/Template/ShowLayers")

            template.criterias = New List(Of PDFTemplateCriteria)
            Dim criteria As PDFTemplateCriteria
            For Each node As XmlNode In xdoc.SelectNodes("/Template/Criterias/Criteria")
                criteria = New PDFTemplateCriteria()
                criteria.clause = node.SelectSingleNode("Clause").InnerText
                criteria.layerId = node.SelectSingleNode("LayerId").InnerText
                criteria.layerName = node.SelectSingleNode("LayerName").InnerText
                template.criterias.Add(criteria)
            Next
        Else
            ' In this case criterias and the other cartography fields are left unset.
            template.useCartoService = False
        End If
        If xdoc.SelectSingleNode("/Template/MergePDF") IsNot Nothing AndAlso CBool(xdoc.SelectSingleNode("/Template/MergePDF").InnerText) Then
            template.mergePDF = True
            ' When the tag is absent, addTemplateToMergePDF keeps its default.
            If xdoc.SelectSingleNode("/Template/AddTemplateToMergePDF") IsNot Nothing Then
                template.addTemplateToMergePDF = CBool(GetInnerText(xdoc, "/Template/AddTemplateToMergePDF"))
            End If
            template.pdfFieldNames = New List(Of String)
            ' From each PDFFieldNames element, only its first PDFFieldName child is taken.
            For Each lf As XmlNode In xdoc.SelectNodes("/Template/PDFFieldNames")
                If lf.SelectSingleNode("PDFFieldName") IsNot Nothing Then
                    template.pdfFieldNames.Add(lf.SelectSingleNode("PDFFieldName").InnerText)
                End If
            Next
            template.pdfNames = New List(Of String)
            If xdoc.SelectNodes("/Template/PDFNames") IsNot Nothing Then
                Dim myList As XmlNodeList = xdoc.SelectNodes("/Template/PDFNames")
                For i As Integer = 0 To myList.Count - 1
                    ' The text of every child node of each PDFNames element is a fixed file path,
                    ' merged after the generated report.
                    For Each n As XmlNode In myList.Item(i)
                        template.pdfNames.Add(n.InnerText)
                    Next

                Next
            End If
        Else
            template.mergePDF = False
        End If
        Return template
    End Function

    'permet de renvoyer une zone du modèle de pdf
    Public Function GetTemplateZone(ByVal template As PDFTemplate, ByVal node As XmlNode) As PDFTemplateZone
        ' Text, FontSize, Alignement, HorizontalPosition and VerticalPosition, each with a from
        ' attribute, Rotation and Color must all be present or this throws. Each setter receives
        ' the raw string.
        Dim templateZone As New PDFTemplateZone(template.Format, template.Dimensions)
        templateZone.Text = node.SelectSingleNode("Text").InnerText
        templateZone.SetFontSize(node.SelectSingleNode("FontSize").InnerText)
        templateZone.SetAlignement(node.SelectSingleNode("Alignement").InnerText)
        Dim nodeHP As XmlNode = node.SelectSingleNode("HorizontalPosition")
        ' The from attribute is passed together with the value, so that the setter has both to fix
        ' the position.
        templateZone.SetPositionX(nodeHP.Attributes("from").Value, nodeHP.InnerText)
        Dim nodeVP As XmlNode = node.SelectSingleNode("VerticalPosition")
        templateZone.SetPositionY(nodeVP.Attributes("from").Value, nodeVP.InnerText)
        templateZone.SetRotation(node.SelectSingleNode("Rotation").InnerText)
        templateZone.SetFontColor(node.SelectSingleNode("Color").InnerText)
        Return templateZone
    End Function

    ''' <summary>
    ''' Returns an empty string for a missing tag, so optional settings do not throw here.
    ''' </summary>
    Private Function GetInnerText(ByVal doc As XmlDocument, ByVal tag As String) As String
        If doc.SelectSingleNode(tag) IsNot Nothing Then
            Return doc.SelectSingleNode(tag).InnerText
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>
    ''' A missing tag gives False. Text that is present but not convertible makes CBool throw.
    ''' </summary>
    Private Function GetInnerBool(ByVal doc As XmlDocument, ByVal tag As String) As Boolean
        Return (doc.SelectSingleNode(tag) IsNot Nothing AndAlso CBool(doc.SelectSingleNode(tag).InnerText))
    End Function

End Class
