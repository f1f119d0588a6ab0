namespace Welvoto.Pdf.Report
{
    /// <summary>
    /// Defini la taille de chaque bordure d'un papier
    /// </summary>
    public class PaperSizeBorder
    {
        #region ATTRIBUTS
        /// <summary>
        /// Each value is copied verbatim into the PhantomJS script as a CSS-style length with its
        /// unit, such as "1cm" or "10mm".
        /// </summary>
        public string Left;
        public string Top;
        public string Right;
        public string Bottom;
        #endregion
        #region CONSTRUCTEUR
        /// <summary>
        /// By default, all four borders are 1 cm.
        /// </summary>
        public PaperSizeBorder() : this("1cm", "1cm", "1cm", "1cm")
        {
        }
        /// <summary>
        /// Initialise toutes les bordures a la même valeur
        /// </summary>
        /// <param name="margin">
        /// Taille des bordures
        /// </param>
        public PaperSizeBorder(string margin) : this(margin, margin, margin, margin)
        {
        }

        /// <summary>
        /// Defini chque bordue individuellement
        /// </summary>
        /// <param name="left">
        /// Bordure de gauche
        /// </param>
        /// <param name="top">
        /// Bordure du haut
        /// </param>
        /// <param name="right">
        /// Bordure de droite
        /// </param>
        /// <param name="bottom">
        /// Bordure du bas
        /// </param>
        public PaperSizeBorder(string left, string top, string right, string bottom)
        {
            this.Left = left;
            this.Top = top;
            this.Right = right;
            this.Bottom = bottom;

        }
        #endregion
    }
}
