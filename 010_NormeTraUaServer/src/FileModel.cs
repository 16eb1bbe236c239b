using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Xml.Serialization;
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    /// <remarks/>
    [UaTypeDefinition(NodeId = 11575, NamespaceUri = Namespaces.OpcUa)]
    public class FileModel : BaseObjectModel, IFileMethods, IDisposable, IMethodDispatcher
    {
        #region IDisposable Members

        /// <summary>
        /// Frees any unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // Passing true releases the open streams; no finalizer work is left to run afterwards.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// An overrideable version of the Dispose.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // After the first call m_handles is null, so repeated Dispose calls do nothing.
            if (disposing && m_handles != null)
            {
                // close all streams.
                Dictionary<uint, OpenFileHandle>.ValueCollection handles = m_handles.Values;
                // The table is detached before the streams are disposed, so a later FindHandle
                // reports an invalid handle instead of returning a disposed stream. The value
                // collection is a view over the dictionary, so the loop below still sees every
                // handle.
                m_handles = null;

                foreach (var handle in handles)
                {
                    if (handle.Stream != null)
                    {
                        handle.Stream.Dispose();
                    }
                }
            }
        }
        #endregion

        #region public event OpenRequested and CloseRequested
        /// <summary>
        /// A delegate which is signaled when a file is opened.
        /// </summary>
        public event EventHandler<OpenFileEventArgs> OpenRequested;

        /// <summary>
        /// A delegate which is signaled when a file is closed.
        /// </summary>
        public event EventHandler<CloseFileEventArgs> CloseRequested;
        #endregion

        #region public FileOnDisk, MaxFileSize, NodeAccessInfo and RolePermissions property
        /// <summary>
        /// The file to serve.
        /// </summary>
        public FileInfo FileOnDisk { get; set; }

        /// <summary>
        /// The maximum size of the file which may be read or written.
        /// </summary>
        public int MaxFileSize { get; set; }

        /// <summary>
        /// The node access info.
        /// </summary>
        public INodeAccessInfo NodeAccessInfo { get; set; }

        /// <summary>
        /// The role permissions.
        /// </summary>
        public IRolePermissions RolePermissions { get; set; }

        /// <summary>
        /// Restricts access to the model based on the encoding mask and security modes specified.
        /// </summary>
        /// <remarks>
        /// If specified it can apply to the entire model or a single operation.
        /// </remarks>
        public AccessRestrictionType? AccessRestriction { get; set; }
        #endregion

        #region public virtual methodhandlers
        /// <summary>
        /// Opens a file of the specified mode.
        /// </summary>
        public virtual StatusCode Open(RequestContext context, FileModel model, byte mode, out uint fileHandle)
        {
            // Every failure path returns handle 0.
            fileHandle = 0;

            // All handle state is guarded by Lock. Expired sessions are swept first, so handles
            // they left behind do not block this open.
            lock (Lock)
            {
                // clean up sessions that have disappeared.
                CleanupExpiredHandles();

                // check if the file is locked.
                if (m_activeWriteHandle != null)
                {
                    // While a writer holds the file, a pure Read request gets BadNotReadable and
                    // every other mode gets BadInvalidState. The mode is compared as an exact
                    // value, so Read combined with other bits falls through to BadInvalidState.
                    if (mode == (uint)FileAccessModes.Read)
                    {
                        return StatusCodes.BadNotReadable;
                    }

                    return StatusCodes.BadInvalidState;
                }

                // a write request is not allowed while other handles are open.
                if (m_handles != null)
                {
                    // Readers may share the file, but any mode other than pure Read needs zero
                    // open handles. Together with m_activeWriteHandle this allows either one
                    // writer or any number of readers.
                    if (mode != (uint)FileAccessModes.Read && m_handles.Count > 0)
                    {
                        return StatusCodes.BadInvalidState;
                    }
                }

                // check the access rights.
                if ((mode & (uint)FileAccessModes.Write) != 0)
                {
                    // Only the Write bit is checked against Writable and UserWritable here. Erase
                    // and Append are covered by the permission check further down.
                    if (!Writable || !UserWritable)
                    {
                        return StatusCodes.BadNotWritable;
                    }
                }

                if (AccessRestriction != null)
                {
                    // A restriction that the request's security settings do not satisfy is
                    // reported as BadSecurityModeInsufficient, not as an access denial.
                    if (!context.EvaluateAccessRestriction((AccessRestrictionType)AccessRestriction))
                    {
                        return StatusCodes.BadSecurityModeInsufficient;
                    }
                }
                
                if ((mode & (uint)FileAccessModes.Read) != 0)
                {
                    // Permission checks run only after the locking and writability checks, so a
                    // locked file reports its state before any permission failure.
                    if (!HasAccess(context, UserAccessMask.Read))
                    {
                        return StatusCodes.BadUserAccessDenied;
                    }
                }

                // Erase and Append need write permission just as Write does.
                if ((mode & (uint)(FileAccessModes.Write | FileAccessModes.Erase | FileAccessModes.Append)) != 0)
                {
                    if (!HasAccess(context, UserAccessMask.Write))
                    {
                        return StatusCodes.BadUserAccessDenied;
                    }
                }

                // create an handle.
                OpenFileHandle handle = new OpenFileHandle {
                    Mode = (FileAccessModes)mode,
                    Session = context.Session };

                // open a file on an event.
                Stream stream = null;

                // The delegate is copied so a handler that unsubscribes between the null check and
                // the call cannot cause a null reference.
                EventHandler<OpenFileEventArgs> Handler = OpenRequested;

                if (Handler != null)
                {
                    OpenFileEventArgs args = new OpenFileEventArgs(context, (FileAccessModes)mode, FileOnDisk);

                    // The handler runs inside the lock. It may supply a stream, refuse with a bad
                    // status, or leave Stream null to fall back to OpenStream.
                    Handler(this, args);

                    // extract the new stream if the application provided one.
                    if (args.StatusCode.IsBad())
                    {
                        return args.StatusCode;
                    }

                    // A stream supplied by the handler is used as is. OpenStream is skipped, so
                    // Size is not refreshed on this open.
                    stream = args.Stream;
                }
                
                // open a file on disk.
                if (stream == null)
                {
                    // A bad result here returns before SaveHandle, so no handle is registered and
                    // no write lock is taken.
                    StatusCode result = OpenStream(handle);

                    if (result.IsBad())
                    {
                        return result;
                    }
                }
                else
                {
                    // The handle's number is assigned inside SaveHandle, so fileHandle must be
                    // read only after that call.
                    handle.Stream = stream;
                }

                // save the handle.
                SaveHandle(handle);

                // return the result.
                fileHandle = handle.FileHandle;
            }

            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Closes the file.
        /// </summary>
        public virtual StatusCode Close(RequestContext context, FileModel model, uint fileHandle)
        {
            lock (Lock)
            {
                // find the handle.
                OpenFileHandle handle = FindHandle(context, fileHandle);

                // get the underlying stream.
                bool doNotClose = false;

                // The delegate is copied so a handler that unsubscribes mid-call cannot cause a
                // null reference.
                EventHandler<CloseFileEventArgs> Handler = CloseRequested;

                if (Handler != null)
                {
                    CloseFileEventArgs args = new CloseFileEventArgs(context, handle.Stream);
                    Handler(this, args);

                    // extract new stream.
                    if (args.StatusCode.IsBad())
                    {
                        // A bad status from the handler leaves the handle registered and its
                        // stream open.
                        return args.StatusCode;
                    }

                    doNotClose = args.DoNotCloseStream;
                }

                // Clearing Stream makes CloseHandle skip closing it, so ownership of the stream
                // passes to the handler.
                if (doNotClose)
                {
                    handle.Stream = null;
                }

                // close the file and release handle.
                CloseHandle(handle);
            }

            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Reads the specified number of bytes from the file.
        /// </summary>
        public virtual StatusCode Read(RequestContext context, FileModel model, uint fileHandle, int length, out byte[] data)
        {
            data = null;

            lock (Lock)
            {
                // find the handle.
                OpenFileHandle handle = FindHandle(context, fileHandle);

                // verify access.
                if ((handle.Mode & FileAccessModes.Read) == 0)
                {
                    return new StatusCode(StatusCodes.BadInvalidState, "The file was not opened for reading.");
                }

                // check size limit.
                if (MaxFileSize != 0 && length > MaxFileSize)
                {
                    length = MaxFileSize;
                }

                // check for empty request.
                if (length <= 0)
                {
                    // A zero or negative client length yields an empty array with Good.
                    data = new byte[0];
                    return StatusCodes.Good;
                }

                // never allocate more than the stream can still return.
                if (handle.Stream.CanSeek)
                {
                    // Max guards against a position past the end, such as after a seek beyond the
                    // length of a memory stream. Example: Length 100, Position 90, request 50 → 10
                    // bytes allocated.
                    long remaining = Math.Max(0L, handle.Stream.Length - handle.Stream.Position);

                    if (length > remaining)
                    {
                        length = (int)remaining;
                    }
                }

                data = new byte[length];

                // At or beyond the end of the stream the client receives an empty array, which
                // signals end of file.
                if (length == 0)
                {
                    return StatusCodes.Good;
                }

                // read from the stream.
                int bytesRead = handle.Stream.Read(data, 0, length);

                // truncate if at end of stream.
                if (bytesRead < length)
                {
                    // The result is trimmed so the returned length always equals the bytes
                    // actually read.
                    byte[] buffer = new byte[bytesRead];

                    if (bytesRead > 0)
                    {
                        Buffer.BlockCopy(data, 0, buffer, 0, bytesRead);
                    }

                    data = buffer;
                }
            }

            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Writes the specified number of bytes to the file.
        /// </summary>
        public virtual StatusCode Write(RequestContext context, FileModel model, uint FileHandle, byte[] Data)
        {
            lock (Lock)
            {
                // find the handle.
                OpenFileHandle handle = FindHandle(context, FileHandle);

                // verify access.
                if ((handle.Mode & FileAccessModes.Write) == 0)
                {
                    // Read-only handles are refused here before any size check.
                    return new StatusCode(StatusCodes.BadInvalidState, "The file was not opened for writing.");
                }

                // check size.
                if (Data != null && Data.Length > 0)
                {
                    // A null or empty Data is a successful no-op.
                    int length = Data.Length;

                    if (MaxFileSize != 0)
                    {
                        // The limit applies to the chunk itself and, for a disk file, to the
                        // position after writing. Example: MaxFileSize 1000, Position 900, 200
                        // bytes → 1100, rejected. The sum is computed as a long, so it cannot
                        // overflow int.
                        if (length > MaxFileSize || (FileOnDisk != null && length + handle.Stream.Position > MaxFileSize))
                        {
                            // This limit violation throws rather than returning a status code.
                            throw new MethodCallArgumentException("Data", $"Write failed because the resulting size of the file would exceed the {MaxFileSize} byte limits set by the server.");
                        }
                    }

                    // write to the stream.
                    handle.Stream.Write(Data, 0, Data.Length);
                    // Each write is flushed so the disk reflects it at once. Size is only
                    // recomputed when the handle closes.
                    handle.Stream.Flush();
                }
            }

            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Seek to the specified position in the file.
        /// </summary>
        public virtual StatusCode SetPosition(RequestContext context, FileModel model, uint fileHandle, ulong position)
        {
            lock (Lock)
            {
                // find the handle.
                OpenFileHandle handle = FindHandle(context, fileHandle);
                
                // seek to the requested position.
                if (FileOnDisk != null)
                {
                    // FileInfo caches its length, so without Refresh, writes made through open
                    // streams would not be seen.
                    FileOnDisk.Refresh();

                    // A position at or past the end moves to the end of the file. Example: Length
                    // 500, requested 800 → position 500.
                    if (position >= (ulong)FileOnDisk.Length)
                    {
                        handle.Stream.Seek(0, SeekOrigin.End);
                        return StatusCodes.Good;
                    }
                }
                else
                {
                    if (MaxFileSize != 0)
                    {
                        if (position > (ulong)MaxFileSize)
                        {
                            // For a memory-backed file with a limit, the position is clamped to
                            // MaxFileSize. It may still lie past the data, in which case Read
                            // returns an empty array.
                            position = (ulong)MaxFileSize;
                        }
                    }
                }

                handle.Stream.Seek((long)position, SeekOrigin.Begin);
            }

            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Gets the current write position.
        /// </summary>
        public virtual StatusCode GetPosition(RequestContext context, FileModel model, uint fileHandle, out ulong position)
        {
            // Position stays 0 if FindHandle throws.
            position = 0;

            lock (Lock)
            {
                // find the handle.
                OpenFileHandle handle = FindHandle(context, fileHandle);

                // return the current position.
                 position = (ulong)handle.Stream.Position;
            }

            // all done.
            return StatusCodes.Good;
        }
        #endregion

        #region Protected Members
        /// <summary>
        /// Checks access rights for the current user.
        /// </summary>
        protected virtual bool HasAccess(RequestContext context, UserAccessMask accessMasks)
        {
            // always OK for the default server context 
            // server itself, CertificateManager during private key change, etc. 
            if (context.IsDefaultServerContext || context.UserIdentity.IsAdministrator)
            {
                // The default server context and administrators skip every other check.
                return true;
            }

            // When RolePermissions is set it decides alone, and NodeAccessInfo is never consulted.
            if (RolePermissions != null)
            {
                return RolePermissions.HasAccess(context.RoleIds, accessMasks);
            }

            if (NodeAccessInfo != null)
            {
                // UserAccessMask bits are translated into the matching PermissionType bits.
                PermissionType permissionTypes = 0;

                if ((accessMasks & UserAccessMask.Read) != 0)
                {
                    permissionTypes |= PermissionType.Read;
                }

                if ((accessMasks & UserAccessMask.Write) != 0)
                {
                    permissionTypes |= PermissionType.Write;
                }

                return NodeAccessInfo.HasAccess(permissionTypes, context.ScopeIds, context.SecurityMode);
            }
                             
            // With neither permission source configured, access is granted.
            return true;
        }        

        /// <summary>
        /// Gets or sets the next file handle ot uses when a file is opened.
        /// </summary>
        protected uint NextFileHandle { get; set; }

        /// <summary>
        /// Closes any active when a session expires.
        /// </summary>
        protected void CleanupExpiredHandles()
        {
            if (m_handles != null)
            {
                // Handles are collected first, because removing entries while enumerating Values
                // would throw InvalidOperationException.
                List<OpenFileHandle> closedHandles = null;

                foreach (OpenFileHandle handle in m_handles.Values)
                {
                    // Handles whose session has expired or closed are released.
                    if (handle.Session.CheckIfExpired(0) || handle.Session.IsClosed)
                    {
                        if (closedHandles == null)
                        {
                            closedHandles = new List<OpenFileHandle>();
                        }

                        closedHandles.Add(handle);

                        // A dead writer must release the write lock, or no other client could ever
                        // open the file.
                        if (Object.ReferenceEquals(handle, m_activeWriteHandle))
                        {
                            m_activeWriteHandle = null;
                        }
                    }
                }

                if (closedHandles != null)
                {
                    foreach (OpenFileHandle handle in closedHandles)
                    {
                        handle.Stream.Close();
                        m_handles.Remove(handle.FileHandle);
                    }

                    // OpenCount and Size are refreshed only when something was actually removed.
                    OpenCount = (ushort)m_handles.Count;

                    if (FileOnDisk != null)
                    {
                        FileOnDisk.Refresh();
                        Size = (ulong)FileOnDisk.Length;
                    }
                }
            }
        }

        /// <summary>
        /// Opens the underlying stream.
        /// </summary>
        protected StatusCode OpenStream(OpenFileHandle handle)
        {
            // create a memory for dynamically generated files.
            if (FileOnDisk == null)
            {
                // Without FileOnDisk every open gets its own new, empty MemoryStream. Its content
                // is not shared with other handles and is gone once the handle closes.
                handle.Stream = new MemoryStream();
                return StatusCodes.Good;
            }

            // create a file on disk.
            try
            {
                // Only the exact mode combinations listed below are accepted. Any other
                // combination, such as Erase alone, returns BadInvalidArgument.
                switch (handle.Mode)
                {
                    case FileAccessModes.Read:
                    {
                        // this mode will fail if there are other processes writing to the the stream.
                        // this prevents returning an inconsistent result over multiple reads.
                        handle.Stream = FileOnDisk.Open(FileMode.Open, System.IO.FileAccess.Read, FileShare.Read);
                        break;
                    }

                    case FileAccessModes.Append | FileAccessModes.Write:
                    {
                        // FileMode.Append starts at the current end of the file, and
                        // FileShare.None keeps every other opener out while this handle is open.
                        handle.Stream = FileOnDisk.Open(FileMode.Append, System.IO.FileAccess.Write, FileShare.None);
                        break;
                    }

                    case FileAccessModes.Append | FileAccessModes.Write | FileAccessModes.Read:
                    {
                        handle.Stream = FileOnDisk.Open(FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, FileShare.None);
                        handle.Stream.Seek(0, SeekOrigin.End);
                        break;
                    }

                    case FileAccessModes.Write | FileAccessModes.Erase:
                    case FileAccessModes.Write | FileAccessModes.Erase | FileAccessModes.Read:
                    {
                        // FileMode.Create truncates an existing file to zero, which is what Erase
                        // requests.
                        handle.Stream = FileOnDisk.Open(FileMode.Create, System.IO.FileAccess.ReadWrite, FileShare.None);
                        break;
                    }

                    case FileAccessModes.Write | FileAccessModes.Read:
                    {
                        // OpenOrCreate keeps the existing contents and starts at position 0.
                        handle.Stream = FileOnDisk.Open(FileMode.OpenOrCreate, System.IO.FileAccess.ReadWrite, FileShare.None);
                        break;
                    }

                    case FileAccessModes.Write:
                    {
                        handle.Stream = FileOnDisk.Open(FileMode.OpenOrCreate, System.IO.FileAccess.Write, FileShare.None);
                        break;
                    }

                    default:
                    {
                        return StatusCodes.BadInvalidArgument;
                    }
                }

                // Size is refreshed right after opening, so an erased file reports 0 immediately.
                FileOnDisk.Refresh();
                Size = (ulong)FileOnDisk.Length;
            }
            catch (Exception e)
            {
                // Any exception while opening, such as a missing file in Read mode or a sharing
                // conflict, becomes BadUnexpectedError instead of escaping.
                return new StatusCode(e, StatusCodes.BadUnexpectedError, "Could not open file for {0}.", handle.Mode);
            }
            
            // all done.
            return StatusCodes.Good;
        }

        /// <summary>
        /// Find the specified file handle.
        /// </summary>
        protected OpenFileHandle FindHandle(RequestContext context, uint FileHandle)
        {
            OpenFileHandle handle = null;

            // A handle that was never issued, was already closed, or was issued before Dispose
            // gives the same invalid-handle error.
            if (m_handles != null && m_handles.TryGetValue(FileHandle, out handle))
            {
                // check if it was opened by a different session.
                if (context != null)
                {
                    // A null context or the default server context may use a handle from any
                    // session.
                    if (!context.IsDefaultServerContext && context.SessionId != handle.Session.Id)
                    {
                        throw new StatusException(StatusCodes.BadUserAccessDenied, "The file has been opened by another session.");
                    }
                }

                return handle;
            }

            throw new MethodCallArgumentException("FileHandle", "The file handle is not valid.");
        }

        /// <summary>
        /// Saves the file handle.
        /// </summary>
        protected void SaveHandle(OpenFileHandle handle)
        {
            // create a table of handles.
            if (m_handles == null)
            {
                m_handles = new Dictionary<uint, OpenFileHandle>();
            }

            // assign handles which never wrap.
            handle.FileHandle = ++NextFileHandle;
            // The counter is pre-incremented, so the first handle is 1 and 0 stays free as the
            // failure value of Open.
            m_handles.Add(handle.FileHandle, handle);

            // track write handles separately - only one is allowed at a time.
            if (!handle.IsReadOnly)
            {
                // Any mode other than pure Read becomes the single writer, which blocks further
                // opens until it closes.
                m_activeWriteHandle = handle;
            }

            // updated the open count.
            OpenCount = (ushort)m_handles.Count;
        }

        /// <summary>
        /// Closes the file.
        /// </summary>
        protected void CloseHandle(OpenFileHandle handle)
        {
            // remove handle.
            if (m_handles != null)
            {
                // The handle is removed even when the stream close below throws, and removal is
                // skipped once Dispose has cleared the table.
                m_handles.Remove(handle.FileHandle);
                OpenCount = (ushort)m_handles.Count;
            }

            // clear write lock, only one can be active at a time (because we seek on SetPosition).
            if (Object.ReferenceEquals(handle, m_activeWriteHandle))
            {
                m_activeWriteHandle = null;
            }

            // close the stream.
            handle.Stream?.Close();

            // update the file size.
            if (FileOnDisk != null)
            {
                // Refresh runs after the stream has closed, so Size reflects everything flushed.
                FileOnDisk.Refresh();
                Size = (ulong)FileOnDisk.Length;
            }
        }

        /// <summary>
        /// A structure used to track an open file.
        /// </summary>
        protected class OpenFileHandle
        {
            /// <summary>
            /// The handle used by the client to access the file.
            /// </summary>
            public uint FileHandle;

            /// <summary>
            /// The session that opened the file.
            /// </summary>
            public Session Session;

            /// <summary>
            /// The underlying stream.
            /// </summary>
            public Stream Stream;
            
            /// <summary>
            /// The open mode.
            /// </summary>
            public FileAccessModes Mode;
            
            /// <summary>
            /// Whether the file was opened with read access only.
            /// </summary>
            public bool IsReadOnly
            {
                // Only the exact Read mode counts as read-only. Read combined with any other bit
                // is treated as a writer.
                get { return Mode == FileAccessModes.Read; }
            }
        }

        /// <summary>
        /// The table of open file handles.
        /// </summary>
        private Dictionary<uint, OpenFileHandle> m_handles;

        /// <summary>
        /// The active write handle.
        /// </summary>
        private OpenFileHandle m_activeWriteHandle;
        #endregion

        #region protected fields
#pragma warning disable 1591
        /// <summary>
        /// Lock is protected so subclasses can take the same lock as the handle table.
        /// </summary>
        protected object Lock = new object();
#pragma warning restore 1591
        #endregion

        #region Constructors
        /// <summary>
        /// Initializes the instance with its default attribute values.
        /// </summary>
        public FileModel() : this(null) { }


        /// <summary>
        /// Initializes the instance with the values from a template. If no template is specified it uses default values from the UaServer NodeModel.
        /// </summary>
        public FileModel(FileModel template, DummyArgument dummy = null) : base(template)
        {
            if (template != null)
            {
                // Nullable values are copied only when the template has them, while the value-type
                // properties are always copied.
                if (template.LastModifiedTime != null)
                {
                    LastModifiedTime = template.LastModifiedTime;
                }

                if (template.MaxByteStringLength != null)
                {
                    MaxByteStringLength = template.MaxByteStringLength;
                }

                if (template.MimeType != null)
                {
                    MimeType = (String )template.MimeType.Clone();
                }

                OpenCount = template.OpenCount;

                Size = template.Size;

                UserWritable = template.UserWritable;

                Writable = template.Writable;
            }
        }
        #endregion

        #region public properties
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public DateTime? LastModifiedTime
        {
            get { return m_LastModifiedTime; }
            set { SetField<DateTime?>(ref m_LastModifiedTime, value, "LastModifiedTime"); }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public uint? MaxByteStringLength
        {
            get { return m_MaxByteStringLength; }
            set { SetField<uint?>(ref m_MaxByteStringLength, value, "MaxByteStringLength"); }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public String MimeType
        {
            get { return m_MimeType; }
            set { SetField<String>(ref m_MimeType, value, "MimeType"); }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ushort OpenCount
        {
            get { return m_OpenCount; }
            set { SetField<ushort>(ref m_OpenCount, value, "OpenCount"); }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public ulong Size
        {
            get { return m_Size; }
            set { SetField<ulong>(ref m_Size, value, "Size"); }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public Boolean UserWritable
        {
            get { return m_UserWritable; }
            set { SetField<Boolean>(ref m_UserWritable, value, "UserWritable"); }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public Boolean Writable
        {
            get { return m_Writable; }
            set { SetField<Boolean>(ref m_Writable, value, "Writable"); }
        }
        #endregion

        #region private fields
        private DateTime? m_LastModifiedTime;
        private uint? m_MaxByteStringLength;
        private String m_MimeType;
        private ushort m_OpenCount;
        private ulong m_Size;
        private Boolean m_UserWritable;
        private Boolean m_Writable;
        #endregion
        #region IMethodDispatcher Members

        /// <summary>
        /// Returns the method dispatcher to use to call the method.
        /// </summary>
        public virtual CallMethodEventHandler GetMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return DispatchMethod;
        }

        /// <summary>
        /// Returns the asynchronous method dispatcher to use to call the method.
        /// </summary>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(
            RequestContext context,
            NodeId objectId,
            NodeId methodId)
        {
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Invokes the method and returns its output arguments.
        /// </summary>
        public virtual StatusCode DispatchMethod(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments,
            List<StatusCode> inputArgumentResults,
            List<Variant> outputArguments)
        {
            // call Methods object if it is attached. This is used because Methods may be overriden by parents.
            IFileMethods instance = FileMethods;

            if (instance == null)
            {
            // A FileMethods object, when attached, takes precedence over this instance's own
            // handlers.
            instance = this as IFileMethods;
            }

            if (instance == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileType_Close)
            {
                // Argument order follows the method signature: the file handle comes first, then
                // the length, position or data.
                StatusCode _result_ = instance.Close(context, this, inputArguments[0].ToUInt32());

                return _result_;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileType_GetPosition)
            {
                UInt64  position;

                StatusCode _result_ = instance.GetPosition(context, this, inputArguments[0].ToUInt32(), out position);

                if (_result_.IsGood())
                {
                    // outputArguments must already hold a slot at index 0, because it is assigned,
                    // not appended. Output is written only on a Good result.
                    outputArguments[0] = new Variant(position);
                }
                return _result_;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileType_Open)
            {
                UInt32  fileHandle;

                // The open mode arrives as a byte.
                StatusCode _result_ = instance.Open(context, this, inputArguments[0].ToByte(), out fileHandle);

                if (_result_.IsGood())
                {
                    outputArguments[0] = new Variant(fileHandle);
                }
                return _result_;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileType_Read)
            {
                byte[]  data;

                StatusCode _result_ = instance.Read(context, this, inputArguments[0].ToUInt32(), inputArguments[1].ToInt32(), out data);

                if (_result_.IsGood())
                {
                    outputArguments[0] = new Variant((IEnumerable<byte>)data);
                }
                return _result_;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileType_SetPosition)
            {
                StatusCode _result_ = instance.SetPosition(context, this, inputArguments[0].ToUInt32(), inputArguments[1].ToUInt64());

                return _result_;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.FileType_Write)
            {
                StatusCode _result_ = instance.Write(context, this, inputArguments[0].ToUInt32(), inputArguments[1].ToByteString());

                return _result_;
            }

            // should never get here.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the object used to invoke synchronous methods.
        /// </summary>
        public IFileMethods FileMethods { get; set; }

        /// <summary>
        /// Gets or sets the object used to invoke asynchronous methods.
        /// </summary>
        public IFileAsyncMethods FileAsyncMethods { get; set; }


        /// <summary>
        /// Asynchronously invokes the method and returns its output arguments.
        /// </summary>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext context,
            MethodHandle methodHandle,
            IList<Variant> inputArguments)
        {
            // When neither FileAsyncMethods nor this instance provides IFileAsyncMethods, every
            // call returns BadNotImplemented.
            IFileAsyncMethods instance = FileAsyncMethods ?? this as IFileAsyncMethods;

            // Input results are always returned empty. Outputs are appended, so no pre-sizing is
            // needed here.
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();

            StatusCode _result_;

            if (instance == null)
            {
                _result_ = StatusCodes.BadNotImplemented;
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileType_Close)
            {
                // The request's cancellation token is passed to every async handler.
                _result_ = await instance.CloseAsync(context, this, inputArguments[0].ToUInt32(), context.CancellationToken).ConfigureAwait(false);
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileType_GetPosition)
            {
                var _output_ = await instance.GetPositionAsync(context, this, inputArguments[0].ToUInt32(), context.CancellationToken).ConfigureAwait(false);
                _result_ = _output_.StatusCode;

                if (_result_.IsGood())
                {
                    outputArguments.Add(new Variant(_output_.Position));
                }

            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileType_Open)
            {
                var _output_ = await instance.OpenAsync(context, this, inputArguments[0].ToByte(), context.CancellationToken).ConfigureAwait(false);
                _result_ = _output_.StatusCode;

                if (_result_.IsGood())
                {
                    outputArguments.Add(new Variant(_output_.FileHandle));
                }

            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileType_Read)
            {
                var _output_ = await instance.ReadAsync(context, this, inputArguments[0].ToUInt32(), inputArguments[1].ToInt32(), context.CancellationToken).ConfigureAwait(false);
                _result_ = _output_.StatusCode;

                if (_result_.IsGood())
                {
                    outputArguments.Add(new Variant((IEnumerable<byte>)_output_.Data));
                }

            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileType_SetPosition)
            {
                _result_ = await instance.SetPositionAsync(context, this, inputArguments[0].ToUInt32(), inputArguments[1].ToUInt64(), context.CancellationToken).ConfigureAwait(false);
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.FileType_Write)
            {
                _result_ = await instance.WriteAsync(context, this, inputArguments[0].ToUInt32(), inputArguments[1].ToByteString(), context.CancellationToken).ConfigureAwait(false);
            }

            else
            {
                // should never get here.
                _result_ = StatusCodes.BadMethodInvalid;
            }

            // Every outcome, including an unknown method, comes back as a result object rather
            // than an exception.
            return new CallMethodResult
            {
                StatusCode = _result_,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
    #endregion
    #region IFileMethodAsyncResults Structures
    /// <summary>
    /// Contains the result of an asynchronous GetPosition method call.
    /// </summary>
    public struct GetPositionAsyncResult
    {
        /// <summary>
        /// Position is meaningful only when StatusCode is good.
        /// </summary>
        public StatusCode StatusCode;
        public UInt64 Position;
    }

    /// <summary>
    /// Contains the result of an asynchronous Open method call.
    /// </summary>
    public struct OpenAsyncResult
    {
        /// <summary>
        /// FileHandle is meaningful only when StatusCode is good.
        /// </summary>
        public StatusCode StatusCode;
        public UInt32 FileHandle;
    }

    /// <summary>
    /// Contains the result of an asynchronous Read method call.
    /// </summary>
    public struct ReadAsyncResult
    {
        /// <summary>
        /// Data is meaningful only when StatusCode is good.
        /// </summary>
        public StatusCode StatusCode;
        public byte[] Data;
    }
    #endregion
    }

    /// <summary>
    /// The arguments passed when a file is opened.
    /// </summary>
    public class OpenFileEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes the arguments.
        /// </summary>
        public OpenFileEventArgs(RequestContext context, FileAccessModes mode, FileInfo file)
        {
            Context = context;
            Mode = mode;
            // File is null for memory-backed files.
            File = file;
        }

        /// <summary>
        /// The context of the request.
        /// </summary>
        public RequestContext Context { get; private set; }

        /// <summary>
        /// The requested open mode.
        /// </summary>
        public FileAccessModes Mode { get; private set; }

        /// <summary>
        /// The file on disk, if any.
        /// </summary>
        public FileInfo File { get; private set; }

        /// <summary>
        /// The stream supplied by the application.
        /// </summary>
        public Stream Stream { get; set; }

        /// <summary>
        /// The result of the open operation.
        /// </summary>
        public StatusCode StatusCode { get; set; }
    }

    /// <summary>
    /// The arguments passed when a file is closed.
    /// </summary>
    public class CloseFileEventArgs : EventArgs
    {
        /// <summary>
        /// Initializes the arguments.
        /// </summary>
        public CloseFileEventArgs(RequestContext context, Stream stream)
        {
            Context = context;
            // Stream may already be one the application supplied when the file was opened.
            Stream = stream;
        }

        /// <summary>
        /// The context of the request.
        /// </summary>
        public RequestContext Context { get; private set; }

        /// <summary>
        /// The stream being closed.
        /// </summary>
        public Stream Stream { get; private set; }

        /// <summary>
        /// The result of the close operation.
        /// </summary>
        public StatusCode StatusCode { get; set; }

        /// <summary>
        /// Whether the stream must be left open.
        /// </summary>
        public bool DoNotCloseStream { get; set; }
    }
}
