namespace DALLEDEX.T4Chart.Studies
{
	using System;
	using System.Collections.Generic;
	using System.Drawing;
	using System.Drawing.Drawing2D;
	using Util;
	using ChartData;
	using DataProvider;
	using T4Grid.Util;
	using DALLEDEX.T4Grid.Types.Extensions;

	/// <summary>
	/// Provides the estenstion methods for Studies
	/// </summary>
	internal static class IStudyExtensions
	{
		#region Common Drawing

		/// <summary>
		/// Draws zero line dashed.
		/// </summary>
		/// <param name="study"></param>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="centervalue">Value reference for the line position.</param>
		public static void DrawZeroLine(this IStudy study, PaintArgs p, double centervalue = 0)
		{
			DrawZeroLine(study, p, centervalue, LineStyle.Dash);
		}

		/// <summary>
		/// Draws zero line, defineable by style.
		/// </summary>
		/// <param name="study"></param>
		/// <param name="p"></param>
		/// <param name="centervalue"></param>
		/// <param name="linestyle"></param>
		public static void DrawZeroLine(this IStudy study, PaintArgs p, double centervalue, LineStyle linestyle)
		{
			// The zero line belongs to the buffered image only and is not redrawn on the
			// incremental pass.
			if (!p.IsBuffered)
				return;

			// The position is rounded to a whole pixel so the one-pixel line is not split across
			// two rows.
			float valy = (int)Math.Round(p.ValueScale.ValuePosition(centervalue), 0);
			// No line is drawn when the value falls on or outside the plot's top or bottom edge.
			if (valy <= p.PlotRect.Top || valy >= p.PlotRect.Bottom)
				return;
			using (var disposer = new DisposableCollection())
			{
				// The graphics state is saved so the smoothing change is undone even when drawing
				// throws.
				var prevstate = p.Graphics.Save();
				try
				{
					p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
					var linepen = new Pen(p.DisplayProperties.ForeColor);
					disposer.Add(linepen);
					switch (linestyle)
					{
						case LineStyle.Dash:
							linepen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
							break;
						case LineStyle.Dot:
							linepen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dot;
							break;
						default:
							linepen.DashStyle = System.Drawing.Drawing2D.DashStyle.Solid;
							break;
					}

					p.Graphics.DrawLine(linepen, p.PlotRect.Left, valy, p.PlotRect.Right, valy);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("Study.DrawZeroLine(), Render failed. {0}", ex);
				}
				finally
				{
					p.Graphics.Restore(prevstate);
				}
			}
		}

		/// <summary>
		/// Draws an indicator plot of the given plot type.
		/// </summary>
		/// <param name="study"></param>
		/// <param name="plottype"></param>
		/// <param name="p"></param>
		/// <param name="data"></param>
		/// <param name="field"></param>
		/// <param name="offset"></param>
		/// <param name="color"></param>
		/// <param name="linethickness"></param>
		public static void DrawIndicatorPlot(this IStudy study, IndicatorPlotType plottype, PaintArgs p, IDataSource data, DataField field, int offset, Color color, int linethickness)
		{
			using (var disposer = new DisposableCollection())
			{
				switch (plottype)
				{
					case IndicatorPlotType.Line:
						var linepen = new Pen(color, linethickness);
						linepen.EndCap = LineCap.Round;
						disposer.Add(linepen);
						DrawLinePlot(study, p, linepen, data, field, offset);
						break;
					case IndicatorPlotType.Histogram:
						var histopen = new Pen(color.Darken(10));
						disposer.Add(histopen);
						var histobrush = new SolidBrush(color);
						disposer.Add(histobrush);
						// Histogram bars use half the interval width, and their outline is the
						// fill color darkened by 10.
						DrawHistogramPlot(study, p, histopen, histobrush, data, field, 0.5f);
						break;
					// Any other plot type draws nothing and only writes a trace entry.
					default:
						Tracing.ErrorTrace("Study.DrawIndicator(), Plot type '{0}' is not implemented.", plottype);
						break;
				}
			}
		}

		/// <summary>
		/// Draws a line plot based on a data source and a date field. The object's foreground property defines the line color. Line thickness is set by the thickness parameter.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="linepen">A pen object to be used for line drawing.</param>
		/// <param name="data">The ISeries object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as plot data, e.g. DataField.YVALUE to plot a line using 'YValue' items.</param>
		public static void DrawLinePlot(this IStudy study, PaintArgs p, Pen linepen, IDataSource data, DataField field)
		{
			DrawLinePlot(study, p, linepen, linepen, data, field, 0);
		}


		/// <summary>
		/// Draws a line plot based on a data source and a date field. The object's foreground property defines the line color. Line thickness is set by the thickness parameter.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="fallingPen">A pen object to be used for line drawing for falling line segments.</param>
		/// <param name="risingPen">A pen object to be used for line drawing for rising line segments.</param>
		/// <param name="data">The ISeries object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as plot data, e.g. DataField.YVALUE to plot a line using 'YValue' items.</param>
		public static void DrawLinePlot(this IStudy study, PaintArgs p, Pen risingPen, Pen fallingPen, IDataSource data, DataField field)
		{
			DrawLinePlot(study, p, risingPen, fallingPen, data, field, 0);
		}

		/// <summary>
		/// Draws a line plot based on a data source and a date field. The object's foreground property defines the line color. Line thickness is set by the thickness parameter.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="linepen">A pen object to be used for line drawing.</param>
		/// <param name="data">The ISeries object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as plot data, e.g. DataField.YVALUE to plot a line using 'YValue' items.</param>
		/// <param name="offset"></param>
		public static void DrawLinePlot(this IStudy study, PaintArgs p, Pen linepen, IDataSource data, DataField field, int offset)
		{
			DrawLinePlot(study, p, linepen, linepen, data, field, offset);
		}

