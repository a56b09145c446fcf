/*
 * Bundles what an indicator needs to paint one plot: the market, the data snapshot, the plotted
 * time range, the Graphics surface and the drawing bounds. It computes nothing itself. Coordinate
 * conversion goes to the time and value scales, price text goes to the price formatter, and
 * drawing goes to the plot renderer. Pens, brushes and fonts come from the graphics cache, while
 * colors and the font come from the render styles. Every collaborator is set once in the
 * constructor and cannot be replaced afterward.
 */
using System;
using System.Drawing;
using DALLEDEX.T4Grid.Util;
using DALLEDEX.T4Grid;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.Plugin.Chart
{
  public class RenderArgs
  {
    public IMarket Market { get; }

    /// <summary>
    /// Underlying data snapshot
    /// </summary>
    public DataSeries DataSnapshot { get; }

    public Range<DateTime> PlotTimeRange { get; }

    public Graphics Graphics { get; }

    /// <summary>
    /// Every GetPen, GetBrush and GetFont call is served from this cache, and ManageDisposable
    /// hands objects to it through Add, so lifetimes follow whatever the cache does with its
    /// entries.
    /// </summary>
    private readonly GraphicsCache mGC;

    private readonly ITimeScale mTimeScale;

    private readonly IValueScale mValueScale;

    private readonly IPriceFormatter mPriceFormatter;

    private readonly IPlotRenderer mPlotRenderer;

    private readonly IRenderStyles mStyles;

    /// <summary>
    /// Holds the constructor's paintArgs object unchanged; it is typed as object, so readers must
    /// cast it to the type the host passed.
    /// </summary>
    public object Tag { get; }

    /// <summary>
    /// Drawing bounds for the indicator render
    /// </summary>
    public Rectangle PlotBounds { get; }

    public Color PlotBackgroundColor { get { return mStyles.PlotBackgroundColor; } }

    public Color PlotForegroundColor { get { return mStyles.PlotForegroundColor; } }

    public Font Font { get { return mStyles.Font; } }

    public string FormatPriceValue(decimal prc) { return mPriceFormatter.FormatPriceValue(prc); }

    public float GetTimeXPosition(DateTime t) { return mTimeScale.GetTimePosition(t); }

    /// <summary>
    /// The decimal is cast to double because IValueScale works in double, so very large or
    /// high-precision values can lose digits before scaling.
    /// </summary>
    public float GetValueYPosition(decimal v) { return mValueScale.GetValuePosition((double)v); }

    /// <summary>
    /// No cast is done here; the point's Value goes straight to the value scale, and X comes from
    /// the point's Time, so both coordinates use the same scales as the single-value helpers.
    /// </summary>
    public PointF GetDataPointPosition(DataPoint pt)
    {
      return new PointF(mTimeScale.GetTimePosition(pt.Time), 
                        mValueScale.GetValuePosition(pt.Value));
    }

    public void DrawAxisLine(double value)
    {
      mPlotRenderer.DrawAxisLine(this, value);
    }

    /// <summary>
    /// The series is named by the string dataValue, and this object passes itself as the renderer's
    /// first argument, giving the renderer its snapshot, bounds, Graphics and scale conversions.
    /// </summary>
    public void PlotLine(string dataValue, Pen pen)
    {
      mPlotRenderer.PlotLine(this, dataValue, pen);
    }

    public void PlotPoints(string dataValue, PointStyle style, float size, Color color)
    {
      mPlotRenderer.PlotPoints(this, dataValue, style, size, color);
    }

    public void PlotPoints(string dataValue, Image image)
    {
      mPlotRenderer.PlotPoints(this, dataValue, image);
    }

    public void PlotHistogram(string dataValue, Color barColor)
    {
      mPlotRenderer.PlotHistogram(this, dataValue, barColor);
    }
    /// <summary>
    /// barWidthPct is forwarded unchanged; any range limits on it belong to the renderer
    /// implementation.
    /// </summary>
    public void PlotHistogram(string dataValue, Pen borderPen, Brush fillBrush, float barWidthPct)
    {
      mPlotRenderer.PlotHistogram(this, dataValue, borderPen, fillBrush, barWidthPct);
    }

    /// <summary>
    /// Bid line color
    /// </summary>
    public Color BidColor { get { return mStyles.BidPlotColor; } }

    /// <summary>
    /// Ask line color
    /// </summary>
    public Color OfferColor { get { return mStyles.OfferPlotColor; } }

    /// <summary>
    /// Trade line color
    /// </summary>
    public Color TradeColor { get { return mStyles.TradePlotColor; } }

    /// <summary>
    /// Settlement line color
    /// </summary>
    public Color SettlementColor { get { return mStyles.SettlementPlotColor; } }

    /// <summary>
    /// Color of plot value bar or value fill region when plot value is positive
    /// </summary>
    public Color PositiveValueColor { get { return mStyles.PositiveValueColor; } }

    /// <summary>
    /// Color of plot value bar or value fill region when plot value is negative
    /// </summary>
    public Color NegativeValueColor { get { return mStyles.NegativeValueColor; } }

    #region GC api
    public Pen GetPen(Color c) { return mGC.GetPen(c); }
    public Pen GetPen(Color c, float w) { return mGC.GetPen(c, w); }
    public Pen GetPen(Color c, float w, System.Drawing.Drawing2D.DashStyle ds) { return mGC.GetPen(c, w, ds); }
    public Brush GetBrush(Color c) { return mGC.GetBrush(c); }
    public Font GetFont(string ff, float sz, FontStyle fs) { return mGC.GetFont(ff, sz, fs); }
    public void ManageDisposable(IDisposable obj) { mGC.Add(obj); }
    #endregion

    /// <summary>
    /// Arguments are stored without checks, and the color and font properties read mStyles on each
    /// access, so styles must be non-null before any of them is read.
    /// </summary>
    public RenderArgs(IMarket market,
                      DataSeries snapshot,
                      Range<DateTime> rng,
                      Graphics g,
                      GraphicsCache gc,
                      Rectangle bounds,
                      ITimeScale timeScale,
                      IValueScale valueScale,
                      IPriceFormatter priceFmt,
                      IPlotRenderer plotRenderer,
                      IRenderStyles styles,
                      object paintArgs)
    {
      Market = market;
      DataSnapshot = snapshot;
      PlotTimeRange = rng;
      Graphics = g;
      mGC = gc;
      PlotBounds = bounds;
      mTimeScale = timeScale;
      mValueScale = valueScale;
      mPriceFormatter = priceFmt;
      mPlotRenderer = plotRenderer;
      mStyles = styles;
      Tag = paintArgs;
    }

    /// <summary>
    /// The four nested interfaces are the services the host supplies; each forwarding method above
    /// maps one-to-one onto a member of one of them.
    /// </summary>
    public interface ITimeScale
    {
      float GetTimePosition(DateTime dt);
    }

    public interface IValueScale
    {
      float GetValuePosition(double v);
    }

    public interface IPriceFormatter
    {
      string FormatPriceValue(decimal price);
    }

    public interface IPlotRenderer
    {
      /// <summary>
      /// Each plot call receives the RenderArgs that issued it, so an implementation can read back
      /// the snapshot, bounds and conversions through it.
      /// </summary>
      void DrawAxisLine(RenderArgs r, double value);
      void PlotLine(RenderArgs r, string dataValue, Pen pen);
      void PlotPoints(RenderArgs r, string dataValue, PointStyle style, float size, Color color);
      void PlotPoints(RenderArgs r, string dataValue, Image image);
      void PlotHistogram(RenderArgs r, string dataValue, Color barColor);
      void PlotHistogram(RenderArgs r, string dataValue, Pen borderPen, Brush fillBrush, float barWidthPct);
    }
  }
}
