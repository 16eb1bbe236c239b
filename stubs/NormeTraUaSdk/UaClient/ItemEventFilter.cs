// Stand-in for the OPC UA SDK client's ItemEventFilter: the select clauses of an event item and
// the lookup of a selected field in a received event by its browse path.
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaClient
{
    public class SelectClauseCollection : List<SimpleAttributeOperand>
    {
        /// <summary>A field of BaseEventType by name.</summary>
        public void Add(QualifiedName browseName) => Add(ObjectTypeIds.BaseEventType, new[] { browseName });

        public void Add(NodeId typeDefinitionId, QualifiedName[] browsePath) => Add(typeDefinitionId, browsePath, NodeClass.Variable);

        /// <summary>A field of the type under the path; an Object with no path selects the node's NodeId (its condition id).</summary>
        public void Add(NodeId typeDefinitionId, QualifiedName[] browsePath, NodeClass nodeClass)
        {
            Add(new SimpleAttributeOperand
            {
                TypeDefinitionId = typeDefinitionId ?? ObjectTypeIds.BaseEventType,
                BrowsePath = new QualifiedNameCollection(browsePath ?? Array.Empty<QualifiedName>()),
                AttributeId = nodeClass == NodeClass.Object ? Attributes.NodeId : Attributes.Value
            });
        }

        /// <summary>Selects the ConditionId (the NodeId of the ConditionType instance) once.</summary>
        public void AddConditionId()
        {
            if (FindIndex(IsConditionId) < 0) Add(ObjectTypeIds.ConditionType, null, NodeClass.Object);
        }

        internal static bool IsConditionId(SimpleAttributeOperand o) => o.AttributeId == Attributes.NodeId && (o.BrowsePath == null || o.BrowsePath.Count == 0);
    }

    public class ItemEventFilter
    {
        public ItemEventFilter(NamespaceTable namespaceUris) { NamespaceUris = namespaceUris; }
        public NamespaceTable NamespaceUris { get; }
        public SelectClauseCollection SelectClauses { get; } = new SelectClauseCollection();
        public ContentFilter WhereClause { get; set; } = new ContentFilter();

        /// <summary>The BaseEventType fields every event carries.</summary>
        public void SetDefault()
        {
            SelectClauses.Clear();
            foreach (var name in new[] { "EventId", "EventType", "SourceNode", "SourceName", "Time", "ReceiveTime", "Message", "Severity" })
                SelectClauses.Add(new QualifiedName(name));
        }

        /// <summary>The index of the clause with this browse path (an empty path: the ConditionId), or -1.</summary>
        public int IndexOf(params QualifiedName[] browsePath)
        {
            if (browsePath == null || browsePath.Length == 0) return SelectClauses.FindIndex(SelectClauseCollection.IsConditionId);
            return SelectClauses.FindIndex(o =>
            {
                if (o.AttributeId != Attributes.Value || o.BrowsePath == null || o.BrowsePath.Count != browsePath.Length) return false;
                for (int ii = 0; ii < browsePath.Length; ii++) if (o.BrowsePath[ii] != browsePath[ii]) return false;
                return true;
            });
        }

        public T GetValue<T>(List<Variant> eventFields) => GetValue(eventFields, default(T));
        public T GetValue<T>(List<Variant> eventFields, QualifiedName browseName) => GetValue(eventFields, default(T), browseName);

        public T GetValue<T>(List<Variant> eventFields, T defaultValue, params QualifiedName[] browsePath)
        {
            int index = IndexOf(browsePath);
            if (eventFields == null || index < 0 || index >= eventFields.Count) return defaultValue;
            return eventFields[index].GetValue(defaultValue);
        }
    }
}
