#region Imports

using System;

using DALLEDEX;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;

#endregion

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
	/// <summary>
	/// Behavior flags and optional fixed limits and units. A null property means the value is
	/// computed.
	/// </summary>
	internal sealed class ValueScaleOptions
	{
		#region Constructor

		public ValueScaleOptions()
		{
		}

		#endregion
		#region ScaleBehavior

		/// <summary>
		/// The flags combine. Each one is tested by masking BehaviorOptions.
		/// </summary>
		[Flags]
		public enum ScaleBehavior
		{
			None = 0,
			ScaleTight = 1,
			ScaleLogarithmic = 2,
			ScaleReversed = 4,
			ScaleSymmetric = 8,
			CropAtZero = 16
		}

		#endregion
		#region Public Properties

		public ScaleBehavior BehaviorOptions
		{
			get { return mScaleBehavior;  }
			set { mScaleBehavior = value;  }
		}
		
		/// <summary>
		/// Fixed minimum value of the scale, for displaying only (does not clip data!)
		/// </summary>
		public double? FixedMinimum
		{
			get { return mScaleFixedMin; }
			set { mScaleFixedMin = value; }
		}

		/// <summary>
		/// Fixed maximum value of the scale, for displaying only (does not clip data!)
		/// </summary>
		public double? FixedMaximum
		{
			get { return mScaleFixedMax; }
			set { mScaleFixedMax = value; }
		}

		/// <summary>
		/// Fixed value for the major tick unit of the scale.
		/// </summary>
		public double? FixedMajorUnit
		{
			get { return mScaleFixedMajorUnit; }
			set { mScaleFixedMajorUnit = value; }
		}

		/// <summary>
		/// Fixed value for the minor tick unit of the scale.
		/// </summary>
		public double? FixedMinorUnit
		{
			get { return mScaleFixedMinorUnit; }
			set { mScaleFixedMinorUnit = value; }
		}

		#endregion
		#region Private Data

		private ScaleBehavior mScaleBehavior = ScaleBehavior.None;			// special behaviors

		private double? mScaleFixedMin = null;								// fixed scale limits
		private double? mScaleFixedMax = null;								// fixed scale limits

		private double? mScaleFixedMajorUnit = null;						// fixed scale unit
		private double? mScaleFixedMinorUnit = null;						// fixed scale unit

		#endregion
	} /* ValueScaleOptions */

}
