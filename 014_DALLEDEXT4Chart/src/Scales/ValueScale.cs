using System;
using System.Collections;
using System.Linq;
using System.ComponentModel;

using System.Drawing;

using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Types;
using DALLEDEX.T4Chart.Util;
using System.Drawing.Drawing2D;
using DALLEDEX.T4Chart.Format;

namespace DALLEDEX.T4Chart.Scales
{
	#region Class: Scale
	[Configurable("Value Scale", "The value scale for the chart.")]
	internal class ValueScale : IValueScale, IConfigurable, IConfigurable2
	{
		private	Guid							mId;
		private	ChartPanel						mPanel;
		
		private ScaleOptitionalFeatures					mOptionalFeatures 	= ScaleOptitionalFeatures.EnableDecimalsOption;
		private bool									mOptimizeScale		= true;
		private double									mScaleMajorUnit		= 20;
		private double									mScaleMinorUnit		= 10;
		private float[]									mMajorIntervalPositions  = new float[0];
		private float[]									mMinorIntervalPositions = new float[0];

		private Range<float>							mPixelRange			= new Range<float>();
		private Range<double>							mValueRange			= new Range<double>();
		private Range<double>							mScaleRange			= new Range<double>();

		private int										mDecimals 			= 0;

		private ValueScaleOptions						mScaleOptions 		= new ValueScaleOptions();
		
		private IDisplayValueFormatter mLabelFormatter = null; ///custom label formatter

		/// <summary>
		/// Default constructor
		/// </summary>
		public ValueScale(ChartPanel panel, ValueScaleOptions scaleopts)
		{
			mId = Guid.NewGuid();

			mPanel = panel;
			mPixelRange = new Range<float>();
			mValueRange = new Range<double>(0, 100);
			mScaleRange = mValueRange;
			mScaleOptions = scaleopts;

			ComputeScale();
		}
		#region Public Properties

		[PropertyConfig("Decimals", "The number of decimals to display.", 1, MinValue=0.0, MaxValue=8.0)]
		[DefaultValue(0)]
		public int Decimals
		{
			get { return mDecimals; }
			set { mDecimals = value; }
		}

		[PropertyConfig("Optimize Scale", "Optimize Scale", 2)]
		[DefaultValue(true)]
		public bool OptimizeScale
		{
			get { return mOptimizeScale; }
			set { mOptimizeScale = value; }
		}

		[PropertyConfig("Log Scale", "Log Scale", 2)]
		[DefaultValue(false)]
		public bool LogScale
		{
			get { return (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleLogarithmic) != 0; }
			set
			{
				if(value)
				{
					mScaleOptions.BehaviorOptions |= ScaleBehavior.ScaleLogarithmic;
				}
				else
				{
					mScaleOptions.BehaviorOptions &= ~ScaleBehavior.ScaleLogarithmic;
				}
			}
		}

		public ValueScaleOptions ScaleOptions
		{
			get { return mScaleOptions; }
		}

		public ScaleOptitionalFeatures OptionalFeatures
		{
			get { return mOptionalFeatures; }
			set { mOptionalFeatures = value; }
		}

		public IDisplayValueFormatter ScaleLabelFormatter 
		{
			get { return mLabelFormatter; }
			set { mLabelFormatter = value; }
		}

		/// <summary>
		/// Access to the plot range
		/// </summary>
		public Range<float> PlotRange
		{
			get 
			{
				// unless the scale is reversed, the pixel range is returned in reverse order
				return ( mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleReversed ) != ScaleBehavior.ScaleReversed 
					? this.mPixelRange.Reversed() : this.mPixelRange; 
			}
		}

		/// <summary>
		/// Access to the scale range
		/// </summary>
		public Range<double> ScaleRange
		{
			get { return mScaleRange; }
		}

		/// <summary>
		/// The unit for the major intervals
		/// </summary>
		public double ScaleMajorUnit
		{
			get { return this.mScaleMajorUnit; }
		}

		/// <summary>
		/// The minor unit for the minor intervals
		/// </summary>
		public double ScaleMinorUnit
		{
			get { return this.mScaleMinorUnit; }
		}

		/// <summary>
		/// Determines if the scale crosses zero
		/// </summary>
		public bool ScaleCrossesZero
		{
			get { return mScaleRange.Contains(0); }
		}

		#endregion

		#region Value/Position Transformation Methods

