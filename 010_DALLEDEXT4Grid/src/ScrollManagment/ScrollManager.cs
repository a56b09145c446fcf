/*
 * Keeps a window's horizontal and vertical scroll state (range, page size, position, step sizes)
 * in fields and mirrors it onto the native Win32 scrollbars through SetScrollInfo and
 * ShowScrollBar. Positions change only through SetHorizontalScrollPosition or
 * SetVerticalScrollPosition, which clamp them to [min, max - page + 1] and, when AutoPosition is
 * on, push the thumb position and raise HorizScrollChanged or VertScrollChanged. HandleWndProc
 * takes window messages and turns wheel, arrow, page and thumb-drag requests into line, page or
 * absolute moves along that same path. Call ShowScrollbars before the range setters, because a
 * range set while a bar is hidden goes to Windows as all zeros and is not resent when the bar is
 * shown later.
 */
using System;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using DALLEDEX.T4Grid.Scroll;
using DALLEDEX.T4Grid.WinAPI;

namespace DALLEDEX.T4Grid.ScrollManagment
{
    /// <summary>
    /// One instance serves one window for its whole life, since mhWnd is assigned only in the
    /// constructor.
    /// </summary>
    internal sealed class ScrollManager
    {
        /// <summary>
        /// Native window whose scrollbars are driven; the constructor refuses a zero handle.
        /// </summary>
        IntPtr mhWnd;

        /// <summary>
        /// Stays at its default of 0: the range setters take a min argument but store only max and
        /// page, so every clamp uses this field.
        /// </summary>
        int mHMinValue;
        /// <summary>
        /// With these defaults the reachable positions run from 0 to 301 (500 - 200 + 1) until a
        /// range is set.
        /// </summary>
        int mHMaxValue = 500;
        int mHPage = 200;
        /// <summary>
        /// Current horizontal position; written only by SetHorizontalScrollPosition.
        /// </summary>
        int mHPosition;

        int mVMinValue;
        int mVMaxValue = 500;
        int mVPage = 200;
        int mVPosition;

        /// <summary>
        /// Selects which native bars are shown, and whether range and position updates are sent to
        /// a bar or replaced by zeros.
        /// </summary>
        Scrollbars mScrollbars;
        /// <summary>
        /// When false, line, page, wheel and thumb moves are ignored, and a direct set changes only
        /// the field, with no native update and no event.
        /// </summary>
        bool mAutoPosition = true;

        /// <summary>
        /// Step sizes for the page and line helpers, in range units; they are independent of
        /// mHPage, the page size sent to the bar.
        /// </summary>
        int mHPageDelta = 100;
        int mHLineDelta = 10;

        int mVPageDelta = 100;
        int mVLineDelta = 10;

        bool mDisableNoScroll;

        /// <summary>
        /// Raised after a real position change, only while AutoPosition is on; the args carry both
        /// current positions.
        /// </summary>
        public event ScrollChangedEventHandler HorizScrollChanged;
        public event ScrollChangedEventHandler VertScrollChanged;

        public delegate void ScrollChangedEventHandler(object sender, ScrollChangedEventArgs e);

        /// <summary>
        /// Rejects a zero handle, then hides both bars and sends the default ranges. Because the
        /// bars are hidden at that point, the ranges reach Windows as zeros. The two position calls
        /// find the value already 0 and return without touching the window or raising events.
        /// </summary>
        public ScrollManager(IntPtr hwnd)
        {
            if (hwnd.ToInt32() == 0)
            {
                throw new ArgumentException("ScrollManager : Invalid argument, must pass a "
                    + "valid window handle.", "hwnd");
            }

            mhWnd = hwnd;
            ShowScrollbars(Scrollbars.None);
            SetHorizScrollRange(mHMinValue, mHMaxValue, mHPage);
            SetVertScrollRange(mVMinValue, mVMaxValue, mVPage);
            SetHorizontalScrollPosition(mHPosition);
            SetVerticalScrollPosition(mVPosition);
        }

