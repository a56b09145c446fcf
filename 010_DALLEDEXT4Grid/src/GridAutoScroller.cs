using System.Windows.Forms;
using DALLEDEX.T4Grid.Scroll;

namespace DALLEDEX.T4Grid
{
	/// <summary>
	/// Used with a T4Grid to automatically scroll the grid.  The following example shows how this class would be used to auto scroll when a row is selected.
	/// ~~~
	/// public class MySelector
	/// {
	///   private T4Grid mGrid;
	///   private GridAutoScroller mScroller;
	///   
	///   public void Setup()
	///   {
	///     mScroller = mGrid.CreateAutoScroller(AutoScrollScrollbar.Vertical);
	///     mScroller.ReverseDirection = false; // default is false
	///     mScroller.ScrollType = AutoScrollType.Pixel; // default is Pixel
	///     mScroller.ScrollAmount = 1; // default is 1
	///     mScroller.ScrollDirection = AutoScrollDirection.Increasing; // default is Increasing
	///   }
	///   
	///   private void SelectRow(GridRow row)
	///   {
	///     mGrid.SelectRow(row);
	///     
	///     // now check if we need to scroll
	///     if (mGrid.TopVisibleRow.DataRow == row.DataRow) {
	///       mScroller.ScrollDirection = AutoScrollDirection.Decreasing;
	///       mScroller.Start();
	///     } else if (mGrid.BottomVisibleRow.DataRow == row.DataRow) {
	///       mScroller.ScrollDirection = AutoScrollDirection.Increasing;
	///       mScroller.Start();
	///     }
	///   }
	/// }
	/// ~~~
	/// </summary>
	public class GridAutoScroller
	{
		/// <summary>
		/// Scrolls one scroll bar of an IScrollable on a timer tick; it never touches the other
		/// bar.
		/// </summary>
		private IScrollable mScrollable;
		private AutoScrollScrollbar mScrollbar;
		private AutoScrollType mScrollType;
		private AutoScrollDirection mScrollDirection;
		private bool mReverseDirection;
		/// <summary>
		/// Used only by the Pixel scroll type; Line and Page ignore it.
		/// </summary>
		private int mScrollAmount = 1;
		/// <summary>
		/// Milliseconds; 250 gives four steps a second.
		/// </summary>
		private int mScrollInterval = 250;
		private Timer mScrollTimer;
		
		internal GridAutoScroller(IScrollable scrollable, AutoScrollScrollbar bar)
		{
			mScrollable = scrollable;
			mScrollbar = bar;
			
			// This is a Windows Forms timer, so ticks run on the UI thread and need no marshalling
			// to scroll the grid.
			mScrollTimer = new Timer();
			mScrollTimer.Interval = mScrollInterval;
			mScrollTimer.Tick += mScrollTimer_Tick;
		}
		
		/// <summary>
		/// Gets what scroll bar is using the auto scroll behavior.
		/// </summary>
		public AutoScrollScrollbar AutoScrollScrollbar
		{
			get { return mScrollbar; }
		}
		
		/// <summary>
		/// Gets and sets what part of the scroll bar is used to move the scroll bar.
		/// </summary>
		public AutoScrollType ScrollType
		{
			get { return mScrollType; }
			set { mScrollType = value; }
		}
		
		/// <summary>
		/// Gets and sets how many pixels to scroll with each interval.  Default is 1.
		/// </summary>
		public int ScrollAmount
		{
			get { return mScrollAmount; }
			set { mScrollAmount = value; }
		}
		
		/// <summary>
		/// Gets and sets the milliseconds between auto scroll events.
		/// </summary>
		public int ScrollInterval
		{
			get { return mScrollInterval; }
			// Applies at once to a running timer as well as to the next Start.
			set { mScrollInterval = value; UpdateScrollInterval(); }
		}
		
		/// <summary>
		/// Gets and sets if the scrolling is increasing or decreasing.  Increasing is down.
		/// </summary>
		public AutoScrollDirection ScrollDirection
		{
			get { return mScrollDirection; }
			// May be changed by the tick handler itself when ReverseDirection bounces at an end.
			set { mScrollDirection = value; }
		}
		
		/// <summary>
		/// If true, this scroller will has reverse scrolling once the end of the scroll bar is reached.
		/// </summary>
		public bool ReverseDirection
		{
			get { return mReverseDirection; }
			set { mReverseDirection = value; }
		}
		
		/// <summary>
		/// Gets if the auto scroll timer is currently running.
		/// </summary>
		public bool Active
		{
			get { return mScrollTimer.Enabled; }
		}
		
		/// <summary>
		/// Starts the auto scrolling.
		/// </summary>
		public void Start()
		{
			// Reapplies the interval in case it was changed while the timer was stopped.
			mScrollTimer.Interval = mScrollInterval;
			mScrollTimer.Start();
		}
		
