/*
 * Paints a value axis of the 3D chart: a depth-shifted band along one edge, then major tick marks
 * and formatted labels at the scale's major values. Paint takes the bounding rectangle, position
 * and options from the base class, uses the scale to map values to pixels, and uses Offsets (a new
 * Offsets3D by default) for the depth shift. It skips labels so they do not overlap, and writes
 * the pixel positions of the labelled majors back to the scale. Drawing errors are traced rather
 * than rethrown, and the Graphics state is restored in every case.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Util;

namespace DALLEDEX.T4Chart.ComparativeChart.Chart
{
	/// <summary>
	/// Value axis of the 3D chart, drawn with a depth offset.
	/// </summary>
	class ValueAxis3D : ValueAxis
	{		
		#region Member vars
		
		/// <summary>
		/// Depth shift for the back edge; its TotalOffset is the vector from the front axis edge to
		/// the back one.
		/// </summary>
		private Offsets3D mOffsets = new Offsets3D();
		/// <summary>
		/// Label step: only every n-th major gets a label. Paint recomputes it each time from the
		/// font height and the spacing between majors.
		/// </summary>
		private int mLabelStep = 1;
		/// <summary>
		/// Digits kept when rounding the major and minor index bounds below; at 0 they round to
		/// whole numbers.
		/// </summary>
		private int mDecimals = 0;

		#endregion

		#region Constructor
		
		/// <summary>
		/// Initializes a new instance of the <see cref="ValueAxis3D"/> class.
		/// </summary>
		/// <param name="pos">The axis position: left axis or bottom axis.</param>
		/// <param name="scale">The scale.</param>
		/// <param name="opts">The axis options.</param>
		public ValueAxis3D(ValueAxis.AxisPosition pos, ValueScale scale, ValueAxisOptions opts)
			: base(pos, scale, opts)
		{
		}

		#endregion
		#region Properties
		
		/// <summary>
		/// Gets or sets the offsets used in the 3D axis drawing routine.
		/// </summary>
		public Offsets3D Offsets
		{
			get { return mOffsets; }
			set { mOffsets = value; }
		}

		#endregion
		#region Methods
		
		/// <summary>
		/// Paints the axis.
		/// </summary>
		/// <param name="g">The <see cref="Graphics"/> object where the axis must be painted on.</param>
		/// <param name="props">The chart properties.</param>
		public override void Paint(Graphics g, ChartProperties props)
		{
			ValueAxisOptions axisOptions = mAxisOptions;
			
			// Saved so the finally block can undo any change to the Graphics object, even when
			// drawing throws.
			GraphicsState state = g.Save();

			try
			{
				using (GraphicsCache cache = new GraphicsCache())
				{
					// Text can be written with this brush
					Brush brForeground = cache.CreateBrush(props.ControlForegroundColor);
					// String format for the labels
					StringFormat strFormat = new StringFormat(StringFormat.GenericTypographic);
					strFormat.Trimming = StringTrimming.None;
					// On a left axis, labels must end at their anchor point, so they are aligned
					// Far; every other position starts its labels at the anchor.
					strFormat.Alignment = mPos == ValueAxis.AxisPosition.Left ? StringAlignment.Far : StringAlignment.Near;
					strFormat.LineAlignment = StringAlignment.Center;
					strFormat.FormatFlags |= StringFormatFlags.NoWrap;
					cache.Add(strFormat);
					// Default font
					Font fntComicSans8 = new Font("MS Sans Serif", 8.0f);
					cache.Add(fntComicSans8);
					// Axis pen
					Pen penAxis = cache.CreatePen(props.ControlForegroundColor);

					// Value axis brush
					Brush brAxis = cache.CreateBrush(props.PlotBackgroundColor3D);
					RectangleF br = mBoundingRect;
					// Offset from edge xz or yz plane
					PointF offsetPoint = mOffsets.TotalOffset;

					// Right also counts as a vertical axis; Top and Bottom take the horizontal
					// branch.
					bool yAxis = mPos == ValueAxis.AxisPosition.Left || mPos == ValueAxis.AxisPosition.Right;
					PointF[] pntArr = new PointF[4];

					if (yAxis)
					{
						// Y axis
						pntArr[0] = new PointF(br.Right, br.Top);
						// The band runs from the right edge of the bounding rectangle back by the
						// offset; the extra pixel makes it reach the row below Bottom.
						pntArr[1] = new PointF(br.Right, br.Bottom + 1);
						pntArr[2] = new PointF(br.Right + offsetPoint.X, br.Bottom + 1 + offsetPoint.Y);
						pntArr[3] = new PointF(br.Right + offsetPoint.X, br.Top + offsetPoint.Y);

						g.FillPolygon(brAxis, pntArr);
						g.DrawPolygon(penAxis, pntArr);
					}
					else
					{
						// X axis
						pntArr[0] = new PointF(br.Right, br.Top);
						// For a horizontal axis the band lies along the top edge of the bounding
						// rectangle, shifted by the same offset.
						pntArr[1] = new PointF(br.Left, br.Top);
						pntArr[2] = new PointF(br.Left + offsetPoint.X, br.Top + offsetPoint.Y);
						pntArr[3] = new PointF(br.Right + offsetPoint.X, br.Top + offsetPoint.Y);

						g.FillPolygon(brAxis, pntArr);
						g.DrawPolygon(penAxis, pntArr);
					}
					
					#region Tick size
					
					float majorTick = axisOptions.MajorTickSize;
					float minorTick = axisOptions.MinorTickSize;
					
					// Ticks start from the edge the band sits on: the right edge for a vertical
					// axis, the top edge for a horizontal one.
					float dimSize = yAxis ? br.Right : br.Top;
						
					float[] majorTicks = new float[]{0, 0};
					float[] minorTicks = new float[]{0, 0};
					
					switch (axisOptions.MajorTickPosition)
					{
						// Outside goes leftward (minus) on a vertical axis and downward (plus) on
						// a horizontal one; Inside is the mirror. Example: edge 50, tick 4,
						// vertical Outside gives 50 and 46.
						case ValueAxisOptions.TickPosition.Outside:
						
							majorTicks[0] = dimSize;
							majorTicks[1] = yAxis ? dimSize - majorTick : dimSize + majorTick;
							break;
						
						case ValueAxisOptions.TickPosition.Inside:
							
							majorTicks[0] = yAxis ? dimSize + majorTick : dimSize - majorTick;
							majorTicks[1] = dimSize;
							break;
						
						case ValueAxisOptions.TickPosition.Cross:
							
							// Cross centres the tick on the edge, with one extra pixel on one
							// side; tick 4 at edge 50 on a vertical axis gives 53 and 48.
							majorTicks[0] = yAxis ? dimSize + majorTick / 2 + 1 : dimSize - majorTick / 2;
							majorTicks[1] = yAxis ? dimSize - majorTick / 2 : dimSize + majorTick / 2 + 1;
							break;
						
						case ValueAxisOptions.TickPosition.None:
							
							majorTicks[0] = dimSize;
							majorTicks[1] = dimSize;
							break;
					}
					
					// None has no case here, so the minor pair keeps its initial zeros.
					switch (axisOptions.MinorTickPosition)
					{
						case ValueAxisOptions.TickPosition.Outside:
						
							minorTicks[0] = dimSize;
							minorTicks[1] = yAxis ? dimSize - minorTick : dimSize + minorTick;
							break;
						
						case ValueAxisOptions.TickPosition.Inside:
							
							minorTicks[0] = yAxis ? dimSize + minorTick : dimSize - minorTick;
							minorTicks[1] = dimSize;
							break;
						
						case ValueAxisOptions.TickPosition.Cross:
							
							minorTicks[0] = dimSize + minorTick / 2 + 1;
							minorTicks[1] = dimSize - minorTick / 2;
							break;
					}
	
					#endregion
					
					Pen penTicks = penAxis;
					
					// Calculate the label step, skipping labels so they don't overlap
					double plotSize = Math.Abs(mBoundingRect.Bottom - mBoundingRect.Top); // in pixels
					double majors = Math.Abs(mScale.ScaleRange.End - mScale.ScaleRange.Start); // n majors
					// Pixels between two majors: rectangle height divided by the range span, times
					// the major unit. Example: height 200, range 0..100, unit 10 gives 20 px.
					double step2 = plotSize / majors * mScale.ScaleMajorUnit;
					// Majors per label: font height plus 8 px, divided by the major spacing and
					// rounded up. A 13 px font with 20 px spacing gives ceil(21/20) = 2, so every
					// second major is labelled. If the span is zero, the spacing is infinite and
					// ticks is 0, so the modulo below throws and control goes to the catch.
					int ticks = (int)Math.Ceiling((fntComicSans8.Height + 8) / step2);
					
					mLabelStep = ticks;
					
					#region Draw majors
					
					List<float> majorTickPositions = new List<float>();
					List<float> minorTickPositions = new List<float>();
					
					// Majors are walked by integer index, so each value is an exact multiple of
					// the major unit; range 0..100 with unit 10 gives indexes 0 to 10.
					int from = (int)Math.Round(mScale.ScaleRange.Start / mScale.ScaleMajorUnit, mDecimals);
					int to = (int)Math.Round(mScale.ScaleRange.End / mScale.ScaleMajorUnit, mDecimals);
					// Example: unit 10 with minor unit 2 gives 5, so 4 minor positions lie between
					// each pair of majors.
					int minorsPerMajor = (int)Math.Round(mScale.ScaleMajorUnit / mScale.ScaleMinorUnit, mDecimals);
					
					for (int i = from; i <= to; ++i)
					{
						double majorValue = i * mScale.ScaleMajorUnit;
						float majorPos = mScale.GetPixelForValue(majorValue);
						
						// Only indexes that are multiples of the step are drawn, so value 0 is
						// always labelled when it is in range; the C# remainder also gives 0 for
						// negative multiples.
						if ((i) % ticks == 0)
						{
							majorTickPositions.Add(majorPos);
							
							if (mPos == ValueAxis.AxisPosition.Left)
							{
								// A left axis gets a 3 px outward stub and a line along the depth
								// offset across the band; its label is anchored 6 px left of the
								// edge.
								g.DrawLine(cache.CreatePen(props.ControlForegroundColor),
									mBoundingRect.Right - 3, majorPos,
									mBoundingRect.Right, majorPos);
								g.DrawLine(cache.CreatePen(props.ControlForegroundColor),
									mBoundingRect.Right, majorPos,
									mBoundingRect.Right + offsetPoint.X, majorPos + offsetPoint.Y);
								
								string s = string.Format(mAxisOptions.LabelFormatSpec, majorValue);
								
								PointF majorLabelPoint = new PointF(mBoundingRect.Right - 6, majorPos);
								g.DrawString(s, fntComicSans8, brForeground, majorLabelPoint, strFormat);
							}
							else
							{
								// All other positions get a 3 px inward stub from the left edge
								// and a label anchored 6 px to its right, with no depth line.
								g.DrawLine(cache.CreatePen(props.ControlForegroundColor),
									mBoundingRect.Left, majorPos,
									mBoundingRect.Left + 3, majorPos);
								
								PointF majorLabelPoint = new PointF(mBoundingRect.Left + 6, majorPos);
								
								string s = string.Format(mAxisOptions.LabelFormatSpec, majorValue);
								g.DrawString(s, fntComicSans8, brForeground, majorLabelPoint, strFormat);
							}
						}
						
						// Minors are collected only between majors, so none fall beyond the last
						// one.
						if (i < to)
						{
							// Collect minors
							for (int j = 1; j < minorsPerMajor; ++j)
							{
								double minorValue = majorValue + j * mScale.ScaleMinorUnit;
								float minorPos = mScale.GetPixelForValue(minorValue);
								
								minorTickPositions.Add(minorPos);
							}
						}
					}
					
					// The scale receives only the positions of labelled majors, not every major.
					mScale.MajorTickPositions = majorTickPositions.ToArray();
					
					#endregion
				}
			}
			catch (Exception ex)
			{
				// Exceptions are logged and swallowed, so Paint always returns normally.
				Tracing.ErrorTrace("ValueAxis3D.Paint(), Render error: {0}", ex);
			}
			finally
			{
				g.Restore(state);
			}
		}

		#endregion
	}
}
