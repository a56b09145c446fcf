using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Drawing.Drawing2D;
using System.Linq;
using System.Windows.Forms;
using DALLEDEX;
using DALLEDEX.T4Chart.Controls;
using DALLEDEX.T4Chart.Util;
using DALLEDEX.T4Grid.Types;

namespace DALLEDEX.T4Chart.Orders
{
	/// <summary>
	/// Represents the working orders for one account on one instrument.
	/// </summary>
	public class PositionWorkingOrders
	{
		/// <summary>
		/// Instrument ID for the position.
		/// </summary>
		public readonly string MarketID;

		/// <summary>
		/// The account ID for the position.
		/// </summary>
		public readonly string AccountID;

		/// <summary>
		/// Working buy volume by price.
		/// </summary>
		private Dictionary<double, int> mWorkingBuyVolume;

		/// <summary>
		/// Working sell volume by price.
		/// </summary>
		private Dictionary<double, int> mWorkingSellVolume;

		/// <summary>
		/// Order detail map by order ID.
		/// </summary>
		private Dictionary<string, IOrderDetail> mOrderDetails;

		/// <summary>
		/// Full set of buy price details.
		/// </summary>
		private List<PriceDetail> mBuyPriceDetails;

		/// <summary>
		/// Buy price details organized by price (tick value).
		/// </summary>
		private Dictionary<double, PriceDetail> mBuyPriceDetailsByPrice;

		/// <summary>
		/// Full set of sell price details.
		/// </summary>
		private List<PriceDetail> mSellPriceDetails;

		/// <summary>
		/// Sell price details organized by price (tick value).
		/// </summary>
		private Dictionary<double, PriceDetail> mSellPriceDetailsByPrice;

		/// <summary>
		/// True price range for the td_workingorders.
		/// </summary>
		private Range<double> mPriceRange = Range<double>.Empty;

		/// <summary>
		/// Create an empty working order list.
		/// </summary>
		/// <param name="acctid">The account ID.</param>
		/// <param name="marketid">The market ID.</param>
		public PositionWorkingOrders(string acctid, string marketid)
		{
			// The volume maps and the order map start empty; the price detail lists stay null
			// until first read, when they are built from the order map.
			AccountID = acctid;
			MarketID = marketid;
			mWorkingBuyVolume = new Dictionary<double, int>();
			mWorkingSellVolume = new Dictionary<double, int>();
			mOrderDetails = new Dictionary<string, IOrderDetail>();
		}

		/// <summary>
		/// Create a full object.
		/// </summary>
		/// <param name="acctid">Account ID.</param>
		/// <param name="marketid">Market ID.</param>
		/// <param name="wrkbidvol">Working bid volume.</param>
		/// <param name="wrkoffervol">Working offer volume.</param>
		private PositionWorkingOrders(string acctid, string marketid, Dictionary<double,int> wrkbidvol, Dictionary<double,int> wrkoffervol, Dictionary<string,IOrderDetail> orddet)
		{
			// The maps are taken as given, not copied; UpdateOrders and RemoveOrders hand in fresh
			// copies so the previous object is never altered.
			AccountID = acctid;
			MarketID = marketid;
			mWorkingBuyVolume = wrkbidvol;
			mWorkingSellVolume = wrkoffervol;
			mOrderDetails = orddet;
		}

		/// <summary>
		/// Returns the working volume at the given tick price for a Buy.
		/// </summary>
		/// <param name="priceTicks">The price in ticks.</param>
		public int BuyVolume(double priceTicks)
		{
			int retval = 0;
			// TryGetValue sets retval to 0 when the price has no working buy volume, so an absent
			// level reads as zero.
			mWorkingBuyVolume.TryGetValue(priceTicks,out retval);
			return retval;
		}

		/// <summary>
		/// Returns the working volume at the given tick price for a Sell.
		/// </summary>
		/// <param name="priceTicks">The price in ticks.</param>
		public int SellVolume(double priceTicks)
		{
			int retval = 0;
			// An absent price level reads as zero sell volume.
			mWorkingSellVolume.TryGetValue(priceTicks, out retval);
			return retval;
		}


		/// <summary>
		/// Returns a list of price levels to display order summaries for.
		/// </summary>
		public IEnumerable<PriceDetail> PriceDetails
		{
			get
			{
				// Built lazily on first use; the object's maps never change after construction, so
				// the cached lists stay valid for its lifetime.
				if (mBuyPriceDetails == null)
				{
					InitializePriceDetails();
				}
				// Buys come first, highest price first, then sells, lowest price first, as sorted
				// in InitializePriceDetails.
				foreach (PriceDetail pd in mBuyPriceDetails)
					yield return pd;
				foreach (PriceDetail pd in mSellPriceDetails)
					yield return pd;
			}
		}

