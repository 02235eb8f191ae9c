// Stand-in for the host program's SDK (namespaces SMath.Controls and SMath.Drawing): worksheet regions,
// their undo history, painting and viewer hooks, and the menu types of region plug-ins.
// Written from the plug-ins' calls; the host's editor itself is not here.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using SMath.Manager;
using SMath.Math;

namespace SMath.Drawing
{
    public static class ColorBrushes
    {
        public static Brush Black => Brushes.Black;
        public static Brush LightGray => Brushes.LightGray;
    }
}

namespace SMath.Controls
{
    public delegate void RegionChangedHandler(object sender);
    public enum ElementPosition { Bottom }

    public class MouseEventOptions { }
    public class FileParsingContext { }

    public class PaintEventOptions
    {
        public Graphics Graphics { get; }
        public Rectangle ClipRectangle { get; }

        public PaintEventOptions(Graphics graphics, Rectangle clipRectangle)
        {
            Graphics = graphics;
            ClipRectangle = clipRectangle;
        }
    }

    public abstract class RegionBase
    {
        public SessionProfile SessionProfile { get; }
        public Point Location { get; set; }
        public virtual Size Size { get; set; }
        public bool Focused { get; set; }
        public Rectangle InnerBounds => new Rectangle(Point.Empty, Size);

        /// <summary>The recorded undo steps, oldest first.</summary>
        readonly List<HistoryStepBase> history = new List<HistoryStepBase>();
        bool undoing;

        public event RegionChangedHandler Changed;

        protected RegionBase(SessionProfile sessionProfile) { SessionProfile = sessionProfile; }

        protected RegionBase(RegionBase region)
        {
            SessionProfile = region.SessionProfile;
            Location = region.Location;
            Size = region.Size;
        }

        public abstract RegionBase Clone();
        public virtual void OnPaint(PaintEventOptions e) { }
        public virtual void OnMouseDown(MouseEventOptions e) { }
        public virtual void OnCommandSend(string value) { }
        public virtual void FromXml(XmlTextReader reader, FileParsingContext parsingContext) { }
        public virtual void ToXml(XmlTextWriter writer, FileParsingContext parsingContext) { }
        public virtual HistoryStepBase GetHistoryStep() => new HistoryStepBase(this);

        /// <summary>Records the region's state when it differs from the last recorded step, then raises Changed.</summary>
        public void CreateHistoryStep(string name)
        {
            if (undoing) return;
            HistoryStepBase step = GetHistoryStep();
            if (history.Count == 0 || !history[history.Count - 1].Equals(step)) history.Add(step);
            Changed?.Invoke(this);
        }

        /// <summary>The host's undo: drops the last step and applies the one before it.</summary>
        public bool Undo()
        {
            if (history.Count < 2) return false;
            history.RemoveAt(history.Count - 1);
            undoing = true;
            try { history[history.Count - 1].Apply(this); }
            finally { undoing = false; }
            return true;
        }

        /// <summary>A host repaints the region; the example hosts paint when told to.</summary>
        public void Invalidate() { }
    }

    public abstract class RegionEvaluable : RegionBase
    {
        /// <summary>Raised when the region asks the host to evaluate the worksheet again.</summary>
        public event Action<RegionEvaluable> EvaluationRequested;

        protected RegionEvaluable(SessionProfile sessionProfile) : base(sessionProfile) { }
        protected RegionEvaluable(RegionEvaluable region) : base(region) { }

        public virtual void OnEvaluation(Store store) { }
        public void RequestEvaluation(bool all) => EvaluationRequested?.Invoke(this);
    }

    /// <summary>The region's description text, as shown beside it.</summary>
    public class RegionDescription
    {
        public string Text { get; set; } = "";
        public string CurrentValue { get; private set; } = "";
        public void SetCurrentValue() => CurrentValue = Text;
    }

