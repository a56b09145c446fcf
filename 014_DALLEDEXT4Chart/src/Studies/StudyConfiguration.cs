/*
 * Display options for studies: plot type, line color mode and rising/falling basis, each member
 * labelled through Description.
 */
namespace DALLEDEX.T4Chart.Studies {
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Drawing.Design;
    using System.Windows.Forms;
    using System.Xml.Serialization;
    using DALLEDEX.T4Chart.DataProvider;
    using DALLEDEX.T4Chart.Scales;
    using DALLEDEX.T4Grid.Configuration;
    using DALLEDEX.T4Chart.UserObjects;

    /// <summary>
    /// Histogram is labelled "Bar Plot"; the names differ from the labels.
    /// </summary>
    enum IndicatorPlotType {
        [Description("Line Plot")]
        Line,
        [Description("Bar Plot")]
        Histogram,
        [Description(".Step Plot")]
        Step
    }

    /// <summary>
    /// Single color or two colors for lines.
    /// </summary>
    enum LineColorMode {
        [Description("Single Color")]
        SingleColor,
        [Description("Two Color")]
        TwoColor
    }

    /// <summary>
    /// A bar counts as rising by close versus open, or by close versus the previous close.
    /// </summary>
    enum RisingFallingBasis {
        [Description("Close Vs Open")]
        CloseVsOpen,
        [Description("Close Vs Previous Close")]
        CloseVsPrevClose
    }
}
