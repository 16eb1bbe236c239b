// Stand-in for the OPC UA SDK base's certificate factory (on System.Security.Cryptography): new
// self-signed application certificates, certificate signing requests, and a new certificate that
// takes over the private key of the old one; and NumericRange, the index ranges of the Read,
// Write and monitoring services.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace NormeTra.UaBase
{
    public class CreateCertificateSettings
    {
        public string ApplicationUri { get; set; }
        public string SubjectName { get; set; }
        public IList<string> DomainNames { get; set; }
        public int KeySize { get; set; } = 2048;
        public int HashSizeInBits { get; set; } = 256;
        public int LifetimeInMonths { get; set; } = 60;
    }

    public class CreateRequestSettings
    {
        public string ApplicationUri { get; set; }
        public string SubjectName { get; set; }
        public IList<string> DomainNames { get; set; }
        public int HashSizeInBits { get; set; } = 256;
        public int LifetimeInMonths { get; set; } = 60;
    }

    public class CertificateKeyPair
    {
        public ICertificate Certificate { get; set; }
        public byte[] PrivateKey { get; set; }
        public string PrivateKeyFormat { get; set; }
    }

    public interface ICertificateFactory : IDisposable
    {
        ICertificate CreateCertificate(string storePath, CreateCertificateSettings settings);
        byte[] CreateCertificateRequest(CertificateKeyPair keyPair, CreateRequestSettings settings);
        ICertificate UpdateCertificate(ICertificate certificate, ICertificate certificateWithPrivateKey);
    }

    public class CertificateFactory : ICertificateFactory
    {
        private static HashAlgorithmName Hash(int bits) => bits >= 512 ? HashAlgorithmName.SHA512 : bits >= 384 ? HashAlgorithmName.SHA384 : bits <= 160 ? HashAlgorithmName.SHA1 : HashAlgorithmName.SHA256;

        private static CertificateRequest Request(RSA rsa, string subject, string applicationUri, IEnumerable<string> domainNames, int hashBits)
        {
            subject = string.IsNullOrEmpty(subject) ? "CN=OPC UA Application" : subject.Contains("=") ? subject : "CN=" + subject;
            var request = new CertificateRequest(subject, rsa, Hash(hashBits), RSASignaturePadding.Pkcs1);
            var san = new SubjectAlternativeNameBuilder();
            if (!string.IsNullOrEmpty(applicationUri)) san.AddUri(new Uri(applicationUri));
            foreach (var name in domainNames ?? new string[0]) san.AddDnsName(name);
            request.CertificateExtensions.Add(san.Build());
            request.CertificateExtensions.Add(new X509BasicConstraintsExtension(false, false, 0, true));
            request.CertificateExtensions.Add(new X509KeyUsageExtension(X509KeyUsageFlags.DigitalSignature | X509KeyUsageFlags.KeyEncipherment | X509KeyUsageFlags.DataEncipherment | X509KeyUsageFlags.NonRepudiation, true));
            return request;
        }

        /// <summary>A new self-signed certificate with its private key, also written (PFX) to storePath/private.</summary>
        public ICertificate CreateCertificate(string storePath, CreateCertificateSettings settings)
        {
            using (var rsa = RSA.Create(settings.KeySize))
            {
                var cert = Request(rsa, settings.SubjectName, settings.ApplicationUri, settings.DomainNames, settings.HashSizeInBits)
                    .CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddMonths(Math.Max(1, settings.LifetimeInMonths)));
                var pfx = cert.Export(X509ContentType.Pkcs12);
                if (!string.IsNullOrEmpty(storePath))
                {
                    Directory.CreateDirectory(Path.Combine(storePath, "private"));
                    File.WriteAllBytes(Path.Combine(storePath, "private", cert.Thumbprint + ".pfx"), pfx);
                }
                return new Certificate(X509CertificateLoader.LoadPkcs12(pfx, null, X509KeyStorageFlags.Exportable)) { StorePath = storePath };
            }
        }

        /// <summary>A PKCS#10 request for the key pair's key.</summary>
        public byte[] CreateCertificateRequest(CertificateKeyPair keyPair, CreateRequestSettings settings)
        {
            var cert = keyPair.PrivateKey != null ? X509CertificateLoader.LoadPkcs12(keyPair.PrivateKey, null, X509KeyStorageFlags.Exportable) : keyPair.Certificate?.X509;
            using (var rsa = cert?.GetRSAPrivateKey() ?? throw new StatusException(StatusCodes.BadCertificateInvalid, "The key pair has no private key."))
            {
                return Request(rsa, settings.SubjectName, settings.ApplicationUri, settings.DomainNames, settings.HashSizeInBits).CreateSigningRequest();
            }
        }

        /// <summary>The new certificate joined with the private key of the one it replaces.</summary>
        public ICertificate UpdateCertificate(ICertificate certificate, ICertificate certificateWithPrivateKey)
        {
            using (var rsa = certificateWithPrivateKey?.X509?.GetRSAPrivateKey() ?? throw new StatusException(StatusCodes.BadCertificateInvalid, "No private key to join."))
            {
                var joined = certificate.X509.CopyWithPrivateKey(rsa);
                return new Certificate(X509CertificateLoader.LoadPkcs12(joined.Export(X509ContentType.Pkcs12), null, X509KeyStorageFlags.Exportable)) { StorePath = certificate.StorePath };
            }
        }

        public void Dispose() { }
    }

    /// <summary>An index range ("2", "1:3"; dimensions separated by commas; the first dimension is applied).</summary>
    public struct NumericRange
    {
        public static readonly NumericRange Empty = new NumericRange(-1, -1);
        public NumericRange(int begin, int end) { Begin = begin; End = end; }
        public int Begin { get; }
        public int End { get; }
        public bool IsEmpty => Begin < 0;

        public static NumericRange Parse(string text)
        {
            if (string.IsNullOrEmpty(text)) return Empty;
            // Only the text before the first comma is parsed and the rest is dropped, so "1:2,0:1"
            // acts as "1:2". In OPC UA, each comma-separated range applies to the next dimension,
            // or to the characters or bytes of each element in an array of strings.
            var first = text.Split(',')[0];
            var parts = first.Split(':');
            if (parts.Length > 2 || !int.TryParse(parts[0], NumberStyles.None, CultureInfo.InvariantCulture, out int begin)) throw new StatusException(StatusCodes.BadIndexRangeInvalid);
            int end = begin;
            if (parts.Length == 2 && (!int.TryParse(parts[1], NumberStyles.None, CultureInfo.InvariantCulture, out end) || end <= begin)) throw new StatusException(StatusCodes.BadIndexRangeInvalid);
            return new NumericRange(begin, end);
        }

        /// <summary>Cuts the array or string value down to the range; BadIndexRangeNoData where the range lies beyond it.</summary>
        public StatusCode ApplyRange(ref object value)
        {
            if (IsEmpty || value == null) return StatusCodes.Good;
            if (value is string s)
            {
                if (Begin >= s.Length) { value = null; return StatusCodes.BadIndexRangeNoData; }
                value = s.Substring(Begin, Math.Min(End, s.Length - 1) - Begin + 1);
                return StatusCodes.Good;
            }
            if (value is Array a)
            {
                if (Begin >= a.Length) { value = null; return StatusCodes.BadIndexRangeNoData; }
                int count = Math.Min(End, a.Length - 1) - Begin + 1;
                var part = Array.CreateInstance(a.GetType().GetElementType(), count);
                Array.Copy(a, Begin, part, 0, count);
                value = part;
                return StatusCodes.Good;
            }
            return StatusCodes.BadIndexRangeInvalid;
        }

        /// <summary>Writes the source elements into the range of a copy of the target array.</summary>
        public StatusCode UpdateRange(ref object target, object source)
        {
            if (IsEmpty) { target = source; return StatusCodes.Good; }
            if (!(target is Array t) || !(source is Array src)) return StatusCodes.BadIndexRangeInvalid;
            if (End >= t.Length || src.Length != End - Begin + 1) return StatusCodes.BadIndexRangeNoData;
            var copy = (Array)t.Clone();
            Array.Copy(src, 0, copy, Begin, src.Length);
            target = copy;
            return StatusCodes.Good;
        }
    }
}
