/*
 * Writes a worksheet to a PDF by rendering each page to an image and placing that image on a PDF
 * page. Export raises BeginExport, which opens the PdfDocument on the stream, then raises
 * ExportPage once per page until a handler clears HasMorePages, and finally raises EndExport,
 * which closes the document.
 */
using System;
using PdfSharp.Pdf;
using System.IO;
using SMath.Controls;
using System.Drawing.Printing;
using System.Drawing;
using SMath.Manager;
using PdfSharp.Drawing;

namespace PdfFileType {
    public class PrintPdf : IExportWorksheet {

        /// <summary>
        /// Null until BeginExport runs, so every page step in Export depends on BeginExport firing
        /// first.
        /// </summary>
        PdfDocument doc;
        Stream stream;
        PageModel pageModel;
        RegionsEnumerator enumerator;

        public event PrintPageEventHandler ExportPage;
        public event PrintEventHandler BeginExport;
        public event PrintEventHandler EndExport;

        public PrintPdf() { }

        /// <summary>
        /// Attaches this class's own handlers, so BeginExport opens and EndExport closes the
        /// document around the page loop.
        /// </summary>
        public PrintPdf(Stream stream, RegionsEnumerator enumerator, PageModel pageModel) {
            this.stream = stream;
            this.pageModel = pageModel;
            this.enumerator = enumerator;

            this.BeginExport += new PrintEventHandler(doc_BeginExport);
            this.EndExport += new PrintEventHandler(doc_EndExport);
            this.ExportPage += new PrintPageEventHandler(doc_ExportPage);
        }

        void doc_BeginExport(object sender, EventArgs e) {
            doc = new PdfDocument(stream);
        }

        void doc_EndExport(object sender, EventArgs e) {
            doc.Close();
        }

        /// <summary>
        /// Draws nothing, so any page content comes from other handlers attached to ExportPage.
        /// </summary>
        void doc_ExportPage(object sender, PrintPageEventArgs e) {
        }

        public void Export() {
            PrintEventArgs args = new PrintEventArgs();
            BeginExport(this, args);
            // The bitmap is twice the page size in pixels and is later stretched onto the page's
            // point size, so the picture gets twice the density.
            int scale = 2;
            bool morePages = true;
            while (morePages) {
                Bitmap bmp = new Bitmap(pageModel.Size.Width * scale, pageModel.Size.Height * scale);
                using (var g = Graphics.FromImage(bmp)) {
                    g.ScaleTransform(scale, scale);
                    g.Clear(Color.White);
                    // The first rectangle is the page minus its margins and the second is the
                    // whole page, both in unscaled page units because the scale transform is
                    // already applied.
                    PrintPageEventArgs pArgs = new PrintPageEventArgs(g, new Rectangle(pageModel.Margins.Left, pageModel.Margins.Top, pageModel.Size.Width - pageModel.Margins.Left - pageModel.Margins.Right, pageModel.Size.Height - pageModel.Margins.Top - pageModel.Margins.Bottom), new Rectangle(0, 0, pageModel.Size.Width, pageModel.Size.Height), new PageSettings());
                    ExportPage(this, pArgs);
                    // The page just drawn is still added below even when this is false, so the
                    // last page is never lost.
                    morePages = pArgs.HasMorePages;
                }

                PdfPage page = doc.AddPage();
                page.Orientation = pageModel.Orientation== PageOrientation.Landscape ? PdfSharp.PageOrientation.Landscape : PdfSharp.PageOrientation.Portrait;
                // For example, a page 800 units wide becomes 600 points, while its bitmap is 1600
                // pixels wide.
                double pointsPerUnit = 0.75;
                page.Width = new XUnit(pageModel.Size.Width * pointsPerUnit);
                page.Height = new XUnit(pageModel.Size.Height * pointsPerUnit);
                using (XGraphics xGr = XGraphics.FromPdfPage(page)) {
                    using (var png = new MemoryStream()) {
                        bmp.Save(png, System.Drawing.Imaging.ImageFormat.Png);
                        // The PNG is stretched to fill the whole PDF page, from corner to corner.
                        using (XImage image = XImage.FromStream(png))
                            xGr.DrawImage(image, new XRect(0, 0, page.Width.Point, page.Height.Point));
                    }
                }
                // Each page's bitmap is released before the next one is drawn.
                bmp.Dispose();
            }
            // Reuses the same args object that was passed to BeginExport.
            EndExport(this, args);
        }
    }
}
