/*
 * Works out, once at construction, how time-scale labels should be drawn for a given bar interval
 * and drawing width per bar. ComputeLabeling creates the label and date-label fonts and string
 * formats, picks format strings for the interval unit, measures a template string with the
 * supplied Graphics, and walks a table of candidate spacings until a label fits without crowding.
 * The results are kept in fields and exposed through read-only properties; the Graphics itself is
 * not kept. Dispose frees the fonts and string formats that the properties hand out, so callers
 * must stop using them afterwards.
 */
using System;
using System.Drawing;
using DALLEDEX.T4Chart;
using System.Drawing.Drawing2D;

namespace DALLEDEX.T4Chart.Scales
{
    /// <summary>
    /// Provides display formatting information based on the available space for the Time Scale
    /// </summary>
    internal class TimeScaleLabelFormatter : IDisposable
    {

        /// <summary>
        /// intervalsize is the drawing width of one bar, in the same units MeasureString returns;
        /// barinterval supplies the unit and the Period used in the spacing search.
        /// </summary>
        public TimeScaleLabelFormatter(BarInterval barinterval, float intervalsize, Graphics g, Font basefont)
        {
            ComputeLabeling(barinterval, intervalsize, g, basefont);
        }

        /// <summary>
        /// Releases the four GDI objects created in ComputeLabeling; any font or format obtained
        /// from the properties becomes unusable after this.
        /// </summary>
        public void Dispose() 
        {
            mLabelStringFormat.Dispose();
            mDateLabelStringFormat.Dispose();
            mScaleLabelFont.Dispose();
            mDateLabelFont.Dispose();
        }
        
        
        private void ComputeLabeling(BarInterval barinterval, float intervalsize, Graphics g, Font basefont)
        {
            // Built from GenericTypographic so MeasureString below returns widths without the
            // default format's extra padding.
            mLabelStringFormat = new StringFormat(StringFormat.GenericTypographic);
            mLabelStringFormat.Trimming = StringTrimming.None;
            mLabelStringFormat.Alignment = StringAlignment.Center;
            mLabelStringFormat.LineAlignment = StringAlignment.Near;
            mLabelStringFormat.FormatFlags |= StringFormatFlags.NoWrap;            
            // Same size as basefont but a separate Font, so Dispose frees only objects this class
            // created; the date font is one size unit smaller.
            mScaleLabelFont = new Font(basefont.FontFamily, basefont.Size - 0.0f, basefont.Style);
            mDateLabelFont = new Font(basefont.FontFamily, basefont.Size - 1.0f, basefont.Style);
            mDateLabelStringFormat = new StringFormat(StringFormat.GenericTypographic);
            mDateLabelStringFormat.Trimming = StringTrimming.None;
            mDateLabelStringFormat.Alignment = StringAlignment.Near;
            mDateLabelStringFormat.LineAlignment = StringAlignment.Near;
            mDateLabelStringFormat.FormatFlags |= StringFormatFlags.NoWrap;

            // Defaults used for any interval outside the switch below; the width strings are
            // templates that get measured, not formatted.
            string labelformatstring = "{0:HH:mm}";
            string labelwidthstring = "00:00";

            string datelabelformatstring = "{0:MMM d, yy}";
            string datelabelwidthstring = "MMM 0, 00";
                     

            switch (barinterval.Interval)
            {
                case ChartInterval.Second:
                    labelformatstring = "{0:HH:mm:ss}";
                    labelwidthstring = "00:00:00";

                    datelabelformatstring = "{0:MMM d, yy}";
                    datelabelwidthstring = "MMM 0, 00";
                    break;

                case ChartInterval.Minute:
                    labelformatstring = "{0:HH:mm}";
                    labelwidthstring = "00:00";

                    datelabelformatstring = "{0:MMM d, yy}";
                    datelabelwidthstring = "MMM 0, 00";                    
                    break;

                case ChartInterval.Hour:
                    labelformatstring = "{0:HH:mm}";
                    labelwidthstring = "00:00";

                    datelabelformatstring = "{0:MMM d, yy}";
                    datelabelwidthstring = "MMM 0, 00";
                    break;

                case ChartInterval.Day:
                    // Daily bars label the day of month and put month and year in the date label;
                    // weekly bars move up to month and year.
                    labelformatstring = "{0:dd}";
                    labelwidthstring = "00";

                    datelabelformatstring = "{0:MMM yy}";
                    datelabelwidthstring = "MMM 00";
                    break;

                case ChartInterval.Week:
                    labelformatstring = "{0:MMM}";
                    labelwidthstring = "MMM";

                    datelabelformatstring = "{0:yyyy}";
                    datelabelwidthstring = "0000";
                    break;

                default: // Tick, Range, and Reversal do not have a time scale, however thisObject is here so that we
                    // keep the default initialization variables.. Note that the default value if the
                    // interval is Range, Tick, or Reversal must be the same as the Native Time Scale Interval = Day
                    break;
            }
                      
            // Compute the number of horizontal-pixels required for the scale label and the date label
            SizeF labelsize = g.MeasureString(labelwidthstring, mScaleLabelFont, new PointF(0,0), mLabelStringFormat);
            float labelwidth = labelsize.Width;

            // The date label width is only stored for callers; the spacing search uses the scale
            // label width alone.
            SizeF datelabelsize = g.MeasureString(datelabelwidthstring, mDateLabelFont, new PointF(0,0), mDateLabelStringFormat);
            float datelabelwidth = datelabelsize.Width;

            // Given the intervalsize, determine the right frequency to draw labels so that they do not overlap


            int[] timeperunit_seconds = new int[] { 10, 15, 20, 30, 60, 2 * 60, 4 * 60, 8 * 60, 12 * 60, 60 * 24 };
            // Index i here is the tick-mark spacing paired with the label spacing at index i of
            // the array above; each table pair lists label spacings in ascending order in the
            // interval's own unit, so the search below settles on the smallest spacing that fits,
            // or on the last entry if none does.
            int[] tickperunit_seconds = new int[] { 1, 1, 2, 5, 10, 10, 10, 10, 10, 20 };

            int[] timeperunit_minutes = new int[] { 10, 15, 20, 30, 60, 2 * 60, 4 * 60, 8 * 60, 12 * 60, 60 * 24 };
            int[] tickperunit_minutes = new int[] { 1, 1, 2, 5, 10, 10, 10, 10, 10, 20 };

            int[] timeperunit_hours = new int[] { 1, 2, 4, 8, 12, 24, 48, 120 };
            int[] tickperunit_hours = new int[] { 1, 1, 1, 1, 1, 4, 6, 12 };

            int[] timeperunit_days = new int[] { 1, 5, 10, 15 };
            int[] tickperunit_days = new int[] { 1, 1, 1, 3 };

            int[] timeperunit_weeks = new int[] { 1, 2, 4, 6 };
            int[] tickperunit_weeks = new int[] { 1, 2, 4, 6 };


            // The minute tables are the fallback for intervals the switch does not name.
            int[] unit_timeperunit = timeperunit_minutes;
            int[] unit_tickperunit = tickperunit_minutes;

            switch (barinterval.Interval)
            {
                case ChartInterval.Second:
                    unit_timeperunit = timeperunit_seconds;
                    unit_tickperunit = tickperunit_seconds;
                    break;

                case ChartInterval.Minute:
                    unit_timeperunit = timeperunit_minutes;
                    unit_tickperunit = tickperunit_minutes;
                    break;

                case ChartInterval.Hour:
                    unit_timeperunit = timeperunit_hours;
                    unit_tickperunit = tickperunit_hours;
                    break;

                case ChartInterval.Day:
                    unit_timeperunit = timeperunit_days;
                    unit_tickperunit = tickperunit_days;
                    break;

                case ChartInterval.Week:
                    unit_timeperunit = timeperunit_weeks;
                    unit_tickperunit = tickperunit_weeks;
                    break;

                default: // Tick, Range, and Reversal do not have a time scale, however thisObject is here so that we
                    // keep the default initialization variables.. Note that the default value if the
                    // interval is Range, Tick, or Reversal must be the same as the Native Time Scale Interval = Day
                    break;
            }


            // Overwritten on the first pass, since every table has entries.
            int timeperunit = 10;
            int tickperunit = 1;
            for (int i = 0; i < unit_timeperunit.Length; ++i)
            {
                timeperunit = unit_timeperunit[i];
                tickperunit = unit_tickperunit[i];
                // Label spacing in bars is an integer division by Period, then scaled by the width
                // per bar; a label needs more than 1.5 times its own width. Example: Minute,
                // Period 1, intervalsize 3, labelwidth 30 needs over 45: 10 gives 30, 15 gives
                // exactly 45 and fails the strict test, 20 gives 60, so labels fall every 20 and
                // ticks every 2.
                if ((labelwidth*1.5) < unit_timeperunit[i] / barinterval.Period * intervalsize)
                {
                    break;
                }
            }


            mLabelFormatString = labelformatstring;

            mDateLabelFormatString = datelabelformatstring;
            mLabelWidth = labelwidth;
            mDateLabelWidth = datelabelwidth;
            // Both spacings are converted from interval units to bar counts and clamped to at
            // least 1; with Period 5 a tick spacing of 2 gives 2 / 5 = 0, raised to 1.
            mTickMarkInterval = Math.Max(1, tickperunit / barinterval.Period);
            mLabelInterval = Math.Max(1, timeperunit / barinterval.Period);
        }


