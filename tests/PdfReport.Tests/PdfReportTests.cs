/*
 * Tests PdfReport end to end. XML is turned by an XSLT into HTML, which is laid out as a PDF over
 * a template page, with fixed and page-numbered text zones; merging PDFs and writing plain HTML
 * are tested too. PDF results are checked with the command-line tools pdftotext, pdfimages and
 * pdffonts, started as child processes, so they must be on the PATH. Each test writes into its own
 * GUID-named folder. NewDir, Run and Pages are also used by PhantomJsTests.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Xml;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Xunit;

namespace Welvoto.Pdf.Report.Tests
{
    public class PdfReportTests
    {
        /// <summary>
        /// The stylesheet emits a head with a title, an optional img taken from the photo
        /// attribute, an h1, and one paragraph per arbre. The title lets a test prove that the head
        /// is not drawn.
        /// </summary>
        const string Xslt = @"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>
  <xsl:template match='/'><html><head><title>Fiche</title></head><body>
    <xsl:if test='arbres/@photo'><img src='{arbres/@photo}'/></xsl:if><h1>Arbres</h1>
    <xsl:for-each select='arbres/arbre'><p><xsl:value-of select='@nom'/></p></xsl:for-each></body></html></xsl:template>
</xsl:stylesheet>";

        /// <summary>
        /// Creates temp/PdfReport.Tests/&lt;guid&gt;, parents included, and returns its absolute
        /// path.
        /// </summary>
        internal static string NewDir() =>
            Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "PdfReport.Tests", Guid.NewGuid().ToString())).FullName;

        static XmlReader Xml(string text) => XmlReader.Create(new StringReader(text));

        /// <summary>
        /// Arbres(2) gives &lt;arbres&gt;&lt;arbre nom='Platane 1'/&gt;&lt;arbre nom='Platane
        /// 2'/&gt;&lt;/arbres&gt;. The photo path is placed inside an apostrophe-quoted attribute
        /// as is, so it must not contain an apostrophe.
        /// </summary>
        static string Arbres(int count, string photo = null)
        {
            string xml = photo == null ? "<arbres>" : "<arbres photo='" + photo + "'>";
            for (int i = 1; i <= count; i++) xml += "<arbre nom='Platane " + i + "'/>";
            return xml + "</arbres>";
        }

        /// <summary>
        /// Only standard output is redirected. It is read to the end before WaitForExit, because
        /// waiting first could block once the child fills the pipe. The output is returned whatever
        /// the exit code.
        /// </summary>
        internal static string Run(string exe, string args)
        {
            var p = Process.Start(new ProcessStartInfo(exe, args) { UseShellExecute = false, RedirectStandardOutput = true });
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return output;
        }

        /// <summary>Text of each page, by pdftotext.</summary>
        internal static string[] Pages(string pdf) => Run("pdftotext", "\"" + pdf + "\" -").TrimEnd('\f').Split('\f');

        /// <summary>
        /// Writes a one-page A4 PDF holding one paragraph. The stream is disposed after
        /// document.Close, so the file is complete before its path is returned.
        /// </summary>
        static string OnePagePdf(string dir, string name, string text)
        {
            string path = Path.Combine(dir, name);
            using (var stream = new FileStream(path, FileMode.Create))
            {
                var document = new Document(PageSize.A4);
                PdfWriter.GetInstance(document, stream);
                document.Open();
                document.Add(new Paragraph(text));
                document.Close();
            }
            return path;
        }

        /// <summary>
        /// Builds a size-10 text zone at horizontal position x, with the other position values
        /// fixed at 20 and 0. The default font is the built-in Helvetica with CP1252 encoding, not
        /// embedded.
        /// </summary>
        static TextZone Zone(string text, int align, float x, BaseFont font = null)
        {
            var zone = new TextZone(text, font ?? BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, false), 10);
            zone.SetPosition(align, x, 20, 0);
            return zone;
        }

        [Fact]
        public void GeneratePdfLaysTemplateAndZonesOnEveryPage()
        {
            string dir = NewDir(), photo = Path.Combine(dir, "photo.png");
            using (var bitmap = new System.Drawing.Bitmap(800, 100)) bitmap.Save(photo, System.Drawing.Imaging.ImageFormat.Png);
            // As 005 and 009 do: a TrueType font from a registered folder (fonts-liberation).
            FontFactory.RegisterDirectory("/usr/share/fonts/truetype/liberation");
            var report = new PdfReport();
            report.SetTemplate(OnePagePdf(dir, "template.pdf", "MODELE JALTERIA"));
            report.AddTextZone(Zone("Rapport des arbres", PdfContentByte.ALIGN_LEFT, 50, FontFactory.GetFont("Liberation Sans", "Cp1252", true).BaseFont));
            report.AddTextPageZone(Zone("Page {0} / {1}", PdfContentByte.ALIGN_RIGHT, 545));

            report.GeneratePdf(Xml(Arbres(60, photo)), Xml(Xslt), dir, "arbres.pdf");

            string pdf = Path.Combine(dir, "arbres.pdf"), images = Run("pdfimages", "-list \"" + pdf + "\"");
            // pdfimages lists the photo on page 1 with its full 800 by 100 pixels.
            Assert.Matches(@"\n +1 +0 image +800 +100 ", images);
            // The fixed zone's font was taken from the registered TrueType folder with embedding
            // on, so its name appears in the pdffonts listing.
            Assert.Contains("LiberationSans", Run("pdffonts", "\"" + pdf + "\""));
            string[] pages = Pages(pdf);
            Assert.Equal(2, pages.Length);
            Assert.Contains("Platane 1\n", pages[0]);
            Assert.Contains("Platane 60", pages[1]);
            // "Fiche" is only in the head's title, so its absence shows that the head was dropped.
            Assert.DoesNotContain("Fiche", pages[0]);
            for (int i = 0; i < 2; i++)
            {
                Assert.Contains("MODELE JALTERIA", pages[i]);
                Assert.Contains("Rapport des arbres", pages[i]);
                Assert.Contains("Page " + (i + 1) + " / 2", pages[i]);
            }
            // Only the output, the photo and the template remain in the folder, so GeneratePdf
            // leaves no intermediate files.
            Assert.Equal(new[] { "arbres.pdf", "photo.png", "template.pdf" }, Directory.GetFiles(dir).Select(Path.GetFileName).OrderBy(n => n));
        }

        [Fact]
        public void GeneratePdfRaisesTheParseErrorNotTheEmptyDocument()
        {
            string dir = NewDir();
            var ex = Assert.ThrowsAny<IOException>(() =>
                new PdfReport().GeneratePdf(Xml(Arbres(0, Path.Combine(dir, "absente.png"))), Xml(Xslt), dir, "vide.pdf"));
            Assert.Contains("absente.png", ex.Message);
        }

        [Fact]
        public void MergePdfFilesAppendsInOrderWithPageZones()
        {
            string dir = NewDir();
            var report = new PdfReport();
            report.AddTextPageZone(Zone("Page {0}", PdfContentByte.ALIGN_CENTER, 300));
            var inputs = new List<string> { OnePagePdf(dir, "a.pdf", "Premier"), OnePagePdf(dir, "b.pdf", "Second") };

            report.MergePdfFiles(inputs, dir, "fusion.pdf");

            string[] pages = Pages(Path.Combine(dir, "fusion.pdf"));
            Assert.Equal(2, pages.Length);
            Assert.Contains("Premier", pages[0]);
            Assert.Contains("Page 1", pages[0]);
            Assert.Contains("Second", pages[1]);
            Assert.Contains("Page 2", pages[1]);
        }

        [Fact]
        public void MergePdfFilesRaisesTheMissingFile()
        {
            string dir = NewDir();
            var ex = Assert.ThrowsAny<IOException>(() =>
                new PdfReport().MergePdfFiles(new List<string> { Path.Combine(dir, "absent.pdf") }, dir, "fusion.pdf"));
            Assert.Contains("absent.pdf", ex.Message);
        }

        [Fact]
        public void GenerateHtmlWritesTheTransform()
        {
            string file = Path.Combine(NewDir(), "arbres.html");
            new PdfReport().GenerateHtml(Xml(Arbres(2)), Xml(Xslt), file);
            string html = File.ReadAllText(file);
            Assert.Contains("<h1>Arbres</h1>", html);
            Assert.Contains("<p>Platane 2</p>", html);
        }
    }
}
