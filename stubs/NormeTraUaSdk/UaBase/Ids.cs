// Stand-in for the OPC UA SDK base's generated id classes (Attributes, DataTypeIds, ObjectIds,
// ObjectTypeIds, VariableIds, VariableTypeIds, ReferenceTypeIds, MethodIds): the standard
// namespace-0 ids that the callers name. Partial, so the server stand-in can add its own.
namespace NormeTra.UaBase
{
    public static partial class Attributes
    {
        public const uint NodeId = 1, NodeClass = 2, BrowseName = 3, DisplayName = 4, Description = 5, WriteMask = 6,
            UserWriteMask = 7, IsAbstract = 8, Symmetric = 9, InverseName = 10, ContainsNoLoops = 11, EventNotifier = 12,
            Value = 13, DataType = 14, ValueRank = 15, ArrayDimensions = 16, AccessLevel = 17, UserAccessLevel = 18,
            MinimumSamplingInterval = 19, Historizing = 20, Executable = 21, UserExecutable = 22, DataTypeDefinition = 23,
            RolePermissions = 24, UserRolePermissions = 25, AccessRestrictions = 26, AccessLevelEx = 27;
    }

    public static partial class DataTypeIds
    {
        public static readonly NodeId Boolean = new NodeId(1u), SByte = new NodeId(2u), Byte = new NodeId(3u), Int16 = new NodeId(4u),
            UInt16 = new NodeId(5u), Int32 = new NodeId(6u), UInt32 = new NodeId(7u), Int64 = new NodeId(8u), UInt64 = new NodeId(9u),
            Float = new NodeId(10u), Double = new NodeId(11u), String = new NodeId(12u), DateTime = new NodeId(13u), Guid = new NodeId(14u),
            ByteString = new NodeId(15u), XmlElement = new NodeId(16u), NodeId = new NodeId(17u), ExpandedNodeId = new NodeId(18u),
            StatusCode = new NodeId(19u), QualifiedName = new NodeId(20u), LocalizedText = new NodeId(21u), Structure = new NodeId(22u),
            DataValue = new NodeId(23u), BaseDataType = new NodeId(24u), DiagnosticInfo = new NodeId(25u), Number = new NodeId(26u),
            Integer = new NodeId(27u), UInteger = new NodeId(28u), Enumeration = new NodeId(29u), Union = new NodeId(12756u),
            DecimalString = new NodeId(12878u), DurationString = new NodeId(12879u), TimeString = new NodeId(12880u), DateString = new NodeId(12881u);
    }

    public static partial class ObjectIds
    {
        public static readonly NodeId RootFolder = new NodeId(84u), ObjectsFolder = new NodeId(85u), TypesFolder = new NodeId(86u),
            ViewsFolder = new NodeId(87u), Server = new NodeId(2253u), PublishSubscribe = new NodeId(14443u), UserManagement = new NodeId(24290u);
        // The data type nodes are objects too; the callers take their names.
        public static readonly NodeId Boolean = DataTypeIds.Boolean, SByte = DataTypeIds.SByte, Byte = DataTypeIds.Byte, Int16 = DataTypeIds.Int16,
            UInt16 = DataTypeIds.UInt16, Int32 = DataTypeIds.Int32, UInt32 = DataTypeIds.UInt32, Int64 = DataTypeIds.Int64, UInt64 = DataTypeIds.UInt64,
            Float = DataTypeIds.Float, Double = DataTypeIds.Double, String = DataTypeIds.String, DateTime = DataTypeIds.DateTime, Guid = DataTypeIds.Guid,
            ByteString = DataTypeIds.ByteString, XmlElement = DataTypeIds.XmlElement, NodeId = DataTypeIds.NodeId, ExpandedNodeId = DataTypeIds.ExpandedNodeId,
            StatusCode = DataTypeIds.StatusCode, QualifiedName = DataTypeIds.QualifiedName, LocalizedText = DataTypeIds.LocalizedText,
            Structure = DataTypeIds.Structure, DataValue = DataTypeIds.DataValue, BaseDataType = DataTypeIds.BaseDataType,
            DiagnosticInfo = DataTypeIds.DiagnosticInfo, Number = DataTypeIds.Number, Integer = DataTypeIds.Integer, UInteger = DataTypeIds.UInteger,
            Enumeration = DataTypeIds.Enumeration;
    }

    public static partial class ObjectTypeIds
    {
        public static readonly NodeId BaseObjectType = new NodeId(58u), FolderType = new NodeId(61u), BaseEventType = new NodeId(2041u),
            ServerType = new NodeId(2004u), ConditionType = new NodeId(2782u), AcknowledgeableConditionType = new NodeId(2881u),
            AlarmConditionType = new NodeId(2915u), LimitAlarmType = new NodeId(2955u), EventQueueOverflowEventType = new NodeId(3035u);
    }

    public static partial class VariableTypeIds
    {
        public static readonly NodeId BaseVariableType = new NodeId(62u), BaseDataVariableType = new NodeId(63u), PropertyType = new NodeId(68u);
    }

    public static partial class ReferenceTypeIds
    {
        public static readonly NodeId References = new NodeId(31u), NonHierarchicalReferences = new NodeId(32u), HierarchicalReferences = new NodeId(33u),
            HasChild = new NodeId(34u), Organizes = new NodeId(35u), HasEventSource = new NodeId(36u), HasModellingRule = new NodeId(37u),
            HasEncoding = new NodeId(38u), HasDescription = new NodeId(39u), HasTypeDefinition = new NodeId(40u), GeneratesEvent = new NodeId(41u),
            Aggregates = new NodeId(44u), HasSubtype = new NodeId(45u), HasProperty = new NodeId(46u), HasComponent = new NodeId(47u),
            HasNotifier = new NodeId(48u);
    }

    public static partial class VariableIds
    {
        public static readonly NodeId Server_ServerArray = new NodeId(2254u), Server_NamespaceArray = new NodeId(2255u),
            Server_ServerStatus = new NodeId(2256u), Server_ServerStatus_StartTime = new NodeId(2257u),
            Server_ServerStatus_CurrentTime = new NodeId(2258u), Server_ServerStatus_State = new NodeId(2259u),
            Server_ServerStatus_SecondsTillShutdown = new NodeId(2992u), Server_ServerStatus_ShutdownReason = new NodeId(2993u),
            Server_ServerCapabilities_OperationLimits_MaxNodesPerRead = new NodeId(11705u),
            Server_ServerCapabilities_OperationLimits_MaxNodesPerWrite = new NodeId(11707u),
            Server_ServerCapabilities_OperationLimits_MaxNodesPerMethodCall = new NodeId(11709u),
            Server_ServerCapabilities_OperationLimits_MaxNodesPerBrowse = new NodeId(11710u),
            Server_ServerCapabilities_OperationLimits_MaxNodesPerRegisterNodes = new NodeId(11711u),
            Server_ServerCapabilities_OperationLimits_MaxNodesPerTranslateBrowsePathsToNodeIds = new NodeId(11712u),
            Server_ServerCapabilities_OperationLimits_MaxMonitoredItemsPerCall = new NodeId(11714u);
    }

    public static partial class MethodIds
    {
        public static readonly NodeId ConditionType_ConditionRefresh = new NodeId(3875u), ConditionType_AddComment = new NodeId(9029u),
            AcknowledgeableConditionType_Acknowledge = new NodeId(9111u), AcknowledgeableConditionType_Confirm = new NodeId(9113u),
            PubSubKeyServiceType_GetSecurityKeys = new NodeId(15907u), UserManagementType_ChangePassword = new NodeId(24301u);
    }
}
