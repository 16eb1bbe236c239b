// Stand-in for the OPC UA SDK base's security pieces, on System.Security.Cryptography:
// ICertificate/Certificate, ISecurityProvider (BouncyCastleSecurityProvider), crypto providers,
// SecurityPolicyUris, SecurityUtils (nonces, signatures, certificate loading) and the user
// identity tokens with their password encryption.
using System;
using System.Collections.Generic;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;

namespace NormeTra.UaBase
{
    public static class SecurityPolicyUris
    {
        public const string None = "http://opcfoundation.org/UA/SecurityPolicy#None";
        public const string Basic128Rsa15 = "http://opcfoundation.org/UA/SecurityPolicy#Basic128Rsa15";
        public const string Basic256 = "http://opcfoundation.org/UA/SecurityPolicy#Basic256";
        public const string Basic256Sha256 = "http://opcfoundation.org/UA/SecurityPolicy#Basic256Sha256";
        public const string Aes128_Sha256_RsaOaep = "http://opcfoundation.org/UA/SecurityPolicy#Aes128_Sha256_RsaOaep";
        public const string Aes256_Sha256_RsaPss = "http://opcfoundation.org/UA/SecurityPolicy#Aes256_Sha256_RsaPss";
    }

    public interface ICertificate
    {
        byte[] GetRawData(bool includePrivateKey);
        string Thumbprint { get; }
        string SubjectName { get; }
        string ApplicationUri { get; }
        DateTime NotBefore { get; }
        DateTime NotAfter { get; }
        X509Certificate2 X509 { get; }
        string Subject { get; }
        string CommonName { get; }
        IList<string> DomainNames { get; }
        X509Certificate2 InternalCertificate { get; }
        IList<ICertificate> Issuers { get; set; }
        string StorePath { get; set; }
    }

    /// <summary>An X.509 certificate; the application URI is read from its subject alternative name.</summary>
    public class Certificate : ICertificate
    {
        public Certificate(X509Certificate2 certificate) { X509 = certificate ?? throw new ArgumentNullException(nameof(certificate)); }
        /// <summary>The first certificate of DER data.</summary>
        public Certificate(byte[] data, bool throwOnError) : this(X509CertificateLoader.LoadCertificate(data)) { }
        /// <summary>A certificate with its private key from PFX data.</summary>
        public Certificate(byte[] pfxData, string password) : this(X509CertificateLoader.LoadPkcs12(pfxData, password, X509KeyStorageFlags.Exportable)) { }
        /// <summary>A certificate with its private key from a PFX file.</summary>
        public static ICertificate LoadPrivateKey(string pfxFilePath, string password)
            => new Certificate(X509CertificateLoader.LoadPkcs12FromFile(pfxFilePath, password, X509KeyStorageFlags.Exportable));
        public int PublicKeySize => X509.PublicKey.GetRSAPublicKey()?.KeySize ?? 0;
        public X509Certificate2 X509 { get; }
        public byte[] GetRawData(bool includePrivateKey) => includePrivateKey && X509.HasPrivateKey ? X509.Export(X509ContentType.Pkcs12) : X509.RawData;
        public string Thumbprint => X509.Thumbprint;
        public string SubjectName => X509.Subject;
        public string Subject => X509.Subject;
        public string CommonName => X509.GetNameInfo(X509NameType.SimpleName, false);
        public X509Certificate2 InternalCertificate => X509;
        public IList<ICertificate> Issuers { get; set; }
        public string StorePath { get; set; }
        /// <summary>The DNS names and IP addresses of the subject alternative name.</summary>
        public IList<string> DomainNames
        {
            get
            {
                var result = new List<string>();
                foreach (var ext in X509.Extensions)
                {
                    if (ext.Oid?.Value != "2.5.29.17") continue;
                    foreach (var part in new AsnEncodedData(ext.Oid, ext.RawData).Format(false).Split(','))
                    {
                        var p = part.Trim(); int eq = p.IndexOf('=') >= 0 ? p.IndexOf('=') : p.IndexOf(':');
                        if (eq > 0 && (p.StartsWith("DNS", StringComparison.OrdinalIgnoreCase) || p.StartsWith("IP", StringComparison.OrdinalIgnoreCase))) result.Add(p.Substring(eq + 1).Trim());
                    }
                }
                return result;
            }
        }
        public DateTime NotBefore => X509.NotBefore;
        public DateTime NotAfter => X509.NotAfter;
        public string ApplicationUri
        {
            get
            {
                foreach (var ext in X509.Extensions)
                {
                    if (ext.Oid?.Value != "2.5.29.17") continue;
                    var text = new AsnEncodedData(ext.Oid, ext.RawData).Format(false);
                    // "URI:urn:x, DNS:host" (Unix) or "URL=urn:x, DNS Name=host" (Windows)
                    foreach (var part in text.Split(new[] { ',', '\n' }, StringSplitOptions.RemoveEmptyEntries))
                    {
                        var p = part.Trim();
                        if (p.StartsWith("URI:", StringComparison.OrdinalIgnoreCase) || p.StartsWith("URL=", StringComparison.OrdinalIgnoreCase)) return p.Substring(4).Trim();
                    }
                }
                return null;
            }
        }
        public override string ToString() => SubjectName;
    }

