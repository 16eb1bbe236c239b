/*
 * Builds generic definitions of the server's data types and caches them, so that binary
 * ExtensionObject bodies can be decoded without compiled classes. Lookups first check a dictionary
 * under m_dictionaryLock; it is keyed both by data type id and by each encoding id. On a miss the
 * caller takes a one-slot semaphore and the server's operation limits are read once. The fetch
 * then reads DataTypeDefinition and BrowseName attributes and walks unknown field and supertype
 * ids level by level. Simple and enumerated types are resolved by climbing HasSubtype parents
 * until a cached built-in type is reached. The fetch then translates the Default Binary, XML and
 * JSON encoding paths and inserts the finished structures. Decoding recurses into nested
 * ExtensionObject fields, first from the cache only and then with fetching, and a connection
 * status handler clears or remaps the cache after a reconnect.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using NormeTra.UaBase;

#endregion Using Directives

namespace NormeTra.UaClient
{
    using TraceBase = NormeTra.UaBase.TraceBase<TraceClientModuleInfo>;

    /// <summary>
    /// This class manages the DataTypeDefinition and the corresponding encoding id for all DataTypes. These informations are requested from the server when required and cached for later use.
    /// </summary>
    public class DataTypeDefinitionManager : IDisposable
    {

        #region Ctor

        /// <summary>
        /// Initializes a new instance of <see cref="DataTypeDefinitionManager"/>
        /// </summary>
        /// <param name="session">The session</param>
        /// <param name="behavior">The reconnect behavior. See <see cref="ReconnectBehavior"/>.</param>
        /// <param name="configuration">The configuration which defines whether to load DataType information from the .NET classes or from DataType descriptions. See <see cref="DataTypeDefinitionManagerConfiguration"/>.</param>
        public DataTypeDefinitionManager(Session session, ReconnectBehavior behavior = ReconnectBehavior.ClearCacheOnNamespaceTableChange, DataTypeDefinitionManagerConfiguration configuration = DataTypeDefinitionManagerConfiguration.Default)
        {
            // The null check runs before the entry trace, because the trace reads
            // session.SessionId and would otherwise fail with a NullReferenceException instead of
            // the documented ArgumentNullException.
            if (session == null)
            {
                throw new ArgumentNullException(nameof(session));
            }

            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}({session.SessionId}, {behavior}, {configuration})");
            }
            try
            {
                // The session is stored but not owned: Dispose only unsubscribes from its events
                // and never disposes it.
                m_session = session;
                m_configuration = configuration;
                m_reconnectBehavior = behavior;
                // This namespace table snapshot is the "old" table that ConnectionStatusUpdate
                // compares with the session's table after a reconnect, to decide whether cached
                // ids must be cleared or remapped.
                m_namespaceUris = m_session.NamespaceUris;
                // With a count of one, only one server fetch can run at a time. That keeps two
                // callers from building the same type and both calling AddDataType, where
                // Dictionary.Add would throw on the second insert of the same key.
                m_semaphore = new SemaphoreSlim(1);
                // The dictionary must be seeded before any lookup, because the supertype walk in
                // GetBuiltInTypesRecAsync stops only when it reaches an id that is already cached.
                InitializeDictionary();
                // The DataTypeManager and converter are needed only by
                // GetStructureFromDictionaryAsync, so they are created for the two configurations
                // that may read the type dictionary. DataTypeDefinitionOnly leaves both null until
                // SetConfiguration switches to another mode.
                if (configuration == DataTypeDefinitionManagerConfiguration.Default || configuration == DataTypeDefinitionManagerConfiguration.DataTypeDictionaryOnly)
                {
                    m_dataTypeManager = new DataTypeManager(session);
                    m_converter = new GenericDataTypeDefinitionCoverter();
                }
                // The handler is attached last, after every field it reads is set, so a status
                // change raised right away cannot see a half-built instance.
                m_session.ConnectionStatusUpdate += ConnectionStatusUpdate;

            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}");
                }
            }
        }
        #endregion Ctor

        #region IDisposable

        /// <summary>
        /// Releases all resources used by the <see cref="DataTypeDefinitionManager"/>.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // The m_disposed flag makes Dispose idempotent: a second call skips every step, so the
            // DataTypeManager and semaphore are not disposed twice.
            if (!m_disposed)
            {
                if (disposing)
                {
                    // Unsubscribing first stops the session from calling ConnectionStatusUpdate
                    // into an instance whose dictionary and semaphore are being torn down.
                    m_session.ConnectionStatusUpdate -= ConnectionStatusUpdate;

                    if (m_dataTypeManager != null)
                    {
                        // The field is set to null after disposal, so the null checks in
                        // ClearCache and SetConfiguration treat the manager as absent.
                        m_dataTypeManager.Dispose();
                        m_dataTypeManager = null;
                    }

                    m_dataTypes.Clear();

                    // After this, the public async lookups throw ObjectDisposedException as soon
                    // as they wait on the semaphore. Only a pure cache hit still returns, because
                    // it never touches the semaphore.
                    m_semaphore.Dispose();
                }

                m_disposed = true;
            }
        }

        /// <summary>
        /// Disposes the <see cref="DataTypeDefinitionManager"/>
        /// </summary>
        public void Dispose()
        {
            // Runs the managed cleanup path with disposing set to true. Only this path
            // unsubscribes from the session and releases the DataTypeManager and semaphore.
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion IDisposable

        #region DataTypeDefinitionDictionary Methods

        /// <summary>
        /// Sets the configuration. See <see cref="DataTypeDefinitionManagerConfiguration"/>.
        /// </summary>
        /// <param name="configuration">The configuration. See <see cref="DataTypeDefinitionManagerConfiguration"/>.</param>
        public void SetConfiguration(DataTypeDefinitionManagerConfiguration configuration)
        {
            // The new configuration is read only when the next cache miss reaches
            // GetStructureDefinitionFromDataTypeIdInternalAsync. Definitions already cached stay
            // in place whatever mode built them.
            m_configuration = configuration;

            // Switching from DataTypeDefinitionOnly to a mode that may read the type dictionary
            // creates the missing DataTypeManager here. Switching the other way keeps an existing
            // instance, which then goes unused.
            if (m_dataTypeManager == null && configuration != DataTypeDefinitionManagerConfiguration.DataTypeDefinitionOnly)
            {
                m_dataTypeManager = new DataTypeManager(Session);
                m_converter = new GenericDataTypeDefinitionCoverter();
            }

            if (TraceBase.IncludeInfo)
            {
                TraceBase.Info($"{nameof(DataTypeDefinitionManager)}: Set configuration to {configuration}.");
            }
        }

        /// <summary>
        /// Sets the reconnect behavior
        /// </summary>
        /// <param name="behavior">The new reconnect behavior. See <see cref="ReconnectBehavior"/>.</param>
        [Obsolete("Call SetReconnectBehavior instead")]
        public void SetReconnectBevaior(ReconnectBehavior behavior)
        {
            // Kept only so existing callers compile; the misspelled name forwards unchanged to
            // SetReconnectBehavior.
            SetReconnectBehavior(behavior);
        }

        /// <summary>
        /// Sets the reconnect behavior
        /// </summary>
        /// <param name="behavior">The new reconnect behavior. See <see cref="ReconnectBehavior"/>.</param>
        public void SetReconnectBehavior(ReconnectBehavior behavior)
        {
            // Only the next reconnect that ConnectionStatusUpdate handles reads this value; the
            // current cache is not touched.
            m_reconnectBehavior = behavior;

            if (TraceBase.IncludeInfo)
            {
                TraceBase.Info($"{nameof(DataTypeDefinitionManager)}: Set ReconnectBehavior to {behavior}.");
            }
        }

        /// <summary>
        /// Clears the cache.
        /// </summary>
        public void ClearCache()
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ClearCache)}");
            }
            try
            {
                // The clear runs under the lock, so a concurrent TryGetDataType never sees the
                // dictionary half emptied.
                lock (m_dictionaryLock)
                {
                    m_dataTypes.Clear();
                }
                // InitializeDictionary puts a fresh dictionary in m_dataTypes, seeds the built-in
                // types again and sets m_cacheIsClear. A reconnect right after this finds nothing
                // to remap.
                InitializeDictionary();

                // A fresh DataTypeManager replaces the old one only when one already existed, so a
                // manager running in DataTypeDefinitionOnly mode stays without one.
                if (m_dataTypeManager != null)
                {
                    m_dataTypeManager.Dispose();
                    m_dataTypeManager = new DataTypeManager(Session);
                    m_converter = new GenericDataTypeDefinitionCoverter();
                }

                if (TraceBase.IncludeInfo)
                {
                    TraceBase.Info($"{nameof(DataTypeDefinitionManager)}: Cache cleared.");
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ClearCache)}");
                }
            }
        }
        #endregion DataTypeDefinitionDictionary Methods

        #region Data types

        /// <summary>
        /// Scratch record for one data type during a single fetch. It carries the server's
        /// definition, name, supertype and encoding ids, plus the
        /// GenericStructuredDataTypeDefinition that CreateAndAddStructure fills in later. Fetch
        /// methods find records by matching NodeId in the running list.
        /// </summary>
        private class DataTypeRequestedData
        {
            public NodeId NodeId { get; set; }
            public string Name { get; set; }
            public DataTypeDefinitionDataType DataTypeDefinition { get; set; }
            /// <summary>
            /// Set only for structure definitions. It stays null for simple types, enums and the
            /// DataTypeDictionaryOnly path, and CreateAndAddStructure then links no supertype.
            /// </summary>
            public NodeId SuperTypeId { get; set; }
            /// <summary>
            /// These three stay null when TranslateBrowsePath finds no such encoding, and
            /// AddDataType then adds no key for them.
            /// </summary>
            public NodeId BinaryEncodingId { get; set; }
            public NodeId XmlEncodingId { get; set; }
            public NodeId JsonEncodingId { get; set; }
            /// <summary>
            /// This empty shell is attached before its fields are resolved, so other structures
            /// fetched in the same pass can reference it. Because every reference is to the same
            /// object, it is complete once CreateAndAddStructure reaches it.
            /// </summary>
            public GenericStructuredDataTypeDefinition GenericStructureDefinition { get; set; }
        }

        /// <summary>
        /// Two lists kept in step: index i in both belongs to the i-th requested data type.
        /// BuiltInTypes[i] stays Null until an ancestor found in the cache gives its type, and
        /// IntermediateDataTypeIds[i] holds the id whose parent will be browsed next.
        /// </summary>
        private class GetBuiltInTypeData
        {
            public List<BuiltInType> BuiltInTypes { get; set; }
            public List<NodeId> IntermediateDataTypeIds { get; set; }
        }
        #endregion Data types

        #region Public Properties

        /// <summary>
        /// Gets the session
        /// </summary>
        public Session Session => m_session;

        /// <summary>
        /// The maximum number of operations in a Browse call.
        /// </summary>
        public uint MaxNodesPerBrowse { get; internal set; }

        /// <summary>
        /// The maximum number of operations in a Read call.
        /// </summary>
        public uint MaxNodesPerRead { get; internal set; }

        /// <summary>
        /// The maximum number of operations in a TranslateBrowsePathsToNodeIds call.
        /// </summary>
        public uint MaxNodesPerTranslateBrowsePathsToNodeIds { get; internal set; }
        #endregion Public Properties

        #region Parse ExtensionObject Value

        /// <summary>
        /// Returns the content of the ExtensionObject, parsed to an encodeable object
        /// </summary>
        /// <param name="value">The value to be parsed</param>
        /// <returns>The parsed value</returns>
        [Obsolete("Use ParseValueAsync instead")]
        public async Task<BaseGenericEncodeableObject> ParseValueAsyc(ExtensionObject value)
        {
            // Entry is traced here and again inside ParseValueAsync, so a call through this
            // obsolete name shows two entry lines.
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueAsyc)}({value?.TypeId}, {value?.Body})");
            }
            return await ParseValueAsync(value).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns the content of the ExtensionObject, parsed to an encodeable object
        /// </summary>
        /// <param name="value">The value to be parsed</param>
        /// <returns>The parsed value</returns>
        public async Task<BaseGenericEncodeableObject> ParseValueAsync(ExtensionObject value)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueAsync)}({value?.TypeId}, {value?.Body})");
            }
            try
            {
                // The argument checks sit inside the try, so the exit trace in finally is written
                // even when they throw.
                if (value == null)
                {
                    throw new ArgumentNullException(nameof(value));
                }

                // Only binary-encoded bodies can be decoded here. XML or JSON bodies, and bodies
                // already decoded into objects, are rejected before any lookup.
                var body = value.Body as byte[];
                if (body == null)
                {
                    throw new ArgumentException("Cannot decode an ExtensionObject value which is not a byte[].", nameof(value));
                }

                // The TypeId of an ExtensionObject is an encoding id, not a data type id. It still
                // hits the cache because AddDataType files each structure under its encoding ids
                // too. For example, a structure with data type id ns=2;i=100 and binary encoding
                // ns=2;i=101 is found here through ns=2;i=101.
                if (TryGetDataType(value.TypeId.ToNodeId(Session.NamespaceUris), out var dataType))
                {
                    // If the cached entry is not a structure, the cast yields null, and that null
                    // is what the decoder receives.
                    var structureDefinition = dataType as GenericStructuredDataTypeDefinition;
                    BaseGenericEncodeableObject ret;
                    // The decoder uses the session's message context and is disposed before nested
                    // fields are handled; those fields are decoded from their own byte arrays
                    // later.
                    using (var decoder = new BinaryDecoder(body, Session.MessageContext))
                    {
                        ret = (BaseGenericEncodeableObject)decoder.ReadGenericEncodeable(null, structureDefinition);
                    }
                    try
                    {
                        // First pass over nested ExtensionObject fields, using only cached
                        // definitions and no semaphore. It throws ArgumentException as soon as a
                        // nested encoding id is not cached.
                        ParseFieldsWithAllowSubtypesWithoutFetching(structureDefinition, ret);
                    }
                    catch (Exception)
                    {
                        // Fallback when a nested type is missing: take the semaphore and walk the
                        // fields again with fetching. The outer value decoded above is reused, not
                        // decoded a second time.
                        await m_semaphore.WaitAsync().ConfigureAwait(false);
                        try
                        {
                            // Operation limits must be known before any batched server call,
                            // because the Browse, Read and TranslateBrowsePath requests pass them
                            // as MaxOperationsPerRequest.
                            await GetOperationLimitsIfRequiredAsync().ConfigureAwait(false);
                            await ParseFieldsWithAllowSubtypesAsync(structureDefinition, ret).ConfigureAwait(false);
                        }
                        finally
                        {
                            m_semaphore.Release();
                        }
                    }
                    return ret;
                }
                else
                {
                    // Cache miss for the outer type: the whole fetch and decode runs under the
                    // semaphore, and the internal method resolves the type from its encoding id.
                    await m_semaphore.WaitAsync().ConfigureAwait(false);
                    try
                    {
                        await GetOperationLimitsIfRequiredAsync().ConfigureAwait(false);
                        return await ParseValueInternalAsync(value).ConfigureAwait(false);
                    }
                    finally
                    {
                        m_semaphore.Release();
                    }
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueAsync)}");
                }
            }
        }

        /// <summary>
        /// Expects the caller to hold m_semaphore, either ParseValueAsync or itself through
        /// ParseFieldsWithAllowSubtypesAsync. SemaphoreSlim is not reentrant, so this method and
        /// everything it calls must never wait on the semaphore, or the call would block forever.
        /// </summary>
        private async Task<BaseGenericEncodeableObject> ParseValueInternalAsync(ExtensionObject value)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueInternalAsync)}({value?.TypeId}, {value?.Body})");
            }
            try
            {
                object body = value.Body;
                if (!(body is byte[] bytes))
                {
                    throw new ArgumentException("Cannot decode an ExtensionObject value which is not a byte[].", nameof(value));
                }

                // Resolves the definition from the encoding id. On a cache miss it browses to the
                // data type id and fetches the whole type graph, so this is the step that may hit
                // the server.
                GenericStructuredDataTypeDefinition structureDefinition = await GetStructureDefinitionFromEncodingIdAsync(value.TypeId.ToNodeId(Session.NamespaceUris)).ConfigureAwait(false);

                BaseGenericEncodeableObject ret;
                using (var decoder = new BinaryDecoder(bytes, Session.MessageContext))
                {
                    ret = (BaseGenericEncodeableObject)decoder.ReadGenericEncodeable(null, structureDefinition);
                }

                // Recurses into nested ExtensionObject fields. Each nested binary value comes back
                // through this method with its own encoding id.
                await ParseFieldsWithAllowSubtypesAsync(structureDefinition, ret).ConfigureAwait(false);

                return ret;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueAsync)}");
                }
            }
        }

        #endregion Parse ExtensionObject Value

        #region GetStructureDefinitionFromDataTypeId
        /// <summary>
        /// Returns the <see cref="GenericStructuredDataTypeDefinition"/> corresponding to the dataTypeId.
        /// </summary>
        /// <param name="dataTypeId">The dataTypeId</param>
        /// <returns><see cref="GenericStructuredDataTypeDefinition"/> with all informations required to parse an ExtensionObject.</returns>
        public async Task<GenericStructuredDataTypeDefinition> GetStructureDefinitionFromDataTypeIdAsync(NodeId dataTypeId)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetStructureDefinitionFromDataTypeIdAsync)}");
            }
            try
            {
                if (dataTypeId == null)
                {
                    throw new ArgumentNullException(nameof(dataTypeId));
                }

                // The fast path reads the dictionary under m_dictionaryLock without waiting for the semaphore.
                if (TryGetDataType(dataTypeId, out GenericDataTypeDefinition structure))
                {
                    if (TraceBase.IncludeData)
                    {
                        TraceBase.Data($"Returning {nameof(GenericStructuredDataTypeDefinition)} from cache.");
                    }
                    return structure as GenericStructuredDataTypeDefinition;
                }

                // On a miss, fetches are serialised here. The internal method checks the cache
                // again, since another caller may have added the type while this one waited.
                await m_semaphore.WaitAsync().ConfigureAwait(false);
                try
                {
                    await GetOperationLimitsIfRequiredAsync().ConfigureAwait(false);
                    // The internal method expects the semaphore to be held and the operation
                    // limits to be loaded, which the two lines above ensure.
                    return await GetStructureDefinitionFromDataTypeIdInternalAsync(dataTypeId).ConfigureAwait(false);
                }
                finally
                {
                    m_semaphore.Release();
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetStructureDefinitionFromDataTypeIdAsync)}");
                }
            }
        }

        /// <summary>
        /// Expects m_semaphore to be held by the caller. It checks the cache again first, because
        /// the type may have been added while the caller waited; without that check AddDataType
        /// would fail on a duplicate key.
        /// </summary>
        private async Task<GenericStructuredDataTypeDefinition> GetStructureDefinitionFromDataTypeIdInternalAsync(NodeId dataTypeId)
        {
            if (TryGetDataType(dataTypeId, out GenericDataTypeDefinition structure))
            {
                if (TraceBase.IncludeData)
                {
                    TraceBase.Data($"Returning {nameof(GenericStructuredDataTypeDefinition)} from cache.");
                }
                return structure as GenericStructuredDataTypeDefinition;
            }

            GenericStructuredDataTypeDefinition newStructure = null;
            List<DataTypeRequestedData> allNewStructures = null;

            // The configuration picks the source of the structure: the DataTypeDefinition
            // attribute, the type dictionary through DataTypeManager, or the attribute first with
            // the dictionary as fallback.
            switch (m_configuration)
            {
                case DataTypeDefinitionManagerConfiguration.Default:
                    {
                        // Default mode reads the attribute first. A missing definition, or one
                        // that is not a structure such as an enum definition, sends the request to
                        // the type dictionary instead.
                        DataTypeRequestedData data = await ReadStructureDefinitionAndNameAsync(dataTypeId).ConfigureAwait(false);
                        if (data.DataTypeDefinition == null || !(data.DataTypeDefinition is StructureDefinitionDataType))
                        {
                            Tuple<GenericStructuredDataTypeDefinition, List<DataTypeRequestedData>> ret = await GetStructureFromDictionaryAsync(dataTypeId, data).ConfigureAwait(false);
                            newStructure = ret.Item1;
                            allNewStructures = ret.Item2;
                        }
                        else
                        {
                            // The shell is created and attached to data before
                            // FetchUnknownDataTypesAsync runs. Nested structures that refer back
                            // to this type then find it by NodeId in the fetched list, so it is
                            // not read again.
                            newStructure = new GenericStructuredDataTypeDefinition()
                            {
                                DataTypeId = dataTypeId,
                                Name = data.Name
                            };
                            data.GenericStructureDefinition = newStructure;
                            allNewStructures = await FetchUnknownDataTypesAsync(data.DataTypeDefinition as StructureDefinitionDataType, data).ConfigureAwait(false);
                        }
                        break;
                    }
                case DataTypeDefinitionManagerConfiguration.DataTypeDefinitionOnly:
                    {
                        // DataTypeDefinitionOnly has no dictionary fallback: a node without a
                        // structure definition ends the lookup with KeyNotFoundException, and
                        // nothing is cached.
                        DataTypeRequestedData data = await ReadStructureDefinitionAndNameAsync(dataTypeId).ConfigureAwait(false);
                        if (data.DataTypeDefinition == null || !(data.DataTypeDefinition is StructureDefinitionDataType))
                        {
                            throw new KeyNotFoundException("Node does not have a StructureDefinition");
                        }
                        newStructure = new GenericStructuredDataTypeDefinition()
                        {
                            DataTypeId = dataTypeId,
                            Name = data.Name
                        };
                        data.GenericStructureDefinition = newStructure;
                        allNewStructures = await FetchUnknownDataTypesAsync(data.DataTypeDefinition as StructureDefinitionDataType, data).ConfigureAwait(false);
                        break;
                    }
                case DataTypeDefinitionManagerConfiguration.DataTypeDictionaryOnly:
                    {
                        // Dictionary-only mode reads no attributes. SuperTypeId and
                        // DataTypeDefinition stay null, so CreateAndAddStructure keeps the
                        // StructureType and fields the converter produced and links no supertype.
                        DataTypeRequestedData data = new DataTypeRequestedData()
                        {
                            NodeId = dataTypeId,
                        };
                        Tuple<GenericStructuredDataTypeDefinition, List<DataTypeRequestedData>> ret = await GetStructureFromDictionaryAsync(dataTypeId, data).ConfigureAwait(false);
                        newStructure = ret.Item1;
                        allNewStructures = ret.Item2;
                        // The name comes from the converted structure, because this path never
                        // reads the BrowseName attribute.
                        data.Name = newStructure.Name;
                        break;
                    }
            }

            // Encoding ids must be known before CreateAndAddStructure, because AddDataType adds
            // the encoding-id keys only at insert time. Without them, ExtensionObject lookups by
            // TypeId would miss these types.
            await GetEncodingIds(allNewStructures).ConfigureAwait(false);
            // Structures are added in list order, root first. A field or supertype that refers to
            // a structure later in the list links to that structure's shell, and the shell is
            // filled when its own turn comes.
            foreach (DataTypeRequestedData newData in allNewStructures)
            {
                CreateAndAddStructure(newData, allNewStructures);
            }

            // The shell created above is returned. By now CreateAndAddStructure has filled it and
            // put it in the cache.
            return newStructure;
        }

        /// <summary>
        /// Asks DataTypeManager for the type through its "Default Binary" encoding and converts it
        /// with the current namespace table. Any failure is logged and rethrown as
        /// KeyNotFoundException, so callers see the same exception type as in the definition-only
        /// path. The returned list holds just this one record.
        /// </summary>
        private async Task<Tuple<GenericStructuredDataTypeDefinition, List<DataTypeRequestedData>>> GetStructureFromDictionaryAsync(NodeId dataTypeId, DataTypeRequestedData data)
        {
            try
            {
                GenericStructureDataType genericType = await m_dataTypeManager.NewTypeFromDataTypeAsync(dataTypeId, "Default Binary").ConfigureAwait(false);
                GenericStructuredDataTypeDefinition newStructure = m_converter.FromGenericStructureDataType(genericType, Session.NamespaceUris);

                data.GenericStructureDefinition = newStructure;
                List<DataTypeRequestedData> allNewStructures = new List<DataTypeRequestedData>() { data };

                return new Tuple<GenericStructuredDataTypeDefinition, List<DataTypeRequestedData>>(newStructure, allNewStructures);
            }
            catch (Exception ex)
            {
                if (TraceBase.IncludeWarning)
                {
                    TraceBase.Warning(ex, "Cannot get structure definition from DataTypeDictionary");
                }
                throw new KeyNotFoundException("Could not get structure definition from DataTypeDictionary", ex);
            }
        }

        #endregion GetStructureDefinitionFromDataTypeId

        #region GetDataTypeDefinitionFromDataTypeId
        /// <summary>
        /// Returns the <see cref="GenericDataTypeDefinition"/> corresponding to the dataTypeId.
        /// </summary>
        /// <param name="dataTypeId">The dataTypeId</param>
        /// <returns><see cref="GenericDataTypeDefinition"/> with all informations required to parse an ExtensionObject.</returns>
        public async Task<GenericDataTypeDefinition> GetDataTypeDefinitionFromDataTypeIdAsync(NodeId dataTypeId)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetDataTypeDefinitionFromDataTypeIdAsync)}({dataTypeId})");
            }

            try
            {
                // The null check sits inside the try, so the exit trace is still written when it
                // throws.
                if (dataTypeId == null)
                {
                    throw new ArgumentNullException(nameof(dataTypeId));
                }

                // Fast path without the semaphore; TryGetDataType takes only the dictionary lock.
                if (TryGetDataType(dataTypeId, out GenericDataTypeDefinition dataType))
                {
                    return dataType;
                }

                await m_semaphore.WaitAsync().ConfigureAwait(false);
                try
                {
                    // Second check after acquiring the semaphore: another caller may have added
                    // this type while this one waited, and adding it again would throw a
                    // duplicate-key exception.
                    if (TryGetDataType(dataTypeId, out dataType))
                    {
                        return dataType;
                    }

                    await GetOperationLimitsIfRequiredAsync().ConfigureAwait(false);

                    // Read the StructureDefinitionDataType
                    List<ReadValueId> itemsToRead = new List<ReadValueId>()
                {
                    new ReadValueId() { NodeId = dataTypeId, AttributeId = Attributes.DataTypeDefinition },
                    new ReadValueId() { NodeId = dataTypeId, AttributeId = Attributes.BrowseName }
                };
                    // Results come back in request order: results[0] is the DataTypeDefinition and
                    // results[1] is the BrowseName. This read passes no RequestSettings, as it has
                    // only two items.
                    List<DataValue> results = await m_session.ReadAsync(itemsToRead).ConfigureAwait(false);

                    // A bad status on DataTypeDefinition is treated as a simple type derived from
                    // a built-in one. Its built-in type is found by climbing HasSubtype parents
                    // until an ancestor in the cache is reached.
                    if (results[0].StatusCode.IsBad())
                    {
                        DataTypeRequestedData newData = new DataTypeRequestedData()
                        {
                            Name = (results[1].Value as QualifiedName).Name,
                            NodeId = dataTypeId
                        };
                        // The first list is for simple types and the second for enums. If no
                        // cached ancestor is found, nothing is added and the lookup ends in the
                        // KeyNotFoundException below.
                        await CreateSimpleTypesAndEnumsAsync(new List<DataTypeRequestedData> { newData }, new List<DataTypeRequestedData>()).ConfigureAwait(false);
                    }
                    else
                    {
                        // A good status means the attribute holds an ExtensionObject. It is
                        // unwrapped into the library's DataTypeDefinitionDataType, and the subtype
                        // checks below pick the branch.
                        var definition = ExtensionObject.GetObject<DataTypeDefinitionDataType>(results[0].WrappedValue.ToExtensionObject());

                        if (definition is EnumDefinitionDataType enumDefinition)
                        {
                            // Enum definitions go through the same code as enums found during a
                            // structure fetch. The resolved built-in type then decides between an
                            // enumeration and an option set.
                            DataTypeRequestedData newData = new DataTypeRequestedData()
                            {
                                DataTypeDefinition = enumDefinition,
                                Name = (results[1].Value as QualifiedName).Name,
                                NodeId = dataTypeId
                            };
                            await CreateSimpleTypesAndEnumsAsync(new List<DataTypeRequestedData>(), new List<DataTypeRequestedData>() { newData }).ConfigureAwait(false);
                        }
                        else if (definition is StructureDefinitionDataType structureDefinition)
                        {
                            // Structures are built from the definition in every configuration;
                            // this method never falls back to the type dictionary.
                            DataTypeRequestedData newData = new DataTypeRequestedData()
                            {
                                DataTypeDefinition = structureDefinition,
                                Name = (results[1].Value as QualifiedName).Name
                            };
                            GenericStructuredDataTypeDefinition newStructure = new GenericStructuredDataTypeDefinition()
                            {
                                DataTypeId = dataTypeId,
                                Name = newData.Name
                            };
                            newData.GenericStructureDefinition = newStructure;
                            newData.NodeId = dataTypeId;

                            List<DataTypeRequestedData> allNewStructures = await FetchUnknownDataTypesAsync(structureDefinition, newData).ConfigureAwait(false);
                            await GetEncodingIds(allNewStructures).ConfigureAwait(false);
                            foreach (DataTypeRequestedData data in allNewStructures)
                            {
                                CreateAndAddStructure(data, allNewStructures);
                            }
                            // Returns the filled structure directly, skipping the cache read-back
                            // used for simple and enum types.
                            return newStructure;
                        }
                    }

                    // Simple and enum types are not returned by the create call, so the result is
                    // read back from the cache. A miss, including a definition of any other kind,
                    // ends in KeyNotFoundException.
                    if (TryGetDataType(dataTypeId, out dataType))
                    {
                        return dataType;
                    }

                    throw new KeyNotFoundException($"DataType for {dataTypeId} not found.");
                }
                finally
                {
                    m_semaphore.Release();
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetDataTypeDefinitionFromDataTypeIdAsync)}({dataTypeId})");
                }
            }
        }

        #endregion GetDataTypeDefinitionFromDataTypeId

        #region Private methods

        /// <summary>
        /// Sets the operation limits used on Read and Browse calls. The Default OperationLimits are <see cref="DefaultMaxNodesPerBrowse"/> and <see cref="DefaultMaxNodesPerRead"/>.
        /// </summary>
        /// <param name="maxNodesPerRead">MaxNodesPerRead</param>
        /// <param name="maxNodesPerBrowse">MaxNodesPerBrowse</param>
        /// <param name="maxNodesPerTranslateBrowsePathsToNodeIds">MaxNodesPerTranslateBrowsePathsToNodeIds</param>
        public void SetOperationLimits(uint maxNodesPerRead, uint maxNodesPerBrowse, uint maxNodesPerTranslateBrowsePathsToNodeIds)
        {
            // Zero is rejected because MaxNodesPerRead == 0 is the sign that
            // GetOperationLimitsIfRequiredAsync must read the limits from the server. Setting the
            // limits beforehand therefore skips that server read entirely.
            if (maxNodesPerRead == 0)
            {
                throw new ArgumentOutOfRangeException(nameof(maxNodesPerRead), "OperationLimit must not be 0");
            }

            if (maxNodesPerBrowse == 0)
            {
                throw new ArgumentOutOfRangeException(nameof(maxNodesPerBrowse), "OperationLimit must not be 0");
            }

            if (maxNodesPerTranslateBrowsePathsToNodeIds == 0)
            {
                throw new ArgumentOutOfRangeException(nameof(maxNodesPerTranslateBrowsePathsToNodeIds), "OperationLimit must not be 0");
            }

            // All three limits are replaced together, so none of them is left at zero once the
            // check for the read limit passes.
            MaxNodesPerRead = maxNodesPerRead;
            MaxNodesPerBrowse = maxNodesPerBrowse;
            MaxNodesPerTranslateBrowsePathsToNodeIds = maxNodesPerTranslateBrowsePathsToNodeIds;
        }

        private void RaiseNamespaceMappedAfterReconnectEvent()
        {
            // The delegate is copied to a local first, so a handler removed between the null check
            // and the call cannot cause a call through null.
            EventHandler<EventArgs> handler = NamespaceMappedAfterReconnect;
            if (handler != null)
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"Calling {nameof(RaiseNamespaceMappedAfterReconnectEvent)}");
                }
                // Runs while ConnectionStatusUpdate holds m_dictionaryLock, so lookups from other
                // threads wait until the handlers return. Handler exceptions are logged and
                // swallowed so the reconnect handling still finishes.
                try
                {
                    handler(this, new EventArgs());
                }
                catch (Exception ex)
                {
                    if (TraceBase.IncludeError)
                    {
                        TraceBase.Error(ex, $"Unexpected error on {nameof(RaiseNamespaceMappedAfterReconnectEvent)}");
                    }
                }
                finally
                {
                    if (TraceBase.IncludeInterfaceCall)
                    {
                        TraceBase.InterfaceCall($"Done {nameof(RaiseNamespaceMappedAfterReconnectEvent)}");
                    }
                }
            }
        }
        #endregion Private methods

        #region Dictonary

        /// <summary>
        /// Replaces the dictionary with a new one seeded with 29 built-in and abstract types. These
        /// are the roots where the supertype climb stops: a server type whose chain reaches UInt32
        /// resolves to BuiltInType.UInt32. Number, Integer and UInteger are given
        /// BuiltInType.BaseDataType.
        /// </summary>
        private void InitializeDictionary()
        {
            m_dataTypes = new Dictionary<NodeId, GenericDataTypeDefinition>();
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.BaseDataType), DataTypeIds.BaseDataType, BuiltInType.BaseDataType));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Boolean), DataTypeIds.Boolean, BuiltInType.Boolean));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.ByteString), DataTypeIds.ByteString, BuiltInType.ByteString));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.DataValue), DataTypeIds.DataValue, BuiltInType.DataValue));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.DateTime), DataTypeIds.DateTime, BuiltInType.DateTime));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.DiagnosticInfo), DataTypeIds.DiagnosticInfo, BuiltInType.DiagnosticInfo));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Enumeration), DataTypeIds.Enumeration, BuiltInType.Enumeration));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.ExpandedNodeId), DataTypeIds.ExpandedNodeId, BuiltInType.ExpandedNodeId));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Guid), DataTypeIds.Guid, BuiltInType.Guid));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.LocalizedText), DataTypeIds.LocalizedText, BuiltInType.LocalizedText));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.NodeId), DataTypeIds.NodeId, BuiltInType.NodeId));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Double), DataTypeIds.Double, BuiltInType.Double));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Float), DataTypeIds.Float, BuiltInType.Float));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Int16), DataTypeIds.Int16, BuiltInType.Int16));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Int32), DataTypeIds.Int32, BuiltInType.Int32));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Int64), DataTypeIds.Int64, BuiltInType.Int64));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.SByte), DataTypeIds.SByte, BuiltInType.SByte));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Byte), DataTypeIds.Byte, BuiltInType.Byte));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.UInt16), DataTypeIds.UInt16, BuiltInType.UInt16));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.UInt32), DataTypeIds.UInt32, BuiltInType.UInt32));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.UInt64), DataTypeIds.UInt64, BuiltInType.UInt64));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.QualifiedName), DataTypeIds.QualifiedName, BuiltInType.QualifiedName));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.StatusCode), DataTypeIds.StatusCode, BuiltInType.StatusCode));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.String), DataTypeIds.String, BuiltInType.String));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Structure), DataTypeIds.Structure, BuiltInType.Structure));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.XmlElement), DataTypeIds.XmlElement, BuiltInType.XmlElement));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Number), DataTypeIds.Number, BuiltInType.BaseDataType));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.Integer), DataTypeIds.Integer, BuiltInType.BaseDataType));
            AddDataType(new GenericSimpleDataTypeDefinition(nameof(ObjectIds.UInteger), DataTypeIds.UInteger, BuiltInType.BaseDataType));

            // The flag is set after seeding, because each AddDataType call clears it. Without this
            // line a cache holding only the seeds would look non-empty to ConnectionStatusUpdate.
            m_cacheIsClear = true;
        }

        /// <summary>
        /// Adds the definition under its data type id and, for structures, under each non-null
        /// encoding id, so lookups by ExtensionObject TypeId return the same object. Dictionary.Add
        /// throws on an existing key, so callers check the cache or hold the semaphore first.
        /// </summary>
        private void AddDataType(GenericDataTypeDefinition dataType)
        {
            lock (m_dictionaryLock)
            {
                m_dataTypes.Add(dataType.DataTypeId, dataType);
                if (dataType is GenericStructuredDataTypeDefinition structureDataType)
                {
                    if (!NodeId.IsNull(structureDataType.BinaryEncodingId))
                    {
                        m_dataTypes.Add(structureDataType.BinaryEncodingId, structureDataType);
                    }

                    if (!NodeId.IsNull(structureDataType.XmlEncodingId))
                    {
                        m_dataTypes.Add(structureDataType.XmlEncodingId, structureDataType);
                    }

                    if (!NodeId.IsNull(structureDataType.JsonEncodingId))
                    {
                        m_dataTypes.Add(structureDataType.JsonEncodingId, structureDataType);
                    }
                }
                // Any insert, including the seeding, marks the cache as non-empty;
                // InitializeDictionary sets the flag back after it seeds.
                m_cacheIsClear = false;
            }

            if (TraceBase.IncludeInfo)
            {
                TraceBase.Info($"{nameof(DataTypeDefinitionManager)}: Added DataType " + dataType.Name);
            }
        }

        /// <summary>
        /// The lock is needed because ConnectionStatusUpdate can swap m_dataTypes for a rebuilt
        /// dictionary on the thread that raises the session event.
        /// </summary>
        private bool TryGetDataType(NodeId dataTypeId, out GenericDataTypeDefinition dataType)
        {
            lock (m_dictionaryLock)
            {
                return m_dataTypes.TryGetValue(dataTypeId, out dataType);
            }
        }

        /// <summary>
        /// Lists the distinct field type ids of a structure that are not cached yet, in field
        /// order, followed by its base type. For example, fields Int32, MyEnum and MyEnum with base
        /// MyBase, where only Int32 is cached, give [MyEnum, MyBase].
        /// </summary>
        private IList<NodeId> UnknownDataTypes(StructureDefinitionDataType structureDefinition)
        {
            List<NodeId> ret = new List<NodeId>();
            foreach (StructureFieldDataType field in structureDefinition.Fields)
            {
                NodeId dataTypeId = field.DataType;
                if (!TryGetDataType(dataTypeId, out _) && !ret.Contains(dataTypeId))
                {
                    ret.Add(dataTypeId);
                }
            }

            NodeId baseDataTypeId = structureDefinition.BaseDataType;
            // Structure is seeded anyway, but Union is not, so the explicit exclusion keeps the
            // walk from trying to fetch the Union root as an unknown type.
            if (baseDataTypeId != DataTypeIds.Structure && baseDataTypeId != DataTypeIds.Union && !TryGetDataType(baseDataTypeId, out _) && !ret.Contains(baseDataTypeId))
            {
                ret.Add(baseDataTypeId);
            }

            return ret;
        }

        /// <summary>
        /// Runs its body only while MaxNodesPerRead is still zero, and its callers hold the
        /// semaphore, so only one of them reads. The three limits are read in one request:
        /// results[0] browse, results[1] read, results[2] translate.
        /// </summary>
        private async Task GetOperationLimitsIfRequiredAsync()
        {
            if (MaxNodesPerRead == 0u)
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetOperationLimitsIfRequiredAsync)}");
                }
                try
                {
                    // Read OperationLimits
                    List<ReadValueId> itemsToRead = new List<ReadValueId>{ new ReadValueId { NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerBrowse, AttributeId = Attributes.Value },
                    new ReadValueId { NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerRead, AttributeId = Attributes.Value },
                    new ReadValueId { NodeId = VariableIds.Server_ServerCapabilities_OperationLimits_MaxNodesPerTranslateBrowsePathsToNodeIds, AttributeId = Attributes.Value }};

                    List<DataValue> results = await Session.ReadAsync(itemsToRead).ConfigureAwait(false);

                    if (TraceBase.IncludeInfo)
                    {
                        TraceBase.Info($"{nameof(DataTypeDefinitionManager)}.OperationLimits{{");
                    }

                    // A bad status or a value of zero leaves the property as it was; zero falls
                    // through to the defaults below. For example, a server reporting
                    // MaxNodesPerRead as 0 ends up with DefaultMaxNodesPerRead, 100.
                    if (results[0].StatusCode.IsGood())
                    {
                        if (results[0].WrappedValue.ToUInt32() != 0u)
                        {
                            MaxNodesPerBrowse = results[0].WrappedValue.ToUInt32();
                            if (TraceBase.IncludeInfo)
                            {
                                TraceBase.Info($"    Set {nameof(MaxNodesPerBrowse)} to {MaxNodesPerBrowse}");
                            }
                        }
                    }

                    if (results[1].StatusCode.IsGood())
                    {
                        if (results[1].WrappedValue.ToUInt32() != 0u)
                        {
                            MaxNodesPerRead = results[1].WrappedValue.ToUInt32();
                            if (TraceBase.IncludeInfo)
                            {
                                TraceBase.Info($"    Set {nameof(MaxNodesPerRead)} to {MaxNodesPerRead}");
                            }
                        }
                    }

                    if (results[2].StatusCode.IsGood())
                    {
                        if (results[2].WrappedValue.ToUInt32() != 0u)
                        {
                            MaxNodesPerTranslateBrowsePathsToNodeIds = results[2].WrappedValue.ToUInt32();
                            if (TraceBase.IncludeInfo)
                            {
                                TraceBase.Info($"    Set {nameof(MaxNodesPerTranslateBrowsePathsToNodeIds)} to {MaxNodesPerTranslateBrowsePathsToNodeIds}");
                            }
                        }
                    }

                    // Fallback to the class defaults. Once MaxNodesPerRead is non-zero, later
                    // calls skip the whole method; ClearCache does not reset it.
                    if (MaxNodesPerBrowse == 0)
                    {
                        MaxNodesPerBrowse = DefaultMaxNodesPerBrowse;
                        if (TraceBase.IncludeInfo)
                        {
                            TraceBase.Info($"    Set {nameof(MaxNodesPerBrowse)} to default value {MaxNodesPerBrowse}");
                        }
                    }

                    if (MaxNodesPerRead == 0)
                    {
                        MaxNodesPerRead = DefaultMaxNodesPerRead;
                        if (TraceBase.IncludeInfo)
                        {
                            TraceBase.Info($"    Set {nameof(MaxNodesPerRead)} to default value {MaxNodesPerRead}");
                        }
                    }

                    if (MaxNodesPerTranslateBrowsePathsToNodeIds == 0)
                    {
                        MaxNodesPerTranslateBrowsePathsToNodeIds = DefaultMaxNodesPerTranslateBrowsePathsToNodeIds;
                        if (TraceBase.IncludeInfo)
                        {
                            TraceBase.Info($"    Set {nameof(MaxNodesPerTranslateBrowsePathsToNodeIds)} to default value {MaxNodesPerTranslateBrowsePathsToNodeIds}");
                        }
                    }

                    if (TraceBase.IncludeInfo)
                    {
                        TraceBase.Info("}");
                    }
                }
                finally
                {
                    if (TraceBase.IncludeInterfaceCall)
                    {
                        TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetOperationLimitsIfRequiredAsync)}");
                    }
                }
            }
        }

        /// <summary>
        /// Expects m_semaphore to be held. A hit by encoding id returns at once. A miss browses
        /// from the encoding node to its data type and fetches through the same internal path as a
        /// lookup by data type id.
        /// </summary>
        private async Task<GenericStructuredDataTypeDefinition> GetStructureDefinitionFromEncodingIdAsync(NodeId encodingId)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetStructureDefinitionFromEncodingIdAsync)}");
            }
            try
            {
                // First look in dictionary
                if (TryGetDataType(encodingId, out GenericDataTypeDefinition structure))
                {
                    if (TraceBase.IncludeData)
                    {
                        TraceBase.Data($"Returning {nameof(GenericStructuredDataTypeDefinition)} from cache.");
                    }
                    return structure as GenericStructuredDataTypeDefinition;
                }

                // invert the encoding id to get the data type id.
                NodeId dataTypeId = await GetDataTypeIdFromEncodingId(encodingId).ConfigureAwait(false);

                return await GetStructureDefinitionFromDataTypeIdInternalAsync(dataTypeId).ConfigureAwait(false);
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetStructureDefinitionFromEncodingIdAsync)}");
                }
            }
        }

        /// <summary>
        /// Follows HasEncoding backwards from the encoding node, keeping only DataType targets. The
        /// browse must yield exactly one data type: a bad status or zero or several references ends
        /// in StatusException.
        /// </summary>
        private async Task<NodeId> GetDataTypeIdFromEncodingId(NodeId encodingId)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetDataTypeIdFromEncodingId)}");
            }
            try
            {
                BrowseContext context = new BrowseContext() { BrowseDirection = BrowseDirection.Inverse, ReferenceTypeId = ReferenceTypeIds.HasEncoding, NodeClassMask = (uint)NodeClass.DataType };

                // MaxNodesPerBrowse must already be loaded here, which the public entry points
                // ensure before calling down.
                BrowseResult result = await m_session.BrowseAsync(encodingId, context, new RequestSettings() { MaxOperationsPerRequest = MaxNodesPerBrowse }).ConfigureAwait(false);
                if (result.StatusCode.IsBad())
                {
                    throw new StatusException(result.StatusCode);
                }

                if (result.References.Count != 1)
                {
                    throw new StatusException(StatusCodes.BadUnexpectedError, "Unexpected number of DataTypes");
                }

                return (NodeId)result.References[0].NodeId;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetDataTypeIdFromEncodingId)}");
                }
            }
        }

        /// <summary>
        /// Reads the definition and the browse name of one data type in a single request,
        /// results[0] then results[1]. A bad definition status leaves DataTypeDefinition null,
        /// which the callers read as "no structure definition".
        /// </summary>
        private async Task<DataTypeRequestedData> ReadStructureDefinitionAndNameAsync(NodeId dataTypeId)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ReadStructureDefinitionAndNameAsync)}");
            }
            try
            {
                // read values
                List<ReadValueId> itemsToRead = new List<ReadValueId>
                {
                    new ReadValueId { NodeId = dataTypeId, AttributeId = Attributes.DataTypeDefinition },
                    new ReadValueId { NodeId = dataTypeId, AttributeId = Attributes.BrowseName }
                };
                List<DataValue> results = await m_session.ReadAsync(itemsToRead).ConfigureAwait(false);

                DataTypeDefinitionDataType dataTypeDefinition = null;
                if (results[0].StatusCode.IsGood())
                {
                    dataTypeDefinition = ExtensionObject.GetObject<DataTypeDefinitionDataType>(results[0].WrappedValue.ToExtensionObject());
                }

                // SuperTypeId is filled only for structure definitions; for enums and missing
                // definitions the as-cast gives null.
                StructureDefinitionDataType structureDataType = dataTypeDefinition as StructureDefinitionDataType;
                DataTypeRequestedData newData = new DataTypeRequestedData()
                {
                    NodeId = dataTypeId,
                    Name = results[1].WrappedValue.ToQualifiedName().Name,
                    DataTypeDefinition = dataTypeDefinition,
                    SuperTypeId = structureDataType?.BaseDataType
                };
                return newData;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ReadStructureDefinitionAndNameAsync)}");
                }
            }
        }

        /// <summary>
        /// Returns the root record followed by every structure newly found through its fields and
        /// bases. New simple and enum types found along the way go straight into the cache and are
        /// not in the list.
        /// </summary>
        private async Task<List<DataTypeRequestedData>> FetchUnknownDataTypesAsync(StructureDefinitionDataType structureDefinition, DataTypeRequestedData newData)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(FetchUnknownDataTypesAsync)}");
            }
            try
            {

                // The root is in the list from the start, so a field or base that refers back to
                // it is seen as already created and is not fetched again.
                List<DataTypeRequestedData> fetchedData = new List<DataTypeRequestedData>() { newData }; // all new DataTypes.

                IList<NodeId> unknownDataTypes = UnknownDataTypes(structureDefinition);
                if (unknownDataTypes.Count == 0)
                {
                    return fetchedData;
                }

                // The recursion counter starts at 1, so together with MaxRecursion it bounds the
                // depth of the type graph walk.
                await FetchUnknownDataTypesRecAsync(unknownDataTypes, fetchedData, 1).ConfigureAwait(false);

                return fetchedData;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(FetchUnknownDataTypesAsync)}");
                }
            }
        }

        /// <summary>
        /// Handles one level of the type graph: it reads the still-unknown ids in one batch, sorts
        /// them, caches the simple and enum types, and creates shells for new structures. It then
        /// recurses on the ids those structures introduce.
        /// </summary>
        private async Task FetchUnknownDataTypesRecAsync(IList<NodeId> unknownDataTypes, List<DataTypeRequestedData> previouslyCreatedStructures, int recursionCounter)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(FetchUnknownDataTypesRecAsync)}");
            }
            try
            {

                List<DataTypeRequestedData> alreadyKnown = new List<DataTypeRequestedData>();
                List<NodeId> newDataTypesToRead = new List<NodeId>();
                foreach (NodeId nodeId in unknownDataTypes)
                {
                    // Ids already in the running list are not read again; their existing records
                    // are reused.
                    IEnumerable<DataTypeRequestedData> found = previouslyCreatedStructures.Where(d => d.NodeId == nodeId);
                    if (!found.Any())
                    {
                        newDataTypesToRead.Add(nodeId);
                    }
                    else
                    {
                        alreadyKnown.Add(found.First());
                    }
                }

                List<DataTypeRequestedData> newStructures;
                if (newDataTypesToRead.Count > 0)
                {
                    // All new ids go into one batched read, which
                    // ReadDataTypeDefinitionsAndNamesAsync splits by MaxNodesPerRead.
                    newStructures = await ReadDataTypeDefinitionsAndNamesAsync(newDataTypesToRead).ConfigureAwait(false);
                    newStructures.AddRange(alreadyKnown);
                }
                else
                {
                    newStructures = alreadyKnown;
                }

                if (TraceBase.IncludeData)
                {
                    var traceBlock = TraceBase.StartDataBlock();
                    TraceBase.Data(traceBlock, "Unknown DataTypes {");
                    foreach (DataTypeRequestedData data in newStructures)
                    {
                        TraceBase.Data(traceBlock, "    - " + data.Name);
                    }
                    TraceBase.Data(traceBlock, "}");
                    TraceBase.EndDataBlock(traceBlock);
                }

                // create new data types
                List<DataTypeRequestedData> simpleTypes = new List<DataTypeRequestedData>();
                List<DataTypeRequestedData> enumTypes = new List<DataTypeRequestedData>();
                List<DataTypeRequestedData> unknownStructures = new List<DataTypeRequestedData>();

                // Sorting: no definition means a simple type, whose built-in type comes from its
                // ancestors; an enum definition means an enum or option set; a structure
                // definition not yet in the running list means a new structure. Records of any
                // other kind, and reused structures, are dropped here.
                foreach (DataTypeRequestedData data in newStructures)
                {
                    if (data.DataTypeDefinition == null)
                    {
                        simpleTypes.Add(data);
                        if (TraceBase.IncludeData)
                        {
                            TraceBase.Data("Simple DataType: " + data.Name);
                        }
                    }
                    else if (data.DataTypeDefinition is EnumDefinitionDataType)
                    {
                        enumTypes.Add(data);
                        if (TraceBase.IncludeData)
                        {
                            TraceBase.Data("Enumerated DataType: " + data.Name);
                        }
                    }
                    else if (data.DataTypeDefinition is StructureDefinitionDataType && !previouslyCreatedStructures.Where(d => d.NodeId == data.NodeId).Any())
                    {
                        unknownStructures.Add(data);
                        if (TraceBase.IncludeData)
                        {
                            TraceBase.Data("Structured DataType: " + data.Name);
                        }
                    }
                }

                // Simple types and enums go into the cache before the next level is computed, so
                // UnknownDataTypes on the new structures no longer lists them.
                await CreateSimpleTypesAndEnumsAsync(simpleTypes, enumTypes).ConfigureAwait(false);

                // Create new structures
                if (unknownStructures.Count == 0)
                {
                    return;
                }

                // Shells for all new structures of this level are created before the next level is
                // computed. Structures that refer to each other then link to these shells instead
                // of being read again.
                foreach (DataTypeRequestedData data in unknownStructures)
                {
                    var newStructure = new GenericStructuredDataTypeDefinition()
                    {
                        DataTypeId = data.NodeId,
                        Name = data.Name
                    };
                    data.GenericStructureDefinition = newStructure;

                    if (data.DataTypeDefinition is StructureDefinitionDataType structureDefinition)
                    {
                        // The base type is stored for CreateAndAddStructure, which links it from
                        // the cache or from the fetched list.
                        data.SuperTypeId = structureDefinition.BaseDataType;
                    }
                }

                // Adding the new structures to the shared list makes them visible to the caller
                // and to every deeper level of recursion.
                previouslyCreatedStructures.AddRange(unknownStructures);

                // Next level: ids unknown to the cache and not yet created as structures in this
                // fetch, with duplicates removed across all structures of this level.
                List<NodeId> newDataTypesNotCreatedYet = new List<NodeId>();
                foreach (DataTypeRequestedData newStructure in unknownStructures)
                {
                    StructureDefinitionDataType structureDefinition = newStructure.DataTypeDefinition as StructureDefinitionDataType;

                    IList<NodeId> dataTypeIds = UnknownDataTypes(structureDefinition);
                    foreach (NodeId dataTypeId in dataTypeIds)
                    {
                        if (!newDataTypesNotCreatedYet.Contains(dataTypeId) && !previouslyCreatedStructures.Where(d => d.NodeId == dataTypeId).Any())
                        {
                            newDataTypesNotCreatedYet.Add(dataTypeId);
                        }
                    }
                }

                // With the counter starting at 1 and recursion allowed while it is at most
                // MaxRecursion (20), at most 21 levels are read. A field whose type is still
                // unresolved after that makes CreateAndAddStructure throw.
                if (newDataTypesNotCreatedYet.Count > 0 && recursionCounter <= MaxRecursion)
                {
                    await FetchUnknownDataTypesRecAsync(newDataTypesNotCreatedYet, previouslyCreatedStructures, ++recursionCounter).ConfigureAwait(false);
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(FetchUnknownDataTypesRecAsync)}");
                }
            }
        }

        /// <summary>
        /// Builds three browse paths per structure in a fixed order (Default Binary, Default XML,
        /// Default JSON), each a single forward HasEncoding hop. All paths are translated in one
        /// call split by MaxNodesPerTranslateBrowsePathsToNodeIds.
        /// </summary>
        private async Task GetEncodingIds(IList<DataTypeRequestedData> structures)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetEncodingIds)}");
            }
            try
            {

                List<BrowsePath> browsePaths = new List<BrowsePath>();
                List<QualifiedName> encodingNodeNames = new List<QualifiedName> { "Default Binary", "Default XML", "Default JSON" };

                foreach (DataTypeRequestedData newData in structures)
                {
                    foreach (QualifiedName nodeName in encodingNodeNames)
                    {
                        browsePaths.Add(new BrowsePath()
                        {
                            StartingNode = newData.NodeId,
                            RelativePath = new RelativePath()
                            {
                                Elements = new RelativePathElementCollection
                                {
                                    new RelativePathElement()
                                    {
                                        IsInverse = false,
                                        ReferenceTypeId = ReferenceTypeIds.HasEncoding,
                                        TargetName = nodeName,
                                    }
                                }
                            }
                        });
                    }
                }

                List<BrowsePathResult> results = await m_session.TranslateBrowsePathAsync(browsePaths, new RequestSettings() { MaxOperationsPerRequest = MaxNodesPerTranslateBrowsePathsToNodeIds }).ConfigureAwait(false);
                // Results are matched back by position: result n belongs to structures[n / 3],
                // with offsets 0, 1 and 2 for binary, XML and JSON. With two structures, six paths
                // are sent and results[3] to results[5] fill structures[1].
                int n = 0;
                while (n < results.Count)
                {
                    DataTypeRequestedData data = structures[n / encodingNodeNames.Count];
                    // A path that cannot be resolved has a non-good status and leaves that
                    // encoding id null. Only the first target of a good result is used, converted
                    // with the session's namespace table.
                    if (results[n].StatusCode.IsGood())
                    {
                        data.BinaryEncodingId = results[n].Targets[0].TargetId.ToNodeId(m_session.NamespaceUris);
                    }
                    if (results[n + 1].StatusCode.IsGood())
                    {
                        data.XmlEncodingId = results[n + 1].Targets[0].TargetId.ToNodeId(m_session.NamespaceUris);
                    }
                    if (results[n + 2].StatusCode.IsGood())
                    {
                        data.JsonEncodingId = results[n + 2].Targets[0].TargetId.ToNodeId(m_session.NamespaceUris);
                    }

                    n += encodingNodeNames.Count;
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetEncodingIds)}");
                }
            }
        }

        /// <summary>
        /// Copies the fetched ids, name and structure type into the shell, links its supertype,
        /// adds it to the cache and then resolves its fields. A structure from the dictionary path
        /// has no DataTypeDefinition and keeps the structure type and fields the converter already
        /// set.
        /// </summary>
        private GenericStructuredDataTypeDefinition CreateAndAddStructure(DataTypeRequestedData data, List<DataTypeRequestedData> fetchedData)
        {
            StructureDefinitionDataType structureDefinition = data.DataTypeDefinition as StructureDefinitionDataType;
            GenericStructuredDataTypeDefinition newStructure = data.GenericStructureDefinition ?? throw new ArgumentException("data.GenericStructureDefinition is null", "structure");

            if (structureDefinition != null)
            {
                newStructure.StructureType = structureDefinition.StructureType;
            }
            else
            {
                newStructure.StructureType = data.GenericStructureDefinition.StructureType;
            }

            newStructure.Name = data.Name;
            newStructure.DataTypeId = data.NodeId;
            newStructure.BinaryEncodingId = data.BinaryEncodingId;
            newStructure.XmlEncodingId = data.XmlEncodingId;
            newStructure.JsonEncodingId = data.JsonEncodingId;

            // Structure and Union are roots, not real supertypes, so no SuperType is linked for
            // them or for a missing SuperTypeId.
            if (data.SuperTypeId != null && data.SuperTypeId != DataTypeIds.Structure && data.SuperTypeId != DataTypeIds.Union)
            {
                if (TryGetDataType(data.SuperTypeId, out GenericDataTypeDefinition superType))
                {
                    newStructure.SuperType = superType as GenericStructuredDataTypeDefinition;
                }
                else
                {
                    // A supertype fetched in the same pass may not be cached yet. Its shell from
                    // the fetched list is linked instead and is filled when CreateAndAddStructure
                    // reaches it.
                    DataTypeRequestedData t = fetchedData.FirstOrDefault(d => d.NodeId == data.SuperTypeId);

                    if (t != null)
                    {
                        newStructure.SuperType = t.GenericStructureDefinition;
                    }
                }
            }

            // Added to the cache before its fields are resolved, so a field whose type is this
            // structure itself resolves from the cache.
            AddDataType(newStructure);

            if (structureDefinition != null)
            {
                foreach (var field in structureDefinition.Fields)
                {
                    // Field types come from the cache first, where simple types, enums and earlier
                    // structures already sit. Otherwise the shell of a structure from this fetch
                    // is used.
                    if (!TryGetDataType(field.DataType, out GenericDataTypeDefinition fieldType))
                    {
                        DataTypeRequestedData t = fetchedData.First(d => d.NodeId == field.DataType);

                        if (t != null)
                        {
                            fieldType = t.GenericStructureDefinition;
                        }
                    }

                    if (fieldType == null)
                    {
                        throw new Exception();
                    }

                    // Each field is added with the server's field description and the resolved
                    // generic type, in the order the server lists them.
                    newStructure.AddField(field, fieldType);
                }
            }
            if (TraceBase.IncludeData)
            {
                var dataBlock = TraceBase.StartDataBlock();
                TraceBase.Data(dataBlock, $"{nameof(GenericStructuredDataTypeDefinition)} {{");
                TraceBase.Data(dataBlock, "    Name: " + newStructure.Name);
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.StructureType)}: {newStructure.StructureType}");
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.SuperType)}: " + newStructure.SuperType?.Name);
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.DataTypeId)}: {newStructure.DataTypeId}");
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.BinaryEncodingId)}: {newStructure.BinaryEncodingId}");
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.XmlEncodingId)}: {newStructure.XmlEncodingId}");
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.JsonEncodingId)}: {newStructure.JsonEncodingId}");
                TraceBase.Data(dataBlock, $"    {nameof(newStructure.Fields)} {{");
                foreach (GenericStructureField f in newStructure.Fields)
                {
                    TraceBase.Data(dataBlock, $"        {f.Name}, {nameof(f.DataType)}: {f.DataType.Name}, DataTypeId: {f.DataType.DataTypeId}, ValueRank: {f.ValueRank}");
                }
                TraceBase.Data(dataBlock, "    }");
                TraceBase.Data(dataBlock, "}");
                TraceBase.EndDataBlock(dataBlock);
            }

            return newStructure;
        }

        /// <summary>
        /// Resolves the built-in types of all simple and enum types in one combined lookup, simple
        /// ids first. For example, with two simple types and one enum, types[0] and types[1] belong
        /// to the simple types and types[2] to the enum.
        /// </summary>
        private async Task CreateSimpleTypesAndEnumsAsync(List<DataTypeRequestedData> unknownSimpleDataTypes, List<DataTypeRequestedData> unknownEnumBuiltInTypes)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(CreateSimpleTypesAndEnumsAsync)}");
            }
            try
            {
                if (unknownSimpleDataTypes.Count > 0 || unknownEnumBuiltInTypes.Count > 0)
                {
                    List<NodeId> dataTypeIds = new List<NodeId>();
                    dataTypeIds.AddRange(unknownSimpleDataTypes.Select((item) => item.NodeId).ToList());
                    dataTypeIds.AddRange(unknownEnumBuiltInTypes.Select((item) => item.NodeId).ToList());

                    List<BuiltInType> types = await GetBuiltInTypesAsync(dataTypeIds).ConfigureAwait(false);

                    for (int i = 0; i < unknownSimpleDataTypes.Count; i++)
                    {
                        DataTypeRequestedData newData = unknownSimpleDataTypes[i];
                        // A simple type whose ancestors never reach a cached type keeps
                        // BuiltInType.Null and is skipped without any error.
                        if (types[i] != BuiltInType.Null)
                        {
                            // The server's name and id are kept with the ancestor's built-in type,
                            // so a type derived from UInt32 is decoded as a UInt32.
                            AddDataType(new GenericSimpleDataTypeDefinition(newData.Name, newData.NodeId, types[i]));

                            if (TraceBase.IncludeData)
                            {
                                var TraceBlock = TraceBase.StartDataBlock();
                                TraceBase.Data(TraceBlock, $"{nameof(GenericSimpleDataTypeDefinition)} {{");
                                TraceBase.Data(TraceBlock, "    Name: " + newData.Name);
                                TraceBase.Data(TraceBlock, $"    DataTypeId: {newData.NodeId}");
                                TraceBase.Data(TraceBlock, $"    {nameof(GenericDataTypeDefinition.BuiltInType)}: {types[i]}");
                                TraceBase.Data(TraceBlock, "}");
                                TraceBase.EndDataBlock(TraceBlock);
                            }
                        }
                    }

                    for (int i = 0; i < unknownEnumBuiltInTypes.Count; i++)
                    {
                        DataTypeRequestedData newData = unknownEnumBuiltInTypes[i];
                        // Enum results start after the simple ones, hence the offset by the simple
                        // type count.
                        BuiltInType type = types[unknownSimpleDataTypes.Count + i];
                        var definition = newData.DataTypeDefinition as EnumDefinitionDataType;

                        // An ancestor of Int32 or Enumeration makes a plain enumeration. Otherwise
                        // the definition is taken as an option set, and its width is chosen from
                        // the base type below.
                        if (type == BuiltInType.Int32 || type == BuiltInType.Enumeration)
                        {
                            GenericEnumerationDataTypeDefinition genericDataType = new GenericEnumerationDataTypeDefinition()
                            {
                                Name = newData.Name,
                                DataTypeId = newData.NodeId
                            };
                            foreach (EnumField field in definition.Fields)
                            {
                                genericDataType.AddField(field);
                            }
                            AddDataType(genericDataType);

                            if (TraceBase.IncludeData)
                            {
                                var TraceBlock = TraceBase.StartDataBlock();
                                TraceBase.Data(TraceBlock, $"{nameof(GenericEnumerationDataTypeDefinition)} {{");
                                TraceBase.Data(TraceBlock, "    Name: " + genericDataType.Name);
                                TraceBase.Data(TraceBlock, $"    {nameof(genericDataType.DataTypeId)}: {genericDataType.DataTypeId}");
                                TraceBase.Data(TraceBlock, $"    {nameof(genericDataType.Fields)} {{");
                                foreach (GenericEnumerationField f in genericDataType.Fields)
                                {
                                    TraceBase.Data(TraceBlock, $"        {f.Name}, Value: {f.Value}");
                                }
                                TraceBase.Data(TraceBlock, "    }");
                                TraceBase.Data(TraceBlock, "}");
                                TraceBase.EndDataBlock(TraceBlock);
                            }
                        }
                        else
                        {
                            GenericOptionSetDataTypeDefinition genericDataType;

                            // Byte, UInt16, UInt32 and UInt64 pick the matching width, and a
                            // Structure ancestor picks Length.Union. Any other built-in type,
                            // including Null, throws.
                            switch (type)
                            {
                                case BuiltInType.Byte:
                                    genericDataType = new GenericOptionSetDataTypeDefinition(GenericOptionSetDataTypeDefinition.Length.Byte);
                                    break;
                                case BuiltInType.UInt16:
                                    genericDataType = new GenericOptionSetDataTypeDefinition(GenericOptionSetDataTypeDefinition.Length.UInt16);
                                    break;
                                case BuiltInType.UInt32:
                                    genericDataType = new GenericOptionSetDataTypeDefinition(GenericOptionSetDataTypeDefinition.Length.UInt32);
                                    break;
                                case BuiltInType.UInt64:
                                    genericDataType = new GenericOptionSetDataTypeDefinition(GenericOptionSetDataTypeDefinition.Length.UInt64);
                                    break;
                                case BuiltInType.Structure:
                                    genericDataType = new GenericOptionSetDataTypeDefinition(GenericOptionSetDataTypeDefinition.Length.Union);
                                    break;
                                default:
                                    throw new Exception();
                            }
                            genericDataType.Name = newData.Name;
                            genericDataType.DataTypeId = newData.NodeId;
                            foreach (EnumField field in definition.Fields)
                            {
                                genericDataType.AddField(field);
                            }
                            AddDataType(genericDataType);

                            if (TraceBase.IncludeData)
                            {
                                var TraceBlock = TraceBase.StartDataBlock();
                                TraceBase.Data(TraceBlock, $"{nameof(GenericOptionSetDataTypeDefinition)} {{");
                                TraceBase.Data(TraceBlock, "    Name: " + genericDataType.Name);
                                TraceBase.Data(TraceBlock, $"    {nameof(genericDataType.DataTypeId)}: {genericDataType.DataTypeId}");
                                TraceBase.Data(TraceBlock, $"    {nameof(genericDataType.BuiltInType)}: {genericDataType.BuiltInType}");
                                TraceBase.Data(TraceBlock, $"    {nameof(genericDataType.Fields)} {{");
                                foreach (GenericEnumerationField f in genericDataType.Fields)
                                {
                                    TraceBase.Data(TraceBlock, $"        {f.Name}, Value: {f.Value}");
                                }
                                TraceBase.Data(TraceBlock, "    }");
                                TraceBase.Data(TraceBlock, "}");
                                TraceBase.EndDataBlock(TraceBlock);
                            }
                        }
                    }
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(CreateSimpleTypesAndEnumsAsync)}");
                }
            }
        }

        /// <summary>
        /// Expects m_semaphore to be held. It replaces each binary ExtensionObject in a decoded
        /// value with its decoded generic object and fetches unknown nested types through
        /// ParseValueInternalAsync. Fields of other types, arrays of more than one dimension and
        /// non-binary values stay as they are.
        /// </summary>
        private async Task ParseFieldsWithAllowSubtypesAsync(GenericStructuredDataTypeDefinition structureDefinition, BaseGenericEncodeableObject ret)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ParseFieldsWithAllowSubtypesAsync)}");
            }
            try
            {
                if (ret is GenericEncodeableStructure structure)
                {
                    // For a structure, every field is checked.
                    foreach (GenericStructureField field in structureDefinition.Fields)
                    {
                        if (field.BuiltInType == BuiltInType.ExtensionObject)
                        {
                            if (field.ValueRank == ValueRanks.Scalar)
                            {
                                ExtensionObject value = structure[field.Name].ToExtensionObject();
                                // Null values and values in other encodings are left as they are.
                                if (value != null && value.Encoding == ExtensionObjectEncoding.Binary)
                                {
                                    IEncodeable ret2 = await ParseValueInternalAsync(value).ConfigureAwait(false);
                                    structure[field.Name] = new Variant(ret2);
                                }
                            }
                            else if (field.ValueRank == ValueRanks.OneDimension)
                            {
                                ExtensionObject[] value = structure[field.Name].ToExtensionObjectArray();
                                if (value != null)
                                {
                                    // The array is rebuilt as a List<ExtensionObject> in the same
                                    // order. Decoded elements are wrapped in a new
                                    // ExtensionObject, and non-binary elements are copied
                                    // unchanged.
                                    List<ExtensionObject> newExtensionObjects = new List<ExtensionObject>();
                                    foreach (ExtensionObject val in value)
                                    {
                                        if (val.Encoding == ExtensionObjectEncoding.Binary)
                                        {
                                            IEncodeable ret2 = await ParseValueInternalAsync(val).ConfigureAwait(false);
                                            newExtensionObjects.Add(new ExtensionObject(ret2));
                                        }
                                        else
                                        {
                                            newExtensionObjects.Add(val);
                                        }
                                    }
                                    structure[field.Name] = new Variant(newExtensionObjects);
                                }
                            }
                        }
                    }
                }
                else if (ret is GenericEncodeableUnion geu && geu.SwitchField != 0)
                {
                    // For a union, only the selected field is checked. SwitchField is 1-based and
                    // 0 means no field was chosen, so with three fields a SwitchField of 2 selects
                    // Fields[1] and a SwitchField of 4 is rejected.
                    if ((long)geu.SwitchField > structureDefinition.Fields.Count)
                    {
                        throw new StatusException(StatusCodes.BadDecodingError, "Union SwitchField exceeds the number of fields");
                    }

                    GenericStructureField field = structureDefinition.Fields[(int)geu.SwitchField - 1];

                    if (field.BuiltInType == BuiltInType.ExtensionObject)
                    {
                        if (field.ValueRank == ValueRanks.Scalar)
                        {
                            ExtensionObject value = geu[field.Name].ToExtensionObject();
                            if (value.Encoding == ExtensionObjectEncoding.Binary)
                            {
                                IEncodeable ret2 = await ParseValueInternalAsync(value).ConfigureAwait(false);
                                geu[field.Name] = new Variant(ret2);
                                // The union holds just this one field, so nothing remains after it
                                // is replaced.
                                return;
                            }
                        }
                        else if (field.ValueRank == ValueRanks.OneDimension)
                        {
                            ExtensionObject[] value = geu[field.Name].ToExtensionObjectArray();
                            List<ExtensionObject> newExtensionObjects = new List<ExtensionObject>();
                            foreach (ExtensionObject val in value)
                            {
                                if (val.Encoding == ExtensionObjectEncoding.Binary)
                                {
                                    IEncodeable ret2 = await ParseValueInternalAsync(val).ConfigureAwait(false);
                                    newExtensionObjects.Add(new ExtensionObject(ret2));
                                }
                                else
                                {
                                    newExtensionObjects.Add(val);
                                }
                            }
                            geu[field.Name] = new Variant(newExtensionObjects);
                        }
                    }
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ParseFieldsWithAllowSubtypesAsync)}");
                }
            }
        }

        /// <summary>
        /// Same walk as ParseFieldsWithAllowSubtypesAsync, but it decodes nested values only from
        /// cached definitions and runs without the semaphore. A missing nested type throws
        /// ArgumentException, which makes ParseValueAsync retry with fetching.
        /// </summary>
        private void ParseFieldsWithAllowSubtypesWithoutFetching(GenericStructuredDataTypeDefinition structureDefinition, BaseGenericEncodeableObject ret)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ParseFieldsWithAllowSubtypesWithoutFetching)}");
            }
            try
            {
                if (ret is GenericEncodeableStructure structure)
                {
                    foreach (GenericStructureField field in structureDefinition.Fields)
                    {
                        if (field.BuiltInType == BuiltInType.ExtensionObject)
                        {
                            if (field.ValueRank == ValueRanks.Scalar)
                            {
                                Variant var = structure[field.Name];
                                ExtensionObject value = var.ToExtensionObject();
                                if (value.Encoding == ExtensionObjectEncoding.Binary)
                                {
                                    IEncodeable ret2 = ParseValueInternalWithoutFetching(value);
                                    structure[field.Name] = new Variant(ret2);
                                }
                            }
                            else if (field.ValueRank == ValueRanks.OneDimension)
                            {
                                Variant var = structure[field.Name];
                                ExtensionObject[] value = var.ToExtensionObjectArray();
                                List<ExtensionObject> newExtensionObjects = new List<ExtensionObject>();
                                foreach (ExtensionObject val in value)
                                {
                                    if (val.Encoding == ExtensionObjectEncoding.Binary)
                                    {
                                        IEncodeable ret2 = ParseValueInternalWithoutFetching(val);
                                        newExtensionObjects.Add(new ExtensionObject(ret2));
                                    }
                                    else
                                    {
                                        newExtensionObjects.Add(val);
                                    }
                                }
                                structure[field.Name] = new Variant(newExtensionObjects);
                            }
                        }
                    }
                }
                else if (ret is GenericEncodeableUnion geu && geu.SwitchField != 0)
                {
                    if ((long)geu.SwitchField > structureDefinition.Fields.Count)
                    {
                        throw new StatusException(StatusCodes.BadDecodingError, "Union SwitchField exceeds the number of fields");
                    }

                    // As in the async walk, a 1-based SwitchField selects the single union field
                    // to decode.
                    GenericStructureField field = structureDefinition.Fields[(int)geu.SwitchField - 1];

                    if (field.BuiltInType == BuiltInType.ExtensionObject)
                    {
                        if (field.ValueRank == ValueRanks.Scalar)
                        {
                            var var = geu[field.Name];
                            ExtensionObject value = var.ToExtensionObject();
                            if (value.Encoding == ExtensionObjectEncoding.Binary)
                            {
                                IEncodeable ret2 = ParseValueInternalWithoutFetching(value);
                                geu[field.Name] = new Variant(ret2);
                                return;
                            }
                        }
                        else if (field.ValueRank == ValueRanks.OneDimension)
                        {
                            var var = geu[field.Name];
                            ExtensionObject[] value = var.ToExtensionObjectArray();
                            List<ExtensionObject> newExtensionObjects = new List<ExtensionObject>();
                            foreach (ExtensionObject val in value)
                            {
                                if (val.Encoding == ExtensionObjectEncoding.Binary)
                                {
                                    IEncodeable ret2 = ParseValueInternalWithoutFetching(val);
                                    newExtensionObjects.Add(new ExtensionObject(ret2));
                                }
                                else
                                {
                                    newExtensionObjects.Add(val);
                                }
                            }
                            geu[field.Name] = new Variant(newExtensionObjects);
                        }
                    }
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ParseFieldsWithAllowSubtypesWithoutFetching)}");
                }
            }
        }

        /// <summary>
        /// Decodes one nested binary ExtensionObject using only the cache, looked up by its
        /// encoding id, then walks its own nested fields the same way. A cache miss throws
        /// ArgumentException instead of going to the server.
        /// </summary>
        private BaseGenericEncodeableObject ParseValueInternalWithoutFetching(ExtensionObject value)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueInternalWithoutFetching)}({value?.TypeId}, {value?.Body})");
            }
            try
            {
                if (!TryGetDataType(value.TypeId.ToNodeId(Session.NamespaceUris), out GenericDataTypeDefinition structureDefinition))
                {
                    throw new ArgumentException("DataType not in cache", nameof(value));
                }

                GenericStructuredDataTypeDefinition structure = structureDefinition as GenericStructuredDataTypeDefinition;
                BaseGenericEncodeableObject ret;
                using (var decoder = new BinaryDecoder(value.Body as byte[], Session.MessageContext))
                {
                    ret = (BaseGenericEncodeableObject)decoder.ReadGenericEncodeable(null, structure);
                }
                ParseFieldsWithAllowSubtypesWithoutFetching(structure, ret);
                return ret;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ParseValueInternalWithoutFetching)}");
                }
            }
        }

        /// <summary>
        /// Reads two attributes per id, BrowseName then DataTypeDefinition, which is the reverse of
        /// the order in ReadStructureDefinitionAndNameAsync. The request uses maxAge 0, no
        /// timestamps, and is split by MaxNodesPerRead. Returns one record per id, in input order.
        /// </summary>
        private async Task<List<DataTypeRequestedData>> ReadDataTypeDefinitionsAndNamesAsync(IList<NodeId> dataTypeIds)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ReadDataTypeDefinitionsAndNamesAsync)}");
            }

            if (TraceBase.IncludeData)
            {
                var TraceBlock = TraceBase.StartDataBlock();
                TraceBase.Data(TraceBlock, "Reading DataTypeDefinitions for {");
                foreach (NodeId dataTypeId in dataTypeIds)
                {
                    TraceBase.Data(TraceBlock, $"    {dataTypeId}");
                }
                TraceBase.Data(TraceBlock, "}");
                TraceBase.EndDataBlock(TraceBlock);
            }
            try
            {
                // read values
                List<ReadValueId> itemsToRead = new List<ReadValueId>();
                foreach (NodeId dataTypeId in dataTypeIds)
                {
                    itemsToRead.Add(new ReadValueId { NodeId = dataTypeId, AttributeId = Attributes.BrowseName });
                    itemsToRead.Add(new ReadValueId { NodeId = dataTypeId, AttributeId = Attributes.DataTypeDefinition });
                }

                List<DataValue> results = await m_session.ReadAsync(itemsToRead, 0u, TimestampsToReturn.Neither, new RequestSettings() { MaxOperationsPerRequest = MaxNodesPerRead }).ConfigureAwait(false);

                List<DataTypeRequestedData> ret = new List<DataTypeRequestedData>();
                var traceBlock = TraceBase.StartDataBlock();
                if (TraceBase.IncludeData)
                {
                    TraceBase.Data(traceBlock, "Read Results {");
                }

                // Results are taken in pairs: results[i] is the name and results[i + 1] the
                // definition of dataTypeIds[i / 2]. With three ids, results[4] and results[5]
                // belong to the third id.
                for (int i = 0; i < results.Count; i = i + 2)
                {
                    DataTypeRequestedData data = new DataTypeRequestedData
                    {
                        NodeId = dataTypeIds[i / 2]
                    };
                    ret.Add(data);

                    // A missing or bad name leaves Name null; the record is still returned.
                    if (results[i].StatusCode.IsGood() && results[i].Value is QualifiedName name)
                    {
                        data.Name = name.Name;
                        if (TraceBase.IncludeData)
                        {
                            TraceBase.Data(traceBlock, $"    DataTypeName {data.Name} for DataTypeId {data.NodeId}");
                        }
                    }
                    else
                    {
                        if (TraceBase.IncludeData)
                        {
                            TraceBase.Data(traceBlock, $"    DataTypeName for DataTypeId {data.NodeId} not found");
                        }
                    }

                    // Any status that is not bad is accepted, uncertain included. A null or
                    // non-ExtensionObject value leaves DataTypeDefinition null, so the caller
                    // treats the type as simple.
                    if (!results[i + 1].StatusCode.IsBad())
                    {
                        if (!results[i + 1].WrappedValue.IsNull)
                        {
                            if (results[i + 1].Value is ExtensionObject extensionObject)
                            {
                                data.DataTypeDefinition = ExtensionObject.GetObject<DataTypeDefinitionDataType>(extensionObject);
                                if (TraceBase.IncludeData)
                                {
                                    if (data.DataTypeDefinition != null)
                                    {
                                        TraceBase.Data(traceBlock, $"    DataTypeDefinition for DataTypeId {data.NodeId} found");
                                    }
                                    else
                                    {
                                        TraceBase.Data(traceBlock, $"    DataTypeDefinition for DataTypeId {data.NodeId} not found");
                                    }
                                }
                            }
                        }
                    }
                }
                if (TraceBase.IncludeData)
                {
                    TraceBase.Data(traceBlock, "}");
                }
                if (TraceBase.IncludeData)
                {
                    TraceBase.EndDataBlock(traceBlock);
                }

                return ret;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ReadDataTypeDefinitionsAndNamesAsync)}");
                }
            }
        }

        /// <summary>
        /// Returns one built-in type per input id, in input order, with Null where no cached
        /// ancestor was found. The lists start out with Null and the input ids, and the recursive
        /// climb fills them.
        /// </summary>
        private async Task<List<BuiltInType>> GetBuiltInTypesAsync(IList<NodeId> dataTypeIds)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetBuiltInTypesAsync)}");
            }
            if (TraceBase.IncludeData)
            {
                var TraceBlock = TraceBase.StartDataBlock();
                TraceBase.Data(TraceBlock, "Get BuiltInTypes for {");
                foreach (NodeId dataTypeId in dataTypeIds)
                {
                    TraceBase.Data(TraceBlock, $"    {dataTypeId}");
                }
                TraceBase.Data(TraceBlock, "}");
                TraceBase.EndDataBlock(TraceBlock);
            }
            try
            {
                GetBuiltInTypeData data = new GetBuiltInTypeData
                {
                    BuiltInTypes = new List<BuiltInType>(),
                    IntermediateDataTypeIds = new List<NodeId>()
                };

                foreach (NodeId dataTypeId in dataTypeIds)
                {
                    data.BuiltInTypes.Add(BuiltInType.Null);
                    data.IntermediateDataTypeIds.Add(dataTypeId);
                }

                await GetBuiltInTypesRecAsync(data, 1).ConfigureAwait(false);
                return data.BuiltInTypes;
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetBuiltInTypesAsync)}");
                }
            }
        }

        /// <summary>
        /// One round of the supertype climb: a single batched browse for the HasSubtype parent of
        /// every entry still Null. Each entry either resolves from a cached parent or moves one
        /// level up for the next round.
        /// </summary>
        private async Task GetBuiltInTypesRecAsync(GetBuiltInTypeData data, int recursionCounter)
        {
            if (TraceBase.IncludeInterfaceCall)
            {
                TraceBase.InterfaceCall($"=> {nameof(DataTypeDefinitionManager)}.{nameof(GetBuiltInTypesRecAsync)}");
            }
            try
            {
                List<BrowseDescription> browseDescriptions = new List<BrowseDescription>();
                for (int i = 0; i < data.BuiltInTypes.Count; i++)
                {
                    if (data.BuiltInTypes[i] == BuiltInType.Null)
                    {
                        browseDescriptions.Add(new BrowseDescription() { BrowseDirection = BrowseDirection.Inverse, ReferenceTypeId = ReferenceTypeIds.HasSubtype, NodeId = data.IntermediateDataTypeIds[i] });
                    }
                }

                // The j-th result belongs to the j-th entry that is still Null, which is why the
                // loop below advances j only for Null entries, in the same order as the loop
                // above.
                List<List<ReferenceDescription>> superTypes = await m_session.BrowseListAsync(browseDescriptions).ConfigureAwait(false);

                bool found = false;
                int j = 0;
                for (int i = 0; i < data.BuiltInTypes.Count; i++)
                {
                    if (data.BuiltInTypes[i] == BuiltInType.Null)
                    {
                        List<ReferenceDescription> result = superTypes[j++];
                        // No parent means the climb ends here and the entry stays Null. If another
                        // entry triggers a further round, this one is browsed again with the same
                        // id and gets the same empty answer.
                        if (result.Count == 0)
                        {
                            if (TraceBase.IncludeData)
                            {
                                TraceBase.Data($"No super type found for node {data.IntermediateDataTypeIds[i]}");
                            }
                            continue;
                        }

                        // More than one parent is not supported and ends the whole lookup with
                        // BadUnexpectedError.
                        if (result.Count != 1)
                        {
                            throw new StatusException(StatusCodes.BadUnexpectedError);
                        }

                        NodeId superTypeId = (NodeId)result[0].NodeId;
                        if (superTypeId == ObjectIds.RootFolder)
                        {
                            continue;
                        }

                        // A cached parent gives the entry its type in this round. For example,
                        // MyCounter with parent UInt32 gets BuiltInType.UInt32, and MyEnum with
                        // parent Enumeration gets BuiltInType.Enumeration.
                        if (TryGetDataType(superTypeId, out GenericDataTypeDefinition superType))
                        {
                            data.BuiltInTypes[i] = superType.BuiltInType;
                        }
                        else
                        {
                            // An uncached parent becomes the id to browse next round, so the climb
                            // moves one level towards the seeded roots.
                            data.IntermediateDataTypeIds[i] = superTypeId;
                            found = true;
                        }
                    }
                }

                // Stops when no entry moved up or after MaxRecursion is exceeded; with the counter
                // starting at 1 that is at most 21 rounds. Entries still unresolved keep
                // BuiltInType.Null.
                if (found && recursionCounter <= MaxRecursion)
                {
                    await GetBuiltInTypesRecAsync(data, ++recursionCounter).ConfigureAwait(false);
                }
            }
            finally
            {
                if (TraceBase.IncludeInterfaceCall)
                {
                    TraceBase.InterfaceCall($"<= {nameof(DataTypeDefinitionManager)}.{nameof(GetBuiltInTypesRecAsync)}");
                }
            }
        }
        #endregion Private methods

        #region Private fields some constants (MaxDepth, default operationLimits)

        /// <summary>
        /// Bounds both recursive walks: the structure graph fetch and the supertype climb.
        /// </summary>
        private int MaxRecursion => 20;

        /// <summary>
        /// The default value for <see cref="MaxNodesPerBrowse"/>
        /// </summary>
        public static readonly uint DefaultMaxNodesPerBrowse = 10;

        /// <summary>
        /// The default value for <see cref="MaxNodesPerRead"/>
        /// </summary>
        public static readonly uint DefaultMaxNodesPerRead = 100;

        /// <summary>
        /// The default value for <see cref="MaxNodesPerTranslateBrowsePathsToNodeIds"/>
        /// </summary>
        public static readonly uint DefaultMaxNodesPerTranslateBrowsePathsToNodeIds = 10;
        #endregion Private fields some constants (MaxDepth, default operationLimits)

        #region Private Members

        private readonly Session m_session;
        /// <summary>
        /// Guards both the contents of m_dataTypes and the swap of the whole dictionary. It is held
        /// only for short synchronous sections and never across an await.
        /// </summary>
        private readonly object m_dictionaryLock = new object();
        /// <summary>
        /// Keyed by data type id and by each non-null encoding id, so one structure definition can
        /// appear as the value of up to four keys.
        /// </summary>
        private Dictionary<NodeId, GenericDataTypeDefinition> m_dataTypes;
        /// <summary>
        /// True only while the cache holds nothing but the seeded types. ConnectionStatusUpdate
        /// then has nothing to clear or remap.
        /// </summary>
        private bool m_cacheIsClear;
        /// <summary>
        /// Serialises every path that may fetch from the server. It is not reentrant, so the
        /// internal methods assume it is held and never wait on it.
        /// </summary>
        private readonly SemaphoreSlim m_semaphore;
        /// <summary>
        /// Null in DataTypeDefinitionOnly mode unless SetConfiguration created it. It is replaced
        /// on ClearCache and released on Dispose.
        /// </summary>
        private DataTypeManager m_dataTypeManager;
        private GenericDataTypeDefinitionCoverter m_converter;
        private DataTypeDefinitionManagerConfiguration m_configuration;
        private ReconnectBehavior m_reconnectBehavior;
        /// <summary>
        /// The namespace table in force when the cached ids were built. ConnectionStatusUpdate
        /// updates it each time it accepts or remaps the session's table.
        /// </summary>
        private NamespaceTable m_namespaceUris;
        private bool m_disposed;
        #endregion Private Members

        #region ConnectionStatus Handling

        /// <summary>
        /// On a reconnect (the session was recreated, or went from Connecting to Connected), this
        /// applies the reconnect behavior. ClearCache always clears. The other two modes compare
        /// namespace tables: nothing changed means only the snapshot is updated,
        /// ClearCacheOnNamespaceTableChange clears, and MapCachedIdsIfRequired rebuilds the
        /// dictionary with remapped namespace indexes.
        /// </summary>
        private void ConnectionStatusUpdate(Session sender, ServerConnectionStatusUpdateEventArgs e)
        {
            if (TraceBase.IncludeProgramFlow)
            {
                TraceBase.ProgramFlow($"=> {nameof(DataTypeDefinitionManager)}.{nameof(ConnectionStatusUpdate)}(Status: {e.Status})");
            }
            try
            {
                // Cache is already empty, nothing to do.
                if (m_cacheIsClear)
                {
                    return;
                }

                // reconnected
                if (e.Status == ServerConnectionStatus.SessionAutomaticallyRecreated || (e.PreviousStatus == ServerConnectionStatus.Connecting && e.Status == ServerConnectionStatus.Connected))
                {
                    // Clear Cache
                    if (m_reconnectBehavior == ReconnectBehavior.ClearCache)
                    {
                        m_namespaceUris = Session.NamespaceUris;
                        if (TraceBase.IncludeInfo)
                        {
                            TraceBase.Info($"{nameof(DataTypeDefinitionManager)}: Clear Cache");
                        }
                        ClearCache();
                        return;
                    }

                    // Any index whose entry differs from its own position counts as changed. For
                    // example, a mapping of [0, 1, 3, 2] gives changed indexes 2 and 3.
                    ushort[] namespaceNewToOld = Session.NamespaceUris.CreateMapping(m_namespaceUris);// old index for new index
                    List<ushort> modifiedNamespaces = new List<ushort>(); // namespaceIndexes where mapping changed
                    for (ushort i = 0; i < namespaceNewToOld.Length; i++)
                    {
                        if (i != namespaceNewToOld[i])
                        {
                            modifiedNamespaces.Add(i);
                        }
                    }

                    // Same namespace layout: cached ids stay valid, so only the snapshot is
                    // refreshed.
                    if (modifiedNamespaces.Count == 0)
                    {
                        m_namespaceUris = Session.NamespaceUris;
                        return;
                    }

                    if (m_reconnectBehavior == ReconnectBehavior.ClearCacheOnNamespaceTableChange)
                    {
                        if (TraceBase.IncludeInfo)
                        {
                            TraceBase.Info($"{nameof(DataTypeDefinitionManager)}: Clear Cache. NamespaceTable changed.");
                        }
                        ClearCache();
                        m_namespaceUris = Session.NamespaceUris;
                        return;
                    }

                    // The new dictionary is built on the side and swapped in at the end, so
                    // lookups never see a partly remapped cache.
                    Dictionary<NodeId, GenericDataTypeDefinition> newDictionary = new Dictionary<NodeId, GenericDataTypeDefinition>();
                    if (TraceBase.IncludeInfo)
                    {
                        TraceBase.Info("Mapping of Namespaces of cached DataTypeDefinitions {");
                        foreach (ushort idx in modifiedNamespaces)
                        {
                            TraceBase.Info($"    {m_namespaceUris[idx]}: {idx} -> {namespaceNewToOld[idx]}");
                        }
                        TraceBase.Info("}");
                    }
                    int mappedDataTypes = 0;
                    lock (m_dictionaryLock)
                    {
                        // Distinct is needed because a structure is stored under several keys.
                        // Each definition is handled once and all its keys are added again, which
                        // avoids duplicate-key failures.
                        var all = m_dataTypes.Values.Distinct();
                        foreach (GenericDataTypeDefinition data in all)
                        {
                            NodeId dataTypeId = data.DataTypeId;
                            if (modifiedNamespaces.Contains(dataTypeId.NamespaceIndex))
                            {
                                ushort index = namespaceNewToOld[dataTypeId.NamespaceIndex];
                                // A type whose namespace has no counterpart is left out of the new
                                // dictionary, so a later lookup fetches it from the server again.
                                if (index == ushort.MaxValue)
                                {
                                    // Should not happen -> Cache was not cleared if this case would occur.
                                    if (TraceBase.IncludeInfo)
                                    {
                                        TraceBase.Info("Removed DataType " + data.Name + ". NamespaceMapping not possible.");
                                    }
                                    continue;
                                }

                                // The id is changed on the shared definition object itself, so
                                // supertype and field links held by other structures see the new
                                // id as well.
                                data.DataTypeId = new NodeId(dataTypeId.IdType, dataTypeId.Identifier, index);
                                newDictionary.Add(data.DataTypeId, data);
                                if (data is GenericStructuredDataTypeDefinition structureData)
                                {
                                    // BinaryEncodingId
                                    if (structureData.BinaryEncodingId != null)
                                    {
                                        // Encoding ids take the data type's new namespace index,
                                        // not an index derived from their own namespace.
                                        structureData.BinaryEncodingId = new NodeId(structureData.BinaryEncodingId.IdType, structureData.BinaryEncodingId.Identifier, index);
                                        newDictionary.Add(structureData.BinaryEncodingId, structureData);
                                    }

                                    // XmlEncodingId
                                    if (structureData.XmlEncodingId != null)
                                    {
                                        structureData.XmlEncodingId = new NodeId(structureData.XmlEncodingId.IdType, structureData.XmlEncodingId.Identifier, index);
                                        newDictionary.Add(structureData.XmlEncodingId, structureData);
                                    }

                                    // JsonEncodingId
                                    if (structureData.JsonEncodingId != null)
                                    {
                                        structureData.JsonEncodingId = new NodeId(structureData.JsonEncodingId.IdType, structureData.JsonEncodingId.Identifier, index);
                                        newDictionary.Add(structureData.JsonEncodingId, structureData);
                                    }
                                }
                                mappedDataTypes++;
                                if (TraceBase.IncludeData)
                                {
                                    TraceBase.Data($"{data.Name}: New DataTypeId: {data.DataTypeId}");
                                }
                            }
                            else
                            {
                                // Types in namespaces that did not move are added again under the
                                // same keys, including their encoding ids.
                                newDictionary.Add(data.DataTypeId, data);
                                if (data is GenericStructuredDataTypeDefinition unchangedStructure)
                                {
                                    if (!NodeId.IsNull(unchangedStructure.BinaryEncodingId))
                                    {
                                        newDictionary.Add(unchangedStructure.BinaryEncodingId, unchangedStructure);
                                    }

                                    if (!NodeId.IsNull(unchangedStructure.XmlEncodingId))
                                    {
                                        newDictionary.Add(unchangedStructure.XmlEncodingId, unchangedStructure);
                                    }

                                    if (!NodeId.IsNull(unchangedStructure.JsonEncodingId))
                                    {
                                        newDictionary.Add(unchangedStructure.JsonEncodingId, unchangedStructure);
                                    }
                                }
                            }
                        } // foreach

                        m_namespaceUris = Session.NamespaceUris;
                        if (TraceBase.IncludeInfo)
                        {
                            TraceBase.Info($"{mappedDataTypes} DataTypes mapped.");
                        }
                        // A single assignment under the lock, so readers see either the old or the
                        // new dictionary as a whole.
                        m_dataTypes = newDictionary;
                        if (mappedDataTypes > 0)
                        {
                            // The event is raised only when at least one cached id was actually
                            // rewritten, and it is raised while the lock is still held.
                            RaiseNamespaceMappedAfterReconnectEvent();
                        }
                    } // lock
                }
            }
            finally
            {
                if (TraceBase.IncludeProgramFlow)
                {
                    TraceBase.ProgramFlow($"<= {nameof(DataTypeDefinitionManager)}.{nameof(ConnectionStatusUpdate)}");
                }
            }
        }

        /// <summary>
        /// Raised after reconnect where Map cached Ids required and some DataType IDs or EncodingId was mapped.
        /// </summary>
        public event EventHandler<EventArgs> NamespaceMappedAfterReconnect;

        /// <summary>
        /// The configuration defines whether the DataType information is loaded from the .NET classes or from DataType description.
        /// </summary>
        public enum DataTypeDefinitionManagerConfiguration
        {
            /// <summary>
            /// Loads the DataType information from the .NET classes
            /// </summary>
            Default,

            /// <summary>
            /// Loads the DataType information only from the DataTypeDescriptions. This mode does not allow extension classes for encodeable structures
            /// </summary>
            DataTypeDefinitionOnly,

            /// <summary>
            /// Loads the DataType information only from the DataTypeDictionary. This mode does not allow extension classes for encodeable structures
            /// </summary>
            DataTypeDictionaryOnly,
        }
        #endregion ConnectionStatus Handling

        #region ReconnectBehavior

        /// <summary>
        /// The ReconnectBehavior
        /// </summary>
        public enum ReconnectBehavior
        {
            /// <summary>
            /// Clears the cache in case NamespaceTable changed during reconnect.
            /// </summary>
            ClearCacheOnNamespaceTableChange,

            /// <summary>
            /// Map cached DataType Ids if required. Clear the cache if UADiscovery wasn't successfull.
            /// </summary>
            MapCachedIdsIfRequired,

            /// <summary>
            /// Clears the cache.
            /// </summary>
            ClearCache,
        }
        #endregion ReconnectBehavior
    }
}