        /// <summary>
        /// Not validated: a negative delta makes page moves go the opposite way.
        /// </summary>
        public int HPageDelta
        {
            get { return mHPageDelta; }
            set { mHPageDelta = value; }
        }

        public int HLineDelta
        {
            get { return mHLineDelta; }
            set { mHLineDelta = value; }
        }

        public int VPageDelta
        {
            get { return mVPageDelta; }
            set { mVPageDelta = value; }
        }

        public int VLineDelta
        {
            get { return mVLineDelta; }
            set { mVLineDelta = value; }
        }

        public int HPosition => mHPosition;

        /// <summary>
        /// Largest reachable position; with the defaults 500 - 200 + 1 = 301.
        /// </summary>
        public int HLimit => mHMaxValue - mHPage + 1;

        public int VPosition => mVPosition;

        public int VLimit => mVMaxValue - mVPage + 1;

        public Scrollbars Scrollbars => mScrollbars;

        /// <summary>
        /// Compares against exact enum values, while the range and position methods test the
        /// Vertical or Horizontal bit with a mask.
        /// </summary>
        public bool VerticalScrollbarVisible =>
            (mScrollbars == Scrollbars.Vertical || mScrollbars == Scrollbars.Both);

        public bool HorizontalScrollbarVisible =>
            (mScrollbars == Scrollbars.Horizontal || mScrollbars == Scrollbars.Both);

        public bool DisableNoScroll
        {
            get { return mDisableNoScroll; }
            set { mDisableNoScroll = value; }
        }

        public bool AutoPosition
        {
            get { return mAutoPosition; }
            set { mAutoPosition = value; }
        }

        /// <summary>
        /// Reverse compares with the lower end, Forward with max - page + 1. The test is exact
        /// equality, so when page exceeds the range the position sits at min, below that upper
        /// value, and Forward reports false.
        /// </summary>
        public bool AtHorizontalScrollLimit(ScrollDirection direction)
        {
            if (direction == ScrollDirection.Reverse)
                return (mHPosition == mHMinValue);

            else
                return (mHPosition == mHMaxValue - mHPage + 1);
        }

        public bool AtVerticalScrollLimit(ScrollDirection direction)
        {
            if (direction == ScrollDirection.Reverse)
                return (mVPosition == mVMinValue);

            else
                return (mVPosition == mVMaxValue - mVPage + 1);
        }

        /// <summary>
        /// Stores the choice first, then shows (1) or hides (0) each native bar on its own. Ranges
        /// are not resent here, so after showing a bar, call its range setter to give it the real
        /// range.
        /// </summary>
        public void ShowScrollbars(Scrollbars bars)
        {
            mScrollbars = bars;

            if (mhWnd.ToInt32() != 0)
            {
                if (mScrollbars == Scrollbars.Horizontal || mScrollbars == Scrollbars.Both)
                    User32.ShowScrollBar(mhWnd, WinAPI.Scrollbars.SB_HORZ, 1);
                else
                    User32.ShowScrollBar(mhWnd, WinAPI.Scrollbars.SB_HORZ, 0);

                if (mScrollbars == Scrollbars.Vertical || mScrollbars == Scrollbars.Both)
                    User32.ShowScrollBar(mhWnd, WinAPI.Scrollbars.SB_VERT, 1);

                else
                    User32.ShowScrollBar(mhWnd, WinAPI.Scrollbars.SB_VERT, 0);
            }
        }

