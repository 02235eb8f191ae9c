/*
 * Wraps the check box canvas as a worksheet region whose Checked value lives in the canvas. On
 * evaluation it defines the region's Terms as 1 or 0, it saves and loads that value as a lowercase
 * checked attribute in XML, and it snapshots it into history steps for undo. For the viewer it
 * builds a Windows Forms check box whose toggles are routed back through the canvas's space
 * command, so they take the same path as keyboard input.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Xml;
using SMath;
using SMath.Controls;
using SMath.Drawing;
using SMath.Manager;
using SMath.Math;

namespace CheckBoxPlugin
{
    class CheckBoxRegion : RegionHolder<CheckBoxCanvas>, IRegionForViewer
    {
        public bool Checked 
        { 
            get 
            { 
                return canv.Checked; 
            } 
            set 
            { 
                canv.Checked = value; 
            } 
        }

        CheckBox cb = new CheckBox();

        public CheckBoxRegion(SessionProfile sessionProfile) : base(sessionProfile)
        {
            Checked = false;
            DescriptionLocation = ElementPosition.Bottom;
            Init();
        }

        public CheckBoxRegion(CheckBoxRegion region) : base(region)
        {
            Checked = region.Checked;
            Init();
        }

        public void Init()
        {
            // Whenever the canvas reports a change, the region asks for evaluation and adds its
            // own history step labelled checked.
            canv.Changed += (sender) =>
            { 
                RequestEvaluation(true);
                CreateHistoryStep("checked");
            };
        }

        public override RegionBase Clone()
        {
            return new CheckBoxRegion(this);
        }

        public override void OnEvaluation(SMath.Math.Store store)
        {
            try 
            { 
                // For example, a checked box gives its name the definition 1; any failure is shown
                // as the region's error text rather than thrown to the caller.
                store.AddDefinition(Entry.Create(Terms), new Entry(Checked ? "1" : "0")); 
            } 
            catch (Exception ex) 
            {
                ErrorText = ex.Message;
            }
        }

        public override void FromXml(XmlTextReader reader, FileParsingContext parsingContext)
        {
            // A missing attribute yields false, and the text is parsed case-insensitively as true
            // or false, matching the lowercase text that ToXml writes.
            Checked = Convert.ToBoolean(reader.GetAttribute("checked"));
            base.FromXml(reader, parsingContext);            
        }

        public override void ToXml(XmlTextWriter writer, FileParsingContext parsingContext)
        {
            writer.WriteAttributeString("checked", Checked.ToString().ToLower());
            base.ToXml(writer, parsingContext);
        }

        public override HistoryStepBase GetHistoryStep()
        {
            return new CheckBoxHistoryStep(this);
        }

        // IRegionForViewer

        public void UpdateLayout()
        {
            Description.SetCurrentValue();
            UpdateTranslation();            
        }

        public void UpdateTranslation()
        {
            cb.Text = DescriptionText;
        }        

        public bool CreateControlContent(Control control, ref bool showOrdinal)
        {   
            
            cb.Location = new Point(3, 0);            
            cb.Size = new Size(control.Width - 3, cb.Height);
            UpdateTranslation();
            cb.Checked = Checked;
            // The handler flips the canvas rather than copying cb.Checked, so the two stay in step
            // because cb starts with the canvas value assigned just above.
            cb.CheckedChanged += (sender, e) => { canv.Focused = true; canv.OnCommandSend(" "); };
            control.Size = new Size(control.Width, cb.Height);
            control.Controls.Add(cb);
            return true;
        }
    }

    /// <summary>
    /// Stores only the Checked value; Equals also requires that value to match, while the hash
    /// comes from the base part alone.
    /// </summary>
    class CheckBoxHistoryStep : HistoryStepBase
    {
        bool Checked;
        public CheckBoxHistoryStep(CheckBoxRegion region) : base(region)
        {
            Checked = region.Checked;
        }

        public override void Apply(RegionBase region)
        {
            (region as CheckBoxRegion).Checked = Checked;
            base.Apply(region);
        }

        public override bool Equals(object obj)
        {
            CheckBoxHistoryStep other = obj as CheckBoxHistoryStep;
            if (other == null || other.Checked != Checked) return false;
            return base.Equals(obj);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
