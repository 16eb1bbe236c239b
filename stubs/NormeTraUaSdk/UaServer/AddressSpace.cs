// Stand-in for the OPC UA SDK's in-memory address space nodes (Node, InstanceNode, TypeNode and
// the node classes, ReferenceNode) that the server's node managers keep, with the attribute
// read/write the Read and Write services use, and the AddNodes attribute structures.
using System;
using System.Collections.Generic;
using System.Linq;
using NormeTra.UaServer;

namespace NormeTra.UaBase
{
    [Flags] public enum AccessRestrictionType : ushort { None = 0, SigningRequired = 1, EncryptionRequired = 2, SessionRequired = 4, ApplyRestrictionsToBrowse = 8 }
    [Flags] public enum AccessLevelExType : uint { None = 0, CurrentRead = 1, CurrentWrite = 2, HistoryRead = 4, HistoryWrite = 8, SemanticChange = 16, StatusWrite = 32, TimestampWrite = 64, NonatomicRead = 256, NonatomicWrite = 512, WriteFullArrayOnly = 1024, NoSubDataTypes = 2048, NonVolatile = 4096, Constant = 8192 }

    public static class AccessLevels
    {
        public const byte None = 0, CurrentRead = 1, CurrentWrite = 2, CurrentReadOrWrite = 3, HistoryRead = 4, HistoryWrite = 8, HistoryReadOrWrite = 12, SemanticChange = 16, StatusWrite = 32, TimestampWrite = 64;
    }

    public static class EventNotifiers
    {
        public const byte None = 0, SubscribeToEvents = 1, HistoryRead = 4, HistoryWrite = 8;
    }

    /// <summary>A reference of a node: its type, direction and target.</summary>
    public class ReferenceNode
    {
        public NodeId ReferenceTypeId { get; set; }
        public bool IsInverse { get; set; }
        public ExpandedNodeId TargetId { get; set; }
        public override string ToString() => (IsInverse ? "<-" : "->") + ReferenceTypeId + " " + TargetId;
    }

    /// <summary>A node of the address space with its attributes and references.</summary>
    public class Node
    {
        private readonly List<ReferenceNode> m_references = new List<ReferenceNode>();

        public NodeId NodeId { get; set; }
        public NodeClass NodeClass { get; set; }
        public QualifiedName BrowseName { get; set; }
        public LocalizedText DisplayName { get; set; }
        public LocalizedText Description { get; set; }
        public uint WriteMask { get; set; }
        public uint UserWriteMask { get; set; }
        public RolePermissionTypeCollection RolePermissions { get; set; }
        public IRolePermissions IRolePermissions { get; set; }
        public bool IsRolePermissionsSet => RolePermissions != null && RolePermissions.Count > 0;
        public ushort AccessRestrictions { get; set; }
        public bool IsAccessRestrictionSet { get; private set; }
        public object UserData { get; set; }
        public IList<ReferenceNode> References => m_references;
        public INodeAccessInfo Permissions { get; set; }

        /// <summary>A copy of the node's attributes and references (a variable's value only where copyValue).</summary>
        public virtual Node Copy(bool copyValue = true)
        {
            var copy = (Node)MemberwiseClone();
            if (!copyValue && copy is VariableNode v) v.Value = Variant.Null;
            typeof(Node).GetField(nameof(m_references), System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).SetValue(copy, new List<ReferenceNode>(FindAllReferences()));
            return copy;
        }

        /// <summary>The reference of the type and direction at the index among those (0: the first); null where there is none.</summary>
        public ReferenceNode FindSingleReference(NodeId referenceTypeId, bool isInverse, int index = 0)
        {
            lock (m_references) return m_references.Where(r => r.ReferenceTypeId == referenceTypeId && r.IsInverse == isInverse).Skip(Math.Max(0, index)).FirstOrDefault();
        }

        public void SetAccessRestriction(ushort restrictions) { AccessRestrictions = restrictions; IsAccessRestrictionSet = true; }
        public void UnsetAccessRestriction() { AccessRestrictions = 0; IsAccessRestrictionSet = false; }

        /// <summary>Adds the reference once: a NodeSet gives both ends of a reference, and the node manager adds the reverse of each again.</summary>
        public void AddReference(NodeId referenceTypeId, bool isInverse, ExpandedNodeId targetId, bool checkDuplicates)
        {
            lock (m_references)
            {
                if (m_references.Any(r => r.ReferenceTypeId == referenceTypeId && r.IsInverse == isInverse && r.TargetId == targetId)) return;
                m_references.Add(new ReferenceNode { ReferenceTypeId = referenceTypeId, IsInverse = isInverse, TargetId = targetId });
            }
        }

