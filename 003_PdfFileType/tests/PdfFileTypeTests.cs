/*
 * Exercises the PDF file type as a host would. The tests check the declared behaviours, save
 * stacked picture regions and count the pages with PdfSharp, and open a generated twelve-page PDF
 * to check each picture's size and position. Temporary files get random names, and the tests that
 * create them delete them.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using PdfFileType;
using PdfSharp.Pdf;
using PdfSharp.Pdf.IO;
using SMath.Controls;
using SMath.Manager;
using Xunit;

/// <summary>The PDF file type, saved and opened through the plug-in as a host does.</summary>
public class PdfFileTypeTests
{
    readonly SavePageToPdf plugin = new SavePageToPdf();

    /// <summary>
    /// xUnit builds a new instance for each test, so every test gets a freshly initialized plug-in.
    /// </summary>
    public PdfFileTypeTests() { plugin.Initialize(); }

    /// <summary>
    /// The extension decides whether the plug-in accepts the file, as DeclinesFilesThatAreNotPdf
    /// checks with ".png".
    /// </summary>
    static string TempFile(string extension) => Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + extension);

    [Fact]
    public void DeclaresPdfForExportAndOpen()
    {
        // The order matters here: Export is declared first and Open second.
        Assert.Equal(new[] { FileBehavior.Export, FileBehavior.Open }, plugin.FileTypesHandled.Select(t => t.Behavior).ToArray());
        Assert.All(plugin.FileTypesHandled, t => Assert.Equal(new[] { ".pdf" }, t.Extensions));
    }

    static PictureRegion Picture(int width, int height, int y)
    {
        var picture = new PictureRegion(new SessionProfile());
        using (var bitmap = new Bitmap(width, height))
        using (var png = new MemoryStream())
        {
            using (Graphics g = Graphics.FromImage(bitmap)) g.Clear(Color.Red);
            bitmap.Save(png, ImageFormat.Png);
            // The stream is rewound, otherwise the picture would be loaded from the end of the PNG
            // data.
            png.Position = 0;
            picture.LoadImageFromStream(png);
        }
        picture.PrePainter();
        picture.Location = new Point(0, y);
        return picture;
    }

    [Fact]
    public void SavesOnePdfPagePerPageOfContent()
    {
        var context = new FileContext { FileName = TempFile(".pdf") };
        // The two pictures are stacked 700 and 600 units tall, so the content is 1300 units in
        // all, and the test expects that to fill two PDF pages.
        var regions = new RegionsEnumerator(new[] { Picture(600, 700, 0), Picture(500, 600, 700) });
        using (var stream = File.Create(context.FileName))
            Assert.True(plugin.SaveFileType(stream, regions, context));
        PdfDocument saved = PdfReader.Open(context.FileName, PdfDocumentOpenMode.Import);
        Assert.Equal(2, saved.PageCount);
        Assert.All(saved.Pages.Cast<PdfPage>(), page =>
        {
            // Page units are 1/96 inch and PDF points are 1/72 inch, so 72/96 = 0.75. For example,
            // a width of 794 gives 595.5 points, compared to three decimal places.
            Assert.Equal(context.PageModel.Size.Width * 0.75, page.Width.Point, 3);
            Assert.Equal(context.PageModel.Size.Height * 0.75, page.Height.Point, 3);
        });
        File.Delete(context.FileName);
    }

    List<RegionBase> Open(bool active)
    {
        var context = new FileContext { FileName = TempFile(".pdf") };
        context.PageModel.Active = active;
        // Twelve pages told apart by height: page i is 360 + 36 i points, 1000 + 100 i pixels at 200 dpi.
        var document = new PdfDocument();
        for (int i = 0; i < 12; i++)
        {
            PdfPage page = document.AddPage();
            // A width of 300 points at 200 dpi is 300 / 72 × 200 ≈ 833.3 pixels, which the opened
            // pictures show as 833.
            page.Width = PdfSharp.Drawing.XUnit.FromPoint(300);
            page.Height = PdfSharp.Drawing.XUnit.FromPoint(360 + 36 * i);
        }
        document.Save(context.FileName);
        var regions = new List<RegionBase>();
        using (var stream = File.OpenRead(context.FileName))
            Assert.True(plugin.OpenFileType(stream, regions, context));
        File.Delete(context.FileName);
        return regions;
    }

    [Fact]
    public void OpensEachPageAsAPictureBelowTheLastInPageOrder()
    {
        List<RegionBase> regions = Open(false);
        Assert.Equal(12, regions.Count);
        int y = 0;
        for (int i = 0; i < 12; i++)
        {
            Assert.Equal(new Size(833, 1000 + 100 * i), regions[i].Size);
            Assert.Equal(new Point(0, y), regions[i].Location);
            // Each picture starts where the previous one ends, so y runs 0, 1000, 2100, and so on.
            y += regions[i].Size.Height;
        }
    }

    [Fact]
    public void ActivePageModelScalesTheOffsetToThePrintableWidth()
    {
        List<RegionBase> regions = Open(true);
        // With an active page model, the offset of the second picture is the first picture's 1000
        // pixel height scaled by the printable width over the picture width. Here that is 698 ×
        // 1000 / 833 ≈ 837.9, truncated to 837, while the picture's own size stays 833 by 1100.
        int printable = 794 - 48 - 48;
        Assert.Equal(new Point(0, (int)(printable * 1000.0 / 833)), regions[1].Location);
        Assert.Equal(new Size(833, 1100), regions[1].Size);
    }

    [Fact]
    public void DeclinesFilesThatAreNotPdf()
    {
        var context = new FileContext { FileName = TempFile(".png") };
        // A non-PDF extension makes both the save and the open return false.
        Assert.False(plugin.SaveFileType(new MemoryStream(), new RegionsEnumerator(new RegionBase[0]), context));
        Assert.False(plugin.OpenFileType(new MemoryStream(), new List<RegionBase>(), context));
    }
}
