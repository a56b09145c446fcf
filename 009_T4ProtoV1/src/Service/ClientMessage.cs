/*
 * Holds one client-to-API envelope that carries at most one payload, chosen from ten kinds: a
 * heartbeat, login and token requests, market subscriptions, an account subscription, and order
 * submit, revise, pull and create actions. Two fields, payload_ and payloadCase_, hold the payload
 * and say which kind it is; every accessor, the equality and hash methods, serialization and
 * merging all depend on them. To write, WriteTo passes through the library's raw-message path into
 * InternalWriteTo, and CalculateSize must predict the same byte count. To read, Parser or
 * MergeFrom(CodedInputStream) reaches InternalMergeFrom, which reads tags until input ends and
 * keeps unrecognized fields for later re-encoding.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
#region Messages

namespace T4Proto.V1.Service {
  /// <summary>
  /// ClientMessage is the message sent from the client to the T4 API.
  /// Available payloads are defined as oneof values.
  /// </summary>
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
  [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public sealed class ClientMessage : pb::IMessage<ClientMessage>
      , pb::IBufferMessage
  {
    /// <summary>
    /// A single shared parser whose factory builds empty instances, so each parse starts from a
    /// message with no payload.
    /// </summary>
    private static readonly pb::MessageParser<ClientMessage> _parser = new pb::MessageParser<ClientMessage>(() => new ClientMessage());
    /// <summary>
    /// Stores fields whose tags InternalMergeFrom does not recognize, so they survive being copied,
    /// compared, sized and written back. It stays null until such a field is read or merged in.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;

    /// <summary>
    /// The static entry point for parsing, for example ClientMessage.Parser.ParseFrom(bytes); it
    /// returns the shared instance above.
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pb::MessageParser<ClientMessage> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pbr::MessageDescriptor Descriptor {
      // Index 0 picks the first message type in the service reflection descriptor, so this lookup
      // depends on how that descriptor orders its messages.
      get { return global::T4Proto.V1.Service.ServiceReflection.Descriptor.MessageTypes[0]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      // The interface version returns the same static descriptor, so reflection-based code such as
      // the JSON formatter in ToString sees the same schema.
      get { return Descriptor; }
    }

    /// <summary>Field number for the "heartbeat" field.</summary>
    public const int HeartbeatFieldNumber = 1;

    /// <summary>Field number for the "login_request" field.</summary>
    public const int LoginRequestFieldNumber = 2;

    /// <summary>Field number for the "authentication_token_request" field.</summary>
    public const int AuthenticationTokenRequestFieldNumber = 3;

    /// <summary>Field number for the "market_depth_subscribe" field.</summary>
    public const int MarketDepthSubscribeFieldNumber = 100;

    /// <summary>Field number for the "market_by_order_subscribe" field.</summary>
    public const int MarketByOrderSubscribeFieldNumber = 101;

    /// <summary>Field number for the "account_subscribe" field.</summary>
    public const int AccountSubscribeFieldNumber = 200;

    /// <summary>Field number for the "order_submit" field.</summary>
    public const int OrderSubmitFieldNumber = 300;

    /// <summary>Field number for the "order_revise" field.</summary>
    public const int OrderReviseFieldNumber = 301;

    /// <summary>Field number for the "order_pull" field.</summary>
    public const int OrderPullFieldNumber = 302;

    /// <summary>Field number for the "create_uds" field.</summary>
    public const int CreateUdsFieldNumber = 340;

    /// <summary>Container for the different message types that can be sent from the client to the T4 API.</summary>
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public enum PayloadOneofCase {
      /// <summary>
      /// Case values equal the wire field numbers (Heartbeat 1, CreateUds 340), so
      /// (int)payloadCase_ in GetHashCode is the active field number. None means no payload.
      /// </summary>
      None = 0,
      Heartbeat = 1,
      LoginRequest = 2,
      AuthenticationTokenRequest = 3,
      /// <summary>
      /// The numbers jump from 3 to 100, 200, 300 and 340. Fields 100 and up need a two-byte tag on
      /// the wire, which explains the 2 + size terms in CalculateSize.
      /// </summary>
      MarketDepthSubscribe = 100,
      MarketByOrderSubscribe = 101,
      AccountSubscribe = 200,
      OrderSubmit = 300,
      OrderRevise = 301,
      OrderPull = 302,
      CreateUds = 340,
    }

    /// <summary>
    /// Holds the one active payload object. It is typed as object, and each getter casts it only
    /// after checking payloadCase_, so the cast always matches the stored type.
    /// </summary>
    private object payload_;
    /// <summary>
    /// Says which property owns payload_. It changes together with payload_ in every setter and in
    /// ClearPayload, so the two never disagree.
    /// </summary>
    private PayloadOneofCase payloadCase_ = PayloadOneofCase.None;

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ClientMessage() {
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ClientMessage(ClientMessage other) : this() {
      // Only the active case is copied, and Clone gives a deep copy, so later edits to the copy's
      // payload leave the source untouched. A source with case None leaves the new message empty.
      switch (other.PayloadCase) {
        case PayloadOneofCase.Heartbeat:
          Heartbeat = other.Heartbeat.Clone();
          break;
        case PayloadOneofCase.LoginRequest:
          LoginRequest = other.LoginRequest.Clone();
          break;
        case PayloadOneofCase.AuthenticationTokenRequest:
          AuthenticationTokenRequest = other.AuthenticationTokenRequest.Clone();
          break;
        case PayloadOneofCase.MarketDepthSubscribe:
          MarketDepthSubscribe = other.MarketDepthSubscribe.Clone();
          break;
        case PayloadOneofCase.MarketByOrderSubscribe:
          MarketByOrderSubscribe = other.MarketByOrderSubscribe.Clone();
          break;
        case PayloadOneofCase.AccountSubscribe:
          AccountSubscribe = other.AccountSubscribe.Clone();
          break;
        case PayloadOneofCase.OrderSubmit:
          OrderSubmit = other.OrderSubmit.Clone();
          break;
        case PayloadOneofCase.OrderRevise:
          OrderRevise = other.OrderRevise.Clone();
          break;
        case PayloadOneofCase.OrderPull:
          OrderPull = other.OrderPull.Clone();
          break;
        case PayloadOneofCase.CreateUds:
          CreateUds = other.CreateUds.Clone();
          break;
      }

      // Unknown fields are copied too, so a clone writes the same bytes as its source.
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public ClientMessage Clone() {
      // Goes through the copy constructor, so the same deep-copy rules apply.
      return new ClientMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Service.Heartbeat Heartbeat {
      // Returns null whenever another case is active, not only when nothing is set. Every other
      // payload getter follows the same pattern.
      get { return payloadCase_ == PayloadOneofCase.Heartbeat ? (global::T4Proto.V1.Service.Heartbeat) payload_ : null; }
      set {
        payload_ = value;
        // A non-null value replaces whatever payload was set, whatever its kind. Assigning null
        // clears the whole payload to None, even when a different case was active. For example,
        // Heartbeat = null while LoginRequest is set drops the login request. The other setters
        // behave the same way.
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.Heartbeat;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Auth.LoginRequest LoginRequest {
      // If OrderSubmit is active, this getter returns null even though payload_ is not null.
      get { return payloadCase_ == PayloadOneofCase.LoginRequest ? (global::T4Proto.V1.Auth.LoginRequest) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.LoginRequest;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Auth.AuthenticationTokenRequest AuthenticationTokenRequest {
      get { return payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest ? (global::T4Proto.V1.Auth.AuthenticationTokenRequest) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AuthenticationTokenRequest;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketDepthSubscribe MarketDepthSubscribe {
      get { return payloadCase_ == PayloadOneofCase.MarketDepthSubscribe ? (global::T4Proto.V1.Market.MarketDepthSubscribe) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDepthSubscribe;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Market.MarketByOrderSubscribe MarketByOrderSubscribe {
      get { return payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe ? (global::T4Proto.V1.Market.MarketByOrderSubscribe) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketByOrderSubscribe;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Account.AccountSubscribe AccountSubscribe {
      get { return payloadCase_ == PayloadOneofCase.AccountSubscribe ? (global::T4Proto.V1.Account.AccountSubscribe) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountSubscribe;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderSubmit OrderSubmit {
      get { return payloadCase_ == PayloadOneofCase.OrderSubmit ? (global::T4Proto.V1.Orderrouting.OrderSubmit) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderSubmit;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderRevise OrderRevise {
      get { return payloadCase_ == PayloadOneofCase.OrderRevise ? (global::T4Proto.V1.Orderrouting.OrderRevise) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderRevise;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.OrderPull OrderPull {
      get { return payloadCase_ == PayloadOneofCase.OrderPull ? (global::T4Proto.V1.Orderrouting.OrderPull) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderPull;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Orderrouting.CreateUDS CreateUds {
      // The property is named CreateUds, but it stores the CreateUDS type from the Orderrouting
      // namespace.
      get { return payloadCase_ == PayloadOneofCase.CreateUds ? (global::T4Proto.V1.Orderrouting.CreateUDS) payload_ : null; }
      set {
        payload_ = value;
        payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.CreateUds;
      }
    }

    /// <summary>Gets which field of the "Payload" oneof is set.</summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public PayloadOneofCase PayloadCase {
      // Read this before using a getter to learn which payload is present, instead of testing each
      // property for null.
      get { return payloadCase_; }
    }

    /// <summary>Clears the value set on the "Payload" oneof.</summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void ClearPayload() {
      // Resets both fields together, keeping the rule that a None case always goes with a null
      // payload.
      payloadCase_ = PayloadOneofCase.None;
      payload_ = null;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override bool Equals(object other) {
      // Any object that is not a ClientMessage, including null, becomes null through the as cast
      // and compares unequal.
      return Equals(other as ClientMessage);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Equals(ClientMessage other) {
      // A null argument is never equal, even to a message with no payload.
      if (ReferenceEquals(other, null)) {
        return false;
      }
      // The same instance is equal without any field comparison.
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Each getter yields null unless its case is active, so each comparison here is null against
      // null unless one side holds that payload kind. object.Equals then calls the payload's own
      // value equality.
      if (!object.Equals(Heartbeat, other.Heartbeat)) return false;
      if (!object.Equals(LoginRequest, other.LoginRequest)) return false;
      if (!object.Equals(AuthenticationTokenRequest, other.AuthenticationTokenRequest)) return false;
      if (!object.Equals(MarketDepthSubscribe, other.MarketDepthSubscribe)) return false;
      if (!object.Equals(MarketByOrderSubscribe, other.MarketByOrderSubscribe)) return false;
      if (!object.Equals(AccountSubscribe, other.AccountSubscribe)) return false;
      if (!object.Equals(OrderSubmit, other.OrderSubmit)) return false;
      if (!object.Equals(OrderRevise, other.OrderRevise)) return false;
      if (!object.Equals(OrderPull, other.OrderPull)) return false;
      if (!object.Equals(CreateUds, other.CreateUds)) return false;
      // Both sides must also have the same case. For example, two messages that are both None
      // compare equal here and then depend only on their unknown fields.
      if (PayloadCase != other.PayloadCase) return false;
      // The static object.Equals treats two null unknown-field sets as equal. A message with
      // unknown fields never equals one without them.
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override int GetHashCode() {
      // Starts at 1 and XORs in the active payload's hash and the case number. For example, an
      // empty message with no unknown fields hashes to 1 ^ 0 = 1.
      int hash = 1;
      // At most one of these ten checks matches, because payloadCase_ holds a single value, so the
      // getter is never null when its hash is taken.
      if (payloadCase_ == PayloadOneofCase.Heartbeat) hash ^= Heartbeat.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.LoginRequest) hash ^= LoginRequest.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) hash ^= AuthenticationTokenRequest.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) hash ^= MarketDepthSubscribe.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) hash ^= MarketByOrderSubscribe.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.AccountSubscribe) hash ^= AccountSubscribe.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderSubmit) hash ^= OrderSubmit.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderRevise) hash ^= OrderRevise.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.OrderPull) hash ^= OrderPull.GetHashCode();
      if (payloadCase_ == PayloadOneofCase.CreateUds) hash ^= CreateUds.GetHashCode();
      // Adding the case number separates payload kinds whose payload hashes happen to match.
      hash ^= (int) payloadCase_;
      // The null check keeps messages that never saw an unknown field from adding anything.
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override string ToString() {
      // Gives a JSON rendering for logs and debugging. It is not meant to be parsed as input.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void WriteTo(pb::CodedOutputStream output) {
      // The library's raw-message writer sends the call into InternalWriteTo below, through
      // IBufferMessage.
      output.WriteRawMessage(this);
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      // Writes at most one payload, as a tag followed by a length-prefixed submessage. With case
      // None, only unknown fields are written.
      if (payloadCase_ == PayloadOneofCase.Heartbeat) {
        // A tag is (field number << 3) | 2, where 2 marks a length-delimited field. Field 1 gives
        // 8 + 2 = 10, and fields 2 and 3 give 18 and 26.
        output.WriteRawTag(10);
        output.WriteMessage(Heartbeat);
      }
      if (payloadCase_ == PayloadOneofCase.LoginRequest) {
        output.WriteRawTag(18);
        output.WriteMessage(LoginRequest);
      }
      if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) {
        output.WriteRawTag(26);
        output.WriteMessage(AuthenticationTokenRequest);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) {
        // Field 100 gives tag (100 << 3) | 2 = 802, written as a varint in two bytes. 802 = 6 ×
        // 128 + 34, so the first byte is 34 | 128 = 162 and the second is 6.
        output.WriteRawTag(162, 6);
        output.WriteMessage(MarketDepthSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) {
        output.WriteRawTag(170, 6);
        output.WriteMessage(MarketByOrderSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSubscribe) {
        output.WriteRawTag(194, 12);
        output.WriteMessage(AccountSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.OrderSubmit) {
        output.WriteRawTag(226, 18);
        output.WriteMessage(OrderSubmit);
      }
      if (payloadCase_ == PayloadOneofCase.OrderRevise) {
        output.WriteRawTag(234, 18);
        output.WriteMessage(OrderRevise);
      }
      if (payloadCase_ == PayloadOneofCase.OrderPull) {
        output.WriteRawTag(242, 18);
        output.WriteMessage(OrderPull);
      }
      if (payloadCase_ == PayloadOneofCase.CreateUds) {
        // Field 340 gives tag 2722 = 21 × 128 + 34, so the bytes are 162 and 21. The tags for
        // fields 200, 300, 301 and 302 are built the same way.
        output.WriteRawTag(162, 21);
        output.WriteMessage(CreateUds);
      }
      // Unknown fields go out after the known payload, so data this type cannot read is still
      // passed on.
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int CalculateSize() {
      // Must match the bytes InternalWriteTo produces. If a tag or field changes in one method,
      // the other must change with it, or the length prefixes a parent writes will be wrong.
      int size = 0;
      if (payloadCase_ == PayloadOneofCase.Heartbeat) {
        // One byte covers the tag for fields 1 through 3, since their tags are below 128.
        // ComputeMessageSize adds the length prefix and the body, so an empty heartbeat adds 1 + 1
        // = 2.
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(Heartbeat);
      }
      if (payloadCase_ == PayloadOneofCase.LoginRequest) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(LoginRequest);
      }
      if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(AuthenticationTokenRequest);
      }
      if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) {
        // Fields 100 and above have tags of 128 or more, which take two varint bytes. That is why
        // these branches add 2 instead of 1.
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketDepthSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(MarketByOrderSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.AccountSubscribe) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(AccountSubscribe);
      }
      if (payloadCase_ == PayloadOneofCase.OrderSubmit) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderSubmit);
      }
      if (payloadCase_ == PayloadOneofCase.OrderRevise) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderRevise);
      }
      if (payloadCase_ == PayloadOneofCase.OrderPull) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(OrderPull);
      }
      if (payloadCase_ == PayloadOneofCase.CreateUds) {
        size += 2 + pb::CodedOutputStream.ComputeMessageSize(CreateUds);
      }
      // The unknown-field set reports its own encoded size.
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(ClientMessage other) {
      // Merging from null does nothing.
      if (other == null) {
        return;
      }
      // When other has no payload, the current payload is kept. When other has a different payload
      // kind than this one, that kind's getter returns null, so a new instance replaces the
      // current payload before merging.
      switch (other.PayloadCase) {
        case PayloadOneofCase.Heartbeat:
          // Creating the instance through the setter also switches payloadCase_ to this kind, so
          // the merge below goes into the now-active payload.
          if (Heartbeat == null) {
            Heartbeat = new global::T4Proto.V1.Service.Heartbeat();
          }
          // When both sides hold the same kind, the payloads combine field by field instead of one
          // replacing the other.
          Heartbeat.MergeFrom(other.Heartbeat);
          break;
        case PayloadOneofCase.LoginRequest:
          if (LoginRequest == null) {
            LoginRequest = new global::T4Proto.V1.Auth.LoginRequest();
          }
          LoginRequest.MergeFrom(other.LoginRequest);
          break;
        case PayloadOneofCase.AuthenticationTokenRequest:
          if (AuthenticationTokenRequest == null) {
            AuthenticationTokenRequest = new global::T4Proto.V1.Auth.AuthenticationTokenRequest();
          }
          AuthenticationTokenRequest.MergeFrom(other.AuthenticationTokenRequest);
          break;
        case PayloadOneofCase.MarketDepthSubscribe:
          if (MarketDepthSubscribe == null) {
            MarketDepthSubscribe = new global::T4Proto.V1.Market.MarketDepthSubscribe();
          }
          MarketDepthSubscribe.MergeFrom(other.MarketDepthSubscribe);
          break;
        case PayloadOneofCase.MarketByOrderSubscribe:
          if (MarketByOrderSubscribe == null) {
            MarketByOrderSubscribe = new global::T4Proto.V1.Market.MarketByOrderSubscribe();
          }
          MarketByOrderSubscribe.MergeFrom(other.MarketByOrderSubscribe);
          break;
        case PayloadOneofCase.AccountSubscribe:
          if (AccountSubscribe == null) {
            AccountSubscribe = new global::T4Proto.V1.Account.AccountSubscribe();
          }
          AccountSubscribe.MergeFrom(other.AccountSubscribe);
          break;
        case PayloadOneofCase.OrderSubmit:
          if (OrderSubmit == null) {
            OrderSubmit = new global::T4Proto.V1.Orderrouting.OrderSubmit();
          }
          OrderSubmit.MergeFrom(other.OrderSubmit);
          break;
        case PayloadOneofCase.OrderRevise:
          if (OrderRevise == null) {
            OrderRevise = new global::T4Proto.V1.Orderrouting.OrderRevise();
          }
          OrderRevise.MergeFrom(other.OrderRevise);
          break;
        case PayloadOneofCase.OrderPull:
          if (OrderPull == null) {
            OrderPull = new global::T4Proto.V1.Orderrouting.OrderPull();
          }
          OrderPull.MergeFrom(other.OrderPull);
          break;
        case PayloadOneofCase.CreateUds:
          if (CreateUds == null) {
            CreateUds = new global::T4Proto.V1.Orderrouting.CreateUDS();
          }
          CreateUds.MergeFrom(other.CreateUds);
          break;
      }

      // Unknown fields from other are added to this message's set, creating it when this message
      // has none.
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(pb::CodedInputStream input) {
      // Parsing from a stream goes through the library's raw-message reader into InternalMergeFrom
      // below.
      input.ReadRawMessage(this);
    }
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      // A tag of 0 means the input or the enclosing length-delimited section has ended, which
      // stops the loop. Reading merges into the current state and does not reset it.
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // An unrecognized tag is kept in _unknownFields, not skipped, so it can be written
            // back out and counted in equality.
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          // Each case label is the full tag value (field << 3 | 2), matching the tags
          // InternalWriteTo writes.
          case 10: {
            global::T4Proto.V1.Service.Heartbeat subBuilder = new global::T4Proto.V1.Service.Heartbeat();
            // If the same payload kind is already active, its contents are copied into the new
            // builder first, so repeated occurrences of one field on the wire merge. A different
            // kind read earlier is discarded when the setter runs.
            if (payloadCase_ == PayloadOneofCase.Heartbeat) {
              subBuilder.MergeFrom(Heartbeat);
            }
            // Reads the length-prefixed body into the builder. The builder is assigned only after
            // this returns, so a read that throws leaves the previous payload in place.
            input.ReadMessage(subBuilder);
            // The setter also sets payloadCase_, so the last payload field in the input decides
            // which kind the message holds.
            Heartbeat = subBuilder;
            break;
          }
          case 18: {
            global::T4Proto.V1.Auth.LoginRequest subBuilder = new global::T4Proto.V1.Auth.LoginRequest();
            if (payloadCase_ == PayloadOneofCase.LoginRequest) {
              subBuilder.MergeFrom(LoginRequest);
            }
            input.ReadMessage(subBuilder);
            LoginRequest = subBuilder;
            break;
          }
          case 26: {
            global::T4Proto.V1.Auth.AuthenticationTokenRequest subBuilder = new global::T4Proto.V1.Auth.AuthenticationTokenRequest();
            if (payloadCase_ == PayloadOneofCase.AuthenticationTokenRequest) {
              subBuilder.MergeFrom(AuthenticationTokenRequest);
            }
            input.ReadMessage(subBuilder);
            AuthenticationTokenRequest = subBuilder;
            break;
          }
          // Tag 802 is field 100 with wire type 2, the varint 162, 6 written by InternalWriteTo.
          case 802: {
            global::T4Proto.V1.Market.MarketDepthSubscribe subBuilder = new global::T4Proto.V1.Market.MarketDepthSubscribe();
            if (payloadCase_ == PayloadOneofCase.MarketDepthSubscribe) {
              subBuilder.MergeFrom(MarketDepthSubscribe);
            }
            input.ReadMessage(subBuilder);
            MarketDepthSubscribe = subBuilder;
            break;
          }
          case 810: {
            global::T4Proto.V1.Market.MarketByOrderSubscribe subBuilder = new global::T4Proto.V1.Market.MarketByOrderSubscribe();
            if (payloadCase_ == PayloadOneofCase.MarketByOrderSubscribe) {
              subBuilder.MergeFrom(MarketByOrderSubscribe);
            }
            input.ReadMessage(subBuilder);
            MarketByOrderSubscribe = subBuilder;
            break;
          }
          // Tag 1602 is field 200 (200 × 8 + 2), matching the bytes 194, 12 on the write side.
          case 1602: {
            global::T4Proto.V1.Account.AccountSubscribe subBuilder = new global::T4Proto.V1.Account.AccountSubscribe();
            if (payloadCase_ == PayloadOneofCase.AccountSubscribe) {
              subBuilder.MergeFrom(AccountSubscribe);
            }
            input.ReadMessage(subBuilder);
            AccountSubscribe = subBuilder;
            break;
          }
          case 2402: {
            global::T4Proto.V1.Orderrouting.OrderSubmit subBuilder = new global::T4Proto.V1.Orderrouting.OrderSubmit();
            if (payloadCase_ == PayloadOneofCase.OrderSubmit) {
              subBuilder.MergeFrom(OrderSubmit);
            }
            input.ReadMessage(subBuilder);
            OrderSubmit = subBuilder;
            break;
          }
          case 2410: {
            global::T4Proto.V1.Orderrouting.OrderRevise subBuilder = new global::T4Proto.V1.Orderrouting.OrderRevise();
            if (payloadCase_ == PayloadOneofCase.OrderRevise) {
              subBuilder.MergeFrom(OrderRevise);
            }
            input.ReadMessage(subBuilder);
            OrderRevise = subBuilder;
            break;
          }
          case 2418: {
            global::T4Proto.V1.Orderrouting.OrderPull subBuilder = new global::T4Proto.V1.Orderrouting.OrderPull();
            if (payloadCase_ == PayloadOneofCase.OrderPull) {
              subBuilder.MergeFrom(OrderPull);
            }
            input.ReadMessage(subBuilder);
            OrderPull = subBuilder;
            break;
          }
          // Tag 2722 is field 340 (340 × 8 + 2), matching the bytes 162, 21. It is read into a
          // CreateUDS builder in the same way as the cases above.
          case 2722: {
            global::T4Proto.V1.Orderrouting.CreateUDS subBuilder = new global::T4Proto.V1.Orderrouting.CreateUDS();
            if (payloadCase_ == PayloadOneofCase.CreateUds) {
              subBuilder.MergeFrom(CreateUds);
            }
            input.ReadMessage(subBuilder);
            CreateUds = subBuilder;
            break;
          }
        }
      }
    }
  }

}

#endregion
#endregion Designer generated code
