namespace DALLEDEX.Plugin
{
   /// <summary>
   /// Describes whether the price represents a bid or an offer.  An undefined value
   /// indicates that the price does not represent a bid or offer or is not defined. 
   /// </summary>
   public enum BidOffer
   {
      /// <summary>
      /// Undefined.
      /// </summary>
      Undefined = 0,

      /// <summary>
      /// A bid price.
      /// </summary>
      Bid = 1,

      /// <summary>
      /// An offer price.
      /// </summary>
      Offer = -1
   }
}
