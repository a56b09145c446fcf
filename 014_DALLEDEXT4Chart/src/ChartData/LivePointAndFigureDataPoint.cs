/*
 * Represents a point-and-figure column as a price range, a direction and a reversal flag, all
 * writable so the column can change after creation. Open, High, Low and Close are derived from the
 * range and direction on every read, and volumes and trade counts are constant zeros. This lets
 * the column pass wherever an IBarDataPoint is expected. It uses the BoxDirection enum declared in
 * PointAndFigureDataPoint.
 */
using System;

using DALLEDEX.T4Chart;
using DALLEDEX.T4Chart.DataProvider;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.ChartData
{
    internal sealed class LivePointAndFigureDataPoint : IPointAndFigureDataPoint, IDataSourceValue
    {
        private readonly DateTime mTradeDate;
        private readonly DateTime mTime;
        private DateTime mCloseTime;
        private readonly object   mTag;

        /// <summary>
        /// Start and End of this range act as the column's low and high. The Empty defaults last
        /// only until the constructor replaces them.
        /// </summary>
        private Range<double> mBoxRange = Range<double>.Empty;
        private PointAndFigureDataPoint.BoxDirection mDirection = PointAndFigureDataPoint.BoxDirection.Empty;
        private bool mOneStepBack = false;

        #region Constructors
        public LivePointAndFigureDataPoint(
                        DateTime tradedate, DateTime time, DateTime closetime,
                        Range<double> pricerange,
                        PointAndFigureDataPoint.BoxDirection direction,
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
        /// Marks a rising column X, a falling one O and any other direction with a dash, then
        /// prints the range and the OneStepBack flag after "rev:".
        /// </summary>
        public override string ToString()
        {
            string boxType = "-";
            if (mDirection == PointAndFigureDataPoint.BoxDirection.Rising)
                boxType = "X";
            else if (mDirection == PointAndFigureDataPoint.BoxDirection.Falling)
                boxType = "O";

            return String.Format("{0} {1} - {2}, rev: {3}", boxType, mBoxRange.Start,
                                 mBoxRange.End, mOneStepBack);
        }

#region IPointAndFigureDataPoint Members

        public Range<double> BoxRange
        {
            get { return mBoxRange; }
            set { mBoxRange = value; }
        }

        public PointAndFigureDataPoint.BoxDirection Direction
        {
            get { return mDirection; }
            set { mDirection = value; }
        }

        public bool OneStepBack {
			get { return mOneStepBack; }
			set { mOneStepBack = value; }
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

		public DateTime CloseTime {
			get { return mCloseTime; }
			set { mCloseTime = value; }
		}

        /// <summary>
        /// A rising column opens at its bottom, and Falling or Empty opens at its top. For a range
        /// of 100 to 105, Open is 100 when rising and 105 when falling.
        /// </summary>
        public double Open
        {
            get {
                double open = mBoxRange.Start;
                if (mDirection != PointAndFigureDataPoint.BoxDirection.Rising) {
                    open = mBoxRange.End;
                }
                return open;
            }
        }

        public double High
        {
            get { return mBoxRange.End; }
        }

        public double Low
        {
            get { return mBoxRange.Start; }
        }

        /// <summary>
        /// Mirror of Open: a rising column closes at End and any other direction closes at Start,
        /// so a falling 100 to 105 column has Close 100.
        /// </summary>
        public double Close
        {
            get {
                double close = mBoxRange.End;
                if (mDirection != PointAndFigureDataPoint.BoxDirection.Rising) {
                    close = mBoxRange.Start;
                }
                return close;
            }
        }

        // For easier templates
        public int Volume
        {
            // Nothing is stored for volume or trade counts; each of these getters returns 0.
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
        public int TradesAtOffer {
	        get { return 0; }
        }

		/// <summary>
		/// Always true however the point was built, unlike PointAndFigureDataPoint, which always
		/// reports false.
		/// </summary>
		public bool IsLive {
			get { return true; }
		}

		public object Tag {
			get { return mTag; }
		}

#endregion

		#region IDataSourceValue Members

		public object Value {
			get { return this; }
		}

		#endregion
	}
}
