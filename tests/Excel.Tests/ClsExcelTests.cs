/*
 * Drives clsExcel through its public methods as a caller would, saves to a temporary .xlsx, then
 * reopens that file with ClosedXML to check what was really written: sheet names and order,
 * values, fonts, fills, borders, merges, alignment, frozen panes and page setup. Cells are
 * addressed as 1-based (row, column), and ranges by their row and column bounds. Each test works
 * on its own GUID-named file, so the tests share no state. The last test pins the culture handling
 * of the constructor that opens an existing file.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Threading;
using ClosedXML.Excel;
using Welvoto.Excel;
using Xunit;

namespace Excel.Tests
{
    public class ClsExcelTests
    {
        /// <summary>
        /// Each call gives a new path in the temp folder, named by a 32-hex-digit GUID ("N" drops
        /// the dashes), so tests running in parallel never write the same workbook; the files are
        /// left behind.
        /// </summary>
        private static string NewPath() => Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") + ".xlsx");

        /// <summary>
        /// Masks off the alpha byte so that colours compare by red, green and blue only:
        /// Color.Red.ToArgb() is 0xFFFF0000, and the mask leaves 0xFF0000, the value asserted in
        /// CellFormats_ShowInSavedFile.
        /// </summary>
        private static int Rgb(XLColor color) => color.Color.ToArgb() & 0xFFFFFF;

        [Fact]
        public void ExportLikeDocumentExcelButton_WritesNamedStyledSheet()
        {
            string path = NewPath();
            var excel = new clsExcel();
            excel.SheetName = "ARBRE";
            excel.SetCellValue(1, 1, "Identifiant de l'arbre");
            excel.SetCellValue(1, 2, "Hauteur");
            excel.SetBold(1, 1, 1, 2);
            excel.SetBackColor(1, 1, 1, 2, Color.LightGray);
            excel.SetCellValue(2, 1, "A-12");
            excel.SetCellValue(2, 2, 12.5);
            excel.AutoSize();
            excel.SaveAs(path, false);
            excel.Desallocate();

            using (var book = new XLWorkbook(path))
            {
                IXLWorksheet ws = book.Worksheet(1);
                Assert.Equal("ARBRE", ws.Name);
                Assert.Equal("A-12", ws.Cell(2, 1).GetString());
                // The value passed as a double comes back through GetDouble, so numbers are stored
                // as numbers and not as text.
                Assert.Equal(12.5, ws.Cell(2, 2).GetDouble());
                Assert.True(ws.Cell(1, 2).Style.Font.Bold);
                // SetBold(1, 1, 1, 2) covers row 1 only, so the data cell below must stay regular.
                Assert.False(ws.Cell(2, 2).Style.Font.Bold);
                Assert.Equal(Color.LightGray.ToArgb() & 0xFFFFFF, Rgb(ws.Cell(1, 2).Style.Fill.BackgroundColor));
                Assert.True(ws.Column(1).Width > ws.Column(3).Width);
            }
        }

        [Fact]
        public void OpenExistingWorkbook_ReadsAndChangesIt()
        {
            string template = NewPath(), path = NewPath();
            // The template is built with ClosedXML directly, so the test does not rely on clsExcel
            // to create the file it opens.
            using (var book = new XLWorkbook())
            {
                book.AddWorksheet("Modele").Cell(1, 1).Value = "Titre";
                book.SaveAs(template);
            }
            var excel = new clsExcel(template);
            Assert.Equal("Modele", excel.SheetName);
            Assert.Equal("Titre", excel.GetCellValue(1, 1));
            Assert.Null(excel.GetCellValue(2, 1));
            excel.SetCellValue(2, 1, 7);
            Assert.Equal(7.0, excel.GetCellValue(2, 1));
            // Saving to a second path leaves the template untouched; the reopened copy must hold
            // both the original title and the new value.
            excel.SaveAs(path, false);

            using (var book = new XLWorkbook(path))
            {
                Assert.Equal("Titre", book.Worksheet("Modele").Cell(1, 1).GetString());
                Assert.Equal(7.0, book.Worksheet("Modele").Cell(2, 1).GetDouble());
            }
        }

        [Fact]
        public void SheetsAndPageLayout_ShowInSavedFile()
        {
            string path = NewPath();
            var excel = new clsExcel();
            excel.AddSheet();                 // before the active Sheet1
            excel.SheetName = "Avant";
            excel.AddSheetAfterCurrent();     // after the active "Avant"
            excel.SheetName = "Apres";
            // Freezing at row 2, column 2 is read back as one fixed row and one fixed column
            // (SplitRow 1, SplitColumn 1).
            excel.FreezePanes(2, 2, true);
            excel.SetOrientation(clsExcel.XlPageOrientation.xlLandscape);
            // "$1:$2" makes rows 1 and 2 repeat at the top of every printed page.
            excel.SetPrintTitleRows("$1:$2");
            // SelectSheet switches the current sheet by name, so the next value lands on Sheet1
            // while Apres keeps its layout.
            excel.SelectSheet("Sheet1");
            excel.SetCellValue(1, 1, "choisie");
            excel.SaveAs(path, false);

            using (var book = new XLWorkbook(path))
            {
                Assert.Equal(new[] { "Avant", "Apres", "Sheet1" }, new[] { book.Worksheet(1).Name, book.Worksheet(2).Name, book.Worksheet(3).Name });
                IXLWorksheet apres = book.Worksheet("Apres");
                Assert.Equal(1, apres.SheetView.SplitRow);
                Assert.Equal(1, apres.SheetView.SplitColumn);
                Assert.Equal(XLPageOrientation.Landscape, apres.PageSetup.PageOrientation);
                Assert.Equal(1, apres.PageSetup.FirstRowToRepeatAtTop);
                Assert.Equal(2, apres.PageSetup.LastRowToRepeatAtTop);
                Assert.Equal("choisie", book.Worksheet("Sheet1").Cell(1, 1).GetString());
            }
        }

        [Fact]
        public void CellFormats_ShowInSavedFile()
        {
            string path = NewPath();
            var excel = new clsExcel();
            excel.SetItalic(1, 1, 1, 1);
            excel.SetFontColor(1, 1, 1, 1, Color.Red);
            // Underlines row 2 from column 1 to column 2 with a thin bottom border; column 3 must
            // stay bare.
            excel.Souligne(2, 1, 2);
            excel.Encadre(6, 1, 1, 3);
            // xlDash combined with xlMedium is saved as MediumDashed. The assertions check an
            // outer side of the block spanning rows 8 to 9 and columns 1 to 2.
            excel.Encadre(8, 1, 9, 2, clsExcel.XlLineStyle.xlDash, clsExcel.XlBorderWeight.xlMedium);
            // Given only a line style, EncadreCell puts double lines around that single cell.
            excel.EncadreCell(11, 1, clsExcel.XlLineStyle.xlDouble);
            excel.SetCellValue(12, 1, "fusion");
            // After the merge, the alignment is set on the top-left cell, which holds the value
            // shown across A12:C12.
            excel.Merge(12, 1, 12, 3);
            excel.AlignHorizontal(12, 1, clsExcel.XlAlignHorizontal.xlCenter);
            excel.AlignVertical(12, 1, clsExcel.XlAlignVertical.xlTop);
            excel.SaveAs(path, false);

            using (var book = new XLWorkbook(path))
            {
                IXLWorksheet ws = book.Worksheet(1);
                Assert.True(ws.Cell(1, 1).Style.Font.Italic);
                Assert.Equal(0xFF0000, Rgb(ws.Cell(1, 1).Style.Font.FontColor));
                Assert.Equal(XLBorderStyleValues.Thin, ws.Cell(2, 2).Style.Border.BottomBorder);
                Assert.Equal(XLBorderStyleValues.None, ws.Cell(2, 3).Style.Border.BottomBorder);
                Assert.Equal(XLBorderStyleValues.Thin, ws.Cell(3, 1).Style.Border.BottomBorder);   // 6 - 3
                Assert.Equal(XLBorderStyleValues.Thin, ws.Cell(6, 1).Style.Border.BottomBorder);
                Assert.Equal(XLBorderStyleValues.MediumDashed, ws.Cell(8, 2).Style.Border.TopBorder);
                Assert.Equal(XLBorderStyleValues.MediumDashed, ws.Cell(9, 1).Style.Border.BottomBorder);
                Assert.Equal(XLBorderStyleValues.MediumDashed, ws.Cell(9, 1).Style.Border.LeftBorder);
                Assert.Equal(XLBorderStyleValues.MediumDashed, ws.Cell(8, 2).Style.Border.RightBorder);
                Assert.Equal(XLBorderStyleValues.Double, ws.Cell(11, 1).Style.Border.TopBorder);
                Assert.Equal(XLBorderStyleValues.Double, ws.Cell(11, 1).Style.Border.RightBorder);
                Assert.Equal("A12:C12", ws.Cell(12, 1).MergedRange().RangeAddress.ToString());
                Assert.Equal(XLAlignmentHorizontalValues.Center, ws.Cell(12, 1).Style.Alignment.Horizontal);
                Assert.Equal(XLAlignmentVerticalValues.Top, ws.Cell(12, 1).Style.Alignment.Vertical);
            }
        }

        [Fact]
        public void OpenMissingFile_ThrowsAndRestoresCallerCulture()
        {
            CultureInfo caller = Thread.CurrentThread.CurrentCulture;
            // A culture other than the runner's makes any change left behind by the constructor
            // visible.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("fr-FR");
            try
            {
                Exception ex = Assert.ThrowsAny<Exception>(() => new clsExcel(NewPath()));
                Assert.IsType<FileNotFoundException>(ex.InnerException);
                Assert.Equal("fr-FR", Thread.CurrentThread.CurrentCulture.Name);
            }
            finally
            {
                // Restores the runner's culture so that later tests on this thread are not
                // affected.
                Thread.CurrentThread.CurrentCulture = caller;
            }
        }
    }
}
