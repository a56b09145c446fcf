/*
 * Holds an immutable point-and-figure column whose range, direction and reversal flag are fixed at
 * construction. It also declares the BoxDirection enum that LivePointAndFigureDataPoint uses. Bar
 * prices are derived from the range and direction on each read, and volumes and trade counts are
 * zero, so the column fits IBarDataPoint consumers. IsLive is always false, which sets it apart
 * from the live variant.
 */
using System;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ChartData
{
    internal sealed class PointAndFigureDataPoint : IPointAndFigureDataPoint, IDataSourceValue
    {
        private readonly DateTime mTradeDate;
        private readonly DateTime mTime;
        private readonly DateTime mCloseTime;
        private readonly object   mTag;

        /// <summary>
        /// Readonly, so there is no setter; changing a column means building a new point.
        /// </summary>
        private readonly Range<double> mBoxRange = Range<double>.Empty;
        private readonly BoxDirection mDirection = BoxDirection.Empty;
        private readonly bool mOneStepBack = false;

        #region Constructors
        public PointAndFigureDataPoint(
                        DateTime tradedate, DateTime time, DateTime closetime,
                        Range<double> pricerange,
                        BoxDirection direction,
                        bool onestepback,
                        object tag
                        )
        {
            mTradeDate = tradedate;
            mTime = time;
            mCloseTime = closetime;
            mBoxRange = pricerange;
            mDirection = direction;
            mOneStepBack = onestepback;
            mTag = tag;
        }
        #endregion Constructors

        /// <summary>
        /// Empty is the first member and therefore the default. Open and Close treat every value
        /// other than Rising the same way as Falling.
        /// </summary>
        public enum BoxDirection { Empty, Rising, Falling }

        /// <summary>
        /// Uses the same text format as the live variant: X for rising, O for falling, a dash
        /// otherwise, followed by the range and the reversal flag.
        /// </summary>
        public override string ToString()
        {
            string boxType = "-";
            if (mDirection == BoxDirection.Rising)
                boxType = "X";
            else if (mDirection == BoxDirection.Falling)
                boxType = "O";

            return String.Format("{0} {1} - {2}, rev: {3}", boxType, mBoxRange.Start,
                                 mBoxRange.End, mOneStepBack);
        }

        #region IPointAndFigureDataPoint Members

        public Range<double> BoxRange
        {
            get { return mBoxRange; }
        }

        public BoxDirection Direction
        {
            get { return mDirection; }
        }

        public bool OneStepBack
        {
            get { return mOneStepBack; }
        }

        #endregion

        #region IBarDataPoint Members

        public DateTime TradeDate
        {
            get { return mTradeDate; }
        }

        public DateTime Time
        {
            get { return mTime; }
        }

        public DateTime CloseTime
        {
            get { return mCloseTime; }
        }

        /// <summary>
        /// For a range of 50 to 54, Falling gives Open 54 and Close 50, while Rising gives Open 50
        /// and Close 54.
        /// </summary>
        public double Open
        {
            get {
                double open = mBoxRange.Start;
                if (mDirection != BoxDirection.Rising) {
                    open = mBoxRange.End;
                }
                return open;
            }
        }

        /// <summary>
        /// High and Low read End and Start as they are, whatever the direction.
        /// </summary>
        public double High
        {
            get { return mBoxRange.End; }
        }

        public double Low
        {
            get { return mBoxRange.Start; }
        }

        public double Close
        {
            get {
                double close = mBoxRange.End;
                if (mDirection != BoxDirection.Rising) {
                    close = mBoxRange.Start;
                }
                return close;
            }
        }

        // For easier templates
        public int Volume
        {
            // No volume or trade counts are stored; each of these getters returns a constant 0.
            get { return 0; }
        }

        // For easier templates
        public int VolumeAtBid
        {
            get { return 0; }
        }

        // For easier templates
        public int VolumeAtOffer
        {
            get { return 0; }
        }

        // For easier templates
        public int Trades
		{
	        get { return 0; }
        }

        // For easier templates
        public int TradesAtBid
		{
	        get { return 0; }
        }

        // For easier templates
        public int TradesAtOffer
		{
	        get { return 0; }
        }

		/// <summary>
		/// Always false, which tells this completed column apart from LivePointAndFigureDataPoint.
		/// </summary>
		public bool IsLive {
			get { return false; }
		}

		public object Tag {
			get { return mTag; }
		}

		#endregion

		#region IDataSourceValue Members

		/// <summary>
		/// Returns the point itself so a data-source consumer receives the whole column.
		/// </summary>
		public object Value {
			get { return this; }
		}

		#endregion
	}
}
