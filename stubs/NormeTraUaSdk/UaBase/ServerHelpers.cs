// Stand-in for more of the OPC UA SDK base's helpers that the server (part 010) calls: the type
// table interface, data type checks and default values (TypeUtils), attribute rules (Attributes),
// distinguished names and stores (SecurityUtils), trace shortcuts (Utils) and array type infos.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace NormeTra.UaBase
{
    /// <summary>The type hierarchy of the address space (a server's TypeManager).</summary>
    public interface ITypeTable
    {
        bool IsTypeOf(NodeId subTypeId, NodeId superTypeId);
        bool IsTypeOf(ExpandedNodeId subTypeId, ExpandedNodeId superTypeId);
        NodeId FindSuperType(NodeId typeId);
        bool IsKnown(NodeId typeId);
    }

    public static partial class TypeUtils
    {
        /// <summary>The built-in type a data type is encoded as: its own for the 25 built-in types, else that of the nearest built-in super type.</summary>
        public static BuiltInType GetBuiltInType(NodeId dataTypeId, ITypeTable typeTable = null)
        {
            var id = dataTypeId;
            for (int depth = 0; id != null && depth < 64; depth++)
            {
                if (id.NamespaceIndex == 0 && id.Identifier is uint n)
                {
                    if (n >= 1 && n <= 25) return (BuiltInType)n;
                    if (n == 29) return BuiltInType.Int32;
                    if (n == 26 || n == 27 || n == 28) return BuiltInType.Variant;
                }
                id = typeTable?.FindSuperType(id);
            }
            return BuiltInType.Null;
        }

        public static NodeId GetDataTypeId(TypeInfo typeInfo)
            => typeInfo == null || typeInfo.BuiltInType == BuiltInType.Null ? NodeId.Null : new NodeId((uint)typeInfo.BuiltInType);

        public static bool IsNumericType(BuiltInType type) => type >= BuiltInType.SByte && type <= BuiltInType.Double;

        /// <summary>Built-in types whose values are .NET value types (numbers, Boolean, DateTime, Guid, StatusCode).</summary>
        public static bool IsValueType(BuiltInType type) => (type >= BuiltInType.Boolean && type <= BuiltInType.DateTime) || type == BuiltInType.Guid || type == BuiltInType.StatusCode;

        public static object GetDefaultValue(BuiltInType type)
        {
            switch (type)
            {
                case BuiltInType.Boolean: return false;
                case BuiltInType.SByte: return (sbyte)0;
                case BuiltInType.Byte: return (byte)0;
                case BuiltInType.Int16: return (short)0;
                case BuiltInType.UInt16: return (ushort)0;
                case BuiltInType.Int32: return 0;
                case BuiltInType.UInt32: return 0u;
                case BuiltInType.Int64: return 0L;
                case BuiltInType.UInt64: return 0UL;
                case BuiltInType.Float: return 0f;
                case BuiltInType.Double: return 0d;
                case BuiltInType.DateTime: return DateTime.MinValue;
                case BuiltInType.Guid: return Guid.Empty;
                case BuiltInType.StatusCode: return new StatusCode(StatusCodes.Good);
                case BuiltInType.NodeId: return NodeId.Null;
                case BuiltInType.QualifiedName: return QualifiedName.Null;
                default: return null;
            }
        }

        /// <summary>The default of the data type: an empty array for array ranks, else the built-in type's default.</summary>
        /// <summary>The default value of a data type and value rank, as a variant.</summary>
        public static Variant GetDefaultValue(NodeId dataTypeId, int valueRank) => new Variant(GetDefaultValue(dataTypeId, valueRank, null));

        public static object GetDefaultValue(NodeId dataTypeId, int valueRank, ITypeTable typeTable)
        {
            var builtIn = GetBuiltInType(dataTypeId, typeTable);
            if (valueRank >= 0)
            {
                var scalar = GetDefaultValue(builtIn);
                return Array.CreateInstance(scalar?.GetType() ?? typeof(object), 0);
            }
            return GetDefaultValue(builtIn);
        }

        /// <summary>Value equality: Equals, arrays and lists element by element, other objects property by property.</summary>
        public static bool IsEqual(object a, object b)
        {
            if (ReferenceEquals(a, b)) return true;
            if (a == null || b == null) return false;
            if (a is string || a.GetType().IsPrimitive || a is DateTime || a is Guid) return a.Equals(b);
            if (a is IEnumerable ea && b is IEnumerable eb && !(a is string))
            {
                var la = ea.Cast<object>().ToList(); var lb = eb.Cast<object>().ToList();
                return la.Count == lb.Count && la.Zip(lb, IsEqual).All(x => x);
            }
            if (a.GetType() != b.GetType()) return false;
            var equals = a.GetType().GetMethod("Equals", new[] { typeof(object) });
            if (equals != null && equals.DeclaringType != typeof(object)) return a.Equals(b);
            foreach (var p in a.GetType().GetProperties(BindingFlags.Public | BindingFlags.Instance).Where(p => p.CanRead && p.GetIndexParameters().Length == 0))
            {
                if (!IsEqual(p.GetValue(a), p.GetValue(b))) return false;
            }
            return true;
        }

        /// <summary>Whether the array dimensions fit the value rank (none, or one a dimension).</summary>
        public static bool ValidateArrayDimensions(int valueRank, uint[] arrayDimensions)
        {
            if (arrayDimensions == null || arrayDimensions.Length == 0) return true;
            if (valueRank == ValueRanks.Scalar) return false;
            return valueRank <= 0 || arrayDimensions.Length == valueRank;
        }

        /// <summary>The value's type info where it can stand for the data type and rank given; null where it cannot.</summary>
        public static TypeInfo IsInstanceOfDataType(object value, NodeId expectedDataTypeId, int expectedValueRank, NamespaceTable namespaceUris, ITypeTable typeTable)
            => IsInstanceOfDataType(value is Variant v ? v : new Variant(value), expectedDataTypeId, expectedValueRank, namespaceUris, typeTable);

        public static TypeInfo IsInstanceOfDataType(Variant value, NodeId expectedDataTypeId, int expectedValueRank, NamespaceTable namespaceUris, ITypeTable typeTable)
        {
            var info = value.TypeInfo;
            if (value.Value == null) return info;
            bool isArray = value.Value is Array && !(value.Value is byte[]);
            if (expectedValueRank == ValueRanks.Scalar && isArray) return null;
            if (expectedValueRank >= 1 && !isArray) return null;
            var expected = GetBuiltInType(expectedDataTypeId, typeTable);
            // GetBuiltInType turns Number, Integer and UInteger (ids 26 to 28) into Variant, so in
            // this stub those data types accept any value, a String included. OPC UA's type rules
            // admit only numeric values of the matching kind there.
            if (expected == BuiltInType.Null || expected == BuiltInType.Variant) return info;
            var actual = info.BuiltInType;
            if (actual == expected) return info;
            if (expected == BuiltInType.ExtensionObject && actual == BuiltInType.ExtensionObject) return info;
            if (expected == BuiltInType.ByteString && actual == BuiltInType.ByteString) return info;
            return null;
        }
    }

    public static partial class Attributes
    {
        /// <summary>Whether the attribute id is one of the standard attributes.</summary>
        public static bool IsValid(uint attributeId) => attributeId >= NodeId && attributeId <= AccessLevelEx;

        /// <summary>Whether nodes of the class have the attribute.</summary>
        public static bool IsValid(NodeClass nodeClass, uint attributeId)
        {
            switch (attributeId)
            {
                case NodeId: case NodeClass: case BrowseName: case DisplayName: case Description: case WriteMask: case UserWriteMask:
                case RolePermissions: case UserRolePermissions: case AccessRestrictions: return true;
                case Value: return nodeClass == UaBase.NodeClass.Variable || nodeClass == UaBase.NodeClass.VariableType;
                case DataType: case ValueRank: case ArrayDimensions: return nodeClass == UaBase.NodeClass.Variable || nodeClass == UaBase.NodeClass.VariableType;
                case AccessLevel: case UserAccessLevel: case MinimumSamplingInterval: case Historizing: case AccessLevelEx: return nodeClass == UaBase.NodeClass.Variable;
                case Executable: case UserExecutable: return nodeClass == UaBase.NodeClass.Method;
                case IsAbstract: return nodeClass == UaBase.NodeClass.ObjectType || nodeClass == UaBase.NodeClass.VariableType || nodeClass == UaBase.NodeClass.ReferenceType || nodeClass == UaBase.NodeClass.DataType;
                case Symmetric: case InverseName: return nodeClass == UaBase.NodeClass.ReferenceType;
                case ContainsNoLoops: return nodeClass == UaBase.NodeClass.View;
                case EventNotifier: return nodeClass == UaBase.NodeClass.Object || nodeClass == UaBase.NodeClass.View;
                case DataTypeDefinition: return nodeClass == UaBase.NodeClass.DataType;
            }
            return false;
        }

        /// <summary>The WriteMask bit of the attribute (Part 3), 0 for the Value attribute and attributes without one.</summary>
        public static uint GetMask(uint attributeId)
        {
            switch (attributeId)
            {
                case AccessLevel: return 1; case ArrayDimensions: return 2; case BrowseName: return 4; case ContainsNoLoops: return 8;
                case DataType: return 16; case Description: return 32; case DisplayName: return 64; case EventNotifier: return 128;
                case Executable: return 256; case Historizing: return 512; case InverseName: return 1024; case IsAbstract: return 2048;
                case MinimumSamplingInterval: return 4096; case NodeClass: return 8192; case NodeId: return 16384; case Symmetric: return 32768;
                case UserAccessLevel: return 65536; case UserExecutable: return 131072; case UserWriteMask: return 262144; case ValueRank: return 524288;
                case WriteMask: return 1048576; case DataTypeDefinition: return 4194304; case RolePermissions: return 8388608;
                case AccessRestrictions: return 16777216; case AccessLevelEx: return 33554432;
            }
            // The Value attribute also lands here. So this stub has no bit for the value of a
            // VariableType, which Part 3's write mask gives as ValueForVariableType (bit 21,
            // 2097152). IsWriteable then passes the Value attribute whatever the mask holds.
            return 0;
        }

        /// <summary>Whether the write mask lets the attribute be written (the Value attribute is governed by AccessLevel instead).</summary>
        public static bool IsWriteable(uint attributeId, uint writeMask) => attributeId == Value || (writeMask & GetMask(attributeId)) != 0;

        /// <summary>The data type of the attribute's value.</summary>
        public static UaBase.NodeId GetDataType(uint attributeId)
        {
            switch (attributeId)
            {
                case NodeId: case DataType: return DataTypeIds.NodeId;
                case NodeClass: case ValueRank: return DataTypeIds.Int32;
                case BrowseName: return DataTypeIds.QualifiedName;
                case DisplayName: case Description: case InverseName: return DataTypeIds.LocalizedText;
                case WriteMask: case UserWriteMask: case ArrayDimensions: case AccessLevelEx: return DataTypeIds.UInt32;
                case IsAbstract: case Symmetric: case ContainsNoLoops: case Historizing: case Executable: case UserExecutable: return DataTypeIds.Boolean;
                case EventNotifier: case AccessLevel: case UserAccessLevel: return DataTypeIds.Byte;
                case MinimumSamplingInterval: return DataTypeIds.Double;
                case AccessRestrictions: return DataTypeIds.UInt16;
                case RolePermissions: case UserRolePermissions: case DataTypeDefinition: return DataTypeIds.Structure;
            }
            return DataTypeIds.BaseDataType;
        }

        public static int GetValueRank(uint attributeId)
            => attributeId == Value ? ValueRanks.Any : attributeId == ArrayDimensions || attributeId == RolePermissions || attributeId == UserRolePermissions ? ValueRanks.OneDimension : ValueRanks.Scalar;
    }

    public static partial class SecurityUtils
    {
        /// <summary>The store at the path (a directory store).</summary>
        public static ICertificateStore CreateStore(ISecurityProvider securityProvider, string storePath, bool noPrivateKeys = false, bool throwIfNotFound = false)
        {
            if (string.IsNullOrEmpty(storePath)) { if (throwIfNotFound) throw new StatusException(StatusCodes.BadConfigurationError, "No store path."); return null; }
            return new DirectoryCertificateStore(storePath);
        }

        public static int GetHashSize(string hashAlgorithm)
        {
            switch ((hashAlgorithm ?? "").ToUpperInvariant().Replace("-", ""))
            {
                case "SHA1": return 160; case "SHA256": return 256; case "SHA384": return 384; case "SHA512": return 512;
            }
            return 256;
        }

        public static int GetPublicKeySize(string publicKeyAlgorithm)
        {
            var digits = new string((publicKeyAlgorithm ?? "").Where(char.IsDigit).ToArray());
            return int.TryParse(digits, out int size) && size >= 1024 ? size : 2048;
        }

        /// <summary>The relative distinguished names ("CN=a, O=b") as "key=value" strings, without surrounding blanks and quotes.</summary>
        public static List<string> ParseDistinguishedName(string name)
        {
            var result = new List<string>();
            if (string.IsNullOrEmpty(name)) return result;
            var current = new System.Text.StringBuilder(); bool quoted = false;
            foreach (char c in name)
            {
                if (c == '"') { quoted = !quoted; continue; }
                if ((c == ',' || c == '/') && !quoted) { if (current.Length > 0) result.Add(current.ToString().Trim()); current.Clear(); continue; }
                current.Append(c);
            }
            if (current.Length > 0) result.Add(current.ToString().Trim());
            return result.Where(s => s.Length > 0).Select(s => { int eq = s.IndexOf('='); return eq > 0 ? s.Substring(0, eq).Trim().ToUpperInvariant() + "=" + s.Substring(eq + 1).Trim() : s; }).ToList();
        }

        public static string NormalizeSubjectName(string name) => string.Join(", ", ParseDistinguishedName(name));

        /// <summary>Whether two distinguished names hold the same parts (in any order).</summary>
        public static bool CompareDistinguishedName(string a, string b)
        {
            var pa = ParseDistinguishedName(a); var pb = ParseDistinguishedName(b);
            return pa.Count == pb.Count && pa.OrderBy(x => x, StringComparer.OrdinalIgnoreCase).SequenceEqual(pb.OrderBy(x => x, StringComparer.OrdinalIgnoreCase), StringComparer.OrdinalIgnoreCase);
        }

        public static bool TryGetCommonName(IList<string> parts, out string commonName)
        {
            commonName = parts?.Where(p => p.StartsWith("CN=", StringComparison.OrdinalIgnoreCase)).Select(p => p.Substring(3)).FirstOrDefault();
            return commonName != null;
        }

        public static bool TryGetCommonName(string subjectName, out string commonName)
        {
            commonName = ParseDistinguishedName(subjectName).Where(p => p.StartsWith("CN=", StringComparison.OrdinalIgnoreCase)).Select(p => p.Substring(3)).FirstOrDefault();
            return commonName != null;
        }

        /// <summary>Whether two host names name the same host ("localhost" and this machine's name are one).</summary>
        public static bool AreDomainsEqual(string a, string b)
        {
            string Norm(string h) { h = (h ?? "").Trim().ToLowerInvariant(); return h == "127.0.0.1" || h == "::1" || h == Environment.MachineName.ToLowerInvariant() ? "localhost" : h; }
            return Norm(a) == Norm(b);
        }
    }

    /// <summary>The settings every trace module follows.</summary>
    public static class TraceBase
    {
        public static void ApplyGlobalSettings(NormeTra.UaSchema.TraceSettings settings)
        {
            if (settings != null) TraceControl.Level = settings.MasterTraceEnabled ? settings.DefaultTraceLevel : NormeTra.UaSchema.TraceLevel.None;
        }
    }

    public static partial class Utils
    {
        public static bool IncludeInterfaceCall => TraceBase<TraceStackModuleInfo>.IncludeInterfaceCall;
        public static void InterfaceCall(string format, params object[] args) => TraceBase<TraceStackModuleInfo>.InterfaceCall(format, args);
        public static void ProgramFlow(string format, params object[] args) => TraceBase<TraceStackModuleInfo>.ProgramFlow(format, args);
    }
}

namespace NormeTra.UaBase
{
    /// <summary>The status code constants are numbers; their code bits read as on a StatusCode.</summary>
    public static class StatusCodeNumberExtensions
    {
        extension(uint code)
        {
            public uint CodeBits => code & 0xFFFF0000;
        }
    }
}

