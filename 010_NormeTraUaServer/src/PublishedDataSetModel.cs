/*
 * Holds the common state of a published data set: name, folder path, configuration version,
 * metadata and extension fields. The internal constructor builds it from a
 * PublishedDataSetDataType, and ToDataType turns it back into one. Update accepts a new
 * configuration only for the same folder, then replaces the metadata and reconciles the extension
 * fields. Subscribe must come from a derived class; derived writers call RegisterWriter and
 * UnregisterWriter around each subscription, and IsConnected is true while that count is nonzero
 * and Release has not been called.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

using NormeTra.UaBase;

#endregion

namespace NormeTra.UaServer
{
    /// <summary>
    /// Stores an instance of the PublishedDataSetType ObjectType.
    /// </summary>
    [UaAutoNodeVersion]
    [UaTypeDefinition(NodeId = 14509, NamespaceUri = "http://opcfoundation.org/UA/")]
    public class PublishedDataSetModel : BaseObjectModel, IPublishedDataSet
    {
        #region Constructors
        /// <remarks />
        public PublishedDataSetModel()
        : this(null)
        {
        }

        /// <remarks />
        public PublishedDataSetModel(PublishedDataSetModel template, DummyArgument dummy = null)
        : base(template)
        {
            if (template != null)
            {
                var configurationVersion = template.ConfigurationVersion;
                // Clone gives the copy its own configuration version, and CyclicDataSet and
                // DataSetClassId below are copied only when set. Name, DataSetFolder and
                // VariableService are get-only and assigned only by the internal constructor, so a
                // copy made from a template leaves them null.
                ConfigurationVersion = configurationVersion == null ? null : configurationVersion.Clone() as ConfigurationVersionDataType;

                if (template.CyclicDataSet != null)
                {
                    CyclicDataSet = template.CyclicDataSet;
                }

                if (template.DataSetClassId != null)
                {
                    DataSetClassId = template.DataSetClassId;
                }

                var dataSetMetaData = template.DataSetMetaData;
                DataSetMetaData = dataSetMetaData == null ? null : dataSetMetaData.Clone() as DataSetMetaDataType;

                if (template.ExtensionFields != null)
                {
                    ExtensionFields = new ExtensionFieldsModel(template.ExtensionFields);
                }
            }
        }
        #endregion

        /// <inheritdoc />
        [UaInstanceDeclaration(AttributeId = 1, IsAttribute = true)]
        public NodeId NodeId { get; set; }

        #region Constructors
        /// <remarks />
        internal PublishedDataSetModel(IPubSubVariableService variableService, PublishedDataSetDataType configuration)
        :
            this()
        {
            // The chained constructor runs with a null template, so nothing is copied before these
            // assignments.
            ExtensionFields     = new ExtensionFieldsModel();
            VariableService     = variableService;
            // configuration.DataSetMetaData must not be null; the configuration version is taken
            // from the metadata.
            ConfigurationVersion= configuration.DataSetMetaData.ConfigurationVersion;
            // A null folder becomes an empty array, which Update and FullPath then compare and
            // extend.
            DataSetFolder       = configuration.DataSetFolder?.ToArray() ?? Array.Empty<string>();
            DataSetMetaData     = configuration.DataSetMetaData;
            Name                = configuration.Name;

            if (configuration.ExtensionFields != null)
            {
                foreach (var item in configuration.ExtensionFields)
                {
                    // TryAdd keeps the first value when the configuration repeats a key.
                    ExtensionFields.TryAdd(item.Key, item.Value.Value);
                }
            }
        }

        /// <returns>event result StatusCode</returns>
        internal virtual StatusCode Update(PublishedDataSetDataType configuration)
        {
            // A null folder counts as empty. Moving the data set is refused: any difference in
            // folder elements or their order returns BadRequestNotAllowed and changes nothing.
            var folder = configuration.DataSetFolder ?? Array.Empty<string>();

            if (DataSetFolder.SequenceEqual(folder))
            {
                // Only the metadata is replaced; ConfigurationVersion, Name and DataSetFolder keep
                // their values.
                DataSetMetaData = configuration.DataSetMetaData;

                // Keys seen in the new configuration. Example: fields A and B exist and the new
                // list is A=5, C=1, A=7; A becomes 5, C is added, the second A is ignored, and B
                // is removed below.
                var keys = new HashSet<QualifiedName>();

                if (configuration.ExtensionFields != null)
                {
                    foreach (var item in configuration.ExtensionFields)
                    {
                        // The new configuration replaces the fields in the bound model: an existing
                        // key takes the new value, and the first value wins for a duplicate key.
                        if (keys.Add(item.Key) && !ExtensionFields.TryAdd(item.Key, item.Value.Value))
                        {
                            ExtensionFields.First(f => f.Key == item.Key).Value = item.Value.Value;
                        }
                    }
                }

                // Fields missing from the new configuration are removed.
                foreach (var field in ExtensionFields.Where(f => !keys.Contains(f.Key)).ToList())
                {
                    // The ToList snapshot above lets entries be removed while the selection is
                    // being iterated.
                    ExtensionFields.Remove(field.Key);
                }

                return StatusCodes.Good;
            }

            return StatusCodes.BadRequestNotAllowed;
        }

        internal virtual IDataSetMessageSource Subscribe(uint keyFrameCount, uint startSequenceNumber, string[] preferredLocales, NodeId[] roles)
        {
            // Derived classes must override this; PublishedDataItemsModel does.
            throw new NotSupportedException("Use a derived class that does actually implement this method!");
        }

        /// <summary>
        /// The interface call goes through the virtual method, so the derived override is the one
        /// that runs.
        /// </summary>
        IDataSetMessageSource IPublishedDataSet.Subscribe(uint keyFrameCount, uint startSequenceNumber, string[] preferredLocales, NodeId[] roles) => Subscribe(keyFrameCount, startSequenceNumber, preferredLocales, roles);
        #endregion

        #region usage counter logic
        /// <summary>
        /// This function is part of the consumer API of PublishedDataSet. Do not use this function in derived classes unless you know exactly what you are doing!
        /// </summary>
        private protected void RegisterWriter()
        {
            // Interlocked keeps the count correct when subscriptions start and end on different
            // threads.
            Interlocked.Increment(ref m_usageCount);
        }

        /// <summary>
        /// This function is part of the consumer API of PublishedDataSet. Do not use this function in derived classes unless you know exactly what you are doing!
        /// </summary>
        private protected void UnregisterWriter()
        {
            Interlocked.Decrement(ref m_usageCount);
        }

        internal void Release()
        {
            // Once set, IsConnected reports false whatever the usage count; the count itself is
            // left unchanged.
            m_disconnected = true;
        }
        #endregion

        internal virtual PublishedDataSetDataType ToDataType(PubSubDataTypeFlags flags)
        {
            // Each extension field becomes a key-value pair with its value wrapped in a Variant;
            // without an extension-fields model, the result has none. Folder and metadata are
            // passed by reference, not copied.
            var fields = ExtensionFields == null
                ? null
                : new KeyValuePairCollection(from f in ExtensionFields select new KeyValuePair() { Key = f.Key, Value = new Variant(f.Value) });

            var result = new PublishedDataSetDataType()
            {
                DataSetFolder = DataSetFolder,
                DataSetMetaData = DataSetMetaData,
                Name = Name,
                ExtensionFields = fields,
            };

            return result;
        }

        #region Public Properties
        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ConfigurationVersionDataType ConfigurationVersion
        {
            get
            {
                return m_ConfigurationVersion;
            }

            set
            {
                SetField(ref m_ConfigurationVersion, value, nameof(ConfigurationVersion));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public bool? CyclicDataSet
        {
            get
            {
                return m_CyclicDataSet;
            }

            set
            {
                SetField(ref m_CyclicDataSet, value, nameof(CyclicDataSet));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public Uuid? DataSetClassId
        {
            get
            {
                return m_DataSetClassId;
            }

            set
            {
                SetField(ref m_DataSetClassId, value, nameof(DataSetClassId));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public DataSetMetaDataType DataSetMetaData
        {
            get
            {
                return m_DataSetMetaData;
            }

            set
            {
                SetField(ref m_DataSetMetaData, value, nameof(DataSetMetaData));
            }
        }

        /// <remarks />
        [UaInstanceDeclaration(NamespaceUri = "http://opcfoundation.org/UA/")]
        public ExtensionFieldsModel ExtensionFields { get; set; }
        #endregion

        #region Private Fields
        private ConfigurationVersionDataType m_ConfigurationVersion;
        private bool? m_CyclicDataSet;
        private Uuid? m_DataSetClassId;
        private DataSetMetaDataType m_DataSetMetaData;
        #endregion

        #region Public Properties
        /// <inheritdoc />
        public string Name { get; }
        #endregion

        #region Private Properties
        private protected IPubSubVariableService VariableService { get; }
        #endregion

        #region Public Properties
        /// <inheritdoc />
        public string[] DataSetFolder { get; }

        /// <inheritdoc />
        public bool IsConnected => m_usageCount != 0 && !m_disconnected;

        /// <inheritdoc />
        public IEnumerable<string> FullPath
        {
            get
            {
                // Builds a new list on each call, the folder elements followed by the name.
                // Example: folder Plant, Line1 and name Temps give Plant, Line1, Temps.
                var path = DataSetFolder?.ToList() ?? new List<string>();
                path.Add(Name);
                return path;
            }
        }

        /// <summary>
        /// Number of live subscriptions, changed only through Interlocked by RegisterWriter and
        /// UnregisterWriter.
        /// </summary>
        private int m_usageCount;

        private bool m_disconnected;
        #endregion
    }
}
