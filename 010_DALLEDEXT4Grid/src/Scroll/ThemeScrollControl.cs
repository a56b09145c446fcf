/*
 * Provides an abstract Windows Forms control that draws its own overlay scrollbars and maps scroll
 * input to a vertical and a horizontal scroll position. Derived classes report the content size
 * and scrollable area and the line and page step sizes, and are told through
 * OnScrollPositionUpdated when a position changes. WndProc reads raw left-button, mouse-move and
 * wheel messages before the base handler. It hit-tests them against layouts rebuilt from the
 * current style on every call, then starts repeat scrolling, thumb dragging or the fade in and out
 * of each bar. Scrollbars are painted only when a derived class calls PaintScrollbars from its own
 * painting code.
 */
namespace DALLEDEX.T4Grid.Scroll
{
	using System;
	using System.ComponentModel;
	using System.Drawing;
	using System.Windows.Forms;
	using Util;
	using WinAPI;
	using System.Drawing.Drawing2D;

	/// <summary>
	/// Scroll control with themed scrollbars for all scrollable grid views.
	/// </summary>
	public abstract class ThemeScrollControl : Control, IScrollable
	{
		// Mono's Windows Forms has no Control.LogicalToDeviceUnits (.NET 4.7); it draws at 96 dpi,
		// where one logical unit is one device pixel.
		private new int LogicalToDeviceUnits(int value)
		{
			return value;
		}

		#region Windows API
		private const int WM_LBUTTONUP = 0x202;
		private const int WM_MOUSEMOVE = 0x0200;
		private const int WM_MOUSELEAVE = 0x02A3;
		private const int WM_LBUTTONDOWN = 0x201;
		private const int WM_MOUSEWHEEL = 0x020A;
		private const int WM_LBUTTONDBLCLK = 0x203;
		#endregion

		#region Enums
		public enum ButtonState
		{
			Normal,
			Down,
		}

		public enum ScrollDistance
		{
			Line,
			Page
		}
		#endregion

		#region Types
		/// <summary>
		/// Geometry of one scrollbar for one moment, rebuilt from the current style, sizes, scroll
		/// position and fade state each time it is needed. Parts that do not apply stay
		/// Rectangle.Empty, so Contains tests on them fail.
		/// </summary>
		public struct ScrollbarLayout
		{
			public Rectangle ScrollableRect;
			/// <summary>
			/// Content extent along this bar's axis: ContentHeight for the vertical bar,
			/// ContentWidth for the horizontal one.
			/// </summary>
			public int ContenSize;
			public Rectangle Bounds;
			/// <summary>
			/// Fwd parts lie at the bottom or right end and Rev parts at the top or left end;
			/// RevChannel and FwdChannel are the track gaps before and after the thumb, used for
			/// page scrolling.
			/// </summary>
			public Rectangle FwdButton;
			public Rectangle RevButton;
			public Rectangle Thumb;
			public Rectangle Channel;
			public Rectangle FwdChannel;
			public Rectangle RevChannel;
		}
		#endregion

		#region BoundarySet

		/// <summary>
		/// Area whose height and width are compared with ContentHeight and ContentWidth; a bar
		/// exists only when the content is larger than this area along its axis.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		protected abstract Rectangle ScrollableRectangle { get; }

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		protected abstract int ContentWidth { get; }

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		protected abstract int ContentHeight { get; }


		/// <summary>
		/// Step sizes are in the same units as the scroll positions and content sizes, and are
		/// applied after being multiplied by the direction's integer value.
		/// </summary>
		protected abstract int GetHScrollLineDelta(ScrollDirection direction);

		protected abstract int GetHScrollPageDelta(ScrollDirection direction);

		/// <summary>
		/// The lines argument is WheelScrollRows for wheel scrolling and 1 for arrow buttons and
		/// ScrollVerticalLine.
		/// </summary>
		protected abstract int GetVScrollLineDelta(ScrollDirection direction, int lines);

		protected abstract int GetVScrollPageDelta(ScrollDirection direction);

		/// <summary>
		/// Notify derived class about scroll postion update
		/// </summary>
		protected abstract void OnScrollPositionUpdated();


		/// <summary>
		/// Notify derived class about scroll animation update
		/// </summary>
		protected abstract void OnScrollAnimationUpdate();

		#endregion

		#region Setup

		/// <summary>
		/// Each bar gets its own fade controller whose callback invalidates the control, so the bar
		/// is repainted whenever the controller reports an animation step.
		/// </summary>
		public ThemeScrollControl()
		{
			this.moMouseDownScrollController = new MouseDownScrollController();
			this.mVScrollInOutController = new FadeController(() => this.Invalidate());
			this.mVScrollInOutController.TweenInMethod = AnimationCalc.EasingMethod.QuinticOut;
			this.mVScrollInOutController.TweenOutMethod = AnimationCalc.EasingMethod.QuinticOut;

			this.mHScrollInOutController = new FadeController(() => this.Invalidate());
			this.mHScrollInOutController.TweenInMethod = AnimationCalc.EasingMethod.QuinticOut;
			this.mHScrollInOutController.TweenOutMethod = AnimationCalc.EasingMethod.QuinticOut;
		}

		protected override void Dispose(Boolean disposing)
		{
			// The mDisposed flag makes a second Dispose a no-op. Because the controllers are set
			// to null here, the other methods check mDisposed before touching them.
			if (disposing && !this.mDisposed)
			{
				this.mDisposed = true;

				if (moMouseDownScrollController != null)
				{
					moMouseDownScrollController.Dispose();
					moMouseDownScrollController = null;
				}

				if (mVScrollInOutController != null)
				{
					mVScrollInOutController.Dispose();
					mVScrollInOutController = null;
				}

				if (mHScrollInOutController != null)
				{
					mHScrollInOutController.Dispose();
					mHScrollInOutController = null;
				}
			}

			base.Dispose(disposing);
		}
		#endregion

		#region Events

		/// <summary>
		/// Occurs when custom style is requested.
		/// </summary>
		public event EventHandler<CustomScrollbarStyleEventArgs> CustomScrollbarStyle;

		#endregion

		#region Properties

