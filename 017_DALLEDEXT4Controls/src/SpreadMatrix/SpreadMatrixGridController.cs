/*
 * Shows a matrix of spread prices for one contract in a T4Grid. DisplayContract asks a
 * MarketManager to load markets for the supported strategy types. When loading completes,
 * mMarkets_MarketLoadComplete builds the layout options, raises LayoutOptionsUpdated and posts
 * activation of one option; that sets the display mode and rebuilds the matrix. A rebuild clears
 * the grid, disposing its market items, then runs the calendar or butterfly/condor builder, which
 * places matrix items through a MatrixBuilder and copies them into grid rows. Grid paint, style
 * and text events are forwarded to the item stored in each cell, and a timer re-fits columns when
 * shown contents change.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Windows.Forms;
using System.Drawing;
using DALLEDEX.APIPlus;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.Util;
using SortDirection = DALLEDEX.T4Grid.SortDirection;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    public class SpreadMatrixGridController : IDisposable, IMatrixGridController
    {
        /// <summary>
        /// Strategy types passed to MarketManager.LoadMarkets in DisplayContract. The
        /// butterfly/condor builder requests leg markets for the same four types inline.
        /// </summary>
        private static readonly StrategyType[] SupportedStrategyTypes = new StrategyType[]
        {
            StrategyType.CalendarSpread,
            StrategyType.IntercommoditySpread,
            StrategyType.ButterflySpread,
            StrategyType.CondorSpread
        };

        private T4Grid.T4Grid mGrid;
        private MarketManager mMarkets;
        /// <summary>
        /// Created with this controller as its owner. It carries the display mode, the
        /// display-month filter, the leg-market columns to show and the theme; every builder reads
        /// it.
        /// </summary>
        private readonly SpreadMatrixSettings mSettings;
        /// <summary>
        /// A Windows Forms timer, so its ticks run on the UI thread along with the grid. It is
        /// created stopped. BuildSpreadMatrix starts it after each build, and DisplayContract, each
        /// rebuild and Dispose stop it.
        /// </summary>
        private System.Windows.Forms.Timer mSubscriptionCheckTimer;

        /// <summary>
        /// Ties the controller's lifetime to the grid through the grid's Disposed event, and
        /// configures the grid before any rows exist. The market manager and the timer are created
        /// here, but nothing loads until DisplayContract is called.
        /// </summary>
        public SpreadMatrixGridController(T4Grid.T4Grid grid)
        {
            mGrid = grid;
            mSettings = new SpreadMatrixSettings(this);

            mGrid.Disposed += new EventHandler(mGrid_Disposed);

            InitializeGrid();

            mMarkets = new MarketManager();
            mMarkets.MarketLoadComplete += new EventHandler(mMarkets_MarketLoadComplete);

            mSubscriptionCheckTimer = new System.Windows.Forms.Timer();
            mSubscriptionCheckTimer.Interval = 100;
            mSubscriptionCheckTimer.Tick += new EventHandler(mSubscriptionCheckTimer_Tick);
        }

        /// <summary>
        /// Set by MatrixLayoutOption_Activated to the option whose activation last triggered a
        /// rebuild. It stays null until an option has been activated.
        /// </summary>
        private MatrixLayoutOption mActiveLayout = null;
        private Account mAccount = null;
        /// <summary>
        /// Starts at DateTime.MinValue, so the first timer tick after markets finish loading runs a
        /// fitting check immediately.
        /// </summary>
        private DateTime mLastGridCheckTime = DateTime.MinValue;
        /// <summary>
        /// Per-leg-market active flags, exposed through DisplayMarkets. Its Tag holds the
        /// ContractID it was filled for, which lets UpdateLegMarketMux detect a contract change and
        /// start over.
        /// </summary>
        private MuxValue mMarketMux = new MuxValue();
        /// <summary>
        /// Active flags read from XML by LoadSettings, keyed by market ID. They wait here until
        /// UpdateLegMarketMux sees a matching leg market, then each entry is applied once and
        /// removed.
        /// </summary>
        private Dictionary<string, bool> mRestoreMarketFilter = new Dictionary<string, bool>();
        private bool mIsDisposed = false;
        /// <summary>
        /// The first leg market of the most recent build, after the display-month filter. It is
        /// null when the filtered list was empty.
        /// </summary>
        private Market mTopLegMarket = null;

        public event EventHandler<LayoutOptionsUpdatedEventArgs> LayoutOptionsUpdated;

        /// <summary>
        /// Exceptions thrown by subscribers are caught and traced with the contract ID, or "-" when
        /// no contract is loaded. This lets mMarkets_MarketLoadComplete go on to activate a layout
        /// even if a handler fails.
        /// </summary>
        internal void OnLayoutsUpdated(LayoutOptionsUpdatedEventArgs e)
        {
            if (LayoutOptionsUpdated != null)
            {
                try
                {
                    LayoutOptionsUpdated(this, e);
                }
                catch (Exception ex)
                {
                    string contractID = (mMarkets.Contract != null ? mMarkets.Contract.ContractID : "-");
                    Tracing.ErrorTrace("SpreadMatrixGridController.OnLayoutUpdated(), [{0}], Event handler raised an unhandled exception: {1}", contractID, ex);
                }
            }
        }

        /// <summary>
        /// When the host disposes the grid, the controller tears itself down too, so timer ticks
        /// and market events stop reaching a dead grid.
        /// </summary>
        private void mGrid_Disposed(object sender, EventArgs e)
        {
            Dispose();
        }

        /// <summary>
        /// Runs its teardown only once; mIsDisposed turns repeat calls and the grid-triggered call
        /// into no-ops. Timer cleanup and handler removal each have their own try, so a failure in
        /// one still lets the rest run. ClearGrid traps its own errors.
        /// </summary>
        public void Dispose()
        {
            if (!mIsDisposed)
            {
                try
                {
                    // The timer is stopped before it is disposed, so no further Tick calls
                    // CheckGridFitting while the grid and markets are being cleared.
                    mSubscriptionCheckTimer.Stop();

                    mSubscriptionCheckTimer.Tick -= new EventHandler(mSubscriptionCheckTimer_Tick);
                    mSubscriptionCheckTimer.Dispose();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreadMatrixGridController.Dispose(), Error stopping the subscription check timer: {0}", ex);
                }

                try
                {
                    // Removing with a fresh delegate works because delegate equality compares the
                    // target object and method, not the instance.
                    mGrid.Disposed -= new EventHandler(mGrid_Disposed);
                    mGrid.FontChanged -= new EventHandler(mGrid_FontChanged);
                    mGrid.CustomCellStyle -= new T4Grid.T4Grid.CustomCellStyleEventHandler(mGrid_CustomCellStyle);
                    mGrid.CustomFormatCellDisplayText -= new T4Grid.T4Grid.CustomFormatTextEventHandler(mGrid_CustomFormatCellDisplayText);
                    mGrid.CustomDrawGridCell -= new T4Grid.T4Grid.CustomDrawGridCellEventHandler(mGrid_CustomDrawGridCell);
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreadMatrixGridController.Dispose(), Error clearing grid event handlers: {0}", ex);
                }

                // Unhooks and disposes every market item still in the grid before the market
                // manager is cleared beneath them.
                ClearGrid();

                // Unhooked first, so a later load completion can no longer rebuild layouts on this
                // controller.
                mMarkets.MarketLoadComplete -= new EventHandler(mMarkets_MarketLoadComplete);
                mMarkets.Clear();

                mIsDisposed = true;
            }
        }

        /// <summary>
        /// Re-fits every column to its current contents.
        /// </summary>
        public void Update()
        {
            mGrid.BestFitAllColumns();
        }

        public void Refresh()
        {
            mGrid.Refresh();
        }

        public T4Grid.T4Grid Grid
        {
            get { return mGrid; }
        }

        /// <summary>
        /// Comes from the market manager. Builders, UpdateLegMarketMux and CheckGridFitting all
        /// treat null as "nothing to show".
        /// </summary>
        public Contract Contract
        {
            get { return mMarkets.Contract; }
        }

        public SpreadMatrixSettings Settings
        {
            get { return mSettings; }
        }
        /// <summary>
        /// Explicit interface implementation that exposes the same settings object through
        /// IMatrixGridController.
        /// </summary>
        IMatrixItemSettings IMatrixGridController.Settings
        {
            get { return Settings; }
        }

        public Font Font
        {
            get { return mGrid.Font; }
        }

        public MatrixLayoutOption ActiveLayout
        {
            get { return mActiveLayout; }
        }

        /// <summary>
        /// Clearing happens only if a contract was loaded before. The timer is stopped in every
        /// case. A null contract leaves the grid empty. The matrix is not built here but later, in
        /// mMarkets_MarketLoadComplete.
        /// </summary>
        public void DisplayContract(Contract contract)
        {
            if (mMarkets.Contract != null)
            {
                ClearGrid();
                mMarkets.Clear();
            }

            mSubscriptionCheckTimer.Stop();

            if (contract == null)
            {
                return;
            }

            mMarkets.LoadMarkets(contract, SupportedStrategyTypes);
        }

        /// <summary>
        /// Rebuilds only when a different account reference arrives. The account is read only by
        /// the calendar builder, to look up outright positions.
        /// </summary>
        public void DisplayAccount(Account account)
        {
            if (account != mAccount)
            {
                mAccount = account;
                RebuildMatrix();
            }
        }

        /// <summary>
        /// Maps a client point to a grid row and column, then reads the row's value at the column's
        /// DataIndex. Only cells holding a MarketMatrixItem yield a market. Header text, blank
        /// cells and points outside any cell return null.
        /// </summary>
        public Market GetMarketAtPoint(int x, int y)
        {
            HitInfo h = mGrid.ComputeHitInfo(x, y);

            if ((h.Row != null) && (h.Column != null))
            {
                MarketMatrixItem mmi = (h.Row[h.Column.DataIndex] as MarketMatrixItem);

                if (mmi != null)
                {
                    return mmi.Market;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns a hit of type None, with row and column -1 and empty rectangles, when the point
        /// misses a cell or the cell holds no market item. Otherwise the item decides the hit type
        /// and content rectangle itself. Row and column come from the item's matrix coordinates,
        /// not from the grid.
        /// </summary>
        public MatrixHitInfo GetHitInfo(int x, int y)
        {
            HitInfo gridHitInfo = mGrid.ComputeHitInfo(x, y);

            if ((gridHitInfo.Row == null) || (gridHitInfo.Column == null))
            {
                return new MatrixHitInfo(new Point(x, y), -1, -1, Rectangle.Empty, Rectangle.Empty, null, MatrixHitType.None);
            }

            MarketMatrixItem mmi = (gridHitInfo.Row[gridHitInfo.Column.DataIndex] as MarketMatrixItem);

            if (mmi == null)
            {
                return new MatrixHitInfo(new Point(x, y), -1, -1, Rectangle.Empty, Rectangle.Empty, null, MatrixHitType.None);
            }

            Rectangle contentRect = Rectangle.Empty;
            MatrixHitType hitType = mmi.GetHitType(x, y, out contentRect);

            Rectangle cellRect = mGrid.GetCellRect(gridHitInfo.Row, gridHitInfo.Column);

            MatrixHitInfo hitInfo = new MatrixHitInfo(new Point(x, y), mmi.Row, mmi.Column, contentRect, cellRect, mmi.Market, hitType);
            return hitInfo;
        }

        /// <summary>
        /// Writes the settings through ConfigUtil, then adds a FilterMarkets element only when the
        /// display-month filter has some inactive state. Each mMarketMux entry becomes a Mkt
        /// element whose act attribute is the bool's ToString ("True" or "False"), which
        /// bool.TryParse in LoadSettings reads back. Errors are traced, not thrown.
        /// </summary>
        public void SaveSettings(XmlNode node, bool pblnMinimum, ConfigContext context)
        {
            try
            {
                ConfigUtil.SaveConfigSettings(mSettings, node, pblnMinimum, true, context, true);

                if (!mSettings.DisplayMonths.AllStatesActive)
                {
                    XmlElement filterMarketsNode = node.OwnerDocument.CreateElement("FilterMarkets");
                    node.AppendChild(filterMarketsNode);

                    foreach (MarketMuxValue value in mMarketMux)
                    {
                        XmlElement marketNode = node.OwnerDocument.CreateElement("Mkt");
                        filterMarketsNode.AppendChild(marketNode);

                        marketNode.SetAttribute("id", value.MarketID);
                        marketNode.SetAttribute("act", mMarketMux.GetState(value).ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreadMatrixGridController.SaveSettings(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// A null node leaves everything as it is. Any filter states still pending from an earlier
        /// load are discarded before the new ones are read.
        /// </summary>
        public void LoadSettings(XmlNode node, ConfigContext context)
        {
            if (node == null)
            {
                return;
            }

            try
            {
                ConfigUtil.RestoreConfigSettings(mSettings, node, true, context);

                mRestoreMarketFilter.Clear();

                XmlElement filterMarketsNode = node.SelectSingleNode("child::FilterMarkets") as XmlElement;
                if (filterMarketsNode != null)
                {
                    foreach (XmlNode subNode in filterMarketsNode.SelectNodes("child::Mkt"))
                    {
                        if (subNode is XmlElement)
                        {
                            // A Mkt element with no id attribute is stored under the empty key,
                            // and only a leg market with that ID would ever consume it.
                            string marketID = (subNode.Attributes["id"] != null ? subNode.Attributes["id"].Value : "");
                            // A missing act attribute leaves the market active. A present but
                            // unparsable one ends up inactive, because bool.TryParse sets its out
                            // value to false on failure. A market ID that appears twice keeps its
                            // last value.
                            bool activeValue = true;

                            if (subNode.Attributes["act"] != null)
                            {
                                bool.TryParse(subNode.Attributes["act"].Value, out activeValue);
                            }

                            mRestoreMarketFilter[marketID] = activeValue;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreadMatrixGridController.LoadSettings(), Error: {0}", ex);
            }
        }

        /// <summary>
        /// IfThemeChanged resets theme defaults only when the name differs, so repeating the same
        /// theme keeps user edits. Force always resets. Any other update type changes nothing.
        /// </summary>
        public void SetDisplayTheme(string theme, ThemeUpdateType updateType)
        {
            switch (updateType)
            {
                case ThemeUpdateType.IfThemeChanged:
                    if (mSettings.DisplayTheme != theme)
                    {
                        mSettings.DisplayTheme = theme;
                        ResetThemeDefaults();
                    }
                    break;
                case ThemeUpdateType.Force:
                    mSettings.DisplayTheme = theme;
                    ResetThemeDefaults();
                    break;
            }
        }

        public Market TopMarket
        {
            get { return mTopLegMarket; }
        }

        /// <summary>
        /// The depth mode of the top leg market from the last build, or MarketMode.Default before
        /// any build has produced one.
        /// </summary>
        public MarketMode TopMarketMode
        {
            get
            {
                if (mTopLegMarket != null)
                {
                    MarketDepth d = mTopLegMarket.GetDepth();
                    return d.Mode;
                }

                return MarketMode.Default;
            }
        }

        /// <summary>
        /// This controller never supplies a curve link.
        /// </summary>
        public ForwardCurves.CurveLink Link
        {
            get { return null; }
        }

        /// <summary>
        /// The getter first syncs the mux with the contract's current leg markets, so callers
        /// always see an entry for each of them.
        /// </summary>
        internal MuxValue DisplayMarkets
        {
            get
            {
                UpdateLegMarketMux();
                return mMarketMux;
            }
            set
            {
                // The incoming object replaces the stored one by reference, but only when it
                // differs in count or in some entry's state. Example: the same three markets with
                // one flipped from active to inactive makes the XOR true, so the matrix is
                // rebuilt. A null value is traced and ignored.
                if (value != null)
                {
                    bool changed = false;

                    //check to see if the new mux has changed
                    if (value.Count == mMarketMux.Count)  //quick check of the count
                    {
                        foreach (MarketMuxValue newValue in value)
                        {
                            if (value.GetState(newValue) ^ mMarketMux.GetState(newValue))
                            {
                                changed = true;
                                break;
                            }
                        }
                    }
                    else
                    {
                        changed = true;
                    }

                    //process the update
                    if (changed)
                    {
                        mMarketMux = value;
                        RebuildMatrix();
                    }
                }
                else
                {
                    Tracing.ErrorTrace("SpreadMatrixGridController.set_DisplayMarkets(), Error: null parameter.");
                }
            }
        }

        /// <summary>
        /// Public entry point for a full clear-and-rebuild in the current display mode.
        /// </summary>
        public void RebuildMatrix()
        {
            BuildSpreadMatrix();
        }

        /// <summary>
        /// Makes the grid a passive canvas: no sorting, selection, editing, grouping or column
        /// dragging, and no grid lines or column headers, because matrix items paint their own
        /// borders and headers.
        /// </summary>
        private void InitializeGrid()
        {
            mGrid.Padding = new Padding(2);

            mGrid.AsyncMode = AsyncMode.None;
            mGrid.SelectionMode = T4Grid.SelectionMode.None;
            mGrid.FocusMode = FocusMode.BlockEditing;
            mGrid.GroupMode = GroupMode.None;
            mGrid.EditMode = EditMode.None;

            mGrid.AllowUserSorting = false;
            mGrid.SetFindDataIndex(0);

            mGrid.GridLines = T4Grid.GridLines.None;
            mGrid.ColumnDragEnabled = false;
            mGrid.AllColumnsSameWidth = true;

            mGrid.ColumnHeaderVisisble = false;

            // Cells with no style of their own blend into the control's background.
            mGrid.DefaultGridStyles.Grid.BackColor = mGrid.BackColor;
            mGrid.DefaultGridStyles.Row.TextAlignment = T4Grid.TextAlignment.CenterCenter;
            mGrid.DefaultGridStyles.ColumnHeader.FontStyle = FontStyle.Bold;
            mGrid.DefaultGridStyles.ColumnHeader.TextAlignment = T4Grid.TextAlignment.CenterCenter;

            //because we position the headers inside grid cells, we only need one column
            GridColumn c = mGrid.AddColumn("x", "x");
            c.DataIndex = 0;
            c.Visible = false;

            // These handlers route the grid's customization events to the matrix item in each
            // cell. Dispose unhooks the first four.
            mGrid.FontChanged += new EventHandler(mGrid_FontChanged);
            mGrid.CustomCellStyle += new T4Grid.T4Grid.CustomCellStyleEventHandler(mGrid_CustomCellStyle);
            mGrid.CustomFormatCellDisplayText += new T4Grid.T4Grid.CustomFormatTextEventHandler(mGrid_CustomFormatCellDisplayText);
            mGrid.CustomDrawGridCell += new T4Grid.T4Grid.CustomDrawGridCellEventHandler(mGrid_CustomDrawGridCell);
            mGrid.MouseClick += new MouseEventHandler(mGrid_MouseClick);
        }

        /// <summary>
        /// Cell sizes depend on the font, so rows and columns are re-fitted whenever it changes.
        /// </summary>
        private void mGrid_FontChanged(object sender, EventArgs e)
        {
            mGrid.BestFit(BestFitType.AllColumns | BestFitType.Column | BestFitType.Row);
        }

        /// <summary>
        /// Only traces the market under the pointer; a click triggers no other action.
        /// </summary>
        private void mGrid_MouseClick(object sender, MouseEventArgs e)
        {
            Market mkt = GetMarketAtPoint(e.X, e.Y);

            if (mkt != null)
            {
                Tracing.InfoTrace("SpreadMatrixGridController.mGrid_Click(), Market: {0}", mkt.MarketID);
            }
        }

        /// <summary>
        /// Wraps its work in BeginUpdate/EndUpdate, with EndUpdate in finally, so a failure never
        /// leaves the grid frozen. Each MarketMatrixItem in every row field is unhooked from
        /// MatrixItem_Updated and disposed. Other cell values are dropped along with the rows,
        /// without being disposed.
        /// </summary>
        private void ClearGrid()
        {
            mGrid.BeginUpdate();

            try
            {
                mGrid.CommitChanges();

                foreach (GridRow r in mGrid.Rows)
                {
                    //unsubscribe the update event for each matrix item
                    for (int i = 0; i < r.FieldCount; i++)
                    {
                        MarketMatrixItem mkt = (r[i] as MarketMatrixItem);

                        if (mkt != null)
                        {
                            mkt.Updated -= new EventHandler(MatrixItem_Updated);
                            mkt.Dispose();
                        }
                    }
                }

                mGrid.ClearRows();
                mGrid.CommitChanges();
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreadMatrixGridController.ClearGrid(), Error: {0}", ex);
            }
            finally
            {
                mGrid.EndUpdate();
            }
        }

        /// <summary>
        /// Stores the chosen mode in the settings. That persists it through SaveSettings and lets
        /// the next load completion pick the same option again, before the rebuild.
        /// </summary>
        private void MatrixLayoutOption_Activated(object sender, MatrixLayoutOptionEventArgs e)
        {
            mActiveLayout = sender as MatrixLayoutOption;
            mSettings.DisplayMode = e.DisplayMode;
            BuildSpreadMatrix();
        }

        /// <summary>
        /// Brings mMarketMux in line with the current contract's leg markets. A different contract,
        /// or a null Tag, clears it first. New markets are added as active, existing entries keep
        /// their state, and a pending restored state replaces an entry once. Example: pending {A:
        /// false} with legs A and B gives A inactive and B active, and leaves nothing pending.
        /// </summary>
        private void UpdateLegMarketMux()
        {
            if (Contract != null)
            {
                if (!Contract.ContractID.Equals(mMarketMux.Tag))
                {
                    mMarketMux.Clear();
                    mMarketMux.Tag = null;
                }

                IList<Market> synthetics = mMarkets.GetLegMarkets();

                for (int i = 0; i < synthetics.Count; i++)
                {
                    Market synthetic = synthetics[i];

                    MarketMuxValue u = new MarketMuxValue(synthetic.MarketID, synthetic.Display.ShortDescription(false));
                    bool active = true;

                    if (mRestoreMarketFilter.ContainsKey(u.MarketID))
                    {
                        // After this, the restored flag is consumed, so later syncs keep whatever
                        // the user sets.
                        mRestoreMarketFilter.TryGetValue(u.MarketID, out active);
                        mRestoreMarketFilter.Remove(u.MarketID);

                        //remove the market from the mux value
                        mMarketMux.Remove(u);
                    }

                    //add the market if it doesn't exist
                    if (!mMarketMux.Contains(u))
                    {
                        mMarketMux.Add(u, active);
                    }
                }

                //reset the tag
                mMarketMux.Tag = Contract.ContractID;
            }
            else
            {
                // With no contract there are no leg markets, so the mux is emptied and untagged.
                mMarketMux.Clear();
                mMarketMux.Tag = null;
            }
        }

        /// <summary>
        /// Edits the list in place, keeping only markets whose ID is among the display-month
        /// filter's active values. If nothing is active, the list becomes empty and the builder
        /// produces only headers.
        /// </summary>
        private void FilterLegMarkets(IList<Market> legMarkets)
        {
            Dictionary<string, string> visibleLegMarkets = new Dictionary<string, string>();

            foreach (MarketMuxValue m in mSettings.DisplayMonths.ActiveValues)
            {
                visibleLegMarkets[m.MarketID] = m.MarketID;
            }

            // Removals are collected first, because removing from the list while enumerating it
            // with foreach would throw.
            List<Market> removeList = new List<Market>();
            foreach (Market m in legMarkets)
            {
                if (!visibleLegMarkets.ContainsKey(m.MarketID))
                {
                    removeList.Add(m);
                }
            }

            foreach (Market r in removeList)
            {
                legMarkets.Remove(r);
            }
        }

        /// <summary>
        /// Does nothing without a contract. The timer is stopped for the build and restarted
        /// afterwards, even if the build threw, because the error is caught and traced. A display
        /// mode other than the three handled here leaves the grid cleared.
        /// </summary>
        private void BuildSpreadMatrix()
        {
            if (Contract == null)
            {
                return;
            }

            mSubscriptionCheckTimer.Stop();

            Tracing.InfoTrace("SpreadMatrixGridController.BuildSpreadMatrix(), DisplayMode: {0}", mSettings.DisplayMode);

            PerformanceTimer perf = new PerformanceTimer(true);

            mGrid.BeginUpdate();

            try
            {
                //clear the grid before update
                ClearGrid();

                if ((mSettings.DisplayMode == DisplayMode.CalendarSpreads) ||
                    (mSettings.DisplayMode == DisplayMode.CalendarSpreadsSellBuy))
                {
                    BuildCalendarSpreadMatrix();
                }
                else if (mSettings.DisplayMode == DisplayMode.ButterflyCondorSpreads)
                {
                    BuildButterflyCondorSpreadMatrix();
                }
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreadMatrixGridController.BuildSpreadMatrix(), Error: {0}", ex);
            }
            finally
            {
                mGrid.EndUpdate();
            }

            decimal ms = perf.StopMilliseconds();
            Tracing.InfoTrace("SpreadMatrixGridController.BuildSpreadMatrix(), DisplayMode: {0}, Built in {1}ms",
                mSettings.DisplayMode, ms);

            //enable the subscription update timer
            mSubscriptionCheckTimer.Start();
        }

        /// <summary>
        /// Lays out one row pair per leg market, in the order the manager returns them. Columns
        /// run: optional last trade, optional net change, contract label and outright prices, then
        /// calendar, butterfly and condor columns, added only when such spreads exist. Each spread
        /// sits between the outright pairs of the legs it spans.
        /// </summary>
        private void BuildButterflyCondorSpreadMatrix()
        {
            mGrid.BeginUpdate();

            try
            {
                mGrid.ClearColumns();
                mGrid.ClearRows();
                mGrid.CommitChanges();

                const int columnWidth = 100;
                // Leg markets for all four types, filtered by the display-month states, so hidden
                // months drop out and the neighbouring months become adjacent.
                IList<Market> legMarkets = mMarkets.GetLegMarkets(new StrategyType[]
                {
                    StrategyType.CalendarSpread,
                    StrategyType.IntercommoditySpread,
                    StrategyType.ButterflySpread,
                    StrategyType.CondorSpread
                });
                FilterLegMarkets(legMarkets);

                IList<Market> calendarSpreads = mMarkets.GetSpreadMarkets(new StrategyType[] { StrategyType.CalendarSpread, StrategyType.IntercommoditySpread });
                IList<Market> butterflySpreads = mMarkets.GetSpreadMarkets(StrategyType.ButterflySpread);
                IList<Market> condorSpreads = mMarkets.GetSpreadMarkets(StrategyType.CondorSpread);

                mTopLegMarket = legMarkets.Count > 0 ? legMarkets[0] : null;

                int ltpColumn = -1;
                int ncColumn = -1;
                int spreadColumn = -1;
                int outrightColumn = -1;
                int calendarColumn = -1;
                int butterflyColumn = -1;
                int condorColumn = -1;

                // Column numbers start at 1, and the extra increment before the MatrixBuilder is
                // created gives it one more slot. Example: with every option on and every spread
                // type present, ltp=1, nc=2, contract=3, outright=4, calendar=5, butterfly=6,
                // condor=7, and the builder gets 8 columns.
                int columnCount = 0;

                GridColumn c = null;

                if (mSettings.DisplayLegMarketsLastTradePrice)
                {
                    columnCount++;
                    ltpColumn = columnCount;
                    c = mGrid.AddColumn("LastTrade", "Last Trade");
                    c.Width = columnWidth;
                    c.DataIndex = ltpColumn;
                }

                if ((mSettings.DisplayLegMarketsNetChange) ||
                    mSettings.DisplayLegMarketsNetChangePercent)
                {
                    columnCount++;
                    ncColumn = columnCount;
                    c = mGrid.AddColumn("NetChange", "Net Change");
                    c.Width = columnWidth;
                    c.DataIndex = ncColumn;
                }

                columnCount++;
                spreadColumn = columnCount;
                c = mGrid.AddColumn("Contract", "Contract");
                c.Width = columnWidth;
                c.DataIndex = spreadColumn;

                columnCount++;
                outrightColumn = columnCount;
                c = mGrid.AddColumn("Outright", "Outright");
                c.Width = columnWidth;
                c.DataIndex = outrightColumn;

                if (calendarSpreads.Count > 0)
                {
                    columnCount++;
                    calendarColumn = columnCount;
                    c = mGrid.AddColumn("Calendar", "Calendar");
                    c.Width = columnWidth;
                    c.DataIndex = calendarColumn;
                }

                if (butterflySpreads.Count > 0)
                {
                    columnCount++;
                    butterflyColumn = columnCount;
                    c = mGrid.AddColumn("Butterfly", "Butterfly");
                    c.Width = columnWidth;
                    c.DataIndex = butterflyColumn;
                }

                if (condorSpreads.Count > 0)
                {
                    columnCount++;
                    condorColumn = columnCount;
                    c = mGrid.AddColumn("Condor", "Condor");
                    c.Width = columnWidth;
                    c.DataIndex = condorColumn;
                }

                // The matrix columns used are 1..N, and grid column index = matrix column - 1,
                // which MatrixItem_Updated relies on.
                columnCount++;
                MatrixBuilder b = new MatrixBuilder(columnCount, -1, this);

                //header elements
                MatrixItem m = null;

                if (mSettings.DisplayLegMarketsLastTradePrice)
                {
                    m = new TextMatrixItem("Last Price", this, 0, ltpColumn);
                    m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    b.SetCellValue(m);
                }

                if (mSettings.DisplayLegMarketsNetChange || mSettings.DisplayLegMarketsNetChangePercent)
                {
                    m = new TextMatrixItem("Net Change", this, 0, ncColumn);
                    m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    b.SetCellValue(m);
                }

                m = new TextMatrixItem("Contract", this, 0, spreadColumn);
                m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                b.SetCellValue(m);

                m = new TextMatrixItem("Outright", this, 0, outrightColumn);
                m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                b.SetCellValue(m);

                // Spread headers are staggered down one row per extra leg (rows 1, 2 and 3), so
                // each header sits right above its first price pair.
                if (calendarSpreads.Count > 0)
                {
                    m = new TextMatrixItem("Calendar", this, 1, calendarColumn);
                    m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    b.SetCellValue(m);
                }

                if (butterflySpreads.Count > 0)
                {
                    m = new TextMatrixItem("Butterfly", this, 2, butterflyColumn);
                    m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    b.SetCellValue(m);
                }

                if (condorSpreads.Count > 0)
                {
                    m = new TextMatrixItem("Condor", this, 3, condorColumn);
                    m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    b.SetCellValue(m);
                }

                // Row 0 holds the headers, so leg pairs start at row 1.
                int markerOffset = 1;

                for (int i = 0; i < legMarkets.Count; i++)
                {
                    //layout the leg market matrix information
                    Market mkt = legMarkets[i];
                    // Leg i uses rows 2i+1 and 2i+2. Example: i=2 gives offer row 5 and bid row 6.
                    int row = (i * 2) + markerOffset;

                    if (mSettings.DisplayLegMarketsLastTradePrice)
                    {
                        MatrixItem mi = new LastTradePriceMatrixItem(this, row, ltpColumn, mkt);
                        mi.Updated += MatrixItem_Updated;
                        mi.Borders.Set(BorderStyle.Thick, BorderSide.All);
                        // The price spans both rows of the pair. The blank item under it supplies
                        // the bottom and side borders for the second row.
                        mi.RowSpan = 2;
                        b.SetCellValue(mi);

                        mi = new TextMatrixItem(string.Empty, this, row + 1, ltpColumn);
                        mi.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                        mi.Style.BackColor = Color.Empty;
                        b.SetCellValue(mi);
                    }

                    if (mSettings.DisplayLegMarketsNetChange ||
                        mSettings.DisplayLegMarketsNetChangePercent)
                    {
                        NetChangeType t = NetChangeType.None;
                        t |= (mSettings.DisplayLegMarketsNetChange ? NetChangeType.Rise_Fall : NetChangeType.None);
                        t |= (mSettings.DisplayLegMarketsNetChangePercent ? NetChangeType.Percent : NetChangeType.None);
                        MatrixItem mi = new NetChangeMatrixItem(this, row, ncColumn, mkt, t);
                        mi.Updated += MatrixItem_Updated;
                        mi.Borders.Set(BorderStyle.Thick, BorderSide.All);
                        mi.RowSpan = 2;
                        b.SetCellValue(mi);

                        mi = new TextMatrixItem(string.Empty, this, row + 1, ncColumn);
                        mi.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                        mi.Style.BackColor = Color.Empty;
                        b.SetCellValue(mi);
                    }

                    // The contract label is split into a top half and a bottom half on the pair's
                    // two rows.
                    MatrixItem mli = new MarketLabelMatrixItem(this, row, spreadColumn, mkt, MarketLabelMatrixItem.LabelRow.Top, MarketLabelMatrixItem.LabelMode.WithMode);
                    mli.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    mli.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    mli.RowSpan = 2;
                    b.SetCellValue(mli);

                    MatrixItem mli2 = new MarketLabelMatrixItem(this, row + 1, spreadColumn, mkt, MarketLabelMatrixItem.LabelRow.Bottom, MarketLabelMatrixItem.LabelMode.WithMode);
                    mli2.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    mli2.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    mli2.RowSpan = 2;
                    b.SetCellValue(mli2);

                    // Offer on the upper row and bid on the lower; their borders join into one box
                    // around the pair.
                    MatrixItem boiOutright = new BestOfferMatrixItem(this, row, outrightColumn, mkt);
                    boiOutright.Updated += MatrixItem_Updated;
                    boiOutright.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                    b.SetCellValue(boiOutright);

                    MatrixItem bbiOutright = new BestBidMatrixItem(this, row + 1, outrightColumn, mkt);
                    bbiOutright.Updated += MatrixItem_Updated;
                    bbiOutright.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                    b.SetCellValue(bbiOutright);

                    // Only a two-leg spread whose first leg is this market and whose second is the
                    // next listed market is shown, and the first match wins. With an empty
                    // calendar list the loop does nothing, so the -1 column is never used.
                    // Example: leg 0 at rows 1–2 and leg 1 at rows 3–4 put their spread at rows
                    // 2–3.
                    if (i < (legMarkets.Count - 1))
                    {
                        Market o = legMarkets[i + 1];

                        for (int j = 0; j < calendarSpreads.Count; j++)
                        {
                            Market m2 = calendarSpreads[j];

                            if ((m2.Legs.Count == 2) &&
                                (m2.Legs[0].Market.MarketID == mkt.MarketID) &&
                                (m2.Legs[1].Market.MarketID == o.MarketID))
                            {
                                MatrixItem boi = new BestOfferMatrixItem(this, row + 1, calendarColumn, m2);
                                boi.Updated += MatrixItem_Updated;
                                boi.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                                b.SetCellValue(boi);

                                MatrixItem bbi = new BestBidMatrixItem(this, row + 2, calendarColumn, m2);
                                bbi.Updated += MatrixItem_Updated;
                                bbi.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                                b.SetCellValue(bbi);

                                //found it! break out
                                break;
                            }
                        }
                    }

                    // The bound keeps i+2 inside the list. A butterfly matches only if its three
                    // legs equal three consecutive listed markets, in order, and it is drawn one
                    // row lower than a calendar.
                    if (i < (legMarkets.Count - 2))
                    {
                        for (int j = 0; j < butterflySpreads.Count; j++)
                        {
                            Market m2 = butterflySpreads[j];

                            if ((m2.Legs.Count == 3) &&
                                (m2.Legs[0].Market.MarketID == mkt.MarketID) &&
                                (m2.Legs[1].Market.MarketID == legMarkets[i + 1].MarketID) &&
                                (m2.Legs[2].Market.MarketID == legMarkets[i + 2].MarketID))
                            {
                                MatrixItem boi = new BestOfferMatrixItem(this, row + 2, butterflyColumn, m2);
                                boi.Updated += MatrixItem_Updated;
                                boi.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                                b.SetCellValue(boi);

                                MatrixItem bbi = new BestBidMatrixItem(this, row + 3, butterflyColumn, m2);
                                bbi.Updated += MatrixItem_Updated;
                                bbi.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                                b.SetCellValue(bbi);

                                //found it! break out
                                break;
                            }
                        }
                    }

                    // Same as the butterfly search, but for four consecutive legs, drawn a further
                    // row down.
                    if (i < (legMarkets.Count - 3))
                    {
                        for (int j = 0; j < condorSpreads.Count; j++)
                        {
                            Market m2 = condorSpreads[j];

                            if ((m2.Legs.Count == 4) &&
                                (m2.Legs[0].Market.MarketID == mkt.MarketID) &&
                                (m2.Legs[1].Market.MarketID == legMarkets[i + 1].MarketID) &&
                                (m2.Legs[2].Market.MarketID == legMarkets[i + 2].MarketID) &&
                                (m2.Legs[3].Market.MarketID == legMarkets[i + 3].MarketID))
                            {
                                MatrixItem boi = new BestOfferMatrixItem(this, row + 3, condorColumn, m2);
                                boi.Updated += MatrixItem_Updated;
                                boi.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                                b.SetCellValue(boi);

                                MatrixItem bbi = new BestBidMatrixItem(this, row + 4, condorColumn, m2);
                                bbi.Updated += MatrixItem_Updated;
                                bbi.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                                b.SetCellValue(bbi);

                                //found it! break out
                                break;
                            }
                        }
                    }
                }

                // Draws a thick box around each column, from its header row to the last row
                // holding a value. Spread columns start at their staggered header rows.
                if (mSettings.DisplayLegMarketsLastTradePrice)
                {
                    b.SetBoxBorders(BorderStyle.Thick, new Point(ltpColumn, 0), new Point(ltpColumn, b.LastRowWithValue(ltpColumn)));
                }

                if (mSettings.DisplayLegMarketsNetChange || mSettings.DisplayLegMarketsNetChangePercent)
                {
                    b.SetBoxBorders(BorderStyle.Thick, new Point(ncColumn, 0), new Point(ncColumn, b.LastRowWithValue(ncColumn)));
                }

                b.SetBoxBorders(BorderStyle.Thick, new Point(spreadColumn, 0), new Point(spreadColumn, b.LastRowWithValue(spreadColumn)));
                b.SetBoxBorders(BorderStyle.Thick, new Point(outrightColumn, 0), new Point(outrightColumn, b.LastRowWithValue(outrightColumn)));

                if (calendarSpreads.Count > 0)
                {
                    b.SetBoxBorders(BorderStyle.Thick, new Point(calendarColumn, 1), new Point(calendarColumn, b.LastRowWithValue(calendarColumn)));
                }

                if (butterflySpreads.Count > 0)
                {
                    b.SetBoxBorders(BorderStyle.Thick, new Point(butterflyColumn, 2), new Point(butterflyColumn, b.LastRowWithValue(butterflyColumn)));
                }

                if (condorSpreads.Count > 0)
                {
                    b.SetBoxBorders(BorderStyle.Thick, new Point(condorColumn, 3), new Point(condorColumn, b.LastRowWithValue(condorColumn)));
                }

                // Copies the laid-out matrix items into grid rows.
                b.UpdateGrid(mGrid);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreadMatrixGridController.DisplayCalendarSpreadMatrix(), Error: {0}", ex);
            }
            finally
            {
                // CommitChanges has its own try, so EndUpdate always runs. Columns are then
                // re-fitted to the new contents.
                try
                {
                    mGrid.CommitChanges();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreadMatrixGridController.DisplayCalendarSpreadMatrix(), Error: {0}", ex);
                }
                finally
                {
                    mGrid.EndUpdate();
                }

                mGrid.BestFitAllColumns();
            }
        }

        /// <summary>
        /// Builds a triangular grid with one column per filtered leg market. Each market's label
        /// steps two rows down per column, with its outright offer/bid, and optionally its
        /// position, below the label. Calendar spreads against later-listed markets sit to the
        /// right of the label, in the same rows. Optional last-trade, net-change and header cells
        /// above push the whole layout down by the number of cells used.
        /// </summary>
        private void BuildCalendarSpreadMatrix()
        {
            mGrid.BeginUpdate();

            try
            {
                mGrid.ClearColumns();
                mGrid.ClearRows();
                mGrid.CommitChanges();

                const int columnWidth = 100;
                IList<Market> legMarkets = mMarkets.GetLegMarkets(new StrategyType[] { StrategyType.CalendarSpread, StrategyType.IntercommoditySpread });
                FilterLegMarkets(legMarkets);

                IList<Market> theSpreads = mMarkets.GetSpreadMarkets(new StrategyType[] { StrategyType.CalendarSpread, StrategyType.IntercommoditySpread });

                // Keeps only two-leg spreads with the matching direction. CalendarSpreads keeps
                // those buying the first leg and selling the second; CalendarSpreadsSellBuy keeps
                // the reverse.
                if (mSettings.DisplayMode == DisplayMode.CalendarSpreads)
                {
                    theSpreads = theSpreads.Where<Market>((m) => ((m.Legs.Count == 2) && (m.Legs[0].Volume > 0) && (m.Legs[1].Volume < 0))).ToList<Market>();
                }
                else if (mSettings.DisplayMode == DisplayMode.CalendarSpreadsSellBuy)
                {
                    theSpreads = theSpreads.Where<Market>((m) => ((m.Legs.Count == 2) && (m.Legs[0].Volume < 0) && (m.Legs[1].Volume > 0))).ToList<Market>();
                }

                mTopLegMarket = legMarkets.Count > 0 ? legMarkets[0] : null;

                //check to see if the calendar spreads go from long to short (standard), or short to long
                bool isLongShort = theSpreads.Any<Market>((s) => ((s.Legs.Count == 2) && (s.Legs[0].Market.ExpiryDate < s.Legs[1].Market.ExpiryDate)));
                bool isShortLong = theSpreads.Any<Market>((s) => ((s.Legs.Count == 2) && (s.Legs[0].Market.ExpiryDate > s.Legs[1].Market.ExpiryDate)));

                Dictionary<string, Market> catalog = new Dictionary<string, Market>();

                if (isLongShort)
                {
                    foreach (Market spread in theSpreads)
                    {
                        string key = string.Format("{0}+{1}", spread.Legs[0].Market.MarketID, spread.Legs[1].Market.MarketID);
                        catalog[key] = spread;
                    }
                }
                else if (isShortLong)
                {
                    foreach (Market spread in theSpreads)
                    {
                        // Example: a spread with legs[0]=B and legs[1]=A is keyed "A+B". It is
                        // found when A's column is processed and the row market is B. Duplicate
                        // keys keep the last spread.
                        string key = string.Format("{0}+{1}", spread.Legs[1].Market.MarketID, spread.Legs[0].Market.MarketID);
                        catalog[key] = spread;
                    }
                }

                for (int i = 0; i < legMarkets.Count; i++)
                {
                    Market mkt = legMarkets[i];
                    // The column's Tag carries its leg market, and DataIndex i+1 matches the
                    // matrix column used for that market's cells below.
                    GridColumn c = mGrid.AddColumn(mkt.MarketID, mkt.Display.ShortDescription(false));
                    c.DataIndex = i + 1;
                    c.Width = columnWidth;
                    c.SortDirection = SortDirection.None;
                    c.Tag = mkt;
                }

                MatrixBuilder mb = new MatrixBuilder(legMarkets.Count + 1, (2 * legMarkets.Count) + 1, this); //add markets + 1 for row header, add leg markets * 2 + 1 for column header

                //build the column headers
                mb.SetCellValue(0, 0, 0);

                for (int col = 0; col < legMarkets.Count; col++)
                {
                    // cellx counts the optional cells placed at the top of this column. Every
                    // column takes the same options, so all columns shift down by the same amount
                    // and the stepped labels stay aligned.
                    int cellx = 0;

                    //build individual pricing cells
                    Market curMkt = legMarkets[col];

                    if (mSettings.DisplayLegMarketsLastTradePrice)
                    {
                        MatrixItem mi = new LastTradePriceMatrixItem(this, cellx++, col + 1, curMkt);
                        mi.Updated += MatrixItem_Updated;
                        mi.Borders.Set(BorderStyle.Thick, BorderSide.All);
                        mb.SetCellValue(mi);
                    }

                    if (mSettings.DisplayLegMarketsNetChange ||
                        mSettings.DisplayLegMarketsNetChangePercent)
                    {
                        NetChangeType t = NetChangeType.None;
                        t |= (mSettings.DisplayLegMarketsNetChange ? NetChangeType.Rise_Fall : NetChangeType.None);
                        t |= (mSettings.DisplayLegMarketsNetChangePercent ? NetChangeType.Percent : NetChangeType.None);
                        MatrixItem mi = new NetChangeMatrixItem(this, cellx++, col + 1, curMkt, t);
                        mi.Updated += MatrixItem_Updated;
                        mi.Borders.Set(BorderStyle.Thick, BorderSide.All);
                        mb.SetCellValue(mi);
                    }

                    if (mSettings.DisplayMarketHeaderAtTop)
                    {
                        // The first column shows the market mode cell in place of the market
                        // description, in the same top slot.
                        if (col == 0)
                        {
                            MatrixItem mi = new MarketModeMatrixItem(this, cellx++, col + 1, curMkt);
                            mi.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                            mi.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                            mi.Borders.Set(BorderStyle.Thick, BorderSide.All);
                            mb.SetCellValue(mi);
                        }
                        else
                        {
                            MatrixItem mi = new MarketLabelMatrixItem(this, cellx++, col + 1, curMkt, MarketLabelMatrixItem.LabelRow.Single, MarketLabelMatrixItem.LabelMode.MarketDescription);
                            mi.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                            mi.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                            mi.Borders.Set(BorderStyle.Thick, BorderSide.All);
                            mb.SetCellValue(mi);
                        }
                    }

                    // Example: with no top cells, column 0 has its label at rows 0–1, offer at row
                    // 2, bid at row 3 and position at row 4. Column 1 starts at row 2.
                    int mcol = (2 * col) + cellx;

                    MatrixItem m = new MarketLabelMatrixItem(this, mcol, col + 1, curMkt, MarketLabelMatrixItem.LabelRow.Top, MarketLabelMatrixItem.LabelMode.Hybrid);
                    m.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m.RowSpan = 2;
                    m.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    mb.SetCellValue(m);

                    MatrixItem m2 = new MarketLabelMatrixItem(this, mcol + 1, col + 1, curMkt, MarketLabelMatrixItem.LabelRow.Bottom, MarketLabelMatrixItem.LabelMode.Hybrid);
                    m2.Style.BackColor = Theme.Instance.Styles.GridHeaderDisplay.BackColor;
                    m2.Style.ForeColor = Theme.Instance.Styles.GridHeaderDisplay.FontColor;
                    m2.RowSpan = 2;
                    m2.Borders.Set(BorderStyle.Thick, BorderSide.All);
                    mb.SetCellValue(m2);

                    MatrixItem boi = new BestOfferMatrixItem(this, mcol + 2, col + 1, curMkt);
                    boi.Updated += MatrixItem_Updated;
                    boi.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                    mb.SetCellValue(boi);

                    MatrixItem bbi = new BestBidMatrixItem(this, mcol + 3, col + 1, curMkt);
                    bbi.Updated += MatrixItem_Updated;
                    bbi.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                    mb.SetCellValue(bbi);

                    //add the position chart cell data
                    if (Settings.OutrightPositionDisplay != PositionDisplay.None)
                    {
                        // Without an account the item gets a null position. The item is still
                        // placed, keeping the layout the same.
                        Position pos = null;

                        if (mAccount != null)
                        {
                            pos = mAccount.Positions[curMkt];
                        }

                        MatrixItem posMatrix = new PositionMatrixItem(this, mcol + 4, col + 1, pos, Settings.OutrightPositionDisplay);
                        posMatrix.Updated += MatrixItem_Updated;
                        posMatrix.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                        mb.SetCellValue(posMatrix);
                    }

                    //add each spread price in the column
                    for (int row = 0; row < legMarkets.Count; row++)
                    {
                        Market rowMkt = legMarkets[row];
                        int cellRow = row + 1;

                        // Only the triangle right of the label is filled. The catalog key lists
                        // the earlier-listed market first, "col+row". For example, col 0 and row 2
                        // put that spread in matrix column 3, on rows 0–1.
                        if (row > col)
                        {
                            string rowKey = string.Format("{0}+{1}", curMkt.MarketID, rowMkt.MarketID);
                            Market s = null;

                            if (catalog.TryGetValue(rowKey, out s))
                            {
                                MatrixItem boi2 = new BestOfferMatrixItem(this, mcol, cellRow, s);
                                boi2.Updated += MatrixItem_Updated;
                                boi2.Borders.Set(BorderStyle.Thick, BorderSide.Top | BorderSide.Left | BorderSide.Right);
                                mb.SetCellValue(boi2);

                                MatrixItem bbi2 = new BestBidMatrixItem(this, mcol + 1, cellRow, s);
                                bbi2.Updated += MatrixItem_Updated;
                                bbi2.Borders.Set(BorderStyle.Thick, BorderSide.Bottom | BorderSide.Left | BorderSide.Right);
                                mb.SetCellValue(bbi2);
                            }
                        }

                        //mark an indivdiual market border
                        mb.SetBoxBorders(BorderStyle.Thick, new Point(col, 0), new Point(col, mb.LastRowWithValue(col)));
                    }
                }

                // Copies the laid-out matrix into grid rows; commit, EndUpdate and best-fit follow
                // in finally.
                mb.UpdateGrid(mGrid);
            }
            catch (Exception ex)
            {
                Tracing.ErrorTrace("SpreadMatrixGridController.BuildCalendarSpreadMatrix(), Error: {0}", ex);
            }
            finally
            {
                try
                {
                    mGrid.CommitChanges();
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreadMatrixGridController.BuildCalendarSpreadMatrix(), Error: {0}", ex);
                }
                finally
                {
                    mGrid.EndUpdate();
                }

                mGrid.BestFitAllColumns();
            }
        }

        /// <summary>
        /// Runs only while the controller and grid are alive, markets are loaded and a contract is
        /// set. It re-fits columns when any displayed market item reports a content change.
        /// Off-screen rows and columns are not examined.
        /// </summary>
        private void CheckGridFitting()
        {
            if ((mIsDisposed == false) && (mGrid.IsDisposed == false) && (mMarkets.IsComplete) && (Contract != null))
            {
                Point pt = mGrid.PointToClient(Cursor.Position);

                // Column widths never change while the pointer is over the grid. The early return
                // skips the timestamp update, so every 100 ms tick retries until the pointer
                // leaves.
                if (mGrid.ClientRectangle.Contains(pt))
                {
                    return;
                }

                PerformanceTimer perf = new PerformanceTimer(true);
                bool fitted = false;

                try
                {
                    var columns = mGrid.DisplayedColumns;
                    // Displayed rows are copied into a list before the loop begins.
                    IList<GridRow> rows = new List<GridRow>(mGrid.GetDisplayedRows());

                    foreach (GridRow r in rows)
                    {
                        foreach (GridColumn c in columns)
                        {
                            MarketMatrixItem mi = (r[c.DataIndex] as MarketMatrixItem);

                            // The loop does not stop at the first change, so every displayed item
                            // is asked for its change state in the same pass.
                            if ((mi != null) && (mi.GetContentsChanged(true)))
                            {
                                fitted = true;
                            }
                        }
                    }

                    if (fitted)
                    {
                        mGrid.BestFitAllColumns();
                    }

                    // Updated whether or not anything changed, which restarts the five-second
                    // wait. After an exception it stays put, so the next tick past the wait tries
                    // again.
                    mLastGridCheckTime = HighResolutionDateTime.Now;
                }
                catch (Exception ex)
                {
                    Tracing.ErrorTrace("SpreadMatrixGridController.CheckGridFitting(), Error: {0}", ex);
                }
                finally
                {
                    decimal ms = perf.StopMilliseconds();
                    Tracing.Trace("SpreadMatrixGridContoller.CheckGridFitting(), [{0}], Completed in {1:F0} ms, Fitted: {2}", Contract.ContractID, ms, fitted);
                }
            }
        }

        /// <summary>
        /// Resets the settings to their defaults through a filter built for the current theme.
        /// </summary>
        private void ResetThemeDefaults()
        {
            DisplayThemeDefaultValueFilter filter = new DisplayThemeDefaultValueFilter(mSettings.DisplayTheme);
            ConfigUtil.ResetConfigDefaults(mSettings, filter);
        }

        /// <summary>
        /// Throttles fitting checks to one per five seconds from the last completed check. Example:
        /// a check that completes at 10.0 s makes every tick up to 15.0 s skip; the first tick
        /// after that checks again.
        /// </summary>
        private void mSubscriptionCheckTimer_Tick(object sender, EventArgs e)
        {
            if (mGrid.IsDisposed == false)
            {
                if ((mMarkets.IsComplete) && (HighResolutionDateTime.Now.Subtract(mLastGridCheckTime).TotalSeconds > 5.0))
                {
                    CheckGridFitting();
                }
            }
        }

        /// <summary>
        /// Only matrix items subscribe here. Their matrix column maps to grid column index Column -
        /// 1, because matrix column 0 has no grid column. Example: an item in matrix column 3
        /// repaints grid column 2, in the same row.
        /// </summary>
        private void MatrixItem_Updated(object sender, EventArgs e)
        {
            MatrixItem mi = (sender as MatrixItem);
            mGrid.InvalidateCell(mi.Row, mi.Column - 1);
        }

        private void mGrid_CustomFormatCellDisplayText(object sender, CustomFormatTextEventArgs e)
        {
            // The cell's value is read at the column's DataIndex. Cells that hold no matrix item
            // keep the grid's default text.
            MatrixItem mi = (e.Row[e.Column.DataIndex] as MatrixItem);

            if (mi != null)
            {
                mi.OnCustomizeDisplayText(e);
            }
        }

        private void mGrid_CustomCellStyle(object sender, CustomCellStyleEventArgs e)
        {
            // Matrix items set their own styling. Any other cell takes the grid background.
            MatrixItem mi = (e.Row[e.Column.DataIndex] as MatrixItem);

            if (mi != null)
            {
                mi.OnCustomizeDisplayStyle(e);
            }
            else
            {
                //default to the matrix background color for spacer columns
                e.Style.BackColor = mGrid.BackColor;
            }
        }

        private void mGrid_CustomDrawGridCell(object sender, CustomDrawGridCellEventArgs e)
        {
            // Only cells that hold a matrix item get custom painting; the grid draws the rest
            // itself.
            MatrixItem mi = (e.Row[e.Column.DataIndex] as MatrixItem);

            if (mi != null)
            {
                mi.OnCustomPaint(e);
            }
        }

        /// <summary>
        /// Runs once the market manager reports loading done. It offers calendar layouts split by
        /// leg direction, and a butterfly/condor layout when butterflies exist; condors alone add
        /// no option. It then raises LayoutOptionsUpdated, even with an empty list, and activates
        /// one option.
        /// </summary>
        private void mMarkets_MarketLoadComplete(object sender, EventArgs e)
        {
            Tracing.InfoTrace("SpreadMatrixGridController.mMarkets_MarketLoadComplete()");

            IDictionary<StrategyType, StrategyType> availStrategies = mMarkets.GetStrategyTypes();
            List<MatrixLayoutOption> layoutOptions = new List<MatrixLayoutOption>();
            MatrixLayoutOption activateOption = null;

            if (availStrategies.ContainsKey(StrategyType.CalendarSpread) || availStrategies.ContainsKey(StrategyType.IntercommoditySpread))
            {
                IList<Market> spreadMarkets = mMarkets.GetSpreadMarkets(new StrategyType[]
                {
                    StrategyType.CalendarSpread,
                    StrategyType.IntercommoditySpread
                });

                // Counts two-leg spreads that buy the first leg and sell the second, and those
                // that do the reverse. Spreads of other shapes fall into neither count.
                int longLeadLegSpreads = spreadMarkets.Count<Market>(s => ((s.Legs.Count == 2) && (s.Legs[0].Volume > 0) && (s.Legs[1].Volume < 0)));
                int shortLeadLegSpreads = spreadMarkets.Count<Market>(s => ((s.Legs.Count == 2) && (s.Legs[0].Volume < 0) && (s.Legs[1].Volume > 0)));

                MatrixLayoutOption calOption1 = null;
                MatrixLayoutOption calOption2 = null;

                if (longLeadLegSpreads > 0)
                {
                    // The direction suffix is added to the title only when both kinds exist; with
                    // one kind the plain title is used. Titles are looked up through
                    // ResourceManager.
                    string op1Title = (shortLeadLegSpreads > 0 ? "Calendar Spreads (Buy-Sell)" : "Calendar Spreads");
                    calOption1 = new MatrixLayoutOption(ResourceManager.GetResourceString(this.GetType(), op1Title), MatrixLayoutOption_Activated, new MatrixLayoutOptionEventArgs(DisplayMode.CalendarSpreads));

                    // The saved display mode picks the option to activate. Options are checked in
                    // the order buy-sell, sell-buy, butterfly, and the first match wins.
                    if ((activateOption == null) && (mSettings.DisplayMode == calOption1.DisplayMode))
                    {
                        activateOption = calOption1;
                    }
                }

                if (shortLeadLegSpreads > 0)
                {
                    string op2Title = (longLeadLegSpreads > 0 ? "Calendar Spreads (Sell-Buy)" : "Calendar Spreads");
                    calOption2 = new MatrixLayoutOption(ResourceManager.GetResourceString(this.GetType(), op2Title), MatrixLayoutOption_Activated, new MatrixLayoutOptionEventArgs(DisplayMode.CalendarSpreadsSellBuy));

                    if ((activateOption == null) && (mSettings.DisplayMode == calOption2.DisplayMode))
                    {
                        activateOption = calOption2;
                    }
                }

                //sort the matching layout options with the most common one first
                if ((calOption1 != null) && (calOption2 != null))
                {
                    // A tie puts buy-sell first. Example: 12 buy-sell and 3 sell-buy spreads give
                    // [Buy-Sell, Sell-Buy].
                    if (longLeadLegSpreads >= shortLeadLegSpreads)
                    {
                        layoutOptions.Add(calOption1);
                        layoutOptions.Add(calOption2);
                    }
                    else
                    {
                        layoutOptions.Add(calOption2);
                        layoutOptions.Add(calOption1);
                    }
                }
                else if (calOption1 != null)
                {
                    layoutOptions.Add(calOption1);
                }
                else if (calOption2 != null)
                {
                    layoutOptions.Add(calOption2);
                }
            }

            if (availStrategies.ContainsKey(StrategyType.ButterflySpread))
            {
                MatrixLayoutOption op = new MatrixLayoutOption(ResourceManager.GetResourceString(this.GetType(), "Butterfly/Condor Spreads"), MatrixLayoutOption_Activated, new MatrixLayoutOptionEventArgs(DisplayMode.ButterflyCondorSpreads));
                layoutOptions.Add(op);

                if ((activateOption == null) && (mSettings.DisplayMode == op.DisplayMode))
                {
                    activateOption = op;
                }
            }

            // When no option matches the saved mode, the first listed option is chosen and its
            // mode is written back into the settings.
            if ((activateOption == null) && (layoutOptions.Count > 0))
            {
                activateOption = layoutOptions[0];
                mSettings.DisplayMode = activateOption.DisplayMode;
            }

            LayoutOptionsUpdatedEventArgs e2 = new LayoutOptionsUpdatedEventArgs(layoutOptions.AsReadOnly(), activateOption);
            OnLayoutsUpdated(e2);

            if (activateOption != null)
            {
                // Activation is posted to the grid's thread through BeginInvoke, so it runs after
                // this handler and the LayoutOptionsUpdated subscribers have returned. The option
                // was given MatrixLayoutOption_Activated as its callback, which rebuilds the
                // matrix.
                mGrid.BeginInvoke((MethodInvoker)activateOption.Activate);
            }
        }
    }
}
