/*
 * Holds the option set for a comparative chart as fields with matching properties. It covers chart
 * and series plot type, margins and spacing, mouse region tracking, quality mode, border and
 * background pens and brushes, the 2D or 3D view type, the value axis, bar, line and 3D
 * sub-options, and a global alpha. Every setter except GlobalAlpha stores its value without
 * checking it.
 */
using System;
using System.Linq;

namespace DALLEDEX.T4Chart.ComparativeChart
{
	namespace Chart
	{
		/// <summary>
		/// Complete chart options.
		/// </summary>
		sealed class ChartOptions
		{
			// Program options
			private ChartStyle mBaseStyle = new ChartStyle();
			
			// General Chart options
			private ComparisonPlotType mChartType = ComparisonPlotType.ColumnChart;
		    private ComparisonSeriesPlotType mSeriesPlotType = ComparisonSeriesPlotType.Regular;
			private int mInternalMargin = 4;
			private int mInternalSpacing = 4;
			private bool mTrackMouseRegions = true;
			private QualityMode mQualityMode = QualityMode.Selective;

			// Border and background
			private System.Drawing.Pen mChartBorderPen = System.Drawing.Pens.Black;
			/// <summary>
			/// The defaults for the border and background are the stock System.Drawing pens and
			/// brushes, which are shared instances that cannot be modified; to change one, assign a
			/// new object.
			/// </summary>
			private System.Drawing.Brush mChartBackgroundBrush = System.Drawing.Brushes.LightGray;
			// Plotted area border and background
			private System.Drawing.Pen mPlotBorderPen = System.Drawing.Pens.Black;
			private System.Drawing.Brush mPlotBackgroundBrush = System.Drawing.Brushes.White;

            private ComparisonChartViewType mChartViewtype = ComparisonChartViewType.View2D;

            #region User Configurable chart properties

			/// <summary>
			/// The sub-option objects are created together with the chart options. ValueAxis,
			/// BarChartOptions and LineChartOptions have no setters, so callers edit those objects
			/// in place, while View3DOptions can be replaced.
			/// </summary>
			private ValueAxisOptions mValueAxisOptions = new ValueAxisOptions();
			private BarOptions mBarOptions = new BarOptions();
			private LineOptions mLineOptions = new LineOptions();
			private View3DOptions m3DOptions = new View3DOptions();

            #endregion // end of Configurable chart properties
            
            // Global alpha setting specified in the range: [0-255]
			private int mGlobalAlpha = 255;

            #region Public properties

            // Default style information shared by all "built-in" objects. 
			public ChartStyle BaseStyle { get { return this.mBaseStyle; } set { mBaseStyle = value; } }

			// General Chart options
			public ComparisonPlotType ChartType { get { return this.mChartType; } set { mChartType = value; } }

            public ComparisonSeriesPlotType SeriesPlotType
		    {
		        get { return mSeriesPlotType; }
		        set { mSeriesPlotType = value; }
		    }

            public ComparisonChartViewType ChartViewtype { get { return this.mChartViewtype; } set { mChartViewtype = value; } }
            
            public int InternalMargin { get { return this.mInternalMargin; } set { mInternalMargin = value; } }
			public int InternalSpacing { get { return this.mInternalSpacing; } set { mInternalSpacing = value; } }
			public bool TrackMouseRegions { get { return this.mTrackMouseRegions; } set { mTrackMouseRegions = value; } }
			public QualityMode QualityMode { get { return this.mQualityMode; } set { mQualityMode = value; } }

			// Border and background
			public System.Drawing.Pen ChartBorderPen { get { return this.mChartBorderPen; } set { mChartBorderPen = value; } }
			public System.Drawing.Brush ChartBackgroundBrush { get { return this.mChartBackgroundBrush; } set { mChartBackgroundBrush = value; } }
			// Plotted area border and background
			public System.Drawing.Pen PlotBorderPen { get { return this.mPlotBorderPen; } set { mPlotBorderPen = value; } }
			public System.Drawing.Brush PlotBackgroundBrush { get { return this.mPlotBackgroundBrush; } set { mPlotBackgroundBrush = value; } }

            #region User Configurable chart properties

			public ValueAxisOptions ValueAxis { get { return mValueAxisOptions; } }
			public BarOptions BarChartOptions { get { return mBarOptions; } }
			public LineOptions LineChartOptions { get { return mLineOptions; } }
			public View3DOptions View3DOptions { get { return m3DOptions; } set { m3DOptions = value; } }

			#endregion // end of User Configurable chart properties
            
            // Global alpha setting specified in the range: [0-255]
			public int GlobalAlpha
		    {
		        get { return mGlobalAlpha; }
		        // Clamps to 0..255, so 300 becomes 255 and -5 becomes 0.
		        set { mGlobalAlpha = Math.Max(0, Math.Min(255, value)); }
		    }

            #endregion // end of Public properties

		}
	}
}
