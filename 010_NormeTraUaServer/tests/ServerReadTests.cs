/*
 * Starts an OPC UA server on a local TCP port whose PlantServer subclass adds a plant namespace,
 * then checks node reads, refused writes, method handles, recursive structure definitions and
 * alarm acknowledgement. StartPlantServer must return before Plant and Namespace are used, because
 * both are set only from the server's start-up hook. Each server test uses its own port and stops
 * the server in a finally block, so a failed assertion does not leave the server running. The
 * alarm test works on an in-memory model and starts no server.
 */
using System;
using System.Collections.Generic;
using NormeTra.UaBase;
using NormeTra.UaClient;
using NormeTra.UaSchema;
using Xunit;

namespace NormeTra.UaServer.Tests
{
    public class ServerReadTests
    {
        /// <summary>The engine's way: a ServerManager that adds its namespace's node manager once the root node manager has started.</summary>
        private sealed class PlantServer : ServerManager
        {
            /// <summary>
            /// Null until OnRootNodeManagerStarted runs during application start, so it is read
            /// only after StartPlantServer has returned.
            /// </summary>
            public BaseNodeManager Plant;
            public ushort Namespace;

            protected override void OnRootNodeManagerStarted(RootNodeManager nodeManager)
            {
                Plant = new BaseNodeManager(this);
                // The index returned here qualifies every node id and browse name the tests create
                // in the plant namespace.
                Namespace = Plant.AddNamespaceUri("urn:test:plant");
            }
        }

        /// <summary>
        /// Builds an in-memory configuration with one base address, only the None security policy
        /// and anonymous login allowed, then starts the application and the server together with no
        /// completion callback.
        /// </summary>
        private static PlantServer StartPlantServer(string url)
        {
            var server = new PlantServer();
            var application = new ApplicationInstanceBase();
            var configuration = new ConfigurationInMemory { ApplicationName = "Plant Server", ApplicationUri = "urn:test:plantserver", ProductName = "Plant", ApplicationType = ApplicationType.Server };
            configuration.BaseAddresses = new ListOfBaseAddresses { url };
            // Only the None policy is enabled, matching the client's SecuritySelection.None when
            // it connects in the read test.
            configuration.SecurityProfiles = new ListOfSecurityProfiles { new SecurityProfile { ProfileUri = SecurityPolicyUris.None, Enabled = true } };
            configuration.ServerSettings = new NormeTra.UaSchema.ServerSettings { ProductName = "Plant", UserIdentity = new UserIdentitySettings { EnableAnonymous = true } };
            application.SetApplicationSettings(configuration);
            // The server is passed both as the session server and as callback data; with a null
            // callback the data is not used, and false means it does not run as a service.
            application.Start(server, null, server, false);
            return server;
        }

        [Fact]
        public void AVariableAddedByTheNodeManagerReadsBackThroughASession()
        {
            // A port not used by the other tests, so one test's server does not collide with
            // another's.
            const string url = "opc.tcp://localhost:48411";
            var server = StartPlantServer(url);
            try
            {
                // The same string id is requested at creation and then read, so the read targets
                // exactly the node that was created.
                var level = new NodeId("Tank.Level", server.Namespace);
                var variable = server.Plant.CreateVariable(server.DefaultRequestContext, new CreateVariableSettings
                {
                    ParentNodeId = ObjectIds.ObjectsFolder,
                    ReferenceTypeId = ReferenceTypeIds.Organizes,
                    RequestedNodeId = level,
                    BrowseName = new QualifiedName("Tank.Level", server.Namespace),
                    TypeDefinitionId = VariableTypeIds.BaseDataVariableType,
                    DataType = DataTypeIds.Double,
                    ValueRank = ValueRanks.Scalar,
                    Value = new Variant(12.5)
                });
                // Confirms the node manager kept the requested id instead of assigning one of its
                // own.
                Assert.Equal(level, variable.NodeId);

                // A separate client application; it has no base addresses and only needs its
                // settings before Start.
                var client = new ApplicationInstanceBase();
                client.SetApplicationSettings(new ConfigurationInMemory { ApplicationName = "Engine", ApplicationUri = "urn:test:engine", ProductName = "Engine", ApplicationType = ApplicationType.Client });
                client.Start();
                using (var session = new NormeTra.UaClient.Session(client))
                {
                    session.Connect(url, SecuritySelection.None);
                    // A single ReadValueId, so results[0] is its result; a maxAge of 0 asks for a
                    // current value rather than a cached one.
                    var results = ServiceClient.Read(session, new List<ReadValueId> { new ReadValueId { NodeId = level, AttributeId = Attributes.Value } },
                        0, TimestampsToReturn.Both, new RequestSettings { OperationTimeout = 10000 });
                    Assert.True(StatusCode.IsGood(results[0].StatusCode));
                    // 12.5 is the initial Value given in CreateVariableSettings, read back
                    // unchanged through the session.
                    Assert.Equal(12.5, results[0].WrappedValue.ToDouble());

                    // A variable type has no AccessLevel: a write of its Value is refused, not failed with an exception.
                    var written = ServiceClient.Write(session, new List<WriteValue> { new WriteValue { NodeId = VariableTypeIds.BaseDataVariableType, AttributeId = Attributes.Value, Value = new DataValue { WrappedValue = new Variant(1.0) } } },
                        new RequestSettings { OperationTimeout = 10000 });
                    Assert.Equal(StatusCodes.BadNotWritable, written[0].Code);
                    session.Disconnect();
                }
            }
            finally
            {
                // Runs even when an assertion throws, so the server is always stopped.
                server.Stop();
            }
        }