    public class CryptoProviderSettings { public string SecurityProfileUri { get; set; } }

    public interface ICryptoProvider : IDisposable
    {
        string SecurityProfileUri { get; }
        byte[] Sign(ICertificate certificate, byte[] data);
        byte[] EncryptAsymmetric(ICertificate certificate, byte[] data);
        string AsymmetricSignatureAlgorithm { get; }
        string AsymmetricEncryptionAlgorithm { get; }
    }

    public interface ISecurityProvider
    {
        ICryptoProvider CreateCryptoProvider(CryptoProviderSettings settings);
        ICertificateFactory CreateCertificateFactory();
        ICertificateStore CreateCertificateStore(string storePath, bool noPrivateKeys, bool throwIfNotFound);
    }

    /// <summary>The security provider the engine chooses; here built on System.Security.Cryptography.</summary>
    public class BouncyCastleSecurityProvider : ISecurityProvider
    {
        public ICryptoProvider CreateCryptoProvider(CryptoProviderSettings settings) => new RsaCryptoProvider(settings?.SecurityProfileUri);
        public ICertificateFactory CreateCertificateFactory() => new CertificateFactory();
        public ICertificateStore CreateCertificateStore(string storePath, bool noPrivateKeys, bool throwIfNotFound)
            => SecurityUtils.CreateStore(this, storePath, noPrivateKeys, throwIfNotFound);
    }

    internal sealed class RsaCryptoProvider : ICryptoProvider
    {
        private readonly HashAlgorithmName m_hash;
        private readonly RSAEncryptionPadding m_encryption;
        private readonly RSASignaturePadding m_signature;

        public RsaCryptoProvider(string uri)
        {
            SecurityProfileUri = uri;
            switch (uri)
            {
                case SecurityPolicyUris.None:
                    m_hash = HashAlgorithmName.SHA256; m_encryption = null; m_signature = null; break;
                case SecurityPolicyUris.Basic128Rsa15:
                    m_hash = HashAlgorithmName.SHA1; m_encryption = RSAEncryptionPadding.Pkcs1; m_signature = RSASignaturePadding.Pkcs1;
                    AsymmetricSignatureAlgorithm = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"; AsymmetricEncryptionAlgorithm = "http://www.w3.org/2001/04/xmlenc#rsa-1_5"; break;
                case SecurityPolicyUris.Basic256:
                    m_hash = HashAlgorithmName.SHA1; m_encryption = RSAEncryptionPadding.OaepSHA1; m_signature = RSASignaturePadding.Pkcs1;
                    AsymmetricSignatureAlgorithm = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"; AsymmetricEncryptionAlgorithm = "http://www.w3.org/2001/04/xmlenc#rsa-oaep"; break;
                case SecurityPolicyUris.Basic256Sha256:
                case SecurityPolicyUris.Aes128_Sha256_RsaOaep:
                    m_hash = HashAlgorithmName.SHA256; m_encryption = RSAEncryptionPadding.OaepSHA1; m_signature = RSASignaturePadding.Pkcs1;
                    AsymmetricSignatureAlgorithm = "http://www.w3.org/2001/04/xmldsig-more#rsa-sha256"; AsymmetricEncryptionAlgorithm = "http://www.w3.org/2001/04/xmlenc#rsa-oaep"; break;
                case SecurityPolicyUris.Aes256_Sha256_RsaPss:
                    m_hash = HashAlgorithmName.SHA256; m_encryption = RSAEncryptionPadding.OaepSHA256; m_signature = RSASignaturePadding.Pss;
                    AsymmetricSignatureAlgorithm = "http://opcfoundation.org/UA/security/rsa-pss-sha2-256"; AsymmetricEncryptionAlgorithm = "http://opcfoundation.org/UA/security/rsa-oaep-sha2-256"; break;
                default:
                    throw new StatusException(StatusCodes.BadSecurityPolicyRejected, "Security policy '{0}' is not supported.", uri);
            }
        }