        /// <summary>
        /// The fonts and string formats returned here stay owned by this formatter and are disposed
        /// with it.
        /// </summary>
        public Font ScaleLabelFont { get { return mScaleLabelFont; } }
        
        public Font DateLabelFont { get { return mDateLabelFont; } }

        public float LabelWidth { get { return mLabelWidth; } }
        public float DateLabelWidth { get { return mDateLabelWidth; } }
        
        public string LabelFormatString { get { return mLabelFormatString; } }

        public StringFormat LabelStringFormat { get { return mLabelStringFormat; } }

        
        /// <summary>
        /// Both visibility flags are constant true regardless of the computed spacing.
        /// </summary>
        public bool ScaleLabelsVisible { get { return true; } }
        public bool DateLabelsVisible { get { return true; } }

        public string DateLabelFormatString { get { return mDateLabelFormatString; } }

        
        public StringFormat DateLabelStringFormat { get { return mDateLabelStringFormat; } }

        
        public int TickMarkInterval { get { return mTickMarkInterval; } }

        /// <summary>
        /// Number of bars between labels, as TickMarkInterval is the number of bars between tick
        /// marks.
        /// </summary>
        public int LabelInterval { get { return mLabelInterval; } }

        StringFormat mLabelStringFormat;
        StringFormat mDateLabelStringFormat;

        Font mScaleLabelFont;
        Font mDateLabelFont;

        string mLabelFormatString;
        string mDateLabelFormatString;
        float mLabelWidth;
        float mDateLabelWidth;
        int mTickMarkInterval;
        int mLabelInterval;
    }
}
