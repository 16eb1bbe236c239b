/*
 * Part of ServerManager that prepares optional parts of the address space at startup and changes
 * tracing at run time. History capabilities from the server settings go into a model linked to the
 * HistoryServerCapabilities node, the redundancy object is retyped as non-transparent, and a trust
 * list model is linked to the TrustList component found under a certificate group. Configure and
 * SetTraceLevel change the application's trace settings in place, save the configuration, pass the
 * settings to the core node manager and then apply them globally. StartPubSub checks the license,
 * prunes PublishSubscribe nodes, resolves the configuration file and publisher id, adds property
 * variables, and binds a PublishSubscribeModel to the PublishSubscribe object.
 */
#region Using Directives

using System;
using System.Runtime.InteropServices;
using NormeTra.UaBase;
using NormeTra.UaServer;
using NormeTra.UaServer.Model;
using NormeTra.UaSchema;
using TraceLevel = NormeTra.UaServer.Model.TraceLevel;

#endregion

namespace NormeTra.UaServer
{
    /// <remarks />
    public partial class ServerManager : SessionServerBase, IServerMethods, IServerConfigurationMethods, ITraceObjectMethods
    {
        #region Private Methods

        /// <summary>
        /// The model is linked to the node before the settings are checked, so the node has a model
        /// handle even when no history capabilities are configured; in that case the model keeps
        /// its default values.
        /// </summary>
        private void SetServerHistoryCapabilities()
        {
            m_historyCapabilities = new HistoryServerCapabilitiesModel();
            m_historyCapabilities.ModelHandle = RootNodeManager.LinkModelToNode(ObjectIds.HistoryServerCapabilities, m_historyCapabilities);

            // With no configured capabilities, the method writes false to ServerTimestampSupported
            // and returns before copying anything, so every other capability stays at the model's
            // default.
            if (m_settings.HistoryCapabilities == null)
            {
                // The server does not support timestamps.
                InternalClient.WriteAttribute(DefaultRequestContext, VariableIds.HistoryServerCapabilities_ServerTimestampSupported, Attributes.Value, false);
                return;
            }

            // Each capability is copied one field at a time, so a capability added to the settings
            // has no effect here until it gets its own assignment.
            m_historyCapabilities.AccessHistoryDataCapability = m_settings.HistoryCapabilities.AccessHistoryDataCapability;
            m_historyCapabilities.AccessHistoryEventsCapability = m_settings.HistoryCapabilities.AccessHistoryEventsCapability;
            m_historyCapabilities.DeleteAtTimeCapability = m_settings.HistoryCapabilities.DeleteAtTimeCapability;
            m_historyCapabilities.DeleteEventCapability = m_settings.HistoryCapabilities.DeleteEventCapability;
            m_historyCapabilities.DeleteRawCapability = m_settings.HistoryCapabilities.DeleteRawCapability;
            m_historyCapabilities.InsertAnnotationCapability = m_settings.HistoryCapabilities.InsertAnnotationCapability;
            m_historyCapabilities.InsertDataCapability = m_settings.HistoryCapabilities.InsertDataCapability;
            m_historyCapabilities.InsertEventCapability = m_settings.HistoryCapabilities.InsertEventCapability;
            m_historyCapabilities.MaxReturnDataValues = m_settings.HistoryCapabilities.MaxReturnDataValues;
            m_historyCapabilities.MaxReturnEventValues = m_settings.HistoryCapabilities.MaxReturnEventValues;
            m_historyCapabilities.ReplaceDataCapability = m_settings.HistoryCapabilities.ReplaceDataCapability;
            m_historyCapabilities.ReplaceEventCapability = m_settings.HistoryCapabilities.ReplaceEventCapability;
            m_historyCapabilities.ServerTimestampSupported = m_settings.HistoryCapabilities.ServerTimestampSupported;
            m_historyCapabilities.UpdateDataCapability = m_settings.HistoryCapabilities.UpdateDataCapability;
            m_historyCapabilities.UpdateEventCapability = m_settings.HistoryCapabilities.UpdateEventCapability;
        }

