using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region FolderModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 61, NamespaceUri = Namespaces.OpcUa)]
    public class FolderModel : BaseObjectModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public FolderModel()
        :
            this((FolderModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public FolderModel(
            FolderModel template,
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
