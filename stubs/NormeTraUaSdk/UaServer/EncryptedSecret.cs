// Stand-in for the OPC UA SDK's EncryptedSecret: reads an RSA encrypted secret in the public layout
// of OPC UA Part 4 (TypeId, EncodingMask, Length, SecurityPolicyUri, SigningCertificate,
// SigningTime, KeyDataLength, KeyData encrypted with the receiver's public key, then Nonce, Secret,
// PayloadPadding and PayloadPaddingSize encrypted with the symmetric key, and an HMAC over all
// that precedes it), on System.Security.Cryptography.
using System;
using System.IO;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Parses an encrypted secret byte by byte and gives back its policy URI, signing certificate,
    /// signing time, nonce and secret. TryDecrypt turns null data, a certificate without an X509
    /// and the listed exception types into false, and Decrypt returns null at each check that
    /// fails. Decrypt first skips the NodeId and encoding mask and compares the Length field with
    /// the bytes left. It then chooses the RSA padding and hash by policy URI and RSA-decrypts the
    /// key data one key-sized block at a time with the certificate's private key. From that key
    /// data it reads the signing key, encrypting key and IV. Next it checks the HMAC in fixed time
    /// over all preceding bytes, and finally AES-CBC decrypts the payload, reading the nonce and
    /// secret ahead of the padding whose size the last two bytes give. The securityProvider and
    /// context arguments are not used.
    /// </summary>
    public sealed class EncryptedSecret
    {
        public string SecurityPolicyUri { get; private set; }
        public byte[] SigningCertificate { get; private set; }
        public DateTime SigningTime { get; private set; }
        public byte[] Nonce { get; private set; }
        public byte[] Secret { get; private set; }

        /// <summary>Decrypts the secret with the private key of the receiver's certificate; false where the data is malformed,
        /// the policy is not an RSA policy, the certificate has no private key or the signature does not match.</summary>
        public static bool TryDecrypt(byte[] data, ISecurityProvider securityProvider, ICertificate certificate, MessageContext context, out EncryptedSecret secret)
        {
            secret = null;
            if (data == null || certificate?.X509 == null) return false;
            try
            {
                secret = Decrypt(data, certificate);
                return secret != null;
            }
            catch (Exception e) when (e is IOException || e is CryptographicException || e is ArgumentException || e is FormatException || e is InvalidOperationException)
            {
                secret = null;
                return false;
            }
        }

        private static EncryptedSecret Decrypt(byte[] data, ICertificate certificate)
        {
            using var reader = new BinaryReader(new MemoryStream(data, false), Encoding.UTF8);
            SkipNodeId(reader);
            reader.ReadByte(); // EncodingMask
            int length = reader.ReadInt32();
            if (length != data.Length - reader.BaseStream.Position) return null;

            var result = new EncryptedSecret();
            result.SecurityPolicyUri = ReadString(reader);
            result.SigningCertificate = ReadByteString(reader);
            result.SigningTime = ReadDateTime(reader);

            RSAEncryptionPadding padding;
            HashAlgorithmName hash;
            switch (result.SecurityPolicyUri)
            {
                case SecurityPolicyUris.Basic128Rsa15: padding = RSAEncryptionPadding.Pkcs1; hash = HashAlgorithmName.SHA1; break;
                case SecurityPolicyUris.Basic256: padding = RSAEncryptionPadding.OaepSHA1; hash = HashAlgorithmName.SHA1; break;
                case SecurityPolicyUris.Basic256Sha256:
                case SecurityPolicyUris.Aes128_Sha256_RsaOaep: padding = RSAEncryptionPadding.OaepSHA1; hash = HashAlgorithmName.SHA256; break;
                case SecurityPolicyUris.Aes256_Sha256_RsaPss: padding = RSAEncryptionPadding.OaepSHA256; hash = HashAlgorithmName.SHA256; break;
                default: return null;
            }

            int keyDataLength = reader.ReadUInt16();
            var encryptedKeyData = reader.ReadBytes(keyDataLength);
            if (encryptedKeyData.Length != keyDataLength) return null;

            byte[] keyData;
            using (var rsa = certificate.X509.GetRSAPrivateKey())
            {
                if (rsa == null) return null;
                int block = rsa.KeySize / 8;
                if (keyDataLength == 0 || keyDataLength % block != 0) return null;
                using var plain = new MemoryStream();
                for (int offset = 0; offset < keyDataLength; offset += block)
                {
                    var part = new byte[block];
                    Buffer.BlockCopy(encryptedKeyData, offset, part, 0, block);
                    var decrypted = rsa.Decrypt(part, padding);
                    plain.Write(decrypted, 0, decrypted.Length);
                }
                keyData = plain.ToArray();
            }

            byte[] signingKey, encryptingKey, iv;
            using (var keyReader = new BinaryReader(new MemoryStream(keyData, false)))
            {
                signingKey = ReadByteString(keyReader);
                encryptingKey = ReadByteString(keyReader);
                iv = ReadByteString(keyReader);
            }
            if (signingKey == null || encryptingKey == null || iv == null) return null;

            // The signature (an HMAC of the policy's hash) closes the message and covers all bytes before it, the encrypted payload included.
            int signatureLength = hash == HashAlgorithmName.SHA1 ? 20 : 32;
            int payloadStart = (int)reader.BaseStream.Position;
            int signatureStart = data.Length - signatureLength;
            int payloadLength = signatureStart - payloadStart;
            if (payloadLength <= 0 || payloadLength % 16 != 0) return null;

            using (HMAC hmac = hash == HashAlgorithmName.SHA1 ? new HMACSHA1(signingKey) : new HMACSHA256(signingKey))
            {
                var expected = hmac.ComputeHash(data, 0, signatureStart);
                if (!CryptographicOperations.FixedTimeEquals(expected, new ReadOnlySpan<byte>(data, signatureStart, signatureLength))) return null;
            }

            byte[] payload;
            using (var aes = Aes.Create())
            {
                aes.Key = encryptingKey;
                payload = aes.DecryptCbc(new ReadOnlySpan<byte>(data, payloadStart, payloadLength), iv, PaddingMode.None);
            }

            int paddingSize = payload[payload.Length - 2] | (payload[payload.Length - 1] << 8);
            using (var payloadReader = new BinaryReader(new MemoryStream(payload, 0, payload.Length - 2 - paddingSize, false)))
            {
                result.Nonce = ReadByteString(payloadReader);
                result.Secret = ReadByteString(payloadReader);
            }
            return result;
        }

        private static void SkipNodeId(BinaryReader reader)
        {
            switch (reader.ReadByte() & 0x3F)
            {
                case 0x00: reader.ReadByte(); break;
                case 0x01: reader.ReadByte(); reader.ReadUInt16(); break;
                case 0x02: reader.ReadUInt16(); reader.ReadUInt32(); break;
                case 0x03: reader.ReadUInt16(); ReadString(reader); break;
                case 0x04: reader.ReadUInt16(); reader.ReadBytes(16); break;
                case 0x05: reader.ReadUInt16(); ReadByteString(reader); break;
                default: throw new FormatException("Unknown NodeId encoding.");
            }
        }

        private static byte[] ReadByteString(BinaryReader reader)
        {
            int length = reader.ReadInt32();
            if (length < 0) return null;
            var bytes = reader.ReadBytes(length);
            if (bytes.Length != length) throw new IOException("The byte string is truncated.");
            return bytes;
        }

        private static string ReadString(BinaryReader reader)
        {
            var bytes = ReadByteString(reader);
            return bytes == null ? null : Encoding.UTF8.GetString(bytes);
        }

        private static DateTime ReadDateTime(BinaryReader reader)
        {
            long ticks = reader.ReadInt64();
            return ticks <= 0 ? DateTime.MinValue : new DateTime(new DateTime(1601, 1, 1, 0, 0, 0, DateTimeKind.Utc).Ticks + Math.Min(ticks, DateTime.MaxValue.Ticks - new DateTime(1601, 1, 1).Ticks), DateTimeKind.Utc);
        }
    }
}
