using System.Collections.Generic;
using DALLEDEX.T4Chart.Orders;

namespace DALLEDEX.T4Chart.Orders.ProfitLoss
{
	/// <summary>
	/// Matches fills first in, first out against open positions to track realized profit or loss
	/// and the unrealized value of what remains.
	/// </summary>
	class ProfitLossCalculator
	{
		IOrderInterface mOrderBook = null;
		private List<ProfitLossValue> mProfitLossEntries = new List<ProfitLossValue>();
		private double mNetProfitLoss = 0;
		private Queue<Position> mPositionQueue = new Queue<Position>();
		
		public ProfitLossCalculator()
		{
		}

		public ICollection<ProfitLossValue> ProfitValues { get { return mProfitLossEntries; } }

		public double NetProfitLoss { get { return mNetProfitLoss; } }

		public IOrderInterface OrderBook { get { return mOrderBook; } }

		/// <summary>
		/// Resets the calculator with a new order book from which fills are taken in order to calculate profit and loss.
		/// </summary>
		/// <param name="book">The order book interface.</param>
		public void Reset(IOrderInterface book)
		{
			mProfitLossEntries.Clear();
			mNetProfitLoss = 0;
			mPositionQueue.Clear();
			mOrderBook = book;
		}

		/// <summary>
		/// Returns unrealized profit or loss at the specified price.
		/// </summary>
		/// <param name="marketprice"></param>
		/// <returns></returns>
		public double GetUPL(double marketprice)
		{
			IOrderInterface b = mOrderBook;
			if (b == null)
				return 0;

			double totalPosition = 0;
			double costBasis = 0;
			Tracing.InfoTrace("ProfitLossCalculator.GetUPL(), MarketPrice: {0}, PointValue: {1}", marketprice, b.Market.PointValue);
			foreach (Position pos in mPositionQueue)
			{
				// Quantity is never negative, so the weighted average ignores side; for example, 2
				// at 100 and 1 at 103 give a cost basis of 101.
				costBasis += pos.Price * pos.Quantity;
				totalPosition += pos.Quantity;
				Tracing.InfoTrace("   POS: Price: {0}, Qty: {1}    cb: {2}   netcb: {3}   totalpos: {4}", pos.Price, pos.NetQty, pos.Price * pos.NetQty, costBasis, totalPosition);
			}
			double retval = 0;
			// An empty queue gives 0.
			if (totalPosition > 0)
			{
				costBasis /= totalPosition;
				Tracing.InfoTrace(" cb/totalpos = {0}", costBasis);
				// The gain is (market minus cost) times quantity and is not negated for a short
				// position, before conversion through the market's cash value.
				retval = (double)new Price((decimal)(totalPosition * (marketprice - costBasis))).ToCash(b.Market);
				Tracing.InfoTrace(" upl = (marketprice - cb) * mPointValue = ({0} - {1}) * {2} = {3}", marketprice, costBasis, b.Market.PointValue, retval);
			}
			return retval;
		}

		public double GetUPL(MarketDepthData mdd, UPLCalcType calctype)
		{
			if (calctype == UPLCalcType.BestBidOffer)
			{
				// A short position is valued at the best offer, a long one at the best bid, since
				// that is the price it would close at; no position gives 0.
				if (mPositionQueue.Count > 0)
				{
					Position pos = mPositionQueue.Peek();
					if (pos.Side == DALLEDEX.T4Chart.Orders.Side.Sell)
					{
						if (mdd.HasBestOffer)
							return GetUPL(mdd.BestOffer);
						else
							return 0;
					}
					else
					{
						if (mdd.HasBestBid)
							return GetUPL(mdd.BestBid);
						else
							return 0;
					}
				}
			}
			else
			{
				if (mdd.HasLastTrade)
					return GetUPL(mdd.LastTrade);
				else
					return 0;
			}
			return 0;
		}

		/// <summary>
		/// Adds a range of fills to the position stack.
		/// </summary>
		/// <param name="fills"></param>
		public void AddFillRange(IEnumerable<Fill> fills)
		{
			foreach (Fill f in fills)
				AddFill(f);
		}

		/// <summary>
		/// Adds a fill to the position stack.
		/// </summary>
		/// <param name="fill"></param>
		public void AddFill(Fill fill)
		{
			IOrderInterface b = mOrderBook;
			if (b == null)
			{
				Tracing.WarnTrace("ProfitLossCalculator.AddFill(), Calculator is not bound to an order book. Fills cannot be added.");
				return;
			}

			// position creation
			Position position = new Position(fill);

			// The queue only ever holds one side at a time: a fill either adds to it or offsets it
			// from the oldest entry forward.
			while (position.Quantity > 0)
			{
				// empty stack? put position on the stack
				if (mPositionQueue.Count == 0)
				{
					mPositionQueue.Enqueue(position);
					return;
				}

				Position top = mPositionQueue.Peek();
				// fill is the same side? add to the stack
				if (position.Side == top.Side)
				{
					mPositionQueue.Enqueue(position);
					return;
				}

				// offsetting
				int offsetQuantity = System.Math.Min(position.Quantity, top.Quantity);
				// compute realized profit
				double offsetPrice =
					position.Side == Side.Sell ?
						position.Price - top.Price :		// position is a new sell, top is a buy
						top.Price - position.Price;			// position is a new buy, top is a sell

				// Each offset adds its own entry, so one fill can produce several entries with the
				// same time.
				double plRealized = (double)new Price((decimal)(offsetPrice * offsetQuantity)).ToCash(b.Market);
				mNetProfitLoss += plRealized;
				
				// add a new profit loss entry.
				ProfitLossValue plEntry = new ProfitLossValue(position.Time, plRealized);
				mProfitLossEntries.Add(plEntry);

				// remove offsetted quantities in the position and top entries in the queue.
				position.Quantity -= offsetQuantity;
				top.Quantity -= offsetQuantity;

				//
				// remove empty positions from stack
				if (top.Quantity == 0)
					mPositionQueue.Dequeue();
			}
		}

		private class Position
		{
			public readonly System.DateTime Time;
			public readonly Side Side;
			public readonly double Price;
			public int Quantity;

			public Position(Fill fill)
			{
				Time = fill.Time;
				Side = fill.Side;
				Price = fill.Value;
				Quantity = fill.Volume;
			}

			/// <summary>
			/// Positive for buys and negative for sells.
			/// </summary>
			public int NetQty { get { return this.Side == Side.Buy ? Quantity : -Quantity; } }
		}
	}
}
