#region Using Directives

using System;
using System.Collections.Generic;
using NormeTra.UaBase;
using NormeTra.UaServer;

#endregion

namespace NormeTra.UaServer
{
    #region IPubSubVariableService Interface
    /// <summary>
    /// Connects a variable to values from a dataset.
    /// </summary>
    internal interface IPubSubVariableService
    {
        /// <summary>
        /// Monitors the values for the specified variables.
        /// </summary>
        /// <param name="variables">The variables.</param>
        /// <param name="preferredLocales">The preferred locales.</param>
        /// <param name="roles">The roles.</param>
        /// <param name="handler">The handler.</param>
        IDisposable MonitorDataItems(PublishedVariableDataType[] variables, string[] preferredLocales, NodeId[] roles, Action<int, DataValue> handler);

        /// <summary>
        /// Monitors the events from a source.
        /// </summary>
        /// <param name="eventNotifier">The event notifier.</param>
        /// <param name="filter">The filter.</param>
        /// <param name="selectedFields">The selected fields.</param>
        /// <param name="preferredLocales">The preferred locales.</param>
        /// <param name="roles">The roles.</param>
        /// <param name="handler">The handler.</param>
        IDisposable MonitorEvents(NodeId eventNotifier, ContentFilter filter, SimpleAttributeOperand[] selectedFields, string[] preferredLocales, NodeId[] roles, Action<Variant[]> handler);

        /// <summary>
        /// Gets the variable writer.
        /// </summary>
        /// <param name="roles">The roles.</param>
        /// <returns>The implementation.</returns>
        IPubSubVariableWriter GetVariableWriter(NodeId[] roles);
    }
    #endregion

    #region IPubSubVariableWriter Interface
    /// <summary>
    /// Provides writing of variables.
    /// </summary>
    internal interface IPubSubVariableWriter
    {
        /// <summary>
        /// Retrieves the accessLevel from the variables.
        /// </summary>
        /// <param name="nodeIds">The node ids.</param>
        List<AccessLevelExType> ReadAccessLevel(IList<NodeId> nodeIds);

        /// <summary>
        /// Writes the value to the variables.
        /// </summary>
        /// <param name="writeValues">The write values.</param>
        List<StatusCode> WriteValues(IList<WriteValue> writeValues);
    }
    #endregion
}
