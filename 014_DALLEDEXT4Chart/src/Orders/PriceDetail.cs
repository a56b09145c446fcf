using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Orders
{
	/// <summary>
	/// Full details about a price (tick level) for display for working orders.
	/// </summary>
	public class PriceDetail
	{
		/// <summary>
		/// An empty price detail.
		/// </summary>
		public static readonly PriceDetail Empty = new PriceDetail(BuySell.Unknown, 0, 0, string.Empty);

		/// <summary>
		/// Details on Buy or Sell.
		/// </summary>
		public readonly BuySell Side;

		/// <summary>
		/// Price in ticks.
		/// </summary>
		public readonly double TickPrice;

		/// <summary>
		/// Working volume.
		/// </summary>
		public readonly int WorkingVolume;

		/// <summary>
		/// A short summary of order details.
		/// </summary>
		public readonly string OrderTypeSummary;

		/// <summary>
		/// prc is the price in ticks; summ is the text shown in the order detail box.
		/// </summary>
		public PriceDetail(BuySell s, double prc, int vol, string summ)
		{
			Side = s;
			TickPrice = prc;
			WorkingVolume = vol;
			OrderTypeSummary = summ;
		}

		/// <summary>
		/// Only Empty and details built for an unknown side have the Unknown side.
		/// </summary>
		public bool IsEmpty
		{
			get { return Side == BuySell.Unknown; }
		}

		/// <summary>
		/// The summary text is left out, so two details with the same side, price and volume are
		/// equal whatever their order types.
		/// </summary>
		public override bool Equals(object obj)
		{
			PriceDetail other = obj as PriceDetail;
			if (other != null)
				return Side == other.Side && TickPrice == other.TickPrice && WorkingVolume == other.WorkingVolume;
			return false;
		}

		public override int GetHashCode()
		{
			return Side.GetHashCode() ^ TickPrice.GetHashCode() ^ WorkingVolume.GetHashCode();
		}

		public override string ToString()
		{
			return string.Format("{0} {1}@{2} ({3})", Side, WorkingVolume, TickPrice, OrderTypeSummary);
		}
	}
}
