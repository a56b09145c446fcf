/*
 * Keeps running totals for one letter index: total volume, bid and offer volume, and price range,
 * with Delta computed as offer volume minus bid volume.
 */
using System;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.MarketProfile
{
   internal sealed class TPOLetterData
   {
      public readonly int Index;

      public Int32 Volume = 0;
      public Int32 VolumeAtBid = 0;
      public Int32 VolumeAtOffer = 0;
      public Range<Price> PriceRange = Range<Price>.Empty;
      public TPOLetterData(int idx)
      {
         Index = idx;
      }

      public int Delta
      {
         get { return VolumeAtOffer - VolumeAtBid; }
      }
   }

}
