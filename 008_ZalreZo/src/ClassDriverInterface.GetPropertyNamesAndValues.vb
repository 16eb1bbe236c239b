' Builds the complete settings of one driver interface as an ordered list of named properties and
' returns it in the shape that ClassOASProperties.ConvertPropertiesToArray produces.
' GetPropertyNamesAndValues fills two parallel lists, names and values, from the instance's m_
' fields. Version decides whether enum settings go out as ClassOASProperties enum values or as
' text, and whether a few legacy names are included at all. Plug-in driver properties from
' OASUDI.m_UDIDriverSDK are read under that SDK's config lock and inserted partway through the
' list. A last pass wraps each pair in a BrateRa.ClassProperty and attaches option lists to Driver
' and AmazonRegion, and the IDriverInterface member forwards to the same function.
Imports System.Net.Sockets
Imports System.Text
Imports AutomatedSolutions.ASCommStd
Imports BrateRa
Imports OAS_DriverSDK

Partial Public Class ClassDriverInterface

    Implements IDriverInterface

    ''' <summary>
    ''' Builds the property names and values of the driver interface for OAS Manage.
    ''' </summary>
    Friend Function GetPropertyNamesAndValues(ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object
        ' PropertyNames and PropertyValues are parallel lists. The loop at the end pairs them
        ' by index, so each name must get exactly one value, and in the same order. A branch
        ' that adds a name but no value, or two values, shifts every later property onto the
        ' wrong name.
        Dim PropertyNames As New List(Of Object)()
        ' Values are held as Object so that text, numbers, flags, enums, arrays and a Date can
        ' share one list. The last loop reads each item's runtime type with GetType. The type of
        ' whatever is added here, not the declared type of its source field, is therefore the type
        ' reported for that property.
        Dim PropertyValues As New List(Of Object)()

        ' Name is added first, and because output order follows insertion order, it is the first
        ' property in the result. Moving any call in this method moves that property, and every
        ' property after it, in what the client receives.
        AddNV(PropertyNames, PropertyValues, "Name", Me.m_Name)
        ' Properties that need per-version conversion add the name first and the value in the
        ' If/Else that follows. Both branches must add exactly one value.
        PropertyNames.Add("Driver")
        ' The stored name is the starting value because the Select below has no Case Else and only
        ' overwrites on a match. With Version 1 every driver keeps this value, and with Version 2
        ' every unmatched driver keeps it.
        Dim driverDisplayName As String = Me.m_Driver
        ' Only clients at version 2 or later get the spaced display names. Any driver not
        ' listed below is sent under its stored name. AzureIoT and AzureIoTEdge both show as
        ' "Azure IoT", so this value cannot be mapped back to the stored name.
        If Version >= 2 Then
            ' The match is on the exact stored string. For example, "ABLogix" becomes "AB Logix"
            ' and "OPCUA" becomes "OPC UA", while a value that differs in spelling from every Case
            ' passes through unchanged.
            Select Case Me.m_Driver
                Case "ABClassic"
                    driverDisplayName = "AB Classic"
                Case "ABLogix"
                    driverDisplayName = "AB Logix"
                Case "ABSmart"
                    driverDisplayName = "AB Smart"
                Case "AWSIoTGateway"
                    driverDisplayName = "AWS IoT Gateway"
                Case "AzureIoT", "AzureIoTEdge"
                    driverDisplayName = "Azure IoT"
                Case "OPCUA"
                    driverDisplayName = "OPC UA"
                Case "SparkplugB"
                    driverDisplayName = "Sparkplug B"
            End Select
        End If
        ' A single Add after the If serves both the mapped and unmapped paths, so Driver gets
        ' exactly one value whichever branch ran.
        PropertyValues.Add(driverDisplayName)
        PropertyNames.Add("Connection")
        ' Clients at version 2 or later receive ClassOASProperties enum values; older clients
        ' receive the enum's text. Each converted property below follows this pattern.
        If Version >= 2 Then
            Dim connection As ClassOASProperties.ConnectionTypes
            ' A connection type that matches no case leaves the local at the zero value of
            ' ClassOASProperties.ConnectionTypes, and that value is sent. The same holds for
            ' every Select mapping below.
            Select Case Me.m_Connection
                ' Each Case compares against a member of the local ConnectionTypes enum and
                ' assigns the ClassOASProperties member of the same name. The mapping goes by
                ' name, so it stays correct even if the two enums number their members
                ' differently.
                Case ConnectionTypes.Ethernet
                    connection = ClassOASProperties.ConnectionTypes.Ethernet
                Case ConnectionTypes.Serial
                    connection = ClassOASProperties.ConnectionTypes.Serial
                Case ConnectionTypes.Simulation
                    connection = ClassOASProperties.ConnectionTypes.Simulation
            End Select
            ' The value is boxed as ClassOASProperties.ConnectionTypes, which is the type the
            ' final loop records for Connection on the version 2 path.
            PropertyValues.Add(connection)
        Else
            ' ToString yields the member name, for example "Serial". A number that is not a
            ' defined member of the enum comes out as its digits instead.
            PropertyValues.Add(Me.m_Connection.ToString)
        End If
        ' The pairs from here up to the Simulation test go out unchanged to every client version.
        ' Only blocks guarded by an If on Version differ between old and new clients.
        AddNV(PropertyNames, PropertyValues, "Enable", Me.m_Enable)
        AddNV(PropertyNames, PropertyValues, "EnableByTag", Me.m_EnableByTag)
        AddNV(PropertyNames, PropertyValues, "EnableTag", Me.m_EnableTag)
        AddNV(PropertyNames, PropertyValues, "GoodQualityWhenDisabled", Me.m_GoodQualityWhenDisabled)
        ' Each Comm_ setting is followed by its Tag companion. The two are independent pairs, so
        ' moving one changes only its own position and the positions of everything after it.
        AddNV(PropertyNames, PropertyValues, "Comm_Bad", Me.m_Comm_Bad)
        AddNV(PropertyNames, PropertyValues, "Comm_BadTag", Me.m_Comm_BadTag)
        AddNV(PropertyNames, PropertyValues, "Comm_Good", Me.m_Comm_Good)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodTag", Me.m_Comm_GoodTag)
        AddNV(PropertyNames, PropertyValues, "Comm_Buffering", Me.m_Comm_Buffering)
        AddNV(PropertyNames, PropertyValues, "Comm_BufferingTag", Me.m_Comm_BufferingTag)
        AddNV(PropertyNames, PropertyValues, "MonitorFailover", Me.m_MonitorFailover)
        AddNV(PropertyNames, PropertyValues, "FailoverStateTag", Me.m_FailoverStateTag)
        AddNV(PropertyNames, PropertyValues, "ForceFailoverByTag", Me.m_ForceFailoverByTag)
        AddNV(PropertyNames, PropertyValues, "ForceFailoverTag", Me.m_ForceFailoverTag)
        AddNV(PropertyNames, PropertyValues, "BACnet_LocalAddress", Me.m_BACnet_LocalAddress)
        AddNV(PropertyNames, PropertyValues, "BACnet_LocalPort", Me.m_BACnet_LocalPort)
        AddNV(PropertyNames, PropertyValues, "BACnet_UseBBMD", Me.m_BACnet_UseBBMD)
        AddNV(PropertyNames, PropertyValues, "BACnet_BBMDAddress", Me.m_BACnet_BBMDAddress)
        AddNV(PropertyNames, PropertyValues, "BACnet_BBMDTimeToLive", Me.m_BACnet_BBMDTimeToLive)
        AddNV(PropertyNames, PropertyValues, "BACnet_DiscoveryCacheLifetime", Me.m_BACnet_DiscoveryCacheLifetime)
        AddNV(PropertyNames, PropertyValues, "BACnet_EnableCOV", Me.m_BACnet_EnableCOV)
        AddNV(PropertyNames, PropertyValues, "BACnet_COVLifetime", Me.m_BACnet_COVLifetime)
        AddNV(PropertyNames, PropertyValues, "BACnet_MaxObjectsPerRead", Me.m_BACnet_MaxObjectsPerRead)
        ' The count and time settings repeat the setting-then-Tag pattern of the status settings
        ' above, and end with a reset setting and its tag.
        AddNV(PropertyNames, PropertyValues, "Comm_BadCount", Me.m_Comm_BadCount)
        AddNV(PropertyNames, PropertyValues, "Comm_BadCountTag", Me.m_Comm_BadCountTag)
        AddNV(PropertyNames, PropertyValues, "Comm_BadReadCount", Me.m_Comm_BadReadCount)
        AddNV(PropertyNames, PropertyValues, "Comm_BadReadCountTag", Me.m_Comm_BadReadCountTag)
        AddNV(PropertyNames, PropertyValues, "Comm_BadTime", Me.m_Comm_BadTime)
        AddNV(PropertyNames, PropertyValues, "Comm_BadTimeTag", Me.m_Comm_BadTimeTag)
        AddNV(PropertyNames, PropertyValues, "Comm_BadWriteCount", Me.m_Comm_BadWriteCount)
        AddNV(PropertyNames, PropertyValues, "Comm_BadWriteCountTag", Me.m_Comm_BadWriteCountTag)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodCount", Me.m_Comm_GoodCount)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodCountTag", Me.m_Comm_GoodCountTag)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodReadCount", Me.m_Comm_GoodReadCount)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodReadCountTag", Me.m_Comm_GoodReadCountTag)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodTime", Me.m_Comm_GoodTime)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodTimeTag", Me.m_Comm_GoodTimeTag)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodWriteCount", Me.m_Comm_GoodWriteCount)
        AddNV(PropertyNames, PropertyValues, "Comm_GoodWriteCountTag", Me.m_Comm_GoodWriteCountTag)
        AddNV(PropertyNames, PropertyValues, "Comm_CountReset", Me.m_Comm_CountReset)
        AddNV(PropertyNames, PropertyValues, "Comm_CountResetTag", Me.m_Comm_CountResetTag)
        ' In this long run of pairs with a shared prefix, each field is sent exactly as stored,
        ' whatever its type. None of them is converted per Version.
        AddNV(PropertyNames, PropertyValues, "Snowflake_TransportType", Me.m_Snowflake_TransportType)
        AddNV(PropertyNames, PropertyValues, "Snowflake_AccountIdentifier", Me.m_Snowflake_AccountIdentifier)
        AddNV(PropertyNames, PropertyValues, "Snowflake_AccountHostOverride", Me.m_Snowflake_AccountHostOverride)
        AddNV(PropertyNames, PropertyValues, "Snowflake_User", Me.m_Snowflake_User)
        AddNV(PropertyNames, PropertyValues, "Snowflake_AuthType", Me.m_Snowflake_AuthType)
        AddNV(PropertyNames, PropertyValues, "Snowflake_PrivateKeyPem", Me.m_Snowflake_PrivateKeyPem)
        AddNV(PropertyNames, PropertyValues, "Snowflake_PrivateKeyPath", Me.m_Snowflake_PrivateKeyPath)
        AddNV(PropertyNames, PropertyValues, "Snowflake_PrivateKeyPassphrase", Me.m_Snowflake_PrivateKeyPassphrase)
        AddNV(PropertyNames, PropertyValues, "Snowflake_ProgrammaticAccessToken", Me.m_Snowflake_ProgrammaticAccessToken)
        AddNV(PropertyNames, PropertyValues, "Snowflake_IngestHostOverride", Me.m_Snowflake_IngestHostOverride)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Database", Me.m_Snowflake_Database)
        AddNV(PropertyNames, PropertyValues, "Snowflake_SchemaName", Me.m_Snowflake_SchemaName)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Table", Me.m_Snowflake_Table)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Pipe", Me.m_Snowflake_Pipe)
        AddNV(PropertyNames, PropertyValues, "Snowflake_ChannelName", Me.m_Snowflake_ChannelName)
        AddNV(PropertyNames, PropertyValues, "Snowflake_CreateTableIfMissing", Me.m_Snowflake_CreateTableIfMissing)
        AddNV(PropertyNames, PropertyValues, "Snowflake_FailOnUncommittedRows", Me.m_Snowflake_FailOnUncommittedRows)
        AddNV(PropertyNames, PropertyValues, "Snowflake_ColumnMap", Me.m_Snowflake_ColumnMap)
        AddNV(PropertyNames, PropertyValues, "Snowflake_MaxRequestBytes", Me.m_Snowflake_MaxRequestBytes)
        AddNV(PropertyNames, PropertyValues, "Snowflake_MaxLatencyMs", Me.m_Snowflake_MaxLatencyMs)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Compression", Me.m_Snowflake_Compression)
        AddNV(PropertyNames, PropertyValues, "Snowflake_RequestTimeoutMs", Me.m_Snowflake_RequestTimeoutMs)
        AddNV(PropertyNames, PropertyValues, "Snowflake_MaxRetries", Me.m_Snowflake_MaxRetries)
        AddNV(PropertyNames, PropertyValues, "Snowflake_RetryBackoffMs", Me.m_Snowflake_RetryBackoffMs)
        AddNV(PropertyNames, PropertyValues, "Snowflake_EnableValidation", Me.m_Snowflake_EnableValidation)
        AddNV(PropertyNames, PropertyValues, "Snowflake_ValidationInterval", Me.m_Snowflake_ValidationInterval)
        AddNV(PropertyNames, PropertyValues, "Snowflake_ValidationErrorAction", Me.m_Snowflake_ValidationErrorAction)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_RowsInserted", Me.m_Snowflake_Validation_RowsInserted)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_RowsInsertedTag", Me.m_Snowflake_Validation_RowsInsertedTag)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_RowsErrorCount", Me.m_Snowflake_Validation_RowsErrorCount)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_RowsErrorCountTag", Me.m_Snowflake_Validation_RowsErrorCountTag)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_LastErrorMessage", Me.m_Snowflake_Validation_LastErrorMessage)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_LastErrorMessageTag", Me.m_Snowflake_Validation_LastErrorMessageTag)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_LatencyMs", Me.m_Snowflake_Validation_LatencyMs)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_LatencyMsTag", Me.m_Snowflake_Validation_LatencyMsTag)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_LastCommittedOffset", Me.m_Snowflake_Validation_LastCommittedOffset)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Validation_LastCommittedOffsetTag", Me.m_Snowflake_Validation_LastCommittedOffsetTag)
        ' The Failover_ variants repeat a subset of the primary names in this run. They come from
        ' separate fields, so changing a primary setting does not change its failover counterpart
        ' in the output.
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_AccountIdentifier", Me.m_Snowflake_Failover_AccountIdentifier)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_AccountHostOverride", Me.m_Snowflake_Failover_AccountHostOverride)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_User", Me.m_Snowflake_Failover_User)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_PrivateKeyPem", Me.m_Snowflake_Failover_PrivateKeyPem)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_PrivateKeyPath", Me.m_Snowflake_Failover_PrivateKeyPath)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_PrivateKeyPassphrase", Me.m_Snowflake_Failover_PrivateKeyPassphrase)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_ProgrammaticAccessToken", Me.m_Snowflake_Failover_ProgrammaticAccessToken)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_Database", Me.m_Snowflake_Failover_Database)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_SchemaName", Me.m_Snowflake_Failover_SchemaName)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_Table", Me.m_Snowflake_Failover_Table)
        AddNV(PropertyNames, PropertyValues, "Snowflake_Failover_Pipe", Me.m_Snowflake_Failover_Pipe)
        ' Simulation, Gateway and ChannelsPerDriverInterface go only to clients older than
        ' version 2. Newer clients never see these names.
        If Version < 2 Then
            ' On this old path the value is turned into text with ToString before it is added, so
            ' even for old clients it does not go out in its stored type.
            AddNV(PropertyNames, PropertyValues, "Simulation", Me.m_Simulation.ToString)
        End If
        ' Simulate, unlike Simulation above, is sent to every version, so a Version 2 client
        ' receives Simulate but not Simulation.
        AddNV(PropertyNames, PropertyValues, "Simulate", Me.m_Simulate)
        AddNV(PropertyNames, PropertyValues, "IPAddress", Me.m_IPAddress)
        ' The sent name MachineName is read from m_UDIMachineName, so the output name and the
        ' field name differ here. A search by either one alone will not find the other.
        AddNV(PropertyNames, PropertyValues, "MachineName", Me.m_UDIMachineName)
        AddNV(PropertyNames, PropertyValues, "TCPPortNumber", Me.m_TCPPortNumber)
        AddNV(PropertyNames, PropertyValues, "SerialPortNumber", Me.m_SerialPortNumber)
        AddNV(PropertyNames, PropertyValues, "SerialPortName", Me.m_SerialPortName)
        PropertyNames.Add("SerialType")
        If Version >= 2 Then
            ' Local members whose names contain underscores map to ClassOASProperties members
            ' spelled with _x_; for example, ENRON_RTU maps to ENRON_x_RTU. Because the mapping is
            ' by name, each new local member needs its own Case.
            Dim serialType As ClassOASProperties.ModbusSerialTypes
            Select Case Me.m_SerialType
                Case SerialTypes.ASCII
                    serialType = ClassOASProperties.ModbusSerialTypes.ASCII
                Case SerialTypes.ENRON_ASCII
                    serialType = ClassOASProperties.ModbusSerialTypes.ENRON_x_ASCII
                Case SerialTypes.ENRON_RTU
                    serialType = ClassOASProperties.ModbusSerialTypes.ENRON_x_RTU
                Case SerialTypes.ENRON_TCP
                    serialType = ClassOASProperties.ModbusSerialTypes.ENRON_x_TCP
                Case SerialTypes.RTU
                    serialType = ClassOASProperties.ModbusSerialTypes.RTU
                Case SerialTypes.TCP
                    serialType = ClassOASProperties.ModbusSerialTypes.TCP
            End Select
            ' The Add comes after End Select, so SerialType gets exactly one value on this path
            ' whether or not a Case matched.
            PropertyValues.Add(serialType)
        Else
            ' On the old path the serial type keeps its underscores, so ENRON_RTU is sent as the
            ' text "ENRON_RTU". Only the two baud rate properties in this method have their
            ' underscores replaced.
            PropertyValues.Add(Me.m_SerialType.ToString)
        End If
        PropertyNames.Add("BaudRate")
        If Version >= 2 Then
            Dim baudRate As ClassOASProperties.BaudRateTypes
            ' The cases are listed in text order rather than numeric order. This has no effect,
            ' because each Case tests one distinct value and at most one can match.
            Select Case Me.m_BaudRate
                Case BaudRateTypes.BaudRate_110
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_110
                Case BaudRateTypes.BaudRate_115200
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_115200
                Case BaudRateTypes.BaudRate_1200
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_1200
                Case BaudRateTypes.BaudRate_128000
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_128000
                Case BaudRateTypes.BaudRate_14400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_14400
                Case BaudRateTypes.BaudRate_153600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_153600
                Case BaudRateTypes.BaudRate_19200
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_19200
                Case BaudRateTypes.BaudRate_230400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_230400
                Case BaudRateTypes.BaudRate_2400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_2400
                Case BaudRateTypes.BaudRate_256000
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_256000
                Case BaudRateTypes.BaudRate_28800
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_28800
                Case BaudRateTypes.BaudRate_300
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_300
                Case BaudRateTypes.BaudRate_38400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_38400
                Case BaudRateTypes.BaudRate_460800
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_460800
                Case BaudRateTypes.BaudRate_4800
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_4800
                Case BaudRateTypes.BaudRate_56000
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_56000
                Case BaudRateTypes.BaudRate_57600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_57600
                Case BaudRateTypes.BaudRate_600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_600
                Case BaudRateTypes.BaudRate_921600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_921600
                Case BaudRateTypes.BaudRate_9600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_9600
            End Select
            ' On the version 2 path the baud rate goes out as a ClassOASProperties.BaudRateTypes
            ' value whose member name encodes the rate; for example, BaudRate_9600 becomes
            ' Baud_x_Rate_x_9600.
            PropertyValues.Add(baudRate)
        Else
            ' Older clients get the enum name with underscores turned into spaces, e.g.
            ' BaudRate_9600 becomes "BaudRate 9600".
            PropertyValues.Add(Me.m_BaudRate.ToString.Replace("_", " "))
        End If
        ' Only two data-bit sizes have cases. On the old path DataBits_8 is sent as the text
        ' "DataBits_8", with its underscore kept, unlike the baud rate above.
        PropertyNames.Add("DataBits")
        If Version >= 2 Then
            Dim dataBits As ClassOASProperties.DataBitsTypes
            Select Case Me.m_DataBits
                Case DataBitsTypes.DataBits_7
                    dataBits = ClassOASProperties.DataBitsTypes.Data_x_Bits_x_7
                Case DataBitsTypes.DataBits_8
                    dataBits = ClassOASProperties.DataBitsTypes.Data_x_Bits_x_8
            End Select
            ' As with every mapped property, the Add sits after End Select, so an unmatched stored
            ' value still contributes one value and the two lists stay aligned.
            PropertyValues.Add(dataBits)
        Else
            PropertyValues.Add(Me.m_DataBits.ToString)
        End If
        PropertyNames.Add("Parity")
        If Version >= 2 Then
            Dim parity As ClassOASProperties.ParityTypes
            ' The five parity members map one to one onto ClassOASProperties members of the same
            ' name, so only the enum type changes, not the member.
            Select Case Me.m_Parity
                Case ParityTypes.Even
                    parity = ClassOASProperties.ParityTypes.Even
                Case ParityTypes.Mark
                    parity = ClassOASProperties.ParityTypes.Mark
                Case ParityTypes.None
                    parity = ClassOASProperties.ParityTypes.None
                Case ParityTypes.Odd
                    parity = ClassOASProperties.ParityTypes.Odd
                Case ParityTypes.Space
                    parity = ClassOASProperties.ParityTypes.Space
            End Select
            PropertyValues.Add(parity)
        Else
            PropertyValues.Add(Me.m_Parity.ToString)
        End If
        PropertyNames.Add("StopBits")
        If Version >= 2 Then
            Dim stopBits As ClassOASProperties.StopBitsTypes
            ' OnePointFive is the only stop-bits member whose name changes; it becomes
            ' One_x_Point_x_Five, and the other three keep their names.
            Select Case Me.m_StopBits
                Case StopBitsTypes.None
                    stopBits = ClassOASProperties.StopBitsTypes.None
                Case StopBitsTypes.One
                    stopBits = ClassOASProperties.StopBitsTypes.One
                Case StopBitsTypes.OnePointFive
                    stopBits = ClassOASProperties.StopBitsTypes.One_x_Point_x_Five
                Case StopBitsTypes.Two
                    stopBits = ClassOASProperties.StopBitsTypes.Two
            End Select
            PropertyValues.Add(stopBits)
        Else
            PropertyValues.Add(Me.m_StopBits.ToString)
        End If
        ' These three retry and offline settings go out unchanged to every version.
        AddNV(PropertyNames, PropertyValues, "NumberOfRetries", Me.m_NumberOfRetries)
        AddNV(PropertyNames, PropertyValues, "NumberOfBadMessagesToOffline", Me.m_NumberOfBadMessagesToOffline)
        AddNV(PropertyNames, PropertyValues, "CheckToReturnToOnlineRate", Me.m_CheckToReturnToOnlineRate)
        ' The local enum is spelled ABlogixProcessorTypes, with a lower-case l. VB ignores
        ' identifier case, so that spelling makes no difference to the compiler, while the sent
        ' property name is the literal on this line.
        PropertyNames.Add("ABLogixProcessorType")
        If Version >= 2 Then
            ' Each block declares its own processorType, scoped to that If. The same local name
            ' can therefore hold a different enum type in the ABLogix, ABClassic and Siemens
            ' blocks without clashing.
            Dim processorType As ClassOASProperties.ABlogixProcessorTypes
            Select Case Me.m_ABLogixProcessorType
                Case ABlogixProcessorTypes.ControlLogix
                    processorType = ClassOASProperties.ABlogixProcessorTypes.ControlLogix
                Case ABlogixProcessorTypes.Micro800
                    processorType = ClassOASProperties.ABlogixProcessorTypes.Micro800
            End Select
            PropertyValues.Add(processorType)
        Else
            PropertyValues.Add(Me.m_ABLogixProcessorType.ToString)
        End If
        ' Both processor-type properties are added whatever driver this interface uses, so the
        ' client receives settings for every driver family, not only the active one.
        PropertyNames.Add("ABClassicProcessorType")
        If Version >= 2 Then
            Dim processorType As ClassOASProperties.ABProcessorTypes
            Select Case Me.m_ABClassicProcessorType
                Case ABProcessorTypes.MicroLogix
                    processorType = ClassOASProperties.ABProcessorTypes.MicroLogix
                Case ABProcessorTypes.PLC5
                    processorType = ClassOASProperties.ABProcessorTypes.PLC5
                Case ABProcessorTypes.SLC500
                    processorType = ClassOASProperties.ABProcessorTypes.SLC500
            End Select
            PropertyValues.Add(processorType)
        Else
            PropertyValues.Add(Me.m_ABClassicProcessorType.ToString)
        End If
        AddNV(PropertyNames, PropertyValues, "Backplane", Me.m_Backplane)
        AddNV(PropertyNames, PropertyValues, "Slot", Me.m_Slot)
        If Version < 2 Then
            ' Gateway is added only on the old path. For Version 2 the pair is absent, and Slot is
            ' followed directly by ABDriver.
            AddNV(PropertyNames, PropertyValues, "Gateway", Me.m_Gateway)
        End If
        PropertyNames.Add("ABDriver")
        If Version >= 2 Then
            Dim driver As ClassOASProperties.ABDriverTypes
            Select Case Me.m_ABDriver
                Case ABDriverTypes.CLG_DH
                    ' CLG_DH is the only driver member renamed in this mapping, to CLG_x_DH; CSP,
                    ' EIP and ENI keep their names.
                    driver = ClassOASProperties.ABDriverTypes.CLG_x_DH
                Case ABDriverTypes.CSP
                    driver = ClassOASProperties.ABDriverTypes.CSP
                Case ABDriverTypes.EIP
                    driver = ClassOASProperties.ABDriverTypes.EIP
                Case ABDriverTypes.ENI
                    driver = ClassOASProperties.ABDriverTypes.ENI
            End Select
            PropertyValues.Add(driver)
        Else
            PropertyValues.Add(Me.m_ABDriver.ToString)
        End If
        ' The timeout and port pairs here go to every version unchanged. Port numbers are sent as
        ' stored, and this method applies no range check to them.
        AddNV(PropertyNames, PropertyValues, "TransactionTimeout", Me.m_TransactionTimeout)
        AddNV(PropertyNames, PropertyValues, "ConnectionTimeout", Me.m_ConnectionTimeout)
        AddNV(PropertyNames, PropertyValues, "AB_CSP_TCPPortNumber", Me.m_AB_CSP_TCPPortNumber)
        AddNV(PropertyNames, PropertyValues, "AB_EIP_TCPPortNumber", Me.m_AB_EIP_TCPPortNumber)
        PropertyNames.Add("ModbusEthernetType")
        If Version >= 2 Then
            ' The Modbus Ethernet type reuses the serial enum. TCP and the ENRON variants
            ' therefore map through ModbusSerialTypes, the same as the SerialType property.
            Dim ethernetType As ClassOASProperties.ModbusSerialTypes
            Select Case Me.m_ModbusEthernetType
                Case SerialTypes.ASCII
                    ethernetType = ClassOASProperties.ModbusSerialTypes.ASCII
                Case SerialTypes.ENRON_ASCII
                    ethernetType = ClassOASProperties.ModbusSerialTypes.ENRON_x_ASCII
                Case SerialTypes.ENRON_RTU
                    ethernetType = ClassOASProperties.ModbusSerialTypes.ENRON_x_RTU
                Case SerialTypes.ENRON_TCP
                    ethernetType = ClassOASProperties.ModbusSerialTypes.ENRON_x_TCP
                Case SerialTypes.RTU
                    ethernetType = ClassOASProperties.ModbusSerialTypes.RTU
                Case SerialTypes.TCP
                    ethernetType = ClassOASProperties.ModbusSerialTypes.TCP
            End Select
            ' The value is boxed as ClassOASProperties.ModbusSerialTypes, so on the version 2 path
            ' ModbusEthernetType and SerialType report the same enum type.
            PropertyValues.Add(ethernetType)
        Else
            PropertyValues.Add(Me.m_ModbusEthernetType.ToString)
        End If
        PropertyNames.Add("SiemensProcessorType")
        If Version >= 2 Then
            Dim processorType As ClassOASProperties.SiemensProcessorTypes
            ' Five processor members are covered, and each gains _x_ after the S7 part; for
            ' example, S7_1500 becomes S7_x_1500.
            Select Case Me.m_SiemensProcessorType
                Case SiemensProcessorTypes.S7_1200
                    processorType = ClassOASProperties.SiemensProcessorTypes.S7_x_1200
                Case SiemensProcessorTypes.S7_1500
                    processorType = ClassOASProperties.SiemensProcessorTypes.S7_x_1500
                Case SiemensProcessorTypes.S7_200
                    processorType = ClassOASProperties.SiemensProcessorTypes.S7_x_200
                Case SiemensProcessorTypes.S7_300
                    processorType = ClassOASProperties.SiemensProcessorTypes.S7_x_300
                Case SiemensProcessorTypes.S7_400
                    processorType = ClassOASProperties.SiemensProcessorTypes.S7_x_400
            End Select
            PropertyValues.Add(processorType)
        Else
            PropertyValues.Add(Me.m_SiemensProcessorType.ToString)
        End If
        PropertyNames.Add("SiemensLinkType")
        If Version >= 2 Then
            Dim linkType As ClassOASProperties.SiemensLinkTypes
            ' The three link types keep their names. Only the enum type changes between the stored
            ' field and the sent value.
            Select Case Me.m_SiemensLinkType
                Case SiemensLinkTypes.PC
                    linkType = ClassOASProperties.SiemensLinkTypes.PC
                Case SiemensLinkTypes.OP
                    linkType = ClassOASProperties.SiemensLinkTypes.OP
                Case SiemensLinkTypes.PG
                    linkType = ClassOASProperties.SiemensLinkTypes.PG
            End Select
            PropertyValues.Add(linkType)
        Else
            PropertyValues.Add(Me.m_SiemensLinkType.ToString)
        End If
        AddNV(PropertyNames, PropertyValues, "SiemensRack", Me.m_SiemensRack)
        AddNV(PropertyNames, PropertyValues, "SiemensSlot", Me.m_SiemensSlot)
        If Version < 2 Then
            ' With Version 2 this pair is skipped, so SiemensSlot is followed directly by SSL.
            AddNV(PropertyNames, PropertyValues, "ChannelsPerDriverInterface", Me.m_ChannelsPerDriverInterface)
        End If
        ' The security and session settings from here are plain pairs. TLSVersion, KeepAliveTime
        ' and the others are sent in whatever type their fields hold, and the final loop records
        ' that type with GetType.
        AddNV(PropertyNames, PropertyValues, "SSL", Me.m_SSL)
        AddNV(PropertyNames, PropertyValues, "TLSVersion", Me.m_TLSVersion)
        AddNV(PropertyNames, PropertyValues, "UserName", Me.m_UserName)
        AddNV(PropertyNames, PropertyValues, "Password", Me.m_Password)
        AddNV(PropertyNames, PropertyValues, "KeepAliveTime", Me.m_KeepAliveTime)
        AddNV(PropertyNames, PropertyValues, "SessionExpiryInterval", Me.m_SessionExpiryInterval)
        AddNV(PropertyNames, PropertyValues, "ReconnectTime", Me.m_ReconnectTime)
        PropertyNames.Add("Azure_Type")
        If Version >= 2 Then
            Dim azureType As ClassOASProperties.AzureTypes
            ' The cases are compared against a ClassOASProperties value and the literal 0, not
            ' against a member of the local enum. A value matching neither case is sent as the
            ' zero value of AzureTypes.
            Select Case Me.m_Azure_Type
                Case ClassOASProperties.AzureTypes.Event_x_Hubs
                    azureType = ClassOASProperties.AzureTypes.Event_x_Hubs
                Case 0
                    azureType = ClassOASProperties.AzureTypes.IoT_x_Hub
            End Select
            PropertyValues.Add(azureType)
        Else
            ' On the old path the stored type value goes out as its member name text, with no
            ' mapping at all.
            PropertyValues.Add(Me.m_Azure_Type.ToString)
        End If
        PropertyNames.Add("Schema_Type")
        ' Schema_Type and the publish timestamp, type and trigger properties go to newer
        ' clients as the stored enum value with no mapping. A change to the stored enum's
        ' members therefore reaches the client directly.
        If Version >= 2 Then
            PropertyValues.Add(Me.m_Schema_Type)
        Else
            PropertyValues.Add(Me.m_Schema_Type.ToString)
        End If
        ' The endpoint, identity and schema settings that follow are sent unchanged to every
        ' version, in the order written.
        AddNV(PropertyNames, PropertyValues, "AzureEventHubHost", Me.m_AzureEventHubHost)
        AddNV(PropertyNames, PropertyValues, "AzureTenantId", Me.m_AzureTenantId)
        AddNV(PropertyNames, PropertyValues, "AzureClientId", Me.m_AzureClientId)
        AddNV(PropertyNames, PropertyValues, "AzureClientSecret", Me.m_AzureClientSecret)
        AddNV(PropertyNames, PropertyValues, "AzureSchemaGroup", Me.m_AzureSchemaGroup)
        AddNV(PropertyNames, PropertyValues, "AzureSchemaGUID", Me.m_AzureSchemaGUID)
        AddNV(PropertyNames, PropertyValues, "AzureIoTDeviceID", Me.m_AzureIoTDeviceID)
        AddNV(PropertyNames, PropertyValues, "AzureIoTConnectionString", Me.m_AzureIoTConnectionString)
        AddNV(PropertyNames, PropertyValues, "AzureIoTHubURL", Me.m_AzureIoTHubURL)
        AddNV(PropertyNames, PropertyValues, "AzurePartitionKey", Me.m_AzurePartitionKey)
        PropertyNames.Add("AzureIoTTransport")
        If Version >= 2 Then
            Dim transport As ClassOASProperties.AzureIoTTransportTypes
            ' Two transport members are mapped. AMQPWebSocketsOnly becomes
            ' AMQP_x_Web_x_Sockets_x_Only, with _x_ between each word.
            Select Case Me.m_AzureIoTTransport
                Case AzureIoTTransportTypes.AMQP
                    transport = ClassOASProperties.AzureIoTTransportTypes.AMQP
                Case AzureIoTTransportTypes.AMQPWebSocketsOnly
                    transport = ClassOASProperties.AzureIoTTransportTypes.AMQP_x_Web_x_Sockets_x_Only
            End Select
            PropertyValues.Add(transport)
        Else
            PropertyValues.Add(Me.m_AzureIoTTransport.ToString)
        End If
        ' Certificate and key file paths are sent as stored text. This method does not check
        ' whether the files exist.
        AddNV(PropertyNames, PropertyValues, "CertificateFilePath", Me.m_CertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "PrivateKeyFilePath", Me.m_PrivateKeyFilePath)
        AddNV(PropertyNames, PropertyValues, "IoTEndPoint", Me.m_IoTEndPoint)
        AddNV(PropertyNames, PropertyValues, "AWSBrokerPort", Me.m_AWSBrokerPort)
        AddNV(PropertyNames, PropertyValues, "MQTTPort", Me.m_MQTTPort)
        AddNV(PropertyNames, PropertyValues, "RTSEnable", Me.m_RTSEnable)
        AddNV(PropertyNames, PropertyValues, "DisableNagle", Me.m_DisableNagle)
        AddNV(PropertyNames, PropertyValues, "EnableSingleWrite", Me.m_EnableSingleWrite)
        AddNV(PropertyNames, PropertyValues, "EnableMultipleWrite", Me.m_EnableMultipleWrite)
        AddNV(PropertyNames, PropertyValues, "Timeout", Me.m_Timeout)
        AddNV(PropertyNames, PropertyValues, "OPCUAServer", Me.m_OPCUAServer)
        AddNV(PropertyNames, PropertyValues, "OPCUAEndPoint", Me.m_OPCUAEndPoint)
        AddNV(PropertyNames, PropertyValues, "OPCUADomainNameSecurityOverride", Me.m_OPCUADomainNameSecurityOverride)
        AddNV(PropertyNames, PropertyValues, "OPCUAUseSecurity", Me.m_OPCUAUseSecurity)
        ' The property name is the literal MQTTProtcolVersion, spelled exactly as written, and
        ' clients must look it up by that text.
        AddNV(PropertyNames, PropertyValues, "MQTTProtcolVersion", Me.m_MQTTProtcolVersion)
        AddNV(PropertyNames, PropertyValues, "ClientID", Me.m_ClientID)
        AddNV(PropertyNames, PropertyValues, "OPCUADisableEndpointValidation", Me.m_OPCUADisableEndpointValidation)
        AddNV(PropertyNames, PropertyValues, "OPCUAAuthenticationType", Me.m_OPCUAAuthenticationType)
        AddNV(PropertyNames, PropertyValues, "OPCUAUsername", Me.m_OPCUAUsername)
        AddNV(PropertyNames, PropertyValues, "OPCUAPassword", Me.m_OPCUAPassword)
        AddNV(PropertyNames, PropertyValues, "OPCUAPFXCertificateFilePath", Me.m_OPCUAPFXCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "OPCUAPFXCertificatePassword", Me.m_OPCUAPFXCertificatePassword)
        ' The OPCUA timing settings are a run of independent pairs. Their units are whatever the
        ' fields hold, because nothing here converts them.
        AddNV(PropertyNames, PropertyValues, "OPCUAWatchdogTimeout", Me.m_OPCUAWatchdogTimeout)
        AddNV(PropertyNames, PropertyValues, "OPCUASessionTimeout", Me.m_OPCUASessionTimeout)
        AddNV(PropertyNames, PropertyValues, "OPCUAOperationTimeout", Me.m_OPCUAOperationTimeout)
        AddNV(PropertyNames, PropertyValues, "OPCUAPublishTimeout", Me.m_OPCUAPublishTimeout)
        AddNV(PropertyNames, PropertyValues, "OPCUASecureChannelTimeout", Me.m_OPCUASecureChannelTimeout)
        AddNV(PropertyNames, PropertyValues, "OPCUAMaxKeepAliveTime", Me.m_OPCUAMaxKeepAliveTime)
        AddNV(PropertyNames, PropertyValues, "OPCUALifetime", Me.m_OPCUALifetime)
        AddNV(PropertyNames, PropertyValues, "OPCUAMaxNotificationsPerPublish", Me.m_OPCUAMaxNotificationsPerPublish)
        AddNV(PropertyNames, PropertyValues, "OPCUAPriority", Me.m_OPCUAPriority)
        AddNV(PropertyNames, PropertyValues, "OPCUAWatchdogCycleTime", Me.m_OPCUAWatchdogCycleTime)
        AddNV(PropertyNames, PropertyValues, "OPCUAReconnectDelay", Me.m_OPCUAReconnectDelay)
        AddNV(PropertyNames, PropertyValues, "OPCUAReconnectTimeout", Me.m_OPCUAReconnectTimeout)
        ' Master and Slave map to ClassOASProperties members of the same name; the old path sends
        ' "Master" or "Slave" as text.
        PropertyNames.Add("ModbusType")
        If Version >= 2 Then
            Dim modbusType As ClassOASProperties.ModbusTypes
            Select Case Me.m_ModbusType
                Case ModbusTypes.Master
                    modbusType = ClassOASProperties.ModbusTypes.Master
                Case ModbusTypes.Slave
                    modbusType = ClassOASProperties.ModbusTypes.Slave
            End Select
            PropertyValues.Add(modbusType)
        Else
            PropertyValues.Add(Me.m_ModbusType.ToString)
        End If
        AddNV(PropertyNames, PropertyValues, "ModbusSlaveDeviceAddress", Me.m_ModbusSlaveDeviceAddress)
        ' The buffering limits are sent as stored, so zero or negative values pass through
        ' unchanged.
        AddNV(PropertyNames, PropertyValues, "MQTTBufferTimeout", Me.m_MQTTBufferTimeout)
        AddNV(PropertyNames, PropertyValues, "MQTTMaxBufferMessages", Me.m_MQTTMaxBufferMessages)
        ' This long run of pairs has no Version test. Every field is sent as stored, with the
        ' primary settings first and their Failover_ counterparts after them.
        AddNV(PropertyNames, PropertyValues, "Kafka_BootstrapServers", Me.m_Kafka_BootstrapServers)
        AddNV(PropertyNames, PropertyValues, "Kafka_SecurityProtocol", Me.m_Kafka_SecurityProtocol)
        AddNV(PropertyNames, PropertyValues, "Kafka_SaslMechanism", Me.m_Kafka_SaslMechanism)
        AddNV(PropertyNames, PropertyValues, "Kafka_SaslUsername", Me.m_Kafka_SaslUsername)
        AddNV(PropertyNames, PropertyValues, "Kafka_SaslPassword", Me.m_Kafka_SaslPassword)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslCaLocation", Me.m_Kafka_SslCaLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslCaPem", Me.m_Kafka_SslCaPem)
        AddNV(PropertyNames, PropertyValues, "Kafka_Acks", Me.m_Kafka_Acks)
        AddNV(PropertyNames, PropertyValues, "Kafka_BatchNumMessages", Me.m_Kafka_BatchNumMessages)
        AddNV(PropertyNames, PropertyValues, "Kafka_BatchSize", Me.m_Kafka_BatchSize)
        AddNV(PropertyNames, PropertyValues, "Kafka_ClientId", Me.m_Kafka_ClientId)
        AddNV(PropertyNames, PropertyValues, "Kafka_CompressionType", Me.m_Kafka_CompressionType)
        AddNV(PropertyNames, PropertyValues, "Kafka_LingerMs", Me.m_Kafka_LingerMs)
        AddNV(PropertyNames, PropertyValues, "Kafka_MaxInFlight", Me.m_Kafka_MaxInFlight)
        AddNV(PropertyNames, PropertyValues, "Kafka_MessageMaxBytes", Me.m_Kafka_MessageMaxBytes)
        AddNV(PropertyNames, PropertyValues, "Kafka_MessageTimeoutMs", Me.m_Kafka_MessageTimeoutMs)
        AddNV(PropertyNames, PropertyValues, "Kafka_QueueBufferingMaxKbytes", Me.m_Kafka_QueueBufferingMaxKbytes)
        AddNV(PropertyNames, PropertyValues, "Kafka_QueueBufferingMaxMessages", Me.m_Kafka_QueueBufferingMaxMessages)
        AddNV(PropertyNames, PropertyValues, "Kafka_RequestTimeoutMs", Me.m_Kafka_RequestTimeoutMs)
        AddNV(PropertyNames, PropertyValues, "Kafka_SocketConnectionSetupTimeoutMs", Me.m_Kafka_SocketConnectionSetupTimeoutMs)
        AddNV(PropertyNames, PropertyValues, "Kafka_SocketKeepaliveEnable", Me.m_Kafka_SocketKeepaliveEnable)
        AddNV(PropertyNames, PropertyValues, "Kafka_SocketTimeoutMs", Me.m_Kafka_SocketTimeoutMs)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslCertificateLocation", Me.m_Kafka_SslCertificateLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslCertificatePem", Me.m_Kafka_SslCertificatePem)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslKeyLocation", Me.m_Kafka_SslKeyLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslKeyPassword", Me.m_Kafka_SslKeyPassword)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslKeyPem", Me.m_Kafka_SslKeyPem)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslKeystoreLocation", Me.m_Kafka_SslKeystoreLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_SslKeystorePassword", Me.m_Kafka_SslKeystorePassword)
        AddNV(PropertyNames, PropertyValues, "Kafka_TransactionTimeoutMs", Me.m_Kafka_TransactionTimeoutMs)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_BootstrapServers", Me.m_Kafka_Failover_BootstrapServers)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SecurityProtocol", Me.m_Kafka_Failover_SecurityProtocol)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SaslMechanism", Me.m_Kafka_Failover_SaslMechanism)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SaslUsername", Me.m_Kafka_Failover_SaslUsername)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SaslPassword", Me.m_Kafka_Failover_SaslPassword)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslCaLocation", Me.m_Kafka_Failover_SslCaLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslCaPem", Me.m_Kafka_Failover_SslCaPem)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslCertificateLocation", Me.m_Kafka_Failover_SslCertificateLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslCertificatePem", Me.m_Kafka_Failover_SslCertificatePem)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslKeyLocation", Me.m_Kafka_Failover_SslKeyLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslKeyPassword", Me.m_Kafka_Failover_SslKeyPassword)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslKeyPem", Me.m_Kafka_Failover_SslKeyPem)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslKeystoreLocation", Me.m_Kafka_Failover_SslKeystoreLocation)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SslKeystorePassword", Me.m_Kafka_Failover_SslKeystorePassword)
        ' Topic creation and schema registry settings follow, again as primary then Failover_
        ' names, all independent pairs.
        AddNV(PropertyNames, PropertyValues, "Kafka_AutomaticallyCreateTopics", Me.m_Kafka_AutomaticallyCreateTopics)
        AddNV(PropertyNames, PropertyValues, "Kafka_ReplicationFactor", Me.m_Kafka_ReplicationFactor)
        AddNV(PropertyNames, PropertyValues, "Kafka_NumberPartitions", Me.m_Kafka_NumberPartitions)
        AddNV(PropertyNames, PropertyValues, "Kafka_EnableSchemaRegistry", Me.m_Kafka_EnableSchemaRegistry)
        AddNV(PropertyNames, PropertyValues, "Kafka_SchemaRegistryUrl", Me.m_Kafka_SchemaRegistryUrl)
        AddNV(PropertyNames, PropertyValues, "Kafka_SchemaRegistryUsername", Me.m_Kafka_SchemaRegistryUsername)
        AddNV(PropertyNames, PropertyValues, "Kafka_SchemaRegistryApiKey", Me.m_Kafka_SchemaRegistryApiKey)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SchemaRegistryUrl", Me.m_Kafka_Failover_SchemaRegistryUrl)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SchemaRegistryUsername", Me.m_Kafka_Failover_SchemaRegistryUsername)
        AddNV(PropertyNames, PropertyValues, "Kafka_Failover_SchemaRegistryApiKey", Me.m_Kafka_Failover_SchemaRegistryApiKey)
        AddNV(PropertyNames, PropertyValues, "Kafka_SchemaSubjectName", Me.m_Kafka_SchemaSubjectName)
        ' OutputFormat, the schema text and map, and BatchedMessages are sent unconverted, so
        ' their wire types match their field types.
        AddNV(PropertyNames, PropertyValues, "OutputFormat", Me.m_OutputFormat)
        AddNV(PropertyNames, PropertyValues, "AvroSchema", Me.m_AvroSchema)
        AddNV(PropertyNames, PropertyValues, "AvroSchemaMap", Me.m_AvroSchemaMap)
        AddNV(PropertyNames, PropertyValues, "BatchedMessages", Me.m_BatchedMessages)
        AddNV(PropertyNames, PropertyValues, "Kafka_ForceAvroBinary", Me.m_Kafka_ForceAvroBinary)
        ' The SNMP settings, including the V3 protocol and community values, go out unchanged, and
        ' their versions are not mapped here.
        AddNV(PropertyNames, PropertyValues, "SNMP_Port", Me.m_SNMP_Port)
        AddNV(PropertyNames, PropertyValues, "SNMP_Version", Me.m_SNMP_Version)
        AddNV(PropertyNames, PropertyValues, "SNMP_ReadCommunity", Me.m_SNMP_ReadCommunity)
        AddNV(PropertyNames, PropertyValues, "SNMP_WriteCommunity", Me.m_SNMP_WriteCommunity)
        AddNV(PropertyNames, PropertyValues, "SNMP_V3User", Me.m_SNMP_V3User)
        AddNV(PropertyNames, PropertyValues, "SNMP_V3AuthProtocol", Me.m_SNMP_V3AuthProtocol)
        AddNV(PropertyNames, PropertyValues, "SNMP_V3AuthPassword", Me.m_SNMP_V3AuthPassword)
        AddNV(PropertyNames, PropertyValues, "SNMP_V3PrivProtocol", Me.m_SNMP_V3PrivProtocol)
        AddNV(PropertyNames, PropertyValues, "SNMP_V3PrivPassword", Me.m_SNMP_V3PrivPassword)
        AddNV(PropertyNames, PropertyValues, "SNMP_V3ContextName", Me.m_SNMP_V3ContextName)
        AddNV(PropertyNames, PropertyValues, "SNMP_MaxOidsPerRequest", Me.m_SNMP_MaxOidsPerRequest)
        AddNV(PropertyNames, PropertyValues, "SNMP_MaxRepetitions", Me.m_SNMP_MaxRepetitions)
        AddNV(PropertyNames, PropertyValues, "SNMP_Timeout", Me.m_SNMP_Timeout)
        AddNV(PropertyNames, PropertyValues, "SNMP_ReceiveTraps", Me.m_SNMP_ReceiveTraps)
        AddNV(PropertyNames, PropertyValues, "SNMP_TrapPort", Me.m_SNMP_TrapPort)
        ' The oBIX pairs start with the primary and failover lobby URLs, followed by the watch and
        ' alarm options, all sent as stored.
        AddNV(PropertyNames, PropertyValues, "oBIX_LobbyUrl", Me.m_oBIX_LobbyUrl)
        AddNV(PropertyNames, PropertyValues, "Failover_oBIX_LobbyUrl", Me.m_Failover_oBIX_LobbyUrl)
        AddNV(PropertyNames, PropertyValues, "oBIX_Version", Me.m_oBIX_Version)
        AddNV(PropertyNames, PropertyValues, "oBIX_Binding", Me.m_oBIX_Binding)
        AddNV(PropertyNames, PropertyValues, "oBIX_Encoding", Me.m_oBIX_Encoding)
        AddNV(PropertyNames, PropertyValues, "oBIX_ReadMode", Me.m_oBIX_ReadMode)
        AddNV(PropertyNames, PropertyValues, "oBIX_WatchLease", Me.m_oBIX_WatchLease)
        AddNV(PropertyNames, PropertyValues, "oBIX_MaxItemsPerRequest", Me.m_oBIX_MaxItemsPerRequest)
        AddNV(PropertyNames, PropertyValues, "oBIX_ImportAlarms", Me.m_oBIX_ImportAlarms)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmSubjectHref", Me.m_oBIX_AlarmSubjectHref)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmType", Me.m_oBIX_AlarmType)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmGroupSource", Me.m_oBIX_AlarmGroupSource)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmGroup", Me.m_oBIX_AlarmGroup)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmGroupChild", Me.m_oBIX_AlarmGroupChild)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmPriorityChild", Me.m_oBIX_AlarmPriorityChild)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmDefaultPriority", Me.m_oBIX_AlarmDefaultPriority)
        AddNV(PropertyNames, PropertyValues, "oBIX_AlarmAckRemote", Me.m_oBIX_AlarmAckRemote)
        ' These are the last built-in pairs before the plug-in driver block, so every plug-in
        ' property lands after MTConnect_LiveDataUrl in the output.
        AddNV(PropertyNames, PropertyValues, "MaxTagsPerPublish", Me.m_MaxTagsPerPublish)
        AddNV(PropertyNames, PropertyValues, "ModbusDelayBetweenPackets", Me.m_ModbusDelayBetweenPackets)
        AddNV(PropertyNames, PropertyValues, "AllowInvalidCertificate", Me.m_AllowInvalidCertificate)
        AddNV(PropertyNames, PropertyValues, "MTConnect_Enable", Me.m_MTConnect_Enable)
        AddNV(PropertyNames, PropertyValues, "MTConnect_AddTagsAutomatically", Me.m_MTConnect_AddTagsAutomatically)
        AddNV(PropertyNames, PropertyValues, "MTConnect_LiveDataUrl", Me.m_MTConnect_LiveDataUrl)
        'Now get the UDI driver interfaces
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
#Disable Warning BC42016 ' Conversion from 'Integer' to 'UInt32' may change value
            ' The driver names, property names, defaults and enum flags are parallel lists
            ' read by the same index. Holding the config lock keeps them from changing
            ' mid-loop, which could pair a name with another property's default or run past
            ' the end of a shorter list.
            For UDIIndex As Integer = 0 To OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList.Count - 1
#Enable Warning BC42016 ' Conversion from 'Integer' to 'UInt32' may change value
                ' The fixed prefix "UDI " ends in a space, so after the escape step below every
                ' plug-in property name starts with "UDI_x_". For example, driver "X" with
                ' property "Y" gives "UDI X__Y" and then "UDI_x_X__Y", which keeps these names
                ' apart from the built-in ones.
                Dim UDIPropertyName As String = "UDI " & OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList(UDIIndex) & "__" & OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyNamesList(UDIIndex)
                ' Spaces become "_x_" and hyphens "_y_", the same escape the enum names in
                ' ClassOASProperties use. Example: driver "Plc Link" with property "Poll-Rate"
                ' gives "UDI_x_Plc_x_Link__Poll_y_Rate". Because this escaped name is also the
                ' lookup key in DriverVars, stored property keys must be escaped the same way
                ' or the default is reported instead.
                UDIPropertyName = UDIPropertyName.Replace(" ", "_x_").Replace("-", "_y_")
                ' Driver-level defaults apply when this interface has no entry for the plug-in
                ' driver, or has one without this property.
                Dim UDIPropertyValue As Object = OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDefaultValuesList(UDIIndex) 'First use the default
                ' The outer dictionary is keyed by the raw driver name, and the inner one by
                ' the escaped property name built above.
                If Me.m_UDIProperties.ContainsKey(OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList(UDIIndex)) Then
                    ' The driver name is read from the list again at the same index. Both reads
                    ' happen inside the lock, so they return the same string.
                    Dim DriverVars As Dictionary(Of String, Object) = Me.m_UDIProperties(OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList(UDIIndex))
                    If DriverVars.ContainsKey(UDIPropertyName) Then
                        ' For a property that is not an enum, this stored object is what is sent,
                        ' in whatever type it was stored.
                        UDIPropertyValue = DriverVars(UDIPropertyName)
                        ' Enum properties go out as the whole option array with the current
                        ' choice flagged, not as the stored text, so the client gets its
                        ' option list and its selection in one value.
                        If OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyIsEnum(UDIIndex) Then
                            ' VB's implicit conversion turns the stored value into a String here,
                            ' so a stored number is compared by its text form against the option
                            ' texts.
                            Dim IValue As String = UDIPropertyValue
                            ' For enum properties the shared default entry is read as a String
                            ' array. The assignment requires that it hold one, and that shared
                            ' array is what the copy below leaves untouched.
                            Dim IDefaults() As String = OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDefaultValuesList(UDIIndex)
                            ' The defaults are copied before the selected flags are rewritten,
                            ' so the shared default array keeps its original flags for every
                            ' other interface.
                            Dim ILast1 As Integer = IDefaults.GetLength(0) - 1
                            ' The copy has the same bounds as the defaults. An empty default array
                            ' gives ILast1 of -1 and a zero-length copy, the loop makes no passes,
                            ' and an empty array is sent.
                            Dim INewDefaults(0 To ILast1) As String
                            ' CopyTo starts at index 0 of the new array. Both arrays have the same
                            ' length, so every element is copied, including any trailing partial
                            ' group.
                            IDefaults.CopyTo(INewDefaults, 0)
                            ' Iindex walks the array in steps of three, while index1 only counts
                            ' groups. With nine elements the loop checks options at 1, 4 and 7 and
                            ' writes flags at 2, 5 and 8. For example, defaults
                            ' "a","Slow","1","b","Fast","0" with stored value "Fast" become
                            ' "a","Slow","0","b","Fast","1".
                            Dim Iindex As Integer = 0
                            ' The default array is read in groups of three: the option text is
                            ' at offset 1 and a "1"/"0" selected flag at offset 2. Integer
                            ' division drops a partial group; with 7 elements only two groups
                            ' are visited and the last element stays as copied. If no option
                            ' matches, every flag is "0"; if several options share the stored
                            ' text, each is flagged "1".
                            For index1 As Integer = 0 To (INewDefaults.GetLength(0) \ 3) - 1
                                If INewDefaults(Iindex + 1) = IValue Then
                                    INewDefaults(Iindex + 2) = "1"
                                Else
                                    ' Every flag in a visited group is rewritten rather than left
                                    ' as copied. A default that marked some other option as
                                    ' selected is therefore cleared whenever the stored value
                                    ' differs from that option.
                                    INewDefaults(Iindex + 2) = "0"
                                End If
                                ' Advancing by three keeps Iindex on the first element of the next
                                ' group, and the offsets 1 and 2 are read relative to it.
                                Iindex += 3
                            Next
                            ' The value is now a String array, so the final loop records String()
                            ' as this property's type instead of the type of the stored value.
                            UDIPropertyValue = INewDefaults 'Array will be the INewDefaults array
                        End If
                    End If
                End If
                ' Plug-in driver properties appear in the output between the built-in
                ' connection settings and the publishing settings.
                PropertyNames.Add(UDIPropertyName)
                ' When this interface has no entry for the plug-in driver, or has none for this
                ' property, the default object itself is added. For an enum property that is the
                ' shared default array with its flags as they stand, not a copy.
                PropertyValues.Add(UDIPropertyValue)
            Next
        End SyncLock


        ' The write-handling pairs resume the built-in settings after the plug-in block and go to
        ' every version unchanged.
        AddNV(PropertyNames, PropertyValues, "WriteLatestValueOnly", Me.m_WriteLatestValueOnly)
        AddNV(PropertyNames, PropertyValues, "ReadAfterWrite", Me.m_ReadAfterWrite)
        AddNV(PropertyNames, PropertyValues, "SingleWrite", Me.m_SingleWrite)
        ' The three filter settings are sent as stored, ahead of the selected-tags flag and its
        ' tag list.
        AddNV(PropertyNames, PropertyValues, "Publish_SpB_Group_ID_Filter", Me.m_Publish_SpB_Group_ID_Filter)
        AddNV(PropertyNames, PropertyValues, "Publish_SpB_Edge_Node_ID_Filter", Me.m_Publish_SpB_Edge_Node_ID_Filter)
        AddNV(PropertyNames, PropertyValues, "Publish_SpB_Device_ID_Filter", Me.m_Publish_SpB_Device_ID_Filter)
        AddNV(PropertyNames, PropertyValues, "Publish_Selected_Tags", Me.m_Publish_Selected_Tags)
        PropertyNames.Add("Tags_To_Publish")
        ' The array starts empty, so a Nothing tag list is sent as a zero-length array, not as
        ' Nothing.
        Dim tagQueryArray(-1) As String
        If Me.m_Tags_To_Publish IsNot Nothing Then
            ' Tags are flattened into name/alias pairs: element 2i is the tag name and element
            ' 2i+1 its alias. Three tags give six elements, and the client has to read them in
            ' pairs.
            ReDim tagQueryArray(0 To (Me.m_Tags_To_Publish.GetLength(0) * 2) - 1)
            ' The loop runs once per tag. An empty but non-Nothing array makes ReDim give bounds 0
            ' to -1, a zero-length array, and the loop body does not run.
            For index As Integer = 0 To Me.m_Tags_To_Publish.GetLength(0) - 1
                ' For tags T1 with alias A1 and T2 with alias A2, the array becomes T1, A1, T2,
                ' A2. An alias that is Nothing stays Nothing in its slot.
                tagQueryArray(index * 2) = Me.m_Tags_To_Publish(index).TagName
                tagQueryArray(index * 2 + 1) = Me.m_Tags_To_Publish(index).AliasName
            Next
        End If
        ' This Add is outside the If, so Tags_To_Publish gets exactly one value whether or not
        ' tags exist, and its type is String() in both cases.
        PropertyValues.Add(tagQueryArray)
        ' The payload naming and timestamp options are plain pairs that go to every version.
        AddNV(PropertyNames, PropertyValues, "Publish_Payload_Name", Me.m_Publish_Payload_Name)
        AddNV(PropertyNames, PropertyValues, "Publish_Include_Payload_Timestamp", Me.m_Publish_Include_Payload_Timestamp)
        AddNV(PropertyNames, PropertyValues, "Publish_Include_Payload_Timestamp_In_Each_Value", Me.m_Publish_Include_Payload_Timestamp_In_Each_Value)
        AddNV(PropertyNames, PropertyValues, "Publish_Payload_Timestamp_Id", Me.m_Publish_Payload_Timestamp_Id)
        PropertyNames.Add("Publish_Payload_Timestamp_Type")
        If Version >= 2 Then
            ' On the version 2 path the enum is boxed in its stored type, so the final loop
            ' reports that type rather than a ClassOASProperties type.
            PropertyValues.Add(Me.m_Publish_Payload_Timestamp_Type)
        Else
            PropertyValues.Add(Me.m_Publish_Payload_Timestamp_Type.ToString)
        End If
        AddNV(PropertyNames, PropertyValues, "Publish_Payload_Timestamp_Format", Me.m_Publish_Payload_Timestamp_Format)
        ' The id and name settings for the payload, values, tag, quality and timestamp keys follow
        ' as independent pairs.
        AddNV(PropertyNames, PropertyValues, "Publish_Include_Payload_Id", Me.m_Publish_Include_Payload_Id)
        AddNV(PropertyNames, PropertyValues, "Publish_Payload_Id_Name", Me.m_Publish_Payload_Id_Name)
        AddNV(PropertyNames, PropertyValues, "Publish_Payload_Id", Me.m_Publish_Payload_Id)
        AddNV(PropertyNames, PropertyValues, "Publish_Values_Id", Me.m_Publish_Values_Id)
        AddNV(PropertyNames, PropertyValues, "Publish_Tag_Id", Me.m_Publish_Tag_Id)
        AddNV(PropertyNames, PropertyValues, "Publish_Value_Id", Me.m_Publish_Value_Id)
        AddNV(PropertyNames, PropertyValues, "Publish_Include_Quality", Me.m_Publish_Include_Quality)
        AddNV(PropertyNames, PropertyValues, "Publish_Quality_Id", Me.m_Publish_Quality_Id)
        AddNV(PropertyNames, PropertyValues, "Publish_Include_Timestamp", Me.m_Publish_Include_Timestamp)
        AddNV(PropertyNames, PropertyValues, "Publish_Timestamp_Id", Me.m_Publish_Timestamp_Id)
        PropertyNames.Add("Publish_Timestamp_Type")
        If Version >= 2 Then
            PropertyValues.Add(Me.m_Publish_Timestamp_Type)
        Else
            PropertyValues.Add(Me.m_Publish_Timestamp_Type.ToString)
        End If
        AddNV(PropertyNames, PropertyValues, "Publish_Timestamp_Format", Me.m_Publish_Timestamp_Format)
        ' The interval, startup and latest-value options go out as stored, and no unit conversion
        ' is applied to Publish_Interval here.
        AddNV(PropertyNames, PropertyValues, "Publish_Interval", Me.m_Publish_Interval)
        AddNV(PropertyNames, PropertyValues, "Publish_On_Startup", Me.m_Publish_On_Startup)
        AddNV(PropertyNames, PropertyValues, "Publish_Latest_Value_Only", Me.m_Publish_Latest_Value_Only)
        AddNV(PropertyNames, PropertyValues, "Publish_Boolean_As_Number", Me.m_Publish_Boolean_As_Number)
        ' The bad-value override type, hold time and replacement value are three separate pairs,
        ' each sent as stored.
        AddNV(PropertyNames, PropertyValues, "Override_Value_When_Bad_Type", Me.m_Override_Value_When_Bad_Type)
        AddNV(PropertyNames, PropertyValues, "Override_Value_Hold_Time", Me.m_Override_Value_Hold_Time)
        AddNV(PropertyNames, PropertyValues, "Value_When_Bad", Me.m_Value_When_Bad)
        AddNV(PropertyNames, PropertyValues, "Publish_All_Tags_As_One_Topic", Me.m_Publish_All_Tags_As_One_Topic)
        AddNV(PropertyNames, PropertyValues, "Publish_Topic_ID", Me.m_Publish_Topic_ID)
        AddNV(PropertyNames, PropertyValues, "Publish_Include_Topic_Id", Me.m_Publish_Include_Topic_Id)

        ' The include-all options and the period time are sent unchanged, between the topic
        ' settings and Publish_Type.
        AddNV(PropertyNames, PropertyValues, "Include_All_Tags_Each_Publish", Me.m_Include_All_Tags_Each_Publish)
        AddNV(PropertyNames, PropertyValues, "Include_Tags_For_Period", Me.m_Include_Tags_For_Period)
        AddNV(PropertyNames, PropertyValues, "Include_Tags_Time", Me.m_Include_Tags_Time)

        PropertyNames.Add("Publish_Type")
        If Version >= 2 Then
            PropertyValues.Add(Me.m_Publish_Type)
        Else
            PropertyValues.Add(Me.m_Publish_Type.ToString)
        End If
        ' The trigger tag sits between Publish_Type and the digital trigger type, so all three
        ' trigger values stay next to each other in the output.
        AddNV(PropertyNames, PropertyValues, "Publish_Trigger_Tag", Me.m_Publish_Trigger_Tag)
        PropertyNames.Add("Publish_Digital_Trigger_Type")
        If Version >= 2 Then
            PropertyValues.Add(Me.m_Publish_Digital_Trigger_Type)
        Else
            PropertyValues.Add(Me.m_Publish_Digital_Trigger_Type.ToString)
        End If
        PropertyNames.Add("Publish_Time_of_Day")
        ' The stored time of day is added to tick zero, so the client gets a Date whose date
        ' part is the minimum and whose time part is the setting.
        Dim timeOfDay As New Date(0)
        ' Adding a TimeSpan to a Date moves the tick-zero Date forward. A setting of 8 hours 30
        ' minutes gives 08:30 on the first day, and a span of 25 hours rolls over to 01:00 on the
        ' second day, because nothing here limits the span to one day.
        timeOfDay += Me.m_Publish_Time_of_Day
        ' Unlike the enum settings, this value is a Date for every version; the old path does not
        ' turn it into text.
        PropertyValues.Add(timeOfDay)
        ' The store-and-forward and failover switches, then the failover serial port settings,
        ' follow as plain pairs.
        AddNV(PropertyNames, PropertyValues, "EnableStoreAndForward", Me.m_EnableStoreAndForward)
        AddNV(PropertyNames, PropertyValues, "EnableFailover", Me.m_EnableFailover)
        AddNV(PropertyNames, PropertyValues, "Failover_SerialPortNumber", Me.m_Failover_SerialPortNumber)
        AddNV(PropertyNames, PropertyValues, "Failover_SerialPortName", Me.m_Failover_SerialPortName)
        PropertyNames.Add("Failover_BaudRate")
        If Version >= 2 Then
            Dim baudRate As ClassOASProperties.BaudRateTypes
            ' This case list duplicates the primary baud rate mapping line for line. A member
            ' added to one mapping has to be added to the other for the two to agree.
            Select Case Me.m_Failover_BaudRate
                Case BaudRateTypes.BaudRate_110
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_110
                Case BaudRateTypes.BaudRate_115200
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_115200
                Case BaudRateTypes.BaudRate_1200
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_1200
                Case BaudRateTypes.BaudRate_128000
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_128000
                Case BaudRateTypes.BaudRate_14400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_14400
                Case BaudRateTypes.BaudRate_153600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_153600
                Case BaudRateTypes.BaudRate_19200
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_19200
                Case BaudRateTypes.BaudRate_230400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_230400
                Case BaudRateTypes.BaudRate_2400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_2400
                Case BaudRateTypes.BaudRate_256000
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_256000
                Case BaudRateTypes.BaudRate_28800
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_28800
                Case BaudRateTypes.BaudRate_300
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_300
                Case BaudRateTypes.BaudRate_38400
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_38400
                Case BaudRateTypes.BaudRate_460800
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_460800
                Case BaudRateTypes.BaudRate_4800
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_4800
                Case BaudRateTypes.BaudRate_56000
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_56000
                Case BaudRateTypes.BaudRate_57600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_57600
                Case BaudRateTypes.BaudRate_600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_600
                Case BaudRateTypes.BaudRate_921600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_921600
                Case BaudRateTypes.BaudRate_9600
                    baudRate = ClassOASProperties.BaudRateTypes.Baud_x_Rate_x_9600
            End Select
            PropertyValues.Add(baudRate)
        Else
            ' The failover serial settings use the same version mapping as the primary ones.
            ' Older clients again get the baud rate name with underscores replaced by spaces.
            PropertyValues.Add(Me.m_Failover_BaudRate.ToString.Replace("_", " "))
        End If
        ' The failover properties come out in the order BaudRate, Parity, DataBits, StopBits,
        ' while the primary ones come out as BaudRate, DataBits, Parity, StopBits. A client that
        ' reads by position cannot assume the same order for both.
        PropertyNames.Add("Failover_Parity")
        If Version >= 2 Then
            Dim parity As ClassOASProperties.ParityTypes
            Select Case Me.m_Failover_Parity
                Case ParityTypes.Even
                    parity = ClassOASProperties.ParityTypes.Even
                Case ParityTypes.Mark
                    parity = ClassOASProperties.ParityTypes.Mark
                Case ParityTypes.None
                    parity = ClassOASProperties.ParityTypes.None
                Case ParityTypes.Odd
                    parity = ClassOASProperties.ParityTypes.Odd
                Case ParityTypes.Space
                    parity = ClassOASProperties.ParityTypes.Space
            End Select
            PropertyValues.Add(parity)
        Else
            PropertyValues.Add(Me.m_Failover_Parity.ToString)
        End If
        PropertyNames.Add("Failover_DataBits")
        If Version >= 2 Then
            Dim dataBits As ClassOASProperties.DataBitsTypes
            Select Case Me.m_Failover_DataBits
                Case DataBitsTypes.DataBits_7
                    dataBits = ClassOASProperties.DataBitsTypes.Data_x_Bits_x_7
                Case DataBitsTypes.DataBits_8
                    dataBits = ClassOASProperties.DataBitsTypes.Data_x_Bits_x_8
            End Select
            PropertyValues.Add(dataBits)
        Else
            ' On the old path the failover data bits go out as member name text with underscores,
            ' the same as the primary DataBits.
            PropertyValues.Add(Me.m_Failover_DataBits.ToString)
        End If
        PropertyNames.Add("Failover_StopBits")
        If Version >= 2 Then
            Dim stopBits As ClassOASProperties.StopBitsTypes
            Select Case Me.m_Failover_StopBits
                Case StopBitsTypes.None
                    stopBits = ClassOASProperties.StopBitsTypes.None
                Case StopBitsTypes.One
                    stopBits = ClassOASProperties.StopBitsTypes.One
                Case StopBitsTypes.OnePointFive
                    ' As on the primary path, OnePointFive is the one stop-bits member that is
                    ' renamed, to One_x_Point_x_Five.
                    stopBits = ClassOASProperties.StopBitsTypes.One_x_Point_x_Five
                Case StopBitsTypes.Two
                    stopBits = ClassOASProperties.StopBitsTypes.Two
            End Select
            PropertyValues.Add(stopBits)
        Else
            PropertyValues.Add(Me.m_Failover_StopBits.ToString)
        End If
        ' The failover connection, port, rack, credential and certificate pairs that follow mirror
        ' primary settings by name but are read from their own Failover_ fields.
        AddNV(PropertyNames, PropertyValues, "Failover_RTSEnable", Me.m_Failover_RTSEnable)
        AddNV(PropertyNames, PropertyValues, "Failover_IPAddress", Me.m_Failover_IPAddress)
        AddNV(PropertyNames, PropertyValues, "Failover_AWSBrokerPort", Me.m_Failover_AWSBrokerPort)
        AddNV(PropertyNames, PropertyValues, "Failover_TCPPortNumber", Me.m_Failover_TCPPortNumber)
        AddNV(PropertyNames, PropertyValues, "Failover_MQTTPort", Me.m_Failover_MQTTPort)
        AddNV(PropertyNames, PropertyValues, "Failover_AB_CSP_TCPPortNumber", Me.m_Failover_AB_CSP_TCPPortNumber)
        AddNV(PropertyNames, PropertyValues, "Failover_AB_EIP_TCPPortNumber", Me.m_Failover_AB_EIP_TCPPortNumber)
        AddNV(PropertyNames, PropertyValues, "Failover_Backplane", Me.m_Failover_Backplane)
        AddNV(PropertyNames, PropertyValues, "Failover_Slot", Me.m_Failover_Slot)
        AddNV(PropertyNames, PropertyValues, "Failover_SiemensRack", Me.m_Failover_SiemensRack)
        AddNV(PropertyNames, PropertyValues, "Failover_SiemensSlot", Me.m_Failover_SiemensSlot)
        AddNV(PropertyNames, PropertyValues, "Failover_UserName", Me.m_Failover_UserName)
        AddNV(PropertyNames, PropertyValues, "Failover_Password", Me.m_Failover_Password)
        AddNV(PropertyNames, PropertyValues, "Failover_CertificateFilePath", Me.m_Failover_CertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "Failover_PrivateKeyFilePath", Me.m_Failover_PrivateKeyFilePath)
        ' The failover endpoint, identity and schema settings repeat the primary names with a
        ' Failover_ prefix, in the same order as the primary run.
        AddNV(PropertyNames, PropertyValues, "Failover_AzureEventHubHost", Me.m_Failover_AzureEventHubHost)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureTenantId", Me.m_Failover_AzureTenantId)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureClientId", Me.m_Failover_AzureClientId)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureClientSecret", Me.m_Failover_AzureClientSecret)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureSchemaGroup", Me.m_Failover_AzureSchemaGroup)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureSchemaGUID", Me.m_Failover_AzureSchemaGUID)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureIoTDeviceID", Me.m_Failover_AzureIoTDeviceID)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureIoTConnectionString", Me.m_Failover_AzureIoTConnectionString)
        AddNV(PropertyNames, PropertyValues, "Failover_AzureIoTHubURL", Me.m_Failover_AzureIoTHubURL)
        AddNV(PropertyNames, PropertyValues, "Failover_AzurePartitionKey", Me.m_Failover_AzurePartitionKey)
        PropertyNames.Add("Failover_AzureIoTTransport")
        If Version >= 2 Then
            Dim transport As ClassOASProperties.AzureIoTTransportTypes
            ' An unmatched failover transport is sent as the zero value of
            ' AzureIoTTransportTypes, just as for the primary transport.
            Select Case Me.m_Failover_AzureIoTTransport
                Case AzureIoTTransportTypes.AMQP
                    transport = ClassOASProperties.AzureIoTTransportTypes.AMQP
                Case AzureIoTTransportTypes.AMQPWebSocketsOnly
                    transport = ClassOASProperties.AzureIoTTransportTypes.AMQP_x_Web_x_Sockets_x_Only
            End Select
            PropertyValues.Add(transport)
        Else
            PropertyValues.Add(Me.m_Failover_AzureIoTTransport.ToString)
        End If
        ' The failover endpoint and OPCUA settings are sent as stored. Fewer OPCUA settings have
        ' failover fields than primary ones, so the two runs differ in length.
        AddNV(PropertyNames, PropertyValues, "Failover_IoTEndPoint", Me.m_Failover_IoTEndPoint)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAServer", Me.m_Failover_OPCUAServer)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAEndPoint", Me.m_Failover_OPCUAEndPoint)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAAuthenticationType", Me.m_Failover_OPCUAAuthenticationType)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAUsername", Me.m_Failover_OPCUAUsername)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAPassword", Me.m_Failover_OPCUAPassword)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAPFXCertificateFilePath", Me.m_Failover_OPCUAPFXCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAPFXCertificatePassword", Me.m_Failover_OPCUAPFXCertificatePassword)
        AddNV(PropertyNames, PropertyValues, "Failover_OPCUAUseSecurity", Me.m_Failover_OPCUAUseSecurity)
        AddNV(PropertyNames, PropertyValues, "Failover_MTConnect_LiveDataUrl", Me.m_Failover_MTConnect_LiveDataUrl)
        ' Interval and the namespace index go to every version unchanged.
        AddNV(PropertyNames, PropertyValues, "Interval", Me.m_Interval)
        AddNV(PropertyNames, PropertyValues, "OPCUADefaultNamespaceIndex", Me.m_OPCUADefaultNamespaceIndex)
        ' The certificate creation flags and PFX paths come as primary and Failover_ pairs; the
        ' PFX passwords are added further down.
        AddNV(PropertyNames, PropertyValues, "CreateCertificate", Me.m_CreateCertificate)
        AddNV(PropertyNames, PropertyValues, "PFXCertificateFilePath", Me.m_PFXCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "Failover_CreateCertificate", Me.m_Failover_CreateCertificate)
        AddNV(PropertyNames, PropertyValues, "Failover_PFXCertificateFilePath", Me.m_Failover_PFXCertificateFilePath)

        ' Host and Failover_Host are sent as stored, next to each other.
        AddNV(PropertyNames, PropertyValues, "Host", Me.m_Host)
        AddNV(PropertyNames, PropertyValues, "Failover_Host", Me.m_Failover_Host)

        ' The SpB mode, host, subscription, version and reorder settings are independent pairs
        ' sent unchanged.
        AddNV(PropertyNames, PropertyValues, "SpBSCADAHostMode", Me.m_SpBSCADAHostMode)
        AddNV(PropertyNames, PropertyValues, "SpBMode", Me.m_SpBMode)
        AddNV(PropertyNames, PropertyValues, "SpBSCADAHostID", Me.m_SpBSCADAHostID)
        AddNV(PropertyNames, PropertyValues, "SpBSubscribe", Me.m_SpBSubscribe)
        AddNV(PropertyNames, PropertyValues, "SpBVersion", Me.m_SpBVersion)
        AddNV(PropertyNames, PropertyValues, "SpBReorderTimeout", Me.m_SpBReorderTimeout)
        AddNV(PropertyNames, PropertyValues, "AddTagsAutomatically", Me.m_AddTagsAutomatically)

        ' The four filter and exclusion settings are sent as stored, and any list format inside
        ' them is left for the client to read.
        AddNV(PropertyNames, PropertyValues, "SpBFilterGroups", Me.m_SpBFilterGroups)
        AddNV(PropertyNames, PropertyValues, "SpBFilterEdgeNodes", Me.m_SpBFilterEdgeNodes)
        AddNV(PropertyNames, PropertyValues, "SpBFilterDevices", Me.m_SpBFilterDevices)
        AddNV(PropertyNames, PropertyValues, "SpBExcludeMetrics", Me.m_SpBExcludeMetrics)

        AddNV(PropertyNames, PropertyValues, "PFXCertificatePassword", Me.m_PFXCertificatePassword)
        AddNV(PropertyNames, PropertyValues, "Failover_PFXCertificatePassword", Me.m_Failover_PFXCertificatePassword)

        ' The database settings that follow include a separate port field for each database
        ' provider, and every one is sent regardless of which provider DBProvider selects.
        AddNV(PropertyNames, PropertyValues, "DBProvider", Me.m_DBProvider)
        AddNV(PropertyNames, PropertyValues, "DBServerName", Me.m_DBServerName)
        ' Each UseTagValueFor setting is followed directly by the Tag it names, for both the
        ' server name and the database name.
        AddNV(PropertyNames, PropertyValues, "UseTagValueForDBServerName", Me.m_UseTagValueForDBServerName)
        AddNV(PropertyNames, PropertyValues, "TagForDBServerName", Me.m_TagForDBServerName)
        AddNV(PropertyNames, PropertyValues, "DBEnableSSL", Me.m_DBEnableSSL)
        AddNV(PropertyNames, PropertyValues, "DBSSLCertificate", Me.m_DBSSLCertificate)
        AddNV(PropertyNames, PropertyValues, "DBSSLKey", Me.m_DBSSLKey)
        AddNV(PropertyNames, PropertyValues, "MySQLSSLMode", Me.m_MySQLSSLMode)
        AddNV(PropertyNames, PropertyValues, "CassandraPort", Me.m_CassandraPort)
        AddNV(PropertyNames, PropertyValues, "PostgreSQLPort", Me.m_PostgreSQLPort)
        AddNV(PropertyNames, PropertyValues, "SQLServerPort", Me.m_SQLServerPort)
        AddNV(PropertyNames, PropertyValues, "OraclePort", Me.m_OraclePort)
        AddNV(PropertyNames, PropertyValues, "mySQLPort", Me.m_mySQLPort)
        AddNV(PropertyNames, PropertyValues, "MariaDBPort", Me.m_MariaDBPort)
        AddNV(PropertyNames, PropertyValues, "MongoDBPort", Me.m_MongoDBPort)
        AddNV(PropertyNames, PropertyValues, "InfluxDBPort", Me.m_InfluxDBPort)
        AddNV(PropertyNames, PropertyValues, "InfluxDBVersion", Me.m_InfluxDBVersion)
        AddNV(PropertyNames, PropertyValues, "InfluxDBUrl", Me.m_InfluxDBUrl)
        AddNV(PropertyNames, PropertyValues, "InfluxDBBucket", Me.m_InfluxDBBucket)
        AddNV(PropertyNames, PropertyValues, "InfluxDBOrg", Me.m_InfluxDBOrg)
        AddNV(PropertyNames, PropertyValues, "InfluxDBToken", Me.m_InfluxDBToken)
        AddNV(PropertyNames, PropertyValues, "Url", Me.m_Url)
        AddNV(PropertyNames, PropertyValues, "SecretKey", Me.m_SecretKey)
        AddNV(PropertyNames, PropertyValues, "AmazonRegion", Me.m_AmazonRegion)
        AddNV(PropertyNames, PropertyValues, "Cluster", Me.m_Cluster)
        AddNV(PropertyNames, PropertyValues, "AccessKey", Me.m_AccessKey)
        AddNV(PropertyNames, PropertyValues, "RedshiftPort", Me.m_RedshiftPort)
        AddNV(PropertyNames, PropertyValues, "OracleUseTNSNamesFile", Me.m_OracleUseTNSNamesFile)
        AddNV(PropertyNames, PropertyValues, "OracleTNSNamesFolder", Me.m_OracleTNSNamesFolder)
        AddNV(PropertyNames, PropertyValues, "DatabaseName", Me.m_DatabaseName)
        AddNV(PropertyNames, PropertyValues, "UseTagValueForDatabaseName", Me.m_UseTagValueForDatabaseName)
        AddNV(PropertyNames, PropertyValues, "TagForDatabaseName", Me.m_TagForDatabaseName)
        AddNV(PropertyNames, PropertyValues, "UseWinNTAuthentication", Me.m_UseWinNTAuthentication)
        AddNV(PropertyNames, PropertyValues, "DBUserName", Me.m_DBUserName)
        AddNV(PropertyNames, PropertyValues, "DBPassword", Me.m_DBPassword)
        AddNV(PropertyNames, PropertyValues, "TrustServerCertificate", Me.m_TrustServerCertificate)
        ' The connect, reconnect and command timeouts are sent as stored values, with no unit
        ' conversion.
        AddNV(PropertyNames, PropertyValues, "DBConnectTimeout", Me.m_DBConnectTimeout)
        AddNV(PropertyNames, PropertyValues, "DBReconnectTime", Me.m_DBReconnectTime)
        AddNV(PropertyNames, PropertyValues, "DBTimeout", Me.m_DBTimeout)
        AddNV(PropertyNames, PropertyValues, "DisableWritingNullValues", Me.m_DisableWritingNullValues)
        AddNV(PropertyNames, PropertyValues, "AllowWrites", Me.m_AllowWrites)
        AddNV(PropertyNames, PropertyValues, "RetainMessages", Me.m_RetainMessages)
        ' The server certificate path, PFX path and password come as a primary triple and then a
        ' Failover_ triple, before the last two flags.
        AddNV(PropertyNames, PropertyValues, "ServerCertificateFilePath", Me.m_ServerCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "ServerPFXCertificateFilePath", Me.m_ServerPFXCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "ServerPFXCertificatePassword", Me.m_ServerPFXCertificatePassword)
        AddNV(PropertyNames, PropertyValues, "Failover_ServerCertificateFilePath", Me.m_Failover_ServerCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "Failover_ServerPFXCertificateFilePath", Me.m_Failover_ServerPFXCertificateFilePath)
        AddNV(PropertyNames, PropertyValues, "Failover_ServerPFXCertificatePassword", Me.m_Failover_ServerPFXCertificatePassword)
        AddNV(PropertyNames, PropertyValues, "OfflineOnError", Me.m_OfflineOnError)
        ' LastInFirstOut is the last pair, so anything appended after it would follow it in the
        ' output.
        AddNV(PropertyNames, PropertyValues, "LastInFirstOut", Me.m_LastInFirstOut)
        ' Every pair added above is sent as its stored value, including passwords, keys,
        ' tokens and connection strings.
        Dim retProperties As New List(Of BrateRa.ClassProperty)

        ' One ClassOASProperties instance both builds the delayed enum properties and converts the
        ' finished list, so all of that work goes through the same object.
        Dim OASProp1 As New ClassOASProperties()
        ' The output list follows the order of the names above. Adding a property anywhere
        ' above changes the position of every one after it.
        For index As Integer = 0 To PropertyNames.Count - 1
            ' Each pair gets a new ClassProperty. The name is set first because the branch below
            ' tests it to choose the kind of property.
            Dim newProp As BrateRa.ClassProperty = New BrateRa.ClassProperty()
            ' PropertyNames holds Objects, so the name is converted to String on assignment. Every
            ' name added in this method is a string literal or the built plug-in name.
            newProp.PropName = PropertyNames(index)
            ' Driver and AmazonRegion are sent as delayed enum properties carrying their
            ' option lists, so the tool can offer a choice. The value must still be one of
            ' those options for the tool to show it as selected.
            If newProp.PropName = "Driver" Then
                ' The option list is requested with the fixed argument 2 whatever Version was
                ' passed in, while the value was mapped to display names only for Version 2 or
                ' later.
                Dim OptionsList() As String = OASDrivers.localGetDriverInterfaceTypesProcess(2)
                ' CreateDelayedEnumProp returns a new object that replaces newProp, so the
                ' PropName set above is discarded and the name is passed in again.
                newProp = OASProp1.CreateDelayedEnumProp(newProp.PropName, OptionsList, PropertyValues(index))
            ElseIf newProp.PropName = "AmazonRegion" Then
                ' The region options are fetched on every call, so the list always matches
                ' what localGetAmazonRegions returns at that moment.
                Dim OptionsList() As String = OASDataLog.localGetAmazonRegions()
                newProp = OASProp1.CreateDelayedEnumProp(newProp.PropName, OptionsList, PropertyValues(index))
            Else
                ' Other properties take their type from the runtime value. A Nothing value
                ' leaves PropType unset, because there is no value whose type could be read.
                newProp.PropValue = PropertyValues(index)
                If PropertyValues(index) IsNot Nothing Then
                    ' GetType gives the exact runtime type, so a boxed enum reports its enum type
                    ' and a String array reports String().
                    newProp.PropType = PropertyValues(index).GetType
                End If
            End If
            retProperties.Add(newProp)
        Next

        ' The output shape, both the property conversion version and protobuf versus plain, is
        ' chosen here. The Version argument above affects only which names are present and how
        ' their values are typed.
        Return OASProp1.ConvertPropertiesToArray(retProperties, ConvertPropertiesVersion, UseProtobuf)
    End Function

    ''' <summary>
    ''' The interface member forwards to the Friend function, so callers inside the assembly and
    ''' callers through IDriverInterface get the same list.
    ''' </summary>
    Private Function IDriverInterface_GetPropertyNamesAndValues(ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object Implements IDriverInterface.GetPropertyNamesAndValues
        ' Passes all three arguments through unchanged and returns the function's result as is.
        Return GetPropertyNamesAndValues(Version, ConvertPropertiesVersion, UseProtobuf)
    End Function

End Class
