// Stand-in for the OPC UA SDK's configuration schema (NormeTra.UaSchema): the application
// settings an application is started with (IConfiguration, ConfigurationInMemory and its parts).
using System;
using System.Collections.Generic;
using NormeTra.UaBase;

namespace NormeTra.UaSchema
{
    /// <summary>
    /// Holds the configuration as plain settable properties, some with defaults such as a Directory
    /// store type and transport sizes and timeouts, and has no loading or validation. The
    /// per-certificate dictionary matches thumbprint keys case-insensitively, BuildIndex has an
    /// empty body, and ClientSettings and SessionSettings have no members.
    /// </summary>
    public enum TraceLevel { None = 0, Error = 1, Warning = 2, SystemInfo = 3, System = SystemInfo, Info = 4, InterfaceCall = 5, Data = 6, ProgramFlow = 7, All = 8, Constructor = 9 }

    public interface IConfiguration
    {
        string ApplicationName { get; }
        string ApplicationUri { get; }
        string ProductName { get; }
        string ProductUri { get; }
        NormeTra.UaBase.ApplicationType ApplicationType { get; }
        CertificateIdentifier ApplicationCertificate { get; }
        CertificateStoreIdentifier TrustedCertificateStore { get; }
        CertificateStoreIdentifier IssuerCertificateStore { get; }
        CertificateStoreIdentifier RejectedCertificatesStore { get; }
        CertificateCheckSettings CertificateCheckSettings { get; }
        ClientSettings ClientSettings { get; }
        ThreadPoolSettings ThreadPoolSettings { get; }
        TraceSettings TraceSettings { get; }
        TransportSettings TransportSettings { get; }
        SessionSettings SessionSettings { get; }
    }

    public partial class ConfigurationInMemory : IConfiguration
    {
        public string ApplicationName { get; set; }
        public string ApplicationUri { get; set; }
        public string ProductName { get; set; }
        public string ProductUri { get; set; }
        public NormeTra.UaBase.ApplicationType ApplicationType { get; set; }
        public CertificateIdentifier ApplicationCertificate { get; set; }
        public CertificateStoreIdentifier TrustedCertificateStore { get; set; }
        public CertificateStoreIdentifier IssuerCertificateStore { get; set; }
        public CertificateStoreIdentifier RejectedCertificatesStore { get; set; }
        public CertificateCheckSettings CertificateCheckSettings { get; set; }
        public ClientSettings ClientSettings { get; set; }
        public ThreadPoolSettings ThreadPoolSettings { get; set; }
        public TraceSettings TraceSettings { get; set; }
        public TransportSettings TransportSettings { get; set; }
        public SessionSettings SessionSettings { get; set; }
    }

    public class CertificateStoreIdentifier
    {
        public string StoreType { get; set; } = "Directory";
        public string StorePath { get; set; }
    }

    public class CertificateIdentifier : CertificateStoreIdentifier
    {
        public string SubjectName { get; set; }
        public string Thumbprint { get; set; }
    }

    public class SingleCertificateCheckSettings
    {
        public bool DisableDomainCheck { get; set; }
        public bool DisableApplicationUriCheck { get; set; }
        public bool DisableCertificateRevocationUnknown { get; set; }
        public bool DisableCertificateIssuerRevocationUnknown { get; set; }
        public bool DisableCertificateTimeInvalid { get; set; }
        public bool DisableCertificateIssuerTimeInvalid { get; set; }
    }

    public class CertificateCheckSettings
    {
        public SingleCertificateCheckSettings Default { get; set; } = new SingleCertificateCheckSettings();
        /// <summary>Settings for single certificates, by thumbprint.</summary>
        public Dictionary<string, SingleCertificateCheckSettings> PerCertificateSettings { get; set; } = new Dictionary<string, SingleCertificateCheckSettings>(StringComparer.OrdinalIgnoreCase);
        /// <summary>Makes the per-certificate settings ready for lookup (they are kept by thumbprint already).</summary>
        public void BuildIndex() { }
    }

    public class ClientSettings { }
    public class SessionSettings { }

    public class ThreadPoolSettings
    {
        public uint MaxRequestCount { get; set; }
        public uint MaxThreadCount { get; set; }
        public uint MinThreadCount { get; set; }
    }

    public class ModuleTraceSettings
    {
        public string ModuleName { get; set; }
        public bool TraceEnabled { get; set; }
        public TraceLevel TraceLevel { get; set; }
    }

    public class TraceSettings
    {
        public TraceLevel DefaultTraceLevel { get; set; } = TraceLevel.Warning;
        public bool MasterTraceEnabled { get; set; }
        public ModuleTraceSettings[] ModuleSettings { get; set; }
        public string TraceFile { get; set; }
        public int MaxLogFileBackups { get; set; }
        public uint MaxEntriesPerLog { get; set; } = 100000;
        public bool FastTrace { get; set; }
        public OnlineTraceConfiguration OnlineConfiguration { get; set; }
    }

    public class TransportSettings
    {
        public uint MaxBufferSize { get; set; } = 65535;
        public uint MaxStringLength { get; set; }
        public uint MaxByteStringLength { get; set; }
        public uint MaxArrayLength { get; set; }
        public uint MaxMessageSize { get; set; } = 16777216;
        public uint OperationTimeout { get; set; } = 120000;
        public uint ChannelLifetime { get; set; } = 120000;
        public uint InactiveChannelLifetime { get; set; }
        public uint MaxChannelCount { get; set; }
        public uint SecurityTokenLifetime { get; set; } = 3600000;
    }
}
