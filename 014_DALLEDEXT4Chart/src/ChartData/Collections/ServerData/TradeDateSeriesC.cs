/*
 * Buffers one trade date's chart data points as tagged binary records, compresses the buffer once
 * the date is complete, and replays the points on demand. AddDataPoint writes bar points as fixed
 * fields and tick points as deltas from the previous tick's time and price, so the writer and the
 * enumerator must walk points in the same order. Callers add points, call FinalizeSeries, then
 * read DataPoints, which decompresses into a fresh stream for each enumeration. After
 * FinalizeSeries no more points are accepted, and Dispose releases both the open buffer and the
 * compressed bytes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.ChartData.Collections.ServerData {

    /// <summary>
    /// This object holds raw/uncompiled data points for a client DataSeries. An EOD data series will 
    /// have several instances of this object - one for each server transmission interval.
    /// </summary>
    internal sealed class TradeDateSeriesC : ITradeDateSeries, IDisposable {
        private string mDescription;
        private DateTime mTradeDate;
        /// <summary>
        /// Time of the previous tick, rounded down via Bar1Second, in ticks; the next tick's time
        /// is written as whole seconds past it. It starts at 0, so the first tick stores its full
        /// time in seconds.
        /// </summary>
        private long mTimeBase = 0;
        /// <summary>
        /// Price of the previous tick; the next tick stores only its difference from this.
        /// </summary>
        private Price mPriceBase = Price.Zero;
        private int mDataPointCount = 0;
        // Data points are written into these until FinalizeSeries compresses them:
        private MemoryStream mBufferStream;
        private BinaryWriter mBufferWriter;

        /// <summary>
        /// Set by FinalizeSeries; once true the buffer is gone and AddDataPoint rejects further
        /// points.
        /// </summary>
        private bool mIsCompressed = !true;
        private bool mIsDisposed = !true;
        private byte[] mCompressedBytes = null;

        /// <summary>
        /// First non-null Tag seen among added points; tags are not written to the buffer, so this
        /// one value is attached to every decoded point.
        /// </summary>
        private object mTag = null;
        private const int CompressionThreshold = 10000;

        /// <summary>
        /// Record tags are written as a 4-byte int ahead of each record and pick the decoder in
        /// MoveNext, so they must match the bytes already stored.
        /// </summary>
        private const int CTAG_TRADE_PRICE = 60;
        private const int CTAG_BARDATAPOINT = 65;

        public TradeDateSeriesC(DateTime tradedate, string description, int estpointcount) {
            // Initialize:
            mTradeDate = tradedate;
            // Appends the trade date as month/day/year in parentheses to the given description.
            mDescription = String.Format("{0}({1:MM/dd/yyyy})", description, mTradeDate);
            // Initial capacity assumes about 15 bytes per point; the stream still grows if more is
            // written.
            mBufferStream = new MemoryStream(estpointcount * 15);
            mBufferWriter = new BinaryWriter(mBufferStream, System.Text.Encoding.UTF8);
        }

        /// <summary>
        /// Later calls do nothing because of the flag. Dropping mCompressedBytes means the points
        /// can no longer be replayed.
        /// </summary>
        public void Dispose() {
            if (mIsDisposed != true) {
                mIsDisposed = true;
                if (mBufferWriter != null) {
                    mBufferWriter.Close();
                    mBufferWriter = null;
                }
                if (mBufferStream != null) {
                    mBufferStream.Dispose();
                    mBufferStream = null;
                }
                mCompressedBytes = null;
            }
        }


        #region ITradeDateSeries Members
        public DateTime TradeDate {
            get {
                return mTradeDate;
            }
        }


        /// <summary>
        /// Both state checks trace and drop the point rather than throwing.
        /// </summary>
        public void AddDataPoint(IDataPoint pt) {
            // Validate state:
            if (mIsDisposed == true) { Tracing.ErrorTrace("TradeDateSeriesC.AddDataPoint(), Attempted to add a data point to a disposed collection."); return; }
            if (mIsCompressed == true) { Tracing.ErrorTrace("TradeDateSeriesC.AddDataPoint(), Attempted to add a data point to a compressed data series. This is highly abnormal and should indicate a bug in the server data logic."); return; }
            // Check type of data point:
            if (pt is IBarDataPoint) {
                IBarDataPoint pbar = (pt as IBarDataPoint);
                if (mTag == null && pbar.Tag != null) { mTag = pbar.Tag; }
                // Bar record: tag, open and close times as ticks, OHLC, then volume and trade
                // counts; MoveNext reads the same fields in this exact order, so any change here
                // must be mirrored there.
                mBufferWriter.Write(CTAG_BARDATAPOINT);
                mBufferWriter.Write(pbar.Time.Ticks);
                mBufferWriter.Write(pbar.CloseTime.Ticks);
                mBufferWriter.Write(pbar.Open);
                mBufferWriter.Write(pbar.High);
                mBufferWriter.Write(pbar.Low);
                mBufferWriter.Write(pbar.Close);
                mBufferWriter.Write(pbar.Volume);
                mBufferWriter.Write(pbar.VolumeAtBid);
                mBufferWriter.Write(pbar.VolumeAtOffer);
                mBufferWriter.Write(pbar.Trades);
                mBufferWriter.Write(pbar.TradesAtBid);
                mBufferWriter.Write(pbar.TradesAtOffer);
            }      
            else if (pt is TickDataPoint) {
                TickDataPoint ptick = (pt as TickDataPoint);
                if (mTag == null && ptick.Tag != null) { mTag = ptick.Tag; }

                // The tick is encoded against the bases left by the previous tick before the bases
                // move to this tick; swapping the two steps would make every delta zero.
                TradeDateSeriesC.EncodeTickDataPoint(ptick, mBufferWriter, mTimeBase, mPriceBase);
                mTimeBase = DataLoadArgs.Bar1Second.RoundDownToInterval(ptick.TradeDate, ptick.Time).Ticks;
                mPriceBase = ptick.Price;
            }

            mDataPointCount += 1;
        }


        /// <summary>
        /// Only the written bytes are compressed: GetBuffer returns the stream's whole internal
        /// array, which can be longer than Length, so the length is passed with it.
        /// </summary>
        public void FinalizeSeries() {
            // A second call returns here and leaves the first compressed copy as it is.
            if (mIsCompressed == true) { return; }
            // Close the stream:
            mCompressedBytes = DALLEDEX.T4Chart.Util.CompressionUtil.CompressBytes(mBufferStream.GetBuffer(), (int) mBufferStream.Length);
            mIsCompressed = true;
            mBufferWriter.Close();
            mBufferStream.Dispose();
            mBufferWriter = null;
            mBufferStream = null;
            // The bases are no longer needed, since decoding rebuilds them from each decoded
            // point.
            mTimeBase = 0;
            mPriceBase = Price.Zero;
        }


        /// <summary>
        /// Enumeration reads the bytes produced by FinalizeSeries, so it is meant to follow that
        /// call.
        /// </summary>
        public IEnumerable<IDataPoint> DataPoints {
            get {
                return new CompressedDataWrapper(this);
            }
        }
        #endregion


        /// <summary>
        /// Holds only the series reference; decompression happens when GetEnumerator creates an
        /// enumerator, not when DataPoints is read.
        /// </summary>
        private class CompressedDataWrapper : IEnumerable<IDataPoint> {
            private TradeDateSeriesC mSeries;
            public CompressedDataWrapper(TradeDateSeriesC series) {
                mSeries = series;
            }

            #region IEnumerable<IDataPoint> Members
            public IEnumerator<IDataPoint> GetEnumerator() {
                return new CompressedDataWrapperEnumerator(mSeries);
            }
            #endregion

            #region IEnumerable Members
            IEnumerator IEnumerable.GetEnumerator() {
                return new CompressedDataWrapperEnumerator(mSeries);
            }
            #endregion

            private class CompressedDataWrapperEnumerator : IEnumerator<IDataPoint> {
                private TradeDateSeriesC mSeries;
                private MemoryStream mStream;
                private BinaryReader mReader = null;
                private IDataPoint mCurrentDataPoint = null;

                public CompressedDataWrapperEnumerator(TradeDateSeriesC series) {
                    mSeries = series;
                    // Each enumerator gets its own MemoryStream, so enumerations running at the
                    // same time keep separate positions.
                    mStream = new MemoryStream(DALLEDEX.T4Chart.Util.CompressionUtil.UncompressBytes(mSeries.mCompressedBytes), false);
                }
                #region IEnumerator<IDataPoint> Members
                public IDataPoint Current {
                    get {
                        if(mStream == null) { throw new ObjectDisposedException("CompressedDataWrapperEnumerator"); }
                        // Throws before the first successful MoveNext, in line with the usual
                        // IEnumerator contract.
                        if (mReader == null || mCurrentDataPoint == null) { throw new InvalidOperationException(); }
                        return mCurrentDataPoint;
                    }
                }

                /// <summary>
                /// Closes the reader and stream and drops the series link; reading Current
                /// afterwards throws ObjectDisposedException.
                /// </summary>
                public void Dispose() {
                    if (mReader != null) {
                        mReader.Close();
                        mReader = null;
                    }
                    if (mStream != null) {
                        mStream.Close();
                        mStream.Dispose();
                        mStream = null;
                    }
                    mSeries = null;
                }
                #endregion

                #region IEnumerator Members
                object IEnumerator.Current {
                    get { return this.Current; }
                }

                /// <summary>
                /// The reader is created on the first call. Returns false at the end of the data,
                /// and also after tracing any read or decode error, which ends the enumeration
                /// early instead of throwing to the caller.
                /// </summary>
                public bool MoveNext() {
                    if (mReader == null) {
                        mReader = new BinaryReader(mStream);
                    }

                    if (mStream.Position >= mStream.Length) {
                        return false;
                    }

                    try {
                        Int32 tag = mReader.ReadInt32();
                        if (tag == CTAG_TRADE_PRICE) {
                            // The previous decoded tick supplies the time and price bases, as
                            // mTimeBase and mPriceBase did when writing; the first tick uses 0 for
                            // both, as the writer did. Example: previous tick decoded at 09:30:00
                            // with price 100.25; a record holding 5 seconds and a difference of
                            // -0.25 decodes to 09:30:05 at 100.50.
                            long lastTime = 0;
                            Price lastPrice = new Price((decimal) 0.0f);
                            if (mCurrentDataPoint != null) {
                                lastTime = mCurrentDataPoint.Time.Ticks;
                                lastPrice = ((TickDataPoint) mCurrentDataPoint).Price;
                            }
                            mCurrentDataPoint = TradeDateSeriesC.DecodeTickDataPoint(tag, mReader, mSeries.TradeDate, mSeries.mTag, lastTime, lastPrice);
                        }
                        else if (tag == CTAG_BARDATAPOINT) {
                            // The bar is rebuilt with this series' trade date and the stored tag.
                            DateTime ptime = new DateTime(mReader.ReadInt64());
                            DateTime pctime = new DateTime(mReader.ReadInt64());
                            Double popen = mReader.ReadDouble();
                            Double phigh = mReader.ReadDouble();
                            Double plow = mReader.ReadDouble();
                            Double pclose = mReader.ReadDouble();
                            Int32 pvol = mReader.ReadInt32();
                            Int32 pbidvol = mReader.ReadInt32();
                            Int32 pofrvol = mReader.ReadInt32();

                            Int32 ptrades = mReader.ReadInt32();
                            Int32 pbidtrades = mReader.ReadInt32();
                            Int32 pofrtrades = mReader.ReadInt32();
                            mCurrentDataPoint = BarDataPoint.CreateBar(ptime, pctime, popen, phigh, plow, pclose, pvol, pbidvol, pofrvol, ptrades,
                                pbidtrades, pofrtrades, mSeries.TradeDate, mSeries.mTag, false);
                        }
                        return true;
                    }
                    catch (Exception ex) {
                        Tracing.ErrorTrace("TradeDateSeriesC.CompressedDataWrapperEnumerator.MoveNext(), Error: {0}", ex);
                        return false;
                    }
                }

                /// <summary>
                /// A second pass needs a new enumerator from DataPoints.
                /// </summary>
                public void Reset() {
                    throw new NotSupportedException();
                }
                #endregion
            }
        }
        #region Encode/Decode Methods

        /// <summary>
        /// Writes the tag, the seconds between this tick's Bar1Second-rounded time and timebase,
        /// the difference pricebase minus price, then volume and side as 7-bit varints, so small
        /// deltas take few bytes. Time finer than the Bar1Second rounding is not stored.
        /// </summary>
        internal static void EncodeTickDataPoint(TickDataPoint pt, BinaryWriter writer, long timebase, Price pricebase) {
            writer.Write(TradeDateSeriesC.CTAG_TRADE_PRICE);
            DALLEDEX.T4Chart.Util.EncodingUtil.Encode7BitLong((long) new TimeSpan(DataLoadArgs.Bar1Second.RoundDownToInterval(pt.TradeDate, pt.Time).Ticks - timebase).TotalSeconds, writer);
            EncodingUtil.EncodePrice(pricebase - pt.Price, writer);
            DALLEDEX.T4Chart.Util.EncodingUtil.Encode7BitInt(pt.Volume, writer);
            DALLEDEX.T4Chart.Util.EncodingUtil.Encode7BitInt((int) pt.Side, writer);
        }

        /// <summary>
        /// Reverses EncodeTickDataPoint: the time is timebase plus the stored seconds and the price
        /// is pricebase minus the stored difference. Any other tag throws.
        /// </summary>
        internal static TickDataPoint DecodeTickDataPoint(int tag, BinaryReader rdr, DateTime tradedate, object sertag, long timebase, Price pricebase) {
            TickDataPoint pt = null;
            if (tag == TradeDateSeriesC.CTAG_TRADE_PRICE) {
                DateTime ptime = new DateTime(timebase).AddSeconds(DALLEDEX.T4Chart.Util.EncodingUtil.Decode7BitLong(rdr));
                Price price = pricebase - EncodingUtil.DecodePrice(rdr);
                Int32 pvol = DALLEDEX.T4Chart.Util.EncodingUtil.Decode7BitInt(rdr);
                TradeSide side = (TradeSide) DALLEDEX.T4Chart.Util.EncodingUtil.Decode7BitInt(rdr);
                // Create tick data point:
                pt = new TickDataPoint(ptime, price, pvol, side, tradedate, sertag, false);
            }
            else {
                throw new ApplicationException("Invalid tag.");
            }
            return pt;
        }
        #endregion
    }

}
