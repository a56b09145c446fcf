using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

using DALLEDEX.APIPlus;
using DALLEDEX.T4Controls.SpreadMatrix;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Scroll;

using BorderStyle = DALLEDEX.T4Controls.SpreadMatrix.BorderStyle;
using SelectionMode = DALLEDEX.T4Grid.SelectionMode;
using MarketManager = DALLEDEX.T4Controls.SpreadMatrix.MarketManager;
using PositionDisplay = DALLEDEX.T4Controls.SpreadMatrix.PositionDisplay;

namespace DALLEDEX.T4Controls.ForwardCurves
{
    /// <summary>
    /// Applies settings to an underlying grid to layout and populate a forward curve grid on specified contract
    /// </summary>
    public class ForwardCurveGridController : IDisposable, IMatrixGridController
    {
        /// <summary>
        /// Only these strategy types are requested from the market manager; the spread list later
        /// asks for just the spread types (calendar spreads come as CalendarSpread, the type the
        /// spread matrix reads them under).
        /// </summary>
        private static readonly StrategyType[] SupportedStrategyTypes = new StrategyType[]
        {
            StrategyType.Outright,
            StrategyType.CalendarSpread,
            StrategyType.DoubleCalendarSpread,
            StrategyType.Butterfly
        };

        public CurveLink Link { get; private set; }

        public ForwardCurvesSettings Settings => Link.Settings;

        public ForwardCurveContractSettings ContractSettings { get; }

        private MarketManager mMarkets;

        private Account mAccount = null;

        /// <summary>
        /// Expiry cutoff in the same integer form as Market.ExpiryDate. Markets expiring before it
        /// are dropped when the matrix is built. Zero keeps every market.
        /// </summary>
        private int mEarliestExpiry = 0;

        private Market mTopMarket = null;

        /// <summary>
        /// Last depth mode raised through MarketModeUpdated, so the event fires only when the mode
        /// changes.
        /// </summary>
        private MarketMode mPrevMode = MarketMode.Unknown;

        private Timer mSubscriptionCheckTimer;

        /// <summary>
        /// Starts at MinValue so the first timer tick after a build runs the fitting check at once.
        /// </summary>
        private DateTime mLastGridCheckTime = DateTime.MinValue;

        private bool mIsDisposed = false;

        public event EventHandler<EventArgs> MarketsLoaded;

        public event EventHandler<MarketModeUpdatedEventArgs> MarketModeUpdated;

        /// <summary>
        /// Initialize the forward curve controller
        /// </summary>
        /// <param name="grid"></param>
        /// <param name="link"></param>
        /// <param name="contractSettings"></param>
        public ForwardCurveGridController(T4Grid.T4Grid grid, CurveLink link, ForwardCurveContractSettings contractSettings)
        {
            Grid = grid;

            Link = link;
            // Unhooked in Dispose; a highlight change only repaints the grid.
            Link.HighlightChanged += Link_HighlightChanged;

            ContractSettings = contractSettings;

            // Disposing the grid disposes this controller, so the grid's lifetime bounds the
            // controller's.
            Grid.Disposed += Grid_Disposed;

            // This must run before the timer exists. It adds the hidden data-index-0 column that
            // the built columns assume.
            InitializeGrid();

            mMarkets = new MarketManager();
            mMarkets.MarketLoadComplete += mMarkets_MarketLoadComplete;

            mSubscriptionCheckTimer = new Timer();
            // Ticks are cheap. The real refit check is throttled to once every five seconds in the
            // tick handler.
            mSubscriptionCheckTimer.Interval = 100; // Check for grid widths every 100ms
            mSubscriptionCheckTimer.Tick += mSubscriptionCheckTimer_Tick;
        }

        /// <summary>
        /// Dispose of all allocated resources
        /// </summary>
        public void Dispose()
        {
            // Dispose can be reached both directly and from Grid_Disposed, so the flag makes a
            // second call do nothing.
            if (!mIsDisposed)
            {
                if(Link != null)
                {
                    Link.HighlightChanged -= Link_HighlightChanged;
                }

                // Stop the timer
                try
                {
                    // Stopped and unhooked first, so no tick can run CheckGridFitting while the
                    // grid is being torn down.
                    mSubscriptionCheckTimer.Stop();
                    mSubscriptionCheckTimer.Tick -= mSubscriptionCheckTimer_Tick;
                    mSubscriptionCheckTimer.Dispose();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ForwardCurveGridController.Dispose(), Error stopping the subscription check timer: {0}", ex);
                }

                // Clear out all event handlers
                try
                {
                    Grid.Disposed -= Grid_Disposed;
                    Grid.FontChanged -= Grid_FontChanged;
                    Grid.CustomCellStyle -= Grid_CustomCellStyle;
                    Grid.CustomFormatCellDisplayText -= Grid_CustomFormatCellDisplayText;
                    Grid.CustomDrawGridCell -= Grid_CustomDrawGridCell;
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("ForwardCurveGridController.Dispose(), Error clearing grid event handlers: {0}", ex);
                }

                // Clean up grid resources
                ClearGrid();

                // Clean up market manager resources
                mMarkets.MarketLoadComplete -= mMarkets_MarketLoadComplete;
                // The flag is only set once cleanup has run, so a failing step before this line
                // leaves the controller able to run Dispose again.
                mMarkets.Clear();

                // Notifiy that we are disposed
                mIsDisposed = true;
            }
        }