        public bool RemoveReference(NodeId referenceTypeId, bool isInverse, ExpandedNodeId targetId)
        {
            lock (m_references) return m_references.RemoveAll(r => r.ReferenceTypeId == referenceTypeId && r.IsInverse == isInverse && r.TargetId == targetId) > 0;
        }

        public List<ReferenceNode> FindAllReferences() { lock (m_references) return m_references.ToList(); }

        /// <summary>The references of the type (or its subtypes, through the type table) in the direction.</summary>
        public ArrayOf<ReferenceNode> FindReferences(NodeId referenceTypeId, bool isInverse, bool includeSubtypes, ITypeTable typeTable)
        {
            lock (m_references)
            {
                return new ArrayOf<ReferenceNode>(m_references.Where(r => r.IsInverse == isInverse && (NodeId.IsNull(referenceTypeId) || r.ReferenceTypeId == referenceTypeId
                    || (includeSubtypes && typeTable != null && typeTable.IsTypeOf(r.ReferenceTypeId, referenceTypeId)))));
            }
        }

        /// <summary>Reads one attribute; BadAttributeIdInvalid where the node class has none.</summary>
        public virtual StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            value = Variant.Null;
            switch (attributeId)
            {
                case Attributes.NodeId: value = new Variant(NodeId); return StatusCodes.Good;
                case Attributes.NodeClass: value = new Variant((int)NodeClass); return StatusCodes.Good;
                case Attributes.BrowseName: value = new Variant(BrowseName); return StatusCodes.Good;
                case Attributes.DisplayName: value = new Variant(DisplayName ?? new LocalizedText(BrowseName?.Name)); return StatusCodes.Good;
                case Attributes.Description: value = Description != null ? new Variant(Description) : Variant.Null; return StatusCodes.Good;
                case Attributes.WriteMask: value = new Variant(WriteMask); return StatusCodes.Good;
                case Attributes.UserWriteMask: value = new Variant(UserWriteMask); return StatusCodes.Good;
                case Attributes.RolePermissions:
                    if (RolePermissions == null) return StatusCodes.BadAttributeIdInvalid;
                    value = new Variant(RolePermissions.Select(p => new ExtensionObject(p)).ToArray()); return StatusCodes.Good;
                case Attributes.AccessRestrictions:
                    if (!IsAccessRestrictionSet) return StatusCodes.BadAttributeIdInvalid;
                    value = new Variant(AccessRestrictions); return StatusCodes.Good;
            }
            return StatusCodes.BadAttributeIdInvalid;
        }

        /// <summary>Writes one attribute from a plain value.</summary>
        public StatusCode Write(uint attributeId, object value) => Write(attributeId, value is Variant v ? v : new Variant(value));

        /// <summary>Writes one attribute; BadAttributeIdInvalid where the node class has none, BadTypeMismatch for a wrong type.</summary>
        public virtual StatusCode Write(uint attributeId, Variant value)
        {
            try
            {
                switch (attributeId)
                {
                    case Attributes.BrowseName: BrowseName = (QualifiedName)value.Value; return StatusCodes.Good;
                    case Attributes.DisplayName: DisplayName = value.Value as LocalizedText ?? new LocalizedText(value.ToString()); return StatusCodes.Good;
                    case Attributes.Description: Description = value.Value as LocalizedText ?? new LocalizedText(value.ToString()); return StatusCodes.Good;
                    case Attributes.WriteMask: WriteMask = value.ToUInt32(); return StatusCodes.Good;
                    case Attributes.UserWriteMask: UserWriteMask = value.ToUInt32(); return StatusCodes.Good;
                    case Attributes.AccessRestrictions: SetAccessRestriction(value.ToUInt16()); return StatusCodes.Good;
                    case Attributes.RolePermissions:
                        RolePermissions = ExtensionObject.GetArray<RolePermissionType>(value.Value as ExtensionObject[]) ?? value.Value as RolePermissionType[];
                        return StatusCodes.Good;
                }
            }
            catch (InvalidCastException) { return StatusCodes.BadTypeMismatch; }
            catch (FormatException) { return StatusCodes.BadTypeMismatch; }
            return StatusCodes.BadAttributeIdInvalid;
        }

