using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;
using System.Linq;
using System.Collections.Specialized;
using NormeTra.UaBase;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
	/// <summary>
	/// The model for the type ExtensionFieldsType.
	/// </summary>
	[UaAutoNodeVersion]
	[UaTypeDefinition(NodeId = 15489, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class ExtensionFieldsModel : BaseObjectModel, INotifyCollectionChanged, IEnumerable<ExtensionFieldModel>, IExtensionFieldsMethods, IMethodDispatcher
	{
		#region Private Members
		/// <summary>
		/// Keyed by field name, so names are unique; removing a field by NodeId has to scan the
		/// values instead.
		/// </summary>
		private readonly Dictionary<QualifiedName, ExtensionFieldModel> m_dictionary = new Dictionary<QualifiedName, ExtensionFieldModel>();
		#endregion

		#region Constructors
		/// <summary>
		/// Initializes a new instance.
		/// </summary>
		public ExtensionFieldsModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance from a template.
		/// </summary>
		public ExtensionFieldsModel(ExtensionFieldsModel template, DummyArgument dummy = null) : base(template, null)
		{
		}
		#endregion

		#region Public Methods
		/// <summary>
		///  Attempts to get the Extension Field the specified key.
		/// </summary>
		/// <param name="key">The name  of the extension field.</param>
		/// <param name="value">The value.</param>
		/// <returns></returns>
		public bool TryGetValue(QualifiedName key, out object value)
		{
			// Returns the stored value, not the model; on a miss the out value is null, so only
			// the return value tells a missing field from a null one.
			if (m_dictionary.TryGetValue(key, out ExtensionFieldModel model))
			{
				value = model.Value;
				return true;
			}

			value = null;
			return false;
		}

		/// <summary>
		/// Tries to add the specified extension field.
		/// </summary>
		/// <param name="key">The name  of the extension field.</param>
		/// <param name="value">The value.</param>
		/// <returns></returns>
		public bool TryAdd(QualifiedName key, object value)
		{
			// A duplicate name is rejected without replacing the existing field and without
			// raising CollectionChanged.
			if (m_dictionary.ContainsKey(key))
			{
				return false;
			}

			ExtensionFieldModel model = new ExtensionFieldModel(key, value);
			m_dictionary.Add(key, model);

			// Raised after the dictionary is updated, so handlers already see the new field; the
			// event item is the model, not the raw value.
			CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Add, model));

			return true;
		}

		/// <summary>
		/// Removes the specified extension field.
		/// </summary>
		/// <param name="key">The name  of the extension field.</param>
		/// <returns></returns>
		public bool Remove(QualifiedName key)
		{
			if (m_dictionary.TryGetValue(key, out ExtensionFieldModel model))
			{
				m_dictionary.Remove(key);
				// Only raised when a field was actually removed; a missing key just returns false.
				CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Remove, model));
				return true;
			}

			return false;
		}

		#region IEnumerable Members

		/// <summary>
		/// Gets an enumerator that can be used to access the collection.
		/// </summary>
		public IEnumerator<ExtensionFieldModel> GetEnumerator()
		{
			// Order follows the dictionary and is not guaranteed; adding or removing a field while
			// enumerating throws InvalidOperationException.
			return m_dictionary.Values.GetEnumerator();
		}

		/// <summary>
		/// Gets an enumerator that can be used to access the collection.
		/// </summary>
		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return m_dictionary.Values.GetEnumerator();
		}
		#endregion

		#region Method Dispatch

		/// <summary>
		/// Provides access to the method handlers for the model.
		/// </summary>
		public IExtensionFieldsMethods ExtensionFieldsMethods { get; set; }

		/// <summary>
		/// The implementation of the AddExtensionField method.
		/// </summary>
		StatusCode IExtensionFieldsMethods.AddExtensionField(RequestContext context, ExtensionFieldsModel model, QualifiedName FieldName, Variant FieldValue, out NodeId FieldId)
		{
			// The Variant is unwrapped, so the inner object is stored, not the Variant.
			if (TryAdd(FieldName, FieldValue.Value))
			{
				// Looked up again to return the NodeId of the model just created.
				ExtensionFieldModel fieldModel = m_dictionary[FieldName];
				FieldId = fieldModel.NodeId;
				return StatusCodes.Good;
			}
			else
			{
				FieldId = NodeId.Null;
				return StatusCodes.BadAlreadyExists;
			}
		}

		/// <summary>
		/// The implementation of the RemoveExtensionField method.
		/// </summary>
		StatusCode IExtensionFieldsMethods.RemoveExtensionField(RequestContext context, ExtensionFieldsModel model, NodeId FieldId)
		{
			// Clients identify fields by NodeId, but the dictionary is keyed by name, so this is a
			// linear search and the first match wins.
			var field = m_dictionary.Values.FirstOrDefault(f => f.NodeId == FieldId);

			if (field != null)
			{
				Remove(field.Key);
				return StatusCodes.Good;
			}
			else
			{
				return StatusCodes.BadNotFound;
			}
		}

		/// <summary>
		/// Gets the method dispatcher.
		/// </summary>
		/// <returns>An instance of CallMethodEventHandler or null if the model doesn't support method.</returns>
		public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			// The object and method ids are ignored; DispatchMethod chooses by
			// MethodDeclarationId.
			return DispatchMethod;
		}

		/// <summary>
		/// Gets the method dispatcher.
		/// </summary>
		/// <returns>An instance of CallMethodEventHandler or null if the model doesn't support method.</returns>
		public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
		{
			return DispatchMethodAsync;
		}

		/// <summary>
		/// Calls a method being monitored by the node manager.
		/// </summary>
		public virtual StatusCode DispatchMethod(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments,
			List<StatusCode> inputArgumentResults,
			List<Variant> outputArguments)
		{
			// An assigned handler takes precedence; otherwise this instance's own explicit
			// implementation is used.
			var handler = ExtensionFieldsMethods ?? this as IExtensionFieldsMethods;

			if (handler == null)
			{
				return StatusCodes.BadUserAccessDenied;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.ExtensionFieldsType_AddExtensionField)
			{
				// Expects the name at index 0 and the value at index 1; fewer arguments throw.
				var result = handler.AddExtensionField(
					context,
					this,
					inputArguments[0].ToQualifiedName(),
					inputArguments[1],
					out var fieldId);

				if (result.IsGood())
				{
					// Written by index, so the caller must pass an output list with at least one
					// slot; on failure it is left untouched.
					outputArguments[0] = new Variant(fieldId);
				}

				return result;
			}

			if (methodHandle.MethodDeclarationId == MethodIds.ExtensionFieldsType_RemoveExtensionField)
			{
				var result = handler.RemoveExtensionField(
					context,
					this,
					inputArguments[0].ToNodeId());

				return result;
			}

			return StatusCodes.BadMethodInvalid;
		}

		/// <summary>
		/// Provides access to the async method handlers for the model.
		/// </summary>
		public IExtensionFieldsAsyncMethods ExtensionFieldsAsyncMethods { get; set; }

		/// <summary>
		/// Part of the result of the method AddExtensionField
		/// </summary>
		public struct AddExtensionFieldAsyncResult
		{
			public StatusCode StatusCode;
			public NodeId FieldId;
		}

		/// <summary>
		/// Calls a method of the model asynchronously.
		/// </summary>
		public virtual async Task<CallMethodResult> DispatchMethodAsync(
			RequestContext context,
			MethodHandle methodHandle,
			IList<Variant> inputArguments)
		{
			// This class does not implement the async interface itself, so without an assigned
			// handler or a subclass that implements it, every call reports BadNotImplemented.
			var handler = ExtensionFieldsAsyncMethods ?? this as IExtensionFieldsAsyncMethods;

			// Never filled here; the result always carries an empty input-argument result list.
			StatusCodeCollection inputArgumentResults = new StatusCodeCollection();
			VariantCollection outputArguments = new VariantCollection();
			StatusCode result;
			if (handler == null)
			{
				result = StatusCodes.BadNotImplemented;
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.ExtensionFieldsType_AddExtensionField)
			{
				var callResult = 
					await handler.AddExtensionFieldAsync(
						context,
						this,
						inputArguments[0].ToQualifiedName(),
						inputArguments[1],
						context.CancellationToken).ConfigureAwait(false);

				result = callResult.StatusCode;

				if (result.IsGood())
				{
					// The output list stays empty when the call fails.
					outputArguments.Add(new Variant(callResult.FieldId));
				}
			}
			else if (methodHandle.MethodDeclarationId == MethodIds.ExtensionFieldsType_RemoveExtensionField)
			{
				result = await handler.RemoveExtensionFieldAsync(
					context,
					this,
					inputArguments[0].ToNodeId(),
					context.CancellationToken).ConfigureAwait(false);
			}
			else
			{
				result = StatusCodes.BadMethodInvalid;
			}

			return new CallMethodResult()
			{
				StatusCode = result,
				InputArgumentResults = inputArgumentResults,
				OutputArguments = outputArguments,
			};
		}
		#endregion

		#region Event Handlers
		/// <summary>
		/// Raised when a collection changed.
		/// </summary>
		public event NotifyCollectionChangedEventHandler CollectionChanged;
		#endregion
		#endregion
	}
}
