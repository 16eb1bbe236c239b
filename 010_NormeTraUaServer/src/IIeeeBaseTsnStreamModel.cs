using System;
using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIeeeBaseTsnStreamModel Class
	#if (!OPCUA_EXCLUDE_IIeeeBaseTsnStreamModel)
	/// <summary>
	/// An interface that identifies TSN stream.
	/// </summary>
	[UaTypeDefinition(NodeId = 24173u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IIeeeBaseTsnStreamModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IIeeeBaseTsnStreamModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IIeeeBaseTsnStreamModel(IIeeeBaseTsnStreamModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				if (template.AccumulatedLatency.HasValue)
					AccumulatedLatency = template.AccumulatedLatency;
				if (template.SrClassId.HasValue)
					SrClassId = template.SrClassId;
				State = template.State;
				StreamId = template.StreamId == null?null:template.StreamId.Clone() as System.Byte[];
				StreamName = template.StreamName == null?null:template.StreamName.Clone() as System.String;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Indicates the accumulated latency of the stream.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UInt32? AccumulatedLatency
		{
			get
			{
				return m_AccumulatedLatency;
			}

			set
			{
				SetField(ref m_AccumulatedLatency, value, "AccumulatedLatency");
			}
		}

		/// <summary>
		/// Stream class ID according to IEEE802.1Qat standard.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public byte? SrClassId
		{
			get
			{
				return m_SrClassId;
			}

			set
			{
				SetField(ref m_SrClassId, value, "SrClassId");
			}
		}

		/// <summary>
		/// Talker or listener.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public TsnStreamState State
		{
			get
			{
				return m_State;
			}

			set
			{
				SetField(ref m_State, value, "State");
			}
		}

		/// <summary>
		/// Unique stream identification number which is 8byte MAC address (6bytes) followed by a 2byte decimal number (unique ID).
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public byte[] StreamId
		{
			get
			{
				return m_StreamId;
			}

			set
			{
				SetField(ref m_StreamId, value, "StreamId");
			}
		}

		/// <summary>
		/// User defined stream name.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public string StreamName
		{
			get
			{
				return m_StreamName;
			}

			set
			{
				SetField(ref m_StreamName, value, "StreamName");
			}
		}
		#endregion

		#region Private Fields
		private UInt32? m_AccumulatedLatency;
		private byte? m_SrClassId;
		private TsnStreamState m_State;
		private byte[] m_StreamId;
		private string m_StreamName;
		#endregion
	}
	#endif
	#endregion
}
