// Stand-in for Spire.Pdf's PdfDocument (a commercial PDF library that is not to be had here): only what
// clsJFLtoIceDOCX.ConvertToPdf2 calls. Rendering a page is handed on to Debian's pdftoppm (poppler-utils).
using System;
using System.Diagnostics;
using System.Drawing;
using System.IO;

namespace Spire.Pdf
{
    public class PdfDocument
    {
        readonly string _file;

        public PdfDocument(string filename)
        {
            _file = Path.DirectorySeparatorChar == '/' ? filename.Replace('\\', '/') : filename;
        }

        /// <summary>The page (0-based) as an image at 96 dpi.</summary>
        public Image SaveAsImage(int pageIndex)
        {
            string prefix = Path.Combine(Path.GetTempPath(), "pdfpage-" + Guid.NewGuid().ToString("N"));
            string page = (pageIndex + 1).ToString();
            var psi = new ProcessStartInfo("pdftoppm", $"-png -r 96 -f {page} -l {page} -singlefile \"{_file}\" \"{prefix}\"")
            { UseShellExecute = false, RedirectStandardError = true };
            using (var p = Process.Start(psi))
            {
                string err = p.StandardError.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException("pdftoppm failed: " + err);
            }
            byte[] png = File.ReadAllBytes(prefix + ".png");
            File.Delete(prefix + ".png");
            return Image.FromStream(new MemoryStream(png));
        }
    }
}
