#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Account {

  /// <summary>Holder for reflection information generated from t4proto/v1/account/account.proto</summary>
  public static class AccountReflection {

    #region Descriptor
    /// <summary>File descriptor for t4proto/v1/account/account.proto</summary>
    public static pbr::FileDescriptor Descriptor {
      // The first read of this getter triggers the static constructor, so callers get the fully
      // built descriptor and never the field's initial null. Every later read returns that same
      // instance without rebuilding anything. Any code that needs field or message metadata for
      // these types should go through this property rather than parsing the bytes again.
      get { return descriptor; }
    }
    /// <summary>
    /// Backing store for the descriptor. It is assigned exactly once, at the end of the static
    /// constructor below, and read only through the Descriptor property. It is private, so nothing
    /// outside this class can replace it after initialization.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The runtime runs this type initializer at most once and makes other threads wait until it
    /// finishes, which is why the single assignment to descriptor needs no lock. If anything inside
    /// throws, for example a malformed Base64 chunk or a type table that does not line up with the
    /// serialized messages, the error surfaces as a TypeInitializationException. Every later access
    /// to this class then fails the same way, so a broken descriptor stops all account reflection
    /// rather than leaving half-built metadata behind.
    /// </summary>
    static AccountReflection() {
      // The serialized descriptor is stored as Base64 text split into short chunks, which
      // string.Concat joins back together before decoding. The chunks must stay in their exact
      // order and content. A changed or dropped character either makes FromBase64String throw a
      // FormatException, or yields bytes that no longer describe the messages and fields the type
      // table below expects. Editing the string by hand is therefore not a workable way to change
      // a message.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "Cht0NC92MS9hY2NvdW50L2FjY291bnQucHJvdG8SEnQ0cHJvdG8udjEuYWNj",
            "b3VudBofZ29vZ2xlL3Byb3RvYnVmL3RpbWVzdGFtcC5wcm90bxoYdDQvdjEv",
            "Y29tbW9uL2VudW1zLnByb3RvGhh0NC92MS9jb21tb24vcHJpY2UucHJvdG8a",
            "GXQ0L3YxL21hcmtldC9tYXJrZXQucHJvdG8aJXQ0L3YxL29yZGVycm91dGlu",
            "Zy9vcmRlcnJvdXRpbmcucHJvdG8iwgEKEEFjY291bnRTdWJzY3JpYmUSOgoJ",
            "c3Vic2NyaWJlGAEgASgOMicudDRwcm90by52MS5jb21tb24uQWNjb3VudFN1",
            "YnNjcmliZVR5cGUSHgoWc3Vic2NyaWJlX2FsbF9hY2NvdW50cxgCIAEoCBIS",
            "CgphY2NvdW50X2lkGAMgAygJEjEKCHVwbF9tb2RlGAQgASgOMhoudDRwcm90",
            "by52MS5jb21tb24uVVBMTW9kZUgAiAEBQgsKCV91cGxfbW9kZSI7ChhBY2Nv",
            "dW50U3Vic2NyaWJlUmVzcG9uc2USDwoHc3VjY2VzcxgBIAEoCBIOCgZlcnJv",
            "cnMYAiADKAkiSAoPQWNjb3VudEN1cnJlbmN5EhAKCGN1cnJlbmN5GAEgASgJ",
            "EgwKBHJhdGUYAiABKAESFQoNaW1wb3J0X2ZhY3RvchgDIAEoASKRCwoPQWNj",
            "b3VudFBvc2l0aW9uEhIKCmFjY291bnRfaWQYASABKAkSEwoLZXhjaGFuZ2Vf",
            "aWQYAiABKAkSEwoLY29udHJhY3RfaWQYAyABKAkSEQoJbWFya2V0X2lkGAQg",
            "ASgJEgwKBGJ1eXMYBSABKAUSDQoFc2VsbHMYBiABKAUSFAoMd29ya2luZ19i",
            "dXlzGAcgASgFEhUKDXdvcmtpbmdfc2VsbHMYCCABKAUSCwoDcnBsGAkgASgB",
            "EhUKDW92ZXJuaWdodF91cGwYCiABKAESDgoGbWFyZ2luGAsgASgBEgoKAm1w",
            "GAwgASgBEhoKEm92ZXJuaWdodF9wb3NpdGlvbhgNIAEoBRIVCg1jdXJyZW5j",
            "eV9yYXRlGA4gASgBEi4KCnRyYWRlX2RhdGUYDyABKAsyGi5nb29nbGUucHJv",
            "dG9idWYuVGltZXN0YW1wEg8KB3ByZW1pdW0YECABKAESGQoRdG90YWxfb3Bl",
            "bl92b2x1bWUYESABKAUSHAoUZmVlc19hbmRfY29tbWlzc2lvbnMYEiABKAES",
            "DwoHbG9uZ19tcBgTIAEoARIQCghzaG9ydF9tcBgUIAEoARIVCg1wcmV2X3Bv",
            "c2l0aW9uGBUgASgFEhMKC3ByZXZfbWFyZ2luGBYgASgBEhAKCHByZXZfcnBs",
            "GBcgASgBEhAKCHByZXZfdXBsGBggASgBEhAKCGRheV9idXlzGBkgASgFEhEK",
            "CWRheV9zZWxscxgaIAEoBRI5ChJhdmVyYWdlX29wZW5fcHJpY2UYGyABKAsy",
            "GC50NHByb3RvLnYxLmNvbW1vbi5QcmljZUgAiAEBEjcKEHRvdGFsX29wZW5f",
            "cHJpY2UYHCABKAsyGC50NHByb3RvLnYxLmNvbW1vbi5QcmljZUgBiAEBEjsK",
            "FHRvdGFsX2J1eV9maWxsX3ByaWNlGB0gASgLMhgudDRwcm90by52MS5jb21t",
            "b24uUHJpY2VIAogBARI8ChV0b3RhbF9zZWxsX2ZpbGxfcHJpY2UYHiABKAsy",
            "GC50NHByb3RvLnYxLmNvbW1vbi5QcmljZUgDiAEBEj8KGGRheV90b3RhbF9i",
            "dXlfZmlsbF9wcmljZRgfIAEoCzIYLnQ0cHJvdG8udjEuY29tbW9uLlByaWNl",
            "SASIAQESQAoZZGF5X3RvdGFsX3NlbGxfZmlsbF9wcmljZRggIAEoCzIYLnQ0",
            "cHJvdG8udjEuY29tbW9uLlByaWNlSAWIAQESPAoVdG90YWxfb3Zlcm5pZ2h0",
            "X3ByaWNlGCEgASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2VIBogBARI6",
            "CgtyaXNrX3N0YXR1cxgiIAEoDjIlLnQ0cHJvdG8udjEuY29tbW9uLkNvbnRy",
            "YWN0Umlza1N0YXR1cxIvCgttYXJnaW5fdGltZRgjIAEoCzIaLmdvb2dsZS5w",
            "cm90b2J1Zi5UaW1lc3RhbXASFwoPYWxlcnRpbmdfbWFyZ2luGCQgASgBEjEK",
            "DWFsZXJ0aW5nX3RpbWUYJSABKAsyGi5nb29nbGUucHJvdG9idWYuVGltZXN0",
            "YW1wEhIKCmRheV9tYXJnaW4YJiABKAESEwoLZnVsbF9tYXJnaW4YJyABKAES",
            "GAoQcHJlX3RyYWRlX21hcmdpbhgoIAEoAUIVChNfYXZlcmFnZV9vcGVuX3By",
            "aWNlQhMKEV90b3RhbF9vcGVuX3ByaWNlQhcKFV90b3RhbF9idXlfZmlsbF9w",
            "cmljZUIYChZfdG90YWxfc2VsbF9maWxsX3ByaWNlQhsKGV9kYXlfdG90YWxf",
            "YnV5X2ZpbGxfcHJpY2VCHAoaX2RheV90b3RhbF9zZWxsX2ZpbGxfcHJpY2VC",
            "GAoWX3RvdGFsX292ZXJuaWdodF9wcmljZSLDBQoNQWNjb3VudFVwZGF0ZRIS",
            "CgphY2NvdW50X2lkGAEgASgJEjAKBnN0YXR1cxgCIAEoDjIgLnQ0cHJvdG8u",
            "djEuY29tbW9uLkFjY291bnRTdGF0dXMSDwoHYmFsYW5jZRgDIAEoARILCgNy",
            "cGwYBCABKAESFQoNb3Zlcm5pZ2h0X3VwbBgFIAEoARIOCgZtYXJnaW4YBiAB",
            "KAESEgoKZGF5X21hcmdpbhgHIAEoARITCgtmdWxsX21hcmdpbhgIIAEoARIT",
            "CgtiYXNlX21hcmdpbhgJIAEoARIXCg9hbGVydGluZ19tYXJnaW4YCiABKAES",
            "GAoQcHJlX3RyYWRlX21hcmdpbhgLIAEoARIKCgJtcBgMIAEoARIPCgdwcmVt",
            "aXVtGA0gASgBEg8KB2xvbmdfbXAYDiABKAESEAoIc2hvcnRfbXAYDyABKAES",
            "HAoUZmVlc19hbmRfY29tbWlzc2lvbnMYECABKAESEwoLcHJldl9tYXJnaW4Y",
            "ESABKAESGAoQaW1wb3J0ZWRfbmV0X2xpcRgSIAEoARI5ChVpbXBvcnRlZF9u",
            "ZXRfbGlxX2RhdGUYEyABKAsyGi5nb29nbGUucHJvdG9idWYuVGltZXN0YW1w",
            "Eh0KFXByZXZfaW1wb3J0ZWRfbmV0X2xpcRgUIAEoARI+ChpwcmV2X2ltcG9y",
            "dGVkX25ldF9saXFfZGF0ZRgVIAEoCzIaLmdvb2dsZS5wcm90b2J1Zi5UaW1l",
            "c3RhbXASFAoMZmlsbGVkX2RlbHRhGBYgASgBEhUKDXdvcmtpbmdfZGVsdGEY",
            "FyABKAESLwoLbWFyZ2luX3RpbWUYGCABKAsyGi5nb29nbGUucHJvdG9idWYu",
            "VGltZXN0YW1wEjEKDWFsZXJ0aW5nX3RpbWUYGSABKAsyGi5nb29nbGUucHJv",
            "dG9idWYuVGltZXN0YW1wItsHCg5BY2NvdW50RGV0YWlscxISCgphY2NvdW50",
            "X2lkGAEgASgJEhQKDGFjY291bnRfbmFtZRgCIAEoCRIPCgdhY2NvdW50GAMg",
            "ASgJEjIKB2VuYWJsZWQYBCABKA4yIS50NHByb3RvLnYxLmNvbW1vbi5BY2Nv",
            "dW50RW5hYmxlZBIPCgdkZWxldGVkGAUgASgIEhUKDW1heF9jbGlwX3NpemUY",
            "BiABKAUSGgoScHJlX3RyYWRlX2Rpc2FibGVkGAcgASgIEhkKEXBvc2l0aW9u",
            "X3JvbGxvdmVyGAggASgIEhMKC3BsX3JvbGxvdmVyGAkgASgIEg8KB2Zpcm1f",
            "aWQYCiABKAkSEwoLbWluX2JhbGFuY2UYCyABKAESEQoJbWFyZ2luX3BjGAwg",
            "ASgFEhIKCmxvc3NfbGltaXQYDSABKAESFQoNbG9zc19saW1pdF9wYxgOIAEo",
            "BRIbChNvdmVybmlnaHRfbWFyZ2luX3BjGA8gASgFEhUKDW9yZGVyX3JvdXRp",
            "bmcYECABKAgSGQoRYWN0aXZlX3RpbWVfc3RhcnQYESABKAkSGAoQYWN0aXZl",
            "X3RpbWVfc3RvcBgSIAEoCRIcChR3YXJuaW5nX3RocmVzaG9sZF9wbBgTIAEo",
            "BRIkChx3YXJuaW5nX3RocmVzaG9sZF9sb3NzX2xpbWl0GBQgASgFEiAKGHdh",
            "cm5pbmdfdGhyZXNob2xkX21hcmdpbhgVIAEoBRIMCgRmaXJtGBYgASgJEiwK",
            "BG1vZGUYFyABKA4yHi50NHByb3RvLnYxLmNvbW1vbi5BY2NvdW50TW9kZRIc",
            "ChRtYXhfYWNjb3VudF9wb3NpdGlvbhgYIAEoBRIWCg5kYXlfbG9zc19saW1p",
            "dBgZIAEoARIUCgxkaXNwbGF5X25hbWUYGiABKAkSEwoLd2lkZV9tYXJrZXQY",
            "GyABKAUSGQoRdXNlX3BsX2Zvcl9tYXJnaW4YHCABKAgSOQoLbWFyZ2luX3R5",
            "cGUYHSABKA4yJC50NHByb3RvLnYxLmNvbW1vbi5BY2NvdW50TWFyZ2luVHlw",
            "ZRIUCgxyaXNrX2RldGFpbHMYHiABKAkSFQoNcHJpY2VfYmFuZGluZxgfIAEo",
            "BRIZChFkYXlfbG9zc19saW1pdF9wYxggIAEoBRIaChJvcHRpb25zX3NldHRs",
            "ZW1lbnQYISABKAgSEgoKZ3JvdXBfbmFtZRgiIAEoCRIeChZ1c2VfcHJlbWl1",
            "bV9mb3JfbWFyZ2luGCMgASgIEigKIHdhcm5pbmdfdGhyZXNob2xkX21pbl9u",
            "ZXRfZXF1aXR5GCQgASgBIqYDChZBY2NvdW50U25hcHNob3RNZXNzYWdlEj8K",
            "EGFjY291bnRfcG9zaXRpb24YAyABKAsyIy50NHByb3RvLnYxLmFjY291bnQu",
            "QWNjb3VudFBvc2l0aW9uSAASOwoOYWNjb3VudF91cGRhdGUYBCABKAsyIS50",
            "NHByb3RvLnYxLmFjY291bnQuQWNjb3VudFVwZGF0ZUgAEj0KD2FjY291bnRf",
            "ZGV0YWlscxgFIAEoCzIiLnQ0cHJvdG8udjEuYWNjb3VudC5BY2NvdW50RGV0",
            "YWlsc0gAEj8KEGFjY291bnRfY3VycmVuY3kYBiABKAsyIy50NHByb3RvLnYx",
            "LmFjY291bnQuQWNjb3VudEN1cnJlbmN5SAASOgoObWFya2V0X2RldGFpbHMY",
            "ByABKAsyIC50NHByb3RvLnYxLm1hcmtldC5NYXJrZXREZXRhaWxzSAASRwoS",
            "b3JkZXJfdXBkYXRlX211bHRpGAggASgLMikudDRwcm90by52MS5vcmRlcnJv",
            "dXRpbmcuT3JkZXJVcGRhdGVNdWx0aUgAQgkKB3BheWxvYWQi7QEKD0FjY291",
            "bnRTbmFwc2hvdBISCgphY2NvdW50X2lkGAEgASgJEh0KFWxhc3RfdXBkYXRl",
            "X3JlcXVlc3RlZBgCIAEoAxIcChRsYXN0X3VwZGF0ZV9zdXBwbGllZBgDIAEo",
            "AxIwCgZzdGF0dXMYBCABKA4yIC50NHByb3RvLnYxLmNvbW1vbi5BY2NvdW50",
            "U3RhdHVzEhkKEWR1ZV90b19jb25uZWN0aW9uGAUgASgIEjwKCG1lc3NhZ2Vz",
            "GAYgAygLMioudDRwcm90by52MS5hY2NvdW50LkFjY291bnRTbmFwc2hvdE1l",
            "c3NhZ2UirAUKDUFjY291bnRQcm9maXQSEgoKYWNjb3VudF9pZBgBIAEoCRIv",
            "Cgt1cGRhdGVfdGltZRgCIAEoCzIaLmdvb2dsZS5wcm90b2J1Zi5UaW1lc3Rh",
            "bXASEAoDdXBsGAMgASgBSACIAQESFgoJdXBsX3RyYWRlGAQgASgBSAGIAQES",
            "EAoDcnBsGAUgASgBSAKIAQESFAoHZGF5X3VwbBgGIAEoAUgDiAEBEhoKDWRh",
            "eV91cGxfdHJhZGUYByABKAFIBIgBARIUCgdkYXlfcnBsGAggASgBSAWIAQES",
            "FwoKd2FybmluZ19wbBgJIAEoBUgGiAEBEh8KEndhcm5pbmdfbG9zc19saW1p",
            "dBgKIAEoBUgHiAEBEhsKDndhcm5pbmdfbWFyZ2luGAsgASgFSAiIAQESIQoU",
            "dG90YWxfd29ya2luZ19vcmRlcnMYDCABKAVICYgBARIhChR0b3RhbF93b3Jr",
            "aW5nX3ZvbHVtZRgNIAEoBUgKiAEBEiQKF2lzX2FsZXJ0aW5nX2xpdmVfbWFy",
            "Z2luGA4gASgISAuIAQESJAoXaXNfYWxlcnRpbmdfZnVsbF9tYXJnaW4YDyAB",
            "KAhIDIgBAUIGCgRfdXBsQgwKCl91cGxfdHJhZGVCBgoEX3JwbEIKCghfZGF5",
            "X3VwbEIQCg5fZGF5X3VwbF90cmFkZUIKCghfZGF5X3JwbEINCgtfd2Fybmlu",
            "Z19wbEIVChNfd2FybmluZ19sb3NzX2xpbWl0QhEKD193YXJuaW5nX21hcmdp",
            "bkIXChVfdG90YWxfd29ya2luZ19vcmRlcnNCFwoVX3RvdGFsX3dvcmtpbmdf",
            "dm9sdW1lQhoKGF9pc19hbGVydGluZ19saXZlX21hcmdpbkIaChhfaXNfYWxl",
            "cnRpbmdfZnVsbF9tYXJnaW4i6AUKFUFjY291bnRQb3NpdGlvblByb2ZpdBIS",
            "CgphY2NvdW50X2lkGAEgASgJEhMKC2V4Y2hhbmdlX2lkGAIgASgJEhMKC2Nv",
            "bnRyYWN0X2lkGAMgASgJEhEKCW1hcmtldF9pZBgEIAEoCRIPCgdkZWxheWVk",
            "GAUgASgIEi8KC3VwZGF0ZV90aW1lGAYgASgLMhouZ29vZ2xlLnByb3RvYnVm",
            "LlRpbWVzdGFtcBISCgppc19vcHRpb25zGAcgASgIEhAKCGhhc19kYXRhGAgg",
            "ASgIEhIKCmlzX2ltcGxpZWQYCSABKAgSEAoDbmV0GAogASgBSACIAQESEAoD",
            "dXBsGAsgASgBSAGIAQESFgoJdXBsX3RyYWRlGAwgASgBSAKIAQESEAoDcnBs",
            "GA0gASgBSAOIAQESFAoHdXBsX3VzZBgOIAEoAUgEiAEBEhoKDXVwbF90cmFk",
            "ZV91c2QYDyABKAFIBYgBARIUCgdycGxfdXNkGBAgASgBSAaIAQESFAoHZGF5",
            "X25ldBgRIAEoAUgHiAEBEhQKB2RheV9ycGwYEiABKAFICIgBARIYCgtkYXlf",
            "cnBsX3VzZBgTIAEoAUgJiAEBEhQKB2RheV91cGwYFCABKAFICogBARIaCg1k",
            "YXlfdXBsX3RyYWRlGBUgASgBSAuIAQESGAoLZGF5X3VwbF91c2QYFiABKAFI",
            "DIgBARIeChFkYXlfdXBsX3RyYWRlX3VzZBgXIAEoAUgNiAEBQgYKBF9uZXRC",
            "BgoEX3VwbEIMCgpfdXBsX3RyYWRlQgYKBF9ycGxCCgoIX3VwbF91c2RCEAoO",
            "X3VwbF90cmFkZV91c2RCCgoIX3JwbF91c2RCCgoIX2RheV9uZXRCCgoIX2Rh",
            "eV9ycGxCDgoMX2RheV9ycGxfdXNkQgoKCF9kYXlfdXBsQhAKDl9kYXlfdXBs",
            "X3RyYWRlQg4KDF9kYXlfdXBsX3VzZEIUChJfZGF5X3VwbF90cmFkZV91c2Ri",
            "BnByb3RvMw=="));
      // FromGeneratedCode parses the bytes and cross-links them with the dependency descriptors;
      // reading each dependency's Descriptor property first runs that class's own static
      // constructor. Entries pair with the file's messages by position, and within an entry the
      // first array maps fields to properties by position, so reordering breaks the mapping. The
      // second array names oneofs: Payload on AccountSnapshotMessage groups six alternatives,
      // while the others repeat single property names, the proto3 optional pattern. AccountProfit,
      // for example, lists 15 properties, of which 13, all but AccountId and UpdateTime, are
      // optional. The leading nulls register no file-level enums or extensions.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::Google.Protobuf.WellKnownTypes.TimestampReflection.Descriptor, global::T4Proto.V1.Common.EnumsReflection.Descriptor, global::T4Proto.V1.Common.PriceReflection.Descriptor, global::T4Proto.V1.Market.MarketReflection.Descriptor, global::T4Proto.V1.Orderrouting.OrderroutingReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSubscribe), global::T4Proto.V1.Account.AccountSubscribe.Parser, new[]{ "Subscribe", "SubscribeAllAccounts", "AccountId", "UplMode" }, new[]{ "UplMode" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSubscribeResponse), global::T4Proto.V1.Account.AccountSubscribeResponse.Parser, new[]{ "Success", "Errors" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountCurrency), global::T4Proto.V1.Account.AccountCurrency.Parser, new[]{ "Currency", "Rate", "ImportFactor" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountPosition), global::T4Proto.V1.Account.AccountPosition.Parser, new[]{ "AccountId", "ExchangeId", "ContractId", "MarketId", "Buys", "Sells", "WorkingBuys", "WorkingSells", "Rpl", "OvernightUpl", "Margin", "Mp", "OvernightPosition", "CurrencyRate", "TradeDate", "Premium", "TotalOpenVolume", "FeesAndCommissions", "LongMp", "ShortMp", "PrevPosition", "PrevMargin", "PrevRpl", "PrevUpl", "DayBuys", "DaySells", "AverageOpenPrice", "TotalOpenPrice", "TotalBuyFillPrice", "TotalSellFillPrice", "DayTotalBuyFillPrice", "DayTotalSellFillPrice", "TotalOvernightPrice", "RiskStatus", "MarginTime", "AlertingMargin", "AlertingTime", "DayMargin", "FullMargin", "PreTradeMargin" }, new[]{ "AverageOpenPrice", "TotalOpenPrice", "TotalBuyFillPrice", "TotalSellFillPrice", "DayTotalBuyFillPrice", "DayTotalSellFillPrice", "TotalOvernightPrice" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountUpdate), global::T4Proto.V1.Account.AccountUpdate.Parser, new[]{ "AccountId", "Status", "Balance", "Rpl", "OvernightUpl", "Margin", "DayMargin", "FullMargin", "BaseMargin", "AlertingMargin", "PreTradeMargin", "Mp", "Premium", "LongMp", "ShortMp", "FeesAndCommissions", "PrevMargin", "ImportedNetLiq", "ImportedNetLiqDate", "PrevImportedNetLiq", "PrevImportedNetLiqDate", "FilledDelta", "WorkingDelta", "MarginTime", "AlertingTime" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountDetails), global::T4Proto.V1.Account.AccountDetails.Parser, new[]{ "AccountId", "AccountName", "Account", "Enabled", "Deleted", "MaxClipSize", "PreTradeDisabled", "PositionRollover", "PlRollover", "FirmId", "MinBalance", "MarginPc", "LossLimit", "LossLimitPc", "OvernightMarginPc", "OrderRouting", "ActiveTimeStart", "ActiveTimeStop", "WarningThresholdPl", "WarningThresholdLossLimit", "WarningThresholdMargin", "Firm", "Mode", "MaxAccountPosition", "DayLossLimit", "DisplayName", "WideMarket", "UsePlForMargin", "MarginType", "RiskDetails", "PriceBanding", "DayLossLimitPc", "OptionsSettlement", "GroupName", "UsePremiumForMargin", "WarningThresholdMinNetEquity" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSnapshotMessage), global::T4Proto.V1.Account.AccountSnapshotMessage.Parser, new[]{ "AccountPosition", "AccountUpdate", "AccountDetails", "AccountCurrency", "MarketDetails", "OrderUpdateMulti" }, new[]{ "Payload" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountSnapshot), global::T4Proto.V1.Account.AccountSnapshot.Parser, new[]{ "AccountId", "LastUpdateRequested", "LastUpdateSupplied", "Status", "DueToConnection", "Messages" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountProfit), global::T4Proto.V1.Account.AccountProfit.Parser, new[]{ "AccountId", "UpdateTime", "Upl", "UplTrade", "Rpl", "DayUpl", "DayUplTrade", "DayRpl", "WarningPl", "WarningLossLimit", "WarningMargin", "TotalWorkingOrders", "TotalWorkingVolume", "IsAlertingLiveMargin", "IsAlertingFullMargin" }, new[]{ "Upl", "UplTrade", "Rpl", "DayUpl", "DayUplTrade", "DayRpl", "WarningPl", "WarningLossLimit", "WarningMargin", "TotalWorkingOrders", "TotalWorkingVolume", "IsAlertingLiveMargin", "IsAlertingFullMargin" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Account.AccountPositionProfit), global::T4Proto.V1.Account.AccountPositionProfit.Parser, new[]{ "AccountId", "ExchangeId", "ContractId", "MarketId", "Delayed", "UpdateTime", "IsOptions", "HasData", "IsImplied", "Net", "Upl", "UplTrade", "Rpl", "UplUsd", "UplTradeUsd", "RplUsd", "DayNet", "DayRpl", "DayRplUsd", "DayUpl", "DayUplTrade", "DayUplUsd", "DayUplTradeUsd" }, new[]{ "Net", "Upl", "UplTrade", "Rpl", "UplUsd", "UplTradeUsd", "RplUsd", "DayNet", "DayRpl", "DayRplUsd", "DayUpl", "DayUplTrade", "DayUplUsd", "DayUplTradeUsd" }, null, null, null)
          }));
    }
    #endregion

  }
}

#endregion Designer generated code
