// Does the host's part for the checkbox plug-in: opens a worksheet XML file, or inserts a checkbox from
// the plug-in's menu button, applies typed commands to it, prints the variable it defines after each,
// and saves the worksheet.
// Usage: CheckBoxExample.exe FILE.xml [--lang ENG|RUS] [--name x] [--description TEXT] [click|space|view|undo|paint FILE.png]...
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using SMath.Controls;
using SMath.Manager;
using SMath.Math;

static class Program
{
    /// <summary>
    /// Reads the target file when it exists and otherwise inserts a new checkbox, then runs the
    /// commands in order and writes every region back into the same file. An unknown command
    /// returns 2 before the save, so the file is left untouched.
    /// </summary>
    static int Main(string[] args)
    {
        // The false turns off the UTF-8 byte order mark, so output starts with the text itself,
        // and non-ASCII captions such as the Russian menu text print correctly.
        Console.OutputEncoding = new System.Text.UTF8Encoding(false);
        string file = args[0];
        var options = new Dictionary<string, string>();
        var commands = new List<string>();
        // Each "--key" argument takes the next argument as its value, so "--name x" sets
        // options["name"] to "x", and a repeated key keeps the last value. All other arguments
        // become commands in their given order, including the file name after "paint", which that
        // case consumes with ++i.
        for (int i = 1; i < args.Length; i++)
        {
            if (args[i].StartsWith("--")) options[args[i].Substring(2)] = args[++i];
            else commands.Add(args[i]);
        }
        // With no --lang option the session language is ENG.
        var profile = new SessionProfile { CurrentLanguage = new Language(options.TryGetValue("lang", out string lang) ? lang : "ENG") };
        IPluginCustomRegion plugin = new CheckBoxPlugin.Implementer();
        // Initialize runs before any other call on the plug-in, as it does in the tests.
        plugin.Initialize();

        var regions = new List<RegionBase>();
        if (File.Exists(file))
        {
            // Every element named after the plug-in's tag becomes one region, in document order.
            // The region reads itself from the reader while it is positioned on that element,
            // which matches the layout the save below writes.
            using (var reader = new XmlTextReader(file))
                while (reader.Read())
                    if (reader.NodeType == XmlNodeType.Element && reader.Name == plugin.TagName)
                    {
                        RegionBase opened = plugin.CreateNew(profile);
                        opened.FromXml(reader, new FileParsingContext());
                        regions.Add(opened);
                    }
        }
        else
        {
            // The first menu button's action creates the region and hands it back through
            // menuArgs.CurrentRegion.
            MenuButton button = plugin.GetMenuItems(profile)[0];
            Console.WriteLine("menu: " + button.Text);
            var menuArgs = new MenuButtonArgs { SessionProfile = profile };
            button.Action(menuArgs);
            regions.Add(menuArgs.CurrentRegion);
        }
        // Only the first region is changed and printed. Any others are written back as they were
        // read.
        var region = (RegionHolder)regions[0];
        if (options.TryGetValue("name", out string name)) region.Name = name;
        if (options.TryGetValue("description", out string description)) region.Description.Text = description;
        // The starting state, with any name and description already applied, is recorded as a
        // history step before any command runs.
        region.CreateHistoryStep("insert");

        Store store = null;
        // Each evaluation uses a new Store and clears ErrorText first, so neither an old value nor
        // an old error carries over. Print reads the captured store, which is the one made by the
        // latest evaluation.
        Action evaluate = () => { store = new Store(); region.ErrorText = null; region.OnEvaluation(store); };
        // Toggles raise EvaluationRequested, which recomputes the value so that the next Print
        // shows the new state.
        region.EvaluationRequested += r => evaluate();
        evaluate();
        Print(region, store);
        for (int i = 0; i < commands.Count; i++)
        {
            switch (commands[i])
            {
                case "click": region.OnMouseDown(new MouseEventOptions()); break;
                case "space": region.OnCommandSend(" "); break;
                case "undo": Console.WriteLine(region.Undo() ? "undone" : "nothing to undo"); break;
                case "view":
                    var viewer = (IRegionForViewer)region;
                    var panel = new Panel { Width = 200 };
                    bool showOrdinal = false;
                    // The layout is updated before the control is built, in the same order the
                    // tests use.
                    viewer.UpdateLayout();
                    viewer.CreateControlContent(panel, ref showOrdinal);
                    CheckBox box = panel.Controls.OfType<CheckBox>().Single();
                    // The printed mark shows the state before the click. The Print that follows
                    // shows the state after it.
                    Console.WriteLine("viewer: [" + (box.Checked ? "x" : " ") + "] " + box.Text + ", clicked");
                    box.Checked = !box.Checked;
                    break;
                case "paint":
                    // Clearing to white keeps the parts the region does not paint from being
                    // transparent in the PNG.
                    using (var bitmap = new Bitmap(region.Size.Width, region.Size.Height))
                    {
                        using (Graphics g = Graphics.FromImage(bitmap))
                        {
                            g.Clear(Color.White);
                            region.OnPaint(new PaintEventOptions(g, new Rectangle(Point.Empty, region.Size)));
                        }
                        bitmap.Save(commands[++i], ImageFormat.Png);
                    }
                    Console.WriteLine("painted " + commands[i]);
                    break;
                default: Console.Error.WriteLine("unknown command " + commands[i]); return 2;
            }
            Print(region, store);
        }

        // The file is overwritten with a "worksheet" root that holds one plug-in tag element per
        // region, UTF-8 without a byte order mark.
        using (var writer = new XmlTextWriter(file, new System.Text.UTF8Encoding(false)) { Formatting = Formatting.Indented })
        {
            writer.WriteStartElement("worksheet");
            foreach (RegionBase saved in regions)
            {
                writer.WriteStartElement(plugin.TagName);
                saved.ToXml(writer, new FileParsingContext());
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }
        return 0;
    }

    /// <summary>
    /// Any error text from the last evaluation is printed instead of a value. Otherwise the
    /// region's name is evaluated as an expression, which gives for example "x = 1" once the box is
    /// checked.
    /// </summary>
    static void Print(RegionHolder region, Store store)
    {
        if (region.ErrorText != null) Console.WriteLine("error: " + region.ErrorText);
        else Console.WriteLine(region.Name + " = " + Computation.NumericCalculation(new Entry(region.Name), store));
    }
}
