// Stand-in for the OPC UA SDK base's application object (ApplicationInstanceBase) with its
// certificate handling (own certificate created on demand, trusted store, CertificateValidator,
// UntrustedCertificate event), EndpointConfiguration, the SDK licence manager and Utils.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using NormeTra.UaSchema;

namespace NormeTra.UaBase
{
    public class UntrustedCertificateEventArgs : EventArgs
    {
        public UntrustedCertificateEventArgs(ICertificate certificate, StatusCode validationError) { Certificate = certificate; ValidationError = validationError; }
        public ICertificate Certificate { get; }
        public StatusCode ValidationError { get; }
        public bool Accept { get; set; }
        public bool Persist { get; set; }
    }

    public delegate void UntrustedCertificateEventHandler(object sender, UntrustedCertificateEventArgs e);

    /// <summary>Transport limits of a channel.</summary>
    public class EndpointConfiguration
    {
        public EndpointConfiguration() { }
        public EndpointConfiguration(EndpointConfiguration other)
        {
            if (other == null) return;
            OperationTimeout = other.OperationTimeout; ChannelLifetime = other.ChannelLifetime; MaxMessageSize = other.MaxMessageSize;
            MaxBufferSize = other.MaxBufferSize; MaxStringLength = other.MaxStringLength; MaxByteStringLength = other.MaxByteStringLength;
            MaxArrayLength = other.MaxArrayLength; SecurityTokenLifetime = other.SecurityTokenLifetime;
        }
        public int OperationTimeout { get; set; } = 120000;
        public int ChannelLifetime { get; set; } = 120000;
        public int MaxMessageSize { get; set; } = 16777216;
        public int MaxBufferSize { get; set; } = 65535;
        public int MaxStringLength { get; set; }
        public int MaxByteStringLength { get; set; }
        public int MaxArrayLength { get; set; }
        public int SecurityTokenLifetime { get; set; } = 3600000;
        public ICertificate Certificate { get; set; }
        public CertificateValidator CertificateValidator { get; set; }
        public string TrustedCertificateStore { get; set; }
    }

    /// <summary>Checks a peer certificate: trusted when it is in the trusted store, else the application's
    /// UntrustedCertificate handlers decide.</summary>
    public class CertificateValidator
    {
        private readonly ApplicationInstanceBase m_application;
        public CertificateValidator(ApplicationInstanceBase application) { m_application = application; }

        private readonly HashSet<string> m_accepted = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>Accepts the certificate (by thumbprint) for this run, though it is not trusted.</summary>
        public void Accept(ICertificate certificate) { lock (m_accepted) m_accepted.Add(certificate.Thumbprint); }
        public void RemoveAcceptance(string thumbprint) { lock (m_accepted) m_accepted.Remove(thumbprint); }
        public bool IsAccepted(ICertificate certificate) { lock (m_accepted) return certificate != null && m_accepted.Contains(certificate.Thumbprint); }
        /// <summary>Validates a certificate without checking its application URI.</summary>
        public void Validate(ICertificate certificate) => Validate(certificate, null, null, null, null);
        public void Validate(ICertificate certificate, string applicationUri, object context) => Validate(certificate, null, applicationUri, null, context);

        /// <summary>
        /// The chain and endpointUrl arguments are ignored, and no signature, issuer-chain or
        /// revocation check is made. OPC UA certificate validation includes those steps. This stub
        /// only checks the validity period, the application URI and trust.
        /// </summary>
        public void Validate(ICertificate certificate, ICertificate[] chain, string applicationUri, string endpointUrl, object context)
        {
            if (certificate == null) throw new StatusException(StatusCodes.BadCertificateInvalid, "No certificate.");
            StatusCode error = StatusCodes.Good;
            var check = m_application.CertificateCheckSettings?.Default ?? new SingleCertificateCheckSettings();
            if (!check.DisableCertificateTimeInvalid && (DateTime.Now < certificate.NotBefore || DateTime.Now > certificate.NotAfter))
                error = new StatusCode(StatusCodes.BadCertificateTimeInvalid, "Certificate {0} is not valid now.", certificate.SubjectName);
            else if (!check.DisableApplicationUriCheck && !string.IsNullOrEmpty(applicationUri) && certificate.ApplicationUri != null && certificate.ApplicationUri != applicationUri)
                error = new StatusCode(StatusCodes.BadCertificateUriInvalid, "Certificate URI {0} does not match {1}.", certificate.ApplicationUri, applicationUri);
            else if (!m_application.IsTrusted(certificate) && !IsAccepted(certificate))
                error = new StatusCode(StatusCodes.BadCertificateUntrusted, "Certificate {0} is not trusted.", certificate.SubjectName);
            if (error.IsGood()) return;
            if (!m_application.RaiseUntrustedCertificate(certificate, error)) throw new StatusException(error);
        }
    }