        /// <summary>A component method of an object that another node manager holds still gives the object a method handle.</summary>
        [Fact]
        public void AComponentMethodHeldByAnotherNodeManagerGivesAMethodHandle()
        {
            var server = StartPlantServer("opc.tcp://localhost:48412");
            try
            {
                var context = server.DefaultRequestContext;
                // A second node manager with its own namespace, created after start-up, that holds
                // the Reset method the plant manager does not own.
                var shared = new BaseNodeManager(server);
                var resetId = new NodeId("Reset", shared.AddNamespaceUri("urn:test:shared"));
                // The browse name has no namespace index, so it lies in namespace 0.
                shared.CreateMethod(context, new CreateMethodSettings { ParentNodeId = ObjectIds.ObjectsFolder, ReferenceTypeId = ReferenceTypeIds.Organizes, RequestedNodeId = resetId, BrowseName = new QualifiedName("Reset") });
                var pump = server.Plant.CreateObject(context, new CreateObjectSettings { ParentNodeId = ObjectIds.ObjectsFolder, ReferenceTypeId = ReferenceTypeIds.Organizes,
                    RequestedNodeId = new NodeId("Pump", server.Namespace), BrowseName = new QualifiedName("Pump", server.Namespace), TypeDefinitionId = ObjectTypeIds.BaseObjectType });
                // Links the pump, held by the plant manager, to the Reset method held by the
                // shared manager through a HasComponent reference.
                server.Plant.AddReference(context, pump.NodeId, ReferenceTypeIds.HasComponent, false, resetId, false);

                // The plant manager is asked for the handle although the method node belongs to
                // the other manager; Good and a handle naming resetId are expected.
                Assert.Equal(StatusCodes.Good, server.Plant.GetMethodHandle(context, pump.NodeId, resetId, out var handle).Code);
                Assert.Equal(resetId, handle.MethodId);
            }
            finally
            {
                server.Stop();
            }
        }

        /// <summary>A node manager whose data types serve their StructureDefinition, as a type model read from elsewhere does.</summary>
        private sealed class TypeNodeManager : BaseNodeManager
        {
            /// <summary>
            /// Keyed by data type node id; entries are added after the data type node has been
            /// created.
            /// </summary>
            public readonly Dictionary<NodeId, StructureDefinitionDataType> Definitions = new Dictionary<NodeId, StructureDefinitionDataType>();

            public TypeNodeManager(ServerManager server) : base(server) { }

            /// <summary>
            /// Answers only the DataTypeDefinition attribute of nodes with an entry, wrapping the
            /// definition in an ExtensionObject; all other reads fall through to the base manager.
            /// </summary>
            public override DataValue ReadAttribute(RequestContext context, NodeAttributeHandle nodeHandle)
                => nodeHandle.AttributeId == Attributes.DataTypeDefinition && Definitions.TryGetValue(nodeHandle.NodeId, out var definition)
                    ? new DataValue(new Variant(new ExtensionObject(definition))) : base.ReadAttribute(context, nodeHandle);
        }

        /// <summary>A structure with a field of its own type is read from the address space as one definition.</summary>
        [Fact]
        public void AStructureWithAFieldOfItsOwnTypeIsReadFromTheAddressSpace()
        {
            var server = StartPlantServer("opc.tcp://localhost:48413");
            try
            {
                var context = server.DefaultRequestContext;
                var types = new TypeNodeManager(server);
                var linkId = new NodeId("Link", types.AddNamespaceUri("urn:test:types"));
                types.CreateDataTypeNode(context, new CreateDataTypeSettings { RequestedNodeId = linkId, BrowseName = new QualifiedName("Link", linkId.NamespaceIndex),
                    ParentNodeId = DataTypeIds.BaseDataType, SuperTypeId = DataTypeIds.BaseDataType, ReferenceTypeId = ReferenceTypeIds.HasSubtype });
                // The Next field's data type is Link itself, so the definition refers to its own
                // type.
                types.Definitions[linkId] = new StructureDefinitionDataType { BaseDataType = DataTypeIds.Structure, Fields = {
                    new StructureFieldDataType { Name = "Value", DataType = DataTypeIds.Double },
                    new StructureFieldDataType { Name = "Next", DataType = linkId } } };

                // The as-cast yields null if any other kind of definition comes back, which the
                // NotNull check then reports.
                var link = types.GetGenericDataTypeDefinition(context, linkId) as GenericStructuredDataTypeDefinition;
                Assert.NotNull(link);
                Assert.Equal(new[] { "Value", "Next" }, link.Fields.ConvertAll(f => f.Name));
                // The recursive field must point back to the very definition being built rather
                // than to a second copy of it.
                Assert.Same(link, link.Fields[1].TypeDefinition);
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void AnAcknowledgeWithTheEventIdOfAnOlderOccurrenceIsRefused()
        {
            // EventId { 2 } stands for the current occurrence, and the alarm starts
            // unacknowledged.
            var alarm = new AlarmConditionModel { EventId = new byte[] { 2 }, AckedState = new TwoStateVariableModel { Id = false } };
            // Id { 1 } does not match the current EventId, so the acknowledge is refused and
            // AckedState must stay false.
            Assert.Equal(StatusCodes.BadEventIdUnknown, alarm.Acknowledge(new byte[] { 1 }, null, "operator").Code);
            Assert.False(alarm.AckedState.Id);
            // Passing the current EventId succeeds and sets AckedState to true.
            Assert.True(alarm.Acknowledge(alarm.EventId, null, "operator").IsGood());
            Assert.True(alarm.AckedState.Id);
        }
    }
}
