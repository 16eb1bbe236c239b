using System;
using System.Collections.Concurrent;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
	#region IIeeeBaseTsnTrafficSpecificationModel Class
	#if (!OPCUA_EXCLUDE_IIeeeBaseTsnTrafficSpecificationModel)
	/// <summary>
	/// An interface that identifies traffic specifications for TSN streams.
	/// </summary>
	[UaTypeDefinition(NodeId = 24179u, NamespaceUri = "http://opcfoundation.org/UA/")]
	public class IIeeeBaseTsnTrafficSpecificationModel : BaseInterfaceModel
	{
		#region Constructors
		/// <summary>
		/// Initializes the object
		/// </summary>
		public IIeeeBaseTsnTrafficSpecificationModel()
		:
			this(null)
		{
		}

		/// <summary>
		/// Initializes the object with a template
		/// </summary>
		public IIeeeBaseTsnTrafficSpecificationModel(IIeeeBaseTsnTrafficSpecificationModel template, DummyArgument dummy = null)
		:
			base(template)
		{
			if (template != null)
			{
				Interval = template.Interval == null?null:template.Interval.Clone() as UnsignedRationalNumber;
				MaxFrameSize = template.MaxFrameSize;
				MaxIntervalFrames = template.MaxIntervalFrames;
			}
		}
		#endregion

		#region Public Properties
		/// <summary>
		/// Indicates the interval to determine the transmission time.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UnsignedRationalNumber Interval
		{
			get
			{
				return m_Interval;
			}

			set
			{
				SetField(ref m_Interval, value, "Interval");
			}
		}

		/// <summary>
		/// Indicates the maximum frame size in bytes.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UInt32 MaxFrameSize
		{
			get
			{
				return m_MaxFrameSize;
			}

			set
			{
				SetField(ref m_MaxFrameSize, value, "MaxFrameSize");
			}
		}

		/// <summary>
		/// Indicates the maximum number of frames within a specific interval.
		/// </summary>
		[UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
		public UInt16 MaxIntervalFrames
		{
			get
			{
				return m_MaxIntervalFrames;
			}

			set
			{
				SetField(ref m_MaxIntervalFrames, value, "MaxIntervalFrames");
			}
		}
		#endregion

		#region Private Fields
		private UnsignedRationalNumber m_Interval;
		private UInt32 m_MaxFrameSize;
		private UInt16 m_MaxIntervalFrames;
		#endregion
	}
	#endif
	#endregion
}
