using System;
using System.Collections.Generic;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Controls.Controls
{
    /// <summary>
    /// One tab of a TabPicker. Its Width is its span on the strip. A tab may hold child tabs
    /// (sorted with the comparer given at construction); it then shows the selected child's caption
    /// and a drop arrow that opens the child list. Without a comparer, tabs sort by ID.
    /// </summary>
    public class TabItem : ISpannable, IComparable<TabItem>
    {
        private const int DROP_ARROW_WIDTH = 14;

        private readonly TreeSetSpan<TabItem> mTabs;

        public TabItem(string id, string caption, string tooltip, int width)
            : this(id, caption, tooltip, width, null)
        {
        }

        public TabItem(string id, string caption, string tooltip, int width, IComparer<TabItem> childsort)
        {
            ID = id;
            Caption = caption;
            Tooltip = tooltip;
            Width = width;
            mTabs = childsort != null ? new TreeSetSpan<TabItem>(childsort) : new TreeSetSpan<TabItem>();
        }

        public string ID { get; }

        public string Caption { get; set; }

        public string Tooltip { get; set; }

        public int Width { get; set; }

        public object Tag { get; set; }

        /// <summary>
        /// The tab holding this one in its drop-down list, or null for a tab on the strip.
        /// </summary>
        public TabItem ParentTab { get; private set; }

        /// <summary>
        /// The child last picked from the drop-down list, or null.
        /// </summary>
        public TabItem SelectedTab { get; set; }

        public int Span
        {
            get { return Width; }
        }

        public int Count
        {
            get { return mTabs.Count; }
        }

        public IEnumerable<TabItem> Tabs
        {
            get
            {
                foreach (var tab in mTabs)
                {
                    yield return tab;
                }
            }
        }

        public void AddTab(TabItem tab)
        {
            tab.ParentTab = this;
            mTabs.Add(tab);
        }

        public void RemoveTab(TabItem tab)
        {
            if (mTabs.Remove(tab))
            {
                tab.ParentTab = null;
                if (SelectedTab == tab)
                {
                    SelectedTab = null;
                }
            }
        }

        /// <summary>
        /// Searches the children and their children, in list order.
        /// </summary>
        public TabItem FindTab(string id)
        {
            foreach (var tab in mTabs)
            {
                if (tab.ID == id)
                {
                    return tab;
                }
                if (tab.Count > 0)
                {
                    var fnd = tab.FindTab(id);
                    if (fnd != null)
                    {
                        return fnd;
                    }
                }
            }
            return null;
        }

        public int CompareTo(TabItem other)
        {
            if (other == null)
            {
                return 1;
            }
            return string.CompareOrdinal(ID, other.ID);
        }

        /// <summary>
        /// The caption shown on the strip: the selected child's when there is one.
        /// </summary>
        public string DisplayCaption
        {
            get { return SelectedTab != null ? SelectedTab.Caption : Caption; }
        }

        /// <summary>
        /// Width and height that fit the caption (the widest child caption for a tab with
        /// children) with the padding and the drop arrow.
        /// </summary>
        public Size ComputeOptimalSize(PaintArgs arg)
        {
            SizeF size = arg.Graphics.MeasureString(Caption ?? "", arg.Font, PointF.Empty, arg.StringFormat);
            foreach (var tab in mTabs)
            {
                SizeF child = arg.Graphics.MeasureString(tab.Caption ?? "", arg.Font, PointF.Empty, arg.StringFormat);
                size = new SizeF(Math.Max(size.Width, child.Width), Math.Max(size.Height, child.Height));
            }
            int width = (int)Math.Ceiling(size.Width) + arg.Padding * 2 + (Count > 0 ? DROP_ARROW_WIDTH : 0);
            int height = (int)Math.Ceiling(size.Height) + arg.Padding * 2;
            return new Size(width, height);
        }

        /// <summary>
        /// Paints the tab into bounds (clipped to paintBounds) and reports its hit regions: the
        /// drop arrow for a tab with children and the rest of the tab. Empty colours take the theme's.
        /// </summary>
        internal void PaintTab(PaintArgs arg, Rectangle bounds, Rectangle paintBounds, TabButtonState tabState, TabButtonState arrowState, Color backColor, Color fontColor)
        {
            var styles = Theme.Instance.Styles;
            var g = arg.Graphics;
            var gc = arg.GraphicsCache;

            Region oldclip = g.Clip;
            g.SetClip(paintBounds);
            try
            {
                Rectangle tabrect = bounds;
                Rectangle arrowrect = Rectangle.Empty;
                if (Count > 0)
                {
                    arrowrect = new Rectangle(bounds.Right - DROP_ARROW_WIDTH, bounds.Top, DROP_ARROW_WIDTH, bounds.Height);
                    tabrect = new Rectangle(bounds.Left, bounds.Top, bounds.Width - DROP_ARROW_WIDTH, bounds.Height);
                }

                Color back = backColor.IsEmpty ? StateBackColor(tabState) : backColor;
                Color fore = fontColor.IsEmpty ? (tabState == TabButtonState.Active ? styles.FlatStyleDownDisplay.FontColor : styles.FlatStyleDisplay.FontColor) : fontColor;

                g.FillRectangle(gc.GetBrush(back), bounds);
                if (!arrowrect.IsEmpty)
                {
                    if (arrowState == TabButtonState.Hover || arrowState == TabButtonState.Pressed)
                    {
                        g.FillRectangle(gc.GetBrush(StateBackColor(arrowState)), arrowrect);
                    }
                    DrawingUtil.DrawArrowDown(g, gc, DrawingUtil.CenterRect(new Rectangle(0, 0, 7, 4), arrowrect), fore);
                }

                Rectangle textrect = Rectangle.Inflate(tabrect, -arg.Padding, 0);
                g.DrawString(DisplayCaption ?? "", arg.Font, gc.GetBrush(fore), textrect, arg.StringFormat);

                Pen border = gc.GetPen(styles.FlatStyleDisplay.BorderColor);
                if ((arg.Borders & PaintArgs.BorderFlags.Left) != 0)
                {
                    g.DrawLine(border, bounds.Left, bounds.Top, bounds.Left, bounds.Bottom);
                }
                if ((arg.Borders & PaintArgs.BorderFlags.Right) != 0)
                {
                    g.DrawLine(border, bounds.Right - 1, bounds.Top, bounds.Right - 1, bounds.Bottom);
                }
                g.DrawLine(border, bounds.Left, bounds.Bottom, bounds.Right, bounds.Bottom);

                tabrect.Intersect(paintBounds);
                if (!tabrect.IsEmpty)
                {
                    arg.AddHitRegion(new TabPicker.HitRegion(tabrect, TabPicker.TabHitArea.Tab, this));
                }
                if (!arrowrect.IsEmpty)
                {
                    arrowrect.Intersect(paintBounds);
                    if (!arrowrect.IsEmpty)
                    {
                        arg.AddHitRegion(new TabPicker.HitRegion(arrowrect, TabPicker.TabHitArea.DropArrow, this));
                    }
                }
            }
            finally
            {
                g.Clip = oldclip;
            }
        }

        private static Color StateBackColor(TabButtonState state)
        {
            var styles = Theme.Instance.Styles;
            switch (state)
            {
                case TabButtonState.Active:
                case TabButtonState.Pressed:
                    return styles.FlatStyleDownDisplay.BackColor;
                case TabButtonState.Hover:
                    return styles.FlatStyleOverDisplay.BackColor;
                default:
                    return styles.FlatStyleDisplay.BackColor;
            }
        }

        public override string ToString()
        {
            return string.Format("{0} ({1})", Caption, ID);
        }

        /// <summary>
        /// What a tab needs to measure and paint itself: the surface, the caches, font and format,
        /// which borders to draw, where to report hit regions and the text padding.
        /// </summary>
        public class PaintArgs
        {
            [Flags]
            public enum BorderFlags
            {
                None = 0,
                Left = 1,
                Right = 2,
                Both = Left | Right
            }

            private readonly Action<TabPicker.HitRegion> mAddHitRegion;

            internal PaintArgs(Graphics graphics, GraphicsCache graphicsCache, Font font, StringFormat stringFormat, BorderFlags borders, Action<TabPicker.HitRegion> addHitRegion, int padding)
            {
                Graphics = graphics;
                GraphicsCache = graphicsCache;
                Font = font;
                StringFormat = stringFormat;
                Borders = borders;
                mAddHitRegion = addHitRegion;
                Padding = padding;
            }

            public Graphics Graphics { get; }

            public GraphicsCache GraphicsCache { get; }

            public Font Font { get; }

            public StringFormat StringFormat { get; }

            public BorderFlags Borders { get; }

            public int Padding { get; }

            internal void AddHitRegion(TabPicker.HitRegion region)
            {
                mAddHitRegion?.Invoke(region);
            }
        }
    }
}