        public string SecurityProfileUri { get; }
        public string AsymmetricSignatureAlgorithm { get; }
        public string AsymmetricEncryptionAlgorithm { get; }

        public byte[] Sign(ICertificate certificate, byte[] data)
        {
            if (m_signature == null) return null;
            using (var rsa = certificate.X509.GetRSAPrivateKey() ?? throw new StatusException(StatusCodes.BadCertificateInvalid, "The certificate has no private key."))
                return rsa.SignData(data, m_hash, m_signature);
        }

        public byte[] EncryptAsymmetric(ICertificate certificate, byte[] data)
        {
            if (m_encryption == null) return data;
            // rsa.Encrypt handles a single RSA block, so in this stub longer input throws
            // CryptographicException, whereas OPC UA asymmetric encryption splits the plaintext
            // into as many blocks as it needs. With a 2048-bit key, one block holds 256 − 2·20 − 2
            // = 214 bytes for OAEP with SHA-1, 190 for OAEP with SHA-256 and 245 for PKCS#1 v1.5.
            // Seal adds 4 bytes of length and the nonce, so with a 32-byte nonce under
            // Basic256Sha256, a password of more than 214 − 4 − 32 = 178 UTF-8 bytes fails.
            using (var rsa = certificate.X509.GetRSAPublicKey()) return rsa.Encrypt(data, m_encryption);
        }

        public void Dispose() { }
    }

    public static partial class SecurityUtils
    {
        public static byte[] GetNonce(int length) { var n = new byte[length]; RandomNumberGenerator.Fill(n); return n; }

        public static byte[] Concat(byte[] a, byte[] b)
        {
            a = a ?? Array.Empty<byte>(); b = b ?? Array.Empty<byte>();
            var r = new byte[a.Length + b.Length];
            Buffer.BlockCopy(a, 0, r, 0, a.Length); Buffer.BlockCopy(b, 0, r, a.Length, b.Length);
            return r;
        }

        /// <summary>The first certificate of a DER blob (which may hold a chain), or null for none.</summary>
        public static ICertificate LoadCertificate(byte[] data, bool throwOnError)
        {
            var chain = LoadCertificateChain(data, throwOnError);
            return chain != null && chain.Length > 0 ? chain[0] : null;
        }

        public static ICertificate[] LoadCertificateChain(byte[] data) => LoadCertificateChain(data, false);

        private static ICertificate[] LoadCertificateChain(byte[] data, bool throwOnError)
        {
            if (data == null || data.Length == 0) return null;
            var list = new List<ICertificate>();
            try
            {
                // The blob is one DER certificate or several back to back (a chain): split by the
                // length of each outer SEQUENCE.
                int offset = 0;
                while (offset < data.Length)
                {
                    if (data[offset] != 0x30 || offset + 2 > data.Length) throw new CryptographicException("Not a DER certificate.");
                    int length = data[offset + 1], header = 2;
                    if ((length & 0x80) != 0)
                    {
                        int count = length & 0x7F;
                        length = 0;
                        for (int ii = 0; ii < count; ii++) length = (length << 8) | data[offset + 2 + ii];
                        header += count;
                    }
                    var der = new byte[header + length];
                    Buffer.BlockCopy(data, offset, der, 0, der.Length);
                    list.Add(new Certificate(X509CertificateLoader.LoadCertificate(der)));
                    offset += der.Length;
                }
            }
            catch (ArgumentException e)
            {
                if (throwOnError) throw new StatusException(StatusCodes.BadCertificateInvalid, e);
                return null;
            }
            catch (CryptographicException e)
            {
                if (throwOnError) throw new StatusException(StatusCodes.BadCertificateInvalid, e);
                return null;
            }
            return list.ToArray();
        }

