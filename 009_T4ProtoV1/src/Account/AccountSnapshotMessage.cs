/*
 * Holds an account snapshot as a protobuf message whose "payload" oneof carries exactly one of six
 * sub-messages, or none: position, update, details, currency, market details, or a batch of order
 * updates. The pair payload_ and payloadCase_ is the shared state. Every typed property reads
 * through the case check, and every setter rewrites both fields together, so copying, equality,
 * hashing, sizing, writing and merging all branch on the case alone. Serialization goes from
 * WriteTo to the library's WriteRawMessage, which calls InternalWriteTo. Parsing goes from
 * MergeFrom(CodedInputStream) to ReadRawMessage, which calls InternalMergeFrom. Fields with
 * unrecognised tags are kept in _unknownFields and written back out.
 */
using System.Diagnostics.CodeAnalysis;
using T4Proto.V1.Market;
using T4Proto.V1.Orderrouting;
using pb = global::Google.Protobuf;
using pbr = global::Google.Protobuf.Reflection;

namespace T4Proto.V1.Account;

#region Messages

/// <summary>
/// Generic snapshot message, that can be one of up to six types.
/// </summary>
[System.Diagnostics.CodeAnalysis.SuppressMessage("ReSharper", "RedundantNameQualifier")]
public sealed class AccountSnapshotMessage : pb::IMessage<AccountSnapshotMessage>, pb::IBufferMessage
{
  /// <summary>
  /// Shared parser whose factory is the parameterless constructor, so each parse fills a fresh,
  /// empty message.
  /// </summary>
  private static readonly pb::MessageParser<AccountSnapshotMessage> _parser = new pb::MessageParser<AccountSnapshotMessage>(() => new AccountSnapshotMessage());
  /// <summary>
  /// Holds fields read with tags this class does not know; it stays null until one is met, and each
  /// method that touches it checks for null or passes null through to the library.
  /// </summary>
  private pb::UnknownFieldSet _unknownFields;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public static pb::MessageParser<AccountSnapshotMessage> Parser { get { return _parser; } }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public static pbr::MessageDescriptor Descriptor {
    // Picks the entry at index 6 of the account reflection descriptor's message types; ToString's
    // JSON output and any reflection use depend on that entry describing this message.
    get { return AccountReflection.Descriptor.MessageTypes[6]; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  pbr::MessageDescriptor pb::IMessage.Descriptor {
    // Explicit interface member, so callers holding a pb::IMessage get the same static descriptor.
    get { return Descriptor; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountSnapshotMessage() {
  }

  /// <summary>
  /// Copy constructor making a deep copy. Only the active payload is cloned, through its own Clone,
  /// so later edits to either message's sub-message do not reach the other; with PayloadCase None
  /// the payload stays empty.
  /// </summary>
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountSnapshotMessage(AccountSnapshotMessage other) : this() {
    switch (other.PayloadCase) {
      case PayloadOneofCase.AccountPosition:
        AccountPosition = other.AccountPosition.Clone();
        break;
      case PayloadOneofCase.AccountUpdate:
        AccountUpdate = other.AccountUpdate.Clone();
        break;
      case PayloadOneofCase.AccountDetails:
        AccountDetails = other.AccountDetails.Clone();
        break;
      case PayloadOneofCase.AccountCurrency:
        AccountCurrency = other.AccountCurrency.Clone();
        break;
      case PayloadOneofCase.MarketDetails:
        MarketDetails = other.MarketDetails.Clone();
        break;
      case PayloadOneofCase.OrderUpdateMulti:
        OrderUpdateMulti = other.OrderUpdateMulti.Clone();
        break;
    }

    // Unknown fields are cloned too, so a copy keeps the fields this type cannot read.
    _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountSnapshotMessage Clone() {
    // Clone is just the copy constructor.
    return new AccountSnapshotMessage(this);
  }

  /// <summary>Field number for the "account_position" field.</summary>
  public const int AccountPositionFieldNumber = 3;
  /// <summary>
  /// Each typed property is a view on the single payload_ slot. The getter returns null unless the
  /// case matches, so reading AccountPosition while AccountUpdate is set gives null rather than a
  /// cast failure.
  /// </summary>
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountPosition AccountPosition {
    get { return payloadCase_ == PayloadOneofCase.AccountPosition ? (AccountPosition) payload_ : null; }
    set {
      payload_ = value;
      // Assigning null clears the whole oneof to None, even when another payload was set. For
      // example, with AccountDetails set, assigning AccountPosition = null leaves every getter
      // null and PayloadCase None. Assigning a non-null value replaces whatever payload was there.
      payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountPosition;
    }
  }

  /// <summary>Field number for the "account_update" field.</summary>
  public const int AccountUpdateFieldNumber = 4;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountUpdate AccountUpdate {
    get { return payloadCase_ == PayloadOneofCase.AccountUpdate ? (AccountUpdate) payload_ : null; }
    set {
      payload_ = value;
      payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountUpdate;
    }
  }

  /// <summary>Field number for the "account_details" field.</summary>
  public const int AccountDetailsFieldNumber = 5;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountDetails AccountDetails {
    get { return payloadCase_ == PayloadOneofCase.AccountDetails ? (AccountDetails) payload_ : null; }
    set {
      payload_ = value;
      payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountDetails;
    }
  }

  /// <summary>Field number for the "account_currency" field.</summary>
  public const int AccountCurrencyFieldNumber = 6;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public AccountCurrency AccountCurrency {
    get { return payloadCase_ == PayloadOneofCase.AccountCurrency ? (AccountCurrency) payload_ : null; }
    set {
      payload_ = value;
      payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.AccountCurrency;
    }
  }

  /// <summary>Field number for the "market_details" field.</summary>
  public const int MarketDetailsFieldNumber = 7;
  /// <summary>
  /// A details message about the market.
  /// </summary>
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public T4Proto.V1.Market.MarketDetails MarketDetails {
    get { return payloadCase_ == PayloadOneofCase.MarketDetails ? (T4Proto.V1.Market.MarketDetails) payload_ : null; }
    set {
      payload_ = value;
      payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.MarketDetails;
    }
  }

  /// <summary>Field number for the "order_update_multi" field.</summary>
  public const int OrderUpdateMultiFieldNumber = 8;
  /// <summary>
  /// A list of order updates.
  /// </summary>
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public T4Proto.V1.Orderrouting.OrderUpdateMulti OrderUpdateMulti {
    get { return payloadCase_ == PayloadOneofCase.OrderUpdateMulti ? (T4Proto.V1.Orderrouting.OrderUpdateMulti) payload_ : null; }
    set {
      payload_ = value;
      payloadCase_ = value == null ? PayloadOneofCase.None : PayloadOneofCase.OrderUpdateMulti;
    }
  }

  /// <summary>
  /// The single active payload object. Its runtime type matches payloadCase_ because only the
  /// setters and ClearPayload write it, and each of them writes both fields together.
  /// </summary>
  private object payload_;
  /// <summary>Enum of possible cases for the "payload" oneof.</summary>
  public enum PayloadOneofCase {
    /// <summary>
    /// The enum values equal the wire field numbers 3 to 8, so the case also names the field number
    /// of the set payload; None is 0 and means nothing is set.
    /// </summary>
    None = 0,
    AccountPosition = 3,
    AccountUpdate = 4,
    AccountDetails = 5,
    AccountCurrency = 6,
    MarketDetails = 7,
    OrderUpdateMulti = 8,
  }
  /// <summary>
  /// Defaults to None, since a new message has no payload.
  /// </summary>
  private PayloadOneofCase payloadCase_;
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public PayloadOneofCase PayloadCase {
    get { return payloadCase_; }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public void ClearPayload() {
    // Resets both halves of the oneof at once, after which every typed getter returns null.
    payloadCase_ = PayloadOneofCase.None;
    payload_ = null;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public override bool Equals(object other) {
    // Null and objects of other types become null through the as-cast and compare unequal.
    return Equals(other as AccountSnapshotMessage);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public bool Equals(AccountSnapshotMessage other) {
    if (ReferenceEquals(other, null)) {
      return false;
    }
    // The same instance skips the field-by-field comparison.
    if (ReferenceEquals(other, this)) {
      return true;
    }
    // Getters return null for inactive cases, so for each non-matching case both sides give null
    // and object.Equals passes. Only the active payload is compared by value; two messages holding
    // equal AccountCurrency values pass all six checks.
    if (!object.Equals(AccountPosition, other.AccountPosition)) return false;
    if (!object.Equals(AccountUpdate, other.AccountUpdate)) return false;
    if (!object.Equals(AccountDetails, other.AccountDetails)) return false;
    if (!object.Equals(AccountCurrency, other.AccountCurrency)) return false;
    if (!object.Equals(MarketDetails, other.MarketDetails)) return false;
    if (!object.Equals(OrderUpdateMulti, other.OrderUpdateMulti)) return false;
    if (PayloadCase != other.PayloadCase) return false;
    // Unknown fields take part in equality, so two messages with the same payload but different
    // unrecognised fields are unequal.
    return Equals(_unknownFields, other._unknownFields);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public override int GetHashCode() {
    // The hash starts at 1, XORs in only the active payload's hash, then the case number, so
    // messages that Equals treats as equal hash alike. An empty message with no unknown fields
    // hashes to 1 ^ 0 = 1.
    int hash = 1;
    if (payloadCase_ == PayloadOneofCase.AccountPosition) hash ^= AccountPosition.GetHashCode();
    if (payloadCase_ == PayloadOneofCase.AccountUpdate) hash ^= AccountUpdate.GetHashCode();
    if (payloadCase_ == PayloadOneofCase.AccountDetails) hash ^= AccountDetails.GetHashCode();
    if (payloadCase_ == PayloadOneofCase.AccountCurrency) hash ^= AccountCurrency.GetHashCode();
    if (payloadCase_ == PayloadOneofCase.MarketDetails) hash ^= MarketDetails.GetHashCode();
    if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) hash ^= OrderUpdateMulti.GetHashCode();
    hash ^= (int) payloadCase_;
    // Unknown fields are hashed only when present, matching their part in Equals.
    if (_unknownFields != null) {
      hash ^= _unknownFields.GetHashCode();
    }
    return hash;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public override string ToString() {
    // Produces diagnostic JSON text for the message, using the descriptor above.
    return pb::JsonFormatter.ToDiagnosticString(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public void WriteTo(pb::CodedOutputStream output) {
    // Hands off to the library, which calls InternalWriteTo below with a write context over the
    // stream.
    output.WriteRawMessage(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
    // At most one branch runs, since payloadCase_ holds one value; a message with None writes only
    // its unknown fields, or nothing at all.
    if (payloadCase_ == PayloadOneofCase.AccountPosition) {
      // Tag 26 is field 3 with wire type 2 (3 << 3 | 2 = 26), the length-delimited form used for
      // sub-messages. Tags 34, 42, 50, 58 and 66 follow the same rule for fields 4 to 8, and
      // WriteMessage writes the length before the body.
      output.WriteRawTag(26);
      output.WriteMessage(AccountPosition);
    }
    if (payloadCase_ == PayloadOneofCase.AccountUpdate) {
      output.WriteRawTag(34);
      output.WriteMessage(AccountUpdate);
    }
    if (payloadCase_ == PayloadOneofCase.AccountDetails) {
      output.WriteRawTag(42);
      output.WriteMessage(AccountDetails);
    }
    if (payloadCase_ == PayloadOneofCase.AccountCurrency) {
      output.WriteRawTag(50);
      output.WriteMessage(AccountCurrency);
    }
    if (payloadCase_ == PayloadOneofCase.MarketDetails) {
      output.WriteRawTag(58);
      output.WriteMessage(MarketDetails);
    }
    if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) {
      output.WriteRawTag(66);
      output.WriteMessage(OrderUpdateMulti);
    }
    // Unknown fields are written after the payload, so fields that were read but not recognised
    // are passed through on re-serialization.
    if (_unknownFields != null) {
      _unknownFields.WriteTo(ref output);
    }
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public int CalculateSize() {
    // Must count the same bytes InternalWriteTo writes. Each payload adds one byte for its tag,
    // since every tag here is below 128 and fits in one varint byte, plus the sub-message size
    // including its length prefix.
    int size = 0;
    if (payloadCase_ == PayloadOneofCase.AccountPosition) {
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(AccountPosition);
    }
    if (payloadCase_ == PayloadOneofCase.AccountUpdate) {
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(AccountUpdate);
    }
    if (payloadCase_ == PayloadOneofCase.AccountDetails) {
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(AccountDetails);
    }
    if (payloadCase_ == PayloadOneofCase.AccountCurrency) {
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(AccountCurrency);
    }
    if (payloadCase_ == PayloadOneofCase.MarketDetails) {
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(MarketDetails);
    }
    if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) {
      size += 1 + pb::CodedOutputStream.ComputeMessageSize(OrderUpdateMulti);
    }
    // Unknown fields add their own encoded size, matching the write order above.
    if (_unknownFields != null) {
      size += _unknownFields.CalculateSize();
    }
    return size;
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public void MergeFrom(AccountSnapshotMessage other) {
    // Merging from null leaves this message unchanged.
    if (other == null) {
      return;
    }
    // Only the other message's active case is merged; if it is None, only unknown fields are
    // combined.
    switch (other.PayloadCase) {
      case PayloadOneofCase.AccountPosition:
        // The getter returns null when this message holds a different case, so a fresh instance
        // replaces the old payload. Merging across cases therefore drops this message's previous
        // payload instead of combining the two; when the cases match, the existing payload is
        // merged into field by field.
        if (AccountPosition == null) {
          AccountPosition = new AccountPosition();
        }
        // The sub-message merge changes this message's payload object in place.
        AccountPosition.MergeFrom(other.AccountPosition);
        break;
      case PayloadOneofCase.AccountUpdate:
        if (AccountUpdate == null) {
          AccountUpdate = new AccountUpdate();
        }
        AccountUpdate.MergeFrom(other.AccountUpdate);
        break;
      case PayloadOneofCase.AccountDetails:
        if (AccountDetails == null) {
          AccountDetails = new AccountDetails();
        }
        AccountDetails.MergeFrom(other.AccountDetails);
        break;
      case PayloadOneofCase.AccountCurrency:
        if (AccountCurrency == null) {
          AccountCurrency = new AccountCurrency();
        }
        AccountCurrency.MergeFrom(other.AccountCurrency);
        break;
      case PayloadOneofCase.MarketDetails:
        if (MarketDetails == null) {
          MarketDetails = new T4Proto.V1.Market.MarketDetails();
        }
        MarketDetails.MergeFrom(other.MarketDetails);
        break;
      case PayloadOneofCase.OrderUpdateMulti:
        if (OrderUpdateMulti == null) {
          OrderUpdateMulti = new T4Proto.V1.Orderrouting.OrderUpdateMulti();
        }
        OrderUpdateMulti.MergeFrom(other.OrderUpdateMulti);
        break;
    }

    // Unknown fields from both messages are combined.
    _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  public void MergeFrom(pb::CodedInputStream input) {
    // Library entry point that calls InternalMergeFrom with a parse context, merging into the
    // existing contents rather than clearing them first.
    input.ReadRawMessage(this);
  }

  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
  void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
    uint tag;
    // ReadTag returns 0 at the end of input, which ends the loop; each pass handles one field.
    while ((tag = input.ReadTag()) != 0) {
      switch (tag) {
        default:
          // Tags not listed below, including a known field number with an unexpected wire type
          // such as 24 for field 3, are kept in _unknownFields instead of failing the parse.
          _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
          break;
        case 26: {
          // A new sub-message is built and, if this case is already active, seeded with the
          // current payload. A field repeated in the input therefore merges into the earlier one,
          // so two field-3 records combine into one AccountPosition.
          AccountPosition subBuilder = new AccountPosition();
          if (payloadCase_ == PayloadOneofCase.AccountPosition) {
            subBuilder.MergeFrom(AccountPosition);
          }
          input.ReadMessage(subBuilder);
          // The setter switches the case, so when different payload fields appear in one input,
          // the last one read wins and the earlier ones are dropped. The other five cases follow
          // this pattern with their own tags.
          AccountPosition = subBuilder;
          break;
        }
        case 34: {
          AccountUpdate subBuilder = new AccountUpdate();
          if (payloadCase_ == PayloadOneofCase.AccountUpdate) {
            subBuilder.MergeFrom(AccountUpdate);
          }
          input.ReadMessage(subBuilder);
          AccountUpdate = subBuilder;
          break;
        }
        case 42: {
          AccountDetails subBuilder = new AccountDetails();
          if (payloadCase_ == PayloadOneofCase.AccountDetails) {
            subBuilder.MergeFrom(AccountDetails);
          }
          input.ReadMessage(subBuilder);
          AccountDetails = subBuilder;
          break;
        }
        case 50: {
          AccountCurrency subBuilder = new AccountCurrency();
          if (payloadCase_ == PayloadOneofCase.AccountCurrency) {
            subBuilder.MergeFrom(AccountCurrency);
          }
          input.ReadMessage(subBuilder);
          AccountCurrency = subBuilder;
          break;
        }
        case 58: {
          T4Proto.V1.Market.MarketDetails subBuilder = new T4Proto.V1.Market.MarketDetails();
          if (payloadCase_ == PayloadOneofCase.MarketDetails) {
            subBuilder.MergeFrom(MarketDetails);
          }
          input.ReadMessage(subBuilder);
          MarketDetails = subBuilder;
          break;
        }
        // Tag 66 is field 8 with wire type 2 and carries the order update batch, using the same
        // seed, read and assign steps as above.
        case 66: {
          T4Proto.V1.Orderrouting.OrderUpdateMulti subBuilder = new T4Proto.V1.Orderrouting.OrderUpdateMulti();
          if (payloadCase_ == PayloadOneofCase.OrderUpdateMulti) {
            subBuilder.MergeFrom(OrderUpdateMulti);
          }
          input.ReadMessage(subBuilder);
          OrderUpdateMulti = subBuilder;
          break;
        }
      }
    }
  }
}
#endregion
