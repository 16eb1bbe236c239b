// Stand-in for small pieces of the OPC UA SDK server framework: disposable groups, the job queue
// and synchronization-context helpers, the translation (resource) manager, trace model types,
// secure channel audit data, the method-argument exception and other helpers the server uses.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>Disposes a group of disposables together.</summary>
    public class CompositeDisposable : IDisposable
    {
        private readonly List<IDisposable> m_items = new List<IDisposable>();
        public void Add(IDisposable item) { if (item != null) lock (m_items) m_items.Add(item); }
        public int Count { get { lock (m_items) return m_items.Count; } }
        public void Dispose()
        {
            IDisposable[] items;
            lock (m_items) { items = m_items.ToArray(); m_items.Clear(); }
            foreach (var item in items) item.Dispose();
        }
    }

    /// <summary>Disposables kept under a key; disposing the map disposes them all.</summary>
    public class DictionaryDisposable<TKey> : Dictionary<TKey, IDisposable>, IDisposable
    {
        /// <summary>Keeps the disposable under the key; one kept there before is disposed.</summary>
        public void Set(TKey key, IDisposable value)
        {
            if (TryGetValue(key, out var old) && !ReferenceEquals(old, value)) old?.Dispose();
            this[key] = value;
        }

        public void Dispose()
        {
            foreach (var item in Values) item?.Dispose();
            Clear();
        }
    }

    /// <summary>Runs queued jobs one at a time on the thread pool.</summary>
    public class JobQueue<T>
    {
        private readonly ConcurrentQueue<(T, Action<T>)> m_queue = new ConcurrentQueue<(T, Action<T>)>();
        private int m_running;
        public JobQueue() { }
        public JobQueue(object threadPool) { }
        public int MaxQueueLength { get; set; } = 10000;
        public int MaxCount { get => MaxQueueLength; set => MaxQueueLength = value; }
        public void Clear() { while (m_queue.TryDequeue(out _)) { } }

        public StatusCode TryEnqueue(T item, Action<T> job)
        {
            if (m_queue.Count >= MaxQueueLength) return StatusCodes.BadTooManyOperations;
            m_queue.Enqueue((item, job));
            if (Interlocked.CompareExchange(ref m_running, 1, 0) == 0) ThreadPool.QueueUserWorkItem(_ => Run());
            return StatusCodes.Good;
        }

        private void Run()
        {
            while (true)
            {
                while (m_queue.TryDequeue(out var entry)) entry.Item2(entry.Item1);
                Interlocked.Exchange(ref m_running, 0);
                if (m_queue.IsEmpty || Interlocked.CompareExchange(ref m_running, 1, 0) != 0) return;
            }
        }
    }

    /// <summary>Posts callbacks to a synchronization context (the caller's, else the thread pool).</summary>
    public class SynchronizationContextPoster : IDisposable
    {
        /// <summary>Runs the function on the context and gives its result.</summary>
        public Task<T> RunAsync<T>(Func<T> function)
        {
            var tcs = new TaskCompletionSource<T>(TaskCreationOptions.RunContinuationsAsynchronously);
            Post(() => { try { tcs.SetResult(function()); } catch (Exception e) { tcs.SetException(e); } });
            return tcs.Task;
        }

        public Task<T> RunAsync<T>(Func<T> function, TaskCreationOptions options)
        {
            var tcs = new TaskCompletionSource<T>(options);
            Post(() => { try { tcs.SetResult(function()); } catch (Exception e) { tcs.SetException(e); } });
            return tcs.Task;
        }

        /// <summary>Runs the asynchronous function on the context and gives its result when it completes.</summary>
        public Task<T> RunAsync<T>(Func<Task<T>> function)
        {
            var tcs = new TaskCompletionSource<Task<T>>(TaskCreationOptions.RunContinuationsAsynchronously);
            Post(() => { try { tcs.SetResult(function()); } catch (Exception e) { tcs.SetException(e); } });
            return tcs.Task.Unwrap();
        }

        public Task RunAsync(Action action) => RunAsync(() => { action(); return true; });
        public void Dispose() { }
        private readonly SynchronizationContext m_context;
        public SynchronizationContextPoster(SynchronizationContext context) { m_context = context; }
        public static SynchronizationContextPoster Create() => new SynchronizationContextPoster(SynchronizationContext.Current);
        public void Post(Action action)
        {
            if (m_context != null) m_context.Post(_ => action(), null);
            else ThreadPool.QueueUserWorkItem(_ => action());
        }
        public void Post(SendOrPostCallback callback, object state)
        {
            if (m_context != null) m_context.Post(callback, state);
            else ThreadPool.QueueUserWorkItem(s => callback(s), state);
        }
    }

    /// <summary>Runs posted callbacks on the thread pool.</summary>
    public class ThreadPoolSynchronizationContext : SynchronizationContext
    {
        public ThreadPoolSynchronizationContext() { }
        public ThreadPoolSynchronizationContext(object threadPool) { }
        public override void Post(SendOrPostCallback d, object state) => ThreadPool.QueueUserWorkItem(s => d(s), state);
        public override void Send(SendOrPostCallback d, object state) => d(state);
    }

    /// <summary>Thrown by a method implementation for a bad input argument; the server reports it on that argument.</summary>
    public class MethodCallArgumentException : ArgumentException
    {
        public MethodCallArgumentException(string argumentName, string message) : base(message, argumentName) { Error = StatusCodes.BadInvalidArgument; }
        public MethodCallArgumentException(string argumentName, StatusCode statusCode) : base(statusCode.ToString(), argumentName) { Error = statusCode; }
        public MethodCallArgumentException(string argumentName, StatusCode statusCode, string message) : base(message, argumentName) { Error = statusCode; }
        public string ArgumentName => ParamName;
        public StatusCode Error { get; private set; }
    }


    /// <summary>Texts under a key, one a locale, with a fallback to the text given.</summary>
    public class ResourceManager : ITranslationManager
    {
        private readonly Dictionary<string, Dictionary<string, string>> m_texts = new Dictionary<string, Dictionary<string, string>>();
        public ResourceManager(ApplicationInstanceBase application) { }

        public void Add(string key, string locale, string text)
        {
            lock (m_texts)
            {
                if (!m_texts.TryGetValue(key, out var table)) m_texts[key] = table = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                table[locale ?? ""] = text;
            }
        }

        public void Add(uint statusCode, string locale, string text) => Add(StatusCodes.GetBrowseName(statusCode) ?? statusCode.ToString(), locale, text);

        /// <summary>The code with its text in a preferred locale (by its symbolic id, or the text it carries).</summary>
        public StatusCode Translate(IList<string> preferredLocales, StatusCode statusCode)
        {
            var symbolic = statusCode.DiagnosticInfo?.SymbolicIdText ?? StatusCodes.GetBrowseName(statusCode.Code) ?? statusCode.Code.ToString("X8");
            var text = Translate(preferredLocales, symbolic, statusCode.DiagnosticInfo?.Text?.Text ?? statusCode.Message ?? symbolic);
            return new StatusCode(statusCode.Code, symbolic, statusCode.DiagnosticInfo?.NamespaceUriText, text, statusCode.DiagnosticInfo?.AdditionalInfo ?? statusCode.Message, statusCode.DiagnosticInfo?.InnerStatusCode ?? default(StatusCode));
        }

        public LocalizedText Translate(IList<string> preferredLocales, string key, string text, params object[] args)
        {
            lock (m_texts)
            {
                if (key != null && m_texts.TryGetValue(key, out var table))
                {
                    foreach (var locale in preferredLocales ?? new string[0])
                        if (locale != null && table.TryGetValue(locale, out var found)) return new LocalizedText(locale, Format(found, args));
                    foreach (var pair in table) return new LocalizedText(pair.Key, Format(pair.Value, args));
                }
            }
            return text == null ? null : new LocalizedText(Format(text, args));
        }

        /// <summary>The text in a preferred locale where its key has one, else as given.</summary>
        public LocalizedText Translate(IList<string> preferredLocales, LocalizedText text)
            => text?.Key != null ? Translate(preferredLocales, text.Key, text.Text) : text;

        private static string Format(string text, object[] args)
        {
            if (args == null || args.Length == 0) return text;
            try { return string.Format(System.Globalization.CultureInfo.InvariantCulture, text, args); } catch (FormatException) { return text; }
        }
    }

    /// <summary>What a secure channel event reports for auditing.</summary>
    public class SecureChannelData : EventArgs
    {
        public DateTime ActionTimeStamp { get; set; } = DateTime.UtcNow;
        public string ClientAuditEntryId { get; set; }
        public string SecureChannelId { get; set; }
        public StatusCode StatusCodeId { get; set; }
        public bool Status { get; set; } = true;
    }

    public class OpenSecureChannelData : SecureChannelData
    {
        public byte[] ClientCertificate { get; set; }
        public string ClientThumbprint { get; set; }
        public int RequestType { get; set; }
        public double RequestedLifetime { get; set; }
        public MessageSecurityMode SecurityMode { get; set; }
        public string SecurityProfileUri { get; set; }
    }

    public class CloseSecureChannelData : SecureChannelData { }

    public enum InitMode { FromModelToNode = 0, FromNodeToModel = 1 }

    public enum TransactionErrorType { Unknown = 0, Rejected = 1, Failed = 2 }
}

