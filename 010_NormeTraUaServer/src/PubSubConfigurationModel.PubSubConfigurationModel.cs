#region Using Directives

using NormeTra.UaBase;
using System;
using System.Linq;

#endregion

namespace NormeTra.UaServer
{
    #region PubSubConfigurationChangeResult Class

    /// <summary>
    /// Describes the result of a change to the PubSub configuration.
    /// </summary>
    public class PubSubConfigurationChangeResult
    {
        /// <summary>
        /// Gets or sets the result of the change.
        /// </summary>
        /// <value>
        /// The result.
        /// </value>
        public StatusCode Result { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the changes were applied immediately.
        /// </summary>
        /// <value>
        /// <c>true</c> if changes applied immediately; otherwise, <c>false</c> if they will be applied at a future time.
        /// </value>
        public bool ChangesApplied { get; set; }

        /// <summary>
        /// Gets or sets the result for each change in the request.
        /// </summary>
        /// <value>
        /// The references results.
        /// </value>
        public StatusCode[] ReferencesResults { get; set; }

        /// <summary>
        /// Gets or sets optional values returned to the client.
        /// </summary>
        /// <value>
        /// The configuration values.
        /// </value>
        public PubSubConfigurationValueDataType[] ConfigurationValues { get; set; }

        /// <summary>
        /// Gets or sets the NodeIds of the PubSub configuration objects.
        /// </summary>
        /// <value>
        /// The configuration objects.
        /// </value>
        public NodeId[] ConfigurationObjects { get; set; }
    }
    #endregion

    #region PubSubConfigurationModel Class
    /// <summary>
    /// A class that represents the ConfigurationType object.
    /// </summary>
    [UaTypeDefinition(NodeId = ObjectTypes.PubSubConfigurationType, NamespaceUri = NamespaceUris.OpcUa)]
    public partial class PubSubConfigurationModel : FileModel, IPubSubConfigurationMethods
    {

        #region Private Fields

        private readonly PublishSubscribeModel m_parent;
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the PubSubConfigurationModel class.
        /// </summary>
        /// <param name="parent">The parent of this model.</param>
        public PubSubConfigurationModel(PublishSubscribeModel parent)
            : this(null, null)
        {
            // The opened file content and every update are taken from and applied to this parent
            // model.
            m_parent = parent;

            // Size is not reported because the configuration is only serialized when the file is
            // opened.
            SetStatusCode("Size", StatusCodes.BadNotSupported);

            // Every open builds a fresh snapshot of the configuration, so each handle reads the
            // state as it was when that handle was opened.
            OpenRequested += OnOpenRequested;
        }

        /// <summary>
        /// An event handler called when the server receives a request to open a file.
        /// </summary>
        private void OnOpenRequested(object sender, OpenFileEventArgs e)
        {
            switch (e.Mode)
            {
                // Write with EraseExisting starts from an empty file that the client fills
                // before calling CloseAndUpdate.
                case FileAccessModes.Write | FileAccessModes.EraseExisting:
                {
                    e.Stream = new System.IO.MemoryStream();
                    break;
                }
                case FileAccessModes.Read:
                case FileAccessModes.Read | FileAccessModes.Write:
                {
                    try
                    {
                        var context = ((ServerBase)e.Context.Server).MessageContext;
                        var stream = new System.IO.MemoryStream();

                        var dataType = m_parent.ToDataType(PubSubDataTypeFlags.IncludeChildren);

                        var value = new UABinaryFileDataType();
                        // The first entry of the namespace table is skipped when written;
                        // CloseAndUpdate compares the table read back against the server's own
                        // table.
                        value.Namespaces = new StringCollection(context.NamespaceUris.Skip(1));
                        value.Body = new Variant(dataType);
                        value.Write(stream, context, true);
                        // Rewind so the client reads from the start of the serialized
                        // configuration.
                        stream.Position = 0;

                        e.Stream = stream;
                    }
                    catch (Exception exception)
                    {
                        // A failed serialization is reported through the event's status code and
                        // no stream is set.
                        e.StatusCode = new StatusCode(exception);
                    }

                    break;
                }
                default:
                {
                    // Any other combination of modes, such as Write without EraseExisting or an
                    // append mode, is rejected.
                    e.StatusCode = new StatusCode(StatusCodes.BadUserAccessDenied, "The access mode '{0}' is not supported for the PubSubConfigurationType.", e.Mode);
                    break;
                }
            }
        }