        /// <summary>
        /// Returns a fresh list on every read, filtered to the calendar months in ContractSettings.
        /// Callers may change it freely.
        /// </summary>
        public List<Market> OutrightMarkets
        {
            get {
                // Markets arrive in expiry order; the curve relies on that order for rows and for
                // the top market.
                List<Market> orderedOutrights = mMarkets.GetoutrightMarkets();
                FilterMarkets(orderedOutrights);

                return orderedOutrights;
            }
        }

        public List<Market> SpreadMarkets
        {
            get
            {
                // Calendars, double calendars and butterflies come back here, and all are treated as
                // spreads in the grid.
                List<Market> spreads = mMarkets.GetSpreadMarkets(StrategyType.CalendarSpread, StrategyType.DoubleCalendarSpread, StrategyType.Butterfly);
                FilterMarkets(spreads);

                return spreads;
            }
        }

        /// <summary>
        /// Unknown until a matrix with at least one outright has been built, and again after the
        /// grid is cleared.
        /// </summary>
        public MarketMode TopMarketMode
        {
            get
            {
                if(mTopMarket != null)
                {
                    MarketDepth depth = mTopMarket.GetDepth();
                    return depth.Mode;
                }

                return MarketMode.Unknown;
            }
        }

        /// <summary>
        /// Clears the old contract's grid and markets before loading a new one. A null contract
        /// just leaves the grid empty. The grid is built later, from the load-complete event, not
        /// here.
        /// </summary>
        public void DisplayContract(Contract contract, Account account)
        {
            // Clear out any previous markets
            if(mMarkets.Contract != null)
            {
                ClearGrid();
                mMarkets.Clear();
            }

            // Ensure our subscription check timer is stopped
            mSubscriptionCheckTimer.Stop();

            if (contract == null)
                return;
            
            // The account is kept for position cells. Null is allowed and gives position cells
            // with no position.
            mAccount = account;
            mMarkets.LoadMarkets(contract, SupportedStrategyTypes);
        }

        #region IMatrixGridController methods

        #region IMatrixGridController properties

        /// <summary>
        /// Gets the grid matrix is applied to
        /// </summary>
        public T4Grid.T4Grid Grid { get; private set; }

        /// <summary>
        /// Get the grid's font
        /// </summary>
        public Font Font { get { return Grid.Font; } }

        IMatrixItemSettings IMatrixGridController.Settings => Settings;

        /// <summary>
        /// Gets the top market we are based on
        /// </summary>
        public Market TopMarket
        {
            get { return mTopMarket; }
        }

        #endregion

        /// <summary>
        /// Rebuild the matrix with current settings
        /// </summary>
        public void RebuildMatrix()
        {
            BuildExpiryMatrix();
        }

        /// <summary>
        /// Rebuild the matrix with current settings from the given earliest expiry
        /// </summary>
        /// <param name="earliestExpiry"></param>
        public void RebuildMatrix(int earliestExpiry)
        {
            // Kept for later rebuilds, including the automatic one after a market load.
            mEarliestExpiry = earliestExpiry;
            BuildExpiryMatrix();
        }

        /// <summary>
        /// Gets the Market under the given point (Client Coordinates)
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public Market GetMarketAtPoint(int x, int y)
        {
            HitInfo hi = Grid.ComputeHitInfo(x, y);
            if (hi.Row != null && hi.Column != null)
            {
                // Hit rows hold matrix items by data index; non-market cells such as labels and
                // empty cells give null.
                MarketMatrixItem item = hi.Row[hi.Column.DataIndex] as MarketMatrixItem;
                if (item != null)
                {
                    return item.Market;
                }
            }

            return null;
        }

        /// <summary>
        /// Gets Match Hit information for a given point
        /// </summary>
        /// <param name="x"></param>
        /// <param name="y"></param>
        /// <returns></returns>
        public MatrixHitInfo GetHitInfo(int x, int y)
        {
            HitInfo hi = Grid.ComputeHitInfo(x, y);
            // Outside any cell, the result has row and column -1, empty rectangles and no market.
            if (hi.Row == null || hi.Column == null)
                return new MatrixHitInfo(new Point(x, y), -1, -1, Rectangle.Empty, Rectangle.Empty, null, MatrixHitType.None);

            MarketMatrixItem item = hi.Row[hi.Column.DataIndex] as MarketMatrixItem;
            if (item == null)
                return new MatrixHitInfo(new Point(x, y), -1, -1, Rectangle.Empty, Rectangle.Empty, null, MatrixHitType.None);

            // Calculate details about the hit within the cell - e.g. if you are over the 5th bid, and where that field is relative to the cell
            Rectangle fieldBounds = Rectangle.Empty;
            // The item works out which field inside the cell the point falls on and reports that
            // field's bounds.
            MatrixHitType hitType = item.GetHitType(x, y, out fieldBounds);
            Rectangle cellBounds = Grid.GetCellRect(hi.Row, hi.Column);
            return new MatrixHitInfo(new Point(x, y), item.Row, item.Column, fieldBounds, cellBounds, item.Market, hitType);
        }

