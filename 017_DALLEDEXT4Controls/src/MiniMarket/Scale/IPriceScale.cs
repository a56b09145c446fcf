/*
 * Maps between prices and plot positions on a mini-market scale. It gives the price at a position,
 * the plotted span of a price, whether the axis is reversed, and the prices to label.
 */
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Controls.MiniMarket.Scale
{
    interface IPriceScale
    {
        Price.IMarketConversion Market { get; }
        Range<Price> PriceRange { get; }
        Range<float> PlotRange { get; }
        bool ReversedAxis { get; }
        float IntervalSize { get; }
        Range<float> GetPricePlotRange(Price price);
        Price GetPriceAtPosition(float position);
        bool IsDefault { get; }
        bool IsOnScale(float position);
        Price[] GetScalePrices(float fonth);
    }
}
