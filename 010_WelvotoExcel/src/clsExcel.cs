/*
 * Drives an Excel instance through COM late binding, with every call made by Type.InvokeMember on
 * objects obtained from the application. A constructor starts Excel and either adds a new workbook
 * or opens an existing file. It caches the application, its Workbooks collection, the workbook,
 * that workbook's Worksheets and the active sheet in fields. The cell, format and border methods
 * act on the cached current sheet, which SelectSheet and the AddSheet methods replace; the page
 * setup methods use the workbook's active sheet instead. The thread culture is switched to en-US
 * for the object's working life and restored by SaveAs or Release. Most public methods, on any
 * exception, call Release (Excel shown to the user, all cached references freed) and rethrow, so
 * afterwards the fields are null and only Quit or Desallocate can still run.
 */
using System;
using System.Drawing;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Globalization;
using System.Threading;
using Welvoto.Excel.Properties;

namespace Welvoto.Excel
{
    public class clsExcel
    {
        /// <summary>
        /// Root of every other cached object; set to null by clean, and Quit and Release test it
        /// for null before using it.
        /// </summary>
        private Object _oAppliExcel;   //Pointeur sur Excel

        /// <summary>
        /// Passed unchanged to Range.HorizontalAlignment by AlignHorizontal, so each value must
        /// equal Excel's own constant of the same name.
        /// </summary>
        public enum XlAlignHorizontal
        {
            xlGeneral = 1,
            xlLeft = -4131,
            xlCenter = -4108,
            xlRight = -4152,
            xlFill = 5,
            xlJustify = -4130,
            xlCenterAcrossSelection = 7,
            xlDistributed = -4117,
        }
        /// <summary>
        /// Passed unchanged to Range.VerticalAlignment by AlignVertical, so each value must equal
        /// Excel's constant of the same name.
        /// </summary>
        public enum XlAlignVertical
        {
            xlTop = 1,
            xlCenter = -4108,
            xlBottom = -4107,
            xlJustify = -4130,
            xlDistributed = -4117
        }
        /// <summary>
        /// Sent as Border.Weight by the six-argument Encadre only; the other border methods leave
        /// the weight as Excel sets it.
        /// </summary>
        public enum XlBorderWeight            
        {
            xlHairline = 1,
            xlMedium = -4138,
            xlThick = 4,
            xlThin = 2
        }
        /// <summary>
        /// Used as the index of Range.Borders; the methods here only ever pick the top, bottom,
        /// left and right edges.
        /// </summary>
        public enum XlBordersIndex
        {
            xlDiagonalDown = 5,
            xlDiagonalUp = 6,
            xlEdgeBottom = 9,
            xlEdgeLeft = 7,
            xlEdgeRight = 10,
            xlEdgeTop = 8,
            xlInsideHorizontal = 12,
            xlInsideVertical = 11
        }
        /// <summary>
        /// Sent as Border.LineStyle; Souligne and the four-argument Encadre always use
        /// xlContinuous, the other border methods take it from the caller.
        /// </summary>
        public enum XlLineStyle            
        {
            xlContinuous = 1,
            xlDash = -4115,
            xlDashDot = 4,
            xlDashDotDot = 5,
            xlDot = -4118,
            xlDouble = -4119,
            xlLineStyleNone = -4142,
            xlSlantDashDot = 13
        }

        /// <summary>
        /// Sent to PageSetup.Orientation by SetOrientation.
        /// </summary>
        public enum XlPageOrientation 
        {
            xlPortrait = 1, 
            xlLandscape = 2 
        }

        /// <summary>
        /// Application's Workbooks collection, kept so Add or Open can be called on it and so clean
        /// can release it.
        /// </summary>
        private Object _workbooks;
        /// <summary>
        /// The single workbook this object works on, either added or opened by the constructor;
        /// SaveAs saves and closes it.
        /// </summary>
        private Object _books;
        /// <summary>
        /// Worksheets collection of _books; the AddSheet methods add to it.
        /// </summary>
        private Object _worksheets;
        /// <summary>
        /// Sheet that all cell, format, border, merge and alignment methods target; starts as the
        /// workbook's ActiveSheet and is replaced by SelectSheet, AddSheet and
        /// AddSheetAfterCurrent.
        /// </summary>
        private Object _currentSheet;
        /// <summary>
        /// Thread culture captured before the switch to en-US; SaveAs and Release put it back.
        /// </summary>
        private CultureInfo ciCurrent;      