        #endregion

        #region IMatrixGridController save/load settings method

        /// <summary>
        /// Save this object's settings as an xml node
        /// </summary>
        /// <param name="node"></param>
        public void SaveSettings(XmlNode node, bool pblnMinimum, ConfigContext context)
        {
            try
            {
                // Errors are traced and not rethrown, so a bad save never breaks the caller's
                // whole save.
                ConfigUtil.SaveConfigSettings(Settings, node, pblnMinimum, true, context, true);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ForwardCurveGridController.SaveSettings(), Error: {0}", e);
            }
        }

        /// <summary>
        /// Restore our settings from an xml node
        /// </summary>
        /// <param name="node"></param>
        public void LoadSettings(XmlNode node, ConfigContext context)
        {
            // A missing node keeps the current settings unchanged.
            if (node == null) return;

            try
            {
                ConfigUtil.RestoreConfigSettings(Settings, node, true, context);
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ForwardCurveGridController.LoadSettings(), Error: {0}", e);
            }
        }

        #endregion

        #region Grid Methods

        /// <summary>
        /// Perform some initial grid configurations
        /// </summary>
        private void InitializeGrid()
        {
            // Synchronous, read-only and unsorted. The layout is fixed by the builder, and user
            // sorting or editing would break the row/column positions the items store.
            Grid.AsyncMode = AsyncMode.None;
            Grid.SelectionMode = SelectionMode.None;
            Grid.FocusMode = FocusMode.CellHighlight;
            Grid.GroupMode = GroupMode.NonGroupsOnly;
            Grid.EditMode = EditMode.NoEditing;
            Grid.AllowUserSorting = false;

            // Data index 0 is the hidden first column. Expiry columns start at index 1.
            Grid.SetFindDataIndex(0);
            Grid.GridLines = GridLines.None;
            Grid.ColumnDragEnabled = false;
            Grid.AllColumnsSameWidth = false;
            Grid.ColumnHeaderVisisble = false;

            // Scroll bars stay hidden because the grid height is set to its full display height
            // after each build.
            Grid.HorizontalScrollBarBehavior = ScrollBarBehavior.ShowNever;
            Grid.VerticalScrollBarBehavior = ScrollBarBehavior.ShowNever;
            Grid.DefaultGridStyles.Grid.BackColor = Grid.BackColor;

            Grid.DefaultGridStyles.Row.TextAlignment = TextAlignment.CenterRight;
            Grid.DefaultGridStyles.ColumnHeader.FontStyle = FontStyle.Bold;
            Grid.DefaultGridStyles.ColumnHeader.TextAlignment = TextAlignment.CenterRight;

            // Add a single column
            GridColumn column = Grid.AddColumn("x", "x");
            column.DataIndex = 0;
            column.Visible = false;

            // Register for events
            Grid.FontChanged += Grid_FontChanged;
            Grid.CustomCellStyle += Grid_CustomCellStyle;
            Grid.CustomFormatCellDisplayText += Grid_CustomFormatCellDisplayText;
            Grid.CustomDrawGridCell += Grid_CustomDrawGridCell;
            // MouseClick is not removed in Dispose, unlike the other grid handlers.
            Grid.MouseClick += Grid_MouseClick;
        }

        /// <summary>
        /// Clear and unregister with all matrix items, and clear our the grid's row/columns
        /// </summary>
        private void ClearGrid()
        {
            Grid.BeginUpdate();
            try
            {
                // Pending changes are committed first so the row enumeration below sees every item
                // that was added.
                Grid.CommitChanges();

                // Clear our our matrix items we've registered with
                foreach (GridRow gr in Grid.Rows)
                {
                    // Every field is checked, not just the displayed ones, so hidden items are
                    // also unhooked and disposed.
                    for(int i = 0; i < gr.FieldCount; i++)
                    {
                        // Dispose of any current matrix items
                        MarketMatrixItem item = gr[i] as MarketMatrixItem;
                        if (item != null)
                        {
                            item.Updated -= MatrixItem_Updated;
                            item.Dispose();
                        }
                    }
                }

                // Clear rows/colmuns
                Grid.ClearRows();
                // Row removal is committed before columns are cleared.
                Grid.CommitChanges();
                Grid.ClearColumns();

                // The depth handler is removed here, so each rebuild leaves exactly one
                // subscription, on the new top market.
                if (mTopMarket != null)
                {
                    mTopMarket.MarketDepthUpdate -= TopMarket_MarketDepthUpdate;
                    mTopMarket = null;
                }
            }
            catch(Exception e)
            {
                // Errors are traced and swallowed, so a rebuild goes on even if cleanup partly
                // failed. EndUpdate always runs.
                Tracing.ErrorTrace("ForwardCurveGridController.ClearGrid(), Error: {0}", e);
            }
            finally
            {
                Grid.EndUpdate();
            }
        }