		/// <summary>
		/// Get the pixel position for a given value
		/// </summary>
		/// <param name="val"></param>
		/// <returns></returns>
		/// <notes>
		/// mValueRange.Start should be ScaleRange.Start unless there are fixed scale
		/// elements set, an in that case we are defining the scale ignoring one or several bounds
		/// </notes>
		public double GetPixelForValue(double val)
		{
			// logarithmic scale?
            if((mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleLogarithmic) == ScaleBehavior.ScaleLogarithmic)
            {
				// Signed base-10 log, so negative values mirror positive ones and 0 maps to 0. For
				// example, 100 maps to 2 and -100 maps to -2.
				Func<double, double> LogTransf      = (v) => { return v == 0 ? 0 : (v < 0 ? -1 : 1)*Math.Log10(Math.Abs(v)); };
 
                var pixel_d     = Math.Abs(mPixelRange.End - mPixelRange.Start);
                var val_r       = this.ScaleRange;
                var val_r_end   = val_r.End;
                var val_r_start = val_r.Start;
                var log_end     = LogTransf(val_r_end);
                var log_start   = LogTransf(val_r_start);
                var log_d       = Math.Abs(log_end - log_start);

                double coordval;

                if(mPixelRange.IsNormal)
                {
                    // log_d is the span in decades, so each decade gets pixel_d/log_d pixels,
                    // measured from the screen end that maps to the scale start.
                    coordval = mPixelRange.End - ((pixel_d /log_d) * (LogTransf(val) - LogTransf(val_r.Start)));
                }
                else
                {
                    coordval = mPixelRange.Start - ((pixel_d /log_d) * (LogTransf(val) - LogTransf(val_r.Start)));
                }

                return coordval;
            }

			var pixelrange	= Math.Abs(mPixelRange.End - mPixelRange.Start);
			var scalerange	= Math.Abs(mScaleRange.End - mScaleRange.Start);

			double coord;

			if ( mPixelRange.IsNormal )
			{
				// Linear map where larger values sit nearer the start pixel, so they appear higher
				// on screen. For example, pixels 0..400 and scale 0..100 put the value 25 at 400 -
				// 4*25 = 300.
				coord = mPixelRange.End - (( pixelrange / scalerange ) * ( val - mScaleRange.Start ));
			}
			else
			{
				coord = mPixelRange.Start - (( pixelrange / scalerange ) * ( val - mScaleRange.Start ));
			}

			// A zero-width scale range gives a division by zero here, so a NaN position is traced
			// rather than left unnoticed.
			if ( double.IsNaN(coord) )
			{
				Tracing.ErrorTrace("ValueScale.GetPixelForValue(), coordval IsNaN");
			}

			return coord;

		}


		/// <summary>
		/// Determines the value of a given position
		/// </summary>
		public double GetValueForPixel(double position)
		{
			// logarithmic scale?
            if((mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleLogarithmic) == ScaleBehavior.ScaleLogarithmic)
            {
				Func<double, double> LogTransf      = (v) => { return v == 0 ? 0 : (v < 0 ? -1 : 1)*Math.Log10(Math.Abs(v)); };
 
                var pixel_d     = Math.Abs(mPixelRange.End - mPixelRange.Start);
                var val_r       = this.ScaleRange;
                var val_r_end   = val_r.End;
                var val_r_start = val_r.Start;
                var log_end     = LogTransf(val_r_end);
                var log_start   = LogTransf(val_r_start);
                var log_d       = Math.Abs(log_end - log_start);

                double val;

                if(mPixelRange.IsNormal)
                {
                    // Inverse of the log mapping. The decade offset from the reference pixel is
                    // turned back into a value with 10^x and multiplied by the scale start.
                    val = mScaleRange.Start * Math.Pow(10.0, (log_d/pixel_d) * (mPixelRange.End - position));
                }
                else
                {
                    val = mScaleRange.Start * Math.Pow(10.0, (log_d/pixel_d) * (mPixelRange.Start - position));
                }
                return val;
            }


            var pixelrange	= Math.Abs(mPixelRange.End - mPixelRange.Start);
			var scalerange	= Math.Abs(mScaleRange.End - mScaleRange.Start);

			double val2;

			if ( mPixelRange.IsNormal )
			{
				// Exact inverse of the linear branch of GetPixelForValue. With pixels 0..400 and
				// scale 0..100, pixel 300 gives 0 + 100/400*(400-300) = 25.
				val2 = mScaleRange.Start + ( scalerange /  pixelrange * ( mPixelRange.End - position ));
			}
			else
			{
				val2 = mScaleRange.Start + ( scalerange /  pixelrange * ( mPixelRange.Start - position ));
			}

			return val2;
		}

		#endregion

		#region Rendering Methods

