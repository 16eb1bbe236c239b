/*
 * Holds twelve optional per-call limits as nullable unsigned integers, and each property stores
 * its value through the base class SetField together with its own name. The template constructor
 * copies every limit the template has set and leaves the rest null, so a copied model holds the
 * same set limits as its template. Null means a limit was never assigned, while 0 is an ordinary
 * value that is kept and copied like any other.
 */
using System;
using NormeTra.UaBase;
using NormeTra.UaSchema;
using NormeTra.UaServer;

namespace NormeTra.UaServer
{
    #region OperationLimitsModel Class

    /// <summary>
    /// A folder in the UA information model.
    /// </summary>
    [UaTypeDefinition(NodeId = 11564, NamespaceUri = Namespaces.OpcUa)]
    public class OperationLimitsModel : FolderModel
    {
        /// <summary>
        /// Each field backs exactly one property below and starts as null. Its getter reads it
        /// directly, and it is written only through SetField in its setter.
        /// </summary>
        private UInt32? m_maxMonitoredItemsPerCall;
        private UInt32? m_maxNodesPerBrowse;
        private UInt32? m_maxNodesPerHistoryReadData;
        private UInt32? m_maxNodesPerHistoryReadEvents;
        private UInt32? m_maxNodesPerHistoryUpdateData;
        private UInt32? m_maxNodesPerHistoryUpdateEvents;
        private UInt32? m_maxNodesPerMethodCall;
        private UInt32? m_maxNodesPerNodeManagement;
        private UInt32? m_maxNodesPerRead;
        private UInt32? m_maxNodesPerRegisterNodes;
        private UInt32? m_maxNodesPerTranslateBrowsePathsToNodeIds;
        /// <summary>
        /// Adding a limit takes three matching pieces: a field here, a property below and a copy
        /// step in the template constructor. Without the copy step, instances built from a template
        /// would lose that limit.
        /// </summary>
        private UInt32? m_maxNodesPerWrite;

        #region Constructors

        /// <summary>
        /// Initializes the instance with the default values.
        /// </summary>
        public OperationLimitsModel()
        :
            this((OperationLimitsModel)null)
        {
        }

