using System;
using System.ComponentModel;
using DALLEDEX.Automation.TaskDef.Triggers;
using DALLEDEX.T4Grid.Configuration;
using DALLEDEX.T4Grid.Configuration.GridEditors;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace DALLEDEX.Automation.Alerts
{
	/// <summary>
	/// Alert configurable settings.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	[Configurable("Market Alert Config", "User market alert configurable settings.")]
	public class MarketAlertConfig : IConfigurable
	{
		#region data members
		/// <summary>
		/// New GUID per instance and not saved.
		/// </summary>
		readonly string mConfigId = Guid.NewGuid().ToString();
		#endregion data members
		#region serializable data properties
		/// <summary>
		/// The exchange ID for the market we are watching.
		/// </summary>
		[JsonProperty()]
		public string ExchangeID { get; set; } = "";

		/// <summary>
		/// The contract ID for the market we are watching.
		/// </summary>
		[JsonProperty()]
		public string ContractID { get; set; } = "";

		/// <summary>
		/// The market ID we are watching.
		/// </summary>
		[JsonProperty()]
		public string MarketID { get; set; } = "";

		/// <summary>
		/// If the alert is on the delayed market.
		/// </summary>
		[DefaultValue(false)]
		[JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
		public bool Delayed { get; set; } = false;

		/// <summary>
		/// The value to watch.
		/// </summary>
		[PropertyConfig("Trigger On",
			"What value to watch.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public MarketValue AlertOn { get; set; } = MarketValue.LastTradePrice;

		/// <summary>
		/// How to compare the watched price value to the target.
		/// </summary>
		[PropertyConfig("When",
			"How to compare the watched price value to the target value.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public PriceCompare PriceComparison { get; set; } = PriceCompare.Hits;

		/// <summary>
		/// How to compare the watched price value to the target.
		/// </summary>
		[PropertyConfig("When",
			"How to compare the watched price value to the target value.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty]
		[JsonConverter(typeof(StringEnumConverter))]
		public HighLowCompare HighLowComparison { get; set; } = HighLowCompare.Changes;

		/// <summary>
		/// How to compare the watched volume value to the target.
		/// </summary>
		[PropertyConfig("When",
			"How to compare the watched volume value to the target value.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public BidOfferVolumeCompare BidOfferVolumeComparison { get; set; } = BidOfferVolumeCompare.DropsBelow;

		/// <summary>
		/// How to compare the watched volume value to the target.
		/// </summary>
		[PropertyConfig("When",
			"How to compare the watched volume value to the target value.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public TradedVolumeCompare TradedVolumeComparison { get; set; } = TradedVolumeCompare.AccumulatesWithin;

		/// <summary>
		/// How to compare the watched volume value to the target.
		/// </summary>
		[PropertyConfig("When",
			"How to compare the watched volume value to the target value.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public TradedVolumePriceCompare TradedVolumePriceComparison { get; set; } = TradedVolumePriceCompare.AtPrice;

		/// <summary>
		/// How to compare the watched volume value to the target.
		/// </summary>
		[PropertyConfig("When",
			"How to compare the watched volume value to the target value.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		[JsonConverter(typeof(StringEnumConverter))]
		public TotalTradedVolumeCompare TotalTradedVolumeComparison { get; set; } = TotalTradedVolumeCompare.RisesAbove;

		/// <summary>
		/// Last trade spread flag.
		/// </summary>
		[JsonProperty]
		public bool LastTradeSpread { get; set; }

		/// <summary>
		/// Implied price display type.
		/// </summary>
		[JsonProperty]
		public ImpliedPriceType ImpliedPriceDisplay { get; set; }

		/// <summary>
		/// Held settlement flag.
		/// </summary>
		[JsonProperty]
		public bool UseHeldSettlement { get; set; }

		/// <summary>
		/// Alert description.
		/// </summary>
		[JsonProperty]
		public string Description { get; set; }

		/// <summary>
		/// The target price value.
		/// </summary>
		[PropertyConfig("Target Price",
			"The target price.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty]
		public Price? TargetPrice { get; set; }

		/// <summary>
		/// The target volume value.
		/// </summary>
		[PropertyConfig("Target Volume",
			"The target price.",
			MinValue = 0,
			CustomGroup = "Trigger"
			)]
		[JsonProperty]
		public int TargetVolume { get; set; }

		/// <summary>
		/// The volume target time span.
		/// </summary>
		[PropertyConfig("Time Span",
			"Time span within target value must accumulate.",
			CustomGroup = "Trigger"
			)]
		[JsonProperty()]
		public TimeSpanValue TargetTimeSpan { get; set; } = new TimeSpanValue(0, 0, 0);
		#endregion serializable data properties
		#region special serialize methods
		/// <summary>
		/// Each ShouldSerialize writes only the comparison that fits AlertOn. For example, with
		/// BidVolume only BidOfferVolumeComparison and TargetVolume are written, and
		/// PriceComparison and TargetPrice are dropped.
		/// </summary>
		public bool ShouldSerializePriceComparison() => AlertOn == MarketValue.LastTradePrice ||
															AlertOn == MarketValue.BestBidPrice ||
															AlertOn == MarketValue.BestOfferPrice ||
															AlertOn == MarketValue.SettlementPrice;
		public bool ShouldSerializeHighLowComparison() => AlertOn == MarketValue.HighPrice ||
															AlertOn == MarketValue.LowPrice;
		public bool ShouldSerializeBidOfferVolumeComparison() => AlertOn == MarketValue.BidVolume ||
															AlertOn == MarketValue.OfferVolume;
		/// <summary>
		/// TradedVolume writes both its comparison and its price comparison.
		/// </summary>
		public bool ShouldSerializeTradedVolumeComparison() => AlertOn == MarketValue.TradedVolume;
		public bool ShouldSerializeTradedVolumePriceComparison() => AlertOn == MarketValue.TradedVolume;
		public bool ShouldSerializeTotalTradedVolumeComparison() => AlertOn == MarketValue.TotalTradedVolume;
		/// <summary>
		/// Written for the four price values and TradedVolume, and for High or Low only when the
		/// comparison is Reaches.
		/// </summary>
		public bool ShouldSerializeTargetPrice() => ShouldSerializePriceComparison() ||
													AlertOn == MarketValue.TradedVolume ||
													((AlertOn == MarketValue.HighPrice ||
															AlertOn == MarketValue.LowPrice) &&
															HighLowComparison == HighLowCompare.Reaches);
		/// <summary>
		/// Written for all four volume values; this matches the "Volume" name test in
		/// FilterProperty.
		/// </summary>
		public bool ShouldSerializeTargetVolume() => AlertOn == MarketValue.BidVolume ||
															AlertOn == MarketValue.OfferVolume ||
															AlertOn == MarketValue.TradedVolume ||
															AlertOn == MarketValue.TotalTradedVolume;
		/// <summary>
		/// Written only when the chosen comparison is AccumulatesWithin. For example,
		/// TotalTradedVolume with RisesAbove leaves the time span out.
		/// </summary>
		public bool ShouldSerializeTargetTimeSpan() => (AlertOn == MarketValue.TradedVolume && 
															TradedVolumeComparison == TradedVolumeCompare.AccumulatesWithin) ||
														(AlertOn == MarketValue.TotalTradedVolume && 
															TotalTradedVolumeComparison == TotalTradedVolumeCompare.AccumulatesWithin);
		#endregion special serialize methods
		#region compare/category enum values
		/// <summary>
		/// Value to observe in the trigger.
		/// </summary>
		public enum MarketValue
		{
			/// <summary>
			/// Member names matter in two places. FilterProperty tests them with EndsWith("Price")
			/// and EndsWith("Volume"), and StringEnumConverter stores them in the JSON. Renaming a
			/// member changes which targets show and stops saved alerts from loading.
			/// </summary>
			[Description("Last Trade Price")]
			LastTradePrice,

			[Description("Best Bid Price")]
			BestBidPrice,

			[Description("Best Offer Price")]
			BestOfferPrice,

			[Description("Settlement Price")]
			SettlementPrice,

			[Description("High Price")]
			HighPrice,

			[Description("Low Price")]
			LowPrice,

			[Description("Bid Volume")]
			BidVolume,

			[Description("Offer Volume")]
			OfferVolume,

			[Description("Traded Volume")]
			TradedVolume,

			[Description("Total Traded Volume")]
			TotalTradedVolume,
		}

		/// <summary>
		/// Price comparison choice.
		/// </summary>
		public enum PriceCompare
		{
			/// <summary>
			/// Names are stored in the JSON and mapped by ToValueCompare. A new member needs a case
			/// there, or it falls back to Hits.
			/// </summary>
			[Description("Hits")]
			Hits,

			[Description("Hits from Below")]
			HitsFromBelow,

			[Description("Hits from Above")]
			HitsFromAbove,

			[Description("Crosses")]
			Crosses,

			[Description("Rises Above")]
			RisesAbove,

			[Description("Falls Below")]
			FallsBelow,

			[Description("Changes from")]
			ChangesFrom,
		}

		/// <summary>
		/// High/Low price comparison choice.
		/// </summary>
		public enum HighLowCompare
		{
			/// <summary>
			/// Changes is shown as "Reaches a New Value". Only Reaches uses TargetPrice.
			/// </summary>
			[Description("Reaches a New Value")]
			Changes,

			[Description("Reaches Value")]
			Reaches,
		}

		/// <summary>
		/// Bid/Offer volume comparison choice.
		/// </summary>
		public enum BidOfferVolumeCompare
		{
			[Description("Drops Below")]
			DropsBelow,

			[Description("Rises Above")]
			RisesAbove,
		}

		/// <summary>
		/// Traded volume category.
		/// </summary>
		public enum TradedVolumeCompare
		{
			/// <summary>
			/// AccumulatesWithin is the only choice that brings in TargetTimeSpan.
			/// </summary>
			[Description("Accumulates Within (Time)")]
			AccumulatesWithin,

			[Description("Reaches Value")]
			Reaches,
		}

		/// <summary>
		/// Traded volume price category.
		/// </summary>
		public enum TradedVolumePriceCompare
		{
			[Description("At or Above Price")]
			AtOrAbovePrice,

			[Description("At Price")]
			AtPrice,

			[Description("At or Below Price")]
			AtOrBelowPrice,
		}

		/// <summary>
		/// Total traded volume category.
		/// </summary>
		public enum TotalTradedVolumeCompare
		{
			[Description("Rises Above")]
			RisesAbove,

			/// <summary>
			/// AccumulatesWithin is the only choice that brings in TargetTimeSpan.
			/// </summary>
			[Description("Accumulates Within (Time)")]
			AccumulatesWithin,
		}

		#endregion compare/category enum values
		#region IConfigurable Members
		/// <summary>
		/// Property grid object name.
		/// </summary>
		public string ObjectName
		{
			get { return "Market Alert"; }
		}

		/// <summary>
		/// Unique object id
		/// </summary>
		public string ObjectId
		{
			get { return mConfigId; }
		}

		/// <summary>
		/// The configurables category.
		/// </summary>
		public string Category
		{
			get { return "Alert Details"; }
		}

		/// <summary>
		/// Property grid call to see what property to filter out.
		/// </summary>
		public bool FilterProperty(string propertyname)
		{
			// Returning true hides the property. Each comparison shows only for its own group of
			// AlertOn values.
			if (propertyname == nameof(PriceComparison))
				if (AlertOn != MarketValue.BestBidPrice &&
					AlertOn != MarketValue.BestOfferPrice &&
					AlertOn != MarketValue.LastTradePrice &&
					AlertOn != MarketValue.SettlementPrice)
					return true;
			if (propertyname == nameof(HighLowComparison))
				if (AlertOn != MarketValue.HighPrice &&
					AlertOn != MarketValue.LowPrice)
					return true;
			if (propertyname == nameof(BidOfferVolumeComparison))
				if (AlertOn != MarketValue.BidVolume &&
					AlertOn != MarketValue.OfferVolume)
					return true;
			if (propertyname == nameof(TradedVolumeComparison))
				if (AlertOn != MarketValue.TradedVolume)
					return true;
			if (propertyname == nameof(TradedVolumePriceComparison))
				if (AlertOn != MarketValue.TradedVolume)
					return true;
			if (propertyname == nameof(TotalTradedVolumeComparison))
				if (AlertOn != MarketValue.TotalTradedVolume)
					return true;
			if (propertyname == nameof(TargetPrice))
			{
				// Shown for values whose name ends in "Price" and also for BidVolume, OfferVolume
				// and TradedVolume. TotalTradedVolume is the only value that hides it here.
				if (!AlertOn.ToString().EndsWith("Price") &&
					AlertOn != MarketValue.BidVolume &&
					AlertOn != MarketValue.OfferVolume &&
					AlertOn != MarketValue.TradedVolume)
					return true;
				// High and Low need a target only when the comparison is Reaches.
				if ((AlertOn == MarketValue.HighPrice ||
					AlertOn == MarketValue.LowPrice) &&
					HighLowComparison != HighLowCompare.Reaches)
					return true;
			}
			// Shown only for the four values whose name ends in "Volume".
			if (propertyname == nameof(TargetVolume))
				if (!AlertOn.ToString().EndsWith("Volume"))
					return true;
			// Shown only for TradedVolume or TotalTradedVolume, and then only when that value's
			// comparison is AccumulatesWithin.
			if (propertyname == nameof(TargetTimeSpan))
			{
				if (AlertOn != MarketValue.TradedVolume &&
					AlertOn != MarketValue.TotalTradedVolume)
					return true;
				if (AlertOn == MarketValue.TradedVolume &&
					TradedVolumeComparison != TradedVolumeCompare.AccumulatesWithin)
					return true;
				if (AlertOn == MarketValue.TotalTradedVolume &&
					TotalTradedVolumeComparison != TotalTradedVolumeCompare.AccumulatesWithin)
					return true;
			}
			// Any name not tested above is never hidden.
			return false;
		}

		/// <summary>
		/// Call to see if a property is enabled.
		/// </summary>
		/// <param name="propertyname">Property name.</param>
		/// <returns>Enalbed boolean.</returns>
		public bool IsEnabled(string propertyname)
		{
			// All properties are always editable; hiding is done only by FilterProperty.
			return true;
		}
		#endregion IConfigurable Members
	}
}
