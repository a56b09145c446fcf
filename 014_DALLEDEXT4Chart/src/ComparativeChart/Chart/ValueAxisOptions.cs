/*
 * Collects the display settings of a value axis. These are the pen for the axis line, the title
 * and whether it shows, tick lengths and placement, and how tick labels are formatted. Scale
 * settings are kept in a separate ValueScaleOptions object, which is created along with these
 * options.
 */
#region Imports

using System;
using System.Drawing;

using DALLEDEX;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Configuration;

#endregion

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
	internal sealed class ValueAxisOptions
	{
		#region Constructor

		public ValueAxisOptions()
		{
		}

		#endregion
		#region Public Properties

		/// <summary>
		/// There is no setter, so the object created with these options is always the one returned,
		/// and callers change it in place.
		/// </summary>
		public ValueScaleOptions ScaleOptions
		{
			get { return mScaleOptions; }
		}
		
		public Pen AxisPen
		{
			get { return mAxisPen; }
			set { mAxisPen = value;  }
		}

		public bool ShowTitle
		{
			get { return mShowTitle; }
			set { mShowTitle = value;  }
		}

		public string TitleText
		{
			get { return mTitleText; }
			set { mTitleText = value;  }
		}

		/// <summary>
		/// Tick sizes are plain ints with no range check, and they default to 10 for major ticks
		/// and 4 for minor ticks.
		/// </summary>
		public int MajorTickSize
		{
			get { return mMajorTickSize; }
			set { mMajorTickSize = value; }
		}

		public int MinorTickSize
		{
			get { return mMinorTickSize; }
			set { mMinorTickSize = value; }
		}

		/// <summary>
		/// By default, major ticks are drawn Outside and minor ticks use None.
		/// </summary>
		public TickPosition MajorTickPosition
		{
			get { return mMajorTickPos; }
			set { mMajorTickPos = value; }
		}

		public TickPosition MinorTickPosition
		{
			get { return mMinorTickPos; }
			set { mMinorTickPos = value; }
		}

		public bool ShowLabels
		{
			get { return mLabelsVisible; }
			set { mLabelsVisible = value; }
		}

		public ValueFormatType LabelFormatType
		{
			get { return mLabelFormatType; }
			set { mLabelFormatType = value; }
		}

		/// <summary>
		/// The default "{0:N0}" pairs with the Numeric default of LabelFormatType.
		/// </summary>
		public string LabelFormatSpec
		{
			get { return mLabelFormatSpec; }
			set { mLabelFormatSpec = value; }
		}

		#endregion
		#region Public Types

		public enum TickPosition
		{
			None,
			Inside,
			Outside,
			Cross
		}

		public enum ValueFormatType
		{
			NotSpecified,
			String,
			Numeric,
			DateTime
		}

		#endregion
		#region Private Data

		private ValueScaleOptions mScaleOptions = new ValueScaleOptions();	// scale options

		private Pen mAxisPen = new Pen(Color.Black, 1);
		private bool mShowTitle = true;
		private string mTitleText = string.Empty;

		private int mMajorTickSize = 10;
		private int mMinorTickSize = 4;
		private TickPosition mMajorTickPos = TickPosition.Outside;
		private TickPosition mMinorTickPos = TickPosition.None;

		private bool mLabelsVisible = true;
		private ValueFormatType mLabelFormatType = ValueFormatType.Numeric;
		private string mLabelFormatSpec = "{0:N0}";

		#endregion
	}
}
