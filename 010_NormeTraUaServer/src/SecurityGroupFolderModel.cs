#region Using Directives

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Threading.Tasks;

#pragma warning disable warnings

using NormeTra.UaBase;
using NormeTra.UaServer;

#pragma warning restore warnings

using MethodHandle = NormeTra.UaServer.MethodHandle;

#endregion

namespace NormeTra.UaServer
{
#region SecurityGroupFolderModel Class

/// <summary>
/// A categorization for SecurityGroups.
/// </summary>
[UaTypeDefinition(NodeId=15452U, NamespaceUri="http://opcfoundation.org/UA/")]
[UaAutoNodeVersionAttribute]
public class SecurityGroupFolderModel : FolderModel, INotifyCollectionChanged, IEnumerable<BaseObjectModel>, IDisposable, IMethodDispatcher
{
    #region Constructors
    /// <summary>
    /// Initializes a new instance.
    /// </summary>
    internal SecurityGroupFolderModel(ISecurityGroupFolderMethods methods)
    {
        // A null Name is what marks the root (see IsRoot). The root also has a null FullPath.
        Name = null;
        FullPath = null;
        // The static array is assigned by reference, so every folder built this way holds the same
        // array instance. Only the cloning constructor gives an instance its own copy.
        this.SupportedSecurityPolicyUris = s_supportedSecurityPolicyUris;
        SecurityGroupFolderMethods = methods;
    }

    /// <summary>
    /// Initializes a new instance.
    /// </summary>
    private SecurityGroupFolderModel(ISecurityGroupFolderMethods methods, string[] dataSetFolder, string name)
    {
        Name = name;
        // The child's path is the parent's FullPath plus its own name. The root has a null
        // FullPath, so folder "A" gets ["A"] and "B" inside it gets ["A","B"].
        var path = dataSetFolder?.ToList() ?? new List<string>();
        path.Add(Name);
        FullPath = path.ToArray();
        this.SupportedSecurityPolicyUris = s_supportedSecurityPolicyUris;
        SecurityGroupFolderMethods = methods;
    }
    #endregion

    #region Public Methods

    /// <summary>
    /// Notifies about changes to the collection of security groups and folders.
    /// </summary>
    public event NotifyCollectionChangedEventHandler CollectionChanged;

    /// <summary>
    /// Returns an enumerator that iterates through the collection.
    /// </summary>
    public IEnumerator<BaseObjectModel> GetEnumerator()
    {
        // Enumeration lists subfolders first, then groups, each in insertion order.
        return m_folders.Concat<BaseObjectModel>(m_securityGroups).GetEnumerator();
    }

    /// <summary>
    /// Returns an enumerator that iterates through the collection.
    /// </summary>
    IEnumerator IEnumerable.GetEnumerator()
    {
        return m_folders.Concat<BaseObjectModel>(m_securityGroups).GetEnumerator();
    }

    /// <summary>
    /// Adds a new security group.
    /// </summary>
    /// <exception cref="System.InvalidOperationException">Thrown when this method is not called from the root directory.</exception>
    /// <exception cref="NormeTra.UaBase.StatusException">Thrown securityGroup.Name or securityGroup.SecurityGroupId already exist their SecurityGroupFolder.</exception>
    internal SecurityGroupModel AddSecurityGroup(SecurityGroupDataType securityGroup)
    {
        // Duplicate checks search only the subtree below this node. Running them from the root is
        // what makes group ids and names unique across the whole tree.
        if (!IsRoot) throw new InvalidOperationException("AddSecurityGroup may only be called from the root node.");
        // The id is checked before the name, and both duplicates give the same status. A null id
        // or null name throws ArgumentNullException from the lookup before any folder is created.
        if (FindSecurityGroupById(securityGroup.SecurityGroupId) != null) throw new StatusException(StatusCodes.BadBrowseNameDuplicated);
        if (FindSecurityGroupByName(securityGroup.Name) != null) throw new StatusException(StatusCodes.BadBrowseNameDuplicated);
        var folder = CreateSecurityFolderIfNotExists(securityGroup.SecurityGroupFolder);
        var group = CreateSecurityGroup(securityGroup);
        // The Add event is raised on the owning folder, not on the root. A subscriber on the root
        // sees only groups and folders added directly under the root.
        folder.AddSecurityGroup(group);
        return group;
    }

