/*
 * Drives the checkbox plug-in as a host would. Each test inserts a region through the plug-in's
 * first menu button and records an "insert" history step, then clicks, sends keys, undoes,
 * round-trips the region through XML, builds the viewer control or paints it. Results are read by
 * evaluating the region's variable in a new Store, where "0" means unchecked and "1" means
 * checked, or by taking the error text when evaluation failed.
 * MenuInsertsACheckboxWithTheLanguagesCaption calls Initialize a second time on the same plug-in
 * through Insert.
 */
using System.Drawing;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using System.Xml;
using CheckBoxPlugin;
using SMath.Controls;
using SMath.Manager;
using SMath.Math;
using Xunit;

/// <summary>The checkbox region, inserted and used through the plug-in as a host does.</summary>
public class CheckBoxTests
{
    readonly IPluginCustomRegion plugin = new Implementer();

    /// <summary>
    /// The language chooses the caption and the name chooses the variable. The history step gives
    /// Undo a state to return to.
    /// </summary>
    RegionHolder Insert(string language, string name)
    {
        plugin.Initialize();
        var args = new MenuButtonArgs { SessionProfile = new SessionProfile { CurrentLanguage = new Language(language) } };
        plugin.GetMenuItems(args.SessionProfile)[0].Action(args);
        var region = (RegionHolder)args.CurrentRegion;
        region.Name = name;
        region.CreateHistoryStep("insert");
        return region;
    }

    /// <summary>
    /// A new Store on each call means a value from an earlier evaluation cannot be reused.
    /// </summary>
    static string Evaluate(RegionHolder region)
    {
        var store = new Store();
        region.OnEvaluation(store);
        return region.ErrorText ?? Computation.NumericCalculation(new Entry(region.Name), store).ToString();
    }

    [Fact]
    public void MenuInsertsACheckboxWithTheLanguagesCaption()
    {
        plugin.Initialize();
        // A profile with no language set gives the English caption.
        var english = plugin.GetMenuItems(new SessionProfile())[0];
        Assert.Equal("Checkbox", english.Text);
        Assert.Equal(MenuButtonBehavior.FreeRegion, english.Behavior);
        Assert.Equal("Флажок", plugin.GetMenuItems(new SessionProfile { CurrentLanguage = new Language("RUS") })[0].Text);
        // A freshly inserted checkbox is unchecked, so it evaluates to 0.
        Assert.Equal("0", Evaluate(Insert("ENG", "x")));
    }

    [Fact]
    public void ClickAndSpaceToggleAndAskForEvaluation()
    {
        RegionHolder region = Insert("ENG", "x");
        int requests = 0;
        region.EvaluationRequested += r => requests++;
        region.OnMouseDown(new MouseEventOptions());
        Assert.Equal("1", Evaluate(region));
        region.OnCommandSend(" ");
        Assert.Equal("0", Evaluate(region));
        // Any text other than a space is ignored. It neither toggles the box nor asks for
        // evaluation, so the count stays at 2.
        region.OnCommandSend("a");
        Assert.Equal("0", Evaluate(region));
        Assert.Equal(2, requests);
    }

    [Fact]
    public void UndoRestoresThePreviousState()
    {
        // Three clicks leave the states 1, 0, 1. The first undo gives 0 and the second gives 1.
        RegionHolder region = Insert("ENG", "x");
        region.OnMouseDown(new MouseEventOptions());
        region.OnMouseDown(new MouseEventOptions());
        region.OnMouseDown(new MouseEventOptions());
        Assert.True(region.Undo());
        Assert.Equal("0", Evaluate(region));
        Assert.True(region.Undo());
        Assert.Equal("1", Evaluate(region));
    }

    [Fact]
    public void WorksheetXmlKeepsTheStateAndReopensIt()
    {
        RegionHolder region = Insert("ENG", "x");
        region.OnCommandSend(" ");
        string xml = Xml(region);
        Assert.Contains("checked=\"true\"", xml);

        var reader = new XmlTextReader(new StringReader(xml));
        // MoveToContent places the reader on the outer element, the same position the example
        // program reads each region from.
        reader.MoveToContent();
        var reopened = (RegionHolder)plugin.CreateNew(new SessionProfile());
        reopened.FromXml(reader, new FileParsingContext());
        Assert.Equal("x", reopened.Name);
        Assert.Equal("1", Evaluate(reopened));
        // The reopened region still toggles and writes its new state.
        reopened.OnMouseDown(new MouseEventOptions());
        Assert.Contains("checked=\"false\"", Xml(reopened));
    }

    static string Xml(RegionBase region)
    {
        var text = new StringWriter();
        using (var writer = new XmlTextWriter(text))
        {
            writer.WriteStartElement("checkbox");
            region.ToXml(writer, new FileParsingContext());
            writer.WriteEndElement();
        }
        return text.ToString();
    }

    [Fact]
    public void ViewerShowsTheDescriptionAndItsClickTogglesTheRegion()
    {
        RegionHolder region = Insert("ENG", "x");
        // The description becomes the caption of the viewer's checkbox.
        region.Description.Text = "Use steel";
        var viewer = (IRegionForViewer)region;
        var panel = new Panel { Width = 200 };
        bool showOrdinal = false;
        viewer.UpdateLayout();
        Assert.True(viewer.CreateControlContent(panel, ref showOrdinal));
        CheckBox box = panel.Controls.OfType<CheckBox>().Single();
        Assert.Equal("Use steel", box.Text);
        // Setting Checked from code goes through the control's handler and toggles the region.
        box.Checked = true;
        Assert.Equal("1", Evaluate(region));
    }

    [Fact]
    public void PaintsBlackWhenCheckedAndLightGrayWhenNot()
    {
        RegionHolder region = Insert("ENG", "x");
        Assert.Equal(Color.LightGray.ToArgb(), Paint(region).ToArgb());
        region.OnMouseDown(new MouseEventOptions());
        Assert.Equal(Color.Black.ToArgb(), Paint(region).ToArgb());
    }

    static Color Paint(RegionBase region)
    {
        using (var bitmap = new Bitmap(region.Size.Width, region.Size.Height))
        {
            using (Graphics g = Graphics.FromImage(bitmap))
                region.OnPaint(new PaintEventOptions(g, new Rectangle(Point.Empty, region.Size)));
            // The centre pixel uses integer halves, so a width of 15 samples x = 7. The bitmap is
            // not cleared, so that pixel's colour comes only from the region's painting.
            return bitmap.GetPixel(region.Size.Width / 2, region.Size.Height / 2);
        }
    }

    [Fact]
    public void RegionWithoutANameShowsTheErrorInsteadOfStopping()
    {
        // An empty name still evaluates without throwing, and Evaluate returns the error text
        // instead.
        RegionHolder region = Insert("ENG", "");
        Assert.False(string.IsNullOrEmpty(Evaluate(region)));
        Assert.NotNull(region.ErrorText);
    }
}
