// Stand-in for the OPC UA SDK's model descriptor factory (ModelDescriptor.GetModelDescription): it
// describes a .NET model object through reflection over the server's own IModelDescriptor
// interfaces, for BaseNodeManager.BindModel. A model object is an object descriptor (a collection
// descriptor when it is an INotifyCollectionChanged enumerable) of the type its UaTypeDefinition
// names; its [UaInstanceDeclaration] properties become attribute descriptors (the Value, a node
// attribute, or the value of a child variable) or child object descriptors, its [UaReference]
// properties reference descriptors, and an IMethodDispatcher / IAsyncMethodDispatcher model
// serves the methods of its node.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    internal static class ModelDescriptor
    {
        private const int MaxDepth = 16;

        /// <summary>Describes the model object bound at the root node (an empty path).</summary>
        public static IModelDescriptor GetModelDescription(object instance)
        {
            if (instance == null) throw new ArgumentNullException(nameof(instance));
            return CreateObjectDescriptor(instance, Array.Empty<AbsoluteName>(), true, new List<object>());
        }

        private static IObjectModelDescriptor CreateObjectDescriptor(object instance, AbsoluteName[] path, bool typeRequired, List<object> ancestors)
            => instance is INotifyCollectionChanged && instance is IEnumerable && !(instance is string)
                ? new CollectionDescriptor(instance, path, typeRequired, ancestors)
                : new ObjectDescriptor(instance, path, typeRequired, ancestors);

        /// <summary>The UaTypeDefinition of the most derived class that has one.</summary>
        private static UaTypeDefinitionAttribute GetTypeDefinition(Type type, out Type declaringType)
        {
            for (declaringType = type; declaringType != null; declaringType = declaringType.BaseType)
            {
                var attribute = declaringType.GetCustomAttribute<UaTypeDefinitionAttribute>(false);
                if (attribute != null) return attribute;
            }
            return null;
        }

        /// <summary>The public properties of a type, a property hidden by a "new" one in a derived class counted once (the derived one).</summary>
        private static IEnumerable<PropertyInfo> GetProperties(Type type)
        {
            var seen = new HashSet<string>();
            for (var t = type; t != null; t = t.BaseType)
            {
                foreach (var property in t.GetProperties(BindingFlags.Public | BindingFlags.Instance | BindingFlags.DeclaredOnly))
                {
                    if (property.GetIndexParameters().Length == 0 && seen.Add(property.Name)) yield return property;
                }
            }
        }

        private class ObjectDescriptor : IObjectModelDescriptor
        {
            private readonly Lazy<List<IModelDescriptor>> m_children;
            protected readonly object m_instance;

            public ObjectDescriptor(object instance, AbsoluteName[] path, bool typeRequired, List<object> ancestors)
            {
                m_instance = instance;
                Path = path;
                var typeDefinition = GetTypeDefinition(instance.GetType(), out var declaringType);
                // A child whose class is one of the generic model bases keeps the type of its instance declaration; a declared subtype overrides it.
                bool genericBase = declaringType == typeof(BaseObjectModel) || declaringType == typeof(BaseVariableModel) || declaringType == typeof(BaseDataVariableModel)
                    || (declaringType != null && declaringType.IsGenericType && (declaringType.GetGenericTypeDefinition() == typeof(BaseDataVariableModel<>) || declaringType.GetGenericTypeDefinition() == typeof(PropertyModel<>)));
                if (typeDefinition != null && (typeRequired || !genericBase)) TypeDefinitionId = typeDefinition.ExpandedNodeId;
                else if (typeRequired) TypeDefinitionId = new ExpandedNodeId(ObjectTypeIds.BaseObjectType, Namespaces.OpcUa);
                DefaultNamespaceUri = typeDefinition?.NamespaceUri;
                AutoNodeVersion = instance.GetType().GetCustomAttribute<UaAutoNodeVersionAttribute>(true) != null;
                IsNotifier = instance is BaseObjectModel model && (model.EventNotifier & EventNotifiers.SubscribeToEvents) != 0;
                var chain = new List<object>(ancestors) { instance };
                m_children = new Lazy<List<IModelDescriptor>>(() => CreateChildren(chain));
            }

            private string DefaultNamespaceUri { get; }
            public AbsoluteName[] Path { get; }
            public bool IsNotifier { get; }
            public bool AutoNodeVersion { get; }
            public bool CreateNodeVersion => AutoNodeVersion;
            public ExpandedNodeId TypeDefinitionId { get; }
            public IEnumerable<IModelDescriptor> ModelDescriptors => m_children.Value;

            public IDisposable Activate(RequestContext context)
            {
                if (!(m_instance is IActivatableModel model)) return null;
                model.ActivateModel(context);
                return new AnonymousDisposable(model.DeactivateModel);
            }

            private List<IModelDescriptor> CreateChildren(List<object> chain)
            {
                var children = new List<IModelDescriptor>();
                var here = Array.Empty<AbsoluteName>();
                foreach (var property in GetProperties(m_instance.GetType()))
                {
                    var reference = property.GetCustomAttribute<UaReferenceAttribute>(true);
                    if (reference != null && property.CanRead)
                    {
                        children.Add(new ReferenceDescriptor(m_instance, property, reference, TypeDefinitionId));
                        continue;
                    }

                    var declaration = (UaInstanceDeclarationAttribute)Attribute.GetCustomAttribute(property, typeof(UaInstanceDeclarationAttribute), true);
                    if (declaration == null || !property.CanRead) continue;
                    if (declaration.IsValue)
                    {
                        children.Add(new AttributeDescriptor(m_instance, property, here, Attributes.Value, InitMode.FromModelToNode));
                        continue;
                    }
                    if (declaration.IsAttribute)
                    {
                        children.Add(new AttributeDescriptor(m_instance, property, here, declaration.AttributeId, InitMode.FromNodeToModel));
                        continue;
                    }

                    var childPath = new[] { new AbsoluteName(declaration.NamespaceUri ?? DefaultNamespaceUri, declaration.BrowseName ?? property.Name) };
                    if (typeof(ModelControllerBase).IsAssignableFrom(property.PropertyType) || typeof(INotifyCollectionChanged).IsAssignableFrom(property.PropertyType))
                    {
                        // A child model that is not there (an optional child not created) binds nothing; one already on the chain would recurse.
                        var value = property.GetValue(m_instance);
                        if (value == null || chain.Count >= MaxDepth || chain.Any(a => ReferenceEquals(a, value))) continue;
                        children.Add(CreateObjectDescriptor(value, childPath, false, chain));
                    }
                    else
                    {
                        children.Add(new AttributeDescriptor(m_instance, property, childPath, Attributes.Value, InitMode.FromModelToNode));
                    }
                }

                if (m_instance is IAsyncMethodDispatcher asyncDispatcher) children.Add(new AsyncMethodsDescriptor(asyncDispatcher));
                else if (m_instance is IMethodDispatcher dispatcher) children.Add(new MethodsDescriptor(dispatcher));
                return children;
            }
        }

        private sealed class CollectionDescriptor : ObjectDescriptor, ICollectionModelDescriptor
        {
            public CollectionDescriptor(object instance, AbsoluteName[] path, bool typeRequired, List<object> ancestors) : base(instance, path, typeRequired, ancestors) { }

            public IEnumerable Items => ((IEnumerable)m_instance).Cast<object>().ToList();
            public bool CreateNodeOnCollectionChanged => true;
            public bool RemoveNodeOnCollectionChanged => true;

            /// <summary>An item is described on its own: its node is created for it, so its type is always given.</summary>
            public IObjectModelDescriptor GetModelDescriptor(object model) => CreateObjectDescriptor(model, Array.Empty<AbsoluteName>(), true, new List<object>());

            public IDisposable SubscribeCollectionChanged(Action<NotifyCollectionChangedEventArgs> onNext)
            {
                var source = (INotifyCollectionChanged)m_instance;
                NotifyCollectionChangedEventHandler handler = (sender, e) => onNext(e);
                source.CollectionChanged += handler;
                return new AnonymousDisposable(() => source.CollectionChanged -= handler);
            }
        }

        /// <summary>One property of a model bound to one attribute of a node (the node at Path below the bound one).</summary>
        private sealed class AttributeDescriptor : IAttributeModelDescriptor
        {
            private readonly object m_owner;
            private readonly PropertyInfo m_property;

            public AttributeDescriptor(object owner, PropertyInfo property, AbsoluteName[] path, uint attributeId, InitMode initMode)
            {
                m_owner = owner;
                m_property = property;
                Path = path;
                AttributeId = attributeId;
                InitMode = initMode;
                // Node attributes are read into the model only; a value whose property has a public setter also takes the clients' writes.
                BindMode = initMode == InitMode.FromNodeToModel ? BindMode.OneWay
                    : m_property.SetMethod != null && m_property.SetMethod.IsPublic ? BindMode.TwoWay : BindMode.FromModelToNode;
            }

            public AbsoluteName[] Path { get; }
            public bool IsNotifier => false;
            public InitMode InitMode { get; }
            public BindMode BindMode { get; }
            public uint AttributeId { get; }

            public DataValue Value
            {
                get
                {
                    var value = m_property.GetValue(m_owner);
                    var status = m_owner is INotifyStatusCodeInfo info ? info.GetStatusCode(m_property.Name) : (StatusCode)StatusCodes.Good;
                    var now = DateTime.UtcNow;
                    return new DataValue { WrappedValue = value is Variant v ? v : new Variant(value), StatusCode = status, SourceTimestamp = now, ServerTimestamp = now };
                }
                set
                {
                    if (m_property.SetMethod == null || !m_property.SetMethod.IsPublic) throw new StatusException(StatusCodes.BadNotWritable);
                    var type = m_property.PropertyType;
                    object raw;
                    if (type == typeof(DataValue)) raw = value;
                    else if (type == typeof(Variant)) raw = value?.WrappedValue ?? Variant.Null;
                    else raw = Convert(value?.Value, type);
                    try
                    {
                        m_property.SetValue(m_owner, raw);
                    }
                    catch (TargetInvocationException e) when (e.InnerException != null)
                    {
                        System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                    }
                }
            }

            private static object Convert(object raw, Type propertyType)
            {
                var type = Nullable.GetUnderlyingType(propertyType) ?? propertyType;
                if (raw == null)
                {
                    if (!type.IsValueType || Nullable.GetUnderlyingType(propertyType) != null) return null;
                    throw new StatusException(StatusCodes.BadTypeMismatch);
                }
                if (type.IsInstanceOfType(raw)) return raw;
                try
                {
                    if (type.IsEnum) return Enum.ToObject(type, raw);
                    if (raw is IConvertible && typeof(IConvertible).IsAssignableFrom(type)) return System.Convert.ChangeType(raw, type, System.Globalization.CultureInfo.InvariantCulture);
                    if (type.IsArray && raw is Array array)
                    {
                        var element = type.GetElementType();
                        var result = Array.CreateInstance(element, array.Length);
                        for (int i = 0; i < array.Length; i++) result.SetValue(Convert(array.GetValue(i), element), i);
                        return result;
                    }
                }
                catch (Exception e) when (e is InvalidCastException || e is FormatException || e is OverflowException || e is ArgumentException)
                {
                    throw new StatusException(StatusCodes.BadTypeMismatch);
                }
                throw new StatusException(StatusCodes.BadTypeMismatch);
            }

            public IDisposable SubscribeValueChanged(Action<DataValue> onNext)
            {
                var name = m_property.Name;
                PropertyChangedEventHandler changed = (sender, e) =>
                {
                    if (string.IsNullOrEmpty(e.PropertyName) || e.PropertyName == name) onNext(Value);
                };
                EventHandler<StatusCodeChangedEventArgs> statusChanged = (sender, e) =>
                {
                    if (string.IsNullOrEmpty(e.PropertyName) || e.PropertyName == name) onNext(Value);
                };
                var notify = m_owner as INotifyPropertyChanged;
                var statusInfo = m_owner as INotifyStatusCodeInfo;
                if (notify != null) notify.PropertyChanged += changed;
                if (statusInfo != null) statusInfo.StatusCodeChanged += statusChanged;
                return new AnonymousDisposable(() =>
                {
                    if (notify != null) notify.PropertyChanged -= changed;
                    if (statusInfo != null) statusInfo.StatusCodeChanged -= statusChanged;
                });
            }
        }

        /// <summary>A [UaReference] property: its NodeId(s) are the targets of references from the bound node.</summary>
        private sealed class ReferenceDescriptor : IReferenceModelDescriptor
        {
            private readonly object m_owner;
            private readonly PropertyInfo m_property;

            public ReferenceDescriptor(object owner, PropertyInfo property, UaReferenceAttribute reference, ExpandedNodeId ownerType)
            {
                m_owner = owner;
                m_property = property;
                ReferenceTypeId = new ExpandedNodeId(new NodeId(reference.ReferenceTypeId), reference.NamespaceUri ?? Namespaces.OpcUa);
                IsInverse = reference.IsInverse;
                TypeDefinitionId = ownerType;
                AutoNodeVersion = property.GetCustomAttribute<UaAutoNodeVersionAttribute>(true) != null;
            }

            public AbsoluteName[] Path => Array.Empty<AbsoluteName>();
            public bool IsNotifier => false;
            public bool AutoNodeVersion { get; }
            public ExpandedNodeId TypeDefinitionId { get; }
            public ExpandedNodeId ReferenceTypeId { get; }
            public bool IsInverse { get; }
            public bool IsBidirectional => false;
            public object Targets => m_property.GetValue(m_owner);

            public IDisposable SubscribeTargetsChanged(Action<object> onNext)
            {
                if (!(m_owner is INotifyPropertyChanged notify)) return new AnonymousDisposable(null);
                var name = m_property.Name;
                PropertyChangedEventHandler changed = (sender, e) =>
                {
                    if (string.IsNullOrEmpty(e.PropertyName) || e.PropertyName == name) onNext(Targets);
                };
                notify.PropertyChanged += changed;
                return new AnonymousDisposable(() => notify.PropertyChanged -= changed);
            }
        }

        private sealed class MethodsDescriptor : IMethodsModelDescriptor
        {
            public MethodsDescriptor(IMethodDispatcher dispatcher) { MethodDispatcher = dispatcher; }
            public AbsoluteName[] Path => Array.Empty<AbsoluteName>();
            public bool IsNotifier => false;
            public IMethodDispatcher MethodDispatcher { get; }
        }

        private sealed class AsyncMethodsDescriptor : IAsyncMethodsModelDescriptor
        {
            public AsyncMethodsDescriptor(IAsyncMethodDispatcher dispatcher) { AsyncMethodDispatcher = dispatcher; }
            public AbsoluteName[] Path => Array.Empty<AbsoluteName>();
            public bool IsNotifier => false;
            public IAsyncMethodDispatcher AsyncMethodDispatcher { get; }
        }
    }
}
