// Stand-in for the OPC UA SDK's NodeSet2 reader (UANodeSet, the public XML format of Part 6
// Annex F): Read parses a NodeSet2 document (namespace URIs, aliases and the UAObject, UAVariable,
// UAMethod, UAView and type nodes with their attributes, references, built-in values and data type
// definitions); Import turns its nodes into the server's in-memory nodes, with namespace indexes
// mapped onto the server's table (new URIs appended).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    public class UANodeSet
    {
        public const string NodeSetNamespace = "http://opcfoundation.org/UA/2011/03/UANodeSet.xsd";
        private static readonly XNamespace Ns = NodeSetNamespace;
        private static readonly string[] NodeElements = { "UAObject", "UAVariable", "UAMethod", "UAView", "UAObjectType", "UAVariableType", "UADataType", "UAReferenceType" };

        /// <summary>The namespace URIs the nodeset's indexes 1, 2, … stand for.</summary>
        public List<string> NamespaceUris { get; } = new List<string>();
        public Dictionary<string, string> Aliases { get; } = new Dictionary<string, string>();
        /// <summary>The node elements, in document order.</summary>
        public List<XElement> Items { get; } = new List<XElement>();

        public static UANodeSet Read(Stream istrm)
        {
            if (istrm == null) throw new ArgumentNullException(nameof(istrm));
            var root = XDocument.Load(istrm).Root;
            if (root == null || root.Name != Ns + "UANodeSet")
                throw new StatusException(StatusCodes.BadDecodingError, "The document is no UANodeSet.");
            var nodeset = new UANodeSet();
            nodeset.NamespaceUris.AddRange(root.Element(Ns + "NamespaceUris")?.Elements(Ns + "Uri").Select(u => u.Value.Trim()) ?? Enumerable.Empty<string>());
            foreach (var alias in root.Element(Ns + "Aliases")?.Elements(Ns + "Alias") ?? Enumerable.Empty<XElement>())
                nodeset.Aliases[(string)alias.Attribute("Alias")] = alias.Value.Trim();
            // Only the eight node element kinds are kept. The document's Models, Extensions and
            // LastModified, which the NodeSet2 schema defines for required models and vendor data,
            // are dropped in this stub and cannot be read back from it.
            nodeset.Items.AddRange(root.Elements().Where(e => e.Name.Namespace == Ns && NodeElements.Contains(e.Name.LocalName)));
            return nodeset;
        }

        /// <summary>
        /// Adds a node to nodes for each node of the set. Node access information is not part of the
        /// NodeSet2 format: defaultPermissions is null. Structured data types get
        /// StructureDefinitionSettings resolved by definitionHelper.
        /// </summary>
        public void Import(MessageContext context, List<Node> nodes, INodeAccessInfoFactory accessInfoFactory, IDefinitionHelper definitionHelper, out INodeAccessInfo defaultPermissions)
        {
            if (context == null) throw new ArgumentNullException(nameof(context));
            if (nodes == null) throw new ArgumentNullException(nameof(nodes));
            defaultPermissions = null;

            // Index i of the nodeset → index in the server's table.
            var map = new List<ushort> { 0 };
            foreach (var uri in NamespaceUris)
            {
                int index = context.NamespaceUris.GetIndex(uri);
                if (index < 0) { context.NamespaceUris.Add(uri); index = context.NamespaceUris.Count - 1; }
                map.Add((ushort)index);
            }

            foreach (var item in Items)
                nodes.Add(ToNode(item, map, definitionHelper));
        }

        private ushort MapIndex(ushort index, List<ushort> map)
        {
            if (index >= map.Count) throw new StatusException(StatusCodes.BadNodeIdInvalid, "The nodeset has no namespace {0}.", index);
            return map[index];
        }

        private NodeId Id(string text, List<ushort> map)
        {
            if (string.IsNullOrEmpty(text)) return null;
            text = text.Trim();
            if (Aliases.TryGetValue(text, out var aliased)) text = aliased;
            var id = NodeId.Parse(text);
            return id.NamespaceIndex == 0 ? id : new NodeId(id.IdType, id.Identifier, MapIndex(id.NamespaceIndex, map));
        }

        private QualifiedName Name(string text, List<ushort> map)
        {
            var name = QualifiedName.Parse(text);
            return name.NamespaceIndex == 0 ? name : new QualifiedName(name.Name, MapIndex(name.NamespaceIndex, map));
        }

        private static LocalizedText Text(XElement element)
            => element == null ? null : new LocalizedText((string)element.Attribute("Locale"), element.Value);

        private static bool Flag(XElement e, string name, bool defaultValue)
            => e.Attribute(name) == null ? defaultValue : string.Equals((string)e.Attribute(name), "true", StringComparison.OrdinalIgnoreCase);

        private static int Int(XElement e, string name, int defaultValue)
            => e.Attribute(name) == null ? defaultValue : int.Parse((string)e.Attribute(name), CultureInfo.InvariantCulture);

        private static uint[] Dimensions(XElement e)
        {
            var text = (string)e.Attribute("ArrayDimensions");
            return string.IsNullOrWhiteSpace(text) ? null : text.Split(',').Select(s => uint.Parse(s.Trim(), CultureInfo.InvariantCulture)).ToArray();
        }

        private Node ToNode(XElement e, List<ushort> map, IDefinitionHelper definitionHelper)
        {
            Node node;
            switch (e.Name.LocalName)
            {
                case "UAObject":
                    node = new ObjectNode { NodeClass = NodeClass.Object, EventNotifier = (byte)Int(e, "EventNotifier", 0), ParentNodeId = Id((string)e.Attribute("ParentNodeId"), map) };
                    break;
                case "UAVariable":
                    var variable = new VariableNode
                    {
                        NodeClass = NodeClass.Variable,
                        ParentNodeId = Id((string)e.Attribute("ParentNodeId"), map),
                        DataType = Id((string)e.Attribute("DataType"), map) ?? DataTypeIds.BaseDataType,
                        ValueRank = Int(e, "ValueRank", ValueRanks.Scalar),
                        ArrayDimensions = Dimensions(e),
                        AccessLevel = (byte)Int(e, "AccessLevel", AccessLevels.CurrentRead),
                        UserAccessLevel = (byte)Int(e, "UserAccessLevel", Int(e, "AccessLevel", AccessLevels.CurrentRead)),
                        MinimumSamplingInterval = e.Attribute("MinimumSamplingInterval") == null ? 0 : double.Parse((string)e.Attribute("MinimumSamplingInterval"), CultureInfo.InvariantCulture),
                        Historizing = Flag(e, "Historizing", false)
                    };
                    var value = e.Element(Ns + "Value")?.Elements().FirstOrDefault();
                    if (value != null) variable.Value = ReadValue(value, map);
                    node = variable;
                    break;
                case "UAMethod":
                    node = new MethodNode { NodeClass = NodeClass.Method, ParentNodeId = Id((string)e.Attribute("ParentNodeId"), map), MethodDeclarationId = Id((string)e.Attribute("MethodDeclarationId"), map), Executable = Flag(e, "Executable", true), UserExecutable = Flag(e, "UserExecutable", Flag(e, "Executable", true)) };
                    break;
                case "UAView":
                    node = new ViewNode { NodeClass = NodeClass.View, ParentNodeId = Id((string)e.Attribute("ParentNodeId"), map), ContainsNoLoops = Flag(e, "ContainsNoLoops", false), EventNotifier = (byte)Int(e, "EventNotifier", 0) };
                    break;
                case "UAObjectType":
                    node = new ObjectTypeNode { NodeClass = NodeClass.ObjectType };
                    break;
                case "UAVariableType":
                    var variableType = new VariableTypeNode { NodeClass = NodeClass.VariableType, DataType = Id((string)e.Attribute("DataType"), map) ?? DataTypeIds.BaseDataType, ValueRank = Int(e, "ValueRank", ValueRanks.Scalar), ArrayDimensions = Dimensions(e) };
                    var typeValue = e.Element(Ns + "Value")?.Elements().FirstOrDefault();
                    if (typeValue != null) variableType.Value = ReadValue(typeValue, map);
                    node = variableType;
                    break;
                case "UAReferenceType":
                    node = new ReferenceTypeNode { NodeClass = NodeClass.ReferenceType, Symmetric = Flag(e, "Symmetric", false), InverseName = Text(e.Element(Ns + "InverseName")) };
                    break;
                default:
                    node = new DataTypeNode { NodeClass = NodeClass.DataType };
                    break;
            }

            node.NodeId = Id((string)e.Attribute("NodeId"), map);
            node.BrowseName = Name((string)e.Attribute("BrowseName"), map);
            // The NodeSet2 schema allows a DisplayName and a Description for each locale. This
            // stub keeps only the first element of each, so other locales are lost.
            node.DisplayName = Text(e.Element(Ns + "DisplayName")) ?? new LocalizedText(node.BrowseName?.Name);
            node.Description = Text(e.Element(Ns + "Description"));
            node.WriteMask = (uint)Int(e, "WriteMask", 0);
            node.UserWriteMask = (uint)Int(e, "UserWriteMask", 0);
            if (node is TypeNode type) type.IsAbstract = Flag(e, "IsAbstract", false);

            foreach (var reference in e.Element(Ns + "References")?.Elements(Ns + "Reference") ?? Enumerable.Empty<XElement>())
            {
                var referenceTypeId = Id((string)reference.Attribute("ReferenceType"), map);
                bool isInverse = !Flag(reference, "IsForward", true);
                var targetId = Id(reference.Value, map);
                node.AddReference(referenceTypeId, isInverse, new ExpandedNodeId(targetId), true);

                // The links the node classes keep as attributes.
                if (isInverse && referenceTypeId == ReferenceTypeIds.HasSubtype && node is TypeNode subtype) subtype.SuperTypeId = targetId;
                else if (!isInverse && referenceTypeId == ReferenceTypeIds.HasTypeDefinition && node is InstanceNode instance) instance.TypeDefinitionId = targetId;
                else if (!isInverse && referenceTypeId == ReferenceTypeIds.HasModellingRule && node is InstanceNode declaration) declaration.ModellingRuleId = targetId;
            }

            if (node is DataTypeNode dataType)
                ReadDefinition(dataType, e.Element(Ns + "Definition"), map, definitionHelper);
            return node;
        }

        /// <summary>The Definition of a data type: an enumeration's fields (with Value) or a structure's fields.</summary>
        private void ReadDefinition(DataTypeNode node, XElement definition, List<ushort> map, IDefinitionHelper definitionHelper)
        {
            if (definition == null) return;
            var fields = definition.Elements(Ns + "Field").ToList();
            // The Definition's IsOptionSet attribute is not read. An option set, whose fields
            // carry Value and no DataType just like an enumeration's, is stored here as an
            // EnumDefinition. A definition where even one field omits Value falls through to the
            // structure branch.
            bool isEnumeration = fields.Count > 0 && fields.All(f => f.Attribute("Value") != null && f.Attribute("DataType") == null);
            if (isEnumeration)
            {
                node.DataTypeDefinition = new EnumDefinition
                {
                    Fields = fields.Select(f => new EnumField
                    {
                        Name = (string)f.Attribute("Name"),
                        Value = long.Parse((string)f.Attribute("Value"), CultureInfo.InvariantCulture),
                        DisplayName = Text(f.Element(Ns + "DisplayName")) ?? new LocalizedText((string)f.Attribute("Name")),
                        Description = Text(f.Element(Ns + "Description"))
                    }).ToArray()
                };
                return;
            }

            bool isUnion = Flag(definition, "IsUnion", false);
            bool hasOptional = fields.Any(f => Flag(f, "IsOptional", false));
            var settings = new StructureDefinitionSettings
            {
                DataTypeNode = node,
                SuperTypeId = node.SuperTypeId,
                DefinitionHelper = definitionHelper,
                Type = isUnion ? StructureType.Union : hasOptional ? StructureType.StructureWithOptionalFields : StructureType.Structure
            };
            var structure = new StructureDefinition { BaseDataType = node.SuperTypeId, StructureType = settings.Type };
            foreach (var f in fields)
            {
                var field = new StructureFieldDataSettings
                {
                    Name = (string)f.Attribute("Name"),
                    Description = Text(f.Element(Ns + "Description")),
                    DataType = Id((string)f.Attribute("DataType"), map) ?? DataTypeIds.BaseDataType,
                    ValueRank = Int(f, "ValueRank", ValueRanks.Scalar),
                    ArrayDimensions = Dimensions(f),
                    MaxStringLength = (uint)Int(f, "MaxStringLength", 0),
                    IsOptional = Flag(f, "IsOptional", false),
                    AllowSubtypes = Flag(f, "AllowSubTypes", false)
                };
                settings.Fields.Add(field);
                structure.Fields.Add(new StructureField { Name = field.Name, Description = field.Description, DataType = field.DataType, ValueRank = field.ValueRank, MaxStringLength = field.MaxStringLength, IsOptional = field.IsOptional });
            }
            node.DataTypeDefinition = structure;
            node.DataTypeDefinitionSettings = settings;
        }

        /// <summary>A value in the XML encoding of Part 6 (built-in scalars and their ListOf arrays; other types are left out).</summary>
        private Variant ReadValue(XElement e, List<ushort> map)
        {
            string type = e.Name.LocalName;
            if (type.StartsWith("ListOf", StringComparison.Ordinal))
            {
                var items = e.Elements().Select(i => ReadScalar(type.Substring(6), i, map)).ToList();
                var clr = items.FirstOrDefault(i => i != null)?.GetType() ?? typeof(object);
                var array = Array.CreateInstance(clr, items.Count);
                for (int ii = 0; ii < items.Count; ii++) array.SetValue(items[ii], ii);
                return items.Count == 0 || clr == typeof(object) ? Variant.Null : new Variant(array);
            }
            var scalar = ReadScalar(type, e, map);
            return scalar == null ? Variant.Null : new Variant(scalar);
        }

        private object ReadScalar(string type, XElement e, List<ushort> map)
        {
            string text = e.Value.Trim();
            var inv = CultureInfo.InvariantCulture;
            switch (type)
            {
                case "Boolean": return text == "true" || text == "1";
                case "SByte": return sbyte.Parse(text, inv);
                case "Byte": return byte.Parse(text, inv);
                case "Int16": return short.Parse(text, inv);
                case "UInt16": return ushort.Parse(text, inv);
                case "Int32": return int.Parse(text, inv);
                case "UInt32": return uint.Parse(text, inv);
                case "Int64": return long.Parse(text, inv);
                case "UInt64": return ulong.Parse(text, inv);
                case "Float": return float.Parse(text, inv);
                case "Double": return double.Parse(text, inv);
                case "String": return e.Value;
                case "DateTime": return DateTime.Parse(text, inv, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
                case "Guid": return Guid.Parse(e.Element(e.Name.Namespace + "String")?.Value.Trim() ?? text);
                case "ByteString": return Convert.FromBase64String(text);
                case "LocalizedText": return new LocalizedText(e.Element(e.Name.Namespace + "Locale")?.Value, e.Element(e.Name.Namespace + "Text")?.Value);
                case "QualifiedName": return new QualifiedName(e.Element(e.Name.Namespace + "Name")?.Value, MapIndex(ushort.Parse(e.Element(e.Name.Namespace + "NamespaceIndex")?.Value ?? "0", inv), map));
                case "NodeId": return Id(e.Element(e.Name.Namespace + "Identifier")?.Value, map);
                // Other XML encodings of Part 6 give null here, among them ExtensionObject,
                // Variant, StatusCode, ExpandedNodeId and DataValue. The variable or variable type
                // then keeps Variant.Null, and a ListOf whose items are all such values also
                // becomes Variant.Null in ReadValue.
                default: return null;
            }
        }
    }
}
