/*
 * Defines ServerMessage, a Protocol Buffers message whose "payload" oneof holds at most one of 29
 * sub-message kinds, drawn from the service, auth, market, account and order-routing namespaces.
 * The active sub-message is kept in the single object field payload_, and the enum field
 * payloadCase_ records which kind it is. Every property getter, and Equals, GetHashCode,
 * CalculateSize, the writer and both merge paths, branch on payloadCase_, so the two fields must
 * always change together. Writing goes WriteTo → InternalWriteTo, which emits the active field's
 * tag and length-delimited body and then any retained unknown fields; CalculateSize must count
 * exactly those bytes. Reading goes Parser or MergeFrom(CodedInputStream) → InternalMergeFrom,
 * which reads tags until the input ends and sends each known tag to its payload setter.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Service {

  /// <summary>
  /// The class implements both IMessage and IBufferMessage, so the library's span-based
  /// WriteContext and ParseContext paths can call InternalWriteTo and InternalMergeFrom directly.
  /// Instances are mutable: the setters, ClearPayload and both MergeFrom overloads change the
  /// object in place.
  /// </summary>
  public sealed class ServerMessage : pb::IMessage<ServerMessage>, pb::IBufferMessage
  {
    /// <summary>
    /// Single static parser shared by all callers. Its factory lambda makes an empty ServerMessage
    /// for each parse, and the library then fills that instance through InternalMergeFrom.
    /// </summary>
    private static readonly pb::MessageParser<ServerMessage> _parser = new pb::MessageParser<ServerMessage>(() => new ServerMessage());
    /// <summary>
    /// Holds any field whose tag matched no payload case while parsing. It stays null until one
    /// such field is seen. It is written back after the payload, counted by CalculateSize, compared
    /// in Equals, mixed into GetHashCode, and copied or merged by the copy constructor and
    /// MergeFrom.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pb::MessageParser<ServerMessage> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pbr::MessageDescriptor Descriptor {
      // Looks up entry 1, the second message type, in ServiceReflection's file descriptor. That
      // descriptor supplies field names and numbers to reflection-based code such as the JSON
      // formatter used by ToString, so the index must point at this message's own entry.
      get { return global::T4Proto.V1.Service.ServiceReflection.Descriptor.MessageTypes[1]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      // Explicit interface implementation, so code that holds only an IMessage can still reach the
      // same static descriptor.
      get { return Descriptor; }
    }

    /// <summary>
    /// The parameterless constructor leaves payloadCase_ as None, payload_ null and _unknownFields
    /// null. The parser factory and the copy constructor both start from this empty state.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ServerMessage() {
    }

    /// <summary>
    /// The copy constructor makes a deep copy. The active sub-message is cloned rather than shared,
    /// so later mutation of either message does not show through in the other.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ServerMessage(ServerMessage other) : this() {
      // Only the branch matching other's active case runs. A source whose case is None matches no
      // branch, so the copy keeps an empty payload.
      switch (other.PayloadCase) {
        case PayloadOneofCase.Heartbeat:
          // Assigning through the property, not the field, sets payloadCase_ together with
          // payload_. Clone gives the copy its own sub-message instance.
          Heartbeat = other.Heartbeat.Clone();
          break;
        case PayloadOneofCase.LoginResponse:
          LoginResponse = other.LoginResponse.Clone();
          break;
        case PayloadOneofCase.AuthenticationToken:
          AuthenticationToken = other.AuthenticationToken.Clone();
          break;
        case PayloadOneofCase.MarketDepthSubscribeReject:
          MarketDepthSubscribeReject = other.MarketDepthSubscribeReject.Clone();
          break;
        case PayloadOneofCase.MarketByOrderSubscribeReject:
          MarketByOrderSubscribeReject = other.MarketByOrderSubscribeReject.Clone();
          break;
        // Same pattern as every other branch: the market, account and order-routing kinds are
        // copied exactly like Heartbeat, with one Clone and one property assignment.
        case PayloadOneofCase.MarketDetails:
          MarketDetails = other.MarketDetails.Clone();
          break;
        case PayloadOneofCase.MarketDepth:
          MarketDepth = other.MarketDepth.Clone();
          break;
        case PayloadOneofCase.MarketDepthTrade:
          MarketDepthTrade = other.MarketDepthTrade.Clone();
          break;
        case PayloadOneofCase.MarketHighLow:
          MarketHighLow = other.MarketHighLow.Clone();
          break;
        case PayloadOneofCase.MarketPriceLimits:
          MarketPriceLimits = other.MarketPriceLimits.Clone();
          break;
        case PayloadOneofCase.MarketSettlement:
          MarketSettlement = other.MarketSettlement.Clone();
          break;
        case PayloadOneofCase.MarketSnapshot:
          MarketSnapshot = other.MarketSnapshot.Clone();
          break;
        case PayloadOneofCase.MarketByOrderSnapshot:
          MarketByOrderSnapshot = other.MarketByOrderSnapshot.Clone();
          break;
        case PayloadOneofCase.MarketByOrderUpdate:
          MarketByOrderUpdate = other.MarketByOrderUpdate.Clone();
          break;
        // The account kinds, field numbers 200 to 207, follow the same clone-and-assign pattern as
        // the other branches.
        case PayloadOneofCase.AccountSubscribeResponse:
          AccountSubscribeResponse = other.AccountSubscribeResponse.Clone();
          break;
        case PayloadOneofCase.AccountCurrency:
          AccountCurrency = other.AccountCurrency.Clone();
          break;
        case PayloadOneofCase.AccountPosition:
          AccountPosition = other.AccountPosition.Clone();
          break;
        case PayloadOneofCase.AccountUpdate:
          AccountUpdate = other.AccountUpdate.Clone();
          break;
        case PayloadOneofCase.AccountDetails:
          AccountDetails = other.AccountDetails.Clone();
          break;
        case PayloadOneofCase.AccountSnapshot:
          AccountSnapshot = other.AccountSnapshot.Clone();
          break;
        case PayloadOneofCase.AccountProfit:
          AccountProfit = other.AccountProfit.Clone();
          break;
        case PayloadOneofCase.AccountPositionProfit:
          AccountPositionProfit = other.AccountPositionProfit.Clone();
          break;
        // The order-routing kinds, field numbers 300 to 305 and 340, are copied the same way as
        // the other branches.
        case PayloadOneofCase.OrderUpdate:
          OrderUpdate = other.OrderUpdate.Clone();
          break;
        case PayloadOneofCase.OrderUpdateMulti:
          OrderUpdateMulti = other.OrderUpdateMulti.Clone();
          break;
        case PayloadOneofCase.OrderUpdateFailed:
          OrderUpdateFailed = other.OrderUpdateFailed.Clone();
          break;
        case PayloadOneofCase.OrderUpdateStatus:
          OrderUpdateStatus = other.OrderUpdateStatus.Clone();
          break;
        case PayloadOneofCase.OrderUpdateTrade:
          OrderUpdateTrade = other.OrderUpdateTrade.Clone();
          break;
        case PayloadOneofCase.OrderUpdateTradeLeg:
          OrderUpdateTradeLeg = other.OrderUpdateTradeLeg.Clone();
          break;
        case PayloadOneofCase.CreateUdsResponse:
          CreateUdsResponse = other.CreateUdsResponse.Clone();
          break;
      }

      // Unknown fields are copied as well, so the copy writes out the same extra bytes as the
      // source.
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ServerMessage Clone() {
      // Clone runs the copy constructor, so it returns a deep copy of the payload and the unknown
      // fields.
      return new ServerMessage(this);
    }

    /// <summary>Field number for the "heartbeat" field.</summary>
    public const int HeartbeatFieldNumber = 1;
    /// <summary>
    /// Every payload property follows the same pattern. The getter returns the stored object only
    /// when payloadCase_ names this member and returns null otherwise. Reading Heartbeat while a
    /// LoginResponse is held therefore gives null instead of a cast failure.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Service.Heartbeat Heartbeat {
      // The cast always succeeds as long as payload_ and payloadCase_ are changed only through
      // these setters and ClearPayload, because each setter stores its object together with its
      // own case.
      get { return payloadCase_ == PayloadOneofCase.Heartbeat ? (global::T4Proto.V1.Service.Heartbeat) payload_ : null; }
      set {
        // Storing into the shared payload_ replaces whatever payload was held before. For example,
        // after Heartbeat = h then LoginResponse = r, the Heartbeat property returns null.
        payload_ = value;
        // A null value sets the case to None even when a different member was active. With a
        // LoginResponse held, Heartbeat = null also clears that LoginResponse, because payload_ is
        // overwritten with null.
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.Heartbeat;
      }
    }

    /// <summary>Field number for the "login_response" field.</summary>
    public const int LoginResponseFieldNumber = 2;
    /// <summary>
    /// Field 2 is the second length-delimited field. Its one-byte wire tag is 2 &lt;&lt; 3 | 2 =
    /// 18, which InternalWriteTo writes and InternalMergeFrom matches.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Auth.LoginResponse LoginResponse {
      get { return payloadCase_ == PayloadOneofCase.LoginResponse ? (global::T4Proto.V1.Auth.LoginResponse) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.LoginResponse;
      }
    }

    /// <summary>Field number for the "authentication_token" field.</summary>
    public const int AuthenticationTokenFieldNumber = 3;
    /// <summary>
    /// Field 3 gives tag 3 &lt;&lt; 3 | 2 = 26. This is the last payload field whose tag fits in
    /// one byte, since tags up to 127 need a single varint byte.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Auth.AuthenticationToken AuthenticationToken {
      get { return payloadCase_ == PayloadOneofCase.AuthenticationToken ? (global::T4Proto.V1.Auth.AuthenticationToken) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AuthenticationToken;
      }
    }

    /// <summary>Field number for the "market_depth_subscribe_reject" field.</summary>
    public const int MarketDepthSubscribeRejectFieldNumber = 100;
    /// <summary>
    /// Numbering jumps to 100 for the market group, which runs from 100 to 110. From here on every
    /// tag is above 127, so it takes two varint bytes on the wire and 2 bytes in CalculateSize.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketDepthSubscribeReject MarketDepthSubscribeReject {
      get { return payloadCase_ == PayloadOneofCase.MarketDepthSubscribeReject ? (global::T4Proto.V1.Market.MarketDepthSubscribeReject) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDepthSubscribeReject;
      }
    }

    /// <summary>Field number for the "market_by_order_subscribe_reject" field.</summary>
    public const int MarketByOrderSubscribeRejectFieldNumber = 101;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketByOrderSubscribeReject MarketByOrderSubscribeReject {
      get { return payloadCase_ == PayloadOneofCase.MarketByOrderSubscribeReject ? (global::T4Proto.V1.Market.MarketByOrderSubscribeReject) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketByOrderSubscribeReject;
      }
    }

    /// <summary>Field number for the "market_details" field.</summary>
    public const int MarketDetailsFieldNumber = 102;
    /// <summary>
    /// Field 102 has tag 102 &lt;&lt; 3 | 2 = 818, which the parser's switch matches and the writer
    /// emits as bytes 178, 6.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketDetails MarketDetails {
      get { return payloadCase_ == PayloadOneofCase.MarketDetails ? (global::T4Proto.V1.Market.MarketDetails) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDetails;
      }
    }

    /// <summary>Field number for the "market_depth" field.</summary>
    public const int MarketDepthFieldNumber = 103;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketDepth MarketDepth {
      get { return payloadCase_ == PayloadOneofCase.MarketDepth ? (global::T4Proto.V1.Market.MarketDepth) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDepth;
      }
    }

    /// <summary>Field number for the "market_depth_trade" field.</summary>
    public const int MarketDepthTradeFieldNumber = 104;
    /// <summary>
    /// Field 104 has tag 834, written as bytes 194, 6. The first byte is 834 mod 128 = 66 plus the
    /// continuation bit 128.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketDepthTrade MarketDepthTrade {
      get { return payloadCase_ == PayloadOneofCase.MarketDepthTrade ? (global::T4Proto.V1.Market.MarketDepthTrade) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDepthTrade;
      }
    }

    /// <summary>Field number for the "market_high_low" field.</summary>
    public const int MarketHighLowFieldNumber = 105;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketHighLow MarketHighLow {
      get { return payloadCase_ == PayloadOneofCase.MarketHighLow ? (global::T4Proto.V1.Market.MarketHighLow) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketHighLow;
      }
    }

    /// <summary>Field number for the "market_price_limits" field.</summary>
    public const int MarketPriceLimitsFieldNumber = 106;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketPriceLimits MarketPriceLimits {
      get { return payloadCase_ == PayloadOneofCase.MarketPriceLimits ? (global::T4Proto.V1.Market.MarketPriceLimits) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketPriceLimits;
      }
    }

    /// <summary>Field number for the "market_settlement" field.</summary>
    public const int MarketSettlementFieldNumber = 107;
    /// <summary>
    /// Field 107 has tag 858, written as 218, 6. Each step of one field number adds 8 to the tag
    /// and to the first byte.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketSettlement MarketSettlement {
      get { return payloadCase_ == PayloadOneofCase.MarketSettlement ? (global::T4Proto.V1.Market.MarketSettlement) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketSettlement;
      }
    }

    /// <summary>Field number for the "market_snapshot" field.</summary>
    public const int MarketSnapshotFieldNumber = 108;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketSnapshot MarketSnapshot {
      get { return payloadCase_ == PayloadOneofCase.MarketSnapshot ? (global::T4Proto.V1.Market.MarketSnapshot) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketSnapshot;
      }
    }

    /// <summary>Field number for the "market_by_order_snapshot" field.</summary>
    public const int MarketByOrderSnapshotFieldNumber = 109;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketByOrderSnapshot MarketByOrderSnapshot {
      get { return payloadCase_ == PayloadOneofCase.MarketByOrderSnapshot ? (global::T4Proto.V1.Market.MarketByOrderSnapshot) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketByOrderSnapshot;
      }
    }

    /// <summary>Field number for the "market_by_order_update" field.</summary>
    public const int MarketByOrderUpdateFieldNumber = 110;
    /// <summary>
    /// Field 110 closes the market group with tag 882, written as 242, 6.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketByOrderUpdate MarketByOrderUpdate {
      get { return payloadCase_ == PayloadOneofCase.MarketByOrderUpdate ? (global::T4Proto.V1.Market.MarketByOrderUpdate) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketByOrderUpdate;
      }
    }

    /// <summary>Field number for the "account_subscribe_response" field.</summary>
    public const int AccountSubscribeResponseFieldNumber = 200;
    /// <summary>
    /// The account group starts at field 200, with tag 1602, written as 194, 12 because 1602
    /// &gt;&gt; 7 = 12.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountSubscribeResponse AccountSubscribeResponse {
      get { return payloadCase_ == PayloadOneofCase.AccountSubscribeResponse ? (global::T4Proto.V1.Account.AccountSubscribeResponse) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountSubscribeResponse;
      }
    }

    /// <summary>Field number for the "account_currency" field.</summary>
    public const int AccountCurrencyFieldNumber = 201;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountCurrency AccountCurrency {
      get { return payloadCase_ == PayloadOneofCase.AccountCurrency ? (global::T4Proto.V1.Account.AccountCurrency) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountCurrency;
      }
    }

    /// <summary>Field number for the "account_position" field.</summary>
    public const int AccountPositionFieldNumber = 202;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountPosition AccountPosition {
      get { return payloadCase_ == PayloadOneofCase.AccountPosition ? (global::T4Proto.V1.Account.AccountPosition) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountPosition;
      }
    }

    /// <summary>Field number for the "account_update" field.</summary>
    public const int AccountUpdateFieldNumber = 203;
    /// <summary>
    /// Field 203 has tag 1626, written as 218, 12.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountUpdate AccountUpdate {
      get { return payloadCase_ == PayloadOneofCase.AccountUpdate ? (global::T4Proto.V1.Account.AccountUpdate) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountUpdate;
      }
    }

    /// <summary>Field number for the "account_details" field.</summary>
    public const int AccountDetailsFieldNumber = 204;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountDetails AccountDetails {
      get { return payloadCase_ == PayloadOneofCase.AccountDetails ? (global::T4Proto.V1.Account.AccountDetails) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountDetails;
      }
    }

    /// <summary>Field number for the "account_snapshot" field.</summary>
    public const int AccountSnapshotFieldNumber = 205;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountSnapshot AccountSnapshot {
      get { return payloadCase_ == PayloadOneofCase.AccountSnapshot ? (global::T4Proto.V1.Account.AccountSnapshot) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountSnapshot;
      }
    }

    /// <summary>Field number for the "account_profit" field.</summary>
    public const int AccountProfitFieldNumber = 206;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountProfit AccountProfit {
      get { return payloadCase_ == PayloadOneofCase.AccountProfit ? (global::T4Proto.V1.Account.AccountProfit) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountProfit;
      }
    }

    /// <summary>Field number for the "account_position_profit" field.</summary>
    public const int AccountPositionProfitFieldNumber = 207;
    /// <summary>
    /// Field 207 closes the account group with tag 1658, written as 250, 12.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountPositionProfit AccountPositionProfit {
      get { return payloadCase_ == PayloadOneofCase.AccountPositionProfit ? (global::T4Proto.V1.Account.AccountPositionProfit) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountPositionProfit;
      }
    }

    /// <summary>Field number for the "order_update" field.</summary>
    public const int OrderUpdateFieldNumber = 300;
    /// <summary>
    /// The order-routing group starts at field 300, with tag 2402, written as 226, 18.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderUpdate OrderUpdate {
      get { return payloadCase_ == PayloadOneofCase.OrderUpdate ? (global::T4Proto.V1.Orderrouting.OrderUpdate) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdate;
      }
    }

    /// <summary>Field number for the "order_update_multi" field.</summary>
    public const int OrderUpdateMultiFieldNumber = 301;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderUpdateMulti OrderUpdateMulti {
      get { return payloadCase_ == PayloadOneofCase.OrderUpdateMulti ? (global::T4Proto.V1.Orderrouting.OrderUpdateMulti) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdateMulti;
      }
    }

    /// <summary>Field number for the "order_update_failed" field.</summary>
    public const int OrderUpdateFailedFieldNumber = 302;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderUpdateFailed OrderUpdateFailed {
      get { return payloadCase_ == PayloadOneofCase.OrderUpdateFailed ? (global::T4Proto.V1.Orderrouting.OrderUpdateFailed) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdateFailed;
      }
    }

    /// <summary>Field number for the "order_update_status" field.</summary>
    public const int OrderUpdateStatusFieldNumber = 303;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderUpdateStatus OrderUpdateStatus {
      get { return payloadCase_ == PayloadOneofCase.OrderUpdateStatus ? (global::T4Proto.V1.Orderrouting.OrderUpdateStatus) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdateStatus;
      }
    }

    /// <summary>Field number for the "order_update_trade" field.</summary>
    public const int OrderUpdateTradeFieldNumber = 304;
    /// <summary>
    /// Field 304 has tag 2434. Its low seven bits, 2434 − 19 × 128 = 2, plus the continuation bit
    /// give the first byte 130, and the second byte is 19.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderUpdateTrade OrderUpdateTrade {
      get { return payloadCase_ == PayloadOneofCase.OrderUpdateTrade ? (global::T4Proto.V1.Orderrouting.OrderUpdateTrade) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdateTrade;
      }
    }

    /// <summary>Field number for the "order_update_trade_leg" field.</summary>
    public const int OrderUpdateTradeLegFieldNumber = 305;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg OrderUpdateTradeLeg {
      get { return payloadCase_ == PayloadOneofCase.OrderUpdateTradeLeg ? (global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdateTradeLeg;
      }
    }

    /// <summary>Field number for the "create_uds_response" field.</summary>
    public const int CreateUdsResponseFieldNumber = 340;
    /// <summary>
    /// Field 340 stands apart from the 300–305 run. Its tag 2722 is written as 162, 21. The
    /// property name CreateUdsResponse differs only in letter case from its type CreateUDSResponse.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.CreateUDSResponse CreateUdsResponse {
      get { return payloadCase_ == PayloadOneofCase.CreateUdsResponse ? (global::T4Proto.V1.Orderrouting.CreateUDSResponse) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.CreateUdsResponse;
      }
    }

    /// <summary>
    /// One object slot is shared by all 29 payload kinds. Only payloadCase_ says which type it
    /// currently holds, and it is null whenever the case is None.
    /// </summary>
    private object payload_;
    /// <summary>Enum of possible cases for the "payload" oneof.</summary>
    public enum PayloadOneofCase {
      /// <summary>
      /// None, value 0, means no payload is set. It is the default of payloadCase_ and the state
      /// left by ClearPayload or by assigning null to any payload property.
      /// </summary>
      None = 0,
      /// <summary>
      /// Each enum value equals its member's field number, so casting the case to int yields the
      /// field number. GetHashCode mixes this int into the hash.
      /// </summary>
      Heartbeat = 1,
      LoginResponse = 2,
      AuthenticationToken = 3,
      MarketDepthSubscribeReject = 100,
      MarketByOrderSubscribeReject = 101,
      MarketDetails = 102,
      MarketDepth = 103,
      MarketDepthTrade = 104,
      MarketHighLow = 105,
      MarketPriceLimits = 106,
      MarketSettlement = 107,
      MarketSnapshot = 108,
      MarketByOrderSnapshot = 109,
      MarketByOrderUpdate = 110,
      AccountSubscribeResponse = 200,
      AccountCurrency = 201,
      AccountPosition = 202,
      AccountUpdate = 203,
      AccountDetails = 204,
      AccountSnapshot = 205,
      AccountProfit = 206,
      AccountPositionProfit = 207,
      OrderUpdate = 300,
      OrderUpdateMulti = 301,
      OrderUpdateFailed = 302,
      OrderUpdateStatus = 303,
      OrderUpdateTrade = 304,
      OrderUpdateTradeLeg = 305,
      CreateUdsResponse = 340,
    }
    /// <summary>
    /// Starts as None, so a new message reports no payload until a setter, a merge or a parse
    /// assigns one.
    /// </summary>
    private PayloadOneofCase payloadCase_ = PayloadOneofCase.None;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public PayloadOneofCase PayloadCase {
      // Read-only view of the active case. Callers switch on this value to learn which payload
      // property will return a non-null value.
      get { return payloadCase_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void ClearPayload() {
      // Both fields are reset together to keep the getters consistent. _unknownFields is left
      // untouched, so the unknown bytes survive a ClearPayload.
      payloadCase_ = PayloadOneofCase.None;
      payload_ = null;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override bool Equals(object other) {
      // The as-cast turns any non-ServerMessage argument into null, which the typed overload
      // answers with false.
      return Equals(other as ServerMessage);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Equals(ServerMessage other) {
      // A null argument is never equal to an existing instance.
      if (ReferenceEquals(other, null)) {
        return false;
      }
      // Comparing an instance with itself returns true early, without walking the payload
      // properties.
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Because inactive getters return null, each line compares null with null unless one side
      // has that member active. For example, if this holds a Heartbeat and other holds a
      // LoginResponse, this first line compares a Heartbeat with null and returns false. Active
      // sub-messages are compared through their own Equals.
      if (!object.Equals(Heartbeat, other.Heartbeat)) return false;
      if (!object.Equals(LoginResponse, other.LoginResponse)) return false;
      if (!object.Equals(AuthenticationToken, other.AuthenticationToken)) return false;
      if (!object.Equals(MarketDepthSubscribeReject, other.MarketDepthSubscribeReject)) return false;
      if (!object.Equals(MarketByOrderSubscribeReject, other.MarketByOrderSubscribeReject)) return false;
      if (!object.Equals(MarketDetails, other.MarketDetails)) return false;
      if (!object.Equals(MarketDepth, other.MarketDepth)) return false;
      if (!object.Equals(MarketDepthTrade, other.MarketDepthTrade)) return false;
      if (!object.Equals(MarketHighLow, other.MarketHighLow)) return false;
      if (!object.Equals(MarketPriceLimits, other.MarketPriceLimits)) return false;
      if (!object.Equals(MarketSettlement, other.MarketSettlement)) return false;
      if (!object.Equals(MarketSnapshot, other.MarketSnapshot)) return false;
      if (!object.Equals(MarketByOrderSnapshot, other.MarketByOrderSnapshot)) return false;
      if (!object.Equals(MarketByOrderUpdate, other.MarketByOrderUpdate)) return false;
      // The account members are compared in the same way. At most one line in the whole run can
      // compare two non-null values, the one for the shared active case.
      if (!object.Equals(AccountSubscribeResponse, other.AccountSubscribeResponse)) return false;
      if (!object.Equals(AccountCurrency, other.AccountCurrency)) return false;
      if (!object.Equals(AccountPosition, other.AccountPosition)) return false;
      if (!object.Equals(AccountUpdate, other.AccountUpdate)) return false;
      if (!object.Equals(AccountDetails, other.AccountDetails)) return false;
      if (!object.Equals(AccountSnapshot, other.AccountSnapshot)) return false;
      if (!object.Equals(AccountProfit, other.AccountProfit)) return false;
      if (!object.Equals(AccountPositionProfit, other.AccountPositionProfit)) return false;
      // The order-routing checks follow the same rule as the earlier ones.
      if (!object.Equals(OrderUpdate, other.OrderUpdate)) return false;
      if (!object.Equals(OrderUpdateMulti, other.OrderUpdateMulti)) return false;
      if (!object.Equals(OrderUpdateFailed, other.OrderUpdateFailed)) return false;
      if (!object.Equals(OrderUpdateStatus, other.OrderUpdateStatus)) return false;
      if (!object.Equals(OrderUpdateTrade, other.OrderUpdateTrade)) return false;
      if (!object.Equals(OrderUpdateTradeLeg, other.OrderUpdateTradeLeg)) return false;
      if (!object.Equals(CreateUdsResponse, other.CreateUdsResponse)) return false;
      // The case values are compared after the payloads, so two messages with equal payloads still
      // differ if their recorded cases differ.
      if (PayloadCase != other.PayloadCase) return false;
      // Unknown fields also take part in equality, so two messages with the same payload but
      // different unknown bytes compare unequal.
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override int GetHashCode() {
      // The hash starts at 1. Exactly one of the following lines can fire, the one for the active
      // case, and it XORs in that sub-message's hash. An empty message ends with 1 ^ 0 = 1.
      int hash = 1;
      if (payloadCase_ == PayloadOneofCase.Heartbeat) hash ^= Heartbeat.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.LoginResponse) hash ^= LoginResponse.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AuthenticationToken) hash ^= AuthenticationToken.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribeReject) hash ^= MarketDepthSubscribeReject.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribeReject) hash ^= MarketByOrderSubscribeReject.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketDetails) hash ^= MarketDetails.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketDepth) hash ^= MarketDepth.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketDepthTrade) hash ^= MarketDepthTrade.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketHighLow) hash ^= MarketHighLow.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketPriceLimits) hash ^= MarketPriceLimits.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketSettlement) hash ^= MarketSettlement.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketSnapshot) hash ^= MarketSnapshot.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSnapshot) hash ^= MarketByOrderSnapshot.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketByOrderUpdate) hash ^= MarketByOrderUpdate.GetHashCode();
      // As with the other lines, the sub-message's GetHashCode is called only when its case is
      // active, because the inactive getter would return null.
      if (payloadCase_ == PayloadOneofCase.AccountSubscribeResponse) hash ^= AccountSubscribeResponse.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountCurrency) hash ^= AccountCurrency.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountPosition) hash ^= AccountPosition.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountUpdate) hash ^= AccountUpdate.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountDetails) hash ^= AccountDetails.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountSnapshot) hash ^= AccountSnapshot.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountProfit) hash ^= AccountProfit.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountPositionProfit) hash ^= AccountPositionProfit.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderUpdate) hash ^= OrderUpdate.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) hash ^= OrderUpdateMulti.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderUpdateFailed) hash ^= OrderUpdateFailed.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderUpdateStatus) hash ^= OrderUpdateStatus.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderUpdateTrade) hash ^= OrderUpdateTrade.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderUpdateTradeLeg) hash ^= OrderUpdateTradeLeg.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.CreateUdsResponse) hash ^= CreateUdsResponse.GetHashCode();
      // The case value is XORed in last. For a Heartbeat with sub-hash h, the result is 1 ^ h ^ 1
      // = h, because Heartbeat's case value is also 1. For MarketDepth it is 1 ^ h ^ 103.
      hash ^= (int) payloadCase_;
      // Unknown fields change the hash only when present, which matches Equals treating them as
      // part of the value.
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override string ToString() {
      // Produces a diagnostic JSON rendering through the library's JsonFormatter. It is meant for
      // logs and debugging, not for a round-trip encoding.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void WriteTo(pb::CodedOutputStream output) {
      // WriteRawMessage sends this message into the buffer-based path, which reaches
      // InternalWriteTo below.
      output.WriteRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      // At most one of these blocks runs, because each one tests a different value of
      // payloadCase_. With case None, only the unknown fields are written. Tag 10 is field 1 with
      // wire type 2, meaning length-delimited.
      if (payloadCase_ == PayloadOneofCase.Heartbeat) {
        output.WriteRawTag(10);
        // WriteMessage writes the sub-message's length as a varint followed by its body bytes,
        // which is the length-delimited form that the tag declares.
        output.WriteMessage(Heartbeat);
      }
      if (payloadCase_ == PayloadOneofCase.LoginResponse) {
        output.WriteRawTag(18);
        output.WriteMessage(LoginResponse);
      }
      if (payloadCase_ == PayloadOneofCase.AuthenticationToken) {
        output.WriteRawTag(26);
        output.WriteMessage(AuthenticationToken);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribeReject) {
        // Tag 802 for field 100 does not fit in one byte. Its low seven bits, 34, with the
        // continuation bit 128 give 162, and 802 >> 7 = 6 gives the second byte.
        output.WriteRawTag(162, 6);
        output.WriteMessage(MarketDepthSubscribeReject);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribeReject) {
        output.WriteRawTag(170, 6);
        output.WriteMessage(MarketByOrderSubscribeReject);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDetails) {
        output.WriteRawTag(178, 6);
        output.WriteMessage(MarketDetails);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepth) {
        output.WriteRawTag(186, 6);
        output.WriteMessage(MarketDepth);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthTrade) {
        output.WriteRawTag(194, 6);
        output.WriteMessage(MarketDepthTrade);
      }
      if (payloadCase_ == PayloadOneofCase.MarketHighLow) {
        output.WriteRawTag(202, 6);
        output.WriteMessage(MarketHighLow);
      }
      if (payloadCase_ == PayloadOneofCase.MarketPriceLimits) {
        output.WriteRawTag(210, 6);
        output.WriteMessage(MarketPriceLimits);
      }
      if (payloadCase_ == PayloadOneofCase.MarketSettlement) {
        output.WriteRawTag(218, 6);
        output.WriteMessage(MarketSettlement);
      }
      if (payloadCase_ == PayloadOneofCase.MarketSnapshot) {
        output.WriteRawTag(226, 6);
        output.WriteMessage(MarketSnapshot);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSnapshot) {
        output.WriteRawTag(234, 6);
        output.WriteMessage(MarketByOrderSnapshot);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderUpdate) {
        output.WriteRawTag(242, 6);
        output.WriteMessage(MarketByOrderUpdate);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSubscribeResponse) {
        // Tag 1602 for field 200: 1602 mod 128 = 66, and 66 + 128 = 194; 1602 >> 7 = 12.
        output.WriteRawTag(194, 12);
        output.WriteMessage(AccountSubscribeResponse);
      }
      if (payloadCase_ == PayloadOneofCase.AccountCurrency) {
        output.WriteRawTag(202, 12);
        output.WriteMessage(AccountCurrency);
      }
      if (payloadCase_ == PayloadOneofCase.AccountPosition) {
        output.WriteRawTag(210, 12);
        output.WriteMessage(AccountPosition);
      }
      if (payloadCase_ == PayloadOneofCase.AccountUpdate) {
        output.WriteRawTag(218, 12);
        output.WriteMessage(AccountUpdate);
      }
      if (payloadCase_ == PayloadOneofCase.AccountDetails) {
        output.WriteRawTag(226, 12);
        output.WriteMessage(AccountDetails);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSnapshot) {
        output.WriteRawTag(234, 12);
        output.WriteMessage(AccountSnapshot);
      }
      if (payloadCase_ == PayloadOneofCase.AccountProfit) {
        output.WriteRawTag(242, 12);
        output.WriteMessage(AccountProfit);
      }
      if (payloadCase_ == PayloadOneofCase.AccountPositionProfit) {
        output.WriteRawTag(250, 12);
        output.WriteMessage(AccountPositionProfit);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdate) {
        // Tag 2402 for field 300: 2402 mod 128 = 98, and 98 + 128 = 226; 2402 >> 7 = 18.
        output.WriteRawTag(226, 18);
        output.WriteMessage(OrderUpdate);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) {
        output.WriteRawTag(234, 18);
        output.WriteMessage(OrderUpdateMulti);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateFailed) {
        output.WriteRawTag(242, 18);
        output.WriteMessage(OrderUpdateFailed);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateStatus) {
        output.WriteRawTag(250, 18);
        output.WriteMessage(OrderUpdateStatus);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateTrade) {
        output.WriteRawTag(130, 19);
        output.WriteMessage(OrderUpdateTrade);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateTradeLeg) {
        output.WriteRawTag(138, 19);
        output.WriteMessage(OrderUpdateTradeLeg);
      }
      if (payloadCase_ == PayloadOneofCase.CreateUdsResponse) {
        // Tag 2722 for field 340: 2722 mod 128 = 34, and 34 + 128 = 162; 2722 >> 7 = 21.
        output.WriteRawTag(162, 21);
        output.WriteMessage(CreateUdsResponse);
      }
      // Retained unknown fields are written after the payload, so bytes that this class could not
      // interpret are passed on rather than dropped.
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int CalculateSize() {
      // The total must equal exactly the number of bytes InternalWriteTo produces, because callers
      // use it to size output buffers and length prefixes.
      int size = 0;
      if (payloadCase_ == PayloadOneofCase.Heartbeat) {
        // One byte for tag 10, plus ComputeMessageSize, which counts the length-prefix varint and
        // the body. For example, a 5-byte Heartbeat body gives 1 + 1 + 5 = 7.
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(Heartbeat);
      }
      if (payloadCase_ == PayloadOneofCase.LoginResponse) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(LoginResponse);
      }
      if (payloadCase_ == PayloadOneofCase.AuthenticationToken) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(AuthenticationToken);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribeReject) {
        // Two bytes for tags between 128 and 16383. For example, a 200-byte body needs a two-byte
        // length prefix, since 200 > 127, so the total is 2 + 2 + 200 = 204.
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketDepthSubscribeReject);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribeReject) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketByOrderSubscribeReject);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDetails) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketDetails);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepth) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketDepth);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthTrade) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketDepthTrade);
      }
      if (payloadCase_ == PayloadOneofCase.MarketHighLow) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketHighLow);
      }
      if (payloadCase_ == PayloadOneofCase.MarketPriceLimits) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketPriceLimits);
      }
      if (payloadCase_ == PayloadOneofCase.MarketSettlement) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketSettlement);
      }
      if (payloadCase_ == PayloadOneofCase.MarketSnapshot) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketSnapshot);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSnapshot) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketByOrderSnapshot);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderUpdate) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketByOrderUpdate);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSubscribeResponse) {
        // The account tags, 1602 to 1658, are also two-byte varints, so they use the same constant
        // 2 as the market group.
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountSubscribeResponse);
      }
      if (payloadCase_ == PayloadOneofCase.AccountCurrency) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountCurrency);
      }
      if (payloadCase_ == PayloadOneofCase.AccountPosition) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountPosition);
      }
      if (payloadCase_ == PayloadOneofCase.AccountUpdate) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountUpdate);
      }
      if (payloadCase_ == PayloadOneofCase.AccountDetails) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountDetails);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSnapshot) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountSnapshot);
      }
      if (payloadCase_ == PayloadOneofCase.AccountProfit) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountProfit);
      }
      if (payloadCase_ == PayloadOneofCase.AccountPositionProfit) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountPositionProfit);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdate) {
        // The order-routing tags, up to 2722, are still below 16384, so 2 bytes remains correct
        // here.
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdate);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdateMulti);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateFailed) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdateFailed);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateStatus) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdateStatus);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateTrade) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdateTrade);
      }
      if (payloadCase_ == PayloadOneofCase.OrderUpdateTradeLeg) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdateTradeLeg);
      }
      if (payloadCase_ == PayloadOneofCase.CreateUdsResponse) {
        // This last payload case is field 340, whose tag 2722 matches the two-byte bytes 162, 21
        // written by InternalWriteTo.
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(CreateUdsResponse);
      }
      if (_unknownFields != null) {
        // Adds the stored size of the retained unknown fields, matching the bytes InternalWriteTo
        // appends after the payload.
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(ServerMessage other) {
      // Merging null is a no-op, and this message is left unchanged.
      if (other == null) {
        return;
      }
      // Only other's active case is considered. If other has no payload, this payload is kept as
      // it is, and only unknown fields are merged.
      switch (other.PayloadCase) {
        case PayloadOneofCase.Heartbeat:
          // The getter returns null both when nothing is set and when a different member is
          // active. In either case a fresh instance is created, and assigning it switches the case
          // and discards the previously held payload.
          if (Heartbeat == null) {
            Heartbeat = new global::T4Proto.V1.Service.Heartbeat();
          }
          // When both sides hold the same case, other's contents are merged into this side's
          // existing instance. Other's sub-message object is never stored here; it is only read.
          Heartbeat.MergeFrom(other.Heartbeat);
          break;
        case PayloadOneofCase.LoginResponse:
          if (LoginResponse == null) {
            LoginResponse = new global::T4Proto.V1.Auth.LoginResponse();
          }
          LoginResponse.MergeFrom(other.LoginResponse);
          break;
        case PayloadOneofCase.AuthenticationToken:
          if (AuthenticationToken == null) {
            AuthenticationToken = new global::T4Proto.V1.Auth.AuthenticationToken();
          }
          AuthenticationToken.MergeFrom(other.AuthenticationToken);
          break;
        case PayloadOneofCase.MarketDepthSubscribeReject:
          if (MarketDepthSubscribeReject == null) {
            MarketDepthSubscribeReject = new global::T4Proto.V1.Market.MarketDepthSubscribeReject();
          }
          MarketDepthSubscribeReject.MergeFrom(other.MarketDepthSubscribeReject);
          break;
        case PayloadOneofCase.MarketByOrderSubscribeReject:
          if (MarketByOrderSubscribeReject == null) {
            MarketByOrderSubscribeReject = new global::T4Proto.V1.Market.MarketByOrderSubscribeReject();
          }
          MarketByOrderSubscribeReject.MergeFrom(other.MarketByOrderSubscribeReject);
          break;
        case PayloadOneofCase.MarketDetails:
          if (MarketDetails == null) {
            MarketDetails = new global::T4Proto.V1.Market.MarketDetails();
          }
          MarketDetails.MergeFrom(other.MarketDetails);
          break;
        case PayloadOneofCase.MarketDepth:
          if (MarketDepth == null) {
            MarketDepth = new global::T4Proto.V1.Market.MarketDepth();
          }
          MarketDepth.MergeFrom(other.MarketDepth);
          break;
        case PayloadOneofCase.MarketDepthTrade:
          if (MarketDepthTrade == null) {
            MarketDepthTrade = new global::T4Proto.V1.Market.MarketDepthTrade();
          }
          MarketDepthTrade.MergeFrom(other.MarketDepthTrade);
          break;
        case PayloadOneofCase.MarketHighLow:
          if (MarketHighLow == null) {
            MarketHighLow = new global::T4Proto.V1.Market.MarketHighLow();
          }
          MarketHighLow.MergeFrom(other.MarketHighLow);
          break;
        case PayloadOneofCase.MarketPriceLimits:
          if (MarketPriceLimits == null) {
            MarketPriceLimits = new global::T4Proto.V1.Market.MarketPriceLimits();
          }
          MarketPriceLimits.MergeFrom(other.MarketPriceLimits);
          break;
        case PayloadOneofCase.MarketSettlement:
          if (MarketSettlement == null) {
            MarketSettlement = new global::T4Proto.V1.Market.MarketSettlement();
          }
          MarketSettlement.MergeFrom(other.MarketSettlement);
          break;
        case PayloadOneofCase.MarketSnapshot:
          if (MarketSnapshot == null) {
            MarketSnapshot = new global::T4Proto.V1.Market.MarketSnapshot();
          }
          MarketSnapshot.MergeFrom(other.MarketSnapshot);
          break;
        case PayloadOneofCase.MarketByOrderSnapshot:
          if (MarketByOrderSnapshot == null) {
            MarketByOrderSnapshot = new global::T4Proto.V1.Market.MarketByOrderSnapshot();
          }
          MarketByOrderSnapshot.MergeFrom(other.MarketByOrderSnapshot);
          break;
        case PayloadOneofCase.MarketByOrderUpdate:
          if (MarketByOrderUpdate == null) {
            MarketByOrderUpdate = new global::T4Proto.V1.Market.MarketByOrderUpdate();
          }
          MarketByOrderUpdate.MergeFrom(other.MarketByOrderUpdate);
          break;
        // The account kinds merge the same way: a fresh instance if this side holds another kind,
        // otherwise an in-place merge.
        case PayloadOneofCase.AccountSubscribeResponse:
          if (AccountSubscribeResponse == null) {
            AccountSubscribeResponse = new global::T4Proto.V1.Account.AccountSubscribeResponse();
          }
          AccountSubscribeResponse.MergeFrom(other.AccountSubscribeResponse);
          break;
        case PayloadOneofCase.AccountCurrency:
          if (AccountCurrency == null) {
            AccountCurrency = new global::T4Proto.V1.Account.AccountCurrency();
          }
          AccountCurrency.MergeFrom(other.AccountCurrency);
          break;
        case PayloadOneofCase.AccountPosition:
          if (AccountPosition == null) {
            AccountPosition = new global::T4Proto.V1.Account.AccountPosition();
          }
          AccountPosition.MergeFrom(other.AccountPosition);
          break;
        case PayloadOneofCase.AccountUpdate:
          if (AccountUpdate == null) {
            AccountUpdate = new global::T4Proto.V1.Account.AccountUpdate();
          }
          AccountUpdate.MergeFrom(other.AccountUpdate);
          break;
        case PayloadOneofCase.AccountDetails:
          if (AccountDetails == null) {
            AccountDetails = new global::T4Proto.V1.Account.AccountDetails();
          }
          AccountDetails.MergeFrom(other.AccountDetails);
          break;
        case PayloadOneofCase.AccountSnapshot:
          if (AccountSnapshot == null) {
            AccountSnapshot = new global::T4Proto.V1.Account.AccountSnapshot();
          }
          AccountSnapshot.MergeFrom(other.AccountSnapshot);
          break;
        case PayloadOneofCase.AccountProfit:
          if (AccountProfit == null) {
            AccountProfit = new global::T4Proto.V1.Account.AccountProfit();
          }
          AccountProfit.MergeFrom(other.AccountProfit);
          break;
        case PayloadOneofCase.AccountPositionProfit:
          if (AccountPositionProfit == null) {
            AccountPositionProfit = new global::T4Proto.V1.Account.AccountPositionProfit();
          }
          AccountPositionProfit.MergeFrom(other.AccountPositionProfit);
          break;
        // The order-routing kinds use the same create-or-merge steps as the branches above.
        case PayloadOneofCase.OrderUpdate:
          if (OrderUpdate == null) {
            OrderUpdate = new global::T4Proto.V1.Orderrouting.OrderUpdate();
          }
          OrderUpdate.MergeFrom(other.OrderUpdate);
          break;
        case PayloadOneofCase.OrderUpdateMulti:
          if (OrderUpdateMulti == null) {
            OrderUpdateMulti = new global::T4Proto.V1.Orderrouting.OrderUpdateMulti();
          }
          OrderUpdateMulti.MergeFrom(other.OrderUpdateMulti);
          break;
        case PayloadOneofCase.OrderUpdateFailed:
          if (OrderUpdateFailed == null) {
            OrderUpdateFailed = new global::T4Proto.V1.Orderrouting.OrderUpdateFailed();
          }
          OrderUpdateFailed.MergeFrom(other.OrderUpdateFailed);
          break;
        case PayloadOneofCase.OrderUpdateStatus:
          if (OrderUpdateStatus == null) {
            OrderUpdateStatus = new global::T4Proto.V1.Orderrouting.OrderUpdateStatus();
          }
          OrderUpdateStatus.MergeFrom(other.OrderUpdateStatus);
          break;
        case PayloadOneofCase.OrderUpdateTrade:
          if (OrderUpdateTrade == null) {
            OrderUpdateTrade = new global::T4Proto.V1.Orderrouting.OrderUpdateTrade();
          }
          OrderUpdateTrade.MergeFrom(other.OrderUpdateTrade);
          break;
        case PayloadOneofCase.OrderUpdateTradeLeg:
          if (OrderUpdateTradeLeg == null) {
            OrderUpdateTradeLeg = new global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg();
          }
          OrderUpdateTradeLeg.MergeFrom(other.OrderUpdateTradeLeg);
          break;
        // The last branch, for field 340, behaves like the rest.
        case PayloadOneofCase.CreateUdsResponse:
          if (CreateUdsResponse == null) {
            CreateUdsResponse = new global::T4Proto.V1.Orderrouting.CreateUDSResponse();
          }
          CreateUdsResponse.MergeFrom(other.CreateUdsResponse);
          break;
      }

      // Unknown fields from both sides are combined after the payload merge and stored back in
      // _unknownFields.
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(pb::CodedInputStream input) {
      // ReadRawMessage reaches InternalMergeFrom. Bytes are merged into the current state, so
      // parsing into a non-empty message combines the two instead of starting from empty.
      input.ReadRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      // The loop reads one tag per field. It ends when ReadTag returns 0 at the end of the input
      // or of the current length limit.
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          // Tags that match no case, including a known field number with another wire type such as
          // tag 8 (field 1, varint), are kept in _unknownFields instead of being rejected.
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          // Tag 10 is field 1, length-delimited. Every case below follows the same four steps:
          // build a fresh object, seed it, read into it, then assign it.
          case 10: {
            global::T4Proto.V1.Service.Heartbeat subBuilder = new global::T4Proto.V1.Service.Heartbeat();
            // If the same member is already active, from an earlier occurrence in this stream or
            // from prior state, its contents are copied in first. Repeated occurrences of one
            // field therefore merge, while a different active member is replaced at assignment.
            if (payloadCase_ == PayloadOneofCase.Heartbeat) {
              subBuilder.MergeFrom(Heartbeat);
            }
            // Reads the length prefix and then the body into subBuilder. If the input is
            // malformed, the error leaves this method before the assignment below, so the partly
            // read object is never stored.
            input.ReadMessage(subBuilder);
            // The setter stores the object and switches payloadCase_. When the stream holds two
            // different payload fields, the one read last wins.
            Heartbeat = subBuilder;
            break;
          }
          case 18: {
            global::T4Proto.V1.Auth.LoginResponse subBuilder = new global::T4Proto.V1.Auth.LoginResponse();
            if (payloadCase_ == PayloadOneofCase.LoginResponse) {
              subBuilder.MergeFrom(LoginResponse);
            }
            input.ReadMessage(subBuilder);
            LoginResponse = subBuilder;
            break;
          }
          case 26: {
            global::T4Proto.V1.Auth.AuthenticationToken subBuilder = new global::T4Proto.V1.Auth.AuthenticationToken();
            if (payloadCase_ == PayloadOneofCase.AuthenticationToken) {
              subBuilder.MergeFrom(AuthenticationToken);
            }
            input.ReadMessage(subBuilder);
            AuthenticationToken = subBuilder;
            break;
          }
          // Tag 802 is field 100, MarketDepthSubscribeReject, whose two-byte encoding 162, 6 the
          // writer emits.
          case 802: {
            global::T4Proto.V1.Market.MarketDepthSubscribeReject subBuilder = new global::T4Proto.V1.Market.MarketDepthSubscribeReject();
            if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribeReject) {
              subBuilder.MergeFrom(MarketDepthSubscribeReject);
            }
            input.ReadMessage(subBuilder);
            MarketDepthSubscribeReject = subBuilder;
            break;
          }
          case 810: {
            global::T4Proto.V1.Market.MarketByOrderSubscribeReject subBuilder = new global::T4Proto.V1.Market.MarketByOrderSubscribeReject();
            if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribeReject) {
              subBuilder.MergeFrom(MarketByOrderSubscribeReject);
            }
            input.ReadMessage(subBuilder);
            MarketByOrderSubscribeReject = subBuilder;
            break;
          }
          // Tag 818 is field 102. The seed-read-assign steps match those for tag 10.
          case 818: {
            global::T4Proto.V1.Market.MarketDetails subBuilder = new global::T4Proto.V1.Market.MarketDetails();
            if (payloadCase_ == PayloadOneofCase.MarketDetails) {
              subBuilder.MergeFrom(MarketDetails);
            }
            input.ReadMessage(subBuilder);
            MarketDetails = subBuilder;
            break;
          }
          case 826: {
            global::T4Proto.V1.Market.MarketDepth subBuilder = new global::T4Proto.V1.Market.MarketDepth();
            if (payloadCase_ == PayloadOneofCase.MarketDepth) {
              subBuilder.MergeFrom(MarketDepth);
            }
            input.ReadMessage(subBuilder);
            MarketDepth = subBuilder;
            break;
          }
          case 834: {
            global::T4Proto.V1.Market.MarketDepthTrade subBuilder = new global::T4Proto.V1.Market.MarketDepthTrade();
            if (payloadCase_ == PayloadOneofCase.MarketDepthTrade) {
              subBuilder.MergeFrom(MarketDepthTrade);
            }
            input.ReadMessage(subBuilder);
            MarketDepthTrade = subBuilder;
            break;
          }
          case 842: {
            global::T4Proto.V1.Market.MarketHighLow subBuilder = new global::T4Proto.V1.Market.MarketHighLow();
            if (payloadCase_ == PayloadOneofCase.MarketHighLow) {
              subBuilder.MergeFrom(MarketHighLow);
            }
            input.ReadMessage(subBuilder);
            MarketHighLow = subBuilder;
            break;
          }
          case 850: {
            global::T4Proto.V1.Market.MarketPriceLimits subBuilder = new global::T4Proto.V1.Market.MarketPriceLimits();
            if (payloadCase_ == PayloadOneofCase.MarketPriceLimits) {
              subBuilder.MergeFrom(MarketPriceLimits);
            }
            input.ReadMessage(subBuilder);
            MarketPriceLimits = subBuilder;
            break;
          }
          case 858: {
            global::T4Proto.V1.Market.MarketSettlement subBuilder = new global::T4Proto.V1.Market.MarketSettlement();
            if (payloadCase_ == PayloadOneofCase.MarketSettlement) {
              subBuilder.MergeFrom(MarketSettlement);
            }
            input.ReadMessage(subBuilder);
            MarketSettlement = subBuilder;
            break;
          }
          case 866: {
            global::T4Proto.V1.Market.MarketSnapshot subBuilder = new global::T4Proto.V1.Market.MarketSnapshot();
            if (payloadCase_ == PayloadOneofCase.MarketSnapshot) {
              subBuilder.MergeFrom(MarketSnapshot);
            }
            input.ReadMessage(subBuilder);
            MarketSnapshot = subBuilder;
            break;
          }
          case 874: {
            global::T4Proto.V1.Market.MarketByOrderSnapshot subBuilder = new global::T4Proto.V1.Market.MarketByOrderSnapshot();
            if (payloadCase_ == PayloadOneofCase.MarketByOrderSnapshot) {
              subBuilder.MergeFrom(MarketByOrderSnapshot);
            }
            input.ReadMessage(subBuilder);
            MarketByOrderSnapshot = subBuilder;
            break;
          }
          case 882: {
            global::T4Proto.V1.Market.MarketByOrderUpdate subBuilder = new global::T4Proto.V1.Market.MarketByOrderUpdate();
            if (payloadCase_ == PayloadOneofCase.MarketByOrderUpdate) {
              subBuilder.MergeFrom(MarketByOrderUpdate);
            }
            input.ReadMessage(subBuilder);
            MarketByOrderUpdate = subBuilder;
            break;
          }
          // Tag 1602 is field 200, the first of the account group, which is encoded as 194, 12.
          case 1602: {
            global::T4Proto.V1.Account.AccountSubscribeResponse subBuilder = new global::T4Proto.V1.Account.AccountSubscribeResponse();
            if (payloadCase_ == PayloadOneofCase.AccountSubscribeResponse) {
              subBuilder.MergeFrom(AccountSubscribeResponse);
            }
            input.ReadMessage(subBuilder);
            AccountSubscribeResponse = subBuilder;
            break;
          }
          case 1610: {
            global::T4Proto.V1.Account.AccountCurrency subBuilder = new global::T4Proto.V1.Account.AccountCurrency();
            if (payloadCase_ == PayloadOneofCase.AccountCurrency) {
              subBuilder.MergeFrom(AccountCurrency);
            }
            input.ReadMessage(subBuilder);
            AccountCurrency = subBuilder;
            break;
          }
          case 1618: {
            global::T4Proto.V1.Account.AccountPosition subBuilder = new global::T4Proto.V1.Account.AccountPosition();
            if (payloadCase_ == PayloadOneofCase.AccountPosition) {
              subBuilder.MergeFrom(AccountPosition);
            }
            input.ReadMessage(subBuilder);
            AccountPosition = subBuilder;
            break;
          }
          case 1626: {
            global::T4Proto.V1.Account.AccountUpdate subBuilder = new global::T4Proto.V1.Account.AccountUpdate();
            if (payloadCase_ == PayloadOneofCase.AccountUpdate) {
              subBuilder.MergeFrom(AccountUpdate);
            }
            input.ReadMessage(subBuilder);
            AccountUpdate = subBuilder;
            break;
          }
          case 1634: {
            global::T4Proto.V1.Account.AccountDetails subBuilder = new global::T4Proto.V1.Account.AccountDetails();
            if (payloadCase_ == PayloadOneofCase.AccountDetails) {
              subBuilder.MergeFrom(AccountDetails);
            }
            input.ReadMessage(subBuilder);
            AccountDetails = subBuilder;
            break;
          }
          case 1642: {
            global::T4Proto.V1.Account.AccountSnapshot subBuilder = new global::T4Proto.V1.Account.AccountSnapshot();
            if (payloadCase_ == PayloadOneofCase.AccountSnapshot) {
              subBuilder.MergeFrom(AccountSnapshot);
            }
            input.ReadMessage(subBuilder);
            AccountSnapshot = subBuilder;
            break;
          }
          // Tag 1650 is field 206, AccountProfit.
          case 1650: {
            global::T4Proto.V1.Account.AccountProfit subBuilder = new global::T4Proto.V1.Account.AccountProfit();
            if (payloadCase_ == PayloadOneofCase.AccountProfit) {
              subBuilder.MergeFrom(AccountProfit);
            }
            input.ReadMessage(subBuilder);
            AccountProfit = subBuilder;
            break;
          }
          case 1658: {
            global::T4Proto.V1.Account.AccountPositionProfit subBuilder = new global::T4Proto.V1.Account.AccountPositionProfit();
            if (payloadCase_ == PayloadOneofCase.AccountPositionProfit) {
              subBuilder.MergeFrom(AccountPositionProfit);
            }
            input.ReadMessage(subBuilder);
            AccountPositionProfit = subBuilder;
            break;
          }
          // Tag 2402 is field 300, the first of the order-routing group, which is encoded as 226,
          // 18.
          case 2402: {
            global::T4Proto.V1.Orderrouting.OrderUpdate subBuilder = new global::T4Proto.V1.Orderrouting.OrderUpdate();
            if (payloadCase_ == PayloadOneofCase.OrderUpdate) {
              subBuilder.MergeFrom(OrderUpdate);
            }
            input.ReadMessage(subBuilder);
            OrderUpdate = subBuilder;
            break;
          }
          case 2410: {
            global::T4Proto.V1.Orderrouting.OrderUpdateMulti subBuilder = new global::T4Proto.V1.Orderrouting.OrderUpdateMulti();
            if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) {
              subBuilder.MergeFrom(OrderUpdateMulti);
            }
            input.ReadMessage(subBuilder);
            OrderUpdateMulti = subBuilder;
            break;
          }
          case 2418: {
            global::T4Proto.V1.Orderrouting.OrderUpdateFailed subBuilder = new global::T4Proto.V1.Orderrouting.OrderUpdateFailed();
            if (payloadCase_ == PayloadOneofCase.OrderUpdateFailed) {
              subBuilder.MergeFrom(OrderUpdateFailed);
            }
            input.ReadMessage(subBuilder);
            OrderUpdateFailed = subBuilder;
            break;
          }
          case 2426: {
            global::T4Proto.V1.Orderrouting.OrderUpdateStatus subBuilder = new global::T4Proto.V1.Orderrouting.OrderUpdateStatus();
            if (payloadCase_ == PayloadOneofCase.OrderUpdateStatus) {
              subBuilder.MergeFrom(OrderUpdateStatus);
            }
            input.ReadMessage(subBuilder);
            OrderUpdateStatus = subBuilder;
            break;
          }
          case 2434: {
            global::T4Proto.V1.Orderrouting.OrderUpdateTrade subBuilder = new global::T4Proto.V1.Orderrouting.OrderUpdateTrade();
            if (payloadCase_ == PayloadOneofCase.OrderUpdateTrade) {
              subBuilder.MergeFrom(OrderUpdateTrade);
            }
            input.ReadMessage(subBuilder);
            OrderUpdateTrade = subBuilder;
            break;
          }
          // Tag 2442 is field 305, OrderUpdateTradeLeg, encoded as 138, 19.
          case 2442: {
            global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg subBuilder = new global::T4Proto.V1.Orderrouting.OrderUpdateTradeLeg();
            if (payloadCase_ == PayloadOneofCase.OrderUpdateTradeLeg) {
              subBuilder.MergeFrom(OrderUpdateTradeLeg);
            }
            input.ReadMessage(subBuilder);
            OrderUpdateTradeLeg = subBuilder;
            break;
          }
          // Tag 2722 is field 340, the highest payload field, encoded as 162, 21. Any larger tag
          // falls to the default branch and is kept as an unknown field.
          case 2722: {
            global::T4Proto.V1.Orderrouting.CreateUDSResponse subBuilder = new global::T4Proto.V1.Orderrouting.CreateUDSResponse();
            if (payloadCase_ == PayloadOneofCase.CreateUdsResponse) {
              subBuilder.MergeFrom(CreateUdsResponse);
            }
            input.ReadMessage(subBuilder);
            CreateUdsResponse = subBuilder;
            break;
          }
        }
      }
    }

  }
}

#endregion Designer generated code
