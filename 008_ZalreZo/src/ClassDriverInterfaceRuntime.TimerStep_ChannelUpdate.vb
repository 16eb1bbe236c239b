' Runs one timer step for a driver interface, driven by change flags kept on the class. A
' connection change builds a positional Object settings array for the selected driver type and
' hands it either to that type's channel object or to a shared dictionary keyed by interface name,
' while tearing down the other types. Later steps rebuild the publish tag list, turn queued
' Sparkplug B writes into tag writes, and diff host tags into birth and death topics. They then
' send death messages with per-node sequence numbers and move queued value changes into publish
' queues with bad-quality overrides applied. Flags raised late in a call are handled on the next
' call.
Imports Google.Protobuf

Partial Public Class ClassDriverInterfaceRuntime
    ''' <summary>
    ''' The state argument carries the clock values used below (CurrentTime and
    ''' CurrentTimeForUpdates), the StepNumber progress marker, and BirthTopicsToSend. This method
    ''' fills BirthTopicsToSend with Sparkplug B birth topics but does not send them. Each numbered
    ''' stage writes StepNumber before doing its work, so after an exception the value shows the
    ''' last stage that was entered.
    ''' </summary>
    Private Sub TimerStep_ChannelUpdate(ByVal state As DriverRuntimeState)

        ' oBIX channel work runs on every call, whatever the state of the change flags tested
        ' below.
        If m_Driver = DriverTypes.oBIX Then
            ChannelStep_oBIX()
        End If

        ' For the Kafka driver type, a change reported by KafkaDefaultSchemaChanged counts as a
        ' connection property change. The full Update array below is then rebuilt and resent, with
        ' the current schema text and error in slots 71 and 72.
        If m_Driver = DriverTypes.Kafka AndAlso KafkaDefaultSchemaChanged() Then
            m_OneOfTheConnectionPropertiesHasChanged = True
        End If

        ' The flag is cleared at the start of this block, so each change is handled once. A new
        ' change raised later in this same call, such as by the Snowflake tag count check further
        ' down, is handled on the next call. Every driver-type block below tests both m_Driver and
        ' m_EnableToUse. Switching the type or disabling the interface therefore tears down the
        ' previous type's channel in the same pass.
        If m_OneOfTheConnectionPropertiesHasChanged Then
            state.StepNumber = 14
            If m_Driver = DriverTypes.SparkplugB Then
                'Set to stop all messages until the new properites are read in
                SendSpBDeathMessages(False, False)
            End If

            m_OneOfTheConnectionPropertiesHasChanged = False
            ' A connection change always forces the publish tag list to be rebuilt too. That
            ' rebuild runs later in this same call when the interface is enabled.
            m_OneOfPublishPropertiesHasChanged = True
            ' Only an enabled UDI interface goes through the three calls to OASUDI: register the
            ' raw-value delegate, send DriverConfig, then Connect. Every other driver type, and a
            ' disabled UDI interface, calls Disconnect instead.
            If (m_Driver = DriverTypes.UDI) And m_EnableToUse Then
                state.StepNumber = 15
                ' The UpdateUDIValues delegate is set again on every connection change, before the
                ' configuration is sent and Connect is issued.
                OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "SetUpdateDelegate", New ModuleCommon_Utils.DelegateUDIDriverRawValuesUpdate(AddressOf UpdateUDIValues), False)
                state.StepNumber = 16
                Try
                    'Send update message to the server
                    Dim SyncLockObject As Object = m_SyncLockForUDIDriverProperties
                    ' The configuration object is sent while holding
                    ' m_SyncLockForUDIDriverProperties, so it is not read while another holder of
                    ' that lock is changing it. Any exception from the send is swallowed, and
                    ' Connect is still issued afterwards.
                    SyncLock SyncLockObject
                        OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "DriverConfig", m_UDIDriverProperties, False)
                    End SyncLock
                Catch
                End Try
                state.StepNumber = 17
                OASUDI.SetUDIHolderValue(m_UDIType, m_UDIMachineName, "Connect", Nothing, False)
            Else
                Disconnect()
            End If
            ' Both reconnect timestamps are set a hundred years before now, so any interval
            ' measured from them is very large. The failover state is reset to FirstConnect at the
            ' same time.
            m_LastReconnectTime = DateTime.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

            ' m_NeedsUpdateTags is raised for these three types even when the interface is
            ' disabled. The next block also raises it whenever it has to construct a new channel.
            If m_Driver = DriverTypes.ABLogix Or m_Driver = DriverTypes.ABClassic Or m_Driver = DriverTypes.Siemens Then
                m_NeedsUpdateTags = True
            End If
            If ((m_Driver = DriverTypes.ABLogix) Or (m_Driver = DriverTypes.ABClassic) Or (m_Driver = DriverTypes.Siemens)) And m_EnableToUse Then
                state.StepNumber = 18
                ' VB array bounds are inclusive, so DriverInfo(32) has 33 slots, 0 through 32.
                ' Slot 0 is the command word and slot 1 the interface name. The remaining
                ' positions form a fixed layout read by the receiving UpdateDriverInterfaceInfo,
                ' so inserting or reordering a field shifts every later slot. The ABSmart block
                ' below repeats this exact layout.
                Dim DriverInfo(32) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_Driver
                DriverInfo(3) = m_IPAddress
                DriverInfo(4) = m_ABLogixProcessorType
                DriverInfo(5) = m_ABClassicProcessorType
                DriverInfo(6) = m_Backplane
                DriverInfo(7) = m_Slot
                DriverInfo(8) = m_Simulate
                DriverInfo(9) = m_Gateway
                DriverInfo(10) = m_ABDriver
                DriverInfo(11) = m_TransactionTimeout
                DriverInfo(12) = m_ConnectionTimeout
                DriverInfo(13) = m_AB_CSP_TCPPortNumber
                DriverInfo(14) = m_AB_EIP_TCPPortNumber
                DriverInfo(15) = m_SiemensProcessorType
                DriverInfo(16) = m_SiemensRack
                DriverInfo(17) = m_SiemensSlot
                DriverInfo(18) = m_ChannelsPerDriverInterface
                DriverInfo(19) = m_SiemensLinkType
                DriverInfo(20) = m_EnableFailover
                DriverInfo(21) = m_Failover_IPAddress
                DriverInfo(22) = m_Failover_Backplane
                DriverInfo(23) = m_Failover_Slot
                DriverInfo(24) = m_Failover_AB_CSP_TCPPortNumber
                DriverInfo(25) = m_Failover_AB_EIP_TCPPortNumber
                DriverInfo(26) = m_Failover_SiemensRack
                DriverInfo(27) = m_Failover_SiemensSlot
                DriverInfo(28) = m_CheckToReturnToOnlineRate
                DriverInfo(29) = m_WriteLatestValueOnly
                DriverInfo(30) = m_ReadAfterWrite
                DriverInfo(31) = m_SingleWrite
                DriverInfo(32) = m_OfflineOnError

                ' A channel is created only the first time, or after the else branch below has
                ' released it. Later property changes reuse the existing channel and only resend
                ' the Update array. A freshly built channel has no tags, so m_NeedsUpdateTags is
                ' set again.
                If m_AutomatedSolutionsChannel Is Nothing Then
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogCustomString("Driver-" & m_Name, "Constructing new driver channel from property change.")
                    End If
                    m_AutomatedSolutionsChannel = New ClassAutomatedSolutionsChannel(m_Name, Nothing)
                    'Set TagList as needing updated
                    m_NeedsUpdateTags = True
                End If
                m_AutomatedSolutionsChannel.UpdateDriverInterfaceInfo(DriverInfo)
            Else

                state.StepNumber = 19
                ' Runs whenever the driver is not one of these three types or the interface is
                ' disabled. The channel is shut down and the reference dropped, so enabling it
                ' again later builds a new channel in the branch above.
                If m_AutomatedSolutionsChannel IsNot Nothing Then
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogCustomString("Driver-" & m_Name, "Shutting down due to Driver type set to " & m_Driver.ToString())
                    End If
                    m_AutomatedSolutionsChannel.Shutdown(False)
                    m_AutomatedSolutionsChannel = Nothing
                End If
            End If

            ' ABSmart has its own channel class but receives the same 33-slot layout as the AB and
            ' Siemens types above, Siemens and failover fields included. It records the same step
            ' numbers, 18 and 19.
            If ((m_Driver = DriverTypes.ABSmart)) And m_EnableToUse Then
                state.StepNumber = 18
                Dim DriverInfo(32) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_Driver
                DriverInfo(3) = m_IPAddress
                DriverInfo(4) = m_ABLogixProcessorType
                DriverInfo(5) = m_ABClassicProcessorType
                DriverInfo(6) = m_Backplane
                DriverInfo(7) = m_Slot
                DriverInfo(8) = m_Simulate
                DriverInfo(9) = m_Gateway
                DriverInfo(10) = m_ABDriver
                DriverInfo(11) = m_TransactionTimeout
                DriverInfo(12) = m_ConnectionTimeout
                DriverInfo(13) = m_AB_CSP_TCPPortNumber
                DriverInfo(14) = m_AB_EIP_TCPPortNumber
                DriverInfo(15) = m_SiemensProcessorType
                DriverInfo(16) = m_SiemensRack
                DriverInfo(17) = m_SiemensSlot
                DriverInfo(18) = m_ChannelsPerDriverInterface
                DriverInfo(19) = m_SiemensLinkType
                DriverInfo(20) = m_EnableFailover
                DriverInfo(21) = m_Failover_IPAddress
                DriverInfo(22) = m_Failover_Backplane
                DriverInfo(23) = m_Failover_Slot
                DriverInfo(24) = m_Failover_AB_CSP_TCPPortNumber
                DriverInfo(25) = m_Failover_AB_EIP_TCPPortNumber
                DriverInfo(26) = m_Failover_SiemensRack
                DriverInfo(27) = m_Failover_SiemensSlot
                DriverInfo(28) = m_CheckToReturnToOnlineRate
                DriverInfo(29) = m_WriteLatestValueOnly
                DriverInfo(30) = m_ReadAfterWrite
                DriverInfo(31) = m_SingleWrite
                DriverInfo(32) = m_OfflineOnError

                If m_ABSmartChannel Is Nothing Then
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogCustomString("Driver-" & m_Name, "Constructing new driver channel from property change.")
                    End If
                    m_ABSmartChannel = New ClassABSmartChannel(m_Name)
                    'Set TagList as needing updated
                    m_NeedsUpdateTags = True
                End If
                m_ABSmartChannel.UpdateDriverInterfaceInfo(DriverInfo)
            Else

                state.StepNumber = 19
                If m_ABSmartChannel IsNot Nothing Then
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogCustomString("Driver-" & m_Name, "Shutting down due to Driver type set to " & m_Driver.ToString())
                    End If
                    m_ABSmartChannel.Shutdown(False)
                    m_ABSmartChannel = Nothing
                End If
            End If

            ' SNMP uses a different 22-slot layout with no driver type in slot 2: the IP address
            ' sits in slot 2 and the SNMP settings follow. This block writes no StepNumber, so a
            ' fault here reports the step set by the ABSmart block.
            If ((m_Driver = DriverTypes.SNMP)) And m_EnableToUse Then
                Dim DriverInfo(21) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_IPAddress
                DriverInfo(3) = m_SNMP_Port
                DriverInfo(4) = m_SNMP_Version
                DriverInfo(5) = m_SNMP_ReadCommunity
                DriverInfo(6) = m_SNMP_WriteCommunity
                DriverInfo(7) = m_SNMP_V3User
                DriverInfo(8) = m_SNMP_V3AuthProtocol
                DriverInfo(9) = m_SNMP_V3AuthPassword
                DriverInfo(10) = m_SNMP_V3PrivProtocol
                DriverInfo(11) = m_SNMP_V3PrivPassword
                DriverInfo(12) = m_SNMP_V3ContextName
                DriverInfo(13) = m_SNMP_MaxOidsPerRequest
                DriverInfo(14) = m_SNMP_MaxRepetitions
                DriverInfo(15) = m_SNMP_Timeout
                DriverInfo(16) = m_NumberOfRetries
                DriverInfo(17) = m_EnableFailover
                DriverInfo(18) = m_Failover_IPAddress
                DriverInfo(19) = m_CheckToReturnToOnlineRate
                DriverInfo(20) = m_SNMP_ReceiveTraps
                DriverInfo(21) = m_SNMP_TrapPort

                If m_SNMPChannel Is Nothing Then
                    m_SNMPChannel = New ClassSNMPChannel(m_Name)
                    'Set TagList as needing updated
                    m_NeedsUpdateTags = True
                End If
                m_SNMPChannel.UpdateDriverInterfaceInfo(DriverInfo)
            Else

                If m_SNMPChannel IsNot Nothing Then
                    m_SNMPChannel.Shutdown(False)
                    m_SNMPChannel = Nothing
                End If
            End If

            ' The database layout has 47 slots, 0 through 46. It carries the port fields for every
            ' database provider the class holds, plus the InfluxDB, URL and key fields, whatever
            ' m_DBProvider is set to.
            If ((m_Driver = DriverTypes.Database)) And m_EnableToUse Then
                state.StepNumber = 18
                Dim DriverInfo(46) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_Driver
                DriverInfo(3) = m_CheckToReturnToOnlineRate
                DriverInfo(4) = m_WriteLatestValueOnly
                DriverInfo(5) = m_ReadAfterWrite
                DriverInfo(6) = m_DBProvider
                DriverInfo(7) = m_DBServerName
                DriverInfo(8) = m_UseTagValueForDBServerName
                DriverInfo(9) = m_TagForDBServerName
                DriverInfo(10) = m_DBEnableSSL
                DriverInfo(11) = m_DBSSLCertificate
                DriverInfo(12) = m_DBSSLKey
                DriverInfo(13) = m_MySQLSSLMode
                DriverInfo(14) = m_CassandraPort
                DriverInfo(15) = m_PostgreSQLPort
                DriverInfo(16) = m_SQLServerPort
                DriverInfo(17) = m_OraclePort
                DriverInfo(18) = m_mySQLPort
                DriverInfo(19) = m_MariaDBPort
                DriverInfo(20) = m_OracleUseTNSNamesFile
                DriverInfo(21) = m_OracleTNSNamesFolder
                DriverInfo(22) = m_DatabaseName
                DriverInfo(23) = m_UseTagValueForDatabaseName
                DriverInfo(24) = m_TagForDatabaseName
                DriverInfo(25) = m_UseWinNTAuthentication
                DriverInfo(26) = m_DBUserName
                DriverInfo(27) = m_DBPassword
                DriverInfo(28) = m_TrustServerCertificate
                DriverInfo(29) = m_DBConnectTimeout
                DriverInfo(30) = m_DBReconnectTime
                DriverInfo(31) = m_DBTimeout
                DriverInfo(32) = m_DisableWritingNullValues
                DriverInfo(33) = m_AllowWrites
                DriverInfo(34) = m_MongoDBPort
                DriverInfo(35) = m_InfluxDBPort
                DriverInfo(36) = m_InfluxDBVersion
                DriverInfo(37) = m_InfluxDBUrl
                DriverInfo(38) = m_InfluxDBBucket
                DriverInfo(39) = m_InfluxDBOrg
                DriverInfo(40) = m_InfluxDBToken
                DriverInfo(41) = m_Url
                DriverInfo(42) = m_SecretKey
                DriverInfo(43) = m_AmazonRegion
                DriverInfo(44) = m_Cluster
                DriverInfo(45) = m_AccessKey
                DriverInfo(46) = m_RedshiftPort

                ' A new database driver always gets a tag refresh. An existing one gets a refresh
                ' only when m_ResetTags was raised, and the flag is consumed here so one request
                ' causes one refresh.
                If m_DatabaseDriver Is Nothing Then
                    m_DatabaseDriver = New ClassDatabaseDriver(m_Name)
                    'Set TagList as needing updated
                    m_NeedsUpdateTags = True
                ElseIf m_ResetTags Then
                    m_ResetTags = False
                    m_NeedsUpdateTags = True
                End If
                m_DatabaseDriver.UpdateDriverInterfaceInfo(DriverInfo)
            Else

                state.StepNumber = 19
                If m_DatabaseDriver IsNot Nothing Then
                    m_DatabaseDriver.Shutdown()
                    m_DatabaseDriver = Nothing
                End If
            End If

            ' MTConnect slots 3 and 4 are sent as empty strings, which keeps the live-data URL at
            ' slot 5.
            If ((m_Driver = DriverTypes.MTConnect)) And m_EnableToUse Then
                state.StepNumber = 20
                Dim DriverInfo(12) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_Driver
                DriverInfo(3) = ""
                DriverInfo(4) = ""
                DriverInfo(5) = m_MTConnect_LiveDataUrl
                DriverInfo(6) = m_MTConnect_AddTagsAutomatically
                DriverInfo(7) = m_MTConnect_Enable
                DriverInfo(8) = m_EnableFailover
                DriverInfo(9) = m_Failover_MTConnect_LiveDataUrl
                DriverInfo(10) = m_CheckToReturnToOnlineRate
                DriverInfo(11) = m_Interval
                DriverInfo(12) = m_Timeout

                If m_MTConnectDriver Is Nothing Then
                    ' The constructor is given the same settings that go into the array, and the
                    ' array is still sent right after. A newly created driver therefore receives
                    ' its configuration both ways on first creation.
                    m_MTConnectDriver = New MTConnectDriver.DriverInterface(m_Name, m_MTConnect_LiveDataUrl, m_MTConnect_AddTagsAutomatically, m_MTConnect_Enable, m_EnableFailover, m_Failover_MTConnect_LiveDataUrl, m_CheckToReturnToOnlineRate, m_Interval, m_Timeout)
                    m_NeedsUpdateTags = True
                End If
                m_MTConnectDriver.UpdateDriverInterfaceInfo(DriverInfo)
            Else
                state.StepNumber = 21
                If m_MTConnectDriver IsNot Nothing Then
                    m_MTConnectDriver.Shutdown(False)
                    m_MTConnectDriver = Nothing
                End If
            End If

            ' BACnet records steps 48 and 49 rather than continuing the sequence in the twenties.
            ' Its 16-slot array carries the local binding, BBMD and COV settings plus the shared
            ' timeout, retry, offline and return-to-online fields.
            If ((m_Driver = DriverTypes.BACnet)) And m_EnableToUse Then
                state.StepNumber = 48
                Dim DriverInfo(15) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_Driver
                DriverInfo(3) = m_BACnet_LocalAddress
                DriverInfo(4) = m_BACnet_LocalPort
                DriverInfo(5) = m_BACnet_UseBBMD
                DriverInfo(6) = m_BACnet_BBMDAddress
                DriverInfo(7) = m_BACnet_BBMDTimeToLive
                DriverInfo(8) = m_BACnet_DiscoveryCacheLifetime
                DriverInfo(9) = m_BACnet_EnableCOV
                DriverInfo(10) = m_BACnet_COVLifetime
                DriverInfo(11) = m_BACnet_MaxObjectsPerRead
                DriverInfo(12) = m_Timeout
                DriverInfo(13) = m_NumberOfRetries
                DriverInfo(14) = m_NumberOfBadMessagesToOffline
                DriverInfo(15) = m_CheckToReturnToOnlineRate
                If m_BACnetDriver Is Nothing Then
                    m_BACnetDriver = New BACnetDriver.DriverInterface(m_Name)
                    'Set TagList as needing updated
                    m_NeedsUpdateTags = True
                End If
                m_BACnetDriver.UpdateDriverInterfaceInfo(DriverInfo)
            Else
                state.StepNumber = 49
                If m_BACnetDriver IsNot Nothing Then
                    m_BACnetDriver.Shutdown(False)
                    m_BACnetDriver = Nothing
                End If
            End If
            ' MQTT and SparkplugB share one channel type and one 64-slot layout. Only slots 3 and
            ' 19 differ: SparkplugB takes m_Host and m_Failover_Host instead of the IP address
            ' fields. m_Driver is stored here as an Integer, while the AB blocks store the enum
            ' value.
            If (((m_Driver = DriverTypes.MQTT) Or (m_Driver = DriverTypes.SparkplugB))) And m_EnableToUse Then
                state.StepNumber = 22
                Dim DriverInfo(63) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = CInt(m_Driver)
                If m_Driver = DriverTypes.SparkplugB Then
                    DriverInfo(3) = m_Host
                Else
                    DriverInfo(3) = m_IPAddress
                End If
                DriverInfo(4) = m_MQTTPort
                DriverInfo(5) = m_SSL
                DriverInfo(6) = m_UserName
                DriverInfo(7) = m_Password
                DriverInfo(8) = m_LastWill
                DriverInfo(9) = m_Simulate
                DriverInfo(10) = m_KeepAliveTime
                DriverInfo(11) = m_ReconnectTime
                DriverInfo(12) = m_CertificateFilePath
                DriverInfo(13) = m_PrivateKeyFilePath
                DriverInfo(15) = m_ClientID
                DriverInfo(16) = m_MQTTBufferTimeout
                DriverInfo(17) = m_MQTTMaxBufferMessages
                DriverInfo(18) = m_EnableFailover
                If m_Driver = DriverTypes.SparkplugB Then
                    DriverInfo(19) = m_Failover_Host
                Else
                    DriverInfo(19) = m_Failover_IPAddress
                End If
                DriverInfo(20) = m_Failover_MQTTPort
                DriverInfo(21) = m_Failover_UserName
                DriverInfo(22) = m_Failover_Password
                DriverInfo(23) = m_Failover_CertificateFilePath
                DriverInfo(24) = m_Failover_PrivateKeyFilePath
                DriverInfo(25) = m_CheckToReturnToOnlineRate
                DriverInfo(26) = m_EnableStoreAndForward
                DriverInfo(27) = m_MQTTProtcolVersion
                DriverInfo(28) = m_AddTagsAutomatically
                DriverInfo(29) = m_SpBFilterGroups
                DriverInfo(30) = m_SpBFilterEdgeNodes
                DriverInfo(31) = m_SpBFilterDevices
                DriverInfo(32) = m_SpBSCADAHostMode
                DriverInfo(33) = m_SpBSCADAHostID
                DriverInfo(34) = m_SpBVersion
                DriverInfo(35) = m_CreateCertificate
                DriverInfo(36) = m_PFXCertificateFilePath
                DriverInfo(37) = m_Failover_CreateCertificate
                DriverInfo(38) = m_Failover_PFXCertificateFilePath
                DriverInfo(39) = m_SpBReorderTimeout
                DriverInfo(40) = m_SpBMode
                DriverInfo(41) = m_Publish_SpB_Group_ID_Filter
                DriverInfo(42) = m_Publish_SpB_Edge_Node_ID_Filter
                DriverInfo(43) = m_PFXCertificatePassword
                DriverInfo(44) = m_Failover_PFXCertificatePassword
                DriverInfo(45) = m_RetainMessages
                DriverInfo(46) = m_ServerCertificateFilePath
                DriverInfo(47) = m_ServerPFXCertificateFilePath
                DriverInfo(48) = m_ServerPFXCertificatePassword
                DriverInfo(49) = m_Failover_ServerCertificateFilePath
                DriverInfo(50) = m_Failover_ServerPFXCertificateFilePath
                DriverInfo(51) = m_Failover_ServerPFXCertificatePassword
                DriverInfo(52) = m_SessionExpiryInterval
                DriverInfo(53) = m_LastInFirstOut
                DriverInfo(54) = m_SpBSubscribe
                DriverInfo(55) = m_SpBExcludeMetrics
                DriverInfo(56) = m_TLSVersion
                DriverInfo(57) = m_Comm_Bad
                DriverInfo(58) = m_Comm_BadTag
                DriverInfo(59) = m_Comm_Good
                DriverInfo(60) = m_Comm_GoodTag
                DriverInfo(61) = m_Comm_Buffering
                DriverInfo(62) = m_Comm_BufferingTag
                DriverInfo(63) = m_AllowInvalidCertificate

                ' Each validation keeps a latch flag. The system error is logged once when a
                ' SparkplugB Edge Node has a blank Group ID. It is cleared once, with a matching
                ' OK entry, when the ID is filled in or the mode or driver changes. Without the
                ' latch the error would be logged again on every connection change. The Edge Node
                ' ID check below follows the same pattern.
                If m_Driver = DriverTypes.SparkplugB AndAlso m_Publish_SpB_Group_ID_Filter = "" AndAlso m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node Then
                    If Not m_SystemErrorInvalidPublish_SpB_Group_ID_Filter Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Sparkplug B", m_Name, "Invalid Group ID", 2, "Group ID cannot be blank for Edge Node", False, False, "", New StackFrame(0, True))
                        m_SystemErrorInvalidPublish_SpB_Group_ID_Filter = True
                    End If
                ElseIf m_SystemErrorInvalidPublish_SpB_Group_ID_Filter Then
                    OASLogs.LogSystemError(0, False, "Sparkplug B", m_Name, "Invalid Group ID", 2, "Group ID OK", False, False, "")
                    m_SystemErrorInvalidPublish_SpB_Group_ID_Filter = False
                End If

                If m_Driver = DriverTypes.SparkplugB AndAlso m_Publish_SpB_Edge_Node_ID_Filter = "" AndAlso m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node Then
                    If Not m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Sparkplug B", m_Name, "Invalid Edge Node ID", 2, "Edge Node ID cannot be blank for Edge Node", False, False, "", New StackFrame(0, True))
                        m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter = True
                    End If
                ElseIf m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter Then
                    OASLogs.LogSystemError(0, False, "Sparkplug B", m_Name, "Invalid Edge Node ID", 2, "Edge Node ID OK", False, False, "")
                    m_SystemErrorInvalidPublish_SpB_Edge_Node_ID_Filter = False
                End If
                ' The channel is created once and given Me, then reconfigured with the Update
                ' array. m_PreviousMQTT records that the MQTT path is active, so the else branch
                ' knows to tear it down.
                If m_MQTTChannel Is Nothing Then
                    m_MQTTChannel = New ClassMQTTChannel_45(m_Name, Me)
                End If
                m_MQTTChannel.UpdateDriverInterfaceInfo(DriverInfo)
                m_PreviousMQTT = True
            Else
                state.StepNumber = 23
                ' Teardown runs only on the first pass after MQTT or SparkplugB stops being
                ' active. Node birth records are cleared, death messages are sent with True as the
                ' second argument, and the channel is shut down. The m_MQTTChannel reference is
                ' kept, so switching back reuses that object through UpdateDriverInterfaceInfo.
                If m_PreviousMQTT Then
                    m_SpBNodeBirthsSent.Clear()
                    Me.SendSpBDeathMessages(False, True)
                    m_PreviousMQTT = False
                    If m_MQTTChannel IsNot Nothing Then
                        m_MQTTChannel.Shutdown()
                    End If
                End If
            End If

            ' Kafka, Snowflake and the AWS gateway do not own a channel object here. Their arrays
            ' are written into a shared dictionary keyed by interface name, and a pending entry
            ' for the same name is overwritten. Whatever reads the dictionary therefore sees only
            ' the most recent Update or Remove message for each interface.
            If ((m_Driver = DriverTypes.Kafka)) And m_EnableToUse Then
                state.StepNumber = 22
                Dim DriverInfo(73) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = CInt(m_Driver)
                DriverInfo(3) = m_Simulate
                DriverInfo(4) = m_EnableFailover
                DriverInfo(5) = m_CheckToReturnToOnlineRate
                DriverInfo(6) = m_EnableStoreAndForward
                DriverInfo(7) = m_Kafka_BootstrapServers
                DriverInfo(8) = m_Kafka_SecurityProtocol
                DriverInfo(9) = m_Kafka_SaslMechanism
                DriverInfo(10) = m_Kafka_SaslUsername
                DriverInfo(11) = m_Kafka_SaslPassword
                DriverInfo(12) = m_Kafka_SslCaLocation
                DriverInfo(13) = m_Kafka_SslCaPem
                DriverInfo(14) = m_Kafka_Acks
                DriverInfo(15) = m_Kafka_BatchNumMessages
                DriverInfo(16) = m_Kafka_BatchSize
                DriverInfo(17) = m_Kafka_ClientId
                DriverInfo(18) = m_Kafka_CompressionType
                DriverInfo(19) = m_Kafka_LingerMs
                DriverInfo(20) = m_Kafka_MaxInFlight
                DriverInfo(21) = m_Kafka_MessageMaxBytes
                DriverInfo(22) = m_Kafka_MessageTimeoutMs
                DriverInfo(23) = m_Kafka_QueueBufferingMaxKbytes
                DriverInfo(24) = m_Kafka_QueueBufferingMaxMessages
                DriverInfo(25) = m_Kafka_RequestTimeoutMs
                DriverInfo(26) = m_Kafka_SocketConnectionSetupTimeoutMs
                DriverInfo(27) = m_Kafka_SocketKeepaliveEnable
                DriverInfo(28) = m_Kafka_SocketTimeoutMs
                DriverInfo(29) = m_Kafka_SslCertificateLocation
                DriverInfo(30) = m_Kafka_SslCertificatePem
                DriverInfo(31) = m_Kafka_SslKeyLocation
                DriverInfo(32) = m_Kafka_SslKeyPassword
                DriverInfo(33) = m_Kafka_SslKeyPem
                DriverInfo(34) = m_Kafka_SslKeystoreLocation
                DriverInfo(35) = m_Kafka_SslKeystorePassword
                DriverInfo(36) = m_Kafka_TransactionTimeoutMs
                DriverInfo(37) = m_Kafka_Failover_BootstrapServers
                DriverInfo(38) = m_Kafka_Failover_SecurityProtocol
                DriverInfo(39) = m_Kafka_Failover_SaslMechanism
                DriverInfo(40) = m_Kafka_Failover_SaslUsername
                DriverInfo(41) = m_Kafka_Failover_SaslPassword
                DriverInfo(42) = m_Kafka_Failover_SslCaLocation
                DriverInfo(43) = m_Kafka_Failover_SslCaPem
                DriverInfo(44) = m_Kafka_Failover_SslCertificateLocation
                DriverInfo(45) = m_Kafka_Failover_SslCertificatePem
                DriverInfo(46) = m_Kafka_Failover_SslKeyLocation
                DriverInfo(47) = m_Kafka_Failover_SslKeyPassword
                DriverInfo(48) = m_Kafka_Failover_SslKeyPem
                DriverInfo(49) = m_Kafka_Failover_SslKeystoreLocation
                DriverInfo(50) = m_Kafka_Failover_SslKeystorePassword
                DriverInfo(51) = m_Kafka_AutomaticallyCreateTopics
                DriverInfo(52) = m_Kafka_ReplicationFactor
                DriverInfo(53) = m_Kafka_NumberPartitions
                DriverInfo(54) = m_MaxTagsPerPublish
                DriverInfo(55) = m_MQTTProtcolVersion
                DriverInfo(56) = m_Azure_Type
                DriverInfo(57) = m_LastInFirstOut
                DriverInfo(58) = m_Kafka_EnableSchemaRegistry
                DriverInfo(59) = m_Kafka_SchemaRegistryUrl
                DriverInfo(60) = m_Kafka_SchemaRegistryUsername
                DriverInfo(61) = m_Kafka_SchemaRegistryApiKey
                DriverInfo(62) = m_OutputFormat
                DriverInfo(63) = m_AvroSchema
                DriverInfo(64) = m_Kafka_SchemaSubjectName
                DriverInfo(65) = m_BatchedMessages
                DriverInfo(66) = m_Publish_Topic_ID
                DriverInfo(67) = m_Kafka_Failover_SchemaRegistryUrl
                DriverInfo(68) = m_Kafka_Failover_SchemaRegistryUsername
                DriverInfo(69) = m_Kafka_Failover_SchemaRegistryApiKey
                DriverInfo(70) = m_Kafka_ForceAvroBinary
                ' The Boolean result is not used here. The call comes right before
                ' m_KafkaDefaultSchemaText and m_KafkaDefaultSchemaError are copied into slots 71
                ' and 72.
                KafkaDefaultSchemaChanged()
                DriverInfo(71) = m_KafkaDefaultSchemaText
                DriverInfo(72) = m_KafkaDefaultSchemaError
                DriverInfo(73) = m_Publish_All_Tags_As_One_Topic
                ' The dictionary itself is the lock object, and the same lock guards the Remove
                ' path below. An Update and a Remove for one name therefore cannot interleave with
                ' other code holding that lock.
                SyncLock KafkaUpdateDriverInterfaceInfo
                    If KafkaUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                        KafkaUpdateDriverInterfaceInfo(m_Name) = DriverInfo
                    Else
                        KafkaUpdateDriverInterfaceInfo.Add(m_Name, DriverInfo)
                    End If
                End SyncLock

                m_PreviousKafka = True
            Else
                state.StepNumber = 23
                ' A Remove message is a two-slot array holding the word Remove and the interface
                ' name. It is queued only once, on the first pass after the Kafka type stops being
                ' active, because m_PreviousKafka is cleared first.
                If m_PreviousKafka Then
                    m_PreviousKafka = False
                    Dim DriverInfo(1) As Object
                    DriverInfo(0) = "Remove"
                    DriverInfo(1) = m_Name
                    SyncLock KafkaUpdateDriverInterfaceInfo
                        If KafkaUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                            KafkaUpdateDriverInterfaceInfo(m_Name) = DriverInfo
                        Else
                            KafkaUpdateDriverInterfaceInfo.Add(m_Name, DriverInfo)
                        End If
                    End SyncLock
                End If
            End If

            If ((m_Driver = DriverTypes.Snowflake)) And m_EnableToUse Then
                Dim DriverInfo(56) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = CInt(m_Driver)
                DriverInfo(3) = m_Simulate
                DriverInfo(4) = m_EnableFailover
                DriverInfo(5) = m_CheckToReturnToOnlineRate
                DriverInfo(6) = m_EnableStoreAndForward
                DriverInfo(7) = m_Snowflake_TransportType
                DriverInfo(8) = m_Snowflake_AccountIdentifier
                DriverInfo(9) = m_Snowflake_AccountHostOverride
                DriverInfo(10) = m_Snowflake_User
                DriverInfo(11) = m_Snowflake_AuthType
                DriverInfo(12) = m_Snowflake_PrivateKeyPem
                DriverInfo(13) = m_Snowflake_PrivateKeyPath
                DriverInfo(14) = m_Snowflake_PrivateKeyPassphrase
                DriverInfo(15) = m_Snowflake_ProgrammaticAccessToken
                DriverInfo(16) = m_Snowflake_IngestHostOverride
                DriverInfo(17) = m_Snowflake_Database
                DriverInfo(18) = m_Snowflake_SchemaName
                DriverInfo(19) = m_Snowflake_Table
                DriverInfo(20) = m_Snowflake_Pipe
                DriverInfo(21) = m_Snowflake_ChannelName
                DriverInfo(22) = m_Snowflake_CreateTableIfMissing
                DriverInfo(23) = m_Snowflake_FailOnUncommittedRows
                DriverInfo(24) = m_Snowflake_ColumnMap
                DriverInfo(25) = m_MaxTagsPerPublish
                DriverInfo(26) = m_Snowflake_MaxRequestBytes
                DriverInfo(27) = m_Snowflake_MaxLatencyMs
                DriverInfo(28) = m_Snowflake_Compression
                DriverInfo(29) = m_Snowflake_RequestTimeoutMs
                DriverInfo(30) = m_Snowflake_MaxRetries
                DriverInfo(31) = m_Snowflake_RetryBackoffMs
                DriverInfo(32) = m_Snowflake_EnableValidation
                DriverInfo(33) = m_Snowflake_ValidationInterval
                DriverInfo(34) = m_Snowflake_ValidationErrorAction
                DriverInfo(35) = m_Snowflake_Validation_RowsInserted
                DriverInfo(36) = m_Snowflake_Validation_RowsInsertedTag
                DriverInfo(37) = m_Snowflake_Validation_RowsErrorCount
                DriverInfo(38) = m_Snowflake_Validation_RowsErrorCountTag
                DriverInfo(39) = m_Snowflake_Validation_LastErrorMessage
                DriverInfo(40) = m_Snowflake_Validation_LastErrorMessageTag
                DriverInfo(41) = m_Snowflake_Validation_LatencyMs
                DriverInfo(42) = m_Snowflake_Validation_LatencyMsTag
                DriverInfo(43) = m_Snowflake_Validation_LastCommittedOffset
                DriverInfo(44) = m_Snowflake_Validation_LastCommittedOffsetTag
                ' Slot 45 carries the number of rows in m_Tags_To_Publish, or 0 when the array is
                ' Nothing. The same number is kept in m_LastSentSnowflakeTagCount, and the publish
                ' rebuild below raises a new connection change when the list size differs from it.
                ' Example: 3 tags were sent and the list grows to 5, so the flag is raised. The
                ' next call sends 5, and the comparison then matches.
                Dim snowTagCount As Integer = If(m_Tags_To_Publish Is Nothing, 0, m_Tags_To_Publish.GetLength(0))
                DriverInfo(45) = snowTagCount
                m_LastSentSnowflakeTagCount = snowTagCount
                DriverInfo(46) = m_Snowflake_Failover_AccountIdentifier
                DriverInfo(47) = m_Snowflake_Failover_AccountHostOverride
                DriverInfo(48) = m_Snowflake_Failover_User
                DriverInfo(49) = m_Snowflake_Failover_PrivateKeyPem
                DriverInfo(50) = m_Snowflake_Failover_PrivateKeyPath
                DriverInfo(51) = m_Snowflake_Failover_PrivateKeyPassphrase
                DriverInfo(52) = m_Snowflake_Failover_ProgrammaticAccessToken
                DriverInfo(53) = m_Snowflake_Failover_Database
                DriverInfo(54) = m_Snowflake_Failover_SchemaName
                DriverInfo(55) = m_Snowflake_Failover_Table
                DriverInfo(56) = m_Snowflake_Failover_Pipe

                ' The same overwrite-by-name hand-off as the Kafka block, through
                ' SnowflakeUpdateDriverInterfaceInfo and guarded by that dictionary's own lock.
                SyncLock SnowflakeUpdateDriverInterfaceInfo
                    If SnowflakeUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                        SnowflakeUpdateDriverInterfaceInfo(m_Name) = DriverInfo
                    Else
                        SnowflakeUpdateDriverInterfaceInfo.Add(m_Name, DriverInfo)
                    End If
                End SyncLock

                m_PreviousSnowflake = True
            Else
                ' As with Kafka, one Remove entry is queued on the first pass after the Snowflake
                ' type stops being active.
                If m_PreviousSnowflake Then
                    m_PreviousSnowflake = False
                    Dim DriverInfo(1) As Object
                    DriverInfo(0) = "Remove"
                    DriverInfo(1) = m_Name
                    SyncLock SnowflakeUpdateDriverInterfaceInfo
                        If SnowflakeUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                            SnowflakeUpdateDriverInterfaceInfo(m_Name) = DriverInfo
                        Else
                            SnowflakeUpdateDriverInterfaceInfo.Add(m_Name, DriverInfo)
                        End If
                    End SyncLock
                End If
            End If

            If ((m_Driver = DriverTypes.GPIO)) And m_EnableToUse Then
                Dim DriverInfo(2) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name

                ' For GPIO, enabling builds the PiInterface once and requests a tag refresh.
                ' Disabling shuts it down and drops the reference.
                If m_GPIODriver Is Nothing Then
                    m_GPIODriver = New PiInterface()
                    m_NeedsUpdateTags = True
                End If
            Else
                If m_GPIODriver IsNot Nothing Then
                    m_GPIODriver.Shutdown(False)
                    m_GPIODriver = Nothing
                End If
            End If

            ' The AWS gateway layout has 40 slots. It begins like the MQTT one, with host in slot
            ' 3, then port, SSL and credentials, but the later slots diverge, so the two layouts
            ' are not interchangeable.
            If ((m_Driver = DriverTypes.AWSIoTGateway)) And m_EnableToUse Then
                state.StepNumber = 24
                Dim DriverInfo(39) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = CInt(m_Driver)
                DriverInfo(3) = m_IPAddress
                DriverInfo(4) = m_AWSBrokerPort
                DriverInfo(5) = m_SSL
                DriverInfo(6) = m_UserName
                DriverInfo(7) = m_Password
                DriverInfo(8) = m_LastWill
                DriverInfo(9) = m_Simulate
                DriverInfo(10) = m_KeepAliveTime
                DriverInfo(11) = m_ReconnectTime
                DriverInfo(12) = m_CertificateFilePath
                DriverInfo(13) = m_PrivateKeyFilePath
                DriverInfo(14) = m_IoTEndPoint
                DriverInfo(15) = m_ClientID
                DriverInfo(16) = m_EnableFailover
                DriverInfo(17) = m_Failover_IPAddress
                DriverInfo(18) = m_Failover_AWSBrokerPort
                DriverInfo(19) = m_Failover_UserName
                DriverInfo(20) = m_Failover_Password
                DriverInfo(21) = m_Failover_CertificateFilePath
                DriverInfo(22) = m_Failover_PrivateKeyFilePath
                DriverInfo(23) = m_Failover_IoTEndPoint
                DriverInfo(24) = m_CheckToReturnToOnlineRate
                DriverInfo(25) = m_CreateCertificate
                DriverInfo(26) = m_PFXCertificateFilePath
                DriverInfo(27) = m_Failover_CreateCertificate
                DriverInfo(28) = m_Failover_PFXCertificateFilePath
                DriverInfo(29) = m_EnableStoreAndForward
                DriverInfo(30) = m_PFXCertificatePassword
                DriverInfo(31) = m_Failover_PFXCertificatePassword
                DriverInfo(32) = m_RetainMessages
                DriverInfo(33) = m_ServerCertificateFilePath
                DriverInfo(34) = m_ServerPFXCertificateFilePath
                DriverInfo(35) = m_ServerPFXCertificatePassword
                DriverInfo(36) = m_Failover_ServerCertificateFilePath
                DriverInfo(37) = m_Failover_ServerPFXCertificateFilePath
                DriverInfo(38) = m_Failover_ServerPFXCertificatePassword
                DriverInfo(39) = m_LastInFirstOut
                SyncLock AWSIoTGatewayUpdateDriverInterfaceInfo
                    If AWSIoTGatewayUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                        AWSIoTGatewayUpdateDriverInterfaceInfo(m_Name) = DriverInfo
                    Else
                        AWSIoTGatewayUpdateDriverInterfaceInfo.Add(m_Name, DriverInfo)
                    End If
                End SyncLock
                m_PreviousAWS = True
            Else
                If m_PreviousAWS Then
                    m_PreviousAWS = False
                    Dim DriverInfo(1) As Object
                    DriverInfo(0) = "Remove"
                    DriverInfo(1) = m_Name
                    SyncLock AWSIoTGatewayUpdateDriverInterfaceInfo
                        If AWSIoTGatewayUpdateDriverInterfaceInfo.ContainsKey(m_Name) Then
                            AWSIoTGatewayUpdateDriverInterfaceInfo(m_Name) = DriverInfo
                        Else
                            AWSIoTGatewayUpdateDriverInterfaceInfo.Add(m_Name, DriverInfo)
                        End If
                    End SyncLock
                End If
            End If

            ' OPC UA settings go to the shared OPCUAMaster rather than to a per-interface object.
            ' Update and Remove arrays both pass through OPCUAMaster.UpdateDriverInterfaceInfo and
            ' differ only in slot 0 and their length.
            If ((m_Driver = DriverTypes.OPCUA)) And m_EnableToUse Then
                state.StepNumber = 25

                Dim DriverInfo(36) As Object
                DriverInfo(0) = "Update"
                DriverInfo(1) = m_Name
                DriverInfo(2) = m_Driver
                DriverInfo(3) = m_OPCUAServer
                DriverInfo(4) = m_OPCUADomainNameSecurityOverride
                DriverInfo(5) = m_OPCUAUseSecurity
                DriverInfo(6) = m_OPCUAAuthenticationType
                DriverInfo(7) = m_OPCUAUsername
                DriverInfo(8) = m_OPCUAPassword
                DriverInfo(9) = m_OPCUAEndPoint
                DriverInfo(10) = m_AllowInvalidCertificate
                DriverInfo(11) = m_OPCUAWatchdogTimeout
                DriverInfo(12) = m_OPCUASessionTimeout
                DriverInfo(13) = m_OPCUAWatchdogCycleTime
                DriverInfo(14) = m_OPCUAReconnectDelay
                DriverInfo(15) = m_OPCUAReconnectTimeout
                DriverInfo(16) = m_EnableFailover
                DriverInfo(17) = m_Failover_OPCUAServer
                DriverInfo(18) = m_Failover_OPCUAUseSecurity
                DriverInfo(19) = m_Failover_OPCUAAuthenticationType
                DriverInfo(20) = m_Failover_OPCUAUsername
                DriverInfo(21) = m_Failover_OPCUAPassword
                DriverInfo(22) = m_Failover_OPCUAEndPoint
                DriverInfo(23) = m_CheckToReturnToOnlineRate
                DriverInfo(24) = m_OPCUADefaultNamespaceIndex
                DriverInfo(25) = m_OPCUAOperationTimeout
                DriverInfo(26) = m_OPCUAPublishTimeout
                DriverInfo(27) = m_OPCUASecureChannelTimeout
                DriverInfo(28) = m_OPCUAMaxKeepAliveTime
                DriverInfo(29) = m_OPCUALifetime
                DriverInfo(30) = m_OPCUAMaxNotificationsPerPublish
                DriverInfo(31) = m_OPCUAPriority
                DriverInfo(32) = m_OPCUADisableEndpointValidation
                DriverInfo(33) = m_OPCUAPFXCertificateFilePath
                DriverInfo(34) = m_OPCUAPFXCertificatePassword
                DriverInfo(35) = m_Failover_OPCUAPFXCertificateFilePath
                DriverInfo(36) = m_Failover_OPCUAPFXCertificatePassword

                OPCUAMaster.UpdateDriverInterfaceInfo(DriverInfo)
                m_PreviousOPCUA = True
            Else
                If m_PreviousOPCUA Then
                    m_PreviousOPCUA = False
                    Dim VarType(1) As Object
                    VarType(0) = "Remove"
                    VarType(1) = m_Name
                    OPCUAMaster.UpdateDriverInterfaceInfo(VarType)
                End If
            End If

        End If

        ' While the interface is disabled, both publish markers are reset. m_ValuesPublishedOnce
        ' also gates the Sparkplug B death messages further down, so none are sent while it is
        ' False.
        If Not m_EnableToUse Then
            m_LastPublishDateTimeIsSet = False
            m_ValuesPublishedOnce = False
        End If
        ' The flag is left set while the interface is disabled. A publish change made during that
        ' time is therefore applied as soon as the interface is enabled again.
        If m_OneOfPublishPropertiesHasChanged And m_EnableToUse Then
            state.StepNumber = 26
            m_OneOfPublishPropertiesHasChanged = False

            ' SparkplugB is excluded because its publish list is built from host tags further
            ' down. Snowflake always takes this path, even when m_Publish_Selected_Tags is False.
            ' Clearing the queues drops any values still waiting from the old tag list.
            If (m_Publish_Selected_Tags Or (m_Driver = DriverTypes.Snowflake)) And Not (m_Driver = DriverTypes.SparkplugB) Then
                m_ValuesPublishedOnce = False
                m_TagsMonitoredToPublish.Clear()
                m_PublishTagValuesQueue.Clear()
                m_PublishTagValuesNewLastestValues.Clear()
                ' The dedupe and position work runs only when m_Tags_To_Publish is Nothing or is a
                ' different array object from the one last stored in m_PublishDistinctTags. The
                ' test compares references, so the same array instance is not processed again on
                ' later rebuilds.
                If m_Tags_To_Publish Is Nothing OrElse m_Tags_To_Publish IsNot m_PublishDistinctTags Then
                    m_Tags_To_Publish = ClassPublishTagRules.CollapseDuplicates(m_Tags_To_Publish)
                    m_PublishTagIds = ClassPublishTagRules.ListedTagIds(m_Tags_To_Publish)
                    m_Tags_To_Publish = ClassPublishTagRules.ResolveList(m_Tags_To_Publish)
                    ' A second pass keeps the first row for each tag name, compared with ordinal,
                    ' case-sensitive equality. It files the EffectiveId of every later row with
                    ' that name under the name. Example: rows A alias X, B, A alias Y give the
                    ' list A alias X, B. The map then holds A with one entry, the EffectiveId of
                    ' the A alias Y row.
                    Dim derivedIds As New Dictionary(Of String, List(Of String))(System.StringComparer.Ordinal)
                    If Not m_Tags_To_Publish Is Nothing Then
                        Dim collapsed As New List(Of ClassTagNamesWithAlias)(m_Tags_To_Publish.Length)
                        Dim seenTagNames As New HashSet(Of String)(System.StringComparer.Ordinal)
                        For Each tagRow As ClassTagNamesWithAlias In m_Tags_To_Publish
                            If seenTagNames.Add(tagRow.TagName) Then
                                collapsed.Add(tagRow)
                            Else
                                Dim derivedList As List(Of String) = Nothing
                                If Not derivedIds.TryGetValue(tagRow.TagName, derivedList) Then
                                    derivedList = New List(Of String)()
                                    derivedIds.Add(tagRow.TagName, derivedList)
                                End If
                                derivedList.Add(ClassPublishTagRules.EffectiveId(tagRow))
                            End If
                        Next
                        ' The array is replaced only when rows were dropped. With no duplicates,
                        ' m_Tags_To_Publish keeps the array returned by ResolveList.
                        If collapsed.Count <> m_Tags_To_Publish.Length Then
                            m_Tags_To_Publish = collapsed.ToArray()
                        End If
                    End If
                    m_PublishExtraTagIds = derivedIds
                    ' Storing this exact array in m_PublishDistinctTags is what lets the reference
                    ' test above skip the work next time. The work runs again only after a new
                    ' array is assigned to m_Tags_To_Publish.
                    m_PublishDistinctTags = m_Tags_To_Publish
                    m_PublishTagPositions = PublishTagPositions(m_Tags_To_Publish)
                End If

                Dim TagData As ClassTagNamesWithAlias
                If m_Tags_To_Publish IsNot Nothing Then
                    For Each TagData In m_Tags_To_Publish
                        ' The first alias recorded for a tag name wins. Later rows with the same
                        ' name are ignored by the ContainsKey check.
                        If Not m_TagsMonitoredToPublish.ContainsKey(TagData.TagName) Then
                            m_TagsMonitoredToPublish.Add(TagData.TagName, TagData.AliasName)
                        End If
                    Next
                End If
                ' The monitored tag names are passed to AddDriverTagsToMonitor and to the client
                ' tag refresh only when there is at least one. An empty list makes neither call.
                If m_TagsMonitoredToPublish.Count > 0 Then
                    Dim TempArray(m_TagsMonitoredToPublish.Count - 1) As String
                    m_TagsMonitoredToPublish.Keys.CopyTo(TempArray, 0)
                    ModuleCommon_Utils.AddDriverTagsToMonitor(m_Name, TempArray)
                    OASClientTags.RefreshTagsOnDriverClientTags(TempArray)
                End If
                ' Raising the connection flag here sends a fresh Snowflake configuration, with the
                ' new tag count in slot 45, on the next call.
                If m_Driver = DriverTypes.Snowflake Then
                    Dim snowPublishTagCount As Integer = If(m_Tags_To_Publish Is Nothing, 0, m_Tags_To_Publish.GetLength(0))
                    If snowPublishTagCount <> m_LastSentSnowflakeTagCount Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
            Else
                ' Without selected-tag publishing, or for SparkplugB, the last-published records
                ' and the per-period history are cleared. Only the selected-tag path below fills
                ' them again.
                m_HoldPublishTagValues.Clear()
                m_HoldTagsForPeriod.Clear()
            End If
        End If

        ' TagsToRebirth maps a death topic to the node birth topic whose sequence number its death
        ' message will use. The host tag diff and the rebirth requests below fill it, and the end
        ' of the Sparkplug B section consumes it.
        Dim TagsToRebirth As New Dictionary(Of String, Object)
        If (m_Driver = DriverTypes.SparkplugB) Then
            ' A connected channel that reports NeedsSpBBirth forces the host tag rebuild below.
            If (m_MQTTChannel IsNot Nothing) AndAlso m_MQTTChannel.NeedsSpBBirth AndAlso m_MQTTChannel.m_ClientConnected Then
                m_OneOfPublishSpBPropertiesHasChanged = True
            End If
        End If

        'Run this every loop to get the data in the topics and values
        Dim snapshotRows As New List(Of SpBTopicAndValue)
        ' The concurrent queue is drained into a local list first, so the lock on
        ' m_SpBTags_For_Writes is held only while topics are turned into tag paths. Rows whose
        ' topic is not in that map are dropped, and each value is converted to a String before
        ' writing.
        Dim WriteRow As SpBTopicAndValue
        While m_SpBTopicValuesToWrite.TryDequeue(WriteRow)
            snapshotRows.Add(WriteRow)
        End While

        If snapshotRows.Count > 0 Then
            Dim WriteRows() As SpBTopicAndValue = snapshotRows.ToArray()

            Dim TagsToWrite As New List(Of String)
            Dim ValuesToWrite As New List(Of Object)

            SyncLock m_SpBTags_For_Writes
                For Each WriteRow In WriteRows
                    If m_SpBTags_For_Writes.ContainsKey(WriteRow.Topic) Then
                        TagsToWrite.Add(m_SpBTags_For_Writes(WriteRow.Topic))
                        ValuesToWrite.Add(CStr(WriteRow.Value))
                    End If
                Next


            End SyncLock
            If TagsToWrite.Count > 0 Then
                ' Tag paths and values go as two parallel arrays built in the same loop, so index
                ' i of one matches index i of the other.
                OASWriteTagValues.SecureWriteTagValues("", "", "", TagsToWrite.ToArray, ValuesToWrite.ToArray, True)
            End If
        End If

        ' The rebuild needs a connected channel. When it is not connected, the flags stay set and
        ' the work is retried on a later call.
        If (m_OneOfPublishSpBPropertiesHasChanged Or m_HostTagChanged) And m_EnableToUse AndAlso (m_MQTTChannel IsNot Nothing) AndAlso m_MQTTChannel.m_ClientConnected Then
            If m_OneOfPublishSpBPropertiesHasChanged Then
                m_OneOfPublishSpBPropertiesHasChanged = False
                ' Clearing m_ValuesPublishedOnce suppresses the death messages further down in
                ' this call. Clearing m_SpBNodeBirthsSent lets the diff below queue node births
                ' again for new tags.
                m_ValuesPublishedOnce = False
                m_SpBNodeBirthsSent.Clear()

                If (m_Driver = DriverTypes.SparkplugB) Then
                    If (m_MQTTChannel IsNot Nothing) AndAlso m_MQTTChannel.NeedsSpBBirth Then
                        m_MQTTChannel.NeedsSpBBirth = False

                    End If
                End If
            End If
            m_HostTagChanged = False

            ' Host tags are collected only in Edge Node mode while the channel reports the
            ' Sparkplug B host as online. Otherwise the stored publish lists are left as they
            ' were.
            If (m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node) And (m_Driver = DriverTypes.SparkplugB) Then
                If (m_MQTTChannel IsNot Nothing) AndAlso m_MQTTChannel.SpBHostOnline Then

                    'This holds host tags for the driver
                    Dim HostTagList As New Dictionary(Of String, Object)

                    ' m_SpBTags_For_Writes is rebuilt from scratch while the global OASTags.m_Tags
                    ' lock is also held, taken second. Any other code that takes both locks has to
                    ' take them in the same order to avoid deadlock.
                    SyncLock m_SpBTags_For_Writes
                        m_SpBTags_For_Writes.Clear()
                        SyncLock OASTags.m_Tags
                            For Each TagData As ClassTag In OASTags.m_Tags.Values

                                Dim HostGroupID As String = ""
                                Dim TagGroupID As String = ""
                                Dim HostEdgeNodeID As String = ""
                                Dim TagEdgeNodeID As String = ""
                                Dim HostDeviceID As String = ""
                                Dim TagDeviceID As String = ""
                                Dim HostTagChanged As Boolean

                                ' Tags for which GetSpBHostTopic returns an empty string are
                                ' skipped. The ID variables start empty for each tag and are then
                                ' stored in that tag's SpBTopicAndMetric entry.
                                Dim SpBTopic As String = TagData.Value.GetSpBHostTopic(m_Publish_SpB_Group_ID_Filter, m_Publish_SpB_Edge_Node_ID_Filter, m_Publish_SpB_Device_ID_Filter, HostGroupID, TagGroupID, HostEdgeNodeID, TagEdgeNodeID, HostDeviceID, TagDeviceID, HostTagChanged, False)
                                If (SpBTopic <> "") Then
                                    Dim CurrentTimeStamp As TimeSpan
                                    ' Local and Unspecified timestamps are converted to UTC before
                                    ' OASTime.dt1970 is subtracted, so the metric timestamp is a
                                    ' count of milliseconds since that instant. Example: a UTC
                                    ' timestamp 1.5 seconds after dt1970 gives 1500.
                                    If TagData.Value.TimeStamp.Kind = DateTimeKind.Local Or TagData.Value.TimeStamp.Kind = DateTimeKind.Unspecified Then
                                        CurrentTimeStamp = TagData.Value.TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                    Else
                                        CurrentTimeStamp = TagData.Value.TimeStamp.Subtract(OASTime.dt1970)
                                    End If
                                    Dim CurrentTimeStampInMilliseconds As ULong = CType(CurrentTimeStamp.TotalMilliseconds, ULong)
                                    HostTagList.Add(TagData.FullTagPath & ".Value", New SpBTopicAndMetric(HostGroupID, TagGroupID, HostEdgeNodeID, TagEdgeNodeID, SpBTopic, HostDeviceID, TagDeviceID, HostTagChanged, TagData.Value.SpBHostMetricName, TagData.Value.GetSpBDataType, TagData.Value.Value, TagData.Value.Quality, CurrentTimeStampInMilliseconds))
                                    ' The same lookup with True as the last argument gives the
                                    ' topic used for incoming writes. The key topic/metric maps to
                                    ' the tag's .Value path, and the first tag to claim a key
                                    ' keeps it.
                                    Dim WriteSpBTopic As String = TagData.Value.GetSpBHostTopic(m_Publish_SpB_Group_ID_Filter, m_Publish_SpB_Edge_Node_ID_Filter, m_Publish_SpB_Device_ID_Filter, HostGroupID, TagGroupID, HostEdgeNodeID, TagEdgeNodeID, HostDeviceID, TagDeviceID, HostTagChanged, True)
                                    If Not m_SpBTags_For_Writes.ContainsKey(WriteSpBTopic & "/" & TagData.Value.SpBHostMetricName) Then
                                        m_SpBTags_For_Writes.Add(WriteSpBTopic & "/" & TagData.Value.SpBHostMetricName, TagData.FullTagPath & ".Value")
                                    End If
                                End If

                            Next

                        End SyncLock
                    End SyncLock

                    ' The diff runs in two directions. This first pass walks the tags published so
                    ' far. A tag that has disappeared, or whose topic, metric name or data type
                    ' changed, has its death topic queued for rebirth and its birth topic queued
                    ' to send.
                    Dim FoundTagToPublishChange As Boolean = False
                    For Each KeyValuePair In m_SpBTags_To_Publish
                        Dim FoundChange As Boolean = False
                        Dim TagValue As SpBTopicAndMetric = CType(KeyValuePair.Value, SpBTopicAndMetric)
                        If (HostTagList.ContainsKey(KeyValuePair.Key)) Then
                            Dim NewTagValue As SpBTopicAndMetric = CType(HostTagList(KeyValuePair.Key), SpBTopicAndMetric)
                            If (TagValue.Topic <> NewTagValue.Topic) Then
                                FoundChange = True
                            ElseIf (TagValue.Metric <> NewTagValue.Metric) Then
                                FoundChange = True
                            ElseIf (TagValue.InitalSpBValue.DataType <> NewTagValue.InitalSpBValue.DataType) Then
                                FoundChange = True
                            End If
                        Else
                            FoundChange = True
                        End If

                        If FoundChange Then
                            FoundTagToPublishChange = True
                            If Not TagsToRebirth.ContainsKey(TagValue.DeathTopic) Then
                                TagsToRebirth.Add(TagValue.DeathTopic, TagValue.NodeBirthTopic)
                            End If
                            If Not state.BirthTopicsToSend.ContainsKey(TagValue.BirthTopic) Then
                                state.BirthTopicsToSend.Add(TagValue.BirthTopic, TagValue.NodeBirthTopic)
                            End If
                            'See if the tag change requires a rebirth/redeath of a node or device
                            If Not TagValue.IsDevice Then

                                ' When a node-level tag changes, each device listed under that
                                ' node also gets a death and a birth. The lists come from those
                                ' stored under the node's birth topic at the last rebuild.
                                If m_SpBDeathTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                    Dim DeathTopics As SpBNodeDeathTopicToPublish = CType(m_SpBDeathTopics_To_Publish(TagValue.NodeBirthTopic), SpBNodeDeathTopicToPublish)
                                    For Each keyvalue2 In DeathTopics.DeviceDeathList
                                        If Not TagsToRebirth.ContainsKey(keyvalue2.Key) Then
                                            TagsToRebirth.Add(keyvalue2.Key, TagValue.NodeBirthTopic)
                                        End If
                                    Next
                                End If
                                If m_SpBBirthTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                    Dim BirthTopics As Dictionary(Of String, Object) = CType(m_SpBBirthTopics_To_Publish(TagValue.NodeBirthTopic), Dictionary(Of String, Object))
                                    For Each keyvalue2 In BirthTopics
                                        If Not state.BirthTopicsToSend.ContainsKey(keyvalue2.Key) Then
                                            state.BirthTopicsToSend.Add(keyvalue2.Key, keyvalue2.Key)
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next

                    ' The second pass walks the current host tags, updating stored entries and
                    ' adding new ones. A new tag under a node not yet born in this round queues
                    ' that node's birth, and its devices' births, once. m_SpBNodeBirthsSent tracks
                    ' which nodes have been born.
                    For Each KeyValuePair In HostTagList
                        Dim FoundChange As Boolean = False
                        Dim TagValue As SpBTopicAndMetric = CType(KeyValuePair.Value, SpBTopicAndMetric)
                        If (m_SpBTags_To_Publish.ContainsKey(KeyValuePair.Key)) Then
                            Dim NewTagValue As SpBTopicAndMetric = CType(m_SpBTags_To_Publish(KeyValuePair.Key), SpBTopicAndMetric)
                            If (TagValue.Topic <> NewTagValue.Topic) Then
                                FoundChange = True
                            ElseIf (TagValue.Metric <> NewTagValue.Metric) Then
                                FoundChange = True
                            ElseIf (TagValue.InitalSpBValue.DataType <> NewTagValue.InitalSpBValue.DataType) Then
                                FoundChange = True
                            End If
                            ' The stored entry is replaced with the current one even when nothing
                            ' that forces a rebirth changed, so value, quality and IDs stay
                            ' current.
                            m_SpBTags_To_Publish(KeyValuePair.Key) = TagValue
                        Else
                            FoundChange = True
                            'Check it the BirthTopic has been sent, if not send the node birth after the tag is added to the system

                            If Not m_SpBNodeBirthsSent.ContainsKey(TagValue.NodeBirthTopic) Then
                                'Keep from sending a node birth again for topic
                                m_SpBNodeBirthsSent.Add(TagValue.NodeBirthTopic, TagValue.NodeBirthTopic)
                                If Not state.BirthTopicsToSend.ContainsKey(TagValue.NodeBirthTopic) Then
                                    state.BirthTopicsToSend.Add(TagValue.NodeBirthTopic, TagValue.NodeBirthTopic)


                                    'Check for any device births that are needed as a result of a new tag falling under a new device folder.
                                    If Not TagValue.IsDevice Then
                                        If m_SpBBirthTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                            Dim BirthTopics As Dictionary(Of String, Object) = CType(m_SpBBirthTopics_To_Publish(TagValue.NodeBirthTopic), Dictionary(Of String, Object))
                                            For Each keyvalue2 In BirthTopics
                                                If Not state.BirthTopicsToSend.ContainsKey(keyvalue2.Key) Then
                                                    state.BirthTopicsToSend.Add(keyvalue2.Key, keyvalue2.Key)
                                                End If
                                            Next
                                        End If
                                    End If
                                End If
                            End If

                            ' The new tag is added after the birth bookkeeping, so once this pass
                            ' ends, every current host tag is in m_SpBTags_To_Publish.
                            m_SpBTags_To_Publish.Add(KeyValuePair.Key, TagValue)

                        End If
                        If FoundChange Then
                            FoundTagToPublishChange = True
                            ' If the birth topic is already queued, by the first pass or by a node
                            ' birth just above, nothing more is queued for this tag in this pass.
                            If Not state.BirthTopicsToSend.ContainsKey(TagValue.BirthTopic) Then
                                If Not TagsToRebirth.ContainsKey(TagValue.DeathTopic) Then
                                    TagsToRebirth.Add(TagValue.DeathTopic, TagValue.NodeBirthTopic)
                                End If

                                state.BirthTopicsToSend.Add(TagValue.BirthTopic, TagValue.NodeBirthTopic)

                                'See if the tag change requires a rebirth/redeath of a node or device
                                If Not TagValue.IsDevice Then
                                    If m_SpBDeathTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                        Dim DeathTopics As SpBNodeDeathTopicToPublish = CType(m_SpBDeathTopics_To_Publish(TagValue.NodeBirthTopic), SpBNodeDeathTopicToPublish)
                                        For Each keyvalue2 In DeathTopics.DeviceDeathList
                                            If Not TagsToRebirth.ContainsKey(keyvalue2.Key) Then
                                                TagsToRebirth.Add(keyvalue2.Key, TagValue.NodeBirthTopic)
                                            End If
                                        Next
                                    End If
                                    If m_SpBBirthTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                        Dim BirthTopics As Dictionary(Of String, Object) = CType(m_SpBBirthTopics_To_Publish(TagValue.NodeBirthTopic), Dictionary(Of String, Object))
                                        For Each keyvalue2 In BirthTopics
                                            If Not state.BirthTopicsToSend.ContainsKey(keyvalue2.Key) Then
                                                state.BirthTopicsToSend.Add(keyvalue2.Key, TagValue.NodeBirthTopic)
                                            End If
                                        Next
                                    End If
                                End If

                            End If
                        End If
                    Next
                    If HostTagList.Count > m_SpBTags_To_Publish.Count Then
                        FoundTagToPublishChange = True
                        For Each KeyValuePair In HostTagList
                            If Not m_SpBTags_To_Publish.ContainsKey(KeyValuePair.Key) Then
                                m_SpBTags_To_Publish.Add(KeyValuePair.Key, KeyValuePair.Value)
                            Else
                                m_SpBTags_To_Publish(KeyValuePair.Key) = KeyValuePair.Value
                            End If
                        Next
                    End If

                    Dim RemoveTagFullTagPathList As New List(Of Object)
                    ' After the second pass every current host tag is stored, so a larger stored
                    ' count means some stored tags are no longer host tags. Their keys are
                    ' collected first and removed afterwards, because a dictionary cannot change
                    ' while it is being enumerated. Example: five stored and four current leave
                    ' one key to remove.
                    If HostTagList.Count < m_SpBTags_To_Publish.Count Then
                        FoundTagToPublishChange = True

                        For Each KeyValuePair In m_SpBTags_To_Publish
                            If Not HostTagList.ContainsKey(KeyValuePair.Key) Then
                                RemoveTagFullTagPathList.Add(KeyValuePair.Key)
                            End If
                        Next
                    End If

                    If RemoveTagFullTagPathList.Count > 0 Then
                        FoundTagToPublishChange = True


                        For Each Key_FullTagPath In RemoveTagFullTagPathList

                            m_SpBTags_To_Publish.Remove(CStr(Key_FullTagPath))


                        Next
                    End If

                    'Rebuild the data in the driver for publishing
                    If FoundTagToPublishChange Then
                        ' On any change, the three topic maps are rebuilt from scratch from
                        ' m_SpBTags_To_Publish. Birth and death lists are grouped by node birth
                        ' topic, and there is one SpBTopicToPublish per birth topic holding its
                        ' metrics. The local Confirm dictionaries record which topics and metrics
                        ' exist in this rebuild, so earlier duplicate errors can be cleared
                        ' afterwards.
                        Dim TagsToMonitorList As New List(Of String)

                        m_SpBTopics_To_Publish.Clear()
                        m_SpBBirthTopics_To_Publish.Clear()
                        m_SpBDeathTopics_To_Publish.Clear()
                        Dim ConfirmTopicsStillNeeded As New Dictionary(Of String, Object)
                        Dim ConfirmMetricsStillNeeded As New Dictionary(Of String, Object)
                        Dim ConfirmTopicNamesStillNeeded As New Dictionary(Of String, Object)
                        Dim ConfirmMetricsStillNeededLowCase As New Dictionary(Of String, Object)
                        Dim ConfirmMetricsForDuplicateCaseNeeded As New Dictionary(Of String, Object)
                        Dim ConfirmMetricForDuplicateTopicNeeded As New Dictionary(Of String, Object)
                        For Each KeyValuePair In m_SpBTags_To_Publish
                            TagsToMonitorList.Add(KeyValuePair.Key)
                            Dim TagValue As SpBTopicAndMetric = CType(KeyValuePair.Value, SpBTopicAndMetric)
                            Dim TopicValue As SpBTopicToPublish
                            Dim BirthTopicsToPublish As Dictionary(Of String, Object)
                            Dim DeathTopicsToPublish As SpBNodeDeathTopicToPublish
                            ' Both lists are keyed by the node birth topic. The first tag for a
                            ' node creates them, and the death entry records that node's death
                            ' topic.
                            If m_SpBBirthTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                BirthTopicsToPublish = CType(m_SpBBirthTopics_To_Publish(TagValue.NodeBirthTopic), Dictionary(Of String, Object))
                            Else
                                BirthTopicsToPublish = New Dictionary(Of String, Object)
                                m_SpBBirthTopics_To_Publish.Add(TagValue.NodeBirthTopic, BirthTopicsToPublish)
                            End If
                            If m_SpBDeathTopics_To_Publish.ContainsKey(TagValue.NodeBirthTopic) Then
                                DeathTopicsToPublish = CType(m_SpBDeathTopics_To_Publish(TagValue.NodeBirthTopic), SpBNodeDeathTopicToPublish)
                            Else

                                DeathTopicsToPublish = New SpBNodeDeathTopicToPublish(TagValue.NodeDeathTopic)
                                m_SpBDeathTopics_To_Publish.Add(TagValue.NodeBirthTopic, DeathTopicsToPublish)
                            End If
                            ' Only tags under a device add device birth and death topics to their
                            ' node's lists. Node-level tags leave the lists as they are.
                            If (TagValue.DeviceBirthTopic <> "") Then
                                If Not DeathTopicsToPublish.DeviceDeathList.ContainsKey(TagValue.DeviceDeathTopic) Then
                                    DeathTopicsToPublish.DeviceDeathList.Add(TagValue.DeviceDeathTopic, TagValue.DeviceDeathTopic)
                                End If
                                If Not BirthTopicsToPublish.ContainsKey(TagValue.DeviceBirthTopic) Then
                                    BirthTopicsToPublish.Add(TagValue.DeviceBirthTopic, TagValue.DeviceBirthTopic)
                                End If
                            End If
                            'Check for duplicate topics names that are exactly the same but with different case, Sparkplug B and MQTT case sensitive so it is possible to have 2 topic names the same but different values
                            If ConfirmTopicsStillNeeded.ContainsKey(TagValue.Topic.ToLower()) Then 'Check if the same topic has already been added 
                                ' Topics are compared in lower case to catch two topics that
                                ' differ only in letter case. The first spelling seen is stored,
                                ' and a later, different spelling is logged once and marked as
                                ' conflicting in this rebuild. Example: a/B and then a/b both map
                                ' to a/b; the stored a/B differs from a/b, so a/b is logged.
                                Dim AddedMy_Topic As String = CType(ConfirmTopicsStillNeeded.Item(TagValue.Topic.ToLower()), String)
                                If (TagValue.Topic <> AddedMy_Topic) Then
                                    'Found 2 topics that only differ in the case of some of the characters
                                    'Need to find the topic with the issue to log it
                                    If Not m_SpBDuplicateTopicList.ContainsKey(TagValue.Topic) Then
                                        m_SpBDuplicateTopicList.Add(TagValue.Topic, TagValue.Topic)
                                        OASLogs.LogSystemErrorWithStack(0, True, "Sparkplug B " & m_Name, "Duplicate Topic", TagValue.Topic, 1, "2 or more host tags sharing the same Host Group ID, Edge Node ID, and Device ID, one with upper case and one with lower case", False, False, "", New StackFrame(0, True))
                                    End If
                                    If Not ConfirmMetricForDuplicateTopicNeeded.ContainsKey(TagValue.Topic) Then
                                        ConfirmMetricForDuplicateTopicNeeded.Add(TagValue.Topic, TagValue.Topic)
                                    End If
                                End If
                            Else
                                ConfirmTopicsStillNeeded.Add(TagValue.Topic.ToLower(), TagValue.Topic)
                            End If
                            If Not ConfirmTopicNamesStillNeeded.ContainsKey(TagValue.Topic) Then
                                ConfirmTopicNamesStillNeeded.Add(TagValue.Topic, TagValue.Topic)
                            End If

                            'Check for duplicate topic metric path names that exist. Sparkplug B and MQTT support case sensitive and the same metric can be used n different 
                            'devices or nodes so check to make sure the full tag path name for the metric is unique
                            If ConfirmMetricsStillNeededLowCase.ContainsKey((TagValue.Topic + "/" + TagValue.Metric).ToLower()) Then
                                Dim My_Metric As String = CType(ConfirmMetricsStillNeededLowCase.Item((TagValue.Topic + "/" + TagValue.Metric).ToLower), String)
                                If My_Metric <> (TagValue.Topic + "/" + TagValue.Metric) Then
                                    If Not m_SpBDuplicateMetriceCaseList.ContainsKey(TagValue.Topic + "/" + TagValue.Metric) Then
                                        m_SpBDuplicateMetriceCaseList.Add(TagValue.Topic + "/" + TagValue.Metric, TagValue.Topic + "/" & TagValue.Metric)
                                        OASLogs.LogSystemErrorWithStack(0, True, "Sparkplug B " & m_Name, "Duplicate Metric Case", TagValue.Topic & "/" & TagValue.Metric, 1, "2 or more host tags sharing the same Host Group ID, Edge Node ID, Device ID, and Metric, one with upper case and one with lower case", False, False, "", New StackFrame(0, True))
                                    End If
                                    If Not ConfirmMetricsForDuplicateCaseNeeded.ContainsKey(TagValue.Topic + "/" + TagValue.Metric) Then
                                        ConfirmMetricsForDuplicateCaseNeeded.Add(TagValue.Topic + "/" + TagValue.Metric, TagValue.Topic + "/" + TagValue.Metric)
                                    End If
                                End If
                            Else
                                ConfirmMetricsStillNeededLowCase.Add((TagValue.Topic + "/" + TagValue.Metric).ToLower(), TagValue.Topic + "/" + TagValue.Metric)
                            End If
                            If Not ConfirmMetricsStillNeeded.ContainsKey(TagValue.Topic + "/" + TagValue.Metric) Then
                                ConfirmMetricsStillNeeded.Add(TagValue.Topic + "/" + TagValue.Metric, TagValue.Topic + "/" & TagValue.Metric)
                            End If


                            ' Within one birth topic a metric name may appear only once. The first
                            ' tag keeps the metric, and a later tag with the same name is logged
                            ' once as Duplicate Metric and its metric is not added. When a
                            ' topic/metric pair is added without conflict, any earlier Duplicate
                            ' Metric error for it is cleared with an OK entry.
                            If m_SpBTopics_To_Publish.ContainsKey(TagValue.BirthTopic) Then
                                TopicValue = CType(m_SpBTopics_To_Publish(TagValue.BirthTopic), SpBTopicToPublish)
                                'Detects when the metric name is used in a different format from previous use.
                                If TopicValue.MetricsList.ContainsKey(TagValue.Metric) Then
                                    If Not m_SpBDuplicateMetriceNameList.ContainsKey(TagValue.Topic + "/" + TagValue.Metric) Then
                                        m_SpBDuplicateMetriceNameList.Add(TagValue.Topic + "/" + TagValue.Metric, TagValue.Topic + "/" & TagValue.Metric)
                                        OASLogs.LogSystemErrorWithStack(0, True, "Sparkplug B " & m_Name, "Duplicate Metric", TagValue.Topic & "/" & TagValue.Metric, 1, "2 or more host tags sharing the same Host Group ID, Edge Node ID, Device ID and Metric Name", False, False, "", New StackFrame(0, True))
                                    End If
                                Else
                                    'Used to intial turn off 'Lock-up' of the system from bad configuration and then to remove the error if it is currently set 
                                    If m_SpBDuplicateMetriceNameList.Count > 0 AndAlso m_SpBDuplicateMetriceNameList.ContainsKey(TagValue.Topic + "/" + TagValue.Metric) Then
                                        m_SpBDuplicateMetriceNameList.Remove(TagValue.Topic + "/" + TagValue.Metric)
                                        OASLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Metric", TagValue.Topic & "/" & TagValue.Metric, 1, "OK", False, False, "")
                                    End If
                                    ' Each metric gets its own SpBValue built from the initial
                                    ' value's fields. The publish loop below updates this object
                                    ' in place when new values arrive.
                                    TopicValue.MetricsList.Add(TagValue.Metric, New SpBValue(TagValue.InitalSpBValue.DataType, TagValue.InitalSpBValue.Value, TagValue.InitalSpBValue.Quality, TagValue.InitalSpBValue.ULongTimestamp))
                                End If

                            Else
                                'Used to intial turn off 'Lock-up' of the system from bad configuration and then to remove the error if it is currently set 
                                If m_SpBDuplicateMetriceNameList.Count > 0 AndAlso m_SpBDuplicateMetriceNameList.ContainsKey(TagValue.Topic & "/" & TagValue.Metric) Then
                                    m_SpBDuplicateMetriceNameList.Remove(TagValue.Topic + "/" + TagValue.Metric)
                                    OASLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Metric", TagValue.Topic + "/" + TagValue.Metric, 1, "OK", False, False, "")
                                End If
                                ' The first tag for a birth topic creates the SpBTopicToPublish,
                                ' with its own metric as the first entry.
                                TopicValue = New SpBTopicToPublish(TagValue.Topic, TagValue.NodeBirthTopic, TagValue.BirthTopic, TagValue.DeathTopic, TagValue.Metric, TagValue.InitalSpBValue.DataType, TagValue.InitalSpBValue.Value, TagValue.InitalSpBValue.Quality, TagValue.InitalSpBValue.ULongTimestamp)
                                m_SpBTopics_To_Publish.Add(TagValue.BirthTopic, TopicValue)
                            End If
                        Next
                        ' Earlier Duplicate Metric errors whose topic/metric is absent from this
                        ' rebuild are cleared with an OK entry. Keys are collected first and
                        ' removed afterwards, because the dictionary cannot change while it is
                        ' being enumerated.
                        If m_SpBDuplicateMetriceNameList.Count > 0 Then

                            Dim ListOfMetricsToRemove As New List(Of Object)
                            For Each keyValuePair In m_SpBDuplicateMetriceNameList
                                'Check if metric is still in use, it can move if the node topic changes and
                                'Check if case issue is no long an issue
                                If Not ConfirmMetricsStillNeeded.ContainsKey(keyValuePair.Key) Then
                                    ListOfMetricsToRemove.Add(keyValuePair.Key)
                                End If
                            Next
                            'Used to intial turn off 'Lock-up' of the system from bad configuration and then to remove the error if it is currently set 
                            For Each Row In ListOfMetricsToRemove
                                If m_SpBDuplicateMetriceNameList.ContainsKey(CType(Row, String)) Then
                                    m_SpBDuplicateMetriceNameList.Remove(CType(Row, String))
                                    OASLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Metric", CType(Row, String), 1, "OK", False, False, "")
                                End If
                            Next
                        End If
                        'Used to intial turn off 'Lock-up' of the system from bad configuration and then to remove the error if it is currently set 
                        If m_SpBDuplicateMetriceCaseList.Count > 0 Then
                            ' A case error is cleared when its path no longer exists, or when it
                            ' still exists but was not found to conflict in this rebuild.
                            Dim ListOfMetricsCaseToRemove As New List(Of Object)
                            For Each keyValuePair In m_SpBDuplicateMetriceCaseList
                                'Check if metric is still in use, it can move if the node topic changes and
                                'Check if case issue is no long an issue
                                If Not ConfirmMetricsStillNeeded.ContainsKey(keyValuePair.Key) Then
                                    ListOfMetricsCaseToRemove.Add(keyValuePair.Key)
                                ElseIf Not ConfirmMetricsForDuplicateCaseNeeded.ContainsKey(keyValuePair.Key) Then
                                    ListOfMetricsCaseToRemove.Add(keyValuePair.Key)
                                End If
                            Next
                            For Each Row In ListOfMetricsCaseToRemove
                                If m_SpBDuplicateMetriceCaseList.ContainsKey(CType(Row, String)) Then
                                    m_SpBDuplicateMetriceCaseList.Remove(CType(Row, String))
                                    OASLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Metric Case", CType(Row, String), 1, "OK", False, False, "")
                                End If
                            Next
                        End If
                        'Used to intial turn off 'Lock-up' of the system from bad configuration and then to remove the error if it is currently set 
                        If m_SpBDuplicateTopicList.Count > 0 Then
                            ' Duplicate topic errors follow the same rule, using the exact topic
                            ' names and the conflict markers from this rebuild.
                            Dim ListOfTopicToRemove As New List(Of Object)
                            For Each keyValuePair In m_SpBDuplicateTopicList
                                'Check if metric is still in use, it can move if the node topic changes and
                                'Check if case issue is no long an issue
                                If Not ConfirmTopicNamesStillNeeded.ContainsKey(keyValuePair.Key) Then
                                    ListOfTopicToRemove.Add(keyValuePair.Key)
                                ElseIf Not ConfirmMetricForDuplicateTopicNeeded.ContainsKey(keyValuePair.Key) Then
                                    ListOfTopicToRemove.Add(keyValuePair.Key)

                                End If
                            Next
                            For Each Row In ListOfTopicToRemove
                                If m_SpBDuplicateTopicList.ContainsKey(CType(Row, String)) Then

                                    m_SpBDuplicateTopicList.Remove(CType(Row, String))
                                    OASLogs.LogSystemError(0, False, "Sparkplug B " & m_Name, "Duplicate Topic", CType(Row, String), 1, "OK", False, False, "")
                                End If
                            Next
                        End If
                        ' These keys, FullTagPath plus .Value, are the same ones the publish loop
                        ' below uses to match incoming SparkplugB TagIDs against
                        ' m_SpBTags_To_Publish.
                        ModuleCommon_Utils.AddDriverTagsToMonitor(m_Name, TagsToMonitorList.ToArray)
                        OASClientTags.RefreshTagsOnDriverClientTags(TagsToMonitorList.ToArray)

                    End If
                End If
            End If
        End If
        ' Queued rebirth requests become birth and death entries, each list under its own lock,
        ' and both lists are then emptied. A node request also queues the device births stored
        ' under its birth topic, even when its own birth was already queued. A device request
        ' whose birth topic is already queued adds nothing.
        If (m_SpBRebirthNodes.Count > 0) Or (m_SpBRebirthDevices.Count > 0) Then
            SyncLock m_SpBRebirthNodes
                For Each SpBTopics As SpBBirthAndDeathTopics In m_SpBRebirthNodes
                    If Not state.BirthTopicsToSend.ContainsKey(SpBTopics.BirthTopic) Then
                        If Not TagsToRebirth.ContainsKey(SpBTopics.DeathTopic) Then
                            TagsToRebirth.Add(SpBTopics.DeathTopic, SpBTopics.NodeBirthTopic)
                        End If
                        state.BirthTopicsToSend.Add(SpBTopics.BirthTopic, SpBTopics.NodeBirthTopic)
                    End If
                    If m_SpBBirthTopics_To_Publish.ContainsKey(SpBTopics.BirthTopic) Then
                        Dim BirthTopics As Dictionary(Of String, Object) = CType(m_SpBBirthTopics_To_Publish(SpBTopics.BirthTopic), Dictionary(Of String, Object))
                        For Each keyvalue2 In BirthTopics
                            If Not state.BirthTopicsToSend.ContainsKey(keyvalue2.Key) Then
                                state.BirthTopicsToSend.Add(keyvalue2.Key, SpBTopics.NodeBirthTopic)
                            End If
                        Next
                    End If
                Next
                m_SpBRebirthNodes.Clear()
            End SyncLock
            SyncLock m_SpBRebirthDevices
                For Each SpBTopics As SpBBirthAndDeathTopics In m_SpBRebirthDevices
                    If Not state.BirthTopicsToSend.ContainsKey(SpBTopics.BirthTopic) Then
                        state.BirthTopicsToSend.Add(SpBTopics.BirthTopic, SpBTopics.NodeBirthTopic)
                        If Not TagsToRebirth.ContainsKey(SpBTopics.DeathTopic) Then
                            TagsToRebirth.Add(SpBTopics.DeathTopic, SpBTopics.NodeBirthTopic)
                        End If
                    End If


                Next
                m_SpBRebirthDevices.Clear()
            End SyncLock
        End If

        'Send the SpBMessages
        If m_ValuesPublishedOnce Then

            ' Death messages are sent only after values have been published once. When the rebuild
            ' above cleared m_ValuesPublishedOnce in this call, none go out here. This method does
            ' not send the births collected in state.BirthTopicsToSend.
            Dim SpBMessages As New List(Of Object)
            ' Unlike the per-tag timestamps, state.CurrentTime is subtracted directly, with no UTC
            ' conversion.
            Dim CurrentTimeStamp As TimeSpan = state.CurrentTime.Subtract(OASTime.dt1970)
            Dim CurrentTimeStampInMilliseconds As ULong = CType(CurrentTimeStamp.TotalMilliseconds, ULong)
            For Each DeathTopic In TagsToRebirth


                Dim MyBirthTopic As String = DeathTopic.Key
                ' A death is sent only for a topic found in m_SpBBirthActive, and the entry is
                ' removed, so each active birth leads to at most one death from this loop. In this
                ' loop MyBirthTopic holds the death topic key.
                If m_SpBBirthActive.ContainsKey(MyBirthTopic) Then
                    'Add death message to send
                    m_SpBBirthActive.Remove(MyBirthTopic)
                    Dim MyNodeBirthTopic As String = CStr(DeathTopic.Value)
                    Dim ptrSeq As ULong = 0 'Using 0 as 255+1 = 0 so it is the same as 255 tp strt over
                    Dim MyPayload As New Com.Cirruslink.Sparkplug.Protobuf.Payload()
                    MyPayload.Timestamp = CurrentTimeStampInMilliseconds
                    ptrSeq = 0
                    ' The sequence number is kept per node birth topic in m_SpBNodeSeq and
                    ' advances by one for each death message sent for that node. Examples: no
                    ' entry gives 1, a stored 4 gives 5, and a stored 255 gives 0.
                    If (m_SpBNodeSeq.ContainsKey(MyNodeBirthTopic)) Then
                        ptrSeq = CType(m_SpBNodeSeq(MyNodeBirthTopic), ULong)
                    End If


                    'Either way still need to update the ptrSeq
                    ptrSeq = ptrSeq + 1
                    If ptrSeq > 255 Then ptrSeq = 0
                    MyPayload.Seq = ptrSeq
                    If (m_SpBNodeSeq.ContainsKey(MyNodeBirthTopic)) Then
                        m_SpBNodeSeq(MyNodeBirthTopic) = ptrSeq
                    Else
                        m_SpBNodeSeq.Add(MyNodeBirthTopic, ptrSeq)
                    End If


                    ' The message is published on the death topic with QoS AtMostOnce. It carries
                    ' the protobuf Payload serialized with ToByteArray, which is why
                    ' Google.Protobuf is imported.
                    Dim appMsg As New MQTTnet.MqttApplicationMessage()
                    appMsg.Topic = MyBirthTopic
                    appMsg.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                    appMsg.PayloadSegment = MyPayload.ToByteArray()
                    SpBMessages.Add(appMsg)

                End If

            Next

            If SpBMessages.Count > 0 Then
                Dim DataRows As New List(Of Object)
                For Each SpBMessage As MQTTnet.MqttApplicationMessage In SpBMessages
                    ' Each message is wrapped in a row with the command word SpB in slot 0, the
                    ' interface name in slot 1 and the message object in slot 2. All rows go to
                    ' MQTT_WriteValue in one call.
                    Dim DriverInfo(8) As Object
                    DriverInfo(0) = "SpB"
                    DriverInfo(1) = m_Name
                    DriverInfo(2) = SpBMessage
                    DataRows.Add(DriverInfo)
                Next
                MQTT_WriteValue(DataRows.ToArray)
            End If
        End If

        '#####################################################################################################################################
        state.StepNumber = 27

        ' Queued value changes are processed when the interface is enabled and at least one of
        ' these holds: selected-tag publishing, Sparkplug B Edge Node mode, or the Snowflake type.
        ' Otherwise the else branch at the end drains the queue and discards it, so changes do not
        ' pile up while publishing is off.
        If m_EnableToUse And (m_Publish_Selected_Tags Or (m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node) Or (m_Driver = DriverTypes.Snowflake)) Then

            Try
                Dim ListOfChanges As New List(Of Object)
                Dim DataRow() As Object
                ' The queue is drained up front. Any exception later in this block ends this
                ' cycle's processing, and rows already drained are not put back.
                While m_PublishDataQueue.TryDequeue(DataRow)
                    ListOfChanges.Add(DataRow)
                End While
                If ListOfChanges.Count > 0 Then
                    Dim DataRowArray() As Object = ListOfChanges.ToArray

                    Dim LogTransactionForChanges As Boolean = False
                    Dim ChangeLogRecordHasData As Boolean = False
                    Dim ChangeLogRecord As Text.StringBuilder

                    For Each DataRow In DataRowArray
                        ' Each dequeued row is a flat array of five-slot groups: tag ID, value,
                        ' quality, timestamp and OPC quality. Example: a 10-element row holds two
                        ' updates, with tag IDs at 0 and 5 and values at 1 and 6.
                        Dim MaxRow As Integer = CInt(DataRow.GetLength(0) / 5)
                        If MaxRow > 0 Then
                            For ptr As Integer = 0 To MaxRow - 1
                                Dim TagID As String = CStr(DataRow(ptr * 5))
                                Dim Value As Object
                                Dim Quality As Boolean
                                Dim TimeStamp As Date
                                Dim OPCQuality As Short
                                Dim TagDataRecord As ClassClientTagData
                                ' For SparkplugB, an update only changes the stored metric and
                                ' flags its topic for publishing. The bad-quality overrides and
                                ' publish queues below are not used on this path.
                                If m_Driver = DriverTypes.SparkplugB Then
                                    If m_SpBTags_To_Publish.ContainsKey(TagID) Then ' Make sure that the Tag value is in the list of Tags that are monitored
                                        Dim SpBData As SpBTopicAndMetric = CType(m_SpBTags_To_Publish(TagID), SpBTopicAndMetric)
                                        Quality = CBool(DataRow(ptr * 5 + 2))
                                        TimeStamp = CDate(DataRow(ptr * 5 + 3))
                                        Value = DataRow(ptr * 5 + 1)
                                        ' Booleans become 1 or 0 only when quality is good, so a
                                        ' bad-quality Boolean is passed on unchanged.
                                        If Quality AndAlso m_Publish_Boolean_As_Number AndAlso TypeOf Value Is Boolean Then
                                            Value = If(CBool(Value), 1, 0)
                                        End If
                                        OPCQuality = CType(DataRow(ptr * 5 + 4), Short)
                                        ' Updates whose birth topic or metric is missing from
                                        ' m_SpBTopics_To_Publish are dropped. Otherwise both
                                        ' update flags are set and the SpBValue is changed in
                                        ' place.
                                        If m_SpBTopics_To_Publish.ContainsKey(SpBData.BirthTopic) Then
                                            Dim Tagvalue As SpBTopicToPublish = CType(m_SpBTopics_To_Publish(SpBData.BirthTopic), SpBTopicToPublish)
                                            If Tagvalue.MetricsList.ContainsKey(SpBData.Metric) Then
                                                Tagvalue.NeedsMetricUpdate = True
                                                Tagvalue.NeedsPublish = True
                                                Dim my_spbvalue As SpBValue = CType(Tagvalue.MetricsList(SpBData.Metric), SpBValue)
                                                my_spbvalue.Quality = Quality
                                                Dim CurrentTimeStamp As TimeSpan
                                                ' The same UTC conversion and millisecond count as
                                                ' in the host tag scan above.
                                                If TimeStamp.Kind = DateTimeKind.Local Or TimeStamp.Kind = DateTimeKind.Unspecified Then
                                                    CurrentTimeStamp = TimeStamp.ToUniversalTime.Subtract(OASTime.dt1970)
                                                Else
                                                    CurrentTimeStamp = TimeStamp.Subtract(OASTime.dt1970)
                                                End If
                                                Dim CurrentTimeStampInMilliseconds As ULong = CType(CurrentTimeStamp.TotalMilliseconds, ULong)
                                                my_spbvalue.ULongTimestamp = CurrentTimeStampInMilliseconds
                                                my_spbvalue.Value = Value
                                            End If
                                        End If
                                    End If
                                Else
                                    If m_TagsMonitoredToPublish.ContainsKey(TagID) Then ' Make sure that the Tag value is in the list of Tags that are monitored
                                        Quality = CBool(DataRow(ptr * 5 + 2))
                                        TimeStamp = CDate(DataRow(ptr * 5 + 3))
                                        Value = DataRow(ptr * 5 + 1)
                                        If Quality AndAlso m_Publish_Boolean_As_Number AndAlso TypeOf Value Is Boolean Then
                                            Value = If(CBool(Value), 1, 0)
                                        End If
                                        OPCQuality = CType(DataRow(ptr * 5 + 4), Short)
                                        Dim TagValueHasBeenOveridden As Boolean = False

                                        ' Bad-quality updates are reshaped by
                                        ' m_Override_Value_When_Bad_Type before queuing. None
                                        ' queues the bad value as it is. Do_x_Not_x_Send drops it
                                        ' with Continue For. Set_x_To_x_Value replaces it with
                                        ' m_Value_When_Bad, Quality True and OPCQuality 192. The
                                        ' two Hold types are handled in the case that follows.
                                        If Not Quality Then
                                            Select Case m_Override_Value_When_Bad_Type
                                                Case ClassOASProperties.OverrideValueTypes.None
                                                    'Do not need to do anything
                                                Case ClassOASProperties.OverrideValueTypes.Do_x_Not_x_Send 'Do not send tag update with bad quality
                                                    If LogTransactionForChanges Then
                                                        TagValueHasBeenOveridden = True
                                                        ChangeLogRecordHasData = True
                                                        ChangeLogRecord.AppendLine("Tag: " & TagID & " Value was not included due to bad quality:  Quality: " & Quality.ToString & " Timestamp: " & TimeStamp.ToString)
                                                    End If
                                                    Continue For
                                                Case ClassOASProperties.OverrideValueTypes.Hold_x_Last_x_Value, ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set 'Hold_x_Last_x_Value
                                                    ' For the Hold types with a positive
                                                    ' m_Override_Value_Hold_Time in seconds, the first
                                                    ' bad update after a good one starts a hold, and bad
                                                    ' updates inside the window are not queued. Example
                                                    ' with 10 s: good at t0, bad at 100 starts the hold,
                                                    ' and bad at 105 is skipped. Bad at 112 is past the
                                                    ' window, so it removes the hold and is queued,
                                                    ' replaced by m_Value_When_Bad under
                                                    ' Hold_x_Then_x_Set.
                                                    If m_Override_Value_Hold_Time > 0 Then
                                                        'Check if it is published
                                                        If m_Last_Hold_Values.ContainsKey(TagID) Then
                                                            Dim my_holdValue As ClassHoldValue = CType(m_Last_Hold_Values(TagID), ClassHoldValue)
                                                            Dim hold_time As TimeSpan = state.CurrentTime.Subtract(my_holdValue.HoldTime)
                                                            ' The window test uses <=, so an update exactly
                                                            ' m_Override_Value_Hold_Time seconds after the hold
                                                            ' started is still suppressed.
                                                            If hold_time.TotalSeconds <= m_Override_Value_Hold_Time Then
                                                                'Using the held like
                                                                Value = my_holdValue.Value
                                                                Quality = my_holdValue.Quality
                                                                TimeStamp = my_holdValue.TimeStamp
                                                                OPCQuality = my_holdValue.OPCQuality
                                                                If LogTransactionForChanges Then
                                                                    TagValueHasBeenOveridden = True
                                                                    ChangeLogRecordHasData = True
                                                                    Try
                                                                        ChangeLogRecord.AppendLine("Tag: " & TagID & " Value was held due to bad quality to : " & Value.ToString & " Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                                    Catch
                                                                        ChangeLogRecord.AppendLine("Tag: " & TagID & " Value was held due to bad quality Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                                    End Try

                                                                End If
                                                                Continue For
                                                            Else
                                                                'The hold time has expired so now the value should go to the value has of what it should be
                                                                'Remove the held Last Value
                                                                m_Last_Hold_Values.Remove(TagID)
                                                                ' Once the window has passed, Hold_x_Then_x_Set
                                                                ' substitutes m_Value_When_Bad with good quality.
                                                                ' Hold_x_Last_x_Value queues the bad value
                                                                ' unchanged.
                                                                If m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set Then
                                                                    Quality = True
                                                                    Value = m_Value_When_Bad
                                                                    OPCQuality = 192
                                                                    If LogTransactionForChanges Then
                                                                        TagValueHasBeenOveridden = True
                                                                        ChangeLogRecordHasData = True
                                                                        Try
                                                                            ChangeLogRecord.AppendLine("Tag: " & TagID & " Value and Quality was overridden due to bad quality to : " & Value.ToString & " Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                                        Catch
                                                                            ChangeLogRecord.AppendLine("Tag: " & TagID & " Value and Quality was overridden due to bad quality Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                                        End Try

                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            ' A hold starts only when the last record queued for
                                                            ' this tag had good quality. With no earlier record,
                                                            ' or a bad one, the bad update falls through and is
                                                            ' queued as it is. The hold stores that last good
                                                            ' record, with the current time as its HoldTime.
                                                            If m_HoldPublishTagValues.ContainsKey(TagID) Then
                                                                Dim HoldData As ClassClientTagData = CType(m_HoldPublishTagValues(TagID), ClassClientTagData)
                                                                If HoldData.Quality Then
                                                                    'Add the tag value to the held list
                                                                    Dim my_holdValue As ClassHoldValue = New ClassHoldValue(TagID, HoldData.Value, HoldData.Quality, HoldData.TimeStamp, HoldData.OPCQuality, state.CurrentTime)
                                                                    m_Last_Hold_Values.Add(TagID, my_holdValue)
                                                                    If LogTransactionForChanges Then
                                                                        TagValueHasBeenOveridden = True
                                                                        ChangeLogRecordHasData = True
                                                                        Try
                                                                            ChangeLogRecord.AppendLine("Tag: " & TagID & " Value was held due to bad quality to : " & HoldData.Value.ToString & " Quality: " & HoldData.Quality.ToString & " TimeStamp: " & HoldData.TimeStamp.ToString)
                                                                        Catch
                                                                            ChangeLogRecord.AppendLine("Tag: " & TagID & " Value was held due to bad quality Quality: " & HoldData.Quality.ToString & " TimeStamp: " & HoldData.TimeStamp.ToString)
                                                                        End Try

                                                                    End If
                                                                    Continue For
                                                                End If
                                                            End If
                                                        End If
                                                    Else
                                                        ' With no hold time set, any existing hold is
                                                        ' discarded and the Hold types act at once.
                                                        ' Hold_x_Then_x_Set substitutes m_Value_When_Bad,
                                                        ' and Hold_x_Last_x_Value queues the bad value.
                                                        If m_Last_Hold_Values.ContainsKey(TagID) Then
                                                            'Remove the held Last Value
                                                            m_Last_Hold_Values.Remove(TagID)
                                                        End If
                                                        If m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set Then
                                                            Quality = True
                                                            Value = m_Value_When_Bad
                                                            OPCQuality = 192
                                                            If LogTransactionForChanges Then
                                                                TagValueHasBeenOveridden = True
                                                                ChangeLogRecordHasData = True
                                                                Try
                                                                    ChangeLogRecord.AppendLine("Tag: " & TagID & " Value and Quality was overridden due to bad quality to : " & Value.ToString & " Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                                Catch
                                                                    ChangeLogRecord.AppendLine("Tag: " & TagID & " Value and Quality was overridden due to bad quality Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                                End Try

                                                            End If
                                                        End If
                                                    End If
                                                Case ClassOASProperties.OverrideValueTypes.Set_x_To_x_Value
                                                    Quality = True
                                                    Value = m_Value_When_Bad
                                                    OPCQuality = 192
                                                    If LogTransactionForChanges Then
                                                        TagValueHasBeenOveridden = True
                                                        ChangeLogRecordHasData = True
                                                        Try
                                                            ChangeLogRecord.AppendLine("Tag: " & TagID & " Value and Quality was overridden due to bad quality to : " & Value.ToString & " Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                        Catch
                                                            ChangeLogRecord.AppendLine("Tag: " & TagID & " Value and Quality was overridden due to bad quality Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                        End Try

                                                    End If

                                            End Select

                                        Else 'Quality is good
                                            ' A good update ends any hold for the tag, so the next
                                            ' bad update can start a new one.
                                            If (m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Last_x_Value) OrElse (m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set) Then
                                                If m_Last_Hold_Values.ContainsKey(TagID) Then
                                                    'Remove the held Last Value
                                                    m_Last_Hold_Values.Remove(TagID)
                                                End If
                                            End If
                                        End If

                                        If LogTransactionForChanges AndAlso (Not TagValueHasBeenOveridden) Then
                                            ChangeLogRecordHasData = True
                                            Try
                                                If Quality Then
                                                    Try

                                                        ChangeLogRecord.AppendLine("Tag: " & TagID & " Value: " & Value.ToString & " Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                    Catch
                                                        ChangeLogRecord.AppendLine("Tag: " & TagID & " Value: could not convert to string Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)
                                                    End Try
                                                Else
                                                    ChangeLogRecord.AppendLine("Tag: " & TagID & " Value: bad quality value Quality: " & Quality.ToString & " TimeStamp: " & TimeStamp.ToString)

                                                End If

                                            Catch
                                            End Try

                                        End If

                                        TagDataRecord = New ClassClientTagData(TagID, Value, Quality, TimeStamp, OPCQuality)
                                        'Add the Tags information, inclulding, TagValue, Quality, and TimeStamp int the FIFO queue to publish
                                        'Only add the value to the queue if it is not already being pulblished
                                        If m_Publish_Latest_Value_Only OrElse (m_Driver = DriverTypes.AzureIoT And m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs And m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then
                                            If m_PublishTagValuesNewLastestValues.ContainsKey(TagID) Then
                                                m_PublishTagValuesNewLastestValues(TagID) = TagDataRecord
                                            Else
                                                m_PublishTagValuesNewLastestValues.Add(TagID, TagDataRecord)
                                            End If
                                        Else
                                            m_PublishTagValuesQueue.Enqueue(TagDataRecord)
                                        End If
                                        ' m_HoldPublishTagValues keeps the last record queued for
                                        ' each tag. The hold logic above reads its quality to
                                        ' decide whether a hold may start.
                                        If m_HoldPublishTagValues.ContainsKey(TagID) Then
                                            m_HoldPublishTagValues(TagID) = TagDataRecord
                                        Else
                                            m_HoldPublishTagValues.Add(TagID, TagDataRecord)
                                        End If
                                        ' When including tags for a period is on with a positive
                                        ' time, each record is also appended to that tag's history
                                        ' list. This method does not trim those lists.
                                        If m_Include_Tags_For_Period AndAlso m_Include_Tags_Time > 0 Then
                                            Dim TagIdList As List(Of Object)
                                            If m_HoldTagsForPeriod.ContainsKey(TagID) Then
                                                TagIdList = CType(m_HoldTagsForPeriod(TagID), List(Of Object))
                                            Else
                                                TagIdList = New List(Of Object)
                                                m_HoldTagsForPeriod.Add(TagID, TagIdList)
                                            End If
                                            TagIdList.Add(TagDataRecord)
                                        End If
                                    End If
                                End If
                            Next
                        End If
                    Next
                    If ChangeLogRecordHasData Then
                        OASLogs.LogTransaction("Driver Interface: " & m_Name & " Data Received to Publish" & vbCrLf & ChangeLogRecord.ToString())
                    End If
                End If


                ' Holds whose window has passed with no further update are released here, on every
                ' cycle. A record is queued as if a value had arrived: m_Value_When_Bad with good
                ' quality and OPCQuality 192 for Hold_x_Then_x_Set. Otherwise it is Nothing with
                ' bad quality and OPCQuality 0. Either way it is stamped with
                ' state.CurrentTimeForUpdates.
                If (m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Last_x_Value) OrElse (m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set) Then
                    If m_Last_Hold_Values.Count > 0 Then
                        For Each HoldValue As ClassHoldValue In m_Last_Hold_Values.Values
                            ' A released hold stays in m_Last_Hold_Values until a later update for
                            ' the tag removes it. The Released flag keeps it from being released a
                            ' second time meanwhile.
                            If Not HoldValue.Released Then
                                ' The strict greater-than pairs with the <= window test above, so
                                ' a given elapsed time counts either as inside the window or as
                                ' expired, not both.
                                If state.CurrentTime.Subtract(HoldValue.HoldTime).TotalSeconds > m_Override_Value_Hold_Time Then
                                    HoldValue.Released = True
                                    Dim ReleaseTagId As String = HoldValue.TagName
                                    Dim ReleaseValue As Object
                                    Dim ReleaseQuality As Boolean
                                    Dim ReleaseTimeStamp As Date
                                    Dim ReleaseOPCQuality As Short
                                    If m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set Then
                                        ReleaseQuality = True
                                        ReleaseValue = m_Value_When_Bad
                                        ReleaseTimeStamp = state.CurrentTimeForUpdates
                                        ReleaseOPCQuality = 192
                                    Else
                                        ReleaseValue = Nothing
                                        ReleaseQuality = False
                                        ReleaseTimeStamp = state.CurrentTimeForUpdates
                                        ReleaseOPCQuality = 0
                                    End If
                                    Dim ReleaseDataRecord As ClassClientTagData = New ClassClientTagData(ReleaseTagId, ReleaseValue, ReleaseQuality, ReleaseTimeStamp, ReleaseOPCQuality)
                                    'Add the Tags information, inclulding, TagValue, Quality, and TimeStamp int the FIFO queue to publish
                                    'Only add the value to the queue if it is not already being pulblished
                                    If m_Publish_Latest_Value_Only OrElse (m_Driver = DriverTypes.AzureIoT And m_Azure_Type = ClassOASProperties.AzureTypes.Event_x_Hubs And m_Schema_Type <> ClassOASProperties.SchemaTypes.None) Then
                                        If m_PublishTagValuesNewLastestValues.ContainsKey(ReleaseTagId) Then
                                            m_PublishTagValuesNewLastestValues(ReleaseTagId) = ReleaseDataRecord
                                        Else
                                            m_PublishTagValuesNewLastestValues.Add(ReleaseTagId, ReleaseDataRecord)
                                        End If
                                    Else
                                        m_PublishTagValuesQueue.Enqueue(ReleaseDataRecord)
                                    End If
                                    If m_HoldPublishTagValues.ContainsKey(ReleaseTagId) Then
                                        m_HoldPublishTagValues(ReleaseTagId) = ReleaseDataRecord
                                    Else
                                        m_HoldPublishTagValues.Add(ReleaseTagId, ReleaseDataRecord)
                                    End If

                                    If m_Include_Tags_For_Period AndAlso m_Include_Tags_Time > 0 Then
                                        Dim TagIdList As List(Of Object)
                                        If m_HoldTagsForPeriod.ContainsKey(ReleaseTagId) Then
                                            TagIdList = CType(m_HoldTagsForPeriod(ReleaseTagId), List(Of Object))
                                        Else
                                            TagIdList = New List(Of Object)
                                            m_HoldTagsForPeriod.Add(ReleaseTagId, TagIdList)
                                        End If
                                        TagIdList.Add(ReleaseDataRecord)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                Dim ExceptionNotUsed As Exception = ex
            End Try

        Else
            ' Drained rows are discarded here.
            Dim VarType() As Object
            Do While m_PublishDataQueue.TryDequeue(VarType)
            Loop
        End If

    End Sub

End Class
