#region Imports

using System;

using DALLEDEX;
using DALLEDEX.T4Grid.Types;

#endregion

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
	/// <summary>
	/// Model for a value scale(y- or z-axis) along which charting values are plotted.
	/// </summary>
	internal sealed class ValueScale
	{
		#region Constructor

		public ValueScale() 
		{
		}

		public ValueScale(Range<float> plotrange, Range<double> scalerange, ValueScaleOptions scaleopts)
		{
			mPixelRange = plotrange;
			mScaleRange = scalerange;
			mScaleOptions = scaleopts;

			// An empty range, or one from 0 to 0, gives no span to divide into units, so 0..10 is
			// used in its place.
			if ((mScaleRange.IsEmpty) ||
				(mScaleRange.Start == 0 && mScaleRange.End == 0))
			{
				// Erase and indeterminate range replace with one computed from scratch
				mScaleRange = new Range<double>(0, 10);
			}

			// Runs in the constructor so that ScaleRange and the unit properties hold computed
			// values as soon as the object exists.
			ComputeScale();		// compute default scale
		}

		#endregion
		#region Public Range Properties

		/// <summary>
		/// Range of available pixels for rendering the scale.
		/// Generally linean, but something else for a polar plot, for example.
		/// </summary>
		public Range<float> PlotRange
		{

			// The getter flips the stored range unless ScaleReversed is set. This pairs with the
			// setter, which stores the value reversed, so an unreversed scale returns what was
			// set.
			get { return (mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleReversed) == ValueScaleOptions.ScaleBehavior.ScaleReversed ? mPixelRange : mPixelRange.Reversed(); }
			// The change check compares against the stored range, which is reversed, so setting an
			// equal value can still clear mComputed.
			set { if (value != mPixelRange) mComputed = false; mPixelRange = value.Reversed(); }
		}

		/// <summary>
		/// true if the value range is locked as to only update if the computed value range doesn't fit in the current value range,
		/// false if the value range updates to reflect the data.
		/// </summary>
		public bool RangeLocked
		{
			get { return mRangeLocked; }
			set { mRangeLocked = value; }
		}

		/// <summary>
		/// Amount by which the value range over-extends an updated range or shrinks outside an updated scale range, as a percentage.
		/// </summary>
		public double RangeDelta
		{
			get { return mRangeDelta; }
			set { mRangeDelta = value; }
		}

		/// <summary>
		/// Range of all values to be plotted (expected)
		/// Generally always non-negative, but something else for a polar plot, for example.
		/// </summary>
		public Range<double> ValueRange
		{
			get { return mValueRange; }
			set { 
				// When locked, each end moves only if the new value's magnitude goes beyond the
				// current end, or falls below (1 - delta) of it. When it moves, it overshoots by
				// delta. Example with delta 0.25 and current end 100: a new end of 120 gives 150,
				// a new end of 70 gives 87.5, and a new end of 90 leaves 100 unchanged.
				if (mRangeLocked)
				{
					if( Math.Abs(value.Start) > Math.Abs(mValueRange.Start) ) 
					{
						
						mValueRange = new Range<double>(value.Start * (1 + mRangeDelta), mValueRange.End);
						mComputed = false;
					}
					else if( Math.Abs(value.Start) < Math.Abs(mValueRange.Start * (1 - mRangeDelta)) ) 
					{
						mValueRange = new Range<double>(value.Start * (1 + mRangeDelta), mValueRange.End);
						mComputed = false;
					}
					if( Math.Abs(value.End) > Math.Abs(mValueRange.End) ) 
					{
						mValueRange = new Range<double>(mValueRange.Start, value.End * (1 + mRangeDelta) );
						mComputed = false;
					}
					else if( Math.Abs(value.End) < Math.Abs(mValueRange.End * (1 - mRangeDelta)) ) 
					{
						mValueRange = new Range<double>(mValueRange.Start, value.End * (1 + mRangeDelta) );
						mComputed = false;
					}
				}
				else
				{
					mValueRange = value;
					mComputed = false; 
				}
			}
		}

		/// <summary>
		/// Range of values rendered on the scale. This is discretized through parsing from
		/// the value range.
		/// </summary>
		public Range<double> ScaleRange
		{
			// Until a computation succeeds, callers get an empty range, major and minor units of
			// 1, and no tick values, not stale numbers.
			get { return (mComputed) ? (mScaleRange) : Range<double>.Empty; }
		}
	
		/// <summary>
		/// Major scale unit is the difference between major tick marks.
		/// </summary>
		public double ScaleMajorUnit
		{
			get { return (mComputed) ? (mScaleMajorUnit) : 1; }
		}

		/// <summary>
		/// Minor scale unit is the difference between minor tick marks.
		/// </summary>
		public double ScaleMinorUnit
		{
			get { return (mComputed) ? (mScaleMinorUnit) : 1; }
		}

		/// <summary>
		/// Values of the major tick marks.
		/// </summary>
		public double[] MajorTickValues
		{
			get { return (mComputed) ? (mMajorTickValues) : (new double[ 0 ]); }
		}

		/// <summary>
		/// Pixel positions of the major tick marks.
		/// </summary>
		public float[] MajorTickPositions
		{
			get { return (mMajorTickPositions);	}
			set { mMajorTickPositions = value; }
		}
	
		public bool CrossesZero
		{
			get { return (mComputed) ? mScaleRange.Contains(0) : false; }
		}

		public float ZeroLinePosition
		{
			// A log scale has no zero, so the zero line is drawn at the scale start.
			get { return ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) ==
							ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) ?
							(GetPixelForValue(mScaleRange.Start)) : (GetPixelForValue(0));
			}
		}
		#endregion
		#region Utility Methods

		public void ComputeScale()
		{
			try
			{
				// If a compute step throws, mComputed keeps its previous value. The error is
				// traced and not passed on.
				if ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) ==
					ValueScaleOptions.ScaleBehavior.ScaleLogarithmic)
				{
					ComputeLogScale();
				}
				else
				{
					ComputeLinearScale();
				}
				mComputed = true;
			}
			catch(Exception e)
			{
				Tracing.ErrorTrace("ValueScale.ComputeScale(), Error computing scale: {0}", e);
			}
		} /* ComputeScale() */

		public float GetPixelForValue(double val)
		{
			if ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleLogarithmic) ==
				ValueScaleOptions.ScaleBehavior.ScaleLogarithmic)
			{
				// Logarithmic scale
				Range<double> scrange = this.ScaleRange;

				// Maps log10(val) linearly onto the pixel span. Example: scale 1..100 over 200
				// pixels puts 10 at Start + 100. Values of 0 or below give a non-finite result.
				double plotPixels = Math.Abs(mPixelRange.End - mPixelRange.Start);
				double vEnd = scrange.End;
				double vStart = scrange.Start;
				double vEndLog = Math.Log10(vEnd);
				double vStartLog = Math.Log10(vStart);
				double vLogDelta = Math.Abs(vEndLog - vStartLog);
				double pixel;
				// When IsNormal is false, pixel values decrease as values increase, as on a screen
				// y-axis.
				if (mPixelRange.IsNormal)
				{
					pixel = mPixelRange.Start + plotPixels / vLogDelta * (Math.Log10(val) - Math.Log10(scrange.Start));
				}
				else
				{
					pixel = mPixelRange.Start - plotPixels / vLogDelta * (Math.Log10(val) - Math.Log10(scrange.Start));
				}
				return (float)pixel;
			}
			else
			{
				// Linear scale
				double plotPixels = Math.Abs(mPixelRange.End - mPixelRange.Start);
				// A zero-width scale range makes this a division by zero, which gives an infinite
				// or NaN pixel.
				double valDelta = Math.Abs(mScaleRange.End - mScaleRange.Start); ;
				double pixel;
				if (mPixelRange.IsNormal)
				{
					pixel = plotPixels / valDelta * (val - mScaleRange.Start) + mPixelRange.Start;
				}
				else
				{
					pixel = mPixelRange.Start - plotPixels / valDelta * (val - mScaleRange.Start);
				}
				return (float)pixel;
			}
		}

		private void ComputeLinearScale_OLD()
		{
			// 10 is a default scale. It may appear, and then disappear during the first few charting operations.
			// It can cause mal-alignment of the category axis label centers before it is updated permanently on
			// the first data value.
			Range<double> valrange = new Range<double>(
				(mScaleOptions.FixedMinimum == null) ? mValueRange.Start : mScaleOptions.FixedMinimum.Value,
				(mScaleOptions.FixedMaximum == null) ? mValueRange.End : mScaleOptions.FixedMaximum.Value);

			if (valrange.IsEmpty || valrange.Start == valrange.End)
				valrange = new Range<double>(0, 10);	// make it anything non-zero

			// Compute major, minor units:
			// Major gridline interval is nearest 2.5 * 10^n 
			// Minor gridline interval is 1/2 of Major, nearest 1.0 * 10^n
			double maxdata = Math.Max(Math.Abs(valrange.Start), Math.Abs(valrange.End));
			int exp = (int)Math.Floor( Math.Log10(maxdata) );		// target exponent
			double pow = Math.Pow(10, exp);							// target magnitude
			double nth = Math.Floor(maxdata / pow);					// nearest 
			while (nth * pow <= maxdata) nth += 0.5;					// +.5 for divisions of 5
			double scalemajorunit = (nth * pow) / 2.0;				// divid by 2 for divisions of 10
			double scaleminorunit = (scalemajorunit / 2.0);			// minor is 1/2 of major

			bool epos = valrange.End >= 0;
			bool eneg = valrange.Start < 0;
			double pend = (epos) ? (valrange.End) : (0);		// positive value of end
			double nstart = (eneg) ? (-valrange.Start) : (0);	// positive value of start

			if ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleSymmetric) == ValueScaleOptions.ScaleBehavior.ScaleSymmetric)
			{
				epos = eneg = true;
				pend = nstart = maxdata;
			}

			// Determine range over extended limits
			double limitmin = 0;
			double limitmax = 0;
			if (eneg)	// start < 0
			{
				// Next major unit boundary:
				limitmin = -Math.Ceiling(nstart / scalemajorunit) * scalemajorunit;
			}
			if (epos)	// end > 0
			{
				// Next major unit boundary:
				limitmax = Math.Ceiling(pend / scalemajorunit) * scalemajorunit;
			}
			
			if (mScaleOptions.FixedMinimum != null) limitmin = mScaleOptions.FixedMinimum.Value;
			if (mScaleOptions.FixedMaximum != null) limitmax = mScaleOptions.FixedMaximum.Value;

			mScaleRange = new Range<double>(limitmin, limitmax);

			mScaleMinorUnit = scaleminorunit;
			mScaleMajorUnit = scalemajorunit;

			Tracing.InfoTrace("ValueScale.ComputeLinearScale(), ScaleRange: {0}, MajU: {1}, MinU: {2}",
				mScaleRange,mScaleMajorUnit,mScaleMinorUnit);

		} /* ComputeLinearScale_OLD() */

		/// <summary>
		/// Picks a major unit of pow/5, pow/2 or pow from the largest magnitude, with minor =
		/// major/5. Example: maxdata 37 gives pow 10, divid 1, a major unit of 5 and a minor unit
		/// of 1. Without ScaleTight the ends round up from value + major/5, so 37 becomes 40 and 39
		/// becomes 45.
		/// </summary>
		private void ComputeLinearScale()
		{
			// 10 is a default scale. It may appear, and then disappear during the first few charting operations.
			// It can cause mal-alignment of the category axis label centers before it is updated permanently on
			// the first data value.
			Range<double> valrange = new Range<double>(
				(mScaleOptions.FixedMinimum == null) ? mValueRange.Start : mScaleOptions.FixedMinimum.Value,
				(mScaleOptions.FixedMaximum == null) ? mValueRange.End : mScaleOptions.FixedMaximum.Value);

			// Compute major, minor units:
			double maxdata = (Math.Abs(valrange.Start) > Math.Abs(valrange.End)) ? (Math.Abs(valrange.Start)) : (Math.Abs(valrange.End));
			
			// Stops Log10 of 0 from giving negative infinity when both ends are 0.
			if( maxdata == 0 ) maxdata = 10;

			int exp = (int)Math.Floor( Math.Log10(maxdata) );		// target exponent
			double pow = Math.Pow(10, exp);							// target magnitude
			double[] nths = new double[] { pow/5, pow/2, pow };		// target divisions
			double[] mdivs = new double[] { nths[0]/5, nths[1]/5, nths[2]/5 };	// minor divisions
			int divid = 0;											// target division
			// Below about 2 × pow the major unit is pow/5, up to 4 × pow it is pow/2, and above
			// that it is pow.
			if (maxdata > 2 * pow && maxdata <= 4 * pow)
				divid = 1;
			else if (maxdata > 4 * pow)
				divid = 2;
			double majuni = nths[divid];
			double mujuni = mdivs[divid];

			bool epos = valrange.End >= 0;
			bool eneg = valrange.Start < 0;

			double pend = ( valrange.End >= 0 ) ? (valrange.End) : (0);		// positive value of end
			double nstart = ( valrange.Start < 0 ) ? (-valrange.Start) : (0);	// positive value of start

			// Symmetric scales put both ends at ±maxdata so zero sits in the middle.
			if ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleSymmetric) == ValueScaleOptions.ScaleBehavior.ScaleSymmetric)
			{
				epos = eneg = true;
				pend = nstart = maxdata;
			}

			// Determine range over extended limits
			double limitmin = 0;
			double limitmax = 0;
			if (eneg)	// start < 0
			{
				if ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleTight) == ValueScaleOptions.ScaleBehavior.ScaleTight)
				{
					// Next major unit boundary:
					limitmin = -Math.Ceiling(nstart / majuni) * majuni;
				}
				else
				{
					// Next major unit boundary:
					limitmin = -Math.Ceiling((nstart + (majuni / 5)) / majuni) * majuni;	// always show some space
				}
			}
			if (epos)	// end > 0
			{
				if ((mScaleOptions.BehaviorOptions & ValueScaleOptions.ScaleBehavior.ScaleTight) == ValueScaleOptions.ScaleBehavior.ScaleTight)
				{
					// Next major unit boundary:
					limitmax = Math.Ceiling(pend / majuni) * majuni;
				}
				else
				{
					// Next major unit boundary:
					limitmax = Math.Ceiling((pend + (majuni / 5)) / majuni) * majuni;	// always show some space
				}
			}

			if (mScaleOptions.FixedMinimum != null) limitmin = mScaleOptions.FixedMinimum.Value;
			if (mScaleOptions.FixedMaximum != null) limitmax = mScaleOptions.FixedMaximum.Value;

			mScaleRange = new Range<double>(limitmin, limitmax);

			mScaleMinorUnit = mujuni;
			mScaleMajorUnit = majuni;
		} /* ComputeLinearScale() */

		/// <summary>
		/// Helper (scale, min, max)
		/// </summary>
		private void ComputeLogScale()
		{
			// Log needs positive ends. Otherwise a fixed 0.1..1 range is used.
			if (mValueRange.Start <= 0 || mValueRange.End <= 0)
			{
				mScaleRange = new Range<double>(0.1, 1);
				mScaleMajorUnit = 10;
				mScaleMinorUnit = 10;
			}
			else
			{
				// Always false here, because the branch above already rules out a start of 0 or
				// less.
				double start = (mValueRange.Start == 0) ? (1) : (mValueRange.Start);
				double end = mValueRange.End;

				// A fixed minimum is used only if it is positive, since a log scale cannot start
				// at zero or below.
				if (mScaleOptions.FixedMinimum != null && mScaleOptions.FixedMinimum.Value > 0)
					start = mScaleOptions.FixedMinimum.Value;
				if (mScaleOptions.FixedMaximum != null)
					end = mScaleOptions.FixedMaximum.Value;

                double maxdata = Math.Max(Math.Abs(start), Math.Abs(end));
				double exp = Math.Ceiling(Math.Log10(maxdata));		// target exponent
				double pow = Math.Pow(10, exp);						// target magnitude

				// Include whatever manual scale specs we have, and adjust reasonable limits if we are missing ends
				double limitmin = 0.1;
				double limitmax = 1;
				// Rounds the start down to a power of 10. If the start is already a power of 10,
				// it steps one decade lower. Example: 5 gives 1, and 10 gives 1.
				limitmin = Math.Pow(10, Math.Floor(Math.Log10(start)));
				if (limitmin == start) limitmin /= 10;
				// The end rounds up to a power of 10. Example: 350 gives 1000.
				limitmax = pow;

				mScaleRange = new Range<double>(limitmin, limitmax);
				mScaleMajorUnit = 10;
				mScaleMinorUnit = 10;
			}
		} /* ComputeLogScale() */

		#endregion
		#region Private Data

		private ValueScaleOptions mScaleOptions = new ValueScaleOptions();	// scale options

		private double mScaleMinorUnit = 10;
		private double mScaleMajorUnit = 20;
		private double[] mMajorTickValues = new double[ ]{ };				// major tick values
		private float[] mMajorTickPositions = new float[ ]{ };				// major tick pixel positions

		private Range<float> mPixelRange = Range<float>.Empty;
		private Range<double> mValueRange = new Range<double>(0,10);
		/// <summary>
		/// Starts locked. The RangeLocked setter stores the given value.
		/// </summary>
		private bool mRangeLocked = true;
		private double mRangeDelta = 0.25;

		private Range<double> mScaleRange = new Range<double>(0,10);
		private bool mComputed = false;

		#endregion

	} /* ValueScale */

}
