/*
 * An inert IMarket with fixed answers. Price conversions are identity, subscriptions and chart
 * requests do nothing, and it always reports ready and permissioned. No event on it is ever
 * raised. One shared Instance serves every caller.
 */
using System;

namespace DALLEDEX.T4Chart.MarketData
{
	internal class EmptyMarket : IMarket, IDisposable, Price.IMarketConversion
	{
		/// <summary>
		/// The only instance: the constructor is private, and the static constructor builds it
		/// before first use.
		/// </summary>
		public static readonly EmptyMarket Instance;

		static EmptyMarket()
		{
			Instance = new EmptyMarket();
		}

		// Explicit no-operation to prevent compiler warnings for events 
		// ...that are no longer receiving listeners.
		private void NoOperation()
		{
			if (this.MarketDetailsUpdate != null) { }
			if (this.MarketModeChange != null) { }
			if (this.MarketTrade != null) { }
			if (this.MarketSettlement != null) { }
			if (this.MarketReady != null) { }
		}


		public event EventHandler MarketDetailsUpdate;
		public event MarketModeChangeEventHandler MarketModeChange;
		public event MarketTradeEventHandler MarketTrade;
		public event MarketSettlementEventHandler MarketSettlement;
		public event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;
		public event EventHandler MarketReady;


		private int mDecimals = 0;
		private decimal mPointValue = 1;

		private Price mMinPriceIncrement = new Price(1m);

		private EmptyMarket()
		{
		}


		public object HostObject
		{
			get { return null; }
		}

		public string MarketID
		{
			get { return "NO_MARKET"; }
		}
		public int ExpiryDate
		{
			get { return 20000100; }
		}
		public string Description
		{
			get	{ return "N/A"; }
		}
		public string ContractDescription
		{
			get { return "N/A"; }
		}
		public string ExpiryDescription
		{
			get { return String.Empty; }
		}


		/// <summary>
		/// The setter discards its value, so reading back always yields DepthBuffer.None.
		/// </summary>
		public DepthBuffer DepthBuffer
		{
			get	{ return DepthBuffer.None; }
			set { }
		}

		/// <summary>
		/// Writes are ignored, so this reads true whatever a caller assigns.
		/// </summary>
		public bool IsPermissioned
		{
			get { return true; }
			set { }
		}

		public MarketMode MarketMode
		{
			get	{ return MarketMode.None; }
		}

		/// <summary>
		/// Change values are zero rather than null, while the trade, high and low prices below are
		/// null.
		/// </summary>
		public double? NetChange
		{
			get	{ return 0.0; }
		}
		public double? NetChangePercent
		{
			get	{ return 0.0; }
		}

		public int TotalTradedVolume
		{
			get	{ return 0; }
		}
		public double? LastTradePrice
		{
			get	{ return null; }
		}
		public double? HighPrice
		{
			get { return null; }
		}
		public double? LowPrice
		{
			get { return null; }
		}

		/// <summary>
		/// Uses the double's default formatting with no market-specific decimals or fraction style.
		/// </summary>
		public string PriceToDisplay(double price)
		{
			return String.Format("{0}", price);
		}
		/// <summary>
		/// Unparseable or empty text gives 0.0 instead of throwing: "abc" yields 0.0, while "12.5"
		/// yields 12.5.
		/// </summary>
		public double DisplayToPrice(string display)
		{
			// Don't let any exceptions propagate.
			double result = 0.0;

			if (double.TryParse(display, out result))
				return result;
			
			return 0.0;
		}

		/// <summary>
		/// Cash and price are the same number here, which agrees with PointValue being 1.
		/// </summary>
		public double CashToPrice(double cashvalue)
		{
			return cashvalue;
		}

		public double PriceToCash(double tickprice)
		{
			return tickprice;
		}

		public IMarketPrice PriceFromPrice(double price)
		{
			return new MarketPrice(this, price);
		}

		public IMarketPrice PriceFromDisplay(string display)
		{
			double price = DisplayToPrice(display);
			return new MarketPrice(this, price);
		}

		/// <summary>
		/// The count n is used directly as the price; with MinPriceIncrement at 1, for example, 3
		/// increments become price 3.0.
		/// </summary>
		public IMarketPrice PriceFromIncrements(int n)
		{
			return new MarketPrice(this, n);
		}

		public DateTime RemoteTime()
		{
			return HighResolutionDateTime.Now;
		}

		/// <summary>
		/// The trade date comes from the calendar date alone through DateRange.PruneDate, with no
		/// session or expiry rules.
		/// </summary>
		public DateTime GetCurrentTradeDate()
		{
			return DateRange.PruneDate(HighResolutionDateTime.Now);
		}
		public DateTime GetTradeDate(DateTime date)
		{
			return DateRange.PruneDate(date);
		}


		public void SubscribeToMarketData()
		{
		}
		public void UnsubscribeMarketData()
		{
		}


		/// <summary>
		/// Returns an empty request id and never invokes the callback, so no chart data is ever
		/// delivered.
		/// </summary>
		public string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype,
			ChartDataRequestApplication requestingapp, ChartDataEventHandler callback)
		{
			return String.Empty;
		}
		public void Initialize()
		{
		}


		public bool IsReady
		{
			get	{ return true; }
		}


		public void Dispose()
		{
		}



		public int Decimals
		{
			get { return mDecimals; }
		}

		public string PriceCode
		{
			get { return ""; }
		}

		public Price MinPriceIncrement
		{
			get { return mMinPriceIncrement; }
		}

		public VPT VPT
		{
			get { return null; }
		}

		public Price? MinCabPrice
		{
			get { return null; }
		}

		public int RealDecimals
		{
			get { return 0; }
		}

		public int ClearingDecimals
		{
			get { return 0; }
		}

		public decimal PointValue
		{
			get { return mPointValue; }
		}

		public int YieldYears
		{
			get { return 0; }
		}

		public double YieldParValue
		{
			get { return 0; }
		}

		public double YieldRate
		{
			get { return 0; }
		}

		public int YieldValueDenominator
		{
			get { return 0; }
		}

		public double YieldRedemption
		{
			get { return 0; }
		}

		public double YieldPaymentsPerYear
		{
			get { return 0; }
		}

		public int YieldBasis
		{
			get { return 0; }
		}
	}
}
