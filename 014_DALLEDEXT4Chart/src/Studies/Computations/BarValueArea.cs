/*
 * Computes a market-profile value area for each bar of a bar series from the TPOs supplied for
 * each trade date, and stores one VAValue per bar in a DataSeries. Compute gathers TPOs through
 * the getProfileData callback and feeds them in order into a ProfileCalc, which groups them into
 * price rows by interval start. After each bar that received TPOs, Compute asks the ProfileCalc
 * for the count-based and volume-based point of control and their 70% value areas. The ProfileCalc
 * lives across calls. It is cleared when the bar's trade date changes, and it is rolled back to
 * the interval of the first recomputed bar, so Update can resume from the last stored point
 * instead of rebuilding. Update events of the storage series are raised again through this
 * computation's own DataSourceUpdated event.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.MarketProfile;
using DALLEDEX.T4Chart.MarketProfile.ChartData;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Studies.Computations
{
    /// <summary>
    /// Value Area computation.
    /// </summary>
    internal class BarValueArea : IComputation
    {
        /// <summary>
        /// Value Area data value.
        /// </summary>
        public class VAValue : IDataPointValue
        {
            readonly DateTime mTradeDate;
            readonly DateTime mTime;
            public readonly Price VALow;
            public readonly Price VAHigh;
            public readonly Price VAVoLow;
            public readonly Price VAVoHigh;
            public readonly Price POC;
            public readonly Price POCVo;
            /// <summary>
            /// Index into the bar series of the bar this value was computed for; Update restarts
            /// the computation from this index.
            /// </summary>
            public readonly int DataIndex;

            public VAValue(
                DateTime tradeDate, DateTime time,
                Price vaLow, Price vaHigh,
                Price vaVoLow, Price vaVoHigh,
                Price poc, Price pocVo,
                int idx )
            {
                mTradeDate = tradeDate;
                mTime = time;
                VALow = vaLow;
                VAHigh = vaHigh;
                VAVoLow = vaVoLow;
                VAVoHigh = vaVoHigh;
                POC = poc;
                POCVo = pocVo;
                DataIndex = idx;
            }

            /// <summary>
            /// The numeric value of the point is the count-based POC converted to double.
            /// </summary>
            public double Value { get { return (double)POC.DecimalValue; } }
            public DateTime TradeDate { get { return mTradeDate; } }
            public DateTime Time { get { return mTime; } }

            /// <summary>
            /// The untyped value is the VAValue itself, so a consumer gets all six prices through
            /// one object.
            /// </summary>
            object IDataSourceValue.Value { get { return this; } }
        }

        /// <summary>
        /// Holds the TPOs of one trade date in price rows and derives the POC, the volume POC and
        /// both value areas. Every mutating call clears those results, and only ComputeProfile
        /// fills them again.
        /// </summary>
        private class ProfileCalc
        {
            readonly IMarket mMarket;
            readonly ProfileSession[] mProfileSessions;
            readonly TPOInterval mTPOInterval;
            Price? poc;
            Price? pocVo;
            /// <summary>
            /// Trade date of the last TPO added. It is MinValue after construction or Clear, so
            /// Compute's trade-date check clears the profile before the first bar.
            /// </summary>
            DateTime mTradeDate = DateTime.MinValue;
            /// <summary>
            /// Keys are prices already rounded down to the market's increment, so a GetRow lookup
            /// only finds a row when it uses a price on that grid.
            /// </summary>
            Dictionary<Price, TPORow> mRows = new Dictionary<Price, TPORow>();

            public ProfileCalc(IMarket market, int minutesPerSymbol, ProfileSession[] sessions)
            {
                this.mMarket = market;
                this.mProfileSessions = sessions;
                // The interval is fixed here, and AddTPO snaps every stored TPO time with it, so
                // IntervalStart and the stored times always agree.
                this.mTPOInterval = new TPOInterval(30);
            }

            public DateTime TradeDate { [DebuggerHidden] get { return mTradeDate; } }

            /// <summary>
            /// Start time of the TPO interval that holds the given time.
            /// </summary>
            public DateTime IntervalStart(DateTime time)
            {
                // Compute uses this as its rollback point. Because AddTPO stores interval start
                // times, rolling back to this value removes every TPO in the same interval as the
                // given time.
                return TPOInterval.GetIntervalTime(mTPOInterval, this.mProfileSessions, time);
            }
            public Price? POC { [DebuggerHidden] get => poc; [DebuggerHidden] private set => poc = value; }
            public Range<Price> VA { [DebuggerHidden] get; private set; } = Range<Price>.Empty;
            public Price? POCVo { [DebuggerHidden] get => pocVo; [DebuggerHidden] private set => pocVo = value; }
            public Range<Price> VAVo { [DebuggerHidden] get; private set; } = Range<Price>.Empty;

            public void Clear()
            {
                // Trade date goes back to MinValue, so the next AddTPO sets it afresh.
                mRows = new Dictionary<Price, TPORow>();
                mTradeDate = DateTime.MinValue;
                POC = null;
                VA = Range<Price>.Empty;
                POCVo = null;
                VAVo = Range<Price>.Empty;
            }

            /// <summary>
            /// Keeps only the TPOs strictly earlier than time by building fresh rows. A row whose
            /// TPOs are all dropped still stays in the dictionary, with no TPOs. Computed results
            /// are cleared, so ComputeProfile must run before they are read again.
            /// </summary>
            public void RollBackTo(DateTime time)
            {
                // Create a copy of all the TPOs that occured before the time.
                Dictionary<Price, TPORow> newRows = new Dictionary<Price, TPORow>();
                foreach (TPORow row in mRows.Values)
                {
                    TPORow newRow = new TPORow(row.RowPrice);
                    newRows.Add(newRow.RowPrice, newRow);
                    foreach (TPO tpo in row)
                    { 
                        // Strictly before: a TPO stamped exactly at time is dropped. This lets
                        // Compute re-add the TPOs of the rolled-back interval without counting
                        // them twice.
                        if (tpo.Time < time)
                        {
                            newRow.AddTPO(tpo);
                        }
                    }
                }

                // Replace all the rows with our new copies.
                mRows = newRows;

                // Clear all computations so far.
                POC = null;
                VA = Range<Price>.Empty;
                POCVo = null;
                VAVo = Range<Price>.Empty;
            }

            /// <summary>
            /// Normalises a raw TPO and merges it into its row. The stored TPO gets the interval
            /// start as its time and its price rounded down to the market increment. Returns true
            /// in every case, and Compute uses that as its dirty flag.
            /// </summary>
            public bool AddTPO(TPO tpo)
            {
                // Record the date.
                mTradeDate = tpo.TradeDate;

                // Clear all computations so far.
                POC = null;
                VA = Range<Price>.Empty;
                POCVo = null;
                VAVo = Range<Price>.Empty;

                // Calculate the tpo interval time.
                DateTime time = TPOInterval.GetIntervalTime(mTPOInterval, this.mProfileSessions, tpo.Time);

                // Reduce TPO price's precision to the minimum price increment.
                Price price = tpo.Price.RoundDown(this.mMarket);

                // Reset the tpo.
                tpo = new TPO(tpo.TradeDate, time, price, tpo.Volume, tpo.VolumeAtBid, tpo.VolumeAtOffer, false, false);

                // Find or create the correct row.
                TPORow row = GetRow(tpo.Price);
                if (row != null)
                {
                    // Update an existing tpo with the same start time - to accumulate the volume.
                    TPO match = row.GetMatchingTPO(tpo);
                    if (match != null)
                    {
                        // The two TPOs' volume, bid volume and offer volume are summed into one
                        // TPO that replaces the old one. Example: an existing volume of 10 and an
                        // incoming 4 become one TPO with volume 14.
                        tpo = new TPO(tpo.TradeDate, time, price,
                            tpo.Volume + match.Volume,
                            tpo.VolumeAtBid + match.VolumeAtBid,
                            tpo.VolumeAtOffer + match.VolumeAtOffer,
                            false, false);
                        row.ReplaceTPO(tpo);
                    }
                    else
                    {
                        row.AddTPO(tpo);
                    }
                }
                else
                {
                    row = new TPORow(tpo.Price);
                    mRows.Add(tpo.Price, row);
                    row.AddTPO(tpo);
                }

                // Always return success.
                return true;
            }

            /// <summary>
            /// Recomputes the POC, the volume POC and both value areas from all current rows. An
            /// empty profile leaves POC null, which Compute treats as no data point. On an
            /// exception, results already assigned remain and the rest stay cleared.
            /// </summary>
            public void ComputeProfile()
            {
                PerformanceTimer timer = new PerformanceTimer(true);
                try
                {
                    // Clear all computations so far.
                    POC = null;
                    VA = Range<Price>.Empty;
                    POCVo = null;
                    VAVo = Range<Price>.Empty;

                    // Cumulative price range and total tpo count.
                    Range<Price> profileRange = Range<Price>.Empty;
                    int profileTotalCount = 0;
                    int profileTotalVolume = 0;
                    foreach (TPORow row in mRows.Values)
                    {
                        // The range is only used to find the mid price that breaks ties below.
                        profileRange = profileRange.Expanded(row.RowPrice);
                        profileTotalCount += row.Count;
                        profileTotalVolume += row.RowVolume;
                    }

                    // Calculate the POC.
                    Price midPrice = (profileRange.End + profileRange.Start) / 2m;
                    TPORow rowPOC = null;
                    foreach (TPORow row in mRows.Values)
                    {
                        // Anything with the highest count.
                        if (rowPOC == null || row.Count > rowPOC.Count)
                        {
                            rowPOC = row;
                            continue;
                        }

                        // Compare two with the same count and use the closest to the mid price.
                        if (row.Count == rowPOC.Count)
                        {
                            decimal dist1 = Math.Abs(midPrice.DecimalValue - row.RowPrice.DecimalValue);
                            decimal dist2 = Math.Abs(midPrice.DecimalValue - rowPOC.RowPrice.DecimalValue);
                            if (dist1 < dist2)
                            {
                                rowPOC = row;
                            }
                        }
                    }
                    // Only reached when the profile has no rows at all.
                    if (rowPOC == null)
                    {
                        Tracing.WarnTrace("ProfileCalc.ComputeDataProfile(), Unable to compute POC, dependent computations will not be complete.");
                        return;
                    }
                    POC = rowPOC.RowPrice;

                    // Calculate the Volume POC.
                    TPORow rowPOCVo = null;
                    foreach (TPORow row in mRows.Values)
                    {
                        // Anything with the highest volume.
                        if (rowPOCVo == null || row.RowVolume > rowPOCVo.RowVolume)
                        {
                            rowPOCVo = row;
                            continue;
                        }

                        // Compare two with the same volume and use the closest to the mid price.
                        if (row.RowVolume == rowPOCVo.RowVolume)
                        {
                            decimal dist1 = Math.Abs(midPrice.DecimalValue - row.RowPrice.DecimalValue);
                            decimal dist2 = Math.Abs(midPrice.DecimalValue - rowPOCVo.RowPrice.DecimalValue);
                            if (dist1 < dist2)
                            {
                                rowPOCVo = row;
                            }
                        }
                    }
                    if (rowPOCVo == null)
                    {
                        Tracing.WarnTrace("ProfileData.ComputeDataProfile(), Unable to compute Volume POC, dependent computations will not be complete.");
                        return;
                    }
                    POCVo = rowPOCVo.RowPrice;

                    //
                    // Compute the Value Area.
                    //
                    Range<Price> profileValueArea = new Range<Price>(POC.Value, POC.Value);

                    // Compute the Start and End Target counts.
                    int targetCount = (int)Math.Floor((double)profileTotalCount * 0.70);
                    int totalCount = rowPOC.Count;

                    Price inc = this.mMarket.MinPriceIncrement;
                    // The area grows by a pair of price levels per step on each side. startPrice
                    // is the outer level of the pair above (POC + 2 ticks) and endPrice the outer
                    // level of the pair below (POC - 2 ticks).
                    Price startPrice = POC.Value.AddIncrements(this.mMarket, 2);
                    Price endPrice = POC.Value.AddIncrements(this.mMarket, -2);

                    // The array holds the outer and inner rows above, then the outer and inner
                    // rows below. A missing row is null and counts as zero.
                    TPORow[] rows = new TPORow[] { GetRow(startPrice), GetRow(startPrice - inc), GetRow(endPrice), GetRow(endPrice + inc) };
                    int startCount = (rows[0] != null ? rows[0].Count : 0) + (rows[1] != null ? rows[1].Count : 0);
                    int endCount = (rows[2] != null ? rows[2].Count : 0) + (rows[3] != null ? rows[3].Count : 0);

                    // Stops once the target is reached or when neither side has any TPOs in its
                    // next pair. Example with a tick of 0.25 and a POC of 100.00 holding 5 of 18
                    // TPOs: above, 100.25=3 and 100.50=2 sum to 5; below, 99.75=4 and 99.50=4 sum
                    // to 8. The lower pair wins, the area becomes 99.50 to 100.00, and the total
                    // of 13 reaches the target of 12.
                    while (totalCount < targetCount && startCount + endCount > 0)
                    {
                        // The larger pair wins. On equal sums the side whose outer price is
                        // strictly nearer the POC wins, otherwise the lower side. So the first
                        // tie, with both sides two ticks away, goes down.
                        if (startCount > endCount ||
                            (startCount == endCount && Math.Abs((decimal)(POC.Value - startPrice)) < Math.Abs((decimal)(POC.Value - endPrice))))
                        {
                            // The whole pair is added and the range widens to the pair's outer
                            // price, even when only the inner row exists.
                            profileValueArea = profileValueArea.Expanded(startPrice);
                            totalCount += startCount;
                            rows[1] = GetRow(startPrice + inc);
                            rows[0] = GetRow(startPrice + 2 * inc);
                            // startPrice moves to the outermost existing row of the next pair. If
                            // neither row exists it stays put and startCount becomes zero, so this
                            // side is not picked again and growth above ends at a gap of two empty
                            // levels.
                            startPrice = rows[1] != null ? rows[1].RowPrice : startPrice;
                            startPrice = rows[0] != null ? rows[0].RowPrice : startPrice;
                            startCount = (rows[0] != null ? rows[0].Count : 0) + (rows[1] != null ? rows[1].Count : 0);
                        }
                        else
                        {
                            // Mirror of the upper branch, moving downward.
                            profileValueArea = profileValueArea.Expanded(endPrice);
                            totalCount += endCount;
                            rows[3] = GetRow(endPrice - inc);
                            rows[2] = GetRow(endPrice - 2 * inc);
                            endPrice = rows[3] != null ? rows[3].RowPrice : endPrice;
                            endPrice = rows[2] != null ? rows[2].RowPrice : endPrice;
                            endCount = (rows[2] != null ? rows[2].Count : 0) + (rows[3] != null ? rows[3].Count : 0);
                        }
                    }

                    // Assigned only after the loop, so an exception inside it leaves VA empty.
                    VA = profileValueArea;


                    //
                    // Compute the Volume Value Area.
                    //
                    Range<Price> profileValueAreaVo = new Range<Price>(POCVo.Value, POCVo.Value);

                    // Compute the Start and End Target counts.
                    int targetCountVo = (int)Math.Floor((double)profileTotalVolume * 0.70);
                    int totalCountVo = rowPOCVo.RowVolume;

                    // Same pair layout as the count-based area, built by adding increments to the
                    // price directly.
                    startPrice = POCVo.Value + 2 * inc;
                    endPrice = POCVo.Value - 2 * inc;

                    rows = new TPORow[] { GetRow(startPrice), GetRow(startPrice - inc), GetRow(endPrice), GetRow(endPrice + inc) };
                    int startCountVo = (rows[0] != null ? rows[0].RowVolume : 0) + (rows[1] != null ? rows[1].RowVolume : 0);
                    int endCountVo = (rows[2] != null ? rows[2].RowVolume : 0) + (rows[3] != null ? rows[3].RowVolume : 0);

                    // Same expansion and tie rules as the count-based area, comparing pair volumes
                    // instead of TPO counts.
                    while (totalCountVo < targetCountVo && startCountVo + endCountVo > 0)
                    {
                        if (startCountVo > endCountVo ||
                            (startCountVo == endCountVo && Math.Abs((decimal)(POCVo.Value - startPrice)) < Math.Abs((decimal)(POCVo.Value - endPrice))))
                        {
                            profileValueAreaVo = profileValueAreaVo.Expanded(startPrice);
                            totalCountVo += startCountVo;
                            rows[1] = GetRow(startPrice + inc);
                            rows[0] = GetRow(startPrice + 2 * inc);
                            startPrice = rows[1] != null ? rows[1].RowPrice : startPrice;
                            startPrice = rows[0] != null ? rows[0].RowPrice : startPrice;
                            startCountVo = (rows[0] != null ? rows[0].RowVolume : 0) + (rows[1] != null ? rows[1].RowVolume : 0);
                        }
                        else
                        {
                            profileValueAreaVo = profileValueAreaVo.Expanded(endPrice);
                            totalCountVo += endCountVo;
                            rows[3] = GetRow(endPrice - inc);
                            rows[2] = GetRow(endPrice - 2 * inc);
                            endPrice = rows[3] != null ? rows[3].RowPrice : endPrice;
                            endPrice = rows[2] != null ? rows[2].RowPrice : endPrice;
                            endCount = (rows[2] != null ? rows[2].Count : 0) + (rows[3] != null ? rows[3].Count : 0);
                            // This volume sum is the value that steers the loop on the lower side.
                            endCountVo = (rows[2] != null ? rows[2].RowVolume : 0) + (rows[3] != null ? rows[3].RowVolume : 0);
                        }
                    }

                    VAVo = profileValueAreaVo;
                }
                catch (Exception ex)
                {
                    // Errors are logged and not rethrown, so Compute continues with whatever
                    // results were set.
                    Tracing.ErrorTrace("ProfileData.ComputeDataProfile(), Error computing profile data: {0}", ex);
                }
                finally
                {
                    timer.StopMilliseconds();
                }
            }


            /// <summary>
            /// Exact lookup by price that returns null when no row exists. The value-area loops
            /// treat null as zero.
            /// </summary>
            private TPORow GetRow(Price price)
            {
                TPORow result = null;
                if (mRows.TryGetValue(price, out result))
                {
                    return result;
                }

                return null;
            }
        }

        /// <summary>
        /// Created by the first Compute and kept across Update, ReCompute and Reset. It carries the
        /// profile state that Update resumes from.
        /// </summary>
        ProfileCalc mProfile;
        readonly int mMinutesPerSymbol;
        /// <summary>
        /// Returns the host data for a trade date. Compute asks it for that date's profile TPOs.
        /// </summary>
        readonly Func<DateTime, HostData> mGetProfileData;
        DataSeries mData;

        /// <summary>
        /// Describes the six Price fields of VAValue for consumers of Data. The static constructor
        /// builds it once for all instances.
        /// </summary>
        public static readonly DataDefinition DataDef;

        static BarValueArea()
        {
            DataDef = new DataDefinition("BarValueArea",typeof(VAValue));
            DataDef.AddDataField(new DataField<VAValue, Price>("POC", v => v.POC, true, "", true, true));
            DataDef.AddDataField(new DataField<VAValue, Price>("POCVo", v => v.POCVo, false, "", true, true));
            DataDef.AddDataField(new DataField<VAValue, Price>("VALow", v => v.VALow, false, "", true, true));
            DataDef.AddDataField(new DataField<VAValue, Price>("VAHigh", v => v.VAHigh, false, "", true, true));
            DataDef.AddDataField(new DataField<VAValue, Price>("VAVoLow", v => v.VAVoLow, false, "", true, true));
            DataDef.AddDataField(new DataField<VAValue, Price>("VAVoHigh", v => v.VAVoHigh, false, "", true, true));
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="provider">Data source.</param>
        public BarValueArea(IDataProvider provider, int minutes, Func<DateTime, HostData> getProfileData)
            : this(provider, minutes, getProfileData, new DataSeries())
        {
        }
        readonly IDataProvider mBarDataProvider = null;
        /// <summary>
        /// Update events of the storage series are forwarded through DataSourceUpdated, with this
        /// computation as sender.
        /// </summary>
        public BarValueArea(IDataProvider provider, int minutes, Func<DateTime, HostData> getProfileData, DataSeries storage)
        {
            this.mBarDataProvider = provider;
            this.mGetProfileData = getProfileData;
            this.mMinutesPerSymbol = minutes;

            // Create a data series to feed with profile updates.
            this.mData = storage;
            this.mData.DataSourceUpdated += (sender, e) => OnDataSourceUpdated(e);
        }

        public event EventHandler<DataSeriesUpdatedEventArgs> DataSourceUpdated;
        /// <summary>
        /// Handler exceptions are logged and not rethrown, so a failing subscriber does not
        /// propagate out of the storage series' update.
        /// </summary>
        private void OnDataSourceUpdated(DataSeriesUpdatedEventArgs e)
        {
            EventHandler<DataSeriesUpdatedEventArgs> handler = DataSourceUpdated;
            if (handler != null)
            {
                try
                {
                    handler(this, e);
                }
                catch (Exception x)
                {
                    Tracing.ErrorTrace("BarValueArea.OnDataSourceUpdated(), Event handler raised an unhandled exception: {0}", x);
                }
            }
        }

        public DataDefinition DataDefinition
        {
            get
            {
                return DataDef;
            }
        }
        public IDataSource Data
        {
            get
            {
                return mData;
            }
        }

        /// <summary>
        /// Empties the stored points and recomputes from the first bar. Inside Compute, the kept
        /// ProfileCalc is rolled back to the first bar's interval.
        /// </summary>
        public void ReCompute()
        {
            mData.Clear();
            Compute(null);
        }

        /// <summary>
        /// Resumes at the bar of the last stored point, so that bar is recomputed along with every
        /// later one.
        /// </summary>
        public void Update()
        {
            if (mData.Count == 0)
            {
                Compute(null);
            }
            else
            {
                VAValue lastBar = this.mData.GetLastItem() as VAValue;
                Compute(lastBar);
            }
        }

        public IEnumerator GetEnumerator()
        {
            return mData.GetEnumerator();
        }

        /// <summary>
        /// Only the stored points are cleared. The ProfileCalc keeps its rows until the next
        /// Compute rolls it back or clears it.
        /// </summary>
        public void Reset()
        {
            mData.Clear();
        }

        private void Compute(VAValue startpt)
        {
            // Verify there's bars to compute a study.
            BarDataSeries barData = mBarDataProvider.Data as BarDataSeries;
            // Returns without touching stored points when the provider's data is not a
            // BarDataSeries or has no bars.
            if (barData == null || barData.Count == 0)
            {
                return; // No data if no update source
            }

            // Creat the profile filter if there isnt one already.
            if (mProfile == null)
            {
                // Create the list of TPO's to calculate the profile.
                mProfile = new ProfileCalc(barData.Market, mMinutesPerSymbol, new ProfileSession[0]);

                // Reset the startpt.
                startpt = null;
            }

            // Get the starting date.
            int start = 0;
            // A stored point's DataIndex marks the bar to recompute from. A null startpt, or a
            // profile that was just created, starts at bar 0.
            if (startpt != null)
            {
                start = startpt.DataIndex;
            }

            // Get the first bar.
            IBarDataPoint firstbar = barData[start];

            // Stored TPOs carry their interval start time, so the roll-back begins at the start of
            // the first bar's interval, and TPOs are fed again from there but never from before
            // the first bar of the series.
            DateTime rollbackTime = firstbar != null ? mProfile.IntervalStart(firstbar.Time) : DateTime.MinValue;
            // Example: if the first bar starts at 10:15 and its interval starts at 10:00, TPOs are
            // rolled back to 10:00 and fed from 10:00. If 10:00 comes before the series' first
            // bar, feeding starts at that first bar instead.
            DateTime feedTime = rollbackTime < barData[0].Time ? barData[0].Time : rollbackTime;

            // Build a cumulative list of TPO's in time order to add to the profile.
            List<TPO> tpos = new List<TPO>();
            // Trade dates earlier than the first bar's date are skipped, so only dates that can
            // affect recomputed bars are read.
            foreach (TradeDateDataPoint tradedate in barData.TradeDates)
            {
                // Add all the tpos in this date to our sorted list if not the earlier date.
                if (firstbar == null || tradedate.TradeDate >= firstbar.TradeDate)
                {
                    // Get the profile data for this trade date.
                    HostData dateData = mGetProfileData.Invoke(tradedate.TradeDate);
                    if (dateData != null && dateData.GetProfileData(tradedate.TradeDate) != null)
                    {
                        // Add valid TPO's.
                        ProfileData data = dateData.GetProfileData(tradedate.TradeDate);
                        foreach (TPO tpo in data)
                        {
                            // Ignore TPO's that will be rolled back to.
                            if (firstbar == null || tpo.Time >= feedTime)
                            {
                                tpos.Add(tpo);
                            }
                        }
                    }
                }
            }

            // If the first bar was computed, then roll things back to recompute the bar.
            if (firstbar != null)
            {
                // Removes TPOs at or after the interval start, so the TPOs gathered above are not
                // counted twice when they are fed again.
                mProfile.RollBackTo(rollbackTime);
            }

            // Process the data, ignore the first index set.
            mData.BeginUpdate();
            try
            {
                // Ignore all tpo updates until the first bar.
                int dataindex = 0;
                // This also skips any TPOs earlier than the feed time that came through the filter
                // above.
                while (dataindex < tpos.Count && tpos[dataindex].Time < feedTime)
                {
                    dataindex++;
                }

                // Compute the Value Area per bar.
                for (int barindex = start; barindex < barData.Data.Count; barindex++)
                {
                    // Get the bar, and the bar ending time.
                    IBarDataPoint bar = barData[barindex];
                    // The last bar has no following bar, so every remaining TPO of its trade date
                    // goes to it.
                    DateTime barend = DateTime.MaxValue;
                    if (barindex < barData.Data.Count - 1)
                    {
                        barend = barData[barindex + 1].Time;
                    }

                    // Reset the profile per trade day.
                    if (mProfile.TradeDate != bar.TradeDate)
                    {
                        // The profile covers a single trade date. A bar on a different date from
                        // the last TPO added starts from an empty profile; when resuming on the
                        // same date, the rolled-back profile is kept.
                        mProfile.Clear();
                    }

                    // Add all the tpos that belong in this bar to the profile.
                    bool dirty = false;
                    // TPOs are consumed strictly in list order. The loop stops at the first TPO of
                    // another trade date or one at or after the next bar's start, so every TPO
                    // reaches its bar only when the list is ordered by trade date and time.
                    while (dataindex < tpos.Count
                        && tpos[dataindex].TradeDate == bar.TradeDate
                        && tpos[dataindex].Time < barend)
                    {
                        // Add the next TPO.
                        dirty = mProfile.AddTPO(tpos[dataindex]);
                        ++dataindex;
                    }

                    // If the profile was updated for this bar, then calculate the Value Area and add the point.
                    if (dirty)
                    {
                        // Compute the value area.
                        mProfile.ComputeProfile();

                        // Add the bar data.
                        if (mProfile.POC.HasValue)
                        {
                            mData.AddDataPoint(new VAValue(bar.TradeDate, bar.Time,
                                mProfile.VA.Start, mProfile.VA.End,
                                mProfile.VAVo.Start, mProfile.VAVo.End,
                                mProfile.POC.Value, mProfile.POCVo.Value,
                                barindex));
                        }
                    }
                }
            }
            catch (Exception error)
            {
                // A failure stops the remaining bars, but points already added stay in the series.
                Tracing.ErrorTrace("BarValueArea.ComputeStudy(), Computation failed. {0}", error);
            }
            finally
            {
                // Always end the update.
                mData.EndUpdate();
            }
        }
    }

}
