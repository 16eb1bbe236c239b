// Stand-in for the OPC UA SDK's model layer base: the attributes that map a model class to an
// OPC UA type and its instance declarations (UaTypeDefinition, UaInstanceDeclaration,
// UaReference, UaAutoNodeVersion), DummyArgument, and the model base classes BaseObjectModel,
// BaseVariableModel and BaseDataVariableModel(<T>) that the generated models derive from.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using NormeTra.UaServer;

namespace NormeTra.UaBase
{
    /// <summary>Marks a model class with the OPC UA type (NodeId in NamespaceUri) it stands for.</summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Interface, Inherited = false)]
    public sealed class UaTypeDefinitionAttribute : Attribute
    {
        public uint NodeId { get; set; }
        public string NodeIdString { get; set; }
        public string NamespaceUri { get; set; }
        /// <summary>The type's id with its namespace URI.</summary>
        public ExpandedNodeId ExpandedNodeId => new ExpandedNodeId(NodeIdString != null ? UaBase.NodeId.Parse(NodeIdString) : new UaBase.NodeId(NodeId), NamespaceUri);
    }

    /// <summary>Marks a model property as an instance declaration of the type (by BrowseName, default the property name), its Value, or one of the node's attributes.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, Inherited = true)]
    public sealed class UaInstanceDeclarationAttribute : Attribute
    {
        public string BrowseName { get; set; }
        public string NamespaceUri { get; set; }
        public bool IsValue { get; set; }
        public bool IsAttribute { get; set; }
        public uint AttributeId { get; set; }
        public uint ModellingRule { get; set; }
    }

    /// <summary>Marks a model property that follows a reference (of ReferenceTypeId, forward unless IsInverse) instead of a hierarchical child.</summary>
    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Field, Inherited = true)]
    public sealed class UaReferenceAttribute : Attribute
    {
        public uint ReferenceTypeId { get; set; }
        public string NamespaceUri { get; set; }
        public bool IsInverse { get; set; }
    }

    /// <summary>Marks a model whose NodeVersion property the server keeps up to date.</summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Property, Inherited = true)]
    public sealed class UaAutoNodeVersionAttribute : Attribute { }

    /// <summary>The optional second argument of the generated copy constructors; it tells them apart from the type's other constructors.</summary>
    public sealed class DummyArgument { }
}

namespace NormeTra.UaServer
{
    public class PropertyChangeRequestedEventArgs : EventArgs
    {
        private object m_value;
        public PropertyChangeRequestedEventArgs(string propertyName, object value) { PropertyName = propertyName; m_value = value; }
        public string PropertyName { get; private set; }
        /// <summary>The requested value; a handler that sets it replaces what is stored.</summary>
        public object Value { get => m_value; set { m_value = value; IsValueReplaced = true; } }
        public bool IsValueReplaced { get; private set; }
        /// <summary>Bad: the change is refused; uncertain: stored, then reported.</summary>
        public StatusCode StatusCode { get; set; }
    }

    public class StatusCodeChangedEventArgs : EventArgs
    {
        public StatusCodeChangedEventArgs(string propertyName) { PropertyName = propertyName; }
        public string PropertyName { get; private set; }
    }

    /// <summary>An instance of BaseObjectType or a subtype, as a .NET object.</summary>
    [UaTypeDefinition(NodeId = ObjectTypes.BaseObjectType, NamespaceUri = Namespaces.OpcUa)]
    public class BaseObjectModel : ModelControllerBase
    {
        public BaseObjectModel() : this(null) { }
        public BaseObjectModel(BaseObjectModel template, DummyArgument dummy = null)
        {
            if (template != null)
            {
                NodeId = template.NodeId; BrowseName = template.BrowseName; DisplayName = template.DisplayName;
                Description = template.Description; EventNotifier = template.EventNotifier;
            }
        }

