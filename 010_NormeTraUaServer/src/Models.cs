using System.Collections.Generic;
using System.Threading.Tasks;
using NormeTra.UaBase;

namespace NormeTra.UaServer
{
    #region LldpLocalSystemModel
    /// <summary>
    /// A type that defines the LLDP local system information (NodeId 19002).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 19002)]
    public class LldpLocalSystemModel : BaseObjectModel
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public LldpLocalSystemModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public LldpLocalSystemModel(LldpLocalSystemModel template, DummyArgument dummy = null) : base(template)
        {
            // With a null template, as the parameterless constructor passes, only base
            // construction runs and every field keeps its type default.
            if (template != null)
            {
                // String.Clone returns the same instance, and strings are immutable, so this is
                // effectively a reference copy. The explicit null test keeps Clone from being
                // called on null.
                this.ChassisId = (template.ChassisId == null)?null:(string)template.ChassisId.Clone();
                this.ChassisIdSubtype = template.ChassisIdSubtype;
                // A null capability map is skipped instead of assigned, which leaves the field at
                // its default of null.
                if (template.SystemCapabilitiesEnabled != null)
                {
                    this.SystemCapabilitiesEnabled = template.SystemCapabilitiesEnabled;
                }
                // A null supported map is skipped, so the field keeps its default of null.
                if (template.SystemCapabilitiesSupported != null)
                {
                    this.SystemCapabilitiesSupported = template.SystemCapabilitiesSupported;
                }
                this.SystemDescription = (template.SystemDescription == null)?null:(string)template.SystemDescription.Clone();
                this.SystemName = (template.SystemName == null)?null:(string)template.SystemName.Clone();
            }
        }

        #region Variables

        private string m_ChassisId;

        /// <summary>
        /// Chassis identification of the LLDP agent.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string ChassisId
        {
            get
            {
                return this.m_ChassisId;
            }

            set
            {
                // The name string tells SetField which property is changing. Keep it identical to
                // the property name if the property is renamed.
                this.SetField(ref this.m_ChassisId, value, "ChassisId");
            }
        }

        private NormeTra.UaBase.ChassisIdSubtype m_ChassisIdSubtype;

        /// <summary>
        /// The identification subtype for atttribute ChassisID.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.ChassisIdSubtype ChassisIdSubtype
        {
            get
            {
                return this.m_ChassisIdSubtype;
            }

            set
            {
                this.SetField(ref this.m_ChassisIdSubtype, value, "ChassisIdSubtype");
            }
        }

        /// <summary>
        /// Nullable here lets null stand for "not provided", separate from a map with no flags set.
        /// </summary>
        private System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> m_SystemCapabilitiesEnabled;

        /// <summary>
        /// The set of capabilities that are enabled on the asset.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> SystemCapabilitiesEnabled
        {
            get
            {
                return this.m_SystemCapabilitiesEnabled;
            }

            set
            {
                this.SetField(ref this.m_SystemCapabilitiesEnabled, value, "SystemCapabilitiesEnabled");
            }
        }

        private System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> m_SystemCapabilitiesSupported;

        /// <summary>
        /// The set of capabilities that are supported.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> SystemCapabilitiesSupported
        {
            get
            {
                return this.m_SystemCapabilitiesSupported;
            }

            set
            {
                this.SetField(ref this.m_SystemCapabilitiesSupported, value, "SystemCapabilitiesSupported");
            }
        }

        private string m_SystemDescription;

        /// <summary>
        /// The description of the system.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string SystemDescription
        {
            get
            {
                return this.m_SystemDescription;
            }

            set
            {
                this.SetField(ref this.m_SystemDescription, value, "SystemDescription");
            }
        }

        private string m_SystemName;

