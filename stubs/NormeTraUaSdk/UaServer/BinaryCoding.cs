// Stand-in for the SDK's OPC UA binary encoder and decoder, as far as the server's file-based
// models use them: structures are written field by field (public settable properties in declared
// order) with the UA binary rules for built-in scalars, strings, byte strings and arrays.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    internal static class BinaryCodingFields
    {
        public static PropertyInfo[] Of(Type type) =>
            type.GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .Where(p => p.CanRead && p.CanWrite && p.GetIndexParameters().Length == 0)
                .OrderBy(p => p.MetadataToken).ToArray();

        /// <summary>Only the SDK's own types, built-in scalars and arrays or lists of those are written or read by type name.</summary>
        public static void CheckAllowed(Type type)
        {
            Type element = ElementType(type);
            if (element != null && element != type) { CheckAllowed(element); return; }
            string assembly = type.Assembly.GetName().Name ?? string.Empty;
            bool sdk = assembly.StartsWith("NormeTra.", StringComparison.Ordinal);
            bool builtIn = type.IsPrimitive || type.IsEnum && sdk || type == typeof(string) || type == typeof(byte[]) || type == typeof(DateTime) || type == typeof(Guid);
            if (!sdk && !builtIn) throw new StatusException(StatusCodes.BadDecodingError);
        }

        public static Type ElementType(Type type)
        {
            if (type.IsArray) return type.GetElementType();
            for (Type t = type; t != null; t = t.BaseType)
                if (t.IsGenericType && t.GetGenericTypeDefinition() == typeof(List<>)) return t.GetGenericArguments()[0];
            return null;
        }
    }

    public class BinaryEncoder
    {
        private readonly BinaryWriter m_writer;
        public BinaryEncoder(Stream stream, MessageContext context) { m_writer = new BinaryWriter(stream, Encoding.UTF8, true); Context = context; }
        public MessageContext Context { get; }

        public void WriteEncodeable(string fieldName, object value, Type systemType)
        {
            Type type = systemType ?? value?.GetType() ?? throw new ArgumentNullException(nameof(value));
            WriteStructure(value ?? Activator.CreateInstance(type), type);
            m_writer.Flush();
        }

        private void WriteStructure(object value, Type type)
        {
            foreach (var p in BinaryCodingFields.Of(type)) WriteValue(p.GetValue(value), p.PropertyType);
        }

        private void WriteValue(object value, Type type)
        {
            Type u = Nullable.GetUnderlyingType(type) ?? type;
            if (u.IsEnum) { m_writer.Write(Convert.ToInt32(value ?? 0)); return; }
            switch (value ?? DefaultOf(u))
            {
                case bool v: m_writer.Write(v); return;
                case byte v: m_writer.Write(v); return;
                case sbyte v: m_writer.Write(v); return;
                case short v: m_writer.Write(v); return;
                case ushort v: m_writer.Write(v); return;
                case int v: m_writer.Write(v); return;
                case uint v: m_writer.Write(v); return;
                case long v: m_writer.Write(v); return;
                case ulong v: m_writer.Write(v); return;
                case float v: m_writer.Write(v); return;
                case double v: m_writer.Write(v); return;
                // UA Binary (OPC UA Part 6) writes 0 for every date at or before the FILETIME
                // epoch and Int64.MaxValue for dates at the upper limit. This stub writes 0 only
                // for DateTime.MinValue and passes every other date, after ToUniversalTime, to
                // ToFileTimeUtc.
                case DateTime v: m_writer.Write(v == DateTime.MinValue ? 0L : v.ToUniversalTime().ToFileTimeUtc()); return;
                case Guid v: m_writer.Write(v.ToByteArray()); return;
            }
            if (u == typeof(string)) { WriteBytes(value == null ? null : Encoding.UTF8.GetBytes((string)value)); return; }
            if (u == typeof(byte[])) { WriteBytes((byte[])value); return; }
            Type element = BinaryCodingFields.ElementType(u);
            if (element != null)
            {
                if (value == null) { m_writer.Write(-1); return; }
                var list = (IList)value;
                m_writer.Write(list.Count);
                foreach (var item in list) WriteValue(item, element);
                return;
            }
            if (u == typeof(Variant)) { WriteTyped(((Variant)value).Value); return; }
            if (u.IsClass || u.IsInterface) { WriteTyped(value); return; }
            if (u.IsValueType && BinaryCodingFields.Of(u).Length > 0) { WriteStructure(value, u); return; }
            throw new StatusException(StatusCodes.BadEncodingError);
        }

        /// <summary>A value whose type the field does not fix: its type name, then the value (null: no name).</summary>
        private void WriteTyped(object value)
        {
            if (value == null) { WriteBytes(null); return; }
            Type t = value.GetType();
            BinaryCodingFields.CheckAllowed(t);
            WriteBytes(Encoding.UTF8.GetBytes(t.AssemblyQualifiedName));
            if (t.IsClass && t != typeof(string) && t != typeof(byte[]) && BinaryCodingFields.ElementType(t) == null) WriteStructure(value, t);
            else WriteValue(value, t);
        }

        private void WriteBytes(byte[] bytes)
        {
            if (bytes == null) { m_writer.Write(-1); return; }
            m_writer.Write(bytes.Length); m_writer.Write(bytes);
        }

        private static object DefaultOf(Type t) => t.IsValueType ? Activator.CreateInstance(t) : null;
    }

    public class BinaryDecoder
    {
        private readonly BinaryReader m_reader;
        public BinaryDecoder(Stream stream, MessageContext context) { m_reader = new BinaryReader(stream, Encoding.UTF8, true); Context = context; }
        public MessageContext Context { get; }

        public object ReadEncodeable(string fieldName, Type systemType)
        {
            try { return ReadStructure(systemType); }
            catch (EndOfStreamException) { throw new StatusException(StatusCodes.BadDecodingError); }
        }

        private object ReadStructure(Type type)
        {
            object value = Activator.CreateInstance(type);
            foreach (var p in BinaryCodingFields.Of(type)) p.SetValue(value, ReadValue(p.PropertyType));
            return value;
        }

        private object ReadValue(Type type)
        {
            Type u = Nullable.GetUnderlyingType(type) ?? type;
            if (u.IsEnum) return Enum.ToObject(u, m_reader.ReadInt32());
            if (u == typeof(bool)) return m_reader.ReadBoolean();
            if (u == typeof(byte)) return m_reader.ReadByte();
            if (u == typeof(sbyte)) return m_reader.ReadSByte();
            if (u == typeof(short)) return m_reader.ReadInt16();
            if (u == typeof(ushort)) return m_reader.ReadUInt16();
            if (u == typeof(int)) return m_reader.ReadInt32();
            if (u == typeof(uint)) return m_reader.ReadUInt32();
            if (u == typeof(long)) return m_reader.ReadInt64();
            if (u == typeof(ulong)) return m_reader.ReadUInt64();
            if (u == typeof(float)) return m_reader.ReadSingle();
            if (u == typeof(double)) return m_reader.ReadDouble();
            // UA Binary reads Int64.MaxValue as the largest date. This stub maps only values at or
            // below zero to DateTime.MinValue and passes every positive value to
            // DateTime.FromFileTimeUtc, whose range ends at DateTime.MaxValue's file time.
            if (u == typeof(DateTime)) { long t = m_reader.ReadInt64(); return t <= 0 ? DateTime.MinValue : DateTime.FromFileTimeUtc(t); }
            if (u == typeof(Guid)) return new Guid(m_reader.ReadBytes(16));
            if (u == typeof(string)) { var b = ReadBytes(); return b == null ? null : Encoding.UTF8.GetString(b); }
            if (u == typeof(byte[])) return ReadBytes();
            Type element = BinaryCodingFields.ElementType(u);
            if (element != null)
            {
                int count = m_reader.ReadInt32();
                if (count < 0) return null;
                if (Context != null && Context.MaxArrayLength > 0 && count > Context.MaxArrayLength) throw new StatusException(StatusCodes.BadEncodingLimitsExceeded);
                if (u.IsArray)
                {
                    var array = Array.CreateInstance(element, count);
                    for (int i = 0; i < count; i++) array.SetValue(ReadValue(element), i);
                    return array;
                }
                var list = (IList)Activator.CreateInstance(u);
                for (int i = 0; i < count; i++) list.Add(ReadValue(element));
                return list;
            }
            if (u == typeof(Variant)) return new Variant(ReadTyped());
            if (u.IsClass || u.IsInterface) return ReadTyped();
            if (u.IsValueType && BinaryCodingFields.Of(u).Length > 0) return ReadStructure(u);
            throw new StatusException(StatusCodes.BadDecodingError);
        }

        private object ReadTyped()
        {
            var name = ReadBytes();
            if (name == null) return null;
            Type t = Type.GetType(Encoding.UTF8.GetString(name), false) ?? throw new StatusException(StatusCodes.BadDecodingError);
            BinaryCodingFields.CheckAllowed(t);
            if (t.IsClass && t != typeof(string) && t != typeof(byte[]) && BinaryCodingFields.ElementType(t) == null) return ReadStructure(t);
            return ReadValue(t);
        }

        private byte[] ReadBytes()
        {
            int length = m_reader.ReadInt32();
            if (length < 0) return null;
            if (length > m_reader.BaseStream.Length - m_reader.BaseStream.Position) throw new StatusException(StatusCodes.BadDecodingError);
            return m_reader.ReadBytes(length);
        }
    }

    /// <summary>A file holding one encoded value (Part 14's UABinaryFileDataType): the namespace table it was
    /// written with, and the body. The stand-in's encoding carries the type names of values whose type the
    /// field does not fix, so files are readable by this stand-in only.</summary>
    public class UABinaryFileDataType
    {
        public StringCollection Namespaces { get; set; } = new StringCollection();
        public StringCollection SchemaLocations { get; set; } = new StringCollection();
        public KeyValuePairCollection FileHeader { get; set; } = new KeyValuePairCollection();
        public Variant Body { get; set; }

        /// <summary>
        /// The standard UABinaryFileDataType also encodes the structure, enumeration and simple
        /// data type descriptions, SchemaLocation and FileHeader. This stub writes only Namespaces
        /// and the body, so SchemaLocations and FileHeader are neither saved nor read back.
        /// </summary>
        public void Write(Stream stream, MessageContext context, bool leaveOpen)
        {
            var body = Body.Value is ExtensionObject eo ? eo.Body : Body.Value;
            var file = new FileContents { Namespaces = Namespaces, Body = body };
            new BinaryEncoder(stream, context).WriteEncodeable(null, file, typeof(FileContents));
            if (!leaveOpen) stream.Dispose();
        }

        /// <summary>Reads a file; the body is given as an extension object, with the namespace table it was written with
        /// (the standard namespace first).</summary>
        public static UABinaryFileDataType Read(Stream stream, MessageContext context, out NamespaceTable namespaceUris)
        {
            var file = (FileContents)new BinaryDecoder(stream, context).ReadEncodeable(null, typeof(FileContents));
            namespaceUris = new NamespaceTable();
            foreach (var uri in file.Namespaces ?? new StringCollection()) namespaceUris.Add(uri);
            return new UABinaryFileDataType { Namespaces = file.Namespaces, Body = new Variant(file.Body == null ? null : new ExtensionObject(file.Body)) };
        }

        public static UABinaryFileDataType Load(string filePath, MessageContext context)
        {
            using var stream = File.OpenRead(filePath);
            return Read(stream, context, out _);
        }

        public static void Save(string filePath, object body, MessageContext context)
        {
            var directory = Path.GetDirectoryName(Path.GetFullPath(filePath));
            if (!string.IsNullOrEmpty(directory)) Directory.CreateDirectory(directory);
            using var stream = File.Create(filePath);
            var uris = context?.NamespaceUris?.Skip(1) ?? Enumerable.Empty<string>();
            new UABinaryFileDataType { Namespaces = new StringCollection(uris), Body = new Variant(body) }.Write(stream, context, true);
        }

        /// <summary>What is encoded: the namespaces, then the body with its type.</summary>
        public class FileContents
        {
            public StringCollection Namespaces { get; set; }
            public object Body { get; set; }
        }
    }

    public interface ITrustListAsyncMethods
    {
        System.Threading.Tasks.Task<StatusCode> AddCertificateAsync(RequestContext context, TrustListModel model, byte[] certificate, bool isTrustedCertificate, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<CloseAndUpdateAsyncResult> CloseAndUpdateAsync(RequestContext context, TrustListModel model, uint fileHandle, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<OpenWithMasksAsyncResult> OpenWithMasksAsync(RequestContext context, TrustListModel model, uint masks, System.Threading.CancellationToken cancellationToken);
        System.Threading.Tasks.Task<StatusCode> RemoveCertificateAsync(RequestContext context, TrustListModel model, string thumbprint, bool isTrustedCertificate, System.Threading.CancellationToken cancellationToken);
    }

    public struct CloseAndUpdateAsyncResult { public StatusCode StatusCode; public bool ApplyChangesRequired; }
    public struct OpenWithMasksAsyncResult { public StatusCode StatusCode; public uint FileHandle; }
}