        [UaInstanceDeclaration(AttributeId = Attributes.NodeId, IsAttribute = true)]
        public NodeId NodeId { get; set; }
        [UaInstanceDeclaration(AttributeId = Attributes.BrowseName, IsAttribute = true)]
        public QualifiedName BrowseName { get; set; }
        [UaInstanceDeclaration(AttributeId = Attributes.DisplayName, IsAttribute = true)]
        public LocalizedText DisplayName { get; set; }
        [UaInstanceDeclaration(AttributeId = Attributes.Description, IsAttribute = true)]
        public LocalizedText Description { get; set; }
        [UaInstanceDeclaration(AttributeId = Attributes.EventNotifier, IsAttribute = true)]
        public byte EventNotifier { get; set; }
    }

    /// <summary>An instance of BaseVariableType or a subtype: its value and the variable attributes.</summary>
    [UaTypeDefinition(NodeId = VariableTypes.BaseVariableType, NamespaceUri = Namespaces.OpcUa)]
    public class BaseVariableModel : ModelControllerBase
    {
        private object m_value;
        public BaseVariableModel() : this(null) { }
        public BaseVariableModel(BaseVariableModel template, DummyArgument dummy = null)
        {
            if (template != null)
            {
                m_value = template.m_value; NodeId = template.NodeId; BrowseName = template.BrowseName; DisplayName = template.DisplayName;
                DataType = template.DataType; ValueRank = template.ValueRank; ArrayDimensions = template.ArrayDimensions;
                AccessLevel = template.AccessLevel; Timestamp = template.Timestamp; StatusCode = template.StatusCode;
            }
        }

        [UaInstanceDeclaration(IsValue = true)]
        public object Value { get => m_value; set => SetField(ref m_value, value, nameof(Value)); }
        public NodeId NodeId { get; set; }
        public QualifiedName BrowseName { get; set; }
        public LocalizedText DisplayName { get; set; }
        public LocalizedText Description { get; set; }
        public NodeId DataType { get; set; }
        public int ValueRank { get; set; } = ValueRanks.Scalar;
        public uint[] ArrayDimensions { get; set; }
        public byte AccessLevel { get; set; } = AccessLevels.CurrentRead;
        public DateTime Timestamp { get; set; }
        public StatusCode StatusCode { get; set; }
    }

    [UaTypeDefinition(NodeId = VariableTypes.BaseDataVariableType, NamespaceUri = Namespaces.OpcUa)]
    public class BaseDataVariableModel : BaseVariableModel
    {
        public BaseDataVariableModel() : this(null) { }
        public BaseDataVariableModel(BaseDataVariableModel template, DummyArgument dummy = null) : base(template) { }
    }

    [UaTypeDefinition(NodeId = VariableTypes.BaseDataVariableType, NamespaceUri = Namespaces.OpcUa)]
    public class BaseDataVariableModel<T> : BaseDataVariableModel
    {
        public BaseDataVariableModel() : this(null) { }
        public BaseDataVariableModel(BaseDataVariableModel<T> template, DummyArgument dummy = null) : base(template) { }

        [UaInstanceDeclaration(IsValue = true)]
        public new T Value
        {
            get { object v = base.Value; return v == null ? default(T) : (T)v; }
            set { base.Value = value; }
        }
    }

    [UaTypeDefinition(NodeId = VariableTypes.PropertyType, NamespaceUri = Namespaces.OpcUa)]
    public class PropertyModel<T> : BaseVariableModel
    {
        public PropertyModel() : this(null) { }
        public PropertyModel(PropertyModel<T> template, DummyArgument dummy = null) : base(template) { }
        [UaInstanceDeclaration(IsValue = true)]
        public new T Value
        {
            get { object v = base.Value; return v == null ? default(T) : (T)v; }
            set { base.Value = value; }
        }
    }
}

