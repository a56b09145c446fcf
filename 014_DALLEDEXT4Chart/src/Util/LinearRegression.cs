// The chart's copy of the plug-in SDK's LinearRegression (018 keeps its own internal).
using System;
using System.Collections.Generic;
using System.Linq;

namespace DALLEDEX.T4Chart.Util
{
	///-------------------------------------------------------------------------------------------------
	/// <summary>
	/// Linear regression computation object for computing Y = aX + b and X = (Y - b)/a linear equations.
	/// </summary>
	///-------------------------------------------------------------------------------------------------

	internal class LinearRegression
	{
		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Sample RegressionPoint structure of X and Y data values for computing linear regression. The
		/// RegressionPoint's data points do not need to be ordered by X.
		/// </summary>
		///-------------------------------------------------------------------------------------------------

		public class RegressionPoint
		{
			///-------------------------------------------------------------------------------------------------
			/// <summary>Independent variable, X.</summary>
			///-------------------------------------------------------------------------------------------------

			public readonly Double X;
			///-------------------------------------------------------------------------------------------------
			/// <summary>Dependent variable, Y.</summary>
			///-------------------------------------------------------------------------------------------------

			public readonly Double Y;

			///-------------------------------------------------------------------------------------------------
			/// <summary>Constructor.</summary>
			/// <param name="x">Independent variable, X.</param>
			/// <param name="y">Dependent variable, Y.</param>
			///-------------------------------------------------------------------------------------------------

			public RegressionPoint(Double x, Double y)
			{
				this.X = x;
				this.Y = y;
			}
		}

		List<RegressionPoint> mPoints = new List<RegressionPoint>();

		bool mComputed = false;

		Double mB = 0;  // b
		Double mA = 0;  // a
		Double mStdDevX = 0;   // standard deviation for x
		Double mStdDevY = 0;   // standard deviation for y
		Double mStdError = 0; // standard error

		///-------------------------------------------------------------------------------------------------
		/// <summary>Initializes a new instance of the LinearRegression class.</summary>
		///-------------------------------------------------------------------------------------------------

