// Stand-in for small OPC UA SDK utilities the server uses: disposables built from actions, the
// ArrayOf list, file path helpers, platform helpers, the history data structures and the data
// change and aggregate monitoring filters.
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>Runs an action once when disposed.</summary>
    public sealed class AnonymousDisposable : IDisposable
    {
        private Action m_action;
        public AnonymousDisposable(Action action) { m_action = action; }
        public void Dispose() => System.Threading.Interlocked.Exchange(ref m_action, null)?.Invoke();
    }

    /// <summary>Holds one disposable, set once; disposing it disposes what it holds (also when set later).</summary>
    public sealed class SingleAssignmentDisposable : IDisposable
    {
        private readonly object m_lock = new object();
        private IDisposable m_inner;
        private bool m_disposed;
        public IDisposable Disposable
        {
            get { lock (m_lock) return m_inner; }
            set
            {
                bool dispose;
                lock (m_lock) { if (m_inner != null) throw new InvalidOperationException("The disposable is set already."); m_inner = value; dispose = m_disposed; }
                if (dispose) value?.Dispose();
            }
        }
        public void Dispose()
        {
            IDisposable inner;
            lock (m_lock) { if (m_disposed) return; m_disposed = true; inner = m_inner; }
            inner?.Dispose();
        }
    }

    /// <summary>How a model mapping reads a value from the application.</summary>
    public delegate DataValue ModelMappingGetValueHandler(IMapperContext context);
}

namespace NormeTra.UaBase
{
    public class ArrayOf<T> : List<T>
    {
        public ArrayOf() { }
        public ArrayOf(IEnumerable<T> items) : base(items) { }
    }

    public class LocalizedTextCollection : List<LocalizedText>
    {
        public LocalizedTextCollection() { }
        public LocalizedTextCollection(IEnumerable<LocalizedText> items) : base(items) { }
    }

    public class FilePathSettings
    {
        public bool ReturnValidButMissing { get; set; }
        public bool SuppressExceptions { get; set; }
    }

    /// <summary>Relative paths are taken from the application's folder.</summary>
    public static class FilePathUtils
    {
        private static string Resolve(string path) => string.IsNullOrEmpty(path) ? path : Path.IsPathRooted(path) ? path : Path.Combine(AppContext.BaseDirectory, path);

        public static string GetAbsoluteFilePath(string filePath, FilePathSettings settings = null)
        {
            var full = Resolve(filePath);
            if (full == null || File.Exists(full) || (settings?.ReturnValidButMissing ?? false)) return full;
            if (settings?.SuppressExceptions ?? false) return null;
            throw new FileNotFoundException("The file does not exist.", full);
        }

        public static string GetAbsoluteDirectoryPath(string directoryPath, FilePathSettings settings = null)
        {
            var full = Resolve(directoryPath);
            if (full == null || Directory.Exists(full) || (settings?.ReturnValidButMissing ?? false) || (settings?.SuppressExceptions ?? false)) return full;
            throw new DirectoryNotFoundException("The directory does not exist: " + full);
        }
    }

    public static class PlatformUtils
    {
        public static string GetExecutableName() => Path.GetFileNameWithoutExtension(Environment.ProcessPath ?? AppDomain.CurrentDomain.FriendlyName);
        public static RSA GetPublicKey(ICertificate certificate) => certificate?.X509?.GetRSAPublicKey();
    }

    public class HistoryData
    {
        public DataValueCollection DataValues { get; set; } = new DataValueCollection();
    }

    public class HistoryModifiedData : HistoryData
    {
        public List<ModificationInfo> ModificationInfos { get; set; } = new List<ModificationInfo>();
    }

    public class ModificationInfo
    {
        public DateTime ModificationTime { get; set; }
        public HistoryUpdateType UpdateType { get; set; }
        public string UserName { get; set; }
    }

    public enum HistoryUpdateType { Insert = 1, Replace = 2, Update = 3, Delete = 4 }

    public class DataChangeFilter : MonitoringFilter
    {
        public DataChangeTrigger Trigger { get; set; } = DataChangeTrigger.StatusValue;
        public uint DeadbandType { get; set; }
        public double DeadbandValue { get; set; }
    }

    public class AggregateFilter : MonitoringFilter
    {
        public DateTime StartTime { get; set; }
        public NodeId AggregateType { get; set; }
        public double ProcessingInterval { get; set; }
        public NormeTra.UaServer.AggregateConfiguration AggregateConfiguration { get; set; }
    }
}
