using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region AuthorizationServicesConfigurationFolderModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 23556, NamespaceUri = Namespaces.OpcUa)]
    public class AuthorizationServicesConfigurationFolderModel : FolderModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public AuthorizationServicesConfigurationFolderModel()
        :
            this((AuthorizationServicesConfigurationFolderModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public AuthorizationServicesConfigurationFolderModel(
            AuthorizationServicesConfigurationFolderModel template,
            DummyArgument dummy = null)
        :
            base(template, null)
        {
        }
        #endregion

        #region Public Properties
        #endregion
    }
    #endregion
}
