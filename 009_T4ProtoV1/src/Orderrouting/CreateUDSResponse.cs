/*
 * A protobuf message answering a UDS creation request, carrying a request id, status detail text,
 * a market reference and a UDSStatus value as fields 1 to 4. InternalMergeFrom reads tags until
 * the input ends, assigns the fields it recognises and keeps every other tag in the unknown-field
 * set. InternalWriteTo writes only non-default fields in field-number order, and CalculateSize
 * applies the same tests so the computed size matches the bytes written. Equality, hashing and
 * merging treat default values as absent, and unknown fields are carried through cloning, merging
 * and writing.
 */
using System;
using Google.Protobuf;
using Google.Protobuf.Reflection;
using T4Proto.V1.Common;

namespace T4Proto.V1.Orderrouting
{
    public sealed class CreateUDSResponse : IMessage<CreateUDSResponse>, IMessage, IEquatable<CreateUDSResponse>, IDeepCloneable<CreateUDSResponse>, IBufferMessage
    {
        /// <summary>
        /// The factory yields an empty instance that parsing then fills through MergeFrom.
        /// </summary>
        private static readonly MessageParser<CreateUDSResponse> _parser = new MessageParser<CreateUDSResponse>(() => new CreateUDSResponse());

        /// <summary>
        /// Stays null until an unrecognised tag is read or merged in, so every use checks for null
        /// first.
        /// </summary>
        private UnknownFieldSet _unknownFields;

        public const int RequestIdFieldNumber = 1;
        public const int StatusDetailFieldNumber = 2;
        public const int MarketRefFieldNumber = 3;
        public const int UdsStatusFieldNumber = 4;

        /// <summary>
        /// Strings start empty and the setters reject null, so the Length tests elsewhere never
        /// meet a null.
        /// </summary>
        private string requestId_ = "";
        private string statusDetail_ = "";
        private string marketRef_ = "";
        /// <summary>
        /// The enum value 0 counts as unset and is neither written, hashed nor merged.
        /// </summary>
        private UDSStatus udsStatus_;

        public static MessageParser<CreateUDSResponse> Parser
        {
            get { return _parser; }
        }

        public static MessageDescriptor Descriptor
        {
            // Selects the thirteenth message type of the reflection descriptor, so this index must
            // match the message's position there.
            get { return OrderroutingReflection.Descriptor.MessageTypes[12]; }
        }

        MessageDescriptor IMessage.Descriptor
        {
            get { return Descriptor; }
        }

        public CreateUDSResponse()
        {
        }

        /// <summary>
        /// Strings are immutable and can be shared, but the unknown fields are cloned so later
        /// merges into the copy leave the source unchanged.
        /// </summary>
        public CreateUDSResponse(CreateUDSResponse other) : this()
        {
            requestId_ = other.requestId_;
            statusDetail_ = other.statusDetail_;
            marketRef_ = other.marketRef_;
            udsStatus_ = other.udsStatus_;
            _unknownFields = UnknownFieldSet.Clone(other._unknownFields);
        }

        public CreateUDSResponse Clone()
        {
            return new CreateUDSResponse(this);
        }