        /// <summary>
        /// A method to close a configuration file and apply any changes.
        /// </summary>
        public StatusCode CloseAndUpdate(
            RequestContext context,
            PubSubConfigurationModel model,
            uint FileHandle,
            bool RequireCompleteUpdate,
            NormeTra.UaBase.PubSubConfigurationRefDataType[] ConfigurationReferences,
            out bool ChangesApplied,
            out NormeTra.UaBase.StatusCode[] ReferencesResults,
            out NormeTra.UaBase.PubSubConfigurationValueDataType[] ConfigurationValues,
            out NormeTra.UaBase.NodeId[] ConfigurationObjects)
        {
            lock (Lock)
            {
                // The file is read back from its start, whatever position the client's reads or
                // writes left it at.
                var handle = FindHandle(context, FileHandle);
                handle.Stream.Position = 0;

                StatusCode result;

                try
                {
                    NamespaceTable namespaceUris;
                    var configuration = UABinaryFileDataType.Read(handle.Stream, ((ServerBase)context.Server).MessageContext, out namespaceUris);

                    // An update is only applied when it was written against the server's exact
                    // namespace table; otherwise indexes in the configuration could refer to
                    // different namespaces.
                    if (!namespaceUris.Equals(context.NamespaceUris))
                    {
                        throw new StatusException(StatusCodes.BadConfigurationError, "Do not want to apply NamespaceTable");
                    }

                    // The caller's roles go to the parent so it can apply the update according to
                    // those roles.
                    var roleIds = context.Server.GetRoleNodeIds(context.RoleIds);
                    var changeResult = m_parent.UpdateConfiguration(configuration, RequireCompleteUpdate, ConfigurationReferences, roleIds.ToArray());

                    ChangesApplied = changeResult.ChangesApplied;
                    ReferencesResults = changeResult.ReferencesResults;
                    ConfigurationValues = changeResult.ConfigurationValues;
                    ConfigurationObjects = changeResult.ConfigurationObjects;

                    result = changeResult.Result;
                }
                catch (Exception e)
                {
                    // On any failure the out values are reset so nothing partial from the update
                    // reaches the client.
                    ChangesApplied = false;
                    ReferencesResults = null;
                    ConfigurationValues = null;
                    ConfigurationObjects = null;

                    TraceServerModule.Error(e, "Exception while applying the configuration update.");
                    result = new StatusCode(e);
                }

                // The handle is closed whether or not the update succeeded, so a failed update
                // never leaves the file open.
                var result2 = Close(context, model, FileHandle);

                // A good update result is replaced by the result of Close, so a close failure is
                // still reported; a bad update result takes precedence over the close result.
                if (result.IsGood())
                {
                    return result2;
                }

                return result;
            }
        }

        /// <summary>
        /// A method to reserves some ids for future use.
        /// </summary>
        public StatusCode ReserveIds(
            RequestContext context,
            PubSubConfigurationModel model,
            string TransportProfileUri,
            ushort NumReqWriterGroupIds,
            ushort NumReqDataSetWriterIds,
            out NormeTra.UaBase.Variant DefaultPublisherId,
            out ushort[] WriterGroupIds,
            out ushort[] DataSetWriterIds)
        {
            // Outputs are set only to satisfy the out parameters; the caller copies them only when
            // the result is good.
            DefaultPublisherId = Variant.Null;
            WriterGroupIds = null;
            DataSetWriterIds = null;
            return StatusCodes.BadNotImplemented;
        }
        #endregion
    }
    #endregion
}
