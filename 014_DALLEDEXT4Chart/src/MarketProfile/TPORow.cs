/*
 * Collects the TPOs at one price level and keeps running totals of their volume, bid volume and
 * offer volume. AddTPO and ReplaceTPO are the only writers. Both reject a TPO whose price differs
 * from the row price, and both update the totals together with the list, so the totals stay equal
 * to the sums over the held TPOs. Matching a new TPO against existing ones only ever checks the
 * last entry.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using DALLEDEX.T4Chart.MarketProfile.Collections;

namespace DALLEDEX.T4Chart.MarketProfile
{   
   internal sealed class TPORow : IEnumerable<TPO>
   {
      private Price mRowPrice;
      private List<TPO> mTPOs;
      private Int32 mRowVolume     = 0;
      private Int32 mVolumeAtBid   = 0;
      private Int32 mVolumeAtOffer = 0;

      public TPORow(Price price)
      {
         mRowPrice = price;
         mTPOs     = new List<TPO>();
      }

      /// <summary>
      /// <para>Gets the TPO object that this TPO matches in terms of time.</para>
      /// </summary>
      public TPO GetMatchingTPO(TPO tpo)
      {
         // Only the most recent TPO is compared; an empty row or a non-zero CompareTPOs result
         // gives null.
         if (mTPOs.Count > 0 && TPOComparer.CompareTPOs(mTPOs[mTPOs.Count - 1], tpo) == 0)
         {
            return mTPOs[mTPOs.Count - 1];
         }

         return null;
      }

      /// <summary>
      /// Adds TPO
      /// </summary>
      public void AddTPO(TPO tpo)
      {
         // Appends without any match check, so two TPOs that CompareTPOs treats as equal can both
         // end up in the row.
         if (tpo.Price != mRowPrice)
         {
            throw new ArgumentException("TPO price does not match row price.", "tpo");
         }
         
         mTPOs.Add(tpo);
         mRowVolume += tpo.Volume;
         mVolumeAtBid += tpo.VolumeAtBid;
         mVolumeAtOffer += tpo.VolumeAtOffer;
      }

      /// <summary>
      /// <para>If the TPO is the same as the last one, it is removed and the new one added.</para>
      /// </summary>
      public void ReplaceTPO(TPO tpo)
      {
         if (tpo.Price != mRowPrice)
         {
            throw new ArgumentException("TPO price does not match row price.", "tpo");
         }

         // Suppose the last TPO has volume 5 (bid 2, offer 3) and a matching new one has volume 8
         // (bid 3, offer 5). The totals drop by 5, 2 and 3, then rise by 8, 3 and 5, and Count
         // stays the same. Without a match, the new TPO is simply appended.
         if (mTPOs.Count > 0 && TPOComparer.CompareTPOs(mTPOs[mTPOs.Count - 1], tpo) == 0)
         {
            // Swallow the new TPO into the old one
            TPO prevtpo = mTPOs[mTPOs.Count - 1];
            mRowVolume -= prevtpo.Volume;
            mVolumeAtBid -= prevtpo.VolumeAtBid;
            mVolumeAtOffer -= prevtpo.VolumeAtOffer;
            mTPOs.RemoveAt(mTPOs.Count - 1);
         }

         mTPOs.Add(tpo);
         mRowVolume += tpo.Volume;
         mVolumeAtBid += tpo.VolumeAtBid;
         mVolumeAtOffer += tpo.VolumeAtOffer;
      }
      
      public TPO this[int index]{
         get{ return mTPOs[index]; }
      }

      public Price RowPrice
      {
         get { return mRowPrice; }      
      }

      public Int32 RowVolume
      {
         get { return mRowVolume;}
      }

      public Int32 VolumeAtBid
      {
         get
         {
            return mVolumeAtBid;
         }
      }

      public Int32 VolumeAtOffer
      {
         get
         {
            return mVolumeAtOffer;
         }
      }

      public Int32 Delta
      {
         get
         {
            return mVolumeAtOffer - mVolumeAtBid;
         }
      }

      public Int32 Count
      {
         get
         {
            return mTPOs.Count;
         }
      }
      #region IEnuerable Members

      /// <summary>
      /// foreach on a TPORow binds to this public non-generic method, so items come back as object
      /// and are cast to the loop variable's type. The IEnumerable&lt;TPO&gt; version below is
      /// reached only through the interface.
      /// </summary>
      public IEnumerator GetEnumerator()
      {
         return mTPOs.GetEnumerator();
      }
      #endregion

      #region IEnumerable<TPO> Members

      IEnumerator<TPO> IEnumerable<TPO>.GetEnumerator()
      {
         return mTPOs.GetEnumerator();
      }

      #endregion

      #region Overrides
      public override string ToString()
      {
         TPO last = null;

         if (mTPOs.Count > 0)
         {
            last = mTPOs[mTPOs.Count - 1];
         }

         return string.Format("TPORow, Price: {0:N4}, Count: {1}, Volume: {2}, Last TPO: {3}", mRowPrice, this.Count, this.RowVolume, last);
      }
      #endregion
   }
}
