Namespace FENREVELLicenseHub.Client

    ''' <summary>
    ''' Standard feature names for model-based licensing
    ''' </summary>
    Public Module LicenseFeatures
        ' Software Products
        Public Const AlarmNet As String = "Alarm .NET"
        ''' <summary>
        ''' The string values, spaces and punctuation included, are what appear in the feature lists
        ''' of requests and responses. All below is written out by hand, so a new constant is left
        ''' out of it until it is added there too.
        ''' </summary>
        Public Const TrendNet As String = "Trend .NET"
        Public Const DataLogging As String = "Data Logging"
        Public Const Report As String = "Report"
        Public Const WinFormHMI As String = "WinForm HMI"
        Public Const DataRoute As String = "Data Route"
        Public Const WebHMI As String = "Web HMI"
        Public Const Recipe As String = "Recipe"
        Public Const NetConnector As String = ".NET Connector"
        Public Const WebAlarm As String = "Web Alarm"
        Public Const WebTrend As String = "Web Trend"
        Public Const OPCClient As String = "OPC Client"
        Public Const OPCGauge As String = "OPC Gauge"
        Public Const WPFHMI As String = "WPF HMI"
        Public Const Excel As String = "Excel"
        ''' <summary>
        ''' This name is listed in All like any other feature, and nothing here treats it
        ''' differently.
        ''' </summary>
        Public Const DemoMode As String = "Demo/Developer Mode"
        Public Const UIEngine As String = "UI Engine"

        ' IoT Products
        Public Const MQTT As String = "MQTT"
        ''' <summary>
        ''' The IoT names go into the same All array, after UIEngine.
        ''' </summary>
        Public Const AWSIoT As String = "AWS IoT"
        Public Const RestAPI As String = "REST API"
        Public Const AzureIoT As String = "Azure IoT"
        Public Const Kafka As String = "Kafka"
        Public Const MCPService As String = "MCP Service"
        Public Const Snowflake As String = "Snowflake"
        Public Const oBIX As String = "oBIX"

        ' Array of all available features
        Public ReadOnly All As String() = {
            AlarmNet, TrendNet, DataLogging, Report, WinFormHMI, DataRoute, WebHMI, Recipe,
            NetConnector, WebAlarm, WebTrend, OPCClient, OPCGauge, WPFHMI, Excel, DemoMode,
            UIEngine, MQTT, AWSIoT, RestAPI, AzureIoT, Kafka, MCPService, Snowflake, oBIX
        }
    End Module

    ''' <summary>
    ''' Standard driver type names for model-based licensing
    ''' </summary>
    Public Module LicenseDrivers
        ''' <summary>
        ''' These values fill RequestedDrivers, AllocatedDrivers and CurrentDrivers. As with
        ''' features, All must be kept in step by hand.
        ''' </summary>
        Public Const Modbus As String = "Modbus"
        Public Const ABLogix As String = "ABLogix"
        Public Const ABClassic As String = "ABClassic"
        Public Const Siemens As String = "Siemens"
        Public Const MTConnect As String = "MTConnect"
        Public Const OPC As String = "OPC"
        Public Const ABSmart As String = "ABSmart"
        Public Const SNMP As String = "SNMP"
        Public Const BACnet As String = "BACnet"

        ' Array of all available drivers
        Public ReadOnly All As String() = {
            Modbus, ABLogix, ABClassic, Siemens, MTConnect, OPC, ABSmart, SNMP, BACnet
        }
    End Module

    ''' <summary>
    ''' Helper module for building license requests with standard features and drivers
    ''' </summary>
    Public Module LicenseRequestBuilder
        ''' <summary>
        ''' Helper to create a list of drivers from individual constants
        ''' </summary>
        Public Function Drivers(ParamArray driverList As String()) As List(Of String)
            ' Copies the arguments into a new list, so Drivers() gives an empty list and later
            ' changes to the list leave the passed array untouched. Example: Drivers(Modbus, SNMP)
            ' gives {"Modbus", "SNMP"}.
            Return New List(Of String)(driverList)
        End Function
    End Module

    ''' <summary>
    ''' Request model for requesting licensed capacity from License Hub
    ''' </summary>
    Public Class LicenseRequest
        ''' <summary>
        ''' Unique identifier for the requesting node (FENREVEL instance)
        ''' </summary>
        Public Property NodeId As String = String.Empty

        ''' <summary>
        ''' Number of tags requested
        ''' </summary>
        Public Property RequestedTags As Integer

        ''' <summary>
        ''' Driver capacities requested (using LicenseDrivers constants)
        ''' </summary>
        Public Property RequestedDrivers As New List(Of String)()

        ''' <summary>
        ''' Optional node name/identifier for license hub tracking
        ''' </summary>
        Public Property NodeName As String

        ''' <summary>
        ''' Optional node group name for license hub grouping
        ''' </summary>
        Public Property NodeGroup As String

        ''' <summary>
        ''' Optional extensible metadata (e.g., Version, Hostname, ServerName)
        ''' </summary>
        Public Property Metadata As Dictionary(Of String, String)
    End Class

    ''' <summary>
    ''' Response model from License Hub allocation
    ''' </summary>
    Public Class LicenseResponse
        ''' <summary>
        ''' Whether the allocation was successful
        ''' </summary>
        Public Property Success As Boolean

        ''' <summary>
        ''' Response code (OK, LIMIT_EXCEEDED, EXPIRED, INVALID_ID, WARNING_SUBSCRIPTION_EXPIRED)
        ''' </summary>
        Public Property Code As String = String.Empty

        ''' <summary>
        ''' Human-readable message
        ''' </summary>
        Public Property Message As String = String.Empty

        ''' <summary>
        ''' Number of tags allocated
        ''' </summary>
        Public Property AllocatedTags As Integer

        ''' <summary>
        ''' Enabled feature names (using LicenseFeatures constants)
        ''' </summary>
        Public Property EnabledFeatures As New List(Of String)()

        ''' <summary>
        ''' Allocated driver names (using LicenseDrivers constants)
        ''' </summary>
        Public Property AllocatedDrivers As New List(Of String)()

        ''' <summary>
        ''' When the allocation expires (null = no expiration)
        ''' </summary>
        Public Property AllocationExpiry As Date?

        ''' <summary>
        ''' How often to send heartbeats (in seconds)
        ''' </summary>
        Public Property HeartbeatIntervalSeconds As Integer
    End Class

    ''' <summary>
    ''' Heartbeat request to renew license allocation
    ''' </summary>
    Public Class HeartbeatRequest
        ''' <summary>
        ''' Unique identifier for the heartbeating node
        ''' </summary>
        Public Property NodeId As String = String.Empty

        ''' <summary>
        ''' Timestamp of the heartbeat
        ''' </summary>
        Public Property Timestamp As Date = Date.UtcNow

        ''' <summary>
        ''' Optional: current allocated tags (for validation)
        ''' </summary>
        Public Property CurrentTags As Integer

        ''' <summary>
        ''' Optional: current active drivers
        ''' </summary>
        Public Property CurrentDrivers As New List(Of String)()
    End Class

    ''' <summary>
    ''' Response from heartbeat renewal
    ''' </summary>
    Public Class HeartbeatResponse
        ''' <summary>
        ''' Whether the heartbeat was acknowledged
        ''' </summary>
        Public Property Success As Boolean

        ''' <summary>
        ''' Human-readable message
        ''' </summary>
        Public Property Message As String = String.Empty

        ''' <summary>
        ''' Whether to continue heartbeating (false if license revoked/expired)
        ''' </summary>
        Public Property ShouldContinue As Boolean = True

        ''' <summary>
        ''' Current server time for clock synchronization
        ''' </summary>
        Public Property ServerTime As Date

        ''' <summary>
        ''' Heartbeat status code (OK, EXPIRED, INVALID_ID)
        ''' </summary>
        Public Property Code As String

        ''' <summary>
        ''' Actual allocated tags (may be less than requested after expiration)
        ''' </summary>
        Public Property AllocatedTags As Integer

        ''' <summary>
        ''' Actually allocated drivers (may be fewer than requested)
        ''' </summary>
        Public Property AllocatedDrivers As New List(Of String)()

        ''' <summary>
        ''' Enabled feature names (re-sent from license hub)
        ''' </summary>
        Public Property EnabledFeatures As New List(Of String)()
    End Class

    ''' <summary>
    ''' Request to release allocated tags (for upgrades/downgrades)
    ''' </summary>
    Public Class ReleaseRequest
        ''' <summary>
        ''' Unique identifier for the releasing node
        ''' </summary>
        Public Property NodeId As String = String.Empty

        ''' <summary>
        ''' Release all resources for this node
        ''' </summary>
        Public Property ReleaseAll As Boolean = True

        ''' <summary>
        ''' Number of tags to release (if partial release supported in future)
        ''' </summary>
        Public Property TagsToRelease As Integer?

        ''' <summary>
        ''' Drivers to release (if partial release supported in future)
        ''' </summary>
        Public Property DriversToRelease As List(Of String)
    End Class

    ''' <summary>
    ''' Response from resource release
    ''' </summary>
    Public Class ReleaseResponse
        ''' <summary>
        ''' Whether the release was successful
        ''' </summary>
        Public Property Success As Boolean

        ''' <summary>
        ''' Human-readable message
        ''' </summary>
        Public Property Message As String
    End Class

    ''' <summary>
    ''' License hub status for display in UI
    ''' </summary>
    Public Class LicenseHubStatus
        ''' <summary>
        ''' Timestamp when this status was generated
        ''' </summary>
        Public Property GeneratedAt As Date

        ''' <summary>
        ''' Key type from the license key (e.g., "LHUB")
        ''' </summary>
        Public Property KeyType As String = "LHUB"

        ''' <summary>
        ''' Whether a valid license hub key is loaded
        ''' </summary>
        Public Property IsLicenseHubMaster As Boolean

        ''' <summary>
        ''' Serial number from the license key
        ''' </summary>
        Public Property SerialNumber As String

        ''' <summary>
        ''' Session ID from the license key
        ''' </summary>
        Public Property SessionId As String

        ''' <summary>
        ''' Options bitmask from the license key (for server capacity checking)
        ''' </summary>
        Public Property OptionsBitmask As Long

        ''' <summary>
        ''' License ID from the key
        ''' </summary>
        Public Property LicenseId As String

        ''' <summary>
        ''' Customer name from the key
        ''' </summary>
        Public Property CustomerName As String

        ''' <summary>
        ''' License expiration date from the key
        ''' </summary>
        Public Property LicenseExpiration As Date?

        ''' <summary>
        ''' Generated date/time from the key
        ''' </summary>
        Public Property GeneratedDate As Date?

        ''' <summary>
        ''' List of enabled products from the key
        ''' </summary>
        Public Property EnabledProducts As New List(Of String)()

        ''' <summary>
        ''' Total tags available in the license
        ''' </summary>
        Public Property TotalTags As Integer

        ''' <summary>
        ''' Total tags currently allocated
        ''' </summary>
        Public Property AllocatedTags As Integer

        ''' <summary>
        ''' Available tags (calculated)
        ''' </summary>
        Public Property AvailableTags As Integer

        ''' <summary>
        ''' Maximum number of clients allowed
        ''' </summary>
        Public Property MaxClients As Integer

        ''' <summary>
        ''' Maximum number of servers allowed (from license)
        ''' </summary>
        Public Property MaxServers As Integer

        ''' <summary>
        ''' Currently connected servers (FENREVEL relay nodes)
        ''' </summary>
        Public Property ConnectedServers As Integer

        ''' <summary>
        ''' Available server slots for relay registration
        ''' </summary>
        Public ReadOnly Property AvailableServerSlots As Integer
            Get
                ' A MaxServers of zero or less means unlimited and yields Integer.MaxValue, so a
                ' check such as slots > 0 passes.
                If MaxServers <= 0 Then
                    Return Integer.MaxValue ' Unlimited
                End If
                ' The result is not clamped. MaxServers 5 with 2 connected gives 3, and with 7
                ' connected gives -2.
                Return MaxServers - ConnectedServers
            End Get
        End Property

        ''' <summary>
        ''' Driver allocation status
        ''' </summary>
        Public Property DriverStatus As Dictionary(Of String, DriverAllocationStatus)

        ''' <summary>
        ''' Total registered nodes
        ''' </summary>
        Public Property TotalNodes As Integer

        ''' <summary>
        ''' Active nodes (heartbeat current)
        ''' </summary>
        Public Property ActiveNodes As Integer

        ''' <summary>
        ''' Nodes with missed heartbeats (warning state)
        ''' </summary>
        Public Property WarningNodes As Integer

        ''' <summary>
        ''' Nodes with expired allocations
        ''' </summary>
        Public Property ExpiredNodes As Integer

        ''' <summary>
        ''' Calculated utilization percentage
        ''' </summary>
        Public ReadOnly Property TagUtilizationPercent As Double
            Get
                ' The division is done in Double, so without this guard a zero total would give
                ' Infinity or NaN instead of an error.
                If TotalTags <= 0 Then Return 0.0
                ' Example: 250 allocated of 1000 gives 25.0. The result is not capped, so 1200 of
                ' 1000 gives 120.0.
                Return (CDbl(AllocatedTags) / TotalTags) * 100.0
            End Get
        End Property

        ''' <summary>
        ''' Backward-compatible property for accessing enabled products
        ''' </summary>
        Public ReadOnly Property EnabledFeatures As List(Of String)
            Get
                ' Returns the same list instance rather than a copy, so a change made through
                ' either property shows in both. If EnabledProducts is set to Nothing, this
                ' returns Nothing as well.
                Return EnabledProducts
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Driver allocation status for display
    ''' </summary>
    Public Class DriverAllocationStatus
        ''' <summary>
        ''' Driver name
        ''' </summary>
        Public Property DriverType As String = String.Empty

        ''' <summary>
        ''' Maximum allowed instances
        ''' </summary>
        Public Property MaxInstances As Integer

        ''' <summary>
        ''' Currently allocated instances
        ''' </summary>
        Public Property AllocatedInstances As Integer

        ''' <summary>
        ''' Available instances (calculated)
        ''' </summary>
        Public ReadOnly Property AvailableInstances As Integer
            Get
                ' Unlike AvailableServerSlots, there is no unlimited case here. MaxInstances 4
                ' with 1 allocated gives 3, and MaxInstances 0 with 2 allocated gives -2.
                Return MaxInstances - AllocatedInstances
            End Get
        End Property
    End Class

End Namespace