        /// <summary>
        /// Starts Excel with a new empty workbook; the culture is captured before it is changed so
        /// that Release, called from the catch, can restore it whatever step failed.
        /// </summary>
        public clsExcel()
        {            
            try
            {
                ciCurrent = Thread.CurrentThread.CurrentCulture;
                // From here on, values turned into text in this process use en-US formatting; for
                // example SetCellValue sends the double 1.5 as "1.5", not "1,5".
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                Type oType;
                // GetTypeFromProgID returns null when the ProgId is not registered, which the next
                // check turns into a resource-message exception.
                try { oType = Type.GetTypeFromProgID("Excel.Application"); }
                // Mono has no COM activation: CreateObject finds the class registered under the ProgId.
                catch (NotImplementedException) { oType = Microsoft.VisualBasic.Interaction.CreateObject("Excel.Application").GetType(); }
                if (oType == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_CREATE_EXCEL);

                // Creates the Excel application object; every later call on this instance goes
                // through it.
                _oAppliExcel = Activator.CreateInstance(oType);
                _workbooks = _oAppliExcel.GetType().InvokeMember("Workbooks", BindingFlags.GetProperty, null, _oAppliExcel, null);
                if (_workbooks == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_CREATE_WORKBOOKS);
                // Workbooks.Add with no arguments creates a new workbook and returns it; that
                // workbook becomes _books.
                _books = _workbooks.GetType().InvokeMember("Add", BindingFlags.InvokeMethod, null, _workbooks, null);
                if (_books == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_CREATE_WORKBOOKS);

                _worksheets = _books.GetType().InvokeMember("Worksheets", BindingFlags.GetProperty, null, _books, null);
                // The active sheet of the new workbook becomes the first _currentSheet.
                _currentSheet = _books.GetType().InvokeMember("ActiveSheet", BindingFlags.GetProperty, null, _books, null);
                if (_currentSheet == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_CREATE_SHEETS);
            }
            catch (Exception ex)
            {
                // Release restores the culture, makes Excel visible if it was created, and frees
                // whatever references were cached before the failure; the exception then goes to
                // the caller.
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Same sequence as the first constructor, but opens the workbook at sPathDoc; most error
        /// messages carry the path so the failing file can be identified.
        /// </summary>
        public clsExcel(string sPathDoc)
        {            
            try
            {
                ciCurrent = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

                Type oType;
                try { oType = Type.GetTypeFromProgID("Excel.Application"); }
                // Mono has no COM activation: CreateObject finds the class registered under the ProgId.
                catch (NotImplementedException) { oType = Microsoft.VisualBasic.Interaction.CreateObject("Excel.Application").GetType(); }
                if (oType == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_GET_EXCEL + " : " + sPathDoc);
              
                _oAppliExcel = Activator.CreateInstance(oType);
                _workbooks = _oAppliExcel.GetType().InvokeMember("Workbooks", BindingFlags.GetProperty, null, _oAppliExcel, null);
                if (_workbooks == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_GET_WORKBOOKS + " : " + sPathDoc);
                // Workbooks.Open is given only the file name, so all its other parameters keep
                // Excel's defaults; a missing or unreadable file makes this call throw and lands
                // in the catch.
                _books = _workbooks.GetType().InvokeMember("Open", BindingFlags.InvokeMethod, null, _workbooks, new Object[] { sPathDoc });
                if (_books == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_GET_WORKBOOKS + " : " + sPathDoc);

                _worksheets = _books.GetType().InvokeMember("Worksheets", BindingFlags.GetProperty, null, _books, null);
                _currentSheet = _books.GetType().InvokeMember("ActiveSheet", BindingFlags.GetProperty, null, _books, null);
                // The sheet seen first is whichever sheet was active when the file was last saved.
                if (_currentSheet == null) throw new Exception(Welvoto.Excel.Properties.Resources.ERROR_GET_SHEETS);
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Rend visible application Excel
        /// </summary>
        public bool Visible
        {
            // Reads Application.Visible and converts the returned boxed value with
            // Convert.ToBoolean.
            get
            {
                return Convert.ToBoolean(_oAppliExcel.GetType().InvokeMember("Visible", BindingFlags.GetProperty, null, _oAppliExcel, null));
            }
            set
            {
                // Setting true shows the Excel window; no try/catch here, so a failure reaches the
                // caller without Release.
                _oAppliExcel.GetType().InvokeMember("Visible", BindingFlags.SetProperty, null, _oAppliExcel, new object[] { value });
            }
        }

        /// <summary>
        /// Nom de la feuille
        /// </summary>
        public string SheetName
        {
            get
            {
                // Name of _currentSheet, not of the workbook's active sheet; unlike most methods
                // this accessor has no catch, so errors skip Release.
                return _currentSheet.GetType().InvokeMember("Name", BindingFlags.GetProperty, null, _currentSheet, null).ToString();
            }
            set
            {
                // Excel rejects some names, such as one already used by another sheet, and the
                // resulting exception propagates without Release.
                _currentSheet.GetType().InvokeMember("Name", BindingFlags.SetProperty, null, _currentSheet, new object[] { value });
            }
        }

        /// <summary>
        /// Gèle les cellules
        /// </summary>
        /// <param name="row">Rangée de cellules à bloquer</param>
        /// <param name="column">Colonne de cellules à bloquer</param>
        /// <param name="bFreeze">Vrai si le blocage est activé</param>
        public void FreezePanes(int row, int column, bool bFreeze)
        {
            // Excel freezes panes at the active cell of the active window: rows above it and
            // columns left of it stay fixed. Example: FreezePanes(2, 1, true) keeps row 1 visible
            // while scrolling.
            try
            {
                // Cells(row, column) is 1-based; row 0 or column 0 makes Excel throw, which
                // triggers Release.
                Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new object[] { row, column});
                // Selecting makes this cell the active cell, which is what the FreezePanes setting
                // on the window uses as its split point.
                Object oSelect = oCell.GetType().InvokeMember("Select", BindingFlags.InvokeMethod, null, oCell, null);

                Object oActiveWindow = _oAppliExcel.GetType().InvokeMember("ActiveWindow", BindingFlags.GetProperty, null, _oAppliExcel, null);
                // The window comes from the application, not from the sheet, so it applies to
                // whatever window Excel has active.
                oActiveWindow.GetType().InvokeMember("FreezePanes", BindingFlags.SetProperty, null, oActiveWindow, new object[] { bFreeze });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Sélectionne une feuille par son nom
        /// </summary>
        /// <param name="oSheetname">Nom de la Feuille à sélecionner</param>
        public void SelectSheet(string oSheetname)
        {
            try
            {
                // Worksheets indexed by a sheet name returns that sheet; an unknown name throws
                // and the catch releases everything.
                _currentSheet = _books.GetType().InvokeMember("Worksheets", BindingFlags.GetProperty, null, _books, new object[] { oSheetname });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Ajoute une feuille à la suite 
        /// </summary>
        public void AddSheet()
        {
            try
            {
                // Worksheets.Add with no arguments; the sheet it returns becomes _currentSheet so
                // later cell calls write to it.
                _currentSheet = _worksheets.GetType().InvokeMember("Add", BindingFlags.InvokeMethod, null, _worksheets, null);
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Ajoute une feuille à la suite de la feuille courante
        /// </summary>
        public void AddSheetAfterCurrent()
        {
            try
            {
                Object oSheet = _books.GetType().InvokeMember("ActiveSheet", BindingFlags.GetProperty, null, _books, null); //Feuille courante
                // Worksheets.Add takes Before, After, Count and Type in that order; passing the
                // active sheet as After and Type.Missing for the rest places one new sheet right
                // after it.
                _currentSheet = _worksheets.GetType().InvokeMember("Add", BindingFlags.InvokeMethod, null, _worksheets, new object[] { Type.Missing, oSheet, Type.Missing, Type.Missing });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Paramètre l'orientation de la feuille
        /// </summary>
        /// <param name="orientation"></param>
        public void SetOrientation(XlPageOrientation orientation)
        {
            try
            {
                // Uses the workbook's ActiveSheet rather than _currentSheet, so the target is
                // whichever sheet Excel has active at the time of the call.
                Object oSheet = _books.GetType().InvokeMember("ActiveSheet", BindingFlags.GetProperty, null, _books, null); //Feuille courante
                Object oPrintSetup = oSheet.GetType().InvokeMember("PageSetup", BindingFlags.GetProperty, null, oSheet, null);
                // The enum is boxed and sent as is; its value must match Excel's orientation
                // constant.
                oPrintSetup.GetType().InvokeMember("Orientation", BindingFlags.SetProperty, null, oPrintSetup, new object[] { orientation });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// A partir de la version 2000, permet de répéter les en-têtes sur chaque page
        /// </summary>
        /// <param name="range"></param>
        public void SetPrintTitleRows(string range)
        {
            try
            {
                // As in SetOrientation, the target is the workbook's ActiveSheet, not
                // _currentSheet.
                Object oSheet = _books.GetType().InvokeMember("ActiveSheet", BindingFlags.GetProperty, null, _books, null); //Feuille courante
                Object oPrintSetup = oSheet.GetType().InvokeMember("PageSetup", BindingFlags.GetProperty, null, oSheet, null);
                // range is an A1-style row address; for example "$1:$2" repeats rows 1 and 2 at
                // the top of every printed page.
                oPrintSetup.GetType().InvokeMember("PrintTitleRows", BindingFlags.SetProperty, null, oPrintSetup, new object[] { range });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Ajoute une valeur dans une cellule
        /// </summary>
        /// <param name="row">ligne</param>
        /// <param name="column">colonne</param>
        /// <param name="value">valeur</param>
        public void SetCellValue(int row, int column, object value)
        {
            try
            {
                // Cells are 1-based; Cells(1, 1) is A1, Cells(2, 3) is C2.
                Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new object[] { row, column });
                // The value is sent as text from ToString under the en-US culture set in the
                // constructor; a null value throws here before Excel is called, which triggers
                // Release.
                oCell.GetType().InvokeMember("Value", BindingFlags.SetProperty, null, oCell, new object[] { value.ToString() });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Récupère la valeur contenue dans la cellule
        /// </summary>
        /// <param name="row">ligne</param>
        /// <param name="column">collone</param>
        /// <returns>la valeur</returns>
        public object GetCellValue(int row, int column)
        {
            // Stays null only if the call fails, and in that case the exception is rethrown, so a
            // returned null comes from Excel itself.
            object result = null;
            try
            {
                Object oResult = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new object[] { row, column });
                // Returned unconverted, as the boxed value Excel gives for the cell.
                result = oResult.GetType().InvokeMember("Value", BindingFlags.GetProperty, null, oResult, null);
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
            return result;
        }

        /// <summary>
        /// Récupère les cellules
        /// </summary>
        /// <param name="rowDeb">première ligne</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="rowFin">dernière ligne</param>
        /// <param name="columnFin">dernière colonne</param>
        /// <returns>les cellules</returns>
        public object GetRange(int rowDeb, int columnDeb, int rowFin, int columnFin)
        {
            object result = null;
            try
            {
                // Both corners are resolved as single cells first; Range(cell1, cell2) then spans
                // the rectangle between them, whatever order the corners are given in.
                Object oCellDeb = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new object[] { rowDeb, columnDeb });
                Object oCellFin = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new object[] { rowFin, columnFin });
                // The range is not stored in a field, so clean never releases it; it is left to
                // the caller.
                result = _currentSheet.GetType().InvokeMember("Range", BindingFlags.GetProperty, null, _currentSheet, new Object[] { oCellDeb, oCellFin });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
            return result;
        }

        /// <summary>
        /// Met les cellules en gras
        /// </summary>
        /// <param name="rowDeb">première ligne</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="rowFin">dernière ligne</param>
        /// <param name="columnFin">dernière colonne</param>
        public void SetBold(int rowDeb, int columnDeb, int rowFin, int columnFin)
        {
            try
            {
                // Bounds are inclusive and each cell costs one round of COM calls; for example (1,
                // 1, 2, 3) sets 6 cells, and rowDeb greater than rowFin sets none.
                for (Int32 row = rowDeb; row <= rowFin; row++)
                    for (Int32 column = columnDeb; column <= columnFin; column++)
                    {
                        Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, column });
                        Object oFont = oCell.GetType().InvokeMember("Font", BindingFlags.GetProperty, null, oCell, null);
                        Object oRes = oFont.GetType().InvokeMember("Bold", BindingFlags.SetProperty, null, oFont, new Object[] { true });
                    }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Met les cellules en italique
        /// </summary>
        /// <param name="rowDeb">première ligne</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="rowFin">dernière ligne</param>
        /// <param name="columnFin">dernière colonne</param>
        public void SetItalic(int rowDeb, int columnDeb, int rowFin, int columnFin)
        {
            try
            {
                // Same inclusive per-cell loop as SetBold, setting Font.Italic instead of
                // Font.Bold.
                for (Int32 row = rowDeb; row <= rowFin; row++)
                    for (Int32 column = columnDeb; column <= columnFin; column++)
                    {
                        Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, column });
                        Object oFont = oCell.GetType().InvokeMember("Font", BindingFlags.GetProperty, null, oCell, null);
                        Object oRes = oFont.GetType().InvokeMember("Italic", BindingFlags.SetProperty, null, oFont, new Object[] { true });
                    }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }        

        /// <summary>
        /// Souligne les cellules
        /// </summary>
        /// <param name="rowDeb">ligne du bas</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="columnFin">dernière colonne</param>
        public void Souligne(int rowDeb, int columnDeb, int columnFin)
        {
            try
            {                
                // Works on the single row rowDeb; each cell from columnDeb to columnFin inclusive
                // gets a continuous bottom edge.
                for (Int32 column = columnDeb; column <= columnFin; column++)
                {
                    Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowDeb, column });
                    Object oBorders = oCell.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCell, new object[] { XlBordersIndex.xlEdgeBottom });
                    Object oLineStyle = oBorders.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBorders, new object[] { XlLineStyle.xlContinuous });
                }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Encadre une ligne
        /// </summary>
        /// <param name="rowDeb">ligne du bas</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="columnFin">dernière colonne</param>
        /// <param name="ihaut">nombre de lignes au dessus du bas</param>
        public void Encadre(int rowDeb, int columnDeb, int columnFin, int ihaut)
        {
            try
            {
                // Draws two horizontal lines per column: the bottom edge of rowDeb and the bottom
                // edge of rowDeb - ihaut. Example: rowDeb 5, ihaut 2 puts lines under rows 3 and
                // 5, enclosing rows 4 and 5.
                for (Int32 column = columnDeb; column <= columnFin; column++)
                {
                    Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowDeb, column });
                    Object oBorders = oCell.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCell, new object[] { XlBordersIndex.xlEdgeBottom });
                    Object oLineStyle = oBorders.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBorders, new object[] { XlLineStyle.xlContinuous });

                    // If rowDeb - ihaut is below 1 the Cells call throws and Release runs.
                    Object oCellHaut = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowDeb - ihaut, column });
                    Object oBordersHaut = oCellHaut.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCellHaut, new object[] { XlBordersIndex.xlEdgeBottom });
                    // The type of oBorders only selects the dispatch route; the property is set on
                    // oBordersHaut, the target passed in.
                    Object oLineStyleHaut = oBorders.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersHaut, new object[] { XlLineStyle.xlContinuous });
                }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Encadre des cellules
        /// </summary>
        /// <param name="rowHaut">première ligne</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="rowBas">dernière ligne</param>
        /// <param name="columnFin">dernière colonne</param>
        /// <param name="style">style de l'ordonnée</param>
        /// <param name="weight">epaisseur</param>
        public void Encadre(int rowHaut, int columnDeb, int rowBas, int columnFin, XlLineStyle style, XlBorderWeight weight)
        {
            try
            {
                // Draws only the outline: top edge of rowHaut and bottom edge of rowBas for each
                // column, then left edge of columnDeb and right edge of columnFin for each row.
                // Inner borders are left unchanged. Example: (2, 1, 4, 3) outlines A2:C4.
                for (Int32 column = columnDeb; column <= columnFin; column++)
                {
                    Object oCellBas = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowBas, column });
                    Object oBordersBas = oCellBas.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCellBas, new object[] { XlBordersIndex.xlEdgeBottom });
                    // LineStyle is set before Weight on each edge, and the same style and weight
                    // are applied to all four sides.
                    Object oLineStyleBas = oBordersBas.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersBas, new object[] { style });
                    Object oWeightBas = oBordersBas.GetType().InvokeMember("Weight", BindingFlags.SetProperty, null, oBordersBas, new object[] { weight });

                    Object oCellHaut = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowHaut, column });
                    Object oBordersHaut = oCellHaut.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCellHaut, new object[] { XlBordersIndex.xlEdgeTop });
                    Object oLineStyleHaut = oBordersHaut.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersHaut, new object[] { style });
                    Object oWeightHaut = oBordersHaut.GetType().InvokeMember("Weight", BindingFlags.SetProperty, null, oBordersHaut, new object[] { weight });
                }
                // Bounds are inclusive, so a single row (rowHaut equal to rowBas) still gets its
                // left and right edges.
                for (Int32 row = rowHaut; row <= rowBas; row++)
                {
                    Object oCellGauche = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, columnDeb });
                    Object oCellDroite = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, columnFin });

                    Object oBordersGauche = oCellGauche.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCellGauche, new object[] { XlBordersIndex.xlEdgeLeft });
                    Object oBordersDroite = oCellDroite.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCellDroite, new object[] { XlBordersIndex.xlEdgeRight });
                    Object oLineStyleGauche = oBordersGauche.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersGauche, new object[] { style });
                    Object oWeightGauche = oBordersGauche.GetType().InvokeMember("Weight", BindingFlags.SetProperty, null, oBordersGauche, new object[] { weight });
                    Object oLineStyleDroite = oBordersDroite.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersDroite, new object[] { style });
                    Object oWeightDroite = oBordersDroite.GetType().InvokeMember("Weight", BindingFlags.SetProperty, null, oBordersDroite, new object[] { weight });
                }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Encadre une cellule
        /// </summary>
        /// <param name="row">ligne</param>
        /// <param name="column">colonne</param>
        /// <param name="style">style de l'ordonnée</param>
        public void EncadreCell(int row, int column, XlLineStyle style)
        {
            try
            {
                // Sets the style of all four edges of one cell; the weight is not touched, so it
                // stays at whatever Excel already has.
                Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, column });
                Object oBordersBas = oCell.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCell, new object[] { XlBordersIndex.xlEdgeBottom });
                Object oLineStyleBas = oBordersBas.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersBas, new object[] { style });

                Object oBordersHaut = oCell.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCell, new object[] { XlBordersIndex.xlEdgeTop });
                // Invoked through the type of oBordersBas, but the target is oBordersHaut, so this
                // is the top edge that gets the style.
                Object oLineStyleHaut = oBordersBas.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersHaut, new object[] { style });

                Object oBordersGauche = oCell.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCell, new object[] { XlBordersIndex.xlEdgeLeft });
                Object oLineStyleGauche = oBordersGauche.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersGauche, new object[] { style });

                Object oBordersDroite = oCell.GetType().InvokeMember("Borders", BindingFlags.GetProperty, null, oCell, new object[] { XlBordersIndex.xlEdgeRight });
                Object oLineStyleDroite = oBordersDroite.GetType().InvokeMember("LineStyle", BindingFlags.SetProperty, null, oBordersDroite, new object[] { style });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Définit la couleur de fond des cellules
        /// </summary>
        /// <param name="rowDeb">première ligne</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="rowFin">dernière ligne</param>
        /// <param name="columnFin">dernière colonne</param>
        /// <param name="cBackColor">couleur</param>
        public void SetBackColor(int rowDeb, int columnDeb, int rowFin, int columnFin, Color cBackColor)
        {
            try
            {
                // Inclusive per-cell loop, one Interior lookup per cell.
                for (Int32 row = rowDeb; row <= rowFin; row++)
                    for (Int32 column = columnDeb; column <= columnFin; column++)
                    {
                        Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, column });
                        Object oInter = oCell.GetType().InvokeMember("Interior", BindingFlags.GetProperty, null, oCell, null);
                        // ColorTranslator.ToOle gives the integer Excel expects, with red in the
                        // low byte; for example Color.Red becomes 255.
                        Object oColor = oInter.GetType().InvokeMember("Color", BindingFlags.SetProperty, null, oInter, new Object[] { ColorTranslator.ToOle(cBackColor) });
                    }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Définit la couleur de police des cellules
        /// </summary>
        /// <param name="rowDeb">première ligne</param>
        /// <param name="columnDeb">première colonne</param>
        /// <param name="rowFin">dernière ligne</param>
        /// <param name="columnFin">dernière colonne</param>
        /// <param name="cFontColor">couleur</param>
        public void SetFontColor(int rowDeb, int columnDeb, int rowFin, int columnFin, Color cFontColor)
        {
            try
            {
                // Same inclusive loop as SetBackColor, but sets Font.Color, again converted with
                // ColorTranslator.ToOle.
                for (Int32 row = rowDeb; row <= rowFin; row++)
                    for (Int32 column = columnDeb; column <= columnFin; column++)
                    {
                        Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { row, column });
                        Object oFont = oCell.GetType().InvokeMember("Font", BindingFlags.GetProperty, null, oCell, null);
                        Object oColor = oFont.GetType().InvokeMember("Color", BindingFlags.SetProperty, null, oFont, new Object[] { ColorTranslator.ToOle(cFontColor) });
                    }
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Merges the rectangle between the two corner cells of _currentSheet into one cell; Excel
        /// keeps the top-left cell's value for the merged area.
        /// </summary>
        public void Merge(int rowDeb, int columnDeb, int rowFin, int columnFin)
        {
            try
            {
                Object oColumnA = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowDeb, columnDeb }); //cellule A
                Object oColumnN = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowFin, columnFin }); //cellule N
                Object oRange = _currentSheet.GetType().InvokeMember("Range", BindingFlags.GetProperty, null, _currentSheet, new Object[] { oColumnA, oColumnN });
                // Range.Merge is called with no arguments, so the whole rectangle becomes one area
                // rather than one merge per row.
                Object result = oRange.GetType().InvokeMember("Merge", BindingFlags.InvokeMethod, null, oRange, null);
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Acts on the single cell (rowDeb, columnDeb) only; despite the parameter names there is
        /// no end of range.
        /// </summary>
        public void AlignHorizontal(int rowDeb, int columnDeb, XlAlignHorizontal align)
        {
            try
            {
                Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowDeb, columnDeb });
                Object result = oCell.GetType().InvokeMember("HorizontalAlignment", BindingFlags.SetProperty, null, oCell, new Object[] { align });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Single cell only, like AlignHorizontal.
        /// </summary>
        public void AlignVertical(int rowDeb, int columnDeb, XlAlignVertical align)
        {
            try
            {
                Object oCell = _currentSheet.GetType().InvokeMember("Cells", BindingFlags.GetProperty, null, _currentSheet, new Object[] { rowDeb, columnDeb });                
                Object result = oCell.GetType().InvokeMember("VerticalAlignment", BindingFlags.SetProperty, null, oCell, new Object[] { align });
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Fits column widths to their contents for every column touched by the sheet's used range,
        /// so it only has an effect once the cells have been filled.
        /// </summary>
        public void AutoSize()
        {
            try
            {
                // UsedRange covers the block from the first to the last cell Excel counts as used;
                // EntireColumn widens this to full columns before AutoFit.
                Object oUsedRange = _currentSheet.GetType().InvokeMember("UsedRange", BindingFlags.GetProperty, null, _currentSheet, null);
                Object oEntireColumn = oUsedRange.GetType().InvokeMember("EntireColumn", BindingFlags.GetProperty, null, oUsedRange, null);
                Object result = oEntireColumn.GetType().InvokeMember("AutoFit", BindingFlags.InvokeMethod, null, oEntireColumn, null);                
            }
            catch (Exception ex)
            {
                Release();
                throw ex;
            }
        }

        /// <summary>
        /// Ends the Excel application, then frees the cached references; the null test lets Quit
        /// run after SaveAs or Release has already cleared the fields.
        /// </summary>
        public void Quit()
        {
            try
            {
                if (_oAppliExcel != null) _oAppliExcel.GetType().InvokeMember("Quit", BindingFlags.InvokeMethod, null, _oAppliExcel, null);
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Runs whether or not Quit threw, so the culture is restored and references are
                // freed in both cases.
                Release();
            }
        }

        /// <summary>
        /// Frees the references without calling Quit: Release leaves Excel visible and under user
        /// control, so the instance stays open for the user.
        /// </summary>
        public void Desallocate()
        {
            try
            {
                Release();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Saves the workbook under spath, closes it, restores the culture and clears all cached
        /// references; the object cannot be used for sheet work after this.
        /// </summary>
        public void SaveAs(string spath, bool bDisplayAlerte)
        {
            try
            {
                // With DisplayAlerts false, Excel does not prompt, for example before overwriting
                // an existing file.
                _oAppliExcel.GetType().InvokeMember("DisplayAlerts", BindingFlags.SetProperty, null, _oAppliExcel, new object[] { bDisplayAlerte });
                // Only the file name is passed, so the format and all other SaveAs options keep
                // Excel's defaults.
                _books.GetType().InvokeMember("SaveAs", BindingFlags.InvokeMethod, null, _books, new Object[] { spath });
                _books.GetType().InvokeMember("Close", BindingFlags.InvokeMethod, null, _books, null);
                // Restored after the workbook is closed; if SaveAs or Close throws, the catch
                // rethrows without this line or clean having run.
                Thread.CurrentThread.CurrentCulture = ciCurrent;
                clean();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Releases the cached COM references from the sheet up to the application and nulls each
        /// field, so a second call only runs the garbage collection.
        /// </summary>
        private void clean()
        {
            try
            {                
                if (_currentSheet != null)
                {
                    // The IsComObject test keeps ReleaseComObject from being called on an object
                    // that is not a COM wrapper, on which it would throw.
                    if (Marshal.IsComObject(_currentSheet)) Marshal.ReleaseComObject(_currentSheet);
                    _currentSheet = null;
                }
                if (_worksheets != null)
                {
                    if (Marshal.IsComObject(_worksheets)) Marshal.ReleaseComObject(_worksheets);
                    _worksheets = null;
                }
                if (_workbooks != null)
                {
                    if (Marshal.IsComObject(_workbooks)) Marshal.ReleaseComObject(_workbooks);
                    _workbooks = null;
                }
                if (_books != null)
                {
                    if (Marshal.IsComObject(_books)) Marshal.ReleaseComObject(_books);
                    _books = null;
                }
                if (_oAppliExcel != null)
                {
                    if (Marshal.IsComObject(_oAppliExcel)) Marshal.ReleaseComObject(_oAppliExcel);
                    _oAppliExcel = null;
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
            finally
            {
                // Collect and WaitForPendingFinalizers also finalize the wrappers of temporary
                // objects created in the methods (cells, fonts, borders, ranges), which were never
                // released explicitly.
                GC.Collect();
                GC.WaitForPendingFinalizers();                
            }
        }

        /// <summary>
        /// Common failure and shutdown path: restores the thread culture, hands Excel to the user,
        /// and frees the cached references through clean.
        /// </summary>
        private void Release()
        {
            try
            {
                // Done first, so the culture is back even if the COM calls below fail.
                Thread.CurrentThread.CurrentCulture = ciCurrent;
                if (_oAppliExcel != null)
                {
                    // Showing Excel and setting UserControl to true leaves the instance running
                    // for the user instead of as a hidden process once the references are gone.
                    _oAppliExcel.GetType().InvokeMember("Visible", BindingFlags.SetProperty, null, _oAppliExcel, new object[] { true });
                    _oAppliExcel.GetType().InvokeMember("UserControl", BindingFlags.SetProperty, null, _oAppliExcel, new object[] { true });
                }
                // clean nulls every field, so after Release any method that uses a cached object
                // fails on a null reference.
                clean();
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