		/// <summary>
		/// Stops the auto scrolling.
		/// </summary>
		public void Stop()
		{
			mScrollTimer.Stop();
		}
		
		private void UpdateScrollInterval()
		{
			// Skips the assignment when unchanged so a running timer is not disturbed needlessly.
			if (mScrollTimer.Interval != mScrollInterval) {
				mScrollTimer.Interval = mScrollInterval;
			}
		}
		
		/// <summary>
		/// Each tick scrolls one step, then checks the limit in that same direction. At the limit
		/// it either flips direction, when ReverseDirection is set, or stops the timer. Because the
		/// check follows the step, a tick at the limit still makes one step first.
		/// </summary>
		private void mScrollTimer_Tick(object sender, System.EventArgs e)
		{
			// Any value other than Horizontal is treated as the vertical bar.
			if (mScrollbar == AutoScrollScrollbar.Horizontal) {
				// A ScrollType outside Pixel, Line and Page matches no case, so the tick does
				// nothing and the timer keeps running.
				switch (mScrollType) {
					// With Pixel, ScrollAmount pixels are moved per tick; for example 4 pixels
					// every 250 ms moves 16 pixels a second.
					case AutoScrollType.Pixel:
						if (mScrollDirection == AutoScrollDirection.Increasing) {
							mScrollable.ScrollHorizontalBy(mScrollAmount, DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward);
							if (mScrollable.AtHorizontalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward)) {
								// Bouncing keeps the timer running forever until Stop is called.
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Decreasing;
								} else { // stop scrolling
									Stop();
								}
							}
						} else {
							mScrollable.ScrollHorizontalBy(mScrollAmount, DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse);
							if (mScrollable.AtHorizontalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Increasing;
								} else { // stop scrolling
									Stop();
								}
							}
						}
						break;
					// Line and Page steps are sized by the scrollable, not by ScrollAmount.
					case AutoScrollType.Line:
						if (mScrollDirection == AutoScrollDirection.Increasing) {
							mScrollable.ScrollHorizontalLine(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward);
							if (mScrollable.AtHorizontalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Decreasing;
								} else { // stop scrolling
									Stop();
								}
							}
						} else {
							mScrollable.ScrollHorizontalLine(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse);
							if (mScrollable.AtHorizontalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Increasing;
								} else { // stop scrolling
									Stop();
								}
							}
						}
						break;
					case AutoScrollType.Page:
						if (mScrollDirection == AutoScrollDirection.Increasing) {
							mScrollable.ScrollHorizontalPage(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward);
							if (mScrollable.AtHorizontalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Decreasing;
								} else { // stop scrolling
									Stop();
								}
							}
						} else {
							mScrollable.ScrollHorizontalPage(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse);
							if (mScrollable.AtHorizontalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Increasing;
								} else { // stop scrolling
									Stop();
								}
							}
						}
						break;
				}
			} else {
				// The vertical branch mirrors the horizontal one step for step, so keep both in
				// step when changing either.
				switch (mScrollType) {
					case AutoScrollType.Pixel:
						if (mScrollDirection == AutoScrollDirection.Increasing) {
							mScrollable.ScrollVerticalBy(mScrollAmount, DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward);
							if (mScrollable.AtVerticalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Decreasing;
								} else { // stop scrolling
									Stop();
								}
							}
						} else {
							mScrollable.ScrollVerticalBy(mScrollAmount, DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse);
							if (mScrollable.AtVerticalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Increasing;
								} else { // stop scrolling
									Stop();
								}
							}
						}
						break;
					case AutoScrollType.Line:
						if (mScrollDirection == AutoScrollDirection.Increasing) {
							mScrollable.ScrollVerticalLine(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward);
							if (mScrollable.AtVerticalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Decreasing;
								} else { // stop scrolling
									Stop();
								}
							}
						} else {
							mScrollable.ScrollVerticalLine(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse);
							if (mScrollable.AtVerticalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Increasing;
								} else { // stop scrolling
									Stop();
								}
							}
						}
						break;
					case AutoScrollType.Page:
						if (mScrollDirection == AutoScrollDirection.Increasing) {
							mScrollable.ScrollVerticalPage(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward);
							if (mScrollable.AtVerticalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Forward)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Decreasing;
								} else { // stop scrolling
									Stop();
								}
							}
						} else {
							mScrollable.ScrollVerticalPage(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse);
							if (mScrollable.AtVerticalScrollLimit(DALLEDEX.T4Grid.Scroll.ScrollDirection.Reverse)) {
								if (mReverseDirection) {
									mScrollDirection = AutoScrollDirection.Increasing;
								} else { // stop scrolling
									Stop();
								}
							}
						}
						break;
				}
			}
		}
	}
}
