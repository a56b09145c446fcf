/*
 * Choice of showing price with volume or price alone; Description attributes carry readable
 * labels.
 */
using System.ComponentModel;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    public enum MarketDisplay
    {
        [Description("Price and Volume")]
        PriceAndVolume,
        [Description("Price Only")] 
        PriceOnly
    }
}
