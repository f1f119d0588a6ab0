/*
 * Runs the PhantomJs wrapper with an executable found by walking up from the test output folder.
 * It checks four things: the PNG size, the PDF paper format and orientation, the error raised when
 * a page cannot be opened, and the full text of a long error. PNG results are read from the file
 * header; PDF results are checked with pdfinfo and pdftotext through the PdfReportTests helpers.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Xunit;

namespace Welvoto.Pdf.Report.Tests
{
    public class PhantomJsTests
    {
        /// <summary>The PhantomJS stand-in, stubs/phantomjs/phantomjs, found from the test's folder up.</summary>
        static readonly string Exe = FindExe(AppDomain.CurrentDomain.BaseDirectory);

        /// <summary>
        /// Steps up one parent at a time until a folder holds the solution file. TrimEnd('/') makes
        /// GetDirectoryName return the parent rather than the same folder when the path ends with a
        /// slash.
        /// </summary>
        static string FindExe(string dir) =>
            File.Exists(Path.Combine(dir, "Topoforms.sln")) ? Path.Combine(dir, "stubs", "phantomjs", "phantomjs") : FindExe(Path.GetDirectoryName(dir.TrimEnd('/')));

        [Fact]
        public void HtmlToPngRendersTheWholeContent()
        {
            string dir = PdfReportTests.NewDir(), png = Path.Combine(dir, "arbre.png");
            new PhantomJs(Exe, dir).HtmlToPng("<div style='width:640px;height:480px;background:#0a0'>Platane</div>", png);

            byte[] data = File.ReadAllBytes(png);
            // Bytes 1 to 3 of the PNG signature spell "PNG".
            Assert.Equal("PNG", System.Text.Encoding.ASCII.GetString(data, 1, 3));
            // Width and height are big-endian 32-bit values in the IHDR chunk at offsets 16 and
            // 20. The ranges allow up to 60 pixels beyond the 640 by 480 div.
            int width = data[16] << 24 | data[17] << 16 | data[18] << 8 | data[19];
            int height = data[20] << 24 | data[21] << 16 | data[22] << 8 | data[23];
            Assert.InRange(width, 640, 700);
            Assert.InRange(height, 480, 540);
        }

        [Fact]
        public void HtmlToPdfUsesPaperFormatAndOrientation()
        {
            string dir = PdfReportTests.NewDir(), page = Path.Combine(dir, "fiche.html"), pdf = Path.Combine(dir, "fiche.pdf");
            File.WriteAllText(page, "<html><body><h1>Fiche arbre</h1><p>Platane commun</p></body></html>");
            var paper = new PaperSize(PaperSize.FORMAT_A5, PaperSize.ORIENTATION_LANDSCAPE, new PaperSizeBorder("1cm"));

            // A5 landscape is about 595 by 420 points, and the pdfinfo pattern allows small
            // deviations from that size.
            new PhantomJs(Exe, dir).HtmlToPdf(new Uri(page).AbsoluteUri, pdf, new ViewportSize(800, 600), paper);

            Assert.Matches(new Regex(@"Pages:\s+1\n"), PdfReportTests.Run("pdfinfo", pdf));
            Assert.Matches(new Regex(@"Page size:\s+59\d[.\d]* x 4[12]\d[.\d]* pts \(A5\)"), PdfReportTests.Run("pdfinfo", pdf));
            Assert.Contains("Platane commun", PdfReportTests.Pages(pdf)[0]);
        }

        [Fact]
        public void HtmlToPdfRaisesWhenThePageFailsToOpen()
        {
            string dir = PdfReportTests.NewDir();
            // When the page fails to open, the message carries the fixed French prefix and the
            // PhantomJS error text, and no PDF file is left behind.
            var ex = Assert.Throws<Exception>(() =>
                new PhantomJs(Exe, dir).HtmlToPdf(new Uri(Path.Combine(dir, "absente.html")).AbsoluteUri, Path.Combine(dir, "x.pdf"), new ViewportSize(800, 600), new PaperSize()));
            Assert.StartsWith("Erreur à l'exécution de PhantomJs: ", ex.Message);
            Assert.Contains("ERR_FILE_NOT_FOUND", ex.Message);
            Assert.False(File.Exists(Path.Combine(dir, "x.pdf")));
        }

        /// <summary>
        /// The 60-second timeout turns a blocked pipe into a test failure instead of a hang. The
        /// message must end with "xfin\n", which shows that none of the long error was cut off.
        /// </summary>
        [Fact(Timeout = 60000)]
        public async Task PhantomJsScriptToPngRaisesALongErrorWhole()
        {
            // 200 KB of standard error is more than a pipe holds: it must be read while PhantomJS runs.
            string dir = PdfReportTests.NewDir();
            var ex = await Assert.ThrowsAsync<Exception>(() => Task.Run(() =>
                new PhantomJs(Exe, dir).PhantomJsScriptToPng("throw new Error('x'.repeat(200000) + 'fin');", Path.Combine(dir, "x.png"))));
            Assert.EndsWith("xfin\n", ex.Message);
        }
    }
}
