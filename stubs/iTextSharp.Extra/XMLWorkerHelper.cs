// Stand-in for the XML worker's XMLWorkerHelper, which iTextSharp.LGPLv2.Core does not hold:
// the XHTML is parsed into elements by the package's html.simpleparser.HtmlWorker.
using System.IO;
using System.Text.RegularExpressions;
using System.util;
using iTextSharp.text;
using iTextSharp.text.html.simpleparser;
using iTextSharp.text.pdf;

namespace iTextSharp.tool.xml
{
    public class XMLWorkerHelper
    {
        private static readonly XMLWorkerHelper instance = new XMLWorkerHelper();

        public static XMLWorkerHelper GetInstance()
        {
            return instance;
        }

        /// <summary>Parses the XHTML read from reader into the open document written by writer.
        /// The head (title, style) is not drawn.</summary>
        public void ParseXHtml(PdfWriter writer, Document document, TextReader reader)
        {
            string xhtml = Regex.Replace(reader.ReadToEnd(), "<head[\\s>].*?</head>", "", RegexOptions.Singleline | RegexOptions.IgnoreCase);
            var worker = new Worker(document);
            worker.InterfaceProps = new NullValueDictionary<string, object> { ["img_provider"] = new FitImage() };
            worker.Parse(new StringReader(xhtml));
        }

        private static readonly int[] FontSizes = { 8, 10, 12, 14, 18, 24, 36 };

        /// <summary>HTML font sizes 1-7 (and headings h1-h6, sizes 6-1) are handed to the package in
        /// points, which it reads as given; its own reading of the bare number gives a few points.</summary>
        private class Worker : HtmlWorker
        {
            public Worker(IDocListener document) : base(document) { }

            public override void StartElement(string tag, INullValueDictionary<string, string> h)
            {
                string size = h["size"] ?? (Regex.IsMatch(tag, "^h[1-6]$") ? (7 - (tag[1] - '0')).ToString() : null);
                if (int.TryParse(size, out int n) && n >= 1 && n <= 7)
                    h["size"] = FontSizes[n - 1] + "pt";
                base.StartElement(tag, h);
            }
        }

        /// <summary>An image larger than the page's text area is scaled down to fit, not dropped, and
        /// is laid as a block (align left by default), so it does not overlap the lines above it.</summary>
        private class FitImage : IImageProvider
        {
            public Image GetImage(string src, INullValueDictionary<string, string> h, ChainedProperties cprops, IDocListener doc)
            {
                if (h["align"] == null) h["align"] = "left";
                // a file path written for Windows (..\Rapports\x.jpg) is read from the matching local file
                string file = src.Replace('\\', Path.DirectorySeparatorChar);
                Image img = Image.GetInstance(File.Exists(file) ? Path.GetFullPath(file) : src);
                var document = (Document)doc;
                float width = document.Right - document.Left, height = document.Top - document.Bottom;
                if (img.ScaledWidth > width || img.ScaledHeight > height)
                    img.ScaleToFit(width, height);
                return img;
            }
        }
    }
}