        /// <summary>
        /// Build a forward curve matrix
        /// </summary>
        private void BuildExpiryMatrix()
        {
            Contract contract = mMarkets.Contract;
            if (contract == null)
                return;

            // Stop out grid width checking delegate
            mSubscriptionCheckTimer.Stop();

            Tracing.InfoTrace("ForwardCurveGridController.BuildExpiryMatrix()");

            PerformanceTimer buildTimer = new PerformanceTimer(true);

            // Temporarily disable grid refreshes, until we're done our work
            Grid.BeginUpdate();
            try
            {
                // Clear out our grid
                ClearGrid();

                // Ordered markets by expiry
                List<Market> outrightMarkets = OutrightMarkets;
                List<Market> spreadMarkets = SpreadMarkets;

                // Only include outrights/spreads that hit with our filters
                outrightMarkets.RemoveAll((m) => m.ExpiryDate < mEarliestExpiry);
                spreadMarkets.RemoveAll((m) => m.ExpiryDate < mEarliestExpiry);

                // Store our top market
                mTopMarket = (outrightMarkets.Count > 0) ? outrightMarkets[0] : null;
                if(mTopMarket != null)
                {
                    mTopMarket.MarketDepthUpdate += TopMarket_MarketDepthUpdate;
                }

                // Calendar Inverted = Leg0 -> -Leg1 OR Leg0 is earlier than Leg1
                // Calendar Default  = Leg1 -> -Leg0 OR Leg1 is earlier than Leg0
                bool isCalendarInverted = spreadMarkets.Any(s => s.Legs.Count == 2 && s.Legs[0].Market.ExpiryDate < s.Legs[1].Market.ExpiryDate);     // Front Month + -Back Month
                bool isCalendarDefault = spreadMarkets.Any(s => s.Legs.Count == 2 && s.Legs[0].Market.ExpiryDate > s.Legs[1].Market.ExpiryDate);      // Back Month + -Front Month

                // Store our calendar spreads using the outright combination key from +Leg1+-Leg2 as the dictionary key
                Dictionary<string, Market> spreadsMap = new Dictionary<string, Market>();
                // The key is always front month then back month, e.g. "A+B" where A expires first,
                // whichever leg order the exchange uses. Duplicate keys keep the last spread.
                if (isCalendarInverted)
                {
                    foreach (Market spread in spreadMarkets)
                    {
                        // This loop indexes Legs[1] for every spread, butterflies included, so
                        // each listed spread needs at least two legs.
                        string key = string.Format("{0}+{1}", spread.Legs[0].Market.MarketID, spread.Legs[1].Market.MarketID);
                        spreadsMap[key] = spread;
                    }
                }
                else if(isCalendarDefault)
                {
                    foreach (Market spread in spreadMarkets)
                    {
                        string key = string.Format("{0}+{1}", spread.Legs[1].Market.MarketID, spread.Legs[0].Market.MarketID);
                        spreadsMap[key] = spread;
                    }
                }

                // Add columns for our expiries
                for (int idx0 = 0; idx0 < Settings.GridMonths; idx0++)
                {
                    GridColumn column = Grid.AddColumn(string.Format("Col_{0}", idx0), string.Format("Col {0}", idx0));
                    column.DataIndex = idx0 + 1;        // Column always starts at 1 since we show secondary labels on left
                    column.SortDirection = SortDirection.None;
                    column.Stretch = 1.0f;              // Column should stretch out evenly
                }

                // The builder matrix is one wider than GridMonths to leave room for the leading
                // header slot.
                MatrixBuilder builder = new MatrixBuilder(Settings.GridMonths + 1, 0, this);

                // Create cells/rows for the expiries
                for (int idx0 = 0; idx0 < Settings.GridMonths; idx0++)
                {
                    // Row 0 is kept for the header, so expiry i goes in row i+1. With GridMonths
                    // of 3, rows 1, 2 and 3 are used.
                    int row = idx0 + 1; // Rows always start at 1 since we show a header at the beginning
                    int col = 0;

                    // Get the market for this expiry, if we have one
                    Market market = (idx0 < outrightMarkets.Count) ? outrightMarkets[idx0] : null;

                    // The col counter runs down the fields of one expiry. Optional cells shift
                    // every later field, and the spread block below keeps counting from where the
                    // outright block stopped.
                    if ((Settings.TableDisplay & ForwardCurvesSettings.Display.Outrights) == ForwardCurvesSettings.Display.Outrights)
                    {
                        // Cell that displays the label about the market
                        if (market != null)
                        {
                            // The label gets a thick box on every side; the fields below it form
                            // one bordered block.
                            MatrixItem marketLabel = new MarketLabelMatrixItem(this, col++, row, market, MarketLabelMatrixItem.LabelRow.Single, MarketLabelMatrixItem.LabelMode.Hybrid);
                            marketLabel.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                            marketLabel.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                            marketLabel.Borders.Set(BorderStyle.Thick, BorderSide.All);

                            builder.SetCellValue(marketLabel);
                            
                            // Cell that displays the Best Offer
                            MatrixItem topBid = new BestOfferMatrixItem(this, col++, row, market);
                            topBid.Updated += MatrixItem_Updated;
                            topBid.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                            builder.SetCellValue(topBid);

                            // Cell that displays the Best Bid
                            MatrixItem topOffer = new BestBidMatrixItem(this, col++, row, market);
                            topOffer.Updated += MatrixItem_Updated;
                            topOffer.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                            builder.SetCellValue(topOffer);

                            // Cell that displays the Last Trade Price/Size
                            MatrixItem lastTradePrice = new LastTradePriceMatrixItem(this, col++, row, market);
                            lastTradePrice.Updated += MatrixItem_Updated;
                            lastTradePrice.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                            builder.SetCellValue(lastTradePrice);
                            // Tracks the last field added, so only the true bottom of the block
                            // gets the closing bottom border.
                            MatrixItem bottomMostElement = lastTradePrice;

                            // Cell that display the Total Traded Volume
                            if (Settings.GridShowTTV == ForwardCurvesSettings.TTVDisplay.OwnRow)
                            {
                                MatrixItem totalTradedVolume = new TotalTradedVolumeMatrixItem(this, col++, row, market);
                                totalTradedVolume.Updated += MatrixItem_Updated;
                                totalTradedVolume.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(totalTradedVolume);
                                bottomMostElement = totalTradedVolume;
                            }

                            // Cell that displays the settlement price
                            if (Settings.GridShowSettlement)
                            {
                                MatrixItem settlementPrice = new SettlementPriceMatrixItem(this, col++, row, market);
                                settlementPrice.Updated += MatrixItem_Updated;
                                settlementPrice.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(settlementPrice);
                                bottomMostElement = settlementPrice;
                            }

                            // Cell that displays the open interest
                            if (Settings.GridShowOpenInterest)
                            {
                                MatrixItem openInterest = new OpenInterestMatrixItem(this, col++, row, market);
                                openInterest.Updated += MatrixItem_Updated;
                                openInterest.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(openInterest);
                                bottomMostElement = openInterest;
                            }

                            // Cell that displays the Net Change
                            if (Settings.GridDisplayNetChange || Settings.GridDisplayPercentNetChange)
                            {
                                NetChangeType changeType = NetChangeType.None;
                                // Both kinds may be set together; the item receives the combined
                                // flags.
                                changeType |= Settings.GridDisplayNetChange ? NetChangeType.NetChange : 0;
                                changeType |= Settings.GridDisplayPercentNetChange ? NetChangeType.PercentNetChange : 0;

                                MatrixItem cellNetChange = new NetChangeMatrixItem(this, col++, row, market, changeType);
                                cellNetChange.Updated += MatrixItem_Updated;
                                cellNetChange.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                cellNetChange.Borders.Set(BorderStyle.Normal, BorderSide.Top);
                                builder.SetCellValue(cellNetChange);
                                bottomMostElement = cellNetChange;
                            }

                            // Cell that displays the currents position for the given contract
                            if (Settings.GridDisplayPositions != PositionDisplay.None)
                            {
                                Position position = null;
                                if(mAccount != null)
                                {
                                    // The position comes from the account for this market.
                                    position = mAccount.Positions[market];
                                }

                                MatrixItem gridPosition = new PositionMatrixItem(this, col++, row, position, Settings.GridDisplayPositions);
                                gridPosition.Updated += MatrixItem_Updated;
                                gridPosition.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                gridPosition.Borders.Set(BorderStyle.Normal, BorderSide.Top);
                                builder.SetCellValue(gridPosition);
                                bottomMostElement = gridPosition;
                            }

                            // Our last element has a bottom border
                            bottomMostElement.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                        }
                    }

                    // Check if we need to display the double calendar column
                    if ((Settings.TableDisplay & ForwardCurvesSettings.Display.CalendarSpreads) == ForwardCurvesSettings.Display.CalendarSpreads)
                    {
                        // The first slot holds the "Spreads" heading and empty cells in place of
                        // data. The spread fields then line up with the outright fields above.
                        if(idx0 == 0)
                        {
                            // Create the spreads label followed by blank spaces
                            string spreadsLabel = ResourceManager.GetResourceString(GetType(), "Spreads");
                            MatrixItem spreadsItem = new TextMatrixItem(spreadsLabel, this, col++, row);
                            spreadsItem.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                            spreadsItem.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                            spreadsItem.Borders.Set(BorderStyle.Thick, BorderSide.All);
                            builder.SetCellValue(spreadsItem);

                            MatrixItem TopBidEmpty = new EmptyMatrixItem(this, col++, row);
                            TopBidEmpty.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                            builder.SetCellValue(TopBidEmpty);

                            MatrixItem TopOfferEmpty = new EmptyMatrixItem(this, col++, row);
                            TopOfferEmpty.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                            builder.SetCellValue(TopOfferEmpty);

                            MatrixItem LastTradeEmpty = new EmptyMatrixItem(this, col++, row);
                            LastTradeEmpty.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                            builder.SetCellValue(LastTradeEmpty);
                            // Empty cells mirror the optional outright fields so the borders line
                            // up. Open interest has no placeholder here.
                            MatrixItem bottomMostElement = LastTradeEmpty;

                            // Cell that displays the Total Traded Volume
                            if (Settings.GridShowTTV == ForwardCurvesSettings.TTVDisplay.OwnRow)
                            {
                                MatrixItem container = new EmptyMatrixItem(this, col++, row);
                                container.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(container);
                                bottomMostElement = container;
                            }

                            if (Settings.GridShowSettlement)
                            {
                                MatrixItem container = new EmptyMatrixItem(this, col++, row);
                                container.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(container);
                                bottomMostElement = container;
                            }

                            if (Settings.GridDisplayNetChange || Settings.GridDisplayPercentNetChange)
                            {
                                MatrixItem container = new EmptyMatrixItem(this, col++, row);
                                container.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(container);
                                bottomMostElement = container;
                            }

                            if (Settings.GridDisplayPositions != PositionDisplay.None)
                            {
                                MatrixItem container = new EmptyMatrixItem(this, col++, row);
                                container.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(container);
                                bottomMostElement = container;
                            }

                            bottomMostElement.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                        }
                        else
                        {
                            // Slot idx0 shows spread idx0-1, because the first slot is taken by
                            // the heading. With three spreads, slots 1 to 3 show spreads 0 to 2.
                            Market spread = (idx0 <= spreadMarkets.Count) ? spreadMarkets[idx0 - 1] : null;
                            if (spread != null)
                            {
                                MatrixItem marketLabel = new MarketLabelMatrixItem(this, col++, row, spread, MarketLabelMatrixItem.LabelRow.Single, MarketLabelMatrixItem.LabelMode.Hybrid);
                                marketLabel.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                                marketLabel.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                                marketLabel.Borders.Set(BorderStyle.Thick, BorderSide.All);

                                builder.SetCellValue(marketLabel);

                                // Cell that displays the Best Offer
                                MatrixItem topBid = new BestOfferMatrixItem(this, col++, row, spread);
                                topBid.Updated += MatrixItem_Updated;
                                topBid.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(topBid);

                                // Cell that displays the Best Bid
                                MatrixItem topOffer = new BestBidMatrixItem(this, col++, row, spread);
                                topOffer.Updated += MatrixItem_Updated;
                                topOffer.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(topOffer);

                                // Cell that displays the Last Trade Price/Size
                                MatrixItem lastTradePrice = new LastTradePriceMatrixItem(this, col++, row, spread);
                                lastTradePrice.Updated += MatrixItem_Updated;
                                lastTradePrice.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                builder.SetCellValue(lastTradePrice);
                                MatrixItem bottomMostElement = lastTradePrice;

                                // Cell that display the Total Traded Volume
                                if (Settings.GridShowTTV == ForwardCurvesSettings.TTVDisplay.OwnRow)
                                {
                                    MatrixItem totalTradedVolume = new TotalTradedVolumeMatrixItem(this, col++, row, spread);
                                    totalTradedVolume.Updated += MatrixItem_Updated;
                                    totalTradedVolume.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                    builder.SetCellValue(totalTradedVolume);
                                    bottomMostElement = totalTradedVolume;
                                }

                                // Cell that displays the settlement price
                                if (Settings.GridShowSettlement)
                                {
                                    MatrixItem settlementPrice = new SettlementPriceMatrixItem(this, col++, row, spread);
                                    settlementPrice.Updated += MatrixItem_Updated;
                                    settlementPrice.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                    builder.SetCellValue(settlementPrice);
                                    bottomMostElement = settlementPrice;
                                }

                                // Cell that displays the net change
                                if (Settings.GridDisplayNetChange || Settings.GridDisplayPercentNetChange)
                                {
                                    NetChangeType changeType = NetChangeType.None;
                                    changeType |= Settings.GridDisplayNetChange ? NetChangeType.NetChange : 0;
                                    changeType |= Settings.GridDisplayPercentNetChange ? NetChangeType.PercentNetChange : 0;

                                    MatrixItem cellNetChange = new NetChangeMatrixItem(this, col++, row, spread, changeType);
                                    cellNetChange.Updated += MatrixItem_Updated;
                                    cellNetChange.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                    cellNetChange.Borders.Set(BorderStyle.Normal, BorderSide.Top);
                                    builder.SetCellValue(cellNetChange);
                                    bottomMostElement = cellNetChange;
                                }

                                // Cell that displays the currents position for the given contract
                                if (Settings.GridDisplayPositions != PositionDisplay.None)
                                {
                                    Position position = null;
                                    if (mAccount != null)
                                    {
                                        position = mAccount.Positions[spread];
                                    }

                                    MatrixItem gridPosition = new PositionMatrixItem(this, col++, row, position, Settings.GridDisplayPositions);
                                    gridPosition.Updated += MatrixItem_Updated;
                                    gridPosition.Borders.Set(BorderStyle.Thick, BorderSide.Left | BorderSide.Right);
                                    gridPosition.Borders.Set(BorderStyle.Normal, BorderSide.Top);
                                    builder.SetCellValue(gridPosition);
                                    bottomMostElement = gridPosition;
                                }

                                bottomMostElement.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                            }
                        }
                    }
                }

                // All items are pushed to the grid in one step, while updates are suspended.
                builder.UpdateGrid(Grid);
            }
            catch (Exception e)
            {
                // Build errors are traced and swallowed. The finally block still commits and
                // refits, and the timer still restarts.
                Tracing.ErrorTrace("ForwardCurveGridController.BuildSpreadMatrix(), Error: {0}", e);
            }
            finally
            {
                Grid.CommitChanges();
                Grid.EndUpdate();

                // Runs after EndUpdate so the last row's content is counted in the fit.
                Grid.BestFitAllColumns(); // Have to do after EndUpdate, otherwise final row doesn't play well witt grids best fit logic
            }

            decimal buildMiliseconds = buildTimer.StopMilliseconds();
            Tracing.InfoTrace("ForwardCurveGridController.BuildSpreadMatrix(), Built in {0} ms", buildMiliseconds);

            // The grid is sized to its whole content, since it never scrolls.
            Grid.Height = Grid.TotalDisplayHeight;
            mSubscriptionCheckTimer.Start();
        }

