using System;
using NormeTra.UaBase;
using NormeTra.UaServer;
using System.Collections.Concurrent;

namespace NormeTra.UaServer
{
	[UaTypeDefinition(NodeId = 15108, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class SubscribedDataSetModel : BaseObjectModel
	{
		private bool m_hasWriteError;

		/// <summary>
		/// Initializes a new instance of the <see cref="SubscribedDataSetModel"/> class.
		/// </summary>
		/// <param name="configuration">Optional configuration we were created from.</param>
		private protected SubscribedDataSetModel(
			SubscribedDataSetDataType configuration
		)
		{}

		/// <summary>
		/// Initializes a new instance of the <see cref="SubscribedDataSetModel"/> class.
		/// </summary>
		public SubscribedDataSetModel() : this(null, null)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="SubscribedDataSetModel"/> class.
		/// </summary>
		/// <param name="template">The template.</param>
		/// <param name="dummy">Not used.</param>
		public SubscribedDataSetModel(SubscribedDataSetModel template, DummyArgument dummy = null) : base(template, null)
		{
		}

		/// <summary>
		/// The base type describes no configuration. Derived types supply it.
		/// </summary>
		internal virtual SubscribedDataSetDataType ToDataType()
		{
			return default;
		}

		internal bool HasWriteError { get => m_hasWriteError; set => this.SetField<bool>( ref m_hasWriteError, value, "HasWriteError"); }

		internal virtual StatusCode Update(
			SubscribedDataSetDataType subscribedDataSet,
			DataSetMetaDataType dataSetMetaData
		)
		{
			// The base type applies nothing and returns the default status.
			return default;
		}

		internal virtual IDataSetMessageSink GetSink(NodeId[] roles)
		{
			// Any dataset that has to receive messages must come from a derived type that
			// overrides this.
			throw new NotSupportedException("Use a derived class that does actually implement this method!");
		}
	}
}
