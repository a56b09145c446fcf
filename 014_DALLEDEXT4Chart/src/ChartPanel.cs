/*
 * Acts as one pane of a trade chart. It lays out value scales, a time scale, the plot area and
 * bid/offer trade margins, paints studies, working orders, fills, market depth and summaries, and
 * routes mouse and keyboard input to scrollers, drawn objects and order handlers. ComputeLayout
 * builds mLayout, and FixLayout can then adjust it. The buffered pass of Paint (unbufferedonly
 * false) paints the scales and studies, then stores a ChartParameters snapshot in mChartParams;
 * the mouse methods do nothing until that snapshot exists. Between MouseDown and MouseUp,
 * mMouseTarget holds whichever handler owns the drag, and later mouse events are forwarded to it.
 * Order handles and fill regions are cleared at the start of every Paint call and collected again
 * during the unbuffered pass.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Orders;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Chart.Studies;
using DALLEDEX.T4Chart.UserObjects;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;
using DrawingUtil = DALLEDEX.T4Chart.Util.DrawingUtil;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// The panel implements IMouseHandler so the owning TradeChart can route captured mouse events
    /// to it via CaptureMouse(this); IConfigurable lets it appear in the configuration UI alongside
    /// its studies and scales.
    /// </summary>
    [Configurable("Panel", "Panel for displaying price bars and studies.")]
    class ChartPanel : IMouseHandler, IConfigurable2, IConfigurable
    {
        /// <summary>
        /// Each instance gets a fresh GUID here; it is returned as ObjectId, used as the id of
        /// ConfigCategory, and written into trace messages so log lines can be tied to one panel.
        /// </summary>
        private string mId;
        /// <summary>
        /// Holds either a freshly generated GUID or the id passed to the second constructor; it can
        /// be replaced later through the ChartId property.
        /// </summary>
        private string mChartId;
        private const int VALUE_SCALE_WIDTH = 50;
        /// <summary>
        /// Vertical margin used when placing the time scale: its top is mHeight minus this margin
        /// minus the scale height.
        /// </summary>
        private const int INTERNAL_MARGIN = 10;
        /// <summary>
        /// Used only in FixLayout, where 9 + 15 + 4 = 28 pixels are removed from the plot width
        /// when trade margins exist; 28 equals twice TRADE_MARGIN_WIDTH.
        /// </summary>
        private const int SCROLLBAR_WIDTH = 9;
        /// <summary>
        /// Width in pixels of each of the two trade columns (bid and offer) placed side by side at
        /// the right edge of the plot, so together they take 28 pixels.
        /// </summary>
        public const int TRADE_MARGIN_WIDTH = 14;

        private TradeChart mChart;
        private BarChartLayout mLayout;
        /// <summary>
        /// The primary study drives value scale 1, the time snapping of the mouse, and most
        /// bar-specific behaviour, which is enabled only when it is a BarStudy.
        /// </summary>
        private IStudy mPrimaryStudy = null;
        /// <summary>
        /// An optional second study with its own value scale (mValueScale2); setting it to null
        /// drops that scale again.
        /// </summary>
        private IStudy mSecondaryStudy = null;
        /// <summary>
        /// Additional studies beyond primary and secondary; each one is painted under or over the
        /// main series according to its DefaultPosition.
        /// </summary>
        private List<IStudy> mStudies = new List<IStudy>();
        /// <summary>
        /// Drawn user objects in paint order, so later entries appear on top; a SelectionRect is
        /// also kept here temporarily during a ctrl-drag selection.
        /// </summary>
        private List<UserObject> mUserObjects = new List<UserObject>();
        private int mWidth = 100;
        private int mHeight = 100;
        private bool mDisplayTimeScale = true;
        private bool mDisplayValueScale = true;
        private bool mShowVerticalGridlines = true;
        private bool mShowHorizontalGridlines = true;
        /// <summary>
        /// Snapshot of layout, scales and scroller parameters taken at the end of each buffered
        /// paint; it stays null until the first such paint, and every mouse method checks it first.
        /// </summary>
        private ChartParameters mChartParams = null;
        /// <summary>
        /// Value scale for the primary study, created by ConfigureValueScales and reused until
        /// ClearValueScales nulls it.
        /// </summary>
        private IValueScale mValueScale1;
        /// <summary>
        /// Value scale for the secondary study; it is null whenever there is no secondary study,
        /// and code then falls back to mValueScale1.
        /// </summary>
        private IValueScale mValueScale2;
        private Color mScaleColor = Color.Black;
        private bool mDisplaySummaries = true;
        private bool mDetailedSummaries = true;
        /// <summary>
        /// When non-null, this point is used as the start anchor of a newly drawn object and is
        /// painted as a marker with labels; moving the mouse over the plot area resets it to null.
        /// </summary>
        private AnchorPoint mToolMarkerPoint = null;
        /// <summary>
        /// Rebuilt on every paint: cleared at the start of Paint and passed to OrderPaintArgs
        /// during the unbuffered pass, then searched newest-first by GetOrderDetailAtPosition.
        /// </summary>
        private readonly List<OrderHandle> mOrderHandles = new List<OrderHandle>();
        /// <summary>
        /// Cleared together with the order handles on every paint and passed into the same
        /// OrderPaintArgs, so it always reflects only the most recent unbuffered pass.
        /// </summary>
        private readonly List<IObjectRegion<Fill>> mFillRegions = new List<IObjectRegion<Fill>>();
        /// <summary>
        /// The working-order price level under the pointer; Paint re-reads it from the current
        /// working orders and drops it if the level has gone.
        /// </summary>
        private PriceDetail mHighlightedOrder = null;
        /// <summary>
        /// Which handle of the highlighted order the pointer is over; it is passed to the painter
        /// so that handle is drawn highlighted.
        /// </summary>
        private OrderHandle.HandleType mHighlightedOrderDetailType = OrderHandle.HandleType.None;
        /// <summary>
        /// Countdown summary shown while a market mode change is pending; it is painted only in the
        /// trade-margin part of the unbuffered pass.
        /// </summary>
        private Summary mMarketModeSummary = null;
        /// <summary>
        /// Price/time point under the cursor, used for crosshair value labels, for horizontal
        /// crosshairs and as the value handed to study summaries.
        /// </summary>
        private DataPoint mMouseTrackPoint = null;
        /// <summary>
        /// The handler that owns the current mouse gesture (scroller, proxy, drawn object,
        /// selection, order drag or pull); while set, moves and presses go to it instead of normal
        /// hit testing.
        /// </summary>
        private IMouseHandler mMouseTarget = null;
        /// <summary>
        /// Set while an order is being dragged to a new price; Paint draws that order at the drag
        /// price on top of all other orders.
        /// </summary>
        private DragRevisionDetail mDragRevision = null;
        /// <summary>
        /// Price under the cursor while it hovers a bid or offer margin; a non-null value means
        /// IsSubmitTracking is true, which suppresses the crosshair's vertical line.
        /// </summary>
        private double? mSubmitTrackPrice = null;
        private BuySell mSubmitTrackSide = BuySell.None;
        private UserObjectSelection mSelection = new UserObjectSelection();
        /// <summary>
        /// Replaced as a whole by UpdateDepth and only read by Paint; the volatile keyword makes
        /// the latest reference visible to threads that read the field.
        /// </summary>
        private volatile MarketDepthSnapshot mDepthSnapshot = null;

        public ChartPanel(TradeChart parent)
        {
            // Both the panel id and the chart id are new GUIDs in this overload.
            mChart = parent;
            mId = Guid.NewGuid().ToString();
            mChartId = Guid.NewGuid().ToString();
        }

        public ChartPanel(TradeChart parent, string chartid)
        {
            // Unlike the other constructor, the chart id comes from the caller, so several panels
            // can share one chart id.
            mChart = parent;
            mId = Guid.NewGuid().ToString();
            mChartId = chartid;
        }

        [PropertyConfig("Horizontal Gridlines", "Display or hide horizontal gridlines.")]
        [DefaultValue(true)]
        public bool ShowHorizontalGridlines
        {
            get { return mShowHorizontalGridlines; }
            set { mShowHorizontalGridlines = value; }
        }

        [PropertyConfig("Vertical Gridlines", "Display or hide vertical gridlines.")]
        [DefaultValue(true)]
        public bool ShowVerticalGridlines
        {
            get { return mShowVerticalGridlines; }
            set { mShowVerticalGridlines = value; }
        }

        [PropertyConfig("Show Time Scale", "Display or hide the time scale for this chart.")]
        public bool DisplayTimeScale
        {
            get { return mDisplayTimeScale; }
            set { mDisplayTimeScale = value; }
        }

        [PropertyConfig("Show Price Scale", "Display or hide the price scale for this chart.")]
        [DefaultValue(true)]
        public bool DisplayValueScale
        {
            get { return mDisplayValueScale; }
            set { mDisplayValueScale = value; }
        }

        [PropertyConfig("Show Summaries", "Whether to display study summary values on the chart or not.")]
        [DefaultValue(true)]
        public bool DisplaySummaries
        {
            get { return mDisplaySummaries; }
            set { mDisplaySummaries = value; }
        }

        /// <summary>
        /// Only the primary value scale is exposed here; the secondary scale is reachable only
        /// through GetHitObjects when its region is clicked.
        /// </summary>
        [PropertyConfigAttribute.Recurse(true)]
        public IValueScale ValueScale
        {
            get { return mValueScale1; }
        }

        public string ChartId
        {
            get
            {
                return mChartId;
            }
            set
            {
                mChartId = value;
            }
        }

        public TradeChart Chart
        {
            get { return mChart; }
        }

        public IStudy PrimaryStudy
        {
            get { return mPrimaryStudy; }
            // Assigning a study calls ConfigureValueScales, which creates scale 1 only when none
            // exists, so replacing the primary study keeps the old scale unless ClearValueScales
            // is called first.
            set
            {
                mPrimaryStudy = value;
                ConfigureValueScales();
            }
        }

        public IStudy SecondaryStudy
        {
            get { return mSecondaryStudy; }
            // Setting null makes ConfigureValueScales drop mValueScale2; a non-null study gets a
            // scale from its own CreateValueScale only if no secondary scale exists yet.
            set
            {
                mSecondaryStudy = value;
                ConfigureValueScales();
            }
        }

        public List<IStudy> Studies
        {
            // Builds a new list on every call, in the order primary, secondary, then the extra
            // studies, so changing the result does not affect the panel.
            get
            {
                List<IStudy> s = new List<IStudy>();
                if (mPrimaryStudy != null)
                {
                    s.Add(mPrimaryStudy);
                }
                if (mSecondaryStudy != null)
                {
                    s.Add(mSecondaryStudy);
                }
                s.AddRange(mStudies);
                return s;
            }
        }

        public int Width
        {
            get
            {
                return mWidth;
            }
            // Negative widths are stored as 0; Paint then returns before drawing anything because
            // it skips zero-sized panels.
            set
            {
                mWidth = Math.Max(0, value);
            }
        }

        public int Height
        {
            get
            {
                return mHeight;
            }
            set
            {
                mHeight = Math.Max(0, value);
            }
        }

        public RectangleF BoundingRectangle
        {
            // Reads the current layout, which stays null until ComputeLayout has run once.
            get { return mLayout.BoundingRect; }
        }

        public RectangleF PlotRectangle
        {
            get { return mLayout.PlotAreaRect; }
        }

        public IDataProvider PrimaryDataProvider
        {
            // Returns null both when there is no primary study and when the primary study does not
            // implement IDataProvider, because of the as-cast.
            get
            {
                if (mPrimaryStudy != null)
                {
                    return mPrimaryStudy as IDataProvider;
                }
                return null;
            }
        }

        public void SetDragRevisionPrice(PriceDetail orderPriceDetail, double revisePrice)
        {
            // A non-null detail starts or updates a drag revision drawn at revisePrice; null ends
            // it. In both cases the chart is fully refreshed so the order layer is repainted.
            if (orderPriceDetail != null)
            {
                mDragRevision = new DragRevisionDetail(orderPriceDetail, revisePrice);
                Tracing.Trace("ChartPanel.SetDragRevisionDetail(), [{0}], {1}", mId, mDragRevision);
            }
            else
            {
                mDragRevision = null;
                Tracing.Trace("ChartPanel.SetDragRevisionDetail(), [{0}], <Cleared>", mId);
            }

            Chart.DoRefreshFull();
        }

        /// <summary>
        /// Depth of Market update.
        /// </summary>
        /// <param name="depth"></param>
        public void UpdateDepth(IMarketDepth depth)
        {
            // Missing prices become 0 through GetValueOrDefault before conversion to double; a
            // null depth clears the snapshot, so the margins show no depth bars.
            if (depth != null)
            {
                var rawBids = (from pv in depth.BidPrices select Convert.ToDouble((decimal)pv.Item1.GetValueOrDefault())).ToList();
                var rawOffers = (from pv in depth.OfferPrices select Convert.ToDouble((decimal)pv.Item1.GetValueOrDefault())).ToList();

                // Bids are sorted descending and offers ascending so the best price comes first;
                // for example bids 99.5, 100, 99.75 become 100, 99.75, 99.5.
                rawBids.Sort((a, b) => b.CompareTo(a));
                rawOffers.Sort((a, b) => a.CompareTo(b));
                // The arrays are wrapped in a new snapshot and published with a single reference
                // write, so Paint never sees a half-built set of prices.
                mDepthSnapshot = new MarketDepthSnapshot(rawBids.ToArray(), rawOffers.ToArray());
            }
            else
            {
                mDepthSnapshot = null;
            }
        }

        /// <summary>
        /// The market state change countdown has started. Set the countdown timer details
        /// </summary>
        /// <param name="currentMode"></param>
        /// <param name="newMdoe"></param>
        /// <param name="countDown"></param>
        public void SetMarketModeCountdown(MarketMode currentMode, MarketMode newMdoe, string countDown)
        {            
            // The summary text takes the colour of the upcoming mode while its icon takes the
            // colour of the current mode, so both states are visible in one indicator.
            mMarketModeSummary = new Summary(SummaryIcon.MarketStateIndicator, countDown, mChart.DisplayProperties.GetMarketModeColor(newMdoe), Summary.TextAlignment.Left);
            mMarketModeSummary.IconColor = mChart.DisplayProperties.GetMarketModeColor(currentMode);
        }

        /// <summary>
        /// The market state changed so clear the countdown timer.
        /// </summary>
        public void ClearMarketModeCountdown()
        {
            mMarketModeSummary = null;
        }

        public void OnOrdersUpdated()
        {
            // Nothing happens unless an order drag revision is in progress.
            if (mDragRevision != null)
            {
                var dragHandler = mMouseTarget as OrderDragMouseHandler;
                if (dragHandler != null)
                {
                    // If the price level being dragged no longer has a detail or has zero working
                    // volume, the drag handler is cancelled because the order it was moving no
                    // longer exists.
                    var pwo = mChart.GetWorkingOrders();
                    var detail = pwo.GetPriceDetails(mDragRevision.RevisionPriceDetail.Side,mDragRevision.RevisionPriceDetail.TickPrice);
                    if (detail == null || detail.WorkingVolume == 0)
                    {
                        dragHandler.Cancel();    
                    }
                }
                else
                {
                    // A revision without an active drag handler is stale, so it is simply dropped.
                    mDragRevision = null;
                }
            }
        }

        

        public void KeyDown(KeyEventArgs e)
        {
            // Delete removes every selected user object through DeleteSelected, which also
            // notifies the chart and refreshes it.
            if (e.KeyCode == Keys.Delete)
            {
                DeleteSelected();
            }

            if (e.KeyCode == Keys.Escape)
            {
                // Escape clears the selection and then abandons whatever gesture is in progress.
                ClearSelection();

                // Whichever user object is the current mouse target, either one being drawn or one
                // being dragged, is removed from the panel's object list.
                UserObject uo = mMouseTarget as UserObject;
                if (uo != null)
                {
                    mUserObjects.Remove(uo);
                }

                if (mMouseTarget != null)
                {
                    // The target is cancelled and cleared before the mouse is released so later
                    // mouse events go through normal hit testing again.
                    mMouseTarget.Cancel();
                    mMouseTarget = null;
                }
                mChart.ReleaseMouse();
            }
        }

        public void MouseMove(MouseEventArgs e)
        {
            // Nothing can be hit-tested before the first buffered paint has produced mChartParams.
            if (mChartParams == null)
            {
                return;
            }

            bool ctrlPressed = (Control.ModifierKeys & Keys.Control) == Keys.Control;
            bool shiftPressed = (Control.ModifierKeys & Keys.Shift) == Keys.Shift;
            bool altPressed = (Control.ModifierKeys & Keys.Alt) == Keys.Alt;

            // A left-button drag with Ctrl held and no active gesture starts a rubber-band
            // selection; the rectangle begins at zero size because both corners are the same
            // anchor.
            if (mMouseTarget == null && e.Button == MouseButtons.Left && ctrlPressed)
            {
                // control key was pressed during drag - start selection rectangle.
                AnchorPoint a = GetMouseAnchorPoint(StudyMarket.Primary, e.X, e.Y, false, false);
                AnchorPoint b = a;
                SelectionRect r = new SelectionRect(this, a, b);
                // The rectangle is added to mUserObjects so it is painted like any other object;
                // MouseUp removes it again.
                mUserObjects.Add(r);
                mChart.CaptureMouse(this);
                mMouseTarget = r;
            }

            SelectionRect selRect = mMouseTarget as SelectionRect;

            // While a selection rectangle is being dragged, the selection is rebuilt on every move
            // from the objects currently inside it, so objects leave the selection as the
            // rectangle shrinks.
            if (selRect != null)
            {
                mMouseTarget.MouseMove(e);

                // get list of objects that are now inside the rectangle and set selection.
                UserObject[] objs = selRect.TestObjects(mUserObjects);
                mSelection.Clear();
                foreach (UserObject o in objs)
                {
                    mSelection.AddObject(o);
                }
            }
            else
            if (mMouseTarget != null)
            {
                // Other gestures just forward the move; the paint buffers are reset because
                // scrolling or moving an object changes what the buffered layer shows.
                mMouseTarget.MouseMove(e);
                mChart.ResetPaintBuffers();
            }
            else
            {
                // With no gesture active, the region under the cursor decides what to track, and
                // all tracking state is cleared first so stale prices or highlights do not survive
                // a region change.
                ChartRegion region = mChartParams.GetPointRegion(new PointF(e.X, e.Y));

                mMouseTrackPoint = null;
                mSubmitTrackPrice = null;
                mSubmitTrackSide = BuySell.None;
                mHighlightedOrder = null;

                // Track point snaps to data if the tool that we are using currently snaps
                ChartToolAttribute attr = ChartToolAttribute.GetToolAttribute(mChart.ChartTool);
                // Snapping to bars needs a tool that always snaps and Alt released. Alt flips
                // scale snapping: a tool that never snaps to the scale snaps with Alt held, and
                // one that does snap stops.
                bool snaptodata = attr.SnapToBar == SnapToBar.Always && !altPressed;
                bool snaptoscale = (attr.SnapToScale != SnapToScale.Never) ^ altPressed;

                switch (region)
                {
                    case ChartRegion.PlotArea:
                        mToolMarkerPoint = null;

                        // With the pointer tool an order handle under the cursor takes priority
                        // over the crosshair, and the chart receives a null track point so no
                        // crosshair labels are drawn for it.
                        if (mChart.ChartTool == ChartTool.Pointer)
                        {
                            // Test orders
                            OrderHandle orderDetailPosition = GetOrderDetailAtPosition(e.X, e.Y);
                            if (orderDetailPosition != null && ! orderDetailPosition.Value.IsEmpty)
                            {
                                mHighlightedOrder = orderDetailPosition.Value;
                                mHighlightedOrderDetailType = orderDetailPosition.Type;

                                mChart.OnMouseTrackPointChanged(this, null);
                            }
                            else
                            {
                                // Mouse track point should not snap to the items on the plot until
                                // right click is made
                                mMouseTrackPoint = GetMouseTrackPoint(StudyMarket.Primary, e.X, e.Y, snaptodata, snaptoscale);
                                mChart.OnMouseTrackPointChanged(this, mMouseTrackPoint);

                                // GetUserObjectAtPosition also resets the highlight of objects not
                                // under the cursor, so calling it here clears earlier hover
                                // highlights.
                                UserObject uo = GetUserObjectAtPosition(e.X, e.Y);
                                if (uo != null)
                                {
                                    if (uo.ObjectState == ObjectState.None) // no point adjusting a movement already in progress
                                    {
                                        uo.ObjectState = ObjectState.Highlighted;
                                    }
                                }
                            }
                        }
                        else
                        {
                            // stop the triangle arrows disappearing when a study tool is active
                            // Mouse track point should not snap to the items on the plot until
                            // right click is made
                            mMouseTrackPoint = GetMouseTrackPoint(StudyMarket.Primary, e.X, e.Y, snaptodata, snaptoscale);
                        }

                        break;

                    // Hovering a bid margin tracks a buy price snapped to the price scale;
                    // painting then draws bid-coloured labels and a horizontal line at that price.
                    case ChartRegion.BidSubmitMargin:
                        mSubmitTrackPrice = mChartParams.ValueScale1.PositionValue(e.Y, true);
                        mSubmitTrackSide = BuySell.Buy;
                        break;

                    case ChartRegion.OfferSubmitMargin:
                        mSubmitTrackPrice = mChartParams.ValueScale1.PositionValue(e.Y, true);
                        mSubmitTrackSide = BuySell.Sell;
                        break;
                }

                // Outside the plot area the chart is always told there is no track point, even
                // when a submit price is being tracked in a margin.
                if (region != ChartRegion.PlotArea)
                {
                    mChart.OnMouseTrackPointChanged(this, null);
                }
            }
        }

        public void MouseDown(MouseEventArgs e)
        {
            if (mChartParams == null )
            {
                return;
            }

            // A gesture that is already active receives further presses itself, which lets
            // multi-click drawing tools collect more points.
            if (mMouseTarget != null)
            {
                mMouseTarget.MouseDown(e);
            }
            else
            {
                ChartRegion region = mChartParams.GetPointRegion(new PointF(e.X, e.Y));

                // Any press clears the crosshair tracking before the region handling begins.
                mMouseTrackPoint = null;
                mChart.OnMouseTrackPointChanged(this, null);

                bool ctrlPressed = (Control.ModifierKeys & Keys.Control) == Keys.Control;
                bool shiftPressed = (Control.ModifierKeys & Keys.Shift) == Keys.Shift;
                bool altPressed = (Control.ModifierKeys & Keys.Alt) == Keys.Alt;

                switch (region)
                {
                    case ChartRegion.BidSubmitMargin:
                        // The clicked price is snapped to the scale before submission; the margin
                        // rectangle and y position are passed on so the chart can place its
                        // submission UI.
                        double bidPrice = mChartParams.ValueScale1.PositionValue(e.Y, true);
                        Tracing.InfoTrace("ChartPanel.MouseDown(), Bid Submit @{0}", bidPrice);
                        mChart.SubmitOrder(BuySell.Buy, bidPrice, mChartParams.ChartLayout.BidMarginRect, e.Y);
                        break;

                    case ChartRegion.OfferSubmitMargin:
                        double offerPrice = mChartParams.ValueScale1.PositionValue(e.Y, true);
                        Tracing.InfoTrace("ChartPanel.MouseDown(), Offer Submit @{0}", offerPrice);
                        mChart.SubmitOrder(BuySell.Sell, offerPrice, mChartParams.ChartLayout.OfferMarginRect, e.Y);
                        break;

                    case ChartRegion.PlotArea:
                        UserObject uo = GetUserObjectAtPosition(e.X, e.Y);
                        OrderHandle orderHandle = GetOrderDetailAtPosition(e.X, e.Y);

                        // Order handles win over user objects only with the pointer tool and with
                        // trading enabled; a handle whose price detail is empty is ignored.
                        if (mChart.ChartTool == ChartTool.Pointer && mChart.TradingEnabled && orderHandle != null && !orderHandle.Value.IsEmpty)
                        {
                            if (orderHandle.Type == OrderHandle.HandleType.ReviseHandle)
                            {
                                // begin dragging an order revision.
                                ClearAllSelection();
                                mChart.CaptureMouse(this);
                                // Revise handles start a drag that owns the mouse until release,
                                // using the primary scale as a price scale and the bid margin
                                // rectangle.
                                mMouseTarget = new OrderDragMouseHandler(orderHandle.Value, this, (IPriceScale)mValueScale1, mChartParams.ChartLayout.BidMarginRect);
                                mMouseTarget.MouseDown(e);
                            }
                            else if (orderHandle.Type == OrderHandle.HandleType.PullHandle)
                            {
                                // handle order pull click.
                                ClearAllSelection();
                                mChart.CaptureMouse(this);
                                // Pull handles get their own handler, which also receives the
                                // initial press.
                                mMouseTarget = new OrderPullMouseHandler(orderHandle, this);
                                mMouseTarget.MouseDown(e);
                            }
                        }
                        else if (mChart.ChartTool == ChartTool.Pointer && (uo != null || ctrlPressed))
                        {
                            // selection tool active - select user object if one was hit
                            ClearOtherSelection();
                            UserObject uoSel = GetUserObjectAtPosition(e.X, e.Y);
                            if (uoSel != null)
                            {
                                mChart.CaptureMouse(this);
                                // Ctrl toggles the object in or out of the selection and passes it
                                // the press, but it does not become the mouse target, so no drag
                                // follows.
                                if (ctrlPressed)
                                {
                                    mSelection.ToggleSelectObject(uoSel);
                                    uoSel.MouseDown(e);
                                }
                                else
                                {
                                    // Pressing on an object that is already selected makes the
                                    // whole selection the target, so all selected objects move
                                    // together; otherwise the clicked object becomes the only
                                    // selection.
                                    if (mSelection.Contains(uoSel))
                                    {
                                        mMouseTarget = mSelection;
                                        mSelection.MouseDown(e);
                                    }
                                    else
                                    {
                                        mSelection.SelectObject(uoSel);   
                                        mMouseTarget = uoSel;
                                        uoSel.MouseDown(e);
                                    }
                                }
                            }
                            else
                            {
                                // deselect any selection if click was empty.
                                if (!ctrlPressed)
                                {
                                    ClearAllSelection();
                                }
                            }
                        }
                        else if (mChart.ChartTool == ChartTool.Pointer)
                        {
                            ClearAllSelection();
                            mChart.CaptureMouse(this);

                            // if Auto-Scale Prices is disabled (i.e. pointer can scroll the plot) and this is a primary chart
                            // pointer scrolls the pane in x and y
                            if (mChartParams.ValueScale1 is PriceScale && !mChart.ChartProperties.AutoScalePrices)
                            {
                                List<IMouseHandler> handlers = new List<IMouseHandler>();

                                // time/x axis
                                IMouseHandler tm = TimeScale.Scroller.CreateScroller(mChartParams.TimeScrollerParams, new Point(e.X, e.Y), false);
                                tm.MouseDown(e);
                                handlers.Add(tm);

                                // pane primary value scale/y-axis
                                if (mChartParams.ValueScrollerParams1 != null)
                                {
                                    // price scale
                                    handlers.Add(PriceScale.Scroller.CreateScroller(mChartParams.ValueScrollerParams1, new Point(e.X, e.Y), false));
                                }

                                // pane secondary value scale/y-axis
                                if (mChartParams.ValueScrollerParams2 != null && mChartParams.ValueScrollerParams1 != mChartParams.ValueScrollerParams2)
                                {
                                    // price scale
                                    handlers.Add(PriceScale.Scroller.CreateScroller(mChartParams.ValueScrollerParams2, new Point(e.X, e.Y), false));
                                }

                                // link all of the handlers
                                mMouseTarget = new MouseEventProxy(handlers.ToArray());
                            }
                            else
                            {
                                // When auto-scaling is on, or the scale is not a price scale, the
                                // drag pans only along time.
                                mMouseTarget = TimeScale.Scroller.CreateScroller(mChartParams.TimeScrollerParams, new Point(e.X, e.Y), false);
                                mMouseTarget.MouseDown(e);
                            }


                            ChangeCursor(ChartCursors.HandClosed);
                        }
                        else
                        {
                            ChartToolAttribute attr = ChartToolAttribute.GetToolAttribute(mChart.ChartTool);
                            bool snaptodata = attr.SnapToBar == SnapToBar.Always && !altPressed;
                            // Drawing tools compute snapping the same way as in MouseMove, so the
                            // start point matches what the cursor showed.
                            bool snaptoscale = (attr.SnapToScale != SnapToScale.Never) ^ altPressed;

                            StudyMarket market = StudyMarket.Primary;

                            // If the study is a primary study and the primary study is not a bar study, do not create the study
                            if (attr.PanelType == PanelType.Primary && !(PrimaryStudy is BarStudy))
                            {
                                // Tools meant for the primary panel are refused when the primary
                                // study is not a bar study; the mouse is still captured so MouseUp
                                // can consume the tool.
                                mChart.CaptureMouse(this);
                                return;
                            }

                            if (mChart.ChartTool == ChartTool.Marker)
                            {
                                // The marker tool creates no object; it only sets the chart's
                                // marker time to the time of the nearest track point.
                                DataPoint nearestDp = GetMouseTrackPoint(StudyMarket.Primary, e.X, e.Y);
                                mChart.MarkerTime = nearestDp.Time; // is also "now"
                                break;
                            }

                            ClearAllSelection();

                            // The new object starts with both anchors at the same point and grows
                            // as later mouse moves reach it as mouse target.
                            AnchorPoint start = mToolMarkerPoint != null ? mToolMarkerPoint : GetMouseAnchorPoint(market, e.X, e.Y, snaptodata, snaptoscale);
                            AnchorPoint end = start;

                            UserObject obj = UserObject.CreateUserObject(mChart.ChartTool, this, market, start, end, true);
                            // CreateUserObject may yield null for a tool, and in that case nothing
                            // is added and the mouse is not captured.
                            if (obj == null)
                            {
                                return;
                            }
                            mUserObjects.Add(obj);
                            // The chart is told its configuration changed as soon as the object
                            // exists, before the drawing is finished.
                            mChart.OnChartConfigChanged();
                            mSelection.SelectObject(obj);
                            mChart.CaptureMouse(this);
                            mMouseTarget = obj;
                        }
                        break;

                    case ChartRegion.ScaleResetButton:
                        ClearAllSelection();
                        mChart.ResetScalePositions();
                        break;

                    case ChartRegion.PriceScaleAutoToggleButton:
                        ClearAllSelection();
                        // The auto-scale toggle button flips OptimizeScale on the primary scale;
                        // the button's green or white fill in Paint reflects this value.
                        mValueScale1.OptimizeScale = !mValueScale1.OptimizeScale;
                        break;

                    case ChartRegion.TimeScale:
                        ClearAllSelection();
                        // A right-click on the time scale creates the scroller with its
                        // context-menu flag set and shows the horizontal-adjust cursor; a
                        // left-click only scrolls.
                        bool showContextMenu = e.Button == MouseButtons.Right;
                        mChart.CaptureMouse(this);
                        mMouseTarget = TimeScale.Scroller.CreateScroller(mChartParams.TimeScrollerParams,
                                                                         new Point(e.X, e.Y), showContextMenu);
                        mMouseTarget.MouseDown(e);
                        if (showContextMenu)
                        {
                            ChangeCursor(ChartCursors.HScaleAdj);
                        }
                        break;

                    case ChartRegion.ValueScale1:
                        ClearAllSelection();
                        // Only a PriceScale with scroller parameters can be dragged; clicks on
                        // other value scales only clear the selection.
                        if (mChartParams.ValueScale1 is PriceScale && mChartParams.ValueScrollerParams1 != null)
                        {
                            bool showScrollerContextMenu = e.Button == MouseButtons.Right;
                            mChart.CaptureMouse(this);
                            mMouseTarget = PriceScale.Scroller.CreateScroller(mChartParams.ValueScrollerParams1,
                                                                              new Point(e.X, e.Y),
                                                                              showScrollerContextMenu);
                            if (showScrollerContextMenu)
                            {
                                ChangeCursor(ChartCursors.VScaleAdj);
                            }
                        }
                        break;

                    case ChartRegion.ValueScale2:
                        ClearAllSelection();
                        if (mChartParams.ValueScale2 is PriceScale && mChartParams.ValueScrollerParams2 != null)
                        {
                            bool showScrollerContextMenu = e.Button == MouseButtons.Right;
                            mChart.CaptureMouse(this);
                            mMouseTarget = PriceScale.Scroller.CreateScroller(mChartParams.ValueScrollerParams2,
                                                                              new Point(e.X, e.Y),
                                                                              showScrollerContextMenu);
                            if (showScrollerContextMenu)
                            {
                                ChangeCursor(ChartCursors.VScaleAdj);
                            }
                        }
                        else if (mChartParams.ValueScale1 is PriceScale && mChartParams.ValueScrollerParams1 != null)
                        {
                            bool showScrollerContextMenu = e.Button == MouseButtons.Right;
                            mChart.CaptureMouse(this);
                            mMouseTarget = PriceScale.Scroller.CreateScroller(mChartParams.ValueScrollerParams1,
                                                                              new Point(e.X, e.Y),
                                                                              showScrollerContextMenu);
                            if (showScrollerContextMenu)
                            {
                                ChangeCursor(ChartCursors.VScaleAdj);
                            }
                        }
                        break;
                }
            }
        }

        public void MouseUp(MouseEventArgs e)
        {
            SelectionRect selRect = mMouseTarget as SelectionRect;

            // The selection rectangle is removed from the object list before the final test so it
            // cannot select itself; the selection it leaves behind is final.
            if (selRect != null)
            {
                mMouseTarget.MouseUp(e);
                mUserObjects.Remove(selRect);

                // get list of objects that are now inside the rectangle and set selection.
                UserObject[] objs = selRect.TestObjects(mUserObjects);
                mSelection.Clear();
                foreach (UserObject o in objs)
                {
                    mSelection.AddObject(o);
                }

                mMouseTarget = null;
            }
            else
            if (mMouseTarget != null && mMouseTarget is UserObject)
            {
                // A user object keeps the mouse until it reports IsComplete, so multi-point tools
                // need several clicks; returning early also skips ReleaseMouse, so capture stays
                // with the panel.
                mMouseTarget.MouseUp(e);

                if (!((UserObject)mMouseTarget).IsComplete)
                {
                    return;
                }

                Tracing.Trace("ChartPanel.MouseUp(), Consuming tool.");
                mMouseTarget = null;

                // Once drawing completes, the chart consumes the tool, which ends the drawing
                // mode.
                mChart.ChartToolConsumed();
            }
            else
            if (mMouseTarget != null)
            {
                // Scrollers, proxies and order handlers finish on the first release.
                mMouseTarget.MouseUp(e);
                mMouseTarget = null;
            }
            else
            // If this was not in response to a mouse tool/mouse target we will just release
            // the mouse capture
            if (mChart.ChartTool != ChartTool.Pointer && mChart.ChartTool != ChartTool.Marker)
            {
                // A drawing tool that produced no object, such as a refused primary-only tool, is
                // still consumed so the user is not left in the tool.
                mChart.ChartToolConsumed();
            }

            // Capture is released on every path except an unfinished user object.
            mChart.ReleaseMouse();
        }

        public void MouseLeave(EventArgs e)
        {
        }

        /// <summary>
        /// The panel holds no gesture state of its own to undo; Escape handling cancels the inner
        /// mouse target directly in KeyDown.
        /// </summary>
        public void Cancel()
        {
        }

        public bool MouseZooming
        {
            // True only while the direct mouse target is a price or time scroller in DragZoom
            // mode; scrollers wrapped in a MouseEventProxy are not inspected.
            get
            {
                // Are we zooming in the pane via the plot area?
                if (mMouseTarget != null)
                {
                    if (mMouseTarget is PriceScale.Scroller && ((PriceScale.Scroller)mMouseTarget).MouseScrollType == PriceScale.Scroller.ScrollType.DragZoom)
                    {
                        return true;
                    }
                    if (mMouseTarget is TimeScale.Scroller && ((TimeScale.Scroller)mMouseTarget).MouseScrollType == TimeScale.Scroller.ScrollType.DragZoom)
                    {
                        return true;
                    }
                }
                return false;
            }
        }

        public UserObject[] GetSelectedUserObjects()
        {
            return mSelection.SelectedObjects;
        }

        private void ClearAllSelection()
        {
            // Asks the chart to clear selections across all its panels, not only this one.
            mChart.ClearSelection();
        }

        private void ClearOtherSelection()
        {
            mChart.ClearSelection(this);
        }

        public void ClearSelection()
        {
            mSelection.Clear();
        }

        public void DeleteSelected()
        {
            // The selected objects are copied into an array and the selection is cleared before
            // removal, so removing objects cannot disturb the set being looped over; objects not
            // in this panel are skipped.
            UserObject[] selection = mSelection.SelectedObjects;
            mSelection.Clear();
            foreach (UserObject o in selection)
            {
                if (mUserObjects.Contains(o))
                {
                    mUserObjects.Remove(o);
                }
            }
            mChart.OnChartConfigChanged();
            mChart.Refresh();
        }

        public void DeleteUserObject(UserObject uo)
        {
            // Null or unknown objects are ignored without notifying the chart, so no refresh
            // happens for them.
            if (uo == null || !mUserObjects.Contains(uo))
            {
                return;
            }

            mUserObjects.Remove(uo);

            mChart.OnChartConfigChanged();
            mChart.Refresh();
        }

        public void SetMouseTrackPoint(DateTime trackTime, double trackValue)
        {
            if (mChartParams != null)
            {
                IValueScale scale = mChartParams.ValueScale1;
                // The value goes to a pixel and back with snapping, so the stored track value lies
                // on a scale step rather than at the exact price given.
                trackValue = scale.PositionValue(scale.ValuePosition(trackValue), true);
                mMouseTrackPoint = new DataPoint(trackTime, trackValue);
            }
        }

        public void ClearMouseTracking()
        {
            mMouseTrackPoint = null;
        }

        public ChartRegion GetHitRegion(Point pt)
        {
            ChartRegion region = ChartRegion.None;

            // Returns ChartRegion.None until a buffered paint has produced the layout snapshot.
            if (mChartParams != null)
            {
                region = mChartParams.GetPointRegion(new PointF(pt.X, pt.Y));
            }

            return region;
        }

        public IConfigurable[] GetHitObjects(Point pt)
        {
            ArrayList items = new ArrayList();

            // Add to start of list
            items.Add(this);

            if (mChartParams != null)
            {
                ChartRegion region = mChartParams.GetPointRegion(new PointF(pt.X, pt.Y));
                switch (region)
                {
                    case ChartRegion.PlotArea:
                        // Over a bar chart only the studies whose HitTest passes at the point are
                        // offered; for other primary studies every configurable study is offered,
                        // because the plot is treated as one item.
                        if (PrimaryStudy is BarStudy)
                        {
                            if (mPrimaryStudy != null && mPrimaryStudy is IConfigurable && mPrimaryStudy.HitTest(pt))
                            {
                                items.Add(mPrimaryStudy);
                            }

                            if (mSecondaryStudy != null && mSecondaryStudy is IConfigurable && mSecondaryStudy.HitTest(pt))
                            {
                                items.Add(mSecondaryStudy);
                            }

                            foreach (IStudy s in mStudies)
                            {
                                if (s is IConfigurable && s.HitTest(pt))
                                {
                                    items.Add(s);
                                }
                            }
                        }
                        else
                        {
                            if (mPrimaryStudy != null && mPrimaryStudy is IConfigurable)
                            {
                                items.Add(mPrimaryStudy);
                            }

                            if (mSecondaryStudy != null && mSecondaryStudy is IConfigurable)
                            {
                                items.Add(mSecondaryStudy);
                            }

                            foreach (IStudy s in mStudies)
                            {
                                if (s is IConfigurable)
                                {
                                    items.Add(s);
                                }
                            }
                        }


                        // The user object under the point is added last, after the studies.
                        UserObject uo = GetUserObjectAtPosition(pt.X, pt.Y);
                        if (uo != null)
                        {
                            items.Add(uo);
                        }
                        break;

                    case ChartRegion.TimeScale:
                        // Add time scale scroller and parameters
                        if (mChartParams.TimeScale != null)
                        {
                            items.Add(mChartParams.TimeScale);
                        }
                        break;

                    case ChartRegion.ValueScale1:
                        // Add value scale scroller and parameters
                        if (mChartParams.ValueScale1 != null)
                        {
                            items.Add(mChartParams.ValueScale1);
                        }
                        break;

                    case ChartRegion.ValueScale2:
                        // Add value scale scroller and parameters
                        if (mChartParams.ValueScale2 != null)
                        {
                            items.Add(mChartParams.ValueScale2);
                        }
                        break;
                }
            }

            // The ArrayList is converted to a typed array; every element is cast to IConfigurable
            // during the conversion.
            return (IConfigurable[])items.ToArray(typeof(IConfigurable));
        }

        public string GetTitle()
        {
            if (mPrimaryStudy != null)
            {
                return mPrimaryStudy.StudyName;
            }
            return "";
        }

        public void AddStudy(IStudy study)
        {
            mStudies.Add(study);
        }

        public void RemoveStudy(IStudy study)
        {
            // Removing the secondary study goes through the property so its value scale is dropped
            // too; any other study is removed from the extra list, and one not in it is left
            // untouched.
            if (study == mSecondaryStudy)
            {
                SecondaryStudy = null; // This will reconfigure the value scales
            }
            else
            {
                mStudies.Remove(study);
            }
        }

        public void ClearStudies()
        {
            mStudies.Clear();
        }

        public void UpdateStudies()
        {
            // Each study is updated inside its own try block, so an exception in one is logged and
            // the remaining studies and user objects are still updated.
            if (mPrimaryStudy != null)
            {
                try
                {
                    mPrimaryStudy.UpdateStudy();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ChartPanel.UpdateStudies(), Error updating study {0} : {1}", mPrimaryStudy.StudyName, e);
                }
            }


            if (mSecondaryStudy != null)
            {
                try
                {
                    mSecondaryStudy.UpdateStudy();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ChartPanel.UpdateStudies(), Error updating study {0} : {1}", mSecondaryStudy.StudyName, e);
                }
            }

            foreach (IStudy study in mStudies)
            {
                try
                {
                    study.UpdateStudy();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ChartPanel.UpdateStudies(), Error updating study {0} : {1}", study.StudyName, e);
                }
            }

            // User objects are updated after the studies because computed objects may depend on
            // study results.
            UpdateUserObjects();
        }

        public void RefreshStudies()
        {
            // Same order and error isolation as UpdateStudies, but each study is recomputed
            // through RecomputeStudy instead of being updated.
            if (mPrimaryStudy != null)
            {
                try
                {
                    mPrimaryStudy.RecomputeStudy();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ChartPanel.RefreshStudies(), Error refreshing study {0} : {1}", mPrimaryStudy.StudyName, e);
                }
            }

            if (mSecondaryStudy != null)
            {
                try
                {
                    mSecondaryStudy.RecomputeStudy();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ChartPanel.RefreshStudies(), Error refreshing study {0} : {1}", mSecondaryStudy.StudyName, e);
                }
            }

            foreach (IStudy study in mStudies)
            {
                try
                {
                    study.RecomputeStudy();
                }
                catch (Exception e)
                {
                    Tracing.ErrorTrace("ChartPanel.RefreshStudies(), Error refreshing study {0} : {1}", study.StudyName, e);
                }
            }

            UpdateUserObjects();
        }

        public void UpdateUserObjects()
        {
            foreach (UserObject o in mUserObjects)
            {
                // Computed objects are fully recomputed, while all other objects only receive
                // Update.
                if (o is ComputedUserObject)
                {
                    ((ComputedUserObject)o).Recompute();
                }
                else
                {
                    o.Update();
                }
            }
        }

        public List<IStudy> GetStudies()
        {
            // Returns the same newly built list as the Studies property.
            List<IStudy> s = new List<IStudy>();
            if (mPrimaryStudy != null)
            {
                s.Add(mPrimaryStudy);
            }
            if (mSecondaryStudy != null)
            {
                s.Add(mSecondaryStudy);
            }
            s.AddRange(mStudies);
            return s;
        }

        public void UpdateOnTimeScroll(TimeRange plotrange)
        {
            // If we are still manipulating the display - dont' update the value scales.
            if (mMouseTarget != null && mMouseTarget is MouseEventProxy)
            {
                return;
            }

            // When both scales are price scales, the secondary range is computed over the
            // secondary series' whole time range rather than only the visible window.
            bool coverdatarange = mValueScale1 is IPriceScale && mValueScale2 is IPriceScale;

            // Both branches do the same thing: any auto-scaling primary scale is reset, and
            // ResetValueScale also refits scale 2 when a secondary study exists.
            if (mValueScale1 is IPriceScale)
            {
                if (mValueScale1.OptimizeScale)
                {
                    ResetValueScale();
                }
            }
            else
            {
                if (mValueScale1.OptimizeScale)
                {
                    ResetValueScale();
                }
            }
            if (mValueScale2 is IPriceScale)
            {
                // An auto-scaling secondary price scale is then centred on the secondary study's
                // value range.
                if (mValueScale2.OptimizeScale)
                {
                    Range<double> range = GetValueRange(mSecondaryStudy, plotrange, coverdatarange);
                    ((IPriceScale)mValueScale2).CenterOn(range, 0);
                }
            }
        }

        public BarChartLayout ComputeLayout()
        {
            try
            {
                // Exceptions anywhere here are logged and the previous layout, possibly null, is
                // returned.
                TimeScale timescale = mChart.GetTimeScale();

                // Ensure the value scale exists
                if (mValueScale1 == null)
                {
                    ConfigureValueScales();
                }

                bool pricescale1 = false, pricescale2 = false;

                // With one study, the scale is shown on the left, the right or both sides
                // according to the chart setting; with two studies both scales are shown unless
                // the setting is Hidden.
                if (mSecondaryStudy == null)
                {
                    pricescale1 = mDisplayValueScale && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both);
                    pricescale2 = mDisplayValueScale && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both);
                }
                else
                {
                    pricescale1 = mDisplayValueScale && !(mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Hidden);
                    pricescale2 = mDisplayValueScale && !(mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Hidden);
                }

                IValueScale scale1 = mValueScale1;
                // With one study, scale 1 is measured for both sides because the same scale is
                // drawn on the left and the right.
                IValueScale scale2 = mValueScale2 == null ? mValueScale1 : mValueScale2;

                // Compute 2 value scale rectangles and one time scale rectangle
                float vscale1X = 10;
                // Example: 600x400 panel, both scales 50 wide, time scale 20 high gives tscaleY
                // 370, plotHeight 360, plotX 60, plotWidth 480 and vscale2X 540.
                float vscale1Width = pricescale1 ? scale1.GetTotalWdith() : 0;
                float vscale2Width = pricescale2 ? scale2.GetTotalWdith() : 0;
                float tscaleHeight = mDisplayTimeScale ? timescale.ScaleHeight : 0;
                float tscaleY = mHeight - INTERNAL_MARGIN - tscaleHeight;
                float top = 10;
                float plotHeight = mHeight - 20 - tscaleHeight;
                float plotX = vscale1X + vscale1Width;
                float plotWidth = mWidth - 20 - vscale1Width - vscale2Width;
                float vscale2X = plotX + plotWidth;

                // With two studies, scale 1 moves to the right-hand side (and scale 2 to the left)
                // unless the setting is Left.
                if (mSecondaryStudy != null && mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Left)
                {
                    float swap = vscale1X;
                    vscale1X = vscale2X;
                    vscale2X = swap;
                }

                RectangleF boundsRect = new RectangleF(plotX, top, plotWidth, plotHeight);
                RectangleF pltarea = boundsRect;

                RectangleF bidMarginRect = RectangleF.Empty;
                RectangleF offerMarginRect = RectangleF.Empty;

                // Trade margins exist only for a bar study with trading enabled and a plot wider
                // than 35 pixels. In the 480-wide example, the offer column is at x 526 (13 wide),
                // the bid column at 512 (14 wide), and the plot area is 452 wide.
                if (mPrimaryStudy is BarStudy && mChart.TradingEnabled && pltarea.Width > 35)
                {
                    int marginwidth = TRADE_MARGIN_WIDTH;
                    offerMarginRect = new RectangleF(pltarea.Right - marginwidth, pltarea.Top + 1, marginwidth - 1, pltarea.Height - 2);
                    bidMarginRect = new RectangleF(offerMarginRect.Left - marginwidth, pltarea.Top + 1, marginwidth, pltarea.Height - 2);
                    pltarea = new RectangleF(plotX, top, plotWidth - (2 * marginwidth), plotHeight);
                }

                // The bounding rect keeps the full plot width while the plot area excludes the
                // margins, so both widths stay available.
                mLayout = new BarChartLayout(new RectangleF(vscale1X, top, vscale1Width, plotHeight), new RectangleF(vscale2X, top, vscale2Width, plotHeight),
                                             mDisplayTimeScale ? new RectangleF(plotX, tscaleY, plotWidth, tscaleHeight) : RectangleF.Empty,
                                             boundsRect, pltarea, offerMarginRect, bidMarginRect);


                // Each scale is given its rectangle's top and bottom pixels so value-to-pixel
                // conversions match this layout.
                if (mValueScale1 != null)
                {
                    mValueScale1.SetPlotRange(new Range<float>(mLayout.ValueScale1Rect.Top, mLayout.ValueScale1Rect.Bottom));
                }

                if (mValueScale2 != null)
                {
                    mValueScale2.SetPlotRange(new Range<float>(mLayout.ValueScale2Rect.Top, mLayout.ValueScale2Rect.Bottom));
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ChartPanel.ComputeLayout(), Error computing layout. Market: {0}, Panel Width: {1}, Panel Height: {2}, Error: {3}",
                    mChart.getMarketDescription(), mWidth, mHeight, e);
            }

            return mLayout;
        }

        public void FixLayout(float plotarealeft, float plotarearight)
        {
            // Always compute everything since it is cheap to do (certainly in context of
            // laying out drawing elements for a view that wont render unless it has to).

            bool pricescale1, pricescale2;

            // Decides scale visibility with the same rules as ComputeLayout so the shifts below
            // apply to the same rectangles.
            if (mSecondaryStudy == null)
            {
                pricescale1 = mDisplayValueScale && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both);
                pricescale2 = mDisplayValueScale && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both);
            }
            else
            {
                pricescale1 = mDisplayValueScale && !(mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Hidden);
                pricescale2 = mDisplayValueScale && !(mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Hidden);
            }

            bool swappedsc12scales = mSecondaryStudy != null && mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Left;

            // intial offsets due to layout and fonts etc.
            float offset1 = plotarealeft - mLayout.BoundingRect.Left;
            float offset2 = plotarearight - mLayout.BoundingRect.Right;

            // When ComputeLayout swapped the scales, the offsets are swapped too so each scale
            // moves with the edge it sits on.
            if (swappedsc12scales)
            {
                float swap = offset2;
                offset2 = offset1;
                offset1 = swap;
            }

            RectangleF bounds1 = mLayout.ValueScale1Rect;
            bounds1.Offset(offset1, 0);
            mLayout.ValueScale1Rect = bounds1;

            RectangleF bounds2 = mLayout.ValueScale2Rect;
            bounds2.Offset(offset2, 0);
            mLayout.ValueScale2Rect = bounds2;

            // Adjust time scale
            if (mDisplayTimeScale)
            {
                mLayout.TimeScaleRect = new RectangleF(plotarealeft, mLayout.TimeScaleRect.Y, plotarearight - plotarealeft, mLayout.TimeScaleRect.Height);
            }

            // Now for the Bounding rect and the Plot rect
            // Force the bounding rect to the plot widget with without a value scrollbar/button.
            mLayout.BoundingRect = new RectangleF(plotarealeft, mLayout.PlotAreaRect.Y, plotarearight - plotarealeft, mLayout.PlotAreaRect.Height);
            mLayout.PlotAreaRect = mLayout.BoundingRect;
            // When trade margins exist the plot area loses 9 + 15 + 4 = 28 pixels, the width of
            // both margin columns.
            if (!mLayout.BidMarginRect.IsEmpty)
            {
                mLayout.PlotAreaRect = new RectangleF(plotarealeft, mLayout.PlotAreaRect.Y, plotarearight - plotarealeft - (SCROLLBAR_WIDTH + 15 + 4), mLayout.PlotAreaRect.Height);
            }
        }

        public List<UserObject> GetUserObjects()
        {
            // Returns the live list, so callers that change it change the panel's objects
            // directly.
            return mUserObjects;
        }

        public void AddUserObject(UserObject uo)
        {
            mUserObjects.Add(uo);
        }

        public void ClearUserObjects()
        {
            mUserObjects.Clear();
        }

        public void ClearUserObjects(StudyMarket market)
        {
            // Matches are collected first and removed afterwards, because removing from a List
            // while looping over it with foreach throws.
            List<UserObject> toRemove = new List<UserObject>();
            foreach (UserObject o in mUserObjects)
            {
                if (o.Market == market)
                {
                    toRemove.Add(o);
                }
            }
            foreach (UserObject o in toRemove)
            {
                mUserObjects.Remove(o);
            }
        }

        public void ClearValueScales()
        {
            // Both scales are dropped and rebuilt from the current studies, which is the only way
            // to replace scale 1 for an existing primary study.
            mValueScale1 = null;
            mValueScale2 = null;
            ConfigureValueScales();
        }

        public void ResetAutoScale()
        {
            // Re-enables auto-scaling and refits immediately; it reads mValueScale1 without a null
            // check, so it needs a configured scale.
            mValueScale1.OptimizeScale = true;
            ResetValueScale();
        }

        public bool AutoScaleValues()
        {
            // Refits only when at least one scale is auto-scaling and reports whether a range
            // changed.
            if ((mValueScale1 != null && mValueScale1.OptimizeScale) || (mValueScale2 != null && mValueScale2.OptimizeScale))
            {
                return ResetValueScale();
            }
            return false;
        }

        public bool ResetValueScale()
        {
            bool changed = false;

            if (mValueScale1 == null)
            {
                return false;
            }

            TimeScale timescale = mChart.GetTimeScale();
            // Point-and-figure and Renko scales step in multiples of the bar period, so the
            // interval multiplier follows the period; every other chart type uses 1.
            if (mValueScale1 is PriceScale)
            {
                if (mChart.BarInterval.ChartType == ChartType.PointAndFigure || mChart.BarInterval.ChartType == ChartType.Renko)
                {
                    PriceScale scale = mValueScale1 as PriceScale;
                    scale.IntervalMultiplier = mChart.BarInterval.Period;
                }
                else
                {
                    PriceScale scale = mValueScale1 as PriceScale;
                    scale.IntervalMultiplier = 1;
                }
            }

            // if the chart is Base by PF then add a quarter box either side of the displayed interval
            if (mChart.BarInterval.ChartType == ChartType.PointAndFigure && mValueScale1 is PriceScale)
            {
                PriceScale scale = mValueScale1 as PriceScale;
                int size = mChart.BarInterval.Period;
                float intervalsz = timescale.IntervalSize;
                TimeRange plotrange = timescale.GetPlotTimeRange();

                Range<double> priceRange = GetValueRange(mPrimaryStudy, plotrange, !mValueScale1.OptimizeScale);

                // What happens if the last trade is outside the view (above or below) the data range? Fix the view on this?
                double? test = mPrimaryStudy.Market.LastTradePrice;
                Range<double> checkRange = Range<double>.Empty;
                IPointAndFigureDataPoint dp = mPrimaryStudy.BarData.GetLastBar() as IPointAndFigureDataPoint;
                // If the last column is visible, the centre comes from the boxes of that column
                // and up to five before it, so at most six columns, and the view follows recent
                // movement.
                if (dp != null && plotrange.Contains(dp.Time))
                {
                    checkRange = checkRange.Expanded(dp.BoxRange);
                    for (int i = 0; i < 5; i++)
                    {
                        dp = mPrimaryStudy.BarData.GetPreceedingItem(dp.Time) as IPointAndFigureDataPoint;
                        if (dp != null)
                        {
                            checkRange = checkRange.Expanded(dp.BoxRange);
                        }
                        else
                        {
                            break;
                        }
                    }
                    if (!checkRange.IsEmpty)
                    {
                        priceRange = checkRange;
                    }
                }

                // PF is y then x
                double centre = priceRange.Start + ((priceRange.End - priceRange.Start) / 2);
                scale.SetScaleInterval(intervalsz, centre);
                changed = true;
            }
            else
            {
                TimeRange timerange = timescale.GetPlotTimeRange();
                if (mValueScale2 == null)
                {
                    // When auto-scaling is off, coverdatarange is true, so the range spans the
                    // whole data series rather than only the visible time.
                    Range<double> range = GetValueRange(mPrimaryStudy, timerange, !mValueScale1.OptimizeScale);
                    Range<double> oldrange = mValueScale1.ValueRange;
                    mValueScale1.SetScaleRange(range);
                    Range<double> newrange = mValueScale1.ValueRange;
                    // Ranges are compared before and after so callers only repaint when the fitted
                    // range actually moved.
                    if (!oldrange.Equals(newrange))
                    {
                        changed = true;
                    }
                }
                else
                {
                    Range<double> range = GetValueRange(mPrimaryStudy, timerange, !mValueScale1.OptimizeScale);
                    Range<double> oldrange = mValueScale1.ValueRange;
                    mValueScale1.SetScaleRange(range);
                    Range<double> newrange = mValueScale1.ValueRange;
                    if (!oldrange.Equals(newrange))
                    {
                        changed = true;
                    }

                    // The secondary scale is fitted the same way, and any change on either scale
                    // reports true.
                    Range<double> range2 = GetValueRange(mSecondaryStudy, timerange, !mValueScale2.OptimizeScale);
                    oldrange = mValueScale2.ValueRange;
                    mValueScale2.SetScaleRange(range2);
                    newrange = mValueScale2.ValueRange;
                    if (!oldrange.Equals(newrange))
                    {
                        changed = true;
                    }
                }
            }
            return changed;
        }

        public string FormatValue(StudyMarket mkt, double value)
        {
            // Secondary values use scale 2 when it exists; everything else, including secondary
            // values without scale 2, falls back to scale 1.
            if (mkt == StudyMarket.Secondary && mValueScale2 != null)
            {
                return mValueScale2.FormatScaleValue(value);
            }
            return mValueScale1.FormatScaleValue(value);
        }

        public void ScrollUp()
        {
            PriceScale scale = mValueScale1 as PriceScale;
            if (scale != null)
            {
                // Manual scrolling turns auto-scaling off, otherwise the next refit would undo it.
                mValueScale1.OptimizeScale = false;
                // Scrolls by one price interval but at least 8 pixels; an interval of 12 scrolls
                // 12, an interval of 5 scrolls 8.
                scale.ScrollBy(Math.Max(8, scale.IntervalSize));
            }
        }

        public void ScrollDown()
        {
            PriceScale scale = mValueScale1 as PriceScale;
            if (scale != null)
            {
                mValueScale1.OptimizeScale = false;
                scale.ScrollBy(-Math.Max(8, scale.IntervalSize));
            }
        }

        public void ZoomIn()
        {
            PriceScale scale = mValueScale1 as PriceScale;
            if (scale != null)
            {
                mValueScale1.OptimizeScale = false;
                // A negative factor zooms in and a positive one zooms out; committing makes the
                // new zoom level permanent.
                scale.ZoomBy(-0.2f);
                scale.CommitZoomLevel();
            }
        }

        public void ZoomOut()
        {
            PriceScale scale = mValueScale1 as PriceScale;
            if (scale != null)
            {
                mValueScale1.OptimizeScale = false;
                scale.ZoomBy(+0.2f);
                scale.CommitZoomLevel();
            }
        }

        public bool BufferValid(TimeRange plotrange)
        {
            // An empty plot range has nothing to draw, so the buffer counts as valid.
            if (plotrange.IsEmpty)
            {
                return true;
            }

            // Otherwise the buffer is valid only if the last buffered paint snapshot used exactly
            // this plot range.
            if (mChartParams != null && mChartParams.PlotRange.Equals(plotrange))
            {
                return true;
            }

            return false;
        }

        public void Paint(Graphics g, GraphicsCache gc, bool unbufferedonly, Rectangle rect, TimeRange plotrange, DateTime tracktime, BarInterval chartinterval, IBarDataPoint lastbar)
        {
            try
            {
                // need display properties frequently - copy local properties
                DisplayProperties displayprops = mChart.DisplayProperties;

                Font timeScaleFont = gc.GetFont(displayprops.Theme.ChartTimeScaleFontFamily, displayprops.Theme.ChartTimeScaleFontSize, displayprops.Theme.ChartTimeScaleFontStyle);
                Font valueScaleFont = gc.GetFont(displayprops.Theme.ChartPriceScaleFontFamily, displayprops.Theme.ChartPriceScaleFontSize, displayprops.Theme.ChartPriceScaleFontStyle);
                Font plotFont = gc.GetFont(displayprops.Theme.ChartContentFontFamily, displayprops.Theme.ChartContentFontSize, displayprops.Theme.ChartContentFontStyle);

                // Reset order handles and fill locations since they are about to be redrawn.
                mOrderHandles.Clear();
                mFillRegions.Clear();

                if (mLayout == null)
                {
                    return;
                }

                // The layout origin is updated from the target rectangle before anything is drawn.
                mLayout.Origin = new PointF(rect.X, rect.Y);

                // if height or width are <= 0 return
                if (mWidth <= 0 || mHeight <= 0)
                {
                    return;
                }

                // Calculate 2 types of scales for rendering
                TimeScale timescale = mChart.GetTimeScale();
                BarDataSeries data =  mChart.GetBarData(mPrimaryStudy.Market, mChart.DataLoadArgs);
                TradeDateScale tradeweekscale = new TradeDateScale(data, timescale);

                // In the buffered pass, non-price scales are refitted to the visible data on every
                // paint; price scales keep the range set by ResetValueScale, scrolling or zooming.
                if (!unbufferedonly)
                {
                    mValueScale1.SetPlotRange(new Range<float>(mLayout.ValueScale1Rect.Top, mLayout.ValueScale1Rect.Bottom));
                    if (!(mValueScale1 is PriceScale))
                    {
                        Range<double> range = GetValueRange(mPrimaryStudy, plotrange, !mValueScale1.OptimizeScale);
                        mValueScale1.SetScaleRange(range);
                    }
                    if (mValueScale2 != null)
                    {
                        mValueScale2.SetPlotRange(new Range<float>(mLayout.ValueScale2Rect.Top, mLayout.ValueScale2Rect.Bottom));
                        if (!(mValueScale2 is PriceScale))
                        {
                            Range<double> range = GetValueRange(mSecondaryStudy, plotrange, !mValueScale2.OptimizeScale);
                            mValueScale2.SetScaleRange(range);
                        }
                    }

                    if (mValueScale1 is PriceScale)
                    {
                        // Renko and point-and-figure labels are forced to step by the box period
                        // so every label lines up with a box.
                        if (mPrimaryStudy != null && mPrimaryStudy is BarStudy && (mPrimaryStudy.BarInterval.Interval == ChartInterval.Renko || mPrimaryStudy.BarInterval.Interval == ChartInterval.PointAndFigure))
                        {
                            ((PriceScale)mValueScale1).ForcedLabelStepping = mPrimaryStudy.BarInterval.Period;
                        }
                        else
                        {
                            ((PriceScale)mValueScale1).ForcedLabelStepping = null;
                        }
                    }

                    if (mValueScale2 is PriceScale)
                    {
                        if (mSecondaryStudy != null && mPrimaryStudy is BarStudy && (mSecondaryStudy.BarInterval.Interval == ChartInterval.Renko || mSecondaryStudy.BarInterval.Interval == ChartInterval.PointAndFigure))
                        {
                            ((PriceScale)mValueScale2).ForcedLabelStepping = mSecondaryStudy.BarInterval.Period;
                        }
                        else
                        {
                            ((PriceScale)mValueScale2).ForcedLabelStepping = null;
                        }
                    }
                }

                // Without a last bar, DateTime.MinValue is passed as its time.
                DateTime lastbartime = lastbar == null ? DateTime.MinValue : lastbar.Time;

                // Create paint arguments
                PaintArgs timeargs = new PaintArgs(this, g, gc, mLayout.TimeScaleRect, plotrange, timescale, tradeweekscale, mValueScale1, true, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs valueargs1 = new PaintArgs(this, g, gc, mLayout.ValueScale1Rect, plotrange, timescale, tradeweekscale, mValueScale1, true, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs valueargs2 = new PaintArgs(this, g, gc, mLayout.ValueScale2Rect, plotrange, timescale, tradeweekscale, mValueScale1, true, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs outlineargs = new PaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale1, true, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs plotargs = new PaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale1, true, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs plotargs2 = new PaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale2 == null ? mValueScale1 : mValueScale2, true, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs unbufferedargs = new PaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale1, false, chartinterval, lastbartime, mChart.DisplayProperties);
                PaintArgs unbufferedargs2 = new PaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale2 == null ? mValueScale1 : mValueScale2, false, chartinterval, lastbartime, mChart.DisplayProperties);

                // Paint scales - just write in straight w/o widgets etc. and ortherwise move things as fast as possible
                // Paint plot area next - include study data etc.  Just paint general grid things
                // Paint remaining unbuffered components (studies etc.) include things like headers etc.

                TimeScale.ScrollerParams timeScrollerParams = null;
                PriceScale.ScrollerParams valueScroller1Params = null;
                PriceScale.ScrollerParams valueScroller2Params = null;

                System.Drawing.Drawing2D.GraphicsState savegraph = g.Save();

                try
                {
                    if (!unbufferedonly)
                    {
                        if (mDisplayTimeScale && mLayout.TimeScaleRect != RectangleF.Empty)
                        {
                            // A visible time scale is painted and returns its scroller parameters;
                            // a hidden one still provides them so plot-area drags can scroll time.
                            timeScrollerParams = timescale.Paint(timeargs.Graphics, timeargs.PlotRect, timeScaleFont, mChart.DisplayProperties);
                        }
                        else
                        {
                            timeScrollerParams = timescale.GetScrollerParams();
                        }

                        // This could easily be switched to draw on the top and the bottom scales
                        // rather than left and right -  Single helper function (LeftScale/RightScale)
                        if (mSecondaryStudy == null)
                        {
                            if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both)
                            {
                                mValueScale1.Paint(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, ValueScalePosition.Left, mDisplayValueScale);
                            }
                            if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both)
                            {
                                mValueScale1.Paint(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale);
                            }
                            if (mValueScale1 is IPriceScale)
                            {
                                valueScroller1Params = ((IPriceScale)mValueScale1).ScrollerParameters;
                                valueScroller2Params = valueScroller1Params;
                            }
                        }
                        else
                        {
                            if (mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Hidden)
                            {
                                // With two studies a Left setting puts scale 1 left and scale 2
                                // right, while Right or Both put scale 1 right and scale 2 left,
                                // matching the swap in ComputeLayout.
                                ValueScalePosition scale1pos = mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left ? ValueScalePosition.Left : ValueScalePosition.Right;
                                ValueScalePosition scale2pos = mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left ? ValueScalePosition.Right : ValueScalePosition.Left;

                                mValueScale1.Paint(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, scale1pos, mDisplayValueScale);
                                mValueScale2.Paint(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, scale2pos, mDisplayValueScale);

                                // Still need to get the scroller parameters - in dual case assumes the scales are configured the same
                                if (mValueScale1 is IPriceScale)
                                {
                                    valueScroller1Params = ((IPriceScale)mValueScale1).ScrollerParameters;
                                    valueScroller2Params = ((IPriceScale)mValueScale2).ScrollerParameters;
                                }
                            }
                        }

                        // Render the scale reset button
                        if (mPrimaryStudy != null && mPrimaryStudy is BarStudy)
                        {
                            // The scale reset button is an 11x11 box two pixels right of the
                            // bounding rect, level with the time scale row; it moves 15 pixels
                            // left when no scale is on the right.
                            RectangleF rect2 = new RectangleF(mLayout.BoundingRect.Right + 2, timeargs.PlotRect.Y + 2, 11, 11);
                            if (mSecondaryStudy == null)
                            {
                                if (!(mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
                                {
                                    rect2.Offset(-15, 0);
                                }
                            }
                            else
                            {
                                if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Hidden)
                                {
                                    rect2.Offset(-15, 0);
                                }
                            }

                            g.FillRectangle(Brushes.White, rect2);
                            g.DrawRectangle(Pens.DarkGray, rect2.X, rect2.Y, rect2.Width, rect2.Height);

                            g.DrawLine(Pens.Black, rect2.X + 2, rect2.Y + 2, rect2.X + 9, rect2.Y + 9);
                            g.DrawLine(Pens.Black, rect2.X + 2, rect2.Y + 9, rect2.X + 9, rect2.Y + 9);
                            g.DrawLine(Pens.Black, rect2.X + 9, rect2.Y + 2, rect2.X + 9, rect2.Y + 9);
                            // The button's rectangle is stored in the layout so the region test
                            // can report ScaleResetButton on later clicks.
                            mLayout.ScaleResetButtonRect = rect2;
                        }

                        // Render the auto-scale enabled/disabled button for the primary value scale
                        if (mPrimaryStudy != null && mPrimaryStudy is BarStudy && mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Hidden)
                        {
                            // The auto-scale toggle sits at the top right of the bounding rect, or
                            // just left of the plot when a single scale is shown only on the left.
                            RectangleF rect2 = new RectangleF(mLayout.BoundingRect.Right + 2, mLayout.PlotAreaRect.Y, 11, 11);
                            if (mSecondaryStudy == null)
                            {
                                if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left && !(mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
                                {
                                    rect2 = new RectangleF(mLayout.PlotAreaRect.Left - 13, mLayout.PlotAreaRect.Y, 11, 11);
                                }
                            }

                            // A green fill shows auto-scaling is on, a white fill shows it is off.
                            Brush fill = Brushes.LightGreen;
                            if (!mValueScale1.OptimizeScale)
                            {
                                fill = Brushes.White;
                            }

                            g.FillRectangle(fill, rect2);
                            g.DrawRectangle(Pens.DarkGray, rect2.X, rect2.Y, rect2.Width, rect2.Height);
                            g.DrawLine(Pens.Black, rect2.X + 5, rect2.Y + 2, rect2.X + 3, rect2.Y + 4);
                            g.DrawLine(Pens.Black, rect2.X + 5, rect2.Y + 2, rect2.X + 8, rect2.Y + 4);
                            g.DrawLine(Pens.Black, rect2.X + 3, rect2.Y + 4, rect2.X + 3, rect2.Y + 10);
                            g.DrawLine(Pens.Black, rect2.X + 8, rect2.Y + 4, rect2.X + 8, rect2.Y + 10);
                            g.DrawLine(Pens.Black, rect2.X + 3, rect2.Y + 7, rect2.X + 8, rect2.Y + 7);

                            mLayout.PriceScaleAutoToggleRect = rect2;
                        }

                        // Render the bounding rectangle for the study
                        PaintArgs boundargs = new PaintArgs(this, g, gc, mLayout.BoundingRect, plotrange, timescale, tradeweekscale, mValueScale1, true, chartinterval, lastbartime, mChart.DisplayProperties);
                        DrawPlotArea(boundargs);

                        System.Drawing.Drawing2D.GraphicsState plotclipsave = plotargs.Graphics.Save();

                        try
                        {
                            // setting the clipping region such that we can not cover the surrounding grid lines.
                            RectangleF clippingRect = new RectangleF(plotargs.PlotRect.X + 1, plotargs.PlotRect.Y + 1, plotargs.PlotRect.Width - 1, plotargs.PlotRect.Height - 1);
                            plotargs.Graphics.SetClip(clippingRect);

                            if (mPrimaryStudy != null)
                            {
                                if ((!plotrange.IsEmpty))
                                {
                                    // Underlay studies first
                                    foreach (IStudy study in mStudies)
                                    {
                                        if (study.DefaultPosition == StudyPosition.Underlay)
                                        {
                                            study.Paint(plotargs);
                                        }
                                    }

                                    // Study series
                                    if (mPrimaryStudy != null)
                                    {
                                        mPrimaryStudy.Paint(plotargs);
                                    }

                                    if (mSecondaryStudy != null)
                                    {
                                        mSecondaryStudy.Paint(plotargs2);
                                    }

                                    // Overlay studies
                                    foreach (IStudy study in mStudies)
                                    {
                                        if (study.DefaultPosition == StudyPosition.Overlay)
                                        {
                                            study.Paint(plotargs);
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            Tracing.ErrorTrace("ChartPanel.Paint(), Study render error: {0}", e.ToString());
                        }
                        finally
                        {
                            plotargs.Graphics.Restore(plotclipsave);
                        }

                        // This is a deep copy of the chart layout
                        BarChartLayout layoutcopy = mLayout.Clone() as BarChartLayout;
                        ChartParameters chartparams = new ChartParameters(layoutcopy, plotrange, new Range<double>(), timescale, timeScrollerParams, valueScroller1Params, valueScroller2Params, mValueScale1, mValueScale2);
                        mChartParams = chartparams;
                    }

                    if (unbufferedonly)
                    {
                        System.Drawing.Drawing2D.GraphicsState unbufferedclipsave = unbufferedargs.Graphics.Save();
                        unbufferedargs.Graphics.SetClip(unbufferedargs.PlotRect);

                        if (mPrimaryStudy != null)
                        {
                            // Fills are painted before orders so order markers are drawn over
                            // them.
                            if (mPrimaryStudy is BarStudy && (Chart.OrderDisplayOptions.DisplayOrders || Chart.OrderDisplayOptions.DisplayFills))
                            {
                                OrderPaintArgs unbufferedorderargs = new OrderPaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale1, false, chartinterval,
                                                                                        lastbartime, mChart.DisplayProperties, plotFont, mOrderHandles, mFillRegions);
                                PaintFills(unbufferedorderargs, Chart.OrderDisplayOptions, Chart.GetFills());
                            }

                            if (mPrimaryStudy is BarStudy && Chart.OrderDisplayOptions.DisplayOrders)
                            {
                                // Paint orders after fills so that orders get drawn over the fills.
                                PositionWorkingOrders pwo = mChart.GetWorkingOrders();
                                if (pwo != null)
                                {
                                    // The highlighted order is swapped for its current price
                                    // detail, or dropped when that price level no longer exists,
                                    // so the highlight never shows stale volumes.
                                    if (mHighlightedOrder != null)
                                    {
                                        PriceDetail det = pwo.GetPriceDetails(mHighlightedOrder.Side, mHighlightedOrder.TickPrice);
                                        if (det == null || det.IsEmpty)
                                        {
                                            mHighlightedOrder = null;
                                        }
                                        else if (!mHighlightedOrder.Equals(det))
                                        {
                                            mHighlightedOrder = det;
                                        }
                                    }

                                    OrderPaintArgs unbufferedorderargs = new OrderPaintArgs(this, g, gc, mLayout.PlotAreaRect, plotrange, timescale, tradeweekscale, mValueScale1, false, chartinterval,
                                                                                            lastbartime, mChart.DisplayProperties, plotFont, mOrderHandles, mFillRegions);
                                    WorkingOrderPainter painter = new WorkingOrderPainter();

                                    foreach (PriceDetail det in pwo.PriceDetails)
                                    {
                                        bool isHighlighted = mHighlightedOrder != null && det.Equals(mHighlightedOrder);
                                        // The highlighted and dragged orders are skipped in the
                                        // main loop and painted last so they appear on top.
                                        bool isDragging = mDragRevision != null && det.Equals(mDragRevision.RevisionPriceDetail);

                                        if (! isHighlighted && ! isDragging)
                                        {
                                            painter.Paint(unbufferedorderargs, Chart.OrderDisplayOptions, det, null, OrderHandle.HandleType.None);
                                        }
                                    }

                                    if (mHighlightedOrder != null || mDragRevision != null)
                                    {
                                        // paint highlighted order last so that it appears top most
                                        if (mDragRevision != null)
                                        {
                                            // A drag wins over a hover highlight; the dragged
                                            // order is drawn at the drag price with its revise
                                            // handle.
                                            painter.Paint(unbufferedorderargs, Chart.OrderDisplayOptions, mDragRevision.RevisionPriceDetail, mDragRevision.DragRevisionPrice, OrderHandle.HandleType.ReviseHandle);
                                        }
                                        else if (mHighlightedOrder != null)
                                        {
                                            painter.Paint(unbufferedorderargs, Chart.OrderDisplayOptions, mHighlightedOrder, mHighlightedOrder.TickPrice, mHighlightedOrderDetailType);
                                        }
                                    }
                                }
                            }

                            // Render the study
                            if (mPrimaryStudy != null)
                            {
                                mPrimaryStudy.Paint(unbufferedargs);
                            }
                            if (mSecondaryStudy != null)
                            {
                                mSecondaryStudy.Paint(unbufferedargs2);
                            }

                            // Overlay studies
                            foreach (IStudy study in mStudies)
                            {
                                if (study.DefaultPosition == StudyPosition.Overlay)
                                {
                                    study.Paint(unbufferedargs);
                                }
                            }

                            unbufferedargs.Graphics.Restore(unbufferedclipsave);
                        }

                        // Render the last price readout
                        if (mChart.ChartProperties.HighlightLastTrade && PrimaryStudy is BarStudy && mValueScale1 is PriceScale && lastbar != null)
                        {
                            Color bgcolor = mChart.DisplayProperties.TradeColor;
                            // Label text is black on bright trade colours and white on dark ones,
                            // switching at brightness 0.5.
                            Color textcolor = DrawingUtil.GetBrightness(bgcolor) >= 0.5 ? Color.Black : Color.White;

                            if (mSecondaryStudy == null)
                            {
                                if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both)
                                {
                                    double? last = mPrimaryStudy.Market.LastTradePrice;
                                    if (last.HasValue)
                                    {
                                        mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, ValueScalePosition.Left, mDisplayValueScale, mPrimaryStudy.Market.LastTradePrice.Value, textcolor, bgcolor);
                                    }
                                }
                                if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both)
                                {
                                    double? last = mPrimaryStudy.Market.LastTradePrice;
                                    if (last.HasValue)
                                    {
                                        mValueScale1.PaintTrackLabel(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale, mPrimaryStudy.Market.LastTradePrice.Value, textcolor, bgcolor);
                                    }
                                }
                            }
                            else
                            {
                                if (mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Hidden)
                                {
                                    ValueScalePosition pos = mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left ? ValueScalePosition.Left : ValueScalePosition.Right;
                                    double? last = mPrimaryStudy.Market.LastTradePrice;
                                    if (last.HasValue)
                                    {
                                        mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, pos, mDisplayValueScale, last.Value, bgcolor);
                                    }
                                }
                            }
                        }

                        // Render average fill price indicator
                        if (mPrimaryStudy is BarStudy && Chart.OrderDisplayOptions.DisplayAverageFillPriceIndicator)
                        {
                            PositionUpdateEventArgs pos = mChart.GetPositionState();
                            if (pos.Side != PositionUpdateEventArgs.PositionSide.Flat)
                            {
                                // A long position labels its average fill price in the bid colour
                                // and a short one in the offer colour; a flat position shows no
                                // label.
                                Color bgcolor = pos.Side == PositionUpdateEventArgs.PositionSide.Long ? mChart.DisplayProperties.BidColor : mChart.DisplayProperties.OfferColor;
                                Color textcolor = DrawingUtil.GetBrightness(bgcolor) >= 0.5 ? DrawingUtil.Darken(bgcolor, 180) : DrawingUtil.Lighten(bgcolor, 180);

                                if (mSecondaryStudy == null)
                                {
                                    if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both)
                                    {
                                        mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, ValueScalePosition.Left, mDisplayValueScale, pos.AverageFillPrice, textcolor, bgcolor);
                                    }
                                    if (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both)
                                    {
                                        mValueScale1.PaintTrackLabel(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale, pos.AverageFillPrice, textcolor, bgcolor);
                                    }
                                }
                                else
                                {
                                    if (mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Hidden)
                                    {
                                        ValueScalePosition posscale = mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left ? ValueScalePosition.Left : ValueScalePosition.Right;
                                        mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, posscale, mDisplayValueScale, pos.AverageFillPrice, textcolor, bgcolor);
                                    }
                                }
                            }
                        }

                        // With the marker tool only the time label is drawn, and DateTime.MaxValue
                        // means there is no track time.
                        if (mChart.ChartTool == ChartTool.Marker)
                        {
                            if (tracktime != DateTime.MaxValue && mDisplayTimeScale && mLayout.TimeScaleRect != RectangleF.Empty)
                            {
                                Tracing.InfoTrace("{0} BO Marker", HighResolutionDateTime.Now);
                                timescale.PaintTrackLabel(timeargs.Graphics, timeargs.PlotRect, timeScaleFont, tracktime, Color.Blue);
                            }
                        }
                        else
                        if (mChart.DrawCrosshairs && mChart.ChartProperties.DrawCrosshairLabels && !mChart.IsSubmitTracking)
                        {
                            // Track labels last so they are always on top.
                            if (tracktime != DateTime.MaxValue && mDisplayTimeScale && mLayout.TimeScaleRect != RectangleF.Empty)
                            {
                                timescale.PaintTrackLabel(timeargs.Graphics, timeargs.PlotRect, timeScaleFont, tracktime, Color.Blue);
                            }

                            if (mSecondaryStudy == null)
                            {
                                if (mMouseTrackPoint != null && tracktime != DateTime.MaxValue && mDisplayValueScale && mLayout.ValueScale1Rect != RectangleF.Empty && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
                                {
                                    mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, ValueScalePosition.Left, mDisplayValueScale, mMouseTrackPoint.Value, Color.Blue);
                                }

                                if (mMouseTrackPoint != null && tracktime != DateTime.MaxValue && mDisplayValueScale && mLayout.ValueScale2Rect != RectangleF.Empty && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
                                {
                                    mValueScale1.PaintTrackLabel(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale, mMouseTrackPoint.Value, Color.Blue);
                                }
                            }
                            else
                            {
                                if (mMouseTrackPoint != null && tracktime != DateTime.MaxValue && mDisplayValueScale && mChart.ChartProperties.ValueScalePosition != ValueScalePosition.Hidden)
                                {
                                    ValueScalePosition pos = mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left ? ValueScalePosition.Left : ValueScalePosition.Right;
                                    mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, pos, mDisplayValueScale, mMouseTrackPoint.Value, Color.Blue);
                                }
                            }

                        }

                        // Let's draw the tool marker
                        if (mChart.ChartTool != ChartTool.Pointer && mToolMarkerPoint != null)
                        {
                            Color col = Color.Blue;
                            Color marker = Color.Green;

                            float x = timescale.GetTimePosition(mToolMarkerPoint.Time);
                            float y = mValueScale1.ValuePosition(mToolMarkerPoint.Value);

                            Pen pen3 = gc.GetPen(Color.FromArgb(75, marker), 3);
                            Pen pen = gc.GetPen(marker, 1);

                            g.DrawLine(pen3, x, y, plotargs.PlotRect.Right, y);
                            g.DrawLine(pen3, x, y, x, plotargs.PlotRect.Bottom);
                            g.DrawLine(pen, x, y, plotargs.PlotRect.Right, y);
                            g.DrawLine(pen, x, y, x, plotargs.PlotRect.Bottom);

                            IObjectHandle handle = new ObjectHandle(new Point((int)Math.Round(x, 0), (int)Math.Round(y, 0)), Color.Blue);
                            handle.PaintHandle(g, ObjectState.None);

                            timescale.PaintTrackLabel(timeargs.Graphics, timeargs.PlotRect, timeScaleFont, mToolMarkerPoint.Time, col);
                            mValueScale1.PaintTrackLabel(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale, mToolMarkerPoint.Value, col);
                        }

                        // Paint objects
                        foreach (UserObject o in mUserObjects)
                        {
                            if (o.Market == StudyMarket.Primary)
                            {
                                if (plotrange.Intersects(o.TimeRange))
                                {
                                    o.Paint(unbufferedargs);
                                }
                            }
                            else if (mValueScale2 != null)
                            {
                                if (plotrange.Intersects(o.TimeRange))
                                {
                                    o.Paint(unbufferedargs2);
                                }
                            }
                        }

                        // Draw Cross hair cursor last so it's always on top...
                        if (mChart.DrawCrosshairs)
                        {
                            DrawCrosshairs(plotargs, tracktime);
                        }

                        // Paint summary text over the top of everything
                        List<Summary> summaries = new List<Summary>();
                        List<Summary> marketsummaries = new List<Summary>();
                        // Summaries are shown when set to Always, or set to OnHover while a real
                        // track time exists; the chart summaries also need DisplaySummaries.
                        if ((mChart.ChartProperties.SummaryDisplay == ChartProperties.SummaryDisplayOption.Always || (mChart.ChartProperties.SummaryDisplay == ChartProperties.SummaryDisplayOption.OnHover && tracktime != DateTime.MinValue && tracktime != DateTime.MaxValue)) && mDisplaySummaries)
                        {
                            summaries = GetChartSummaries(tracktime);
                        }
                        if (mChart.ChartProperties.MarketSummaryDisplay == ChartProperties.SummaryDisplayOption.Always || (mChart.ChartProperties.MarketSummaryDisplay == ChartProperties.SummaryDisplayOption.OnHover && tracktime != DateTime.MinValue && tracktime != DateTime.MaxValue))
                        {
                            if (mPrimaryStudy is BarStudy)
                            {
                                marketsummaries = GetMarketSummaries();
                            }
                        }
                        // When the chart and market summaries share a corner, they are merged into
                        // one list laid out with the chart arrangement so they do not overlap.
                        if (summaries.Count > 0 && marketsummaries.Count > 0 && ShouldMergeSummaries)
                        {
                            summaries.AddRange(marketsummaries);
                            marketsummaries.Clear();
                        }

                        if (summaries.Count > 0)
                        {
                            PaintSummaries(g, mLayout.PlotAreaRect, Chart.ChartProperties.ChartSummaryArrangement, plotFont, summaries);
                        }

                        if (marketsummaries.Count > 0)
                        {
                            PaintSummaries(g, mLayout.PlotAreaRect, Chart.ChartProperties.MarketrtSummaryArrangement, plotFont, marketsummaries);
                        }

                        // Paint notifications always on the bottom left of the panel (don't worry about squeezing these in yet)
                        PaintNotifications(g, mLayout.PlotAreaRect, plotFont, GetNotifications());

                        if (mPrimaryStudy is BarStudy && Chart.TradingEnabled)
                        {
                            // paint trade margin
                            GraphicsState gstate = g.Save();
                            try
                            {
                                // Clipping to the bounding rect keeps the margin columns inside
                                // the plot area, including the part removed from the plot area for
                                // them.
                                g.SetClip(mLayout.BoundingRect);

                                int barWidth = TRADE_MARGIN_WIDTH;
                                int alphaTransparency = 255;
                                int alphaTransparency2 = 255;

                                // Example with the bounding right edge at 540: the offer column
                                // runs from x 526, 13 wide, and the bid column from 511, 14 wide.
                                RectangleF offerRect = new RectangleF(mLayout.BoundingRect.Right - barWidth, mLayout.BoundingRect.Top + 1, barWidth - 1, mLayout.BoundingRect.Height - 2);
                                RectangleF bidRect = new RectangleF(offerRect.Left - barWidth - 1, mLayout.BoundingRect.Top + 1, barWidth, mLayout.BoundingRect.Height - 2);
            
                                Color offer1 = Color.FromArgb(alphaTransparency, Chart.DisplayProperties.OfferBackgroundColor);
                                Color bid1 = Color.FromArgb(alphaTransparency, Chart.DisplayProperties.BidBackgroundColor);
                                Color offer2 = Color.FromArgb(alphaTransparency2, Chart.DisplayProperties.OfferBackgroundColor);
                                Color bid2 = Color.FromArgb(alphaTransparency2, Chart.DisplayProperties.BidBackgroundColor);

                                g.FillRectangle(gc.GetBrush(offer1), offerRect);
                                g.FillRectangle(gc.GetBrush(bid1), bidRect);

                                g.DrawRectangle(gc.GetPen(offer2, 1), offerRect.X, offerRect.Y, offerRect.Width, offerRect.Height);
                                g.DrawRectangle(gc.GetPen(bid2, 1), bidRect.X, bidRect.Y, bidRect.Width, bidRect.Height);

                                // Depth is drawn only while auto-scaling is on and a snapshot
                                // exists; the scale is cast to PriceScale to get its interval
                                // size.
                                if (mValueScale1.OptimizeScale && mDepthSnapshot != null)
                                {
                                    PriceScale priceScale = (PriceScale) mValueScale1;
                                    float intervalSize = priceScale.IntervalSize;
                                    float intervalSize2 = intervalSize/2;

                                    Pen border1 = gc.GetPen(Chart.DisplayProperties.BidBackgroundColor, 1);
                                    Pen border2 = gc.GetPen(Chart.DisplayProperties.OfferBackgroundColor, 1);

                                    Pen line = gc.GetPen(Chart.DisplayProperties.BidColor, 1);
                                    Pen line2 = gc.GetPen(Chart.DisplayProperties.OfferColor, 1);

                                    Brush brush1 = gc.GetBrush(Chart.DisplayProperties.BidColor);
                                    Brush brush2 = gc.GetBrush(Chart.DisplayProperties.OfferColor);

                                    foreach (double bidPrice in mDepthSnapshot.BidPrices)
                                    {
                                        float y = mValueScale1.ValuePosition(bidPrice);
                                        // Each depth price gets a bar one interval tall centred on
                                        // its pixel (interval 10 covers y-5 to y+5); at 3 pixels
                                        // or less per interval a line is drawn instead.
                                        if (intervalSize > 3f)
                                        {
                                            RectangleF barRect = new RectangleF(bidRect.Left, y - intervalSize2, bidRect.Width, intervalSize);
                                            g.FillRectangle(brush1, barRect);
                                            g.DrawRectangle(border1, barRect.X, barRect.Y, barRect.Width, barRect.Height);
                                        }
                                        else
                                        {
                                            g.DrawLine(line, bidRect.Left + 1, y, bidRect.Right - 1, y);
                                        }
                                    }

                                    foreach (double offerPrice in mDepthSnapshot.OfferPrices)
                                    {
                                        float y = mValueScale1.ValuePosition(offerPrice);
                                        if (intervalSize > 3f)
                                        {
                                            RectangleF barRect = new RectangleF(offerRect.Left, y - intervalSize2, offerRect.Width, intervalSize);
                                            g.FillRectangle(brush2, barRect);
                                            g.DrawRectangle(border2, barRect.X, barRect.Y, barRect.Width, barRect.Height);
                                        }
                                        else
                                        {
                                            g.DrawLine(line2, offerRect.Left + 1, y, offerRect.Right - 1, y);
                                        }
                                    }
                                }

                                // Paint trade mode countdown timer
                                if (mMarketModeSummary != null)
                                {
                                    PaintMarketModeCountdownSummary(g, mLayout.PlotAreaRect, plotFont, mMarketModeSummary);
                                }
                            }
                            catch (Exception err)
                            {
                                Tracing.ErrorTrace("ChartPanel.Paint(), Error painting trade margin: {0}", err);
                            }
                            finally
                            {
                                g.Restore(gstate);
                            }

                            // Paint submission tracking
                            if (mSubmitTrackSide != BuySell.None && mSubmitTrackPrice.HasValue)
                            {
                                // Submit tracking labels use the bid colour for buys and the offer
                                // colour for sells, on each visible side.
                                Color price_col = mSubmitTrackSide == BuySell.Buy ? Chart.DisplayProperties.BidColor : Chart.DisplayProperties.OfferColor;

                                // Render the submission track price on the Value Scale Positions
                                if (mDisplayValueScale && mLayout.ValueScale1Rect != RectangleF.Empty && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
                                {
                                    mValueScale1.PaintTrackLabel(valueargs1.Graphics, valueargs1.PlotRect, valueScaleFont, ValueScalePosition.Left, mDisplayValueScale, (double)mSubmitTrackPrice, price_col);
                                }

                                if (mDisplayValueScale && mLayout.ValueScale2Rect != RectangleF.Empty && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
                                {
                                    mValueScale1.PaintTrackLabel(valueargs2.Graphics, valueargs2.PlotRect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale, (double)mSubmitTrackPrice, price_col);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex1)
                {
                    Tracing.ErrorTrace("ChartPanel.Paint(), Render error: {0}", ex1.ToString());
                }
                finally
                {
                    g.Restore(savegraph);
                }
            }
            catch (Exception ex2)
            {
                Tracing.ErrorTrace("ChartPanel.Paint(), Exception: {0}", ex2.ToString());
            }
        }

        private bool ShouldForceNoVerticalSummaries
        {
            get
            {
                // Horizontal arrangements force studies not to return vertically stacked
                // summaries; the flag is passed to every GetSummaries call.
                switch (Chart.ChartProperties.ChartSummaryArrangement)
                {
                    case SummaryArrangement.HorizTopRight:
                    case SummaryArrangement.HorizTopLeft:
                    case SummaryArrangement.HorizBottomRight:
                    case SummaryArrangement.HorizBottomLeft:
                        return true;
                }
                return false;
            }
        }

        private bool ShouldMergeSummaries
        {
            get
            {
                // Merging happens when both arrangements name the same corner, whether vertical or
                // horizontal; for example VertTopLeft with HorizTopLeft merges.
                switch (Chart.ChartProperties.ChartSummaryArrangement)
                {
                    case SummaryArrangement.VertTopLeft:
                    case SummaryArrangement.HorizTopLeft:
                        return Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.VertTopLeft ||
                               Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.HorizTopLeft;
                    case SummaryArrangement.VertTopRight:
                    case SummaryArrangement.HorizTopRight:
                        return Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.VertTopRight ||
                               Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.HorizTopRight;
                    case SummaryArrangement.VertBottomLeft:
                    case SummaryArrangement.HorizBottomLeft:
                        return Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.VertBottomLeft ||
                               Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.HorizBottomLeft;
                    case SummaryArrangement.VertBottomRight:
                    case SummaryArrangement.HorizBottomRight:
                        return Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.VertBottomRight ||
                               Chart.ChartProperties.MarketrtSummaryArrangement == SummaryArrangement.HorizBottomRight;
                }
                return false;
            }
        }

        public void PaintPriceScaleTrackLabel(Graphics g, double price, Color color, Font valueScaleFont)
        {
            // Render the submission track price on the Value Scale Positions
            if (mDisplayValueScale && mLayout.ValueScale1Rect != RectangleF.Empty && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Left || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
            {
                mValueScale1.PaintTrackLabel(g, mLayout.ValueScale1Rect, valueScaleFont, ValueScalePosition.Left, mDisplayValueScale, price, color);
            }

            if (mDisplayValueScale && mLayout.ValueScale2Rect != RectangleF.Empty && (mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Right || mChart.ChartProperties.ValueScalePosition == ValueScalePosition.Both))
            {
                mValueScale1.PaintTrackLabel(g, mLayout.ValueScale2Rect, valueScaleFont, ValueScalePosition.Right, mDisplayValueScale, price, color);
            }
        }

        public List<Summary> GetChartSummaries(DateTime tracktime)
        {
            // Order: primary study, studies on the primary market, secondary study, studies on the
            // secondary market, then user objects; Summary.Empty entries are dropped, and studies
            // on neither market contribute nothing.
            List<Summary> summaries = new List<Summary>();
            if (mPrimaryStudy != null)
            {
                // The track value is passed only when a mouse track point exists, so studies can
                // show values at the cursor price.
                List<Summary> primarysummaries = mPrimaryStudy.GetSummaries(tracktime, mMouseTrackPoint == null ? null : (double?) mMouseTrackPoint.Value, ShouldForceNoVerticalSummaries);
                if (primarysummaries.Count > 0)
                {
                    for (int i = 0; i < primarysummaries.Count; i++)
                    {
                        if (primarysummaries[i] != Summary.Empty)
                        {
                            summaries.Add(primarysummaries[i]);
                        }
                    }
                }
            }
            foreach (IStudy study in mStudies)
            {
                if (study.Market == Chart.GetMarket(StudyMarket.Primary))
                {
                    List<Summary> otherstudysummaries = study.GetSummaries(tracktime, mMouseTrackPoint == null ? null : (double?) mMouseTrackPoint.Value, ShouldForceNoVerticalSummaries);
                    if (otherstudysummaries.Count > 0)
                    {
                        for (int i = 0; i < otherstudysummaries.Count; i++)
                        {
                            if (otherstudysummaries[i] != Summary.Empty)
                            {
                                summaries.Add(otherstudysummaries[i]);
                            }
                        }
                    }
                }
            }
            if (mSecondaryStudy != null)
            {
                List<Summary> secondarysummaries = mSecondaryStudy.GetSummaries(tracktime, mMouseTrackPoint == null ? null : (double?)mMouseTrackPoint.Value, ShouldForceNoVerticalSummaries);
                if (secondarysummaries.Count > 0)
                {
                    for (int i = 0; i < secondarysummaries.Count; i++)
                    {
                        if (secondarysummaries[i] != Summary.Empty)
                        {
                            summaries.Add(secondarysummaries[i]);
                        }
                    }
                }
            }

            foreach (IStudy study in mStudies)
            {
                if (study.Market == Chart.GetMarket(StudyMarket.Secondary))
                {
                    List<Summary> otherstudysummaries = study.GetSummaries(tracktime, mMouseTrackPoint == null ? null : (double?) mMouseTrackPoint.Value, ShouldForceNoVerticalSummaries);
                    if (otherstudysummaries.Count > 0)
                    {
                        for (int i = 0; i < otherstudysummaries.Count; i++)
                        {
                            if (otherstudysummaries[i] != Summary.Empty)
                            {
                                summaries.Add(otherstudysummaries[i]);
                            }
                        }
                    }
                }            
            }

            // User objects in the plot area should also be considered for summary output
            foreach (UserObject userobj in mUserObjects)
            {
                Summary s = userobj.GetSummary(tracktime);
                if (s != Summary.Empty)
                {
                    summaries.Add(s);
                }
            }

            return summaries;
        }

        public List<Summary> GetMarketSummaries()
        {
            List<Summary> summaries = new List<Summary>();
            // Market summaries apply only to bar charts; other panels get an empty list.
            if (!(mPrimaryStudy is BarStudy))
            {
                return summaries;
            }

            // Net change and/or high price and/or low price
            if (Chart.ChartProperties.DisplayNetChange || Chart.ChartProperties.DisplayNetChangePercent)
            {
                string netChangeDisplay = Chart.GetNetChangeDisplay();
                // The empty check protects the first-character test; a leading '-' gives a down
                // icon in the negative colour, '+' an up icon in the positive colour, anything
                // else plain black text.
                if (netChangeDisplay != string.Empty)
                {
                    if (netChangeDisplay[0] == '-')
                    {
                        Summary summary = new Summary(SummaryIcon.NetChgDown, netChangeDisplay, Chart.DisplayProperties.NegativeValColor, Summary.TextAlignment.Right);
                        summaries.Add(summary);
                    }
                    else if (netChangeDisplay[0] == '+')
                    {
                        Summary summary = new Summary(SummaryIcon.NetChgUp, netChangeDisplay, Chart.DisplayProperties.PositiveValColor, Summary.TextAlignment.Right);
                        summaries.Add(summary);
                    }
                    else
                    {
                        Summary summary = new Summary(SummaryIcon.Empty, netChangeDisplay, Color.Black, Summary.TextAlignment.Right);
                        summaries.Add(summary);
                    }
                }
            }

            if (Chart.ChartProperties.DisplayMarketTTV)
            {
                Summary summary = new Summary(SummaryIcon.None, string.Format("TTV: {0}", Chart.GetMarket(StudyMarket.Primary).TotalTradedVolume), Chart.DisplayProperties.ForeColor, Summary.TextAlignment.Right);
                summaries.Add(summary);
            }

            if (Chart.ChartProperties.DisplayMarketHigh)
            {
                // High and low show "-" until the market reports a price.
                string marketHighDisplay = "-";
                IMarket data = Chart.GetMarket(StudyMarket.Primary);
                if (data != null && data.HighPrice != null)
                {
                    marketHighDisplay = data.PriceToDisplay(data.HighPrice.Value);
                }
                Summary summary = new Summary(SummaryIcon.None, "High: " + marketHighDisplay, Chart.DisplayProperties.ForeColor, Summary.TextAlignment.Right);
                summaries.Add(summary);
            }

            if (Chart.ChartProperties.DisplayMarketLow)
            {
                string marketLowDisplay = "-";
                IMarket data = Chart.GetMarket(StudyMarket.Primary);
                if (data != null && data.LowPrice != null)
                {
                    marketLowDisplay = data.PriceToDisplay(data.LowPrice.Value);
                }
                Summary summary = new Summary(SummaryIcon.None, "Low: " + marketLowDisplay, Chart.DisplayProperties.ForeColor, Summary.TextAlignment.Right);
                summaries.Add(summary);
            }
            
            return summaries;
        }

        public IEnumerable<Summary> GetNotifications()
        {
            // An iterator, so studies are asked for notifications only while the caller
            // enumerates; the order matches GetChartSummaries without user objects.
            if (mPrimaryStudy != null)
            {
                foreach (Summary summ in mPrimaryStudy.GetNotifications())
                {
                    yield return summ;
                }
            }
            foreach (IStudy study in mStudies)
            {
                if (study.Market == Chart.GetMarket(StudyMarket.Primary))
                {
                    foreach (Summary summ in study.GetNotifications())
                    {
                        yield return summ;
                    }
                }
            }
            if (mSecondaryStudy != null)
            {
                foreach (Summary summ in mSecondaryStudy.GetNotifications())
                {
                    yield return summ;
                }
            }
            foreach (IStudy study in mStudies)
            {
                if (study.Market == Chart.GetMarket(StudyMarket.Secondary))
                {
                    foreach (Summary summ in study.GetNotifications())
                    {
                        yield return summ;
                    }
                }
            }
        }




        private void PaintSummaries(Graphics g, RectangleF plotrect, SummaryArrangement position, Font chartFont, IEnumerable<Summary> summaries)
        {
            // The clip keeps summary text inside the plot area, and the graphics state is restored
            // in finally even if a summary throws.
            GraphicsState gstate = g.Save();
            g.SetClip(plotrect);
            Brush foreColourBrush = new SolidBrush(Chart.ChartProperties.PlotForegroundColor);
            try
            {
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    switch (position)
                    {
                        case SummaryArrangement.VertTopLeft:
                        case SummaryArrangement.VertTopRight:
                        {
                            // Top arrangements stack downward from 3 pixels below the top, each
                            // row advanced by the height the summary actually painted.
                            float tx = plotrect.X + 4;
                            float ty = plotrect.Y + 3;
                            foreach (Summary summary in summaries)
                            {
                                // TextAlign is set on the Summary objects themselves, so the
                                // arrangement decides alignment regardless of what the study set.
                                summary.TextAlign = position == SummaryArrangement.VertTopLeft ? Summary.TextAlignment.Left : Summary.TextAlignment.Right;
                                SizeF worldSize = summary.GetRenderSize(g, new RectangleF(0, 0, plotrect.Width - 8, chartFont.Height + 2), chartFont, mChart.DisplayProperties.ClassicTheme);
                                RectangleF sumRect = new RectangleF(tx, ty, plotrect.Width - 8, chartFont.Height + 2);
                                Size size = summary.Paint(g, sumRect, foreColourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                                ty += size.Height;
                            }
                        }
                            break;

                        case SummaryArrangement.VertBottomLeft:
                        case SummaryArrangement.VertBottomRight:
                        {
                            float tx = plotrect.X + 4;
                            float ty = plotrect.Bottom - 3;
                            // Reversing and stacking upward keeps reading order; with A, B, C, C
                            // is placed lowest, then B, then A on top.
                            summaries = summaries.Reverse();
                            foreach (Summary summary in summaries)
                            {
                                summary.TextAlign = position == SummaryArrangement.VertBottomLeft
                                                        ? Summary.TextAlignment.Left
                                                        : Summary.TextAlignment.Right;
                                SizeF worldSize = summary.GetRenderSize(g, new RectangleF(0, 0, plotrect.Width - 8, chartFont.Height + 2), chartFont,
                                                                        mChart.DisplayProperties.ClassicTheme);
                                ty -= worldSize.Height;
                                RectangleF sumRect = new RectangleF(tx, ty , plotrect.Width - 8, chartFont.Height + 2);
                                Size size = summary.Paint(g, sumRect, foreColourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                            }
                        }
                            break;
                        case SummaryArrangement.HorizTopLeft:
                        {
                            float tx = plotrect.X + 4;
                            float ty = plotrect.Y + 3;
                            foreach (Summary summary in summaries)
                            {
                                summary.TextAlign = Summary.TextAlignment.Left;
                                SizeF worldSize = summary.GetRenderSize(g, new RectangleF(0, 0, plotrect.Width - 8, chartFont.Height + 2), chartFont,
                                                                        mChart.DisplayProperties.ClassicTheme);
                                RectangleF sumRect = new RectangleF(tx, ty, plotrect.Width - 8, chartFont.Height + 2);
                                Size size = summary.Paint(g, sumRect, foreColourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                                // Horizontal left arrangements advance x by each summary's
                                // measured width so items sit side by side.
                                tx += worldSize.Width;
                            }
                        }
                            break;
                        case SummaryArrangement.HorizTopRight:
                        {
                            // Right-aligned rows start 4 pixels in from the plot width and move
                            // left by each item's width, so reversing keeps the original
                            // left-to-right order.
                            float tx = plotrect.Width - 4;
                            float ty = plotrect.Y + 3;
                            summaries = summaries.Reverse();
                            foreach (Summary summary in summaries)
                            {
                                summary.TextAlign = Summary.TextAlignment.Left;
                                SizeF worldSize = summary.GetRenderSize(g, new RectangleF(0, 0, plotrect.Width - 8, chartFont.Height + 2), chartFont,
                                                                        mChart.DisplayProperties.ClassicTheme);
                                tx -= worldSize.Width;
                                RectangleF sumRect = new RectangleF(tx, ty, plotrect.Width - 8, chartFont.Height + 2);
                                Size size = summary.Paint(g, sumRect, foreColourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                            }
                        }
                            break;
                        case SummaryArrangement.HorizBottomLeft:
                        {
                            float tx = plotrect.X + 4;
                            foreach (Summary summary in summaries)
                            {
                                summary.TextAlign = Summary.TextAlignment.Left;
                                SizeF worldSize = summary.GetRenderSize(g, new RectangleF(0, 0, plotrect.Width - 8, chartFont.Height + 2), chartFont,
                                                                        mChart.DisplayProperties.ClassicTheme);
                                // Bottom rows compute y for each item from its own height, so
                                // every item ends 3 pixels above the plot bottom.
                                float ty = plotrect.Bottom - 3 - worldSize.Height;
                                RectangleF sumRect = new RectangleF(tx, ty, plotrect.Width - 8, chartFont.Height + 2);
                                Size size = summary.Paint(g, sumRect, foreColourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                                tx += worldSize.Width;
                            }
                        }
                            break;
                        case SummaryArrangement.HorizBottomRight:
                        {
                            float tx = plotrect.Width - 4;
                            summaries = summaries.Reverse();
                            foreach (Summary summary in summaries)
                            {
                                summary.TextAlign = Summary.TextAlignment.Left;
                                SizeF worldSize = summary.GetRenderSize(g, new RectangleF(0, 0, plotrect.Width - 8, chartFont.Height + 2), chartFont,
                                                                        mChart.DisplayProperties.ClassicTheme);
                                tx -= worldSize.Width;
                                float ty = plotrect.Bottom - 3 - worldSize.Height;
                                RectangleF sumRect = new RectangleF(tx, ty, plotrect.Width - 8, chartFont.Height + 2);
                                Size size = summary.Paint(g, sumRect, foreColourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                            }
                        }
                            break;
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ChartPanel.PaintSummaries(), Error painting summaries: {0}", e.ToString());
            }
            finally
            {
                g.Restore(gstate);
            }
        }


        /// <summary>
        /// Paints notifications in the from the bottom of the plot up at the bottom left of the plot.
        /// </summary>
        /// <param name="g"></param>
        /// <param name="plotrect"></param>
        /// <param name="chartFont"></param>
        /// <param name="summaries"></param>
        private void PaintNotifications(Graphics g, RectangleF plotrect, Font chartFont, IEnumerable<Summary> summaries)
        {
            // Notifications use a fixed row height of font height plus 2 and stack upward from the
            // bottom-left, so the first notification is lowest; text is always black.
            GraphicsState gstate = g.Save();
            g.SetClip(plotrect);
            try
            {
                float tx = plotrect.X + 4;
                float ty = plotrect.Bottom - 3;
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Brush colourBrush = Brushes.Black;
                    foreach (Summary summary in summaries)
                    {
                        ty -= (chartFont.Height + 2);
                        RectangleF sumRect = new RectangleF(tx, ty, plotrect.Width - 8, chartFont.Height + 2);
                        Size size = summary.Paint(g, sumRect, colourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
                    }
                }
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ChartPanel.PaintNotifications(), Error painting notifications: {0}", e.ToString());
            }
            finally
            {
                g.Restore(gstate);
            }
        } 

        private void PaintMarketModeCountdownSummary(Graphics g, RectangleF plotrect, Font chartFont,
                                                     Summary modeChangeSummary)
        {
            // A null summary is ignored so callers need not check first.
            if (modeChangeSummary == null)
            {
                return;
            }

            float summaryWidth = 50;
            // Here ty carries the horizontal position and tx the vertical one, matching their
            // order in the RectangleF constructor; a plot at x 60 and 452 wide gives a 50-wide box
            // starting at x 261.
            float ty = plotrect.X + ((plotrect.Width / 2) - (summaryWidth / 2));
            float tx = plotrect.Y + 3;
            using (DisposableCollection disposables = new DisposableCollection())
            {
                Brush colourBrush = new SolidBrush(Chart.ChartProperties.PlotForegroundColor);
                RectangleF sumRect = new RectangleF(ty, tx, summaryWidth, chartFont.Height + 2);
                modeChangeSummary.Paint(g, sumRect, colourBrush, chartFont, mChart.DisplayProperties.ClassicTheme);
            }
        }

        private void DrawPlotArea(PaintArgs p)
        {
            GraphicsState gstate = p.Graphics.Save();
            try
            {
                // High-speed smoothing is set for grid drawing and undone by the Restore in
                // finally.
                p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    Brush bkgnd = new SolidBrush(mChart.ChartProperties.PlotBackgroundColor);
                    disposables.Add(bkgnd);
                    Pen pn2 = new Pen(mChart.DisplayProperties.ForeColor);
                    disposables.Add(pn2);
                    Pen gridlines = new Pen(mChart.ChartProperties.GridlineColor);
                    disposables.Add(gridlines);
                    Pen gridlines1 = new Pen(mChart.ChartProperties.GridlineColor);
                    gridlines1.DashStyle = DashStyle.Dot;
                    disposables.Add(gridlines1);
                    Pen pnScaleBreak = new Pen(Color.FromArgb(30, Color.Blue), 1);
                    disposables.Add(pnScaleBreak);

                    // The background is always filled; with an empty plot range nothing else, not
                    // even the border, is drawn.
                    p.Graphics.FillRectangle(bkgnd, p.PlotRect);

                    if (p.PlotRange.IsEmpty)
                    {
                        return;
                    }

                    // Draw the horizontal gridlines
                    if (mShowHorizontalGridlines)
                    {
                        // If chart is PF use the box sizes to draw the lines
                        if (Chart.BarInterval.ChartType == ChartType.PointAndFigure)
                        {
                            // Point-and-figure gridlines follow boxes. Starting one interval above
                            // the top and snapping to a value gives a box position; half an
                            // interval is added so lines fall between boxes, and only lines
                            // strictly inside the plot are drawn.
                            PriceScale scale = p.ValueScale as PriceScale;
                            if (scale != null)
                            {
                                double timeAtChartStart = scale.PositionValue(p.PlotRect.Top - scale.IntervalSize, true);
                                float chartStartValueScalePosition = scale.ValuePosition(timeAtChartStart);
                                float tickSize = scale.IntervalSize;

                                chartStartValueScalePosition += tickSize / 2;
                                while (chartStartValueScalePosition < p.PlotRect.Bottom)
                                {
                                    if (chartStartValueScalePosition > p.PlotRect.Top)
                                    {
                                        p.Graphics.DrawLine(gridlines, p.PlotRect.Left + 1, chartStartValueScalePosition, p.PlotRect.Right - 1, chartStartValueScalePosition);
                                    }
                                    chartStartValueScalePosition += tickSize;
                                }
                            }
                        }
                        else
                        {
                            float[] intervals = p.ValueScale.GetMajorIntervalPositions();
                            foreach (float pos in intervals)
                            {
                                // Major interval lines on the plot edges are skipped because the
                                // border is drawn there.
                                if (pos != p.PlotRect.Top && pos != p.PlotRect.Bottom)
                                {
                                    p.Graphics.DrawLine(gridlines, p.PlotRect.Left + 1, pos, p.PlotRect.Right - 1, pos);
                                }
                            }
                        }
                    }

                    // Draw the vertical gridlines
                    if (mShowVerticalGridlines)
                    {
                        if (Chart.BarInterval.ChartType == ChartType.PointAndFigure)
                        {
                            // convert start x position to a time
                            DateTime timeAtChartStart = p.TimeScale.GetPositionTime(p.PlotRect.Left - p.TimeScale.IntervalSize, true);
                            // On every period - draw a gridline
                            float chartStartTimeScalePosition = p.TimeScale.GetTimePosition(timeAtChartStart);
                            float intervalWidth = p.TimeScale.IntervalSize;

                            chartStartTimeScalePosition += intervalWidth / 2;

                            while (chartStartTimeScalePosition < p.PlotRect.Right)
                            {
                                if (chartStartTimeScalePosition > p.PlotRect.Left)
                                {
                                    p.Graphics.DrawLine(gridlines, chartStartTimeScalePosition, p.PlotRect.Top + 1, chartStartTimeScalePosition, p.PlotRect.Bottom - 1);
                                }
                                chartStartTimeScalePosition += intervalWidth;
                            }
                        }
                        else
                        {
                            float[] intervals = p.TimeScale.GetIntervalPositions();
                            foreach (float pos in intervals)
                            {
                                if (pos != p.PlotRect.Left && pos != p.PlotRect.Right)
                                {
                                    p.Graphics.DrawLine(gridlines, pos, p.PlotRect.Top + 1, pos, p.PlotRect.Bottom - 1);
                                }
                            }
                        }
                    }

                    // Highlight trade days when intraday chart
                    if (mChart.ChartProperties.HighlightTradeDays && p.ChartInterval < BarInterval.OneDay)
                    {
                        try
                        {
                            BarDataSeries series = mChart.GetBarData(mPrimaryStudy.Market, mChart.DataLoadArgs);
                            if (series != null)
                            {
                                if (mChart.ChartProperties.TradeDayHighlight == ChartProperties.TradeDayHighlightMethod.Background)
                                {
                                    Brush day = new SolidBrush(Color.FromArgb(50, DrawingUtil.Darken(mChart.ChartProperties.PlotBackgroundColor, 50)));
                                    disposables.Add(day);

                                    TradeDateDataPoint[] days = series.GetTradeDaysBetween(p.PlotRange);
                                    int start = days.Length == 0 ? 0 : series.GetTradeDateIndex(days[0].Time);
                                    int tbs = series.CountTradeDates;
                                    // Day index start+i is shaded when its parity equals the total
                                    // day count's parity; with 10 days start 3 begins at i 1,
                                    // start 4 at i 0, so shading stays fixed while scrolling.
                                    for (int i = (start % 2 == tbs % 2 ? 0 : 1); i < days.Length; i += 2)
                                    {
                                        Range<float> posns = p.TradeDateScale.GetTradeDatePositionsRange(days[i].TradeDate);
                                        float start2 = posns.Start;
                                        float end = posns.End;
                                        start2 = Math.Max(start2, p.PlotRect.Left);
                                        end = Math.Min(end, p.PlotRect.Right);
                                        if (end > start2)
                                        {
                                            p.Graphics.FillRectangle(day, start2, p.PlotRect.Top, end - start2, p.PlotRect.Height);
                                        }
                                    }
                                }
                                else if(mChart.ChartProperties.TradeDayHighlight == ChartProperties.TradeDayHighlightMethod.Box)
                                {
                                    Color gridlinecol = DrawingUtil.ContrastingColor(mChart.ChartProperties.PlotBackgroundColor);
                                    Pen box = new Pen(gridlinecol, 0);
                                    box.DashStyle = DashStyle.Custom;
                                    box.DashPattern = new float[] { 4.0F, 3.0F };
                                    disposables.Add(box);

                                    TradeDateDataPoint[] days = series.GetTradeDaysBetween(p.PlotRange);
                                    int start = days.Length == 0 ? 0 : series.GetTradeDateIndex(days[0].Time);
                                    int tbs = series.CountTradeDates;
                                    for (int i = 0; i < days.Length; i++)
                                    {
                                        // Box mode skips the current trade day and boxes each
                                        // earlier visible day around its price range.
                                        if (days[i].TradeDate != series.GetCurrentTradeDay().TradeDate)
                                        {
                                            Range<float> posns = p.TradeDateScale.GetTradeDatePositionsRange(days[i].TradeDate);
                                            float start2 = posns.Start;
                                            float end = posns.End;
                                            start2 = Math.Max(start2, p.PlotRect.Left);
                                            end = Math.Min(end, p.PlotRect.Right);
                                            if (end > start2)
                                            {
                                                TimeRange dayrange = p.TimeScale.GetTimeRangeCoveringPositionRange(posns, false);

                                                if (mPrimaryStudy is BarStudy)
                                                {
                                                    Range<double> vals = mChart.PrimaryBars.BarData.GetPriceRange(dayrange);
                                                    if (!vals.IsEmpty)
                                                    {
                                                        // The box is widened by half a price interval at top
                                                        // and bottom so it encloses whole bars, not just
                                                        // their centre prices.
                                                        float inflation = (p.ValueScale is PriceScale) ? ((PriceScale) p.ValueScale).IntervalSize/2.0F : 0.0F;
                                                        float top = p.ValueScale.ValuePosition(vals.End) - inflation;
                                                        float bottom = p.ValueScale.ValuePosition(vals.Start) + inflation;
                                                        p.Graphics.DrawRectangle(box, start2, top, (end - start2), bottom - top);
                                                    }
                                                }
                                                else
                                                {
                                                    // For non-bar primary studies only a dashed line at
                                                    // the day's end is drawn.
                                                    p.Graphics.DrawLine(box, end, p.PlotRect.Top, end, p.PlotRect.Bottom);
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        catch (Exception err)
                        {
                            Tracing.ErrorTrace("ChartPanel.DrawPlotArea(), Error: {0}", err);
                        }
                    }

                    float[] scaleBreaks = p.TimeScale.GetScaleBreakPositions();
                    foreach (float pos in scaleBreaks)
                    {
                        if (pos != p.PlotRect.Left && pos != p.PlotRect.Right)
                        {
                            // Scale breaks are drawn as two faint lines one pixel either side of
                            // the break.
                            p.Graphics.DrawLine(pnScaleBreak, pos - 1, p.PlotRect.Top + 1, pos - 1, p.PlotRect.Bottom - 1);
                            p.Graphics.DrawLine(pnScaleBreak, pos + 1, p.PlotRect.Top + 1, pos + 1, p.PlotRect.Bottom - 1);
                        }
                    }

                    p.Graphics.DrawRectangle(pn2, p.PlotRect.X, p.PlotRect.Y, p.PlotRect.Width, p.PlotRect.Height);
                }
            }
            catch (Exception err)
            {
                Tracing.ErrorTrace("ChartPanel.DrawPlotArea(), Error: {0}", err.ToString());
            }
            finally
            {
                p.Graphics.Restore(gstate);
            }
        }


        private void DrawCrosshairs(PaintArgs p, DateTime tracktime)
        {
            using (DisposableCollection disposables = new DisposableCollection())
            {
                // Nothing is drawn without a real track time, and nothing if the track time lies
                // left of the plot.
                if (tracktime != DateTime.MaxValue && tracktime != DateTime.MinValue)
                {
                    // Tool marker has a different set of cross hairs
                    if (mChart.ChartTool == ChartTool.Marker)
                    {
                        // Draw an approximate bar width vertical marker
                        float barwidth = BarStudy.GetBarWidth(p.TimeScale.IntervalSize, true);
                        Color teal = Color.FromArgb(75, Color.Blue);
                        Pen cross2 = new Pen(teal, barwidth);
                        disposables.Add(cross2);

                        float x = p.TimeScale.GetTimePosition(tracktime);
                        if (x < p.PlotRect.Left)
                        {
                            return;
                        }
                        p.Graphics.DrawLine(cross2, x, p.PlotRect.Top, x, p.PlotRect.Bottom);
                    }
                    else
                    {
                        Color cols1 = Color.FromArgb(75, mChart.ChartProperties.CrosshairColor);
                        Pen cross = p.GC.GetPen(cols1, mChart.ChartProperties.CrosshairThickness);
                        float x = p.TimeScale.GetTimePosition(tracktime);
                        if (x < p.PlotRect.Left)
                        {
                            return;
                        }
                        // The vertical line is suppressed while submit tracking, leaving only the
                        // horizontal price line.
                        if (!mChart.IsSubmitTracking)
                        {
                            p.Graphics.DrawLine(cross, x, p.PlotRect.Top, x, p.PlotRect.Bottom);
                        }
                        if (mMouseTrackPoint != null || mSubmitTrackPrice != null)
                        {
                            // The mouse track point wins over the submit price when both exist.
                            double trackPrice = mMouseTrackPoint != null ? mMouseTrackPoint.Value : (double)mSubmitTrackPrice;

                            float y = p.ValueScale.ValuePosition(trackPrice);

                            p.Graphics.DrawLine(cross, p.PlotRect.Left, y, p.PlotRect.Right, y);
                        }
                    }
                }
            }
        }

        public static void PaintFills(PaintArgs p, OrderDisplayOptions opts, DataSeries<Fill> fills)
        {
            // Static, so it uses only the arguments; nothing is drawn when there are no fills or
            // fills are hidden.
            if (fills.Count == 0 || !opts.DisplayFills)
            {
                return;
            }

            GraphicsState gstate = p.Graphics.Save();
            try
            {
                p.Graphics.SetClip(p.PlotRect);
                using (DisposableCollection disposables = new DisposableCollection())
                {
                    float crossSize = 4;
                    Pen fillBidPen = new Pen(p.DisplayProperties.BidColor, crossSize/1.5f);
                    fillBidPen.EndCap = LineCap.Flat;
                    disposables.Add(fillBidPen);

                    Pen fillOfferPen = new Pen(p.DisplayProperties.OfferColor, crossSize/1.5f);
                    fillOfferPen.EndCap = LineCap.Flat;
                    disposables.Add(fillOfferPen);

                    // Only fills in the visible range are drawn, closed at the start and open at
                    // the end; zero-volume, busted and hidden rollover fills are skipped.
                    foreach (Fill fill in fills.PointsBetween(p.PlotRange, RangeType.ClosedOpen))
                    {
                        // Skip no value fills
                        if (fill.Volume <= 0 || fill.IsBusted)
                        {
                            continue;
                        }

                        if (!opts.DisplayRolloverPositions && fill.IsRollover)
                        {
                            continue;
                        }

                        float y = p.ValueScale.ValuePosition(fill.Value);
                        float x = p.TimeScale.GetTimePosition(fill.Time);

                        // Only paint if it is on the plotted area
                        if (p.PlotRect.IntersectsWith(new RectangleF(x - crossSize, y - crossSize, 2*crossSize, 2*crossSize)))
                        {
                            Pen drawpen = Pens.Black;

                            if (fill.Side == Side.Buy)
                            {
                                drawpen = fillBidPen;
                            }
                            else if (fill.Side == Side.Sell)
                            {
                                drawpen = fillOfferPen;
                            }

                            p.Graphics.DrawLine(drawpen, x - crossSize, y - crossSize, x + crossSize, y + crossSize);
                            p.Graphics.DrawLine(drawpen, x - crossSize, y + crossSize, x + crossSize, y - crossSize);
                        }
                    }
                }
            }
            catch (Exception err)
            {
                Tracing.ErrorTrace("ChartPanel.PaintFills(), Render error: {0}", err);
            }
            finally
            {
                p.Graphics.Restore(gstate);
            }
        }

        internal void SetMouseCursor(Point pt)
        {
            // The cursor is left alone during a gesture so the handler's cursor, such as the
            // closed hand, stays.
            if (mMouseTarget != null)
            {
                return;
            }

            bool ctrlPressed = (Control.ModifierKeys & Keys.Control) == Keys.Control;
            bool shiftPressed = (Control.ModifierKeys & Keys.Shift) == Keys.Shift;

            ChartRegion region = GetHitRegion(pt);
            UserObject uo = GetUserObjectAtPosition(pt.X, pt.Y);

            switch (region)
            {
                case ChartRegion.None:
                    ChangeCursor(null);
                    break;

                case ChartRegion.PlotArea:
                    // With the pointer, Ctrl shows a cross and Shift an open hand; over an object
                    // its own cursor wins, then an arrow over a handle or a move cursor over the
                    // body.
                    if (mChart.ChartTool == ChartTool.Pointer)
                    {
                        if (ctrlPressed)
                        {
                            ChangeCursor(Cursors.Cross);
                        }
                        else if (shiftPressed)
                        {
                            ChangeCursor(ChartCursors.HandOpen);
                        }
                        else if (uo != null)
                        {
                            // is the user object keen to handle the mouse hot spot?
                            Cursor uoc = uo.GetCursor(pt.X, pt.Y);
                            if (uoc != null)
                            {
                                ChangeCursor(uoc);
                            }
                            else
                            // is it over a handle?
                            if (!uo.OnHandle(pt.X, pt.Y))
                            {
                                ChangeCursor(Cursors.SizeAll); // moveXY
                            }
                            else
                            {
                                ChangeCursor(Cursors.Arrow); // pointer
                            }
                        }
                        else
                        {
                            // empty area.
                            ChangeCursor(null);
                        }
                    }
                    else if (mChart.ChartTool != ChartTool.Crosshair)
                    {
                        ChartToolAttribute attr = ChartToolAttribute.GetToolAttribute(mChart.ChartTool);
                        if (mChart.ChartTool == ChartTool.Marker)
                        {
                            ChangeCursor(Cursors.IBeam);
                        }
                        else if (attr.PanelType == PanelType.Primary && !(PrimaryStudy is BarStudy))
                        {
                            ChangeCursor(Cursors.No);
                        }
                        else
                        {
                            ChangeCursor(ChartCursors.Pen);
                        }
                    }
                    break;

                case ChartRegion.PriceScaleAutoToggleButton:
                    ChangeCursor(null);
                    break;

                case ChartRegion.TimeScale:
                    ChangeCursor(Cursors.NoMoveHoriz);
                    break;

                case ChartRegion.ValueScale1:
                    if (mValueScale1 is PriceScale)
                    {
                        ChangeCursor(Cursors.NoMoveVert);
                    }
                    else
                    {
                        ChangeCursor(null);
                    }
                    break;

                case ChartRegion.ValueScale2:
                    // The right scale area shows a vertical-move cursor when either scale can
                    // scroll, matching MouseDown's fallback to scale 1.
                    if (mValueScale2 is PriceScale || mValueScale1 is PriceScale)
                    {
                        ChangeCursor(Cursors.NoMoveVert);
                    }
                    else
                    {
                        ChangeCursor(null);
                    }
                    break;

                default:
                    ChangeCursor(null);
                    break;
            }
        }

        private void ChangeCursor(Cursor cur)
        {
            // Null means the default cursor, and the chart cursor is assigned only when it differs
            // to avoid needless cursor updates.
            if (cur == null)
            {
                if (mChart.Cursor != Cursors.Default)
                {
                    mChart.Cursor = Cursors.Default;
                }
            }
            else if (mChart.Cursor != cur)
            {
                mChart.Cursor = cur;
            }
        }

        internal bool IsSubmitTracking
        {
            get { return mSubmitTrackPrice != null; }
        }

        #region Utilities
        private Range<double> GetValueRange(IStudy study, TimeRange plotrange, bool coverdatarange)
        {
            // Combines the scale value ranges of every study on the same market as the given
            // study, so shared markets share one fitted range.
            if (study == null)
            {
                return Range<double>.Empty;
            }

            if (coverdatarange)
            {
				// With coverdatarange the time range becomes the study's whole series range; the
				// fallbacks below then test against that range too.
				if (study.BarData != null && !study.BarData.IsEmpty)
				{
				    plotrange = study.BarData.SeriesTimeRange;
				}
            }

            Range<double> profilerange = study.GetScaleValueRange(plotrange);

            IBarDataPoint latest = null;
            
            if (mPrimaryStudy != null && mPrimaryStudy.Market == study.Market)
            {
                profilerange = profilerange.Expanded(mPrimaryStudy.GetScaleValueRange(plotrange));
                // The latest bar is known only when the primary study shares the market; it feeds
                // the working-order fallback.
                latest = mPrimaryStudy.BarData.GetLastBar();
            }

            if (mSecondaryStudy != null && mSecondaryStudy.Market == study.Market)
            {
                profilerange = profilerange.Expanded(mSecondaryStudy.GetScaleValueRange(plotrange));
            }

            foreach (IStudy s in mStudies)
            {
                if (s.Market == study.Market)
                {
                    profilerange = profilerange.Expanded(s == null ? default (Range<double>) : s.GetScaleValueRange(plotrange));
                }
            }

            
            // Can't auto scale if there is no data in range - impacts initial display if order
            // ladder is active from start of the day.
            if (profilerange.IsEmpty && study is BarStudy && Chart.OrderDisplayOptions.DisplayOrders)
            {
                if (plotrange.Contains(HighResolutionDateTime.Now) || (latest != null && plotrange.Contains(latest.Time)))
                {
                    PositionWorkingOrders pwo = mChart.GetWorkingOrders();
                    if (pwo != null)
                    {
                        profilerange = profilerange.Expanded(pwo.TickPriceRange());
                    }
                }
            }

            // Also need to consider user objects
            if (profilerange.IsEmpty && Chart.GetStudyMarket(study.Market) == StudyMarket.Primary)
            {
                // No custom range for price range set. Looking for an object to set a range.
                foreach (UserObject uo in mUserObjects)
                {
                    // Skip the selection rectangle - it is no valid for this calculation...
                    if (uo is SelectionRect)
                    {
                        continue;
                    }

                    // Skip objects with no price range.
                    if (uo.ValueRange == Range<double>.Infinite)
                    {
                        continue;
                    }

                    // Ignore objects not in the view
                    if (!plotrange.Intersects(uo.TimeRange))
                    {
                        continue;
                    }

                    profilerange = profilerange.Expanded(uo.ValueRange);
                }
            }

            return profilerange;
        }

        private void ConfigureValueScales()
        {
            // Scales are created only when missing, so existing zoom and scroll settings survive
            // study changes; scale 2 exists only with a secondary study.
            if (mPrimaryStudy != null && mValueScale1 == null)
            {
                mValueScale1 = mPrimaryStudy.CreateValueScale();
            }

            if (mSecondaryStudy != null)
            {
                if (mValueScale2 == null)
                {
                    mValueScale2 = mSecondaryStudy.CreateValueScale();
                }
            }
            else
            {
                mValueScale2 = null;
            }
        }
        #endregion

        #region Selections
        public UserObject GetUserObjectAtPosition(int x, int y)
        {
            // The last hit in list order wins, which is the object painted topmost.
            UserObject rtn = null;

            // Iterate through all the objects and find if any are in hit range and include any object where HitTest passes

            foreach (UserObject uo in mUserObjects)
            {
                if (uo.HitTest(x, y))
                {
                    rtn = uo;
                }
                else
                {
                    // Objects not under the point lose their hover highlight, and MouseMove relies
                    // on this to clear old highlights.
                    if (uo.ObjectState == ObjectState.Highlighted)
                    {
                        uo.ObjectState = ObjectState.None;
                    }
                }
            }

            return rtn;
        }

        public OrderHandle GetOrderDetailAtPosition(int x, int y)
        {
            // Returns null when orders are hidden or no handles were recorded by the last paint.
            if (Chart.OrderDisplayOptions.DisplayOrders && mOrderHandles.Count > 0)
            {
                OrderHandle maxHitHandle = null;

                // Most recently inserted handles should be considered first.
                for (int i = mOrderHandles.Count - 1; i >= 0; i--)
                {
                    OrderHandle h = mOrderHandles[i];
                    if (h.HitTest(x, y))
                    {
                        if (!h.Value.IsEmpty)
                        {
                            if (maxHitHandle == null || h.Type > maxHitHandle.Type)
                            {
                                maxHitHandle = h;
                            }
                        }
                    }
                }

                return maxHitHandle;
            }
            
            return null;
        }



        public DataPoint GetMouseTrackPoint(StudyMarket market, int x, int y)
        {
            // Does not snap to bars; it snaps to the scale according to the chart's SnapTimes
            // setting.
            return GetMouseTrackPoint(market, x, y, false, mChart.SnapTimes);
        }

        /// <summary>
        /// Mouse Track point - not the selection point - This point needs to snap to items on the chart
        /// </summary>
        /// <param name="market"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="snaptodata"></param>
        /// <param name="snaptoscale"></param>
        /// <returns></returns>
        public DataPoint GetMouseTrackPoint(StudyMarket market, int x, int y, bool snaptodata, bool snaptoscale)
        {
            // Before the first buffered paint this returns DateTime.MinValue and 0. Pixels become
            // a value on scale 1, or scale 2 for the secondary market, and a time, snapped when
            // either flag is set.
            if (mChartParams != null)
            {
                IValueScale scale = mChartParams.ValueScale1;
                if (market == StudyMarket.Secondary && mChartParams.ValueScale2 != null)
                {
                    scale = mChartParams.ValueScale2;
                }

                double value = scale.PositionValue(y, snaptodata || snaptoscale);
                DateTime time = mChartParams.TimeScale.GetPositionTime(x, snaptodata || snaptoscale);

                if (!snaptodata)
                {
                    return new DataPoint(time, value);
                }

                if (mPrimaryStudy != null)
                {
                    if (mPrimaryStudy is BarStudy)
                    {
                        BarDataSeries data = mPrimaryStudy.BarData;
                        if (data != null)
                        {
                            // Snapping to data picks the nearest bar and its closest price; for a
                            // bar 100/105/98/102 and cursor 103.8 the distances 3.8, 1.2, 5.8, 1.8
                            // choose the high, 105.
                            IBarDataPoint pt = data.GetNearestBar(time);
                            if (pt != null)
                            {
                                // Line charts always snap to the close, because only closes are
                                // plotted.
                                if (((BarStudy)mPrimaryStudy).BarType == BarChartType.Line)
                                {
                                    return new DataPoint(pt.Time, pt.Close);
                                }
                                double d_open = Math.Abs(pt.Open - value);
                                double d_high = Math.Abs(pt.High - value);
                                double d_low = Math.Abs(pt.Low - value);
                                double d_close = Math.Abs(pt.Close - value);

                                // Find the closest price
                                double d = d_open;
                                double p = pt.Open;
                                // Ties keep the earlier price in open, high, low, close order
                                // because every comparison is strict.
                                if (d_high < d)
                                {
                                    p = pt.High;
                                    d = d_high;
                                }
                                if (d_low < d)
                                {
                                    p = pt.Low;
                                    d = d_low;
                                }
                                if (d_close < d)
                                {
                                    p = pt.Close;
                                    d = d_close;
                                }

                                return new DataPoint(pt.Time, p);
                            }
                        }
                        return new DataPoint(time, value);
                    }
                    // For data-provider primary studies the point snaps to the primary field of
                    // the nearest item.
                    if (mPrimaryStudy is IDataProvider)
                    {
                        IDataSource data = ((IDataProvider)mPrimaryStudy).Data;
                        DataField primary = ((IDataProvider)mPrimaryStudy).DataDefinition.PrimaryField;
                        if (data != null && primary != null)
                        {
                            IDataSourceValue dataPoint = data.GetNearestItem(time);
                            if (dataPoint != null)
                            {
                                double primaryVal = (double)primary.GetFieldValue(dataPoint);
                                return new DataPoint(dataPoint.Time, primaryVal);
                            }
                        }
                    }
                }

                return new DataPoint(time, value);
            }
            return new DataPoint(DateTime.MinValue, 0);
        }

        // Used for rendering items in the correct locations
        public Point GetDataPointPosition(StudyMarket market, DataPoint pt)
        {
            // Returns Point.Empty before the first buffered paint; otherwise the time and value
            // are rounded to whole pixels on the matching scale.
            if (mChartParams == null)
            {
                return Point.Empty;
            }

            IValueScale scale = mChartParams.ValueScale1;

            if (market == StudyMarket.Secondary && mChartParams.ValueScale2 != null)
            {
                scale = mChartParams.ValueScale2;
            }

            int x = (int) Math.Round((double) mChartParams.TimeScale.GetTimePosition(pt.Time), 0);
            int y = (int) Math.Round((double) scale.ValuePosition(pt.Value), 0);

            return new Point(x, y);
        }

        /// <summary>
        /// The selection point must snap to items on the chart, with an offset if unsnapped.
        /// </summary>
        /// <param name="market"></param>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <param name="snaptodata"></param>
        /// <param name="snaptoscale"></param>
        /// <returns></returns>
        public AnchorPoint GetMouseAnchorPoint(StudyMarket market, int x, int y, bool snaptodata, bool snaptoscale)
        {
            // Unlike the track point, an anchor stores the cursor's distance from the nearest bar
            // in time-index units, so objects placed between bars keep their position.
            if (mChartParams != null)
            {
                IValueScale scale = mChartParams.ValueScale1;

                if (market == StudyMarket.Secondary && mChartParams.ValueScale2 != null)
                {
                    scale = mChartParams.ValueScale2;
                }

                double value = scale.PositionValue(y, snaptodata || snaptoscale);
                DateTime time = mChartParams.TimeScale.GetPositionTime(x, snaptodata || snaptoscale);

                // Compute a text offset from the real chart pixel spot to the snapped position and adjust x/y accordingly
                float offset = 0;
                if (mPrimaryStudy != null && mPrimaryStudy.BarData != null)
                {
                    IBarDataPoint pt = mPrimaryStudy.BarData.GetNearestBar(time);
                    // Example: nearest bar at index 120 and cursor at 120.4 store time 120 with
                    // offset -0.4; GetAnchorPointPosition later computes 120 - (-0.4) = 120.4.
                    if (pt != null && pt.Time != time)
                    {
                        float t1 = mChartParams.TimeScale.GetTimeIndex(pt.Time);
                        float t2 = mChartParams.TimeScale.GetTimeIndex(time);

                        time = pt.Time;
                        offset = t1 - t2;
                    }
                }

                if (!snaptodata)
                {
                    return new AnchorPoint(time, offset, value);
                }

                if (mPrimaryStudy != null)
                {
                    if (mPrimaryStudy is BarStudy)
                    {
                        BarDataSeries data = mPrimaryStudy.BarData;
                        if (data != null)
                        {
                            IBarDataPoint pt = data.GetNearestBar(time);
                            if (pt != null)
                            {
                                if (((BarStudy)mPrimaryStudy).BarType == BarChartType.Line)
                                {
                                    // Anchors snapped to a price have zero offset because they sit
                                    // exactly on the bar.
                                    return new AnchorPoint(pt.Time, 0, pt.Close);
                                }
                                double d_open = Math.Abs(pt.Open - value);
                                double d_high = Math.Abs(pt.High - value);
                                double d_low = Math.Abs(pt.Low - value);
                                double d_close = Math.Abs(pt.Close - value);

                                // Find the closest price
                                double d = d_open;
                                double p = pt.Open;
                                if (d_high < d)
                                {
                                    p = pt.High;
                                    d = d_high;
                                }
                                if (d_low < d)
                                {
                                    p = pt.Low;
                                    d = d_low;
                                }
                                if (d_close < d)
                                {
                                    p = pt.Close;
                                    d = d_close;
                                }

                                return new AnchorPoint(pt.Time, 0, p);
                            }
                        }
                        return new AnchorPoint(time, offset, value);
                    }
                    if (mPrimaryStudy is IDataProvider)
                    {
                        IDataSource data = ((IDataProvider)mPrimaryStudy).Data;
                        DataField primary = ((IDataProvider)mPrimaryStudy).DataDefinition.PrimaryField;
                        if (data != null && primary != null)
                        {
                            IDataSourceValue dataPoint = data.GetNearestItem(time);
                            if (dataPoint != null)
                            {
                                double primaryVal = (double)primary.GetFieldValue(dataPoint);
                                return new AnchorPoint(dataPoint.Time, 0, primaryVal);
                            }
                        }
                    }
                }

                return new AnchorPoint(time, offset, value);
            }
            return new AnchorPoint(DateTime.MinValue, 0, 0);
        }

        // Used for rendering items in the correct locations
        public Point GetAnchorPointPosition(StudyMarket market, AnchorPoint pt)
        {
            // Rebuilds the position from the time index minus the stored offset, so anchor
            // placement follows time-scale changes instead of fixed pixels.
            if (mChartParams == null)
            {
                return Point.Empty;
            }

            IValueScale scale = mChartParams.ValueScale1;

            if (market == StudyMarket.Secondary && mChartParams.ValueScale2 != null)
            {
                scale = mChartParams.ValueScale2;
            }

            // Pixel and height offset elements must be computed on a time basis - because
            // time is driving the chart width? Need to go back to times and reconstruct
            // the position of the point
            float index = mChartParams.TimeScale.GetTimeIndex(pt.Time);
            index = index - pt.Offset;

            int x = (int) Math.Round((double) mChartParams.TimeScale.GetIndexPosition(index), 0);
            int y = (int) Math.Round((double) scale.ValuePosition(pt.Value), 0);

            return new Point(x, y);
        }

        public TimePos PositionToTimeScale(float position)
        {
            // Converts a pixel to the nearest bar's time plus the fractional number of intervals
            // from that bar, so positions between bars survive conversion.
            TimeScale timescale = mChart.GetTimeScale();
            BarDataSeries data = mChart.GetBarData(mPrimaryStudy.Market, timescale.Args);
            DateTime time = timescale.GetPositionTime(position, false);

            if (data == null)
            {
                Tracing.WarnTrace("ChartPanel.PositionToTimeScale(), Warning: No active bar series.");
                // Without data or bars, the raw time is returned with zero offset.
                return new TimePos(time, 0);
            }

            IBarDataPoint pt = data.GetNearestBar(time);
            if (pt == null)
            {
                Tracing.InfoTrace("ChartPanel.PositionToTimeScale(), Warning: No data points in series.");
                return new TimePos(time, 0);
            }

            float offset = timescale.Args.IntervalsBetweenF(time, pt.Time);

            return new TimePos(pt.Time, offset);
        }

        public float TimeScaleToPosition(TimePos pos)
        {
            TimeScale timescale = mChart.GetTimeScale();
            // Passes the stored time and offset to the time scale to get back a pixel position.
            float position = timescale.ScaleToPosition(pos);
            return position;
        }
        #endregion

        /// <summary>
        /// A description of the chart panel.
        /// </summary>
        public string ObjectName
        {
            get
            {
                // Always returns the same fixed name.
                string rtn = "Bar Chart";
                return rtn;
            }
        }

        /// <summary>
        /// An ID - used to link selections etc
        /// </summary>
        public string ObjectId
        {
            get
            {
                return mId;
            }
        }

        /// <summary>
        /// A category
        /// </summary>
        public string Category
        {
            get
            {
                // Uses the primary study's name when there is one, so the configuration category
                // follows the study.
                string rtn = "Chart";
                if (mPrimaryStudy != null)
                {
                    rtn = mPrimaryStudy.StudyName;
                }
                return rtn;
            }
        }

        /// <summary>
        /// A selectable configuration category
        /// </summary>
        public IConfigCategory ConfigCategory
        {
            get
            {
                // A new category object is built on each call from the panel id and current
                // category.
                return new SimpleConfigCategory(this.ObjectId, this.Category);
            }
        }

        /// <summary>
        /// Filter property based on internal state.
        /// </summary>
        /// <param name="propertyname"></param>
        /// <returns></returns>
        public bool FilterProperty(string propertyname)
        {
            // Returns true only for DisplayValueScrollbar when scale 1 is not a price scale, as
            // only price scales scroll; every other property name returns false.
            if (propertyname == "DisplayValueScrollbar" && !(mValueScale1 is IPriceScale))
            {
                return true;
            }
            return false;
        }
        
        /// <summary>
        /// Is property state enabled or disabled
        /// </summary>
        /// <param name="propertyname"></param>
        /// <returns></returns>
        public bool IsEnabled(string propertyname)
        {
            // Every property is reported as enabled.
            return true;
        }

        
        /// <summary>
        /// Immutable pair of the order's price detail and the price it is being dragged to; it is
        /// replaced rather than changed as the drag moves.
        /// </summary>
        private class DragRevisionDetail
        {
            public readonly PriceDetail RevisionPriceDetail;
            public readonly double DragRevisionPrice;

            public DragRevisionDetail(PriceDetail det, double revisePrice)
            {
                this.RevisionPriceDetail = det;
                this.DragRevisionPrice = revisePrice;
            }

            public override string ToString()
            {
                // Used in trace output when a drag revision is set.
                return string.Format("Revise: {0} to {1}", this.RevisionPriceDetail, this.DragRevisionPrice);
            }
        }
    }
}
