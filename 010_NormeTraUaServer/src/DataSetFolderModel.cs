/*
 * Keeps a tree of data set folders, each holding child folders and published data sets, and
 * exposes each folder as an enumerable collection that raises change events. The root folder,
 * whose name is null, is the entry point for changes. AddPublishedDataSet checks the data set,
 * walks or creates its folder path recursively, builds the matching model and attaches it to the
 * folder at the end of the path. RemovePublishedDataSet searches depth-first, detaches the data
 * set and then prunes emptied folders. Every folder shares the root's variable service, and method
 * calls are routed by method declaration id to a sync or async callback interface.
 */
namespace NormeTra.UaServer
{
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.Linq;
    using NormeTra.UaBase;

    /// <summary>
    /// A strongly typed instance of the DataSetFolderType ObjectType.
    /// </summary>
    [UaAutoNodeVersionAttribute]
    [UaTypeDefinition(NodeId = 14477, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class DataSetFolderModel : FolderModel, INotifyCollectionChanged, IEnumerable<BaseObjectModel>, IMethodDispatcher
    {
        /// <summary>
        /// Direct child folders, in insertion order; enumeration yields these before the data sets,
        /// and pruning scans them in this order.
        /// </summary>
        private readonly List<DataSetFolderModel> m_folders = new List<DataSetFolderModel>();
        /// <summary>
        /// Data sets held directly by this folder; data sets in subfolders live in those
        /// subfolders' lists.
        /// </summary>
        private readonly List<PublishedDataSetModel> m_publishedDataSets = new List<PublishedDataSetModel>();

        #region Constructors, Destructor, Initialization
        /// <summary>
        /// Initializes the instance with default values.
        /// </summary>
        public DataSetFolderModel() : this(null, null)
        {
        }

        /// <summary>
        /// Initializes the instance from a template.
        /// </summary>
        public DataSetFolderModel(DataSetFolderModel template, DummyArgument dummy = null) : base(template, null)
        {
        }

        /// <summary>
        /// Initializes the root folder.
        /// </summary>
        internal DataSetFolderModel(IPubSubVariableService variableService) : this()
        {
            // Every descendant folder gets this service through AddDataSetFolder, so the root must
            // have one for data sets anywhere in the tree to get it.
            if (variableService == null) throw new System.ArgumentNullException(nameof(variableService));

            this.VariableService = variableService;
            // A null FullPath and a null Name mark the root: children built from it get a path
            // that holds only their own name, and IsRoot is true.
            this.FullPath = null;
            this.Name = null;
        }

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        private DataSetFolderModel(IPubSubVariableService variableService, string[] dataSetFolder, string name) : this()
        {
            this.Name = name;
            this.VariableService = variableService;

            // The path is the parent's path plus this name: a parent path of ["A"] and name "B"
            // give ["A","B"], and the root's null path gives just ["B"].
            var path = dataSetFolder?.ToList() ?? new List<string>();
            path.Add(this.Name);
            this.FullPath = path.ToArray();
        }
        #endregion

        #region INodeModel Members
        /// <summary>
        /// The NodeId of the node.
        /// </summary>
        [UaInstanceDeclaration(AttributeId = 1, IsAttribute = true)]
        public virtual NodeId NodeId { get; set; }
        #endregion

        #region IBrowseModel Members
        /// <summary>
        /// Returns the enumerator for the sub components.
        /// </summary>
        /// <returns>An enumerator that can be used to iterate over the sub components.</returns>
        public IEnumerator<BaseObjectModel> GetEnumerator()
        {
            // Concat is lazy, so the two lists are read while enumerating, and changing either one
            // during enumeration makes the list enumerator throw.
            return m_folders.Concat<BaseObjectModel>(m_publishedDataSets).GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return m_folders.Concat<BaseObjectModel>(m_publishedDataSets).GetEnumerator();
        }
        #endregion

        /// <summary>
        /// Raised only for changes to this folder's own direct children, so a change deep in the
        /// tree fires on the folder that holds it, not on the root.
        /// </summary>
        public event NotifyCollectionChangedEventHandler CollectionChanged;

        /// <summary>
        /// Read by the pruning step after a removal, to decide whether a folder can be dropped from
        /// its parent.
        /// </summary>
        private bool IsEmpty
        {
            get
            {
                return this.m_folders.Count == 0 && this.m_publishedDataSets.Count == 0;
            }
        }

        public bool IsRoot
        {
            get
            {
                // True for the folder built by the root constructor and also for instances from
                // the public constructors, since none of them set Name.
                return this.Name == null;
            }
        }

        public string Name
        { 
            get;
        }

        private protected IPubSubVariableService VariableService
        { 
            get;
        }

        public string[] FullPath
        { 
            get;
        }

        /// <summary>
        /// The checks run in order: root only, then a name not yet used anywhere in the tree, then
        /// a non-null source; folders are created only after all three pass.
        /// </summary>
        internal PublishedDataSetModel AddPublishedDataSet(PublishedDataSetDataType dataSet)
        {
            if (!this.IsRoot) throw new System.InvalidOperationException("AddPublishedDataSet may only be called from the root node.");

            // Names must be unique across the whole tree, not just within one folder, because the
            // lookup searches every descendant; a null name makes the lookup throw
            // ArgumentNullException.
            if (this.FindPublishedDataSet(dataSet.Name) != null)
            {
                throw new StatusException(StatusCodes.BadBrowseNameDuplicated);
            }

            if (dataSet.DataSetSource == null)
            {
                throw new StatusException(StatusCodes.BadConfigurationError, "Data set source may not be null");
            }

            // A null or empty DataSetFolder puts the data set directly in the root; otherwise
            // missing folders along the path are created and existing ones reused.
            var host = this.CreateDataSetFolderIfNotExists(dataSet.DataSetFolder);
            var model = CreatePublishedDataSet(dataSet, this.VariableService);
            // The private overload adds to the host's list and raises its Add event.
            host.AddPublishedDataSet(model);

            return model;
        }

        private void AddPublishedDataSet(PublishedDataSetModel dataSet)
        {
            m_publishedDataSets.Add(dataSet);
            this.CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, dataSet));
        }

        /// <summary>
        /// Unlike adding, the lookup failures here come back as status codes: BadNoMatch when no
        /// data set has the name, BadConfigurationError when it is still connected.
        /// </summary>
        internal StatusCode RemovePublishedDataSet(string dataSetName)
        {
            if (!this.IsRoot) throw new System.InvalidOperationException("RemovePublishedDataSet may only be called from the root node.");
            if (dataSetName == null) throw new System.ArgumentNullException(nameof(dataSetName));

            // The out argument receives the folder that directly holds the data set, so the
            // removal happens there and not on the root.
            PublishedDataSetModel dataSet = this.FindPublishedDataSet(dataSetName, out var ds);
            if (dataSet != null)
            {
                // A connected data set is refused and left in place, and no folders are pruned.
                if (dataSet.IsConnected)
                {
                    return StatusCodes.BadConfigurationError;
                }

                if (ds.RemovePublishedDataSet(dataSet))
                {
                    // Prunes from the root down after a successful removal, so a folder chain
                    // emptied by this removal is removed too.
                    this.RemoveAtMostOneEmptyFolder();
                    return StatusCodes.Good;
                }
            }
            // Reached when the name was not found or when the holder's list did not contain the
            // data set.
            return StatusCodes.BadNoMatch;
        }

        private bool RemovePublishedDataSet(PublishedDataSetModel dataSet)
        {
            if (this.m_publishedDataSets.Remove(dataSet))
            {
                this.CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, dataSet));
                return true;
            }
            return false;
        }

        /// <summary>
        /// Each call removes at most one direct child: the first one, in list order, that is empty
        /// after its own subtree was pruned, and later children are not visited. For example, with
        /// root → A → B and B just emptied, A's call removes B, after which A is empty and the root
        /// removes A.
        /// </summary>
        private void RemoveAtMostOneEmptyFolder()
        {
            DataSetFolderModel toBeRemoved = null;
            foreach (var folder in this.m_folders.ToList())
            {
                // The child is pruned before its emptiness is tested, so a folder whose only
                // content was an empty subfolder counts as empty at this level.
                folder.RemoveAtMostOneEmptyFolder();

                if (folder.IsEmpty)
                {
                    toBeRemoved = folder;
                    break;
                }
            }
            
            if (toBeRemoved != null)
            {
                this.m_folders.Remove(toBeRemoved);
                this.CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, toBeRemoved));
            }
        }

        /// <summary>
        /// Public and usable on any folder; it searches that folder and all its descendants.
        /// </summary>
        public PublishedDataSetModel FindPublishedDataSet(string dataSetName)
        {
            if (dataSetName == null) throw new System.ArgumentNullException(nameof(dataSetName));

            return FindPublishedDataSet(dataSetName, out var _);
        }

        /// <summary>
        /// Depth-first: this folder's own data sets are checked before any child folder, then the
        /// children in list order, and the first match wins. On a miss the folder argument is set
        /// to null.
        /// </summary>
        private PublishedDataSetModel FindPublishedDataSet(string dataSetName, out DataSetFolderModel folder)
        {
            foreach (var ds in this.m_publishedDataSets)
            {
                if (ds.Name == dataSetName)
                {
                    folder = this;
                    return ds;
                }
            }

            foreach (var folderModel in this.m_folders)
            {
                var dataSet = folderModel.FindPublishedDataSet(dataSetName, out folder);
                if (dataSet != null)
                {
                    return dataSet;
                }
            }
            folder = null;
            return null;
        }

        /// <summary>
        /// Each recursive step takes the first segment and recurses on the rest. For example,
        /// ["A","B"] from the root finds or creates A, then in A finds or creates B, then with an
        /// empty rest returns B.
        /// </summary>
        private DataSetFolderModel CreateDataSetFolderIfNotExists(IEnumerable<string> path)
        {
            if (path == null || !path.Any())
            {
                return this;
            }

            // The first call checks the whole path, so a path with a null segment is rejected with
            // BadConfigurationError before any folder is created.
            if (path.Any(n => n == null))
            {
                throw new StatusException(StatusCodes.BadConfigurationError);
            }

            DataSetFolderModel nextFolder = null;
            var name = path.First();

            // Names are compared with string equality, which is ordinal and case-sensitive, so "a"
            // and "A" become separate folders; an existing folder with the same name is reused
            // rather than duplicated.
            foreach (var folder in this.m_folders)
            {
                if (folder.Name == name)
                {
                    nextFolder = folder;
                    break;
                }
            }

            if (nextFolder == null)
            {
                nextFolder = this.AddDataSetFolder(name);
            }
            
            return nextFolder.CreateDataSetFolderIfNotExists(path.Skip(1));
        }

        private DataSetFolderModel AddDataSetFolder(string name)
        {
            // The new folder shares this folder's variable service, and its path is this folder's
            // path plus the name.
            var model = new DataSetFolderModel(this.VariableService, this.FullPath, name);
            m_folders.Add(model);

            // The Add event fires on the parent whose list changed.
            this.CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, model));
            return model;
        }

        /// <summary>
        /// Chooses the concrete model from the runtime type of the source; AddPublishedDataSet has
        /// already rejected a null source, so the null case is not reached from there.
        /// </summary>
        private static PublishedDataSetModel CreatePublishedDataSet(PublishedDataSetDataType dataSet, IPubSubVariableService variableService)
        {
            switch (dataSet.DataSetSource)
            {
                case PublishedDataItemsDataType items:
                    return new PublishedDataItemsModel(variableService, dataSet, items);
                case PublishedEventsDataType events:
                    return new PublishedEventsModel(variableService, dataSet, events);
                case null:
                    throw new System.InvalidOperationException("Data set source is null");
                default:
                    throw new System.InvalidOperationException($"Unknown data set source type {dataSet.DataSetSource.GetType()}");
            }
        }

        #region Method Handling
        /// <summary>
        /// The method dispatcher for the <see cref="DataSetFolderModel"/>.
        /// </summary>
        /// <param name="context">The session/request context.</param>
        /// <param name="objectId">The NodeId of the instance that contains the methods.</param>
        /// <param name="methodId">The NodeId of the method that is called.</param>
        /// <returns>
        /// The <see cref="CallMethodEventHandler"/> for the method dispatcher.
        /// </returns>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // The same handler is returned for every object and method id; the method is chosen
            // later in DispatchMethod by the handle's MethodDeclarationId.
            return this.DispatchMethod;
        }

        /// <summary>
        /// The async method dispatcher for the <see cref="DataSetFolderModel"/>.
        /// </summary>
        /// <param name="context">The session/request context.</param>
        /// <param name="objectId">The NodeId of the instance that contains the methods.</param>
        /// <param name="methodId">The NodeId of the method that is called.</param>
        /// <returns>
        /// The <see cref="CallAsyncMethodEventHandler"/> for the method dispatcher.
        /// </returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            // As with the sync dispatcher, the method is chosen later, inside DispatchMethodAsync.
            return this.DispatchMethodAsync;
        }

        /// <summary>
        /// The result structs carry the status and the output values that DispatchMethodAsync
        /// appends as output arguments when the status is good.
        /// </summary>
        public struct AddDataSetFolderAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId DataSetFolderNodeId;
        }

        public struct AddPublishedDataItemsAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId DataSetNodeId;
            public ConfigurationVersionDataType ConfigurationVersion;
            public StatusCode[] AddResults;
        }

        public struct AddPublishedDataItemsTemplateAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId DataSetNodeId;
            public StatusCode[] AddResults;
        }

        public struct AddPublishedEventsAsyncResult
        {
            public StatusCode StatusCode;
            public ConfigurationVersionDataType ConfigurationVersion;
            public NodeId DataSetNodeId;
        }

        public struct AddPublishedEventsTemplateAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId DataSetNodeId;
        }

        /// <summary>
        /// Synchronous method handler for the <see cref="DataSetFolderModel"/> Call service.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The handle for the node that identifies method to call.</param>
        /// <param name="inputArguments">The list of input argument values.</param>
        /// <param name="inputArgumentResults">The list of validation results for the input arguments.</param>
        /// <param name="outputArguments">The list of output argument values.</param>
        /// <returns>
        /// The status code of the call.
        /// </returns>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            System.Collections.Generic.List<StatusCode> inputArgumentResults,
            System.Collections.Generic.List<Variant> outputArguments)
        {
            // use the external callback if available.
            var communicationInterface =
                this.DataSetFolderMethods ??
                this as IDataSetFolderMethods;

            // When no callback is assigned and this object does not implement the interface, every
            // call fails with BadUserAccessDenied; the async path returns BadNotImplemented in the
            // same case.
            if (communicationInterface == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            // Inputs are read by position: a null variant in slot 0 becomes a null name, and any
            // other value is passed as its string form.
            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddDataSetFolder)
            {
                var result = communicationInterface.AddDataSetFolder(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    out var dataSetFolderNodeId);

                // Outputs are written by index, so the caller must have sized outputArguments
                // already; on a bad status they are left as they were.
                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetFolderNodeId);
                }

                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedDataItems)
            {
                var result = communicationInterface.AddPublishedDataItems(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].ToStringArray(),
                    inputArguments[2].GetValue<DataSetFieldFlags[]>(null),
                    inputArguments[3].GetValue<PublishedVariableDataType[]>(null),
                    out var dataSetNodeId,
                    out var configurationVersion,
                    out StatusCode[] addResults);

                // The outputs go in the order node id, configuration version, add results.
                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetNodeId);
                    outputArguments[1] = new Variant(configurationVersion);
                    outputArguments[2] = new Variant((IEnumerable<StatusCode>)addResults);
                }

                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedDataItemsTemplate)
            {
                var result = communicationInterface.AddPublishedDataItemsTemplate(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].GetValue(new DataSetMetaDataType()),
                    inputArguments[2].GetValue<PublishedVariableDataType[]>(null),
                    out var dataSetNodeId,
                    out StatusCode[] addResults);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetNodeId);
                    outputArguments[1] = new Variant((IEnumerable<StatusCode>)addResults);
                }

                return result;
            }

            // This branch writes the configuration version before the data set node id, the
            // reverse of the data items branch.
            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedEvents)
            {
                var result = communicationInterface.AddPublishedEvents(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].ToNodeId(),
                    inputArguments[2].ToStringArray(),
                    inputArguments[3].GetValue<DataSetFieldFlags[]>(null),
                    inputArguments[4].GetValue<SimpleAttributeOperand[]>(null),
                    inputArguments[5].GetValue(new ContentFilter()),
                    out var configurationVersion,
                    out var dataSetNodeId);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(configurationVersion);
                    outputArguments[1] = new Variant(dataSetNodeId);
                }

                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedEventsTemplate)
            {
                var result = communicationInterface.AddPublishedEventsTemplate(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].GetValue(new DataSetMetaDataType()),
                    inputArguments[2].ToNodeId(),
                    inputArguments[3].GetValue<SimpleAttributeOperand[]>(null),
                    inputArguments[4].GetValue(new ContentFilter()),
                    out var dataSetNodeId);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetNodeId);
                }

                return result;
            }

            // The remove methods produce no outputs; the callback's status is returned unchanged.
            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_RemoveDataSetFolder)
            {
                var result = communicationInterface.RemoveDataSetFolder(
                    context,
                    this,
                    inputArguments[0].ToNodeId());

                return result;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_RemovePublishedDataSet)
            {
                var result = communicationInterface.RemovePublishedDataSet(
                    context,
                    this,
                    inputArguments[0].ToNodeId());

                return result;
            }

            // A method id that matches none of the branches above gives BadMethodInvalid.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// A communication interface that can be used to extend the behavior of the <see cref="DataSetFolderModel"/>.
        /// </summary>
        public IDataSetFolderMethods DataSetFolderMethods { get; set; }

        /// <summary>
        /// The async communication interface that can be used to extend the behavior of the
        /// <see cref="DataSetFolderModel"/>.
        /// </summary>
        public IDataSetFolderAsyncMethods DataSetFolderAsyncMethods { get; set; }

        /// <summary>
        /// Asynchronous method handler for the <see cref="DataSetFolderModel"/> Call service.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The handle for the node that identifies method to call.</param>
        /// <param name="inputArguments">The list of input argument values.</param>
        /// <returns>
        /// A task that can be returned to the caller to allow asynchronous method handling that returns the result when
        /// the task finishes.
        /// </returns>
        public virtual async System.Threading.Tasks.Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // Uses the assigned async callback first and falls back to this object only if it
            // implements the async interface itself.
            var communicationInterface = this.DataSetFolderAsyncMethods ?? this as IDataSetFolderAsyncMethods;
            // Stays empty: this dispatcher produces no per-argument validation results.
            var inputArgumentResults = new StatusCodeCollection();
            // Outputs are appended in order instead of written by index, so on a bad status the
            // call returns with no outputs at all.
            var outputArguments = new VariantCollection();
            StatusCode statusCode;

            if (communicationInterface == null)
            {
                statusCode = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddDataSetFolder)
            {
                // Each callback gets the request's cancellation token, and ConfigureAwait(false)
                // lets the continuation run without the captured context.
                var result = await communicationInterface.AddDataSetFolderAsync(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = result.StatusCode;

                if (statusCode.IsGood())
                {
                    outputArguments.Add(new Variant(result.DataSetFolderNodeId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedDataItems)
            {
                var result = await communicationInterface.AddPublishedDataItemsAsync(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].ToStringArray(),
                    inputArguments[2].GetValue<DataSetFieldFlags[]>(null),
                    inputArguments[3].GetValue<PublishedVariableDataType[]>(null),
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = result.StatusCode;

                if (statusCode.IsGood())
                {
                    outputArguments.Add(new Variant(result.DataSetNodeId));
                    outputArguments.Add(new Variant(result.ConfigurationVersion));
                    outputArguments.Add(new Variant((IEnumerable<StatusCode>)result.AddResults));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedDataItemsTemplate)
            {
                var result = await communicationInterface.AddPublishedDataItemsTemplateAsync(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].GetValue(new DataSetMetaDataType()),
                    inputArguments[2].GetValue<PublishedVariableDataType[]>(null),
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = result.StatusCode;

                if (statusCode.IsGood())
                {
                    outputArguments.Add(new Variant(result.DataSetNodeId));
                    outputArguments.Add(new Variant((IEnumerable<StatusCode>)result.AddResults));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedEvents)
            {
                var result = await communicationInterface.AddPublishedEventsAsync(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].ToNodeId(),
                    inputArguments[2].ToStringArray(),
                    inputArguments[3].GetValue<DataSetFieldFlags[]>(null),
                    inputArguments[4].GetValue<SimpleAttributeOperand[]>(null),
                    inputArguments[5].GetValue(new ContentFilter()),
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = result.StatusCode;

                if (statusCode.IsGood())
                {
                    // Same output order as the sync events branch: configuration version first,
                    // then node id.
                    outputArguments.Add(new Variant(result.ConfigurationVersion));
                    outputArguments.Add(new Variant(result.DataSetNodeId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_AddPublishedEventsTemplate)
            {
                var result = await communicationInterface.AddPublishedEventsTemplateAsync(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].GetValue(new DataSetMetaDataType()),
                    inputArguments[2].ToNodeId(),
                    inputArguments[3].GetValue<SimpleAttributeOperand[]>(null),
                    inputArguments[4].GetValue(new ContentFilter()),
                    context.CancellationToken).ConfigureAwait(false);

                statusCode = result.StatusCode;

                if (statusCode.IsGood())
                {
                    outputArguments.Add(new Variant(result.DataSetNodeId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_RemoveDataSetFolder)
            {
                // The remove callbacks return a status directly rather than a result struct.
                statusCode = await communicationInterface.RemoveDataSetFolderAsync(
                    context,
                    this,
                    inputArguments[0].ToNodeId(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.DataSetFolderType_RemovePublishedDataSet)
            {
                statusCode = await communicationInterface.RemovePublishedDataSetAsync(
                    context,
                    this,
                    inputArguments[0].ToNodeId(),
                    context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                statusCode = StatusCodes.BadMethodInvalid;
            }

            // Every branch ends here, so the result always has the status, an empty input results
            // collection and whatever outputs were appended.
            return new CallMethodResult()
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
        #endregion
    }
}
