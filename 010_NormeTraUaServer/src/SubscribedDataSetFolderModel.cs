/*
 * Keeps a tree of folders that hold standalone subscribed datasets, addressed by folder-name
 * paths. Only the root instance, the one without a name, accepts adds and removes. An add checks
 * that the dataset name is unused anywhere in the tree, walks or creates folders along the
 * configured folder path and stores the new model in the last folder. A remove finds the dataset
 * by name depth-first, detaches it from its folder and then prunes an empty folder chain. Every
 * change to a folder's children raises CollectionChanged on that folder, and the dispatch methods
 * route the four folder method calls to a pluggable implementation, synchronously or
 * asynchronously.
 */
namespace NormeTra.UaServer
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.Linq;
    using System.Threading.Tasks;
    using NormeTra.UaBase;

    [UaAutoNodeVersion]
    [UaTypeDefinition(NodeId=23795, NamespaceUri="http://opcfoundation.org/UA/")]
    public class SubscribedDataSetFolderModel : FolderModel, INotifyCollectionChanged, IEnumerable<BaseObjectModel>, IMethodDispatcher
    {
        #region Private Fields
        /// <summary>
        /// Child folders and datasets are kept in separate lists; enumeration yields all folders
        /// before all datasets, each in insertion order.
        /// </summary>
        private readonly List<SubscribedDataSetFolderModel> m_folders = new();
        private readonly List<StandaloneSubscribedDataSetModel> m_subscribedDataSets = new();
        #endregion

        #region Public Properties
        [UaInstanceDeclaration(AttributeId=Attributes.NodeId, IsAttribute=true)]
        public NodeId NodeId { get; set; }

        /// <summary>
        /// The name of the DataSetFolder.
        /// Null, if this is the root Node.
        /// </summary>
        public string Name { get; }

        private protected IPubSubVariableService VariableService { get; }

        /// <summary>
        /// Used by the pruning pass to decide which child folder can be dropped.
        /// </summary>
        private bool IsEmpty => m_folders.Count == 0 && m_subscribedDataSets.Count == 0;

        /// <summary>
        /// Only the internal root constructor leaves Name null; nested folders always get a name
        /// from a path segment, and null segments are rejected.
        /// </summary>
        public bool IsRoot => Name == null;

        /// <summary>
        /// Null for the root. For a nested folder it is the parent's path plus this folder's name,
        /// so folder b under a has ["a","b"].
        /// </summary>
        public string[] FullPath { get; }
        #endregion

        #region Constructors
        /// <summary>
        /// Root constructor: requires a variable service, which is handed down to every folder and
        /// dataset created below it.
        /// </summary>
        internal SubscribedDataSetFolderModel(IPubSubVariableService variableService) : this()
        {
            if (variableService == null) throw new ArgumentNullException("variableService");
            VariableService = variableService;
            FullPath = null;
            Name = null;
        }

        /// <summary>
        /// FullPath is built from a copy of the parent's path; a null parent path (the root's)
        /// yields a single-element path.
        /// </summary>
        private SubscribedDataSetFolderModel(IPubSubVariableService variableService, string[] dataSetFolder, string name) : this()
        {
            Name = name;
            VariableService = variableService;
            var path = dataSetFolder?.ToList() ?? new List<string>();
            path.Add(Name);
            FullPath = path.ToArray();
        }
        #endregion
        
        #region INotifyCollectionChanged
        public event NotifyCollectionChangedEventHandler CollectionChanged;
        #endregion

        #region IEnumerable<BaseObjectModel>
        public IEnumerator<BaseObjectModel> GetEnumerator()
        {
            // Built fresh on each call over the live lists, so adding or removing children while
            // enumerating fails as with any List enumeration.
            return m_folders.Concat<BaseObjectModel>(m_subscribedDataSets).GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return m_folders.Concat<BaseObjectModel>(m_subscribedDataSets).GetEnumerator();
        }
        #endregion
        
        #region Public Methods
        /// <summary>
        /// Name uniqueness is enforced across the whole tree rather than only the target folder,
        /// which lets FindSubscribedDataSet and RemoveSubscribedDataSet identify a dataset by name
        /// alone. Example: folder ["a","b"] and name "ds" creates or reuses a, then b inside it,
        /// and stores ds in b, raising Add on each folder that gained a child.
        /// </summary>
        internal StandaloneSubscribedDataSetModel AddSubscribedDataSet(StandaloneSubscribedDataSetDataType dataSet)
        {
            if (!IsRoot) throw new InvalidOperationException("AddSubscribedDataSet may only be called from the root node.");
            // BadAlreadyExists is thrown before any folder is created, so a duplicate name leaves
            // the tree unchanged.
            if (FindSubscribedDataSet(dataSet.Name) != null) throw new StatusException(StatusCodes.BadAlreadyExists);

            var folder = CreateDataSetFolderIfNotExists(dataSet.DataSetFolder);
            // The model is built before it is attached, so a construction failure leaves the
            // target folder's dataset list unchanged.
            var subscribedDataSet = new StandaloneSubscribedDataSetModel(VariableService, dataSet);
            folder.AddSubscribedDataSet(subscribedDataSet);
            return subscribedDataSet;
        }

        private void AddSubscribedDataSet(StandaloneSubscribedDataSetModel dataSet)
        {
            m_subscribedDataSets.Add(dataSet);
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, dataSet));
        }

        /// <summary>
        /// Returns Good when a dataset was removed and BadNoMatch when no dataset of that name
        /// exists; a null name throws ArgumentNullException.
        /// </summary>
        internal StatusCode RemoveSubscribedDataSet(string dataSetName)
        {
            if (!IsRoot) throw new InvalidOperationException("RemoveSubscribedDataSet may only be called from the root node.");
            if (dataSetName == null) throw new ArgumentNullException(nameof(dataSetName));
            var dataSet = FindSubscribedDataSet(dataSetName, out var folder);
            if (dataSet != null && folder.RemoveSubscribedDataSet(dataSet))
            {
                // Pruning runs only after a successful removal and removes at most one empty
                // subtree per root call.
                RemoveAtMostOneEmptyFolder();
                return new StatusCode(StatusCodes.Good);
            }

            return new StatusCode(StatusCodes.BadNoMatch);
        }

        /// <summary>
        /// Recurses into each child before testing it, so an emptied chain collapses bottom-up in
        /// one call. Example: root, a, b where b held the only dataset; b's pass has no children,
        /// a's pass finds b empty and removes it, and the root's pass then finds a empty and
        /// removes it. The loop stops at the first empty child, so each folder drops at most one
        /// empty child per call.
        /// </summary>
        private void RemoveAtMostOneEmptyFolder()
        {
            SubscribedDataSetFolderModel folderToRemove = null;
            // Iterates over a copy of the child list.
            foreach (var folder in m_folders.ToList())
            {
                folder.RemoveAtMostOneEmptyFolder();
                if (folder.IsEmpty)
                {
                    folderToRemove = folder;
                    break;
                }
            }

            if (folderToRemove != null)
            {
                m_folders.Remove(folderToRemove);
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, folderToRemove));
            }
        }

        /// <summary>
        /// Raises Remove only when the dataset was actually in this folder's list.
        /// </summary>
        private bool RemoveSubscribedDataSet(StandaloneSubscribedDataSetModel dataSet)
        {
            if (m_subscribedDataSets.Remove(dataSet))
            {
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, dataSet));
                return true;
            }

            return false;
        }

        public StandaloneSubscribedDataSetModel FindSubscribedDataSet(string dataSetName)
        {
            if (dataSetName == null) throw new ArgumentNullException(nameof(dataSetName));
            return FindSubscribedDataSet(dataSetName, out _);
        }

        /// <summary>
        /// Depth-first search: this folder's own datasets first, then each subfolder in insertion
        /// order. The first match wins and folder receives the folder holding it; when nothing
        /// matches, both the result and folder are null.
        /// </summary>
        private StandaloneSubscribedDataSetModel FindSubscribedDataSet(string dataSetName, out SubscribedDataSetFolderModel folder)
        {
            foreach (var subscribedDataSet in m_subscribedDataSets)
            {
                if (subscribedDataSet.Name == dataSetName)
                {
                    folder = this;
                    return subscribedDataSet;
                }
            }

            foreach (var subFolder in m_folders)
            {
                var subScribedDataSet = subFolder.FindSubscribedDataSet(dataSetName, out folder);
                if (subScribedDataSet != null)
                {
                    return subScribedDataSet;
                }
            }

            folder = null;
            return null;
        }

        /// <summary>
        /// Walks one path segment per recursion level, reusing a child with that name or creating
        /// it, and returns the folder reached when the path runs out; a null or empty path returns
        /// this folder.
        /// </summary>
        private SubscribedDataSetFolderModel CreateDataSetFolderIfNotExists(IEnumerable<string> path)
        {
            if (path == null || !path.Any()) return this;
            // A null segment anywhere in the remaining path aborts with BadConfigurationError. At
            // the root this check covers the whole path before any folder is created.
            if (path.Any(n => n == null)) throw new StatusException(StatusCodes.BadConfigurationError);

            SubscribedDataSetFolderModel folderToAddTo = null;
            var next = path.First();
            foreach (var folder in m_folders)
            {
                if (folder.Name == next)
                {
                    folderToAddTo = folder;
                    break;
                }
            }

            if (folderToAddTo == null)
            {
                folderToAddTo = AddDataSetFolder(next);
            }

            // Skip(1) is lazy, so each deeper level re-evaluates the original sequence, and the
            // remaining segments are checked again there.
            return folderToAddTo.CreateDataSetFolderIfNotExists(path.Skip(1));
        }

        private SubscribedDataSetFolderModel AddDataSetFolder(string name)
        {
            // The child inherits this folder's variable service and derives its full path from
            // this folder's path.
            var folder = new SubscribedDataSetFolderModel(VariableService, FullPath, name);
            m_folders.Add(folder);
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, folder));
            return folder;
        }
        #endregion

        /// <summary>
        /// The root folder for SubscribedDataSets.
        /// <br/>
        /// Also models a folder for SubscribedDataSets. New SubscribedDataSets are added to folders when needed.
        /// </summary>
        public SubscribedDataSetFolderModel() : this((SubscribedDataSetFolderModel)null)
        {
        }

        /// <summary>
        /// A folder that contains SubscribedDataSets.
        /// </summary>
        /// <param name="template">The browse name, DisplayName, NodeId and description are set to the values of the template.</param>
        public SubscribedDataSetFolderModel(SubscribedDataSetFolderModel template, DummyArgument dummy = null) : base(template)
        {
        }
        #region Public Methods
        /// <summary>
        /// Gets the method dispatcher for synchronous method calls.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
           // The same dispatcher is returned for every object and method id; DispatchMethod then
           // selects the call by the method declaration id.
           return DispatchMethod;
        }
 
        /// <summary>
        /// Gets the method dispatcher for asynchronous method calls.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Dispatches a method calls.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // An explicitly assigned implementation takes precedence; otherwise a subclass that
            // implements the interface serves itself. With neither, every call is refused with
            // BadUserAccessDenied.
            ISubscribedDataSetFolderMethods methods = SubscribedDataSetFolderMethods;

            if (methods == null)
            {
                methods = this as ISubscribedDataSetFolderMethods;
            }

            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            #region AddDataSetFolder
            // Each branch reads its single input from inputArguments[0]. Add calls also write
            // their single output to outputArguments[0] on a Good result, so the caller must
            // supply lists with at least one element.
            if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_AddDataSetFolder)
            {
                NodeId dataSetFolderNodeId;

                // A null Variant is passed on as a null folder name rather than in its string
                // form.
                var result = methods.AddDataSetFolder(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    out dataSetFolderNodeId);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(dataSetFolderNodeId);
                }

                return result;
            }

            #endregion

            #region AddSubscribedDataSet
            if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_AddSubscribedDataSet)
            {
                NodeId subscribedDataSetNodeId;

                // If the input cannot be read as a StandaloneSubscribedDataSetDataType, the new
                // empty instance given as the fallback is passed on instead.
                var result = methods.AddSubscribedDataSet(
                    context,
                    this,
                    inputArguments[0].GetValue<StandaloneSubscribedDataSetDataType>(new StandaloneSubscribedDataSetDataType()),
                    out subscribedDataSetNodeId);

                if (result.IsGood())
                {
                    outputArguments[0] = new Variant(subscribedDataSetNodeId);
                }

                return result;
            }

            #endregion

            #region RemoveDataSetFolder
            if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_RemoveDataSetFolder)
            {
                // Removals take the node id of the folder or dataset to remove and return only a
                // status, with no output argument.
                var results = methods.RemoveDataSetFolder(
                    context,
                    this,
                    inputArguments[0].ToNodeId());

                _ = results.IsGood();
                return results;
            }

            #endregion

            #region RemoveSubscribedDataSet
            if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_RemoveSubscribedDataSet)
            {
                var results = methods.RemoveSubscribedDataSet(
                    context,
                    this,
                    inputArguments[0].ToNodeId());

                _ = results.IsGood();
                return results;
            }

            #endregion

            // Any other method declaration id is reported as BadMethodInvalid.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// The methods implementation for all instances of SubscribedDataSetFolder
        /// </summary>
        public ISubscribedDataSetFolderMethods SubscribedDataSetFolderMethods { get; set; }

        /// <summary>
        /// The async methods implementation for all instances of SubscribedDataSetFolder.
        /// </summary>
        public ISubscribedDataSetFolderAsyncMethods SubscribedDataSetFolderAsyncMethods { get; set; }

        /// <summary>
        /// Dispatches a method calls.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // Uses the same precedence as the synchronous dispatcher. With no implementation,
            // however, the result is BadNotImplemented rather than BadUserAccessDenied, and every
            // outcome is packed into a CallMethodResult.
            var methods = this.SubscribedDataSetFolderAsyncMethods ?? this as ISubscribedDataSetFolderAsyncMethods;
            // Stays empty: no per-argument status is produced on any path.
            var inputArgumentResults = new StatusCodeCollection();
            // Output arguments are appended, so the collection stays empty unless an add call
            // succeeds.
            var outputArguments = new VariantCollection();
            StatusCode result;

            if (methods == null)
            {
                result = StatusCodes.BadNotImplemented;
            }

            #region AddDataSetFolder

            else if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_AddDataSetFolder)
            {
                // The request's cancellation token is forwarded; ConfigureAwait(false) lets the
                // continuation run without returning to the caller's synchronization context.
                var output = await methods.AddDataSetFolderAsync(
                        context,
                        this,
                        (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                        context.CancellationToken)
                    .ConfigureAwait(false);

                result = output.StatusCode;

                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(output.DataSetFolderNodeId));
                }
            }

            #endregion

            #region AddSubscribedDataSet

            else if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_AddSubscribedDataSet)
            {
                var output = await methods.AddSubscribedDataSetAsync(
                        context,
                        this,
                        inputArguments[0].GetValue<StandaloneSubscribedDataSetDataType>(new StandaloneSubscribedDataSetDataType()),
                        context.CancellationToken)
                    .ConfigureAwait(false);

                result = output.StatusCode;

                if (result.IsGood())
                {
                    outputArguments.Add(new Variant(output.SubscribedDataSetNodeId));
                }
            }

            #endregion

            #region RemoveDataSetFolder

            else if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_RemoveDataSetFolder)
            {
                result = await methods.RemoveDataSetFolderAsync(
                        context,
                        this,
                        inputArguments[0].ToNodeId(),
                        context.CancellationToken)
                    .ConfigureAwait(false);
            }

            #endregion

            #region RemoveSubscribedDataSet

            else if (methodHandle.MethodDeclarationId == MethodIds.SubscribedDataSetFolderType_RemoveSubscribedDataSet)
            {
                result = await methods.RemoveSubscribedDataSetAsync(
                        context,
                        this,
                        inputArguments[0].ToNodeId(),
                        context.CancellationToken)
                    .ConfigureAwait(false);
            }

            #endregion

            else
            {
                result = StatusCodes.BadMethodInvalid;
            }

            // Every branch, including the failure branches, ends here with a status and both
            // argument collections.
            return new CallMethodResult
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }

        /// <summary>
        /// The result of an asynchronous AddDataSetFolder call.
        /// </summary>
        public struct AddDataSetFolderAsyncResult
        {
            /// <summary>
            /// The dispatcher reads DataSetFolderNodeId only when StatusCode is good.
            /// </summary>
            public StatusCode StatusCode;
            public NodeId DataSetFolderNodeId;
        }

        /// <summary>
        /// The result of an asynchronous AddSubscribedDataSet call.
        /// </summary>
        public struct AddSubscribedDataSetAsyncResult
        {
            public StatusCode StatusCode;
            public NodeId SubscribedDataSetNodeId;
        }
        #endregion
    }
}
