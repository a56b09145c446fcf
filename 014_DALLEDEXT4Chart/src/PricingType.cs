/*
 * Prices shown either as market price or as percent net change.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Chart
{
    public enum PricingType
    {
        [Description("Market Price")]
        Price,
        [Description("% Net Change")]
        NetChangePercent
    }
}