		/// <summary>
		/// Paint the scale onto the given Graphics object
		/// </summary>
		public void PaintScale(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale )
		{
			// avoid divide by 0
			if ( this.mPixelRange.IsEmpty || mScaleRange.IsEmpty )
				return;

			// logarithmic scale?
			if ( ( mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleLogarithmic ) == ScaleBehavior.ScaleLogarithmic )
			{
				PaintLogScale( g, rect, font, scalepos, paintscale ); return;
			}
			
			//paint quickly
			GraphicsState gsaved = g.Save();
			g.SmoothingMode = SmoothingMode.HighSpeed;


			using( DisposableCollection dc = new DisposableCollection() )
			{

				// brushes & fonts
				Brush fontBrush = new SolidBrush(mPanel.Chart.DisplayProperties.ForeColor);
				dc.Add(fontBrush);

				// pens for drawing
				Pen tickPen = new Pen(mPanel.Chart.DisplayProperties.ForeColor);
				dc.Add(tickPen);

				// string formats for measuring and drawing strings
				StringFormat lblStrFmt = new StringFormat(StringFormat.GenericTypographic);
				lblStrFmt.Trimming = StringTrimming.None;
				lblStrFmt.Alignment = (scalepos == ValueScalePosition.Left) ? StringAlignment.Far : StringAlignment.Near;// which side to draw the labels on
				lblStrFmt.LineAlignment = StringAlignment.Center;
				lblStrFmt.FormatFlags |= StringFormatFlags.NoWrap;
				dc.Add(lblStrFmt);

				double pixelrange_d = Math.Abs(mPixelRange.End - mPixelRange.Start);
				double scalerange_d = Math.Abs(mScaleRange.End - mScaleRange.Start);

				double pixperinterval = (pixelrange_d/scalerange_d) * this.mScaleMajorUnit;
				// Labels are thinned so that adjacent labels do not overlap. For example, a font
				// 13 px high with 5 px per major interval gives ceil(15/5) = 3, so every third
				// major tick is labelled.
				int skiplabels = (int)Math.Ceiling((font.Height+2)/pixperinterval);

				// With less than one unit of range, the interval loop is not used. Only the ends
				// and zero are labelled, and the stored interval positions keep their previous
				// contents.
				if ( scalerange_d >= 1)
				{
					ArrayList majorpositions = new ArrayList();
					ArrayList minorpositions = new ArrayList();

					// Interval indices come from the scale ends divided by the major unit. Major
					// ticks are placed at whole multiples of the unit, not offset from the scale
					// start.
					int scalestartintervals = (int)Math.Round((this.ScaleRange.Start/this.ScaleMajorUnit), mDecimals);
					int scaleendintervals = (int)Math.Round((this.ScaleRange.End/this.ScaleMajorUnit), mDecimals);

					int minorintervals = (int)Math.Round((this.ScaleMajorUnit/this.ScaleMinorUnit), mDecimals);

					for (int i=scalestartintervals; i<=scaleendintervals; i++)
					{
						var val = (double)(i*this.ScaleMajorUnit);
						float pos = (float)GetPixelForValue ( val );
						majorpositions.Add(pos);

						// A negative i with a zero remainder still matches, so labels stay aligned
						// on both sides of zero.
						if ( paintscale && ((i%skiplabels) == 0))
						{
							PaintScaleValue(g, val, rect, tickPen, fontBrush, font, lblStrFmt, scalepos);
						}

						// paint the minor intervals
						if ( i < scaleendintervals )
						{
							for ( int ii=1; ii < minorintervals; ii++ )
							{
								var val2 = val + (double)(ii*this.ScaleMinorUnit);
								float pos2 = (float)GetPixelForValue ( val2 );
								minorpositions.Add(pos2);
							}
						}
					}
		
					// save minor intervals for layout
					mMinorIntervalPositions = (float[]) minorpositions.ToArray(typeof(float));
					// These arrays are what GetMajorIntervalPositions and
					// GetMinorIntervalPositions hand out for grid layout, so they must be replaced
					// only after a full pass.
					mMajorIntervalPositions = (float[]) majorpositions.ToArray(typeof(float));
				}
				else
				{
					// right on end
					if ( mScaleRange.Contains(0) )
					{
						// Zero is always labelled when it lies in range. Each end is labelled only
						// when it differs from zero in that direction, so no label is drawn twice.
						if ( mScaleRange.End > 0 ) {  PaintScaleValue(g, mScaleRange.End, rect, tickPen, fontBrush, font, lblStrFmt, scalepos); }
						PaintScaleValue(g, 0, rect, tickPen, fontBrush, font, lblStrFmt, scalepos);
						if ( mScaleRange.Start < 0 ) {  PaintScaleValue(g, mScaleRange.Start, rect, tickPen, fontBrush, font, lblStrFmt, scalepos); }
					}
					else
					{
						PaintScaleValue(g, mScaleRange.End, rect, tickPen, fontBrush, font, lblStrFmt, scalepos);
						PaintScaleValue(g, mScaleRange.Start, rect, tickPen, fontBrush, font, lblStrFmt, scalepos);
					}
				}
			}

			// restore graphics
			g.Restore(gsaved);
		}


		/// <summary>
		/// Paint a value in the scale
		/// </summary>
		private void PaintScaleValue(Graphics g, double v, RectangleF rect, Pen tickPen, Brush fontBrush, Font font, StringFormat lblStrFmt, ValueScalePosition scalePos)
		{
			float ypos = (float)GetPixelForValue ( v );
				
			if (scalePos == ValueScalePosition.Left )
			{
				// paint the tick
				g.DrawLine(tickPen, rect.Right-3, ypos, rect.Right, ypos);

				// paint the label
				PointF pos = new PointF(rect.Right-6, ypos);
				string fmtdvalue = FormatLabel(v);
				g.DrawString(fmtdvalue, font, fontBrush, pos, lblStrFmt);
			}
			else
			{
				// paint the tick
				g.DrawLine(tickPen, rect.Left, ypos, rect.Left + 3, ypos);

				// paint the label
				PointF pos = new PointF(rect.Left + 6, ypos);
				string fmtdvalue = FormatLabel(v);
				g.DrawString(fmtdvalue, font, fontBrush, pos, lblStrFmt);
			}
		}


		/// <summary>
		/// Format a value for a scale label
		/// </summary>
		private string FormatLabel(double value)
		{
			if(mLabelFormatter != null)
			{
				return mLabelFormatter.FormatValue(value);
			}
			else
			{
				// Without a custom formatter, the Decimals property sets the precision of the N
				// format, which includes group separators. For example, 2 decimals turns 1234.5
				// into "1,234.50".
				var format =  "{0:N" + mDecimals.ToString() + "}";
				return string.Format(format, value);
			}
		}

