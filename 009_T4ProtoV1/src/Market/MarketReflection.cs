#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace T4Proto.V1.Market {

  /// <summary>Holder for reflection information generated from t4/v1/market/market.proto</summary>
  public static class MarketReflection {

    #region Descriptor
    /// <summary>File descriptor for t4/v1/market/market.proto</summary>
    public static pbr::FileDescriptor Descriptor {
      // The CLR runs the static constructor before the first access to any static member, so this
      // getter never sees the field before it is assigned. If the constructor threw, this access
      // and every later one throws TypeInitializationException instead of returning null.
      get { return descriptor; }
    }
    /// <summary>
    /// Assigned once, inside the static constructor, and never written anywhere else in this class.
    /// The runtime runs that constructor once and under its own lock, so concurrent first reads
    /// need no extra synchronisation and all callers share one descriptor instance.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The body reads the Descriptor of three other reflection classes and the Parser of each
    /// listed message type. Those reads trigger their own static initialisation first, so those
    /// descriptors and parsers are ready before FromGeneratedCode runs. Any exception thrown here,
    /// from decoding or from building, leaves the class unusable for the rest of the process.
    /// </summary>
    static MarketReflection() {
      // string.Concat joins the pieces with no separator, so where the text is split into pieces
      // does not matter, only the exact sequence of characters. A character outside the base64
      // alphabet or a bad length makes Convert.FromBase64String throw FormatException, which
      // surfaces as a type initialisation failure. The text and the name tables below must be
      // changed together, because the tables are matched to what these bytes describe.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "Chl0NC92MS9tYXJrZXQvbWFya2V0LnByb3RvEhF0NHByb3RvLnYxLm1hcmtl",
            "dBofZ29vZ2xlL3Byb3RvYnVmL3RpbWVzdGFtcC5wcm90bxoYdDQvdjEvY29t",
            "bW9uL2VudW1zLnByb3RvGhh0NC92MS9jb21tb24vcHJpY2UucHJvdG8iuQEK",
            "FE1hcmtldERlcHRoU3Vic2NyaWJlEhMKC2V4Y2hhbmdlX2lkGAEgASgJEhMK",
            "C2NvbnRyYWN0X2lkGAIgASgJEhEKCW1hcmtldF9pZBgDIAEoCRIuCgZidWZm",
            "ZXIYBCABKA4yHi50NHByb3RvLnYxLmNvbW1vbi5EZXB0aEJ1ZmZlchI0Cgxk",
            "ZXB0aF9sZXZlbHMYBSABKA4yHi50NHByb3RvLnYxLmNvbW1vbi5EZXB0aExl",
            "dmVscyKGAQoaTWFya2V0RGVwdGhTdWJzY3JpYmVSZWplY3QSEQoJbWFya2V0",
            "X2lkGAEgASgJEigKBHRpbWUYAiABKAsyGi5nb29nbGUucHJvdG9idWYuVGlt",
            "ZXN0YW1wEisKBG1vZGUYAyABKA4yHS50NHByb3RvLnYxLmNvbW1vbi5NYXJr",
            "ZXRNb2RlImgKFk1hcmtldEJ5T3JkZXJTdWJzY3JpYmUSEwoLZXhjaGFuZ2Vf",
            "aWQYASABKAkSEwoLY29udHJhY3RfaWQYAiABKAkSEQoJbWFya2V0X2lkGAMg",
            "ASgJEhEKCXN1YnNjcmliZRgEIAEoCCKIAQocTWFya2V0QnlPcmRlclN1YnNj",
            "cmliZVJlamVjdBIRCgltYXJrZXRfaWQYASABKAkSKAoEdGltZRgCIAEoCzIa",
            "Lmdvb2dsZS5wcm90b2J1Zi5UaW1lc3RhbXASKwoEbW9kZRgDIAEoDjIdLnQ0",
            "cHJvdG8udjEuY29tbW9uLk1hcmtldE1vZGUixAkKDU1hcmtldERldGFpbHMS",
            "EQoJbWFya2V0X2lkGAEgASgJEhMKC2V4Y2hhbmdlX2lkGAIgASgJEhMKC2Nv",
            "bnRyYWN0X2lkGAMgASgJEhMKC2V4cGlyeV9kYXRlGAQgASgFEjYKDWNvbnRy",
            "YWN0X3R5cGUYBSABKA4yHy50NHByb3RvLnYxLmNvbW1vbi5Db250cmFjdFR5",
            "cGUSEAoIZGVjaW1hbHMYBiABKAUSLwoLcG9pbnRfdmFsdWUYByABKAsyGi50",
            "NHByb3RvLnYxLmNvbW1vbi5EZWNpbWFsEjUKE21pbl9wcmljZV9pbmNyZW1l",
            "bnQYCCABKAsyGC50NHByb3RvLnYxLmNvbW1vbi5QcmljZRITCgtvcmRlcl90",
            "eXBlcxgJIAEoBRIzCg9hY3RpdmF0aW9uX2RhdGUYCiABKAsyGi5nb29nbGUu",
            "cHJvdG9idWYuVGltZXN0YW1wEjUKEWxhc3RfdHJhZGluZ19kYXRlGAsgASgL",
            "MhouZ29vZ2xlLnByb3RvYnVmLlRpbWVzdGFtcBI7ChdsYXN0X2NsaWVudF91",
            "cGRhdGVfdGltZRgMIAEoCzIaLmdvb2dsZS5wcm90b2J1Zi5UaW1lc3RhbXAS",
            "EwoLZGVsaXN0X2RhdGUYDSABKAMSHAoUZXhjaGFuZ2VfZGVsaXN0X2RhdGUY",
            "DiABKAMSEgoKbWFya2V0X3JlZhgPIAEoCRINCgVncm91cBgQIAEoCRI2CgRs",
            "ZWdzGBEgAygLMigudDRwcm90by52MS5tYXJrZXQuTWFya2V0RGV0YWlscy5M",
            "ZWdJdGVtEg8KB2RldGFpbHMYEiABKAkSNgoNc3RyYXRlZ3lfdHlwZRgTIAEo",
            "DjIfLnQ0cHJvdG8udjEuY29tbW9uLlN0cmF0ZWd5VHlwZRISCgpwcmljZV9j",
            "b2RlGBQgASgJEhUKDXJlYWxfZGVjaW1hbHMYFSABKAUSGAoQZGlzcGxheV9k",
            "ZWNpbWFscxgWIAEoBRIZChFjbGVhcmluZ19kZWNpbWFscxgXIAEoBRI0Cg1t",
            "aW5fY2FiX3ByaWNlGBggASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2VI",
            "AIgBARIzCgxzdHJpa2VfcHJpY2UYGSABKAsyGC50NHByb3RvLnYxLmNvbW1v",
            "bi5QcmljZUgBiAEBEhgKEHZvbHVtZV9pbmNyZW1lbnQYGiABKAUSFgoOc3Ry",
            "YXRlZ3lfcmF0aW8YGyABKAESEAoIZGlzYWJsZWQYHCABKAgSHAoUdW5kZXJs",
            "eWluZ19tYXJrZXRfaWQYHSABKAkSCwoDdnR0GB4gASgJEhoKEm1haW50X2lu",
            "dHJhX21hcmdpbhgfIAEoARIUCgxtYWludF9tYXJnaW4YICABKAESFgoObWFp",
            "bnRfdm9sX3NjYW4YISABKAEacwoHTGVnSXRlbRIRCgltYXJrZXRfaWQYASAB",
            "KAkSDQoFZ3JvdXAYAiABKAUSDgoGdm9sdW1lGAMgASgFEg0KBWRlbHRhGAQg",
            "ASgJEicKBXByaWNlGAUgASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2VC",
            "EAoOX21pbl9jYWJfcHJpY2VCDwoNX3N0cmlrZV9wcmljZSLZCAoLTWFya2V0",
            "RGVwdGgSEQoJbWFya2V0X2lkGAEgASgJEjQKDGRlcHRoX2xldmVscxgCIAEo",
            "DjIeLnQ0cHJvdG8udjEuY29tbW9uLkRlcHRoTGV2ZWxzEjQKDGRlcHRoX2J1",
            "ZmZlchgDIAEoDjIeLnQ0cHJvdG8udjEuY29tbW9uLkRlcHRoQnVmZmVyEigK",
            "BHRpbWUYBCABKAsyGi5nb29nbGUucHJvdG9idWYuVGltZXN0YW1wEg8KB2Rl",
            "bGF5ZWQYBSABKAgSNgoEYmlkcxgGIAMoCzIoLnQ0cHJvdG8udjEubWFya2V0",
            "Lk1hcmtldERlcHRoLkRlcHRoTGluZRI4CgZvZmZlcnMYByADKAsyKC50NHBy",
            "b3RvLnYxLm1hcmtldC5NYXJrZXREZXB0aC5EZXB0aExpbmUSPgoMaW1wbGll",
            "ZF9iaWRzGAggAygLMigudDRwcm90by52MS5tYXJrZXQuTWFya2V0RGVwdGgu",
            "RGVwdGhMaW5lEkAKDmltcGxpZWRfb2ZmZXJzGAkgAygLMigudDRwcm90by52",
            "MS5tYXJrZXQuTWFya2V0RGVwdGguRGVwdGhMaW5lEisKBG1vZGUYCiABKA4y",
            "HS50NHByb3RvLnYxLmNvbW1vbi5NYXJrZXRNb2RlEi4KBWZsYWdzGAsgASgO",
            "Mh8udDRwcm90by52MS5jb21tb24uTWFya2V0RmxhZ3MyEjwKCnRyYWRlX2Rh",
            "dGEYDCABKAsyKC50NHByb3RvLnYxLm1hcmtldC5NYXJrZXREZXB0aC5UcmFk",
            "ZURhdGEaWAoJRGVwdGhMaW5lEicKBXByaWNlGAEgASgLMhgudDRwcm90by52",
            "MS5jb21tb24uUHJpY2USDgoGdm9sdW1lGAIgASgFEhIKCm51bV9vcmRlcnMY",
            "AyABKAUapgMKCVRyYWRlRGF0YRIbChN0b3RhbF90cmFkZWRfdm9sdW1lGAEg",
            "ASgFEhkKEXRvdGFsX3RyYWRlX2NvdW50GAIgASgFEjIKEGxhc3RfdHJhZGVf",
            "cHJpY2UYAyABKAsyGC50NHByb3RvLnYxLmNvbW1vbi5QcmljZRIZChFsYXN0",
            "X3RyYWRlX3ZvbHVtZRgEIAEoBRIfChdsYXN0X3RyYWRlX3RvdGFsX3ZvbHVt",
            "ZRgFIAEoBRI2ChRsYXN0X3RyYWRlX3NwZF9wcmljZRgGIAEoCzIYLnQ0cHJv",
            "dG8udjEuY29tbW9uLlByaWNlEh0KFWxhc3RfdHJhZGVfc3BkX3ZvbHVtZRgH",
            "IAEoBRIjChtsYXN0X3RyYWRlX3NwZF90b3RhbF92b2x1bWUYCCABKAUSFQoN",
            "ZHVlX3RvX3NwcmVhZBgJIAEoCBI0Cg9hdF9iaWRfb3Jfb2ZmZXIYCiABKA4y",
            "Gy50NHByb3RvLnYxLmNvbW1vbi5CaWRPZmZlchIoCgR0aW1lGAsgASgLMhou",
            "Z29vZ2xlLnByb3RvYnVmLlRpbWVzdGFtcCL4AgoQTWFya2V0RGVwdGhUcmFk",
            "ZRIRCgltYXJrZXRfaWQYASABKAkSKAoEdGltZRgCIAEoCzIaLmdvb2dsZS5w",
            "cm90b2J1Zi5UaW1lc3RhbXASGwoTdG90YWxfdHJhZGVkX3ZvbHVtZRgDIAEo",
            "BRIZChFsYXN0X3RyYWRlX3ZvbHVtZRgEIAEoBRIVCg1kdWVfdG9fc3ByZWFk",
            "GAUgASgIEjQKD2F0X2JpZF9vcl9vZmZlchgGIAEoDjIbLnQ0cHJvdG8udjEu",
            "Y29tbW9uLkJpZE9mZmVyEg8KB2RlbGF5ZWQYByABKAgSFQoNb3JkZXJfdm9s",
            "dW1lcxgIIAMoBRIZChF0b3RhbF90cmFkZV9jb3VudBgJIAEoBRIyChBsYXN0",
            "X3RyYWRlX3ByaWNlGAogASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2US",
            "KwoEbW9kZRgLIAEoDjIdLnQ0cHJvdG8udjEuY29tbW9uLk1hcmtldE1vZGUi",
            "+gEKDU1hcmtldEhpZ2hMb3cSEQoJbWFya2V0X2lkGAEgASgJEiwKCm9wZW5f",
            "cHJpY2UYAiABKAsyGC50NHByb3RvLnYxLmNvbW1vbi5QcmljZRIsCgpoaWdo",
            "X3ByaWNlGAMgASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2USKwoJbG93",
            "X3ByaWNlGAQgASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2USEgoKdHJh",
            "ZGVfZGF0ZRgFIAEoAxIoCgR0aW1lGAYgASgLMhouZ29vZ2xlLnByb3RvYnVm",
            "LlRpbWVzdGFtcBIPCgdkZWxheWVkGAcgASgIIrwBChFNYXJrZXRQcmljZUxp",
            "bWl0cxIRCgltYXJrZXRfaWQYASABKAkSLAoKaGlnaF9wcmljZRgCIAEoCzIY",
            "LnQ0cHJvdG8udjEuY29tbW9uLlByaWNlEisKCWxvd19wcmljZRgDIAEoCzIY",
            "LnQ0cHJvdG8udjEuY29tbW9uLlByaWNlEigKBHRpbWUYBCABKAsyGi5nb29n",
            "bGUucHJvdG9idWYuVGltZXN0YW1wEg8KB2RlbGF5ZWQYBSABKAgi0AcKEE1h",
            "cmtldFNldHRsZW1lbnQSEwoLZXhjaGFuZ2VfaWQYASABKAkSEQoJbWFya2V0",
            "X2lkGAIgASgJEg8KB2RlbGF5ZWQYAyABKAgSMgoQc2V0dGxlbWVudF9wcmlj",
            "ZRgEIAEoCzIYLnQ0cHJvdG8udjEuY29tbW9uLlByaWNlEjMKD3NldHRsZW1l",
            "bnRfdGltZRgFIAEoCzIaLmdvb2dsZS5wcm90b2J1Zi5UaW1lc3RhbXASOQoV",
            "c2V0dGxlbWVudF90cmFkZV9kYXRlGAYgASgLMhouZ29vZ2xlLnByb3RvYnVm",
            "LlRpbWVzdGFtcBIdChVzZXR0bGVtZW50X2hlbGRfcHJpY2UYByABKAkSOAoU",
            "c2V0dGxlbWVudF9oZWxkX3RpbWUYCCABKAsyGi5nb29nbGUucHJvdG9idWYu",
            "VGltZXN0YW1wEj4KGnNldHRsZW1lbnRfaGVsZF90cmFkZV9kYXRlGAkgASgL",
            "MhouZ29vZ2xlLnByb3RvYnVmLlRpbWVzdGFtcBIvCg1pbXBsaWVkX3ByaWNl",
            "GAogASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2USNAoSaW1wbGllZF9o",
            "ZWxkX3ByaWNlGAsgASgLMhgudDRwcm90by52MS5jb21tb24uUHJpY2USMAoM",
            "aW1wbGllZF90aW1lGAwgASgLMhouZ29vZ2xlLnByb3RvYnVmLlRpbWVzdGFt",
            "cBIVCg1vcGVuX2ludGVyZXN0GA0gASgFEjYKEm9wZW5faW50ZXJlc3RfdGlt",
            "ZRgOIAEoCzIaLmdvb2dsZS5wcm90b2J1Zi5UaW1lc3RhbXASPAoYb3Blbl9p",
            "bnRlcmVzdF90cmFkZV9kYXRlGA8gASgLMhouZ29vZ2xlLnByb3RvYnVmLlRp",
            "bWVzdGFtcBIWCg5jbGVhcmVkX3ZvbHVtZRgQIAEoBRI3ChNjbGVhcmVkX3Zv",
            "bHVtZV90aW1lGBEgASgLMhouZ29vZ2xlLnByb3RvYnVmLlRpbWVzdGFtcBI9",
            "ChljbGVhcmVkX3ZvbHVtZV90cmFkZV9kYXRlGBIgASgLMhouZ29vZ2xlLnBy",
            "b3RvYnVmLlRpbWVzdGFtcBIsCgp2d2FwX3ByaWNlGBMgASgLMhgudDRwcm90",
            "by52MS5jb21tb24uUHJpY2USLQoJdndhcF90aW1lGBQgASgLMhouZ29vZ2xl",
            "LnByb3RvYnVmLlRpbWVzdGFtcBIzCg92d2FwX3RyYWRlX2RhdGUYFSABKAsy",
            "Gi5nb29nbGUucHJvdG9idWYuVGltZXN0YW1wIuECChVNYXJrZXRTbmFwc2hv",
            "dE1lc3NhZ2USNgoMbWFya2V0X2RlcHRoGAMgASgLMh4udDRwcm90by52MS5t",
            "YXJrZXQuTWFya2V0RGVwdGhIABJBChJtYXJrZXRfZGVwdGhfdHJhZGUYBCAB",
            "KAsyIy50NHByb3RvLnYxLm1hcmtldC5NYXJrZXREZXB0aFRyYWRlSAASOwoP",
            "bWFya2V0X2hpZ2hfbG93GAUgASgLMiAudDRwcm90by52MS5tYXJrZXQuTWFy",
            "a2V0SGlnaExvd0gAEkMKE21hcmtldF9wcmljZV9saW1pdHMYBiABKAsyJC50",
            "NHByb3RvLnYxLm1hcmtldC5NYXJrZXRQcmljZUxpbWl0c0gAEkAKEW1hcmtl",
            "dF9zZXR0bGVtZW50GAcgASgLMiMudDRwcm90by52MS5tYXJrZXQuTWFya2V0",
            "U2V0dGxlbWVudEgAQgkKB3BheWxvYWQiuAEKDk1hcmtldFNuYXBzaG90EhEK",
            "CW1hcmtldF9pZBgBIAEoCRIrCgRtb2RlGAIgASgOMh0udDRwcm90by52MS5j",
            "b21tb24uTWFya2V0TW9kZRIZChFkdWVfdG9fY29ubmVjdGlvbhgDIAEoCBIP",
            "CgdkZWxheWVkGAQgASgIEjoKCG1lc3NhZ2VzGAUgAygLMigudDRwcm90by52",
            "MS5tYXJrZXQuTWFya2V0U25hcHNob3RNZXNzYWdlIu8CChVNYXJrZXRCeU9y",
            "ZGVyU25hcHNob3QSEQoJbWFya2V0X2lkGAEgASgJEigKBHRpbWUYAiABKAsy",
            "Gi5nb29nbGUucHJvdG9idWYuVGltZXN0YW1wEisKBG1vZGUYAyABKA4yHS50",
            "NHByb3RvLnYxLmNvbW1vbi5NYXJrZXRNb2RlEhUKDWxhc3Rfc2VxdWVuY2UY",
            "BCABKAQSPgoGb3JkZXJzGAUgAygLMi4udDRwcm90by52MS5tYXJrZXQuTWFy",
            "a2V0QnlPcmRlclNuYXBzaG90Lk9yZGVyGpQBCgVPcmRlchIQCghvcmRlcl9p",
            "ZBgBIAEoBBIuCgliaWRfb2ZmZXIYAiABKA4yGy50NHByb3RvLnYxLmNvbW1v",
            "bi5CaWRPZmZlchInCgVwcmljZRgDIAEoCzIYLnQ0cHJvdG8udjEuY29tbW9u",
            "LlByaWNlEg4KBnZvbHVtZRgEIAEoBRIQCghwcmlvcml0eRgFIAEoBCKNBAoT",
            "TWFya2V0QnlPcmRlclVwZGF0ZRIRCgltYXJrZXRfaWQYASABKAkSKAoEdGlt",
            "ZRgCIAEoCzIaLmdvb2dsZS5wcm90b2J1Zi5UaW1lc3RhbXASKwoEbW9kZRgD",
            "IAEoDjIdLnQ0cHJvdG8udjEuY29tbW9uLk1hcmtldE1vZGUSEAoIc2VxdWVu",
            "Y2UYBCABKAQSPgoHdXBkYXRlcxgFIAMoCzItLnQ0cHJvdG8udjEubWFya2V0",
            "Lk1hcmtldEJ5T3JkZXJVcGRhdGUuVXBkYXRlGt0BCgZVcGRhdGUSRgoLdXBk",
            "YXRlX3R5cGUYASABKA4yMS50NHByb3RvLnYxLm1hcmtldC5NYXJrZXRCeU9y",
            "ZGVyVXBkYXRlLlVwZGF0ZVR5cGUSEAoIb3JkZXJfaWQYAiABKAQSLgoJYmlk",
            "X29mZmVyGAMgASgOMhsudDRwcm90by52MS5jb21tb24uQmlkT2ZmZXISJwoF",
            "cHJpY2UYBCABKAsyGC50NHByb3RvLnYxLmNvbW1vbi5QcmljZRIOCgZ2b2x1",
            "bWUYBSABKAUSEAoIcHJpb3JpdHkYBiABKAQiWgoKVXBkYXRlVHlwZRIdChlV",
            "UERBVEVfVFlQRV9BRERfT1JfVVBEQVRFEAASFgoSVVBEQVRFX1RZUEVfREVM",
            "RVRFEAESFQoRVVBEQVRFX1RZUEVfQ0xFQVIQAmIGcHJvdG8z"));
      // The dependency array has to cover the files the decoded descriptor imports, and
      // FromGeneratedCode fails when they do not match. The outer GeneratedClrTypeInfo passes null
      // for file-level enums and extensions and then one entry per message, fourteen in all,
      // matched by position to the messages in the descriptor. Inside each entry the property
      // names are bound to fields by index. For example, "ExchangeId", "ContractId", "MarketId",
      // "Buffer", "DepthLevels" become the first to fifth fields of MarketDepthSubscribe, so
      // reordering names alone would attach accessors to the wrong fields. MarketDetails also
      // lists MinCabPrice and StrikePrice as oneof names, and MarketSnapshotMessage lists Payload.
      // That oneof groups the MarketDepth, MarketDepthTrade, MarketHighLow, MarketPriceLimits and
      // MarketSettlement properties. Nested types follow the same positional rule: MarketDepth
      // gives DepthLine and then TradeData, and MarketByOrderUpdate passes UpdateType in its enum
      // slot and Update as its nested message.
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::Google.Protobuf.WellKnownTypes.TimestampReflection.Descriptor, global::T4Proto.V1.Common.EnumsReflection.Descriptor, global::T4Proto.V1.Common.PriceReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepthSubscribe), global::T4Proto.V1.Market.MarketDepthSubscribe.Parser, new[]{ "ExchangeId", "ContractId", "MarketId", "Buffer", "DepthLevels" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepthSubscribeReject), global::T4Proto.V1.Market.MarketDepthSubscribeReject.Parser, new[]{ "MarketId", "Time", "Mode" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSubscribe), global::T4Proto.V1.Market.MarketByOrderSubscribe.Parser, new[]{ "ExchangeId", "ContractId", "MarketId", "Subscribe" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSubscribeReject), global::T4Proto.V1.Market.MarketByOrderSubscribeReject.Parser, new[]{ "MarketId", "Time", "Mode" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDetails), global::T4Proto.V1.Market.MarketDetails.Parser, new[]{ "MarketId", "ExchangeId", "ContractId", "ExpiryDate", "ContractType", "Decimals", "PointValue", "MinPriceIncrement", "OrderTypes", "ActivationDate", "LastTradingDate", "LastClientUpdateTime", "DelistDate", "ExchangeDelistDate", "MarketRef", "Group", "Legs", "Details", "StrategyType", "PriceCode", "RealDecimals", "DisplayDecimals", "ClearingDecimals", "MinCabPrice", "StrikePrice", "VolumeIncrement", "StrategyRatio", "Disabled", "UnderlyingMarketId", "Vtt", "MaintIntraMargin", "MaintMargin", "MaintVolScan" }, new[]{ "MinCabPrice", "StrikePrice" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDetails.Types.LegItem), global::T4Proto.V1.Market.MarketDetails.Types.LegItem.Parser, new[]{ "MarketId", "Group", "Volume", "Delta", "Price" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepth), global::T4Proto.V1.Market.MarketDepth.Parser, new[]{ "MarketId", "DepthLevels", "DepthBuffer", "Time", "Delayed", "Bids", "Offers", "ImpliedBids", "ImpliedOffers", "Mode", "Flags", "TradeData" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepth.Types.DepthLine), global::T4Proto.V1.Market.MarketDepth.Types.DepthLine.Parser, new[]{ "Price", "Volume", "NumOrders" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepth.Types.TradeData), global::T4Proto.V1.Market.MarketDepth.Types.TradeData.Parser, new[]{ "TotalTradedVolume", "TotalTradeCount", "LastTradePrice", "LastTradeVolume", "LastTradeTotalVolume", "LastTradeSpdPrice", "LastTradeSpdVolume", "LastTradeSpdTotalVolume", "DueToSpread", "AtBidOrOffer", "Time" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketDepthTrade), global::T4Proto.V1.Market.MarketDepthTrade.Parser, new[]{ "MarketId", "Time", "TotalTradedVolume", "LastTradeVolume", "DueToSpread", "AtBidOrOffer", "Delayed", "OrderVolumes", "TotalTradeCount", "LastTradePrice", "Mode" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketHighLow), global::T4Proto.V1.Market.MarketHighLow.Parser, new[]{ "MarketId", "OpenPrice", "HighPrice", "LowPrice", "TradeDate", "Time", "Delayed" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketPriceLimits), global::T4Proto.V1.Market.MarketPriceLimits.Parser, new[]{ "MarketId", "HighPrice", "LowPrice", "Time", "Delayed" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketSettlement), global::T4Proto.V1.Market.MarketSettlement.Parser, new[]{ "ExchangeId", "MarketId", "Delayed", "SettlementPrice", "SettlementTime", "SettlementTradeDate", "SettlementHeldPrice", "SettlementHeldTime", "SettlementHeldTradeDate", "ImpliedPrice", "ImpliedHeldPrice", "ImpliedTime", "OpenInterest", "OpenInterestTime", "OpenInterestTradeDate", "ClearedVolume", "ClearedVolumeTime", "ClearedVolumeTradeDate", "VwapPrice", "VwapTime", "VwapTradeDate" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketSnapshotMessage), global::T4Proto.V1.Market.MarketSnapshotMessage.Parser, new[]{ "MarketDepth", "MarketDepthTrade", "MarketHighLow", "MarketPriceLimits", "MarketSettlement" }, new[]{ "Payload" }, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketSnapshot), global::T4Proto.V1.Market.MarketSnapshot.Parser, new[]{ "MarketId", "Mode", "DueToConnection", "Delayed", "Messages" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSnapshot), global::T4Proto.V1.Market.MarketByOrderSnapshot.Parser, new[]{ "MarketId", "Time", "Mode", "LastSequence", "Orders" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderSnapshot.Types.Order), global::T4Proto.V1.Market.MarketByOrderSnapshot.Types.Order.Parser, new[]{ "OrderId", "BidOffer", "Price", "Volume", "Priority" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderUpdate), global::T4Proto.V1.Market.MarketByOrderUpdate.Parser, new[]{ "MarketId", "Time", "Mode", "Sequence", "Updates" }, null, new[]{ typeof(global::T4Proto.V1.Market.MarketByOrderUpdate.Types.UpdateType) }, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::T4Proto.V1.Market.MarketByOrderUpdate.Types.Update), global::T4Proto.V1.Market.MarketByOrderUpdate.Types.Update.Parser, new[]{ "UpdateType", "OrderId", "BidOffer", "Price", "Volume", "Priority" }, null, null, null, null)})
          }));
    }
    #endregion

  }
}

#endregion Designer generated code