    public class ApplicationLicenseException : Exception
    {
        public ApplicationLicenseException(string message) : base(message) { }
    }

    /// <summary>The SDK's licence registry. A process registers the licence file it embeds
    /// (AddProcessLicenses); the stand-in cannot read the SDK maker's licence format, so it keeps
    /// the text and checks only what it can: the resource is there, and a client names the
    /// product URI the SDK binds its licence to.</summary>
    public static class ApplicationLicenseManager
    {
        private static readonly System.Collections.Generic.List<string> s_licenses = new System.Collections.Generic.List<string>();

        /// <summary>Registers the licence embedded in the assembly under that name; throws when it is not there.</summary>
        public static void AddProcessLicenses(System.Reflection.Assembly assembly, string licenseName)
        {
            if (assembly == null) throw new ArgumentNullException(nameof(assembly));
            string resource = Array.Find(assembly.GetManifestResourceNames(), n => n.EndsWith(licenseName ?? "", StringComparison.OrdinalIgnoreCase));
            if (resource == null)
                throw new ApplicationLicenseException("The licence '" + licenseName + "' is not embedded in " + assembly.GetName().Name + ".");
            using (var stream = assembly.GetManifestResourceStream(resource))
            using (var reader = new StreamReader(stream))
            {
                string text = reader.ReadToEnd();
                if (string.IsNullOrWhiteSpace(text)) throw new ApplicationLicenseException("The licence '" + licenseName + "' is empty.");
                lock (s_licenses) s_licenses.Add(text);
            }
        }

        public static void CheckProductUri(ApplicationDescription description)
        {
            if (description == null || string.IsNullOrEmpty(description.ProductUri))
                throw new ApplicationLicenseException("The application has no ProductUri; the SDK licence cannot be checked.");
        }
    }

    public class ApplicationInstanceBase
    {
        private readonly object m_lock = new object();

        public ApplicationInstanceBase() { CertificateValidator = new CertificateValidator(this); }

        public static ApplicationInstanceBase Default { get; set; }

        public ISecurityProvider SecurityProvider { get; set; } = new BouncyCastleSecurityProvider();
        public bool AutoCreateCertificate { get; set; }
        public string ApplicationName { get; set; }
        public string ApplicationUri { get; set; }
        public string ProductName { get; set; }
        public string ProductUri { get; set; }
        public ApplicationType ApplicationType { get; set; } = ApplicationType.Client;
        public ICertificate ApplicationCertificate { get; private set; }
        public CertificateValidator CertificateValidator { get; }
        public EndpointConfiguration DefaultEndpointConfiguration { get; private set; } = new EndpointConfiguration();
        public IConfiguration Configuration { get; private set; }
        public CertificateCheckSettings CertificateCheckSettings => Configuration?.CertificateCheckSettings;
        public bool IsRunning { get; private set; }

        public event UntrustedCertificateEventHandler UntrustedCertificate;

        public void SetApplicationSettings(IConfiguration configuration)
        {
            Configuration = configuration ?? throw new ArgumentNullException(nameof(configuration));
            ApplicationName = configuration.ApplicationName;
            ApplicationUri = configuration.ApplicationUri;
            ProductName = configuration.ProductName;
            ProductUri = !string.IsNullOrEmpty(configuration.ProductUri) ? configuration.ProductUri
                : !string.IsNullOrEmpty(configuration.ProductName) ? "urn:" + configuration.ProductName : null;
            ApplicationType = configuration.ApplicationType;
            var t = configuration.TransportSettings;
            if (t != null)
            {
                DefaultEndpointConfiguration = new EndpointConfiguration
                {
                    OperationTimeout = (int)t.OperationTimeout, ChannelLifetime = (int)t.ChannelLifetime, MaxMessageSize = (int)t.MaxMessageSize,
                    MaxBufferSize = (int)t.MaxBufferSize, MaxStringLength = (int)t.MaxStringLength, MaxByteStringLength = (int)t.MaxByteStringLength,
                    MaxArrayLength = (int)t.MaxArrayLength, SecurityTokenLifetime = (int)t.SecurityTokenLifetime
                };
            }
            var trace = configuration.TraceSettings;
            if (trace != null) TraceControl.Level = trace.MasterTraceEnabled ? trace.DefaultTraceLevel : TraceLevel.None;
        }

