// Stand-in for the OPC UA SDK client's small types: connection enums, events and their
// arguments, UserIdentity, BrowseContext, the trace module, and the result holders of the
// History, Query and Transfer calls.
using System;
using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using NormeTra.UaBase;

namespace NormeTra.UaBase
{
    /// <summary>Gives encoders the namespace table of the connection a value belongs to.</summary>
    public interface IMapperContext
    {
        NamespaceTable NamespaceUris { get; }
    }
}

namespace NormeTra.UaClient
{
    public class TraceClientModuleInfo : ITraceModuleInfo { public string Name => "NormeTra.Client"; }
    public class TraceClientModule : TraceBase<TraceClientModuleInfo> { }
    internal class Trace : TraceBase<TraceClientModuleInfo> { }

    public enum SecuritySelection { None = 0, BestAvailable = 1, Highest = 2, BestPerformance = 3 }
    public enum RetryInitialConnect { No = 0, Yes = 1 }
    public enum ValidateEndpoints { No = 0, Yes = 1 }
    public enum SubscriptionCleanupPolicy { Delete = 0, Keep = 1 }
    public enum UserIdentityType { Anonymous = 0, UserName = 1, Certificate = 2, XmlToken = 3 }

    public enum ServerConnectionStatus
    {
        Disconnected = 0, Connected = 1, ConnectionWarningWatchdogTimeout = 2, ConnectionErrorClientReconnect = 3,
        ServerShutdownInProgress = 4, ServerShutdown = 5, SessionAutomaticallyRecreated = 6, Connecting = 7, LicenseExpired = 8, ReconnectStarted = 9
    }

    public enum SubscriptionConnectionStatus { Created = 0, Deleted = 1, Transferring = 2, Transferred = 3, Error = 4 }

    public class ServerConnectionStatusUpdateEventArgs : EventArgs
    {
        public ServerConnectionStatusUpdateEventArgs(ServerConnectionStatus status, ServerConnectionStatus previousStatus, StatusCode error)
        { Status = status; PreviousStatus = previousStatus; Error = error; }
        public ServerConnectionStatus Status { get; }
        public ServerConnectionStatus PreviousStatus { get; }
        public StatusCode Error { get; }
    }
    public delegate void ServerConnectionStatusUpdateEventHandler(Session sender, ServerConnectionStatusUpdateEventArgs e);

    public class InsecureCredentialsEventArgs : EventArgs
    {
        public string EncryptionAlgorithm { get; set; }
        public byte[] ServerNonce { get; set; }
        public StatusCode StatusCode { get; set; }
        public bool AllowInsecureCredentials { get; set; }
    }
    public delegate void InsecureCredentialsEventHandler(Session sender, InsecureCredentialsEventArgs e);

    /// <summary>Who the session logs on as.</summary>
    public class UserIdentity
    {
        public UserIdentity() { IdentityType = UserIdentityType.Anonymous; }
        public UserIdentity(string userName, string password) { IdentityType = UserIdentityType.UserName; UserName = userName; Password = password; }
        public UserIdentity(ICertificate certificate) { IdentityType = UserIdentityType.Certificate; Certificate = certificate; }
        public UserIdentityType IdentityType { get; set; }
        public string UserName { get; set; }
        public string Password { get; set; }
        public ICertificate Certificate { get; set; }
        public string XmlToken { get; set; }
        public string XmlTokenType { get; set; }
        public override string ToString() => IdentityType == UserIdentityType.UserName ? IdentityType + ":" + UserName : IdentityType.ToString();
    }

    /// <summary>The browse options for one node.</summary>
    public class BrowseContext
    {
        public ViewDescription View { get; set; }
        public BrowseDirection BrowseDirection { get; set; } = BrowseDirection.Forward;
        public NodeId ReferenceTypeId { get; set; } = ReferenceTypeIds.HierarchicalReferences;
        public bool IncludeSubtypes { get; set; } = true;
        public uint NodeClassMask { get; set; }
        public uint ResultMask { get; set; } = (uint)BrowseResultMask.All;
        public uint MaxReferencesToReturn { get; set; }
    }

    public class HistoryDataReadResult { public StatusCode StatusCode { get; set; } public byte[] ContinuationPoint { get; set; } public List<DataValue> DataValues { get; set; } = new List<DataValue>(); }
    public class HistoryEventReadResult { public StatusCode StatusCode { get; set; } public byte[] ContinuationPoint { get; set; } public List<List<Variant>> Events { get; set; } = new List<List<Variant>>(); }
    public class HistoryDataUpdateResult { public StatusCode StatusCode { get; set; } public List<StatusCode> OperationResults { get; set; } = new List<StatusCode>(); }
    public class HistoryEventUpdateResult { public StatusCode StatusCode { get; set; } public List<StatusCode> OperationResults { get; set; } = new List<StatusCode>(); }
    public class TransferFromSessionResult { public Subscription Subscription { get; set; } public StatusCode StatusCode { get; set; } }
    public class QueryContext { public ViewDescription View { get; set; } public List<NodeTypeDescription> NodeTypes { get; set; } = new List<NodeTypeDescription>(); public ContentFilter Filter { get; set; } public uint MaxDataSetsToReturn { get; set; } public uint MaxReferencesToReturn { get; set; } }
    public class QueryValidationResult { public ParsingResultCollection Results { get; set; } public ContentFilterResult FilterResult { get; set; } }
    public class QueryResult { public List<QueryDataSet> QueryDataSets { get; set; } public byte[] ContinuationPoint { get; set; } public QueryValidationResult ValidationResult { get; set; } }
    public class QueryNextResult { public List<QueryDataSet> QueryDataSets { get; set; } public byte[] ContinuationPoint { get; set; } }
}
