namespace Welvoto.Pdf.Report
{
    /// <summary>
    /// Defini la taille du papier pour le rendu phantomjs
    /// </summary>
    public class PaperSize
    {
        #region CONSTANTES
        /// <summary>
        /// Format de papier A3
        /// </summary>
        public static string FORMAT_A3 = "A3";
        /// <summary>
        /// Format de papier A4
        /// </summary>
        public static string FORMAT_A4 = "A4";
        /// <summary>
        /// Format de papier A5
        /// </summary>
        public static string FORMAT_A5 = "A5";
        /// <summary>
        /// Format de papier Legal
        /// </summary>
        public static string FORMAT_LEGAL = "Legal";
        /// <summary>
        /// Format de papier Letter
        /// </summary>
        public static string FORMAT_LETTER = "Letter";
        /// <summary>
        /// Format de papier Tabloid
        /// </summary>
        public static string FORMAT_TABLOID = "Tabloid";
        /// <summary>
        /// Orientation du papier Portrait (hauteur plus grande que la largeur)
        /// </summary>
        public static string ORIENTATION_PORTRAIT = "Portrait";
        /// <summary>
        /// Orientation du papier Landscape paysage(largeur plus grande que le hauteur)
        /// </summary>
        public static string ORIENTATION_LANDSCAPE = "Landscape";
        #endregion
        #region ATTRIBUTS
        /// <summary>
        /// Format du papier
        /// </summary>
        public string Format;
        /// <summary>
        /// Orientation du papier
        /// </summary>
        public string Orientation;

        /// <summary>
        /// Defini la taille de chaque bordure du papier
        /// </summary>
        public PaperSizeBorder Border;
        #endregion
        #region CONSTRUCTEUR

        /// <summary>
        /// Constructeur par défaut
        /// </summary>
        public PaperSize() : this(FORMAT_A4, ORIENTATION_PORTRAIT, new PaperSizeBorder())
        {
        }
        /// <summary>
        /// Constructeur défini le type de papier
        /// </summary>
        /// <param name="format">
        /// Format du papier
        /// </param>
        /// <param name="orientation">
        /// Orientation du papier
        /// </param>
        /// <param name="border">
        /// Taille des bordures
        /// </param>
        public PaperSize(string format, string orientation, PaperSizeBorder border)
        {
            // Format and Orientation are passed verbatim into the PhantomJS paperSize object. They
            // are expected to be one of the constants above, such as "A4" and "Portrait".
            this.Format = format;
            this.Orientation = orientation;
            this.Border = border;
        }

        #endregion
    }
}