        /// <summary>Loads the own certificate from its store (creating it when allowed) and marks the application running.</summary>
        public void Start()
        {
            lock (m_lock)
            {
                var id = Configuration?.ApplicationCertificate;
                if (id != null && !string.IsNullOrEmpty(id.StorePath))
                {
                    ApplicationCertificate = LoadOwnCertificate(id) ?? (AutoCreateCertificate ? CreateOwnCertificate(id) : null);
                }
                if (Default == null) Default = this;
                IsRunning = true;
            }
        }

        public void Stop() { IsRunning = false; }

        /// <summary>The settings the application was given (a server's base addresses, profiles and server settings among them).</summary>
        public ConfigurationInMemory ApplicationSettings => Configuration as ConfigurationInMemory;

        public T GetConfigurationExtension<T>(bool required, string name) where T : class => ApplicationSettings?.Get<T>();

        /// <summary>An in-memory configuration has no file: there is nothing to save.</summary>
        public void SaveConfiguration(bool overwrite) { }

        /// <summary>The server's endpoints: each base address with each enabled security profile (built by Start).</summary>
        public EndpointDescriptionCollection Endpoints { get; private set; }

        /// <summary>The certificate groups of a server: the default application group with the own certificate (built by Start).</summary>
        public List<CertificateGroup> CertificateGroups { get; } = new List<CertificateGroup>();

        public ICertificateStore TrustedStore => Store(Configuration?.TrustedCertificateStore);
        public ICertificateStore IssuerStore => Store(Configuration?.IssuerCertificateStore);
        public ICertificateStore RejectedStore => Store(Configuration?.RejectedCertificatesStore);
        private static ICertificateStore Store(CertificateStoreIdentifier id) => string.IsNullOrEmpty(id?.StorePath) ? null : new DirectoryCertificateStore(id.StorePath);

        /// <summary>Makes the new certificate the application's own one.</summary>
        public void ChangeCertificate(ICertificate oldCertificate, ICertificate newCertificate)
        {
            lock (m_lock) if (newCertificate != null) ApplicationCertificate = newCertificate;
        }

        public ISecurityGroupProviderService SecurityGroupProviderService { get; set; }

        /// <summary>Starts the application, then the server on it; the callback (if any) runs when the server has started.</summary>
        public void Start(ISessionServer server, WaitCallback callback, object callbackData, bool runAsService)
        {
            Start();
            Endpoints = BuildEndpoints();
            BuildCertificateGroups();
            server?.Start(this);
            callback?.Invoke(callbackData);
        }

        private EndpointDescriptionCollection BuildEndpoints()
        {
            var result = new EndpointDescriptionCollection();
            var settings = ApplicationSettings;
            if (settings?.BaseAddresses == null) return result;
            var identity = settings.ServerSettings?.UserIdentity;
            var description = new ApplicationDescription
            {
                ApplicationUri = ApplicationUri, ProductUri = ProductUri, ApplicationName = new LocalizedText(ApplicationName),
                ApplicationType = ApplicationType, DiscoveryUrls = new StringCollection(settings.BaseAddresses)
            };
            var profiles = settings.SecurityProfiles != null && settings.SecurityProfiles.Count > 0
                ? settings.SecurityProfiles.Where(p => p.Enabled).Select(p => p.ProfileUri).ToList()
                : new List<string> { SecurityPolicyUris.None };
            foreach (var address in settings.BaseAddresses)
            {
                foreach (var profile in profiles)
                {
                    bool none = profile == SecurityPolicyUris.None;
                    var tokens = new UserTokenPolicyCollection();
                    if (identity == null || identity.EnableAnonymous) tokens.Add(new UserTokenPolicy(UserTokenType.Anonymous));
                    if (identity != null && identity.EnableUserName) tokens.Add(new UserTokenPolicy(UserTokenType.UserName) { SecurityPolicyUri = profile });
                    if (identity != null && identity.EnableCertificate) tokens.Add(new UserTokenPolicy(UserTokenType.Certificate) { SecurityPolicyUri = profile });
                    // Every endpoint is given the UA TCP binary transport profile, whatever the
                    // scheme of its base address. In OPC UA, an https base address would be
                    // described by an HTTPS transport profile instead.
                    result.Add(new EndpointDescription
                    {
                        EndpointUrl = address, Server = description, ServerCertificate = ApplicationCertificate?.GetRawData(false),
                        SecurityMode = none ? MessageSecurityMode.None : MessageSecurityMode.SignAndEncrypt, SecurityPolicyUri = profile,
                        UserIdentityTokens = tokens, TransportProfileUri = "http://opcfoundation.org/UA-Profile/Transport/uatcp-uasc-uabinary",
                        SecurityLevel = (byte)(none ? 0 : 1)
                    });
                }
            }
            return result;
        }