		/// <summary>
		/// Paint the scale onto the given Graphics object
		/// </summary>
		public void PaintLogScale(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale )
		{
			// avoid divide by 0
			if ( this.mPixelRange.IsEmpty || mScaleRange.IsEmpty )
				return;

			// save graphics
			GraphicsState gsaved = g.Save();

			
			try
			{
				// since we're going to be transforming a bunch of things, don't let
				// the object get inside to figure things out again
				Func<double, double> LogTransf = (v) => { return v == 0 ? 0 : (v < 0 ? -1 : 1)*Math.Log10(Math.Abs(v)); };
				// Inverse of LogTransf, keeping the sign. Applied to whole decade numbers, it
				// gives powers of ten such as 2 -> 100.
				Func<double, double> RevLogTransf = (v) => { return v == 0 ? 0 : (v < 0 ? -1 : 1)*Math.Pow(10, Math.Abs(v)); };


				Range<double>	scalerange = this.ScaleRange;
			    var scalerange_end  = scalerange.End;
			    var scalerange_start= scalerange.Start;
			    var scalerange_log_end  = LogTransf(scalerange_end);
			    var scalerange_log_start= LogTransf(scalerange_start);
                            
				using( DisposableCollection dc = new DisposableCollection() )
				{

	
					// brushes & fonts
					Brush fontBrush = new SolidBrush(mPanel.Chart.DisplayProperties.ForeColor);
					dc.Add(fontBrush);
					
					
					// pens for drawing
					Pen tickPen = new Pen(mPanel.Chart.DisplayProperties.ForeColor);
					dc.Add(tickPen);
					
					
					// string formats for measuring and drawing strings
					StringFormat lblStrFmt = new StringFormat(StringFormat.GenericTypographic);
					lblStrFmt.Trimming = StringTrimming.None;
					lblStrFmt.Alignment = (scalepos == ValueScalePosition.Left) ? StringAlignment.Far : StringAlignment.Near;// which side to draw the labels on
					lblStrFmt.LineAlignment = StringAlignment.Center;
					lblStrFmt.FormatFlags |= System.Drawing.StringFormatFlags.NoWrap;
					dc.Add(lblStrFmt);

					ArrayList majorpositions = new ArrayList();
					ArrayList minorpositions = new ArrayList();

				
					// Walks one decade per step between the rounded log ends that ComputeLogScale
					// produced. Each step is one major tick.
					for (double d = scalerange_log_start; d <= scalerange_log_end; d++) 
					{
						// A decade value of 0 is treated as the value 0 rather than 10^0.
						double val = d == 0 ? 0 : RevLogTransf(d);
						
						float pos = (float)GetPixelForValue ( val );

						majorpositions.Add(pos);

						if ( paintscale )
						{
							if ( scalepos == ValueScalePosition.Left )
							{
								// paint the tick
								g.DrawLine(tickPen, rect.Right-3, pos, rect.Right, pos);
			
								// paint the label								
								PointF txtpos = new PointF(rect.Right-6, pos);
								string fmtdvalue = FormatLabel(val);
								g.DrawString(fmtdvalue, font, fontBrush, txtpos, lblStrFmt);
							}
							else
							{
								// paint the tick
								g.DrawLine(tickPen, rect.Left, pos, rect.Left+5, pos);

								// paint the label								
								PointF txtpos = new PointF(rect.Left+8, pos);
								string fmtdvalue = FormatLabel(val);
								g.DrawString(fmtdvalue, font, fontBrush, txtpos, lblStrFmt);
							}
						}

						// Minor ticks are multiples 1..9 of the decade value. For example, at 100
						// they fall at 100, 200, ... 900 and are drawn 1 px long.
						if ( d < scalerange_log_end )
						{
							// minor positions
							for ( int ii=1; ii<10; ii++ )
							{
								var valnext = val*ii;
								float posnext = (float)GetPixelForValue ( valnext );
								minorpositions.Add(posnext);

								if ( paintscale )
								{
									if ( scalepos == ValueScalePosition.Left )
									{
										g.DrawLine(tickPen, rect.Right-1, posnext, rect.Right, posnext);
									}
									else
									{
										g.DrawLine(tickPen, rect.Left, posnext, rect.Left+1, posnext);
									}
								}
							}
						}
					}
		
					// save minor intervals for layout
					mMinorIntervalPositions = (float[]) minorpositions.ToArray(typeof(float));
					mMajorIntervalPositions = (float[]) majorpositions.ToArray(typeof(float));
				}
			}
			catch( Exception ex )
			{
				// Rendering errors are traced rather than thrown, so a bad scale does not break
				// painting of the rest of the chart. The finally block still restores the graphics
				// state.
				Tracing.ErrorTrace("PriceScale.PaintScale(), Rendering error: {0}", ex);
			}
			finally
			{
				// restore graphics
				g.Restore(gsaved);
			}
		}

		/// <summary>
		/// Paint the track indicator for the scale
		/// </summary>
		public void PaintScaleTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color outlinecolor, Color fillcolor)
		{
			// Only the outline color is forwarded. The fill is always a lightened version of it,
			// so fillcolor has no effect on the output.
			PaintScaleTrackLabel(g, rect, font, scalepos, paintscale, trackval, outlinecolor);

		}