namespace NormeTra.UaServer
{
    /// <summary>Maps a model object onto the nodes of its type: each [UaInstanceDeclaration] property becomes a mapping
    /// (by browse path below the root, or an attribute of the root), read and written through reflection, or through
    /// the ModelMappingGetValueHandler a model puts into MappingData.</summary>
    public class ModelMapper : IModelMapper
    {
        private sealed class Target
        {
            public object Owner;
            public System.Reflection.PropertyInfo Property;
        }

        public static ModelHandle GetModelHandle(StringTable namespaceUris, object instance)
        {
            var handle = new ModelHandle { Instance = instance };
            if (instance != null) Collect(namespaceUris, instance, new List<QualifiedName>(), handle.Mappings, 0);
            return handle;
        }

        private static void Collect(StringTable namespaceUris, object owner, List<QualifiedName> path, List<ModelMapping> mappings, int depth)
        {
            if (depth > 16) return;
            foreach (var property in owner.GetType().GetProperties(System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance))
            {
                if (property.GetIndexParameters().Length > 0) continue;
                var declaration = (UaInstanceDeclarationAttribute)Attribute.GetCustomAttribute(property, typeof(UaInstanceDeclarationAttribute), true);
                if (declaration == null) continue;
                if (declaration.IsAttribute || declaration.IsValue)
                {
                    mappings.Add(new ModelMapping { BrowsePath = path.ToArray(), AttributeId = declaration.IsValue ? Attributes.Value : declaration.AttributeId, Instance = owner, MappingData = new Target { Owner = owner, Property = property } });
                    continue;
                }
                int ns = string.IsNullOrEmpty(declaration.NamespaceUri) ? 0 : Math.Max(0, namespaceUris?.IndexOf(declaration.NamespaceUri) ?? 0);
                var childPath = new List<QualifiedName>(path) { new QualifiedName(declaration.BrowseName ?? property.Name, (ushort)ns) };
                object value = property.CanRead ? property.GetValue(owner) : null;
                if (value is ModelControllerBase child) Collect(namespaceUris, child, childPath, mappings, depth + 1);
                else mappings.Add(new ModelMapping { BrowsePath = childPath.ToArray(), AttributeId = Attributes.Value, Instance = owner, MappingData = new Target { Owner = owner, Property = property } });
            }
        }

        public static DataValue GetValue(IMapperContext context, ModelMapping mapping)
        {
            if (mapping?.MappingData is ModelMappingGetValueHandler[] handlers && handlers.Length > 0) return handlers[0](context);
            if (mapping?.MappingData is Target target && target.Property.CanRead)
            {
                var value = target.Property.GetValue(target.Owner);
                return new DataValue(value is Variant v ? v : new Variant(value)) { SourceTimestamp = DateTime.UtcNow, ServerTimestamp = DateTime.UtcNow };
            }
            return new DataValue(new StatusCode(StatusCodes.BadNotReadable));
        }

        public static bool SetValue(IMapperContext context, ModelMapping mapping, DataValue value)
        {
            if (!(mapping?.MappingData is Target target) || !target.Property.CanWrite) return false;
            var raw = value?.Value;
            var type = Nullable.GetUnderlyingType(target.Property.PropertyType) ?? target.Property.PropertyType;
            if (raw != null && !type.IsInstanceOfType(raw))
            {
                if (type.IsEnum) raw = Enum.ToObject(type, raw);
                else if (raw is IConvertible && typeof(IConvertible).IsAssignableFrom(type)) raw = Convert.ChangeType(raw, type, System.Globalization.CultureInfo.InvariantCulture);
                else if (type == typeof(Variant)) raw = value.WrappedValue;
                else return false;
            }
            target.Property.SetValue(target.Owner, raw);
            return true;
        }

        ModelHandle IModelMapper.GetModelHandle(StringTable namespaceUris, object instance) => GetModelHandle(namespaceUris, instance);
        DataValue IModelMapper.GetValue(IMapperContext context, ModelMapping mapping) => GetValue(context, mapping);
        bool IModelMapper.SetValue(IMapperContext context, ModelMapping mapping, DataValue value) => SetValue(context, mapping, value);
    }
}
