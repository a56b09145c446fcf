/*
 * Bit flags that mark which columns of a depth row changed. Each column has its own bit, so
 * changes combine with OR, and All (-1) sets every bit.
 */
using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
    [FlagsAttribute]
    enum DepthRowChange
    {
        None = 0x0000,
        Price = 0x0001,
        History = 0x0002,
        Trade = 0x0004,
        Total = 0x0008,
        Bid = 0x0010,
        Offer = 0x0020,
        MyBid = 0x0040,
        MyOffer = 0x0080,
        BidCnt = 0x0100,
        OfferCnt = 0x0200,
        ControllerColumn = 0x0400,
        BidPIQ = 0x0800,
        OfferPIQ = 0x1000,
        All = -1
    }
}
