/*
 * Holds the PubSub capability limits of an OPC UA server as typed properties, each backed by a
 * private field and written through the base SetField. Some limits are plain uint values that are
 * always present and start at 0. The others are uint? or bool?, where null means the value is
 * absent. The template constructor copies plain values unconditionally and nullable ones only when
 * the template holds a value. A value missing in the template therefore leaves the new instance's
 * field null.
 */
#region Using Statements

using NormeTra.UaBase;
using NormeTra.UaServer;
#endregion

namespace NormeTra.UaServer
{
    #region PubSubCapabilitiesModel Class
    /// <remarks />
    [UaTypeDefinition(NodeId = 23832U, NamespaceUri = Namespaces.Opc_Ua)]
    public class PubSubCapabilitiesModel : BaseObjectModel
    {
        #region Private Declarations

        #region Field declarations for the MaxDataSetReaders variable
        /// <summary>
        /// Plain uint: always present, 0 after default construction, ranging from 0 to 4294967295.
        /// </summary>
        private uint m_MaxDataSetReaders;
        #endregion

        #region Field declarations for the MaxDataSetWriters variable
        /// <summary>
        /// Like every non-nullable limit here, it cannot express "not set"; 0 is the only default.
        /// </summary>
        private uint m_MaxDataSetWriters;
        #endregion

        #region Field declarations for the MaxDataSetWritersPerGroup variable
        /// <summary>
        /// Nullable limit: null means not set. It stays null unless a template or a caller supplies
        /// a value.
        /// </summary>
        private uint?  m_MaxDataSetWritersPerGroup;
        #endregion

        #region Field declarations for the MaxFieldsPerDataSet variable
        private uint m_MaxFieldsPerDataSet;
        #endregion

        #region Field declarations for the MaxNetworkMessageSizeBroker variable
        /// <summary>
        /// An explicit 0 stored here is a value and is distinct from null.
        /// </summary>
        private uint?  m_MaxNetworkMessageSizeBroker;
        #endregion

        #region Field declarations for the MaxNetworkMessageSizeDatagram variable
        private uint?  m_MaxNetworkMessageSizeDatagram;
        #endregion

        #region Field declarations for the MaxPublishedDataSets variable
        private uint?  m_MaxPublishedDataSets;
        #endregion

        #region Field declarations for the MaxPubSubConnections variable
        /// <summary>
        /// Plain uint again, copied from a template without a null check.
        /// </summary>
        private uint m_MaxPubSubConnections;
        #endregion

        #region Field declarations for the MaxPushTargets variable
        private uint?  m_MaxPushTargets;
        #endregion

        #region Field declarations for the MaxReaderGroups variable
        private uint m_MaxReaderGroups;
        #endregion

        #region Field declarations for the MaxSecurityGroups variable
        /// <summary>
        /// Optional like the other uint? fields, so readers must handle the absent case before
        /// using the number.
        /// </summary>
        private uint?  m_MaxSecurityGroups;
        #endregion

        #region Field declarations for the MaxStandaloneSubscribedDataSets variable
        private uint?  m_MaxStandaloneSubscribedDataSets;
        #endregion

        #region Field declarations for the MaxWriterGroups variable
        private uint m_MaxWriterGroups;
        #endregion

        #region Field declarations for the SupportSecurityKeyPull variable
        /// <summary>
        /// bool? gives three states: true, false, or null for unknown.
        /// </summary>
        private bool?  m_SupportSecurityKeyPull;
        #endregion

        #region Field declarations for the SupportSecurityKeyPush variable
        private bool?  m_SupportSecurityKeyPush;
        #endregion

        #region Field declarations for the SupportSecurityKeyServer variable
        private bool?  m_SupportSecurityKeyServer;
        #endregion

        #endregion
        /// <summary>
        /// Passes nulls to the template constructor, so every uint starts at 0 and every nullable
        /// starts at null.
        /// </summary>
        public PubSubCapabilitiesModel()
        : this(null, null)
        { }