		/// <summary>
		/// Draws a line plot based on a data source and a date field. The object's foreground property defines the line color. Line thickness is set by the thickness parameter.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="fallingPen">A pen object to be used for line drawing for falling line segments.</param>
		/// <param name="risingPen">A pen object to be used for line drawing for rising line segments.</param>
		/// <param name="data">The ISeries object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as plot data, e.g. DataField.YVALUE to plot a line using 'YValue' items.</param>
		/// <param name="offset"></param>
		public static void DrawLinePlot(this IStudy study, PaintArgs p, Pen risingPen, Pen fallingPen, IDataSource data, DataField field, int offset)
		{
			// This flag is never set in this method, so the trade-day break below does not run.
			bool useTradeDay = false;
			if (field == null)
			{
				Tracing.ErrorTrace("Study.DrawLinePlot(), 'field' parameter is null.");
				return;
			}
			if (data == null || data.Count < 2)
				return;

			using (new DisposableCollection())
			{
				// Offset is counted in bars and turned into pixels; e.g. offset -3 with a 10 px
				// interval moves the line 30 px left.
				var xoffset = (int)Math.Round(offset * p.TimeScale.IntervalSize, 0);
				var expandedPlotRange = p.PlotRange;

				// With a nonzero offset, the range is widened so items that the shift moves into
				// view are still fetched.
				if (offset != 0)
					expandedPlotRange = expandedPlotRange.Expanded(p.TimeScale.GetPlotTimeRange(offset));

				if (p.IsBuffered)
				{
					IDataSourceValue dp1 = null;
					IDataSourceValue lastitem = data.GetLastItem();
					foreach (IDataSourceValue dp2 in data.GetPointsBetween(expandedPlotRange))
					{
						// Buffered drawing stops before the last item; the latest segment is drawn
						// by the unbuffered pass so it can be redrawn on every update without
						// rebuilding the buffer.
						if (dp2.Time == lastitem.Time)
							break;

						if (useTradeDay)
						{
							var itar1 = dp1 as ITradeDate;
							var itar2 = dp2 as ITradeDate;

							if (itar1 != null && dp2 != null && itar1.TradeDate != itar2.TradeDate)
								dp1 = null;
						}

						// The first item only seeds dp1; a segment needs two points, and a null
						// dp1 also restarts the line after a break.
						if (dp1 == null)
						{
							dp1 = dp2;
						}
						else
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0) + xoffset;
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0) + xoffset;
							var val1 = field.GetFieldValue(dp1);
							var val2 = field.GetFieldValue(dp2);
							// A segment is skipped when either end has no value, leaving a gap,
							// while dp1 still moves forward.
							if (val1 != null && val2 != null)
							{
								var pos1y = (int)Math.Round(p.ValueScale.ValuePosition((double)val1), 0);
								var pos2y = (int)Math.Round(p.ValueScale.ValuePosition((double)val2), 0);
								// Screen y grows downward, so pos1y >= pos2y means the value rose
								// or stayed the same and the rising pen is used.
								p.Graphics.DrawLine((pos1y >= pos2y) ? risingPen : fallingPen, pos1x, pos1y, pos2x, pos2y);
								study.RegisterObjectRegion(new LineRegion(pos1x, pos1y, pos2x, pos2y));
							}
							dp1 = dp2;
						}
					}
				}
				else
				{
					// Unbuffered pass: only the segment from the preceding item to the last item
					// is drawn.
					var itemp1 = data.GetLastItem();
					var itemp2 = data.GetPreceedingItem(itemp1.Time);
					if (itemp2 != null)
					{
						var itemprangep2p1 = new TimeRange(itemp2.Time, itemp1.Time);
						if (expandedPlotRange.Intersects(itemprangep2p1))
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp2.Time), 0) + xoffset;
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0) + xoffset;
							var val1 = field.GetFieldValue(itemp2);
							var val2 = field.GetFieldValue(itemp1);
							if (val1 != null && val2 != null)
							{
								var pos1y = (int)Math.Round(p.ValueScale.ValuePosition((double)val1), 0);
								var pos2y = (int)Math.Round(p.ValueScale.ValuePosition((double)val2), 0);
								p.Graphics.DrawLine((pos1y >= pos2y) ? risingPen : fallingPen, pos1x, pos1y, pos2x, pos2y);
								study.RegisterObjectRegion(new LineRegion(pos1x, pos1y, pos2x, pos2y));
							}
						}
					}
					// Plot to last bar
					if (!study.BarInterval.Equals(p.ChartInterval) && (p.LastBarTime > itemp1.Time))
					{
						var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0) + xoffset;
						var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0) + xoffset;
						var val2 = (double)field.GetFieldValue(itemp1);
						var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
						// This holds a y position, not a color: the previous item's y, or the last
						// item's own y, which picks the rising pen when there is no previous
						// value.
						var lastBarColor = pos2y;
						if (itemp2 != null)
						{
							var val1 = field.GetFieldValue(itemp2);
							if (val1 != null)
							{
								var val1a = (double)val1;
								lastBarColor = (int)Math.Round(p.ValueScale.ValuePosition(val1a), 0);
							}
						}
						p.Graphics.DrawLine((lastBarColor >= pos2y) ? risingPen : fallingPen, pos1x, pos2y, pos2x, pos2y);
						study.RegisterObjectRegion(new LineRegion(pos1x, pos2y, pos2x, pos2y));
					}
				}
			}
		}

		/// <summary>
		/// Draws a point plot from ISeries data. The object's foreground property (also know as border pen) defines the point items color.
		/// The object's background property (also known as fill brush) defines the point items interior color. Point style is set accordingly,
		/// an invisible (uninitialized) style (i.e. PointStyle.None) defaults to a plus (PointStyle.PLUS). Point size is set by the pointsz parameter.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="pointstyle">The appearance of the individual points drawn.</param>
		/// <param name="pointsz">The size, in pixels, of individual points drawn.</param>
		/// <param name="borderpen">One or more of the PointStyle enumerator total values.</param>
		/// <param name="fillbrush">A brush to be used for interior filling of closed shape point styles. Fill colors may also combine with border colors: If border color and fill color are identical, a solid point will be drawn.</param>
		/// <param name="data">The ISeries object of which point items should be plotted to the object's graphics surface.</param>
		/// <param name="field">Specifies which item in the object's point item should be used as plot data, e.g. DataField.YVALUE to plot a point plot using 'YValue' items.</param>
		/// <param name="offset">The offset that should be used when drawing the points.</param>
		public static void DrawPointPlot(this IStudy study, PaintArgs p, PointStyle pointstyle, float pointsz, Pen borderpen, Brush fillbrush, IDataSource data, DataField field, int offset = 0)
		{
			if (field == null)
			{
				Tracing.ErrorTrace("Study.DrawPointPlot(), 'field' parameter is null.");

				return;
			}
			if (p.PlotRange.IsEmpty || data.Count == 0)
				return;

			var prevstate = p.Graphics.Save();
			try
			{
				using (new DisposableCollection())
				{
					var lastitem = data.GetLastItem();
					var xoffset = (int)Math.Round(offset * p.TimeScale.IntervalSize, 0);
					if (p.IsBuffered)
					{
						foreach (IDataSourceValue dp in data.GetPointsBetween(p.PlotRange))
						{
							// The last item is skipped here by reference, unlike the time
							// comparison in the line plot; the unbuffered pass draws it.
							if (dp == lastitem)
								break;
							var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(dp.Time), 0) + xoffset;
							var val1 = field.GetFieldValue(dp);
							if (val1 != null)
							{
								var val2 = Convert.ToDouble(val1);
								var ypos = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
								DrawPoint(study, p, pointstyle, pointsz, new PointF(xpos, ypos), borderpen, fillbrush);
							}
						}
					}
					else
					{
						// A zero-length range at the last item's time tests whether that point
						// lies inside the plot range.
						var itemp = new TimeRange(lastitem.Time, lastitem.Time);
						if (p.PlotRange.Intersects(itemp))
						{
							var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(lastitem.Time), 0) + xoffset;
							var val1 = field.GetFieldValue(lastitem);
							if (val1 != null)
							{
								var val2 = Convert.ToDouble(val1);
								var ypos = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
								DrawPoint(study, p, pointstyle, pointsz, new PointF(xpos, ypos), borderpen, fillbrush);
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("Study.DrawPointPlot(), Render error. {0}", ex);
			}
			finally
			{
				p.Graphics.Restore(prevstate);
			}
		}

		/// <summary>
		/// Draws a dot onto the plotting area, and registers the point's area as object region, which can be retrieved using the m_ObjectRegions list. For details see remarks.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="pointstyle">The appearance of the individual points drawn.</param>
		/// <param name="pointsz">The size, in pixels, of the point to be drawn.</param>
		/// <param name="pos">The (pixel) position of the point to be drawn.</param>
		/// <param name="borderpen">A pen object to be used for drawing point shape outlines. The pen is derived from the containing objects foreground color.</param>
		/// <param name="fillbrush">A brush object to be used for point shape interior filling. The fill parameter takes active effect only on closed shape point styles (i.e. circle, triangle and square). The brush is derived from the object's background color.</param>
		public static void DrawPoint(this IStudy study, PaintArgs p, PointStyle pointstyle, float pointsz, PointF pos, Pen borderpen, Brush fillbrush)
		{
			using (var disposer = new DisposableCollection())
			{
				switch (pointstyle)
				{
					// Closed circles
					case PointStyle.Circle:
					case PointStyle.OpenCircle:
						// The shape is placed so the point sits at its middle; e.g. size 7 gives
						// radius 3 and covers pos-3 to pos+3.
						var radius = (float)Math.Ceiling((pointsz - 1f) / 2f);
						if (pointstyle == PointStyle.Circle)
							p.Graphics.FillEllipse(fillbrush, (float)(pos.X - radius), (float)(pos.Y - radius), pointsz, pointsz);
						p.Graphics.DrawEllipse(borderpen, (float)(pos.X - radius), (float)(pos.Y - radius), pointsz, pointsz);
						study.RegisterObjectRegion(new RectFRegion(pos.X - radius, pos.Y - radius, pointsz, pointsz));
						break;
					// Closed squares
					case PointStyle.Square:
					case PointStyle.OpenSquare:
						var sz2 = (float)Math.Ceiling((pointsz - 1f) / 2f);
						if (pointstyle == PointStyle.Square)
							p.Graphics.FillRectangle(fillbrush, (float)(pos.X - sz2), (float)(pos.Y - sz2), pointsz, pointsz);
						p.Graphics.DrawRectangle(borderpen, (float)(pos.X - sz2), (float)(pos.Y - sz2), pointsz, pointsz);
						study.RegisterObjectRegion(new RectFRegion(pos.X - sz2, pos.Y - sz2, pointsz, pointsz));
						break;
					// Triangles
					case PointStyle.Triangle:
					case PointStyle.OpenTriangle:
						// The triangle spans only 2*szx wide, while its registered region uses the
						// full pointsz.
						var szx = (float)Math.Ceiling((pointsz - 1f) / 2f);
						var path = new GraphicsPath();
						disposer.Add(path);
						path.AddLine(pos.X - szx, pos.Y + szx, pos.X, pos.Y - szx);
						path.AddLine(pos.X, pos.Y - szx, pos.X + szx, pos.Y + szx);
						path.CloseFigure();
						if (pointstyle == PointStyle.Triangle)
							p.Graphics.FillPath(fillbrush, path);
						p.Graphics.DrawPath(borderpen, path);
						study.RegisterObjectRegion(new RectFRegion(pos.X - szx, pos.Y - szx, pointsz, pointsz));
						break;
					// Arrows, some kind of.
					case PointStyle.UpArrow:
					case PointStyle.DownArrow:
					case PointStyle.LeftArrow:
					case PointStyle.RightArrow:
						var prevstate = p.Graphics.Save();
						try
						{
							p.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
							var r = pointsz / 2;
							var path2 = new GraphicsPath();
							disposer.Add(path2);
							path2.StartFigure();
							// The arrow is built pointing up-screen with its tip at the origin:
							// the head goes from 0 to r in y, then a shaft a third of the size
							// wide.
							path2.AddLine(0, 0, r, r);
							path2.AddLine(r, r, -r, r);
							path2.CloseFigure();
							var rw = pointsz / 3;
							path2.AddRectangle(new RectangleF(-rw / 2, r, rw, pointsz - r));
							var ma = new Matrix();
							ma.Translate(pos.X, pos.Y);
							// UpArrow is left unrotated, so the head points downward on screen (y
							// grows down) and DownArrow's 180 degrees turns it upward.
							switch (pointstyle)
							{
								case PointStyle.DownArrow:
									ma.Rotate(180f);
									break;

								case PointStyle.LeftArrow:
									ma.Rotate(90f);
									break;

								case PointStyle.RightArrow:
									ma.Rotate(-90f);
									break;
							}

							path2.Transform(ma);
							var bgcolor = borderpen.Color;
							var lum = bgcolor.GetBrightness();
							// The outline is set apart from the border color: pure black becomes
							// dark gray, and any other color moves 0.35 in brightness toward the
							// middle.
							if (lum == 0)
								bgcolor = Color.DarkGray;
							else if (lum >= 0.5)
								bgcolor = bgcolor.SetBrightness(lum - 0.35);
							else
								bgcolor = bgcolor.SetBrightness(lum + 0.35);
							// This replaces only the local parameter; the caller's pen is not
							// changed.
							borderpen = new Pen(bgcolor);
							p.Graphics.DrawPath(borderpen, path2);
							p.Graphics.FillPath(fillbrush, path2);
						}
						catch (Exception ex)
						{
							Tracing.ErrorTrace("Study.DrawPoint(), Render error drawing arrow: {0}", ex);
						}
						finally
						{
							p.Graphics.Restore(prevstate);
						}
						break;
				}
			}
		}

		/// <summary>
		/// Draws a step line plot based on a data source and a date field. Line color is determined by the foreground property.
		/// Line object regions are registered for individual line items.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="linepen">A pen object to be used for line drawing.</param>
		/// <param name="data">The time series object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as plot data, e.g. DataField.YVALUE to plot a step line using 'YValue' items.</param>
		/// <param name="extendto">Defines a time to extend the last item to. Set this value to DateTime.MinValue to have the last item be excluded from the line.</param>
		public static void DrawStepPlot(this IStudy study, PaintArgs p, Pen linepen, IDataSource data, DataField field, DateTime extendto = default(DateTime))
		{
			if (field == null)
			{
				Tracing.ErrorTrace("Study.DrawStepPlot(), 'field' parameter is null.");
				return;
			}
			if (data == null || data.Count == 0)
				return;
			var ivs = p.TimeScale.IntervalSize;
			// Steps change at the midpoint between items; e.g. a 10 px interval puts each riser 5
			// px left of the item.
			float halfw = ivs / 2.0f;
			using (new DisposableCollection())
			{
				if (p.IsBuffered)
				{
					IDataSourceValue dp1 = null;
					IDataSourceValue lastitem = data.GetLastItem();
					DateTime lasttm = DateTime.MinValue;
					foreach (IDataSourceValue dp2 in data.GetPointsBetween(p.PlotRange))
					{
						// The last item is left to the unbuffered pass, which draws its riser and
						// its tread.
						if (dp2.Time == lastitem.Time)
							break;
						lasttm = dp2.Time;
						if (dp1 != null)
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var val1 = field.GetFieldValue(dp1);
							var val2 = field.GetFieldValue(dp2);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition((double)val1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition((double)val2), 0);
							// Riser at the boundary between the previous item and this one, from
							// the old level to the new level.
							p.Graphics.DrawLine(linepen, pos2x - halfw, pos1y, pos2x - halfw, pos2y);
							study.RegisterObjectRegion(new LineFRegion(pos2x - halfw, pos1y, pos2x - halfw, pos2y));
						}
						// The tread runs to the next item's boundary; the final item, which has no
						// next item, gets a tread one interval wide.
						var dp3 = data.GetNextItem(dp2.Time);
						if (dp3 != null)
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp3.Time), 0);
							var val1 = field.GetFieldValue(dp2);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition((double)val1), 0);
							p.Graphics.DrawLine(linepen, pos1x - halfw, pos1y, pos2x - halfw, pos1y);
							study.RegisterObjectRegion(new LineFRegion(pos1x - halfw, pos1y, pos2x - halfw, pos1y));
						}
						else
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var val1 = field.GetFieldValue(dp2);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition((double)val1), 0);
							p.Graphics.DrawLine(linepen, pos1x - halfw, pos1y, pos1x + halfw, pos1y);
							study.RegisterObjectRegion(new LineFRegion(pos1x - halfw, pos1y, pos1x + halfw, pos1y));
						}

						dp1 = dp2;
					}
				}
				else
				{
					var itemp1 = data.GetLastItem();
					var itemp2 = data.GetPreceedingItem(itemp1.Time);
					if (itemp2 != null)
					{
						var itemprangep2p1 = new TimeRange(itemp2.Time, itemp1.Time);
						if (p.PlotRange.Intersects(itemprangep2p1))
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp2.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0);
							var val1 = field.GetFieldValue(itemp2);
							var val2 = field.GetFieldValue(itemp1);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition((double)val1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition((double)val2), 0);
							p.Graphics.DrawLine(linepen, pos2x - halfw, pos1y, pos2x - halfw, pos2y);
							study.RegisterObjectRegion(new LineFRegion(pos2x - halfw, pos1y, pos2x - halfw, pos2y));
						}
					}
					// The last tread is drawn out to extendto when extendto is later than the last
					// item; otherwise it is one interval wide.
					if (extendto > itemp1.Time)
					{
						var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0);
						var pos3x = (int)Math.Round(p.TimeScale.GetTimePosition(extendto), 0);
						var val2 = (double)field.GetFieldValue(itemp1);
						var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
						p.Graphics.DrawLine(linepen, pos2x - halfw, pos2y, pos3x + halfw, pos2y);
						study.RegisterObjectRegion(new LineFRegion(pos2x - halfw, pos2y, pos3x + halfw, pos2y));
					}
					else
					{
						var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0);
						var val2 = (double)field.GetFieldValue(itemp1);
						var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
						p.Graphics.DrawLine(linepen, pos2x - halfw, pos2y, pos2x + halfw, pos2y);
						study.RegisterObjectRegion(new LineFRegion(pos2x - halfw, pos2y, pos2x + halfw, pos2y));
					}
				}
			}
		}

		/// <summary>
		/// Draws a band plot from a data source based on a date field. Line color is determined by the foreground property.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="linepen">A pen object to be used for the main line drawing.</param>
		/// <param name="bandpen">A pen object to be used for the band line drawing.</param>
		/// <param name="data">The time series object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as band plot data, e.g. DataField.YVALUE to plot a band plot using 'YValue' items.</param>
		/// <param name="bandfield">Specifies which item in the object's value item should be used as plot data, e.g. DataField.YVALUE to plot a band plot using 'YValue' items.</param>
		/// <param name="bandmultiplier">Defines how many times the corresponding bandfield value (e.g. standard deviation) to apply above and below the center data field, e.g. 2 will plot plus and minus 2 standard deviations (YStdDev) above and below the center band "field" values.</param>
		public static void DrawBandPlot(this IStudy study, PaintArgs p, Pen linepen, Pen bandpen, IDataSource data, DataField field, DataField bandfield, double bandmultiplier)
		{
			if (data == null || data.Count < 2)
				return;

			using (new DisposableCollection())
			{
				if (p.IsBuffered)
				{
					IDataSourceValue dp1 = null;
					IDataSourceValue lastitem = data.GetLastItem();
					foreach (IDataSourceValue dp2 in data.GetPointsBetween(p.PlotRange))
					{
						if (dp2.Time == lastitem.Time)
							break;
						if (dp1 == null)
						{
							dp1 = dp2;
						}
						else
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);

							// Both fields are cast straight to double, so a null value in either
							// field throws here.
							var valx1 = (double)field.GetFieldValue(dp1);
							var valx2 = (double)field.GetFieldValue(dp2);
							var way = (double)bandfield.GetFieldValue(dp1);
							var wey = (double)bandfield.GetFieldValue(dp2);

							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(valx1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(valx2), 0);
							// Upper band = center + multiplier * band value; e.g. 100 + 2 * 1.5 =
							// 103, and the lower band is 97.
							var pos3y = (int)Math.Round(p.ValueScale.ValuePosition(valx1 + bandmultiplier * way), 0);
							var pos4y = (int)Math.Round(p.ValueScale.ValuePosition(valx2 + bandmultiplier * wey), 0);
							var pos5y = (int)Math.Round(p.ValueScale.ValuePosition(valx1 - bandmultiplier * way), 0);
							var pos6y = (int)Math.Round(p.ValueScale.ValuePosition(valx2 - bandmultiplier * wey), 0);

							p.Graphics.DrawLine(linepen, pos1x, pos1y, pos2x, pos2y);
							study.RegisterObjectRegion(new LineRegion(pos1x, pos1y, pos2x, pos2y));
							p.Graphics.DrawLine(bandpen, pos1x, pos3y, pos2x, pos4y);
							study.RegisterObjectRegion(new LineRegion(pos1x, pos3y, pos2x, pos4y));
							p.Graphics.DrawLine(bandpen, pos1x, pos5y, pos2x, pos6y);
							study.RegisterObjectRegion(new LineRegion(pos1x, pos5y, pos2x, pos6y));

							dp1 = dp2;
						}
					}
				}
				else
				{
					var itemp1 = data.GetLastItem();
					var itemp2 = data.GetPreceedingItem(itemp1.Time);
					if (itemp2 != null)
					{
						var itemprangep2p1 = new TimeRange(itemp2.Time, itemp1.Time);
						if (p.PlotRange.Intersects(itemprangep2p1))
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp2.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0);

							var valx1 = (double)field.GetFieldValue(itemp2);
							var valx2 = (double)field.GetFieldValue(itemp1);
							var way = (double)bandfield.GetFieldValue(itemp2);
							var wey = (double)bandfield.GetFieldValue(itemp1);

							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(valx1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(valx2), 0);
							var pos3y = (int)Math.Round(p.ValueScale.ValuePosition(valx1 + bandmultiplier * way), 0);
							var pos4y = (int)Math.Round(p.ValueScale.ValuePosition(valx2 + bandmultiplier * wey), 0);
							var pos5y = (int)Math.Round(p.ValueScale.ValuePosition(valx1 - bandmultiplier * way), 0);
							var pos6y = (int)Math.Round(p.ValueScale.ValuePosition(valx2 - bandmultiplier * wey), 0);

							p.Graphics.DrawLine(linepen, pos1x, pos1y, pos2x, pos2y);
							study.RegisterObjectRegion(new LineRegion(pos1x, pos1y, pos2x, pos2y));
							p.Graphics.DrawLine(bandpen, pos1x, pos3y, pos2x, pos4y);
							study.RegisterObjectRegion(new LineRegion(pos1x, pos3y, pos2x, pos4y));
							p.Graphics.DrawLine(bandpen, pos1x, pos5y, pos2x, pos6y);
							study.RegisterObjectRegion(new LineRegion(pos1x, pos5y, pos2x, pos6y));
						}
					}
					// Plot bands to last bar
					if (!study.BarInterval.Equals(p.ChartInterval) && (p.LastBarTime > itemp1.Time))
					{
						var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0);
						var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(p.LastBarTime), 0);
						var val2 = (double)field.GetFieldValue(itemp1);
						var bw2 = (double)bandfield.GetFieldValue(itemp1);
						var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
						var pos3y = (int)Math.Round(p.ValueScale.ValuePosition(val2 + bandmultiplier * bw2), 0);
						var pos4y = (int)Math.Round(p.ValueScale.ValuePosition(val2 - bandmultiplier * bw2), 0);
						p.Graphics.DrawLine(linepen, pos1x, pos2y, pos2x, pos2y);
						study.RegisterObjectRegion(new LineRegion(pos1x, pos2y, pos2x, pos2y));
						p.Graphics.DrawLine(bandpen, pos1x, pos3y, pos2x, pos3y);
						study.RegisterObjectRegion(new LineRegion(pos1x, pos3y, pos2x, pos3y));
						p.Graphics.DrawLine(bandpen, pos1x, pos4y, pos2x, pos4y);
						study.RegisterObjectRegion(new LineRegion(pos1x, pos4y, pos2x, pos4y));
					}
				}
			}
		}

		/// <summary>
		/// Draws an area plot bipolar based on a data source and a date field. Plot colors depend on values being above or below zero.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="buypen">The pen, resp. paintbrush, to be used for values above zero.</param>
		/// <param name="sellpen">The pen, resp. paintbrush, to be used for values below zero.</param>
		/// <param name="data">The time series object of which value data should be plotted using the line.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as bipolar area plot data, e.g. DataField.YVALUE to plot a bipolar area plot using 'YValue' items.</param>
		public static void DrawAreaPlot(this IStudy study, PaintArgs p, Pen buypen, Pen sellpen, Brush buybrush, Brush sellbrush, IDataSource data, DataField field)
		{
			if (data == null || data.Count < 2)
				return;

			using (var disposer = new DisposableCollection())
			{
				// The baseline is the y pixel of value 0; fills hang from it and the zero line is
				// drawn on it.
				var baseline = (int)Math.Round(p.ValueScale.ValuePosition(0.0), 0);

				IDataSourceValue dp1 = null;
				IDataSourceValue lastitem = data.GetLastItem();
				GraphicsPath path = new GraphicsPath(FillMode.Winding);
				disposer.Add(path);
				var drawPen = buypen;
				var drawBrush = buybrush;
				var pointList = new List<IDataSourceValue>();
				if (p.IsBuffered)
				{
					foreach (IDataSourceValue dp2 in data.GetPointsBetween(p.PlotRange))
					{
						if (dp2.Time == lastitem.Time)
							break;
						pointList.Add(dp2);
					}
				}
				else
				{
					// Unbuffered, only the preceding item and the last item form the list; dp1 is
					// reset so the loop below starts fresh.
					dp1 = data.GetPreceedingItem(lastitem.Time);
					if (dp1 != null)
					{
						pointList.Add(dp1);
						dp1 = null;
						pointList.Add(lastitem);
					}
				}

				foreach (IDataSourceValue dp2 in pointList)
				{
					if (dp1 == null)
					{
						dp1 = dp2;
						var val2 = (double)field.GetFieldValue(dp2);
						// A value of exactly 0 counts as buy (the positive side).
						if (val2 >= 0)
							drawBrush = buybrush;
						else
							drawBrush = sellbrush;
						// Start the rain path
						var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
						var ypos = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
						path.AddLine(xpos, baseline, xpos, ypos);
					}
					else
					{
						var val1 = (double)field.GetFieldValue(dp1);
						var val2 = (double)field.GetFieldValue(dp2);
						// On a sign change the fill is split where the segment crosses the
						// baseline, so each side gets its own brush.
						if ((val1 >= 0 && val2 < 0) || (val1 < 0 && val2 >= 0))
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(val1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
							// Finish the last rain path with a tail
							var ip = Geometry.LineIntersect(new Point(pos1x, pos1y), new Point(pos2x, pos2y), new Point(pos1x, baseline), new Point(pos2x, baseline));
							if (ip != Point.Empty)
								path.AddLine(pos1x, pos1y, ip.X, ip.Y);
							else
								path.AddLine(pos1x, pos1y, pos2x, pos2y);
							path.CloseFigure();
							// A path with two points or fewer holds no area and is not filled.
							if (path.PointCount > 2)
								p.Graphics.FillPath(drawBrush, path);
							// Start a new rain path starting at itemp2
							path = new GraphicsPath(FillMode.Winding);
							disposer.Add(path);
							// Start with a top
							if (ip != Point.Empty)
								path.AddLine(ip.X, ip.Y, pos2x, pos2y);
							else
								path.AddLine(pos1x, pos1y, pos2x, pos2y);
							dp1 = dp2;
							if (val2 >= 0)
								drawBrush = buybrush;
							else
								drawBrush = sellbrush;
						}
						else
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(val1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
							path.AddLine(pos1x, pos1y, pos2x, pos2y);
							dp1 = dp2;
						}
					}
				}
				// The last open path is closed by dropping from the last point back to the
				// baseline.
				if (dp1 != null)
				{
					var val2 = (double)field.GetFieldValue(dp1);
					var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
					var ypos = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
					// Finish the last rain path with a tail
					path.AddLine(xpos, ypos, xpos, (int)Math.Round((double)baseline, 0));
					path.CloseFigure();
					if (path.PointCount > 2)
						p.Graphics.FillPath(drawBrush, path);
				}
				// Draw zero line

				var prevstate = p.Graphics.Save();
				try
				{
					p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
					var blackpen = new Pen(Color.Black);
					blackpen.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash;
					disposer.Add(blackpen);
					p.Graphics.DrawLine(blackpen, p.PlotRect.Left, baseline, p.PlotRect.Right, baseline);
				}
				catch (Exception ex)
				{
					Tracing.ErrorTrace("StudyBase.DrawAreaPlot(), Render error. {0}", ex);
				}
				finally
				{
					p.Graphics.Restore(prevstate);
				}

				// Draw the line
				dp1 = null;
				foreach (IDataSourceValue dp2 in pointList)
				{
					var val2 = (double)field.GetFieldValue(dp2);
					// The line is drawn in a second pass so it lies on top of the filled areas.
					var val1 = dp1 != null ? (double)field.GetFieldValue(dp1) : 0;
					if (dp1 == null)
					{
						dp1 = dp2;
						if (val2 >= 0)
							drawPen = buypen;
						else
							drawPen = sellpen;
					}
					else
					{
						if ((val1 >= 0 && val2 < 0) || (val1 < 0 && val2 >= 0))
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(val1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
							var ip = Geometry.LineIntersect(new Point(pos1x, pos1y), new Point(pos2x, pos2y), new Point(pos1x, baseline), new Point(pos2x, baseline));
							if (ip != Point.Empty)
								p.Graphics.DrawLine(drawPen, pos1x, pos1y, ip.X, ip.Y);
							else
								p.Graphics.DrawLine(drawPen, pos1x, pos1y, pos2x, pos2y);
							if (val2 >= 0)
								drawPen = buypen;
							else
								drawPen = sellpen;
							// The part after the crossing uses the pen for the new sign; when no
							// intersection is found the whole segment was already drawn with the
							// old pen.
							if (ip != Point.Empty)
								p.Graphics.DrawLine(drawPen, ip.X, ip.Y, pos2x, pos2y);
							dp1 = dp2;
						}
						else
						{
							var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(val1), 0);
							var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
							p.Graphics.DrawLine(drawPen, pos1x, pos1y, pos2x, pos2y);
							dp1 = dp2;
						}
					}
				}
			}
		}

		/// <summary>
		/// Draws a histogram plot based on a data source and a date field. Histogram item colors depend on item values. Histogram style is determined by (background) bar items. Border and interior colors are determined by the foreground and background properties respectively.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="histopen">The pen, resp. paintbrush, to be used for histogram lines (margins).</param>
		/// <param name="histobrush">The paintbrush to be used for bar interiors.</param>
		/// <param name="data">The time series object of which value data should be plotted using the histogram.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as histogram plot data, e.g. DataField.YVALUE to plot a bipolar area plot using 'YValue' items.</param>
		public static void DrawHistogramPlot(this IStudy study, PaintArgs p, Pen histopen, Brush histobrush, IDataSource data, DataField field)
		{
			DrawHistogramPlot(study, p, histopen, histobrush, data, field, 1f);
		}

		/// <summary>
		/// Draws a histogram plot based on a data source and a date field. Histogram item colors depend on item values. Histogram style is determined by (background) bar items. Border and interior colors are determined by the foreground and background properties respectively.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="histopen">The pen, resp. paintbrush, to be used for histogram lines (margins).</param>
		/// <param name="histobrush">The paintbrush to be used for bar interiors.</param>
		/// <param name="data">The time series object of which value data should be plotted using the histogram.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as histogram plot data, e.g. DataField.YVALUE to plot a bipolar area plot using 'YValue' items.</param>
		/// <param name="barw"></param>
		public static void DrawHistogramPlot(this IStudy study, PaintArgs p, Pen histopen, Brush histobrush, IDataSource data, DataField field, float barw)
		{
			DrawHistogramPlot<IDataPoint>(study, p, (dp, gc) => histopen, (dp, gc) => histobrush, data, field, barw);
		}

		/// <summary>
		/// Draws a histogram plot based on a data source and a date field. Histogram item colors depend on item values. Histogram style is determined by (background) bar items. Border and interior colors are determined by the foreground and background properties respectively.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="getPen">This function provides the appropriate pen for the data point of type <typeparamref name="T" />.</param>
		/// <param name="getBrush">This function provides the appropriate brush for the data point of type <typeparamref name="T" />.</param>
		/// <param name="data">The time series object of which value data should be plotted using the histogram.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as histogram plot data, e.g. DataField.YVALUE to plot a bipolar area plot using 'YValue' items.</param>
		/// <param name="barw"></param>
		public static void DrawHistogramPlot<T>(this IStudy study, PaintArgs p, Func<T, GraphicsCache, Pen> getPen, Func<T, GraphicsCache, Brush> getBrush, IDataSource data, DataField field, float barw)
		{
			if (data == null || data.Count < 1)
				return;

			var prevstate = p.Graphics.Save();
			try
			{
				p.Graphics.SmoothingMode = SmoothingMode.None;

				using (new DisposableCollection())
				{
					// The width is rounded up to an odd pixel count so a bar centers on its item,
					// then scaled by barw; e.g. interval 7.2 gives 8, then 9, and half width gives
					// 4.5.
					var histw = (float)Math.Ceiling(p.TimeScale.IntervalSize);
					histw += (histw % 2) == 0 ? 1 : 0;
					histw = histw * barw;
					float halfw = (histw - 1f) / 2f;
					if (p.IsBuffered)
					{
						IDataSourceValue dp1 = null;
						IDataSourceValue lastitem = data.GetLastItem();
						foreach (IDataSourceValue dp2 in data.GetPointsBetween(p.PlotRange))
						{
							// The first visible item seeds dp1 and gets its bar like the rest; the
							// last item is left to the unbuffered pass.
							if (dp2.Time == lastitem.Time)
								break;
							if (dp1 == null)
							{
								dp1 = dp2;
							}

							float xtmp1 = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							float xpos = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
							var val2 = field.GetFieldValue(dp2);
							if (val2 != null)
							{
								// Each data item is cast to T, so every item must be a T or an
								// InvalidCastException is thrown.
								Pen pen = getPen((T)dp2, p.GC);
								Brush brush = getBrush((T)dp2, p.GC);
								var pval2 = (double)val2;
								// Bars grow from zero: for positive values the top is the value
								// and the bottom is zero, and the reverse for negative ones.
								var ypos = (int)Math.Round(p.ValueScale.ValuePosition(pval2 >= 0 ? pval2 : 0), 0);
								var ypos2 = (int)Math.Round(p.ValueScale.ValuePosition(pval2 >= 0 ? 0 : pval2), 0);
								// Bars narrower than 2 px become one vertical line; bars 3 px or
								// wider also get side and end outlines.
								if (histw >= 2)
								{
									var x1 = (int)Math.Round(xpos - halfw, 0);
									var x2 = (int)Math.Round(xpos + halfw, 0);
									var y1 = ypos;
									var y2 = ypos2;
									p.Graphics.FillRectangle(brush, x1, y1, x2 - x1, y2 - y1);
									if (histw >= 3)
									{
										p.Graphics.DrawLine(pen, x1, y1, x1, y2);
										p.Graphics.DrawLine(pen, x2, y1, x2, y2);
										// Only the end away from zero gets an outline; the edge on
										// the zero line is left open.
										p.Graphics.DrawLine(pen, x1, pval2 >= 0 ? y1 : y2, x2, pval2 >= 0 ? y1 : y2);
									}
								}
								else
								{
									p.Graphics.DrawLine(pen, xpos, ypos, xpos, ypos2);
								}
							}

							dp1 = dp2;
						}
					}
					else
					{
						var itemp1 = data.GetLastItem();
						var itemp2 = data.GetPreceedingItem(itemp1.Time);
						if (itemp2 != null)
						{
							var itemprangep2p1 = new TimeRange(itemp2.Time, itemp1.Time);
							if (p.PlotRange.Intersects(itemprangep2p1))
							{
								float xtmp1 = (int)Math.Round(p.TimeScale.GetTimePosition(itemp2.Time), 0);
								float xpos = (int)Math.Round(p.TimeScale.GetTimePosition(itemp1.Time), 0);
								var values = field.GetFieldValue(itemp1);
								if (values != null)
								{
									Pen pen = getPen((T)itemp1, p.GC);
									Brush brush = getBrush((T)itemp1, p.GC);
									var pval2 = (double)values;
									var ypos = (int)Math.Round(p.ValueScale.ValuePosition(pval2 >= 0 ? pval2 : 0), 0);
									var ypos2 = (int)Math.Round(p.ValueScale.ValuePosition(pval2 >= 0 ? 0 : pval2), 0);
									if (histw >= 2)
									{
										var x1 = (int)Math.Round(xpos - halfw, 0);
										var x2 = (int)Math.Round(xpos + halfw, 0);
										var y1 = ypos;
										var y2 = ypos2;
										p.Graphics.FillRectangle(brush, x1, y1, x2 - x1, y2 - y1);
										if (histw >= 3)
										{
											p.Graphics.DrawLine(pen, x1, y1, x1, y2);
											p.Graphics.DrawLine(pen, x2, y1, x2, y2);
											p.Graphics.DrawLine(pen, x1, pval2 >= 0 ? y1 : y2, x2, pval2 >= 0 ? y1 : y2);
										}
									}
									else
									{
										p.Graphics.DrawLine(pen, xpos, ypos, xpos, ypos2);
									}
								}
							}
						}
					}
				}
			}
			finally
			{
				p.Graphics.Restore(prevstate);
			}
		}

		/// <summary>
		/// Draws a bipolar wave plot based on a data source and a date field. Foreground color defines line drawing. Background color defines the wave's interior areas. Oscillator's center value as well as oscillator's overbought and oversold levels must be provided to the plot routine. Overbought and oversold lines are dashed.
		/// </summary>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="linepen">A pen, or paint brush, to be used for line drawing.</param>
		/// <param name="data">The time series object of which value data should be plotted as a wave.</param>
		/// <param name="field">Specifies which item in the object's value item should be used as wave plot data, e.g. DataField.YVALUE to plot a wave plot using 'YValue' items.</param>
		/// <param name="ovrpen">A pen, or paint brush, to be used for overbought and oversold lines and interior.</param>
		/// <param name="axispen"></param>
		/// <param name="fillbrush">A brush to be used for filling the wave's interior.</param>
		/// <param name="centervalue">The value of the wave's center.</param>
		/// <param name="ovrboughtvalue">The value defining the overbought level of the wave, e.g. 70 for an RSI.</param>
		/// <param name="ovrsoldvalue">The value defining the oversold level of the wave, e.g. 30 for an RSI.</param>
		public static void DrawWavePlot(this IStudy study, PaintArgs p, Pen linepen, Pen ovrpen, Pen axispen, Brush fillbrush, IDataSource data, DataField field, double centervalue, double ovrboughtvalue, double ovrsoldvalue)
		{
			if (data == null || data.Count < 2)
				return;

			var prevstate = p.Graphics.Save();
			try
			{
				using (new DisposableCollection())
				{
					IDataSourceValue dp1 = null;
					IDataSourceValue lastitem = data.GetLastItem();
					var pointList = new List<IDataSourceValue>();
					if (p.IsBuffered)
					{
						foreach (IDataSourceValue dp2 in data.GetPointsBetween(p.PlotRange))
						{
							// Here the last item is dropped wherever it shows up, while the rest
							// of the loop keeps going.
							if (dp2 != lastitem)
								pointList.Add(dp2);
						}
					}
					else
					{
						dp1 = data.GetPreceedingItem(lastitem.Time);
						if (dp1 != null)
						{
							pointList.Add(dp1);
							dp1 = null;
							pointList.Add(lastitem);
						}
					}

					// Draw ovrsold / ovrbought
					var centery = (int)Math.Round(p.ValueScale.ValuePosition(centervalue), 0);
					var ovrboughty = (int)Math.Round(p.ValueScale.ValuePosition(ovrboughtvalue), 0);
					var ovrsoldy = (int)Math.Round(p.ValueScale.ValuePosition(ovrsoldvalue), 0);

					var prevstate2 = p.Graphics.Save();
					try
					{
						p.Graphics.SetClip(p.PlotRect, CombineMode.Replace);
						// The band between the overbought and oversold levels is clipped out, so
						// the fill only shows past those levels; this needs ovrsoldy >=
						// ovrboughty.
						p.Graphics.SetClip(new Rectangle((int)p.PlotRect.Left, ovrboughty, (int)p.PlotRect.Width, ovrsoldy - ovrboughty), CombineMode.Exclude);
						var path = new GraphicsPath(FillMode.Winding);
						foreach (IDataSourceValue dp2 in pointList)
						{
							var val2 = (double)field.GetFieldValue(dp2);
							if (dp1 == null)
							{
								dp1 = dp2;
								// Draw the rain
								var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
								var ypos = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);

								// The wave area starts and ends on the center line, so the fill
								// hangs from the center value.
								path.AddLine(xpos, (int)Math.Round((double)centery, 0), xpos, ypos);
							}
							else
							{
								// Get value
								var val1 = dp1 != null ? (double)field.GetFieldValue(dp1) : 0;
								// Draw the rain
								var pos1x = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
								var pos2x = (int)Math.Round(p.TimeScale.GetTimePosition(dp2.Time), 0);
								var pos1y = (int)Math.Round(p.ValueScale.ValuePosition(val1), 0);
								var pos2y = (int)Math.Round(p.ValueScale.ValuePosition(val2), 0);
								path.AddLine(pos1x, pos1y, pos2x, pos2y);
								dp1 = dp2;
							}
						}
						if (dp1 != null)
						{
							// Get value
							var val1 = dp1 != null ? (double)field.GetFieldValue(dp1) : 0;
							var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(dp1.Time), 0);
							var ypos = (int)Math.Round(p.ValueScale.ValuePosition(val1), 0);
							path.AddLine(xpos, ypos, xpos, (int)Math.Round((double)centery, 0));
							p.Graphics.FillPath(fillbrush, path);
						}
					}
					catch (Exception ex)
					{
						Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Render error. {0}", ex);
					}
					finally
					{
						p.Graphics.Restore(prevstate2);
					}

					var prevstate3 = p.Graphics.Save();
					try
					{
						p.Graphics.SmoothingMode = SmoothingMode.HighSpeed;
						if (ovrpen != null)
						{
							p.Graphics.DrawLine(ovrpen, p.PlotRect.Left, ovrboughty, p.PlotRect.Right, ovrboughty);
							p.Graphics.DrawLine(ovrpen, p.PlotRect.Left, ovrsoldy, p.PlotRect.Right, ovrsoldy);
						}
						if (axispen != null)
							p.Graphics.DrawLine(axispen, p.PlotRect.Left, centery, p.PlotRect.Right, centery);
					}
					catch (Exception ex)
					{
						Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Render error. {0}", ex);
					}
					finally
					{
						p.Graphics.Restore(prevstate3);
					}
					// The wave line is drawn last, over the fill and the level lines.
					DrawLinePlot(study, p, linepen, data, field);
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("StudyBase.DrawWavePlot(), Painting error. {0}", ex.ToString());
			}
			finally
			{
				p.Graphics.Restore(prevstate);
			}
		}

		/// <summary>
		/// Draws a ribbon plot based on two data sources and a date field for each data source. Ribbon area is determined by the foreground property.
		/// </summary>
		/// <param name="study"></param>
		/// <param name="p">Paint arguments (info) regarding paint context and coordinate system.</param>
		/// <param name="lineWidth"></param>
		/// <param name="lineColor"></param>
		/// <param name="altLineColor"></param>
		/// <param name="fillColor"></param>
		/// <param name="altFillColor"></param>
		/// <param name="fillAlpha"> 0 = full transparent, 255 = full opaque </param>
		/// <param name="upperBandDataSource">Top DataSource</param>
		/// <param name="upperBandField">Top DataField</param>
		/// <param name="lowerBandDataSource">Lower DataSource</param>
		/// <param name="lowerBandField">Lower DataField</param>
		/// <param name="offset"></param>
		public static void DrawRibbonPlot(
			this IStudy study,
			PaintArgs p,
			int lineWidth, Color lineColor, Color altLineColor, Color fillColor, Color altFillColor, int fillAlpha, DataProvider.IDataSource upperBandDataSource, DataField upperBandField, IDataSource lowerBandDataSource, DataField lowerBandField, int offset)
		{
			if (upperBandDataSource == null || (upperBandDataSource.Count < 2))
				return;
			var prevstate = p.Graphics.Save();
			try
			{
				using (var disposer = new DisposableCollection())
				{
					// Offset is counted in bars; e.g. offset 2 with an interval size of 7.5 px
					// shifts every point 15 px to the right.
					var xoffset = (int)Math.Round(offset * p.TimeScale.IntervalSize, 0);
					var expandedPlotRange = p.PlotRange;
					var lastItem = upperBandDataSource.GetLastItem();
					// The range is widened to the last item's time so the newest ribbon segment is
					// collected even when it lies past the plot range.
					if (lastItem != null)
						expandedPlotRange = expandedPlotRange.Expanded(lastItem.Time);
					if (offset != 0)
						expandedPlotRange = expandedPlotRange.Expanded(p.TimeScale.GetPlotTimeRange(offset));

					var linePen = p.GC.GetPen(lineColor, lineWidth);
					var altLinePen = p.GC.GetPen(altLineColor, lineWidth);
					var polyBrush = p.GC.GetBrush(Color.FromArgb(fillAlpha, fillColor));
					var altPolyBrush = p.GC.GetBrush(Color.FromArgb(fillAlpha, altFillColor));

					var topList = new List<Point>();
					var bottomList = new List<Point>();
					foreach (IDataSourceValue pointP in upperBandDataSource.GetPointsBetween(expandedPlotRange))
					{
						// The lower band is looked up by the upper band's time, so both sources
						// must hold items at the same times.
						var pointQ = lowerBandDataSource[pointP.Time];
						var dataTop = (double?)upperBandField.GetFieldValue(pointP);
						var dataBottom = (double?)lowerBandField.GetFieldValue(pointQ);
						var xpos = (int)Math.Round(p.TimeScale.GetTimePosition(pointP.Time), 0) + xoffset;

						if ((dataTop != null) && (dataBottom != null))
						{
							var ypos = (int)Math.Round(p.ValueScale.ValuePosition(dataTop.Value), 0, MidpointRounding.AwayFromZero);
							topList.Add(new Point(xpos, ypos));
						}

						if ((dataTop != null) && (dataBottom != null))
						{
							var ypos = (int)Math.Round(p.ValueScale.ValuePosition(dataBottom.Value), 0, MidpointRounding.AwayFromZero);
							bottomList.Add(new Point(xpos, ypos));
						}
					}

					// Top and bottom lists grow in step (both only when both values are present),
					// so each top point pairs with the bottom point at the same index and time.
					var ribbon = new HRibbon(topList.ToArray(), bottomList.ToArray());
					var polygons = ribbon.Polygons;

					// polygons to draw
					int iStart = 0;
					// With no polygons iEnd is -1 (or -2 after the buffered decrement), so the
					// loop below runs zero times.
					int iEnd = polygons.Count - 1;

					// When buffered, the last polygon is left out because it can still change with
					// the latest item; the unbuffered pass redraws it on top of the buffer.
					if (p.IsBuffered)
					{
						// keep one polygon in the buffer
						// set again if the buffer fits
						iEnd--;
					}
					else
					{
						// last polygon might be shifted so
						// it must drawn
						iStart = Math.Max(0, iEnd - 1);
					}

					// draw all polygons
					for (int i = iStart; i <= iEnd; i++)
					{
						var hPol = polygons[i];
						// Polygons outside the plot rectangle are not filled.
						if (Rectangle.Round(p.PlotRect).IntersectsWith(hPol.Bounds))
						{
							var polyPath = new GraphicsPath();
							disposer.Add(polyPath);

							polyPath.FillMode = FillMode.Winding;
							polyPath.AddPolygon(hPol.GetPolygonPoints());
							// Polygons flagged IsAlt are filled with polyBrush and the others with
							// altPolyBrush.
							p.Graphics.FillPath(hPol.IsAlt ? polyBrush : altPolyBrush, polyPath);
						}
					}
				}
			}
			catch (Exception ex)
			{
				Tracing.ErrorTrace("StudyBase.DrawRibbonPlot(), Render error: {0}", ex);
			}
			finally
			{
				p.Graphics.Restore(prevstate);
			}
		}

		#endregion
	}
}
