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
    }

    internal sealed class CertificateRevocationList : ICertificateRevocationList
    {
        public CertificateRevocationList(byte[] rawData) { RawData = rawData; }
        public byte[] RawData { get; }
    }

    public interface ICertificateStore
    {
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
