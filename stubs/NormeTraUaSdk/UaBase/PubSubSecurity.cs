// Stand-in for the OPC UA SDK base's PubSub security pieces: security group providers, the
// group keys (AES-CTR keys split into signing key, encrypting key and nonce, Part 14), the
// PubSub security policy URIs and the key credential provider interface.
using System;
using System.Threading;
using System.Threading.Tasks;

namespace NormeTra.UaBase
{
    public static class SecurityPolicies
    {
        public const string PubSub_Aes128_CTR = "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes128-CTR";
        public const string PubSub_Aes256_CTR = "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes256-CTR";
    }

    public abstract class PubSubSecurityKey
    {
        protected PubSubSecurityKey(uint securityTokenId, DateTime validFrom, DateTime validTo, DateTime? unplannedKeyExchangeDate, byte[] keyData, int signingKeyLength, int encryptingKeyLength)
        {
            SecurityTokenId = securityTokenId; ValidFrom = validFrom; ValidTo = validTo; UnplannedKeyExchangeDate = unplannedKeyExchangeDate;
            if (keyData == null || keyData.Length != signingKeyLength + encryptingKeyLength + 4)
                throw new StatusException(StatusCodes.BadInvalidArgument, "Key data of {0} bytes; {1} expected.", keyData?.Length ?? 0, signingKeyLength + encryptingKeyLength + 4);
            SigningKey = new byte[signingKeyLength]; EncryptingKey = new byte[encryptingKeyLength]; KeyNonce = new byte[4];
            Buffer.BlockCopy(keyData, 0, SigningKey, 0, signingKeyLength);
            Buffer.BlockCopy(keyData, signingKeyLength, EncryptingKey, 0, encryptingKeyLength);
            Buffer.BlockCopy(keyData, signingKeyLength + encryptingKeyLength, KeyNonce, 0, 4);
        }
        public uint SecurityTokenId { get; }
        /// <summary>The key data as it was given: signing key, encrypting key and key nonce.</summary>
        public byte[] KeyData
        {
            get
            {
                var data = new byte[SigningKey.Length + EncryptingKey.Length + KeyNonce.Length];
                Buffer.BlockCopy(SigningKey, 0, data, 0, SigningKey.Length);
                Buffer.BlockCopy(EncryptingKey, 0, data, SigningKey.Length, EncryptingKey.Length);
                Buffer.BlockCopy(KeyNonce, 0, data, SigningKey.Length + EncryptingKey.Length, KeyNonce.Length);
                return data;
            }
        }
        public DateTime ValidFrom { get; }
        public DateTime ValidTo { get; }
        public DateTime? UnplannedKeyExchangeDate { get; }
        public TimeSpan LifeTime => ValidTo - ValidFrom;
        public byte[] SigningKey { get; }
        public byte[] EncryptingKey { get; }
        public byte[] KeyNonce { get; }
        public abstract string SecurityPolicyUri { get; }
    }

    public class Aes128CtrSecurityKey : PubSubSecurityKey
    {
        public Aes128CtrSecurityKey(uint securityTokenId, DateTime validFrom, DateTime validTo, DateTime? unplannedKeyExchangeDate, byte[] keyData)
            : base(securityTokenId, validFrom, validTo, unplannedKeyExchangeDate, keyData, 32, 16) { }
        public override string SecurityPolicyUri => SecurityPolicies.PubSub_Aes128_CTR;
    }

    public class Aes256CtrSecurityKey : PubSubSecurityKey
    {
        public Aes256CtrSecurityKey(uint securityTokenId, DateTime validFrom, DateTime validTo, DateTime? unplannedKeyExchangeDate, byte[] keyData)
            : base(securityTokenId, validFrom, validTo, unplannedKeyExchangeDate, keyData, 32, 32) { }
        public override string SecurityPolicyUri => SecurityPolicies.PubSub_Aes256_CTR;
    }

    public interface IPubSubSecurityGroup
    {
        PubSubSecurityKey GetGoodSecurityKey();
        PubSubSecurityKey GetSecurityKey(uint securityTokenId);
        Task StartAsync();
        void Pause();
        void RefetchKeys();
    }

    public interface IPubSubSecurityGroupProvider
    {
        IPubSubSecurityGroup GetSecurityGroup(EndpointDescription[] endpoints, string securityGroupId);
    }

    public class KeyCredential
    {
        public Guid Id { get; set; }
        public string CredentialId { get; set; }
        public byte[] CredentialSecret { get; set; }
    }

    /// <summary>Supplies the credentials a security key service asks for, and hears how they fared.</summary>
    public interface IKeyCredentialProvider
    {
        Task<KeyCredential> RequestKeyCredentialAsync(string applicationUri, string profileUri, string discoveryUrl, CancellationToken cancellationToken);
        void ReportServiceStatus(Guid credentialId, string discoveryUrl, StatusCode status);
    }
}
