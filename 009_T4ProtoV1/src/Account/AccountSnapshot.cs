/*
 * Holds one account snapshot as a protobuf message with six fields and converts it to and from the
 * protobuf binary wire format. Parsing goes from Parser or MergeFrom(CodedInputStream) into
 * InternalMergeFrom, which routes each tag to a property setter, keeps unrecognized fields in
 * _unknownFields and appends repeated entries to messages_. Writing goes from WriteTo into
 * InternalWriteTo, and CalculateSize must count the same bytes that InternalWriteTo emits. Scalar
 * fields that hold their default value are not written, not hashed and not merged.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Account {

  /// <summary>
  /// Describes the account status, including active connectors and
  /// changed account state since the last time the account information
  /// was provided
  /// </summary>
  public sealed partial class AccountSnapshot : pb::IMessage<AccountSnapshot>
      , pb::IBufferMessage
  {
    /// <summary>
    /// Shared parser whose factory builds a new empty snapshot for each parse, which is then filled
    /// through InternalMergeFrom.
    /// </summary>
    private static readonly pb::MessageParser<AccountSnapshot> _parser = new pb::MessageParser<AccountSnapshot>(() => new AccountSnapshot());
    /// <summary>
    /// Stays null until a tag with no matching case is read or merged in; it is then kept so that
    /// the field is written back out unchanged.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pb::MessageParser<AccountSnapshot> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public static pbr::MessageDescriptor Descriptor {
      // Index 7 is this message's position among the message types that AccountReflection's
      // descriptor lists.
      get { return global::T4Proto.V1.Account.AccountReflection.Descriptor.MessageTypes[7]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public AccountSnapshot() {
      // Partial hook that runs only if another part of the class implements it; both constructors
      // reach it, the copy constructor through this().
      OnConstruction();
    }

    partial void OnConstruction();

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public AccountSnapshot(AccountSnapshot other) : this() {
      // Scalars and the string are assigned directly; strings are immutable, so sharing them
      // between copies is harmless.
      accountId_ = other.accountId_;
      lastUpdateRequested_ = other.lastUpdateRequested_;
      lastUpdateSupplied_ = other.lastUpdateSupplied_;
      status_ = other.status_;
      dueToConnection_ = other.dueToConnection_;
      // The copy gets its own list, so adding to or removing from one snapshot's Messages leaves
      // the other's unchanged.
      messages_ = other.messages_.Clone();
      // Null stays null here, so a copy carries unknown fields only if the source had some.
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public AccountSnapshot Clone() {
      return new AccountSnapshot(this);
    }

    /// <summary>Field number for the "account_id" field.</summary>
    public const int AccountIdFieldNumber = 1;
    /// <summary>
    /// Starts as the empty string rather than null, so Length checks elsewhere never need a null
    /// guard.
    /// </summary>
    private string accountId_ = "";
    /// <summary>
    /// The unique account identifier
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public string AccountId {
      get { return accountId_; }
      set {
        // Assigning null throws ArgumentNullException; the empty string is the only "unset" value.
        accountId_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "last_update_requested" field.</summary>
    public const int LastUpdateRequestedFieldNumber = 2;
    /// <summary>
    /// Zero counts as unset: it is neither written nor hashed, and MergeFrom does not copy it.
    /// </summary>
    private long lastUpdateRequested_;
    /// <summary>
    /// The time when the last ACCOUNT_UPDATE command was requested
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public long LastUpdateRequested {
      get { return lastUpdateRequested_; }
      set {
        lastUpdateRequested_ = value;
      }
    }

    /// <summary>Field number for the "last_update_supplied" field.</summary>
    public const int LastUpdateSuppliedFieldNumber = 3;
    private long lastUpdateSupplied_;
    /// <summary>
    /// Time the last ACCOUNT_UPDATE command was provided
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public long LastUpdateSupplied {
      get { return lastUpdateSupplied_; }
      set {
        lastUpdateSupplied_ = value;
      }
    }

    /// <summary>Field number for the "status" field.</summary>
    public const int StatusFieldNumber = 4;
    /// <summary>
    /// Unknown is the default, so a snapshot with Status Unknown sends no status field on the wire.
    /// </summary>
    private global::T4Proto.V1.Common.AccountStatus status_ = global::T4Proto.V1.Common.AccountStatus.Unknown;
    /// <summary>
    /// The status for the account in relation to the system based on what
    /// the account connectors tell us
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public global::T4Proto.V1.Common.AccountStatus Status {
      get { return status_; }
      set {
        status_ = value;
      }
    }

    /// <summary>Field number for the "due_to_connection" field.</summary>
    public const int DueToConnectionFieldNumber = 5;
    private bool dueToConnection_;
    /// <summary>
    /// Indicates if the account is due to connect according to its schedule
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool DueToConnection {
      get { return dueToConnection_; }
      set {
        dueToConnection_ = value;
      }
    }

    /// <summary>Field number for the "messages" field.</summary>
    public const int MessagesFieldNumber = 6;
    /// <summary>
    /// Codec for field 6 with length-delimited wire type: tag 50 is (6 &lt;&lt; 3) | 2, matching
    /// case 50 in InternalMergeFrom.
    /// </summary>
    private static readonly pb::FieldCodec<global::T4Proto.V1.Account.AccountSnapshotMessage> _repeated_messages_codec
        = pb::FieldCodec.ForMessage(50, global::T4Proto.V1.Account.AccountSnapshotMessage.Parser);
    /// <summary>
    /// Readonly with no setter; callers change the list through Messages and cannot replace it.
    /// </summary>
    private readonly pbc::RepeatedField<global::T4Proto.V1.Account.AccountSnapshotMessage> messages_ = new pbc::RepeatedField<global::T4Proto.V1.Account.AccountSnapshotMessage>();
    /// <summary>
    /// A list of messages that were generated since the last account update
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public pbc::RepeatedField<global::T4Proto.V1.Account.AccountSnapshotMessage> Messages {
      get { return messages_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override bool Equals(object other) {
      // A non-AccountSnapshot argument becomes null through the cast and so compares unequal.
      return Equals(other as AccountSnapshot);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public bool Equals(AccountSnapshot other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Fields are compared in declaration order, messages element by element, then unknown
      // fields; any single difference makes the result false.
      if (AccountId != other.AccountId) return false;
      if (LastUpdateRequested != other.LastUpdateRequested) return false;
      if (LastUpdateSupplied != other.LastUpdateSupplied) return false;
      if (Status != other.Status) return false;
      if (DueToConnection != other.DueToConnection) return false;
      if(!messages_.Equals(other.messages_)) return false;
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override int GetHashCode() {
      // Fields at their default are skipped, which still agrees with Equals because equal
      // snapshots have the same defaults. For example, two empty snapshots both hash to 1 XOR the
      // hash of an empty list.
      int hash = 1;
      if (AccountId.Length != 0) hash ^= AccountId.GetHashCode();
      if (LastUpdateRequested != 0L) hash ^= LastUpdateRequested.GetHashCode();
      if (LastUpdateSupplied != 0L) hash ^= LastUpdateSupplied.GetHashCode();
      if (Status != global::T4Proto.V1.Common.AccountStatus.Unknown) hash ^= Status.GetHashCode();
      if (DueToConnection != false) hash ^= DueToConnection.GetHashCode();
      hash ^= messages_.GetHashCode();
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public override string ToString() {
      // Gives a JSON rendering for diagnostics, not the binary wire format.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void WriteTo(pb::CodedOutputStream output) {
      // Hands off to InternalWriteTo through the buffer-based write path.
      output.WriteRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      // Each tag is (field number << 3) | wire type: 10 for the string in field 1 and 16, 24, 32
      // and 40 for the varints in fields 2 to 5. Fields are written in field-number order.
      if (AccountId.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(AccountId);
      }
      if (LastUpdateRequested != 0L) {
        output.WriteRawTag(16);
        output.WriteInt64(LastUpdateRequested);
      }
      if (LastUpdateSupplied != 0L) {
        output.WriteRawTag(24);
        output.WriteInt64(LastUpdateSupplied);
      }
      if (Status != global::T4Proto.V1.Common.AccountStatus.Unknown) {
        output.WriteRawTag(32);
        output.WriteEnum((int) Status);
      }
      if (DueToConnection != false) {
        output.WriteRawTag(40);
        output.WriteBool(DueToConnection);
      }
      // Writes one tag-50 record per entry, so an empty list adds nothing.
      messages_.WriteTo(ref output, _repeated_messages_codec);
      // Unknown fields go last, after all known fields.
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public int CalculateSize() {
      // Every field number here is at most 15, so each tag costs one byte. For example, AccountId
      // "abc" adds 1 + (1 length byte + 3) = 5, and a true DueToConnection adds 1 + 1.
      int size = 0;
      if (AccountId.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(AccountId);
      }
      if (LastUpdateRequested != 0L) {
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(LastUpdateRequested);
      }
      if (LastUpdateSupplied != 0L) {
        size += 1 + pb::CodedOutputStream.ComputeInt64Size(LastUpdateSupplied);
      }
      if (Status != global::T4Proto.V1.Common.AccountStatus.Unknown) {
        size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Status);
      }
      if (DueToConnection != false) {
        size += 1 + 1;
      }
      // Uses the same codec as InternalWriteTo so that the size and the written bytes agree.
      size += messages_.CalculateSize(_repeated_messages_codec);
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(AccountSnapshot other) {
      // Merging null does nothing.
      if (other == null) {
        return;
      }
      // A default value in other never clears a value set here. If this has AccountId "a" and
      // other has "", this keeps "a".
      if (other.AccountId.Length != 0) {
        AccountId = other.AccountId;
      }
      if (other.LastUpdateRequested != 0L) {
        LastUpdateRequested = other.LastUpdateRequested;
      }
      if (other.LastUpdateSupplied != 0L) {
        LastUpdateSupplied = other.LastUpdateSupplied;
      }
      if (other.Status != global::T4Proto.V1.Common.AccountStatus.Unknown) {
        Status = other.Status;
      }
      if (other.DueToConnection != false) {
        DueToConnection = other.DueToConnection;
      }
      // The repeated field is appended to, not replaced, so merging twice doubles the entries.
      messages_.Add(other.messages_);
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    public void MergeFrom(pb::CodedInputStream input) {
      // Reads through the buffer-based path, which ends up in InternalMergeFrom.
      input.ReadRawMessage(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    [global::System.Runtime.CompilerServices.CompilerGenerated]
    [global::System.CodeDom.Compiler.GeneratedCode("protoc", null)]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      // ReadTag returns 0 at the end of the input or of the current message's limit, which ends
      // the loop.
      while ((tag = input.ReadTag()) != 0) {
      switch(tag) {
          default:
            // Any tag without a case, including a known field number sent with an unexpected wire
            // type, is kept as an unknown field instead of failing.
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          case 10: {
            // When a scalar field appears more than once, the last value read wins, because each
            // read overwrites the earlier one.
            AccountId = input.ReadString();
            break;
          }
          case 16: {
            LastUpdateRequested = input.ReadInt64();
            break;
          }
          case 24: {
            LastUpdateSupplied = input.ReadInt64();
            break;
          }
          case 32: {
            // The number is cast without a range check, so a value not defined in AccountStatus is
            // kept as its raw integer.
            Status = (global::T4Proto.V1.Common.AccountStatus) input.ReadEnum();
            break;
          }
          case 40: {
            DueToConnection = input.ReadBool();
            break;
          }
          case 50: {
            // Each occurrence of tag 50 appends to existing entries, so parsing into a non-empty
            // snapshot keeps its earlier messages.
            messages_.AddEntriesFrom(ref input, _repeated_messages_codec);
            break;
          }
        }
      }
    }

  }

}

#endregion Designer generated code