        #endregion

        private void TopMarket_MarketDepthUpdate(Market poMarket, MarketDepth poDepth)
        {
            if(poDepth.Mode != mPrevMode)
            {
                mPrevMode = poDepth.Mode;
                // This uses ?.Invoke, so depth updates may arrive before any listener is attached.
                MarketModeUpdated?.Invoke(this, new MarketModeUpdatedEventArgs(poDepth.Mode));
            }
        }

        private void FilterMarkets(List<Market> markets)
        {
            try
            {
                // Reads the month from characters 4 and 5 of the expiry number and maps it to a
                // one-bit flag. 20240300 gives "03", month 3, 2^2 = 4. January is 1 and December
                // is 2048.
                Func<int, ForwardCurveContractSettings.CalendarMonths> ExpiryToCalendarMonth = (int e) =>
                {
                    string sMonth = e.ToString();
                    string sExpiry = sMonth.Substring(4, 2);
                    // Leading zeros are trimmed before parsing, so "03" parses as 3. An expiry
                    // shorter than six digits makes Substring throw.
                    int iExpiry = int.Parse(sExpiry.TrimStart('0'));
                    int iExp = (int)Math.Pow(2, iExpiry - 1);

                    return (ForwardCurveContractSettings.CalendarMonths)iExp;
                };

                // Filter out contract that are not in our DisplayMonth
                markets.RemoveAll((m) => (ExpiryToCalendarMonth(m.ExpiryDate) & ContractSettings.Months) == 0);
            }
            catch (Exception e)
            {
                // A parse failure is traced and not rethrown.
                Tracing.ErrorTrace("ForwardCurveGridController.FilterMarkets(), Error: {0}", e);
            }
        }

