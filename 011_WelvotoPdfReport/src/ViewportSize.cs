namespace Welvoto.Pdf.Report
{
    /// <summary>
    /// Defini la taille d'une page a générer
    /// </summary>
    public class ViewportSize
    {
        /// <summary>
        /// Largeur de la page à générer
        /// </summary>
        public int Width;
        /// <summary>
        /// Hauteur de la page à générer
        /// </summary>
        public int Height;

        /// <summary>
        /// Constructeur  défini la taille de la page à générer
        /// </summary>
        /// <param name="width">
        /// Largeur
        /// </param>
        /// <param name="height">
        /// Hauteur
        /// </param>
        public ViewportSize(int width, int height)
        {
            // Values are inserted as-is into the PhantomJS viewportSize object, in pixels.
            this.Width = width;
            this.Height = height;
        }




    }
}