        /// <summary>
        /// Stores max and page, sends the range to the horizontal bar if it is shown or a zero
        /// range if it is hidden, and then pulls the position back inside the new limit.
        /// </summary>
        public void SetHorizScrollRange(int min, int max, int page)
        {
            mHMaxValue = max;
            mHPage = page;

            if (mhWnd.ToInt32() != 0)
            {
                // Bit test, so any Scrollbars value carrying the Horizontal bit receives the real
                // range.
                if ((mScrollbars & Scrollbars.Horizontal) == Scrollbars.Horizontal)
                {
                    User32.SCROLLINFO si = new User32.SCROLLINFO();

                    si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                    // SIF_DISABLENOSCROLL makes Windows disable the bar instead of hiding it when
                    // the range needs no scrolling.
                    si.fMask = (uint)(User32.SIF.SIF_RANGE | User32.SIF.SIF_PAGE | User32.SIF.SIF_DISABLENOSCROLL);
                    si.nMin = min;
                    si.nMax = max;
                    si.nPage = (uint)page;

                    User32.SetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_HORZ, ref si, true);
                }
                else
                {
                    // Hidden bar: a zero range leaves the native bar with no scroll span.
                    User32.SCROLLINFO si = new User32.SCROLLINFO();
                    si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                    si.fMask = (uint)(User32.SIF.SIF_RANGE | User32.SIF.SIF_PAGE | User32.SIF.SIF_DISABLENOSCROLL);
                    si.nMin = 0;
                    si.nMax = 0;
                    si.nPage = 0;
                    User32.SetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_HORZ, ref si, true);
                }