		/// <summary>
		/// Returns all buy price details.
		/// </summary>
		/// <returns></returns>
		public IEnumerable<PriceDetail> GetBuyPriceDetails()
		{
			if (mBuyPriceDetails == null)
			{
				InitializePriceDetails();
			}
			return mBuyPriceDetails;
		}

		/// <summary>
		/// Returns buy prices details for a given price (tick value).
		/// </summary>
		/// <param name="priceTicks">The price (tick value).</param>
		/// <returns>Price details, PriceDetail.Empty if not found.</returns>
		public PriceDetail GetBuyPriceDetails(double priceTicks)
		{
			// All four detail collections are built together, so checking any one of them is
			// enough.
			if (mBuyPriceDetailsByPrice == null)
			{
				InitializePriceDetails();
			}
			PriceDetail retval;
			if (!mBuyPriceDetailsByPrice.TryGetValue(priceTicks, out retval))
			{
				retval = PriceDetail.Empty;
			}
			return retval;
		}

		/// <summary>
		/// Returns all sell price details.
		/// </summary>
		public IEnumerable<PriceDetail> GetSellPriceDetails()
		{
			if (mSellPriceDetails == null)
			{
				InitializePriceDetails();
			}
			return mSellPriceDetails;
		}

		/// <summary>
		/// Returns sell prices details for a given price (tick value).
		/// </summary>
		/// <param name="priceTicks">The price (tick value).</param>
		/// <returns>Price details, PriceDetail.Empty if not found.</returns>
		public PriceDetail GetSellPriceDetails(double priceTicks)
		{
			if (mSellPriceDetailsByPrice == null)
			{
				InitializePriceDetails();
			}
			PriceDetail retval;
			if (!mSellPriceDetailsByPrice.TryGetValue(priceTicks, out retval))
			{
				retval = PriceDetail.Empty;
			}
			return retval;
		}

		/// <summary>
		/// Returns price details for a given side and price (tick value).
		/// </summary>
		/// <param name="side">The order side.</param>
		/// <param name="priceTicks">The price (tick value).</param>
		/// <returns>Price details, PriceDetail.Empty if not found.</returns>
		public PriceDetail GetPriceDetails(BuySell side, double priceTicks)
		{
			//
			// branch shortcuts for buy and sell.
			//
			if (side == BuySell.Buy)
				return GetBuyPriceDetails(priceTicks);
			else if (side == BuySell.Sell)
				return GetSellPriceDetails(priceTicks);

			//
			// return an empty set.
			//
			return PriceDetail.Empty;
		}

		/// <summary>
		/// Returns the possible price range represented by this td_workingorders, in TICKS.
		/// </summary>
		/// <returns></returns>
		public Range<double> TickPriceRange()
		{
			// mPriceRange is kept between calls and only ever grows; it starts as Range.Empty and
			// expands to include every working buy and sell price.
			foreach (double price in mWorkingBuyVolume.Keys)
				mPriceRange = mPriceRange.Expanded(price);
			foreach (double price in mWorkingSellVolume.Keys)
				mPriceRange = mPriceRange.Expanded(price);
			return mPriceRange;
		}