        private void BuildCertificateGroups()
        {
            CertificateGroups.Clear();
            var id = Configuration?.ApplicationCertificate;
            var group = new CertificateGroup
            {
                Name = "DefaultApplicationGroup", Id = ObjectIds.ServerConfiguration_CertificateGroups_DefaultApplicationGroup,
                TrustedStoreLocation = Configuration?.TrustedCertificateStore?.StorePath, IssuersStoreLocation = Configuration?.IssuerCertificateStore?.StorePath,
                RejectedStoreLocation = Configuration?.RejectedCertificatesStore?.StorePath
            };
            group.CertificateTypes.Add(new CertificateGroup.CertificateType
            {
                Id = ObjectTypeIds.ApplicationCertificateType, StorePath = id?.StorePath, SubjectName = id?.SubjectName, Thumbprint = ApplicationCertificate?.Thumbprint
            });
            CertificateGroups.Add(group);
        }

        private static string OwnPfxPath(CertificateIdentifier id) => Path.Combine(id.StorePath, "private", "own.pfx");

        private static ICertificate LoadOwnCertificate(CertificateIdentifier id)
        {
            string path = OwnPfxPath(id);
            if (!File.Exists(path)) return null;
            var cert = X509CertificateLoader.LoadPkcs12FromFile(path, null, X509KeyStorageFlags.Exportable);
            return cert.NotAfter > DateTime.Now ? new Certificate(cert) : null;
        }

        private ICertificate CreateOwnCertificate(CertificateIdentifier id)
        {
            using (var rsa = RSA.Create(2048))
            {
                string subject = string.IsNullOrEmpty(id.SubjectName) ? "CN=" + ApplicationName : id.SubjectName;
                if (!subject.Contains("=")) subject = "CN=" + subject;
                var request = new CertificateRequest(subject, rsa, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1);
                var san = new SubjectAlternativeNameBuilder();
                if (!string.IsNullOrEmpty(ApplicationUri)) san.AddUri(new Uri(ApplicationUri));
                san.AddDnsName(Environment.MachineName);
                request.CertificateExtensions.Add(san.Build());
                request.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, true));
                request.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment | X509KeyUsageFlags.DataEncipherment | X509KeyUsageFlags.NonRepudiation, true));
                var cert = request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(5));
                Directory.CreateDirectory(Path.Combine(id.StorePath, "private"));
                Directory.CreateDirectory(Path.Combine(id.StorePath, "certs"));
                File.WriteAllBytes(OwnPfxPath(id), cert.Export(X509ContentType.Pkcs12));
                File.WriteAllBytes(Path.Combine(id.StorePath, "certs", "own.der"), cert.RawData);
                return new Certificate(X509CertificateLoader.LoadPkcs12(cert.Export(X509ContentType.Pkcs12), null, X509KeyStorageFlags.Exportable));
            }
        }

        /// <summary>True when the certificate (by thumbprint) is in the trusted store's certs folder, or is the own one.</summary>
        public bool IsTrusted(ICertificate certificate)
        {
            // Trust is decided only by an exact thumbprint match with the own certificate or with
            // a file in the trusted certs folder. A certificate issued by a CA that sits in the
            // trusted store is therefore not trusted here. An OPC UA trust list also admits
            // certificates whose issuer chain leads to a trusted CA.
            if (ApplicationCertificate != null && ApplicationCertificate.Thumbprint == certificate.Thumbprint) return true;
            string store = Configuration?.TrustedCertificateStore?.StorePath;
            if (string.IsNullOrEmpty(store)) return false;
            string folder = Path.Combine(store, "certs");
            if (!Directory.Exists(folder)) return false;
            foreach (var file in Directory.GetFiles(folder))
            {
                try { if (X509CertificateLoader.LoadCertificateFromFile(file).Thumbprint == certificate.Thumbprint) return true; }
                catch (CryptographicException) { }
            }
            return false;
        }

        internal bool RaiseUntrustedCertificate(ICertificate certificate, StatusCode error)
        {
            var handler = UntrustedCertificate;
            if (handler == null) return false;
            var e = new UntrustedCertificateEventArgs(certificate, error);
            handler(this, e);
            return e.Accept;
        }
    }

    public static partial class Utils
    {
        public static long GetTickCount() => Environment.TickCount64;
        public static int IncrementIdentifier(ref int identifier) => Interlocked.Increment(ref identifier);
        public static uint IncrementIdentifier(ref long identifier) => (uint)Interlocked.Increment(ref identifier);
    }
}