    /// <summary>
    /// Adds a new <see cref="SecurityGroupModel"/>.
    /// </summary>
    /// <param name="securityGroup"></param>
    private void AddSecurityGroup(SecurityGroupModel securityGroup)
    {
        // There is no duplicate check here. The public AddSecurityGroup performs the checks before
        // calling this.
        m_securityGroups.Add(securityGroup);
        CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, securityGroup));
    }

    /// <summary>
    /// Removes a security group.
    /// </summary>
    /// <param name="securityGroupName">Name of the security group to remove.</param>
    /// <exception cref="System.ArgumentNullException">Thrown securityGroupName is null.</exception>
    /// <exception cref="System.InvalidOperationException">Thrown when this method is not called from the root directory.</exception>
    internal StatusCode RemoveSecurityGroup(string securityGroupName)
    {
        if (!IsRoot) throw new InvalidOperationException("RemoveSecurityGroup may only be called from the root node.");
        if (securityGroupName == null) throw new ArgumentNullException(nameof(securityGroupName));
        // The lookup starts at the root, and names are unique across the tree. So at most one
        // group can match, and the out folder is the one that owns it.
        var securityGroup = FindSecurityGroupByName(securityGroupName, out var folder);
        if (securityGroup != null && folder.RemoveSecurityGroup(securityGroup))
        {
            // Each level drops at most its first empty direct child, after letting every child
            // before it prune its own subtree first. An emptied chain A/B/C therefore collapses in
            // one call: B drops C, A drops B, and the root drops A. If an earlier sibling is
            // already empty, that sibling is taken instead.
            RemoveAtMostOneEmptyFolder();
            return StatusCodes.Good;
        }

        // Returned both when no group has the name and when the owning folder no longer holds it.
        return StatusCodes.BadNoMatch;
    }

    /// <summary>
    /// Removes a <see cref="SecurityGroupModel"/>.
    /// </summary>
    /// <param name="securityGroup"></param>
    private bool RemoveSecurityGroup(SecurityGroupModel securityGroup)
    {
        // The Remove event fires only when the group was actually held by this folder.
        if (m_securityGroups.Remove(securityGroup))
        {
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, securityGroup));
            return true;
        }
        return false;
    }

    /// <summary>
    /// Removes at most one empty folder.
    /// </summary>
    private void RemoveAtMostOneEmptyFolder()
    {
        SecurityGroupFolderModel folderToRemove = null;
        foreach (var folder in m_folders.ToList())
        {
            // Recursing before the IsEmpty test lets a folder whose only content was an emptied
            // subfolder count as empty in the same pass.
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
    /// Removes the empty folder.
    /// </summary>
    /// <param name="securityFolderName"></param>
    /// <returns></returns>
    internal bool RemoveEmptyFolder(string securityFolderName)
    {
        foreach (var folder in m_folders.ToList())
        {
            // Only direct children are searched. A matching folder that still holds groups or
            // subfolders is left in place, and the method returns false.
            if (folder.Name == securityFolderName && folder.IsEmpty)
            {
                m_folders.Remove(folder);
                CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, folder));
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Finds a security group by name.
    /// </summary>
    /// <param name="securityGroupName">Name of the security group to find.</param>
    /// <exception cref="System.ArgumentNullException">Thrown securityGroupName is null.</exception>
    public SecurityGroupModel FindSecurityGroupByName(string securityGroupName)
    {
        if (securityGroupName == null) throw new ArgumentNullException(nameof(securityGroupName));
        return FindSecurityGroupByName(securityGroupName, out var _);
    }

    /// <summary>
    /// The search is depth-first: this folder's own groups first, then subfolders in insertion
    /// order. The out folder is the direct owner of the match, or null when there is no match.
    /// </summary>
    private SecurityGroupModel FindSecurityGroupByName(string securityGroupName, out SecurityGroupFolderModel folder)
    {
        foreach (var securityGroup in m_securityGroups)
        {
            if (securityGroup.Name == securityGroupName)
            {
                folder = this;
                return securityGroup;
            }
        }

        foreach (var subFolder in m_folders)
        {
            var securityGroup = subFolder.FindSecurityGroupByName(securityGroupName, out folder);
            if (securityGroup != null) return securityGroup;
        }

        folder = null;
        return null;
    }

    /// <summary>
    /// Finds a security group by id.
    /// </summary>
    /// <param name="securityGroupId">Id of the security group to find.</param>
    /// <exception cref="System.ArgumentNullException">Thrown securityGroupId is null.</exception>
    public SecurityGroupModel FindSecurityGroupById(string securityGroupId)
    {
        if (securityGroupId == null) throw new ArgumentNullException(nameof(securityGroupId));
        return FindSecurityGroupById(securityGroupId, out var _);
    }

    /// <summary>
    /// This walks the tree the same way as the name search, but compares against SecurityGroupId.
    /// </summary>
    private SecurityGroupModel FindSecurityGroupById(string securityGroupName, out SecurityGroupFolderModel folder)
    {
        foreach (var securityGroup in m_securityGroups)
        {
            if (securityGroup.SecurityGroupId == securityGroupName)
            {
                folder = this;
                return securityGroup;
            }
        }

        foreach (var subFolder in m_folders)
        {
            var securityGroup = subFolder.FindSecurityGroupById(securityGroupName, out folder);
            if (securityGroup != null) return securityGroup;
        }

        folder = null;
        return null;
    }
    #endregion

    #region Private Methods

    private SecurityGroupFolderModel CreateSecurityFolderIfNotExists(IEnumerable<string> path)
    {
        if (path == null || !path.Any())
        {
            return this;
        }
        // The whole remaining path is tested at the first level. A null segment anywhere is
        // therefore rejected before any folder is created.
        if (path.Any(n => n == null)) throw new StatusException(StatusCodes.BadConfigurationError);
        SecurityGroupFolderModel subFolder = null;
        // An existing folder with the same name is reused at each level. Adding path ["A","B"]
        // when only A exists reuses A and creates B under it.
        var name = path.First();
        foreach (var folder in m_folders)
        {
            if (folder.Name == name)
            {
                subFolder = folder;
                break;
            }
        }
        if (subFolder == null)
        {
            subFolder = AddSecurityGroupFolder(name);
        }
        // Recursion ends when the remaining path is empty, which returns the deepest folder of the
        // path.
        return subFolder.CreateSecurityFolderIfNotExists(path.Skip(1));
    }

    /// <summary>
    /// Adds a new <see cref="SecurityGroupFolderModel"/>.
    /// </summary>
    /// <param name="name"></param>
    internal SecurityGroupFolderModel AddSecurityGroupFolder(string name)
    {
        // A new folder inherits this folder's method handler and extends its path.
        var folder = new SecurityGroupFolderModel(SecurityGroupFolderMethods, FullPath, name);
        m_folders.Add(folder);
        CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, folder));
        return folder;
    }
    #endregion

    #region Private Methods

    /// <summary>
    /// Create a new <see cref="SecurityGroupModel"/>.
    /// </summary>
    private SecurityGroupModel CreateSecurityGroup(SecurityGroupDataType securityGroup)
    {
        return new SecurityGroupModel(securityGroup);
    }

    /// <summary>
    /// Frees any unmanaged resources.
    /// </summary>
    public void Dispose()
    {
        // Disposal recurses through subfolders before disposing this folder's own groups.
        foreach (var folder in m_folders)
        {
            folder.Dispose();
        }
        foreach (var securityGroup in m_securityGroups)
        {
            securityGroup.Dispose();
        }
    }
    #endregion

    #region Private Fields
    private string[] m_SupportedSecurityPolicyUris;
    private readonly List<SecurityGroupFolderModel> m_folders = new List<SecurityGroupFolderModel>();
    private readonly List<SecurityGroupModel> m_securityGroups = new List<SecurityGroupModel>();
    private static readonly string[] s_supportedSecurityPolicyUris = new string[] {"http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes128-CTR", "http://opcfoundation.org/UA/SecurityPolicy#PubSub-Aes256-CTR"};
    #endregion

    #region Constructors
    /// <summary>
    /// Initializes the instance.
    /// </summary>
    public SecurityGroupFolderModel() : this(null, null )
    {
    }

    /// <summary>
    /// Initializes the instance. Clones a Model by using the template instance.
    /// </summary>
    public SecurityGroupFolderModel(SecurityGroupFolderModel template, DummyArgument dummy = null)
    :
            base((FolderModel)template)
    {
        // Name and FullPath are get-only and are not set here. An instance built through this
        // constructor therefore has a null Name and reports IsRoot.
        if (template != null)
        {
            // Clone makes a shallow copy, so the new instance holds its own array.
            if (template.SupportedSecurityPolicyUris != null) this.SupportedSecurityPolicyUris = template.SupportedSecurityPolicyUris.Clone() as string[];
        }
    }
    #endregion

    #region Public Properties
    /// <summary>
    /// Gets or Sets the node id of the node.
    /// </summary>
    [UaInstanceDeclaration(AttributeId = NormeTra.UaBase.Attributes.NodeId, IsAttribute = true)]
    public NodeId NodeId { get; set; }

            

    /// <summary>
    /// Gets or Sets the SupportedSecurityPolicyUris.
    /// </summary>
    [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
    public string[] SupportedSecurityPolicyUris {
    get
    {
        return m_SupportedSecurityPolicyUris;
    }

    set
    {
        SetField(ref m_SupportedSecurityPolicyUris, value, "SupportedSecurityPolicyUris");
    }
}

    /// <summary>
    /// Gets the name of the node.
    /// </summary>
    public string Name { get; }

    /// <summary>
    /// A value indicating whether this node has SecurityGroups or SecurityFolders.
    /// </summary>
    private bool IsEmpty => m_folders.Count == 0 && m_securityGroups.Count == 0;

    /// <summary>
    /// Is the root element. Has no name and path.
    /// </summary>
    public bool IsRoot => Name == null;

    /// <summary>
    /// Gets the path to the DataSetFolder. Includes the name of the DataSetFolder.
    /// </summary>
    public string[] FullPath { get; }
    #endregion
    #region IMethodDispatcher Members

    /// <summary>
    /// Gets the the dispatcher for the specified method.
    /// </summary>
    public virtual CallMethodEventHandler GetMethodDispatcher(
        RequestContext context,
        NodeId objectId,
        NodeId methodId)
    {
        // Every object and method id gets this same dispatcher, which selects the handler by
        // MethodDeclarationId. With no attached handler, and no ISecurityGroupFolderMethods
        // implemented by this model, the call answers BadUserAccessDenied.
        return this.DispatchMethod;
    }

    /// <summary>
    /// Invokes the method.
    /// </summary>
    public virtual StatusCode DispatchMethod(
        RequestContext context,
        MethodHandle methodHandle,
        IList<Variant> inputArguments,
        List<StatusCode> inputArgumentResults,
        List<Variant> outputArguments)
    {
        // use the implementation from the manager.
        var methods = this.SecurityGroupFolderMethods;

        // use the methods from the node manager if there is none attached to the model.
        if (methods == null) methods = this as ISecurityGroupFolderMethods;

        // report error if no methods were found.
        if (methods == null) return StatusCodes.BadUserAccessDenied;

        // AddSecurityGroup
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_AddSecurityGroup)
        {
            string securityGroupId;
            NodeId securityGroupNodeId;

            // Inputs are read by position, so the argument order must match the method
            // declaration. Null string variants become null, while the other slots are converted
            // to double and uint32.
            var callResult = methods.AddSecurityGroup(
                context,
                this,
                (inputArguments[0].IsNull)?null:inputArguments[0].ToString(),
                inputArguments[1].ToDouble(),
                (inputArguments[2].IsNull)?null:inputArguments[2].ToString(),
                inputArguments[3].ToUInt32(),
                inputArguments[4].ToUInt32(),
                out securityGroupId,
                out securityGroupNodeId);

            // Outputs are written through the list indexer. The caller must pass outputArguments
            // already holding two entries, or the assignment throws ArgumentOutOfRangeException.
            // Nothing is written on a bad status.
            if (callResult.IsGood())
            {
                outputArguments[0] = new Variant(securityGroupId);
                outputArguments[1] = new Variant(securityGroupNodeId);
            }
            
            return callResult;
        }

        // AddSecurityGroupFolder
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_AddSecurityGroupFolder)
        {
            NodeId securityGroupFolderNodeId;

            var callResult = methods.AddSecurityGroupFolder(
                context,
                this,
                (inputArguments[0].IsNull)?null:inputArguments[0].ToString(),
                out securityGroupFolderNodeId);

            // The indexer write needs at least one preallocated output slot.
            if (callResult.IsGood())
            {
                outputArguments[0] = new Variant(securityGroupFolderNodeId);
            }
            
            return callResult;
        }

        // RemoveSecurityGroup
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_RemoveSecurityGroup)
        {
            // This handler receives a NodeId, not a name. Any mapping to a group is left to the
            // handler.
            var callResult = methods.RemoveSecurityGroup(
                context,
                this,
                inputArguments[0].ToNodeId());
            
            return callResult;
        }

        // RemoveSecurityGroupFolder
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_RemoveSecurityGroupFolder)
        {
            var callResult = methods.RemoveSecurityGroupFolder(
                context,
                this,
                inputArguments[0].ToNodeId());
            
            return callResult;
        }
        
        // Any other method declaration id on this type is rejected.
        return StatusCodes.BadMethodInvalid;
    }

    /// <summary>
    /// Gets or sets the methods.
    /// </summary>
    public ISecurityGroupFolderMethods SecurityGroupFolderMethods { get; set; }
    #endregion

    #region IAsyncMethodDispatcher Members

    /// <summary>
    /// Gets the async dispatcher for the specified method.
    /// </summary>
    public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
        RequestContext context,
        NodeId objectId,
        NodeId methodId)
    {
        // The async path selects its handler separately, through SecurityGroupFolderAsyncMethods.
        // Without one it answers BadNotImplemented instead of BadUserAccessDenied.
        return DispatchMethodAsync;
    }

    /// <summary>
    /// Invokes the method asynchronously.
    /// </summary>
    public virtual async Task<CallMethodResult> DispatchMethodAsync(
        RequestContext context,
        MethodHandle methodHandle,
        IList<Variant> inputArguments)
    {
        // use the implementation from the manager.
        var methods = this.SecurityGroupFolderAsyncMethods ?? this as ISecurityGroupFolderAsyncMethods;
        
        // define input argument results
        StatusCodeCollection inputArgumentResults = new StatusCodeCollection();

        // define output arguments
        VariantCollection outputArguments = new VariantCollection();

        // report error if no methods were found.
        if (methods == null) return new CallMethodResult{ StatusCode = StatusCodes.BadNotImplemented, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
            
        // AddSecurityGroup.
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_AddSecurityGroup)
        {
            // invokes the AddSecurityGroup method.
            var result = await methods.AddSecurityGroupAsync(
                context,
                this,
                (inputArguments[0].IsNull)?null:inputArguments[0].ToString(),
                inputArguments[1].ToDouble(),
                (inputArguments[2].IsNull)?null:inputArguments[2].ToString(),
                inputArguments[3].ToUInt32(),
                inputArguments[4].ToUInt32(),
                context.CancellationToken).ConfigureAwait(false);

            // check for success.
            if (result.StatusCode.IsGood())
            {
                // set output arguments.
                outputArguments.Add(new Variant(result.SecurityGroupId));
                // Here outputs are appended to a list that starts empty, so unlike the blocking
                // path no preallocated slots are needed.
                outputArguments.Add(new Variant(result.SecurityGroupNodeId));
            }

            // return result.
            return new CallMethodResult
            {
                StatusCode = result.StatusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }

        // AddSecurityGroupFolder.
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_AddSecurityGroupFolder)
        {
            // invokes the AddSecurityGroupFolder method.
            var result = await methods.AddSecurityGroupFolderAsync(
                context,
                this,
                (inputArguments[0].IsNull)?null:inputArguments[0].ToString(),
                context.CancellationToken).ConfigureAwait(false);

            // check for success.
            if (result.StatusCode.IsGood())
            {
                // set output arguments.
                outputArguments.Add(new Variant(result.SecurityGroupFolderNodeId));
            }

            // return result.
            return new CallMethodResult
            {
                StatusCode = result.StatusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }

        // RemoveSecurityGroup.
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_RemoveSecurityGroup)
        {
            // invokes the RemoveSecurityGroup method.
            var statusCode = await methods.RemoveSecurityGroupAsync(
                context,
                this,
                inputArguments[0].ToNodeId(),
                context.CancellationToken).ConfigureAwait(false);

            // return result.
            return new CallMethodResult
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }

        // RemoveSecurityGroupFolder.
        if (methodHandle.MethodDeclarationId == MethodIds.SecurityGroupFolderType_RemoveSecurityGroupFolder)
        {
            // invokes the RemoveSecurityGroupFolder method.
            var statusCode = await methods.RemoveSecurityGroupFolderAsync(
                context,
                this,
                inputArguments[0].ToNodeId(),
                context.CancellationToken).ConfigureAwait(false);

            // return result.
            return new CallMethodResult
            {
                StatusCode = statusCode,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }

        // method declaration id not found.
        return new CallMethodResult{ StatusCode = StatusCodes.BadMethodInvalid, InputArgumentResults = inputArgumentResults, OutputArguments = outputArguments };
    }
                
        /// <summary>
        /// Gets or sets the methods.
        /// </summary>
        public ISecurityGroupFolderAsyncMethods SecurityGroupFolderAsyncMethods { get; set; }
    #endregion

    #region SecurityGroupFolderModel Methods definitions
    /// <summary>
    /// The result of the AddSecurityGroup method.
    /// </summary>

    public struct AddSecurityGroupAsyncResult {
        /// <summary>
        /// The result of the call.
        /// </summary>
        public StatusCode StatusCode;

        /// <summary>
        /// The securityGroupId parameter.
        /// </summary>
        public string SecurityGroupId;

        /// <summary>
        /// The securityGroupNodeId parameter.
        /// </summary>
        public NodeId SecurityGroupNodeId;
    }

    /// <summary>
    /// The result of the AddSecurityGroupFolder method.
    /// </summary>

    public struct AddSecurityGroupFolderAsyncResult {
        /// <summary>
        /// The result of the call.
        /// </summary>
        public StatusCode StatusCode;

        /// <summary>
        /// The securityGroupFolderNodeId parameter.
        /// </summary>
        public NodeId SecurityGroupFolderNodeId;
    }
    #endregion
}
#endregion
}
