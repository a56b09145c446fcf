/*
 * Represents one time-price entry: trade date, time, price, total volume and volume split by bid
 * and offer, plus opening and closing flags. The price and volume fields are readonly and set once
 * by a constructor, while the two flags stay writable. The shared Empty instance, built by the
 * private constructor, is the only TPO with IsEmpty true. Equality compares every field except
 * IsEmpty, and the operators handle null before calling Equals.
 */
using System;

namespace DALLEDEX.T4Chart.MarketProfile
{
   public class TPO
   {
      /// <summary>
      /// <para>Defines TPO type used by the profile.</para>
      /// </summary>
      [Obsolete("This is going away.", true)]
      public enum TPOType{ TimePrice }

      ///<summary>Returns empty TPO.</summary>
      public static TPO Empty = new TPO();

      public readonly DateTime TradeDate;
      public readonly DateTime Time;
      public readonly Price Price;
      public readonly Int32 Volume;
      public readonly Int32 VolumeAtBid;
      public readonly Int32 VolumeAtOffer;

      /// <summary>
      /// These flags stay writable after construction and feed both Equals and GetHashCode, so
      /// changing one on a TPO used as a dictionary key or set member breaks its lookup.
      /// </summary>
      public Boolean IsOpening;
      public Boolean IsClosing;

      public readonly Boolean IsEmpty = false;

      #region Constructors

      /// <summary>
      /// Used only for Empty. Because IsEmpty is left out of Equals, a TPO built with these same
      /// values compares equal to Empty.
      /// </summary>
      private TPO()
      {
         TradeDate   = DateTime.MinValue;
         Time        = DateTime.MinValue;
         Price       = Price.Zero;
         Volume      = 0;
         VolumeAtBid = 0;
         VolumeAtOffer = 0;
         IsOpening   = false;
         IsClosing   = false;
         IsEmpty     = true;
      }

      /// <summary>
      /// Constructs TPO object.
      /// </summary>
      public TPO(DateTime tradedate, DateTime time, Price prc, Int32 vol, Int32 volbid, Int32 voloff, Boolean isopeningprc, Boolean isclosingprc)
      {
         TradeDate = tradedate;
         Time      = time;
         Price     = prc;
         Volume    = vol;
         VolumeAtBid   = volbid;
         VolumeAtOffer = voloff;
         IsOpening = isopeningprc;
         IsClosing = isclosingprc;
      }

      #endregion

      #region TPO Overrides

      /// <summary>
      /// TradeDate is not printed; only Time appears, as month/day/two-digit year and 24-hour time.
      /// </summary>
      public override string ToString()
      {
         return string.Format("{0:MM/dd/yy HH:mm} Price: {1:F0} Volume: {2} Volume at Bid: {3} Volume at Offer: {4} IsOpeing: {5} IsClosing: {6}",
            Time, Price, Volume, VolumeAtBid, VolumeAtOffer, IsOpening, IsClosing);
      }

      public override bool Equals(object obj)
      {
         if (obj is TPO)
         {
            TPO tpo = (TPO)obj;
            return
            (
               this.TradeDate.Equals(tpo.TradeDate) &&
               this.Time.Equals(tpo.Time) && this.Price.Equals(tpo.Price)
               && this.Volume.Equals(tpo.Volume) && this.VolumeAtBid.Equals(tpo.VolumeAtBid)
               && this.VolumeAtOffer.Equals(tpo.VolumeAtOffer)
               && this.IsOpening.Equals(tpo.IsOpening) && this.IsClosing.Equals(tpo.IsClosing)
            );
         }
         else return false;
      }
      public override int GetHashCode()
      {
         return
         (
            TradeDate.GetHashCode()    ^ Time.GetHashCode()
            ^ Price.GetHashCode()      ^ Volume.GetHashCode() 
            ^ VolumeAtBid.GetHashCode()
            ^ VolumeAtOffer.GetHashCode()
            ^ IsOpening.GetHashCode()
            ^ IsClosing.GetHashCode()
         );
      }
      #endregion

      #region Operators
      /// <summary>
      /// Nulls are checked through object casts so the overloaded operator is not called again. A
      /// non-null left side with a null right side gets false from Equals, since null is not a TPO.
      /// </summary>
      public static bool operator ==(TPO tpo1, TPO tpo2)
      {
         if((object)tpo1 == null)
             return (object)tpo2 == null;
         return tpo1.Equals(tpo2);
      }

      /// <summary>
      /// Mirrors ==: null versus null gives false, null versus non-null gives true, and otherwise
      /// the result is the negated Equals.
      /// </summary>
      public static bool operator !=(TPO tpo1, TPO tpo2)
      {
         if((object)tpo1 == null)
             return (object)tpo2 != null;
         return !tpo1.Equals(tpo2);
      }
      #endregion
   }
}
