// Stand-in for the iTextSharp 5 members iTextSharp.LGPLv2.Core lacks under these names:
// PdfCopy.AddDocument and PdfContentByte.SetRGBColorFill, handed on to the package's own members.
namespace iTextSharp.text.pdf
{
    public static class PdfExtensions
    {
        /// <summary>Appends every page of reader to the copy.</summary>
        public static void AddDocument(this PdfCopy copy, PdfReader reader)
        {
            for (int i = 1; i <= reader.NumberOfPages; i++)
                copy.AddPage(copy.GetImportedPage(reader, i));
        }

        /// <summary>Sets the fill colour from 0-255 red, green and blue components.</summary>
        public static void SetRGBColorFill(this PdfContentByte cb, int red, int green, int blue)
        {
            cb.SetRgbColorFill(red, green, blue);
        }
    }
}