		public LinearRegression()
		{
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Initializes a new instance of the LinearRegression class.
		/// </summary>
		/// <param name="points">RegressionPoint Array.</param>
		///-------------------------------------------------------------------------------------------------

		public LinearRegression(RegressionPoint[] points)
		{
			mPoints.AddRange(points);
			Compute();
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets a value indicating whether the computing has been computed.
		/// </summary>
		///
		/// <value>True if this object is computed, false if not.</value>
		///-------------------------------------------------------------------------------------------------

		public Boolean Computed
		{
			get { return mComputed; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the slope (b) of the linear regression line.
		/// </summary>
		///
		/// <value>The slope (b) of the linear regression line.</value>
		///-------------------------------------------------------------------------------------------------

		public Double b
		{
			get { return mB; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Gets the Y intercept (a) of the linear regression line.
		/// </summary>
		///
		/// <value>The Y intercept (a) of the linear regression line.</value>
		///-------------------------------------------------------------------------------------------------

		public Double a
		{
			get { return mA; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>Gets the  standard deviation for x.</summary>
		///
		/// <value>Standard deviation for x.</value>
		///-------------------------------------------------------------------------------------------------

		public Double StdDevX
		{
			get { return mStdDevX; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>Gets the  standard deviation for y.</summary>
		///
		/// <value>Standard deviation for y.</value>
		///-------------------------------------------------------------------------------------------------

		public Double StdDevY
		{
			get { return mStdDevY; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>Gets the standard error.</summary>
		///
		/// <value>The standard error.</value>
		///-------------------------------------------------------------------------------------------------

		public Double StdError
		{
			get { return mStdError; }
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Adds a RegressionPoint for computing linear regression. Call Compute() after all points are
		/// added.
		/// </summary>
		/// <param name="x">  	The x coordinate.</param>
		/// <param name="y">  	The y coordinate.</param>
		///
		/// <seealso cref="M:T4.Plugin.Chart.Computations.LinearRegression.Compute()"/>
		///-------------------------------------------------------------------------------------------------

		public void AddPoint(Double x, Double y)
		{
			this.mPoints.Add(new RegressionPoint(x, y));
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>Computes the x value for y. The linear regression must first be computed.</summary>
		/// <param name="y">Y value.</param>
		/// <returns>
		/// If the linear regression has been computed, returns the corresponding x value. Otherwise f the
		/// linear regression has NOT been computed, returns 0.
		/// </returns>
		/// <seealso cref="M:T4.Plugin.Chart.Computations.LinearRegression.Compute()"/>
		///-------------------------------------------------------------------------------------------------

		public Double ComputeX(Double y)
		{
			// A zero slope has no inverse, so 0 is returned as it is for an uncomputed fit.
			if (!mComputed || mB == 0) return 0;

			return (y - mA) / mB;
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>Computes the y value for x. The linear regression must first be computed.</summary>
		/// <param name="x">X value.</param>
		/// <returns>
		/// If the linear regression has been computed, returns the corresponding y value. Otherwise, if
		/// the linear regression has NOT been computed, returns 0.
		/// </returns>
		/// <seealso cref="M:T4.Plugin.Chart.Computations.LinearRegression.Compute()"/>
		///-------------------------------------------------------------------------------------------------

		public Double ComputeY(Double x)
		{
			if (!mComputed) return 0;

			return mA + (mB * x);
		}

		///-------------------------------------------------------------------------------------------------
		/// <summary>
		/// Computes the linear regression A and B from the RegressionPoint's data. Call this after all
		/// data points are added.
		/// </summary>
		/// <seealso cref="M:T4.Plugin.Chart.Computations.LinearRegression.AddPoint(System.Double,System.Double)"/>
		///-------------------------------------------------------------------------------------------------

		public void Compute()
		{
			// Results are cleared first, so a failed or short fit never leaves values from an
			// earlier run.
			mComputed = false;
			mB = 0;
			mA = 0;

			try
			{
				// At least two points are needed for a line. With fewer, Computed stays false.
				if (mPoints.Count < 2)
				{
					Tracing.Trace("LinearRegression.Compute(), Insufficient points to compute regression.");
					return;
				}

				Double sumX = 0;
				Double sumY = 0;
				Double sumXY = 0;
				Double sumXX = 0;
				Double sumYY = 0;

				Double numPts = mPoints.Count;
				for (Int32 i = 0; i < numPts; ++i)
				{
					RegressionPoint p = mPoints[i];
					sumX += p.X;
					sumY += p.Y;
					sumXY += (p.X * p.Y);
					sumXX += (p.X * p.X);
					sumYY += (p.Y * p.Y);
				}

				// The least-squares slope. For points (0,1), (1,3) and (2,5) it is (3*13 - 3*9) /
				// (3*5 - 9) = 2.
				mB = (numPts * sumXY - sumX * sumY) / (numPts * sumXX - sumX * sumX);
				// The intercept. In the same example it is (9 - 2*3) / 3 = 1.
				mA = (sumY - b * sumX) / (numPts);

				Double errLSum = 0;
				for (Int32 i = 0; i < numPts; ++i)
				{
					RegressionPoint p = mPoints[i];
					Double yh = mA + mB * p.X; // estimated / predicted
					Double errL = p.Y - yh;
					errLSum += errL * errL;
				}

				// These are sample deviations with an n-1 divisor. When every X is equal, the
				// slope denominator is 0, and Double division then gives infinity or NaN rather
				// than an exception.
				mStdDevX = Math.Sqrt((numPts * sumXX - sumX * sumX) / (numPts * (numPts - 1)));
				mStdDevY = Math.Sqrt((numPts * sumYY - sumY * sumY) / (numPts * (numPts - 1)));
				// The divisor here is n, not n-2.
				mStdError = Math.Sqrt(errLSum / numPts);

				mComputed = true;
			}
			catch (Exception excep)
			{
				Tracing.ErrorTrace("LinearRegression.Compute(), Computation Error: {0}", excep.ToString());
			}
		}
	}
}