		public void PaintScaleTrackLabel ( Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color color )
		{
			float pos = this.ValuePosition(trackval);

			// paint within range?
			if ( ! mPixelRange.Contains(pos) )
				return;

			// paint quickly
			GraphicsState gsaved = g.Save();
			g.SmoothingMode = SmoothingMode.HighSpeed;


			try
			{
				using( DisposableCollection dc = new DisposableCollection() )
				{

					// brushes & fonts
					Brush fillBrush = new SolidBrush(DrawingUtil.Lighten(color, 180));
					dc.Add(fillBrush);

					Brush fontBrush = new SolidBrush(color);
					dc.Add(fontBrush);

					
					// pens for drawing
					Pen tickPen = new Pen(color);
					dc.Add(tickPen);
					
					
					// string formats for measuring and drawing strings
					StringFormat lblStrFmt = new StringFormat(StringFormat.GenericTypographic);
					lblStrFmt.Trimming = StringTrimming.None;
					lblStrFmt.Alignment = StringAlignment.Center;// which side to draw the labels on
					lblStrFmt.LineAlignment = StringAlignment.Center;
					lblStrFmt.FormatFlags |= System.Drawing.StringFormatFlags.NoWrap;
					dc.Add(lblStrFmt);

					// use this ugly thing to figure out the size the string would need
					string labelstr = FormatLabel(trackval);
					SizeF sz = g.MeasureString(labelstr, font, Int32.MaxValue, lblStrFmt);
					// Padding of 2 px in width and 3 px in height keeps the text clear of the
					// outline drawn around it.
					sz = new SizeF(sz.Width+2, sz.Height+3);


					if ( scalepos == ValueScalePosition.Right )
					{
						// setup rectangle for painting
						RectangleF labelrect = new RectangleF(rect.Left + 10, pos - sz.Height/2, sz.Width, sz.Height);
				
						// setup a special gx path for painting an arrow tip
						GraphicsPath tippath = new GraphicsPath();
						dc.Add(tippath);
						tippath.AddLine(rect.Left, pos, rect.X+5, pos);
						tippath.AddLine(rect.X+5, pos, labelrect.Left, labelrect.Top);
						tippath.AddLine(labelrect.Left, labelrect.Top, labelrect.Right, labelrect.Top);
						tippath.AddLine(labelrect.Right, labelrect.Top, labelrect.Right, labelrect.Bottom);
						tippath.AddLine(labelrect.Right, labelrect.Bottom, labelrect.Left, labelrect.Bottom);
						tippath.AddLine(labelrect.Left, labelrect.Bottom, rect.X+5, pos);
						tippath.CloseFigure();
				
						// paint blank arraw
						g.FillPath(fillBrush, tippath);
						g.DrawPath(tickPen, tippath);

						// paint string
						labelrect.Offset(-2, 0);
						g.DrawString(labelstr, font, fontBrush, labelrect, lblStrFmt);
					}
					else
					{
						// A mirror image of the right-side label, with the box ending 10 px before
						// the right edge and the tip on its right side.
						RectangleF labelrect = new RectangleF(rect.Right - sz.Width - 10, pos - sz.Height/2, sz.Width, sz.Height);
				
						// setup a special gx path for painting an arrow tip
						GraphicsPath tippath = new GraphicsPath();
						dc.Add(tippath);
						tippath.AddLine(rect.Right-5, pos, labelrect.Right, labelrect.Bottom);
						tippath.AddLine(labelrect.Right, labelrect.Bottom, labelrect.Left, labelrect.Bottom);
						tippath.AddLine(labelrect.Left, labelrect.Bottom, labelrect.Left, labelrect.Top);
						tippath.AddLine(labelrect.Left, labelrect.Top, labelrect.Right, labelrect.Top);
						tippath.AddLine(labelrect.Right, labelrect.Top, rect.Right-5, pos);
						tippath.AddLine(rect.Right-5, pos, rect.Right, pos);				
				
						// paint blank arraw
						g.FillPath(fillBrush, tippath);
						g.DrawPath(tickPen, tippath);

						// paint string
						labelrect.Offset(1, 0);
						g.DrawString(labelstr, font, fontBrush, labelrect, lblStrFmt);
					}

				}
			}
			catch( Exception ex )
			{
				Tracing.ErrorTrace("ValueScale.PaintScaleTrackLabel(), Rendering error: {0}", ex);
			}
			finally
			{
				// restore
				g.Restore(gsaved);
			}
		}

		#endregion

		#region Private Helper Methods

		/// <summary>
		/// Compute the scale units and ranges
		/// </summary>
		private void ComputeScale()
		{
			this.mMinorIntervalPositions = new float[0];
			this.mMajorIntervalPositions = new float[0];

			// re-determine the scale and intervals
			if ( (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleLogarithmic) == ScaleBehavior.ScaleLogarithmic )
			{
				// The log and linear computations both write mScaleRange. The log path also reads
				// the current mScaleRange, so callers must set it before calling here.
				ComputeLogScale();
			}
			else
			{
				ComputeLinearScale();
			}
		}

