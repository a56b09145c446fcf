/*
 * Provides the building blocks of the themed scrollbars: enums for bar visibility, scroll
 * direction and hit areas, a hit-area record, a scrolling contract, a style with defaults, easing
 * math, a timed fade and a press-and-hold repeater. FadeController moves AnimationState between 0
 * and 1 on a Windows Forms timer and calls its update action after each tick so the owner can
 * repaint. MouseDownScrollController runs an action once on Start, then again on each tick until
 * Stop. Both classes own a Timer, so Dispose releases it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace DALLEDEX.T4Grid
{
    /// <summary>
    /// When a themed scrollbar is shown.
    /// </summary>
    public enum ScrollBarBehavior
    {
        /// <summary>
        /// None, Auto and ShowWhenNeeded alias Automatic (0), ShowNever aliases AlwaysHide (1), and
        /// Manual is 2.
        /// </summary>
        Automatic = 0,
        AlwaysHide = 1,
        Auto = Automatic,
        ShowWhenNeeded = Automatic,
        None = Automatic,
        ShowNever = AlwaysHide,
        Manual = 2,
    }
}

namespace DALLEDEX.T4Grid.Scroll
{
    /// <summary>
    /// Direction of a scroll step (Forward: down or right; Reverse: up or left), or the axes a
    /// scroller moves along (Horizontal, Vertical, Both).
    /// </summary>
    [Flags]
    public enum ScrollDirection
    {
        /// <summary>
        /// No member is 0. Step bits and axis bits are separate, so one value can hold both a step
        /// direction and an axis, for example Forward|Vertical = 9.
        /// </summary>
        Forward = 1,
        Reverse = 2,
        Back = Reverse,
        Horizontal = 4,
        Vertical = 8,
        /// <summary>
        /// Both is 12, the two axis bits together, and it carries no step direction.
        /// </summary>
        Both = Horizontal | Vertical,
    }

    [Flags]
    public enum ScrollBarType
    {
        None = 0,
        Vertical = 1,
        Horizontal = 2,
    }

    /// <summary>
    /// The part of a scrollbar under the mouse.
    /// </summary>
    public enum MouseAreaType
    {
        /// <summary>
        /// The members after None count on from 1: the vertical parts are 1 to 5 (VThumb to
        /// DownChannel) and the horizontal parts are 6 to 10.
        /// </summary>
        None = 0,
        VThumb,
        UpArrow,
        DownArrow,
        UpChannel,
        DownChannel,
        HThumb,
        LeftArrow,
        RightArrow,
        LeftChannel,
        RightChannel,
    }

    /// <summary>
    /// A scrollbar part and its rectangle.
    /// </summary>
    public struct MouseArea
    {
        public static readonly MouseArea Empty = new MouseArea(ScrollBarType.None, MouseAreaType.None, Rectangle.Empty);

        public readonly ScrollBarType ScrollBar;
        public readonly MouseAreaType Area;
        public readonly Rectangle Rect;

        public MouseArea(ScrollBarType scrollbar, MouseAreaType area, Rectangle rect)
        {
            ScrollBar = scrollbar;
            Area = area;
            Rect = rect;
        }

        public bool IsEmpty
        {
            // Only Area decides emptiness, so a value that has a rectangle but Area None still
            // counts as empty.
            get { return Area == MouseAreaType.None; }
        }
    }

    /// <summary>
    /// Something that scrolls by lines, pages and amounts in both directions.
    /// </summary>
    public interface IScrollable
    {
        void ScrollHorizontalBy(int amount, ScrollDirection direction);
        void ScrollHorizontalLine(ScrollDirection direction);
        void ScrollHorizontalPage(ScrollDirection direction);
        bool AtHorizontalScrollLimit(ScrollDirection direction);
        void ScrollVerticalBy(int amount, ScrollDirection direction);
        void ScrollVerticalLine(ScrollDirection direction);
        void ScrollVerticalPage(ScrollDirection direction);
        bool AtVerticalScrollLimit(ScrollDirection direction);
    }

    /// <summary>
    /// Look of the themed scrollbars: widths (logical pixels) when shown (active) and faded
    /// (ghost), alphas (0-255) and colours.
    /// </summary>
    public class ScrollbarStyle
    {
        public ScrollbarStyle()
        {
        }

        /// <summary>
        /// Copies each property in turn. Color is a struct, so the copy shares no state with other.
        /// Passing null throws NullReferenceException on the first read.
        /// </summary>
        public ScrollbarStyle(ScrollbarStyle other)
        {
            ActiveWidth = other.ActiveWidth;
            GhostWidth = other.GhostWidth;
            ActiveAlpha = other.ActiveAlpha;
            GhostAlpha = other.GhostAlpha;
            ThumbActiveAlpha = other.ThumbActiveAlpha;
            ThumbGhostAlpha = other.ThumbGhostAlpha;
            ThumbBorderWidth = other.ThumbBorderWidth;
            ChannelBackcolor = other.ChannelBackcolor;
            ThumbBackcolor = other.ThumbBackcolor;
            ThumbOverBackcolor = other.ThumbOverBackcolor;
            ThumbDownBackcolor = other.ThumbDownBackcolor;
            ArrowBackcolor = other.ArrowBackcolor;
            ArrowForecolor = other.ArrowForecolor;
            ArrowOverForecolor = other.ArrowOverForecolor;
            ArrowDownForecolor = other.ArrowDownForecolor;
        }

        /// <summary>
        /// By default a bar is 14 pixels wide when active and 4 when ghosted. The bar's alpha is
        /// 255 when active and 0 when ghosted, while the thumb's alpha stays at 160 when ghosted.
        /// </summary>
        public float ActiveWidth { get; set; } = 14f;
        public float GhostWidth { get; set; } = 4f;
        public int ActiveAlpha { get; set; } = 255;
        public int GhostAlpha { get; set; } = 0;
        public int ThumbActiveAlpha { get; set; } = 255;
        public int ThumbGhostAlpha { get; set; } = 160;
        public int ThumbBorderWidth { get; set; } = 2;
        public Color ChannelBackcolor { get; set; } = Color.FromArgb(240, 240, 240);
        public Color ThumbBackcolor { get; set; } = Color.FromArgb(194, 194, 194);
        public Color ThumbOverBackcolor { get; set; } = Color.FromArgb(168, 168, 168);
        public Color ThumbDownBackcolor { get; set; } = Color.FromArgb(120, 120, 120);
        public Color ArrowBackcolor { get; set; } = Color.FromArgb(240, 240, 240);
        public Color ArrowForecolor { get; set; } = Color.FromArgb(96, 96, 96);
        public Color ArrowOverForecolor { get; set; } = Color.FromArgb(48, 48, 48);
        public Color ArrowDownForecolor { get; set; } = Color.Black;
    }

    /// <summary>
    /// Easing functions for animations: each maps progress 0..1 to an eased 0..1.
    /// </summary>
    public static class AnimationCalc
    {
        public enum EasingMethod
        {
            Linear,
            QuadraticIn,
            QuadraticOut,
            CubicOut,
            QuinticIn,
            QuinticOut,
        }

        /// <summary>
        /// t is clamped first, so inputs below 0 or above 1 give the end points. For example, at t
        /// = 0.5, QuadraticOut gives 1 - 0.25 = 0.75 and CubicOut gives 1 - 0.125 = 0.875.
        /// </summary>
        public static double Ease(EasingMethod method, double t)
        {
            t = Math.Max(0.0, Math.Min(1.0, t));
            switch (method)
            {
                case EasingMethod.QuadraticIn: return t * t;
                case EasingMethod.QuadraticOut: return 1 - (1 - t) * (1 - t);
                case EasingMethod.CubicOut: return 1 - Math.Pow(1 - t, 3);
                case EasingMethod.QuinticIn: return Math.Pow(t, 5);
                case EasingMethod.QuinticOut: return 1 - Math.Pow(1 - t, 5);
                // Linear, and any value outside the enum, returns the clamped t unchanged.
                default: return t;
            }
        }
    }

    /// <summary>
    /// Fades a value (AnimationState) between 0 (out) and 1 (in) on a UI timer, calling the
    /// update action on each step.
    /// </summary>
    public sealed class FadeController : IDisposable
    {
        private readonly Action mUpdate;
        private readonly Timer mTimer;
        private double mFrom;
        private double mTo;
        private DateTime mStart;
        private TimeSpan mDuration;
        private AnimationCalc.EasingMethod mMethod;

        public FadeController(Action update)
        {
            mUpdate = update;
            // The timer ticks about every 15 ms. A Forms timer raises Tick on the UI thread, so
            // the update action can touch controls.
            mTimer = new Timer { Interval = 15 };
            mTimer.Tick += Timer_Tick;
        }

        public AnimationCalc.EasingMethod TweenInMethod { get; set; } = AnimationCalc.EasingMethod.Linear;

        public AnimationCalc.EasingMethod TweenOutMethod { get; set; } = AnimationCalc.EasingMethod.Linear;

        public TimeSpan InDuration { get; set; } = TimeSpan.FromMilliseconds(150);

        /// <summary>
        /// By default a fade-in takes 150 ms and a fade-out 600 ms.
        /// </summary>
        public TimeSpan OutDuration { get; set; } = TimeSpan.FromMilliseconds(600);

        /// <summary>
        /// 0 when faded out, 1 when fully shown.
        /// </summary>
        public double AnimationState { get; private set; }

        public void AnimateIn()
        {
            Animate(1.0, InDuration, TweenInMethod);
        }

        public void AnimateOut()
        {
            Animate(0.0, OutDuration, TweenOutMethod);
        }

        private void Animate(double to, TimeSpan duration, AnimationCalc.EasingMethod method)
        {
            // Skips a restart when the same target is still animating or already reached, so
            // repeated AnimateIn calls during a fade do not reset its clock. mTo and
            // AnimationState both start at 0, so a first AnimateOut returns at once.
            if (mTo == to && (mTimer.Enabled || AnimationState == to))
                return;
            // Starting from the current state rather than from 0 or 1 lets a fade reverse midway
            // without a jump. For example, AnimateOut at state 0.6 runs from 0.6 down to 0 over
            // the whole OutDuration.
            mFrom = AnimationState;
            mTo = to;
            mStart = DateTime.UtcNow;
            mDuration = duration;
            mMethod = method;
            mTimer.Start();
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            // t is the elapsed fraction of the duration, and a zero or negative duration jumps to
            // the end on the first tick. For example, 75 ms into a 150 ms Linear fade-in from 0
            // gives a state of 0.5.
            double t = mDuration.TotalMilliseconds <= 0 ? 1.0 : (DateTime.UtcNow - mStart).TotalMilliseconds / mDuration.TotalMilliseconds;
            if (t >= 1.0)
            {
                // Sets the exact target rather than an eased value, so the last step lands on 0 or
                // 1. Stopping the timer lets a later Animate call start again.
                AnimationState = mTo;
                mTimer.Stop();
            }
            else
            {
                AnimationState = mFrom + (mTo - mFrom) * AnimationCalc.Ease(mMethod, t);
            }
            // Called on every tick, including the final one that reaches the target.
            mUpdate?.Invoke();
        }

        public void Dispose()
        {
            mTimer.Stop();
            mTimer.Dispose();
        }
    }

    /// <summary>
    /// Repeats a scroll action while the mouse button is held on a scrollbar arrow or channel:
    /// once at once, then after a delay every interval while the cursor stays in the area.
    /// </summary>
    public sealed class MouseDownScrollController : IDisposable
    {
        private readonly Timer mTimer = new Timer();
        private Rectangle mArea;
        private Func<Point> mGetCursor;
        private Action mAction;

        /// <summary>
        /// The first repeat comes 400 ms after Start, and later repeats follow every 50 ms.
        /// </summary>
        public int InitialDelay { get; set; } = 400;

        public int RepeatInterval { get; set; } = 50;

        public MouseDownScrollController()
        {
            mTimer.Tick += Timer_Tick;
        }

        public void Start(Rectangle area, Func<Point> getcursor, Action action)
        {
            mArea = area;
            mGetCursor = getcursor;
            mAction = action;
            // The action runs once immediately, before the timer starts, so a single click still
            // scrolls one step.
            mAction?.Invoke();
            mTimer.Interval = InitialDelay;
            mTimer.Start();
        }

        public void Stop()
        {
            mTimer.Stop();
            mAction = null;
        }

        private void Timer_Tick(object sender, EventArgs e)
        {
            // The first tick waits InitialDelay, and this switches later ticks to RepeatInterval.
            // With the defaults, repeats fire at about 400, 450 and 500 ms after Start.
            mTimer.Interval = RepeatInterval;
            // Repeats run only while the cursor is inside the area passed to Start. Leaving the
            // area pauses them without stopping the timer, so moving back resumes them. With no
            // cursor callback, every tick repeats.
            if (mAction != null && (mGetCursor == null || mArea.Contains(mGetCursor())))
                mAction();
        }

        public void Dispose()
        {
            mTimer.Stop();
            mTimer.Dispose();
        }
    }
}
