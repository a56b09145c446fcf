/*
 * Declares a configurable vertical value scale. The plot range (float pixels) and the scale range
 * (double values) set the mapping between them. ValuePosition and PositionValue convert in each
 * direction, and the major and minor interval arrays give tick positions. The Paint methods draw
 * the scale and track labels.
 */
namespace DALLEDEX.T4Chart.Scales {
    using System;
    using System.Drawing;
    using System.Windows.Forms;
    using System.Xml.Serialization;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Grid.Types;

    interface IValueScale:IConfigurable {
        bool OptimizeScale { get; set; }
        /// <summary>
        /// The two ranges are set separately; the mapping depends on both.
        /// </summary>
        void SetPlotRange(Range<float> plotrange);
        void SetScaleRange(Range<double> scalerange);
        /// <summary>
        /// ValuePosition maps a value to a pixel position, and PositionValue maps back, optionally
        /// snapping to the nearest scale value.
        /// </summary>
        float ValuePosition(double val);
        double PositionValue(float pos, bool snaptonearest);
        double RoundToScale(double value);
        string FormatScaleValue(double value);

        Range<double> ValueRange { get; }

        /// <summary>
        /// Tick positions returned as float arrays in plot coordinates.
        /// </summary>
        float[] GetMajorIntervalPositions();
        float[] GetMinorIntervalPositions();
        float GetTotalWdith();

        void Paint(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale);
        /// <summary>
        /// Two track-label overloads: one takes a single color, the other separate outline and fill
        /// colors.
        /// </summary>
        void PaintTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color color);
        void PaintTrackLabel(Graphics g, RectangleF rect, Font font, ValueScalePosition scalepos, bool paintscale, double trackval, Color outlinecolor, Color fillcolor);
    }
}