		[Category(@"T4Grid")]
		public int WheelScrollRows
		{
			get
			{
				return this.mWheelScrollRows;
			}
			set
			{
				// Values below 1 are raised to 1, so a wheel notch always asks for at least one
				// row; setting 0 stores 1.
				this.mWheelScrollRows = Math.Max(1, value);
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ScrollBarBehavior HorizontalScrollBarBehavior
		{
			get { return this.mHorizontalScrollBarBehavior; }
			set
			{
				// Only AlwaysHide is checked in this class; it makes the bar's bounds empty, so
				// that bar is neither drawn nor hit-tested.
				if (this.mHorizontalScrollBarBehavior != value)
				{
					this.mHorizontalScrollBarBehavior = value;
					this.Invalidate();
				}
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public ScrollBarBehavior VerticalScrollBarBehavior
		{
			get { return this.mVerticalScrollBarBehavior; }
			set
			{
				if (this.mVerticalScrollBarBehavior != value)
				{
					this.mVerticalScrollBarBehavior = value;
					this.Invalidate();
				}
			}
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public Boolean MouseScrolling
		{
			// True from a left press on any scrollbar part until the matching left release clears
			// mMouseDownArea.
			get { return this.mMouseDownArea.Area != MouseAreaType.None; }
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int HorizontalScrollPosition
		{
			get { return this.mHScrollPosition; }
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int VerticalScrollPosition
		{
			get { return this.mVScrollPosition; }
		}
		#endregion

		#region Methods

		/// <summary>
		/// Returns true if point is in the client area (otherwise false if it is in scroller area)
		/// </summary>
		public bool InClientArea(int x, int y)
		{
			// Scrollbars overlay the client rectangle, so a point inside ClientRectangle still
			// returns false when it lies on either bar's current bounds.
			var p = new Point(x, y);

			if (!this.IsLocationOnScrollbar(p))
			{
				if (this.ClientRectangle.Contains(p))
				{
					return true;
				}
			}

			return false;
		}

		public bool InClientArea(Point location)
		{
			if (!this.IsLocationOnScrollbar(location))
			{
				if (this.ClientRectangle.Contains(location))
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Call this from derivative classes when the scroll ranges or visible portions of the controls change and the scrollbars need to be updated.
		/// </summary>
		public void UpdateScrollbars()
		{
			// Clamps both positions into 0 through their limits without notifying the derived
			// class. The upper clamp runs first, so a limit of 0 always leaves the position at 0.
			if (this.mVScrollPosition > this.VerticalScrollLimit)
			{
				this.mVScrollPosition = this.VerticalScrollLimit;
			}

			this.mVScrollPosition = Math.Max(0, this.mVScrollPosition);

			if (this.mHScrollPosition > this.HorizontalScrollLimit)
			{
				this.mHScrollPosition = this.HorizontalScrollLimit;
			}

			this.mHScrollPosition = Math.Max(0, this.mHScrollPosition);
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		protected virtual Boolean IndexMode
		{
			// When a derived class returns true, OnSizeChanged skips both the end-anchoring
			// adjustment and the recording of the last client size.
			get { return false; }
		}

		private Boolean IsLocationOnScrollbar(Point location)
		{
			// Uses the animated bar bounds, so the area that counts as scrollbar grows from the
			// ghost width to the active width as a bar fades in.
			ScrollbarStyle style = this.CurrentScrollbarStyle();

			var vscrollbarBounds = this.ComputeVScrollbarBounds(style);
			if (vscrollbarBounds.Contains(location))
			{
				return true;
			}

			var hscrollbarBounds = this.ComputeHScrollbarBounds(style);
			if (hscrollbarBounds.Contains(location))
			{
				return true;
			}

			return false;
		}

		protected override void OnMouseClick(MouseEventArgs e)
		{
			base.OnMouseClick(e);

			// Clicks on a scrollbar are kept from derived classes; they receive only clicks
			// outside both bars, through OnMouseClick2. The same filter applies to the other mouse
			// events below.
			if (!this.IsLocationOnScrollbar(e.Location))
			{
				this.OnMouseClick2(e);
			}
		}

		/// <summary>
		/// Override point for derived classes in place of OnMouseClick, called only for clicks
		/// outside the scrollbars.
		/// </summary>
		protected virtual void OnMouseClick2(MouseEventArgs e)
		{

		}

		protected override void OnMouseDoubleClick(MouseEventArgs e)
		{
			base.OnMouseDoubleClick(e);

			if (!this.IsLocationOnScrollbar(e.Location))
			{
				this.OnMouseDoubleClick2(e);
			}
		}

		protected virtual void OnMouseDoubleClick2(MouseEventArgs e)
		{

		}

		protected override void OnMouseDown(MouseEventArgs e)
		{
			base.OnMouseDown(e);

			if (!this.IsLocationOnScrollbar(e.Location))
			{
				this.OnMouseDown2(e);
			}
		}

		protected virtual void OnMouseDown2(MouseEventArgs e)
		{

		}

		protected override void OnMouseMove(MouseEventArgs e)
		{
			base.OnMouseMove(e);

			if (!this.IsLocationOnScrollbar(e.Location))
			{
				this.OnMouseMove2(e);
			}
		}

		protected virtual void OnMouseMove2(MouseEventArgs e)
		{

		}

		protected override void OnMouseUp(MouseEventArgs e)
		{
			base.OnMouseUp(e);

			if (!this.IsLocationOnScrollbar(e.Location))
			{
				this.OnMouseUp2(e);
			}
		}

		protected virtual void OnMouseUp2(MouseEventArgs e)
		{

		}

		protected override void OnMouseLeave(EventArgs e)
		{
			base.OnMouseLeave(e);

			// Leaving the control starts the fade-out of both bars, whatever part was hovered.
			this.mVScrollInOutController.AnimateOut();
			this.mHScrollInOutController.AnimateOut();
		}


		private ScrollbarStyle CurrentScrollbarStyle()
		{

			// With a handler attached, each call builds a new ScrollbarStyle from the default and
			// returns whatever style the handlers leave in the event args. Hit tests and painting
			// call this every time, so handlers run on each mouse move and paint.
			if (this.CustomScrollbarStyle != null)
			{
				var ev = new CustomScrollbarStyleEventArgs(new ScrollbarStyle(ThemeScrollControl.DefaultScrollbarStyle));
				this.CustomScrollbarStyle?.Invoke(this, ev);
				return ev.Style;
			}

			return ThemeScrollControl.DefaultScrollbarStyle;
		}

		private ScrollBarType GetActiveScrollbars()
		{
			if (this.mDisposed)
			{
				return ScrollBarType.None;
			}
			// Returns flags for each bar whose fade state is not fully out; a disposed control
			// reports None because the fade controllers are gone.
			return (this.mVScrollInOutController.AnimationState == 0 ? 0 : ScrollBarType.Vertical) |
				(this.mHScrollInOutController.AnimationState == 0 ? 0 : ScrollBarType.Horizontal);
		}

		private Rectangle ComputeVScrollbarBounds(ScrollbarStyle style)
		{
			if (this.mDisposed)
			{
				return Rectangle.Empty;
			}

			// A bar exists only when the behavior is not AlwaysHide and the content overflows the
			// scrollable area along that axis; otherwise the empty rectangle disables both drawing
			// and hit-testing.
			if (this.mVerticalScrollBarBehavior == ScrollBarBehavior.AlwaysHide)
			{
				return Rectangle.Empty;
			}

			if (this.ContentHeight > this.ScrollableRectangle.Height)
			{
				int unit = this.LogicalToDeviceUnits(1);
				int activeWidth = (int)style.ActiveWidth * unit;
				int ghostWidth = (int)style.GhostWidth * unit;
				// The width is interpolated between the ghost and active widths by the fade state.
				// For example, active 12, ghost 4 and state 0.5 give round(8 * 0.5 + 4) = 8
				// pixels, anchored to the client's right edge.
				int scrollbarWidth = (int)Math.Round((activeWidth - ghostWidth) * this.mVScrollInOutController.AnimationState + ghostWidth);

				return new Rectangle(
						(this.ClientRectangle.Right - scrollbarWidth), this.ClientRectangle.Y,
						scrollbarWidth, this.ClientRectangle.Height
						);
			}
			else
			{
				return Rectangle.Empty;
			}
		}

		private Rectangle ComputeHScrollbarBounds(ScrollbarStyle style)
		{
			if (this.mDisposed)
			{
				return Rectangle.Empty;
			}

			if (this.mHorizontalScrollBarBehavior == ScrollBarBehavior.AlwaysHide)
			{
				return Rectangle.Empty;
			}

			if (this.ContentWidth > this.ScrollableRectangle.Width)
			{
				int unit = this.LogicalToDeviceUnits(1);
				int activeWidth = (int)style.ActiveWidth * unit;
				int ghostWidth = (int)style.GhostWidth * unit;
				// Same interpolation as the vertical bar, giving a height that is anchored to the
				// client's bottom edge and spans the full client width.
				int scrollbarHeight = (int)Math.Round((activeWidth - ghostWidth) * this.mHScrollInOutController.AnimationState + ghostWidth);

				return new Rectangle(
						this.ClientRectangle.Left,
						(this.ClientRectangle.Bottom - scrollbarHeight),
						this.ClientRectangle.Width,
						scrollbarHeight
						);
			}
			else
			{
				return Rectangle.Empty;
			}
		}

		private ScrollbarLayout ComputeVScrollbarLayout(ScrollbarStyle style)
		{
			var v = new ScrollbarLayout();

			if (this.mDisposed)
			{
				return v;
			}

			// The layout captures ScrollableRectangle and the content height once, so the thumb
			// maths below uses one consistent set of sizes.
			v.ScrollableRect = this.ScrollableRectangle;
			v.ContenSize = this.ContentHeight;

			v.Bounds = this.ComputeVScrollbarBounds(style);
			if (!v.Bounds.IsEmpty)
			{
				int unit = this.LogicalToDeviceUnits(1);
				int collapsedWidth = (int)style.ActiveWidth * unit;
				// The channel always uses the full active width, while Bounds follows the animated
				// width; buttons and thumb are laid out inside the full-width channel.
				v.Channel = new Rectangle(
						this.ClientRectangle.Right - collapsedWidth, this.ClientRectangle.Top,
						collapsedWidth, this.ClientRectangle.Height
						);

				// Buttons are square at the active width but shrink to half the bar height on very
				// short controls, so the two buttons never overlap.
				int buttonHeight = Math.Min(collapsedWidth, v.Bounds.Height / 2);
				v.RevButton = new Rectangle(
								v.Channel.Left, 0,
								collapsedWidth, buttonHeight
								);
				v.FwdButton = new Rectangle(
								v.Channel.Left, v.Bounds.Height - buttonHeight,
								collapsedWidth, buttonHeight
								);

				int usableChannel = v.Bounds.Height - buttonHeight - buttonHeight;
				int thumbHeight = 0;
				if (v.ContenSize > 0)
				{
					// The thumb length is proportional to the visible share of the content. With a
					// 400 pixel bar, 12 pixel buttons, a 400 pixel scrollable height and 2000 of
					// content: usable 376, thumb 376 * 400 / 2000 = 75.
					thumbHeight = (usableChannel * v.ScrollableRect.Height) / v.ContenSize;
				}
				// The thumb never gets shorter than the bar width, so it stays grabbable on very
				// long content.
				thumbHeight = Math.Max(collapsedWidth, thumbHeight);

				// When even the minimum thumb does not fit between the buttons, the thumb and both
				// channels are left empty and only the arrow buttons remain usable.
				if (thumbHeight > usableChannel)
				{
					v.Thumb = Rectangle.Empty;
					v.RevChannel = Rectangle.Empty;
					v.FwdChannel = Rectangle.Empty;
				}
				else
				{
					int update = v.ContenSize - v.ScrollableRect.Height;
					int usablePath = usableChannel - thumbHeight;

					int top = 0;
					if (update > 0)
					{
						// The thumb top maps the position linearly onto the free track after the
						// top button. Continuing the example: free path 376 - 75 = 301, range
						// 1600, position 800 gives top 12 + (int)(301 * 0.5) = 162.
						top = buttonHeight + (int)(usablePath * ((double)this.mVScrollPosition / update));
					}

					v.Thumb = new Rectangle(
									 v.Bounds.Left,
									 top,
									 collapsedWidth,
									 thumbHeight
									 );

					// The gaps above and below the thumb become the page-up and page-down
					// channels; a thumb touching a button leaves that channel empty.
					if (v.Thumb.Y > v.RevButton.Bottom)
					{
						v.RevChannel = new Rectangle(
												v.Channel.Left,
												v.RevButton.Bottom,
												collapsedWidth,
												v.Thumb.Y - v.RevButton.Bottom
												);
					}

					if (v.Thumb.Bottom < v.FwdButton.Y)
					{
						v.FwdChannel = new Rectangle(
												v.Channel.Left,
												v.Thumb.Bottom,
												collapsedWidth,
												v.FwdButton.Y
												);
					}
				}
			}

			return v;
		}

		private ScrollbarLayout ComputeHScrollbarLayout(ScrollbarStyle style)
		{
			var h = new ScrollbarLayout();

			if (this.mDisposed)
			{
				return h;
			}

			h.ScrollableRect = this.ScrollableRectangle;
			h.ContenSize = this.ContentWidth;

			h.Bounds = this.ComputeHScrollbarBounds(style);
			if (!h.Bounds.IsEmpty)
			{
				int unit = this.LogicalToDeviceUnits(1);
				// The horizontal layout mirrors the vertical one, with the channel spanning the
				// client width along the bottom edge.
				int collapsedHeight = (int)style.ActiveWidth * unit;
				h.Channel = new Rectangle(
						this.ClientRectangle.Left,
						this.ClientRectangle.Bottom - collapsedHeight,
						this.ClientRectangle.Width,
						collapsedHeight
						);

				// Buttons are square at the active height, limited to half the bar width so the
				// two never overlap.
				int buttonWidth = Math.Min(collapsedHeight, h.Bounds.Width / 2);
				h.RevButton = new Rectangle(
								0,
								h.Channel.Bottom - collapsedHeight,
								buttonWidth,
								collapsedHeight
								);

				h.FwdButton = new Rectangle(
								h.Channel.Right - buttonWidth,
								h.Bounds.Bottom - collapsedHeight,
								buttonWidth,
								collapsedHeight
								);

				int usableChannel = h.Bounds.Width - buttonWidth - buttonWidth;
				// Thumb width is the visible share of the usable track, with no zero guard; a
				// non-empty Bounds means ContentWidth exceeded the scrollable width.
				int thumbWidth = (usableChannel * h.ScrollableRect.Width) / h.ContenSize;
				thumbWidth = Math.Max(collapsedHeight, thumbWidth);

				if (thumbWidth > usableChannel)
				{
					h.Thumb = Rectangle.Empty;
					h.RevChannel = Rectangle.Empty;
					h.FwdChannel = Rectangle.Empty;
				}
				else
				{
					int update = h.ContenSize - h.ScrollableRect.Width;
					int usablePath = usableChannel - thumbWidth;
					// Maps the horizontal position linearly onto the track after the left button,
					// in the same way as the vertical thumb.
					int left = buttonWidth + (int)(usablePath * ((double)this.mHScrollPosition / update));
					h.Thumb = new Rectangle(
									left,
									h.Bounds.Top,
									thumbWidth,
									collapsedHeight
									);

					// Gaps left and right of the thumb become the page-left and page-right
					// channels and span the full bar height.
					if (h.Thumb.Left > h.RevButton.Right)
					{
						h.RevChannel = new Rectangle(
												h.RevButton.Left,
												h.Channel.Y,
												h.Thumb.Left - h.RevButton.Right,
												h.Bounds.Height
												);
					}

					if (h.Thumb.Right < h.FwdButton.Left)
					{
						h.FwdChannel = new Rectangle(
												h.Thumb.Right,
												h.Channel.Y,
												h.FwdButton.Left - h.Thumb.Right,
												h.Bounds.Height
												);
					}
				}
			}

			return h;
		}

		private MouseArea GetMouseArea(Point loc)
		{
			// The two bars overlap in the bottom-right corner, so the one tested first wins there.
			// The horizontal bar goes first when it is faded in and its content overflows;
			// otherwise the vertical bar does.
			if (this.mHScrollInOutController.AnimationState != 0 && this.ContentWidth > this.ScrollableRectangle.Width)
			{
				var a = this.GetHMouseArea(loc);
				if (a.IsEmpty)
				{
					return this.GetVMouseArea(loc);
				}
				else
				{
					return a;
				}
			}
			else
			{
				var a = this.GetVMouseArea(loc);
				if (a.IsEmpty)
				{
					return this.GetHMouseArea(loc);
				}
				else
				{
					return a;
				}
			}
		}

		private MouseArea GetVMouseArea(Point loc)
		{
			ScrollbarStyle style = this.CurrentScrollbarStyle();
			// The bounds check rejects points off the bar before building the full layout. Thumb
			// is tested before the buttons and channels, so the thumb wins where parts touch.
			if (this.ComputeVScrollbarBounds(style).Contains(loc))
			{
				var v = this.ComputeVScrollbarLayout(style);
				if (v.Bounds.Contains(loc))
				{
					if (v.Thumb.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Vertical, MouseAreaType.VThumb, v.Thumb);
					}
					else if (v.RevButton.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Vertical, MouseAreaType.UpArrow, v.RevButton);
					}
					else if (v.FwdButton.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Vertical, MouseAreaType.DownArrow, v.FwdButton);
					}
					else if (v.RevChannel.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Vertical, MouseAreaType.UpChannel, v.RevChannel);
					}
					else if (v.FwdChannel.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Vertical, MouseAreaType.DownChannel, v.FwdChannel);
					}
				}
			}
			return MouseArea.Empty;
		}

		private MouseArea GetHMouseArea(Point loc)
		{
			ScrollbarStyle style = this.CurrentScrollbarStyle();
			if (this.ComputeHScrollbarBounds(style).Contains(loc))
			{
				var h = this.ComputeHScrollbarLayout(style);
				if (h.Bounds.Contains(loc))
				{
					if (h.Thumb.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Horizontal, MouseAreaType.HThumb, h.Thumb);
					}
					else if (h.RevButton.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Horizontal, MouseAreaType.LeftArrow, h.RevButton);
					}
					else if (h.FwdButton.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Horizontal, MouseAreaType.RightArrow, h.FwdButton);
					}
					else if (h.RevChannel.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Horizontal, MouseAreaType.LeftChannel, h.RevChannel);
					}
					else if (h.FwdChannel.Contains(loc))
					{
						return new MouseArea(ScrollBarType.Horizontal, MouseAreaType.RightChannel, h.FwdChannel);
					}
				}
			}
			return MouseArea.Empty;
		}

		protected void PaintScrollbars(Graphics g, GraphicsCache gc)
		{
			// Both layouts are computed up front from one style; each bar is then drawn only when
			// its bounds are non-empty, inside its own saved graphics state.
			ScrollbarStyle style = this.CurrentScrollbarStyle();

			var v = this.ComputeVScrollbarLayout(style);
			var h = this.ComputeHScrollbarLayout(style);

			if (!v.Bounds.IsEmpty)
			{
				var vtrans = this.mVScrollInOutController.AnimationState;

				// Channel and thumb opacity follow the fade state. For example, ActiveAlpha 200,
				// GhostAlpha 50 and state 0.5 give ceil(150 * 0.5 + 50) = 125.
				int vChannelAlpha = (int)Math.Ceiling((style.ActiveAlpha - style.GhostAlpha) * vtrans + style.GhostAlpha);
				int vThumbAlpha = (int)Math.Ceiling((style.ThumbActiveAlpha - style.ThumbGhostAlpha) * vtrans + style.ThumbGhostAlpha);

				// Save and Restore undo the interpolation mode change for the caller. The catch
				// traces errors so a failure in one bar still lets the other bar be drawn.
				var state = g.Save();
				try
				{
					g.InterpolationMode = InterpolationMode.NearestNeighbor;

					if (vtrans > 0)
					{
						// The channel background and arrows are drawn only while the bar is at
						// least partly faded in; a fully ghosted bar shows just its thumb.
						g.FillRectangle(gc.GetAlphaBrush(style.ChannelBackcolor, vChannelAlpha), v.Channel);
					}

					// The thumb colour prefers the pressed state over hover, so a dragged thumb
					// keeps its pressed colour even when the cursor leaves it.
					if (!v.Thumb.IsEmpty)
					{
						var color = style.ThumbBackcolor;
						if (this.mMouseDownArea.Area == MouseAreaType.VThumb)
						{
							color = style.ThumbDownBackcolor;
						}
						else if (this.mMouseOverArea.Area == MouseAreaType.VThumb)
						{
							color = style.ThumbOverBackcolor;
						}

						// The drawn thumb is inset by ThumbBorderWidth on each side, keeping the
						// same right edge gap as the border width.
						int width = v.Thumb.Width - (2 * style.ThumbBorderWidth);
						int offset = style.ThumbBorderWidth;
						var thumbrect = new Rectangle(
										v.Thumb.Right - offset - width,
										v.Thumb.Y,
										width,
										v.Thumb.Height
										);

						g.FillRectangle(gc.GetAlphaBrush(color, vThumbAlpha), thumbrect);
					}

					if (vtrans > 0)
					{
						int width = v.Thumb.Width - (2 * style.ThumbBorderWidth);
						// Arrow glyphs are 80 percent of the thumb's drawable width, square, and
						// centred in their button rectangles.
						int arrowWidth = (int)(width * 0.8f);
						var arrowRect = new Rectangle(0, 0, arrowWidth, arrowWidth);

						var color = style.ArrowForecolor;
						if (this.mMouseDownArea.Area == MouseAreaType.UpArrow)
						{
							color = style.ArrowDownForecolor;
						}
						else if (this.mMouseOverArea.Area == MouseAreaType.UpArrow)
						{
							color = style.ArrowOverForecolor;
						}

						// Arrows use the channel alpha rather than the thumb alpha, so they fade
						// together with the channel.
						color = Color.FromArgb(vChannelAlpha, color);

						DrawingUtil.DrawArrowUp(
							g,
							gc,
							DrawingUtil.CenterRect(arrowRect, v.RevButton),
							color
						);

						var color2 = style.ArrowForecolor;
						if (this.mMouseDownArea.Area == MouseAreaType.DownArrow)
						{
							color2 = style.ArrowDownForecolor;
						}
						else if (this.mMouseOverArea.Area == MouseAreaType.DownArrow)
						{
							color2 = style.ArrowOverForecolor;
						}

						color2 = Color.FromArgb(vChannelAlpha, color2);

						DrawingUtil.DrawArrowDown(
							g,
							gc,
							DrawingUtil.CenterRect(arrowRect, v.FwdButton),
							color2
						);
					}
				}
				catch (Exception ex)
				{
					// Errors are traced and swallowed so painting never throws out of
					// PaintScrollbars; the finally block still restores the graphics state.
					Tracing.ErrorTrace(@"ThemeScrollControll.PaintScrollbars(), Error: {0}", ex);
				}
				finally
				{
					g.Restore(state);
				}
			}

			if (!h.Bounds.IsEmpty)
			{
				var htrans = this.mHScrollInOutController.AnimationState;

				int hChannelAlpha = (int)Math.Ceiling((style.ActiveAlpha - style.GhostAlpha) * htrans + style.GhostAlpha);
				int hThumbAlpha = (int)Math.Ceiling((style.ThumbActiveAlpha - style.ThumbGhostAlpha) * htrans + style.ThumbGhostAlpha);

				var state = g.Save();
				try
				{
					g.InterpolationMode = InterpolationMode.NearestNeighbor;

					if (htrans > 0)
					{
						// The horizontal channel background fills the animated bar bounds rather
						// than the full-height channel rectangle.
						g.FillRectangle(gc.GetAlphaBrush(style.ChannelBackcolor, hChannelAlpha), h.Bounds);
					}

					if (!h.Thumb.IsEmpty)
					{
						var color = style.ThumbBackcolor;
						if (this.mMouseDownArea.Area == MouseAreaType.HThumb)
						{
							color = style.ThumbDownBackcolor;
						}
						else if (this.mMouseOverArea.Area == MouseAreaType.HThumb)
						{
							color = style.ThumbOverBackcolor;
						}

						// The thumb is inset vertically by ThumbBorderWidth, keeping the same
						// bottom gap as the border width.
						int width = h.Thumb.Height - (2 * style.ThumbBorderWidth);
						int offset = style.ThumbBorderWidth;
						var thumbrect = new Rectangle(
										h.Thumb.X,
										h.Thumb.Bottom - offset - width,
										h.Thumb.Width,
										width
										);

						g.FillRectangle(gc.GetAlphaBrush(color, hThumbAlpha), thumbrect);
					}

					if (htrans > 0)
					{
						int width = h.Thumb.Height - (2 * style.ThumbBorderWidth);
						int arrowWidth = (int)(width * 0.8f);

						var arrowRect = new Rectangle(0, 0, arrowWidth, arrowWidth);

						var color = style.ArrowForecolor;
						if (this.mMouseDownArea.Area == MouseAreaType.LeftArrow)
						{
							color = style.ArrowDownForecolor;
						}
						else if (this.mMouseOverArea.Area == MouseAreaType.LeftArrow)
						{
							color = style.ArrowOverForecolor;
						}

						color = Color.FromArgb(hChannelAlpha, color);

						DrawingUtil.DrawArrowLeft(
							g,
							gc,
							DrawingUtil.CenterRect(arrowRect, h.RevButton),
							color
						);

						var color2 = style.ArrowForecolor;
						if (this.mMouseDownArea.Area == MouseAreaType.RightArrow)
						{
							color2 = style.ArrowDownForecolor;
						}
						else if (this.mMouseOverArea.Area == MouseAreaType.RightArrow)
						{
							color2 = style.ArrowOverForecolor;
						}

						color2 = Color.FromArgb(hChannelAlpha, color2);

						DrawingUtil.DrawArrowRight(
							g,
							gc,
							DrawingUtil.CenterRect(arrowRect, h.FwdButton),
							color2
						);
					}
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace(@"ThemeScrollControll.PaintScrollbars(), Error: {0}", ex);
				}
				finally
				{
					g.Restore(state);
				}
			}

		}

		protected override void WndProc(ref Message m)
		{
			// Raw messages are handled before base.WndProc and only once a window handle exists.
			// The base still runs afterwards, so the usual mouse events fire too and are filtered
			// by the OnMouse overrides.
			if (this.IsHandleCreated)
			{
				switch (m.Msg)
				{
					case WM_MOUSEWHEEL:
						this.ProcessMouseWheel(ref m);
						break;
					case WM_LBUTTONDOWN:
					case WM_LBUTTONDBLCLK:
						this.ProcessLButtonDown(ref m);
						break;
					case WM_MOUSEMOVE:
						this.ProcessMouseMove(ref m);
						break;
					case WM_LBUTTONUP:
						this.ProcessLButtonUp(ref m);
						break;
				}
			}
			base.WndProc(ref m);
		}

		private void ProcessMouseWheel(ref Message m)
		{
			if (this.mDisposed)
			{
				return;
			}

			// On 64-bit, the shift pair keeps only the low 32 bits of wParam and sign-extends
			// them, giving the same value as the 32-bit cast.
			int lw = IntPtr.Size == 8 ? (int)((long)m.WParam << 32 >> 32) : (int)m.WParam;

			if (m.Msg == WM_MOUSEWHEEL)
			{
				// Bit 8 of the low word sends the wheel to horizontal scrolling, and bit 4
				// switches the step from a line to a page.
				bool shift = ((int)WinAPI.Util.LoWord(lw) & 8) != 0;
				bool ctrl = ((int)WinAPI.Util.LoWord(lw) & 4) != 0;

				// A negative high word scrolls forward, toward the bottom or right; zero or
				// positive scrolls in reverse.
				if ((int)WinAPI.Util.HiWord(lw) < 0) // fwd
				{
					if (shift)
					{
						this.ScrollHorizontal(ctrl ? ScrollDistance.Page : ScrollDistance.Line, ScrollDirection.Forward);
					}
					else
					{
						this.ScrollVertical(ctrl ? ScrollDistance.Page : ScrollDistance.Line, ScrollDirection.Forward, true);
					}
				}
				else // rev
				{
					if (shift)
					{
						this.ScrollHorizontal(ctrl ? ScrollDistance.Page : ScrollDistance.Line, ScrollDirection.Reverse);
					}
					else
					{
						this.ScrollVertical(ctrl ? ScrollDistance.Page : ScrollDistance.Line, ScrollDirection.Reverse, true);
					}
				}
			}
		}

		private void ProcessLButtonDown(ref Message m)
		{
			if (this.mDisposed)
			{
				return;
			}

			// The hover area is refreshed from the press location so painting matches the part
			// that was actually pressed.
			var loc = this.GetMousePosition(m.LParam);
			var ma = this.GetMouseArea(loc);

			this.mMouseOverArea = ma;

			switch (ma.Area)
			{
				case MouseAreaType.UpArrow:
					// Arrow and channel presses hand the repeat controller the hit rectangle, a
					// function reading the cursor in client coordinates, and the scroll step to
					// run. Vertical steps pass false, so arrow buttons move by one line, not
					// WheelScrollRows.
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollVertical(ScrollDistance.Line, ScrollDirection.Reverse, false)
														  );
					break;

				case MouseAreaType.UpChannel:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollVertical(ScrollDistance.Page, ScrollDirection.Reverse, false)
														  );
					break;

				case MouseAreaType.VThumb:
					// A thumb press records the anchor point and starting position;
					// ProcessMouseMove measures the drag relative to these.
					this.mVThumbDragStartPt = loc;
					this.mVThumbDragStartScrollPos = this.mVScrollPosition;
					break;

				case MouseAreaType.DownChannel:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollVertical(ScrollDistance.Page, ScrollDirection.Forward, false)
														  );
					break;