    /// <summary>A region that defines a variable: its name, a description and an error text.</summary>
    public abstract class RegionHolder : RegionEvaluable
    {
        public Term[] Terms { get; set; } = new Term[0];
        public RegionDescription Description { get; } = new RegionDescription();
        public string DescriptionText => Description.CurrentValue;
        public ElementPosition DescriptionLocation { get; set; }
        public string ErrorText { get; set; }

        protected RegionHolder(SessionProfile sessionProfile) : base(sessionProfile) { }

        protected RegionHolder(RegionHolder region) : base(region)
        {
            Terms = region.Terms;
            Description.Text = region.Description.Text;
            Description.SetCurrentValue();
            DescriptionLocation = region.DescriptionLocation;
        }

        /// <summary>The variable's name in host text.</summary>
        public string Name
        {
            get => string.Join("", Array.ConvertAll(Terms, t => t.Text));
            set => Terms = TermsConverter.ToTerms(value);
        }

        public override void FromXml(XmlTextReader reader, FileParsingContext parsingContext)
        {
            Name = reader.GetAttribute("name") ?? "";
            Description.Text = reader.GetAttribute("description") ?? "";
            Description.SetCurrentValue();
        }

        public override void ToXml(XmlTextWriter writer, FileParsingContext parsingContext)
        {
            writer.WriteAttributeString("name", Name);
            writer.WriteAttributeString("description", Description.Text);
        }
    }

    /// <summary>A variable-defining region that holds a canvas region and hands it input and painting.</summary>
    public abstract class RegionHolder<T> : RegionHolder where T : RegionBase
    {
        protected T canv;

        protected RegionHolder(SessionProfile sessionProfile) : base(sessionProfile)
        {
            canv = (T)Activator.CreateInstance(typeof(T), sessionProfile);
        }

        protected RegionHolder(RegionHolder<T> region) : base(region) { canv = (T)region.canv.Clone(); }

        public override Size Size { get => canv?.Size ?? base.Size; set => base.Size = value; }
        public override void OnPaint(PaintEventOptions e) => canv.OnPaint(e);
        public override void OnMouseDown(MouseEventOptions e) => canv.OnMouseDown(e);
        public override void OnCommandSend(string value) => canv.OnCommandSend(value);
    }

    public interface IRegionForViewer
    {
        void UpdateLayout();
        void UpdateTranslation();
        bool CreateControlContent(System.Windows.Forms.Control control, ref bool showOrdinal);
    }

    /// <summary>An undo step: the base region's state (its place on the sheet).</summary>
    public class HistoryStepBase
    {
        readonly Point location;

        public HistoryStepBase(RegionBase region) { location = region.Location; }

        public virtual void Apply(RegionBase region) { region.Location = location; }
        public override bool Equals(object obj) => obj is HistoryStepBase other && other.location == location;
        public override int GetHashCode() => location.GetHashCode();
    }
}

namespace SMath.Manager
{
    using SMath.Controls;

    public class DragAndDropFileType { }
    public class MenuContext { }
    public enum MenuButtonBehavior { FreeRegion }
    public delegate void ButtonAction(MenuButtonArgs args);

    public class MenuButtonArgs
    {
        public RegionBase CurrentRegion { get; set; }
        public SessionProfile SessionProfile { get; set; }
    }

    public class MenuButton
    {
        public string Text { get; }
        public ButtonAction Action { get; }
        public MenuButtonBehavior Behavior { get; set; }

        public MenuButton(string text, ButtonAction action)
        {
            Text = text;
            Action = action;
        }
    }

    public interface IPluginCustomRegion : IPlugin
    {
        string TagName { get; }
        Type RegionType { get; }
        RegionBase CreateNew(SessionProfile sessionProfile);
        DragAndDropFileType[] DragAndDropFileTypes { get; }
        string[] SupportedClipboardFormats { get; }
        MenuButton[] GetContextMenuItems(MenuContext context);
        MenuButton[] GetMenuItems(SessionProfile sessionProfile);
    }
}
