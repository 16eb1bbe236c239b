// Stand-in for the OPC UA SDK base's server application pieces: the server an application starts
// (ISessionServer), certificate groups and directory certificate stores (trusted, issuer,
// rejected: one DER file a certificate in a "certs" folder, as the application's own store keeps
// its certificate), and the security group provider service.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace NormeTra.UaBase
{
    /// <summary>A server that an application starts and stops.</summary>
    public interface ISessionServer
    {
        void Start(ApplicationInstanceBase application);
        void Stop();
    }

    public interface ISecurityGroupProviderService
    {
        IPubSubSecurityGroupProvider GetSecurityGroupProvider(ApplicationInstanceBase application, IKeyCredentialProvider keyCredentialProvider);
    }

    /// <summary>A group of certificates the server uses and trusts (store locations and certificate types).</summary>
    public class CertificateGroup
    {
        public string Name { get; set; }
        public NodeId Id { get; set; }
        public string TrustedStoreLocation { get; set; }
        public string IssuersStoreLocation { get; set; }
        public string RejectedStoreLocation { get; set; }
        public List<CertificateType> CertificateTypes { get; set; } = new List<CertificateType>();

        public class CertificateType
        {
            public NodeId Id { get; set; }
            public string StorePath { get; set; }
            public string SubjectName { get; set; }
            public string Thumbprint { get; set; }
            public string[] Domains { get; set; }
            public string HashAlgorithm { get; set; } = "SHA256";
            public string PublicKeyAlgorithm { get; set; } = "RSA";
        }
    }

    /// <summary>A certificate revocation list as read from its DER encoding.</summary>
    public interface ICertificateRevocationList
    {
        byte[] RawData { get; }
        string IssuerName { get; }
    }

    internal sealed class CertificateRevocationList : ICertificateRevocationList
    {
        public CertificateRevocationList(byte[] rawData) { RawData = rawData; IssuerName = ReadIssuer(rawData); }
        public byte[] RawData { get; }
        public string IssuerName { get; }

        /// <summary>The issuer of a DER CRL: the distinguished name after the optional version in the TBSCertList.</summary>
        private static string ReadIssuer(byte[] der)
        {
            try
            {
                var reader = new System.Formats.Asn1.AsnReader(der, System.Formats.Asn1.AsnEncodingRules.DER).ReadSequence();
                var tbs = reader.ReadSequence();
                if (tbs.PeekTag().HasSameClassAndValue(System.Formats.Asn1.Asn1Tag.Integer)) tbs.ReadInteger();
                tbs.ReadSequence();
                return new X500DistinguishedName(tbs.ReadEncodedValue().ToArray()).Name;
            }
            catch (Exception e) when (e is System.Formats.Asn1.AsnContentException || e is CryptographicException) { return null; }
        }
    }

    public interface ICertificateStore : IDisposable, IEnumerable<ICertificate>
    {
        IList<ICertificateRevocationList> GetCRLs(ICertificate issuer);
        void AddCRLs(IEnumerable<ICertificateRevocationList> crls, bool replaceExisting);
        string StorePath { get; }
        ICertificate Find(string thumbprint, bool includePrivateKey);
        ICertificate Find(string subjectName, string thumbprint, bool includePrivateKey, string password);
        void Add(ICertificate certificate, bool overwrite, bool includePrivateKey, string password);
        bool Remove(string thumbprint);
        ICertificateRevocationList ParseCRL(byte[] rawData);
        IList<ICertificateRevocationList> GetCRLs();
        void AddCRLs(IEnumerable<ICertificateRevocationList> crls);
    }

    /// <summary>Certificates as DER files in StorePath/certs (and PFX files with their key in StorePath/private), CRLs in StorePath/crl.</summary>
    public class DirectoryCertificateStore : ICertificateStore
    {
        public DirectoryCertificateStore(string storePath) { StorePath = storePath; }
        public string StorePath { get; }
        private string Certs => Path.Combine(StorePath, "certs");
        private string Private => Path.Combine(StorePath, "private");
        private string Crls => Path.Combine(StorePath, "crl");

        private IEnumerable<(string File, X509Certificate2 Cert)> All(bool includePrivateKey)
        {
            string folder = includePrivateKey ? Private : Certs;
            if (!Directory.Exists(folder)) yield break;
            foreach (var file in Directory.GetFiles(folder))
            {
                X509Certificate2 cert = null;
                try
                {
                    cert = includePrivateKey ? X509CertificateLoader.LoadPkcs12FromFile(file, null, X509KeyStorageFlags.Exportable) : X509CertificateLoader.LoadCertificateFromFile(file);
                }
                catch (CryptographicException) { }
                if (cert != null) yield return (file, cert);
            }
        }

        public ICertificate Find(string thumbprint, bool includePrivateKey) => Find(null, thumbprint, includePrivateKey, null);

        public ICertificate Find(string subjectName, string thumbprint, bool includePrivateKey, string password)
        {
            foreach (var (_, cert) in All(includePrivateKey))
            {
                bool match = !string.IsNullOrEmpty(thumbprint) ? string.Equals(cert.Thumbprint, thumbprint, StringComparison.OrdinalIgnoreCase)
                    : !string.IsNullOrEmpty(subjectName) && cert.Subject.IndexOf(subjectName.StartsWith("CN=", StringComparison.Ordinal) ? subjectName : "CN=" + subjectName, StringComparison.OrdinalIgnoreCase) >= 0;
                if (match) return new Certificate(cert);
            }
            return null;
        }

        public void Add(ICertificate certificate, bool overwrite, bool includePrivateKey, string password)
        {
            if (certificate == null) throw new ArgumentNullException(nameof(certificate));
            string folder = includePrivateKey ? Private : Certs;
            string file = Path.Combine(folder, certificate.Thumbprint + (includePrivateKey ? ".pfx" : ".der"));
            if (File.Exists(file) && !overwrite) throw new StatusException(StatusCodes.BadAlreadyExists, "The certificate {0} is in the store already.", certificate.Thumbprint);
            Directory.CreateDirectory(folder);
            File.WriteAllBytes(file, certificate.GetRawData(includePrivateKey));
        }

        public bool Remove(string thumbprint)
        {
            bool removed = false;
            foreach (var (file, cert) in All(false).Concat(All(true)).ToList())
            {
                if (string.Equals(cert.Thumbprint, thumbprint, StringComparison.OrdinalIgnoreCase)) { File.Delete(file); removed = true; }
            }
            return removed;
        }

        public ICertificateRevocationList ParseCRL(byte[] rawData)
        {
            if (rawData == null || rawData.Length == 0) throw new StatusException(StatusCodes.BadCertificateInvalid, "The CRL is empty.");
            return new CertificateRevocationList(rawData);
        }

        public IList<ICertificateRevocationList> GetCRLs(ICertificate issuer)
            => GetCRLs().Where(c => issuer == null || SecurityUtils.CompareDistinguishedName(c.IssuerName, issuer.SubjectName)).ToList();

        public void AddCRLs(IEnumerable<ICertificateRevocationList> crls, bool replaceExisting)
        {
            if (replaceExisting && Directory.Exists(Crls)) foreach (var f in Directory.GetFiles(Crls)) File.Delete(f);
            AddCRLs(crls);
        }

        public IEnumerator<ICertificate> GetEnumerator() => All(false).Select(c => (ICertificate)new Certificate(c.Cert)).ToList().GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
        public void Dispose() { }

        public IList<ICertificateRevocationList> GetCRLs()
            => Directory.Exists(Crls) ? Directory.GetFiles(Crls).Select(f => (ICertificateRevocationList)new CertificateRevocationList(File.ReadAllBytes(f))).ToList() : new List<ICertificateRevocationList>();

        public void AddCRLs(IEnumerable<ICertificateRevocationList> crls)
        {
            Directory.CreateDirectory(Crls);
            foreach (var crl in crls ?? Enumerable.Empty<ICertificateRevocationList>())
                File.WriteAllBytes(Path.Combine(Crls, Convert.ToHexString(SHA1.HashData(crl.RawData)) + ".crl"), crl.RawData);
        }
    }
}

