// Replacement for PdfToImage.PDFConvert: hands the conversion of a PDF to images to Ghostscript (gs),
// with the settings the caller gives. Written from the caller's use of it.
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;

namespace PdfToImage
{
    public class PDFConvert
    {
        public string OutputFormat { get; set; } = "jpeg";
        public bool OutputToMultipleFile { get; set; }
        public int JPEGQuality { get; set; } = 75;
        public int ResolutionX { get; set; } = 72;
        public int ResolutionY { get; set; } = 72;
        public int FirstPageToConvert { get; set; } = -1;
        public int LastPageToConvert { get; set; } = -1;

        /// <summary>
        /// Converts the PDF to images. With OutputToMultipleFile each page goes to a file of its own beside
        /// outputPath, numbered after its name (image1.jpg, image2.jpg, ...). Windows-style paths are read with '\' as '/'.
        /// </summary>
        public bool Convert(string inputFile, string outputFile)
        {
            string input = Local(inputFile), output = Local(outputFile);
            if (OutputToMultipleFile)
                output = Path.Combine(Path.GetDirectoryName(output), Path.GetFileNameWithoutExtension(output) + "%d" + Path.GetExtension(output));
            string args = string.Format(CultureInfo.InvariantCulture, "-dSAFER -dBATCH -dNOPAUSE -q -sDEVICE={0} -dJPEGQ={1} -r{2}x{3}",
                OutputFormat, JPEGQuality, ResolutionX, ResolutionY);
            if (FirstPageToConvert > 0) args += " -dFirstPage=" + FirstPageToConvert;
            if (LastPageToConvert > 0) args += " -dLastPage=" + LastPageToConvert;
            args += " \"-sOutputFile=" + output + "\" \"" + input + "\"";
            using (Process gs = Process.Start(new ProcessStartInfo("gs", args) { UseShellExecute = false, RedirectStandardError = true }))
            {
                string errors = gs.StandardError.ReadToEnd();
                gs.WaitForExit();
                if (gs.ExitCode != 0) throw new InvalidOperationException("Ghostscript failed: " + errors);
            }
            return true;
        }

        static string Local(string path) => Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path;
    }
}