                // Example: position 301, new max 400, page 200 gives 301 > 200, so the position
                // moves to 201. A position exactly at max - page + 1 also passes this test, but
                // the setter then returns early because nothing changes.
                if (HPosition > max - page)
                    SetHorizontalScrollPosition(max - page + 1);
            }
        }

        /// <summary>
        /// Vertical twin of SetHorizScrollRange, in the same store, send, clamp order.
        /// </summary>
        public void SetVertScrollRange(int min, int max, int page)
        {
            mVMaxValue = max;
            mVPage = page;

            if (mhWnd.ToInt32() != 0)
            {
                if ((mScrollbars & Scrollbars.Vertical) == Scrollbars.Vertical)
                {
                    User32.SCROLLINFO si = new User32.SCROLLINFO();

                    si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                    si.fMask = (uint)(User32.SIF.SIF_RANGE | User32.SIF.SIF_PAGE | User32.SIF.SIF_DISABLENOSCROLL);
                    si.nMin = min;
                    si.nMax = max;
                    si.nPage = (uint)page;

                    User32.SetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_VERT, ref si, true);
                }
                else
                {
                    User32.SCROLLINFO si = new User32.SCROLLINFO();
                    si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                    si.fMask = (uint)(User32.SIF.SIF_RANGE | User32.SIF.SIF_PAGE | User32.SIF.SIF_DISABLENOSCROLL);
                    si.nMin = 0;
                    si.nMax = 0;
                    si.nPage = 0;
                    User32.SetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_VERT, ref si, true);
                }

                // Goes through the overload without norefresh, so VertScrollChanged can fire from
                // a range change.
                if (VPosition > max - page)
                    SetVerticalScrollPosition(max - page + 1);
            }
        }

        /// <summary>
        /// Clamps to [min, max - page + 1]. If page exceeds max - min + 1 the upper bound falls
        /// below min and the minimum wins. Example with defaults: 400
        /// becomes 301.
        /// </summary>
        public void SetHorizontalScrollPosition(int hpos)
        {
            // The upper bound is applied first and the lower bound last, which is why min wins
            // when the two bounds cross.
            int newpos = Math.Min(mHMaxValue - mHPage + 1, hpos);
            newpos = Math.Max(mHMinValue, newpos);

            // Unchanged or clamped-to-the-same requests stop here, so they send nothing to the
            // window and raise no event.
            if (newpos == mHPosition)
                return;

            // Stored even when AutoPosition is off; in that case only the native bar update and
            // the event are skipped.
            mHPosition = newpos;

            if (mAutoPosition && mhWnd.ToInt32() != 0)
            {
                // With the horizontal bar hidden, no SetScrollInfo call is made, but the event
                // below still fires.
                if ((mScrollbars & Scrollbars.Horizontal) == Scrollbars.Horizontal)
                {
                    User32.SCROLLINFO si = new User32.SCROLLINFO();

                    si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                    // Only SIF_POS is set, so the native bar keeps the range and page it was last
                    // sent.
                    si.fMask = (uint)User32.SIF.SIF_POS;
                    si.nPos = mHPosition;

                    User32.SetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_HORZ, ref si, true);
                }

                if (HorizScrollChanged != null)
                    HorizScrollChanged(this, new ScrollChangedEventArgs(mHPosition, mVPosition));
            }
        }

        /// <summary>
        /// Moves relative to the current position. The amount is not checked, so a negative value
        /// moves the other way; the setter clamps the result.
        /// </summary>
        public void ScrollHorizontalBy(int amount, ScrollDirection direction)
        {
            if (mAutoPosition)
            {
                if (direction == ScrollDirection.Reverse)
                    SetHorizontalScrollPosition(mHPosition - amount);

                else
                    SetHorizontalScrollPosition(mHPosition + amount);
            }
        }

        /// <summary>
        /// With the defaults, Forward from 0 gives 10, but Forward from 300 gives 301, not 310,
        /// because of the clamp.
        /// </summary>
        public void ScrollHorizontalLine(ScrollDirection direction)
        {
            if (mAutoPosition)
            {
                if (direction == ScrollDirection.Reverse)
                    SetHorizontalScrollPosition(mHPosition - mHLineDelta);

                else
                    SetHorizontalScrollPosition(mHPosition + mHLineDelta);
            }
        }

        /// <summary>
        /// Steps by mHPageDelta (default 100), not by the page size sent to the bar.
        /// </summary>
        public void ScrollHorizontalPage(ScrollDirection direction)
        {
            if (mAutoPosition)
            {
                if (direction == ScrollDirection.Reverse)
                    SetHorizontalScrollPosition(mHPosition - mHPageDelta);

                else
                    SetHorizontalScrollPosition(mHPosition + mHPageDelta);
            }
        }

        /// <summary>
        /// Overload that raises VertScrollChanged on any real change.
        /// </summary>
        public void SetVerticalScrollPosition(int vpos)
        {
            SetVerticalScrollPosition(vpos, false);
        }

        /// <summary>
        /// When norefresh is true, the field and native bar are still updated but VertScrollChanged
        /// is suppressed; otherwise this matches the horizontal setter step for step.
        /// </summary>
        public void SetVerticalScrollPosition(int vpos, bool norefresh)
        {
            int newpos = Math.Min(mVMaxValue - mVPage + 1, vpos);
            newpos = Math.Max(mVMinValue, newpos);

            if (newpos == mVPosition)
                return;

            mVPosition = newpos;
            if (mAutoPosition && mhWnd.ToInt32() != 0)
            {
                if ((mScrollbars & Scrollbars.Vertical) == Scrollbars.Vertical)
                {
                    User32.SCROLLINFO si = new User32.SCROLLINFO();

                    si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                    si.fMask = (uint)User32.SIF.SIF_POS;
                    si.nPos = mVPosition;

                    User32.SetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_VERT, ref si, true);
                }

                if (!norefresh && VertScrollChanged != null)
                    VertScrollChanged(this, new ScrollChangedEventArgs(mHPosition, mVPosition));
            }
        }

        public void ScrollVerticalBy(int amount, ScrollDirection direction)
        {
            ScrollVerticalBy(amount, direction, false);
        }

        /// <summary>
        /// Passes norefresh through, so callers can move vertically without triggering the change
        /// event.
        /// </summary>
        public void ScrollVerticalBy(int amount, ScrollDirection direction, bool norefresh)
        {
            if (mAutoPosition)
            {
                if (direction == ScrollDirection.Reverse)
                    SetVerticalScrollPosition(mVPosition - amount, norefresh);

                else
                    SetVerticalScrollPosition(mVPosition + amount, norefresh);
            }
        }

        /// <summary>
        /// Steps by mVLineDelta through the overload that raises the event.
        /// </summary>
        public void ScrollVerticalLine(ScrollDirection direction)
        {
            if (mAutoPosition)
            {
                if (direction == ScrollDirection.Reverse)
                    SetVerticalScrollPosition(mVPosition - mVLineDelta);

                else
                    SetVerticalScrollPosition(mVPosition + mVLineDelta);
            }
        }

        /// <summary>
        /// Steps by mVPageDelta, with the same clamping as the other vertical moves.
        /// </summary>
        public void ScrollVerticalPage(ScrollDirection direction)
        {
            if (mAutoPosition)
            {
                if (direction == ScrollDirection.Reverse)
                    SetVerticalScrollPosition(mVPosition - mVPageDelta);

                else
                    SetVerticalScrollPosition(mVPosition + mVPageDelta);
            }
        }

        /// <summary>
        /// Reacts to WM_MOUSEWHEEL, WM_VSCROLL and WM_HSCROLL and ignores every other message. It
        /// only adjusts scroll state; it neither sets m.Result nor forwards the message.
        /// </summary>
        public void HandleWndProc(ref Message m)
        {
            int lWord = ((IntPtr.Size == 8                               // if we are 64bit we want to make sure the hiword of wparam
                    ? (Int32)((Int64)m.WParam << 32 >> 32)               // is set to 0 because it contains garbage, and Util.HiWord doesn't handle masking properly.
                    : (Int32)m.WParam));

            switch (m.Msg)
            {
                case Messages.WM_MOUSEWHEEL:
                    {
                        // In WM_MOUSEWHEEL, the low word of wParam holds the key-state flags,
                        // where 0x0008 is MK_CONTROL and 0x0004 is MK_SHIFT.
                        bool control = ((WinAPI.Util.LoWord(lWord) & 0x008) != 0);

                        bool shift = ((WinAPI.Util.LoWord(lWord) & 0x004) != 0);

                        // The high word is the wheel delta. A positive value (wheel rolled away
                        // from the user) scrolls Reverse, and zero or negative scrolls Forward.
                        // Control selects the horizontal axis, and Shift selects page steps
                        // instead of line steps.
                        if (WinAPI.Util.HiWord(lWord) > 0)
                        {
                            if (control)
                            {
                                if (shift)
                                {
                                    ScrollHorizontalPage(ScrollDirection.Reverse);
                                }
                                else
                                {
                                    ScrollHorizontalLine(ScrollDirection.Reverse);
                                }
                            }
                            else
                            {
                                if (shift)
                                {
                                    ScrollVerticalPage(ScrollDirection.Reverse);
                                }
                                else
                                {
                                    ScrollVerticalLine(ScrollDirection.Reverse);
                                }
                            }
                        }
                        else
                        {
                            if (control)
                            {
                                if (shift)
                                {
                                    ScrollHorizontalPage(ScrollDirection.Forward);
                                }
                                else
                                {
                                    ScrollHorizontalLine(ScrollDirection.Forward);
                                }
                            }
                            else
                            {
                                if (shift)
                                {
                                    ScrollVerticalPage(ScrollDirection.Forward);
                                }
                                else
                                {
                                    ScrollVerticalLine(ScrollDirection.Forward);
                                }
                            }
                        }
                        break;
                    }

                case Messages.WM_VSCROLL:
                case Messages.WM_HSCROLL:
                    {
                        // The low 16 bits of wParam carry the scrollbar request code, and (1 <<
                        // 16) - 1 is 0xFFFF. Request codes not listed below fall through and
                        // change nothing.
                        switch (lWord & ((1 << 16) - 1))
                        {
                            // Line and page up map to Reverse and down to Forward, on whichever
                            // axis the message names.
                            case SB.SB_LINEUP:
                                if (m.Msg == Messages.WM_VSCROLL)
                                {
                                    ScrollVerticalLine(ScrollDirection.Reverse);
                                }
                                else
                                {
                                    ScrollHorizontalLine(ScrollDirection.Reverse);
                                }
                                break;

                            case SB.SB_LINEDOWN:
                                if (m.Msg == Messages.WM_VSCROLL)
                                {
                                    ScrollVerticalLine(ScrollDirection.Forward);
                                }
                                else
                                {
                                    ScrollHorizontalLine(ScrollDirection.Forward);
                                }
                                break;

                            case SB.SB_PAGEUP:
                                if (m.Msg == Messages.WM_VSCROLL)
                                {
                                    ScrollVerticalPage(ScrollDirection.Reverse);
                                }
                                else
                                {
                                    ScrollHorizontalPage(ScrollDirection.Reverse);
                                }
                                break;

                            case SB.SB_PAGEDOWN:
                                if (m.Msg == Messages.WM_VSCROLL)
                                {
                                    ScrollVerticalPage(ScrollDirection.Forward);
                                }
                                else
                                {
                                    ScrollHorizontalPage(ScrollDirection.Forward);
                                }
                                break;

                            // While the thumb is dragged, the live position is read through
                            // GetScrollInfo with SIF_TRACKPOS, because the high word of wParam
                            // holds only 16 bits.
                            case SB.SB_THUMBTRACK:
                                if (m.Msg == Messages.WM_VSCROLL)
                                {
                                    if (mAutoPosition)
                                    {
                                        SetVerticalScrollPosition(GetVTrackPos());
                                    }
                                }
                                else
                                {
                                    if (mAutoPosition)
                                    {
                                        SetHorizontalScrollPosition(GetHTrackPos());
                                    }
                                }
                                break;

                            // On release the same tracked position is applied again; if the drag
                            // already set it, the setter's early return stops a second event.
                            case SB.SB_THUMBPOSITION:
                                if (m.Msg == Messages.WM_VSCROLL)
                                {
                                    if (mAutoPosition)
                                    {
                                        SetVerticalScrollPosition(GetVTrackPos());
                                    }
                                }
                                else
                                {
                                    if (mAutoPosition)
                                    {
                                        SetHorizontalScrollPosition(GetHTrackPos());
                                    }
                                }
                                break;

                        }
                        break;
                    }

            } // switch
        }

        /// <summary>
        /// Queries only the tracking position of the horizontal bar, and returns 0 when no handle
        /// is held.
        /// </summary>
        private int GetHTrackPos()
        {
            if (mhWnd.ToInt32() != 0)
            {
                User32.SCROLLINFO si = new User32.SCROLLINFO();
                si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                si.fMask = (uint)User32.SIF.SIF_TRACKPOS;

                User32.GetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_HORZ, ref si);
                return si.nTrackPos;
            }

            return 0;
        }

        private int GetVTrackPos()
        {
            if (mhWnd.ToInt32() != 0)
            {
                User32.SCROLLINFO si = new User32.SCROLLINFO();
                si.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
                si.fMask = (uint)User32.SIF.SIF_TRACKPOS;

                User32.GetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_VERT, ref si);
                return si.nTrackPos;
            }

            return 0;
        }

        /// <summary>
        /// Fetches every field of the horizontal bar's native state; without a handle, the struct
        /// returns with only cbSize and fMask filled.
        /// </summary>
        private User32.SCROLLINFO GetHScrollInfo()
        {
            User32.SCROLLINFO Info = new User32.SCROLLINFO();
            Info.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
            Info.fMask = (uint)User32.SIF.SIF_ALL;

            if (mhWnd.ToInt32() != 0)
                User32.GetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_HORZ, ref Info);

            return Info;
        }

        /// <summary>
        /// Vertical counterpart of GetHScrollInfo, with the same behavior when no handle is held.
        /// </summary>
        private User32.SCROLLINFO GetVScrollInfo()
        {
            User32.SCROLLINFO Info = new User32.SCROLLINFO();
            Info.cbSize = Marshal.SizeOf(typeof(User32.SCROLLINFO));
            Info.fMask = (uint)User32.SIF.SIF_ALL;

            if (mhWnd.ToInt32() != 0)
                User32.GetScrollInfo(mhWnd, WinAPI.Scrollbars.SB_VERT, ref Info);

            return Info;
        }
    }
}
