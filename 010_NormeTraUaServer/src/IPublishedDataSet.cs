#region Using Directives


using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IPublishedDataSet Interface
    /// <summary>
    /// Provides access to a published data set.
    /// </summary>
    internal interface IPublishedDataSet
    {
        /// <summary>
        /// Gets the name of the data set.
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Gets the node id of the data set.
        /// </summary>
        NodeId NodeId { get; }

        /// <summary>
        /// Gets the meta data of the data set.
        /// </summary>
        DataSetMetaDataType DataSetMetaData { get; }

        /// <summary>
        /// Subscribes to the messages of the data set.
        /// </summary>
        /// <param name="keyFrameCount">The key frame count.</param>
        /// <param name="startSequenceNumber">The start sequence number.</param>
        /// <param name="preferredLocales">The preferred locales.</param>
        /// <param name="roles">The roles.</param>
        IDataSetMessageSource Subscribe(uint keyFrameCount, uint startSequenceNumber, string[] preferredLocales, NodeId[] roles);
    }
    #endregion
}
