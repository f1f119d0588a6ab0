using iTextSharp.text.pdf;

namespace Welvoto.Pdf.Report
{
    /// <summary>
    /// Classe permettant de créer une zone de texte dans un
    /// pdf genere par l'application
    /// </summary>
    public class TextZone
    {
        #region ATTRIBUTS PUBLICS
        /// <summary>
        /// text affichab
        /// </summary>
        public string Text = string.Empty;

        /// <summary>
        /// abscisse du text
        /// </summary>
        public float PosX;

        /// <summary>
        /// ordonnée du text
        /// </summary>
        public float PosY;
        /// <summary>
        /// aligement du text
        /// </summary>
        public int Alignement = PdfContentByte.ALIGN_CENTER;
        /// <summary>
        /// fonte du text
        /// </summary>
        public BaseFont Font = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, false);

        /// <summary>
        /// taille de la fonte du text
        /// </summary>
        public int FontSize = 10;
        /// <summary>
        /// rotation du text
        /// </summary>
        public float Rotation = 0;
        /// <summary>
        /// couleur de text
        /// </summary>
        public int[] RGB = new int[] { 0, 0, 0 };
        #endregion ATTRIBUTS PUBLICS

        #region CONSTRUCTEUR
        /// <summary>
        /// constructeur de la classe
        /// </summary>
        /// <param name="text">text affichable</param>
        /// <param name="bf">fonte utilisée pour le text</param>
        /// <param name="fontSize">taille de la fonte du text</param>
        public TextZone(string text, BaseFont bf, int fontSize)
        {
            // Only text, font and size are set here; position stays at 0,0 with no rotation until
            // SetPosition is called, and color stays black.
            Text = text;
            Font = bf;
            FontSize = fontSize;
        }
        #endregion CONSTRUCTEUR

        #region METHODES PUBLIQUES
        /// <summary>
        /// methode permettant de choisir la position du text
        /// </summary>
        /// <param name="alignement">alignement du text</param>
        /// <param name="x">abscisse</param>
        /// <param name="y">ordonnée</param>
        /// <param name="rotation">rotation de la zone de text</param>
        public void SetPosition(int alignement, float x, float y, float rotation)
        {
            // x and y are in PDF points measured from the bottom-left corner of the page. Rotation
            // is in degrees, counter-clockwise around that point.
            Alignement = alignement;
            PosX = x;
            PosY = y;
            Rotation = rotation;
        }

        /// <summary>
        /// methode permettant de choisir la couleur de la fonte
        /// </summary>
        /// <param name="r">composante rouge de la couleur</param>
        /// <param name="g">composante verte de la couleur</param>
        /// <param name="b">composante bleue de la couleur</param>
        public void SetRGBColorFill(int r, int g, int b)
        {
            // Writes into this zone's own array, which is read as indexes 0, 1 and 2 at draw time.
            // Each component is expected in the 0 to 255 range.
            RGB[0] = r;
            RGB[1] = g;
            RGB[2] = b;
        }
        #endregion METHODES PUBLIQUES

    }
}
