using System;
using System.ComponentModel;
using System.Drawing;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.UserObjects
{
    /// <summary>
    /// A note on the chart: its text in a box at the second point, with a leader line to the
    /// first point, the spot it is about. Handle 1 moves that spot, handle 2 the text.
    /// </summary>
    [Configurable("Annotation", "Writes a note on the chart.", UserDefaults = true)]
    internal class Annotation : UserObject, IConfigurable
    {
        private string mText = "Note";
        private Color mTextColor = Color.Black;
        private Color mBackColor = Color.LightYellow;
        private Color mLineColor = Color.Gray;

        public Annotation()
        {
        }

        public Annotation(ChartPanel panel, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
            : base(panel, market, startpt, endpt, active ? new ObjectHandle(new Point(0, 0), 2) : null)
        {
        }

        public string ObjectName
        {
            get { return "Annotation"; }
        }

        string IConfigurable.ObjectId
        {
            get { return Guid.ToString(); }
        }

        public string Category
        {
            get { return "UserObject"; }
        }

        public bool FilterProperty(string propertyname)
        {
            return false;
        }

        public bool IsEnabled(string propertyname)
        {
            return true;
        }

        public override ChartTool Type
        {
            get { return ChartTool.Annotation; }
        }

        protected override void OnPaint(PaintArgs p)
        {
            var spot = GetAnchorPointPosition(Points[0]);
            var textpos = GetAnchorPointPosition(Points[1]);
            Font font = Panel != null && Panel.Chart != null ? Panel.Chart.Font : SystemFonts.DefaultFont;
            string text = string.IsNullOrEmpty(mText) ? " " : mText;

            using (var tracker = new DisposableCollection())
            {
                SizeF size = p.Graphics.MeasureString(text, font);
                var box = new Rectangle(textpos.X, textpos.Y - (int)Math.Ceiling(size.Height) - 4,
                                        (int)Math.Ceiling(size.Width) + 6, (int)Math.Ceiling(size.Height) + 4);

                var linepen = new Pen(mLineColor);
                var backbrush = new SolidBrush(mBackColor);
                var textbrush = new SolidBrush(mTextColor);
                tracker.Add(linepen);
                tracker.Add(backbrush);
                tracker.Add(textbrush);

                if (!box.Contains(spot))
                    p.Graphics.DrawLine(linepen, spot, textpos);
                p.Graphics.FillRectangle(backbrush, box);
                p.Graphics.DrawRectangle(linepen, box);
                p.Graphics.DrawString(text, font, textbrush, box.X + 3, box.Y + 2);

                if (ObjectState == ObjectState.Selected ||
                    ObjectState == ObjectState.GroupSelected ||
                    ObjectState == ObjectState.Highlighted)
                {
                    IObjectHandle oh1 = new ObjectHandle(spot, 1);
                    IObjectHandle oh2 = new ObjectHandle(textpos, 2);
                    oh1.PaintHandle(p.Graphics, ObjectState);
                    oh2.PaintHandle(p.Graphics, ObjectState);
                    RegisterObjectHandle(oh1);
                    RegisterObjectHandle(oh2);
                }

                RegisterObjectRegion(new RectRegion(box));
                RegisterObjectRegion(new LineRegion(spot, textpos));
            }
        }

        protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
        {
            var pt = GetPositionAnchorPoint(newpos.X, newpos.Y);
            switch ((int)handle.Id())
            {
                case 1:
                    Points[0] = pt;
                    break;
                case 2:
                    Points[1] = pt;
                    break;
            }
        }

        [PropertyConfig("Text", "The note's text.", 0)]
        [DefaultValue("Note")]
        public string Text
        {
            get { return mText; }
            set { mText = value; }
        }

        [PropertyConfig("Text Color", "The color of the text.", 1)]
        [DefaultValue(typeof(Color), "Black")]
        [DefaultOverridable(true)]
        public Color TextColor
        {
            get { return mTextColor; }
            set { mTextColor = value; }
        }

        [PropertyConfig("Back Color", "The color behind the text.", 2)]
        [DefaultValue(typeof(Color), "LightYellow")]
        [DefaultOverridable(true)]
        public Color BackColor
        {
            get { return mBackColor; }
            set { mBackColor = value; }
        }

        [PropertyConfig("Line Color", "The color of the box and the leader line.", 3)]
        [DefaultValue(typeof(Color), "Gray")]
        [DefaultOverridable(true)]
        public Color LineColor
        {
            get { return mLineColor; }
            set { mLineColor = value; }
        }
    }
}