        public override string ToString() => NodeClass + " " + NodeId + " " + BrowseName;
    }

    public class InstanceNode : Node
    {
        public NodeId TypeDefinitionId { get; set; }
        public NodeId ModellingRuleId { get; set; }
        public NodeId ParentNodeId { get; set; }
    }

    public class TypeNode : Node
    {
        public bool IsAbstract { get; set; }
        public NodeId SuperTypeId { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            if (attributeId == Attributes.IsAbstract) { value = new Variant(IsAbstract); return StatusCodes.Good; }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }

        public override StatusCode Write(uint attributeId, Variant value)
        {
            if (attributeId == Attributes.IsAbstract) { IsAbstract = value.ToBoolean(); return StatusCodes.Good; }
            return base.Write(attributeId, value);
        }
    }

    public class ObjectNode : InstanceNode
    {
        public byte EventNotifier { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            if (attributeId == Attributes.EventNotifier) { value = new Variant(EventNotifier); return StatusCodes.Good; }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }

        public override StatusCode Write(uint attributeId, Variant value)
        {
            if (attributeId == Attributes.EventNotifier) { EventNotifier = value.ToByte(); return StatusCodes.Good; }
            return base.Write(attributeId, value);
        }
    }

    public class VariableNode : InstanceNode
    {
        public Variant Value { get; set; }
        public StatusCode StatusCode { get; set; }
        public DateTime Timestamp { get; set; }
        public NodeId DataType { get; set; } = DataTypeIds.BaseDataType;
        public int ValueRank { get; set; } = ValueRanks.Scalar;
        public uint[] ArrayDimensions { get; set; }
        public byte AccessLevel { get; set; } = AccessLevels.CurrentRead;
        public byte UserAccessLevel { get; set; } = AccessLevels.CurrentRead;
        public uint AccessLevelEx { get; set; }
        public double MinimumSamplingInterval { get; set; }
        public bool Historizing { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            switch (attributeId)
            {
                case Attributes.Value: value = Value; return StatusCode.IsBad(StatusCode) ? StatusCode : StatusCodes.Good;
                case Attributes.DataType: value = new Variant(DataType); return StatusCodes.Good;
                case Attributes.ValueRank: value = new Variant(ValueRank); return StatusCodes.Good;
                case Attributes.ArrayDimensions: value = ArrayDimensions != null ? new Variant(ArrayDimensions) : Variant.Null; return StatusCodes.Good;
                case Attributes.AccessLevel: value = new Variant(AccessLevel); return StatusCodes.Good;
                case Attributes.UserAccessLevel: value = new Variant(UserAccessLevel); return StatusCodes.Good;
                case Attributes.AccessLevelEx: value = new Variant(AccessLevelEx | AccessLevel); return StatusCodes.Good;
                case Attributes.MinimumSamplingInterval: value = new Variant(MinimumSamplingInterval); return StatusCodes.Good;
                case Attributes.Historizing: value = new Variant(Historizing); return StatusCodes.Good;
            }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }

        public override StatusCode Write(uint attributeId, Variant value)
        {
            try
            {
                switch (attributeId)
                {
                    case Attributes.Value: Value = value; StatusCode = StatusCodes.Good; Timestamp = DateTime.UtcNow; return StatusCodes.Good;
                    case Attributes.DataType: DataType = (NodeId)value.Value; return StatusCodes.Good;
                    case Attributes.ValueRank: ValueRank = value.ToInt32(); return StatusCodes.Good;
                    case Attributes.ArrayDimensions: ArrayDimensions = value.Value as uint[]; return StatusCodes.Good;
                    case Attributes.AccessLevel: AccessLevel = value.ToByte(); return StatusCodes.Good;
                    case Attributes.UserAccessLevel: UserAccessLevel = value.ToByte(); return StatusCodes.Good;
                    case Attributes.AccessLevelEx: AccessLevelEx = value.ToUInt32(); return StatusCodes.Good;
                    case Attributes.MinimumSamplingInterval: MinimumSamplingInterval = value.ToDouble(); return StatusCodes.Good;
                    case Attributes.Historizing: Historizing = value.ToBoolean(); return StatusCodes.Good;
                }
            }
            catch (InvalidCastException) { return StatusCodes.BadTypeMismatch; }
            return base.Write(attributeId, value);
        }
    }

    public class MethodNode : InstanceNode
    {
        public NodeId MethodDeclarationId { get; set; }
        public bool Executable { get; set; } = true;
        public bool UserExecutable { get; set; } = true;

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            if (attributeId == Attributes.Executable) { value = new Variant(Executable); return StatusCodes.Good; }
            if (attributeId == Attributes.UserExecutable) { value = new Variant(UserExecutable); return StatusCodes.Good; }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }

        public override StatusCode Write(uint attributeId, Variant value)
        {
            if (attributeId == Attributes.Executable) { Executable = value.ToBoolean(); return StatusCodes.Good; }
            if (attributeId == Attributes.UserExecutable) { UserExecutable = value.ToBoolean(); return StatusCodes.Good; }
            return base.Write(attributeId, value);
        }
    }

    public class ObjectTypeNode : TypeNode { }

    public class VariableTypeNode : TypeNode
    {
        public Variant Value { get; set; }
        public NodeId DataType { get; set; } = DataTypeIds.BaseDataType;
        public int ValueRank { get; set; } = ValueRanks.Any;
        public uint[] ArrayDimensions { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            switch (attributeId)
            {
                case Attributes.Value: value = Value; return StatusCodes.Good;
                case Attributes.DataType: value = new Variant(DataType); return StatusCodes.Good;
                case Attributes.ValueRank: value = new Variant(ValueRank); return StatusCodes.Good;
                case Attributes.ArrayDimensions: value = ArrayDimensions != null ? new Variant(ArrayDimensions) : Variant.Null; return StatusCodes.Good;
            }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }
    }

    public class ReferenceTypeNode : TypeNode
    {
        public bool Symmetric { get; set; }
        public LocalizedText InverseName { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            if (attributeId == Attributes.Symmetric) { value = new Variant(Symmetric); return StatusCodes.Good; }
            if (attributeId == Attributes.InverseName) { value = InverseName != null ? new Variant(InverseName) : Variant.Null; return StatusCodes.Good; }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }
    }

    public class DataTypeNode : TypeNode
    {
        public DataTypeDefinition DataTypeDefinition { get; set; }
        public object DataTypeDefinitionSettings { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            if (attributeId == Attributes.DataTypeDefinition)
            {
                value = DataTypeDefinition != null ? new Variant(new ExtensionObject(DataTypeDefinition)) : Variant.Null;
                return DataTypeDefinition != null ? StatusCodes.Good : StatusCodes.BadAttributeIdInvalid;
            }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }
    }

    public class ViewNode : Node
    {
        public NodeId ParentNodeId { get; set; }
        public bool ContainsNoLoops { get; set; }
        public byte EventNotifier { get; set; }

        public override StatusCode Read(string[] preferredLocales, uint attributeId, RequestEncoding encoding, out Variant value)
        {
            if (attributeId == Attributes.ContainsNoLoops) { value = new Variant(ContainsNoLoops); return StatusCodes.Good; }
            if (attributeId == Attributes.EventNotifier) { value = new Variant(EventNotifier); return StatusCodes.Good; }
            return base.Read(preferredLocales, attributeId, encoding, out value);
        }
    }

    // The AddNodes service's node attribute structures.
    public class NodeAttributes
    {
        public AccessRestrictionType? AccessRestrictions { get; set; }
        public RolePermissionTypeCollection RolePermissions { get; set; }
        public uint SpecifiedAttributes { get; set; }
        public LocalizedText DisplayName { get; set; }
        public LocalizedText Description { get; set; }
        public uint WriteMask { get; set; }
        public uint UserWriteMask { get; set; }
    }
    public class ObjectAttributes : NodeAttributes { public byte EventNotifier { get; set; } }
    public class VariableAttributes : NodeAttributes
    {
        public Variant Value { get; set; }
        public NodeId DataType { get; set; }
        public int ValueRank { get; set; } = ValueRanks.Scalar;
        public uint[] ArrayDimensions { get; set; }
        public byte AccessLevel { get; set; } = AccessLevels.CurrentRead;
        public byte UserAccessLevel { get; set; } = AccessLevels.CurrentRead;
        public double MinimumSamplingInterval { get; set; }
        public bool Historizing { get; set; }
    }
    public class MethodAttributes : NodeAttributes { public bool Executable { get; set; } = true; public bool UserExecutable { get; set; } = true; }
    public class ObjectTypeAttributes : NodeAttributes { public bool IsAbstract { get; set; } }
    public class VariableTypeAttributes : NodeAttributes
    {
        public Variant Value { get; set; }
        public NodeId DataType { get; set; }
        public int ValueRank { get; set; } = ValueRanks.Any;
        public uint[] ArrayDimensions { get; set; }
        public bool IsAbstract { get; set; }
    }
    public class ReferenceTypeAttributes : NodeAttributes { public bool IsAbstract { get; set; } public bool Symmetric { get; set; } public LocalizedText InverseName { get; set; } }
    public class DataTypeAttributes : NodeAttributes { public bool IsAbstract { get; set; } }
    public class ViewAttributes : NodeAttributes { public bool ContainsNoLoops { get; set; } public byte EventNotifier { get; set; } }
}
