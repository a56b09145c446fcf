using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Controls.MarketLadder
{
	/// <summary>A row of ladder data.</summary>
	/// <remarks>
	/// 	<para>This class represents the raw ladder data received from T4, without any calculated
	/// 		values, before enriching the data with any ladder-dependent values.</para>
	/// 	<para>This class is opaque, with the external API being limited to the properties.</para>
	/// </remarks>
	public sealed class LadderRowData
	{
		#region Static methods

		/// <summary>
		/// Returns the set of display parts that differ between two rows of the same price, so only
		/// those cells are repainted; None means nothing needs drawing.
		/// </summary>
		static internal DepthRowChange CompareRows(LadderRowData a, LadderRowData b)
		{
			// Note:
			// There is no point comparing 'Trade' values if both rows have no Trade values set.

			var result = DepthRowChange.None;
					
			// An empty row has nothing to compare field by field, so one empty and one filled row
			// forces a full repaint, while two empty rows need none.
			if ( a.IsEmpty || b.IsEmpty )
			{
				// This block should not be needed as ladder rows are never empty when drawn
				if ( a.IsEmpty && b.IsEmpty )
					return DepthRowChange.None;

				return DepthRowChange.All;
			}
				
			// Both rows must have the same Price
			if ( !a.Price.Equals(b.Price) )
			{
				Tracing.ErrorTrace("LadderRowData.CompareRows(), Row prices are different. a: {0}, b: {1}", a.Price, b.Price);
				// Rows at different prices cannot be diffed, so the whole row is repainted rather
				// than trusting a partial result.
				return DepthRowChange.All;
			}

			// The TradeEvent flag is masked out so a trade event alone does not count as a price
			// flag change; LastTrade is compared separately under Trade below.
			if ( (a.Flags & ~PriceFlags.TradeEvent) != (b.Flags & ~PriceFlags.TradeEvent) )
				result |= DepthRowChange.Price;

			// The following tests are in no particular order
				
			if ( a.BidVolume != b.BidVolume || a.ImpliedBidVolume != b.ImpliedBidVolume )
				result |= DepthRowChange.Bid;

			// Order counts are tracked apart from volumes, so a count can change without the
			// volume cell being repainted.
			if ( a.BidOrders != b.BidOrders || a.ImpliedBidOrders != b.ImpliedBidOrders )
				result |= DepthRowChange.BidCnt;

			if ( a.OfferVolume != b.OfferVolume || a.ImpliedOfferVolume != b.ImpliedOfferVolume )
				result |= DepthRowChange.Offer;

			if ( a.OfferOrders != b.OfferOrders || a.ImpliedOfferOrders != b.ImpliedOfferOrders )
				result |= DepthRowChange.OfferCnt;

			// A change in the LastTrade flag or the last trade size repaints the trade cell; the
			// running total is checked on its own below.
			if ( (a.Flags & PriceFlags.LastTrade) != (b.Flags & PriceFlags.LastTrade) || !a.LastTradeVolume.Equals(b.LastTradeVolume) )
				result |= DepthRowChange.Trade;

			if ( !a.TradeVolume.Equals(b.TradeVolume) )
				result |= DepthRowChange.Total;

			return result;
		}

		#endregion
		#region Fields

		/// <summary>
		/// Market and price are fixed at construction; Empty holds null for both.
		/// </summary>
		private readonly Market mMarket;
		private readonly Price? mPrice;

		/// <summary>
		/// Null means the value was never set, which IsEmpty and the displayable checks treat
		/// differently from zero.
		/// </summary>
		private int? mBidVolume = null;
		private int? mImpliedBidVolume = null;
		private int? mBidOrders = null;
		private int? mImpliedBidOrders = null;

		private int? mOfferVolume = null;
		private int? mImpliedOfferVolume = null;
		private int? mOfferOrders = null;
		private int? mImpliedOfferOrders = null;

		private int? mTradeVolume = null;
		private int? mLastTradeVolume = null;
		private DateTime mLastTradeTime = DateTime.MinValue;

		private PriceFlags mFlags = PriceFlags.None;

		/// <summary>The research's buy/bid order positions.</summary>
		public List<OrderPosition> BidOrderPositions { get; } = new List<OrderPosition>();

		/// <summary>The research's sell/offer order positions.</summary>
		public List<OrderPosition> OfferOrderPositions { get; } = new List<OrderPosition>();

		#endregion
		#region Constructors

		internal LadderRowData(Market market, Price? price)
		{
			mMarket = market;
			mPrice = price;
		}

		#endregion
		#region Public methods

		/// <summary>An empty ladder row.</summary>
		public static readonly LadderRowData Empty = new LadderRowData(null, null);

		#endregion
		#region Properties

		/// <summary>Returns true if no data in the row has been set.</summary>
		public bool IsEmpty
		{
			// A null price always makes the row empty; order counts, last trade volume and time
			// are not considered here.
			get { return mPrice == null
						 || ( mBidVolume == null && mOfferVolume == null && mImpliedBidVolume == null && mImpliedOfferVolume == null 
						   && mTradeVolume == null && mFlags == PriceFlags.None ); }
		}

		/// <summary>Gets the associated market.</summary>
		public Market Market => mMarket;

		/// <summary>Gets the row's price.</summary>
		public Price? Price => mPrice;

		/// <summary>Gets the bid volume.</summary>
		public int? BidVolume
		{
			get { return mBidVolume; }
			internal set { mBidVolume = value; }
		}
	
		/// <summary>Gets the implied bid volume.</summary>
		public int? ImpliedBidVolume
		{
			get { return mImpliedBidVolume; }
			internal set { mImpliedBidVolume = value; }
		}

		/// <summary>Gets the bid order count.</summary>
		public int? BidOrders
		{
			get { return mBidOrders; }
			internal set { mBidOrders = value; }
		}

		/// <summary>Gets the implied bid order count.</summary>
		public int? ImpliedBidOrders
		{
			get { return mImpliedBidOrders; }
			internal set { mImpliedBidOrders = value; }
		}

		/// <summary>Gets the offer volume.</summary>
		public int? OfferVolume
		{
			get { return mOfferVolume; }
			internal set { mOfferVolume = value; }
		}

		/// <summary>Gets the implied offer volume.</summary>
		public int? ImpliedOfferVolume
		{
			get { return mImpliedOfferVolume; }
			internal set { mImpliedOfferVolume = value; }
		}

		/// <summary>Gets the order count.</summary>
		public int? OfferOrders
		{
			get { return mOfferOrders; }
			internal set { mOfferOrders = value; }
		}

		/// <summary>Gets the implied order count.</summary>
		public int? ImpliedOfferOrders
		{
			get { return mImpliedOfferOrders; }
			internal set { mImpliedOfferOrders = value; }
		}

		/// <summary>Gets the trade volume.</summary>
		public int? TradeVolume
		{
			get { return mTradeVolume; }
			internal set { mTradeVolume = value; }
		}

		/// <summary>Gets the last trade volume.</summary>
		public int? LastTradeVolume
		{
			get { return mLastTradeVolume; }
			internal set { mLastTradeVolume = value; }
		}

		public DateTime LastTradeTime
		{
			get { return mLastTradeTime; }
			internal set { mLastTradeTime = value; }
		}

		/// <summary>Gets the ladder row flags.</summary>
		public PriceFlags Flags
		{
			get { return mFlags; }
			internal set { mFlags = value; }
		}

		#endregion
		#region Methods

		/// <summary>
		/// Implied volume is only added when positive; otherwise actual volume wins if positive,
		/// else the absolute implied value is used. Example: actual 5, implied 3 gives 8; actual 5,
		/// implied -3 gives 5; actual 0, implied -3 gives 3.
		/// </summary>
		public int GetTotalBidVolume()
		{
			// Use 'actual' volumes.
			int active = mBidVolume ?? 0;
			int implied = mImpliedBidVolume ?? 0;

			// Sum 'actual' volumes with 'implied' volumes as they are both signed.
			int result = 0;
			if ( implied > 0 )
				result = active + implied;
			else
				result = active > 0 ? active : Math.Abs(implied);

			return result;
		}

		/// <summary>
		/// Same rule as GetTotalBidVolume applied to bid order counts.
		/// </summary>
		public int GetTotalBidOrderCount()
		{
			// Use 'actual' volumes.
			int active = mBidOrders ?? 0;
			int implied = mImpliedBidOrders ?? 0;

			// Sum 'actual' volumes with 'implied' volumes as they are both signed.
			int result = 0;
			if ( implied > 0 )
				result = active + implied;
			else
				result = active > 0 ? active : Math.Abs(implied);

			return result;
		}

		/// <summary>
		/// Same rule as GetTotalBidVolume applied to offer volumes.
		/// </summary>
		public int GetTotalOfferVolume()
		{
			// Use 'actual' volumes.
			int active = mOfferVolume ?? 0;
			int implied = mImpliedOfferVolume ?? 0;

			// Sum 'actual' volumes with 'implied' volumes as they are both signed.
			int result = 0;
			if ( implied > 0 )
				result = active + implied;
			else
				result = active > 0 ? active : Math.Abs(implied);

			return result;
		}

		/// <summary>
		/// Same rule as GetTotalBidVolume applied to offer order counts.
		/// </summary>
		public int GetTotalOfferOrderCount()
		{
			// Use 'actual' volumes.
			int active = mOfferOrders ?? 0;
			int implied = mImpliedOfferOrders ?? 0;

			// Sum 'actual' volumes with 'implied' volumes as they are both signed.
			int result = 0;
			if ( implied > 0 )
				result = active + implied;
			else
				result = active > 0 ? active : Math.Abs(implied);

			return result;
		}

		/// <summary>
		/// Returns actual plus implied only when an implied value exists and the mode allows it;
		/// otherwise actual only, with zero when unset.
		/// </summary>
		public int GetDisplayableBids(ImpliedPriceType impliedPriceType)
		{
			// If there is no implied value then just return actual.
			bool returnImplied = mImpliedBidVolume != null;
			if ( returnImplied )
			{															
				// Return implied price if:
				//	1. Market is in 'All' implied price mode.
				//	2. Market supports implied orders and is in a mode other than 'None'.			
				returnImplied =    impliedPriceType == ImpliedPriceType.All
								|| (mMarket != null
									&& mMarket.IsOrderTypeSupported(OrderType.OrderTypeImplied)
									&& impliedPriceType != ImpliedPriceType.None);
			}

			// With no market, only the All mode shows implied values.
			return returnImplied ? GetTotalBidVolume() : (mBidVolume ?? 0);
		}

		public int GetDisplayableBidOrderCount(ImpliedPriceType impliedPriceType)
		{
			// If there is no implied value then just return actual.
			bool returnImplied = mImpliedBidOrders != null;
			if ( returnImplied )
			{															
				// Return implied price if:
				//	1. Market is in 'All' implied price mode.
				//	2. Market supports implied orders and is in a mode other than 'None'.			
				returnImplied =    impliedPriceType == ImpliedPriceType.All
								|| (mMarket != null
									&& mMarket.IsOrderTypeSupported(OrderType.OrderTypeImplied)
									&& impliedPriceType != ImpliedPriceType.None);
			}

			return returnImplied ? GetTotalBidOrderCount() : (mBidOrders ?? 0);
		}

		public int GetDisplayableOffers(ImpliedPriceType impliedPriceType)
		{
			// If there is no implied value then just return actual.
			bool returnImplied = mImpliedOfferVolume != null;
			if ( returnImplied )
			{															
				// Return implied price if:
				//	1. Market is in 'All' implied price mode.
				//	2. Market supports implied orders and is in a mode other than 'None'.			
				returnImplied =    impliedPriceType == ImpliedPriceType.All
								|| (mMarket != null
									&& mMarket.IsOrderTypeSupported(OrderType.OrderTypeImplied)
									&& impliedPriceType != ImpliedPriceType.None);
			}

			return returnImplied ? GetTotalOfferVolume() : (mOfferVolume ?? 0);
		}

		public int GetDisplayableOfferOrderCount(ImpliedPriceType impliedPriceType)
		{
			// If there is no implied value then just return actual.
			bool returnImplied = mImpliedOfferOrders != null;
			if ( returnImplied )
			{															
				// Return implied price if:
				//	1. Market is in 'All' implied price mode.
				//	2. Market supports implied orders and is in a mode other than 'None'.			
				returnImplied =    impliedPriceType == ImpliedPriceType.All
								|| (mMarket != null
									&& mMarket.IsOrderTypeSupported(OrderType.OrderTypeImplied)
									&& impliedPriceType != ImpliedPriceType.None);
			}

			return returnImplied ? GetTotalOfferOrderCount() : (mOfferOrders ?? 0);
		}

		/// <summary>
		/// Any set actual volume counts as displayable, even zero; implied volume counts only when
		/// the implied mode allows it.
		/// </summary>
		public bool HasDisplayableBids(ImpliedPriceType impliedPriceType)
		{
			if ( mBidVolume != null )
				return true;
	
			if ( mImpliedBidVolume != null )
			{															
				// Return implied price if:
				//	1. Market is in 'All' implied price mode.
				//	2. Market supports implied orders and is in a mode other than 'None'.	
				if ( impliedPriceType == ImpliedPriceType.All
					  || ( mMarket != null 
						   && mMarket.IsOrderTypeSupported(OrderType.OrderTypeImplied)
						   && impliedPriceType != ImpliedPriceType.None ) )
				{
					return true;
				}
			}

			return false;
		}

		/// <summary>
		/// Mirrors HasDisplayableBids for the offer side.
		/// </summary>
		public bool HasDisplayableOffers(ImpliedPriceType impliedPriceType)
		{
			if ( mOfferVolume != null )
				return true;

			if ( mImpliedOfferVolume != null )
			{															
				// Return implied price if:
				//	1. Market is in 'All' implied price mode.
				//	2. Market supports implied orders and is in a mode other than 'None'.	
				if ( impliedPriceType == ImpliedPriceType.All
					  || ( mMarket != null 
						   && mMarket.IsOrderTypeSupported(OrderType.OrderTypeImplied)
						   && impliedPriceType != ImpliedPriceType.None ) )
				{
					return true;
				}
			}

			return false;
		}

		public override string ToString()
		{
			// Uses the All mode so the debug text shows implied depth whatever the ladder setting
			// is.
			return string.Format("   " 
								 + "Price: {0} ({1} ticks), Displayable Bids: {2}, Displayable Offers: {3}, BidVolume: {4}, OfferVolume: {5}",
								 DALLEDEX.Price.ToDisplay(mMarket, mPrice),
								 mPrice,
								 HasDisplayableBids(ImpliedPriceType.All),
								 HasDisplayableOffers(ImpliedPriceType.All),
								 GetTotalBidVolume(),
								 GetTotalOfferVolume());
		}

		#endregion
	}
}
