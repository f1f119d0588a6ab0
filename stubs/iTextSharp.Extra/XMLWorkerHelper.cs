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
            var worker = new HtmlWorker(document);
            worker.InterfaceProps = new NullValueDictionary<string, object> { ["img_provider"] = new FitImage() };
            worker.Parse(new StringReader(xhtml));
        }

        /// <summary>An image larger than the page's text area is scaled down to fit, not dropped.</summary>
        private class FitImage : IImageProvider
        {
            public Image GetImage(string src, INullValueDictionary<string, string> h, ChainedProperties cprops, IDocListener doc)
            {
                Image img = Image.GetInstance(src);
                var document = (Document)doc;
                float width = document.Right - document.Left, height = document.Top - document.Bottom;
                if (img.ScaledWidth > width || img.ScaledHeight > height)
                    img.ScaleToFit(width, height);
                return img;
            }
        }
    }
}
