/*
 * Defines the market abstraction the chart works with. IMarket exposes contract details, session
 * statistics and conversions between price, display text, cash and tick increments. It also
 * provides trade-date lookup, market data subscription, and asynchronous chart data requests
 * answered through a ChartDataEventHandler callback. Its events report trades, settlements, mode
 * changes, open interest and detail updates. Readiness follows Initialize, IsReady and the
 * MarketReady event. IMarketPrice wraps a single price that can be converted or offset into new
 * IMarketPrice instances.
 */
namespace DALLEDEX.T4Chart.MarketData {
    using System;
    using System.Collections.Generic;
    using DALLEDEX.T4Grid.Types;


    /// <summary>
    /// Two result states; the first member's name is spelled Sucess and must be referenced that
    /// way.
    /// </summary>
    public enum DataRequestStatus { Sucess, Failed }

    /// <summary>
    /// Also inherits Price.IMarketConversion, so any implementation supplies that conversion
    /// contract too.
    /// </summary>
    public interface IMarket : IDisposable, Price.IMarketConversion {
        object HostObject { get;  }

        int ExpiryDate { get;  }
        string Description { get;  }
        string ContractDescription { get; }
        string ExpiryDescription { get; }
        bool IsPermissioned { get; set; }
        MarketMode MarketMode { get;  }
        /// <summary>
        /// Nullable statistics, so callers must handle null when no value is available.
        /// </summary>
        double? NetChange { get;  }
        double? NetChangePercent { get;  }
        int TotalTradedVolume { get; }
        double? LastTradePrice { get; }
        double? HighPrice { get; }
        double? LowPrice { get; }
        /// <summary>
        /// Conversion pairs between numeric price and display string, and between price and cash
        /// value.
        /// </summary>
        string PriceToDisplay(double price);
        double DisplayToPrice(string display);
        double CashToPrice(double cashvalue);
        double PriceToCash(double price);
        /// <summary>
        /// Factories producing IMarketPrice from a raw price, a display string or an increment
        /// count.
        /// </summary>
        IMarketPrice PriceFromPrice(double price);
        IMarketPrice PriceFromDisplay(string display);
        IMarketPrice PriceFromIncrements(int n);

        DateTime RemoteTime();
        
        /// <summary>
        /// Trade-date lookups: one for now, one for any given DateTime.
        /// </summary>
        DateTime GetCurrentTradeDate();
        DateTime GetTradeDate(DateTime date);

        void SubscribeToMarketData();
        void UnsubscribeMarketData();

        /// <summary>
        /// Starts a chart data request over a date range and returns a string, while the result is
        /// delivered later through the callback delegate.
        /// </summary>
        string BeginRequestChartData(DateTime startdate, DateTime enddate, ChartDataType datatype, ChartDataRequestApplication requestingapp, ChartDataEventHandler callback);
        
        event EventHandler MarketDetailsUpdate;
        event MarketModeChangeEventHandler MarketModeChange;
        event MarketTradeEventHandler MarketTrade;
        event MarketSettlementEventHandler MarketSettlement;
        event EventHandler<MarketOpenInterestEventArgs> MarketOpenInterest;


        /// <summary>
        /// Initialize, IsReady and MarketReady together describe the readiness handshake.
        /// </summary>
        void Initialize();
        bool IsReady { get; }
        event EventHandler MarketReady;
    }

    public interface IMarketDepth {
        /// <summary>
        /// Depth ladders as tuples of nullable Price and an int, for the bid and offer sides.
        /// </summary>
        IEnumerable<(Price?, int)> BidPrices { get; }
        IEnumerable<(Price?, int)> OfferPrices { get; }
    }

    /// <summary>
    /// Handler delegates in the standard sender-plus-args shape, one per market event args type.
    /// </summary>
    public delegate void ChartDataEventHandler (object sender, ChartDataEventArgs e);
    public delegate void MarketTradeEventHandler (object sender, MarketTradeEventArgs e);
    public delegate void MarketSettlementEventHandler (object sender, MarketSettlementEventArgs e);
    public delegate void MarketModeChangeEventHandler(object sender, MarketModeChangeEventArgs e);

    public interface IMarketPrice {
        IMarket Market { get;  }
        double Price { get; }
        string Display { get; }
        int Increments { get; }
        /// <summary>
        /// AddPrice and AddIncrements offset the current price, while the From methods build from
        /// absolute inputs; all return IMarketPrice.
        /// </summary>
        IMarketPrice AddPrice(double price);
        IMarketPrice AddIncrements(int n);
        IMarketPrice FromPrice(double price);
        IMarketPrice FromDisplay(string display);
        IMarketPrice FromIncrements(int n);
    }

}
