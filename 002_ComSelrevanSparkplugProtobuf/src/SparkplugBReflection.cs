/*
 * Builds a protobuf FileDescriptor from a serialized schema stored as Base64 text and exposes it
 * through a read-only static property. The static constructor joins the text pieces, decodes them
 * to bytes, and hands the bytes to FileDescriptor.FromGeneratedCode along with a tree of
 * GeneratedClrTypeInfo entries. Those entries bind each message in the schema to its CLR type, its
 * parser, its property names and its oneof names. The tree mirrors the nesting of the message
 * types: Payload contains Template (with Parameter and its extension type), DataSet (with
 * DataSetValue and Row), PropertyValue, PropertySet, PropertySetList, MetaData and Metric. The
 * descriptor is written only in the static constructor, so every reader gets the same instance.
 */
#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace Com.Cirruslink.Sparkplug.Protobuf {

  /// <summary>Holder for reflection information generated from SparkplugB.proto</summary>
  public static class SparkplugBReflection {

    #region Descriptor
    /// <summary>File descriptor for SparkplugB.proto</summary>
    public static pbr::FileDescriptor Descriptor {
      // Returns the field filled by the static constructor. The runtime runs that constructor
      // before any static member is used, so callers never see the unset field. If the constructor
      // threw, every access raises TypeInitializationException instead.
      get { return descriptor; }
    }
    /// <summary>
    /// Written exactly once, in the static constructor below, and never reassigned.
    /// </summary>
    private static pbr::FileDescriptor descriptor;

    /// <summary>
    /// The runtime runs this constructor once per application domain and guards it against
    /// concurrent first use. A failure here, such as malformed Base64 or a descriptor the library
    /// rejects, leaves the type unusable for the life of the process.
    /// </summary>
    static SparkplugBReflection() {
      // The pieces are concatenated before decoding, so they are decoded as one Base64 string.
      // Convert.FromBase64String throws FormatException if the joined text has an invalid
      // character or an invalid length. The bytes are an encoded schema description, and
      // FromGeneratedCode parses them below.
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "ChBTcGFya3BsdWdCLnByb3RvEiFjb20uY2lycnVzbGluay5zcGFya3BsdWcu",
            "cHJvdG9idWYi9hYKB1BheWxvYWQSEQoJdGltZXN0YW1wGAEgASgEEkIKB21l",
            "dHJpY3MYAiADKAsyMS5jb20uY2lycnVzbGluay5zcGFya3BsdWcucHJvdG9i",
            "dWYuUGF5bG9hZC5NZXRyaWMSCwoDc2VxGAMgASgEEgwKBHV1aWQYBCABKAkS",
            "DAoEYm9keRgFIAEoDBq+BAoIVGVtcGxhdGUSDwoHdmVyc2lvbhgBIAEoCRJC",
            "CgdtZXRyaWNzGAIgAygLMjEuY29tLmNpcnJ1c2xpbmsuc3BhcmtwbHVnLnBy",
            "b3RvYnVmLlBheWxvYWQuTWV0cmljElEKCnBhcmFtZXRlcnMYAyADKAsyPS5j",
            "b20uY2lycnVzbGluay5zcGFya3BsdWcucHJvdG9idWYuUGF5bG9hZC5UZW1w",
            "bGF0ZS5QYXJhbWV0ZXISFAoMdGVtcGxhdGVfcmVmGAQgASgJEhUKDWlzX2Rl",
            "ZmluaXRpb24YBSABKAga0gIKCVBhcmFtZXRlchIMCgRuYW1lGAEgASgJEgwK",
            "BHR5cGUYAiABKA0SEwoJaW50X3ZhbHVlGAMgASgNSAASFAoKbG9uZ192YWx1",
            "ZRgEIAEoBEgAEhUKC2Zsb2F0X3ZhbHVlGAUgASgCSAASFgoMZG91YmxlX3Zh",
            "bHVlGAYgASgBSAASFwoNYm9vbGVhbl92YWx1ZRgHIAEoCEgAEhYKDHN0cmlu",
            "Z192YWx1ZRgIIAEoCUgAEnAKD2V4dGVuc2lvbl92YWx1ZRgJIAEoCzJVLmNv",
            "bS5jaXJydXNsaW5rLnNwYXJrcGx1Zy5wcm90b2J1Zi5QYXlsb2FkLlRlbXBs",
            "YXRlLlBhcmFtZXRlci5QYXJhbWV0ZXJWYWx1ZUV4dGVuc2lvbkgAGiMKF1Bh",
            "cmFtZXRlclZhbHVlRXh0ZW5zaW9uKggIARCAgICAAkIHCgV2YWx1ZSoICAYQ",
            "gICAgAIarwQKB0RhdGFTZXQSFgoObnVtX29mX2NvbHVtbnMYASABKAQSDwoH",
            "Y29sdW1ucxgCIAMoCRINCgV0eXBlcxgDIAMoDRJECgRyb3dzGAQgAygLMjYu",
            "Y29tLmNpcnJ1c2xpbmsuc3BhcmtwbHVnLnByb3RvYnVmLlBheWxvYWQuRGF0",
            "YVNldC5Sb3catwIKDERhdGFTZXRWYWx1ZRITCglpbnRfdmFsdWUYASABKA1I",
            "ABIUCgpsb25nX3ZhbHVlGAIgASgESAASFQoLZmxvYXRfdmFsdWUYAyABKAJI",
            "ABIWCgxkb3VibGVfdmFsdWUYBCABKAFIABIXCg1ib29sZWFuX3ZhbHVlGAUg",
            "ASgISAASFgoMc3RyaW5nX3ZhbHVlGAYgASgJSAAScAoPZXh0ZW5zaW9uX3Zh",
            "bHVlGAcgASgLMlUuY29tLmNpcnJ1c2xpbmsuc3BhcmtwbHVnLnByb3RvYnVm",
            "LlBheWxvYWQuRGF0YVNldC5EYXRhU2V0VmFsdWUuRGF0YVNldFZhbHVlRXh0",
            "ZW5zaW9uSAAaIQoVRGF0YVNldFZhbHVlRXh0ZW5zaW9uKggIARCAgICAAkIH",
            "CgV2YWx1ZRpiCgNSb3cSUQoIZWxlbWVudHMYASADKAsyPy5jb20uY2lycnVz",
            "bGluay5zcGFya3BsdWcucHJvdG9idWYuUGF5bG9hZC5EYXRhU2V0LkRhdGFT",
            "ZXRWYWx1ZSoICAIQgICAgAIqCAgFEICAgIACGoEECg1Qcm9wZXJ0eVZhbHVl",
            "EgwKBHR5cGUYASABKA0SDwoHaXNfbnVsbBgCIAEoCBITCglpbnRfdmFsdWUY",
            "AyABKA1IABIUCgpsb25nX3ZhbHVlGAQgASgESAASFQoLZmxvYXRfdmFsdWUY",
            "BSABKAJIABIWCgxkb3VibGVfdmFsdWUYBiABKAFIABIXCg1ib29sZWFuX3Zh",
            "bHVlGAcgASgISAASFgoMc3RyaW5nX3ZhbHVlGAggASgJSAASUwoRcHJvcGVy",
            "dHlzZXRfdmFsdWUYCSABKAsyNi5jb20uY2lycnVzbGluay5zcGFya3BsdWcu",
            "cHJvdG9idWYuUGF5bG9hZC5Qcm9wZXJ0eVNldEgAElgKEnByb3BlcnR5c2V0",
            "c192YWx1ZRgKIAEoCzI6LmNvbS5jaXJydXNsaW5rLnNwYXJrcGx1Zy5wcm90",
            "b2J1Zi5QYXlsb2FkLlByb3BlcnR5U2V0TGlzdEgAEmoKD2V4dGVuc2lvbl92",
            "YWx1ZRgLIAEoCzJPLmNvbS5jaXJydXNsaW5rLnNwYXJrcGx1Zy5wcm90b2J1",
            "Zi5QYXlsb2FkLlByb3BlcnR5VmFsdWUuUHJvcGVydHlWYWx1ZUV4dGVuc2lv",
            "bkgAGiIKFlByb3BlcnR5VmFsdWVFeHRlbnNpb24qCAgBEICAgIACQgcKBXZh",
            "bHVlGm8KC1Byb3BlcnR5U2V0EgwKBGtleXMYASADKAkSSAoGdmFsdWVzGAIg",
            "AygLMjguY29tLmNpcnJ1c2xpbmsuc3BhcmtwbHVnLnByb3RvYnVmLlBheWxv",
            "YWQuUHJvcGVydHlWYWx1ZSoICAMQgICAgAIaaAoPUHJvcGVydHlTZXRMaXN0",
            "EksKC3Byb3BlcnR5c2V0GAEgAygLMjYuY29tLmNpcnJ1c2xpbmsuc3Bhcmtw",
            "bHVnLnByb3RvYnVmLlBheWxvYWQuUHJvcGVydHlTZXQqCAgCEICAgIACGqQB",
            "CghNZXRhRGF0YRIVCg1pc19tdWx0aV9wYXJ0GAEgASgIEhQKDGNvbnRlbnRf",
            "dHlwZRgCIAEoCRIMCgRzaXplGAMgASgEEgsKA3NlcRgEIAEoBBIRCglmaWxl",
            "X25hbWUYBSABKAkSEQoJZmlsZV90eXBlGAYgASgJEgsKA21kNRgHIAEoCRIT",
            "CgtkZXNjcmlwdGlvbhgIIAEoCSoICAkQgICAgAIa5wUKBk1ldHJpYxIMCgRu",
            "YW1lGAEgASgJEg0KBWFsaWFzGAIgASgEEhEKCXRpbWVzdGFtcBgDIAEoBBIQ",
            "CghkYXRhdHlwZRgEIAEoDRIVCg1pc19oaXN0b3JpY2FsGAUgASgIEhQKDGlz",
            "X3RyYW5zaWVudBgGIAEoCBIPCgdpc19udWxsGAcgASgIEkUKCG1ldGFkYXRh",
            "GAggASgLMjMuY29tLmNpcnJ1c2xpbmsuc3BhcmtwbHVnLnByb3RvYnVmLlBh",
            "eWxvYWQuTWV0YURhdGESSgoKcHJvcGVydGllcxgJIAEoCzI2LmNvbS5jaXJy",
            "dXNsaW5rLnNwYXJrcGx1Zy5wcm90b2J1Zi5QYXlsb2FkLlByb3BlcnR5U2V0",
            "EhMKCWludF92YWx1ZRgKIAEoDUgAEhQKCmxvbmdfdmFsdWUYCyABKARIABIV",
            "CgtmbG9hdF92YWx1ZRgMIAEoAkgAEhYKDGRvdWJsZV92YWx1ZRgNIAEoAUgA",
            "EhcKDWJvb2xlYW5fdmFsdWUYDiABKAhIABIWCgxzdHJpbmdfdmFsdWUYDyAB",
            "KAlIABIVCgtieXRlc192YWx1ZRgQIAEoDEgAEksKDWRhdGFzZXRfdmFsdWUY",
            "ESABKAsyMi5jb20uY2lycnVzbGluay5zcGFya3BsdWcucHJvdG9idWYuUGF5",
            "bG9hZC5EYXRhU2V0SAASTQoOdGVtcGxhdGVfdmFsdWUYEiABKAsyMy5jb20u",
            "Y2lycnVzbGluay5zcGFya3BsdWcucHJvdG9idWYuUGF5bG9hZC5UZW1wbGF0",
            "ZUgAEmEKD2V4dGVuc2lvbl92YWx1ZRgTIAEoCzJGLmNvbS5jaXJydXNsaW5r",
            "LnNwYXJrcGx1Zy5wcm90b2J1Zi5QYXlsb2FkLk1ldHJpYy5NZXRyaWNWYWx1",
            "ZUV4dGVuc2lvbkgAGiAKFE1ldHJpY1ZhbHVlRXh0ZW5zaW9uKggIARCAgICA",
            "AkIHCgV2YWx1ZSoICAYQgICAgAJCNAohY29tLmNpcnJ1c2xpbmsuc3Bhcmtw",
            "bHVnLnByb3RvYnVmQg9TcGFya3BsdWdCUHJvdG8="));
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Parser, new[]{ "Timestamp", "Metrics", "Seq", "Uuid", "Body" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Template), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Template.Parser, new[]{ "Version", "Metrics", "Parameters", "TemplateRef", "IsDefinition" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Template.Types.Parameter), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Template.Types.Parameter.Parser, new[]{ "Name", "Type", "IntValue", "LongValue", "FloatValue", "DoubleValue", "BooleanValue", "StringValue", "ExtensionValue" }, new[]{ "Value" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Template.Types.Parameter.Types.ParameterValueExtension), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Template.Types.Parameter.Types.ParameterValueExtension.Parser, null, null, null, null, null)})}),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Parser, new[]{ "NumOfColumns", "Columns", "Types_", "Rows" }, null, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Types.DataSetValue), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Types.DataSetValue.Parser, new[]{ "IntValue", "LongValue", "FloatValue", "DoubleValue", "BooleanValue", "StringValue", "ExtensionValue" }, new[]{ "Value" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Types.DataSetValue.Types.DataSetValueExtension), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Types.DataSetValue.Types.DataSetValueExtension.Parser, null, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Types.Row), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.DataSet.Types.Row.Parser, new[]{ "Elements" }, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertyValue), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertyValue.Parser, new[]{ "Type", "IsNull", "IntValue", "LongValue", "FloatValue", "DoubleValue", "BooleanValue", "StringValue", "PropertysetValue", "PropertysetsValue", "ExtensionValue" }, new[]{ "Value" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertyValue.Types.PropertyValueExtension), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertyValue.Types.PropertyValueExtension.Parser, null, null, null, null, null)}),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertySet), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertySet.Parser, new[]{ "Keys", "Values" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertySetList), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.PropertySetList.Parser, new[]{ "Propertyset" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.MetaData), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.MetaData.Parser, new[]{ "IsMultiPart", "ContentType", "Size", "Seq", "FileName", "FileType", "Md5", "Description" }, null, null, null, null),
            new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.Parser, new[]{ "Name", "Alias", "Timestamp", "Datatype", "IsHistorical", "IsTransient", "IsNull", "Metadata", "Properties", "IntValue", "LongValue", "FloatValue", "DoubleValue", "BooleanValue", "StringValue", "BytesValue", "DatasetValue", "TemplateValue", "ExtensionValue" }, new[]{ "Value" }, null, null, new pbr::GeneratedClrTypeInfo[] { new pbr::GeneratedClrTypeInfo(typeof(global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.Types.MetricValueExtension), global::Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric.Types.MetricValueExtension.Parser, null, null, null, null, null)})
          })}));
    }
    #endregion

  }
}

#endregion Designer generated code
