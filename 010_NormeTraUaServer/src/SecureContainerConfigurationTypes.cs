using System;
using System.Threading;
using System.Threading.Tasks;

using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// Defines the asynchronous methods of the ServerConfigurationType Object.
    /// </summary>
    public interface IServerConfigurationAsyncMethods
    {
        /// <summary>
        /// Called when client calls the ApplyChanges method.
        /// </summary>
        Task<StatusCode> ApplyChangesAsync(RequestContext context, ServerConfigurationModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the CancelChanges method.
        /// </summary>
        Task<StatusCode> CancelChangesAsync(RequestContext context, ServerConfigurationModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the CreateSigningRequest method.
        /// </summary>
        Task<ServerConfigurationModel.CreateSigningRequestAsyncResult> CreateSigningRequestAsync(RequestContext context, ServerConfigurationModel model, NodeId CertificateGroupId, NodeId CertificateTypeId, string SubjectName, bool RegeneratePrivateKey, byte[] Nonce, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the GetCertificates method.
        /// </summary>
        Task<ServerConfigurationModel.GetCertificatesAsyncResult> GetCertificatesAsync(RequestContext context, ServerConfigurationModel model, NodeId CertificateGroupId, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the GetRejectedList method.
        /// </summary>
        Task<ServerConfigurationModel.GetRejectedListAsyncResult> GetRejectedListAsync(RequestContext context, ServerConfigurationModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the ResetToServerDefaults method.
        /// </summary>
        Task<StatusCode> ResetToServerDefaultsAsync(RequestContext context, ServerConfigurationModel model, CancellationToken cancellationToken);

        /// <summary>
        /// Called when client calls the UpdateCertificate method.
        /// </summary>
        Task<ServerConfigurationModel.UpdateCertificateAsyncResult> UpdateCertificateAsync(RequestContext context, ServerConfigurationModel model, NodeId CertificateGroupId, NodeId CertificateTypeId, byte[] Certificate, byte[][] IssuerCertificates, string PrivateKeyFormat, byte[] PrivateKey, CancellationToken cancellationToken);
    }

    /// <summary>
    /// Defines the methods of the ServerConfigurationType Object.
    /// </summary>
    public interface IServerConfigurationMethods
    {
        /// <summary>
        /// Called when client calls the ApplyChanges method.
        /// </summary>
        StatusCode ApplyChanges(RequestContext context, ServerConfigurationModel model);

        /// <summary>
        /// Called when client calls the CancelChanges method.
        /// </summary>
        StatusCode CancelChanges(RequestContext context, ServerConfigurationModel model);

        /// <summary>
        /// Called when client calls the CreateSigningRequest method.
        /// </summary>
        StatusCode CreateSigningRequest(RequestContext context, ServerConfigurationModel model, NodeId CertificateGroupId, NodeId CertificateTypeId, string SubjectName, bool RegeneratePrivateKey, byte[] Nonce, out byte[] CertificateRequest);

        /// <summary>
        /// Called when client calls the GetCertificates method.
        /// </summary>
        StatusCode GetCertificates(RequestContext context, ServerConfigurationModel model, NodeId CertificateGroupId, out NodeId[] CertificateTypeIds, out byte[][] Certificates);

        /// <summary>
        /// Called when client calls the GetRejectedList method.
        /// </summary>
        StatusCode GetRejectedList(RequestContext context, ServerConfigurationModel model, out byte[][] Certificates);

        /// <summary>
        /// Called when client calls the ResetToServerDefaults method.
        /// </summary>
        StatusCode ResetToServerDefaults(RequestContext context, ServerConfigurationModel model);

        /// <summary>
        /// Called when client calls the UpdateCertificate method.
        /// </summary>
        StatusCode UpdateCertificate(RequestContext context, ServerConfigurationModel model, NodeId CertificateGroupId, NodeId CertificateTypeId, byte[] Certificate, byte[][] IssuerCertificates, string PrivateKeyFormat, byte[] PrivateKey, out bool ApplyChangesRequired);
    }
}
