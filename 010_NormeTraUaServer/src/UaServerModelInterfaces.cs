using System;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IFileAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in FileType.
	/// </summary>
	public interface IFileAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Closes a file handle.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> CloseAsync(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Gets the current position within the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<FileModel.GetPositionAsyncResult> GetPositionAsync(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Opens a file for reading or writing and returns a file handle.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="Mode">The mode.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<FileModel.OpenAsyncResult> OpenAsync(
			RequestContext context,
			FileModel model,
			Byte Mode,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Reads data from the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Length">The length.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<FileModel.ReadAsyncResult> ReadAsync(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			Int32 Length,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Sets the new position within the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Position">The position.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> SetPositionAsync(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			UInt64 Position,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Writes data to a the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Data">The data.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> WriteAsync(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			Byte[] Data,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IFileMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in FileType.
	/// </summary>
	public interface IFileMethods
	{
		#region Methods
		/// <summary>
		/// Closes a file handle.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		StatusCode Close(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle);
		
		/// <summary>
		/// Gets the current position within the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Position">The position.</param>
		StatusCode GetPosition(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			out UInt64 Position);
		
		/// <summary>
		/// Opens a file for reading or writing and returns a file handle.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="Mode">The mode.</param>
		/// <param name="FileHandle">The file handle.</param>
		StatusCode Open(
			RequestContext context,
			FileModel model,
			Byte Mode,
			out UInt32 FileHandle);
		
		/// <summary>
		/// Reads data from the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Length">The length.</param>
		/// <param name="Data">The data.</param>
		StatusCode Read(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			Int32 Length,
			out Byte[] Data);
		
		/// <summary>
		/// Sets the new position within the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Position">The position.</param>
		StatusCode SetPosition(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			UInt64 Position);
		
		/// <summary>
		/// Writes data to a the file.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="Data">The data.</param>
		StatusCode Write(
			RequestContext context,
			FileModel model,
			UInt32 FileHandle,
			Byte[] Data);
		#endregion
	}
	#endregion

	#region IFileDirectoryAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in FileDirectoryType.
	/// </summary>
	public interface IFileDirectoryAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Creates a directory under the file directory under this directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="DirectoryName">The directory name.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<FileDirectoryModel.CreateDirectoryAsyncResult> CreateDirectoryAsync(
			RequestContext context,
			FileDirectoryModel model,
			String DirectoryName,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Creates a file within this directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="FileName">The file name.</param>
		/// <param name="RequestFileOpen">if set to <c>true</c> the file is opened for writing after creation.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<FileDirectoryModel.CreateFileAsyncResult> CreateFileAsync(
			RequestContext context,
			FileDirectoryModel model,
			String FileName,
			Boolean RequestFileOpen,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Deletes a file system object within this directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="ObjectToDelete">The object to delete.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> DeleteFileSystemObjectAsync(
			RequestContext context,
			FileDirectoryModel model,
			NodeId ObjectToDelete,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Moves or copies a file system object into a new directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="ObjectToMoveOrCopy">The object to move or copy.</param>
		/// <param name="TargetDirectory">The target directory.</param>
		/// <param name="CreateCopy">if set to <c>true</c> a copy is created.</param>
		/// <param name="NewName">The new name.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<FileDirectoryModel.MoveOrCopyAsyncResult> MoveOrCopyAsync(
			RequestContext context,
			FileDirectoryModel model,
			NodeId ObjectToMoveOrCopy,
			NodeId TargetDirectory,
			Boolean CreateCopy,
			String NewName,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IFileDirectoryMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in FileDirectoryType.
	/// </summary>
	public interface IFileDirectoryMethods
	{
		#region Methods
		/// <summary>
		/// Creates a directory under the file directory under this directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="DirectoryName">The directory name.</param>
		/// <param name="DirectoryNodeId">The directory node identifier.</param>
		StatusCode CreateDirectory(
			RequestContext context,
			FileDirectoryModel model,
			String DirectoryName,
			out NodeId DirectoryNodeId);
		
		/// <summary>
		/// Creates a file within this directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="FileName">The file name.</param>
		/// <param name="RequestFileOpen">if set to <c>true</c> the file is opened for writing after creation.</param>
		/// <param name="FileNodeId">The file node identifier.</param>
		/// <param name="FileHandle">The file handle.</param>
		StatusCode CreateFile(
			RequestContext context,
			FileDirectoryModel model,
			String FileName,
			Boolean RequestFileOpen,
			out NodeId FileNodeId,
			out UInt32 FileHandle);
		
		/// <summary>
		/// Deletes a file system object within this directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="ObjectToDelete">The object to delete.</param>
		StatusCode DeleteFileSystemObject(
			RequestContext context,
			FileDirectoryModel model,
			NodeId ObjectToDelete);
		
		/// <summary>
		/// Moves or copies a file system object into a new directory.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileDirectoryModel type.</param>
		/// <param name="ObjectToMoveOrCopy">The object to move or copy.</param>
		/// <param name="TargetDirectory">The target directory.</param>
		/// <param name="CreateCopy">if set to <c>true</c> a copy is created.</param>
		/// <param name="NewName">The new name.</param>
		/// <param name="NewNodeId">The new node identifier.</param>
		StatusCode MoveOrCopy(
			RequestContext context,
			FileDirectoryModel model,
			NodeId ObjectToMoveOrCopy,
			NodeId TargetDirectory,
			Boolean CreateCopy,
			String NewName,
			out NodeId NewNodeId);
		#endregion
	}
	#endregion

	#region IFileTransferStateMachineAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in FileTransferStateMachineType.
	/// </summary>
	public interface IFileTransferStateMachineAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// [Part 5] reset.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileTransferStateMachineModel type.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> ResetAsync(
			RequestContext context,
			FileTransferStateMachineModel model,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IFileTransferStateMachineMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in FileTransferStateMachineType.
	/// </summary>
	public interface IFileTransferStateMachineMethods
	{
		#region Methods
		/// <summary>
		/// [Part 5] reset.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the FileTransferStateMachineModel type.</param>
		StatusCode Reset(
			RequestContext context,
			FileTransferStateMachineModel model);
		#endregion
	}
	#endregion

	#region IKeyCredentialConfigurationAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in KeyCredentialConfigurationType.
	/// </summary>
	public interface IKeyCredentialConfigurationAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Delete a key credential.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationModel type.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> DeleteCredentialAsync(
			RequestContext context,
			KeyCredentialConfigurationModel model,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Get the public part of an encrypting key from a Credential Resource Server and the security policy it will be used for.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationModel type.</param>
		/// <param name="CredentialId">The credential identifier.</param>
		/// <param name="RequestedSecurityPolicyUri">The requested security policy URI.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<KeyCredentialConfigurationModel.GetEncryptingKeyAsyncResult> GetEncryptingKeyAsync(
			RequestContext context,
			KeyCredentialConfigurationModel model,
			String CredentialId,
			String RequestedSecurityPolicyUri,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Update a key credential in the Credential Configuration Server.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationModel type.</param>
		/// <param name="CredentialId">The credential identifier.</param>
		/// <param name="CredentialSecret">The credential secret.</param>
		/// <param name="CertificateThumbprint">The certificate thumbprint.</param>
		/// <param name="SecurityPolicyUri">The security policy URI.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> UpdateCredentialAsync(
			RequestContext context,
			KeyCredentialConfigurationModel model,
			String CredentialId,
			Byte[] CredentialSecret,
			String CertificateThumbprint,
			String SecurityPolicyUri,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IKeyCredentialConfigurationMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in KeyCredentialConfigurationType.
	/// </summary>
	public interface IKeyCredentialConfigurationMethods
	{
		#region Methods
		/// <summary>
		/// Delete a key credential.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationModel type.</param>
		StatusCode DeleteCredential(
			RequestContext context,
			KeyCredentialConfigurationModel model);
		
		/// <summary>
		/// Get the public part of an encrypting key from a Credential Resource Server and the security policy it will be used for.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationModel type.</param>
		/// <param name="CredentialId">The credential identifier.</param>
		/// <param name="RequestedSecurityPolicyUri">The requested security policy URI.</param>
		/// <param name="PublicKey">The public key.</param>
		/// <param name="RevisedSecurityPolicyUri">The revised security policy URI.</param>
		StatusCode GetEncryptingKey(
			RequestContext context,
			KeyCredentialConfigurationModel model,
			String CredentialId,
			String RequestedSecurityPolicyUri,
			out Byte[] PublicKey,
			out String RevisedSecurityPolicyUri);
		
		/// <summary>
		/// Update a key credential in the Credential Configuration Server.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationModel type.</param>
		/// <param name="CredentialId">The credential identifier.</param>
		/// <param name="CredentialSecret">The credential secret.</param>
		/// <param name="CertificateThumbprint">The certificate thumbprint.</param>
		/// <param name="SecurityPolicyUri">The security policy URI.</param>
		StatusCode UpdateCredential(
			RequestContext context,
			KeyCredentialConfigurationModel model,
			String CredentialId,
			Byte[] CredentialSecret,
			String CertificateThumbprint,
			String SecurityPolicyUri);
		#endregion
	}
	#endregion

	#region IKeyCredentialConfigurationFolderAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in KeyCredentialConfigurationFolderType.
	/// </summary>
	public interface IKeyCredentialConfigurationFolderAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Create a key credential object in the Credential Configuration Server.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationFolderModel type.</param>
		/// <param name="Name">The browse name that is used to form the BrowseName of the new KeyCredentialConfigurationType object.</param>
		/// <param name="ResourceUri">The key credential service resource URI.</param>
		/// <param name="ProfileUri">The key credential service profile URI.</param>
		/// <param name="EndpointUrls">The endpoint URLs.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<KeyCredentialConfigurationFolderModel.CreateCredentialAsyncResult> CreateCredentialAsync(
			RequestContext context,
			KeyCredentialConfigurationFolderModel model,
			String Name,
			String ResourceUri,
			String ProfileUri,
			String[] EndpointUrls,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IKeyCredentialConfigurationFolderMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in KeyCredentialConfigurationFolderType.
	/// </summary>
	public interface IKeyCredentialConfigurationFolderMethods
	{
		#region Methods
		/// <summary>
		/// Create a key credential object in the Credential Configuration Server.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the KeyCredentialConfigurationFolderModel type.</param>
		/// <param name="Name">The browse name that is used to form the BrowseName of the new KeyCredentialConfigurationType object.</param>
		/// <param name="ResourceUri">The key credential service resource URI.</param>
		/// <param name="ProfileUri">The key credential service profile URI.</param>
		/// <param name="EndpointUrls">The endpoint URLs.</param>
		/// <param name="CredentialNodeId">The credential node identifier.</param>
		StatusCode CreateCredential(
			RequestContext context,
			KeyCredentialConfigurationFolderModel model,
			String Name,
			String ResourceUri,
			String ProfileUri,
			String[] EndpointUrls,
			out NodeId CredentialNodeId);
		#endregion
	}
	#endregion

	#region IKeyCredentialStore Interface
	/// <summary>
	/// A interface implemented by stores that hold key credential configuration items.
	/// </summary>
	public interface IKeyCredentialStore
	{
		#region Async Methods
		/// <summary>
		/// Returns all active key credential configuration items.
		/// </summary>
		/// <param name="cancellationToken">The cancellationToken.</param>
		Task<IKeyCredentialStoreItem[]> GetItemsAsync(CancellationToken cancellationToken);

		/// <summary>
		/// Create a new key credential item in the store.
		/// </summary>
		/// <param name="name">The name.</param>
		/// <param name="resourceUri">The resource URI.</param>
		/// <param name="profileUri">The profile URI.</param>
		/// <param name="endpointUrls">The endpoint URLs.</param>
		/// <param name="cancellationToken">The cancellationToken.</param>
		/// <returns></returns>
		Task<IKeyCredentialStoreItem> CreateItemAsync(string name, string resourceUri, string profileUri, string[] endpointUrls, CancellationToken cancellationToken);

		/// <summary>
		/// Updates an existing item in the store.
		/// </summary>
		/// <param name="item">The item.</param>
		/// <param name="credentialId">The credential identifier.</param>
		/// <param name="secret">The new secret.</param>
		/// <param name="cancellationToken">The cancellationToken.</param>
		Task UpdateItemAsync(IKeyCredentialStoreItem item, string credentialId, byte[] secret, CancellationToken cancellationToken);

		/// <summary>
		/// Deletes an existing item in the store.
		/// </summary>
		/// <param name="item">The item.</param>
		/// <param name="cancellationToken">The cancellationToken.</param>
		Task DeleteItemAsync(IKeyCredentialStoreItem item, CancellationToken cancellationToken);

		/// <summary>
		/// Returns the key credential associated with the item.
		/// </summary>
		/// <param name="item">The item.</param>
		/// <param name="id">The identifier to use to lookup the credential.</param>
		/// <param name="cancellationToken">The cancellationToken.</param>
		Task<KeyCredential> GetKeyCredentialAsync(IKeyCredentialStoreItem item, Guid id, CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IKeyCredentialStoreItem Interface
	/// <summary>
	/// An interface used to update the key credential configuration.
	/// </summary>
	public interface IKeyCredentialStoreItem
	{
		/// <summary>
		/// These read-only values mirror the name, resourceUri, profileUri and endpointUrls
		/// arguments that IKeyCredentialStore.CreateItemAsync receives. The credential id and
		/// secret are not exposed here; they go through UpdateItemAsync and GetKeyCredentialAsync.
		/// </summary>
		string Name { get;  }
		string ResourceUri { get; }
		string ProfileUri { get; }
		/// <summary>
		/// This is an array and not a copy-on-read collection, so callers that keep it should not
		/// modify its contents.
		/// </summary>
		string[] EndpointUrls { get; }
	}
	#endregion

	#region IPriorityMappingTableAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in PriorityMappingTableType.
	/// </summary>
	public interface IPriorityMappingTableAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Adds a single PriorityLabel and PriorityValue entry to the priority mapping table for the specified MappingURI.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PriorityMappingTableModel type.</param>
		/// <param name="MappingUri">Defines a context for the mapping.</param>
		/// <param name="PriorityLabel">Specifies the ASCII string label for the corresponding priority.</param>
		/// <param name="PriorityValue_PCP">Specifies the 802.1Q PCP (Priority Code Point).</param>
		/// <param name="PriorityValue_DSCP">Specifies the DSCP (Differentiated Services Code Point).</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> AddPriorityMappingEntryAsync(
			RequestContext context,
			PriorityMappingTableModel model,
			String MappingUri,
			String PriorityLabel,
			Byte PriorityValue_PCP,
			UInt32 PriorityValue_DSCP,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Deletes a single PriorityLabel and PriorityValue entry from the priority mapping table for the specified MappingURI.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PriorityMappingTableModel type.</param>
		/// <param name="MappingUri">Defines a context for the mapping.</param>
		/// <param name="PriorityLabel">Specifies the ASCII string label for the corresponding priority.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> DeletePriorityMappingEntryAsync(
			RequestContext context,
			PriorityMappingTableModel model,
			String MappingUri,
			String PriorityLabel,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IPriorityMappingTableMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in PriorityMappingTableType.
	/// </summary>
	public interface IPriorityMappingTableMethods
	{
		#region Methods
		/// <summary>
		/// Adds a single PriorityLabel and PriorityValue entry to the priority mapping table for the specified MappingURI.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PriorityMappingTableModel type.</param>
		/// <param name="MappingUri">Defines a context for the mapping.</param>
		/// <param name="PriorityLabel">Specifies the ASCII string label for the corresponding priority.</param>
		/// <param name="PriorityValue_PCP">Specifies the 802.1Q PCP (Priority Code Point).</param>
		/// <param name="PriorityValue_DSCP">Specifies the DSCP (Differentiated Services Code Point).</param>
		StatusCode AddPriorityMappingEntry(
			RequestContext context,
			PriorityMappingTableModel model,
			String MappingUri,
			String PriorityLabel,
			Byte PriorityValue_PCP,
			UInt32 PriorityValue_DSCP);
		
		/// <summary>
		/// Deletes a single PriorityLabel and PriorityValue entry from the priority mapping table for the specified MappingURI.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PriorityMappingTableModel type.</param>
		/// <param name="MappingUri">Defines a context for the mapping.</param>
		/// <param name="PriorityLabel">Specifies the ASCII string label for the corresponding priority.</param>
		StatusCode DeletePriorityMappingEntry(
			RequestContext context,
			PriorityMappingTableModel model,
			String MappingUri,
			String PriorityLabel);
		#endregion
	}
	#endregion

	#region IProvisionableDeviceAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in ProvisionableDeviceType.
	/// </summary>
	public interface IProvisionableDeviceAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Request authentication tickets for registrars.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the ProvisionableDeviceModel type.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<ProvisionableDeviceModel.RequestTicketsAsyncResult> RequestTicketsAsync(
			RequestContext context,
			ProvisionableDeviceModel model,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Configure a list of registrars for the device.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the ProvisionableDeviceModel type.</param>
		/// <param name="Registrars">The registrars.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> SetRegistrarEndpointsAsync(
			RequestContext context,
			ProvisionableDeviceModel model,
			ApplicationDescription[] Registrars,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IProvisionableDeviceMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in ProvisionableDeviceType.
	/// </summary>
	public interface IProvisionableDeviceMethods
	{
		#region Methods
		/// <summary>
		/// Request authentication tickets for registrars.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the ProvisionableDeviceModel type.</param>
		/// <param name="Tickets">The tickets.</param>
		StatusCode RequestTickets(
			RequestContext context,
			ProvisionableDeviceModel model,
			out String[] Tickets);
		
		/// <summary>
		/// Configure a list of registrars for the device.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the ProvisionableDeviceModel type.</param>
		/// <param name="Registrars">The registrars.</param>
		StatusCode SetRegistrarEndpoints(
			RequestContext context,
			ProvisionableDeviceModel model,
			ApplicationDescription[] Registrars);
		#endregion
	}
	#endregion

	#region IPubSubConfigurationAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in PubSubConfigurationType.
	/// </summary>
	public interface IPubSubConfigurationAsyncMethods : IFileAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Validate the file containing the configuration and applies changes to the configuration if its contents is valid.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConfigurationModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="RequireCompleteUpdate">if set to <c>true</c> indicates that the configuration must be updated completely.</param>
		/// <param name="ConfigurationReferences">The configuration references.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubConfigurationModel.CloseAndUpdateAsyncResult> CloseAndUpdateAsync(
			RequestContext context,
			PubSubConfigurationModel model,
			UInt32 FileHandle,
			Boolean RequireCompleteUpdate,
			PubSubConfigurationRefDataType[] ConfigurationReferences,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Reserves Writer Identifiers for use in the configuration of WriterGroups and DataSetWriters.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConfigurationModel type.</param>
		/// <param name="TransportProfileUri">The transport profile URI.</param>
		/// <param name="NumReqWriterGroupIds">The number req writer group ids.</param>
		/// <param name="NumReqDataSetWriterIds">The number req data set writer ids.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubConfigurationModel.ReserveIdsAsyncResult> ReserveIdsAsync(
			RequestContext context,
			PubSubConfigurationModel model,
			String TransportProfileUri,
			UInt16 NumReqWriterGroupIds,
			UInt16 NumReqDataSetWriterIds,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IPubSubConfigurationMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in PubSubConfigurationType.
	/// </summary>
	public interface IPubSubConfigurationMethods : IFileMethods
	{
		#region Methods
		/// <summary>
		/// Validate the file containing the configuration and applies changes to the configuration if its contents is valid.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConfigurationModel type.</param>
		/// <param name="FileHandle">The file handle.</param>
		/// <param name="RequireCompleteUpdate">if set to <c>true</c> indicates that the configuration must be updated completely.</param>
		/// <param name="ConfigurationReferences">The configuration references.</param>
		/// <param name="ChangesApplied">if set to <c>true</c> indicates if the changes were applied.</param>
		/// <param name="ReferencesResults">The references results.</param>
		/// <param name="ConfigurationValues">The configuration values.</param>
		/// <param name="ConfigurationObjects">The configuration objects.</param>
		StatusCode CloseAndUpdate(
			RequestContext context,
			PubSubConfigurationModel model,
			UInt32 FileHandle,
			Boolean RequireCompleteUpdate,
			PubSubConfigurationRefDataType[] ConfigurationReferences,
			out Boolean ChangesApplied,
			out StatusCode[] ReferencesResults,
			out PubSubConfigurationValueDataType[] ConfigurationValues,
			out NodeId[] ConfigurationObjects);
		
		/// <summary>
		/// Reserves Writer Identifiers for use in the configuration of WriterGroups and DataSetWriters.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConfigurationModel type.</param>
		/// <param name="TransportProfileUri">The transport profile URI.</param>
		/// <param name="NumReqWriterGroupIds">The number req writer group ids.</param>
		/// <param name="NumReqDataSetWriterIds">The number req data set writer ids.</param>
		/// <param name="DefaultPublisherId">The publisher identifier that is unique inside the publisher network that will be used for the reserve.</param>
		/// <param name="WriterGroupIds">The unique WriterGroupIds for this publisher for the supplied transport profile.</param>
		/// <param name="DataSetWriterIds">The unique DataSetWriterIds for this publisher for the supplied transport profile.</param>
		StatusCode ReserveIds(
			RequestContext context,
			PubSubConfigurationModel model,
			String TransportProfileUri,
			UInt16 NumReqWriterGroupIds,
			UInt16 NumReqDataSetWriterIds,
			out Variant DefaultPublisherId,
			out UInt16[] WriterGroupIds,
			out UInt16[] DataSetWriterIds);
		#endregion
	}
	#endregion

	#region IPubSubConnectionAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in PubSubConnectionType.
	/// </summary>
	public interface IPubSubConnectionAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Add a DataSetWriter to a WriterGroup in the connection.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConnectionModel type.</param>
		/// <param name="Configuration">The configuration.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubConnectionModel.AddReaderGroupAsyncResult> AddReaderGroupAsync(
			RequestContext context,
			PubSubConnectionModel model,
			ReaderGroupDataType Configuration,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Add a DataSetWriter to a WriterGroup in the connection.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConnectionModel type.</param>
		/// <param name="Configuration">The configuration.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubConnectionModel.AddWriterGroupAsyncResult> AddWriterGroupAsync(
			RequestContext context,
			PubSubConnectionModel model,
			WriterGroupDataType Configuration,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Remove a GroupId from a connection.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConnectionModel type.</param>
		/// <param name="GroupId">The group identifier.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> RemoveGroupAsync(
			RequestContext context,
			PubSubConnectionModel model,
			NodeId GroupId,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IPubSubConnectionMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in PubSubConnectionType.
	/// </summary>
	public interface IPubSubConnectionMethods
	{
		#region Methods
		/// <summary>
		/// Add a DataSetWriter to a WriterGroup in the connection.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConnectionModel type.</param>
		/// <param name="Configuration">The configuration.</param>
		/// <param name="GroupId">The group identifier.</param>
		StatusCode AddReaderGroup(
			RequestContext context,
			PubSubConnectionModel model,
			ReaderGroupDataType Configuration,
			out NodeId GroupId);
		
		/// <summary>
		/// Add a DataSetWriter to a WriterGroup in the connection.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConnectionModel type.</param>
		/// <param name="Configuration">The configuration.</param>
		/// <param name="GroupId">The group identifier.</param>
		StatusCode AddWriterGroup(
			RequestContext context,
			PubSubConnectionModel model,
			WriterGroupDataType Configuration,
			out NodeId GroupId);
		
		/// <summary>
		/// Remove a GroupId from a connection.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubConnectionModel type.</param>
		/// <param name="GroupId">The group identifier.</param>
		StatusCode RemoveGroup(
			RequestContext context,
			PubSubConnectionModel model,
			NodeId GroupId);
		#endregion
	}
	#endregion

	#region IPubSubDiagnosticsAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in PubSubDiagnosticsType.
	/// </summary>
	public interface IPubSubDiagnosticsAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Reset.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubDiagnosticsModel type.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> ResetAsync(
			RequestContext context,
			PubSubDiagnosticsModel model,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IPubSubDiagnosticsMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in PubSubDiagnosticsType.
	/// </summary>
	public interface IPubSubDiagnosticsMethods
	{
		#region Methods
		/// <summary>
		/// Reset.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubDiagnosticsModel type.</param>
		StatusCode Reset(
			RequestContext context,
			PubSubDiagnosticsModel model);
		#endregion
	}
	#endregion

	#region IPubSubKeyPushTargetAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in PubSubKeyPushTargetType.
	/// </summary>
	public interface IPubSubKeyPushTargetAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Request the key server to distribute keys to the push target.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetModel type.</param>
		/// <param name="SecurityGroupIds">The security group ids.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubKeyPushTargetModel.ConnectSecurityGroupsAsyncResult> ConnectSecurityGroupsAsync(
			RequestContext context,
			PubSubKeyPushTargetModel model,
			NodeId[] SecurityGroupIds,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Request the key server stop distribution keys to the push target.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetModel type.</param>
		/// <param name="SecurityGroupIds">The security group ids.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubKeyPushTargetModel.DisconnectSecurityGroupsAsyncResult> DisconnectSecurityGroupsAsync(
			RequestContext context,
			PubSubKeyPushTargetModel model,
			NodeId[] SecurityGroupIds,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Trigger a key update to keys distributed to the push target.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetModel type.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> TriggerKeyUpdateAsync(
			RequestContext context,
			PubSubKeyPushTargetModel model,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IPubSubKeyPushTargetMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in PubSubKeyPushTargetType.
	/// </summary>
	public interface IPubSubKeyPushTargetMethods
	{
		#region Methods
		/// <summary>
		/// Request the key server to distribute keys to the push target.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetModel type.</param>
		/// <param name="SecurityGroupIds">The security group ids.</param>
		/// <param name="ConnectResults">The connect results.</param>
		StatusCode ConnectSecurityGroups(
			RequestContext context,
			PubSubKeyPushTargetModel model,
			NodeId[] SecurityGroupIds,
			out StatusCode[] ConnectResults);
		
		/// <summary>
		/// Request the key server stop distribution keys to the push target.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetModel type.</param>
		/// <param name="SecurityGroupIds">The security group ids.</param>
		/// <param name="DisconnectResults">The disconnect results.</param>
		StatusCode DisconnectSecurityGroups(
			RequestContext context,
			PubSubKeyPushTargetModel model,
			NodeId[] SecurityGroupIds,
			out StatusCode[] DisconnectResults);
		
		/// <summary>
		/// Trigger a key update to keys distributed to the push target.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetModel type.</param>
		StatusCode TriggerKeyUpdate(
			RequestContext context,
			PubSubKeyPushTargetModel model);
		#endregion
	}
	#endregion

	#region IPubSubKeyPushTargetFolderAsyncMethods Interface
	/// <summary>
	/// An interface with async methods for Methods declared in PubSubKeyPushTargetFolderType.
	/// </summary>
	public interface IPubSubKeyPushTargetFolderAsyncMethods
	{
		#region Async Methods
		/// <summary>
		/// Adds a push target to the folder.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="ApplicationUri">The application URI.</param>
		/// <param name="EndpointUrl">The endpoint URL.</param>
		/// <param name="SecurityPolicyUri">The security policy URI.</param>
		/// <param name="UserTokenType">Type of the user token.</param>
		/// <param name="RequestedKeyCount">The requested key count.</param>
		/// <param name="RetryInterval">The retry interval.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubKeyPushTargetFolderModel.AddPushTargetAsyncResult> AddPushTargetAsync(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			String ApplicationUri,
			String EndpointUrl,
			String SecurityPolicyUri,
			UserTokenPolicy UserTokenType,
			UInt16 RequestedKeyCount,
			Double RetryInterval,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Adds a new folder for push targets.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="Name">The name.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<PubSubKeyPushTargetFolderModel.AddPushTargetFolderAsyncResult> AddPushTargetFolderAsync(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			String Name,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Removes a push target from the folder.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="PushTargetId">The push target identifier.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> RemovePushTargetAsync(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			NodeId PushTargetId,
			System.Threading.CancellationToken cancellationToken);
		
		/// <summary>
		/// Removes a folder and any child folders or push targets.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="PushTargetFolderNodeId">The pushtarget folder node id.</param>
		/// <param name="cancellationToken">The token used to cancel the operation.</param>
		Task<StatusCode> RemovePushTargetFolderAsync(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			NodeId PushTargetFolderNodeId,
			System.Threading.CancellationToken cancellationToken);
		#endregion
	}
	#endregion

	#region IPubSubKeyPushTargetFolderMethods Interface
	/// <summary>
	/// An interface with methods for Methods declared in PubSubKeyPushTargetFolderType.
	/// </summary>
	public interface IPubSubKeyPushTargetFolderMethods
	{
		#region Methods
		/// <summary>
		/// Adds a push target to the folder.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="ApplicationUri">The application URI.</param>
		/// <param name="EndpointUrl">The endpoint URL.</param>
		/// <param name="SecurityPolicyUri">The security policy URI.</param>
		/// <param name="UserTokenType">Type of the user token.</param>
		/// <param name="RequestedKeyCount">The requested key count.</param>
		/// <param name="RetryInterval">The retry interval.</param>
		/// <param name="PushTargetId">The push target identifier.</param>
		StatusCode AddPushTarget(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			String ApplicationUri,
			String EndpointUrl,
			String SecurityPolicyUri,
			UserTokenPolicy UserTokenType,
			UInt16 RequestedKeyCount,
			Double RetryInterval,
			out NodeId PushTargetId);
		
		/// <summary>
		/// Adds a new folder for push targets.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="Name">The name.</param>
		/// <param name="PushTargetFolderNodeId">The pushtarget folder node id.</param>
		StatusCode AddPushTargetFolder(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			String Name,
			out NodeId PushTargetFolderNodeId);
		
		/// <summary>
		/// Removes a push target from the folder.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="PushTargetId">The push target identifier.</param>
		StatusCode RemovePushTarget(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			NodeId PushTargetId);
		
		/// <summary>
		/// Removes a folder and any child folders or push targets.
		/// </summary>
		/// <param name="context">Provides context for method invocation.</param>
		/// <param name="model">The instance of the PubSubKeyPushTargetFolderModel type.</param>
		/// <param name="PushTargetFolderNodeId">The pushtarget folder node id.</param>
		StatusCode RemovePushTargetFolder(
			RequestContext context,
			PubSubKeyPushTargetFolderModel model,
			NodeId PushTargetFolderNodeId);
		#endregion
	}
	#endregion
}