		/// <summary>
		/// Initialize price detail.
		/// </summary>
		private void InitializePriceDetails()
		{
			// Orders are grouped by side and working price; an order with no working price is
			// grouped at 0, the same key AddOrder used for its volume.
			mBuyPriceDetails = new List<PriceDetail>();
			mSellPriceDetails = new List<PriceDetail>();
			mBuyPriceDetailsByPrice = new Dictionary<double, PriceDetail>();
			mSellPriceDetailsByPrice = new Dictionary<double, PriceDetail>();

			//
			// build map of buy order details by price.
			//
			Dictionary<double, List<IOrderDetail>> buyMap = new Dictionary<double, List<IOrderDetail>>();
			Dictionary<double, List<IOrderDetail>> sellMap = new Dictionary<double, List<IOrderDetail>>();
			foreach (IOrderDetail od in mOrderDetails.Values)
			{
				// The decimal price is turned into a double so the grouping keys match the keys of
				// the volume maps.
				double prc = Convert.ToDouble(od.WorkingPrice ?? 0m);
				if (od.Side == BuySell.Buy)
				{
					List<IOrderDetail> dets;
					if (!buyMap.TryGetValue(prc, out dets))
					{
						dets = new List<IOrderDetail>();
						buyMap.Add(prc, dets);
					}
					dets.Add(od);
				}
				else if (od.Side == BuySell.Sell)
				{
					List<IOrderDetail> dets;
					if (!sellMap.TryGetValue(prc, out dets))
					{
						dets = new List<IOrderDetail>();
						sellMap.Add(prc, dets);
					}
					dets.Add(od);
				}

			}

			//
			// build buy/sell lists of price detail.
			//
			foreach (double prc in buyMap.Keys)
			{
				// Each group holds at least one order, so ComputePriceDetail never returns null
				// here.
				PriceDetail pd = ComputePriceDetail(buyMap[prc]);
				mBuyPriceDetails.Add(pd);
				mBuyPriceDetailsByPrice[pd.TickPrice] = pd;
			}
			foreach (double prc in sellMap.Keys)
			{
				PriceDetail pd = ComputePriceDetail(sellMap[prc]);
				mSellPriceDetails.Add(pd);
				mSellPriceDetailsByPrice[pd.TickPrice] = pd;
			}

			// Buys are sorted by descending price and sells by ascending price, so each side runs
			// outward from the prices nearest the market.
			mBuyPriceDetails.Sort(delegate(PriceDetail a, PriceDetail b) { return b.TickPrice.CompareTo(a.TickPrice); });
			mSellPriceDetails.Sort(delegate(PriceDetail a, PriceDetail b) { return a.TickPrice.CompareTo(b.TickPrice); });
		}

		private PriceDetail ComputePriceDetail(List<IOrderDetail> orderDetails)
		{
			// An empty list gives null rather than PriceDetail.Empty; callers must pass at least
			// one order.
			if (orderDetails.Count == 0)
				return null;

			// Every order in the list shares the same side and price, so the first one stands for
			// the level.
			BuySell side = orderDetails[0].Side;
			double prc = Convert.ToDouble(orderDetails[0].WorkingPrice ?? 0m);
			int wvol = 0;
			Dictionary<string, int> countByType = new Dictionary<string,int>();
			// Sorting by price type fixes the order in which the type summaries appear in the
			// text.
			orderDetails.Sort(delegate(IOrderDetail a, IOrderDetail b) { return a.PriceType.CompareTo(b.PriceType); });
			foreach (IOrderDetail od in orderDetails)
			{
				// Volume is summed per type summary; for example, two limit orders of 3 and 2 give
				// a single entry "Limit x5".
				wvol += od.WorkingVolume;
				if (!countByType.ContainsKey(od.OrderTypeSummary))
					countByType[od.OrderTypeSummary] = od.WorkingVolume;
				else
					countByType[od.OrderTypeSummary] += od.WorkingVolume;
			}

			List<string> orderDetailSummaries = new List<string>();
			foreach (IOrderDetail od in orderDetails)
			{
				// Each type is removed once written, so it appears only once, at the position of
				// its first order in the sorted list.
				if (countByType.ContainsKey(od.OrderTypeSummary))
				{
					orderDetailSummaries.Add(string.Format("{0} x{1}", od.OrderTypeSummary, countByType[od.OrderTypeSummary]));
					countByType.Remove(od.OrderTypeSummary);
				}
			}
			string summaryStrings = string.Join(", ", orderDetailSummaries);
			PriceDetail pd = new PriceDetail(side, prc, wvol, summaryStrings);
			return pd;
		}

		/// <summary>
		/// Returns an object that includes updated order information.
		/// </summary>
		/// <param name="prev">The previous object.</param>
		/// <param name="orders">The set of updated orders.</param>
		public static PositionWorkingOrders UpdateOrders(PositionWorkingOrders prev, IEnumerable<IOrderDetail> orders)
		{
			// The previous object's maps are copied, so prev stays unchanged and can be returned
			// as is when nothing changes.
			Dictionary<double, int> wrkbuyvol = new Dictionary<double, int>(prev.mWorkingBuyVolume);
			Dictionary<double, int> wrksellvol = new Dictionary<double, int>(prev.mWorkingSellVolume);
			Dictionary<string, IOrderDetail> orderDetails = new Dictionary<string, IOrderDetail>(prev.mOrderDetails);
			bool changed = false;
			foreach (IOrderDetail od in orders)
			{
				// An update is applied as remove-then-add: the order's old volume comes out at its
				// old price, and the new state goes in only if it is still working.
				changed |= RemoveOrder(od, wrkbuyvol, wrksellvol, orderDetails);
				changed |= AddOrder(od, wrkbuyvol, wrksellvol, orderDetails);
			}
			if (changed)
				return new PositionWorkingOrders(prev.AccountID, prev.MarketID, wrkbuyvol, wrksellvol, orderDetails);
			else
				return prev;
		}

