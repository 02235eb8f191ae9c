// Stand-in for the host program's SDK (namespaces SMath.Manager and SMath.Controls): file-type plug-ins,
// the page model, the worksheet's regions, page-by-page export and picture regions.
// Written from the plug-ins' calls; the host's own printing and file handling are not here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using SMath.Controls;
using SMath.Manager;

namespace SMath.Manager
{
    public enum FileBehavior { Export, Open }

    public class FileType
    {
        public string[] Extensions { get; }
        public FileBehavior Behavior { get; }

        public FileType(string description, string[] extensions, FileBehavior behavior)
        {
            Extensions = extensions;
            Behavior = behavior;
        }
    }

    public interface IPluginHandleFileTypes : IPlugin
    {
        FileType[] FileTypesHandled { get; }
    }

    public interface IPluginSaveFileTypes : IPlugin
    {
        bool SaveFileType(Stream stream, RegionsEnumerator enumerator, FileContext context);
    }

    public interface IPluginOpenFileTypes : IPlugin
    {
        bool OpenFileType(Stream stream, List<RegionBase> regions, FileContext context);
    }

    public class PagesOptions { }

    public class FileContext
    {
        public string FileName { get; set; }
        public string Extension => Path.GetExtension(FileName).ToLowerInvariant();
        public PageModel PageModel { get; set; } = new PageModel();
        public SessionProfile SessionProfile { get; set; } = new SessionProfile();
        public PagesOptions PagesOptions { get; set; } = new PagesOptions();
    }
}

namespace SMath.Controls
{
    public enum PageOrientation { Portrait, Landscape }

    /// <summary>The worksheet's page: size in units of 1/96 inch (A4 by default), margins, orientation.</summary>
    public class PageModel
    {
        public Size Size { get; set; } = new Size(794, 1123);
        public Margins Margins { get; set; } = new Margins(48, 48, 48, 48);
        public PageOrientation Orientation { get; set; }
        public bool Active { get; set; }
    }

    /// <summary>The worksheet's regions, top to bottom.</summary>
    public class RegionsEnumerator : IEnumerable<RegionBase>
    {
        readonly List<RegionBase> regions;
        public RegionsEnumerator(IEnumerable<RegionBase> regions) { this.regions = regions.ToList(); }
        public IEnumerator<RegionBase> GetEnumerator() => regions.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public class ExportContext
    {
        public RegionsEnumerator Regions { get; }
        public PageModel PageModel { get; }

        public ExportContext(SessionProfile sessionProfile, string fileName, int firstPage, RegionsEnumerator regions, PageModel pageModel, PagesOptions pagesOptions)
        {
            Regions = regions;
            PageModel = pageModel;
        }
    }

    public interface IExportWorksheet
    {
        event PrintPageEventHandler ExportPage;
        event PrintEventHandler BeginExport;
        event PrintEventHandler EndExport;
        void Export();
    }

    /// <summary>Exports a worksheet through an exporter, which asks for one page at a time.</summary>
    public class Exporting<T> where T : IExportWorksheet
    {
        readonly T exporter;

        public Exporting(Font font, T exporter) { this.exporter = exporter; }

        /// <summary>
        /// Paints the sheet page by page: each page shows the next band of the sheet, as high as the space
        /// inside the margins, and another page follows while regions reach below the band.
        /// </summary>
        public void QuickExport(ExportContext context)
        {
            PageModel page = context.PageModel;
            int height = page.Size.Height - page.Margins.Top - page.Margins.Bottom;
            int number = 0;
            PrintPageEventHandler painter = (sender, e) =>
            {
                int top = number * height, bottom = top + height;
                e.Graphics.SetClip(e.MarginBounds);
                foreach (RegionBase region in context.Regions.Where(r => r.Location.Y < bottom && r.Location.Y + r.Size.Height > top))
                {
                    var state = e.Graphics.Save();
                    e.Graphics.TranslateTransform(page.Margins.Left + region.Location.X, page.Margins.Top + region.Location.Y - top);
                    region.OnPaint(new PaintEventOptions(e.Graphics, new Rectangle(Point.Empty, region.Size)));
                    e.Graphics.Restore(state);
                }
                e.Graphics.ResetClip();
                e.HasMorePages = context.Regions.Any(r => r.Location.Y + r.Size.Height > bottom);
                number++;
            };
            exporter.ExportPage += painter;
            try { exporter.Export(); }
            finally { exporter.ExportPage -= painter; }
        }
    }

    /// <summary>A picture on the sheet.</summary>
    public class PictureRegion : RegionBase
    {
        public Image Image { get; private set; }

        public PictureRegion(SessionProfile sessionProfile) : base(sessionProfile) { }
        PictureRegion(PictureRegion region) : base(region) { Image = region.Image; }

        public void LoadImageFromStream(Stream stream)
        {
            var copy = new MemoryStream();
            stream.CopyTo(copy);
            Image = Image.FromStream(copy);
        }

        /// <summary>Lays the region out before painting: its size is the image's.</summary>
        public void PrePainter() => Size = Image.Size;

        public override void OnPaint(PaintEventOptions e) => e.Graphics.DrawImage(Image, e.ClipRectangle);
        public override RegionBase Clone() => new PictureRegion(this);
    }
}
