namespace DALLEDEX.T4Controls.MarketLadder
{
	/// <summary>An immutable structure representing the price highlights for a depth row painting.</summary>
	/// <remarks>
	/// 	<para>The MarketLadder processes data asynchronously, thus it is haerd for the ladder to foreknow
	/// 		what sort of highlighting is available for the paint cycle and hence chose/calc what update rows
	/// 		need to be repainted based on the hightlight data.</para>
	/// 	<para>This class was introduced to always contain the highlighting data used by the most recent paint cycle.
	/// 		The ladder retains this instance across paint cycles in order to allow it to notice when the highlighting
	/// 		data, be it from T4 on realtime from charting on history, has changed and hence figure out what needs to
	/// 		be repainted. We cannot simply use strings as we wish to created the strings once since we need
	/// 		to compare multiple strings whenever we have a depth change to compare against the history.</para>
	/// </remarks>
	internal sealed class PriceHighlight
	{
		#region Static members

		/// <summary>An empty, interned instance of <see cref="PriceHighlight."/></summary>
		public static readonly PriceHighlight Empty;

		#endregion
		#region Fields

		/// <summary>
		/// Fields stay writable, so instances shared through Empty must not be changed in place.
		/// </summary>
		public bool HighlightBidOffer;
		public Price? BidHighlightPrice;
		public Price? OfferHighlightPrice;
		
		#endregion
		#region Constructors

		/// <summary>
		/// Empty has highlighting off and no prices, so any instance with highlighting off compares
		/// as unchanged against it.
		/// </summary>
		static PriceHighlight()
		{
			Empty = new PriceHighlight(false, null, null);
		}

		public PriceHighlight(bool highlight, Price? bidhighlight, Price? offerhighlight)
		{
			HighlightBidOffer = highlight;
			BidHighlightPrice = bidhighlight;
			OfferHighlightPrice = offerhighlight;
		}

		#endregion
		#region Methods

		/// <summary>
		/// A null previous value always counts as a change, so the first paint repaints the
		/// highlights.
		/// </summary>
		public bool IsChangedFrom(PriceHighlight h)
		{
			if ( h == null )
				return true;

			if ( HighlightBidOffer ^ h.HighlightBidOffer )
				return true;
			
			// Prices are only compared while highlighting is on; with it off both ways, differing
			// prices are ignored because nothing is drawn.
			if ( HighlightBidOffer && (  !BidHighlightPrice.Equals(h.BidHighlightPrice)
									  ||!OfferHighlightPrice.Equals(h.OfferHighlightPrice) ) )
				return true;

		return false;
		}

		public override string ToString()
		{
			return string.Format("Highlights enabled: {0}, Bid: {1}, Offer: {2}",
								 HighlightBidOffer, BidHighlightPrice, OfferHighlightPrice);
		}
	
		#endregion
	}
}