        public static SignatureData Sign(ISecurityProvider provider, string securityPolicyUri, ICertificate certificate, byte[] data)
        {
            if (string.IsNullOrEmpty(securityPolicyUri) || securityPolicyUri == SecurityPolicyUris.None || certificate == null) return new SignatureData();
            using (var crypto = provider.CreateCryptoProvider(new CryptoProviderSettings { SecurityProfileUri = securityPolicyUri }))
                return new SignatureData { Algorithm = crypto.AsymmetricSignatureAlgorithm, Signature = crypto.Sign(certificate, data) };
        }
    }

    public class UserIdentityToken { public string PolicyId { get; set; } }
    public class AnonymousIdentityToken : UserIdentityToken { }

    /// <summary>User name and password; Encrypt seals the password (with the server nonce) for the server's key.</summary>
    public class UserNameIdentityToken : UserIdentityToken
    {
        public string UserName { get; set; }
        public byte[] Password { get; set; }
        public string EncryptionAlgorithm { get; set; }
        public string DecryptedPassword { get; set; }

        public void Encrypt(ISecurityProvider provider, ICertificate certificate, byte[] nonce, string securityPolicyUri)
        {
            byte[] plain = Encoding.UTF8.GetBytes(DecryptedPassword ?? "");
            if (string.IsNullOrEmpty(securityPolicyUri) || securityPolicyUri == SecurityPolicyUris.None) { Password = plain; EncryptionAlgorithm = null; return; }
            Password = IssuedIdentityToken.Seal(provider, certificate, plain, nonce, securityPolicyUri, out var algorithm);
            EncryptionAlgorithm = algorithm;
        }
    }

    public class X509IdentityToken : UserIdentityToken
    {
        public byte[] CertificateData { get; set; }
        public ICertificate Certificate { get; set; }
        public SignatureData Sign(ISecurityProvider provider, byte[] data, string securityPolicyUri) => SecurityUtils.Sign(provider, securityPolicyUri, Certificate, data);
    }

    public class IssuedIdentityToken : UserIdentityToken
    {
        public byte[] TokenData { get; set; }
        public string EncryptionAlgorithm { get; set; }
        public byte[] DecryptedTokenData { get; set; }

        public void Encrypt(ISecurityProvider provider, ICertificate certificate, byte[] nonce, string securityPolicyUri)
        {
            if (string.IsNullOrEmpty(securityPolicyUri) || securityPolicyUri == SecurityPolicyUris.None) { TokenData = DecryptedTokenData; EncryptionAlgorithm = null; return; }
            TokenData = Seal(provider, certificate, DecryptedTokenData, nonce, securityPolicyUri, out var algorithm);
            EncryptionAlgorithm = algorithm;
        }

        /// <summary>Length-prefixed secret followed by the nonce, encrypted with the certificate's public key.</summary>
        internal static byte[] Seal(ISecurityProvider provider, ICertificate certificate, byte[] secret, byte[] nonce, string policy, out string algorithm)
        {
            secret = secret ?? Array.Empty<byte>(); nonce = nonce ?? Array.Empty<byte>();
            var block = new byte[4 + secret.Length + nonce.Length];
            BitConverter.GetBytes(secret.Length + nonce.Length).CopyTo(block, 0);
            secret.CopyTo(block, 4); nonce.CopyTo(block, 4 + secret.Length);
            using (var crypto = provider.CreateCryptoProvider(new CryptoProviderSettings { SecurityProfileUri = policy }))
            {
                algorithm = crypto.AsymmetricEncryptionAlgorithm;
                return crypto.EncryptAsymmetric(certificate, block);
            }
        }
    }
}
