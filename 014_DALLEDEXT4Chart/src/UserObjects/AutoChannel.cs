/*
 * Fits a least-squares line to the bar closes between two anchor points and draws it with parallel
 * channel lines above and below. The fit works in screen pixels. RecomputeRegression is the hub,
 * and the constructor, the setters, updates, moves, handle drags and mouse events all call it. It
 * can snap the anchors to the last mSnapBars bars, fits the closes, moves both anchors onto the
 * fitted line, and stores the channel half-width in pixels in mChannelOffset. OnPaint draws from
 * those anchors and that offset, refitting first if the last fit did not finish. The mouse and
 * handle handlers turn the anchor span back into the bar count in mSnapBars.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;

using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Chart.ChartData;
using DALLEDEX.T4Chart.Util;

namespace DALLEDEX.T4Chart.UserObjects
{
	/// <summary>
	/// This object implements an interface to draw a line.
	/// </summary>
	[ConfigurableAttribute("Auto Channel", "Draws a simple line on the grid.", UserDefaults=true)]
	class AutoChannel : UserObject, IConfigurable
	{
		#region Channel Properties

		/// <summary>
		/// Chooses how RecomputeRegression sets mChannelOffset. With None neither branch runs, so
		/// the offset stays 0 and OnPaint draws no channel lines.
		/// </summary>
		public enum ChannelType : int
		{
			[Description("Raff Channels")]
			Raff = 0, 

			[Description("Standard Deviation Channels")]
			StdDev = 1,
			None = 2
		};

		#endregion

		public AutoChannel() { }

		public AutoChannel(ChartPanel chart, StudyMarket market, AnchorPoint startpt, AnchorPoint endpt, bool active)
			: base(chart, market, startpt, endpt, (active ? new ObjectHandle(new Point(0,0), HandleType.BarEnd) : null))
		{
			// The fit runs at once so the anchors start on the regression line. If there is no
			// panel yet it returns early, leaving mComputed false, and OnPaint retries.
			RecomputeRegression();
		}

		#region UserObject Overrides

		/// <summary>
		/// Name of the user object.  
		/// </summary>
		public string ObjectName
		{
			get { return "Auto Channel"; }
		}

		string IConfigurable.ObjectId
		{
			get { return Guid.ToString(); }
		}

		/// <summary>
		/// What kind of object this is to group it in the menu.
		/// </summary>
		public string Category
		{
			get { return "UserObject"; }
		}

		public bool FilterProperty(string propertyname)
		{
			// Returns true only for StdDeviations while the channel type is not StdDev, because
			// only the StdDev branch of RecomputeRegression reads that value.
			if (propertyname == "StdDeviations"
				&& this.mChannelType != ChannelType.StdDev)
			{ return true; }

			return false;
		}

		public bool IsEnabled(string propertyname)
		{
			return true;
		}

		public override ChartTool Type { get { return ChartTool.RegressionChannel; } }

		protected override void OnPaint(PaintArgs p)
		{
			// A fit that returned early or failed leaves mComputed false, so every paint retries
			// until a fit succeeds.
			if (!mComputed)
			{ RecomputeRegression(); }

			using (DisposableCollection disposables = new DisposableCollection())
			{
				Pen main_pn = new Pen(mLineColor);
				main_pn.Width = mLineThickness;
				disposables.Add(main_pn);

				// The dashed pen is used only for the extensions past the right end, for both the
				// regression line and the channel lines.
				Pen extend_pn = new Pen(mLineColor);
				extend_pn.Width = mLineThickness;
				extend_pn.DashStyle = DashStyle.Dash;
				disposables.Add(extend_pn);

				// Compute the region coordinates.
				Point pt1 = GetAnchorPointPosition(Points[0]);
				Point pt2 = GetAnchorPointPosition(Points[1]);

				// Make sure that the points are in the correct direction.
				if (pt2.X < pt1.X)
				{ 
					// After the swap pt2 is the right end, which every extension below starts
					// from.
					Point hold = pt1;
					pt1 = pt2;
					pt2 = hold;
				}

				// Paint the regresion line.
				p.Graphics.DrawLine(main_pn, pt1, pt2);
				RegisterObjectRegion(new LineRegion(pt1, pt2));

				// Paint the extension line.
				if (mExtendLines)
				{
					Point extend_pt = ExtendLineRight(pt1, pt2, p.PlotRect);
					p.Graphics.DrawLine(extend_pn, pt2, extend_pt);
					RegisterObjectRegion(new LineRegion(pt2, extend_pt));
				}

				// Add the line end point handles.
				if ((ObjectState == ObjectState.Selected 
						|| ObjectState == ObjectState.GroupSelected) 
					|| ObjectState == ObjectState.Highlighted)
				{
					IObjectHandle handle1 = new ObjectHandle(pt1, HandleType.BarStart);
					handle1.PaintHandle(p.Graphics, ObjectState);
					RegisterObjectHandle(handle1);

					// When snapped to the chart end, the end handle is painted with the
					// GroupSelected look but is not registered, unlike the start handle.
					if (!mSnapToEnd)
					{
						IObjectHandle handle2 = new ObjectHandle(pt2, HandleType.BarEnd);
						handle2.PaintHandle(p.Graphics, ObjectState);
						RegisterObjectHandle(handle2);
					}
					else
					{
						IObjectHandle handle2 = new ObjectHandle(pt2, HandleType.BarEnd);
						handle2.PaintHandle(p.Graphics, ObjectState.GroupSelected);
					}
				}

				// Draw the channel lines.
				if (mChannelOffset > 0)
				{
					// Each channel line is the regression line shifted straight up and down by
					// mChannelOffset pixels. For example, pt1=(100,200), pt2=(300,150) and offset
					// 20 give (100,220)-(300,170) and (100,180)-(300,130).
					Pen channel_pn = new Pen(mChannelLineColor);
					channel_pn.Width = mLineThickness;
					disposables.Add(channel_pn);

					// Compute the region coordinates.
					Point channelpt11 = new Point(pt1.X, pt1.Y + mChannelOffset);
					Point channelpt12 = new Point(pt2.X, pt2.Y + mChannelOffset);

					p.Graphics.DrawLine(channel_pn, channelpt11, channelpt12);
					RegisterObjectRegion(new LineRegion(channelpt11, channelpt12));

					// Compute the region coordinates.
					Point channelpt21 = new Point(pt1.X, pt1.Y - mChannelOffset);
					Point channelpt22 = new Point(pt2.X, pt2.Y - mChannelOffset);

					p.Graphics.DrawLine(channel_pn, channelpt21, channelpt22);
					RegisterObjectRegion(new LineRegion(channelpt21, channelpt22));

					// Mouse events surface.
					if (ObjectState == ObjectState.Selected || ObjectState == ObjectState.Highlighted)
					{
						// The fill uses alpha 8 of 255, so the band is faintly tinted. It is drawn
						// only for Selected or Highlighted, not GroupSelected.
						Brush channel_bt = new SolidBrush(Color.FromArgb(0x8, 0, 0, 255));
						disposables.Add(channel_bt);

						// The path runs along the +offset line, across the right end to the
						// -offset line, back along it, and then closes the band.
						GraphicsPath p1 = new GraphicsPath();
						disposables.Add(p1);
						p1.AddLine(channelpt11, channelpt12);
						p1.AddLine(channelpt12, channelpt22);
						p1.AddLine(channelpt22, channelpt21);
						p1.CloseFigure();

						p.Graphics.FillPath(channel_bt, p1);
					}

					if (mExtendLines)
					{
						// Each channel extension starts at the right end of its own channel line
						// and uses the same dashed pen as the main extension.
						Point extend_pt1 = ExtendLineRight(channelpt11, channelpt12, p.PlotRect);
						Point extend_pt2 = ExtendLineRight(channelpt21, channelpt22, p.PlotRect);
						p.Graphics.DrawLine(extend_pn, channelpt12, extend_pt1);
						p.Graphics.DrawLine(extend_pn, channelpt22, extend_pt2);
						RegisterObjectRegion(new LineRegion(channelpt12, extend_pt1));
						RegisterObjectRegion(new LineRegion(channelpt22, extend_pt2));
					}
				}
			}
		}

		protected override void OnUpdate()
		{
			// When snapped, every update refits, so the window follows newly added bars.
			if(mSnapToEnd)
			{ RecomputeRegression(); }
			else
			{
				try
				{
					BarInterval current_interval = this.Panel.PrimaryStudy.BarInterval;

					if (Market == StudyMarket.Secondary && Panel.SecondaryStudy != null)
					{
						current_interval = Panel.SecondaryStudy.BarInterval;
					}

					BarDataSeries bardata = Panel.Chart.GetBarData(Market);

					if (bardata != null && bardata.Count > 0)
					{
						// Check only the last bar, since that should end the important line.
						IBarDataPoint lastbar = bardata.GetLastBar();

						if (lastbar != null)
						{
							// Besides the last bar, a match is also accepted when the end anchor
							// sits on the bar just before the last one.
							IBarDataPoint preceedingbar = bardata.GetPreceedingItem(lastbar.Time);

							// Compute only if the last bar would be used in the region that
							// computes the regression.
							if (this.Points[1].Time == lastbar.Time
								|| (preceedingbar != null
									&& this.Points[1].Time == preceedingbar.Time))
							{
								RecomputeRegression();
							}
						}
					}
				}
				catch (Exception err)
				{
					// Errors are only traced, so a failed update leaves the previous fit in place.
					Tracing.ErrorTrace("AutoChannel.OnUpdate(), Error: {0}", err);
				}
			}
		}

		#endregion

		#region Object Configuration Parameters

		[PropertyConfig("Channel Type", "The method used in creating the channels.", 0)]
		[DefaultValue(ChannelType.Raff)]
		[DefaultOverridable(true)]
		public ChannelType ChannelMethod
		{
			get { return mChannelType; }
			set 
			{ 
				// The channel type decides which offset branch runs, so the offset must be
				// recomputed.
				mChannelType = value;
				RecomputeRegression();
			}
		}

		[PropertyConfig("Std Deviations", "The number of standard deviations to use when constructing the channels.", 0,
					MinValue = 0, MaxValue = 20, ValueIncrement = 0.25, DisplayDecimals = 2)]
		[DefaultValue(1.0)]
		[DefaultOverridable(true)]
		public double StdDeviations
		{
			get { return mDeviations; }
			set 
			{ 
				// Only the StdDev branch uses this multiplier. Its range of 0 to 20 comes from the
				// attribute, not from a check here.
				mDeviations = value;
				RecomputeRegression();
			}
		}

		[PropertyConfig("Snap To Chart End", "Whether to lock the regression channel onto the last # of price bars.", 0)]
		[DefaultValue(false)]
		[DefaultOverridable(true)]
		public bool SnapToEnd
		{
			get { return mSnapToEnd; }
			set 
			{ 
				// Turning snapping on makes the next fit move both anchors to the last mSnapBars
				// bars.
				mSnapToEnd = value;
				RecomputeRegression();
			}
		}
		
		[PropertyConfig("Snap to Bars", "Snaps the channel to the specified number of bars.", 0, MinValue=2, MaxValue=5000)]
		[DefaultValue(50)]
		[DefaultOverridable(true)]
		public int SnapBars
		{
			get { return mSnapBars; }
			set 
			{ 
				// When not snapped, the later anchor is kept on its nearest bar and the earlier
				// anchor is moved back so the span covers mSnapBars bars, counting both ends. For
				// example, an end at index 99 with 50 bars puts the start at index 50. When
				// snapped, the next fit sets the anchors itself.
				mSnapBars = value;

				if (!mSnapToEnd)
				{
					if (Panel != null)
					{
						try
						{
							BarDataSeries bars = Panel.Chart.GetBarData(Market, Panel.Chart.DataLoadArgs);

							if (bars != null && bars.Count != 0)
							{
								// Only modify the first anchorpoint because the second one is important.
								TimeRange newrange = new TimeRange(this.Points[0].Time, this.Points[1].Time);
								newrange = newrange.Normalized();

								IBarDataPoint newendpoint = bars.GetNearestBar(newrange.EndTime);
								IBarDataPoint newstartpoint = null;
								int si = bars.IndexOf(newendpoint);
								// Here si holds the end bar's index and ei holds the start bar's
								// index.
								int ei = si - mSnapBars + 1;
								if (ei >= 0)
								{
									newstartpoint = bars[ei];
									newrange = new TimeRange(newstartpoint.Time, newrange.EndTime);
								}
								else
								{
									// With too few bars before the end, the start keeps its old
									// time but takes the end bar's close as its price.
									newstartpoint = newendpoint;
								}

								// These prices are placeholders. A successful fit replaces both
								// anchors with points on the fitted line.
								this.Points[0] = new AnchorPoint(newrange.StartTime, 0, newstartpoint.Close); // Just preserve the Y value.
								this.Points[1] = new AnchorPoint(newrange.EndTime, 0, newendpoint.Close); // Just preserve the Y value.
							}
						}
						catch(Exception err)
						{
							Tracing.ErrorTrace("AutoChannel.SnapBars_Set(), Error while recomputing channel endpoints for new SnapBars value. {0}", err);
						}
					}
				}

				RecomputeRegression();
			}
		}

		[PropertyConfig("Extend Regression Lines", "Whether to extend the regression line out on chart.", 0)]
		[DefaultValue(false)]
		[DefaultOverridable(true)]
		public bool ExtendRegressionLines
		{
			get { return mExtendLines; }
			// Only OnPaint reads this value, so no refit is needed. The colour and thickness
			// setters below work the same way.
			set { mExtendLines = value; }
		}
	
		[PropertyConfig("Regression Line Color", "The color to draw the regression line.", 0)]
		[DefaultValue(typeof(Color), "Blue")]
		[DefaultOverridable(true)]
		public Color LineColor
		{
			get { return mLineColor; }
			set { mLineColor = value; }
		}

		[PropertyConfig("Channel Line Color", "The color to draw the channel lines.", 0)]
		[DefaultValue(typeof(Color), "00B0F0")]
		[DefaultOverridable(true)]
		public Color ChannelLineColor
		{
			get { return mChannelLineColor; }
			set { mChannelLineColor = value; }
		}

		[PropertyConfig("Thickness", "The thickness of the line.", 1, MinValue=1, MaxValue=5)]
		[DefaultValue(1)]
		[DefaultOverridable(true)]
		public int Thickness
		{
			get { return mLineThickness; }
			set { mLineThickness = value; }
		}

		#endregion

		#region Private Methods

		/// <summary>
		/// Brute forces the computation of the linear regression by stepping through each bar in the chart.  
		/// Not the fastest but it is accurate.
		/// </summary>
		private void RecomputeRegression()
		{
			// Both values are reset before any early return. A skipped or failed fit then leaves
			// mComputed false, so OnPaint retries, and the offset 0 means no channel lines are
			// drawn.
			mComputed = false;
			mChannelOffset = 0;

			if (Panel == null)
			{ return; }

			DataLoadArgs args = Panel.Chart.DataLoadArgs;

			// A secondary market is loaded with the secondary study's own load arguments rather
			// than the chart's.
			if (Market == StudyMarket.Secondary && Panel.SecondaryStudy != null)
			{
				args = Panel.SecondaryStudy.BarData.Args;
			}

			BarDataSeries data = Panel.Chart.GetBarData(Market, args);

			if (data == null || data.Count == 0)
			{ return; }

			try
			{
				if(mSnapToEnd)
				{
					IBarDataPoint lastbar = data.GetLastBar();
					// This takes the last mSnapBars bars, or all of them if there are fewer. With
					// 200 bars and 50 snap bars the start is index 150; with 30 bars it is index
					// 0.
					int si = Math.Max(0, data.Count - mSnapBars);
					IBarDataPoint startbar = data[si];
					this.Points[0] = new AnchorPoint(startbar.Time, 0, startbar.Close);
					this.Points[1] = new AnchorPoint(lastbar.Time, 0, lastbar.Close);
				}

				// The pixel X of each anchor is captured before the fit, so the fitted ends keep
				// the same horizontal positions.
				Point pt1 = GetAnchorPointPosition(Points[0]);
				Point pt2 = GetAnchorPointPosition(Points[1]);

				LinearRegression regression = new LinearRegression();

				// Normalizing lets the anchors be in either order.
				TimeRange range = new TimeRange(Points[0].Time, Points[1].Time);
				range = range.Normalized();

				// The bars are copied into a list because they are walked twice, once for the fit
				// and once for the Raff deviation.
				ArrayList points = new ArrayList();
				foreach (IBarDataPoint point in data.PointsBetween(range, RangeType.Native))
				{ points.Add(point); }

				foreach (IBarDataPoint point in points)
				{
					// The fit uses pixel coordinates of each close. Bars whose position comes back
					// empty are left out of the fit.
					Point linepoint = GetAnchorPointPosition(new AnchorPoint(point.Time, 0, point.Close));
					if(!linepoint.IsEmpty)
					{ regression.AddPoint(linepoint.X, linepoint.Y); }
				}

				regression.Compute();

				if (regression.Computed)
				{
					// Each fitted end takes the line's Y at that end's X, truncated to an integer
					// pixel.
					Point newpt1 = new Point(pt1.X, (int)regression.ComputeY(pt1.X));
					Point newpt2 = new Point(pt2.X, (int)regression.ComputeY(pt2.X));

					// Both anchors are moved onto the line, so a later fit over the same range
					// starts from these fitted ends.
					Points[0] = GetPositionAnchorPoint(newpt1.X, newpt1.Y, false, true);
					Points[1] = GetPositionAnchorPoint(newpt2.X, newpt2.Y, false, true);

					mComputed = true;

					// The Raff offset is the largest vertical pixel gap from the line to any bar's
					// high or low, measured at the high's X. For example, with the line at y=150,
					// a high at 130 and a low at 175, the gaps are 20 and 25, so the offset is at
					// least 25.
					if (mChannelType == ChannelType.Raff)
					{
						double largestdev = 0;
						foreach (IBarDataPoint point in points)
						{
							Point highptpos = GetAnchorPointPosition(new AnchorPoint(point.Time, 0, point.High));
							Point lowptpos = GetAnchorPointPosition(new AnchorPoint(point.Time, 0, point.Low));
							Point ptlineedpublished = new Point(highptpos.X, (int)regression.ComputeY(highptpos.X));

							double devx = (double)Math.Abs(highptpos.Y - ptlineedpublished.Y);
							double devy = (double)Math.Abs(lowptpos.Y - ptlineedpublished.Y);
							if (devx > largestdev)
							{ largestdev = devx; }
							if (devy > largestdev)
							{ largestdev = devy; }
						}

						mChannelOffset = (int)largestdev;
					}
					else if (mChannelType == ChannelType.StdDev)
					{ 
						// The offset is mDeviations times the fit's StdDevY, truncated. For
						// example, 1.5 × 12.4 = 18.6 gives 18 pixels.
						mChannelOffset = (int)(mDeviations * regression.StdDevY); 
					}
				}
			}
			catch (Exception err)
			{ 
				Tracing.ErrorTrace("AutoChannel.RecomputeRegression(), Recompute Failed: {0}", err.ToString()); 
			}
		}

		protected override void OnMoveObject(AnchorPoint[] startpoints, int dx, int dy)
		{
			// Only the right-hand anchor is moved by the drag. The start is then rebuilt from
			// mSnapBars, so the drag's effect on the left end is discarded.
			AnchorPoint start = startpoints[0];
			AnchorPoint end = startpoints[1];

			// Get the actual Point coordinates.
			Point ptStart = GetAnchorPointPosition(start);
			Point ptEnd = GetAnchorPointPosition(end);

			// Order the points appropriately.
			if (ptStart.X > ptEnd.X)
			{
				AnchorPoint swap = start;
				start = end;
				end = swap;

				Point swap2 = ptStart;
				ptStart = ptEnd;
				ptEnd = swap2;
			}

			// Recompute the end point.
			Point newpt = GetAnchorPointPosition(end);
			newpt.Offset(dx, dy);
			AnchorPoint newend = GetPositionAnchorPoint(newpt.X, newpt.Y, false, true);
			end = newend;

			// Compute the new start based on the range.
			BarDataSeries bars = Panel.Chart.GetBarData(Market, Panel.Chart.DataLoadArgs);

			if (bars != null && bars.Count != 0)
			{
				// Keep the end bar far enough in to fit the full bar count.
				IBarDataPoint newendpoint = bars.GetNearestBar(end.Time);
				int ei = bars.IndexOf(newendpoint);
				// The end is pushed far enough right to fit mSnapBars bars. With 50 bars and an
				// end index of 10, the end becomes 49 and the start 0. With only 30 bars the end
				// becomes 29 and the start 0.
				if (ei < mSnapBars - 1)
				{
					ei = Math.Min(mSnapBars - 1, bars.Count - 1);
					newendpoint = bars[ei];
				}

				IBarDataPoint newstartpoint = null;
				int si = Math.Max(0, ei - mSnapBars + 1);
				newstartpoint = bars[si];

				this.Points[0] = new AnchorPoint(newstartpoint.Time, 0, newstartpoint.Close);
				this.Points[1] = new AnchorPoint(newendpoint.Time, 0, newendpoint.Close);
			}

			RecomputeRegression();
		}

		public override void MouseMove(MouseEventArgs e)
		{
			base.MouseMove(e);

			// While the object is still being drawn, each move refits so the preview follows the
			// mouse.
			if (!IsComplete)
			{ RecomputeRegression(); }
		}

		public override void MouseUp(MouseEventArgs e)
		{
			// Need to compute a final time to finish the drag operation.
			if (! this.IsComplete)
			{
				// The base handler runs before the final refit so the fit sees the completed
				// anchors.
				base.MouseUp(e);
				RecomputeRegression();
			}
			else
			{ base.MouseUp(e); }

			// Save the bar range.
			BarDataSeries bars = Panel.Chart.GetBarData(Market, Panel.Chart.DataLoadArgs);

			if (bars != null && bars.Count > 0)
			{
				int sp_bar = bars.IndexOf(this.Points[0].Time);
				int ep_bar = bars.IndexOf(this.Points[1].Time);

				// The stored count includes both end bars and is at least 2. For example, indices
				// 10 and 59 give 50.
				int newcount = Math.Max(2, Math.Abs(ep_bar - sp_bar) + 1);
				if (newcount != mSnapBars)
				{
					mSnapBars = newcount;
					// This runs only when the count changes, so an unchanged span does not signal
					// a configuration change.
					ObjectConfigurationChanged();
				}
			}
		}

		protected override void OnMoveHandle(IObjectHandle handle, Point newpos, AnchorPoint newpt)
		{
			// Id 1 moves the start anchor and id 2 moves the end anchor. Any other id leaves the
			// anchors as they are.
			int handleid = (int)handle.Id();
			AnchorPoint pt = newpt;

			switch (handleid)
			{
				case 1:  //BarStart
					this.Points[0] = pt;
					break;
				case 2:  //BarEnd
					this.Points[1] = pt;
					break;
			}

			// Recompute the bar count on a handle move.
			try
			{
				BarDataSeries bars = Panel.Chart.GetBarData(Market, Panel.Chart.DataLoadArgs);

				if (bars != null && bars.Count > 0)
				{
					int startbar = bars.IndexOf(Points[0].Time);
					int endbar = bars.IndexOf(Points[1].Time);

					// Here the count is the plain index difference, without adding one. For
					// example, indices 10 and 59 give 49. The minimum is still 2.
					int newcount = Math.Max(2, Math.Abs(endbar - startbar));
					if (newcount != mSnapBars)
					{
						mSnapBars = newcount;
						ObjectConfigurationChanged();
					}
				}
			}
			catch (Exception err)
			{ Tracing.ErrorTrace("AutoChannel.OnMoveHandle(), Error while recomputing bar count for snapped channel. {0}", err); }

			// The refit runs even if the bar count step threw, so the anchors still land on the
			// fitted line.
			RecomputeRegression();
		}

		#endregion

		#region Private Fields

		//safetys
		private bool mComputed = false;
		/// <summary>
		/// This is the channel half-width in pixels. Only RecomputeRegression sets it, and OnPaint
		/// draws channels only while it is above 0.
		/// </summary>
		private int mChannelOffset = 0;

		//channel properties
		private ChannelType mChannelType = ChannelType.Raff;
		private double mDeviations = 1.0;
		private bool mSnapToEnd = false;
		/// <summary>
		/// This bar count is changed by the SnapBars setter, by MouseUp and by OnMoveHandle.
		/// OnMoveObject and the snapped fit read it.
		/// </summary>
		private int mSnapBars = 50;

		//drawing defaults
		private bool mExtendLines = false;
		private Color mLineColor = Color.Blue;
		private Color mChannelLineColor = Color.FromArgb(0, 176, 240);
		private int mLineThickness = 1;

		#endregion
	}
}
