/*
 * Names the chart's areas: the plot area, the time scale and two value scales, the scale buttons
 * and the bid/offer submit margins.
 */
namespace DALLEDEX.T4Chart
{
    enum ChartRegion
    {
        #region Values

        None,

        PlotArea,

        TimeScale,

        ValueScale1,

        ValueScale2,

        ScaleResetButton,

        PriceScaleAutoToggleButton,

        BidSubmitMargin,

        OfferSubmitMargin

        #endregion
    }
}
