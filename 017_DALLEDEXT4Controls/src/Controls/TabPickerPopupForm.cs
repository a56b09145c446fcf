using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.Controls
{
    /// <summary>
    /// The drop-down list of a tab's children, shown under the tab by TabPicker. A click picks a
    /// child (SelectedTab) and closes the list; closing any other way leaves SelectedTab null.
    /// </summary>
    internal class TabPickerPopupForm : Form
    {
        public event EventHandler<CustomTabDropDownStyleEventArgs> CustomTabDropdownStyle;

        private readonly TabItem mTab;
        private readonly bool mIsParentSelected;
        private readonly Size mTabSize;
        private readonly int mMaxDropItems;
        private readonly TabItem mScrollTo;
        private readonly ListBox mList;

        public TabPickerPopupForm(TabItem tab, bool isParentSelected, Size tabSize, int maxDropItems, TabItem scrollto)
        {
            mTab = tab;
            mIsParentSelected = isParentSelected;
            mTabSize = tabSize;
            mMaxDropItems = Math.Max(1, maxDropItems);
            mScrollTo = scrollto ?? tab.SelectedTab;

            FormBorderStyle = FormBorderStyle.None;
            ShowInTaskbar = false;
            StartPosition = FormStartPosition.Manual;
            KeyPreview = true;

            mList = new ListBox
            {
                Dock = DockStyle.Fill,
                BorderStyle = BorderStyle.FixedSingle,
                DrawMode = DrawMode.OwnerDrawFixed,
                IntegralHeight = false,
            };
            mList.DrawItem += List_DrawItem;
            mList.MouseClick += List_MouseClick;
            mList.MouseMove += (s, e) =>
            {
                int index = mList.IndexFromPoint(e.Location);
                if (index >= 0 && index != mList.SelectedIndex)
                {
                    mList.SelectedIndex = index;
                }
            };
            Controls.Add(mList);

            foreach (var child in tab.Tabs)
            {
                mList.Items.Add(child);
            }
        }

        /// <summary>
        /// The child picked from the list, or null when the list closed without a pick.
        /// </summary>
        public TabItem SelectedTab { get; private set; }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            mList.Font = Font;
            mList.ItemHeight = Math.Max(mTabSize.Height, Font.Height + 4);
            mList.BackColor = Theme.Instance.Styles.FlatStyleDisplay.BackColor;

            int width = mTabSize.Width;
            using (var g = CreateGraphics())
            {
                foreach (TabItem child in mList.Items)
                {
                    width = Math.Max(width, (int)Math.Ceiling(g.MeasureString(child.Caption ?? "", Font).Width) + 12);
                }
            }
            int rows = Math.Min(mList.Items.Count, mMaxDropItems);
            int height = Math.Max(1, rows) * mList.ItemHeight + 2;
            if (mList.Items.Count > mMaxDropItems)
            {
                width += SystemInformation.VerticalScrollBarWidth;
            }
            ClientSize = new Size(width, height);

            if (mScrollTo != null)
            {
                int index = mList.Items.IndexOf(mScrollTo);
                if (index >= 0)
                {
                    mList.SelectedIndex = index;
                    mList.TopIndex = Math.Max(0, index - mMaxDropItems / 2);
                }
            }
        }

        protected override void OnKeyDown(KeyEventArgs e)
        {
            base.OnKeyDown(e);
            if (e.KeyCode == Keys.Escape)
            {
                Close();
            }
            else if (e.KeyCode == Keys.Enter && mList.SelectedItem is TabItem tab)
            {
                Pick(tab);
            }
        }

        private void List_MouseClick(object sender, MouseEventArgs e)
        {
            int index = mList.IndexFromPoint(e.Location);
            if (index >= 0)
            {
                Pick((TabItem)mList.Items[index]);
            }
        }

        private void Pick(TabItem tab)
        {
            SelectedTab = tab;
            Close();
        }

        private void List_DrawItem(object sender, DrawItemEventArgs e)
        {
            if (e.Index < 0)
            {
                return;
            }
            var styles = Theme.Instance.Styles;
            var tab = (TabItem)mList.Items[e.Index];
            bool hot = (e.State & DrawItemState.Selected) != 0;
            bool current = mIsParentSelected && tab == mTab.SelectedTab;

            Color back = hot ? styles.FlatStyleOverDisplay.BackColor : current ? styles.FlatStyleDownDisplay.BackColor : styles.FlatStyleDisplay.BackColor;
            var args = new CustomTabDropDownStyleEventArgs(tab, back);
            args.FontColor = hot ? styles.FlatStyleOverDisplay.FontColor : styles.FlatStyleDisplay.FontColor;
            try
            {
                CustomTabDropdownStyle?.Invoke(this, args);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace(@"TabPickerPopupForm.List_DrawItem(), CustomTabDropdownStyle event handler raised an unhandled exception: {0}", ex);
            }
            if (args.Handled && hot)
            {
                back = DALLEDEX.APIPlus.Draw.GetHighlightBackColor(args.BackColor, 30);
            }
            else if (args.Handled)
            {
                back = args.BackColor;
            }

            using (var brush = new SolidBrush(back))
            {
                e.Graphics.FillRectangle(brush, e.Bounds);
            }
            TextRenderer.DrawText(e.Graphics, tab.Caption ?? "", Font, Rectangle.Inflate(e.Bounds, -4, 0), args.FontColor.IsEmpty ? styles.FlatStyleDisplay.FontColor : args.FontColor,
                TextFormatFlags.Left | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis);
        }
    }
}
