// Does the host's part for the PDF file-type plug-in: finds the plug-in's file type by extension, then
// opens a PDF as picture regions, or saves a worksheet of pictures stacked down the sheet.
// Usage: PdfExample.exe open FILE.pdf [--active] | save OUT.pdf IMAGE...
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using SMath.Controls;
using SMath.Manager;

static class Program
{
    static int Main(string[] args)
    {
        var plugin = new PdfFileType.SavePageToPdf();
        plugin.Initialize();
        bool open = args[0] == "open";
        var context = new FileContext { FileName = Path.GetFullPath(args[1]) };
        context.PageModel.Active = args.Contains("--active");
        FileBehavior behavior = open ? FileBehavior.Open : FileBehavior.Export;
        if (!plugin.FileTypesHandled.Any(t => t.Behavior == behavior && t.Extensions.Contains(context.Extension)))
        {
            Console.WriteLine("No plug-in handles " + context.Extension + " files for " + behavior);
            return 1;
        }
        var regions = new List<RegionBase>();
        if (open)
        {
            using (var stream = File.OpenRead(context.FileName))
                plugin.OpenFileType(stream, regions, context);
            foreach (RegionBase region in regions)
                Console.WriteLine("picture at " + region.Location.X + "," + region.Location.Y + " size " + region.Size.Width + "x" + region.Size.Height);
            return 0;
        }
        int y = 0;
        foreach (string image in args.Skip(2))
        {
            var picture = new PictureRegion(context.SessionProfile);
            using (var stream = File.OpenRead(image))
                picture.LoadImageFromStream(stream);
            picture.PrePainter();
            picture.Location = new Point(0, y);
            y += picture.Size.Height;
            regions.Add(picture);
        }
        using (var stream = File.Create(context.FileName))
            plugin.SaveFileType(stream, new RegionsEnumerator(regions), context);
        Console.WriteLine("saved " + regions.Count + " pictures, " + y + " units tall, to " + context.FileName);
        return 0;
    }
}