		private void ComputeLinearScale()
		{
			// use fixed or value range
			Range<double> maxrange = new Range<double>(mScaleOptions.FixedMinimum == null ? mValueRange.Start : (double)mScaleOptions.FixedMinimum, mScaleOptions.FixedMaximum == null ? mValueRange.End : (double)mScaleOptions.FixedMaximum);

			// Pick the highest number to box the range
			var scaleMaxRange = ( Math.Abs(maxrange.Start) > Math.Abs(maxrange.End) ) ? Math.Abs(maxrange.Start) : Math.Abs(maxrange.End);

			// get the number of orms in the interval values
			int factor = (int)Math.Floor(Math.Log10(scaleMaxRange));

			// compute the major and minor interval by nice numbers on the chosen range
			double maxbase = Math.Pow(10, factor);
			// The candidate major units are 1/5, 1/2 and 1 times that power of ten, and each minor
			// unit is a fifth of its major. For example, a power of 100 gives majors 20, 50, 100
			// and minors 4, 10, 20.
			double[] intervals = { maxbase/5, maxbase/2, maxbase };
			double[] minorintervals = { intervals[0]/5, intervals[1]/5, intervals[2]/5 };
			int selectinterval = 0;
					
			// trying to determine which is the best fit
			if ( (Math.Floor(scaleMaxRange) > Math.Ceiling(2*maxbase)) && 
				(scaleMaxRange <= 4*maxbase)) selectinterval = 1;
			else
				if ( scaleMaxRange > 4*maxbase) selectinterval = 2;
						
			// now start defining the scale, and chart ranges
			double scalebase = intervals[selectinterval];
			double minorscalebase = minorintervals[selectinterval];
					
			// make sure we don't compute a minor interval bigger than the scale base
			if ( mScaleOptions.HasFixedMajorUnit )  scalebase = mScaleOptions.FixedMajorUnit;
			if ( mScaleOptions.HasFixedMinorUnit )  minorscalebase = mScaleOptions.FixedMinorUnit;
			if ( mScaleOptions.HasFixedMinorUnit && !mScaleOptions.HasFixedMajorUnit && mScaleOptions.FixedMinorUnit > scalebase ) scalebase = mScaleOptions.FixedMinorUnit;
			if ( mScaleOptions.HasFixedMajorUnit && !mScaleOptions.HasFixedMinorUnit && mScaleOptions.FixedMajorUnit < minorscalebase ) minorscalebase = mScaleOptions.FixedMajorUnit;

			// determines scale polarity
			bool hasPositiveScale = maxrange.End >= 0;
			bool hasNegativeScale = maxrange.Start < 0;

			double valuerangemax = maxrange.End >= 0 ? maxrange.End : 0;
			double valuerangemin = maxrange.Start < 0 ? -maxrange.Start : 0;

			// A symmetric scale spans the same distance on both sides of zero, using the largest
			// absolute end.
			if ( (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleSymmetric) == ScaleBehavior.ScaleSymmetric )
			{
				hasPositiveScale = hasNegativeScale = true;
				valuerangemax = valuerangemin = scaleMaxRange;
			}

			// top of scale
			double scalestart = 0;
			double scaleend = 0;

			// determine negative range of scale
			if ( hasNegativeScale )
			{
				if ( (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleTight) == ScaleBehavior.ScaleTight )
				{
					scalestart = -1 * (Math.Ceiling((valuerangemin)/scalebase) *scalebase);
				}
				else
				{
					// Without the tight option, a fifth of the major unit is added as headroom
					// before rounding out to a whole unit. For example, with 350 and unit 50,
					// ceil(360/50)*50 = 400.
					scalestart = -1 * (Math.Ceiling((valuerangemin + (scalebase/5))/scalebase) *scalebase);
				}
			}

			// positive range of scale
			if ( hasPositiveScale )
			{
				if ( (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleTight) == ScaleBehavior.ScaleTight	)
				{
					scaleend = (Math.Ceiling( (valuerangemax)/scalebase) *scalebase);
				}
				else
				{
					scaleend = (Math.Ceiling( (valuerangemax + (scalebase/5))/scalebase) *scalebase);
				}
			}

			// An all-positive range that is not required to include zero starts at the data
			// minimum, rounded down to the unit. Otherwise the start stays at 0.
			if ( hasPositiveScale && ! hasNegativeScale && ! ((mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleCrossesZero) == ScaleBehavior.ScaleCrossesZero) )
			{
				if ( (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleTight) == ScaleBehavior.ScaleTight  )
				{
					scalestart = (Math.Floor( (maxrange.Start)/scalebase) *scalebase);
				}
				else
				{
					scalestart = (Math.Floor( (maxrange.Start - (scalebase/5))/scalebase) *scalebase);
				}
			}

			// The all-negative counterpart of the case above: the end is rounded toward zero from
			// the data maximum instead of stopping at 0.
			if ( ! hasPositiveScale && hasNegativeScale  && ! ((mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleCrossesZero) == ScaleBehavior.ScaleCrossesZero)  )
			{
				if ( (mScaleOptions.BehaviorOptions & ScaleBehavior.ScaleTight) == ScaleBehavior.ScaleTight )
				{
					scaleend = (Math.Ceiling( (maxrange.End)/scalebase) *scalebase);
				}
				else
				{
					scaleend = (Math.Ceiling( (maxrange.End + (scalebase/5))/scalebase) *scalebase);
				}
			}

			// Fixed ends override the rounded ends last, so the scale can stop off a tick
			// boundary.
			if ( mScaleOptions.FixedMinimum != null )
			{
				scalestart = (double) mScaleOptions.FixedMinimum;
			}

			if ( mScaleOptions.FixedMaximum != null )
			{
				scaleend = (double) mScaleOptions.FixedMaximum;
			}

			this.mScaleRange = new Range<double>(scalestart, scaleend);
			this.mScaleMinorUnit = minorscalebase;
			this.mScaleMajorUnit = scalebase;
		}