        /// <summary>
        /// The HasTypeDefinition reference to ServerRedundancyType is deleted before the one to
        /// NonTransparentRedundancyType is added, so the redundancy object never ends up with two
        /// type definitions. The HasProperty reference then exposes ServerUriArray under that
        /// object.
        /// </summary>
        private void SetNonTransparentRedundancyType()
        {
            // remove reference to the server redundancy type
            RootNodeManager.DeleteReference(this.DefaultRequestContext, ObjectIds.Server_ServerRedundancy, ReferenceTypeIds.HasTypeDefinition, false, ObjectTypeIds.ServerRedundancyType, true);
            // add reference to the non-transparent redundancy type
            RootNodeManager.AddReference(this.DefaultRequestContext, ObjectIds.Server_ServerRedundancy, ReferenceTypeIds.HasTypeDefinition, false, ObjectTypeIds.NonTransparentRedundancyType, true);
            RootNodeManager.AddReference(this.DefaultRequestContext, ObjectIds.Server_ServerRedundancy, ReferenceTypeIds.HasProperty, false, VariableIds.Server_ServerRedundancy_ServerUriArray, true);

            // Write the ServerUriArray as defined in the server settings
            if (m_settings.RedundancyCapabilities.AlternativeServerList != null)
            {
                // ServerUriArray is written only when an alternative server list is configured;
                // otherwise the variable keeps whatever value it already had.
                InternalClient.WriteAttribute(DefaultRequestContext, VariableIds.Server_ServerRedundancy_ServerUriArray, Attributes.Value, m_settings.RedundancyCapabilities.AlternativeServerList);
            }
        }

        /// <summary>
        /// Resolves a one-element relative path from the certificate group node: a forward
        /// HasComponent reference to a target whose browse name is TrustList. It returns the first
        /// target's id when the translate status is good and null otherwise.
        /// </summary>
        private NodeId GetTrustListNodeId(ObjectNode certificateGroupNode)
        {
            var read = new BrowsePathResult();

            this.InternalClient.Translate(
                this.DefaultRequestContext,
                certificateGroupNode.NodeId,
                new RelativePath()
                {
                    Elements = new RelativePathElementCollection()
                    {
                        new RelativePathElement() { TargetName = "TrustList", IsInverse = false, ReferenceTypeId = ReferenceTypeIds.HasComponent }
                    }
                },
                0,
                read);

            if (read.StatusCode.IsGood())
            {
                return (NodeId)read.Targets[0].TargetId;
            }

            return null;
        }

        /// <summary>
        /// The trust list model is linked only when a TrustList node was found; otherwise its
        /// ModelHandle is left untouched and the model stays unbound.
        /// </summary>
        private void LinkTrustlistModelToCertificateGroup(TrustListModel trustList, ObjectNode certificateGroupNode)
        {
            var trustListNodeId = GetTrustListNodeId(certificateGroupNode);

            if (trustListNodeId != null)
            {
                trustList.ModelHandle = RootNodeManager.LinkModelToNode(trustListNodeId, trustList);
            }
        }

        #endregion
        #region IServerConfigurationMethods

        /// <remarks />
        public virtual StatusCode Configure(
            RequestContext context,
            TraceObjectModel model,
            uint maxEntriesPerLog,
            byte maxLogFileBackups,
            bool fastTrace)
        {
            // The application's TraceSettings object is changed in place, and the same object is
            // later saved, passed to the core node manager and applied globally.
            TraceSettings traceSettings = this.Application.ApplicationSettings.TraceSettings;

            // A default OnlineConfiguration is created when none exists so that the minimum and
            // maximum bounds used below can be read.
            if (traceSettings.OnlineConfiguration == null)
            {
                traceSettings.OnlineConfiguration = new OnlineTraceConfiguration();
            }

            // The bounds are inclusive, so a value equal to the minimum or maximum passes. For
            // example, with a minimum of 1000 and a maximum of 100000, 999 gives "too small", 1000
            // is accepted and 100001 gives "too big".
            if (maxEntriesPerLog < traceSettings.OnlineConfiguration.MaxEntriesPerLogMinimum)
            {
                return new StatusCode(StatusCodes.BadOutOfRange, "MaxEntriesPerLog too small");
            }

            if (maxEntriesPerLog > traceSettings.OnlineConfiguration.MaxEntriesPerLogMaximum)
            {
                return new StatusCode(StatusCodes.BadOutOfRange, "MaxEntriesPerLog too big");
            }

            // Only an upper bound is checked for backups. Because the parameter is a byte, zero is
            // the lowest possible value and is always accepted.
            if (maxLogFileBackups > traceSettings.OnlineConfiguration.MaxLogFileBackupsMaximum)
            {
                return new StatusCode(StatusCodes.BadOutOfRange, "MaxLogFileBackups too big");
            }

            // These assignments come only after every range check has passed, so a rejected call
            // returns BadOutOfRange without changing, saving or applying anything.
            traceSettings.FastTrace = fastTrace;
            traceSettings.MaxLogFileBackups = maxLogFileBackups;
            traceSettings.MaxEntriesPerLog = maxEntriesPerLog;

            // The new values are saved to the configuration before the running node manager and
            // tracer are updated.
            Application.SaveConfiguration(true);

            ((CoreNodeManager)this.CoreNodeManager).UpdateTraceSettings(context, traceSettings);

            // This applies the settings to the running trace, so the new log size, backup count
            // and fast-trace mode take effect without a restart.
            TraceBase.ApplyGlobalSettings(traceSettings);

            return StatusCodes.Good;
        }