namespace NormeTra.UaBase
{
    /// <summary>Translates texts and status codes into the locales a client prefers.</summary>
    public interface ITranslationManager
    {
        LocalizedText Translate(IList<string> preferredLocales, LocalizedText text);
        LocalizedText Translate(IList<string> preferredLocales, string key, string text, params object[] args);
        StatusCode Translate(IList<string> preferredLocales, StatusCode statusCode);
    }
}

namespace NormeTra.UaServer.Model
{
    public enum TraceLevel { None = 0, Error = 1, Warning = 2, SystemInfo = 3, System = SystemInfo, Info = 4, InterfaceCall = 5, Constructor = 6, ProgramFlow = 7, Data = 8 }

    /// <summary>The methods of the server's trace configuration object.</summary>
    public interface ITraceObjectMethods
    {
        StatusCode Configure(RequestContext context, TraceObjectModel model, uint maxEntriesPerLog, byte maxLogFileBackups, bool fastTrace);
        StatusCode SetTraceLevel(RequestContext context, TraceObjectModel model, bool masterTraceEnabled, NormeTra.UaServer.TraceLevel defaultTraceLevel);
    }

    /// <summary>The server's trace configuration object.</summary>
    public class TraceObjectModel : BaseObjectModel
    {
        public TraceObjectModel() : this(null) { }
        public TraceObjectModel(TraceObjectModel template, DummyArgument dummy = null) : base(template) { }
        public ITraceObjectMethods TraceObjectMethods { get; set; }
        public bool MasterTraceEnabled { get; set; }
        public NormeTra.UaServer.TraceLevel DefaultTraceLevel { get; set; }
        public uint MaxEntriesPerLog { get; set; }
        public byte MaxLogFileBackups { get; set; }
        public bool FastTrace { get; set; }
    }
}