		private void ComputeLogScale()
		{
			// The major and minor units are set to 10 here only as a base. The log painter steps
			// by whole decades and does not read these units.
			Func<double, double> LogTransf = (v) => { return v == 0 ? 0 : (v < 0 ? -1 : 1)*Math.Log10(Math.Abs(v)); };
			Func<double, double> RevLogTransf = (v) => { return v == 0 ? 0 : (v < 0 ? -1 : 1)*Math.Pow(10, Math.Abs(v)); };
			this.mScaleMajorUnit = 10;
			this.mScaleMinorUnit = 10;

			// Fix Ascending/Descending order
			double tgtstart = mScaleRange.Start;
			double tgtend = mScaleRange.End;

			// use fixed or value range
			if ( mScaleOptions.FixedMinimum != null )
			{
				tgtstart = (double) mScaleOptions.FixedMinimum;
			}

			if ( mScaleOptions.FixedMaximum != null )
			{
				tgtend = (double) mScaleOptions.FixedMaximum;
			}

			// Always get the minimal ascending order
			if(tgtstart > tgtend)
			{
				tgtstart = mScaleRange.End;
				tgtend = mScaleRange.Start;
			}

			// Handle zeroes
			if(tgtstart == 0 && tgtend == 0)
			{
				tgtstart = 0; tgtend = 1;
			}
			else if(tgtstart < 0 && tgtend < 0)
			{
				tgtend = 0;
			}
			else if(tgtstart > 0 && tgtend > 0)
			{
				tgtstart = 0;
			}

			// Both ends are rounded outward to whole powers of ten. For example, 0..350 becomes
			// 0..1000, since log10(350) = 2.54 rounds up to 3.
			tgtstart = RevLogTransf(Math.Floor(LogTransf(tgtstart)));
			tgtend = RevLogTransf(Math.Ceiling ( LogTransf(tgtend)));

			this.mScaleRange = new Range<double>(tgtstart, tgtend);
		}


		#endregion

		#region IValueScale Implementation

		/// <summary>
		/// Set the new range of pixels
		/// </summary>
		/// <param name="plotrange"></param>
		public void SetPlotRange(Range<float> plotrange)
		{
			// Every resize recomputes the scale, and the old interval positions are cleared until
			// the next paint.
			this.mPixelRange = plotrange;
			ComputeScale();
		}


		/// <summary>
		/// Set the new date range and compute the scale
		/// </summary>
		public void SetScaleRange(Range<double> scalerange)
		{
			// An empty or 0..0 range falls back to 0..1000 so that the mappings have a nonzero
			// span.
			if ( scalerange.IsEmpty || (scalerange.Start == 0 && scalerange.End == 0 ) )
			{
				scalerange = new Range<double>(0, 1000);
			}

			// Both ranges are set here because the linear computation reads mValueRange while the
			// log computation reads mScaleRange.
			this.mValueRange = scalerange;
			this.mScaleRange = scalerange;
			ComputeScale();
		}

		/// <summary>
		/// Compute a position for the scale based on the value
		/// </summary>
		public float ValuePosition(double val)
		{
			float ypos = (float) GetPixelForValue ( val );
			return ypos;
		}

		/// <summary>
		/// Compute a price value for the scale based on the position. There is no guarantee that this
		/// value would lie on a major or minor interval, so some controller code may choose to round it down
		/// or up.
		/// </summary>
		public double PositionValue(float pos, bool snaptonearest)
		{
			// this function discriminates at pixel level
			double val = (float) GetValueForPixel ( pos );
			return val;
		}

		/// <summary>
		/// Round a given value to a scale element
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public double RoundToScale(double value)
		{
			return value;
		}


		/// <summary>
		/// Provide a formatted scale value, taking into account the build-in decimals property
		/// </summary>
		/// <param name="value"></param>
		/// <returns></returns>
		public string FormatScaleValue(double value)
		{
			return FormatLabel(value);
		}

		#endregion

		#region IScale Implementation

		/// <summary>
		/// Access to the value range of the scale. This is not neccessarily the same as the
		/// range of the scale.
		/// </summary>
		public Range<double> ValueRange
		{
			get { return this.mValueRange; }
		}

		/// <summary>
		/// Get the absolute pixel positions of the major intervals
		/// </summary>
		/// <returns>float[]</returns>
		public float[] GetMajorIntervalPositions()
		{
			return this.mMajorIntervalPositions;
		}

		/// <summary>
		/// Get the absolute pixel positions of the minor intervals
		/// </summary>
		/// <returns>float[]</returns>
		public float[] GetMinorIntervalPositions()
		{
			return this.mMinorIntervalPositions;
		}

