/*
 * Models a certificate group folder node whose template constructor gives the new folder its own
 * CertificateGroupModel instances instead of reusing the template's objects. The default
 * application group is assigned on every path, while the HTTPS and user token groups are created
 * only when the template has them.
 */
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region CertificateGroupFolderModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 13813, NamespaceUri = Namespaces.OpcUa)]
    public class CertificateGroupFolderModel : FolderModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public CertificateGroupFolderModel()
        :
            this((CertificateGroupFolderModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public CertificateGroupFolderModel(
            CertificateGroupFolderModel template,
            DummyArgument dummy = null)
        :
            base(template, null)
        {
            // With no template, only the default application group is created, and the early
            // return leaves the other two groups null.
            if (template == null)
            {
                DefaultApplicationGroup = new CertificateGroupModel();
                return;
            }

            // This group is created without a null check, so the template's group is handed to the
            // CertificateGroupModel constructor as it stands.
            DefaultApplicationGroup = new CertificateGroupModel(template.DefaultApplicationGroup, null);
            // Copying only the groups that are present keeps a missing optional group missing in
            // the copy.
            if (template.DefaultHttpsGroup != null)
            {
                DefaultHttpsGroup = new CertificateGroupModel(template.DefaultHttpsGroup, null);
            }

            // The user token group follows the same rule as the HTTPS group.
            if (template.DefaultUserTokenGroup != null)
            {
                DefaultUserTokenGroup = new CertificateGroupModel(template.DefaultUserTokenGroup, null);
            }
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// The DefaultApplicationGroup.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public CertificateGroupModel DefaultApplicationGroup { get; set; }

        /// <summary>
        /// The DefaultHttpsGroup.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public CertificateGroupModel DefaultHttpsGroup { get; set; }

        /// <summary>
        /// The DefaultUserTokenGroup.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public CertificateGroupModel DefaultUserTokenGroup { get; set; }
        #endregion
    }
    #endregion
}