namespace NormeTra.UaServer
{
    public enum TraceLevel { None = 0, Error = 1, Warning = 2, SystemInfo = 3, System = SystemInfo, Info = 4, InterfaceCall = 5, Constructor = 6, ProgramFlow = 7, Data = 8 }
}

namespace NormeTra.UaServer
{
    /// <summary>What a server application carries for the server's PubSub (the connection provider of its transports).</summary>
    public static class ApplicationInstanceServerExtensions
    {
        private static readonly System.Runtime.CompilerServices.ConditionalWeakTable<ApplicationInstanceBase, IPubSubConnectionProvider> s_providers = new();

        public static void SetPubSubConnectionProvider(this ApplicationInstanceBase application, IPubSubConnectionProvider provider) => s_providers.AddOrUpdate(application, provider);

        extension(ApplicationInstanceBase application)
        {
            /// <summary>The PubSub connection provider set for the application; null where none is (then the server runs no PubSub).</summary>
            public IPubSubConnectionProvider PubSubConnectionProvider => s_providers.TryGetValue(application, out var provider) ? provider : null;
        }
    }
}

namespace NormeTra.UaServer
{
    /// <summary>The permissions a node grants, by the numeric ids of the roles (RequestContext.RoleIds).</summary>
    public interface IRolePermissions
    {
        bool HasAccess(IEnumerable<uint> roleIds, PermissionTypeDataType permissions);
        PermissionTypeDataType GetPermissions(IEnumerable<uint> roleIds);
    }

