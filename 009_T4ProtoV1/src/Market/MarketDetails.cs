/*
 * Defines a protocol buffer message, MarketDetails, with a nested LegItem message held in a
 * repeated list, and converts both to and from the protobuf binary wire format. Parsing starts at
 * Parser or MergeFrom(CodedInputStream), which pass the input to InternalMergeFrom. That method
 * dispatches on each wire tag and keeps unrecognised fields in _unknownFields so a later write
 * passes them on. Writing goes through WriteTo into InternalWriteTo, which emits only fields that
 * differ from their defaults, and CalculateSize has to count exactly those same bytes. Equals,
 * GetHashCode, the copy constructor and MergeFrom(other) each walk the same field list, so a new
 * field has to be added to every one of them.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Market {

  #region Messages
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public sealed partial class MarketDetails : pb::IMessage<MarketDetails>
      , pb::IBufferMessage
  {
    /// <summary>
    /// Static parser shared by all callers. Its factory returns a fresh empty MarketDetails on each
    /// call, so every parse through Parser fills its own instance and never reuses state from an
    /// earlier parse.
    /// </summary>
    private static readonly pb::MessageParser<MarketDetails> _parser = new pb::MessageParser<MarketDetails>(() => new MarketDetails());
    /// <summary>
    /// Holds fields read from the wire whose tags appear in no case of InternalMergeFrom. It stays
    /// null until the first such field arrives by parsing or merging. It takes part in Equals,
    /// GetHashCode, CalculateSize and InternalWriteTo, so those fields survive a read and a later
    /// write.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pb::MessageParser<MarketDetails> Parser { get { return _parser; } }

    /// <summary>
    /// Finds this message's reflection metadata by position, as entry 4 in the message list of the
    /// MarketReflection file descriptor. The index is tied to the order in which messages are
    /// declared in that descriptor.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pbr::MessageDescriptor Descriptor {
      get { return global::T4Proto.V1.Market.MarketReflection.Descriptor.MessageTypes[4]; }
    }

    /// <summary>
    /// Explicit IMessage implementation that forwards to the static Descriptor, so code that only
    /// holds an IMessage, such as the JSON formatter used by ToString, reaches the same metadata.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    /// <summary>
    /// Leaves every string empty, numbers at zero, enums at their zero member, sub-messages null
    /// and Legs as an empty list. These are exactly the values that InternalWriteTo skips, so a new
    /// instance serialises to zero bytes.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public MarketDetails()
    {
    }

    /// <summary>
    /// Builds an independent copy. Strings and numbers are assigned directly, which is enough
    /// because strings are immutable. Each non-null sub-message is cloned, so editing the copy's
    /// PointValue or timestamps leaves other untouched. A null sub-message stays null, so the field
    /// remains absent in the copy.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public MarketDetails(MarketDetails other) : this()
    {
      marketId_ = other.marketId_;
      exchangeId_ = other.exchangeId_;
      contractId_ = other.contractId_;
      expiryDate_ = other.expiryDate_;
      contractType_ = other.contractType_;
      decimals_ = other.decimals_;
      pointValue_ = other.pointValue_ != null ? other.pointValue_.Clone() : null;
      minPriceIncrement_ = other.minPriceIncrement_ != null ? other.minPriceIncrement_.Clone() : null;
      orderTypes_ = other.orderTypes_;
      activationDate_ = other.activationDate_ != null ? other.activationDate_.Clone() : null;
      lastTradingDate_ = other.lastTradingDate_ != null ? other.lastTradingDate_.Clone() : null;
      lastClientUpdateTime_ = other.lastClientUpdateTime_ != null ? other.lastClientUpdateTime_.Clone() : null;
      delistDate_ = other.delistDate_;
      exchangeDelistDate_ = other.exchangeDelistDate_;
      marketRef_ = other.marketRef_;
      group_ = other.group_;
      // legs_ is readonly and has no setter, so the copy has to get its own RepeatedField here
      // through Clone. Sharing one list would let adding a leg to one message change the other.
      legs_ = other.legs_.Clone();
      details_ = other.details_;
      strategyType_ = other.strategyType_;
      priceCode_ = other.priceCode_;
      realDecimals_ = other.realDecimals_;
      displayDecimals_ = other.displayDecimals_;
      clearingDecimals_ = other.clearingDecimals_;
      minCabPrice_ = other.minCabPrice_ != null ? other.minCabPrice_.Clone() : null;
      strikePrice_ = other.strikePrice_ != null ? other.strikePrice_.Clone() : null;
      volumeIncrement_ = other.volumeIncrement_;
      strategyRatio_ = other.strategyRatio_;
      disabled_ = other.disabled_;
      underlyingMarketId_ = other.underlyingMarketId_;
      vtt_ = other.vtt_;
      maintIntraMargin_ = other.maintIntraMargin_;
      maintMargin_ = other.maintMargin_;
      maintVolScan_ = other.maintVolScan_;
      // Unknown fields are carried over as well, so the copy writes the same unrecognised data as
      // its source.
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public MarketDetails Clone()
    {
      return new MarketDetails(this);
    }

    /// <summary>Field number for the "market_id" field.</summary>
    public const int MarketIdFieldNumber = 1;
    /// <summary>
    /// String fields start as the empty string, never null, and every string setter rejects null
    /// through CheckNotNull, which throws ArgumentNullException. Code that reads a string property
    /// therefore needs no null check. The empty string doubles as "not set" and is left out of the
    /// output.
    /// </summary>
    private string marketId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string MarketId {
      get { return marketId_; }
      set {
        marketId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "exchange_id" field.</summary>
    public const int ExchangeIdFieldNumber = 2;
    private string exchangeId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string ExchangeId {
      get { return exchangeId_; }
      set {
        exchangeId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "contract_id" field.</summary>
    public const int ContractIdFieldNumber = 3;
    private string contractId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string ContractId {
      get { return contractId_; }
      set {
        contractId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "expiry_date" field.</summary>
    public const int ExpiryDateFieldNumber = 4;
    /// <summary>
    /// Plain int in which zero means unset. Zero is never written, so a message that stores 0 and
    /// one that never set the field produce identical bytes and parse back the same way.
    /// </summary>
    private int expiryDate_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int ExpiryDate {
      get { return expiryDate_; }
      set {
        expiryDate_ = value;
      }
    }

    /// <summary>Field number for the "contract_type" field.</summary>
    public const int ContractTypeFieldNumber = 5;
    /// <summary>
    /// Defaults to the Unknown member, which is the enum's zero value. The writer, GetHashCode and
    /// MergeFrom all treat that member as unset, so explicitly setting Unknown cannot be told apart
    /// from never setting it.
    /// </summary>
    private global::T4Proto.V1.Common.ContractType contractType_ = global::T4Proto.V1.Common.ContractType.Unknown;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.ContractType ContractType {
      get { return contractType_; }
      set {
        contractType_ = value;
      }
    }

    /// <summary>Field number for the "decimals" field.</summary>
    public const int DecimalsFieldNumber = 6;
    private int decimals_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int Decimals {
      get { return decimals_; }
      set {
        decimals_ = value;
      }
    }

    /// <summary>Field number for the "point_value" field.</summary>
    public const int PointValueFieldNumber = 7;
    /// <summary>
    /// Sub-message fields have no default object: null means absent. The getter does not create an
    /// instance on demand, so readers must handle null. The setter accepts null, which clears the
    /// field.
    /// </summary>
    private global::T4Proto.V1.Common.Decimal pointValue_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.Decimal PointValue {
      get { return pointValue_; }
      set {
        pointValue_ = value;
      }
    }

    /// <summary>Field number for the "min_price_increment" field.</summary>
    public const int MinPriceIncrementFieldNumber = 8;
    private global::T4Proto.V1.Common.Price minPriceIncrement_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.Price MinPriceIncrement {
      get { return minPriceIncrement_; }
      set {
        minPriceIncrement_ = value;
      }
    }

    /// <summary>Field number for the "order_types" field.</summary>
    public const int OrderTypesFieldNumber = 9;
    private int orderTypes_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int OrderTypes {
      get { return orderTypes_; }
      set {
        orderTypes_ = value;
      }
    }

    /// <summary>Field number for the "activation_date" field.</summary>
    public const int ActivationDateFieldNumber = 10;
    /// <summary>
    /// Timestamp from the protobuf well-known types. Like the other sub-messages it stays null
    /// until it is assigned, parsed or merged in.
    /// </summary>
    private global::Google.Protobuf.WellKnownTypes.Timestamp activationDate_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::Google.Protobuf.WellKnownTypes.Timestamp ActivationDate {
      get { return activationDate_; }
      set {
        activationDate_ = value;
      }
    }

    /// <summary>Field number for the "last_trading_date" field.</summary>
    public const int LastTradingDateFieldNumber = 11;
    private global::Google.Protobuf.WellKnownTypes.Timestamp lastTradingDate_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::Google.Protobuf.WellKnownTypes.Timestamp LastTradingDate {
      get { return lastTradingDate_; }
      set {
        lastTradingDate_ = value;
      }
    }

    /// <summary>Field number for the "last_client_update_time" field.</summary>
    public const int LastClientUpdateTimeFieldNumber = 12;
    private global::Google.Protobuf.WellKnownTypes.Timestamp lastClientUpdateTime_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::Google.Protobuf.WellKnownTypes.Timestamp LastClientUpdateTime {
      get { return lastClientUpdateTime_; }
      set {
        lastClientUpdateTime_ = value;
      }
    }

    /// <summary>Field number for the "delist_date" field.</summary>
    public const int DelistDateFieldNumber = 13;
    /// <summary>
    /// 64-bit values are written as varints through WriteInt64. Small positive values take one or
    /// two bytes, while any negative value takes the full ten bytes.
    /// </summary>
    private long delistDate_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public long DelistDate {
      get { return delistDate_; }
      set {
        delistDate_ = value;
      }
    }

    /// <summary>Field number for the "exchange_delist_date" field.</summary>
    public const int ExchangeDelistDateFieldNumber = 14;
    private long exchangeDelistDate_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public long ExchangeDelistDate {
      get { return exchangeDelistDate_; }
      set {
        exchangeDelistDate_ = value;
      }
    }

    /// <summary>Field number for the "market_ref" field.</summary>
    public const int MarketRefFieldNumber = 15;
    private string marketRef_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string MarketRef {
      get { return marketRef_; }
      set {
        marketRef_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "group" field.</summary>
    public const int GroupFieldNumber = 16;
    private string group_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string Group {
      get { return group_; }
      set {
        group_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "legs" field.</summary>
    public const int LegsFieldNumber = 17;
    /// <summary>
    /// Codec for field 17, Legs, whose elements are length-delimited messages. The 138 passed in is
    /// the tag value, (17 &lt;&lt; 3) | 2, and the LegItem Parser builds each element. Writing,
    /// sizing and reading all use this one codec, so they agree on the tag.
    /// </summary>
    private static readonly pb::FieldCodec<global::T4Proto.V1.Market.MarketDetails.Types.LegItem> _repeated_legs_codec
        = pb::FieldCodec.ForMessage(138, global::T4Proto.V1.Market.MarketDetails.Types.LegItem.Parser);
    /// <summary>
    /// Readonly and exposed only through a getter, so callers add, remove or clear legs in place
    /// and cannot replace the list. It is never null, and an empty list writes nothing.
    /// </summary>
    private readonly pbc::RepeatedField<global::T4Proto.V1.Market.MarketDetails.Types.LegItem> legs_ = new pbc::RepeatedField<global::T4Proto.V1.Market.MarketDetails.Types.LegItem>();
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public pbc::RepeatedField<global::T4Proto.V1.Market.MarketDetails.Types.LegItem> Legs {
      get { return legs_; }
    }

    /// <summary>Field number for the "details" field.</summary>
    public const int DetailsFieldNumber = 18;
    private string details_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string Details {
      get { return details_; }
      set {
        details_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "strategy_type" field.</summary>
    public const int StrategyTypeFieldNumber = 19;
    /// <summary>
    /// Defaults to the None member. As with ContractType, that zero member counts as unset and is
    /// left out of the output.
    /// </summary>
    private global::T4Proto.V1.Common.StrategyType strategyType_ = global::T4Proto.V1.Common.StrategyType.None;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.StrategyType StrategyType {
      get { return strategyType_; }
      set {
        strategyType_ = value;
      }
    }

    /// <summary>Field number for the "price_code" field.</summary>
    public const int PriceCodeFieldNumber = 20;
    private string priceCode_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string PriceCode {
      get { return priceCode_; }
      set {
        priceCode_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "real_decimals" field.</summary>
    public const int RealDecimalsFieldNumber = 21;
    private int realDecimals_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int RealDecimals {
      get { return realDecimals_; }
      set {
        realDecimals_ = value;
      }
    }

    /// <summary>Field number for the "display_decimals" field.</summary>
    public const int DisplayDecimalsFieldNumber = 22;
    private int displayDecimals_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int DisplayDecimals {
      get { return displayDecimals_; }
      set {
        displayDecimals_ = value;
      }
    }

    /// <summary>Field number for the "clearing_decimals" field.</summary>
    public const int ClearingDecimalsFieldNumber = 23;
    private int clearingDecimals_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int ClearingDecimals {
      get { return clearingDecimals_; }
      set {
        clearingDecimals_ = value;
      }
    }

    /// <summary>Field number for the "min_cab_price" field.</summary>
    public const int MinCabPriceFieldNumber = 24;
    private global::T4Proto.V1.Common.Price minCabPrice_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.Price MinCabPrice {
      get { return minCabPrice_; }
      set {
        minCabPrice_ = value;
      }
    }

    /// <summary>Field number for the "strike_price" field.</summary>
    public const int StrikePriceFieldNumber = 25;
    private global::T4Proto.V1.Common.Price strikePrice_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.Price StrikePrice {
      get { return strikePrice_; }
      set {
        strikePrice_ = value;
      }
    }

    /// <summary>Field number for the "volume_increment" field.</summary>
    public const int VolumeIncrementFieldNumber = 26;
    private int volumeIncrement_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int VolumeIncrement {
      get { return volumeIncrement_; }
      set {
        volumeIncrement_ = value;
      }
    }

    /// <summary>Field number for the "strategy_ratio" field.</summary>
    public const int StrategyRatioFieldNumber = 27;
    /// <summary>
    /// Doubles are sent as fixed 8-byte values (wire type 1). Equals compares them bit by bit, so
    /// two NaN values with identical bits count as equal while 0.0 and -0.0 do not.
    /// </summary>
    private double strategyRatio_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double StrategyRatio {
      get { return strategyRatio_; }
      set {
        strategyRatio_ = value;
      }
    }

    /// <summary>Field number for the "disabled" field.</summary>
    public const int DisabledFieldNumber = 28;
    /// <summary>
    /// False is the unset value, so only true is written: two tag bytes (224, 1) followed by a
    /// one-byte value, which is the 2 + 1 that CalculateSize adds.
    /// </summary>
    private bool disabled_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Disabled {
      get { return disabled_; }
      set {
        disabled_ = value;
      }
    }

    /// <summary>Field number for the "underlying_market_id" field.</summary>
    public const int UnderlyingMarketIdFieldNumber = 29;
    private string underlyingMarketId_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string UnderlyingMarketId {
      get { return underlyingMarketId_; }
      set {
        underlyingMarketId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "vtt" field.</summary>
    public const int VttFieldNumber = 30;
    private string vtt_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string Vtt {
      get { return vtt_; }
      set {
        vtt_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "maint_intra_margin" field.</summary>
    public const int MaintIntraMarginFieldNumber = 31;
    /// <summary>
    /// Fields 31 to 33 are doubles like StrategyRatio. Their tags, 249, 257 and 265, all carry wire
    /// type 1 in the low three bits.
    /// </summary>
    private double maintIntraMargin_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double MaintIntraMargin {
      get { return maintIntraMargin_; }
      set {
        maintIntraMargin_ = value;
      }
    }

    /// <summary>Field number for the "maint_margin" field.</summary>
    public const int MaintMarginFieldNumber = 32;
    private double maintMargin_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double MaintMargin {
      get { return maintMargin_; }
      set {
        maintMargin_ = value;
      }
    }

    /// <summary>Field number for the "maint_vol_scan" field.</summary>
    public const int MaintVolScanFieldNumber = 33;
    private double maintVolScan_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public double MaintVolScan {
      get { return maintVolScan_; }
      set {
        maintVolScan_ = value;
      }
    }

    /// <summary>
    /// The as cast turns null or an object of another type into null, and the typed overload below
    /// then returns false.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override bool Equals(object other) {
      return Equals(other as MarketDetails);
    }

    /// <summary>
    /// Compares the fields in field-number order and stops at the first difference. Strings are
    /// compared ordinally with ==. Sub-messages go through object.Equals, where null equals only
    /// null. Legs are compared element by element in order, and doubles bit by bit. Unknown fields
    /// must match too, so two messages with the same known values but different unrecognised data
    /// are not equal.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Equals(MarketDetails other) {
      // The null check comes first. The reference check then settles a comparison of a message
      // with itself without walking every field.
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (MarketId != other.MarketId) return false;
      if (ExchangeId != other.ExchangeId) return false;
      if (ContractId != other.ContractId) return false;
      if (ExpiryDate != other.ExpiryDate) return false;
      if (ContractType != other.ContractType) return false;
      if (Decimals != other.Decimals) return false;
      if (!object.Equals(PointValue, other.PointValue)) return false;
      if (!object.Equals(MinPriceIncrement, other.MinPriceIncrement)) return false;
      if (OrderTypes != other.OrderTypes) return false;
      if (!object.Equals(ActivationDate, other.ActivationDate)) return false;
      if (!object.Equals(LastTradingDate, other.LastTradingDate)) return false;
      if (!object.Equals(LastClientUpdateTime, other.LastClientUpdateTime)) return false;
      if (DelistDate != other.DelistDate) return false;
      if (ExchangeDelistDate != other.ExchangeDelistDate) return false;
      if (MarketRef != other.MarketRef) return false;
      if (Group != other.Group) return false;
      if(!legs_.Equals(other.legs_)) return false;
      if (Details != other.Details) return false;
      if (StrategyType != other.StrategyType) return false;
      if (PriceCode != other.PriceCode) return false;
      if (RealDecimals != other.RealDecimals) return false;
      if (DisplayDecimals != other.DisplayDecimals) return false;
      if (ClearingDecimals != other.ClearingDecimals) return false;
      if (!object.Equals(MinCabPrice, other.MinCabPrice)) return false;
      if (!object.Equals(StrikePrice, other.StrikePrice)) return false;
      if (VolumeIncrement != other.VolumeIncrement) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(StrategyRatio, other.StrategyRatio)) return false;
      if (Disabled != other.Disabled) return false;
      if (UnderlyingMarketId != other.UnderlyingMarketId) return false;
      if (Vtt != other.Vtt) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(MaintIntraMargin, other.MaintIntraMargin)) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(MaintMargin, other.MaintMargin)) return false;
      if (!pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.Equals(MaintVolScan, other.MaintVolScan)) return false;
      // With two arguments inside this class, Equals resolves to the static object.Equals. Two
      // null unknown-field sets therefore match, and a null set never matches a non-null one.
      return Equals(_unknownFields, other._unknownFields);
    }

    /// <summary>
    /// Starts at 1 and XORs in the hash of each field that differs from its default, so an
    /// all-default message hashes to 1 XOR the hash of its empty Legs list. A field left at its
    /// default contributes nothing, just as it contributes nothing to the output. Messages that
    /// Equals calls equal get the same hash, since equal fields skip or hash alike.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override int GetHashCode() {
      int hash = 1;
      if (MarketId.Length != 0) hash ^= MarketId.GetHashCode();
      if (ExchangeId.Length != 0) hash ^= ExchangeId.GetHashCode();
      if (ContractId.Length != 0) hash ^= ContractId.GetHashCode();
      if (ExpiryDate != 0) hash ^= ExpiryDate.GetHashCode();
      if (ContractType != global::T4Proto.V1.Common.ContractType.Unknown) hash ^= ContractType.GetHashCode();
      if (Decimals != 0) hash ^= Decimals.GetHashCode();
      if (pointValue_ != null) hash ^= PointValue.GetHashCode();
      if (minPriceIncrement_ != null) hash ^= MinPriceIncrement.GetHashCode();
      if (OrderTypes != 0) hash ^= OrderTypes.GetHashCode();
      if (activationDate_ != null) hash ^= ActivationDate.GetHashCode();
      if (lastTradingDate_ != null) hash ^= LastTradingDate.GetHashCode();
      if (lastClientUpdateTime_ != null) hash ^= LastClientUpdateTime.GetHashCode();
      if (DelistDate != 0L) hash ^= DelistDate.GetHashCode();
      if (ExchangeDelistDate != 0L) hash ^= ExchangeDelistDate.GetHashCode();
      if (MarketRef.Length != 0) hash ^= MarketRef.GetHashCode();
      if (Group.Length != 0) hash ^= Group.GetHashCode();
      // Legs is always hashed, even when empty, because the list is never null. Its hash depends
      // on the elements it holds.
      hash ^= legs_.GetHashCode();
      if (Details.Length != 0) hash ^= Details.GetHashCode();
      if (StrategyType != global::T4Proto.V1.Common.StrategyType.None) hash ^= StrategyType.GetHashCode();
      if (PriceCode.Length != 0) hash ^= PriceCode.GetHashCode();
      if (RealDecimals != 0) hash ^= RealDecimals.GetHashCode();
      if (DisplayDecimals != 0) hash ^= DisplayDecimals.GetHashCode();
      if (ClearingDecimals != 0) hash ^= ClearingDecimals.GetHashCode();
      if (minCabPrice_ != null) hash ^= MinCabPrice.GetHashCode();
      if (strikePrice_ != null) hash ^= StrikePrice.GetHashCode();
      if (VolumeIncrement != 0) hash ^= VolumeIncrement.GetHashCode();
      // Doubles are hashed with the same bitwise comparer that Equals uses, so any two values
      // Equals treats as identical produce the same hash.
      if (StrategyRatio != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(StrategyRatio);
      if (Disabled != false) hash ^= Disabled.GetHashCode();
      if (UnderlyingMarketId.Length != 0) hash ^= UnderlyingMarketId.GetHashCode();
      if (Vtt.Length != 0) hash ^= Vtt.GetHashCode();
      if (MaintIntraMargin != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(MaintIntraMargin);
      if (MaintMargin != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(MaintMargin);
      if (MaintVolScan != 0D) hash ^= pbc::ProtobufEqualityComparers.BitwiseDoubleEqualityComparer.GetHashCode(MaintVolScan);
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override string ToString() {
      // Renders the message as JSON text through JsonFormatter's diagnostic form, which suits logs
      // and debugger views.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    /// <summary>
    /// Public entry point for writing to a CodedOutputStream. WriteRawMessage routes back into
    /// InternalWriteTo, so the field-by-field writing exists in one place only.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void WriteTo(pb::CodedOutputStream output) {
      output.WriteRawMessage(this);
    }
    /// <summary>
    /// Writes fields in ascending field-number order, each preceded by its precomputed tag bytes,
    /// and skips any field at its default. Each tag is (field &lt;&lt; 3) | wire type. MarketId is
    /// field 1 with the length-delimited type 2, giving 10, and ExpiryDate is field 4 as a varint,
    /// giving 32. Any change here must be mirrored in CalculateSize, or the length prefixes taken
    /// from it will disagree with the bytes actually written.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      if (MarketId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(MarketId);
      }
      if (ExchangeId.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(ExchangeId);
      }
      if (ContractId.Length != 0) {
        output.WriteRawTag(26);
        output.WriteString(ContractId);
      }
      if (ExpiryDate != 0) {
        output.WriteRawTag(32);
        output.WriteInt32(ExpiryDate);
      }
      if (ContractType != global::T4Proto.V1.Common.ContractType.Unknown) {
        output.WriteRawTag(40);
        output.WriteEnum((int) ContractType);
      }
      if (Decimals != 0) {
        output.WriteRawTag(48);
        output.WriteInt32(Decimals);
      }
      if (pointValue_ != null) {
        // Sub-messages are length-delimited: WriteMessage first writes the nested message's size,
        // taken from its own CalculateSize, and then the nested bytes.
        output.WriteRawTag(58);
        output.WriteMessage(PointValue);
      }
      if (minPriceIncrement_ != null) {
        output.WriteRawTag(66);
        output.WriteMessage(MinPriceIncrement);
      }
      if (OrderTypes != 0) {
        output.WriteRawTag(72);
        output.WriteInt32(OrderTypes);
      }
      if (activationDate_ != null) {
        output.WriteRawTag(82);
        output.WriteMessage(ActivationDate);
      }
      if (lastTradingDate_ != null) {
        output.WriteRawTag(90);
        output.WriteMessage(LastTradingDate);
      }
      if (lastClientUpdateTime_ != null) {
        output.WriteRawTag(98);
        output.WriteMessage(LastClientUpdateTime);
      }
      if (DelistDate != 0L) {
        output.WriteRawTag(104);
        output.WriteInt64(DelistDate);
      }
      if (ExchangeDelistDate != 0L) {
        output.WriteRawTag(112);
        output.WriteInt64(ExchangeDelistDate);
      }
      if (MarketRef.Length != 0) {
        output.WriteRawTag(122);
        output.WriteString(MarketRef);
      }
      if (Group.Length != 0) {
        // From field 16 on, the tag no longer fits in one byte. (16 << 3) | 2 = 130, and its
        // varint form is the two bytes 130 then 1. The reader sees the decoded value 130.
        output.WriteRawTag(130, 1);
        output.WriteString(Group);
      }
      // Writes one tag-138 entry per leg through the shared codec, and nothing when the list is
      // empty. Placing it between Group and Details keeps the output in field-number order.
      legs_.WriteTo(ref output, _repeated_legs_codec);
      if (Details.Length != 0) {
        output.WriteRawTag(146, 1);
        output.WriteString(Details);
      }
      if (StrategyType != global::T4Proto.V1.Common.StrategyType.None) {
        output.WriteRawTag(152, 1);
        output.WriteEnum((int) StrategyType);
      }
      if (PriceCode.Length != 0) {
        output.WriteRawTag(162, 1);
        output.WriteString(PriceCode);
      }
      if (RealDecimals != 0) {
        output.WriteRawTag(168, 1);
        output.WriteInt32(RealDecimals);
      }
      if (DisplayDecimals != 0) {
        output.WriteRawTag(176, 1);
        output.WriteInt32(DisplayDecimals);
      }
      if (ClearingDecimals != 0) {
        output.WriteRawTag(184, 1);
        output.WriteInt32(ClearingDecimals);
      }
      if (minCabPrice_ != null) {
        output.WriteRawTag(194, 1);
        output.WriteMessage(MinCabPrice);
      }
      if (strikePrice_ != null) {
        output.WriteRawTag(202, 1);
        output.WriteMessage(StrikePrice);
      }
      if (VolumeIncrement != 0) {
        output.WriteRawTag(208, 1);
        output.WriteInt32(VolumeIncrement);
      }
      if (StrategyRatio != 0D) {
        // Tag 217 is (27 << 3) | 1, the 64-bit fixed wire type, so the double follows as its raw 8
        // bytes with no varint encoding.
        output.WriteRawTag(217, 1);
        output.WriteDouble(StrategyRatio);
      }
      if (Disabled != false) {
        output.WriteRawTag(224, 1);
        output.WriteBool(Disabled);
      }
      if (UnderlyingMarketId.Length != 0) {
        output.WriteRawTag(234, 1);
        output.WriteString(UnderlyingMarketId);
      }
      if (Vtt.Length != 0) {
        output.WriteRawTag(242, 1);
        output.WriteString(Vtt);
      }
      if (MaintIntraMargin != 0D) {
        output.WriteRawTag(249, 1);
        output.WriteDouble(MaintIntraMargin);
      }
      if (MaintMargin != 0D) {
        // Field 32 gives (32 << 3) | 1 = 257, whose varint bytes are 129 then 2. Field 33 below
        // gives 265, written as 137 then 2.
        output.WriteRawTag(129, 2);
        output.WriteDouble(MaintMargin);
      }
      if (MaintVolScan != 0D) {
        output.WriteRawTag(137, 2);
        output.WriteDouble(MaintVolScan);
      }
      if (_unknownFields != null) {
        // Unrecognised fields go out after all known fields, so data parsed from a message
        // carrying extra fields is passed on when this instance is written again.
        _unknownFields.WriteTo(ref output);
      }
    }

    /// <summary>
    /// Returns the exact number of bytes InternalWriteTo will produce, adding tag length plus value
    /// length for each non-default field. Tags for fields 1 to 15 take one byte and fields 16 to 33
    /// take two, which is why the constant changes from 1 to 2 at Group. Example: MarketId "ES"
    /// costs 1 tag byte + 1 length byte + 2 UTF-8 bytes = 4.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int CalculateSize() {
      int size = 0;
      if (MarketId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(MarketId);
      }
      if (ExchangeId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(ExchangeId);
      }
      if (ContractId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(ContractId);
      }
      if (ExpiryDate != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(ExpiryDate);
      }
      if (ContractType != global::T4Proto.V1.Common.ContractType.Unknown) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) ContractType);
      }
      if (Decimals != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(Decimals);
      }
      if (pointValue_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(PointValue);
      }
      if (minPriceIncrement_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(MinPriceIncrement);
      }
      if (OrderTypes != 0) {
        size += 1 + pb::CodedOutputStream.ComputeInt32Size(OrderTypes);
      }
      if (activationDate_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(ActivationDate);
      }
      if (lastTradingDate_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(LastTradingDate);
      }
      if (lastClientUpdateTime_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(LastClientUpdateTime);
      }
      if (DelistDate != 0L) {
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(DelistDate);
      }
      if (ExchangeDelistDate != 0L) {
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(ExchangeDelistDate);
      }
      if (MarketRef.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(MarketRef);
      }
      if (Group.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(Group);
      }
      // The codec counts, for each leg, a two-byte tag (138 is above 127), a length prefix and the
      // leg's own CalculateSize. An empty list adds 0.
      size += legs_.CalculateSize(_repeated_legs_codec);
      if (Details.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(Details);
      }
      if (StrategyType != global::T4Proto.V1.Common.StrategyType.None) {
        size += 2 + pb::CodedOutputStream.ComputeEnumSize((int) StrategyType);
      }
      if (PriceCode.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(PriceCode);
      }
      if (RealDecimals != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(RealDecimals);
      }
      if (DisplayDecimals != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(DisplayDecimals);
      }
      if (ClearingDecimals != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(ClearingDecimals);
      }
      if (minCabPrice_ != null) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MinCabPrice);
      }
      if (strikePrice_ != null) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(StrikePrice);
      }
      if (VolumeIncrement != 0) {
        size += 2 + pb::CodedOutputStream.ComputeInt32Size(VolumeIncrement);
      }
      if (StrategyRatio != 0D) {
        // Doubles are fixed width, so no compute call is needed: 2 tag bytes + 8 value bytes = 10.
        size += 2 + 8;
      }
      if (Disabled != false) {
        // Only true is ever written, and it is one varint byte; with the two-byte tag that makes
        // 3.
        size += 2 + 1;
      }
      if (UnderlyingMarketId.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(UnderlyingMarketId);
      }
      if (Vtt.Length != 0) {
        size += 2 + pb::CodedOutputStream.ComputeStringSize(Vtt);
      }
      if (MaintIntraMargin != 0D) {
        size += 2 + 8;
      }
      if (MaintMargin != 0D) {
        size += 2 + 8;
      }
      if (MaintVolScan != 0D) {
        size += 2 + 8;
      }
      if (_unknownFields != null) {
        // Counted here because InternalWriteTo appends these bytes after the known fields.
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    /// <summary>
    /// Overlays other onto this message. A null other does nothing. Scalar, string and enum fields
    /// are copied only when other's value is non-default, so a merge can never reset a field back
    /// to zero or empty. Sub-messages merge recursively, and Legs are appended. Example: Decimals 2
    /// merged with other.Decimals 0 stays 2, while other.Decimals 4 turns it into 4.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(MarketDetails other) {
      if (other == null) {
        return;
      }
      if (other.MarketId.Length != 0) {
        MarketId = other.MarketId;
      }
      if (other.ExchangeId.Length != 0) {
        ExchangeId = other.ExchangeId;
      }
      if (other.ContractId.Length != 0) {
        ContractId = other.ContractId;
      }
      if (other.ExpiryDate != 0) {
        ExpiryDate = other.ExpiryDate;
      }
      if (other.ContractType != global::T4Proto.V1.Common.ContractType.Unknown) {
        ContractType = other.ContractType;
      }
      if (other.Decimals != 0) {
        Decimals = other.Decimals;
      }
      // If this message already has a PointValue, other's values merge into it instead of
      // replacing it, so fields set only on this side survive. When it is absent, an empty
      // instance is created first so that MergeFrom has a target.
      if (other.pointValue_ != null) {
        if (pointValue_ == null) {
          PointValue = new global::T4Proto.V1.Common.Decimal();
        }
        PointValue.MergeFrom(other.PointValue);
      }
      if (other.minPriceIncrement_ != null) {
        if (minPriceIncrement_ == null) {
          MinPriceIncrement = new global::T4Proto.V1.Common.Price();
        }
        MinPriceIncrement.MergeFrom(other.MinPriceIncrement);
      }
      if (other.OrderTypes != 0) {
        OrderTypes = other.OrderTypes;
      }
      if (other.activationDate_ != null) {
        if (activationDate_ == null) {
          ActivationDate = new global::Google.Protobuf.WellKnownTypes.Timestamp();
        }
        ActivationDate.MergeFrom(other.ActivationDate);
      }
      if (other.lastTradingDate_ != null) {
        if (lastTradingDate_ == null) {
          LastTradingDate = new global::Google.Protobuf.WellKnownTypes.Timestamp();
        }
        LastTradingDate.MergeFrom(other.LastTradingDate);
      }
      if (other.lastClientUpdateTime_ != null) {
        if (lastClientUpdateTime_ == null) {
          LastClientUpdateTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
        }
        LastClientUpdateTime.MergeFrom(other.LastClientUpdateTime);
      }
      if (other.DelistDate != 0L) {
        DelistDate = other.DelistDate;
      }
      if (other.ExchangeDelistDate != 0L) {
        ExchangeDelistDate = other.ExchangeDelistDate;
      }
      if (other.MarketRef.Length != 0) {
        MarketRef = other.MarketRef;
      }
      if (other.Group.Length != 0) {
        Group = other.Group;
      }
      // Appends other's legs after the current ones rather than replacing them, so merging the
      // same source twice leaves every one of its legs in the list twice.
      legs_.Add(other.legs_);
      if (other.Details.Length != 0) {
        Details = other.Details;
      }
      if (other.StrategyType != global::T4Proto.V1.Common.StrategyType.None) {
        StrategyType = other.StrategyType;
      }
      if (other.PriceCode.Length != 0) {
        PriceCode = other.PriceCode;
      }
      if (other.RealDecimals != 0) {
        RealDecimals = other.RealDecimals;
      }
      if (other.DisplayDecimals != 0) {
        DisplayDecimals = other.DisplayDecimals;
      }
      if (other.ClearingDecimals != 0) {
        ClearingDecimals = other.ClearingDecimals;
      }
      if (other.minCabPrice_ != null) {
        if (minCabPrice_ == null) {
          MinCabPrice = new global::T4Proto.V1.Common.Price();
        }
        MinCabPrice.MergeFrom(other.MinCabPrice);
      }
      if (other.strikePrice_ != null) {
        if (strikePrice_ == null) {
          StrikePrice = new global::T4Proto.V1.Common.Price();
        }
        StrikePrice.MergeFrom(other.StrikePrice);
      }
      if (other.VolumeIncrement != 0) {
        VolumeIncrement = other.VolumeIncrement;
      }
      if (other.StrategyRatio != 0D) {
        StrategyRatio = other.StrategyRatio;
      }
      if (other.Disabled != false) {
        Disabled = other.Disabled;
      }
      if (other.UnderlyingMarketId.Length != 0) {
        UnderlyingMarketId = other.UnderlyingMarketId;
      }
      if (other.Vtt.Length != 0) {
        Vtt = other.Vtt;
      }
      if (other.MaintIntraMargin != 0D) {
        MaintIntraMargin = other.MaintIntraMargin;
      }
      if (other.MaintMargin != 0D) {
        MaintMargin = other.MaintMargin;
      }
      if (other.MaintVolScan != 0D) {
        MaintVolScan = other.MaintVolScan;
      }
      // Merges other's unrecognised fields in as well. The result is assigned back because
      // MergeFrom returns the set to keep, for example a new set when this side had none yet.
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    /// <summary>
    /// Reads a whole message from the stream into this instance; ReadRawMessage hands a parse
    /// context to InternalMergeFrom. Fields already set here are overwritten or merged into, not
    /// cleared first.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(pb::CodedInputStream input) {
      input.ReadRawMessage(this);
    }
    /// <summary>
    /// Reads tags until ReadTag returns 0, which marks the end of the input or of the current
    /// length-limited sub-message. A known tag sets its field. If a scalar field appears more than
    /// once, the last value wins, while repeated occurrences of a sub-message merge into the same
    /// instance. A tag not listed goes to _unknownFields instead of failing, including a known
    /// field number that arrives with another wire type.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        // tag & 7 extracts the wire type from the low three bits. Tag 12, for instance, is field 1
        // with type 4.
        if ((tag & 7) == 4) {
          // Abort on any end group tag.
          return;
        }
      // Tags are matched as whole values, field number and wire type together. 58, for example, is
      // (7 << 3) | 2, so PointValue is only recognised when it arrives length-delimited.
      switch(tag) {
          default:
            // MergeFieldFrom consumes the field's bytes according to its wire type and stores
            // them, so an unrecognised field neither stops parsing nor gets lost.
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          case 10: {
            MarketId = input.ReadString();
            break;
          }
          case 18: {
            ExchangeId = input.ReadString();
            break;
          }
          case 26: {
            ContractId = input.ReadString();
            break;
          }
          case 32: {
            ExpiryDate = input.ReadInt32();
            break;
          }
          case 40: {
            // The number read is cast straight to the enum, so a value with no named member is
            // kept as that number rather than rejected. It is written back as long as it is not
            // Unknown.
            ContractType = (global::T4Proto.V1.Common.ContractType) input.ReadEnum();
            break;
          }
          case 48: {
            Decimals = input.ReadInt32();
            break;
          }
          case 58: {
            // A PointValue that already exists, from an earlier tag or an earlier merge, is read
            // into rather than replaced. Two occurrences of field 7 therefore combine their
            // fields.
            if (pointValue_ == null) {
              PointValue = new global::T4Proto.V1.Common.Decimal();
            }
            input.ReadMessage(PointValue);
            break;
          }
          case 66: {
            if (minPriceIncrement_ == null) {
              MinPriceIncrement = new global::T4Proto.V1.Common.Price();
            }
            input.ReadMessage(MinPriceIncrement);
            break;
          }
          case 72: {
            OrderTypes = input.ReadInt32();
            break;
          }
          case 82: {
            if (activationDate_ == null) {
              ActivationDate = new global::Google.Protobuf.WellKnownTypes.Timestamp();
            }
            input.ReadMessage(ActivationDate);
            break;
          }
          case 90: {
            if (lastTradingDate_ == null) {
              LastTradingDate = new global::Google.Protobuf.WellKnownTypes.Timestamp();
            }
            input.ReadMessage(LastTradingDate);
            break;
          }
          case 98: {
            if (lastClientUpdateTime_ == null) {
              LastClientUpdateTime = new global::Google.Protobuf.WellKnownTypes.Timestamp();
            }
            input.ReadMessage(LastClientUpdateTime);
            break;
          }
          case 104: {
            DelistDate = input.ReadInt64();
            break;
          }
          case 112: {
            ExchangeDelistDate = input.ReadInt64();
            break;
          }
          case 122: {
            MarketRef = input.ReadString();
            break;
          }
          // 130 is the decoded tag for field 16, the same value that InternalWriteTo writes as the
          // bytes 130, 1. ReadTag returns the whole varint, so cases above 127 match directly.
          case 130: {
            Group = input.ReadString();
            break;
          }
          case 138: {
            // Each tag-138 occurrence adds its leg at the end of the list, so legs keep their
            // order of arrival even when other fields appear between them in the input.
            legs_.AddEntriesFrom(ref input, _repeated_legs_codec);
            break;
          }
          case 146: {
            Details = input.ReadString();
            break;
          }
          case 152: {
            StrategyType = (global::T4Proto.V1.Common.StrategyType) input.ReadEnum();
            break;
          }
          case 162: {
            PriceCode = input.ReadString();
            break;
          }
          case 168: {
            RealDecimals = input.ReadInt32();
            break;
          }
          case 176: {
            DisplayDecimals = input.ReadInt32();
            break;
          }
          case 184: {
            ClearingDecimals = input.ReadInt32();
            break;
          }
          case 194: {
            if (minCabPrice_ == null) {
              MinCabPrice = new global::T4Proto.V1.Common.Price();
            }
            input.ReadMessage(MinCabPrice);
            break;
          }
          case 202: {
            if (strikePrice_ == null) {
              StrikePrice = new global::T4Proto.V1.Common.Price();
            }
            input.ReadMessage(StrikePrice);
            break;
          }
          case 208: {
            VolumeIncrement = input.ReadInt32();
            break;
          }
          case 217: {
            // Tag 217 is field 27 with wire type 1, so ReadDouble takes the next 8 raw bytes.
            StrategyRatio = input.ReadDouble();
            break;
          }
          case 224: {
            // Only true is ever written for this field, so reading it sets Disabled to true in
            // practice, and an absent field leaves whatever value was already set.
            Disabled = input.ReadBool();
            break;
          }
          case 234: {
            UnderlyingMarketId = input.ReadString();
            break;
          }
          case 242: {
            Vtt = input.ReadString();
            break;
          }
          case 249: {
            MaintIntraMargin = input.ReadDouble();
            break;
          }
          // 257 and 265 are the decoded forms of the two-byte tags 129, 2 and 137, 2 written for
          // fields 32 and 33.
          case 257: {
            MaintMargin = input.ReadDouble();
            break;
          }
          case 265: {
            MaintVolScan = input.ReadDouble();
            break;
          }
        }
      }
    }

    #region Nested types
    /// <summary>Container for nested types declared in the MarketDetails message type.</summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static partial class Types {
      public sealed partial class LegItem : pb::IMessage<LegItem>
          , pb::IBufferMessage
      {
        /// <summary>
        /// LegItem repeats the MarketDetails pattern over five fields: a static parser, an
        /// unknown-field store, copy, equality, hashing, writing, sizing and merging, each walking
        /// the same field list.
        /// </summary>
        private static readonly pb::MessageParser<LegItem> _parser = new pb::MessageParser<LegItem>(() => new LegItem());
        private pb::UnknownFieldSet _unknownFields;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public static pb::MessageParser<LegItem> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public static pbr::MessageDescriptor Descriptor {
          // Found as the first nested type of the MarketDetails descriptor, so resolving it goes
          // through MarketDetails.Descriptor first.
          get { return global::T4Proto.V1.Market.MarketDetails.Descriptor.NestedTypes[0]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public LegItem()
        {
        }

        /// <summary>
        /// Copies the two strings and two ints directly and clones Price when it is present, so the
        /// copy can be edited without touching the original leg.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public LegItem(LegItem other) : this()
        {
          marketId_ = other.marketId_;
          group_ = other.group_;
          volume_ = other.volume_;
          delta_ = other.delta_;
          price_ = other.price_ != null ? other.price_.Clone() : null;
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public LegItem Clone()
        {
          return new LegItem(this);
        }

        /// <summary>Field number for the "market_id" field.</summary>
        public const int MarketIdFieldNumber = 1;
        /// <summary>
        /// As on the parent, strings start empty and the setters reject null, so MarketId and Delta
        /// are never null when read.
        /// </summary>
        private string marketId_ = "";
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public string MarketId {
          get { return marketId_; }
          set {
            marketId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
          }
        }

        /// <summary>Field number for the "group" field.</summary>
        public const int GroupFieldNumber = 2;
        /// <summary>
        /// Unlike the string Group on MarketDetails, a leg's Group is an int. It is written as a
        /// varint under tag 16, that is (2 &lt;&lt; 3) | 0.
        /// </summary>
        private int group_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public int Group {
          get { return group_; }
          set {
            group_ = value;
          }
        }

        /// <summary>Field number for the "volume" field.</summary>
        public const int VolumeFieldNumber = 3;
        private int volume_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public int Volume {
          get { return volume_; }
          set {
            volume_ = value;
          }
        }

        /// <summary>Field number for the "delta" field.</summary>
        public const int DeltaFieldNumber = 4;
        private string delta_ = "";
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public string Delta {
          get { return delta_; }
          set {
            delta_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
          }
        }

        /// <summary>Field number for the "price" field.</summary>
        public const int PriceFieldNumber = 5;
        /// <summary>
        /// Null means the leg has no price. The writer then leaves it out, and Equals treats a null
        /// price as equal only to another null price.
        /// </summary>
        private global::T4Proto.V1.Common.Price price_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public global::T4Proto.V1.Common.Price Price {
          get { return price_; }
          set {
            price_ = value;
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public override bool Equals(object other) {
          return Equals(other as LegItem);
        }

        /// <summary>
        /// Same rules as MarketDetails.Equals. Unrecognised fields count, so two legs that differ
        /// only in unknown data are not equal, and the parent's Legs comparison then fails too.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public bool Equals(LegItem other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          if (MarketId != other.MarketId) return false;
          if (Group != other.Group) return false;
          if (Volume != other.Volume) return false;
          if (Delta != other.Delta) return false;
          if (!object.Equals(Price, other.Price)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public override int GetHashCode() {
          // XORs the hashes of non-default fields into a start value of 1, in line with Equals, so
          // equal legs hash alike.
          int hash = 1;
          if (MarketId.Length != 0) hash ^= MarketId.GetHashCode();
          if (Group != 0) hash ^= Group.GetHashCode();
          if (Volume != 0) hash ^= Volume.GetHashCode();
          if (Delta.Length != 0) hash ^= Delta.GetHashCode();
          if (price_ != null) hash ^= Price.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void WriteTo(pb::CodedOutputStream output) {
          output.WriteRawMessage(this);
        }
        /// <summary>
        /// All five tags fit in one byte because the field numbers stay below 16. Volume is field 3
        /// as a varint, (3 &lt;&lt; 3) | 0 = 24, and Price is field 5 length-delimited, (5 &lt;&lt;
        /// 3) | 2 = 42.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
          if (MarketId.Length != 0) {
            output.WriteRawTag(10);
            output.WriteString(MarketId);
          }
          if (Group != 0) {
            output.WriteRawTag(16);
            output.WriteInt32(Group);
          }
          if (Volume != 0) {
            output.WriteRawTag(24);
            output.WriteInt32(Volume);
          }
          if (Delta.Length != 0) {
            output.WriteRawTag(34);
            output.WriteString(Delta);
          }
          if (price_ != null) {
            output.WriteRawTag(42);
            output.WriteMessage(Price);
          }
          if (_unknownFields != null) {
            _unknownFields.WriteTo(ref output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public int CalculateSize() {
          // Each field costs one tag byte plus its value size, matching InternalWriteTo. The
          // parent's Legs codec uses this total as the length prefix for the leg, so the two must
          // agree or the parent's bytes go wrong.
          int size = 0;
          if (MarketId.Length != 0) {
            size += 1 + pb::CodedOutputStream.ComputeStringSize(MarketId);
          }
          if (Group != 0) {
            size += 1 + pb::CodedOutputStream.ComputeInt32Size(Group);
          }
          if (Volume != 0) {
            size += 1 + pb::CodedOutputStream.ComputeInt32Size(Volume);
          }
          if (Delta.Length != 0) {
            size += 1 + pb::CodedOutputStream.ComputeStringSize(Delta);
          }
          if (price_ != null) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(Price);
          }
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        /// <summary>
        /// Same overlay rules as MarketDetails.MergeFrom: non-default values win, and a Price
        /// present on both sides is merged field by field rather than swapped.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void MergeFrom(LegItem other) {
          if (other == null) {
            return;
          }
          if (other.MarketId.Length != 0) {
            MarketId = other.MarketId;
          }
          if (other.Group != 0) {
            Group = other.Group;
          }
          if (other.Volume != 0) {
            Volume = other.Volume;
          }
          if (other.Delta.Length != 0) {
            Delta = other.Delta;
          }
          if (other.price_ != null) {
            if (price_ == null) {
              Price = new global::T4Proto.V1.Common.Price();
            }
            Price.MergeFrom(other.Price);
          }
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        public void MergeFrom(pb::CodedInputStream input) {
          input.ReadRawMessage(this);
        }
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
        [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
        [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
        void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
          uint tag;
          // A leg is parsed from a length-limited slice of the parent's input, so ReadTag
          // returning 0 here ends this leg and the parent then carries on with its own remaining
          // tags.
          while ((tag = input.ReadTag()) != 0) {
            if ((tag & 7) == 4) {
              // Abort on any end group tag.
              return;
            }
          switch(tag) {
              default:
                // Unrecognised tags inside a leg are kept on the leg itself, not on the parent,
                // and are written back out with it.
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                break;
              case 10: {
                MarketId = input.ReadString();
                break;
              }
              case 16: {
                Group = input.ReadInt32();
                break;
              }
              case 24: {
                Volume = input.ReadInt32();
                break;
              }
              case 34: {
                Delta = input.ReadString();
                break;
              }
              case 42: {
                // A price met twice within one leg merges the second into the first rather than
                // replacing it.
                if (price_ == null) {
                  Price = new global::T4Proto.V1.Common.Price();
                }
                input.ReadMessage(Price);
                break;
              }
            }
          }
        }
      }
    }
    #endregion
  }
  #endregion
}
#endregion Designer generated code
