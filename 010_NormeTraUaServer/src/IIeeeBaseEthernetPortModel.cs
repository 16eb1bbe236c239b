using System;
using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIeeeBaseEthernetPortModel Class
	#if (!OPCUA_EXCLUDE_IIeeeBaseEthernetPortModel)
	/// <summary>
	/// An interface that identifies physical port configuration like speed and duplex mode.
	/// </summary>
	[UaTypeDefinition(NodeId = 24158u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IIeeeBaseEthernetPortModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IIeeeBaseEthernetPortModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IIeeeBaseEthernetPortModel(IIeeeBaseEthernetPortModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template == null)
			{
				Speed = new AnalogUnitModel<UInt64>();
				return;
			}

			Duplex = template.Duplex;
			MaxFrameLength = template.MaxFrameLength;
			Speed = new AnalogUnitModel<UInt64>(template.Speed);
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Describes the status of full or half duplex communication on the physical interface.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public Duplex Duplex
		{
			get
			{
				return m_Duplex;
			}

			set
			{
				SetField(ref m_Duplex, value, "Duplex");
			}
		}

		/// <summary>
		/// Reports the maximum allowed EthernetII frame length for a specific interface in bytes (e.g. 1518).
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UInt16 MaxFrameLength
		{
			get
			{
				return m_MaxFrameLength;
			}

			set
			{
				SetField(ref m_MaxFrameLength, value, "MaxFrameLength");
			}
		}

		/// <summary>
		/// Describes the speed of the physical interface.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public AnalogUnitModel<UInt64> Speed {get; set;}
		#endregion

		#region Private Fields
		private Duplex m_Duplex;
		private UInt16 m_MaxFrameLength;
		#endregion
	}
	#endif
	#endregion
}
