/*
 * Turns XML plus an XSLT into XHTML, renders it with XMLWorker into a temporary PDF in the working
 * directory, then has ProcessTemplate rewrite that PDF page by page into the output file. In that
 * rewrite, page 1 of a template PDF may be laid over each page and the text zones are drawn on
 * top. MergePdfFiles takes the same two-pass path, but builds the temporary file by copying the
 * pages of several PDFs. GenerateHtml stops after the transform. SetTemplate, AddTextZone and
 * AddTextPageZone only store state that ProcessTemplate reads, so they must be called before a
 * generate or merge call.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Xml.XPath;
using System.Xml;
using System.Xml.Xsl;
using iTextSharp.text;
using iTextSharp.text.pdf;
using iTextSharp.tool.xml;

namespace Welvoto.Pdf.Report
{
    /// <summary>
    /// Classe permettant de générer un rapport pdf
    /// </summary>
    public class PdfReport
    {
        #region ATTRIBUTS PRIVES
        /// <summary>
        /// Page size and margins, in PDF points, apply to the first-pass document only;
        /// ProcessTemplate reuses pageSize but not the margins.
        /// </summary>
        private Rectangle pageSize = iTextSharp.text.PageSize.A4;
        private float leftMargin = 50;

        private float rightMargin = 50;

        private float topMargin = 80;

        private float bottomMargin = 60;

        /// <summary>
        /// Set only by SetTemplate; nothing resets it, so once set every later generation applies
        /// the template.
        /// </summary>
        private bool useTemplate = false;

        private string templateFilePath = string.Empty;

        /// <summary>
        /// textZones are drawn with their text as given; textPageZones may hold {0} and {1}
        /// placeholders that are filled per page.
        /// </summary>
        private IList<TextZone> textZones;
        private IList<TextZone> textPageZones;
        #endregion ATTRIBUTS PRIVES

        #region CONSTRUCTEUR
        public PdfReport()
        {
            textZones = new List<TextZone>();
            textPageZones = new List<TextZone>();
        }

        public PdfReport(Rectangle size, float left, float right, float top, float bottom)
        {
            this.pageSize = size;
            this.leftMargin = left;
            this.rightMargin = right;
            this.topMargin = top;
            this.bottomMargin = bottom;
            textZones = new List<TextZone>();
            textPageZones = new List<TextZone>();
        }
        #endregion CONSTRUCTEUR


        #region METHODES PUBLIQUES
        /// <summary>
        /// The path is not checked here; PdfReader opens it only during GeneratePdf or
        /// MergePdfFiles, which is where a bad path fails.
        /// </summary>
        public void SetTemplate(string templateFilePath)
        {
            this.useTemplate = true;
            this.templateFilePath = templateFilePath;
        }

        public void AddTextZone(TextZone zone)
        {
            textZones.Add(zone);
        }

        public void AddTextPageZone(TextZone zone)
        {
            textPageZones.Add(zone);
        }

        /// <summary>
        /// The XML and XSLT readers are consumed by this call. Path.Combine returns outputFileName
        /// unchanged when it is an absolute path.
        /// </summary>
        public void GeneratePdf(XmlReader xmlReader, XmlReader xsltReader, string workingDirectory, string outputFileName)
        {
            Document document = new Document(pageSize, leftMargin, rightMargin, topMargin, bottomMargin);

            // The GUID name keeps concurrent calls in the same directory from clashing. The file
            // is deleted at the end, even when writing the final PDF fails.
            string tmpFilePath = Path.Combine(workingDirectory, Guid.NewGuid().ToString());

            using (MemoryStream htmlMemoryStream = new MemoryStream())
            {
                XPathDocument doc = new XPathDocument(xmlReader);
                XPathNavigator nav = doc.CreateNavigator();

                XslCompiledTransform transform = new XslCompiledTransform();
                transform.Load(xsltReader);
                transform.Transform(nav, null, htmlMemoryStream);

                // Transform leaves the position at the end of the HTML; without rewinding, the
                // parser would read nothing.
                htmlMemoryStream.Seek(0, SeekOrigin.Begin);

                // The package leaves the stream open on Close; it is disposed at the end of this block.
                using FileStream tmpStream = new FileStream(tmpFilePath, FileMode.Create, FileAccess.Write);
                bool parsed = false;
                try
                {
                    PdfWriter writer = PdfWriter.GetInstance(document, tmpStream);
                    document.Open();
                    using (StreamReader sr = new StreamReader(htmlMemoryStream))
                    {
                        iTextSharp.tool.xml.XMLWorkerHelper.GetInstance().ParseXHtml(writer, document, sr);
                    }
                    parsed = true;
                }
                finally
                {
                    // Closing the document flushes and closes the temporary file, which must
                    // happen before PdfReader opens it below. After a failed parse, closing may
                    // throw too ("no pages"); the parse error is the one raised.
                    try { document.Close(); }
                    catch (Exception) when (!parsed) { }
                }
            }

            // on ajoute la page template
            try
            {
            // The reader sits inside the try, so it is disposed before the finally deletes the
            // temporary file and no longer holds it open.
            using (PdfReader reader = new PdfReader(tmpFilePath))
            {
                if (useTemplate)
                {
                    using (PdfReader reader2 = new PdfReader(this.templateFilePath))
                    {
                        ProcessTemplate(reader, reader2, Path.Combine(workingDirectory, outputFileName));
                    }
                }
                else
                {
                    ProcessTemplate(reader, null, Path.Combine(workingDirectory, outputFileName));
                }
            }
            }
            finally
            {
                File.Delete(tmpFilePath);
            }
        }

        /// <summary>
        /// Pages are appended in list order, each input document whole. The result then goes
        /// through the same template and text-zone pass as GeneratePdf.
        /// </summary>
        public void MergePdfFiles(List<string> inputFileNames, string workingDirectory, string outputFileName)
        {
            string tmpFilePath = Path.Combine(workingDirectory, Guid.NewGuid().ToString());
            using (FileStream stream = new FileStream(tmpFilePath, FileMode.Create, FileAccess.Write))
            {
                Document document = new Document(pageSize, leftMargin, rightMargin, topMargin, bottomMargin);
                PdfCopy copy = new PdfCopy(document, stream);
                bool copied = false;
                try
                {
                    document.Open();
                    foreach (string inputFile in inputFileNames)
                    {
                        // Each input reader is disposed as soon as its pages are copied, so only
                        // one input file is open at a time.
                        using (PdfReader reader = new PdfReader(inputFile))
                        {
                            copy.AddDocument(reader);
                        }
                    }
                    copied = true;
                }
                finally
                {
                    // After a failed copy, closing may throw too; the copy error is the one raised.
                    try { document.Close(); }
                    catch (Exception) when (!copied) { }
                }
            }

            // on ajoute la page template
            try
            {
            // Second pass, identical to GeneratePdf: template overlay and text zones are applied
            // to the merged pages.
            using (PdfReader reader = new PdfReader(tmpFilePath))
            {
                if (useTemplate)
                {
                    using (PdfReader reader2 = new PdfReader(this.templateFilePath))
                    {
                        ProcessTemplate(reader, reader2, Path.Combine(workingDirectory, outputFileName));
                    }
                }
                else
                {
                    ProcessTemplate(reader, null, Path.Combine(workingDirectory, outputFileName));
                }
            }
            }
            finally
            {
                File.Delete(tmpFilePath);
            }
        }

        /// <summary>
        /// No PDF step here, so the template and text zones are ignored. outputFileName is used as
        /// given, with no working directory combined.
        /// </summary>
        public void GenerateHtml(XmlReader xmlReader, XmlReader xsltReader, string outputFileName)
        {
            using (MemoryStream htmlMemoryStream = new MemoryStream())
            {
                XPathDocument doc = new XPathDocument(xmlReader);
                XPathNavigator nav = doc.CreateNavigator();
                XslCompiledTransform transform = new XslCompiledTransform();

                transform.Load(xsltReader);
                transform.Transform(nav, null, htmlMemoryStream);

                using (FileStream fileStream = new FileStream(outputFileName, FileMode.Create, FileAccess.Write))
                {
                    htmlMemoryStream.WriteTo(fileStream);
                }
            }
        }
        #endregion METHODES PUBLIQUES

        #region METHODES PRIVEES
        /// <summary>
        /// For each input page this draws, in order: the imported page, page 1 of the template, the
        /// page-numbered zones, the fixed zones, and then the copied links. Because later layers
        /// are painted over earlier ones, the template covers the content wherever it is opaque.
        /// </summary>
        private void ProcessTemplate(PdfReader input, PdfReader template, string outputFilePath)
        {
            // Imported pages are stamped at the origin without scaling, so an input page larger
            // than pageSize is cropped on the right and top.
            Document document = new Document(pageSize);
            using FileStream outputStream = new FileStream(outputFilePath, FileMode.Create, FileAccess.Write);
            try
            {
                PdfWriter writer = PdfWriter.GetInstance(document, outputStream);
                document.Open();
                PdfContentByte cb = writer.DirectContent;
                // PDF page numbers are 1-based, so i runs from 1 to NumberOfPages inclusive and is
                // also the number shown in page zones.
                for (int i = 1; i < input.NumberOfPages + 1; i++)
                {
                    document.NewPage();
                    PdfImportedPage page = writer.GetImportedPage(input, i);
                    cb.AddTemplate(page, 0, 0);
                    if (useTemplate)
                    {
                        // The same first template page is reused for every output page, whatever
                        // the template's page count.
                        PdfImportedPage page2 = writer.GetImportedPage(template, 1);
                        cb.AddTemplate(page2, 0, 0);
                    }
                    foreach (TextZone zone in this.textPageZones)
                    {
                        string text = zone.Text;
                        // For example, "Page {0} / {1}" on page 2 of 5 becomes "Page 2 / 5", and
                        // "Page {0}" becomes "Page 2". Text holding only {1} is drawn literally,
                        // and any placeholder above {1} makes string.Format throw.
                        if (zone.Text.Contains("{0}"))
                        {
                            if (zone.Text.Contains("{1}"))
                                text = string.Format(zone.Text, i, input.NumberOfPages);
                            else text = string.Format(zone.Text, i);
                        }
                        // Every zone gets its own text block, so font and colour are set anew and
                        // one zone's settings do not carry over to the next.
                        cb.BeginText();
                        cb.SetFontAndSize(zone.Font, zone.FontSize);
                        // The RGB array is read by index, so a zone's colour array needs at least
                        // three entries.
                        cb.SetRGBColorFill(zone.RGB[0], zone.RGB[1], zone.RGB[2]);
                        cb.ShowTextAligned(zone.Alignement, text, zone.PosX, zone.PosY, zone.Rotation);
                        cb.EndText();
                    }
                    foreach (TextZone zone in this.textZones)
                    {
                        cb.BeginText();
                        cb.SetFontAndSize(zone.Font, zone.FontSize);
                        cb.SetRGBColorFill(zone.RGB[0], zone.RGB[1], zone.RGB[2]);
                        cb.ShowTextAligned(zone.Alignement, zone.Text, zone.PosX, zone.PosY, zone.Rotation);
                        cb.EndText();
                    }
                    // Imported pages lose their annotations, so each link is rebuilt through
                    // CreateAnnotation against the new writer to keep it clickable.
                    if (input.GetLinks(i) != null && input.GetLinks(i).Count > 0)
                    {
                        List<PdfAnnotation.PdfImportedLink> links = input.GetLinks(i);
                        for (int j = 0; j < links.Count; j++)
                        {
                            writer.AddAnnotation(links[j].CreateAnnotation(writer));
                        }
                    }
                }

            }
            finally
            {
                // The document is closed even after a failure. The output stream is disposed
                // later, at the end of the method, because its using declaration reaches that far.
                document.Close();
            }
        }
        #endregion METHODES PRIVEES

    }
}
