using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region AlarmGroupModel Class

    /// <summary>
    /// A folder in the UA information model used to group alarm conditions.
    /// </summary>
    [UaTypeDefinition(NodeId = 16405, NamespaceUri = Namespaces.OpcUa)]
    public class AlarmGroupModel : FolderModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public AlarmGroupModel()
        :
            this((AlarmGroupModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public AlarmGroupModel(
            AlarmGroupModel template,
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
