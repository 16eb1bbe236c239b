using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region BrowseHandle Class
	/// <summary>
	/// Stores the information about an in progress recursive browse.
	/// </summary>
	public class BrowseHandle : HandleBase
	{
		#region Constructors
		/// <summary>
		/// Initializes the browse handle.
		/// </summary>
		/// <param name="nodeManager">The node manager.</param>
		/// <param name="userAccessManager">The user access manager.</param>
		/// <param name="nodeId">The node id.</param>
		public BrowseHandle(
			INodeManager nodeManager,
			IUserAccessManager userAccessManager,
			NodeId nodeId)
			:
			base(nodeId, nodeManager, userAccessManager)
		{
		}
		#endregion

		#region Public Methods
		/// <summary>
		/// Determines if the reference is one that should be returned.
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="referenceTypeId">The reference type id.</param>
		/// <param name="isInverse">The is inverse.</param>
		/// <param name="settings">The settings.</param>
		public static bool IsReferenceSelected(
			RequestContext context,
			NodeId referenceTypeId,
			bool isInverse,
			BrowseDescription settings)
		{
			// check for match on direction.
			switch (settings.BrowseDirection)
			{
				// Any direction other than Forward or Inverse, such as Both, applies no direction
				// filter.
				case BrowseDirection.Forward:
				{
					if (isInverse)
					{
						return false;
					}

					break;
				}

				case BrowseDirection.Inverse:
				{
					if (!isInverse)
					{
						return false;
					}

					break;
				}
			}

			// check for BrowseAll.
			if (referenceTypeId == settings.ReferenceTypeId || NodeId.IsNull(settings.ReferenceTypeId))
			{
				return true;
			}

			// check forward and inverse references.
			if (settings.IncludeSubtypes)
			{
				// Subtypes are accepted only when IncludeSubtypes is set. The type table decides
				// whether referenceTypeId derives from the requested type.
				if (NodeId.IsNull(settings.ReferenceTypeId) || context.TypeTable.IsTypeOf(referenceTypeId, settings.ReferenceTypeId))
				{
					return true;
				}
			}

			return false;
		}
		#endregion
	}
	#endregion

	#region BrowseOperationHandle Class
	/// <summary>
	/// Stores the information about an in progress browse operation.
	/// </summary>
	public class BrowseOperationHandle : OperationHandle
	{
		#region Constructors
		/// <summary>
		/// Initializes the handle.
		/// </summary>
		public BrowseOperationHandle(
			BrowseHandle browseHandle,
			ViewHandle viewHandle)
		{
			BrowseHandle = browseHandle;
			ViewHandle = viewHandle;
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Gets the browse handle.
		/// </summary>
		/// <value>The browse handle.</value>
		public BrowseHandle BrowseHandle { get; private set; }

		/// <summary>
		/// Gets the view handle.
		/// </summary>
		/// <value>The view handle.</value>
		public ViewHandle ViewHandle { get; private set; }

		/// <summary>
		/// Gets the view manager.
		/// </summary>
		/// <value>The view manager.</value>
		public IViewManager ViewManager
		{
			get
			{
				// The view handle may be null, so the view manager is null in that case.
				if (ViewHandle == null)
				{
					return null;
				}

				return ViewHandle.ViewManager;
			}
		}

		/// <summary>
		/// Gets the node manager.
		/// </summary>
		/// <value>The node manager.</value>
		public INodeManager NodeManager
		{
			get
			{
				// These getters return null instead of throwing when no browse handle was given.
				if (BrowseHandle == null)
				{
					return null;
				}

				return BrowseHandle.NodeManager;
			}
		}

		/// <summary>
		/// Gets the node id.
		/// </summary>
		/// <value>The node id.</value>
		public NodeId NodeId
		{
			get
			{
				if (BrowseHandle == null)
				{
					return null;
				}

				return BrowseHandle.NodeId;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Gets or sets the index of the continuation point.
		/// </summary>
		/// <value>The index of the continuation point.</value>
		public int ContinuationPointIndex { get; set; }
		#endregion
	}
	#endregion

	#region CallTransactionHandle Class
	/// <summary>
	/// Stores which parameters of a Call request have been successfully validated.
	/// </summary>
	public class CallTransactionHandle : TransactionHandle
	{
		#region Constructors

		/// <summary>
		/// Initializes the object
		/// </summary>
		/// <param name="context">The context.</param>
		/// <param name="callback">The callback.</param>
		/// <param name="callbackData">User data for callback.</param>
		public CallTransactionHandle(RequestContext context, System.Delegate callback, object callbackData)
			:
			base(context, TransactionType.Call, callback, callbackData)
		{
			// Used as the initial capacity of both lazily created lists. A value changed before
			// their first access takes effect.
			ExpectedItemCount = 10;
		}
		#endregion

		private System.Collections.Generic.List<MethodOperationHandle> m_methodHandles;

		/// <summary>
		/// Checks if there is any items.
		/// </summary>
		public bool HasItems
		{
			get
			{
				// Reading HasItems does not allocate the list, unlike MethodHandles.
				if (m_methodHandles != null)
				{
					return m_methodHandles.Count > 0;
				}

				return false;
			}
		}

		/// <summary>
		/// Gets the list of MethodOperationHandle for Call transaction.
		/// </summary>
		public System.Collections.Generic.List<MethodOperationHandle> MethodHandles
		{
			get
			{
				// Created on first access; MethodHandles is never null.
				if (m_methodHandles == null)
				{
					m_methodHandles = new System.Collections.Generic.List<MethodOperationHandle>((int)ExpectedItemCount);
				}

				return m_methodHandles;
			}
		}

		private System.Collections.Generic.List<System.Collections.Generic.IList<Variant>> m_inputArguments;

		/// <summary>
		/// Gets the InputArguments associated with the method operation.
		/// </summary>
		public System.Collections.Generic.List<System.Collections.Generic.IList<Variant>> InputArguments
		{
			get
			{
				if (m_inputArguments == null)
				{
					m_inputArguments = new System.Collections.Generic.List<System.Collections.Generic.IList<Variant>>((int)ExpectedItemCount);
				}

				return m_inputArguments;
			}
		}
	}
	#endregion
}
