/*
 * Bit flags for kinds of price, combinable with OR; None is zero.
 */
using System;

namespace DALLEDEX.T4Controls.MiniMarket
{
    [Flags]
    public enum PriceType
    {
        None = 0x00,
        Bid = 0x01,
        Offer = 0x02,
        Trade = 0x04,
        Settlement = 0x08,
        Other = 0x10
    }
}
