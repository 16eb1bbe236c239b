using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region DictionaryFolderModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 17591, NamespaceUri = Namespaces.OpcUa)]
    public class DictionaryFolderModel : FolderModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public DictionaryFolderModel()
        :
            this((DictionaryFolderModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public DictionaryFolderModel(
            DictionaryFolderModel template,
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
