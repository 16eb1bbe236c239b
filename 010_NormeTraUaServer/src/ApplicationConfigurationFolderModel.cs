using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region ApplicationConfigurationFolderModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 16662, NamespaceUri = Namespaces.OpcUa)]
    public class ApplicationConfigurationFolderModel : FolderModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public ApplicationConfigurationFolderModel()
        :
            this((ApplicationConfigurationFolderModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public ApplicationConfigurationFolderModel(
            ApplicationConfigurationFolderModel template,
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
