using System.Drawing;

namespace DALLEDEX.Plugin
{
    /// <summary>
    /// Colors the host theme supplies for drawing. Plot colors cover bid, offer, trade and
    /// settlement prices. The two value colors separate positive results from negative ones.
    /// </summary>
    public interface IThemeStyles
    {
       /// <summary>
       /// Gets the color to use for plotting bid prices.
       /// </summary>
       Color BidPlotColor { get; }

       /// <summary>
       /// Gets the color to use for plotting offer prices.
       /// </summary>
       Color OfferPlotColor{ get; }

       /// <summary>
       /// Gets the color to use for plotting trade prices.
       /// </summary>
       Color TradePlotColor { get; }

       /// <summary>
       /// Gets the color to use for plotting settlement prices.
       /// </summary>
       Color SettlementPlotColor { get; }

       /// <summary>
       /// Gets the color to use for positive values.
       /// </summary>
       Color PositiveValueColor { get; }

       /// <summary>
       /// Gets the color to use for negative values.
       /// </summary>
       Color NegativeValueColor { get; }
    }
}