    /// <summary>The permissions of a node evaluated against the server's roles; AttributeValue is the RolePermissions attribute they came from.</summary>
    public class RolePermissions : IRolePermissions
    {
        private readonly Dictionary<uint, PermissionTypeDataType> m_byRole;
        private RolePermissions(Dictionary<uint, PermissionTypeDataType> byRole, RolePermissionTypeCollection attributeValue) { m_byRole = byRole; AttributeValue = attributeValue; }
        public RolePermissionTypeCollection AttributeValue { get; }

        public PermissionTypeDataType GetPermissions(IEnumerable<uint> roleIds)
        {
            var result = PermissionTypeDataType.None;
            foreach (var id in roleIds ?? Enumerable.Empty<uint>()) if (m_byRole.TryGetValue(id, out var p)) result |= p;
            return result;
        }

        public bool HasAccess(IEnumerable<uint> roleIds, PermissionTypeDataType permissions) => (GetPermissions(roleIds) & permissions) == permissions;

        /// <summary>Maps the role permissions (by role node id) onto the roles' numeric ids; roles the server does not have are left out. Null for no permissions.</summary>
        public static IRolePermissions Evaluate(IEnumerable<RolePermissionType> rolePermissions, Dictionary<NodeId, RoleModel> roles)
        {
            if (rolePermissions == null) return null;
            var byRole = new Dictionary<uint, PermissionTypeDataType>();
            foreach (var p in rolePermissions)
            {
                if (p?.RoleId == null || roles == null || !roles.TryGetValue(p.RoleId, out var role)) continue;
                byRole[role.Id] = (byRole.TryGetValue(role.Id, out var existing) ? existing : PermissionTypeDataType.None) | p.Permissions;
            }
            return new RolePermissions(byRole, new RolePermissionTypeCollection(rolePermissions));
        }
    }

    /// <summary>Who may access a node by user and group scopes (from NodeSet access information).</summary>
    public interface INodeAccessInfo
    {
        bool HasAccess(PermissionTypeDataType permissions, IEnumerable<uint> scopeIds, MessageSecurityMode securityMode);
    }

    public static class NodeAccessInfoUtils
    {
        public static PermissionTypeDataType PermissionTypeFromPermissionTypeDataType(PermissionTypeDataType type) => type;
    }
}

namespace NormeTra.UaServer
{
    /// <summary>Node access information of a NodeSet: the access masks of users and groups by their scope ids, and of all others.</summary>
    public class NodeAccessInfo : INodeAccessInfo
    {
        private readonly Dictionary<uint, PermissionTypeDataType> m_byScope = new Dictionary<uint, PermissionTypeDataType>();
        private readonly PermissionTypeDataType m_others;

        public NodeAccessInfo(NormeTra.UaSchema.NodeAccessInfo info, IScopeMapper scopeMapper)
        {
            foreach (var entry in (info?.User ?? new NormeTra.UaSchema.NodeAccessEntry[0]).Concat(info?.Group ?? new NormeTra.UaSchema.NodeAccessEntry[0]))
                if (entry?.Name != null && scopeMapper != null) m_byScope[scopeMapper.GetScopeId(entry.Name)] = (PermissionTypeDataType)entry.AccessMask;
            m_others = (PermissionTypeDataType)(info?.Others ?? 0);
        }

        public bool HasAccess(PermissionTypeDataType permissions, IEnumerable<uint> scopeIds, MessageSecurityMode securityMode)
        {
            var granted = m_others;
            foreach (var id in scopeIds ?? Enumerable.Empty<uint>()) if (m_byScope.TryGetValue(id, out var p)) granted |= p;
            return (granted & permissions) == permissions;
        }
    }
}
