/*
 * Bit flags passed with ladder recentering requests; None is zero.
 */
using System;

namespace DALLEDEX.T4Controls.MarketLadder
{
    [Flags]
    enum CenterFlags
    {
        None = 0,
        Force = 1,
        DepthUpdate = 2,
        UserScroll = 3
    }
}
