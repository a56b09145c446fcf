/*
 * Holds one leg's quoted depth and counts it in whole spread units by dividing level volume by the
 * leg's volume multiplier. Each constructor copies the supplied bids and offers twice. One working
 * pair is sorted so the best price sits at the end, then merged by RollUpQuotes so the best level
 * can fill at least one unit. The other pair is sorted best-first and never changed afterwards, so
 * it answers cumulative volume queries against the original book. Buy and Sell choose the bid or
 * offer book from the leg's own side, take volume from the best level and merge again.
 */
using System;
using System.Collections.Generic;

using DALLEDEX.APIPlus;

namespace DALLEDEX.T4Spreader.Quoting
{
	/// <summary>
	/// This is a simple class that merely associates an underlying quote set with a leg
	/// and determines the depth available to that leg based on quoted depth of the implied spread.
	/// </summary>
	internal class DepthLeg
	{
		Market				mMarket;
		string				mDescription;
		BuySell				mSide;
		int					mLegVolume;
		/// <summary>
		/// Working books: bids ascending and offers descending by price, so the best level of each
		/// is the last element, which is what ReduceBid, ReduceOffer and the Best properties read.
		/// </summary>
		List<PriceQuote>	mBids;
		List<PriceQuote>	mOffers;
		/// <summary>
		/// Copies of the constructor input sorted best-first; Buy and Sell never touch them, so
		/// GetUnderlyingQuoteVolume reports the depth as constructed.
		/// </summary>
		List<PriceQuote>	mUnderlyingBids;
		List<PriceQuote>	mUnderlyingOffers;

		public DepthLeg(Market market, BuySell side, int legvolume, IList<PriceQuote> bids, IList<PriceQuote> offers)
		{
			mMarket = market;
			mSide = side;
			mLegVolume = legvolume;
			mBids = new List<PriceQuote>(bids);
			mOffers = new List<PriceQuote>(offers);
			mUnderlyingBids = new List<PriceQuote>(bids);
			mUnderlyingOffers = new List<PriceQuote>(offers);
			// The description is formatted from the side and the leg volume.
			mDescription = String.Format("{0} {1}", mSide, mLegVolume);
			// Ascending bids put the highest bid last and descending offers put the lowest offer
			// last; the underlying copies use the opposite orders so their best price comes first.
			mBids.Sort((PriceQuote a, PriceQuote b) => {return a.Price.Value.CompareTo(b.Price.Value);});
			mOffers.Sort((PriceQuote a, PriceQuote b) => {return b.Price.Value.CompareTo(a.Price.Value);});
			mUnderlyingBids.Sort((PriceQuote a, PriceQuote b) => {return b.Price.Value.CompareTo(a.Price.Value);});
			mUnderlyingOffers.Sort((PriceQuote a, PriceQuote b) => {return a.Price.Value.CompareTo(b.Price.Value);});
			// RollUpQuotes must run after sorting, because it merges from the list end, which has
			// to be the best price.
			RollUpQuotes();
		}

		public DepthLeg(Market market, string description, BuySell side, int legvolume, IList<PriceQuote> bids, IList<PriceQuote> offers)
		{
			mMarket = market;
			mSide = side;
			mLegVolume = legvolume;
			mBids = new List<PriceQuote>(bids);
			mOffers = new List<PriceQuote>(offers);
			mUnderlyingBids = new List<PriceQuote>(bids);
			mUnderlyingOffers = new List<PriceQuote>(offers);
			// Same as the other constructor except that the description is taken as given.
			mDescription = description;
			mBids.Sort((PriceQuote a, PriceQuote b) => {return a.Price.Value.CompareTo(b.Price.Value);});
			mOffers.Sort((PriceQuote a, PriceQuote b) => {return b.Price.Value.CompareTo(a.Price.Value);});
			mUnderlyingBids.Sort((PriceQuote a, PriceQuote b) => {return b.Price.Value.CompareTo(a.Price.Value);});
			mUnderlyingOffers.Sort((PriceQuote a, PriceQuote b) => {return a.Price.Value.CompareTo(b.Price.Value);});
			RollUpQuotes();
		}

		public string			Description { get {return mDescription;} }
		public int				VolumeMultiplier {get{return mLegVolume;}}
		public List<PriceQuote> Bids { get {return mBids;} }
		public List<PriceQuote> Offers { get {return mOffers;} }

