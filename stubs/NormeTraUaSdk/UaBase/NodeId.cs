// Stand-in for the OPC UA SDK base's identifier types: NodeId, ExpandedNodeId, IdType,
// QualifiedName, LocalizedText and NamespaceTable (string form "ns=2;s=Name", "i=85", "g=…", "b=…").
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace NormeTra.UaBase
{
    public enum IdType { Numeric = 0, String = 1, Guid = 2, Opaque = 3 }

    public class NodeId : IComparable, IFormattable, ICloneable
    {
        public static readonly NodeId Null = new NodeId(0u, 0);

        public NodeId() : this(0u, 0) { }
        public NodeId(uint value) : this(value, 0) { }
        public NodeId(uint value, ushort namespaceIndex) { IdType = IdType.Numeric; Identifier = value; NamespaceIndex = namespaceIndex; }
        public NodeId(string value, ushort namespaceIndex) { IdType = IdType.String; Identifier = value ?? ""; NamespaceIndex = namespaceIndex; }
        public NodeId(Guid value, ushort namespaceIndex) { IdType = IdType.Guid; Identifier = value; NamespaceIndex = namespaceIndex; }
        public NodeId(byte[] value, ushort namespaceIndex) { IdType = IdType.Opaque; Identifier = value ?? Array.Empty<byte>(); NamespaceIndex = namespaceIndex; }
        public NodeId(IdType idType, object identifier, ushort namespaceIndex)
        {
            IdType = idType; NamespaceIndex = namespaceIndex;
            switch (idType)
            {
                case IdType.Numeric: Identifier = Convert.ToUInt32(identifier, CultureInfo.InvariantCulture); break;
                case IdType.String: Identifier = Convert.ToString(identifier, CultureInfo.InvariantCulture); break;
                case IdType.Guid: Identifier = identifier is Guid g ? g : Guid.Parse(Convert.ToString(identifier)); break;
                default: Identifier = identifier as byte[] ?? Convert.FromBase64String(Convert.ToString(identifier)); break;
            }
        }
        public NodeId(NodeId other) : this(other.IdType, other.Identifier, other.NamespaceIndex) { }

        public ushort NamespaceIndex { get; private set; }
        public IdType IdType { get; private set; }
        public object Identifier { get; private set; }

        public bool IsNullNodeId => IsNull(this);
        public static bool IsNull(NodeId nodeId)
        {
            if (ReferenceEquals(nodeId, null)) return true;
            if (nodeId.NamespaceIndex != 0) return false;
            switch (nodeId.IdType)
            {
                case IdType.Numeric: return (uint)nodeId.Identifier == 0;
                case IdType.String: return string.IsNullOrEmpty((string)nodeId.Identifier);
                case IdType.Guid: return (Guid)nodeId.Identifier == Guid.Empty;
                default: return ((byte[])nodeId.Identifier).Length == 0;
            }
        }

        /// <summary>Parses "ns=N;i=…|s=…|g=…|b=…" (the "ns=N;" part optional).</summary>
        /// <summary>Parses a NodeId whose namespace index refers to the first table, and gives it with the index of the second.</summary>
        public static NodeId Parse(string text, NamespaceTable fromTable, NamespaceTable toTable)
        {
            var id = Parse(text);
            if (fromTable == null || toTable == null || id.NamespaceIndex == 0) return id;
            var uri = fromTable.GetString(id.NamespaceIndex);
            int index = uri == null ? -1 : toTable.GetIndex(uri);
            if (index < 0) throw new StatusException(StatusCodes.BadNodeIdUnknown, "The namespace {0} is not known.", uri);
            return new NodeId(id.IdType, id.Identifier, (ushort)index);
        }

        public static NodeId Parse(string text)
        {
            if (!TryParse(text, out var result)) throw new StatusException(StatusCodes.BadNodeIdInvalid, "Cannot parse NodeId '{0}'.", text);
            return result;
        }

        public static bool TryParse(string text, out NodeId nodeId)
        {
            nodeId = null;
            if (string.IsNullOrEmpty(text)) { nodeId = Null; return true; }
            ushort ns = 0;
            string rest = text;
            if (rest.StartsWith("ns=", StringComparison.Ordinal))
            {
                int semi = rest.IndexOf(';');
                if (semi < 0 || !ushort.TryParse(rest.Substring(3, semi - 3), NumberStyles.None, CultureInfo.InvariantCulture, out ns)) return false;
                rest = rest.Substring(semi + 1);
            }
            if (rest.Length < 2 || rest[1] != '=') return false;
            string id = rest.Substring(2);
            switch (rest[0])
            {
                case 'i':
                    if (!uint.TryParse(id, NumberStyles.None, CultureInfo.InvariantCulture, out uint n)) return false;
                    nodeId = new NodeId(n, ns); return true;
                case 's': nodeId = new NodeId(id, ns); return true;
                case 'g':
                    if (!Guid.TryParse(id, out Guid g)) return false;
                    nodeId = new NodeId(g, ns); return true;
                case 'b':
                    try { nodeId = new NodeId(Convert.FromBase64String(id), ns); return true; } catch (FormatException) { return false; }
                default: return false;
            }
        }

        public static string Format(uint namespaceIndex, IdType idType, object identifier)
        {
            var sb = new StringBuilder();
            if (namespaceIndex != 0) sb.Append("ns=").Append(namespaceIndex.ToString(CultureInfo.InvariantCulture)).Append(';');
            switch (idType)
            {
                case IdType.Numeric: sb.Append("i=").Append(((uint)identifier).ToString(CultureInfo.InvariantCulture)); break;
                case IdType.String: sb.Append("s=").Append((string)identifier); break;
                case IdType.Guid: sb.Append("g=").Append(((Guid)identifier).ToString()); break;
                default: sb.Append("b=").Append(Convert.ToBase64String((byte[])identifier)); break;
            }
            return sb.ToString();
        }

        public override string ToString() => Format(NamespaceIndex, IdType, Identifier);
        public string ToString(string format, IFormatProvider formatProvider) => ToString();

        public ExpandedNodeId ToExpandedNodeId(NamespaceTable namespaceTable)
        {
            string uri = namespaceTable != null && NamespaceIndex != 0 ? namespaceTable.GetString(NamespaceIndex) : null;
            return uri != null ? new ExpandedNodeId(IdType, Identifier, 0, uri, 0) : new ExpandedNodeId(this);
        }

        public int CompareTo(object obj)
        {
            NodeId other = obj as NodeId ?? (obj is ExpandedNodeId e && !e.IsAbsolute ? e.InnerNodeId : null);
            if (other == null) return IsNull(this) && obj == null ? 0 : 1;
            if (NamespaceIndex != other.NamespaceIndex) return NamespaceIndex.CompareTo(other.NamespaceIndex);
            if (IdType != other.IdType) return IdType.CompareTo(other.IdType);
            switch (IdType)
            {
                case IdType.Numeric: return ((uint)Identifier).CompareTo((uint)other.Identifier);
                case IdType.String: return string.CompareOrdinal((string)Identifier, (string)other.Identifier);
                case IdType.Guid: return ((Guid)Identifier).CompareTo((Guid)other.Identifier);
                default:
                    var a = (byte[])Identifier; var b = (byte[])other.Identifier;
                    for (int ii = 0; ii < Math.Min(a.Length, b.Length); ii++) if (a[ii] != b[ii]) return a[ii].CompareTo(b[ii]);
                    return a.Length.CompareTo(b.Length);
            }
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return IsNull(this);
            if (obj is NodeId || obj is ExpandedNodeId) return CompareTo(obj) == 0;
            return false;
        }

        public override int GetHashCode()
        {
            int h = IdType == IdType.Opaque ? Convert.ToBase64String((byte[])Identifier).GetHashCode() : Identifier.GetHashCode();
            return h ^ (NamespaceIndex << 16);
        }

        public static bool operator ==(NodeId a, NodeId b) => ReferenceEquals(a, null) ? ReferenceEquals(b, null) || IsNull(b) : a.Equals(b);
        public static bool operator !=(NodeId a, NodeId b) => !(a == b);
        public static implicit operator NodeId(uint value) => new NodeId(value);
        public object Clone() => this; // immutable
    }

    public class ExpandedNodeId : IComparable, IFormattable
    {
        public static readonly ExpandedNodeId Null = new ExpandedNodeId(NodeId.Null);

        public ExpandedNodeId() : this(NodeId.Null) { }
        public ExpandedNodeId(NodeId nodeId) { InnerNodeId = nodeId ?? NodeId.Null; }
        public ExpandedNodeId(uint value) : this(new NodeId(value)) { }
        public ExpandedNodeId(NodeId nodeId, string namespaceUri) : this(nodeId) { NamespaceUri = namespaceUri; }
        public ExpandedNodeId(IdType idType, object identifier, ushort namespaceIndex, string namespaceUri, uint serverIndex)
        {
            InnerNodeId = new NodeId(idType, identifier, namespaceIndex); NamespaceUri = namespaceUri; ServerIndex = serverIndex;
        }
        public ExpandedNodeId(IdType idType, object identifier, string namespaceUri)
            : this(idType, identifier, 0, namespaceUri, 0) { }
        public ExpandedNodeId(IdType idType, object identifier, string namespaceUri, ushort namespaceIndex)
            : this(idType, identifier, namespaceIndex, namespaceUri, 0) { }
        public ExpandedNodeId(object identifier, ushort namespaceIndex, string namespaceUri, uint serverIndex)
            : this(identifier is uint ? IdType.Numeric : identifier is Guid ? IdType.Guid : identifier is byte[] ? IdType.Opaque : IdType.String, identifier, namespaceIndex, namespaceUri, serverIndex) { }

        public NodeId InnerNodeId { get; }
        public string NamespaceUri { get; set; }
        public uint ServerIndex { get; set; }
        public ushort NamespaceIndex => InnerNodeId.NamespaceIndex;
        public IdType IdType => InnerNodeId.IdType;
        public object Identifier => InnerNodeId.Identifier;
        public bool IsAbsolute => !string.IsNullOrEmpty(NamespaceUri) || ServerIndex != 0;
        public bool IsNull => NodeId.IsNull(InnerNodeId) && !IsAbsolute;
        public static bool IsNullNodeId(ExpandedNodeId id) => ReferenceEquals(id, null) || id.IsNull;

        /// <summary>Resolves the namespace URI against the table; null when the URI is not in it or the node is on another server.</summary>
        public NodeId ToNodeId(NamespaceTable namespaceTable)
        {
            if (ServerIndex != 0) return null;
            if (string.IsNullOrEmpty(NamespaceUri)) return InnerNodeId;
            int index = namespaceTable != null ? namespaceTable.GetIndex(NamespaceUri) : -1;
            return index < 0 ? null : new NodeId(IdType, Identifier, (ushort)index);
        }

        public static NodeId ToNodeId(ExpandedNodeId id, NamespaceTable namespaceTable) => ReferenceEquals(id, null) ? null : id.ToNodeId(namespaceTable);

        public static ExpandedNodeId Parse(string text)
        {
            if (string.IsNullOrEmpty(text)) return Null;
            uint server = 0; string uri = null; string rest = text;
            if (rest.StartsWith("svr=", StringComparison.Ordinal)) { int s = rest.IndexOf(';'); server = uint.Parse(rest.Substring(4, s - 4), CultureInfo.InvariantCulture); rest = rest.Substring(s + 1); }
            if (rest.StartsWith("nsu=", StringComparison.Ordinal)) { int s = rest.IndexOf(';'); uri = Uri.UnescapeDataString(rest.Substring(4, s - 4)); rest = rest.Substring(s + 1); }
            var inner = NodeId.Parse(rest);
            return new ExpandedNodeId(inner.IdType, inner.Identifier, inner.NamespaceIndex, uri, server);
        }

        public override string ToString()
        {
            var sb = new StringBuilder();
            if (ServerIndex != 0) sb.Append("svr=").Append(ServerIndex).Append(';');
            if (!string.IsNullOrEmpty(NamespaceUri)) sb.Append("nsu=").Append(Uri.EscapeDataString(NamespaceUri)).Append(';').Append(NodeId.Format(0, IdType, Identifier));
            else sb.Append(InnerNodeId.ToString());
            return sb.ToString();
        }
        public string ToString(string format, IFormatProvider formatProvider) => ToString();

        public int CompareTo(object obj)
        {
            if (obj is NodeId n) return IsAbsolute ? 1 : InnerNodeId.CompareTo(n);
            if (!(obj is ExpandedNodeId e)) return 1;
            if (ServerIndex != e.ServerIndex) return ServerIndex.CompareTo(e.ServerIndex);
            int c = string.CompareOrdinal(NamespaceUri ?? "", e.NamespaceUri ?? "");
            return c != 0 ? c : InnerNodeId.CompareTo(e.InnerNodeId);
        }
        public override bool Equals(object obj) => obj == null ? IsNull : CompareTo(obj) == 0;
        public override int GetHashCode() => InnerNodeId.GetHashCode() ^ (NamespaceUri ?? "").GetHashCode();
        public static bool operator ==(ExpandedNodeId a, ExpandedNodeId b) => ReferenceEquals(a, null) ? ReferenceEquals(b, null) || b.IsNull : a.Equals(b);
        public static bool operator !=(ExpandedNodeId a, ExpandedNodeId b) => !(a == b);
        public static implicit operator ExpandedNodeId(NodeId nodeId) => nodeId == null ? null : new ExpandedNodeId(nodeId);
        public static implicit operator NodeId(ExpandedNodeId id) => id?.InnerNodeId;
    }

    public class QualifiedName : IComparable, ICloneable
    {
        public static readonly QualifiedName Null = new QualifiedName();
        public QualifiedName() { Name = null; }
        public QualifiedName(string name) : this(name, 0) { }
        public QualifiedName(string name, ushort namespaceIndex) { Name = name; NamespaceIndex = namespaceIndex; }
        public string Name { get; set; }
        public ushort NamespaceIndex { get; set; }
        public static bool IsNull(QualifiedName name) => ReferenceEquals(name, null) || (name.NamespaceIndex == 0 && string.IsNullOrEmpty(name.Name));
        /// <summary>Parses "N:Name" (namespace index before the colon) or a bare name.</summary>
        public static QualifiedName Parse(string text)
        {
            if (string.IsNullOrEmpty(text)) return Null;
            int colon = text.IndexOf(':');
            if (colon > 0 && ushort.TryParse(text.Substring(0, colon), NumberStyles.None, CultureInfo.InvariantCulture, out ushort ns)) return new QualifiedName(text.Substring(colon + 1), ns);
            return new QualifiedName(text);
        }
        public override string ToString() => NamespaceIndex != 0 ? NamespaceIndex.ToString(CultureInfo.InvariantCulture) + ":" + Name : Name ?? "";
        public int CompareTo(object obj)
        {
            if (!(obj is QualifiedName q)) return 1;
            return NamespaceIndex != q.NamespaceIndex ? NamespaceIndex.CompareTo(q.NamespaceIndex) : string.CompareOrdinal(Name, q.Name);
        }
        public override bool Equals(object obj) => obj is QualifiedName q ? CompareTo(q) == 0 : obj == null && IsNull(this);
        public override int GetHashCode() => (Name ?? "").GetHashCode() ^ NamespaceIndex;
        public static bool operator ==(QualifiedName a, QualifiedName b) => ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.Equals(b);
        public static bool operator !=(QualifiedName a, QualifiedName b) => !(a == b);
        public static implicit operator QualifiedName(string name) => new QualifiedName(name);
        public object Clone() => new QualifiedName(Name, NamespaceIndex);
    }

    public class LocalizedText : ICloneable
    {
        public static readonly LocalizedText Null = new LocalizedText();
        public LocalizedText() { }
        public LocalizedText(string text) { Text = text; }
        public LocalizedText(string locale, string text) { Locale = locale; Text = text; }
        /// <summary>A text with the resource key it is translated by.</summary>
        public LocalizedText(string key, string locale, string text) : this(locale, text) { Key = key; }
        public string Key { get; set; }
        public string Locale { get; set; }
        public string Text { get; set; }
        public static bool IsNullOrEmpty(LocalizedText value) => ReferenceEquals(value, null) || string.IsNullOrEmpty(value.Text);
        public override string ToString() => Text ?? "";
        public override bool Equals(object obj) => obj is LocalizedText l ? l.Text == Text && (l.Locale ?? "") == (Locale ?? "") : obj == null && IsNullOrEmpty(this);
        public override int GetHashCode() => (Text ?? "").GetHashCode();
        public static implicit operator LocalizedText(string text) => new LocalizedText(text);
        public object Clone() => new LocalizedText(Locale, Text);
    }

    /// <summary>The server's namespace URIs; the index of a URI is the NamespaceIndex of its nodes.</summary>
    public class StringTable : List<string>
    {
        public StringTable() { }
        public StringTable(IEnumerable<string> strings) : base(strings) { }
    }

    public class NamespaceTable : StringTable
    {
        public NamespaceTable() { Add(Namespaces.OpcUa); }
        public NamespaceTable(IEnumerable<string> uris) : base(uris) { }
        public string GetString(uint index) => index < Count ? this[(int)index] : null;
        public int GetIndex(string uri) => uri == null ? -1 : IndexOf(uri);
    }
}