        public string RequestId
        {
            get { return requestId_; }
            // CheckNotNull throws ArgumentNullException on null instead of storing it.
            set { requestId_ = ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        public string StatusDetail
        {
            get { return statusDetail_; }
            set { statusDetail_ = ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        public string MarketRef
        {
            get { return marketRef_; }
            set { marketRef_ = ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        public UDSStatus UdsStatus
        {
            get { return udsStatus_; }
            set { udsStatus_ = value; }
        }

        public override bool Equals(object other)
        {
            return Equals(other as CreateUDSResponse);
        }

        public bool Equals(CreateUDSResponse other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }
            if (ReferenceEquals(other, this))
            {
                return true;
            }
            if (RequestId != other.RequestId) return false;
            if (StatusDetail != other.StatusDetail) return false;
            if (MarketRef != other.MarketRef) return false;
            if (UdsStatus != other.UdsStatus) return false;
            // The static Equals treats two null unknown-field sets as equal.
            return Equals(_unknownFields, other._unknownFields);
        }

        public override int GetHashCode()
        {
            int hash = 1;
            // Default fields are skipped, so an empty string hashes the same as a field never set,
            // in line with Equals.
            if (RequestId.Length != 0) hash ^= RequestId.GetHashCode();
            if (StatusDetail.Length != 0) hash ^= StatusDetail.GetHashCode();
            if (MarketRef.Length != 0) hash ^= MarketRef.GetHashCode();
            if (UdsStatus != 0) hash ^= UdsStatus.GetHashCode();
            if (_unknownFields != null) hash ^= _unknownFields.GetHashCode();
            return hash;
        }

        public override string ToString()
        {
            return JsonFormatter.ToDiagnosticString(this);
        }

        public void WriteTo(CodedOutputStream output)
        {
            output.WriteRawMessage(this);
        }

        void IBufferMessage.InternalWriteTo(ref WriteContext output)
        {
            if (RequestId.Length != 0)
            {
                // Tag 10 is field 1 shifted left by 3 with wire type 2 (length-delimited);
                // likewise 18 and 26 for fields 2 and 3.
                output.WriteRawTag(10);
                output.WriteString(RequestId);
            }
            if (StatusDetail.Length != 0)
            {
                output.WriteRawTag(18);
                output.WriteString(StatusDetail);
            }
            if (MarketRef.Length != 0)
            {
                output.WriteRawTag(26);
                output.WriteString(MarketRef);
            }
            if (UdsStatus != 0)
            {
                // Tag 32 is field 4 with wire type 0, a varint.
                output.WriteRawTag(32);
                output.WriteEnum((int)UdsStatus);
            }
            if (_unknownFields != null)
            {
                _unknownFields.WriteTo(ref output);
            }
        }

        public int CalculateSize()
        {
            int size = 0;
            if (RequestId.Length != 0)
            {
                // The 1 covers the one-byte tag, and ComputeStringSize counts the length prefix
                // plus UTF-8 bytes, so "abc" adds 1 + 1 + 3 = 5.
                size += 1 + CodedOutputStream.ComputeStringSize(RequestId);
            }
            if (StatusDetail.Length != 0)
            {
                size += 1 + CodedOutputStream.ComputeStringSize(StatusDetail);
            }
            if (MarketRef.Length != 0)
            {
                size += 1 + CodedOutputStream.ComputeStringSize(MarketRef);
            }
            if (UdsStatus != 0)
            {
                // An enum is sized as the varint of its integer value.
                size += 1 + CodedOutputStream.ComputeEnumSize((int)UdsStatus);
            }
            if (_unknownFields != null)
            {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        /// <summary>
        /// A null source is ignored, and only non-default values overwrite, so merging can never
        /// clear a field already set.
        /// </summary>
        public void MergeFrom(CreateUDSResponse other)
        {
            if (other == null)
            {
                return;
            }
            if (other.RequestId.Length != 0)
            {
                RequestId = other.RequestId;
            }
            if (other.StatusDetail.Length != 0)
            {
                StatusDetail = other.StatusDetail;
            }
            if (other.MarketRef.Length != 0)
            {
                MarketRef = other.MarketRef;
            }
            if (other.UdsStatus != 0)
            {
                UdsStatus = other.UdsStatus;
            }
            // Unknown fields from both messages are combined rather than replaced.
            _unknownFields = UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        public void MergeFrom(CodedInputStream input)
        {
            input.ReadRawMessage(this);
        }

        void IBufferMessage.InternalMergeFrom(ref ParseContext input)
        {
            uint tag;
            // ReadTag returns 0 when the input is exhausted, which ends the loop.
            while ((tag = input.ReadTag()) != 0)
            {
                switch (tag)
                {
                    case 10:
                        RequestId = input.ReadString();
                        break;
                    case 18:
                        StatusDetail = input.ReadString();
                        break;
                    case 26:
                        MarketRef = input.ReadString();
                        break;
                    case 32:
                        // The cast keeps numbers with no named UDSStatus member as they are.
                        UdsStatus = (UDSStatus)input.ReadEnum();
                        break;
                    default:
                        // Any tag not matched above, including a known field number sent with
                        // another wire type, is kept here so it is written back out.
                        _unknownFields = UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
                        break;
                }
            }
        }
    }
}