        private void CheckGridFitting()
        {
            if (mIsDisposed || Grid.IsDisposed || !mMarkets.IsComplete || mMarkets.Contract == null)
                return;

            // No refit while the mouse is over the grid, so cells do not move under the pointer.
            Point mousePoint = Grid.PointToClient(Control.MousePosition);
            if (Grid.ClientRectangle.Contains(mousePoint))
                return;

            PerformanceTimer perfTimer = new PerformanceTimer(true);
            bool grid_resized = false;

            try
            {
                // Get the set of displayed columns and rows
                IEnumerable<GridColumn> gridColumns = Grid.DisplayedColumns;
                // Only displayed rows and columns are checked, which keeps each tick's work
                // bounded by what is visible.
                IList<GridRow> gridRows = new List<GridRow>(Grid.GetDisplayedRows());

                // Check each item for changes
                foreach (GridRow gridRow in gridRows)
                {
                    foreach (GridColumn gridColumn in gridColumns)
                    {
                        MarketMatrixItem item = gridRow[gridColumn.DataIndex] as MarketMatrixItem;
                        if (item != null &&
                            item.GetContentsChanged(true))
                        {
                            grid_resized = true;
                        }
                    }
                }

                // Now refit the columns once
                if (grid_resized)
                {
                    Grid.BestFitAllColumns();
                }

                // Only set on success, so after an error the next tick tries again straight away.
                mLastGridCheckTime = HighResolutionDateTime.Now;
            }
            catch (Exception e)
            {
                Tracing.ErrorTrace("ForwardCurveGridController.CheckGridFitting(), Error: {0}", e);
            }
            finally
            {
                decimal ms = perfTimer.StopMilliseconds();
                // This line reads mMarkets.Contract, and the guard above returned early when it
                // was null.
                Tracing.Trace("ForwardCurveGridController.CheckGridFitting(), [{0}], Completed in {1:F0} ms, Fitted: {2}", mMarkets.Contract.ContractID, ms, grid_resized);
            }
        }

