using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region AlarmSuppressionGroupModel Class

    /// <summary>
    /// A folder in the UA information model used to group alarm conditions.
    /// </summary>
    [UaTypeDefinition(NodeId = 32064, NamespaceUri = Namespaces.OpcUa)]
    public class AlarmSuppressionGroupModel : AlarmGroupModel
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public AlarmSuppressionGroupModel()
        :
            this((AlarmSuppressionGroupModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public AlarmSuppressionGroupModel(
            AlarmSuppressionGroupModel template,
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