namespace NormeTra.UaBase
{
    /// <summary>Checks certificates (a server's user certificates) against trusted and issuer stores.</summary>
    public interface ICertificateValidator
    {
        void Validate(ICertificate certificate);
        void Accept(ICertificate certificate, StatusCode error);
        void RemoveAcceptance(string thumbprint);
    }

    public class CertificateValidatorSettings
    {
        public ICertificateStore TrustedStore { get; set; }
        public ICertificateStore IssuersStore { get; set; }
        public ICertificateStore RejectedStore { get; set; }
        public bool CacheAfterValidation { get; set; }
        public NormeTra.UaSchema.SingleCertificateCheckSettings DefaultCheckSettings { get; set; }
        public Dictionary<string, NormeTra.UaSchema.SingleCertificateCheckSettings> PerCertificateCheckSettings { get; set; }
    }

    /// <summary>Raised when a certificate fails validation; Accept lets it pass.</summary>
    public class CertificateValidationEventArgs : EventArgs
    {
        public CertificateValidationEventArgs(ICertificate certificate, StatusCode error) { Certificate = certificate; Error = error; }
        public ICertificate Certificate { get; private set; }
        public StatusCode Error { get; private set; }
        public StatusCode StatusCode => Error;
        public string Thumbprint => Certificate?.Thumbprint;
        public bool Accept { get; set; }
        public bool AcceptAll { get; set; }
        public ICertificateValidator CertificateValidator { get; set; }
        public ICertificateStore TrustedStore { get; set; }
        public ICertificateStore IssuerStore { get; set; }
        public IList<ICertificate> Issuers { get; set; }
    }

