/*
 * Holds bid and offer price lists and reports the first element of each as the best price, or null
 * when a side is empty.
 */
using System.Collections.Generic;

namespace DALLEDEX.T4Chart.MarketData
{
	internal class DepthSnapshot
	{
		/// <summary>
		/// Stores the caller's lists by reference, so later changes to them show through every
		/// property.
		/// </summary>
		public DepthSnapshot(List<double> bids, List<double> offers)
		{
			mBids = bids;
			mOffers = offers;
		}

		public double? BestBidPrice
		{
			get { return (mBids.Count > 0 ? mBids[0] : (double?)null); }
		}
		public double? BestOfferPrice
		{
			get { return (mOffers.Count > 0 ? mOffers[0] : (double?)null); }
		}

		public IEnumerable<double> BidPrices
		{
			get { foreach (double bid in mBids) yield return bid; }
		}
		public IEnumerable<double> OfferPrices
		{
			get { foreach (double offer in mOffers) yield return offer; }
		}

		private List<double> mBids = new List<double>();
		private List<double> mOffers = new List<double>();
	}
}
