#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Service {

  /// <summary>
  /// Holds only static state, so the descriptor is shared process-wide by every caller that reads
  /// it.
  /// </summary>
  public static class ServiceReflection {

    #region Descriptor
    /// <summary>
    /// Any access to this property first runs the static constructor, so callers see a fully built
    /// descriptor. If that constructor threw, every later access fails with a
    /// TypeInitializationException instead of returning null.
    /// </summary>
    public static pbr::FileDescriptor Descriptor {
      // Returns the one instance built in the static constructor; later reads do not rebuild or
      // copy it.
      get { return descriptor; }
    }
    /// <summary>
    /// Assigned only inside the static constructor and read only by the Descriptor getter.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The runtime runs this at most once, before the first access to any member of the class, so
    /// descriptor building happens lazily.
    /// </summary>
    static ServiceReflection() {
      // The string chunks are joined into one base64 text and decoded into the serialized
      // descriptor bytes. A malformed chunk would make FromBase64String throw a FormatException,
      // which surfaces as a type-initialization failure.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "ChN0NC92MS9zZXJ2aWNlLnByb3RvEhJ0NHByb3RvLnYxLnNlcnZpY2UaFXQ0",
            "L3YxL2F1dGgvYXV0aC5wcm90bxoZdDQvdjEvbWFya2V0L21hcmtldC5wcm90",
            "bxobdDQvdjEvYWNjb3VudC9hY2NvdW50LnByb3RvGiV0NC92MS9vcmRlcnJv",
            "dXRpbmcvb3JkZXJyb3V0aW5nLnByb3RvIq4FCg1DbGllbnRNZXNzYWdlEjIK",
            "CWhlYXJ0YmVhdBgBIAEoCzIdLnQ0cHJvdG8udjEuc2VydmljZS5IZWFydGJl",
            "YXRIABI2Cg1sb2dpbl9yZXF1ZXN0GAIgASgLMh0udDRwcm90by52MS5hdXRo",
            "LkxvZ2luUmVxdWVzdEgAElMKHGF1dGhlbnRpY2F0aW9uX3Rva2VuX3JlcXVl",
            "c3QYAyABKAsyKy50NHByb3RvLnYxLmF1dGguQXV0aGVudGljYXRpb25Ub2tl",
            "blJlcXVlc3RIABJJChZtYXJrZXRfZGVwdGhfc3Vic2NyaWJlGGQgASgLMicu",
            "dDRwcm90by52MS5tYXJrZXQuTWFya2V0RGVwdGhTdWJzY3JpYmVIABJOChlt",
            "YXJrZXRfYnlfb3JkZXJfc3Vic2NyaWJlGGUgASgLMikudDRwcm90by52MS5t",
            "YXJrZXQuTWFya2V0QnlPcmRlclN1YnNjcmliZUgAEkIKEWFjY291bnRfc3Vi",
            "c2NyaWJlGMgBIAEoCzIkLnQ0cHJvdG8udjEuYWNjb3VudC5BY2NvdW50U3Vi",
            "c2NyaWJlSAASPQoMb3JkZXJfc3VibWl0GKwCIAEoCzIkLnQ0cHJvdG8udjEu",
            "b3JkZXJyb3V0aW5nLk9yZGVyU3VibWl0SAASPQoMb3JkZXJfcmV2aXNlGK0C",
            "IAEoCzIkLnQ0cHJvdG8udjEub3JkZXJyb3V0aW5nLk9yZGVyUmV2aXNlSAAS",
            "OQoKb3JkZXJfcHVsbBiuAiABKAsyIi50NHByb3RvLnYxLm9yZGVycm91dGlu",
            "Zy5PcmRlclB1bGxIABI5CgpjcmVhdGVfdWRzGNQCIAEoCzIiLnQ0cHJvdG8u",
            "djEub3JkZXJyb3V0aW5nLkNyZWF0ZVVEU0gAQgkKB3BheWxvYWQighAKDVNl",
            "cnZlck1lc3NhZ2USMgoJaGVhcnRiZWF0GAEgASgLMh0udDRwcm90by52MS5z",
            "ZXJ2aWNlLkhlYXJ0YmVhdEgAEjgKDmxvZ2luX3Jlc3BvbnNlGAIgASgLMh4u",
            "dDRwcm90by52MS5hdXRoLkxvZ2luUmVzcG9uc2VIABJEChRhdXRoZW50aWNh",
            "dGlvbl90b2tlbhgDIAEoCzIkLnQ0cHJvdG8udjEuYXV0aC5BdXRoZW50aWNh",
            "dGlvblRva2VuSAASVgodbWFya2V0X2RlcHRoX3N1YnNjcmliZV9yZWplY3QY",
            "ZCABKAsyLS50NHByb3RvLnYxLm1hcmtldC5NYXJrZXREZXB0aFN1YnNjcmli",
            "ZVJlamVjdEgAElsKIG1hcmtldF9ieV9vcmRlcl9zdWJzY3JpYmVfcmVqZWN0",
            "GGUgASgLMi8udDRwcm90by52MS5tYXJrZXQuTWFya2V0QnlPcmRlclN1YnNj",
            "cmliZVJlamVjdEgAEjoKDm1hcmtldF9kZXRhaWxzGGYgASgLMiAudDRwcm90",
            "by52MS5tYXJrZXQuTWFya2V0RGV0YWlsc0gAEjYKDG1hcmtldF9kZXB0aBhn",
            "IAEoCzIeLnQ0cHJvdG8udjEubWFya2V0Lk1hcmtldERlcHRoSAASQQoSbWFy",
            "a2V0X2RlcHRoX3RyYWRlGGggASgLMiMudDRwcm90by52MS5tYXJrZXQuTWFy",
            "a2V0RGVwdGhUcmFkZUgAEjsKD21hcmtldF9oaWdoX2xvdxhpIAEoCzIgLnQ0",
            "cHJvdG8udjEubWFya2V0Lk1hcmtldEhpZ2hMb3dIABJDChNtYXJrZXRfcHJp",
            "Y2VfbGltaXRzGGogASgLMiQudDRwcm90by52MS5tYXJrZXQuTWFya2V0UHJp",
            "Y2VMaW1pdHNIABJAChFtYXJrZXRfc2V0dGxlbWVudBhrIAEoCzIjLnQ0cHJv",
            "dG8udjEubWFya2V0Lk1hcmtldFNldHRsZW1lbnRIABI8Cg9tYXJrZXRfc25h",
            "cHNob3QYbCABKAsyIS50NHByb3RvLnYxLm1hcmtldC5NYXJrZXRTbmFwc2hv",
            "dEgAEkwKGG1hcmtldF9ieV9vcmRlcl9zbmFwc2hvdBhtIAEoCzIoLnQ0cHJv",
            "dG8udjEubWFya2V0Lk1hcmtldEJ5T3JkZXJTbmFwc2hvdEgAEkgKFm1hcmtl",
            "dF9ieV9vcmRlcl91cGRhdGUYbiABKAsyJi50NHByb3RvLnYxLm1hcmtldC5N",
            "YXJrZXRCeU9yZGVyVXBkYXRlSAASUwoaYWNjb3VudF9zdWJzY3JpYmVfcmVz",
            "cG9uc2UYyAEgASgLMiwudDRwcm90by52MS5hY2NvdW50LkFjY291bnRTdWJz",
            "Y3JpYmVSZXNwb25zZUgAEkAKEGFjY291bnRfY3VycmVuY3kYyQEgASgLMiMu",
            "dDRwcm90by52MS5hY2NvdW50LkFjY291bnRDdXJyZW5jeUgAEkAKEGFjY291",
            "bnRfcG9zaXRpb24YygEgASgLMiMudDRwcm90by52MS5hY2NvdW50LkFjY291",
            "bnRQb3NpdGlvbkgAEjwKDmFjY291bnRfdXBkYXRlGMsBIAEoCzIhLnQ0cHJv",
            "dG8udjEuYWNjb3VudC5BY2NvdW50VXBkYXRlSAASPgoPYWNjb3VudF9kZXRh",
            "aWxzGMwBIAEoCzIiLnQ0cHJvdG8udjEuYWNjb3VudC5BY2NvdW50RGV0YWls",
            "c0gAEkAKEGFjY291bnRfc25hcHNob3QYzQEgASgLMiMudDRwcm90by52MS5h",
            "Y2NvdW50LkFjY291bnRTbmFwc2hvdEgAEjwKDmFjY291bnRfcHJvZml0GM4B",
            "IAEoCzIhLnQ0cHJvdG8udjEuYWNjb3VudC5BY2NvdW50UHJvZml0SAASTQoX",
            "YWNjb3VudF9wb3NpdGlvbl9wcm9maXQYzwEgASgLMikudDRwcm90by52MS5h",
            "Y2NvdW50LkFjY291bnRQb3NpdGlvblByb2ZpdEgAEj0KDG9yZGVyX3VwZGF0",
            "ZRisAiABKAsyJC50NHByb3RvLnYxLm9yZGVycm91dGluZy5PcmRlclVwZGF0",
            "ZUgAEkgKEm9yZGVyX3VwZGF0ZV9tdWx0aRitAiABKAsyKS50NHByb3RvLnYx",
            "Lm9yZGVycm91dGluZy5PcmRlclVwZGF0ZU11bHRpSAASSgoTb3JkZXJfdXBk",
            "YXRlX2ZhaWxlZBiuAiABKAsyKi50NHByb3RvLnYxLm9yZGVycm91dGluZy5P",
            "cmRlclVwZGF0ZUZhaWxlZEgAEkoKE29yZGVyX3VwZGF0ZV9zdGF0dXMYrwIg",
            "ASgLMioudDRwcm90by52MS5vcmRlcnJvdXRpbmcuT3JkZXJVcGRhdGVTdGF0",
            "dXNIABJIChJvcmRlcl91cGRhdGVfdHJhZGUYsAIgASgLMikudDRwcm90by52",
            "MS5vcmRlcnJvdXRpbmcuT3JkZXJVcGRhdGVUcmFkZUgAEk8KFm9yZGVyX3Vw",
            "ZGF0ZV90cmFkZV9sZWcYsQIgASgLMiwudDRwcm90by52MS5vcmRlcnJvdXRp",
            "bmcuT3JkZXJVcGRhdGVUcmFkZUxlZ0gAEkoKE2NyZWF0ZV91ZHNfcmVzcG9u",
            "c2UY1AIgASgLMioudDRwcm90by52MS5vcmRlcnJvdXRpbmcuQ3JlYXRlVURT",
            "UmVzcG9uc2VIAEIJCgdwYXlsb2FkIh4KCUhlYXJ0YmVhdBIRCgl0aW1lc3Rh",
            "bXAYASABKANiBnByb3RvMw=="));
      // FromGeneratedCode parses the bytes and resolves the file against the four dependency
      // descriptors. Reading each dependency's Descriptor runs that class's own static constructor
      // first, so dependencies are always built before this file. The outer GeneratedClrTypeInfo
      // passes null for file-level enums and extensions and supplies one entry per message type.
      // In each entry, the property-name array must line up by position with the fields declared
      // in the embedded descriptor; for example, ClientMessage lists 10 names and ServerMessage
      // lists 29. Both of these name "Payload" as their single oneof, while Heartbeat has one
      // property, Timestamp, and no oneof.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::T4Proto.V1.Auth.AuthReflection.Descriptor, global::T4Proto.V1.Market.MarketReflection.Descriptor, global::T4Proto.V1.Account.AccountReflection.Descriptor, global::T4Proto.V1.Orderrouting.OrderroutingReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Service.ClientMessage), global::T4Proto.V1.Service.ClientMessage.Parser, new[]{ "Heartbeat", "LoginRequest", "AuthenticationTokenRequest", "MarketDepthSubscribe", "MarketByOrderSubscribe", "AccountSubscribe", "OrderSubmit", "OrderRevise", "OrderPull", "CreateUds" }, new[]{ "Payload" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Service.ServerMessage), global::T4Proto.V1.Service.ServerMessage.Parser, new[]{ "Heartbeat", "LoginResponse", "AuthenticationToken", "MarketDepthSubscribeReject", "MarketByOrderSubscribeReject", "MarketDetails", "MarketDepth", "MarketDepthTrade", "MarketHighLow", "MarketPriceLimits", "MarketSettlement", "MarketSnapshot", "MarketByOrderSnapshot", "MarketByOrderUpdate", "AccountSubscribeResponse", "AccountCurrency", "AccountPosition", "AccountUpdate", "AccountDetails", "AccountSnapshot", "AccountProfit", "AccountPositionProfit", "OrderUpdate", "OrderUpdateMulti", "OrderUpdateFailed", "OrderUpdateStatus", "OrderUpdateTrade", "OrderUpdateTradeLeg", "CreateUdsResponse" }, new[]{ "Payload" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Service.Heartbeat), global::T4Proto.V1.Service.Heartbeat.Parser, new[]{ "Timestamp" }, null, null, null, null)
          }));
    }
    #endregion

  }
}

#endregion Designer generated code