        #region Event Handlers

        /// <summary>
        /// Check all grid items to see if we need to refit the grid for its contents. Since some grid items don't change size or do this async
        /// it's best to do this check on a timer versus live
        /// </summary>
        private void mSubscriptionCheckTimer_Tick(object sender, EventArgs e)
        {
            if (Grid.IsDisposed)
                return;

            // Only check the grid fitting when the market is completely setup
            if (mMarkets.IsComplete && (HighResolutionDateTime.Now.Subtract(mLastGridCheckTime).TotalSeconds > 5))
            {
                CheckGridFitting();
            }
        }

        /// <summary>
        /// Received after the market load is completed. BeginInvoke needs to used due to library events.
        /// </summary>
        private void mMarkets_MarketLoadComplete(object sender, EventArgs e)
        {
            Tracing.InfoTrace("ForwardCurveGridController.mMarkets_MarketLoadComplete()");
            // The load event may arrive off the UI thread, so the rebuild is marshalled to the
            // grid's thread. MarketsLoaded is raised before the build, so listeners can still
            // change settings such as the earliest expiry first.
            Grid.BeginInvoke((MethodInvoker)delegate ()
            {
                MarketsLoaded?.Invoke(this, new EventArgs());
                BuildExpiryMatrix();
            });
        }

