using System.Windows.Forms;

namespace DALLEDEX.T4Chart
{
    /// <summary>
    /// The chart's mouse cursors, taken from the standard Windows Forms cursors.
    /// </summary>
    internal static class ChartCursors
    {
        /// <summary>Dragging the value scale up or down.</summary>
        public static Cursor VScaleAdj { get { return Cursors.SizeNS; } }

        /// <summary>Dragging the time scale left or right.</summary>
        public static Cursor HScaleAdj { get { return Cursors.SizeWE; } }

        /// <summary>Over a chart that can be grabbed and scrolled.</summary>
        public static Cursor HandOpen { get { return Cursors.Hand; } }

        /// <summary>While the chart is grabbed and scrolled.</summary>
        public static Cursor HandClosed { get { return Cursors.SizeAll; } }

        /// <summary>While a drawing tool is active.</summary>
        public static Cursor Pen { get { return Cursors.Cross; } }
    }
}