        /// <summary>
        /// base(template) runs before this body, so the base part is already copied when these
        /// properties are set. The second parameter is never read.
        /// </summary>
        public PubSubCapabilitiesModel(
            PubSubCapabilitiesModel template,
            DummyArgument dummy = null)
            : base(template)
        {
            if (template != null)
            {
                // Non-nullable limits are copied without a check because they always carry a
                // value; a template holding 0 passes on 0.
                MaxDataSetReaders = template.MaxDataSetReaders;
                MaxDataSetWriters = template.MaxDataSetWriters;

                // Guarded copy: if the template's MaxDataSetWritersPerGroup is null, the setter is
                // skipped and the field keeps its initial null. The stored result is the same as
                // copying null, but no SetField call is made.
                if (template.MaxDataSetWritersPerGroup != null)
                {
                    MaxDataSetWritersPerGroup = template.MaxDataSetWritersPerGroup;
                }

                MaxFieldsPerDataSet = template.MaxFieldsPerDataSet;

                if (template.MaxNetworkMessageSizeBroker != null)
                {
                    MaxNetworkMessageSizeBroker = template.MaxNetworkMessageSizeBroker;
                }

                if (template.MaxNetworkMessageSizeDatagram != null)
                {
                    MaxNetworkMessageSizeDatagram = template.MaxNetworkMessageSizeDatagram;
                }

                if (template.MaxPublishedDataSets != null)
                {
                    MaxPublishedDataSets = template.MaxPublishedDataSets;
                }

                // Unguarded like the other plain limits; it sits between nullable ones in the copy
                // order, and the order has no effect because each property is independent.
                MaxPubSubConnections = template.MaxPubSubConnections;

                if (template.MaxPushTargets != null)
                {
                    MaxPushTargets = template.MaxPushTargets;
                }

                MaxReaderGroups = template.MaxReaderGroups;

                if (template.MaxSecurityGroups != null)
                {
                    MaxSecurityGroups = template.MaxSecurityGroups;
                }

                if (template.MaxStandaloneSubscribedDataSets != null)
                {
                    MaxStandaloneSubscribedDataSets = template.MaxStandaloneSubscribedDataSets;
                }

                MaxWriterGroups = template.MaxWriterGroups;

                // The three security-key flags follow the same rule: a template holding false is
                // copied as false, and only null is skipped.
                if (template.SupportSecurityKeyPull != null)
                {
                    SupportSecurityKeyPull = template.SupportSecurityKeyPull;
                }

                if (template.SupportSecurityKeyPush != null)
                {
                    SupportSecurityKeyPush = template.SupportSecurityKeyPush;
                }

                if (template.SupportSecurityKeyServer != null)
                {
                    SupportSecurityKeyServer = template.SupportSecurityKeyServer;
                }
            }
        }

        #region Instance declarations for the MaxDataSetReaders variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint MaxDataSetReaders
        {
            get
            {
                // Returns the backing field directly, with no lookup or conversion; the same holds
                // for every getter in this class.
                return m_MaxDataSetReaders;
            }

            set
            {
                // nameof keeps the name passed to SetField in step with the property if it is
                // renamed.
                SetField(ref m_MaxDataSetReaders, value, nameof(MaxDataSetReaders));
            }
        }

        #endregion

        #region Instance declarations for the MaxDataSetWriters variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint MaxDataSetWriters
        {
            get
            {
                return m_MaxDataSetWriters;
            }

            set
            {
                SetField(ref m_MaxDataSetWriters, value, nameof(MaxDataSetWriters));
            }
        }

        #endregion

        #region Instance declarations for the MaxDataSetWritersPerGroup variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxDataSetWritersPerGroup
        {
            get
            {
                return m_MaxDataSetWritersPerGroup;
            }

            set
            {
                // Accepts null, which turns the optional limit back to absent.
                SetField(ref m_MaxDataSetWritersPerGroup, value, nameof(MaxDataSetWritersPerGroup));
            }
        }

        #endregion

        #region Instance declarations for the MaxFieldsPerDataSet variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint MaxFieldsPerDataSet
        {
            get
            {
                return m_MaxFieldsPerDataSet;
            }

            set
            {
                SetField(ref m_MaxFieldsPerDataSet, value, nameof(MaxFieldsPerDataSet));
            }
        }

        #endregion

        #region Instance declarations for the MaxNetworkMessageSizeBroker variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxNetworkMessageSizeBroker
        {
            get
            {
                return m_MaxNetworkMessageSizeBroker;
            }

            set
            {
                // Writing 0 stores 0, not null; only an explicit null clears the value.
                SetField(ref m_MaxNetworkMessageSizeBroker, value, nameof(MaxNetworkMessageSizeBroker));
            }
        }