        /// <summary>
        /// Grid disposed handler
        /// </summary>
        private void Grid_Disposed(object sender, EventArgs e)
        {
            Dispose();
        }

        private void Grid_FontChanged(object sender, EventArgs e)
        {
            Grid.BestFit(BestFitType.All);
        }

        private void Grid_MouseClick(object sender, MouseEventArgs e)
        {
            Market market = GetMarketAtPoint(e.X, e.Y);
            if(market != null)
            {
                Tracing.InfoTrace("ForwardCurveGridController.mGrid_Click(), Market: {0}", market.MarketID);
            }
        }

        /// <summary>
        /// Fires on end of grid fields display text formatting - sets our display text on single cells.
        /// </summary>
        private void Grid_CustomFormatCellDisplayText(object sender, CustomFormatTextEventArgs e)
        {
            // Every cell's data index maps to a matrix item or null; null cells keep the grid's
            // default formatting.
            MatrixItem field = e.Row[e.Column.DataIndex] as MatrixItem;
            if (field != null)
            {
                field.OnCustomizeDisplayText(e);
            }
        }

        /// <summary>
        /// Fires at end of grid field style settings - sets our display style for each header/row/column cell.
        /// </summary>
        private void Grid_CustomCellStyle(object sender, CustomCellStyleEventArgs e)
        {
            MatrixItem field = e.Row[e.Column.DataIndex] as MatrixItem;
            if (field != null)
            {
                field.OnCustomizeDisplayStyle(e);
            }
            else
            {
                // Set our grid background color for any non-set event cells
                e.Style.BackColor = Grid.BackColor;
            }
        }
        /// <summary>
        /// Fires at end of grid field drawing, so we can add our own paint code if we want on any cell. 
        /// </summary>
        private void Grid_CustomDrawGridCell(object sender, CustomDrawGridCellEventArgs e)
        {
            MatrixItem field = e.Row[e.Column.DataIndex] as MatrixItem;
            if (field != null)
            {
                field.OnCustomPaint(e);
            }
        }

        /// <summary>
        /// Fires when our matrix item updates
        /// </summary>
        private void MatrixItem_Updated(object sender, EventArgs e)
        {
            MatrixItem item = sender as MatrixItem;
            // The item's column is one higher than the grid's cell index here, so one is taken off
            // before invalidating. Only that cell repaints.
            Grid.InvalidateCell(item.Row, item.Column - 1);
        }

        /// <summary>
        /// Refresh our grid when the highlight list changes
        /// </summary>
        private void Link_HighlightChanged(object sender, EventArgs e)
        {
            // A full repaint, since any cell's highlight may have changed.
            Grid.Refresh();
        }

        #endregion

        #region Nested Classes

        public class MarketModeUpdatedEventArgs : EventArgs
        {
            public MarketMode Mode { get; }

            public MarketModeUpdatedEventArgs(MarketMode mode)
            {
                Mode = mode;
            }
        }

        #endregion
    }
}
