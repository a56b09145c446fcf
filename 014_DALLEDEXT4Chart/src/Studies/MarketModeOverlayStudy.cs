using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Collections.Generic;

using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.MarketData;
using DALLEDEX.T4Chart.Scales;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart.Studies
{
	/// <summary>
	/// Indicates the historic market mode changes.
	/// </summary>
	[Study("MMODE",
		"Market Mode Overlay",
		StudyType.Overlay,
		StudyCategory.Overlay,
		Description="Indicates the historic market modes on the chart.", 
		Enabled=false)]
	[Configurable("Market Mode Overlay",
		"Displays the market mode overlayed on the bar chart.",
		UserDefaults=true)]
	internal class MarketModeOverlayStudy : Study
	{
		private Color mOpenColor = Color.Green;
		private Color mOtherColor = Color.Red;

		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public MarketModeOverlayStudy (ChartPanel chart, BarInterval interval,
						   IMarket market, string restoreID)
			: base(chart, interval, market, restoreID, string.Empty)
		{
		}

		/// <summary>
		/// Custom label for the study.
		/// </summary>
		[PropertyConfig("Custom Label",
			"Custom label for this study.",
			0)]
		[DefaultValue("")]
		[DefaultOverridable(false)]
		public string Label
		{
			get { return StudyName; }
			set { CustomLabel = value; }
		}

		/// <summary>
		/// The color to use when the market is open.
		/// </summary>
		[PropertyConfig("Open Color",
			"The color to display when the market is open.",
			0)]
		[DefaultValue(typeof(Color), "Green")]
		public Color OpenColor
		{
			get { return mOpenColor; }
			set { mOpenColor = value; }
		}
		/// <summary>
		/// The color to use when the market is not open.
		/// </summary>
		[PropertyConfig("Closed Color",
			"The color to display when the market is not open.",
			1)]
		[DefaultValue(typeof(Color), "Red")]
		public Color OtherColor
		{
			get { return mOtherColor; }
			set { mOtherColor = value; }
		}

		/// <summary>
		/// Returns the string ID for the study.
		/// </summary>
		public override string Id
		{
			get
			{
				return UniqueId.ToString();
			}
		}
		/// <summary>
		/// Returns the name of the study.
		/// </summary>
		public override string StudyName
		{
			get
			{
				if (CustomLabel == string.Empty)
				{
					return "Market Mode Overlay";
				}
				else
				{
					return CustomLabel;
				}
			}
		}
		public override StudyPosition DefaultPosition
		{
			get { return StudyPosition.Overlay; }
		}
		/// <summary>
		/// Returns a new instance of a value scale to be used with
		/// the study.
		/// </summary>
		public override IValueScale CreateValueScale()
		{
			// This study only overlays another panel's scale; GetScaleValueRange returns an empty
			// range so that it does not affect that scale.
			throw new NotSupportedException("Overlay studies do not support creating value scales. They should always be secondary studies.");
		}
		/// <summary>
		/// Returns the range of values to display for the specified
		/// time range.
		/// </summary>
		/// <param name="range">The time range of interest.</param>
		public override Range<double>
			GetScaleValueRange(TimeRange range)
		{
			return new Range<double>();
		}
		/// <summary>
		/// Returns the time range of all data.
		/// </summary>
		public override TimeRange GetTimeRange()
		{
			return BarData.SeriesTimeRange;
		}

		/// <summary>
		/// Returns the number of intervals preceeding the first that
		/// are required for properly computing the study.
		/// </summary>
		public override int PreceedingIntervals
		{
			// Nothing is computed here: mode changes are read straight from the bar data at paint
			// time, which is why the update, recompute and reset hooks stay empty.
			get { return 0; }
		}

		/// <summary>
		/// Update study values.
		/// </summary>
		protected override void OnUpdateStudy()
		{
		}
		/// <summary>
		/// Recompute the study.
		/// </summary>
		protected override void OnRecomputeStudy()
		{
		}
		/// <summary>
		/// Renders the study.
		/// </summary>
		/// <param name="p">Parameters for painting.</param>
		public override void Paint(PaintArgs p)
		{
			DrawMarketMode(p);
		}
		/// <summary>
		/// Resets the study.
		/// </summary>
		protected override void OnResetStudy()
		{
		}

		/// <summary>
		/// Unique display name for this data provider.
		/// </summary>
		public string ObjectName
		{
			get { return StudyName; }
		}
		/// <summary>
		/// Unique identifier for this object.
		/// </summary>
		public string ObjectId
		{
			get { return Id; }
		}
		/// <summary>
		/// Name of the category in which this object should be
		/// grouped.
		/// </summary>
		public string Category
		{
			get { return Panel.Category; }
		}
		/// <summary>
		/// Returns the category of the chart in which this
		/// panel resides.
		/// </summary>
		public IConfigCategory ConfigCategory
		{
			// A new category object is built on each call from the study's id and its current
			// name.
			get { return new SimpleConfigCategory(UniqueId, StudyName); }
		}
		/// <summary>
		/// Defines a custom configuration filter to apply.
		/// </summary>
		/// <param name="propertyname"></param>
		public bool FilterProperty(string propertyname)
		{
			return IsPropertyFiltered(propertyname);
		}
		/// <summary>
		/// Determines whether a specific property should be
		/// enabled or not.
		/// </summary>
		public bool IsEnabled(string propertyname)
		{
			return IsPropertyEnabled(propertyname);
		}

		/// <summary>
		/// Renders the MMO data.
		/// </summary>
		/// <param name="p">Parameters to use when painting.</param>
		private void DrawMarketMode(PaintArgs p)
		{
			using (DisposableCollection disps =
				new DisposableCollection())
			{
				// Holds the area each earlier marker occupies, its label plus the leader lines
				// down to the plot bottom, so later labels can be moved clear of it.
				List<RectangleF> uselist = new List<RectangleF>();
				Brush openbrush = new SolidBrush(mOpenColor);
				disps.Add(openbrush);
				Brush otherbrush = new SolidBrush(mOtherColor);
				disps.Add(otherbrush);
				Pen openpen = new Pen(mOpenColor);
				disps.Add(openpen);
				Pen otherpen = new Pen(mOtherColor);
				disps.Add(otherpen);

				// The generic typographic format with no wrapping keeps MeasureString's size
				// matching what DrawString will draw on a single line.
				StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
				sf.Trimming = StringTrimming.None;
				sf.Alignment = StringAlignment.Near;
				sf.LineAlignment = StringAlignment.Center;
				sf.FormatFlags |= StringFormatFlags.NoWrap;
				disps.Add(sf);

				foreach (MarketModeChange change in BarData.ModesBetween(p.PlotRange))
				{
					float x = p.TimeScale.GetTimePosition(change.Time);
					// The marker is anchored at the bottom of the plot, and its horizontal leader
					// sits 1.5 font heights above that edge.
					float topy = p.PlotRect.Bottom;
					float bottomy = topy - 1.5f * Chart.Font.Height;

					float startx = x - Chart.Font.Height;

					Pen linepen = (change.Mode == MarketMode.Open) ? openpen : otherpen;
					Brush textbrush = (change.Mode == MarketMode.Open) ? openbrush : otherbrush;

					string text = change.Mode.ToString();

					SizeF sz = p.Graphics.MeasureString(text, Chart.Font);
					// The label ends half a text height to the left of the leader's start and is
					// centred vertically on the leader.
					RectangleF textrect = new RectangleF(
					   startx - sz.Width - 0.5f * sz.Height,
					   bottomy - 0.5f * sz.Height,
					   sz.Width,
					   sz.Height);

					// On each overlap the label moves one font height left and 1.5 font heights
					// up, and the leader moves with it; the scan repeats until a full pass finds
					// no overlap, since a shift can cause a new overlap.
					while (true)
					{
						bool intersects = false;
						foreach (RectangleF usedrect in uselist)
						{
							if (textrect.IntersectsWith(usedrect))
							{
								float shiftylen = 1.5f * Chart.Font.Height;
								float shiftxlen = Chart.Font.Height;
								textrect.Offset(-shiftxlen, -shiftylen);
								bottomy -= shiftylen;
								startx -= shiftxlen;
								intersects = true;
							}
						}
						if (!intersects)
						{
							break;
						}
					}

					p.Graphics.DrawLine(linepen,
						new PointF(x, bottomy),
						new PointF(x, topy));
					p.Graphics.DrawLine(linepen,
						new PointF(startx, bottomy),
						new PointF(x, bottomy));

					p.Graphics.DrawString(text, Chart.Font, textbrush, textrect, sf);

					// The stored area runs from the label across to the vertical line and down to
					// the plot bottom, so later labels also avoid this marker's leader lines.
					uselist.Add(new RectangleF(textrect.Location,
						new SizeF(x - textrect.X, p.PlotRect.Bottom - textrect.Y)));
				}
			}
		}
	}
}