        /// <summary>
        /// The name of the system.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string SystemName
        {
            get
            {
                return this.m_SystemName;
            }

            set
            {
                this.SetField(ref this.m_SystemName, value, "SystemName");
            }
        }
        #endregion
    }
    #endregion

    #region LldpPortInformationModel
    /// <summary>
    /// A type that defines the LLDP port information (NodeId 19009).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 19009)]
    public class LldpPortInformationModel : BaseObjectModel
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public LldpPortInformationModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public LldpPortInformationModel(LldpPortInformationModel template, DummyArgument dummy = null) : base(template)
        {
            // A null template skips all copying, so the arrays, strings and the RemoteSystemsData
            // folder stay null.
            if (template != null)
            {
                // The byte array is cloned so that changing bytes in the copy leaves the
                // template's address unchanged.
                this.DestMacAddress = (template.DestMacAddress == null)?null:(byte[])template.DestMacAddress.Clone();
                this.IetfBaseNetworkInterfaceName = (template.IetfBaseNetworkInterfaceName == null)?null:(string)template.IetfBaseNetworkInterfaceName.Clone();
                if (template.ManagementAddressTxPort != null)
                {
                    // This is a shallow array copy: the new array is separate, but its elements
                    // are the same objects as in the template when the element type is a reference
                    // type.
                    this.ManagementAddressTxPort = (NormeTra.UaBase.LldpManagementAddressTxPortType[])template.ManagementAddressTxPort.Clone();
                }
                if (template.PortDescription != null)
                {
                    // Unlike the ternary form used for PortId, this copies only when a value is
                    // present. A null in the template leaves the copy's existing value in place
                    // instead of assigning null.
                    this.PortDescription = (string)template.PortDescription.Clone();
                }
                this.PortId = (template.PortId == null)?null:(string)template.PortId.Clone();
                this.PortIdSubtype = template.PortIdSubtype;
                if (template.RemoteSystemsData != null)
                {
                    // The folder is rebuilt through its own copy constructor rather than shared,
                    // so the copy and the template own separate child folders. When the template
                    // has no folder, this property stays as whatever the base construction left.
                    this.RemoteSystemsData = new FolderModel(template.RemoteSystemsData);
                }
            }
        }

        #region Variables

        private byte[] m_DestMacAddress;

        /// <summary>
        /// The MAC address in destination field of the Ethernet packet.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public byte[] DestMacAddress
        {
            get
            {
                return this.m_DestMacAddress;
            }

            set
            {
                // SetField receives the array reference itself. Changing bytes inside the array
                // later does not go through this setter.
                this.SetField(ref this.m_DestMacAddress, value, "DestMacAddress");
            }
        }

        private string m_IetfBaseNetworkInterfaceName;

        /// <summary>
        /// The IETF IfName of the local port (e.g. eth0) as defined in IEEE 802.1AB-2009, 4.2.2.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string IetfBaseNetworkInterfaceName
        {
            get
            {
                return this.m_IetfBaseNetworkInterfaceName;
            }

            set
            {
                this.SetField(ref this.m_IetfBaseNetworkInterfaceName, value, "IetfBaseNetworkInterfaceName");
            }
        }

        private NormeTra.UaBase.LldpManagementAddressTxPortType[] m_ManagementAddressTxPort;

        /// <summary>
        /// The management address that sent the LLDPDU.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.LldpManagementAddressTxPortType[] ManagementAddressTxPort
        {
            get
            {
                return this.m_ManagementAddressTxPort;
            }

            set
            {
                // Assigning a new array goes through SetField, but editing elements of the current
                // array bypasses it.
                this.SetField(ref this.m_ManagementAddressTxPort, value, "ManagementAddressTxPort");
            }
        }

        private string m_PortDescription;

        /// <summary>
        /// The LLDP agent's description of this port as defined in IEEE 802.1AB-2009, 8.5.5.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string PortDescription
        {
            get
            {
                return this.m_PortDescription;
            }

            set
            {
                this.SetField(ref this.m_PortDescription, value, "PortDescription");
            }
        }

        private string m_PortId;

        /// <summary>
        /// The identification of the port.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string PortId
        {
            get
            {
                return this.m_PortId;
            }

            set
            {
                this.SetField(ref this.m_PortId, value, "PortId");
            }
        }

        private NormeTra.UaBase.PortIdSubtype m_PortIdSubtype;

        /// <summary>
        /// The identification subtype for attribute Port Id.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.PortIdSubtype PortIdSubtype
        {
            get
            {
                return this.m_PortIdSubtype;
            }

            set
            {
                this.SetField(ref this.m_PortIdSubtype, value, "PortIdSubtype");
            }
        }
        #endregion

        #region Child Folders
        /// <summary>
        /// Returns the mandatory child node "RemoteSystemsData" in namespace "http://opcfoundation.org/UA/". 
        /// <summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public FolderModel RemoteSystemsData { get; set; }
        #endregion
    }
    #endregion

    #region LldpRemoteStatisticsModel
    /// <summary>
    /// A type that defines the LLDP remote statistics (NodeId 18996).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 18996)]
    public class LldpRemoteStatisticsModel : BaseObjectModel
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public LldpRemoteStatisticsModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public LldpRemoteStatisticsModel(LldpRemoteStatisticsModel template, DummyArgument dummy = null) : base(template)
        {
            // A null template leaves all counters and the timestamp at zero.
            if (template != null)
            {
                // These are plain uint value copies; nothing here adjusts or resets the counters.
                this.LastChangeTime = template.LastChangeTime;
                this.RemoteAgeouts = template.RemoteAgeouts;
                this.RemoteDeletes = template.RemoteDeletes;
                this.RemoteDrops = template.RemoteDrops;
                this.RemoteInserts = template.RemoteInserts;
            }
        }

        #region Variables

        private uint m_LastChangeTime;

        /// <summary>
        /// The value of sysUpTime when the LLDP remote data was last changed.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint LastChangeTime
        {
            get
            {
                return this.m_LastChangeTime;
            }

            set
            {
                // The value is a uint, so it cannot be negative. The name passed to SetField must
                // match the property.
                this.SetField(ref this.m_LastChangeTime, value, "LastChangeTime");
            }
        }

        private uint m_RemoteAgeouts;

        /// <summary>
        /// The amount of time that information received from an LLDP neighbour was not updated for more than TTL since the last update.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint RemoteAgeouts
        {
            get
            {
                return this.m_RemoteAgeouts;
            }

            set
            {
                this.SetField(ref this.m_RemoteAgeouts, value, "RemoteAgeouts");
            }
        }

        private uint m_RemoteDeletes;

        /// <summary>
        /// The total number of times complete LLDP information received from an LLDP neighbour was removed since the last database update.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint RemoteDeletes
        {
            get
            {
                return this.m_RemoteDeletes;
            }

            set
            {
                this.SetField(ref this.m_RemoteDeletes, value, "RemoteDeletes");
            }
        }

        private uint m_RemoteDrops;

        /// <summary>
        /// The total number of times complete LLDP information received from an LLDP neighbour could not be entered into the remote database due to insufficient resources.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint RemoteDrops
        {
            get
            {
                return this.m_RemoteDrops;
            }

            set
            {
                this.SetField(ref this.m_RemoteDrops, value, "RemoteDrops");
            }
        }

        private uint m_RemoteInserts;

        /// <summary>
        /// The total number of times complete LLDP information received from an LLDP neighbour was inserted into the remote database since the last database update.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint RemoteInserts
        {
            get
            {
                return this.m_RemoteInserts;
            }

            set
            {
                this.SetField(ref this.m_RemoteInserts, value, "RemoteInserts");
            }
        }
        #endregion
    }
    #endregion

    #region LldpRemoteSystemModel
    /// <summary>
    /// A type that defines the LLDP remote system information (NodeId 19033).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 19033)]
    public class LldpRemoteSystemModel : BaseObjectModel
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public LldpRemoteSystemModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public LldpRemoteSystemModel(LldpRemoteSystemModel template, DummyArgument dummy = null) : base(template)
        {
            // A null template skips every copy below, so the reference fields stay null and the
            // numeric fields stay at zero.
            if (template != null)
            {
                this.ChassisId = (template.ChassisId == null)?null:(string)template.ChassisId.Clone();
                this.ChassisIdSubtype = template.ChassisIdSubtype;
                if (template.ManagementAddress != null)
                {
                    // This is a shallow array copy; the element objects are shared with the
                    // template when they are reference types.
                    this.ManagementAddress = (NormeTra.UaBase.LldpManagementAddressType[])template.ManagementAddress.Clone();
                }
                // Only a non-null description is copied; a null one leaves the current value
                // untouched.
                if (template.PortDescription != null)
                {
                    this.PortDescription = (string)template.PortDescription.Clone();
                }
                this.PortId = (template.PortId == null)?null:(string)template.PortId.Clone();
                this.PortIdSubtype = template.PortIdSubtype;
                // A null flag is skipped, so the field keeps its default of null, meaning the flag
                // is unknown.
                if (template.RemoteChanges != null)
                {
                    this.RemoteChanges = template.RemoteChanges;
                }
                // RemoteIndex is a value copy. The copy shares the template's index, so the new
                // instance is not distinguished on the port until the index is reassigned.
                this.RemoteIndex = template.RemoteIndex;
                // A null flag is skipped; the copy keeps its default of null.
                if (template.RemoteTooManyNeighbors != null)
                {
                    this.RemoteTooManyNeighbors = template.RemoteTooManyNeighbors;
                }
                if (template.RemoteUnknownTlv != null)
                {
                    // This is a shallow array copy of the TLV entries; the elements themselves are
                    // not duplicated.
                    this.RemoteUnknownTlv = (NormeTra.UaBase.LldpTlvType[])template.RemoteUnknownTlv.Clone();
                }
                // A null map is skipped; the copy keeps its default.
                if (template.SystemCapabilitiesEnabled != null)
                {
                    this.SystemCapabilitiesEnabled = template.SystemCapabilitiesEnabled;
                }
                // A null map is skipped; the copy keeps its default.
                if (template.SystemCapabilitiesSupported != null)
                {
                    this.SystemCapabilitiesSupported = template.SystemCapabilitiesSupported;
                }
                // This is guarded copying: a null description in the template is skipped, not
                // assigned.
                if (template.SystemDescription != null)
                {
                    this.SystemDescription = (string)template.SystemDescription.Clone();
                }
                // This is guarded copying: a null name in the template is skipped, not assigned.
                if (template.SystemName != null)
                {
                    this.SystemName = (string)template.SystemName.Clone();
                }
                // TimeMark is copied as-is rather than refreshed, so the copy keeps the template's
                // time.
                this.TimeMark = template.TimeMark;
            }
        }

        #region Variables

        private string m_ChassisId;

        /// <summary>
        /// Chassis identification of the LLDP agent that sent the LLDPDU.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string ChassisId
        {
            get
            {
                return this.m_ChassisId;
            }

            set
            {
                this.SetField(ref this.m_ChassisId, value, "ChassisId");
            }
        }

        private NormeTra.UaBase.ChassisIdSubtype m_ChassisIdSubtype;

        /// <summary>
        /// The identification subtype for attribute ChassisId.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.ChassisIdSubtype ChassisIdSubtype
        {
            get
            {
                return this.m_ChassisIdSubtype;
            }

            set
            {
                this.SetField(ref this.m_ChassisIdSubtype, value, "ChassisIdSubtype");
            }
        }

        private NormeTra.UaBase.LldpManagementAddressType[] m_ManagementAddress;

        /// <summary>
        /// The management address of the device that sent the LLDPDU.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.LldpManagementAddressType[] ManagementAddress
        {
            get
            {
                return this.m_ManagementAddress;
            }

            set
            {
                // Only replacing the whole array passes through SetField; changes to its elements
                // do not.
                this.SetField(ref this.m_ManagementAddress, value, "ManagementAddress");
            }
        }

        private string m_PortDescription;

        /// <summary>
        /// The LLDP agent's description of this port as defined in IEEE 802.1AB-2009, 8.5.5.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string PortDescription
        {
            get
            {
                return this.m_PortDescription;
            }

            set
            {
                this.SetField(ref this.m_PortDescription, value, "PortDescription");
            }
        }

        private string m_PortId;

        /// <summary>
        /// Port identification of the LLDP agent that sent the LLDPDU.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string PortId
        {
            get
            {
                return this.m_PortId;
            }

            set
            {
                this.SetField(ref this.m_PortId, value, "PortId");
            }
        }

        private NormeTra.UaBase.PortIdSubtype m_PortIdSubtype;

        /// <summary>
        /// The identification subtype for attribute PortId.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.PortIdSubtype PortIdSubtype
        {
            get
            {
                return this.m_PortIdSubtype;
            }

            set
            {
                this.SetField(ref this.m_PortIdSubtype, value, "PortIdSubtype");
            }
        }

        /// <summary>
        /// Nullable bool gives three states: true, false, and null for not reported.
        /// </summary>
        private System.Nullable<bool> m_RemoteChanges;

        /// <summary>
        /// Additional information has been received on this remote system (new after ageout).
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public System.Nullable<bool> RemoteChanges
        {
            get
            {
                return this.m_RemoteChanges;
            }

            set
            {
                this.SetField(ref this.m_RemoteChanges, value, "RemoteChanges");
            }
        }

        /// <summary>
        /// uint index; zero is also the value of a freshly constructed instance.
        /// </summary>
        private uint m_RemoteIndex;

        /// <summary>
        /// The local index to distinguish among multiple systems that are attached to the same port.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint RemoteIndex
        {
            get
            {
                return this.m_RemoteIndex;
            }

            set
            {
                this.SetField(ref this.m_RemoteIndex, value, "RemoteIndex");
            }
        }

        /// <summary>
        /// Nullable bool gives three states, with null meaning not reported.
        /// </summary>
        private System.Nullable<bool> m_RemoteTooManyNeighbors;

        /// <summary>
        /// More remote systems are received on this remote port than the LLDP agent's variable localMaxChassisIDs.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public System.Nullable<bool> RemoteTooManyNeighbors
        {
            get
            {
                return this.m_RemoteTooManyNeighbors;
            }

            set
            {
                this.SetField(ref this.m_RemoteTooManyNeighbors, value, "RemoteTooManyNeighbors");
            }
        }

        private NormeTra.UaBase.LldpTlvType[] m_RemoteUnknownTlv;

        /// <summary>
        /// Information carried in a TLV type reserved for future standardization as defined in IEEE 802.1AB-2009, Table 8-1.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.LldpTlvType[] RemoteUnknownTlv
        {
            get
            {
                return this.m_RemoteUnknownTlv;
            }

            set
            {
                // Only replacing the whole array passes through SetField; changes to its elements
                // do not.
                this.SetField(ref this.m_RemoteUnknownTlv, value, "RemoteUnknownTlv");
            }
        }

        private System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> m_SystemCapabilitiesEnabled;

        /// <summary>
        /// The set of capabilities that are enabled on the remote device.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> SystemCapabilitiesEnabled
        {
            get
            {
                return this.m_SystemCapabilitiesEnabled;
            }

            set
            {
                this.SetField(ref this.m_SystemCapabilitiesEnabled, value, "SystemCapabilitiesEnabled");
            }
        }

        private System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> m_SystemCapabilitiesSupported;

        /// <summary>
        /// The set of capabilities that are supported on the remote device.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public System.Nullable<NormeTra.UaBase.LldpSystemCapabilitiesMap> SystemCapabilitiesSupported
        {
            get
            {
                return this.m_SystemCapabilitiesSupported;
            }

            set
            {
                this.SetField(ref this.m_SystemCapabilitiesSupported, value, "SystemCapabilitiesSupported");
            }
        }

        private string m_SystemDescription;

        /// <summary>
        /// The description of the system.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string SystemDescription
        {
            get
            {
                return this.m_SystemDescription;
            }

            set
            {
                this.SetField(ref this.m_SystemDescription, value, "SystemDescription");
            }
        }

        private string m_SystemName;

        /// <summary>
        /// The name of the system.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string SystemName
        {
            get
            {
                return this.m_SystemName;
            }

            set
            {
                this.SetField(ref this.m_SystemName, value, "SystemName");
            }
        }

        private uint m_TimeMark;

        /// <summary>
        /// The value of sysUpTime when this entry was created or updated.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public uint TimeMark
        {
            get
            {
                return this.m_TimeMark;
            }

            set
            {
                this.SetField(ref this.m_TimeMark, value, "TimeMark");
            }
        }
        #endregion
    }
    #endregion

    #region NamespacesModel
    /// <summary>
    /// A type that defines a collection of namespaces (NodeId 11645).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 11645)]
    public class NamespacesModel : BaseObjectModel
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public NamespacesModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public NamespacesModel(NamespacesModel template, DummyArgument dummy = null) : base(template)
        {
        }
    }
    #endregion

    #region OrderedListModel
    /// <summary>
    /// A type that defines a list of nodes that supports adding, removing and reordering (NodeId 23518).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 23518)]
    public class OrderedListModel : BaseObjectModel
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public OrderedListModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public OrderedListModel(OrderedListModel template, DummyArgument dummy = null) : base(template)
        {
            // A null template leaves NodeVersion null.
            if (template != null)
            {
                // The version string is copied only when present. A template with no version
                // leaves the copy's NodeVersion as it was after base construction.
                if (template.NodeVersion != null)
                {
                    this.NodeVersion = (string)template.NodeVersion.Clone();
                }
            }
        }

        #region Variables

        private string m_NodeVersion;

        /// <summary>
        /// This is a string that specifies the version of the ordered list.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public string NodeVersion
        {
            get
            {
                return this.m_NodeVersion;
            }

            set
            {
                // The name passed to SetField must stay "NodeVersion" for it to refer to this
                // property.
                this.SetField(ref this.m_NodeVersion, value, "NodeVersion");
            }
        }
        #endregion
    }
    #endregion

    #region PriorityMappingTableModel
    /// <summary>
    /// A type that defines a priority mapping table (NodeId 25227).
    /// <summary>
    [UaTypeDefinitionAttribute(NamespaceUri = Namespaces.OpcUa, NodeId = 25227)]
    public class PriorityMappingTableModel : BaseObjectModel, IMethodDispatcher
    {
        /// <summary>
        /// Initializes a new instance of the class and sets all variables to their initial values.
        /// </summary>
        public PriorityMappingTableModel() : this(null)
        {
        }

        /// <summary>
        /// Initializes a new instance of the class and copies all variables from the template.
        /// </summary>
        public PriorityMappingTableModel(PriorityMappingTableModel template, DummyArgument dummy = null) : base(template)
        {
            // A null template leaves the entry array null, not empty.
            if (template != null)
            {
                // Array.Clone copies only the array. The copy can gain or lose entries without
                // affecting the template, but the entry objects are shared when
                // PriorityMappingEntryType is a reference type.
                this.PriorityMapppingEntries = (template.PriorityMapppingEntries == null)?null:(NormeTra.UaBase.PriorityMappingEntryType[])template.PriorityMapppingEntries.Clone();
            }
        }

        #region Variables

        private NormeTra.UaBase.PriorityMappingEntryType[] m_PriorityMapppingEntries;

        /// <summary>
        /// Table stored in non-volatile memory, which includes netmasks allowed for contained registry entries and guaranteed transmission ratio for found priorities.
        /// </summary>
        [UaInstanceDeclarationAttribute(NamespaceUri = Namespaces.OpcUa)]
        public NormeTra.UaBase.PriorityMappingEntryType[] PriorityMapppingEntries
        {
            get
            {
                return this.m_PriorityMapppingEntries;
            }

            set
            {
                // Only replacing the whole array reaches SetField. Editing an entry in place, or
                // an element of the current array, bypasses this setter.
                this.SetField(ref this.m_PriorityMapppingEntries, value, "PriorityMapppingEntries");
            }
        }
        #endregion

        /// <summary>
        /// Gets the method dispatcher for the specified method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The object id.</param>
        /// <param name="methodId">The method id.</param>
        public virtual CallMethodEventHandler GetMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same synchronous dispatcher is returned for every object and method id. The
            // choice of method happens later, in DispatchMethod, by comparing the
            // MethodDeclarationId.
            return DispatchMethod;
        }

        /// <summary>
        /// Gets the async method dispatcher for the specified method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="objectId">The object id.</param>
        /// <param name="methodId">The method id.</param>
        public virtual CallAsyncMethodEventHandler GetAsyncMethodDispatcher(RequestContext context, NodeId objectId, NodeId methodId)
        {
            // The same async dispatcher is returned for every id. The method is told apart inside
            // DispatchMethodAsync.
            return DispatchMethodAsync;
        }

        /// <summary>
        /// Calls the corresponding method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        /// <param name="inputArgumentResults">The input argument results.</param>
        /// <param name="outputArguments">The output arguments.</param>
        public virtual StatusCode DispatchMethod(
            RequestContext         context,
            MethodHandle           methodHandle,
            IList<Variant>         inputArguments,
            List<StatusCode>       inputArgumentResults,
            List<Variant>          outputArguments)
        {
            // The synchronous handler is chosen in a fixed order: the PriorityMappingTableMethods
            // property wins, and only when it is null is the model itself used, provided a
            // subclass implements IPriorityMappingTableMethods. If neither is available, nothing
            // is dispatched.
            IPriorityMappingTableMethods methods = PriorityMappingTableMethods ?? (this as IPriorityMappingTableMethods);

            // When no synchronous handler exists, the call is refused with BadUserAccessDenied.
            // The async path reports the same condition as BadNotImplemented, so clients see a
            // different status depending on which dispatcher the server uses.
            if (methods == null)
            {
                return StatusCodes.BadUserAccessDenied;
            }

            if (methodHandle.MethodDeclarationId == MethodIds.PriorityMappingTableType_AddPriorityMappingEntry)
            {
                // Arguments are read by position with no count check, so at least four input
                // arguments must already be present. A null Variant for the first two becomes a
                // null string; any other value is passed on as its ToString() text. Arguments 2
                // and 3 are converted to byte and uint rather than null-checked.
                var result = methods.AddPriorityMappingEntry(
                     context,
                     this,
                     inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                     inputArguments[1].IsNull?null:inputArguments[1].ToString(),
                     inputArguments[2].ToByte(),
                     inputArguments[3].ToUInt32());

                return result;
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.PriorityMappingTableType_DeletePriorityMappingEntry)
            {
                // Only the first two positional arguments are read, as strings, so at least two
                // must be present. A null Variant becomes a null string, not an empty one.
                var result = methods.DeletePriorityMappingEntry(
                     context,
                     this,
                     inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                     inputArguments[1].IsNull?null:inputArguments[1].ToString());

                return result;
            }

            // Method ids that match neither known declaration return BadMethodInvalid without
            // touching any handler.
            return StatusCodes.BadMethodInvalid;
        }

        /// <summary>
        /// Gets or sets the child object that manages
        /// the methods exposed by this object.
        /// </summary>
        /// <value>The methods.</value>
        public IPriorityMappingTableMethods PriorityMappingTableMethods { get; set; }

        /// <summary>
        /// Gets or sets the child object that manages
        /// the async methods exposed by this object.
        /// </summary>
        /// <value>The methods.</value>
        public IPriorityMappingTableAsyncMethods PriorityMappingTableAsyncMethods { get; set; }

        /// <summary>
        /// Calls the corresponding method.
        /// </summary>
        /// <param name="context">The context.</param>
        /// <param name="methodHandle">The method handle.</param>
        /// <param name="inputArguments">The input arguments.</param>
        public virtual async Task<CallMethodResult> DispatchMethodAsync(
            RequestContext         context,
            MethodHandle           methodHandle,
            IList<Variant>         inputArguments)
        {
            // This applies the same precedence as the synchronous path, but against the async
            // interface. Setting only PriorityMappingTableMethods does not make async calls work;
            // they need PriorityMappingTableAsyncMethods or a model that implements
            // IPriorityMappingTableAsyncMethods.
            IPriorityMappingTableAsyncMethods methods = PriorityMappingTableAsyncMethods ?? (this as IPriorityMappingTableAsyncMethods);
            // Both result collections start empty, and nothing in this method fills them. Every
            // CallMethodResult therefore carries empty input-argument results and empty outputs,
            // whatever the status.
            var inputArgumentResults = new StatusCodeCollection();
            var outputArguments = new VariantCollection();
            StatusCode result;

            if (methods == null)
            {
                // When no async handler is found, the result is BadNotImplemented, while the
                // synchronous path returns BadUserAccessDenied for the same case.
                result = StatusCodes.BadNotImplemented;
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.PriorityMappingTableType_AddPriorityMappingEntry)
            {
                // The request's cancellation token is passed to the handler, so cancelling the
                // request can end the handler early. ConfigureAwait(false) means the rest of this
                // method is not posted back to any captured synchronization context.
                result = await methods.AddPriorityMappingEntryAsync(
                     context,
                     this,
                     inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                     inputArguments[1].IsNull?null:inputArguments[1].ToString(),
                     inputArguments[2].ToByte(),
                     inputArguments[3].ToUInt32(),
                     context.CancellationToken).ConfigureAwait(false);
            }

            else if (methodHandle.MethodDeclarationId == MethodIds.PriorityMappingTableType_DeletePriorityMappingEntry)
            {
                // The delete entry takes the same first two string arguments as add, with the same
                // null mapping, plus the request's cancellation token.
                result = await methods.DeletePriorityMappingEntryAsync(
                     context,
                     this,
                     inputArguments[0].IsNull?null:inputArguments[0].ToString(),
                     inputArguments[1].IsNull?null:inputArguments[1].ToString(),
                     context.CancellationToken).ConfigureAwait(false);
            }
            else
            {
                // Any method id other than the two known declarations falls through to
                // BadMethodInvalid. Unknown ids are reported this way, not with an exception.
                result = StatusCodes.BadMethodInvalid;
            }

            // A CallMethodResult is always returned, including on failure, so callers read the
            // outcome from StatusCode and never from a thrown error.
            return new CallMethodResult()
            {
                StatusCode = result,
                InputArgumentResults = inputArgumentResults,
                OutputArguments = outputArguments
            };
        }
    }
    #endregion
}