		/// <summary>
		/// Sums volume over the underlying levels at or better than price, walking from the best
		/// level and stopping at the first one beyond it. On the leg's own side it uses bids,
		/// otherwise offers. For example, bids 101:4, 100:6, 99:3 with price 100 give 10. A null
		/// price throws as soon as a level is compared.
		/// </summary>
		public int GetUnderlyingQuoteVolume(Price? price, BuySell side)
		{
			int result = 0;

			if (side == mSide)
			{
				for (int i=0; i<mUnderlyingBids.Count; i++)
				{
					if (mUnderlyingBids[i].Price.Value >= price.Value)
					{
						result += mUnderlyingBids[i].Volume;
					}
					else
					{
						break;
					}
				}
			}
			else
			{
				for (int i=0; i<mUnderlyingOffers.Count; i++)
				{
					if (mUnderlyingOffers[i].Price.Value <= price.Value)
					{
						result += mUnderlyingOffers[i].Volume;
					}
					else
					{
						break;
					}
				}
			}
			return result;
		}
		/// <summary>
		/// Pops the best level while its volume is below the leg volume and adds that volume to the
		/// next worse level. With leg volume 3 and bids 99:5, 100:2, the 100 level is removed and
		/// 99 becomes 7; a lone level below 3 is dropped.
		/// </summary>
		private void RollUpQuotes()
		{
			// roll up bids
			while (mBids.Count > 0 && mBids[mBids.Count-1].Volume < mLegVolume)
			{
				PriceQuote q = mBids[mBids.Count-1];
				mBids.RemoveAt(mBids.Count-1);
				if (mBids.Count > 0)
				{
					mBids[mBids.Count-1] = mBids[mBids.Count-1].NewVolume(mBids[mBids.Count-1].Volume + q.Volume);
				}
			}
			if (mBids.Count > 0 && mBids[mBids.Count-1].Volume < mLegVolume) // no full levels left
				mBids.Clear();

			// roll up offers
			while (mOffers.Count > 0 && mOffers[mOffers.Count-1].Volume < mLegVolume)
			{
				PriceQuote q = mOffers[mOffers.Count-1];
				mOffers.RemoveAt(mOffers.Count-1);
				if (mOffers.Count > 0)
				{
					mOffers[mOffers.Count-1] = mOffers[mOffers.Count-1].NewVolume(mOffers[mOffers.Count-1].Volume + q.Volume);
				}
			}
			if (mOffers.Count > 0 && mOffers[mOffers.Count-1].Volume < mLegVolume) // no full levels left
				mOffers.Clear();
		}
		public BuySell Side
		{
			get {return mSide;}
		}
		/// <summary>
		/// Buy depth means bids for a Buy leg and offers for a Sell leg, matching the book Buy
		/// consumes; any other side has no depth.
		/// </summary>
		public bool HasBuyDepth
		{
			get
			{
				if (mSide == BuySell.Buy && mBids.Count > 0)
					return true;
				else if (mSide == BuySell.Sell && mOffers.Count > 0)
					return true;
				else
					return false;
			}
		}
		public bool HasSellDepth
		{
			get
			{
				if (mSide == BuySell.Buy && mOffers.Count > 0)
					return true;
				else if (mSide == BuySell.Sell && mBids.Count > 0)
					return true;
				else
					return false;
			}
		}
		internal PriceQuote BestBid
		{
			get
			{
				if (mBids.Count > 0)
				{
					PriceQuote q = mBids[mBids.Count - 1];
					// Integer division gives spread units, so 7 lots at leg volume 3 report 2 and
					// the remainder is not shown.
					return new PriceQuote(mMarket, q.Price, q.Volume / mLegVolume, BuySell.Buy, QuoteType.None);
				}
				else
					return PriceQuote.Empty;
			}
		}
		internal PriceQuote BestOffer 
		{ 
			get
			{
				if (mOffers.Count > 0)
				{
					PriceQuote q = mOffers[mOffers.Count - 1];
					return new PriceQuote(mMarket, q.Price, q.Volume / mLegVolume, BuySell.Sell, QuoteType.None);
				}
				else
					return PriceQuote.Empty;
			}
		}
		/// <summary>
		/// Uses the same side mapping as Buy and HasBuyDepth; BestSell mirrors it.
		/// </summary>
		public PriceQuote BestBuy
		{
			get
			{
				if (mSide == BuySell.Buy)
					return BestBid;
				else if (mSide == BuySell.Sell)
					return BestOffer;
				else
					return PriceQuote.Empty;
			}
		}
		public PriceQuote BestSell
		{
			get
			{
				if (mSide == BuySell.Sell)
					return BestBid;
				else if (mSide == BuySell.Buy)
					return BestOffer;
				else
					return PriceQuote.Empty;
			}
		}
		/// <summary>
		/// Any side other than Buy or Sell makes this call do nothing.
		/// </summary>
		public void Buy(int qty)
		{
			if (mSide == BuySell.Buy)
			{
				ReduceBid(qty);
			}
			else if (mSide == BuySell.Sell)
			{
				ReduceOffer(qty);
			}
		}
		public void Sell(int qty)
		{
			if (mSide == BuySell.Sell)
			{
				ReduceBid(qty);
			}
			else if (mSide == BuySell.Buy)
			{
				ReduceOffer(qty);
			}
		}
		/// <summary>
		/// qty is in spread units and is multiplied by the leg volume before being taken from the
		/// best bid; if that level holds less, it throws and the book stays unchanged.
		/// </summary>
		public void ReduceBid(int qty)
		{
			if (mBids.Count == 0)
				throw new ApplicationException("Attempted to buy from a leg with no bids.");

			int volume = qty * mLegVolume;
			PriceQuote bid = mBids[mBids.Count-1];
			if (bid.Volume < volume)
				throw new ApplicationException("Attempted to buy a greater volume than best bid has available.");
			
			mBids[mBids.Count-1] = bid.NewVolume(bid.Volume - volume);
			// Merging again folds a remainder below one unit into the next level: with leg volume
			// 2, best 5 and qty 2, the 1 left joins the next bid.
			RollUpQuotes();
		}
		/// <summary>
		/// Offer counterpart of ReduceBid, with the same scaling, checks and merging.
		/// </summary>
		public void ReduceOffer(int qty)
		{
			if (mOffers.Count == 0)
				throw new ApplicationException("Attempted to sell from a leg with no offers.");

			int volume = qty * mLegVolume;
			PriceQuote offer = mOffers[mOffers.Count-1];
			if (offer.Volume < volume)
				throw new ApplicationException("Attempted to sell a greater volume than best offer has available.");

			mOffers[mOffers.Count-1] = offer.NewVolume(offer.Volume - volume);
			RollUpQuotes();
		}
	}
}
