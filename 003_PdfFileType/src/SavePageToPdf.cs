/*
 * Plugin that lets the host export worksheets to PDF and open PDFs as pictures. Saving hands a
 * PrintPdf exporter to Exporting for the actual rendering. Opening copies the PDF into a temporary
 * folder and converts its pages to JPEG files at 200 dpi. It then loads each image as a
 * PictureRegion, stacking them down the sheet, and deletes the folder. Initialize must run before
 * FileTypesHandled returns the two registrations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using SMath.Manager;
using SMath.Controls;
using System.IO;
using System.Drawing;
using PdfSharp.Pdf;

namespace PdfFileType {
    public class SavePageToPdf : IPluginSaveFileTypes, IPlugin, IDisposable, IPluginHandleFileTypes, IPluginOpenFileTypes {
        #region IPluginSaveFileTypes Members

        public bool SaveFileType(Stream stream, RegionsEnumerator enumerator, FileContext context) {
            // Any other extension returns false without touching the stream.
            if (context.Extension == ".pdf") {
                PrintPdf pdfDocument = new PrintPdf(stream, enumerator, context.PageModel);
                // The monospace font and the PrintPdf instance are handed to Exporting, which
                // drives the page events.
                Exporting<PrintPdf> export = new Exporting<PrintPdf>(new Font(FontFamily.GenericMonospace, 10), pdfDocument);
                export.QuickExport(new ExportContext(context.SessionProfile, context.FileName, 0, enumerator, context.PageModel, context.PagesOptions));
                return true;
            }
            return false;
        }

        #endregion

        #region IPluginOpenFileTypes Members

        public bool OpenFileType(Stream stream, List<RegionBase> regions, FileContext context) {
            if (context.Extension == ".pdf") {                
                // The folder name includes the current UTC file time, so calls made at different
                // ticks use separate folders.
                string tempDir = Path.Combine(GlobalProfile.SettingsDirectory, "export_temp_" + DateTime.Now.ToFileTimeUtc().ToString());
                string imageFilePath = String.Format("{0}\\{1}{2}", tempDir, "image", ".jpg");
                string pdfFilePath = String.Format("{0}\\{1}{2}", tempDir, "image", ".pdf");
                Directory.CreateDirectory(tempDir);
                // The converter reads a copy inside the temporary folder, and all page images are
                // written next to it.
                // The temporary folder is removed whether the conversion succeeds or fails.
                try {
                    File.Copy(context.FileName, pdfFilePath);
                    PdfToImage.PDFConvert converter = new PdfToImage.PDFConvert() { OutputFormat = "jpeg", OutputToMultipleFile = true, JPEGQuality=100, ResolutionX = 200, ResolutionY=200, FirstPageToConvert=-1, LastPageToConvert=-1};
                    converter.Convert(pdfFilePath, imageFilePath);

                    // Running top edge for the next picture, in sheet units.
                    int y = 0;
                    // The page images are named image1.jpg, image2.jpg, ... after the page number, so
                    // pictures are stacked in that number's order (image2 before image10).
                    foreach (var filePath in Directory.GetFiles(tempDir, "*.jpg").OrderBy(f => int.Parse(Path.GetFileNameWithoutExtension(f).Substring("image".Length)))) {
                        PictureRegion pictureRegion = new PictureRegion(context.SessionProfile);
                        using(var fs = new FileStream(filePath, FileMode.Open, FileAccess.Read))
                            pictureRegion.LoadImageFromStream(fs);
                        pictureRegion.PrePainter();
                        pictureRegion.Location = new Point(0, y);
                        regions.Add(pictureRegion);

                        // Only this local size is reduced below; the region itself keeps its
                        // loaded size.
                        Size sz = pictureRegion.Size;

                        // On host versions up to 0.97.5575, the page model is forced active, so
                        // pictures are always fitted to the page width.
                        if (GlobalProfile.Info.Version <= new Version(0, 97, 5575)) {
                            context.PageModel.Active = true;
                        }
                        if (context.PageModel.Active) {
                            // For example, a 1000×1400 picture with a printable width of 700 gives
                            // 700×980, so the next picture starts 980 lower.
                            double ratio = (double)pictureRegion.Size.Height / pictureRegion.Size.Width;
                            int width = context.PageModel.Size.Width - context.PageModel.Margins.Left - context.PageModel.Margins.Right;
                            if (sz.Width > width) {
                                sz = new Size(width, (int)(width * ratio));
                            }
                        }

                        // Pictures narrower than the printable width, or any picture when the page
                        // model is inactive, advance by their own height.
                        y += sz.Height;
                    }
                } finally {
                    Directory.Delete(tempDir, true);
                }
                // Reports success even when the conversion produced no images.
                return true;
            }
            return false;
        }

        #endregion

        /// <summary>
        /// Null until Initialize fills it.
        /// </summary>
        FileType[] fileTypesHandled;
        #region IPluginHandleFileTypes Members

        public void Initialize() {
            // The same extension is registered twice, once for export and once for opening.
            fileTypesHandled = new FileType[2];
            fileTypesHandled[0] = new FileType("Pdf files", new string[] { ".pdf" }, FileBehavior.Export);
            fileTypesHandled[1] = new FileType("Pdf files", new string[] { ".pdf" }, FileBehavior.Open);
        }

        public void Dispose() {
        }

        /// <summary>
        /// Returns null if Initialize has not been called.
        /// </summary>
        public FileType[] FileTypesHandled {
            get { return fileTypesHandled; }
        }

        #endregion
    }
}
