/*
 * Keeps one on/off value for a small square region, paints it as a filled square and flips it on a
 * mouse press or a space command. The Checked setter records a history step only when the value
 * actually changes, so assigning the same value again leaves history alone. A space command also
 * asks for evaluation, while a mouse press only repaints.
 */
using System;
using System.Drawing;
using SMath;
using SMath.Controls;
using SMath.Drawing;
using SMath.Manager;
using SMath.Math;

namespace CheckBoxPlugin
{
    class CheckBoxCanvas : RegionEvaluable
    {
        bool flag;

        internal bool Checked
        {
            get 
            {
                return flag;
            } 
            set
            {
                if (flag != value)
                {
                    flag = value;
                    CreateHistoryStep("");
                }
            }
        }

        public CheckBoxCanvas(SessionProfile sessionProfile)
            : base(sessionProfile)
        {
            // The square is 22 by 22, and painting insets the fill by one pixel on each side, so
            // the visible fill covers 20 by 20.
            Size = new Size(22, 22);
        }

        public CheckBoxCanvas(CheckBoxCanvas region) : base(region)
        {
        }

        public override void OnPaint(PaintEventOptions e)
        {
            base.OnPaint(e);
            e.Graphics.FillRectangle(Checked ? SMath.Drawing.ColorBrushes.Black : SMath.Drawing.ColorBrushes.LightGray, e.ClipRectangle.X + 1, e.ClipRectangle.Y + 1,
                        InnerBounds.Width - 2, InnerBounds.Height - 2);
        }

        public override void OnMouseDown(MouseEventOptions e)
        {
            Checked = !Checked;
            Invalidate();
            base.OnMouseDown(e);
        }


        public override void OnCommandSend(string value)
        {
            // Only a single space toggles the value; every other command goes to the base handler.
            if (value == " ")            
            {
                Checked = !Checked;
                RequestEvaluation(false);
                Invalidate();
            }
            else base.OnCommandSend(value);
        }

        public override RegionBase Clone()
        {
            return new CheckBoxCanvas(this);
        }

        public override void OnEvaluation(SMath.Math.Store store)
        {

        }
    }
}