        #endregion

        #region Instance declarations for the MaxNetworkMessageSizeDatagram variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxNetworkMessageSizeDatagram
        {
            get
            {
                return m_MaxNetworkMessageSizeDatagram;
            }

            set
            {
                SetField(ref m_MaxNetworkMessageSizeDatagram, value, nameof(MaxNetworkMessageSizeDatagram));
            }
        }

        #endregion

        #region Instance declarations for the MaxPublishedDataSets variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxPublishedDataSets
        {
            get
            {
                return m_MaxPublishedDataSets;
            }

            set
            {
                SetField(ref m_MaxPublishedDataSets, value, nameof(MaxPublishedDataSets));
            }
        }

        #endregion

        #region Instance declarations for the MaxPubSubConnections variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint MaxPubSubConnections
        {
            get
            {
                return m_MaxPubSubConnections;
            }

            set
            {
                // Takes any uint; no range check is made here beyond what SetField may do.
                SetField(ref m_MaxPubSubConnections, value, nameof(MaxPubSubConnections));
            }
        }

        #endregion

        #region Instance declarations for the MaxPushTargets variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxPushTargets
        {
            get
            {
                return m_MaxPushTargets;
            }

            set
            {
                SetField(ref m_MaxPushTargets, value, nameof(MaxPushTargets));
            }
        }

        #endregion

        #region Instance declarations for the MaxReaderGroups variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint MaxReaderGroups
        {
            get
            {
                return m_MaxReaderGroups;
            }

            set
            {
                // Same pattern as the other plain limits: field, value and property name go to
                // SetField.
                SetField(ref m_MaxReaderGroups, value, nameof(MaxReaderGroups));
            }
        }

        #endregion

        #region Instance declarations for the MaxSecurityGroups variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxSecurityGroups
        {
            get
            {
                return m_MaxSecurityGroups;
            }

            set
            {
                SetField(ref m_MaxSecurityGroups, value, nameof(MaxSecurityGroups));
            }
        }

        #endregion

        #region Instance declarations for the MaxStandaloneSubscribedDataSets variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint?  MaxStandaloneSubscribedDataSets
        {
            get
            {
                return m_MaxStandaloneSubscribedDataSets;
            }

            set
            {
                // Nullable setter; a null written here matches the state of a freshly built
                // instance.
                SetField(ref m_MaxStandaloneSubscribedDataSets, value, nameof(MaxStandaloneSubscribedDataSets));
            }
        }

        #endregion

        #region Instance declarations for the MaxWriterGroups variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public uint MaxWriterGroups
        {
            get
            {
                return m_MaxWriterGroups;
            }

            set
            {
                // Last of the plain uint limits; its copy from a template is unconditional.
                SetField(ref m_MaxWriterGroups, value, nameof(MaxWriterGroups));
            }
        }

        #endregion

        #region Instance declarations for the SupportSecurityKeyPull variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public bool?  SupportSecurityKeyPull
        {
            get
            {
                return m_SupportSecurityKeyPull;
            }

            set
            {
                // Writing null returns the flag to its unknown state, as opposed to false.
                SetField(ref m_SupportSecurityKeyPull, value, nameof(SupportSecurityKeyPull));
            }
        }

        #endregion

        #region Instance declarations for the SupportSecurityKeyPush variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public bool?  SupportSecurityKeyPush
        {
            get
            {
                return m_SupportSecurityKeyPush;
            }

            set
            {
                SetField(ref m_SupportSecurityKeyPush, value, nameof(SupportSecurityKeyPush));
            }
        }

        #endregion

        #region Instance declarations for the SupportSecurityKeyServer variable
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = Namespaces.Opc_Ua)]
        public bool?  SupportSecurityKeyServer
        {
            get
            {
                return m_SupportSecurityKeyServer;
            }

            set
            {
                // Like the other flags, it keeps whichever of the three states is written.
                SetField(ref m_SupportSecurityKeyServer, value, nameof(SupportSecurityKeyServer));
            }
        }

        #endregion

    }
    #endregion
}
