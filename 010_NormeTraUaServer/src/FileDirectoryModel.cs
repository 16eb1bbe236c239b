using System;
using System.Collections.Generic;
using System.IO;
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <summary>
    /// The event arguments specific to the CreateDirectoryRequest event.
    /// </summary>
    public class CreateDirectoryRequestEventArgs : EventArgs
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the specified parameters.
        /// </summary>
        public CreateDirectoryRequestEventArgs(RequestContext context, FileDirectoryModel parent, string newName)
        {
            Context = context;
            Parent = parent;
            NewName = newName;
        }

        /// <summary>
        /// Gets the Context.
        /// </summary>
        /// <value>The context.</value>
        public RequestContext Context { get; private set; }

        /// <summary>
        /// Gets the Parent.
        /// </summary>
        /// <value>The parent folder.</value>
        public FileDirectoryModel Parent { get; private set; }

        /// <summary>
        /// Gets the Folder new Name.
        /// </summary>
        /// <value>The new folder name.</value>
        public string NewName { get; private set; }

        /// <summary>
        /// Gets or sets the Result status code.
        /// </summary>
        /// <value>The result status code.</value>
        public StatusCode StatusCode { get; set; }

        /// <summary>
        /// Gets or sets the NewNodeId for created directory.
        /// </summary>
        /// <value>The NewNodeId for created directory.</value>
        public NodeId NewNodeId { get; set; }

        #endregion
    }

    /// <summary>
    /// The event arguments specific to the CreateFileRequest event.
    /// </summary>
    public class CreateFileRequestEventArgs : System.EventArgs
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the specified parameters.
        /// </summary>
        public CreateFileRequestEventArgs(RequestContext context, FileDirectoryModel parent, string newName, bool openFile)
        {
            Context = context;
            Parent = parent;
            NewName = newName;
            OpenFile = openFile;
        }

        /// <summary>
        /// Gets the Context.
        /// </summary>
        /// <value>The context.</value>
        public RequestContext Context { get; private set; }

        /// <summary>
        /// Gets the Parent.
        /// </summary>
        /// <value>The parent folder.</value>
        public FileDirectoryModel Parent { get; private set; }

        /// <summary>
        /// Gets the File new Name.
        /// </summary>
        /// <value>The new file name.</value>
        public string NewName { get; private set; }

        /// <summary>
        /// Gets the OpenFile.
        /// </summary>
        /// <value>The OpenFile flag.</value>
        public bool OpenFile { get; private set; }

        /// <summary>
        /// Gets or sets the Result status code.
        /// </summary>
        /// <value>The result status code.</value>
        public StatusCode StatusCode { get; set; }

        /// <summary>
        /// Gets or sets the NewNodeId for created file.
        /// </summary>
        /// <value>The NewNodeId for created file.</value>
        public NodeId NewNodeId { get; set; }

        /// <summary>
        /// Gets or sets the file handle for opened file.
        /// </summary>
        /// <value>The the file handle for opened file.</value>
        public uint FileHandle { get; set; }

        #endregion
    }

    /// <summary>
    /// The event arguments specific to the DeleteFileRequest event.
    /// </summary>
    public class DeleteFileRequestEventArgs : System.EventArgs
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the specified parameters.
        /// </summary>
        public DeleteFileRequestEventArgs(RequestContext context, FileDirectoryModel parent, NodeId fileToDelete)
        {
            Context = context;
            Parent = parent;
            FileToDelete = fileToDelete;
        }

        /// <summary>
        /// Gets the Context.
        /// </summary>
        /// <value>The context.</value>
        public RequestContext Context { get; private set; }

        /// <summary>
        /// Gets the Parent.
        /// </summary>
        /// <value>The parent folder.</value>
        public FileDirectoryModel Parent { get; private set; }

        /// <summary>
        /// Gets the NodeId of the file that should be deleted.
        /// </summary>
        /// <value>The NodeId of the file that should be deleted.</value>
        public NodeId FileToDelete { get; private set; }

        /// <summary>
        /// Gets or sets the Result status code.
        /// </summary>
        /// <value>The result status code.</value>
        public StatusCode StatusCode { get; set; }

        #endregion
    }

    /// <summary>
    /// The event arguments specific to the MoveFileRequest event.
    /// </summary>
    public class MoveFileRequestEventArgs : System.EventArgs
    {
        #region Constructors

        /// <summary>
        /// Initializes the instance with the specified parameters.
        /// </summary>
        public MoveFileRequestEventArgs(RequestContext context, FileDirectoryModel parent, NodeId fileToMove, NodeId targetDirectory, string newName, bool makeCopy)
        {
            Context = context;
            Parent = parent;
            FileToMove = fileToMove;
            TargetDirectory = targetDirectory;
            NewName = newName;
            MakeCopy = makeCopy;
        }

        /// <summary>
        /// Gets the Context.
        /// </summary>
        /// <value>The context.</value>
        public RequestContext Context { get; private set; }

        /// <summary>
        /// Gets the Parent.
        /// </summary>
        /// <value>The parent folder.</value>
        public FileDirectoryModel Parent { get; private set; }

        /// <summary>
        /// Gets the NodeId of the file that should be moved or copied.
        /// </summary>
        public NodeId FileToMove { get; private set; }

        /// <summary>
        /// Gets the NodeId of the target directory.
        /// </summary>
        public NodeId TargetDirectory { get; private set; }

        /// <summary>
        /// Gets the new name.
        /// </summary>
        public string NewName { get; private set; }

        /// <summary>
        /// Indicates if the file should be copied.
        /// </summary>
        public bool MakeCopy { get; private set; }

        /// <summary>
        /// Gets or sets the Result status code.
        /// </summary>
        /// <value>The result status code.</value>
        public StatusCode StatusCode { get; set; }

        /// <summary>
        /// Gets or sets the new node id (only applies to a copy).
        /// </summary>
        public NodeId NewNodeId { get; set; }

        #endregion
    }
}

