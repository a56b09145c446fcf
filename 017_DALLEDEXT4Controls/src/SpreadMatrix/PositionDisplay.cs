using System.ComponentModel;

namespace DALLEDEX.T4Controls.SpreadMatrix
{
    /// <summary>
    /// Position columns display configuration item
    /// </summary>
    public enum PositionDisplay
    {
        /// <summary>
        /// No position column
        /// </summary>
        [Description("None")]
        None,
        /// <summary>
        /// Net open position display
        /// </summary>
        [Description("Net (Buys-Sells)")]
        NetBuysSells,
        /// <summary>
        /// Position display with And and Sell report columns
        /// </summary>
        [Description("(Buys-Sells) Net")]
        BuysSellsNet
    }
}
