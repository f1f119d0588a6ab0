using System;
using System.Linq;
using System.Text;
using System.Diagnostics;
using System.IO;

namespace Welvoto.Pdf.Report
{
    /// <summary>
    /// Générateur d'image
    /// </summary>
    public class PhantomJs
    {
        #region ATTRIBUTS
        private string PhantomJsExePath = string.Empty;
        private string WorkingDir = string.Empty;
        #endregion
        #region CONSTRUCTEUR
        public PhantomJs(string phantomJsExePath, string workingDir)
        {
            this.PhantomJsExePath = phantomJsExePath;
            this.WorkingDir = workingDir;
        }
        #endregion
        #region METHODES
        /// <summary>
        /// Génère une image Png à partir de templates html
        /// </summary>
        /// <param name="html">Template html</param>
        /// <param name="outputFilePath">Fichier de sortie</param>
        public void HtmlToPng(string html, string outputFilePath)
        {
            // The HTML is wrapped in a body element and rendered as a PNG at PhantomJS's default
            // viewport size.
            String phScript = GetInput(html, outputFilePath);
            Process(phScript, outputFilePath);
        }
        /// <summary>
        /// Génère une image Png à partir d'un script PhantomJs
        /// </summary>
        /// <param name="phScript">Script PhantomJs</param>
        /// <param name="outputFilePath">Fichier de sortie</param>
        public void PhantomJsScriptToPng(string phScript, string outputFilePath)
        {
            Process(phScript, outputFilePath);

        }
        /// <summary>
        /// Redige un pdf à partir d'une page
        /// </summary>
        /// <param name="htmlUrl">Url de la page html</param>
        /// <param name="outputFilePath">Fichier de sortie pdf</param>
        /// <param name="view">Dimension de la page à calculer</param>
        /// <param name="paper">Dimension du papier à utiliser</param>
        public void HtmlToPdf(string htmlUrl, string outputFilePath, ViewportSize view, PaperSize paper)
        {
            String phScript = GetPdfInput(htmlUrl, outputFilePath, view, paper);
            Process(phScript, outputFilePath);

        }
        #endregion
        #region METHODES PRIVEES
        private void Process(string phScript, string outputFilePath)
        {
            //Fichier contenant le phscript
            String name = Guid.NewGuid().ToString();
            String file = Path.Combine(WorkingDir, name + ".js");
            File.WriteAllText(file, phScript);
            // Backslashes are turned into forward slashes so PhantomJS receives a portable path.
            // The path is quoted because it may contain spaces.
            file = file.Replace("\\", "/");
            Process p = new Process();
            p.StartInfo.FileName = this.PhantomJsExePath;
            p.StartInfo.RedirectStandardError = true;
            p.StartInfo.Arguments = "\"" + file + "\"";
            p.StartInfo.CreateNoWindow = true;
            p.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
            p.StartInfo.UseShellExecute = false;
            try
            {
                p.Start();
                // Standard error is read before waiting, so a full pipe cannot block PhantomJS.
                string error = p.StandardError.ReadToEnd();
                p.WaitForExit();
                // A non-zero exit code, including the exit(1) used when a page fails to open, is
                // reported with the captured standard error.
                if (p.ExitCode != 0)
                {
                    throw new Exception("Erreur à l'exécution de PhantomJs: " + error);
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
        }

        private static String EscapeJsString(String value)
        {
            if (value == null)
                return value;
            // Makes the value fit inside a single-quoted JavaScript literal. Backslashes are
            // doubled first so the escapes added afterward are not escaped again. For example,
            // it's becomes it\'s.
            return value.Replace("\\", "\\\\").Replace("'", "\\'").Replace("\r", "\\r").Replace("\n", "\\n");
        }

        private String GetInput(String html, String outputFilePath)
        {
            // Forward slashes here mean EscapeJsString has no backslashes left to double in the
            // path.
            outputFilePath = outputFilePath.Replace("\\", "/");
            StringBuilder sb = new StringBuilder();
            // Outputs file
            sb.Append("var page = require('webpage').create();");
            sb.Append("page.content = '<html><body>" + EscapeJsString(html) + "</body></html>';");
            sb.Append("page.render('" + EscapeJsString(outputFilePath) + "');");
            sb.Append("phantom.exit();");
            return sb.ToString();
        }

        private String GetPdfInput(String htmlUrl, String outputFilePath, ViewportSize viewport, PaperSize paper)
        {
            outputFilePath = outputFilePath.Replace("\\", "/");
            // Width and height are plain integers, in pixels, for the browser window used to lay
            // out the page.
            String viewportSize = "{ width: " + viewport.Width + ", height: " + viewport.Height + " }";
            
            String paperBorder = "{ left: '" + paper.Border.Left + "', top: '" + paper.Border.Top + "', right: '" + paper.Border.Right + "', bottom: '" + paper.Border.Bottom + "' }";
            String paperSize = "{ format: '" + paper.Format + "', orientation: '" + paper.Orientation + "', border: " + paperBorder + " }";

            StringBuilder sb = new StringBuilder();
            // Outputs file
            sb.Append("var page = require('webpage').create();");

            sb.Append("page.viewportSize = " + viewportSize + ";"); //Définit la taille de la page
            sb.Append("page.paperSize = " + paperSize + ";"); //défint le type de papier
            sb.Append("page.open('" + EscapeJsString(htmlUrl) + "', function (status) {");
            sb.Append("if(status !== 'success') {");
            sb.Append("phantom.exit(1);");
            sb.Append("} else {");
            // Rendering waits 200 ms after the page loads, giving late content time to appear.
            // PhantomJS stays running until phantom.exit is called inside that callback.
            sb.Append("window.setTimeout(function () {");//on attend 200 millisecondes avant de print en pdf la page
            sb.Append("page.render('" + EscapeJsString(outputFilePath) + "');");
            sb.Append("phantom.exit();}, 200);"); //phantomJs attend la fin du script pour se fermer on lui dit donc d'attendre 200 ms (temps de chargement de la page)
            sb.Append("}});");


            return sb.ToString();
        }
        #endregion
    }
}