    /// <summary>Trusted where the certificate (by thumbprint) is in the trusted store, or its issuer is in the issuer store; else ValidationError may accept it.</summary>
    public class DefaultCertificateValidator : ICertificateValidator
    {
        private readonly ISecurityProvider m_provider;
        private readonly CertificateValidatorSettings m_settings;
        private readonly HashSet<string> m_accepted = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

        public DefaultCertificateValidator(ISecurityProvider provider, CertificateValidatorSettings settings, bool rejectUnknown)
        {
            m_provider = provider; m_settings = settings ?? new CertificateValidatorSettings();
        }

        public event EventHandler<CertificateValidationEventArgs> ValidationError;
        public CertificateValidatorSettings Settings => m_settings;

        public void Accept(ICertificate certificate, StatusCode error) { lock (m_accepted) m_accepted.Add(certificate.Thumbprint); }
        public void RemoveAcceptance(string thumbprint) { lock (m_accepted) m_accepted.Remove(thumbprint); }

        public void Validate(ICertificate certificate)
        {
            if (certificate == null) throw new StatusException(StatusCodes.BadCertificateInvalid);
            lock (m_accepted) if (m_accepted.Contains(certificate.Thumbprint)) return;
            StatusCode error = StatusCodes.Good;
            var check = m_settings.DefaultCheckSettings ?? new NormeTra.UaSchema.SingleCertificateCheckSettings();
            // This stub checks only the validity period and a trust-list match. A certificate
            // counts as trusted when its thumbprint is in the trusted store, or when any
            // issuer-store certificate's subject name equals its issuer name. The chain's
            // signatures, revocation lists, key usage, host name and application URI are not
            // checked, although OPC UA certificate validation checks all of them.
            if (!check.DisableCertificateTimeInvalid && (DateTime.Now < certificate.NotBefore || DateTime.Now > certificate.NotAfter)) error = StatusCodes.BadCertificateTimeInvalid;
            else if (m_settings.TrustedStore?.Find(certificate.Thumbprint, false) == null
                && !(m_settings.IssuersStore?.Any(i => SecurityUtils.CompareDistinguishedName(i.SubjectName, certificate.X509.Issuer)) ?? false))
                error = StatusCodes.BadCertificateUntrusted;
            if (error == StatusCodes.Good) return;
            var e = new CertificateValidationEventArgs(certificate, error) { CertificateValidator = this, TrustedStore = m_settings.TrustedStore, IssuerStore = m_settings.IssuersStore };
            ValidationError?.Invoke(this, e);
            if (e.Accept || e.AcceptAll) { if (m_settings.CacheAfterValidation) Accept(certificate, error); return; }
            try { m_settings.RejectedStore?.Add(certificate, true, false, null); } catch (StatusException) { }
            throw new StatusException(error);
        }
    }
}

namespace NormeTra.UaBase.Security
{
    /// <summary>The security namespace the server imports; the certificate types it uses are in NormeTra.UaBase.</summary>
    internal static class SecurityNamespace { }
}