				case MouseAreaType.DownArrow:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollVertical(ScrollDistance.Line, ScrollDirection.Forward, false)
														  );
					break;

				case MouseAreaType.LeftArrow:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollHorizontal(ScrollDistance.Line, ScrollDirection.Reverse)
														  );
					break;

				case MouseAreaType.LeftChannel:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollHorizontal(ScrollDistance.Page, ScrollDirection.Reverse)
														  );
					break;

				case MouseAreaType.HThumb:
					this.mHThumbDragStartPt = loc;
					this.mHThumbDragStartScrollPos = this.mHScrollPosition;
					break;

				case MouseAreaType.RightChannel:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollHorizontal(ScrollDistance.Page, ScrollDirection.Forward)
														  );
					break;

				case MouseAreaType.RightArrow:
					this.moMouseDownScrollController.Start(ma.Rect, () => this.PointToClient(Cursor.Position),
																	() => this.ScrollHorizontal(ScrollDistance.Line, ScrollDirection.Forward)
														  );
					break;
			}

			// Stored after the switch; a press outside both bars stores an empty area, which
			// leaves MouseScrolling false and lets later moves update hover and fades.
			this.mMouseDownArea = ma;

			if (ma.Area != MouseAreaType.None)
			{
				this.Invalidate();
			}
		}

		private void ProcessLButtonUp(ref Message m)
		{
			if (this.mDisposed)
			{
				return;
			}

			// Only releases that end a scrollbar press are handled, so plain client clicks leave
			// scrollbar state untouched.
			if (this.mMouseDownArea.Area != MouseAreaType.None)
			{
				var loc = this.GetMousePosition(m.LParam);

				// Stops any repeat scrolling before the state is cleared, so no further scroll
				// steps follow the release.
				this.moMouseDownScrollController.Stop();

				var ma = this.GetMouseArea(loc);

				this.mMouseOverArea = ma;

				// Clearing both drag anchors ends thumb dragging; ProcessMouseMove treats
				// Point.Empty as no drag in progress.
				this.mMouseDownArea = MouseArea.Empty;
				this.mVThumbDragStartPt = Point.Empty;
				this.mHThumbDragStartPt = Point.Empty;

				this.Invalidate();
			}
		}

		private void ProcessMouseMove(ref Message m)
		{
			if (this.mDisposed)
			{
				return;
			}

			ScrollbarStyle style = this.CurrentScrollbarStyle();

			var loc = this.GetMousePosition(m.LParam);

			// Point.Empty serves as the no-drag marker, so dragging runs only while an anchor
			// other than (0,0) is recorded.
			if (this.mMouseDownArea.Area == MouseAreaType.VThumb && !this.mVThumbDragStartPt.IsEmpty)
			{
				var v = this.ComputeVScrollbarLayout(style);

				// Cursor travel is scaled by content range over free track length. With the
				// example layout, 388 - 75 - 12 = 301 free pixels and a range of 1600, a 30 pixel
				// drag adds (int)(30 * 1600 / 301.0) = 159.
				double channelLength = v.FwdButton.Top - v.Thumb.Height - v.RevButton.Bottom;
				double scrollableFraction = v.ContenSize - v.ScrollableRect.Height;
				// Working from the press anchor and start position instead of the last move keeps
				// rounding errors from building up during a long drag.
				double scrollUnits = ((loc.Y - this.mVThumbDragStartPt.Y) * scrollableFraction) / channelLength;

				int startScrollPos = this.mVScrollPosition;

				this.mVScrollPosition = this.mVThumbDragStartScrollPos + (int)scrollUnits;
				this.mVScrollPosition = Math.Max(0, this.mVScrollPosition);
				// The result is clamped to the content range taken from this layout, so dragging
				// past either end pins the position.
				this.mVScrollPosition = Math.Min(v.ContenSize - v.ScrollableRect.Height, this.mVScrollPosition);

				// The derived class is notified here on every drag move, and again below when the
				// position changed.
				this.OnScrollPositionUpdated();

				if (startScrollPos != this.mVScrollPosition)
				{
					this.OnScrollPositionUpdated();
					this.Invalidate();
				}

				return;
			}

			if (this.mMouseDownArea.Area == MouseAreaType.HThumb && !this.mHThumbDragStartPt.IsEmpty)
			{
				var h = this.ComputeHScrollbarLayout(style);

				double channelLength = h.FwdButton.Left - h.Thumb.Width - h.RevButton.Right;
				double scrollableFraction = h.ContenSize - h.ScrollableRect.Width;
				double scrollUnits = ((loc.X - this.mHThumbDragStartPt.X) * scrollableFraction) / channelLength;

				int startScrollPos = this.mHScrollPosition;

				this.mHScrollPosition = this.mHThumbDragStartScrollPos + (int)scrollUnits;
				this.mHScrollPosition = Math.Max(0, this.mHScrollPosition);
				this.mHScrollPosition = Math.Min(h.ContenSize - h.ScrollableRect.Width, this.mHScrollPosition);

				if (startScrollPos != this.mHScrollPosition)
				{
					this.OnScrollPositionUpdated();
					this.Invalidate();
				}

				return;
			}

			// Hover and fade handling below runs only when no thumb drag returned early.
			var ma = this.GetMouseArea(loc);

			// Fades change only while no scrollbar part is pressed, so a bar stays faded in for
			// the whole of a press on it.
			if (this.mMouseDownArea.Area == MouseAreaType.None)
			{
				// The checks follow GetMouseArea's priority: hovering one bar fades it in and the
				// other out, and leaving both fades both out.
				if (this.mHScrollInOutController.AnimationState != 0 && this.ContentWidth > this.ScrollableRectangle.Width)
				{
					if (this.ComputeHScrollbarBounds(style).Contains(loc))
					{
						this.mHScrollInOutController.AnimateIn();
						this.mVScrollInOutController.AnimateOut();
					}
					else
					{
						this.mHScrollInOutController.AnimateOut();

						if (this.ComputeVScrollbarBounds(style).Contains(loc))
						{
							this.mVScrollInOutController.AnimateIn();
						}
						else
						{
							this.mVScrollInOutController.AnimateOut();
						}
					}
				}
				else
				{
					if (this.ComputeVScrollbarBounds(style).Contains(loc))
					{
						this.mVScrollInOutController.AnimateIn();
						this.mHScrollInOutController.AnimateOut();
					}
					else
					{
						this.mVScrollInOutController.AnimateOut();

						if (this.ComputeHScrollbarBounds(style).Contains(loc))
						{
							this.mHScrollInOutController.AnimateIn();
						}
						else
						{
							this.mHScrollInOutController.AnimateOut();
						}
					}
				}
			}

			// Invalidates only when the hovered part changes, avoiding a repaint on every mouse
			// move within one part.
			if (!this.mMouseOverArea.Area.Equals(ma.Area))
			{
				this.mMouseOverArea = ma;
				this.Invalidate();
			}
		}

		private Point GetMousePosition(IntPtr _xy)
		{
			uint xy;
			// Only the low 32 bits of lParam are used on both pointer sizes.
			if (IntPtr.Size == 8)
			{
				xy = (uint)_xy.ToInt64();
			}
			else
			{
				xy = (uint)_xy.ToInt32();
			}

			// The low and high words are read as signed 16-bit values, so coordinates left of or
			// above the client area come out negative.
			var x = (Int16)xy;
			var y = (Int16)(xy >> 16);

			return new Point(x, y);
		}

		protected override void OnSizeChanged(EventArgs e)
		{
			base.OnSizeChanged(e);

			// Keeps the content's end anchored when the view grows past it. For example, content
			// 1000, height 300 to 400, position 650: 1000 - 650 = 350 < 400, so 650 + 100 = 750,
			// clamped to 1000 - 400 = 600.
			if (!this.IndexMode)
			{
				int widthDiff = this.ClientSize.Width - this.miLastWidth;
				int heightDiff = this.ClientSize.Height - this.miLastHeight;

				int maxXScroll = this.ContentWidth - this.ClientSize.Width;
				int maxYScroll = this.ContentHeight - this.ClientSize.Height;

				// The adjustment runs only when a gap past the content's end would otherwise show;
				// it uses ClientSize, not ScrollableRectangle.
				if (this.ContentWidth - this.mHScrollPosition < this.ClientSize.Width)
				{
					this.mHScrollPosition += widthDiff;
					this.mHScrollPosition = Math.Min(this.mHScrollPosition, maxXScroll);
					this.mHScrollPosition = Math.Max(this.mHScrollPosition, 0);
				}

				if (this.ContentHeight - this.mVScrollPosition < this.ClientSize.Height)
				{
					this.mVScrollPosition += heightDiff;
					this.mVScrollPosition = Math.Min(this.mVScrollPosition, maxYScroll);
					this.mVScrollPosition = Math.Max(this.mVScrollPosition, 0);
				}

				// The sizes seen here are the baseline for the next size change, so the first
				// change after creation measures from 0.
				this.miLastWidth = this.ClientSize.Width;
				this.miLastHeight = this.ClientSize.Height;
			}
		}

		private void ScrollVertical(ScrollDistance dist, ScrollDirection dir, Boolean wheelScroll)
		{
			int delta = 0;

			if (dist == ScrollDistance.Page)
			{
				delta = this.GetVScrollPageDelta(dir);
			}
			else
			{
				// Wheel scrolls ask for WheelScrollRows lines; arrow buttons and
				// ScrollVerticalLine ask for one.
				delta = this.GetVScrollLineDelta(dir, wheelScroll ? this.mWheelScrollRows : 1);
			}

			this.ScrollVertical(delta, dir);
		}

		private void ScrollVertical(int dist, ScrollDirection dir)
		{
			if (this.ContentHeight > this.ScrollableRectangle.Height)
			{
				// The step is multiplied by the direction's integer value, then clamped to 0
				// through the content range.
				int pos = this.mVScrollPosition + (dist * (int)dir);
				pos = Math.Max(0, pos);
				pos = Math.Min(this.ContentHeight - this.ScrollableRectangle.Height, pos);

				// An unchanged clamped position returns without notifying, so repeat scrolling at
				// a limit causes no redundant updates.
				if (pos == this.mVScrollPosition)
				{
					return;
				}

				this.mVScrollPosition = pos;

				this.OnScrollPositionUpdated();
			}
			else
			{
				// With no overflow the position is forced to 0, and the derived class is notified
				// only if it was not already 0.
				if (this.mVScrollPosition != 0)
				{
					this.mVScrollPosition = 0;
					this.OnScrollPositionUpdated();
				}
			}
		}

		private void ScrollHorizontal(ScrollDistance dist, ScrollDirection dir)
		{
			int delta = 0;

			if (dist == ScrollDistance.Page)
			{
				delta = this.GetHScrollPageDelta(dir);
			}
			else
			{
				delta = this.GetHScrollLineDelta(dir);
			}

			this.ScrollHorizontal(delta, dir);
		}

		private void ScrollHorizontal(int dist, ScrollDirection dir)
		{
			if (this.ContentWidth > this.ScrollableRectangle.Width)
			{
				// Same signed step and clamping as the vertical path, against the horizontal
				// content range.
				int pos = this.mHScrollPosition + (dist * (int)dir);
				pos = Math.Max(0, pos);
				pos = Math.Min(this.ContentWidth - this.ScrollableRectangle.Width, pos);

				if (pos == this.mHScrollPosition)
				{
					return;
				}

				this.mHScrollPosition = pos;

				this.OnScrollPositionUpdated();
			}
			else
			{
				if (this.mHScrollPosition != 0)
				{
					this.mHScrollPosition = 0;
					this.OnScrollPositionUpdated();
				}
			}
		}

		public void ScrollHorizontalTo(int position)
		{
			// Clamps into 0 through HorizontalScrollLimit and notifies only on change; the control
			// is not invalidated here, so repainting is left to OnScrollPositionUpdated.
			position = Math.Max(0, position);
			position = Math.Min(this.HorizontalScrollLimit, position);

			if (position == this.HorizontalScrollPosition)
			{
				return;
			}

			this.mHScrollPosition = position;
			this.OnScrollPositionUpdated();
		}

		public void ScrollHorizontalBy(int amount, ScrollDirection direction)
		{
			// Moves by a raw amount in position units, skipping the derived line and page delta
			// calculations.
			this.ScrollHorizontal(amount, direction);
		}

		public void ScrollHorizontalLine(ScrollDirection direction)
		{
			this.ScrollHorizontal(ScrollDistance.Line, direction);
		}

		public void ScrollHorizontalPage(ScrollDirection direction)
		{
			this.ScrollHorizontal(ScrollDistance.Page, direction);
		}

		public Boolean GetHorizontalScrollable()
		{
			return this.ContentWidth > this.ScrollableRectangle.Width;
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int HorizontalScrollLimit
		{
			get
			{
				// The maximum horizontal position; 0 when the content fits, so clamping against it
				// pins the position to 0.
				if (this.ContentWidth > this.ScrollableRectangle.Width)
				{
					return this.ContentWidth - this.ScrollableRectangle.Width;
				}

				return 0;
			}
		}

		public Boolean AtHorizontalScrollLimit(ScrollDirection direction)
		{
			if (direction == ScrollDirection.Forward)
			{
				// Forward compares against the limit and Reverse against 0; a position outside
				// that range still counts as at the limit.
				return this.HorizontalScrollPosition >= this.HorizontalScrollLimit;
			}
			else
			{
				return this.HorizontalScrollPosition <= 0;
			}
		}

		public void ScrollVerticalTo(int position)
		{
			// Traces each request with the current position and limit before clamping.
			Tracing.InfoTrace(@"ThemeScrollControll.ScrollVerticalTo(), position: {0}, current: {1}, limit: {2}",
								position,
								this.VerticalScrollPosition,
								this.VerticalScrollLimit);

			position = Math.Max(0, position);
			position = Math.Min(this.VerticalScrollLimit, position);

			if (position == this.VerticalScrollPosition)
			{
				return;
			}

			this.mVScrollPosition = position;
			this.OnScrollPositionUpdated();
		}

		public void ScrollVerticalBy(int amount, ScrollDirection direction)
		{
			this.ScrollVertical(amount, direction);
		}

		public void ScrollVerticalLine(ScrollDirection direction)
		{
			this.ScrollVertical(ScrollDistance.Line, direction, false);
		}

		public void ScrollVerticalPage(ScrollDirection direction)
		{
			this.ScrollVertical(ScrollDistance.Page, direction, false);
		}

		public Boolean GetVerticallScrollable()
		{
			return this.ContentHeight > this.ScrollableRectangle.Height;
		}

		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public int VerticalScrollLimit
		{
			get
			{
				if (this.ContentHeight > this.ScrollableRectangle.Height)
				{
					return this.ContentHeight - this.ScrollableRectangle.Height;
				}

				return 0;
			}
		}

		public Boolean AtVerticalScrollLimit(ScrollDirection direction)
		{
			if (direction == ScrollDirection.Forward)
			{
				return this.VerticalScrollPosition >= this.VerticalScrollLimit;
			}
			else
			{
				return this.VerticalScrollPosition <= 0;
			}
		}

		/// <summary>
		/// Shared by every instance; changing it affects all controls that have no
		/// CustomScrollbarStyle handler, from their next hit test or paint.
		/// </summary>
		[Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public static ScrollbarStyle DefaultScrollbarStyle { get; set; } = new ScrollbarStyle();
		#endregion

		#region Members
		/// <summary>
		/// Rows per wheel notch, kept at 1 or more by the WheelScrollRows setter.
		/// </summary>
		private int mWheelScrollRows = 3;
		private ScrollBarBehavior mHorizontalScrollBarBehavior;
		private ScrollBarBehavior mVerticalScrollBarBehavior;

		/// <summary>
		/// Vertical offset in the same units as ContentHeight, kept between 0 and
		/// VerticalScrollLimit by the scrolling methods.
		/// </summary>
		private int mVScrollPosition;

		private int mVThumbDragStartScrollPos;
		/// <summary>
		/// Where the current vertical thumb drag started; Point.Empty when no drag is active.
		/// </summary>
		private Point mVThumbDragStartPt = Point.Empty;
		private int mHThumbDragStartScrollPos;
		private Point mHThumbDragStartPt = Point.Empty;

		private int mHScrollPosition;

		/// <summary>
		/// Scrollbar part under the last left press; empty when no press is active. It drives thumb
		/// dragging and the pressed colours.
		/// </summary>
		private MouseArea mMouseDownArea = MouseArea.Empty;
		/// <summary>
		/// Scrollbar part last seen under the cursor, used for hover colours and compared on each
		/// move to limit repaints.
		/// </summary>
		private MouseArea mMouseOverArea = MouseArea.Empty;

		//System
		private MouseDownScrollController moMouseDownScrollController;
		/// <summary>
		/// One fade controller per bar. Its state, from 0 when faded out to fully in, drives bar
		/// width, opacity and hit-test priority.
		/// </summary>
		private FadeController mVScrollInOutController;
		private FadeController mHScrollInOutController;
		/// <summary>
		/// Client size recorded at the last size change, used by OnSizeChanged to measure how much
		/// the view grew or shrank.
		/// </summary>
		private int miLastWidth;
		private int miLastHeight;
		/// <summary>
		/// Set by Dispose; methods that use the fade or repeat controllers check it first, since
		/// those are null afterwards.
		/// </summary>
		private Boolean mDisposed;
		#endregion
	}
}
