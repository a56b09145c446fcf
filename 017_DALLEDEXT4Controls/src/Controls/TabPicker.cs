/*
 * Draws a horizontal strip of tabs that scrolls sideways, tracks the mouse over it, and reports
 * tab selection and dropdown requests. Tabs sit end to end in mTabItems, and mScrollPosition is
 * the logical x shown at the client's left edge. OnPaint draws the visible tabs and, when they
 * overflow, two scroll buttons into a back buffer, and rebuilds mHitRegions as it goes. The mouse
 * handlers and PreFilterMessage read those regions to drive mMouseHit and mMouseHitState, then
 * select a tab, open a dropdown or auto-scroll on a timer. Every scroll change is clamped by
 * CheckScrollLimits. SaveScrollPosition/RestoreScrollPosition keep the selected tab in place while
 * the tab set changes, and BeginUpdate/EndUpdate hold back painting in between.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Controls.Controls
{
    /// <summary>
    /// Implements IMessageFilter to see mouse messages sent to any window on the UI thread, so it
    /// can reset hover and press state when the mouse leaves or is released elsewhere; the filter
    /// is added in the constructor and removed in Dispose.
    /// </summary>
    public class TabPicker : Control, IMessageFilter
    {
        #region public event declarations

        /// <summary>
        /// Raised only by OnSelectTab, and only when the effective selection (the selected child if
        /// there is one, else the tab) changes; exceptions from handlers are traced and swallowed.
        /// </summary>
        public event EventHandler<TabSelectedEventArgs> TabSelected;
        /// <summary>
        /// Raised just before a dropdown opens; a handler that sets Handled supplies the tab the
        /// popup should scroll to.
        /// </summary>
        public event EventHandler<ScrollToTabEventArgs> ScrollToTab;
        /// <summary>
        /// Forwarded from each TabPickerPopupForm through RaiseCustomTabDropdownStyle, so
        /// subscribers can style dropdown entries.
        /// </summary>
        public event EventHandler<CustomTabDropDownStyleEventArgs> CustomTabDropdownStyle;

        #endregion

        #region properties

        /// <summary>
        /// When true, OnFontChanged re-measures every tab with AutoFitTabSizes.
        /// </summary>
        private bool mAutoSizeTabsOnFontChange = true;
        /// <summary>
        /// Lower bounds applied by AutoFitTabSizes to measured sizes; a value of zero or less turns
        /// the bound off.
        /// </summary>
        private int mAutoSizeMinWidth = 20;
        private int mAutoSizeMinHeight = 20;
        /// <summary>
        /// Passed to the popup form each time a dropdown opens; changing it affects only later
        /// dropdowns.
        /// </summary>
        private int mMaxDropItems = 20;

        #endregion

        #region winforms

        internal BetterTip ttTips;
        private System.ComponentModel.IContainer components;

        #endregion

        #region fields

        /// <summary>
        /// Off-screen bitmap that OnPaint draws into before copying it to the screen; created
        /// lazily in OnPaint or AutoFitTabSizes and discarded in OnSizeChanged when the control
        /// grows past it.
        /// </summary>
        private Bitmap mBackBuffer = null;
        private Graphics mBackBufferGraphics = null;
        /// <summary>
        /// Nesting depth of BeginUpdate calls; while it is above zero OnPaint draws nothing.
        /// </summary>
        private int mBeginUpdateCounter = 0;

        /// <summary>
        /// Tabs laid end to end along a logical axis; the span ranges it returns are compared
        /// directly with mScrollPosition and client widths.
        /// </summary>
        private TreeSetSpan<TabItem> mTabItems = new TreeSetSpan<TabItem>();
        /// <summary>
        /// Always a top-level tab; a chosen child is held in this tab's SelectedTab instead.
        /// </summary>
        private TabItem mSelectedTab = null;
        private StringFormat mStrFormat;
        /// <summary>
        /// Logical x at the client's left edge; CheckScrollLimits keeps it between 0 and TotalSpan
        /// - ClientSize.Width + 32, where 32 is the width the two scroll buttons take (15 px each
        /// plus a 1 px gap each).
        /// </summary>
        private int mScrollPosition = 0;
        /// <summary>
        /// Auto-scroll timer; its Tag holds the Action to run on each tick, which OnMouseDown swaps
        /// and OnMouseUp clears.
        /// </summary>
        private Timer ScrollTimer;

        /// <summary>
        /// Rebuilt on every paint, tabs first and scroll buttons last; GetHitRegion searches it
        /// from the end, so later regions win where regions overlap.
        /// </summary>
        private List<HitRegion> mHitRegions = new List<HitRegion>();
        private HitRegion mMouseHit = null;
        /// <summary>
        /// Hover or Pressed for mMouseHit; Pressed is set only in OnMouseDown and held until the
        /// button is released.
        /// </summary>
        private TabButtonState mMouseHitState = TabButtonState.None;
        /// <summary>
        /// Set while a dropdown popup is open, so OnShowDropDown ignores a second request.
        /// </summary>
        private bool mIsDropped = false;
        /// <summary>
        /// Milliseconds between repeated scrolls once the first 500 ms hold delay has passed.
        /// </summary>
        private const int AUTOSCROLL_TIME_INTERVAL = 50;

        /// <summary>
        /// Marker tabs that are never added to mTabItems; they only label the scroll-button hit
        /// regions, so the mouse code can tell those buttons apart from real tabs.
        /// </summary>
        private static readonly TabItem RightScrollTab = new TabItem(@"TabPicker.RIGHT_SCROLL", @"RIGHT_SCROLL", null, 0);
        private static readonly TabItem LeftScrollTab = new TabItem(@"TabPicker.LEFT_SCROLL", @"LEFT_SCROLL", null, 0);

        #endregion

        #region ctor

        public TabPicker()
        {
            InitializeComponent();

            // Opaque and AllPaintingInWmPaint, together with the empty OnPaintBackground, mean no
            // separate background erase; OnPaint fills every pixel from the back buffer, which
            // avoids flicker.
            SetStyle(ControlStyles.UserPaint | ControlStyles.Opaque | ControlStyles.ResizeRedraw | ControlStyles.AllPaintingInWmPaint, true);

            // One centred, non-wrapping, unclipped format used both for painting tabs and for
            // measuring them in AutoFitTabSizes.
            mStrFormat = new StringFormat(StringFormat.GenericDefault);
            mStrFormat.Trimming = StringTrimming.None;
            mStrFormat.Alignment = StringAlignment.Center;
            mStrFormat.LineAlignment = StringAlignment.Center;
            mStrFormat.FormatFlags |= StringFormatFlags.FitBlackBox | StringFormatFlags.NoWrap | StringFormatFlags.NoClip;

            Application.AddMessageFilter(this);
    
            // Two placeholder tabs, 100 px wide, stay until ClearTabs or RemoveTab removes them.
            this.mTabItems.Add(new TabItem("0", "Tab 1", null, 100));
            this.mTabItems.Add(new TabItem("1", "Tab 2", null, 100));

            // The current theme is applied each time a tooltip pops up, so theme changes take
            // effect on the next tooltip.
            this.ttTips.Popup += ttTips_Popup;
        }

        private void ttTips_Popup(object sender, PopupEventArgs e)
        {
            ThemeController.ApplyThemeToTip(this.ttTips);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // The IsDisposed check keeps filter removal and StringFormat disposal from running
                // twice if Dispose is called again.
                if (!IsDisposed)
                {
                    Application.RemoveMessageFilter(this);

                    if (mStrFormat != null)
                    {
                        mStrFormat.Dispose();
                        mStrFormat = null;
                    }
                }
            }

            base.Dispose(disposing);
        }

        #endregion

        #region public interface

        /// <summary>
        /// Returns the selected child when the selected top-level tab has one, otherwise the
        /// top-level tab itself; null when nothing is selected.
        /// </summary>
        public TabItem SelectedTab
        {
            get
            {
                if (mSelectedTab != null)
                {
                    if (mSelectedTab.SelectedTab != null)
                    {
                        return mSelectedTab.SelectedTab;
                    }
                    else
                    {
                        return mSelectedTab;
                    }
                }
                return null;
            }
        }

        [DefaultValue(true)]
        public bool AutoSizeTabsOnFontChange
        {
            get { return mAutoSizeTabsOnFontChange; }
            set { mAutoSizeTabsOnFontChange = value; }
        }

        /// <summary>
        /// Changing this doesn't resize anything by itself; it is read on the next AutoFitTabSizes
        /// call.
        /// </summary>
        public int AutoSizeMinWidth
        {
            get { return mAutoSizeMinWidth; }
            set { mAutoSizeMinWidth = value; }
        }

        public int AutoSizeMinHeight
        {
            get { return mAutoSizeMinHeight; }
            set { mAutoSizeMinHeight = value; }
        }

        /// <summary>
        /// Read only when a dropdown opens, where it is handed to the popup form.
        /// </summary>
        [DefaultValue(12)]
        public int MaxDropDownItems
        {
            get { return mMaxDropItems; }
            set { mMaxDropItems = value; }
        }

        /// <summary>
        /// Rebuilds the collection with the new comparer and copies the tabs across;
        /// mScrollPosition is left as it was, so the same offset may now show different tabs.
        /// </summary>
        public void SortUsing(IComparer<TabItem> childsort)
        {
            var items = mTabItems;
            mTabItems = new TreeSetSpan<TabItem>(childsort);
            mTabItems.AddRange(items);
            Refresh();
        }

        /// <summary>
        /// Same as the comparer overload, ordering by a Comparison delegate.
        /// </summary>
        public void SortUsing(Comparison<TabItem> childsort)
        {
            var items = mTabItems;
            mTabItems = new TreeSetSpan<TabItem>(childsort);
            mTabItems.AddRange(items);
            Refresh();
        }

        /// <summary>
        /// Calls nest; each BeginUpdate needs a matching EndUpdate before the control paints again.
        /// </summary>
        public void BeginUpdate()
        {
            mBeginUpdateCounter++;
        }

        /// <summary>
        /// Extra EndUpdate calls clamp the counter at zero; only closing the outermost pair
        /// repaints. For example Begin, Begin, End leaves 1 and paints nothing, and the next End
        /// reaches 0 and refreshes.
        /// </summary>
        public void EndUpdate()
        {
            mBeginUpdateCounter--;
            if (mBeginUpdateCounter < 0)
            {
                mBeginUpdateCounter = 0;
            }

            if (mBeginUpdateCounter == 0)
            {
                Refresh();
            }
        }

        /// <summary>
        /// Save/Restore around the insert keeps the selected tab still on screen: selected tab at
        /// 300 with scroll 250, and an 80 px tab inserted before it, moves the tab to 380 and the
        /// scroll to 330.
        /// </summary>
        public void AddTab(TabItem item)
        {
            var tabpos = SaveScrollPosition(mSelectedTab);
            mTabItems.Add(item);
            RestoreScrollPosition(tabpos);

            Refresh();
        }

        /// <summary>
        /// Passes the tab to Add again, the same call AutoFitTabSizes uses after changing a tab's
        /// Width, while keeping the selected tab still; it doesn't repaint, so the caller must
        /// Refresh or EndUpdate.
        /// </summary>
        public void UpdateTab(TabItem item)
        {
            var tabpos = SaveScrollPosition(mSelectedTab);
            mTabItems.Add(item);
            RestoreScrollPosition(tabpos);
        }

        /// <summary>
        /// Only top-level tabs are searched, unlike FindTab; an unknown id passes null on to
        /// RemoveTab(TabItem).
        /// </summary>
        public void RemoveTab(string id)
        {
            TabItem item = null;
            foreach (var tab in mTabItems)
            {
                if (tab.ID == id)
                {
                    item = tab;
                    break;
                }
            }
            RemoveTab(item);
        }

        /// <summary>
        /// When the selected tab itself is removed, the selection is cleared and the saved position
        /// discarded, so the view is only clamped; otherwise the view follows the selected tab.
        /// </summary>
        public void RemoveTab(TabItem item)
        {
            var tabpos = SaveScrollPosition(mSelectedTab);
            mTabItems.Remove(item);
            if (item != null && item == mSelectedTab)
            {
                mSelectedTab = null;
                tabpos = null;
                CheckScrollLimits();
            }
            RestoreScrollPosition(tabpos);

            Refresh();
        }

        /// <summary>
        /// A child tab selects its parent as the strip's tab and becomes the parent's SelectedTab;
        /// TabSelected is not raised here, and the repaint happens once at EndUpdate.
        /// </summary>
        public void SelectTab(TabItem tab, bool autoscroll = true)
        {
            if (tab == null)
            {
                Tracing.ErrorTrace(@"TabPicker.SelectTab(), tab argument cannot be null.");
                return;
            }

            TabItem selTab = null;
            TabItem selDropTab = null;
            if (tab.ParentTab != null)
            {
                selDropTab = tab;
                selTab = tab.ParentTab;
            }
            else
            {
                selTab = tab;
            }
            // Checks the top-level tab, so a child is accepted only when its parent is on the
            // picker; anything else is traced and ignored.
            if (!mTabItems.Contains(selTab))
            {
                Tracing.Trace(@"TabPicker.SelectTab(), Tab '{0}' is not on the tab picker.", tab);
                return;
            }

            BeginUpdate();
            
            mSelectedTab = selTab;
            if (selDropTab != null) 
            { 
                selTab.SelectedTab = selDropTab;
            }
            if (autoscroll)
            {
                ScrollTabToVisible(mSelectedTab);
            }

            EndUpdate();
        }

        /// <summary>
        /// Looks the id up with FindTab, so child tabs can be selected by id too.
        /// </summary>
        public void SelectTab(string id, bool autoscroll = true)
        {
            var tab = FindTab(id);
            if (tab == null)
            {
                Tracing.Trace(@"TabPicker.SelectTab(), A tab with id '{0}' does not exist on the tab picker.", id);
                return;
            }

            SelectTab(tab, autoscroll);
        }

        /// <summary>
        /// Walks top-level tabs in collection order; a tab with its own ID wins, otherwise any tab
        /// with children is searched through TabItem.FindTab, and the first match found is
        /// returned, or null.
        /// </summary>
        public TabItem FindTab(string id)
        {
            TabItem fnd = null;
            foreach (var tab in mTabItems)
            {
                if (tab.ID == id)
                {
                    fnd = tab; break;
                }
                else if (tab.Count > 0)
                {
                    // Child-list Tab
                    fnd = tab.FindTab(id);
                    if (fnd != null)
                    {
                        break;
                    }
                }
            }
            return fnd;
        }

        /// <summary>
        /// Resets scrolling as well as the selection, so new tabs start at the left edge.
        /// </summary>
        public void ClearTabs()
        {
            mTabItems.Clear();
            mSelectedTab = null;
            mScrollPosition = 0;
            Refresh();
        }

        /// <summary>
        /// Re-measures one tab; a tab not on the picker is skipped, though the control height and
        /// scroll are still re-applied.
        /// </summary>
        public void AutoSizeTab(TabItem tab)
        {
            AutoFitTabSizes(tab);
        }

        public void AutoSizeAllTabs()
        {
            AutoFitTabSizes(null);
        }

        /// <summary>
        /// Lazily yields top-level tabs in collection order; children are not included.
        /// </summary>
        public IEnumerable<TabItem> Tabs
        {
            get 
            {
                foreach (var tab in mTabItems)
                {
                    yield return tab;
                }
            }
        }

        /// <summary>
        /// Scrolls the smallest useful amount so the tab, or for a child its parent, is fully
        /// inside the part of the client area left of the scroll buttons; it does nothing when all
        /// tabs already fit.
        /// </summary>
        public void ScrollTabToVisible(TabItem tab)
        {
            if (tab == null)
            {
                Tracing.ErrorTrace(@"TabPicker.ScrollTabToVisible(), Argument 'tab' must not be null.");
                return;
            }

            if (tab.ParentTab != null)
            {
                tab = tab.ParentTab;
            }
            if (!mTabItems.Contains(tab))
            {
                Tracing.ErrorTrace(@"TabPicker.ScrollTabToVisible(), Tab [{0}] does not exist on the tab picker.", tab);
                return;
            }

            if (mTabItems.TotalSpan < ClientSize.Width)
            {
                return;
            }

            // Check if current tab is visible.
            var tabrange = mTabItems.GetSpanRange(tab);
            // Tabs that fit in the client width are moved only if clipped: a tab cut at the left
            // gets its start aligned to the left edge, a tab cut at the right gets its end aligned
            // 32 px in from the right edge.
            if (Range.Diff(tabrange) < ClientRectangle.Width)
            {
                if (tabrange.Start <= mScrollPosition)
                {
                    mScrollPosition = tabrange.Start;
                }
                else if (tabrange.End > (mScrollPosition + ClientSize.Width - 32))
                {
                    // With client width 400, tab span 700-800 and scroll 300, the end 800 is past
                    // 300 + 400 - 32 = 668, so scroll becomes 800 - 400 + 32 = 432.
                    mScrollPosition = tabrange.End - ClientSize.Width + 32;

                    CheckScrollLimits();

                    // If the new left edge cuts a tab in half, snap to that tab's start when the
                    // target still fits after shifting back, else to its end. Continuing the
                    // example, a tab at 400-500 under 432 gives max 800; 800 > 800 - 32, so scroll
                    // becomes 500.
                    var item = mTabItems.GetItemAtSpan(mScrollPosition);
                    if (item != null)
                    {
                        if (item != tab)
                        {
                            var itempos = mTabItems.GetSpanRange(item);
                            if (itempos.Start < mScrollPosition)
                            {
                                var max = mScrollPosition + ClientRectangle.Width - 32;
                                if (tabrange.End > (max - (mScrollPosition - itempos.Start)))
                                {
                                    mScrollPosition = itempos.End;
                                }
                                else
                                {
                                    mScrollPosition = itempos.Start;
                                }
                            }
                        }
                    }
                }
            }
            else
            {
                // A tab wider than the view can't be shown whole: a plain tab shows its start, and
                // a tab with children aligns its end with the scroll buttons.
                if (tab.Count == 0)
                {
                    mScrollPosition = tabrange.Start;
                }
                else
                {
                    mScrollPosition = tabrange.End - ClientSize.Width + 32;
                }
            }

            CheckScrollLimits();
            Refresh();
        }

        /// <summary>
        /// Puts the tab's start at the left edge, clamped; unlike ScrollTabToVisible it doesn't map
        /// a child to its parent first.
        /// </summary>
        public void ScrollTabToLeft(TabItem tab)
        {
            if (tab == null)
            {
                Tracing.ErrorTrace(@"TabPicker.ScrollTabToLeft(), Argument 'tab' must not be null.");
            }
            if (!mTabItems.Contains(tab))
            {
                Tracing.ErrorTrace(@"TabPicker.ScrollTabToLeft(), Tab [{0}] does not exist on the tab picker.", tab);
                return;
            }

            if (mTabItems.TotalSpan < ClientSize.Width)
            {
                return;
            }

            var tabrange = mTabItems.GetSpanRange(tab);
            mScrollPosition = tabrange.Start;

            CheckScrollLimits();
            Refresh();
        }

        /// <summary>
        /// Records the tab's logical start and the current scroll so RestoreScrollPosition can
        /// follow the tab after the collection changes; returns null for a null tab or an empty
        /// span range.
        /// </summary>
        public TabPosition SaveScrollPosition(TabItem tab)
        {
            if (tab == null)
            {
                return null;
            }

            // Save selected tab scroll position
            var tabrange = mTabItems.GetSpanRange(tab);
            if (!tabrange.IsEmpty)
            {
                return new TabPosition(tab, tabrange.Start, mScrollPosition);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Shifts the scroll by however far the tab's start moved, so the tab keeps its screen
        /// position; e.g. saved start 300 now at 220 moves the scroll back by 80.
        /// </summary>
        public void RestoreScrollPosition(TabPosition tabpos)
        {
            if (tabpos == null)
            {
                return;
            }

            var tabrange = mTabItems.GetSpanRange(tabpos.Tab);
            if (tabrange.Start != tabpos.LogicalPos)
            {
                // Selected tab's logical position has changed...follow it!
                mScrollPosition += (tabrange.Start - tabpos.LogicalPos);
            }

            CheckScrollLimits();

            // If the left edge now cuts a tab, snap to its start when moving back by the hidden
            // part still leaves the tracked tab's end inside max; otherwise snap forward to that
            // tab's end.
            var item = mTabItems.GetItemAtSpan(mScrollPosition);
            if (item != null)
            {
                var itempos = mTabItems.GetSpanRange(item);
                if (itempos.Start < mScrollPosition)
                {
                    var max = mScrollPosition + ClientRectangle.Width - 32;
                    if (tabrange.End > (max - (mScrollPosition - itempos.Start)))
                    {
                        mScrollPosition = itempos.End;
                    }
                    else
                    {
                        mScrollPosition = itempos.Start;
                    }
                }
                CheckScrollLimits();
            }
        }

        /// <summary>
        /// Lets the popup's styling requests reach this control's subscribers; a handler exception
        /// is traced and not rethrown.
        /// </summary>
        public void RaiseCustomTabDropdownStyle(CustomTabDropDownStyleEventArgs e)
        {
            if (CustomTabDropdownStyle != null)
            {
                try
                {
                    CustomTabDropdownStyle(this, e);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace(@"TabPicker.RaiseCustomTabDropdownStyle(), CustomTabDropdownStyle event handler raised an unhandled exception: {0}", ex);
                }
            }
        }
        #endregion

        #region events

        /// <summary>
        /// Never calls the base, in or out of design mode, so no background erase happens; OnPaint
        /// fills the whole area itself.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (this.DesignMode)
            {
                return;
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            if (IsDisposed)
            {
                return;
            }

            // Painting is skipped during BeginUpdate/EndUpdate; EndUpdate's Refresh paints once
            // the counter returns to zero.
            if (mBeginUpdateCounter > 0)
            {
                return;
            }
            
            // Hit regions are cleared before drawing, so hit testing always matches the most
            // recent paint.
            mHitRegions.Clear();

            // Create back buffer on the first OnPaint
            try
            {
                if (mBackBuffer == null)
                {
                    // Sized to the client at first paint; if creation fails, for example at zero
                    // size, the paint is skipped and retried next time.
                    mBackBuffer = new Bitmap(ClientSize.Width, ClientSize.Height, e.Graphics);
                    mBackBufferGraphics = Graphics.FromImage(mBackBuffer);
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace(@"TabPicker.OnPaint(), Error creating back buffer with dimensions {0}x{1} Error: {2}", ClientSize.Width, ClientSize.Height, ex);
                return;
            }

            using (var gfxcache = new GraphicsCache())
            {
                // Erase the back buffer...
                Rectangle ctrlrect = new Rectangle(ClientRectangle.Left, ClientRectangle.Top, ClientRectangle.Width, ClientRectangle.Height);
                Brush fillbrush = gfxcache.GetBrush(Theme.Instance.Styles.FlatStyleDisplay.BackColor);

                mBackBufferGraphics.FillRectangle(fillbrush, ctrlrect);

                // Each tab reports its own click regions through the callback into mHitRegions
                // while it paints.
                var arg = new TabItem.PaintArgs(
                            mBackBufferGraphics,
                            gfxcache,
                            Font,
                            mStrFormat,
                            TabItem.PaintArgs.BorderFlags.Both,
                            r => mHitRegions.Add(r),
                            4);

                // Saved and restored in finally so any transform or clip a tab leaves on the
                // shared buffer graphics does not leak into later drawing.
                GraphicsState transState = mBackBufferGraphics.Save();
                try
                {
                    bool wasHidden = true;
                    int bx = 0;
                    // Only tabs overlapping the visible logical range are painted.
                    foreach (var tab in mTabItems.ItemsSpanning(Range.Of(mScrollPosition, mScrollPosition + ClientRectangle.Width)))
                    {
                        // Compared as object references, so only the identical instance counts as
                        // selected.
                        TabButtonState tabState = (object)mSelectedTab == (object)tab ? TabButtonState.Active : TabButtonState.None;
                        TabButtonState arrowState = TabButtonState.None;

                        if (mMouseHit != null)
                        {
                            if (mMouseHit.TabItem == tab)
                            {
                                if (mMouseHit.Area == TabHitArea.Tab)
                                {
                                    tabState = mMouseHitState;
                                    // A press that has moved off its region is shown as Hover, so
                                    // releasing there visibly won't click.
                                    if (mMouseHitState == TabButtonState.Pressed)
                                    {
                                        //  If the mouse cursor is not exactly inside the region, show it in Hover state 
                                        if (!mMouseHit.Rect.Contains(PointToClient(Cursor.Position)))
                                        {
                                            tabState = TabButtonState.Hover;
                                        }
                                    }
                                }
                                else if (mMouseHit.Area == TabHitArea.DropArrow)
                                {
                                    arrowState = mMouseHitState;
                                    if (mMouseHitState == TabButtonState.Pressed)
                                    {
                                        //  If the mouse cursor is not exactly inside the region, show it in Hover state 
                                        if (!mMouseHit.Rect.Contains(PointToClient(Cursor.Position)))
                                        {
                                            arrowState = TabButtonState.Hover;
                                        }
                                    }
                                }
                            }
                        }

                        // bx is set once from the first visible tab's start minus the scroll, and
                        // can be negative: scroll 250 with a first tab spanning 200-300 gives bx =
                        // -50; later tabs follow by adding widths.
                        if (wasHidden)
                        {
                            bx = mTabItems.GetSpanRange(tab).Start - mScrollPosition;
                            wasHidden = false;
                        }

                        Rectangle bounds = new Rectangle(bx, 0, tab.Width, ClientRectangle.Height - 1);

                        // paintBounds is bounds clipped to the client: bx -50 with width 100
                        // paints only 0-50, while bounds still carries the full tab geometry.
                        int left = Math.Max(0, bx);
                        int right = Math.Min(bounds.X + bounds.Width, ClientRectangle.Right);
                        Rectangle paintBounds = new Rectangle(left, 0, right - left, ClientRectangle.Height - 1);

                        tab.PaintTab(arg, bounds, paintBounds, tabState, arrowState, Color.Empty, Color.Empty);

                        bx += tab.Width;
                    }

                    // Always draw globals
                    if (mTabItems.TotalSpan > ClientRectangle.Width)
                    {
                        int sbwidth = 15;
                        Rectangle rtRight = new Rectangle(ClientRectangle.Right - sbwidth - 1, ClientRectangle.Top, sbwidth, ClientRectangle.Height - 1);
                        Rectangle rtLeft = new Rectangle(rtRight.Left - sbwidth - 1, ClientRectangle.Top, sbwidth, ClientRectangle.Height - 1);

                        // rightLeft means scrolling right is still possible and arrowState means
                        // scrolling left is; a button that can't scroll is drawn with the disabled
                        // font color and never highlighted.
                        bool rightLeft = mScrollPosition < (mTabItems.TotalSpan - ClientSize.Width + 32);
                        bool arrowState = mScrollPosition > 0;

                        // A held scroll button starts out as Hover; the block below replaces that
                        // with the live state while the mouse region is that button.
                        TabButtonState rstate = (rightLeft && mMouseHitState == TabButtonState.Pressed && mMouseHit != null && mMouseHit.TabItem == RightScrollTab) ? TabButtonState.Hover : TabButtonState.None;
                        TabButtonState lstate = (arrowState && mMouseHitState == TabButtonState.Pressed && mMouseHit != null && mMouseHit.TabItem == LeftScrollTab) ? TabButtonState.Hover : TabButtonState.None;
                        if (mMouseHit != null)
                        {
                            if (mMouseHit.Area == TabHitArea.Tab)
                            {
                                if (mMouseHit.TabItem == RightScrollTab)
                                {
                                    rstate = mMouseHitState;
                                    if (mMouseHitState == TabButtonState.Pressed)
                                    {
                                        //  If the mouse cursor is not exactly inside the region, show it in Hover state 
                                        if (!mMouseHit.Rect.Contains(PointToClient(Cursor.Position)))
                                        {
                                            rstate = TabButtonState.Hover;
                                        }
                                    }
                                }
                                else if (mMouseHit.TabItem == LeftScrollTab)
                                {
                                    lstate = mMouseHitState;
                                    if (mMouseHitState == TabButtonState.Pressed)
                                    {
                                        //  If the mouse cursor is not exactly inside the region, show it in Hover state 
                                        if (!mMouseHit.Rect.Contains(PointToClient(Cursor.Position)))
                                        {
                                            lstate = TabButtonState.Hover;
                                        }
                                    }
                                }
                            }
                        }

                        Pen borderpen = arg.GraphicsCache.GetPen(Theme.Instance.Styles.FlatStyleDisplay.BorderColor, 2f);
                        Brush backfill = arg.GraphicsCache.GetBrush(Theme.Instance.Styles.FlatStyleDisplay.BackColor);
                        Brush pressedfill = arg.GraphicsCache.GetBrush(Theme.Instance.Styles.FlatStyleDownDisplay.BackColor);
                        Brush mousefill = arg.GraphicsCache.GetBrush(Theme.Instance.Styles.FlatStyleOverDisplay.BackColor);

                        // Right Arrow
                        Rectangle rbounds = DrawingUtil.CenterRect(new Rectangle(0, 0, 6, 6), rtRight);
                        if (rightLeft && rstate == TabButtonState.Pressed)
                        {
                            rbounds.Offset(1, 1);
                            mBackBufferGraphics.FillRectangle(pressedfill, rtRight);
                        }
                        else if (rightLeft && rstate == TabButtonState.Hover)
                        {
                            
                            mBackBufferGraphics.FillRectangle(mousefill, rtRight);
                        }
                        else
                        {
                            mBackBufferGraphics.FillRectangle(backfill, rtRight);
                        }

                        DrawingUtil.DrawArrowRight(mBackBufferGraphics, gfxcache, rbounds, rightLeft ? Theme.Instance.Styles.FlatStyleDisplay.FontColor : Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor);
                        // Added after the tabs, so GetHitRegion's backward search finds the button
                        // before any tab drawn under it.
                        mHitRegions.Add(new HitRegion(rtRight, TabHitArea.Tab, RightScrollTab));
                        mBackBufferGraphics.DrawRectangle(borderpen, rtRight);

                        // Left Arrow
                        rbounds = DrawingUtil.CenterRect(new Rectangle(0, 0, 6, 6), rtLeft);
                        if (arrowState && lstate == TabButtonState.Pressed)
                        {
                            rbounds.Offset(1, 1);
                            mBackBufferGraphics.FillRectangle(pressedfill, rtLeft);
                        }
                        else if (arrowState && lstate == TabButtonState.Hover)
                        {
                            mBackBufferGraphics.FillRectangle(mousefill, rtLeft);
                        }
                        else
                        {
                            mBackBufferGraphics.FillRectangle(backfill, rtLeft);
                        }

                        DrawingUtil.DrawArrowLeft(mBackBufferGraphics, gfxcache, rbounds, arrowState ? Theme.Instance.Styles.FlatStyleDisplay.FontColor : Theme.Instance.Styles.FlatStyleDisabledDisplay.FontColor);
                        mHitRegions.Add(new HitRegion(rtLeft, TabHitArea.Tab, LeftScrollTab));
                        mBackBufferGraphics.DrawRectangle(borderpen, rtLeft);

                        // Vertical separator just left of the two buttons, between them and the
                        // tabs.
                        mBackBufferGraphics.DrawLine(borderpen, new Point(rtLeft.X - 1, rtLeft.Top), new Point(rtLeft.X - 1, rtLeft.Bottom));
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace(@"TabPicker.OnPaint(), Error: {0}", ex);
                }
                finally
                {
                    mBackBufferGraphics.Restore(transState);
                }
            }
            // Copies the finished buffer to the screen; this still runs when drawing threw and the
            // error was traced.
            e.Graphics.DrawImageUnscaled(mBackBuffer, 0, 0);
        }

        /// <summary>
        /// A press counts only on the region OnMouseMove already recorded as hovered; Equals
        /// compares tab and area, not rectangles, so regions from different paints still match.
        /// </summary>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);

            var hit = GetHitRegion(new Point(e.X, e.Y));
            if (mMouseHit != null && mMouseHit.Equals(hit))
            {
                mMouseHitState = TabButtonState.Pressed;
                // A scroll button scrolls once at once, again after 500 ms, then every
                // AUTOSCROLL_TIME_INTERVAL ms, by replacing the timer's Tag action, until
                // OnMouseUp stops the timer.
                if (mMouseHit.TabItem.Equals(RightScrollTab))
                {
                    ScrollTabsRight();

                    ScrollTimer.Interval = 500;
                    ScrollTimer.Tag = new Action(() =>
                        {
                            ScrollTabsRight();

                            ScrollTimer.Interval = AUTOSCROLL_TIME_INTERVAL;
                            ScrollTimer.Tag = new Action(() =>
                                {
                                    ScrollTabsRight();
                                });
                        });

                    ScrollTimer.Enabled = true;
                }
                else if (mMouseHit.TabItem.Equals(LeftScrollTab))
                {
                    ScrollTabsLeft();

                    ScrollTimer.Interval = 500;
                    ScrollTimer.Tag = new Action(() =>
                    {
                        ScrollTabsLeft();

                        ScrollTimer.Interval = AUTOSCROLL_TIME_INTERVAL;
                        ScrollTimer.Tag = new Action(() =>
                        {
                            ScrollTabsLeft();
                        });
                    });

                    ScrollTimer.Enabled = true;
                }
            }
            Refresh();
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);

            // While a button is held, hover tracking stops and only the pressed region is
            // repainted, so its look can switch between Pressed and Hover.
            if (mMouseHit != null && mMouseHitState == TabButtonState.Pressed)
            {
                Invalidate(mMouseHit.Rect);
                return;
            }

            var hit = GetHitRegion(new Point(e.X, e.Y));
            if (hit != null)
            {
                // Here == compares references, unlike the Equals used by the click handlers, so a
                // freshly rebuilt region for the same tab counts as a new hit.
                if (mMouseHit != null && !(mMouseHit == hit))
                {
                    if (mMouseHitState != TabButtonState.Pressed)
                    {
                        // Clear old tab
                        Invalidate(mMouseHit.Rect);

                        mMouseHit = hit;
                        mMouseHitState = TabButtonState.Hover;

                        // The tooltip comes from the tab's selected child when it has one, and is
                        // reset only when the text differs, so the tooltip isn't restarted on
                        // every move.
                        string tooltip = mMouseHit.TabItem.SelectedTab != null ?
                                         mMouseHit.TabItem.SelectedTab.Tooltip :
                                         mMouseHit.TabItem.Tooltip;
                        if (ttTips.GetToolTip(this) != tooltip)
                        {
                            ttTips.SetToolTip(this, tooltip);
                        }

                        // Paint new tab
                        Invalidate(mMouseHit.Rect);
                    }
                }
                else
                {
                    mMouseHit = hit;
                    mMouseHitState = TabButtonState.Hover;

                    string tooltip = mMouseHit.TabItem.SelectedTab != null ?
                                     mMouseHit.TabItem.SelectedTab.Tooltip :
                                     mMouseHit.TabItem.Tooltip;
                    if (ttTips.GetToolTip(this) != tooltip)
                    {
                        ttTips.SetToolTip(this, tooltip);
                    }

                    // Paint new tab
                    Invalidate(mMouseHit.Rect);
                }
                Invalidate(mMouseHit.Rect);
            }
            else
            {
                // Off every region the hit is dropped, but mMouseHitState is left as it was.
                mMouseHit = null;
            }
            Refresh();
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);

            // A running timer means a scroll button was held; releasing just stops the
            // auto-scroll, with no tab action.
            if (ScrollTimer.Enabled)
            {
                ScrollTimer.Enabled = false;
                ScrollTimer.Tag = null;
                mMouseHit = null;
            }
            else if (mMouseHit != null)
            {
                var hit = GetHitRegion(new Point(e.X, e.Y));

                // A click needs release on the same tab and area as the press; the drop arrow
                // opens the dropdown and the tab body selects, while scroll-button markers are
                // skipped because they already acted on press.
                if (mMouseHit.Equals(hit))
                {
                    if (!mMouseHit.TabItem.Equals(RightScrollTab) && !mMouseHit.TabItem.Equals(LeftScrollTab))
                    {
                        if (mMouseHit.Area == TabHitArea.DropArrow)
                        {
                            OnShowDropDown(mMouseHit.TabItem);
                        }
                        else
                        {
                            OnSelectTab(mMouseHit.TabItem);
                        }
                    }
                }

                mMouseHit = null;
            }

            Refresh();
        }

        /// <summary>
        /// Losing focus clears the hover highlight.
        /// </summary>
        protected override void OnLeave(EventArgs e)
        {
            base.OnLeave(e);

            mMouseHit = null;
            Refresh();
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            // The buffer is dropped only when the control grows past it; when it shrinks, the
            // larger bitmap is kept and drawn unscaled at the origin, and anything outside the
            // control is clipped.
            if (mBackBuffer != null)
            {
                if (mBackBuffer.Width < ClientSize.Width || mBackBuffer.Height < ClientSize.Height)
                {
                    mBackBufferGraphics.Dispose();
                    mBackBufferGraphics = null;

                    mBackBuffer.Dispose();
                    mBackBuffer = null;
                }
            }
            // New width changes how far the view can scroll, so the position is clamped again.
            CheckScrollLimits();
            base.OnSizeChanged(e);
        }

        protected override void OnFontChanged(EventArgs e)
        {
            base.OnFontChanged(e);

            if (mAutoSizeTabsOnFontChange)
            {
                AutoFitTabSizes();
            }
        }
        #endregion

        #region private functions

        /// <summary>
        /// Clamps mScrollPosition: with TotalSpan 1000 and width 400 it stays within 0..632, so the
        /// last tab ends 32 px left of the right edge, clear of the buttons; when every tab fits it
        /// is forced to 0.
        /// </summary>
        private void CheckScrollLimits()
        {
            if (mTabItems.TotalSpan > ClientSize.Width)
            {
                if (mScrollPosition < 0)
                {
                    mScrollPosition = 0;
                }
                if (mScrollPosition > (mTabItems.TotalSpan - ClientSize.Width + 32))
                {
                    mScrollPosition = mTabItems.TotalSpan - ClientSize.Width + 32;
                }
            }
            else
            {
                mScrollPosition = 0;
            }
        }

        /// <summary>
        /// Measures tabs with ComputeOptimalSize, applies the minimum sizes, re-adds any tab whose
        /// width changed so the collection lays it out again, and sets the control height from the
        /// measured heights.
        /// </summary>
        private void AutoFitTabSizes(TabItem sizetab = null)
        {
            var tabpos = SaveScrollPosition(mSelectedTab);

            var tosize = new List<TabItem>();
            if (sizetab != null)
            {
                if (mTabItems.Contains(sizetab))
                {
                    tosize.Add(sizetab);
                }
            }
            else
            {
                tosize.AddRange(mTabItems);
            }

            // Create back buffer if this function is ever
            // called before OnPaint() is called.
            if (mBackBuffer == null)
            {
                using (var g = this.CreateGraphics())
                {
                    mBackBuffer = new Bitmap(Math.Max(1, ClientSize.Width), Math.Max(1, ClientSize.Height), g);
                    mBackBufferGraphics = Graphics.FromImage(mBackBuffer);
                }
            }

            // Holds back repaints from width and Height changes; finally restores the selected
            // tab's position and repaints once.
            BeginUpdate();
            try
            {
                using (var gfxcache = new GraphicsCache())
                {
                    // Measuring discards hit regions through the empty callback.
                    var arg = new TabItem.PaintArgs(
                                mBackBufferGraphics,
                                gfxcache,
                                Font,
                                mStrFormat,
                                TabItem.PaintArgs.BorderFlags.Both,
                                r => { },
                                0);

                    Range<int> range = Range<int>.Empty;
                    foreach (var tab in tosize)
                    {
                        var optsize = tab.ComputeOptimalSize(arg);
                        if (!optsize.IsEmpty)
                        {
                            int width = mAutoSizeMinWidth > 0 ? Math.Max(mAutoSizeMinWidth, optsize.Width) : optsize.Width;
                            int height = mAutoSizeMinHeight > 0 ? Math.Max(mAutoSizeMinHeight, optsize.Height) : optsize.Height;

                            // The range grows to include each measured height, and the control
                            // Height is set to its End.
                            range = range.Expanded(height);

                            if (tab.Width != width)
                            {
                                tab.Width = width;
                                mTabItems.Add(tab);
                            }
                        }
                    }

                    if (!range.IsEmpty)
                    {
                        if (this.Height != range.End)
                        {
                            this.Height = range.End;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace(@"TabPicker.AutoFitTabSize(), Error: {0}", ex);
            }
            finally
            {
                RestoreScrollPosition(tabpos);
                EndUpdate();
            }
        }

        /// <summary>
        /// Creates the scroll timer, owned by the components container, and the tooltip; it runs
        /// before anything else in the constructor uses them.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.ScrollTimer = new System.Windows.Forms.Timer(this.components);
            this.ttTips = new DALLEDEX.APIPlus.BetterTip();
            this.SuspendLayout();
            // 
            // ScrollTimer
            // 
            this.ScrollTimer.Tick += new System.EventHandler(this.ScrollTimer_Tick);
            // 
            // ttTips
            // 
            this.ttTips.AutoPopDelay = 2000;
            this.ttTips.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(225)))));
            this.ttTips.InitialDelay = 500;
            this.ttTips.ReshowDelay = 4000;
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Searches newest first, so the scroll buttons, added last in OnPaint, take priority over
        /// tabs beneath them; returns null off every region.
        /// </summary>
        private HitRegion GetHitRegion(Point pt)
        {
            for (int i = mHitRegions.Count - 1; i >= 0; i--)
            {
                if (mHitRegions[i].Rect.Contains(pt))
                {
                    return mHitRegions[i];
                }
            }
            return null;
        }

        /// <summary>
        /// If the left edge cuts into a tab, shows that tab's start; otherwise jumps to the
        /// previous tab's start. Scroll 250 inside a 200-300 tab gives 200; scroll 200 there moves
        /// to the start of the tab before it.
        /// </summary>
        private void ScrollTabsLeft()
        {
            var tab = mTabItems.GetItemAtSpan(mScrollPosition);
            if (tab != null)
            {
                var tabspan = mTabItems.GetSpanRange(tab);
                if (tabspan.Start < mScrollPosition)
                {
                    mScrollPosition = tabspan.Start;
                }
                else
                {
                    tab = mTabItems.FindPreviousItem<TabItem>(tab);
                    if (tab != null)
                    {
                        tabspan = mTabItems.GetSpanRange(tab);
                        mScrollPosition = tabspan.Start;
                    }
                }
            }
            CheckScrollLimits();
            Refresh();
        }

        /// <summary>
        /// Moves past the tab under the left edge: scroll 250 inside a 200-300 tab becomes 300,
        /// then is clamped.
        /// </summary>
        private void ScrollTabsRight()
        {
            var tab = mTabItems.GetItemAtSpan(mScrollPosition);
            if (tab != null)
            {
                var tabspan = mTabItems.GetSpanRange(tab);
                mScrollPosition = tabspan.End;
            }
            CheckScrollLimits();
            Refresh();
        }

        /// <summary>
        /// Compares effective selections, the selected child where there is one, so re-clicking the
        /// current tab raises nothing; either way the selected tab is scrolled into view.
        /// </summary>
        private void OnSelectTab(TabItem tab)
        {
            TabItem selTab = (mSelectedTab != null && mSelectedTab.SelectedTab != null) ? mSelectedTab.SelectedTab : mSelectedTab;
            TabItem curTab = (tab != null && tab.SelectedTab != null) ? tab.SelectedTab : tab;
            if (curTab != selTab)
            {
                // A child from a dropdown becomes its parent's SelectedTab, and the parent becomes
                // the strip's selected tab.
                if (tab.ParentTab == null)
                {
                    mSelectedTab = tab;
                }
                else
                {
                    tab.ParentTab.SelectedTab = tab;
                    mSelectedTab = tab.ParentTab;
                }
             
                // Selection changed...raise event
                if (TabSelected != null)
                {
                    try
                    {
                        TabSelected(this, new TabSelectedEventArgs(curTab));
                    }
                    catch (Exception ex)
                    {
                        Tracing.ErrorTrace(@"TabPicker.OnSelectTab(), TabSelected event handler raised an unhandled exception: {0}", ex);
                    }
                }
            }

            ScrollTabToVisible(mSelectedTab);
        }

        private void OnShowDropDown(TabItem item)
        {
            if (mIsDropped)
            {
                // This is an annoying state disagreement between the parent picker and popup form,
                // ignore it for now
                return;
            }

            // The tab is scrolled into view first so the popup's location below it is taken from
            // where it is now shown.
            ScrollTabToVisible(item);

            // Check if this is a sub-item
            TabItem scrollto = null;
            if (ScrollToTab != null)
            {
                try
                {
                    // Passes the tab's current child selection; only a handler that sets Handled
                    // changes which entry the popup scrolls to.
                    var scrollEvnt = new ScrollToTabEventArgs(item.SelectedTab);
                    ScrollToTab(this, scrollEvnt);

                    if (scrollEvnt.Handled)
                    {
                        scrollto = scrollEvnt.ScrollToTab;
                    }
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace(@"TabPicker.OnShowDropDown(), ScrollToTab event handler raised an unhandled exception: {0}", ex);
                }
            }

            var itemrange = mTabItems.GetSpanRange(item);
            // Popup goes just below the tab's visible left edge in screen coordinates, and is as
            // wide as the tab and as high as the strip.
            var popuploc = PointToScreen(new Point(itemrange.Start - mScrollPosition, ClientRectangle.Bottom));

            var popup = new TabPickerPopupForm(item, (object)item == (object)mSelectedTab, new Size(item.Width, ClientRectangle.Height), mMaxDropItems, scrollto);
            popup.CustomTabDropdownStyle += (s, e) => 
            {
                this.RaiseCustomTabDropdownStyle(e);
            };
            popup.Font = Font;
            mIsDropped = true;
            // Clearing mIsDropped is posted with BeginInvoke rather than done at once, so it
            // happens only after the current message finishes; until then a click on the drop
            // arrow is still ignored. A choice made in the popup goes through OnSelectTab like a
            // click.
            PopupHelper.ShowPopup(this.FindForm(), popup, popuploc, (s, e) =>
                {
                    BeginInvoke((Action)(() => mIsDropped = false));
                    if (popup.SelectedTab != null)
                    {
                        OnSelectTab(popup.SelectedTab);
                    }
                    Refresh();
                });
        }

        /// <summary>
        /// Writes each tab with its index and span range to the trace for diagnosis.
        /// </summary>
        private void DumpTabsToTrace()
        {
            Tracing.InfoTrace("TabPicker.DumpTabs(), +++++++++++++++++++++++++++++++++++++++++++++++++++++++++");
            foreach (var tab in mTabItems)
            {
                var range = mTabItems.GetSpanRange(tab);
                var index = mTabItems.IndexOf(tab);
                Tracing.InfoTrace("TAB: {0}, Index: {1}, SpanRange: {2}", tab, index, range);
            }
            Tracing.InfoTrace("TabPicker.DumpTabs(), ---------------------------------------------------------");
        }

        #endregion

        #region Autoscroll Timer

        /// <summary>
        /// Runs whatever Action OnMouseDown left in Tag; a null Tag makes the tick do nothing.
        /// </summary>
        private void ScrollTimer_Tick(object sender, EventArgs e)
        {
            (ScrollTimer.Tag as Action)?.Invoke();
        }

        #endregion

        #region IMessageFilter impl

        /// <summary>
        /// Win32 mouse message ids checked by PreFilterMessage.
        /// </summary>
        private const int WM_LBUTTONUP = 0x0202;
        private const int WM_MOUSEMOVE = 0x0200;
        private const int WM_MOUSELEAVE = 0x2A3;

        /// <summary>
        /// Reads a packed point: low 16 bits are x, high 16 bits are y, each signed; 0xFFFF0010
        /// gives x = 16, y = -1. On 64-bit only the low 32 bits are kept.
        /// </summary>
        private Point GetMouseLocation(IntPtr _xy)
        {
            uint xyPos = (uint)(IntPtr.Size == 8 ? _xy.ToInt64() : _xy.ToInt32());
            int x = (short)xyPos;
            int y = (short)(xyPos >> 16);
            return new Point(x, y);
        }

        #region IMessageFilter

        /// <summary>
        /// Positions come from Cursor.Position, not from the message, because the message may
        /// belong to another window. It always returns false, so every message is still delivered.
        /// </summary>
        public bool PreFilterMessage(ref Message m)
        {
            // Does nothing until the window handle exists, since PointToClient and Invalidate need
            // it.
            if (!IsHandleCreated)
            {
                return false;
            }

            if (m.Msg == WM_LBUTTONUP || m.Msg == WM_MOUSEMOVE || m.Msg == WM_MOUSELEAVE)
            {
                var pt = PointToClient(Cursor.Position);

                // A release anywhere outside the control clears hover and press, so a press
                // dragged off and released elsewhere doesn't stay drawn as pressed.
                if (m.Msg == WM_LBUTTONUP && !ClientRectangle.Contains(pt))
                {
                    mMouseHit = null;
                    mMouseHitState = TabButtonState.None;
                    Refresh();
                }
                else if (!ClientRectangle.Contains(pt))
                {
                    if (mMouseHitState == TabButtonState.Pressed)
                    {
                        // Repaint pressed button if the mouse is no longer captured by the control.
                        if (mMouseHit != null)
                        {
                            Invalidate(mMouseHit.Rect);
                        }
                    }
                    else if (mMouseHit != null)
                    {
                        // Clear old state.
                        Invalidate(mMouseHit.Rect);

                        mMouseHit = null;
                        mMouseHitState = TabButtonState.None;
                    }
                }
            }

            return false;
        }

        #endregion

        #endregion
        
        #region Hit

        /// <summary>
        /// A clickable rectangle recorded during paint, tying a screen area to a tab and to its
        /// body or drop arrow.
        /// </summary>
        internal class HitRegion
        {
            public readonly Rectangle Rect;
            public readonly TabHitArea Area;
            public readonly TabItem TabItem;

            public HitRegion(Rectangle rect, TabHitArea area, TabItem item)
            {
                Rect = rect;
                Area = area;
                TabItem = item;
            }

            public override string ToString()
            {
                return string.Format(@"[{0}] - {1} - {2}", TabItem.Caption, Area, Rect);
            }

            /// <summary>
            /// Equal when tab and area match, whatever the rectangle, so a region from an older
            /// paint matches its rebuilt copy.
            /// </summary>
            public override bool Equals(object obj)
            {
                var rgn = obj as HitRegion;
                if (rgn != null)
                {
                    if (TabItem == rgn.TabItem &&
                        Area == rgn.Area)
                    {
                        return true;
                    }
                }
                return false;
            }

            /// <summary>
            /// Hashes by the tab's ID, which agrees with Equals because equal regions share the
            /// same TabItem.
            /// </summary>
            public override int GetHashCode()
            {
                return TabItem.ID.GetHashCode();
            }
        }

        /// <summary>
        /// Which part of a tab a hit region covers; the scroll buttons use Tab with their marker
        /// items.
        /// </summary>
        internal enum TabHitArea
        {
            Tab,
            DropArrow,
        }
        #endregion
    }
}