        /// <summary>
        /// Initializes the instance with the values contained in the template. 
        /// </summary>
        public OperationLimitsModel(
            OperationLimitsModel template,
            DummyArgument dummy = null)
        :
            base(template, null)
        {
            // A null template leaves all twelve limits null, which is also what the default
            // constructor produces, since it passes null here.
            if (template != null)
            {
                // Each limit is copied only when the template holds a value. Because the fields
                // start null, skipping null values gives the same result while calling SetField
                // only for real values. For example, a template with MaxNodesPerRead = 1000 and
                // every other limit null yields a copy whose MaxNodesPerRead is 1000 and whose
                // other limits stay null.
                if (template.MaxMonitoredItemsPerCall != null)
                {
                    // Assigning through the property rather than the field sends the copied value
                    // through SetField, just as any later assignment would.
                    MaxMonitoredItemsPerCall = template.MaxMonitoredItemsPerCall;
                }

                if (template.MaxNodesPerBrowse != null)
                {
                    MaxNodesPerBrowse = template.MaxNodesPerBrowse;
                }

                if (template.MaxNodesPerHistoryReadData != null)
                {
                    MaxNodesPerHistoryReadData = template.MaxNodesPerHistoryReadData;
                }

                if (template.MaxNodesPerHistoryReadEvents != null)
                {
                    MaxNodesPerHistoryReadEvents = template.MaxNodesPerHistoryReadEvents;
                }

                // A value of 0 is not null, so it is copied like any other.
                if (template.MaxNodesPerHistoryUpdateData != null)
                {
                    MaxNodesPerHistoryUpdateData = template.MaxNodesPerHistoryUpdateData;
                }

                if (template.MaxNodesPerHistoryUpdateEvents != null)
                {
                    MaxNodesPerHistoryUpdateEvents = template.MaxNodesPerHistoryUpdateEvents;
                }

                if (template.MaxNodesPerMethodCall != null)
                {
                    MaxNodesPerMethodCall = template.MaxNodesPerMethodCall;
                }

                if (template.MaxNodesPerNodeManagement != null)
                {
                    MaxNodesPerNodeManagement = template.MaxNodesPerNodeManagement;
                }

                if (template.MaxNodesPerRead != null)
                {
                    MaxNodesPerRead = template.MaxNodesPerRead;
                }

                if (template.MaxNodesPerRegisterNodes != null)
                {
                    MaxNodesPerRegisterNodes = template.MaxNodesPerRegisterNodes;
                }

                if (template.MaxNodesPerTranslateBrowsePathsToNodeIds != null)
                {
                    MaxNodesPerTranslateBrowsePathsToNodeIds = template.MaxNodesPerTranslateBrowsePathsToNodeIds;
                }

                // The checks are independent of each other, so their order does not change the
                // result.
                if (template.MaxNodesPerWrite != null)
                {
                    MaxNodesPerWrite = template.MaxNodesPerWrite;
                }
            }
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// The maximum number of monitored items per call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxMonitoredItemsPerCall
        {
            // The getter returns the stored value as is, null included, with no fallback to a
            // default limit.
            get { return m_maxMonitoredItemsPerCall; }
            // The third SetField argument repeats the property's name as text, so renaming the
            // property alone would leave the old name here.
            set { SetField(ref m_maxMonitoredItemsPerCall, value, "MaxMonitoredItemsPerCall"); }
        }

        /// <summary>
        /// The maximum number of nodes per browse call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerBrowse
        {
            get { return m_maxNodesPerBrowse; }
            // The setter takes UInt32?, so null can be assigned as well as any value from 0 to
            // 4294967295.
            set { SetField(ref m_maxNodesPerBrowse, value, "MaxNodesPerBrowse"); }
        }

        /// <summary>
        /// The maximum number of nodes per history read data call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerHistoryReadData
        {
            get { return m_maxNodesPerHistoryReadData; }
            set { SetField(ref m_maxNodesPerHistoryReadData, value, "MaxNodesPerHistoryReadData"); }
        }

        /// <summary>
        /// The maxNodesPerHistoryReadEvents.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerHistoryReadEvents
        {
            get { return m_maxNodesPerHistoryReadEvents; }
            set { SetField(ref m_maxNodesPerHistoryReadEvents, value, "MaxNodesPerHistoryReadEvents"); }
        }

        /// <summary>
        /// The maximum number of nodes per update history data call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerHistoryUpdateData
        {
            get { return m_maxNodesPerHistoryUpdateData; }
            // The field and the name given to SetField differ only in prefix and capitalization, a
            // pattern shared by all twelve setters.
            set { SetField(ref m_maxNodesPerHistoryUpdateData, value, "MaxNodesPerHistoryUpdateData"); }
        }

        /// <summary>
        /// The maxNodesPerHistoryUpdateEvents.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerHistoryUpdateEvents
        {
            get { return m_maxNodesPerHistoryUpdateEvents; }
            set { SetField(ref m_maxNodesPerHistoryUpdateEvents, value, "MaxNodesPerHistoryUpdateEvents"); }
        }

        /// <summary>
        /// The maximum number of nodes per method call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerMethodCall
        {
            get { return m_maxNodesPerMethodCall; }
            set { SetField(ref m_maxNodesPerMethodCall, value, "MaxNodesPerMethodCall"); }
        }

        /// <summary>
        /// The maximum number of nodes per node management call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerNodeManagement
        {
            get { return m_maxNodesPerNodeManagement; }
            set { SetField(ref m_maxNodesPerNodeManagement, value, "MaxNodesPerNodeManagement"); }
        }

        /// <summary>
        /// The maximum number of nodes per read call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerRead
        {
            // Each getter hands back its field directly, so reading a limit never changes it and
            // never goes through SetField.
            get { return m_maxNodesPerRead; }
            set { SetField(ref m_maxNodesPerRead, value, "MaxNodesPerRead"); }
        }

        /// <summary>
        /// The maximum number of nodes per register nodes call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerRegisterNodes
        {
            get { return m_maxNodesPerRegisterNodes; }
            set { SetField(ref m_maxNodesPerRegisterNodes, value, "MaxNodesPerRegisterNodes"); }
        }

        /// <summary>
        /// The maximum number of nodes per translate browse paths call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerTranslateBrowsePathsToNodeIds
        {
            get { return m_maxNodesPerTranslateBrowsePathsToNodeIds; }
            // This class applies no range check before SetField, so any UInt32 value, including 0,
            // is passed on.
            set { SetField(ref m_maxNodesPerTranslateBrowsePathsToNodeIds, value, "MaxNodesPerTranslateBrowsePathsToNodeIds"); }
        }

        /// <summary>
        /// The maximum number of nodes per write call.
        /// </summary>
        [UaInstanceDeclaration(NamespaceUri = Namespaces.OpcUa)]
        public UInt32? MaxNodesPerWrite
        {
            get { return m_maxNodesPerWrite; }
            // This is the last of the twelve limits, and the constructor copies it in its final
            // check like the rest.
            set { SetField(ref m_maxNodesPerWrite, value, "MaxNodesPerWrite"); }
        }
        #endregion
    }
    #endregion
}
