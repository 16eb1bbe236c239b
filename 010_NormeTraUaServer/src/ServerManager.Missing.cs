// The ServerManager members of IServerConfigurationMethods that none of the ServerManager files
// holds (CancelChanges, GetCertificates, ResetToServerDefaults), and the licence lookup StartPubSub
// calls, written for this build.
namespace NormeTra.UaServer
{
    public partial class ServerManager
    {
        private ProductLicense m_license;

        /// <summary>The product licence StartPubSub checks. No licence is installed in this build, so it is
        /// ProductLicense.None: PubSub is not enabled and StartPubSub refuses to start it.</summary>
        private ProductLicense GetProductLicense() => m_license ??= ProductLicense.None;

        /// <summary>Drops a certificate that UpdateCertificate staged and ApplyChanges has not yet applied.</summary>
        public virtual StatusCode CancelChanges(RequestContext context, ServerConfigurationModel model)
        {
            m_newCertificate = null;
            return StatusCodes.Good;
        }

        /// <summary>The certificate types of the group and, for each, the certificate the server uses.</summary>
        public virtual StatusCode GetCertificates(RequestContext context, ServerConfigurationModel model, NodeId certificateGroupId, out NodeId[] certificateTypeIds, out byte[][] certificates)
        {
            certificateTypeIds = null;
            certificates = null;

            if (certificateGroupId == null || m_certificateGroups == null || !m_certificateGroups.TryGetValue(certificateGroupId, out var group))
            {
                return StatusCodes.BadInvalidArgument;
            }

            certificateTypeIds = group.CertificateTypes ?? new NodeId[0];
            var own = m_newCertificate ?? Application?.ApplicationCertificate;
            var raw = own?.GetRawData(false);
            certificates = certificateTypeIds.Select(t => raw).ToArray();
            return StatusCodes.Good;
        }

        /// <summary>Resetting the configuration to its defaults is not offered by this server.</summary>
        public virtual StatusCode ResetToServerDefaults(RequestContext context, ServerConfigurationModel model)
        {
            return StatusCodes.BadNotSupported;
        }
    }
}