		public float GetTotalWdith()
		{
			using(DisposableCollection dc = new DisposableCollection())
			{
				var measFont = new System.Drawing.Font(
					mPanel.Chart.Font.FontFamily, 
					mPanel.Chart.ChartProperties.Theme.ChartPriceScaleFontSize,
					mPanel.Chart.ChartProperties.Theme.ChartPriceScaleFontStyle);

				dc.Add(measFont);

				var gfx = this.mPanel.Chart.CreateGraphics();

				dc.Add(gfx);

				// string formats for measuring and drawing strings
				StringFormat measFmt = new StringFormat(StringFormat.GenericTypographic);
				measFmt.Trimming = StringTrimming.None;
				measFmt.LineAlignment = StringAlignment.Center;
				measFmt.FormatFlags |= System.Drawing.StringFormatFlags.NoWrap;
				dc.Add(measFmt);

				var lblowsized = FormatLabel(this.mValueRange.Start);
				var lblupsized = FormatLabel(this.mValueRange.End);

				var szlo = gfx.MeasureString(lblowsized, measFont, Int32.MaxValue, measFmt);
				var szup = gfx.MeasureString(lblupsized, measFont, Int32.MaxValue, measFmt);

				// Width fits the wider of the two end labels in the theme's scale font. The extra
				// 7 px cover the tick and the gap before the label text.
				return (float)Math.Ceiling(Math.Max(szlo.Width, szup.Width) + 7);
			}

		}

		/// <summary>
		/// Paint the scale, pass of graphics, rect, the font, position and whether the scale with be painted
		/// together with the grid
		/// </summary>
		public void Paint(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale )
		{
			PaintScale(g, rect, font, scalepos, paintscale);
		}

		/// <summary>
		/// Paint a track item label at a given value
		/// </summary>
		public void PaintTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color color )
		{
			PaintScaleTrackLabel(g, rect, font, scalepos, paintscale, trackval, color);
		}

		/// <summary>
		/// Paint a track item label at a given value
		/// </summary>
		public void PaintTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color outlinecolor, Color fillcolor)
		{
			PaintScaleTrackLabel(g, rect, font, scalepos, paintscale, trackval, outlinecolor, fillcolor);
		}


		#endregion

		#region IConfigurable Implementation

		public string ObjectName
		{
			get { return "Value Scale"; }
		}

		public string ObjectId
		{
			get { return this.mId.ToString(); }
		}

		#endregion
		
		#region IConfigurable2 Implementation

		public string Category
		{
			get { return this.mPanel.Category; }
		}

	    public IConfigCategory ConfigCategory
	    {
	        get { return this.mPanel.ConfigCategory; }

	    }

		public bool FilterProperty(string propertyname)
		{
			// Returning true hides the property from configuration. Each option is shown only when
			// its feature flag is enabled in mOptionalFeatures.
			if(propertyname == "LogScale") {
				return !((this.mOptionalFeatures & ScaleOptitionalFeatures.EnableLogScaleOption) == ScaleOptitionalFeatures.EnableLogScaleOption);			
			} else if(propertyname == "OptimizeScale") {
				return !((this.mOptionalFeatures & ScaleOptitionalFeatures.EnableOptimalScaleOption) == ScaleOptitionalFeatures.EnableOptimalScaleOption);			
			} else if(propertyname == "Decimals") {
				return !((this.mOptionalFeatures & ScaleOptitionalFeatures.EnableDecimalsOption) == ScaleOptitionalFeatures.EnableDecimalsOption);			
			}
			return false;
		}

		public bool IsEnabled(string propertyname)
		{
			return true;
		}

		#endregion

	}
	#endregion

	#region class ValueScaleOptions
	internal class ValueScaleOptions
	{
		#region Constructors
		
		public ValueScaleOptions() 
		{
		}
		
		#endregion

		#region Fields 

		/// <summary>
		/// By default the scale is extended to include zero.
		/// </summary>
		private ScaleBehavior mScaleBehavior = ScaleBehavior.ScaleCrossesZero;
		private double? mScaleFixedMin;
		private double? mScaleFixedMax;
		
		private double mScaleFixedMajorUnit;
		private double mScaleFixedMinorUnit;
		private	bool mHasMajorUnit = false;
		private	bool mHasMinorUnit = false;
	
		#endregion	

		#region  Properties

		/// <summary>
		/// Get/Set the scale options
		/// </summary>
		public ScaleBehavior BehaviorOptions
		{
			get { return mScaleBehavior; }
			set { mScaleBehavior = value; }
		}
		
		/// <summary>
		/// Accessor to determin wether a fixed major unit has been set
		/// </summary>
		public bool HasFixedMajorUnit
		{
			get { return this.mHasMajorUnit; }
		}

		/// <summary>
		/// Accessor to determin wether a fixed minor unit has been set
		/// </summary>
		public bool HasFixedMinorUnit
		{
			get { return this.mHasMinorUnit; }
		}

		/// <summary>
		/// Accessor for a fixed miminum scale value
		/// </summary>
		public double? FixedMinimum
		{
			get { return this.mScaleFixedMin; }
			set { mScaleFixedMin = value; }
		}

		/// <summary>
		/// Accessor for a fixed maximum scale value
		/// </summary>			
		public double? FixedMaximum
		{
			get { return this.mScaleFixedMax; }
			set { mScaleFixedMax = value; }
		}

		/// <summary>
		/// Fixed major unit
		/// </summary>
		public double FixedMajorUnit
		{
			get { return this.mScaleFixedMajorUnit; }
			set 
			{ 
				mScaleFixedMajorUnit = value;
				// Setting a unit marks it as fixed permanently. No member here clears the flag.
				mHasMajorUnit = true;
			}
		}

		/// <summary>
		/// Fixed minor unit
		/// </summary>
		public double FixedMinorUnit
		{
			get { return this.mScaleFixedMinorUnit; }
			set 
			{ 
				mScaleFixedMinorUnit = value;
				mHasMinorUnit = true;
			}
		}


		#endregion

	}
	#endregion
}
