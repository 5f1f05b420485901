#pragma warning disable 1591, 0612, 3021, 8981
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;

namespace ELROREX.CyroVan.Protocol {

  /// <summary>Holder for reflection information generated from ProtoServerOrder.proto</summary>
  public static class ProtoServerOrderReflection {
    #region Descriptor
    public static pbr::FileDescriptor Descriptor { get { return descriptor; } }
    private static pbr::FileDescriptor descriptor;

    static ProtoServerOrderReflection() {
      byte[] descriptorData = global::System.Convert.FromBase64String(
          string.Concat(
            "ChZQcm90b1NlcnZlck9yZGVyLnByb3RvGhlnb29nbGUvcHJvdG9idWYvYW55",
            "LnByb3RvGh5nb29nbGUvcHJvdG9idWYvd3JhcHBlcnMucHJvdG8iqwEKEFBy",
            "b3RvU2VydmVyT3JkZXISDQoFT3JkZXIYASABKAUSKAoCSUQYAiABKAsyHC5n",
            "b29nbGUucHJvdG9idWYuVUludDY0VmFsdWUSJwoJQXJndW1lbnRzGAMgAygL",
            "MhQuZ29vZ2xlLnByb3RvYnVmLkFueRI1Cg9PbmVUaW1lUGFzc3dvcmQYBCAB",
            "KAsyHC5nb29nbGUucHJvdG9idWYuU3RyaW5nVmFsdWVCFaoCEkZQSC5TcGVk",
            "Vi5Qcm90b2NvbGIGcHJvdG8z"));
      descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
          new pbr::FileDescriptor[] { global::Google.Protobuf.WellKnownTypes.AnyReflection.Descriptor, global::Google.Protobuf.WellKnownTypes.WrappersReflection.Descriptor, },
          new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
            new pbr::GeneratedClrTypeInfo(typeof(global::ELROREX.CyroVan.Protocol.ProtoServerOrder), global::ELROREX.CyroVan.Protocol.ProtoServerOrder.Parser, new[]{ "Order", "ID", "Arguments", "OneTimePassword" }, null, null, null, null)
          }));
    }
    #endregion
  }
}

#endregion Designer generated code