namespace NormeTra.UaServer
{
    #region FileDirectoryModel Class
    #if (!OPCUA_EXCLUDE_FileDirectoryModel)
    /// <summary>
    /// Stores an instance of the FileDirectoryType ObjectType.
    /// </summary>
    [UaTypeDefinition(NodeId = ObjectTypes.FileDirectoryType, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class FileDirectoryModel : FolderModel, IFileDirectoryMethods, IDisposable, IMethodDispatcher
    {
        #region Public Methods

        /// <summary>
        /// Releases all resources used by this object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases any unmanaged and optionally managed resources used by this object.
        /// </summary>
        /// <param name="disposing">if set to <c>true</c> then all resources are released; otherwise just unmanaged resources.</param>
        protected virtual void Dispose(bool disposing)
        {
        }
        #endregion

        #region Public Properties

        /// <summary>
        /// The NodeId for the folder.
        /// </summary>
        /// <value>The node id.</value>
        public NodeId NodeId { get; set; }

        /// <summary>
        /// Gets or sets the Directory on disk.
        /// </summary>
        /// <value>The path to the directory on disk.</value>
        public DirectoryInfo DirectoryOnDisk { get; set; }

        /// <summary>
        /// Event fired when a CreateDirectory request made.
        /// </summary>
        public event EventHandler<CreateDirectoryRequestEventArgs> CreateDirectoryRequest;

        /// <summary>
        /// Event fired when a CreateFile request made.
        /// </summary>
        public event EventHandler<CreateFileRequestEventArgs> CreateFileRequest;

        /// <summary>
        /// Event fired when a Delete request made.
        /// </summary>
        public event EventHandler<DeleteFileRequestEventArgs> DeleteFileRequest;

        /// <summary>
        /// Event fired when a MoveOrCopy request made.
        /// </summary>
        public event EventHandler<MoveFileRequestEventArgs> MoveFileRequest;
        #endregion

        #region IFileDirectoryMethods Members

        /// <remarks />
        public NormeTra.UaBase.StatusCode CreateDirectory(NormeTra.UaServer.RequestContext context, FileDirectoryModel model, string DirectoryName, out NodeId DirectoryNodeId)
        {
            DirectoryNodeId = null;

            if (String.IsNullOrEmpty(DirectoryName) || (DirectoryName != DirectoryName.Trim()) || DirectoryName.IndexOfAny(Path.GetInvalidFileNameChars()) != -1)
            {
                throw new MethodCallArgumentException("DirectoryName", "A valid directory name must not be provided.");
            }

            // notify any event handlers.
            var args = new CreateDirectoryRequestEventArgs(context, model, DirectoryName);
            var handler = CreateDirectoryRequest;

            if (handler != null)
            {
                try
                {
                    handler.Invoke(this, args);
                }
                catch (Exception e)
                {
                    return new NormeTra.UaBase.StatusCode(e, StatusCodes.BadUnexpectedError, "Unexpected error raising CreateDirectoryRequest event.");
                }

                if (args.StatusCode.IsBad())
                {
                    return args.StatusCode;
                }
            }
            
            DirectoryNodeId = args.NewNodeId;
            return NormeTra.UaBase.StatusCode.Good;
        }

        /// <remarks />
        public NormeTra.UaBase.StatusCode CreateFile(NormeTra.UaServer.RequestContext context, FileDirectoryModel model, string FileName, bool RequestFileOpen, out NodeId FileNodeId, out uint FileHandle)
        {
            FileNodeId = null;
            FileHandle = 0;

            if (String.IsNullOrEmpty(FileName) || (FileName != FileName.Trim()) || FileName.IndexOfAny(Path.GetInvalidFileNameChars()) != -1)
            {
                throw new MethodCallArgumentException("FileName", "A valid file name must not be provided.");
            }

            // notify any event handlers.
            var args = new CreateFileRequestEventArgs(context, model, FileName, RequestFileOpen);
            var handler = CreateFileRequest;

            if (handler != null)
            {
                try
                {
                    handler.Invoke(this, args);
                }
                catch (Exception e)
                {
                    return new NormeTra.UaBase.StatusCode(e, StatusCodes.BadUnexpectedError, "Unexpected error raising CreateFileRequest event.");
                }

                if (args.StatusCode.IsBad())
                {
                    return args.StatusCode;
                }
            }

            FileNodeId = args.NewNodeId;
            FileHandle = args.FileHandle;

            return NormeTra.UaBase.StatusCode.Good;
        }

        /// <remarks />
        public NormeTra.UaBase.StatusCode Delete(NormeTra.UaServer.RequestContext context, FileDirectoryModel model, NodeId ObjectToDelete)
        {
            if (NodeId.IsNull(ObjectToDelete))
            {
                throw new MethodCallArgumentException("ObjectToDelete", "A valid file node id must not be provided.");
            }

            // notify any event handlers.
            var args = new DeleteFileRequestEventArgs(context, model, ObjectToDelete);
            var handler = DeleteFileRequest;

            if (handler != null)
            {
                try
                {
                    handler.Invoke(this, args);
                }
                catch (Exception e)
                {
                    return new NormeTra.UaBase.StatusCode(e, StatusCodes.BadUnexpectedError, "Unexpected error raising DeleteFileRequest event.");
                }

                if (args.StatusCode.IsBad())
                {
                    return args.StatusCode;
                }
            }

            return NormeTra.UaBase.StatusCode.Good;
        }

        /// <remarks />
        public NormeTra.UaBase.StatusCode DeleteFileSystemObject(NormeTra.UaServer.RequestContext context, FileDirectoryModel model, NodeId objectToDelete)
        {
            return Delete(context, model, objectToDelete);
        }

        /// <remarks />
        public NormeTra.UaBase.StatusCode MoveOrCopy(NormeTra.UaServer.RequestContext context, FileDirectoryModel model, NodeId ObjectToMoveOrCopy, NodeId TargetDirectory, bool CreateCopy, string NewName, out NodeId NewNodeId)
        {
            NewNodeId = null;

            if (NodeId.IsNull(ObjectToMoveOrCopy))
            {
                throw new MethodCallArgumentException("ObjectToMoveOrCopy", "A valid file node id must not be provided.");
            }

            // notify any event handlers.
            MoveFileRequestEventArgs args = new MoveFileRequestEventArgs(context, model, ObjectToMoveOrCopy, TargetDirectory, NewName, CreateCopy);
            EventHandler<MoveFileRequestEventArgs> handler = MoveFileRequest;

            if (handler != null)
            {
                try
                {
                    handler.Invoke(this, args);
                }
                catch (Exception e)
                {
                    return new NormeTra.UaBase.StatusCode(e, StatusCodes.BadUnexpectedError, "Unexpected error raising MoveFileRequest event.");
                }

                if (args.StatusCode.IsBad())
                {
                    return args.StatusCode;
                }
            }

            NewNodeId = args.NewNodeId;

            return NormeTra.UaBase.StatusCode.Good;
        }
        #endregion

        #region Protected Members

        /// <summary>
        /// Used to synchronize access to the file.
        /// </summary>
        protected object Lock = new object();
        #endregion

        /// <summary>
        /// Initializes the instance.
        /// </summary>
        public FileDirectoryModel() : this(null, null)
        {
        }

        /// <summary>
        /// Initializes the instance with a template.
        /// </summary>
        /// <param name="template">Default values for the node.</param>
        /// <param name="dummy"></param>
        public FileDirectoryModel(FileDirectoryModel template, NormeTra.UaBase.DummyArgument dummy = null) : base(template)
        {
        }
    
        #region IMethodDispatcher Implementation

        /// <summary>
        /// Returns to the method dispatcher to use for method calls to this object.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="objectId">The method declaration NodeId.</param>
        /// <param name="methodId">The method NodeId.</param>
        /// <returns>
        /// The method dispatcher. Null if no method found.
        /// </returns>
        public virtual NormeTra.UaServer.CallMethodEventHandler GetMethodDispatcher(NormeTra.UaServer.RequestContext context, NodeId objectId, NodeId methodId)
        {
            return new NormeTra.UaServer.CallMethodEventHandler(this.DispatchMethod);
        }

        /// <summary>
        /// Returns to the asynchronous method dispatcher to use for method calls to this object.
        /// </summary>
        /// <param name="context">The context for the request.</param>
        /// <param name="objectId">The method declaration NodeId.</param>
        /// <param name="methodId">The method NodeId.</param>
        /// <returns>
        /// The asynchronous method dispatcher. Null if no method found.
        /// </returns>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(NormeTra.UaServer.RequestContext context, NodeId objectId, NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Calls a synchronous method defined by the object.
        /// </summary>
        /// <remarks>
        /// The attributes needed to process the method call were validated by the caller. The outputs passed back in the 
        /// arrays still need to be validated by the caller before being returned to the client. Any sanity checks on the
        /// correctness of the inputs must be performed by the method.
        /// </remarks>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The results for the input arguments .</param>
        /// <param name="outputArguments">The output arguments.</param>
        /// <returns>Any error.</returns>
        public virtual NormeTra.UaBase.StatusCode DispatchMethod(
            NormeTra.UaServer.RequestContext context,
            NormeTra.UaServer.MethodHandle methodHandle,
            IList<NormeTra.UaBase.Variant> inputArguments,
            List<NormeTra.UaBase.StatusCode> inputArgumentResults,
            List<NormeTra.UaBase.Variant> outputArguments)
        {
            IFileDirectoryMethods methods = FileDirectoryMethods ?? this;
            
            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_CreateDirectory)
            {
                NodeId DirectoryNodeId;
                StatusCode error = methods.CreateDirectory(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    out DirectoryNodeId);
                if (error.IsGood())
                {
                    outputArguments[0] = new Variant(DirectoryNodeId);
                }
                return error;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_CreateFile)
            {
                NodeId FileNodeId;
                UInt32 FileHandle;
                StatusCode error = methods.CreateFile(
                    context,
                    this,
                    (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(),
                    inputArguments[1].ToBoolean(),
                    out FileNodeId,
                    out FileHandle);
                if (error.IsGood())
                {
                    outputArguments[0] = new Variant(FileNodeId);
                    outputArguments[1] = new Variant(FileHandle);
                }
                return error;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_DeleteFileSystemObject)
            {
                StatusCode error = methods.DeleteFileSystemObject(
                    context,
                    this,
                    inputArguments[0].ToNodeId());
                error.IsGood();
                return error;
            }
            if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_MoveOrCopy)
            {
                NodeId NewNodeId;
                StatusCode error = methods.MoveOrCopy(
                    context,
                    this,
                    inputArguments[0].ToNodeId(),
                    inputArguments[1].ToNodeId(),
                    inputArguments[2].ToBoolean(),
                    (inputArguments[3].IsNull) ? null : inputArguments[3].ToString(),
                    out NewNodeId);
                if (error.IsGood())
                {
                    outputArguments[0] = new Variant(NewNodeId);
                }
                return error;
            }
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the method node manager to use for synchronous method calls.
        /// </summary>
        /// <value>The method node manager to use for synchronous method calls.</value>
        public IFileDirectoryMethods FileDirectoryMethods { get; set; }

        /// <summary>
        /// Gets or sets the method node manager to use for asynchronous method calls.
        /// </summary>
        /// <value>The method node manager to use for asynchronous method calls.</value>
        public IFileDirectoryAsyncMethods FileDirectoryAsyncMethods { get; set; }

        /// <summary>
        /// Calls an asynchronous method defined by the object.
        /// </summary>
        /// <remarks>
        /// The attributes needed to process the method call were validated by the caller. The outputs passed back in the 
        /// arrays still need to be validated by the caller before being returned to the client. Any sanity checks on the
        /// correctness of the inputs must be performed by the method.
        /// </remarks>
        /// <param name="context">The context for the request.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <returns>The results of the method call.</returns>
        public virtual async System.Threading.Tasks.Task<NormeTra.UaBase.CallMethodResult> DispatchMethodAsync(NormeTra.UaServer.RequestContext context, NormeTra.UaServer.MethodHandle methodHandle, IList<NormeTra.UaBase.Variant> inputArguments)
        {
            IFileDirectoryAsyncMethods methods = FileDirectoryAsyncMethods ?? this as IFileDirectoryAsyncMethods;

            StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
            VariantCollection outputArguments = new VariantCollection();

            StatusCode error;

            if (methods == null)
            {
                error = StatusCodes.BadNotImplemented;
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_CreateDirectory)
            {
                CreateDirectoryAsyncResult result = await methods.CreateDirectoryAsync(context, this, (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(), context.CancellationToken).ConfigureAwait(false);
                error = result.StatusCode;
                if (error.IsGood())
                {
                    outputArguments.Add(new Variant(result.DirectoryNodeId));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_CreateFile)
            {
                CreateFileAsyncResult result = await methods.CreateFileAsync(context, this, (inputArguments[0].IsNull) ? null : inputArguments[0].ToString(), inputArguments[1].ToBoolean(), context.CancellationToken).ConfigureAwait(false);
                error = result.StatusCode;
                if (error.IsGood())
                {
                    outputArguments.Add(new Variant(result.FileNodeId));
                    outputArguments.Add(new Variant(result.FileHandle));
                }
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_DeleteFileSystemObject)
            {
                error = await methods.DeleteFileSystemObjectAsync(context, this, inputArguments[0].ToNodeId(), context.CancellationToken).ConfigureAwait(false);
            }
            else if (methodHandle.MethodDeclarationId == MethodIds.FileDirectoryType_MoveOrCopy)
            {
                MoveOrCopyAsyncResult result = await methods.MoveOrCopyAsync(context, this, inputArguments[0].ToNodeId(), inputArguments[1].ToNodeId(), inputArguments[2].ToBoolean(), (inputArguments[3].IsNull) ? null : inputArguments[3].ToString(), context.CancellationToken).ConfigureAwait(false);
                error = result.StatusCode;
                if (error.IsGood())
                {
                    outputArguments.Add(new Variant(result.NewNodeId));
                }
            }
            else
            {
                error = StatusCodes.BadMethodInvalid;
            }

            return new CallMethodResult() { 
                StatusCode = error, 
                InputArgumentResults = inputArgumentResults, 
                OutputArguments = outputArguments 
            };
        }

        /// <summary>
        /// Stores the result of an asynchronous CreateDirectory call.
        /// </summary>
        public struct CreateDirectoryAsyncResult
        {
            /// <summary>
            /// The status code.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The node id for the new directory.
            /// </summary>
            public NodeId DirectoryNodeId;
        }

        /// <summary>
        /// Stores the result of an asynchronous CreateFile call.
        /// </summary>
        public struct CreateFileAsyncResult
        {
            /// <summary>
            /// The status code.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The node id for the new file.
            /// </summary>
            public NodeId FileNodeId;

            /// <summary>
            /// The handle for the new file.
            /// </summary>
            public uint FileHandle;
        }

        /// <summary>
        /// Stores the result of an asynchronous MoveOrCopy call.
        /// </summary>
        public struct MoveOrCopyAsyncResult
        {
            /// <summary>
            /// The status code.
            /// </summary>
            public StatusCode StatusCode;

            /// <summary>
            /// The node id for the new file.
            /// </summary>
            public NodeId NewNodeId;
        }
        #endregion
    }
    #endif
    #endregion
}