		/// <summary>
		/// Returns an object that does not include orders from the remove set.
		/// </summary>
		/// <param name="prev">The previous object.</param>
		/// <param name="orders">The set of updated orders.</param>
		public static PositionWorkingOrders RemoveOrders(PositionWorkingOrders prev, IEnumerable<IOrderDetail> orders)
		{
			Dictionary<double, int> wrkbuyvol = new Dictionary<double, int>(prev.mWorkingBuyVolume);
			Dictionary<double, int> wrksellvol = new Dictionary<double, int>(prev.mWorkingSellVolume);
			Dictionary<string, IOrderDetail> orderDetails = new Dictionary<string, IOrderDetail>(prev.mOrderDetails);
			bool changed = false;
			foreach (IOrderDetail od in orders)
			{
				// Orders that are not currently held are skipped and do not count as a change.
				changed |= RemoveOrder(od, wrkbuyvol, wrksellvol, orderDetails);
			}
			if (changed)
				return new PositionWorkingOrders(prev.AccountID, prev.MarketID, wrkbuyvol, wrksellvol, orderDetails);
			else
				return prev;
		}

		/// <summary>
		/// Adds an order to the order detail.
		/// </summary>
		/// <param name="orddet">Map of order details by order ID.</param>
		/// <param name="wrkbuyvol">Map on which we update buy volume.</param>
		/// <param name="wrksellvol">Map on which we update sell volume.</param>
		/// <param name="order">The order being added.</param>
		private static bool AddOrder(IOrderDetail order, Dictionary<double, int> wrkbuyvol, Dictionary<double, int> wrksellvol, Dictionary<string, IOrderDetail> orddet)
		{
			bool changed = false;
			// Only active or partly filled orders with volume left are added; filled or cancelled
			// updates end after the removal step.
			if ((order.Status == OrderStatus.Active || order.Status == OrderStatus.PartiallyFilled) && order.WorkingVolume > 0)
			{
				double price = Convert.ToDouble(order.WorkingPrice ?? 0m);
				if (order.Side == BuySell.Buy)
				{
					if (wrkbuyvol.ContainsKey(price))
						wrkbuyvol[price] += order.WorkingVolume;
					else
						wrkbuyvol[price] = order.WorkingVolume;
					// Add throws on a duplicate order ID; callers remove the order first so the ID
					// is free.
					orddet.Add(order.OrderID, order);
					changed = true;
				}
				else if (order.Side == BuySell.Sell)
				{
					if (wrksellvol.ContainsKey(price))
						wrksellvol[price] += order.WorkingVolume;
					else
						wrksellvol[price] = order.WorkingVolume;
					orddet.Add(order.OrderID, order);
					changed = true;
				}
			}
			return changed;
		}

		/// <summary>
		/// Removes an order from the order detail.
		/// </summary>
		/// <param name="orddet">Map of order details by order ID.</param>
		/// <param name="wrkbuyvol">Map on which we update buy volume.</param>
		/// <param name="wrksellvol">Map on which we update sell volume.</param>
		/// <param name="order">The order being removed.</param>
		private static bool RemoveOrder(IOrderDetail order, Dictionary<double, int> wrkbuyvol, Dictionary<double, int> wrksellvol, Dictionary<string, IOrderDetail> orddet)
		{
			bool changed = false;
			IOrderDetail prev;
			// The stored copy, not the incoming update, gives the price, side and volume to take
			// back out.
			if (orddet.TryGetValue(order.OrderID, out prev))
			{
				double price = Convert.ToDouble(prev.WorkingPrice ?? 0m);
				if (prev.Side == BuySell.Buy)
				{
					int vol;
					if (wrkbuyvol.TryGetValue(price, out vol))
					{
						vol -= prev.WorkingVolume;
						// A level is dropped when its volume reaches zero or less, so the maps
						// never hold empty levels.
						if (vol > 0)
							wrkbuyvol[price] = vol;
						else
							wrkbuyvol.Remove(price);
					}
				}
				else
				{
					// Any side other than Buy is treated as a sell here.
					int vol;
					if (wrksellvol.TryGetValue(price, out vol))
					{
						vol -= prev.WorkingVolume;
					}
					if (vol > 0)
						wrksellvol[price] = vol;
					else
						wrksellvol.Remove(price);
				}
				// The order is removed from the detail map even if no volume entry was found at
				// its price.
				orddet.Remove(order.OrderID);
				changed = true;
			}
			return changed;
		}
	}
}
