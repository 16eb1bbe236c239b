/*
 * Builds the settings used to create address-space nodes for PubSub and key-credential models,
 * wires up the key credential configuration, registers the standard aggregate functions, and tears
 * everything down when the server stops. CreatePubSubInstances and CreateKeyCredentialInstances
 * pick settings by the model's runtime type. Each requested NodeId is a string id in the last
 * namespace index of CoreNodeManager, built from escaped name segments by the StringNodeName
 * overloads. StartKeyCredentialConfiguration binds its model with CreateKeyCredentialInstances as
 * the settings callback. OnServerStopping disposes those bindings on the same synchronization
 * context before it shuts down the managers.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using NormeTra.UaBase;
using NormeTra.UaServer;
using Trace = NormeTra.UaBase.TraceBase<NormeTra.UaServer.TraceServerModuleInfo>;

#endregion

namespace NormeTra.UaServer
{
    public partial class ServerManager
    {
        #region Method to create instance settings
        #region CreatePubSubInstances
        /// <summary>
        /// Returns creation settings for one PubSub model object, or null when the argument matches
        /// no case. The namespace index is the last entry of CoreNodeManager.NamespaceIndexes, cast
        /// to ushort, and every NodeId and BrowseName below uses it.
        /// </summary>
        private CreateInstanceSettings CreatePubSubInstances(object arg)
        {
            // get the namespace index for the ServerNodeSet.
            ushort namespaceIndex = (ushort)(CoreNodeManager.NamespaceIndexes.Last());

            // A case is chosen by the runtime type of arg. The first matching case wins.
            switch (arg)
            {
                #region PubSubConnection
                //---------------------------------------------
                // PubSubConnection
                //---------------------------------------------

                case PubSubConnectionModel model:
                {
                    // create settings objects for PubSubConnection object tree.
                    var settings = new CreateObjectSettings
                    {
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        RequestedNodeId = new NodeId($"Server.PublishSubscribe{StringNodeName(model.Name)}", namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasPubSubConnection,
                    };
                    // The node id depends only on the connection name. For a name "Conn.1",
                    // StringNodeName yields ".$Conn..1", so the requested id is
                    // "Server.PublishSubscribe.$Conn..1".
                    return settings;
                }
                #endregion

                #region WriterGroup
                //---------------------------------------------
                // WriterGroup
                //---------------------------------------------

                case WriterGroupModel model:
                {
                    // The first path segment goes through the string overload and the rest through
                    // the sequence overload, with ".WriterGroups" inserted between them. For
                    // FullPath ["C1","WG1"] the path is ".$C1.WriterGroups.$WG1". First() throws
                    // InvalidOperationException on an empty FullPath.
                    string path = $"{StringNodeName(model.FullPath.First())}.WriterGroups{StringNodeName(model.FullPath.Skip(1))}";
                    // create settings objects for writer group object tree.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId("Server.PublishSubscribe" + path, namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasWriterGroup,
                        ChildrenSettings =
                        {
                            new ChildVariableSettings {BrowsePath = { "SecurityGroupId" }, OmitIfOptional = !model.CanUseSecurityGroups },
                            new ChildVariableSettings {BrowsePath = { "SecurityKeyServices" }, OmitIfOptional = !model.CanUseSecurityGroups }
                        }
                    };
                    // When the model cannot use security groups, the SecurityGroupId and
                    // SecurityKeyServices children are marked OmitIfOptional.
                    return settings;
                }
                #endregion

                #region ReaderGroup
                //---------------------------------------------
                // ReaderGroup
                //---------------------------------------------

                case ReaderGroupModel model:
                {
                    // Built like the writer group path but with ".ReaderGroups". For ["C1","RG1"]
                    // it gives ".$C1.ReaderGroups.$RG1".
                    string path = $"{StringNodeName(model.FullPath.First())}.ReaderGroups{StringNodeName(model.FullPath.Skip(1))}";
                    // create settings objects for reader group object tree.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId("Server.PublishSubscribe" + path, namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasReaderGroup,
                        ChildrenSettings =
                        {
                            new ChildVariableSettings {BrowsePath = { "SecurityGroupId" }, OmitIfOptional = !model.CanUseSecurityGroups },
                            new ChildVariableSettings {BrowsePath = { "SecurityKeyServices" }, OmitIfOptional = !model.CanUseSecurityGroups }
                        }
                    };
                    // The two security children follow the same omit rule as for writer groups.
                    return settings;
                }
                #endregion

                #region DataSetWriter
                //---------------------------------------------
                // DataSetWriter
                //---------------------------------------------

                case DataSetWriterModel model:
                {
                    // Writers reuse the ".WriterGroups" layout, and every segment after the first
                    // is appended in order. For ["C1","WG1","W1"] the id is
                    // "Server.PublishSubscribe.$C1.WriterGroups.$WG1.$W1".
                    string path = $"{StringNodeName(model.FullPath.First())}.WriterGroups{StringNodeName(model.FullPath.Skip(1))}";
                    // create settings objects for data set writer.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId("Server.PublishSubscribe" + path, namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasDataSetWriter,
                    };
                    return settings;
                }
                #endregion

                #region DataSetReader
                //---------------------------------------------
                // DataSetReader
                //---------------------------------------------

                case DataSetReaderModel model:
                {
                    // Readers reuse the ".ReaderGroups" layout. For ["C1","RG1","R1"] the id is
                    // "Server.PublishSubscribe.$C1.ReaderGroups.$RG1.$R1".
                    string path = $"{StringNodeName(model.FullPath.First())}.ReaderGroups{StringNodeName(model.FullPath.Skip(1))}";
                    // create settings objects for data set reader object tree.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId("Server.PublishSubscribe" + path, namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasDataSetReader,
                        ChildrenSettings =
                        {
                            new ChildVariableSettings {BrowsePath = { "SecurityMode" }, OmitIfOptional = !model.CanUseSecurityGroups },
                            new ChildVariableSettings {BrowsePath = { "SecurityGroupId" }, OmitIfOptional = !model.CanUseSecurityGroups },
                            new ChildVariableSettings {BrowsePath = { "SecurityKeyServices" }, OmitIfOptional = !model.CanUseSecurityGroups }
                        }
                    };
                    // Unlike the group cases, three children are controlled by
                    // CanUseSecurityGroups here, SecurityMode included.
                    return settings;
                }
                #endregion

                #region PublishedDataSet
                //---------------------------------------------
                // PublishedDataSet
                //---------------------------------------------

                case PublishedDataSetModel model:
                {
                    // create settings objects for published data set.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId($"Server.PublishSubscribe.PublishedDataSets{StringNodeName(model.Name)}", namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                    };
                    // Only model.Name goes into the id, not a path. Two published data sets with
                    // the same name therefore request the same NodeId.
                    return settings;
                }
                #endregion

                #region PublishedDataSetFolders
                //---------------------------------------------
                // PublishedDataSetFolders
                //---------------------------------------------

                case DataSetFolderModel model:
                {
                    // The whole FullPath is escaped segment by segment. For ["A","B"] the id
                    // becomes "Server.PublishSubscribe.PublishedDataSets.Folders.$A.$B".
                    string path = StringNodeName(model.FullPath);
                    // Folders are linked with Organizes rather than HasComponent.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId($"Server.PublishSubscribe.PublishedDataSets.Folders{path}", namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.Organizes
                    };
                    // Returned with no children settings.
                    return settings;
                }
                #endregion

                #region SubscribedDataSet
                //---------------------------------------------
                // SubscribedDataSet
                //---------------------------------------------

                case SubscribedDataSetMirrorVariablesModel model:
                {
                    // The id's location depends on the length of the model's path.
                    string path;
                    // A four-segment path is placed under a reader group. Count() enumerates
                    // FullPath once more before the segments are read again below.
                    if (model.FullPath.Count() == 4)
                    {
                        // For ["C1","RG1","R1","M"] the id is
                        // "Server.PublishSubscribe.$C1.ReaderGroups.$RG1.$R1.$M".
                        path = $"Server.PublishSubscribe{StringNodeName(model.FullPath.First())}.ReaderGroups{StringNodeName(model.FullPath.Skip(1))}";
                    }
                    else
                    {
                        // Any other length places the node under SubscribedDataSets with every
                        // segment escaped. For ["S"] that is
                        // "Server.PublishSubscribe.SubscribedDataSets.$S".
                        path = "Server.PublishSubscribe.SubscribedDataSets" + StringNodeName(model.FullPath);
                    }
                    // Unlike the earlier cases, DisplayName and RolePermissions are set explicitly
                    // from the model.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId(path, namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        DisplayName = model.Name,
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                        RolePermissions = model.RolePermissions,
                    };
                    return settings;
                }
                #endregion

                #region SubscribedDataSetVariable
                //---------------------------------------------
                // SubscribedDataSetVariable
                //---------------------------------------------

                case SubscribedDataSetMirrorVariableModel model:
                {
                    // Same split as the mirror object, one level deeper, since the variable sits
                    // one segment below its mirror.
                    string path;
                    // Five segments means the variable belongs to a mirror under a reader group.
                    // Any other count falls back to the SubscribedDataSets subtree.
                    if (model.FullPath.Count() == 5)
                    {
                        // For ["C1","RG1","R1","M","F"] the id is
                        // "Server.PublishSubscribe.$C1.ReaderGroups.$RG1.$R1.$M.$F".
                        path = $"Server.PublishSubscribe{StringNodeName(model.FullPath.First())}.ReaderGroups{StringNodeName(model.FullPath.Skip(1))}";
                    }
                    else
                    {
                        // The same escaping applies here, so a segment "x.y" becomes ".$x..y".
                        path = "Server.PublishSubscribe.SubscribedDataSets" + StringNodeName(model.FullPath);
                    }
                    // Name, description, data type, value rank and array dimensions all come from
                    // FieldMetaData, not from the model itself. The variable is given CurrentRead
                    // access only.
                    var settings = new CreateVariableSettings
                    {
                        RequestedNodeId = new NodeId(path, namespaceIndex),
                        BrowseName = new QualifiedName(model.FieldMetaData.Name, namespaceIndex),
                        DisplayName = model.FieldMetaData.Name,
                        Description = model.FieldMetaData.Description,
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                        AccessLevel = AccessLevels.CurrentRead,
                        RolePermissions = model.RolePermissions,
                        DataType = model.FieldMetaData.DataType,
                        ValueRank = model.FieldMetaData.ValueRank,
                        ArrayDimensions = model.FieldMetaData.ArrayDimensions
                    };
                    // Returned as CreateVariableSettings, unlike the object settings of the other
                    // cases.
                    return settings;
                }
                #endregion

                #region PubSubDiagnosticsCounterModel
                //---------------------------------------------
                // PubSubDiagnosticsCounterModel
                //---------------------------------------------

                case PubSubDiagnosticsCounterModel model:
                {
                    // create settings objects for the diagnostics counter.
                    var settings = new CreateVariableSettings
                    {
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                    };
                    // Only BrowseName and ReferenceTypeId are set. This is the one case here that
                    // requests no NodeId.
                    return settings;
                }
                #endregion

                #region SecurityGroupFolders
                //---------------------------------------------
                // SecurityGroupFolders
                //---------------------------------------------

                case SecurityGroupFolderModel model:
                {
                    // create settings objects for the security group folders.
                    string path = StringNodeName(model.FullPath);
                    // Security group folders use the same escaped-path scheme as data set folders,
                    // under "SecurityGroups.Folders". For ["F1"] that is
                    // "Server.PublishSubscribe.SecurityGroups.Folders.$F1".
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId($"Server.PublishSubscribe.SecurityGroups.Folders{path}", namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.Organizes
                    };
                    // Linked with Organizes, like data set folders.
                    return settings;
                }
                #endregion

                #region SecurityGroup
                //---------------------------------------------
                // SecurityGroup
                //---------------------------------------------

                case SecurityGroupModel model:
                {
                    // create settings objects for the security group.
                    string path = StringNodeName(model.FullPath);
                    // The id is the escaped full path under "SecurityGroups". The InvalidateKeys
                    // and ForceKeyRotation children get s_sksAdminRolePermissions instead of
                    // inheriting any other permissions.
                    var settings = new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId($"Server.PublishSubscribe.SecurityGroups{path}", namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                        ChildrenSettings =
                        {
                            new ChildInstanceSettings() { BrowsePath = { "InvalidateKeys"}, RolePermissions = s_sksAdminRolePermissions },
                            new ChildInstanceSettings() { BrowsePath = { "ForceKeyRotation"}, RolePermissions = s_sksAdminRolePermissions }
                        },
                    };
                    // Unlike the other cases, these child settings set RolePermissions rather than
                    // OmitIfOptional.
                    return settings;
                }
                #endregion

                // A null arg matches no type pattern and lands here too.
                default:
                {
                    // Null tells the caller that no settings were produced for this object.
                    return null;
                }
            }
        }
        #endregion
        #endregion

        /// <summary>
        /// Escapes a name for use in a string node id: prefixes it with ".$" and replaces '.' with "..".
        /// </summary>
        private object StringNodeName(string name)
        {
            // The result always starts with ".$", so each escaped name forms one id segment.
            var stringValue = new StringBuilder(".$");
            // A null name yields ".$(null)" instead of throwing.
            if (name == null)
            {
                stringValue.Append("(null)");
                return stringValue.ToString();
            }
            // Dots are doubled so that a dot inside a name is not read as a segment separator. For
            // example "a.b" becomes ".$a..b".
            string escapedName = name.Replace(".", "..");
            stringValue.Append(escapedName);
            // The return type is object. Callers use it inside string interpolation or
            // concatenation, where it is converted back to text.
            return stringValue.ToString();
        }
        /// <summary>
        /// Sequence overload: it emits one ".$"-prefixed, dot-doubled segment per element, in
        /// order. For ["x","y.z"] it returns ".$x.$y..z".
        /// </summary>
        private static string StringNodeName(IEnumerable<string> fullPath)
        {
            var stringValue = new StringBuilder();
            // A null sequence gives "(null)" with no ".$" prefix, unlike the string overload.
            if (fullPath == null)
            {
                stringValue.Append("(null)");
                return stringValue.ToString();
            }
            // An empty sequence appends nothing and returns an empty string. FullPath.Skip(1) on a
            // one-element path therefore adds no segments.
            foreach (string name in fullPath)
            {
                stringValue.Append('.');
                stringValue.Append('$');
                // A null element inside the sequence becomes ".$(null)" rather than throwing.
                string escapedName = name == null ? "(null)" : name.Replace(".", "..");
                stringValue.Append(escapedName);
            }
            return stringValue.ToString();
        }

        /// <summary>
        /// Creates the key credential store and, if one exists, exposes it through a bound folder
        /// model. Otherwise it removes the standard node.
        /// </summary>
        private void StartKeyCredentialConfiguration()
        {
            m_keyCredentialStore = CreateKeyCredentialStore();
            // With no store there is nothing to expose, so the predefined
            // KeyCredentialConfiguration node is deleted and setup stops.
            if (m_keyCredentialStore == null)
            {
                // remove KeyCredentialConfiguration node from namespace 0
                CoreNodeManager.DeleteNode(DefaultRequestContext, ObjectIds.KeyCredentialConfiguration, true);
                return;
            }

            // create a new version node for the NodeManager to track
            var nodeId = new NodeId("Server.KeyCredentialConfiguration.NodeVersion", CoreNodeManager.NamespaceIndexes.Last());
            // The version node id uses the same last-namespace-index rule as the instance
            // callbacks.
            CoreNodeManager.CreateNodeVersion(ObjectIds.KeyCredentialConfiguration, nodeId);

            // The model wraps the store that was just created.
            KeyCredentialConfigurationFolderModel model = new(m_keyCredentialStore);

            // The model is kept in a field. The binding kept next to it is disposed in
            // OnServerStopping.
            m_keyCredentialConfiguration = model;
            // CreateKeyCredentialInstances is passed as the callback that turns the model's
            // objects into node settings. The binding runs on m_synchronizationContext.
            m_keyCredentialConfigurationBinding = CoreNodeManager.BindModel(
                ObjectIds.KeyCredentialConfiguration,
                model,
                CreateKeyCredentialInstances,
                m_synchronizationContext,
                null
            );

            // populate the model after it's been bound.
            m_synchronizationContext.Post(async _ =>
            {
                // Population is posted to the context only after binding. The posted async lambda
                // returns void, so an exception escaping it would not reach this method; it is
                // caught and traced instead.
                try
                {
                    // The folder is filled asynchronously, so StartKeyCredentialConfiguration
                    // returns before population finishes.
                    await model.PopulateFolderAsync().KeepContext();
                }
                catch (Exception e)
                {
                    // Population errors are only logged. The bound node stays in place.
                    Trace.Error(e, "Error while populating KeyCredentialConfigurationFolder.");
                }
            }, null);
        }

        /// <summary>
        /// Settings callback used by the key credential binding. It handles
        /// KeyCredentialConfigurationModel and returns null for any other argument.
        /// </summary>
        private CreateInstanceSettings CreateKeyCredentialInstances(object arg)
        {
            // Same namespace rule as CreatePubSubInstances: the last index of CoreNodeManager.
            ushort namespaceIndex = (ushort)CoreNodeManager.NamespaceIndexes.Last();
            switch (arg)
            {
                #region KeyCredentialConfigurationModel
                // The name is escaped inline with the same dot doubling as StringNodeName. For
                // "svc.a" the id is "Server.KeyCredentialConfiguration.$svc..a". A null name
                // throws here, because Replace is called on it.
                case KeyCredentialConfigurationModel model:
                {
                    // The three methods require an encrypted channel and share
                    // s_keyCredentialRolePermissions with the object itself. EndpointUrls is
                    // omitted, if optional, when it is null or empty, and ServiceStatus is always
                    // requested.
                    return new CreateObjectSettings
                    {
                        RequestedNodeId = new NodeId($"Server.KeyCredentialConfiguration.${model.Name.Replace(".", "..")}", namespaceIndex),
                        BrowseName = new QualifiedName(model.Name, namespaceIndex),
                        ReferenceTypeId = ReferenceTypeIds.HasComponent,
                        ChildrenSettings =
                        {
                            new ChildMethodSettings { BrowsePath = { "GetEncryptingKey" }, RolePermissions = s_keyCredentialRolePermissions, AccessRestrictions = AccessRestrictionType.EncryptionRequired },
                            new ChildMethodSettings { BrowsePath = { "UpdateCredential" }, RolePermissions = s_keyCredentialRolePermissions, AccessRestrictions = AccessRestrictionType.EncryptionRequired },
                            new ChildMethodSettings { BrowsePath = { "DeleteCredential" }, RolePermissions = s_keyCredentialRolePermissions, AccessRestrictions = AccessRestrictionType.EncryptionRequired },
                            new ChildInstanceSettings { BrowsePath = { "EndpointUrls" }, OmitIfOptional = model.EndpointUrls == null || model.EndpointUrls.Length == 0 },
                            new ChildInstanceSettings { BrowsePath = { "ServiceStatus" } }
                        },
                        RolePermissions = s_keyCredentialRolePermissions
                    };
                }
                #endregion
                // Any other argument, null included, produces no settings.
                default:
                    return null;
            }
        }

        /// <summary>
        /// Registers an aggregate and adds it to the aggregate function folders.
        /// </summary>
        protected virtual void RegisterAggregate(
            NodeId aggregateId,
            QualifiedName aggregateName,
            AggregatorFactory factory
        )
        {
            // add the aggregate to the aggregate functions folder of the server capabilities.
            var settings = new AddNodeSettings
            {
                ParentNodeId = ObjectIds.Server_ServerCapabilities_AggregateFunctions,
                ReferenceTypeId = ReferenceTypeIds.HasComponent,
                RequestedNodeId = aggregateId,
                BrowseName = aggregateName,
                TypeDefinitionId = ObjectTypeIds.AggregateFunctionType,
                Attributes = new ObjectAttributes()
            };
            // Filled by AddNode on success, or set to aggregateId when the node already exists.
            NodeId nodeId = null;
            // Tries to create the aggregate node under the server capabilities AggregateFunctions
            // folder.
            var result = RootNodeManager.AddNode(DefaultRequestContext, settings, out nodeId);

            // When the node already exists, only a HasComponent reference from the capabilities
            // folder to that existing node is added.
            if (result == StatusCodes.BadNodeIdExists)
            {
                result = RootNodeManager.AddReference(
                    DefaultRequestContext,
                    ObjectIds.Server_ServerCapabilities_AggregateFunctions,
                    ReferenceTypeIds.HasComponent,
                    false,
                    aggregateId,
                    true
                );
                // The existing id becomes the target for the history folder reference below.
                nodeId = aggregateId;
            }

            // add reference to the historical data configuration folder.
            if (result.IsGood())
            {
                // The history AggregateFunctions folder gets a reference only if the previous step
                // succeeded. An earlier failure leaves result bad and skips this call.
                result = RootNodeManager.AddReference(
                    DefaultRequestContext,
                    ObjectIds.HistoryServerCapabilities_AggregateFunctions,
                    ReferenceTypeIds.HasComponent,
                    false,
                    nodeId,
                    true
                );
            }

            // Failures are only traced. The factory is registered in the aggregate manager
            // whatever the address-space result was.
            if (result.IsBad())
            {
                Trace.Error(result);
            }

            // register aggregate.
            m_aggregateManager.RegisterFactory(aggregateId, factory);
        }

        /// <summary>
        /// Registers each standard aggregate, all with Aggregators.CreateStandardCalculator as the
        /// factory. The method is virtual, so a subclass can replace or extend the list.
        /// </summary>
        protected virtual void OnRegisterAggregates()
        {
            RegisterAggregate(ObjectIds.AggregateFunction_AnnotationCount, "AnnotationCount", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Average, "Average", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Count, "Count", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Delta, "Delta", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_DeltaBounds, "DeltaBounds", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_DurationBad, "DurationBad", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_DurationGood, "DurationGood", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_DurationInStateNonZero, "DurationInStateNonZero", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_DurationInStateZero, "DurationInStateZero", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_End, "End", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_EndBound, "EndBound", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Interpolative, "Interpolative", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Maximum, "Maximum", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Maximum2, "Maximum2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_MaximumActualTime, "MaximumActualTime", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_MaximumActualTime2, "MaximumActualTime2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Minimum, "Minimum", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Minimum2, "Minimum2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_MinimumActualTime, "MinimumActualTime", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_MinimumActualTime2, "MinimumActualTime2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_NumberOfTransitions, "NumberOfTransitions", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_PercentBad, "PercentBad", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_PercentGood, "PercentGood", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Range, "Range", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Range2, "Range2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_StandardDeviationPopulation, "StandardDeviationPopulation", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_StandardDeviationSample, "StandardDeviationSample", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Start, "Start", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_StartBound, "StartBound", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_TimeAverage, "TimeAverage", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_TimeAverage2, "TimeAverage2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Total, "Total", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_Total2, "Total2", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_VariancePopulation, "VariancePopulation", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_VarianceSample, "VarianceSample", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_WorstQuality, "WorstQuality", Aggregators.CreateStandardCalculator);
            RegisterAggregate(ObjectIds.AggregateFunction_WorstQuality2, "WorstQuality2", Aggregators.CreateStandardCalculator);
        }

        /// <summary>
        /// Marks the server as not running, releases the bindings and models on the synchronization
        /// context, disposes the timers, then shuts down the managers.
        /// </summary>
        protected override void OnServerStopping()
        {
            // unbind models.
            m_running = false;

            // Send runs the delegate on the context and waits for it. The bindings are therefore
            // disposed on the same context they were bound with, in order with work already posted
            // there.
            m_synchronizationContext?.Send(_ =>
            {
                // Each field is set to null right after disposal, so a second pass through this
                // code finds nothing left to dispose.
                m_publishSubscribeBinding?.Dispose();
                m_publishSubscribeBinding = null;

                m_publishSubscribeModel?.Dispose();
                m_publishSubscribeModel = null;

                m_keyCredentialConfigurationBinding?.Dispose();
                m_keyCredentialConfigurationBinding = null;
            }, null);

            // This no-op Send returns only after the context has run it. It acts as a barrier
            // before the context reference is dropped.
            m_synchronizationContext?.Send(_ => { }, null);

            // Later null-conditional uses of the context become no-ops after this.
            m_synchronizationContext = null;

            // Each timer is disposed once and its field cleared.
            if (m_shutdownTimer != null)
            {
                m_shutdownTimer.Dispose();
                m_shutdownTimer = null;
            }

            // The shutdown countdown timer is disposed and cleared while the lock on
            // m_serverObject is held.
            lock (m_serverObject)
            {
                if (m_secondsTillShutDownTimer != null)
                {
                    m_secondsTillShutDownTimer.Dispose();
                    m_secondsTillShutDownTimer = null;
                }
            }

            // The registration timer is disposed and cleared the same way.
            if (m_registrationTimer != null)
            {
                m_registrationTimer.Dispose();
                m_registrationTimer = null;
            }

            // shutdown managers.
            m_subscriptionManager.Shutdown();
            // Managers are shut down in this order: subscriptions first, then sessions, then the
            // root node manager.
            m_sessionManager.Shutdown();
            // The root node manager is shut down before it is disposed on the next line.
            m_rootNodeManager.Shutdown();

            // dispose unmanaged resources.
            m_rootNodeManager.Dispose();
        }

        #region IServerMethods Members

        /// <summary>
        /// Stopping is done by asking for a change to the Shutdown state in the default request
        /// context, passing the delay, the reason and the restart flag through.
        /// </summary>
        public virtual void Stop(uint secondsTillShutdown, LocalizedText shutdownReason, bool restart)
        {
            RequestServerStateChange(DefaultRequestContext,
                m_serverObject,
                ServerState.Shutdown,
                DateTime.MinValue,
                secondsTillShutdown,
                shutdownReason,
                restart
            );
        }

        #endregion
    }
}