        /// <remarks />
        public virtual StatusCode SetTraceLevel(
            RequestContext context,
            TraceObjectModel model,
            bool masterTraceEnabled,
            TraceLevel defaultTraceLevel)
        {
            // Uses the same shared TraceSettings object as Configure, changed in place.
            TraceSettings traceSettings = this.Application.ApplicationSettings.TraceSettings;

            // A missing OnlineConfiguration is created here as in Configure, so it exists once
            // trace settings have been changed online.
            if (traceSettings.OnlineConfiguration == null)
            {
                traceSettings.OnlineConfiguration = new OnlineTraceConfiguration();
            }

            // The master switch is set before the level mapping and without any check, so it is
            // saved even when the level is not one of the mapped cases.
            traceSettings.MasterTraceEnabled = masterTraceEnabled;

            // Maps the model's TraceLevel to the schema's TraceLevel with the same name. A value
            // that matches no case leaves DefaultTraceLevel at its previous setting, and the call
            // still returns Good.
            switch (defaultTraceLevel)
            {
                case TraceLevel.None:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.None;
                        break;
                    }

                case TraceLevel.Error:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.Error;
                        break;
                    }

                case TraceLevel.Warning:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.Warning;
                        break;
                    }

                case TraceLevel.System:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.System;
                        break;
                    }

                case TraceLevel.Info:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.Info;
                        break;
                    }

                case TraceLevel.InterfaceCall:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.InterfaceCall;
                        break;
                    }

                case TraceLevel.Constructor:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.Constructor;
                        break;
                    }

                case TraceLevel.ProgramFlow:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.ProgramFlow;
                        break;
                    }

                case TraceLevel.Data:
                    {
                        traceSettings.DefaultTraceLevel = NormeTra.UaSchema.TraceLevel.Data;
                        break;
                    }
            }

            // The save, update and apply steps run in the same order as in Configure, so the saved
            // file and the running tracer get the same settings.
            Application.SaveConfiguration(true);

            ((CoreNodeManager)this.CoreNodeManager).UpdateTraceSettings(context, traceSettings);

            TraceBase.ApplyGlobalSettings(traceSettings);

            return StatusCodes.Good;
        }

        /// <summary>
        /// Returns false and leaves the address space untouched when the license rules out PubSub.
        /// A null license passes both license checks.
        /// </summary>
        private bool StartPubSub(IPubSubConnectionProvider provider)
        {
            var license = GetProductLicense();

            if (license != null && !license.PubSubSDK)
            {
                TraceBase<TraceServerModuleInfo>.Warning("License is not enabled for the PubSub SDK.");
                return false;
            }

            // The executable-name restriction applies only when the license names a PubSub
            // executable; an empty name means any executable may run PubSub.
            if (license != null && !string.IsNullOrEmpty(license.ProductExecutablePubSub))
            {
                string executable = PlatformUtils.GetExecutableName();
                if (license.ProductExecutablePubSub != executable)
                {
                    TraceBase<TraceServerModuleInfo>.Warning($"License is restricted to the Product Executable Name '{m_license.ProductExecutablePubSub}' but the current name is {executable}.");
                    return false;
                }
            }

            // These PublishSubscribe children are deleted before the model is bound, so clients
            // cannot browse the methods, capabilities and objects that are removed here.
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, MethodIds.PublishSubscribe_AddConnection, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, MethodIds.PublishSubscribe_RemoveConnection, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_ConfigurationProperties, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_MaxDataSetWritersPerGroup, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_MaxPushTargets, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_MaxStandaloneSubscribedDataSets, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_MaxNetworkMessageSizeDatagram, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_MaxNetworkMessageSizeBroker, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_SupportSecurityKeyServer, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_DefaultSecurityKeyServices, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, ObjectIds.PublishSubscribe_DataSetClasses, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, ObjectIds.PublishSubscribe_Diagnostics, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, ObjectIds.PublishSubscribe_KeyPushTargets, true);
            m_rootNodeManager.DeleteNode(this.DefaultRequestContext, ObjectIds.PublishSubscribe_SubscribedDataSets, true);

            // When the provider cannot use security groups, the security group methods, the
            // MaxSecurityGroups capability and the SecurityGroups object are removed as well.
            if (!provider.CanUseSecurityGroups)
            {
                m_rootNodeManager.DeleteNode(this.DefaultRequestContext, MethodIds.PublishSubscribe_GetSecurityGroup, true);
                m_rootNodeManager.DeleteNode(this.DefaultRequestContext, MethodIds.PublishSubscribe_GetSecurityKeys, true);
                m_rootNodeManager.DeleteNode(this.DefaultRequestContext, MethodIds.PublishSubscribe_SetSecurityKeys, true);
                m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_PubSubCapablities_MaxSecurityGroups, true);
                m_rootNodeManager.DeleteNode(this.DefaultRequestContext, ObjectIds.PublishSubscribe_SecurityGroups, true);
            }

            // The null-conditional chain turns any missing level of the settings into a null
            // configuration and never throws.
            var pubsubConfiguration = this.Application?.ApplicationSettings?.ServerSettings?.PublishSubscribe;

            m_pubSubConfigurationFile = pubsubConfiguration?.ConfigurationFile;

            // A configured path is turned into an absolute path. The settings ask the helper to
            // suppress exceptions and to return a path that is valid even if the file is missing,
            // so a first run can still persist a new file there.
            if (m_pubSubConfigurationFile != null)
            {
                m_pubSubConfigurationFile = FilePathUtils.GetAbsoluteFilePath(
                    m_pubSubConfigurationFile,
                    new FilePathSettings()
                    {
                        SuppressExceptions = true,
                        ReturnValidButMissing = true
                    });
            }

            ulong defaultDatagramPublisherId;

            if (pubsubConfiguration != null)
            {
                // Zero means no publisher id has been set yet. A random id is then built and saved
                // so the server keeps the same id on later starts.
                if (pubsubConfiguration.DefaultDatagramPublisherId == 0)
                {
                    Random random = new Random();
                    // One Random.Next value fills the upper 32 bits and another fills the lower
                    // 32. Next returns a non-negative int, so the top bit of each half is clear;
                    // for example, 5 and 7 give 0x0000000500000007.
                    defaultDatagramPublisherId = (((ulong)random.Next()) << 32) | ((uint)random.Next());
                    pubsubConfiguration.DefaultDatagramPublisherId = defaultDatagramPublisherId;
                    Application.SaveConfiguration(true);
                }
                else
                {
                    defaultDatagramPublisherId = pubsubConfiguration.DefaultDatagramPublisherId;
                }
            }
            else
            {
                // Without PubSub settings, the DefaultDatagramPublisherId variable is removed and
                // the model gets zero.
                m_rootNodeManager.DeleteNode(this.DefaultRequestContext, VariableIds.PublishSubscribe_DefaultDatagramPublisherId, true);
                defaultDatagramPublisherId = 0;
            }

            // Each additional property the provider supports becomes a read-only variable under
            // the parent node the property names, linked by HasKeyValueDescription and given a
            // fresh Guid node id in namespace 1.
            foreach (var normativeProperty in provider.SupportedAdditionalProperties)
            {
                var normativeValue = normativeProperty.Value;

                var nodeToCreate = new NodeId(Guid.NewGuid(), 1);

                var settings = new CreateVariableSettings()
                {
                    ParentNodeId = normativeProperty.NodeId,
                    BrowseName = normativeProperty.Key,
                    Description = normativeProperty.Description,
                    Value = normativeValue,
                    ValueRank = normativeValue.ValueRank,
                    DataType = TypeUtils.GetDataTypeId(normativeValue.TypeInfo),
                    ReferenceTypeId = ReferenceTypeIds.HasKeyValueDescription,
                    ModellingRuleId = NodeId.Null,
                    RequestedNodeId = nodeToCreate,
                    ParentAsOwner = true,
                    AccessLevel = AccessLevels.CurrentRead,
                    TypeDefinitionId = VariableTypeIds.BaseDataVariableType,
                };

                // With a list of possible values, the variable is typed as SelectionListType and
                // gets a Selections child that holds the list.
                if (normativeProperty.PossibleValues != null)
                {
                    settings.TypeDefinitionId = VariableTypeIds.SelectionListType;

                    settings.ChildrenSettings.Add(new ChildVariableSettings()
                    {
                        BrowsePath = { "Selections" },
                        Value = normativeProperty.PossibleValues
                    });
                }

                // The created node is kept because it is the parent of the optional
                // SupportedTransportProfiles property below.
                var createdProperty = CoreNodeManager.CreateVariable(this.DefaultRequestContext, settings);

                if (normativeProperty.SupportedTransportProfiles != null)
                {
                    // The settings variable is reused for a one-dimensional string property under
                    // the new variable, linked by HasProperty.
                    settings = new CreateVariableSettings()
                    {
                        ParentNodeId = createdProperty.NodeId,
                        BrowseName = "SupportedTransportProfiles",
                        Value = normativeProperty.SupportedTransportProfiles,
                        ValueRank = ValueRanks.OneDimension,
                        DataType = DataTypeIds.String,
                        ReferenceTypeId = ReferenceTypeIds.HasProperty,
                        ModellingRuleId = NodeId.Null,
                        ParentAsOwner = true,
                        AccessLevel = AccessLevels.CurrentRead
                    };

                    CoreNodeManager.CreateVariable(this.DefaultRequestContext, settings);
                }
            }

            // Without PubSub settings, the limits come from a default PubSubSettings, so the
            // capability values below are always filled.
            var limits = new PubSubLimits(pubsubConfiguration ?? new PubSubSettings());
            var variableService = new PubSubVariableService(this);
            // The security group provider is null when no security group provider service is
            // registered.
            var securityGroupProvider = Application.SecurityGroupProviderService?.GetSecurityGroupProvider(m_application, m_keyCredentialProvider);

            // The model gets the load and persist callbacks, so the configuration is read and
            // written through this server. Its capability fields are filled from the limits
            // computed above.
            var model = new PublishSubscribeModel(MessageContext, Application.ApplicationUri, variableService, provider, securityGroupProvider, m_keyCredentialProvider, LoadPubSubConfiguration, PersistPubSubConfiguration)
            {
                DefaultDatagramPublisherId = defaultDatagramPublisherId,
                PubSubCapablities =
                {
                    MaxPubSubConnections = limits.MaxPubSubConnections,
                    MaxWriterGroups = limits.MaxWriterGroups,
                    MaxReaderGroups = limits.MaxReaderGroups,
                    MaxDataSetWriters = limits.MaxDataSetWriters,
                    MaxDataSetReaders = limits.MaxDataSetReaders,
                    MaxFieldsPerDataSet = limits.MaxFieldsPerDataSet,
                    MaxSecurityGroups = limits.MaxSecurityGroups,
                    MaxPublishedDataSets = limits.MaxPublishedDataSets,
                },
            };

            // The model is stored in the field before binding, so it is already set when
            // CreatePubSubInstances and other code run during the bind.
            m_publishSubscribeModel = model;

            // Binds the model to the PublishSubscribe object. Instances are created through
            // CreatePubSubInstances, and the synchronization context is passed along with them.
            m_publishSubscribeBinding = CoreNodeManager.BindModel(ObjectIds.PublishSubscribe, model, CreatePubSubInstances, m_synchronizationContext);

            // Reaching this point means the license checks passed and the model is bound.
            return true;
        }

        #endregion
    }
}
