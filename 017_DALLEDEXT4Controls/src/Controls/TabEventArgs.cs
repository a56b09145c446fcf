using System;

namespace DALLEDEX.T4Controls.Controls
{
    /// <summary>
    /// Raised by TabPicker.TabSelected with the tab now shown (a selected child, else the tab).
    /// </summary>
    public class TabSelectedEventArgs : EventArgs
    {
        public TabItem SelectedTab { get; }

        public TabSelectedEventArgs(TabItem selectedTab)
        {
            SelectedTab = selectedTab;
        }
    }

    /// <summary>
    /// Raised by TabPicker.ScrollToTab before a tab's drop-down opens. Tab is the tab's selected
    /// child; a handler that sets ScrollToTab and Handled picks the child the list scrolls to.
    /// </summary>
    public class ScrollToTabEventArgs : EventArgs
    {
        public TabItem Tab { get; }

        public TabItem ScrollToTab { get; set; }

        public bool Handled { get; set; }

        public ScrollToTabEventArgs(TabItem tab)
        {
            Tab = tab;
            ScrollToTab = tab;
        }
    }

    /// <summary>
    /// A tab's logical position on the strip with the scroll position at the time it was saved
    /// (TabPicker.SaveScrollPosition / RestoreScrollPosition).
    /// </summary>
    public class TabPosition
    {
        public TabItem Tab { get; }

        public int LogicalPos { get; }

        public int ScrollPos { get; }

        public TabPosition(TabItem tab, int logicalPos, int scrollPos)
        {
            Tab = tab;
            LogicalPos = logicalPos;
            ScrollPos = scrollPos;
        }
    }
}
