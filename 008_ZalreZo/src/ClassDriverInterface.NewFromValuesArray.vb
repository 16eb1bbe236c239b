' Turns one saved record of a driver interface's settings back into field values, then brings
' settings from older saves up to their current meaning. Reading is one straight pass: a block for
' each version reads its entries in stored order, and steps after the reads derive newer fields
' from older ones or raise values that sit below a floor. Besides its own fields, it can set two
' shared flags, OASOPCUA.OverrideCertificate and OASDrivers.ADriverPropertyChanged. It may also
' write a log entry when reading fails or succeeds again. Because the index is ByRef, several
' records packed into one array can be read by calling this constructor repeatedly with the same
' index variable.
Imports System.Runtime.Serialization

Partial Public Class ClassDriverInterface
    Implements ISerializable
    Implements IDriverInterface

#Region "Constructors"

    ''' <summary>
    ''' Rebuilds one driver interface from a flat list of saved values. ValuesArray holds this
    ''' record's entries in a fixed order, starting at IndexWithinArray with the version number.
    ''' IndexWithinArray is ByRef, so on return it points at the first entry after this record
    ''' and the caller can read the next one. Each field is read only from the version that
    ''' added it, so the order here must match the written order exactly. One entry read too few
    ''' or too many shifts every later field. New fields belong at the end under a new version
    ''' test. The constructor never throws: any exception is logged and leaves an object holding
    ''' whatever was read before the failure.
    ''' </summary>
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer)

        ' Declared outside the Try because a variable declared inside a Try block is not in scope
        ' after End Try. The realignment after the block needs this starting position even when
        ' reading failed part way.
        Dim StartingIndexWithinArray As Integer
        ' -1 marks a record with no stored length (versions before 9). The realignment at the
        ' end is then skipped and the index stays wherever reading stopped.
        Dim LocalDataLength As Integer = -1

        ' Every read below sits inside this one Try. An index past the end of the array, or an
        ' entry that cannot convert to its field's type, jumps straight to the Catch. Fields after
        ' the failing entry then keep the values the object already held.
        Try
            ' Taken before any entry is read, so the realignment after the Try has a correct base
            ' even if the very first read throws.
            StartingIndexWithinArray = IndexWithinArray
            ' Scratch Integer reused throughout the method. It first holds the legacy driver
            ' number, then each setting that is converted to a whole number before assignment. Its
            ' value at any point is just the last entry read through it.
            Dim TypeNumber As Integer
            ' The version decides which fields are present. Files newer than the highest
            ' version tested below (107) still load: the known fields are read and the rest of
            ' the record is skipped using the stored length.
            Dim VersionNumber As Integer = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            ' For a file saved below version 9, the second entry is already the name, so no length
            ' is consumed here.
            If VersionNumber >= 9 Then
                ' From version 9 the record carries its own length, counted from the version
                ' entry itself. At the end this length is used to jump past the whole record.
                ' That skips fields written by a newer version than this code knows, and the
                ' rest of a record whose reading failed.
                LocalDataLength = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' The name is read before any version-dependent field, so log entries from a later
            ' failure carry it.
            m_Name = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            ' Consumed for every version so the layout stays the same. From version 24 its value
            ' plays no part in choosing the driver, because the driver is then read by name, and
            ' TypeNumber is overwritten two entries later by the connection setting.
            TypeNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            ' From version 24 the driver is stored by name.
            If VersionNumber >= 24 Then
                ' The stored name is taken as it stands. It is not checked against the names the
                ' numeric mapping below produces, so any non-empty text is kept.
                m_Driver = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' An empty stored driver name falls back to Modbus.
                If m_Driver = "" Then m_Driver = "Modbus"
            Else
                ' Files before version 24 store the driver as a number. Numbers not listed
                ' here leave m_Driver unchanged, and 5 and 12 both map to AzureIoT.
                Select Case TypeNumber
                    ' For example, a version 20 file whose type entry is 0 loads the driver
                    ' "Modbus", and one whose entry is 2 loads "ABClassic".
                    Case 0
                        m_Driver = "Modbus"
                    Case 1
                        m_Driver = "ABLogix"
                    Case 2
                        m_Driver = "ABClassic"
                    ' A version 7 file holding type 3 gets "Siemens" here. That is what lets the
                    ' rack and slot copy further down take that file's backplane and slot values.
                    Case 3 'Siemens
                        m_Driver = "Siemens"
                    Case 4
                        m_Driver = "MQTT"
                    Case 5 'Azure IoT
                        m_Driver = "AzureIoT"
                    Case 6 'AWS IoT Gateway
                        m_Driver = "AWSIoTGateway"
                    Case 7 'CAN Bus
                        m_Driver = "CANBus"
                    Case 11 'OPC UA Server
                        m_Driver = "OPCUA"
                    Case 12 'Azure IoT
                        m_Driver = "AzureIoT"
                End Select
            End If
            ' Read through the Integer TypeNumber, so the stored entry must convert to a whole
            ' number before it becomes the field's value. The other numbered settings below
            ' use the same pattern.
            TypeNumber = ValuesArray(IndexWithinArray)
            m_Connection = TypeNumber : IndexWithinArray += 1
            TypeNumber = ValuesArray(IndexWithinArray)
            m_Simulation = TypeNumber : IndexWithinArray += 1
            ' Direct assignments from the Object array, like this one, rely on Visual Basic's
            ' implicit conversion to the field's type. An entry that cannot convert throws and
            ' ends the read at that point.
            m_IPAddress = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            ' Read for every version. Its value also feeds the MQTT port for files before 41
            ' and the failover port for files before 45.
            m_TCPPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            m_SerialPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            TypeNumber = ValuesArray(IndexWithinArray)
            ' These three settings follow the serial port number in files of every version. This
            ' constructor applies no range check to them, so a stored 0 loads as 0.
            m_NumberOfRetries = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            m_NumberOfBadMessagesToOffline = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            m_CheckToReturnToOnlineRate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            ' Version 2 added five serial line settings, each converted through TypeNumber. A file
            ' saved at version 1 skips this and every later version block, so all those fields
            ' keep their initial values.
            If VersionNumber >= 2 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                m_SerialType = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_BaudRate = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_DataBits = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Parity = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_StopBits = TypeNumber : IndexWithinArray += 1
            End If
            ' Version 3 added eleven entries, in this order: ABLogix and ABClassic processor
            ' types, backplane, slot, a rack-zero flag, gateway, the AB driver choice, two
            ' timeouts, and two AB TCP ports.
            If VersionNumber >= 3 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                m_ABLogixProcessorType = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_ABClassicProcessorType = TypeNumber : IndexWithinArray += 1
                ' m_Backplane and m_Slot are read here for every file from version 3. For Siemens
                ' files before version 8, they are also the source of the Siemens rack and slot
                ' further down.
                m_Backplane = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Slot = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim LocalRackZero As Boolean = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Gateway = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_ABDriver = TypeNumber : IndexWithinArray += 1
                m_TransactionTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_ConnectionTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AB_CSP_TCPPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AB_EIP_TCPPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Applies to every version, including files before 3 that never store this value,
            ' so the timeout is never below 1000 after loading. For example, a stored 250
            ' becomes 1000.
            If m_TransactionTimeout < 1000 Then m_TransactionTimeout = 1000 'Minimum of 1 second
            ' Version 4 added the Modbus Ethernet type, converted through TypeNumber like the
            ' other numbered settings.
            If VersionNumber >= 4 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                m_ModbusEthernetType = TypeNumber : IndexWithinArray += 1
            End If
            ' m_Simulate is a separate field from m_Simulation read earlier. Each has its own
            ' entry: m_Simulation in every version, m_Simulate only from version 5.
            If VersionNumber >= 5 Then
                m_Simulate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' The Siemens processor type first appears in version 7 and is converted through
            ' TypeNumber.
            If VersionNumber >= 7 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                m_SiemensProcessorType = TypeNumber : IndexWithinArray += 1
            End If
            ' From version 8 the Siemens rack and slot have entries of their own, so the copy from
            ' backplane and slot in the Else branch does not run.
            If VersionNumber >= 8 Then
                m_SiemensRack = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SiemensSlot = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            Else 'this is for compatibility when upgrading the version 7 files
                ' Must run after the version 3 block has read m_Backplane and m_Slot. For a
                ' Siemens driver in an older file these become the rack and slot. Other
                ' drivers keep the Siemens defaults.
                If m_Driver = "Siemens" Then
                    ' For example, a version 7 Siemens file with backplane 0 and slot 2 loads rack
                    ' 0 and slot 2.
                    m_SiemensRack = m_Backplane
                    m_SiemensSlot = m_Slot
                End If
            End If
            ' Files from version 11 store the channel count here. Files before version 10 neither
            ' store nor skip anything at this point.
            If VersionNumber >= 11 Then
                m_ChannelsPerDriverInterface = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            Else
                ' Version 10 stored one entry here that is not read. Version 11 and later
                ' store the channel count in the same place.
                If VersionNumber >= 10 Then
                    IndexWithinArray += 1
                End If
            End If
            ' Version 12 added four entries: an SSL flag, a user name, a password and a last-will
            ' value. m_SSL also decides which port replaces a leftover 502 in the MQTT port
            ' upgrade after the reads.
            If VersionNumber >= 12 Then
                m_SSL = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_UserName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Password = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_LastWill = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Keep-alive and reconnect times, two entries, both from version 13.
            If VersionNumber >= 13 Then
                m_KeepAliveTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_ReconnectTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Version 14 added four Azure IoT entries: device ID, connection string, hub URL and a
            ' transport converted through TypeNumber.
            If VersionNumber >= 14 Then
                m_AzureIoTDeviceID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureIoTConnectionString = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureIoTHubURL = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_AzureIoTTransport = TypeNumber : IndexWithinArray += 1
            End If
            ' Version 15 added four entries: certificate path, private key path, endpoint and AWS
            ' broker port. A broker port of 502 is moved to 8883 after all reads.
            If VersionNumber >= 15 Then
                m_CertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_PrivateKeyFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_IoTEndPoint = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AWSBrokerPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Version 16 added the RTS enable flag and a timeout, in that order.
            If VersionNumber >= 16 Then
                m_RTSEnable = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Timeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 17 Then
                ' The OPC UA server entry is read for version 17 and every later version.
                m_OPCUAServer = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Only version 17 stored one extra entry after the OPC UA server; it is
                ' skipped so later fields line up.
                If VersionNumber = 17 Then IndexWithinArray += 1
            End If
            If VersionNumber >= 18 Then
                ' Version 18 added the use-security flag and the domain name override. The
                ' override read here is the value the non-empty test just below checks.
                m_OPCUAUseSecurity = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUADomainNameSecurityOverride = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Only ever sets OverrideCertificate to True; nothing in this constructor sets it
            ' back.
            If m_OPCUADomainNameSecurityOverride <> "" Then
                'Added 20191217 because dialog box may not get the property page
                OASOPCUA.OverrideCertificate = True
            End If

            ' The client ID first appears in version 19.
            If VersionNumber >= 19 Then
                m_ClientID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 20 Then
                ' Version 20 and later store one entry here that is not read.
                IndexWithinArray += 1
            End If
            If VersionNumber >= 21 Then
                ' Converted to Boolean as it is read. An entry that cannot convert therefore
                ' throws even for version 82 and later, where the flag does not set the
                ' authentication type.
                Dim LocalConnectByName As Boolean = ValuesArray(IndexWithinArray)
                ' Before version 82 there is no stored authentication type, so a set
                ' connect-by-name flag maps to Username authentication. A clear flag leaves
                ' the type as it was. The entry is consumed in either case.
                If VersionNumber < 82 Then
                    If LocalConnectByName Then m_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                End If
                IndexWithinArray += 1
                ' The OPC UA user name and password follow the connect-by-name entry, in that
                ' order.
                m_OPCUAUsername = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Version 22 added the Modbus type, converted through TypeNumber, followed by the
            ' slave device address.
            If VersionNumber >= 22 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                m_ModbusType = TypeNumber : IndexWithinArray += 1
                m_ModbusSlaveDeviceAddress = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' The Siemens link type first appears in version 23, as one entry converted through
            ' TypeNumber.
            If VersionNumber >= 23 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                m_SiemensLinkType = TypeNumber : IndexWithinArray += 1
            End If

            If VersionNumber >= 30 Then
                'For backwards compatibility, read separate property values and add to dictionary for driver
                Dim LowLevelCount As Integer = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Each low-level driver takes two entries, a name and its property dictionary.
                ' Entries are addressed by offset from the loop counter, and the index moves
                ' on only after the loop. So an exception from the dictionary conversion or
                ' from Add drops that one pair without shifting later fields. For example, a
                ' count of 3 covers 6 entries. A failure reading the name itself is not caught
                ' here and ends the whole read.
                For LowLevelLoop As Integer = 0 To LowLevelCount - 1
                    ' The name is at an even offset from the block start and its dictionary is at
                    ' the following odd offset.
                    Dim LowLevelDriverName As String = ValuesArray(IndexWithinArray + LowLevelLoop * 2)
                    Try
                        Dim LowLevelDriverPropertyValues As Dictionary(Of String, Object) = ValuesArray(IndexWithinArray + LowLevelLoop * 2 + 1)
                        m_UDIProperties.Add(LowLevelDriverName, LowLevelDriverPropertyValues)
                    Catch
                    End Try
                Next
                ' For example, with the block starting at entry 100 and a count of 2, the names
                ' sit at 100 and 102 and the dictionaries at 101 and 103. The index then moves to
                ' 104. A count of 0 reads nothing and leaves the index where it was.
                IndexWithinArray += LowLevelCount * 2
            End If
            If VersionNumber >= 31 Then
                ' The machine name first appears in version 31.
                m_UDIMachineName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 32 Then
                ' One entry for the MQTT buffer timeout, from version 32.
                m_MQTTBufferTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 33 Then
                ' One entry for the maximum number of buffered MQTT messages, from version 33.
                m_MQTTMaxBufferMessages = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 34 Then
                'Buffered messages is obsolete
                IndexWithinArray += 1
            End If
            ' One entry for the Modbus delay between packets, from version 35.
            If VersionNumber >= 35 Then
                m_ModbusDelayBetweenPackets = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' The OPC UA endpoint first appears in version 36.
            If VersionNumber >= 36 Then
                m_OPCUAEndPoint = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 37 Then
                ' When this flag is set, the certificate override check just below turns the
                ' shared OASOPCUA override on.
                m_AllowInvalidCertificate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' A set flag turns OverrideCertificate on, and nothing here turns it off.
            If m_AllowInvalidCertificate Then
                'Added 20191217 because dialog box may not get the property page
                OASOPCUA.OverrideCertificate = True
            End If
            ' Versions 38 and 39 each added one entry at this point; both are skipped.
            If VersionNumber >= 38 Then
                IndexWithinArray += 1
            End If
            If VersionNumber >= 39 Then
                IndexWithinArray += 1
            End If
            If VersionNumber >= 40 Then
                ' Version 40 added five MTConnect entries, in this order: enable, add tags
                ' automatically, add system tags, type and live data URL.
                m_MTConnect_Enable = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_MTConnect_AddTagsAutomatically = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim LocalMTConnect_AddSystemTags As String = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim LocalMTConnect_Type As String = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_MTConnect_LiveDataUrl = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            ' Version 41 and later store the MQTT port followed by one entry that is skipped.
            If VersionNumber >= 41 Then
                m_MQTTPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                IndexWithinArray += 1
            Else
                'Added 20241014 - For compatibility when upgrading from earlier versions, MQTTPort is read from TCPport when version prior to 41,
                '   but not for version 41 or higher, where the setting for MQTT Port will be stored within the file.
                If m_TCPPortNumber <> 502 AndAlso (m_Driver = "MQTT" Or m_Driver = "SparkplugB") Then
                    m_MQTTPort = m_TCPPortNumber
                End If
            End If
            If VersionNumber >= 42 Then
                ' Version 42 added five OPC UA timing settings. Four of them, all but the session
                ' timeout, are raised to fixed minimums after all reads, so a stored value below
                ' the floor does not survive loading.
                m_OPCUAWatchdogTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUASessionTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAWatchdogCycleTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAReconnectDelay = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAReconnectTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 43 Then
                ' m_EnableSingleWrite is a separate field from m_SingleWrite in version 52 and
                ' m_EnableMultipleWrite in version 73. Each has its own entry.
                m_EnableSingleWrite = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 44 Then
                ' The serial port name first appears in version 44.
                m_SerialPortName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 45 Then
                ' The failover block holds 36 entries in a fixed order. Its serial, Azure and
                ' PFX-free certificate settings mirror the primary ones read earlier. Any entry
                ' added or removed here shifts every field from version 46 onward.
                m_EnableFailover = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_IPAddress = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_TCPPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_SerialPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                ' The failover serial settings are converted through TypeNumber in the same way as
                ' the primary ones.
                m_Failover_BaudRate = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Failover_DataBits = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Failover_Parity = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Failover_StopBits = TypeNumber : IndexWithinArray += 1
                m_Failover_Backplane = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_Slot = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Failover_AB_CSP_TCPPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AB_EIP_TCPPortNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_SiemensRack = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_SiemensSlot = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_UserName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_Password = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Failover_AzureIoTDeviceID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureIoTConnectionString = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureIoTHubURL = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Failover_AzureIoTTransport = TypeNumber : IndexWithinArray += 1
                m_Failover_CertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_PrivateKeyFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_IoTEndPoint = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AWSBrokerPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_RTSEnable = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Failover_OPCUAServer = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_OPCUAUseSecurity = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' One entry at this position is skipped for every version from 45.
                IndexWithinArray += 1
                ' Read without advancing, exactly like the primary connect-by-name entry. The
                ' increment after the version test moves past it.
                Dim LocalConnectByName As Boolean = ValuesArray(IndexWithinArray)
                ' Same mapping as the primary connection, for the failover authentication
                ' type.
                If VersionNumber < 82 Then
                    If LocalConnectByName Then m_Failover_OPCUAAuthenticationType = ClassOASProperties.OPCUAAuthenticationTypes.Username
                End If
                IndexWithinArray += 1
                m_Failover_OPCUAUsername = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_OPCUAPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_OPCUAEndPoint = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Failover_MTConnect_LiveDataUrl = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                ' Same layout as the primary from version 41: the failover MQTT port is followed
                ' by one entry that is not read.
                m_Failover_MQTTPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                IndexWithinArray += 1
                ' The failover serial port name is the last entry of the failover block.
                m_Failover_SerialPortName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

            Else
                ' Files before version 45 have no failover settings, so the failover takes the
                ' primary port, rack, slot and MQTT port. This must stay after the Siemens
                ' rack copy and the MQTT port upgrade above, or the failover would get the
                ' values before conversion.
                m_Failover_TCPPortNumber = m_TCPPortNumber
                m_Failover_SiemensRack = m_SiemensRack
                m_Failover_SiemensSlot = m_SiemensSlot

                ' For example, a version 40 MQTT file with TCP port 1884 first gets MQTT port 1884
                ' from the earlier step, and then the failover gets 1884 here.
                m_Failover_MQTTPort = m_MQTTPort

            End If
            If VersionNumber >= 46 Then
                ' The interval first appears in version 46.
                m_Interval = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 47 Then
                ' The OPC UA default namespace index first appears in version 47.
                m_OPCUADefaultNamespaceIndex = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 48 Then
                ' The store-and-forward flag first appears in version 48.
                m_EnableStoreAndForward = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 49 Then
                ' Version 49 added four entries: the create-certificate flag and PFX path for the
                ' primary, then the same pair for the failover.
                m_CreateCertificate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_PFXCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Failover_CreateCertificate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_PFXCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 50 Then
                ' One entry each from versions 50, 51 and 52 follows: write latest value only,
                ' read after write and single write.
                m_WriteLatestValueOnly = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 51 Then
                m_ReadAfterWrite = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 52 Then
                m_SingleWrite = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 53 Then
                ' Version 53 takes 14 entries plus two for each published tag: a flag, a count,
                ' the tag pairs and then twelve publish settings. For example, 3 tags make 20
                ' entries.
                m_Publish_Selected_Tags = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim LocalTagsPublishCount As Integer = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim LocalTagList As New List(Of Object)
                For LocalLoop = 0 To LocalTagsPublishCount - 1
                    ' Each published tag takes two entries, name then alias; for example, 4
                    ' tags use 8 entries.
                    Dim LocalTagName As String = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                    Dim LocalAlias As String = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                    ' Each name and alias pair is wrapped in a ClassTagNamesWithAlias before it
                    ' goes into the list.
                    Dim LocalTagNameWithAlias As New ClassTagNamesWithAlias(LocalTagName, LocalAlias)
                    LocalTagList.Add(LocalTagNameWithAlias)
                Next
                ' With a count of 0 this makes an empty array, not Nothing.
                ReDim m_Tags_To_Publish(LocalTagList.Count - 1)
                ' The list is copied into the array sized just above, so the array holds the tags
                ' in stored order.
                LocalTagList.CopyTo(m_Tags_To_Publish, 0)
                ' The array passed through ClassPublishTagRules.CollapseDuplicates replaces the
                ' one just built. The stored field is that call's result, not the raw copy.
                m_Tags_To_Publish = ClassPublishTagRules.CollapseDuplicates(m_Tags_To_Publish)
                m_Publish_Tag_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Value_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Include_Quality = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Quality_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Include_Timestamp = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Timestamp_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Timestamp_Format = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Interval = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Latest_Value_Only = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_All_Tags_As_One_Topic = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Topic_ID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Include_All_Tags_Each_Publish = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 54 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                ' The publish timestamp type first appears in version 54, converted through
                ' TypeNumber.
                m_Publish_Timestamp_Type = TypeNumber : IndexWithinArray += 1
            End If

            If VersionNumber >= 55 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                ' Version 55 added four entries: publish type, trigger tag, digital trigger type
                ' and time of day. The two types are converted through TypeNumber.
                m_Publish_Type = TypeNumber : IndexWithinArray += 1
                m_Publish_Trigger_Tag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Publish_Digital_Trigger_Type = TypeNumber : IndexWithinArray += 1
                ' A Nothing entry yields a zero TimeSpan.
                m_Publish_Time_of_Day = If(ValuesArray(IndexWithinArray), New TimeSpan) : IndexWithinArray += 1
            End If
            If VersionNumber >= 56 Then
                ' Version 56 added four OPC UA timeouts. The publish timeout among them is raised
                ' to at least 60 after all reads.
                m_OPCUAOperationTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAPublishTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUASecureChannelTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAMaxKeepAliveTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 57 Then

                ' Version 57 added three OPC UA subscription settings: lifetime, maximum
                ' notifications per publish and priority.
                m_OPCUALifetime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAMaxNotificationsPerPublish = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAPriority = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

            End If
            If VersionNumber >= 58 Then
                ' Version 58 added 44 Kafka entries: 30 for the primary connection, then 14 for
                ' the failover. The failover part covers only the bootstrap servers and the
                ' security, SASL and SSL settings, so producer tuning has no failover copy.
                m_Kafka_BootstrapServers = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Kafka_SecurityProtocol = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Kafka_SaslMechanism = TypeNumber : IndexWithinArray += 1
                m_Kafka_SaslUsername = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SaslPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslCaLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslCaPem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Kafka_Acks = TypeNumber : IndexWithinArray += 1
                m_Kafka_BatchNumMessages = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_BatchSize = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_ClientId = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Kafka_CompressionType = TypeNumber : IndexWithinArray += 1
                m_Kafka_LingerMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_MaxInFlight = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_MessageMaxBytes = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_MessageTimeoutMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_QueueBufferingMaxKbytes = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_QueueBufferingMaxMessages = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_RequestTimeoutMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SocketConnectionSetupTimeoutMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SocketKeepaliveEnable = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SocketTimeoutMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslCertificateLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslCertificatePem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslKeyLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslKeyPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslKeyPem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslKeystoreLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SslKeystorePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_TransactionTimeoutMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Kafka_Failover_BootstrapServers = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Kafka_Failover_SecurityProtocol = TypeNumber : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Kafka_Failover_SaslMechanism = TypeNumber : IndexWithinArray += 1
                m_Kafka_Failover_SaslUsername = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SaslPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslCaLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslCaPem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslCertificateLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslCertificatePem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslKeyLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslKeyPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslKeyPem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslKeystoreLocation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SslKeystorePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 59 Then 'Kafka AutoCreate Topics
                ' Version 59 added four entries. The last one, the maximum tags per publish, is
                ' not limited to Kafka.
                m_Kafka_AutomaticallyCreateTopics = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_ReplicationFactor = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_NumberPartitions = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_MaxTagsPerPublish = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 60 Then 'MQTT ProtocolVersion
                ' Converted through a local Integer rather than TypeNumber, with the same effect.
                Dim LocalType As Integer = ValuesArray(IndexWithinArray)
                m_MQTTProtcolVersion = LocalType : IndexWithinArray += 1
            End If
            If VersionNumber >= 61 Then 'Azure IoT Type and AMQP, MQTT and Kafka Transport
                Dim LocalType As Integer = ValuesArray(IndexWithinArray)
                ' The Azure type uses the same local Integer conversion as the MQTT protocol
                ' version above.
                m_Azure_Type = LocalType : IndexWithinArray += 1
            End If
            If VersionNumber >= 62 Then 'Driver Enable, Enable By Tag, Quality System Tag
                ' Version 62 added four entries: enable, enable by tag, the enable tag name and
                ' good quality when disabled.
                m_Enable = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_EnableByTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_EnableTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_GoodQualityWhenDisabled = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 63 Then 'Comm Properties
                ' Version 63 added 18 entries as nine pairs, each a setting followed by its tag
                ' name. The last pair is the count reset.
                m_Comm_BadCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadReadCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadReadCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadTimeTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadWriteCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadWriteCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodReadCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodReadCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodTimeTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodWriteCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodWriteCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_CountReset = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_CountResetTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 64 Then 'AddTagsAutomatically property
                ' Version 64 added four entries: host, failover host and add tags automatically,
                ' then one entry that the index passes over.
                m_Host = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_Host = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AddTagsAutomatically = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                IndexWithinArray += 1
            End If
            If VersionNumber >= 65 Then 'SpB part 1
                Dim CheckIfEnabled As Boolean = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Version 65 added four entries. The last three are the group, edge node and
                ' device ID filters.
                m_Publish_SpB_Group_ID_Filter = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_SpB_Edge_Node_ID_Filter = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_SpB_Device_ID_Filter = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 66 Then
                ' From version 66 the three filter arrays are taken as stored, so a stored Nothing
                ' stays Nothing.
                m_SpBFilterGroups = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SpBFilterEdgeNodes = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SpBFilterDevices = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            Else
                ' Files before version 66 get empty filter arrays rather than Nothing. Newer
                ' files keep whatever array was stored.
                m_SpBFilterGroups = New String() {}
                m_SpBFilterEdgeNodes = New String() {}
                m_SpBFilterDevices = New String() {}
            End If
            If VersionNumber >= 67 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                ' Version 67 added three entries: SCADA host mode, SCADA host ID and version. The
                ' two numbered ones go through TypeNumber.
                m_SpBSCADAHostMode = TypeNumber : IndexWithinArray += 1
                m_SpBSCADAHostID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_SpBVersion = TypeNumber : IndexWithinArray += 1
            End If
            If VersionNumber >= 68 Then
                ' Version 68 added nine payload entries. Only the payload timestamp type is
                ' converted through TypeNumber.
                m_Publish_Payload_Name = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Include_Payload_Timestamp = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Payload_Timestamp_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_Publish_Payload_Timestamp_Type = TypeNumber : IndexWithinArray += 1
                m_Publish_Payload_Timestamp_Format = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Include_Payload_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Payload_Id_Name = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Payload_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Publish_Values_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 69 Then
                ' The reorder timeout first appears in version 69.
                m_SpBReorderTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If

            If VersionNumber >= 70 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                ' The SpB mode first appears in version 70, converted through TypeNumber.
                m_SpBMode = TypeNumber : IndexWithinArray += 1

            End If
            If VersionNumber >= 71 Then
                ' Version 71 added the PFX certificate password for the primary, then for the
                ' failover.
                m_PFXCertificatePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_PFXCertificatePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

            End If
            If VersionNumber >= 72 Then
                ' One entry each from versions 72 and 73: publish on startup and enable multiple
                ' write.
                m_Publish_On_Startup = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 73 Then
                m_EnableMultipleWrite = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 74 Then
                ' The index moves on before the assignment here, unlike most numbered settings,
                ' but the result is the same.
                TypeNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Schema_Type = TypeNumber
                ' Twelve text entries follow: six Azure Event Hub and schema settings for the
                ' primary, then the same six for the failover.
                m_AzureEventHubHost = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureTenantId = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureClientId = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureClientSecret = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureSchemaGroup = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AzureSchemaGUID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

                m_Failover_AzureEventHubHost = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureTenantId = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureClientId = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureClientSecret = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureSchemaGroup = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzureSchemaGUID = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 75 Then
                TypeNumber = ValuesArray(IndexWithinArray)
                ' Version 75 added 27 database entries. Two are converted through TypeNumber: the
                ' database provider and the MySQL SSL mode.
                m_DBProvider = TypeNumber : IndexWithinArray += 1
                m_DBServerName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_UseTagValueForDBServerName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_TagForDBServerName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBEnableSSL = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBSSLCertificate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBSSLKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray)
                m_MySQLSSLMode = TypeNumber : IndexWithinArray += 1
                m_CassandraPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_PostgreSQLPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SQLServerPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OraclePort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_mySQLPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_MariaDBPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OracleUseTNSNamesFile = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OracleTNSNamesFolder = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DatabaseName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_UseTagValueForDatabaseName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_TagForDatabaseName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_UseWinNTAuthentication = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBUserName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_TrustServerCertificate = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBConnectTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBReconnectTime = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DBTimeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_DisableWritingNullValues = ValuesArray(IndexWithinArray) : IndexWithinArray += 1

            End If
            If VersionNumber >= 76 Then
                ' One entry each from versions 76 and 77: allow writes and retain messages.
                m_AllowWrites = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 77 Then
                m_RetainMessages = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 78 Then
                ' Version 78 added the Azure partition key for the primary, then for the failover.
                m_AzurePartitionKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_AzurePartitionKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 79 Then
                ' Version 79 added six server certificate entries, three for the primary and then
                ' three for the failover.
                m_ServerCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_ServerPFXCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_ServerPFXCertificatePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_ServerCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_ServerPFXCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_ServerPFXCertificatePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 80 Then
                ' One entry each from versions 80 and 81: disable endpoint validation and session
                ' expiry interval.
                m_OPCUADisableEndpointValidation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 81 Then
                m_SessionExpiryInterval = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 82 Then
                ' From version 82 the stored authentication type replaces anything derived
                ' from the connect-by-name flags above, for both primary and failover.
                TypeNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAAuthenticationType = TypeNumber
                ' The PFX path and password for the primary come right after its authentication
                ' type. The failover trio follows in the same order.
                m_OPCUAPFXCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_OPCUAPFXCertificatePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                TypeNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_OPCUAAuthenticationType = TypeNumber
                m_Failover_OPCUAPFXCertificateFilePath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Failover_OPCUAPFXCertificatePassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 83 Then
                ' One entry each from versions 83 to 86: offline on error, two include-tags
                ' settings, last in first out and disable Nagle.
                m_OfflineOnError = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 84 Then
                m_Include_Tags_For_Period = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Include_Tags_Time = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 85 Then
                m_LastInFirstOut = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 86 Then
                m_DisableNagle = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 87 Then
                ' Version 87 stores only an on/off flag. For exactly version 87, a set flag
                ' maps to Set_x_To_x_Value. The flag entry is consumed from 87 on, and the
                ' value-when-bad follows it.
                Dim LocalOverrideValueWhenBad As Boolean = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' For example, a version 87 file with the flag set loads Set_x_To_x_Value. In a
                ' version 88 file the same flag is still consumed, but the numeric type read next
                ' decides the value.
                If VersionNumber < 88 Then
                    'For Compatibility with older versions
                    If LocalOverrideValueWhenBad Then m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Set_x_To_x_Value
                End If
                ' The value when bad follows the flag in every version from 87.
                m_Value_When_Bad = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 88 Then
                ' From version 88 the override type is stored as a number and replaces the
                ' flag mapping above.
                TypeNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Override_Value_When_Bad_Type = TypeNumber
                ' The hold time first appears in version 88, right after the numeric override
                ' type.
                m_Override_Value_Hold_Time = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 89 Then
                ' From version 89 the type is also stored by name, and a recognised name
                ' replaces the number read for version 88. An unrecognised name leaves the
                ' numeric value in place.
                Dim LocalOverrideType As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                ' For example, a version 89 file storing the number for None and the name
                ' "Hold_x_Last_x_Value" loads Hold_x_Last_x_Value, because the name is read last.
                Select Case LocalOverrideType
                    Case "None"
                        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.None
                    Case "Do_x_Not_x_Send"
                        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Do_x_Not_x_Send
                    Case "Hold_x_Last_x_Value"
                        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Last_x_Value
                    Case "Set_x_To_x_Value"
                        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Set_x_To_x_Value
                    Case "Hold_x_Then_x_Set"
                        m_Override_Value_When_Bad_Type = ClassOASProperties.OverrideValueTypes.Hold_x_Then_x_Set
                End Select
            End If
            If VersionNumber >= 90 Then
                ' One entry each from versions 90 and 92 to 93 sit around the excluded metrics:
                ' subscribe, payload timestamp in each value, and include topic ID.
                m_SpBSubscribe = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 91 Then
                m_SpBExcludeMetrics = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            Else
                ' Files before version 91 likewise get an empty excluded-metrics array.
                m_SpBExcludeMetrics = New String() {}
            End If
            If VersionNumber >= 92 Then
                m_Publish_Include_Payload_Timestamp_In_Each_Value = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 93 Then
                m_Publish_Include_Topic_Id = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 94 Then
                ' From version 94 the TLS version is stored as a number and converted through
                ' TypeNumber.
                TypeNumber = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_TLSVersion = TypeNumber
            Else
                ' Files before version 94 default to TLS 1.2.
                m_TLSVersion = ClassOASProperties.TLSVersions.TLS12
            End If
            If VersionNumber >= 95 Then
                ' Publish Boolean as number first appears in version 95.
                m_Publish_Boolean_As_Number = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 96 Then
                ' Version 96 added six entries as three pairs of a status value and its tag name:
                ' bad, good and buffering.
                m_Comm_Bad = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BadTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_Good = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_GoodTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_Buffering = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Comm_BufferingTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 97 Then
                ' Version 97 added nine Kafka entries. The output format is fifth and is matched
                ' by name.
                m_Kafka_EnableSchemaRegistry = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SchemaRegistryUrl = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SchemaRegistryUsername = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SchemaRegistryApiKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' The format is matched by name, accepting both the enum member name and the
                ' plain spelling. Anything else, including an empty entry, falls back to
                ' Default. The Select reads without advancing, so the index moves on after it;
                ' the other name-matched settings below follow the same pattern.
                Select Case CStr(ValuesArray(IndexWithinArray))
                    Case "Default"
                        m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Default
                    Case "ISA95Lite", "ISA_y_95_x_Lite"
                        m_OutputFormat = ClassOASProperties.KafkaOutputFormats.ISA_y_95_x_Lite
                    Case "CustomAvroSchema", "Custom_x_AVRO_x_Schema"
                        m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Custom_x_AVRO_x_Schema
                    Case Else
                        m_OutputFormat = ClassOASProperties.KafkaOutputFormats.Default
                End Select
                IndexWithinArray += 1
                ' The Avro schema, batched messages, schema map and subject name follow the output
                ' format in that order.
                m_AvroSchema = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_BatchedMessages = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AvroSchemaMap = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_SchemaSubjectName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 98 Then
                'SnowFlake Settings
                Select Case CStr(ValuesArray(IndexWithinArray))
                    Case "REST_x_API", "REST API", "RESTAPI"
                        m_Snowflake_TransportType = ClassOASProperties.SnowflakeTransportTypes.REST_x_API
                    Case Else
                        ' Every stored value, recognised or not, gives REST_x_API.
                        m_Snowflake_TransportType = ClassOASProperties.SnowflakeTransportTypes.REST_x_API
                End Select
                IndexWithinArray += 1
                ' The account identifier, host override and user sit between the transport type
                ' and the authentication type.
                m_Snowflake_AccountIdentifier = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_AccountHostOverride = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_User = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Unrecognised authentication names fall back to Key_x_Pair_x_JWT.
                Select Case CStr(ValuesArray(IndexWithinArray))
                    Case "Key_x_Pair_x_JWT", "Key Pair JWT", "KeyPairJWT"
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
                    Case "Programmatic_x_Access_x_Token", "Programmatic Access Token", "ProgrammaticAccessToken"
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Programmatic_x_Access_x_Token
                    Case Else
                        m_Snowflake_AuthType = ClassOASProperties.SnowflakeAuthTypes.Key_x_Pair_x_JWT
                End Select
                IndexWithinArray += 1
                ' Fifteen entries sit between the authentication type and the compression name,
                ' from the private key PEM to the maximum latency.
                m_Snowflake_PrivateKeyPem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_PrivateKeyPath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_PrivateKeyPassphrase = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_ProgrammaticAccessToken = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_IngestHostOverride = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Database = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_SchemaName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Table = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Pipe = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_ChannelName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_CreateTableIfMissing = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_FailOnUncommittedRows = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_ColumnMap = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_MaxRequestBytes = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_MaxLatencyMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Unrecognised compression names fall back to Gzip.
                Select Case CStr(ValuesArray(IndexWithinArray))
                    Case "None"
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.None
                    Case "Gzip"
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
                    Case "Zstd"
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Zstd
                    Case Else
                        m_Snowflake_Compression = ClassOASProperties.SnowflakeCompressionTypes.Gzip
                End Select
                IndexWithinArray += 1
                ' Five entries sit between the compression and the validation error action:
                ' timeout, retries, backoff and the two validation settings.
                m_Snowflake_RequestTimeoutMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_MaxRetries = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_RetryBackoffMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_EnableValidation = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_ValidationInterval = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Unrecognised actions fall back to Raise_x_System_x_Error.
                Select Case CStr(ValuesArray(IndexWithinArray))
                    Case "Log_x_Only", "Log Only", "LogOnly"
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Log_x_Only
                    Case "Raise_x_System_x_Error", "Raise System Error", "RaiseSystemError"
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
                    Case "Raise_x_And_x_Set_x_Comm_x_Bad", "Raise And Set Comm Bad", "RaiseAndSetCommBad"
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_And_x_Set_x_Comm_x_Bad
                    Case Else
                        m_Snowflake_ValidationErrorAction = ClassOASProperties.SnowflakeValidationErrorActions.Raise_x_System_x_Error
                End Select
                IndexWithinArray += 1
                ' Ten entries as five pairs, each a validation value followed by its tag name.
                m_Snowflake_Validation_RowsInserted = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_RowsInsertedTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_RowsErrorCount = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_RowsErrorCountTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_LastErrorMessage = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_LastErrorMessageTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_LatencyMs = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_LatencyMsTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_LastCommittedOffset = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Validation_LastCommittedOffsetTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                ' Eleven failover entries follow. They cover account, user, key, token, database,
                ' schema, table and pipe, but have no ingest host, channel, compression or
                ' validation settings of their own.
                m_Snowflake_Failover_AccountIdentifier = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_AccountHostOverride = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_User = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_PrivateKeyPem = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_PrivateKeyPath = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_PrivateKeyPassphrase = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_ProgrammaticAccessToken = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_Database = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_SchemaName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_Table = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Snowflake_Failover_Pipe = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 99 Then
                ' Version 99 added three failover schema registry entries: URL, user name and API
                ' key.
                m_Kafka_Failover_SchemaRegistryUrl = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SchemaRegistryUsername = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Kafka_Failover_SchemaRegistryApiKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 100 Then
                ' One entry each from versions 100 and 101 to 101 follow: force Avro binary, then
                ' monitor failover and the failover state tag.
                m_Kafka_ForceAvroBinary = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 101 Then
                m_MonitorFailover = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_FailoverStateTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 102 Then
                ' Version 102 added 16 SNMP entries. The version and the two protocol settings are
                ' parsed by name, and the rest are assigned directly.
                m_SNMP_Port = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim SnmpVersionValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedSnmpVersion As ClassOASProperties.SNMPVersions
                ' Parsed by name, ignoring case. If the text does not parse, the field keeps
                ' its current value. Enum.TryParse also accepts a numeric string, even one
                ' with no named member. The same rule holds for every TryParse below.
                If [Enum].TryParse(Of ClassOASProperties.SNMPVersions)(SnmpVersionValue, True, ParsedSnmpVersion) Then
                    m_SNMP_Version = ParsedSnmpVersion
                End If
                ' The read and write community values follow the version, then the v3 user.
                m_SNMP_ReadCommunity = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_WriteCommunity = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_V3User = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim SnmpAuthValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedSnmpAuth As ClassOASProperties.SNMPAuthProtocols
                If [Enum].TryParse(Of ClassOASProperties.SNMPAuthProtocols)(SnmpAuthValue, True, ParsedSnmpAuth) Then
                    m_SNMP_V3AuthProtocol = ParsedSnmpAuth
                End If
                m_SNMP_V3AuthPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim SnmpPrivValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedSnmpPriv As ClassOASProperties.SNMPPrivProtocols
                If [Enum].TryParse(Of ClassOASProperties.SNMPPrivProtocols)(SnmpPrivValue, True, ParsedSnmpPriv) Then
                    m_SNMP_V3PrivProtocol = ParsedSnmpPriv
                End If
                m_SNMP_V3PrivPassword = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_V3ContextName = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_MaxOidsPerRequest = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_MaxRepetitions = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_Timeout = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_ReceiveTraps = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SNMP_TrapPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 103 Then
                ' Version 103 added nine entries: MongoDB and InfluxDB ports, the InfluxDB version
                ' parsed by name, four InfluxDB settings, then a URL and a secret key.
                m_MongoDBPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_InfluxDBPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                Dim InfluxVersionValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedInfluxVersion As ClassOASProperties.VersionTypes
                If [Enum].TryParse(Of ClassOASProperties.VersionTypes)(InfluxVersionValue, True, ParsedInfluxVersion) Then
                    m_InfluxDBVersion = ParsedInfluxVersion
                End If
                m_InfluxDBUrl = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_InfluxDBBucket = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_InfluxDBOrg = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_InfluxDBToken = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Url = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_SecretKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 104 Then
                ' Version 104 added four entries: region, cluster, access key and Redshift port.
                m_AmazonRegion = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_Cluster = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_AccessKey = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_RedshiftPort = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
            End If
            If VersionNumber >= 105 Then
                ' Version 105 added force failover by tag and the tag name. The name is converted
                ' with CStr rather than by implicit conversion.
                m_ForceFailoverByTag = ValuesArray(IndexWithinArray) : IndexWithinArray += 1
                m_ForceFailoverTag = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
            End If

            If VersionNumber >= 106 Then
                ' Version 106 added 17 oBIX entries. Text settings use CStr, numbers use CInt,
                ' flags use CBool, and the enum settings are parsed by name.
                m_oBIX_LobbyUrl = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_Failover_oBIX_LobbyUrl = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim oBIXVersionValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedOBIXVersion As ClassOASProperties.oBIXVersions
                If [Enum].TryParse(Of ClassOASProperties.oBIXVersions)(oBIXVersionValue, True, ParsedOBIXVersion) Then
                    m_oBIX_Version = ParsedOBIXVersion
                End If
                Dim oBIXBindingValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedOBIXBinding As ClassOASProperties.oBIXBindings
                If [Enum].TryParse(Of ClassOASProperties.oBIXBindings)(oBIXBindingValue, True, ParsedOBIXBinding) Then
                    m_oBIX_Binding = ParsedOBIXBinding
                End If
                Dim oBIXEncodingValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedOBIXEncoding As ClassOASProperties.oBIXEncodings
                If [Enum].TryParse(Of ClassOASProperties.oBIXEncodings)(oBIXEncodingValue, True, ParsedOBIXEncoding) Then
                    m_oBIX_Encoding = ParsedOBIXEncoding
                End If
                Dim oBIXReadModeValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedOBIXReadMode As ClassOASProperties.oBIXReadModes
                If [Enum].TryParse(Of ClassOASProperties.oBIXReadModes)(oBIXReadModeValue, True, ParsedOBIXReadMode) Then
                    m_oBIX_ReadMode = ParsedOBIXReadMode
                End If
                ' CInt and CBool throw on text that is not a number or Boolean, which ends the
                ' read through the outer Catch. CInt rounds a fraction ending in .5 to the
                ' nearest even number, so 2.5 becomes 2.
                m_oBIX_WatchLease = CInt(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_MaxItemsPerRequest = CInt(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_ImportAlarms = CBool(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_AlarmSubjectHref = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim oBIXAlarmTypeValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedOBIXAlarmType As ClassOASProperties.AEAlarmTypes
                If [Enum].TryParse(Of ClassOASProperties.AEAlarmTypes)(oBIXAlarmTypeValue, True, ParsedOBIXAlarmType) Then
                    m_oBIX_AlarmType = ParsedOBIXAlarmType
                End If
                Dim oBIXAlarmGroupSourceValue As String = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                Dim ParsedOBIXAlarmGroupSource As ClassOASProperties.oBIXAlarmGroupSources
                If [Enum].TryParse(Of ClassOASProperties.oBIXAlarmGroupSources)(oBIXAlarmGroupSourceValue, True, ParsedOBIXAlarmGroupSource) Then
                    m_oBIX_AlarmGroupSource = ParsedOBIXAlarmGroupSource
                End If

                ' The alarm group, group child and priority child names follow the group source,
                ' then the default priority and remote acknowledgement.
                m_oBIX_AlarmGroup = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_AlarmGroupChild = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_AlarmPriorityChild = CStr(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_AlarmDefaultPriority = CInt(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
                m_oBIX_AlarmAckRemote = CBool(ValuesArray(IndexWithinArray)) : IndexWithinArray += 1
            End If
            If VersionNumber >= 107 Then
                ' Version 107 added nine BACnet entries, each converted explicitly. Because each
                ' increment sits on its own line after the conversion, a conversion that throws
                ' leaves the index on the failing entry. The stored-length realignment after the
                ' Try then moves the index to the end of the record.
                m_BACnet_LocalAddress = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_LocalPort = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_UseBBMD = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_BBMDAddress = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_BBMDTimeToLive = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_DiscoveryCacheLifetime = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_EnableCOV = CBool(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_COVLifetime = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                m_BACnet_MaxObjectsPerRead = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
            End If
            'To repair driver interface files that have a corrupted OPCUA Watchdog timer from a bug between June 19 (did get above 56) and the code checkin of July 5, Version 8.4.2.1
            '   OPCUA_WatchdogTimeOut (60 minimum)
            '   OPCUA_WatchdogCycleTime (30 minimum)
            '   OPCUA_ReconnectDelayTime (10 minimum)
            '   OPCUA_ReconnectTimeout (60 minimum)
            '   OPCUA_PublishTimeout (60 minimum)

            'Upgrade corruption code to repair values loaded from version 56 or higher>  if < minimum then set to minimum
            If m_OPCUAWatchdogTimeout < 60 Then m_OPCUAWatchdogTimeout = 60
            ' These minimums apply whatever the version. Files that never stored these
            ' settings also come out at the minimums; for example, a reconnect delay of 0
            ' becomes 10 and a publish timeout of 0 becomes 60.
            If m_OPCUAWatchdogCycleTime < 30 Then m_OPCUAWatchdogCycleTime = 30
            ' The four OPC UA minimums run in this fixed order. Each test sees only its own field,
            ' so none depends on another.
            If m_OPCUAReconnectDelay < 10 Then m_OPCUAReconnectDelay = 10
            If m_OPCUAReconnectTimeout < 60 Then m_OPCUAReconnectTimeout = 60
            If m_OPCUAPublishTimeout < 60 Then m_OPCUAPublishTimeout = 60

            'Upgrade for MQTT from Version 14 to 41
            If m_MQTTPort = 502 Then
                ' A port still at 502 gets a standard MQTT port: 8883 when SSL is on, 1883
                ' otherwise. This also runs for version 41 and later files, so a stored 502 is
                ' always replaced.
                If m_SSL = True Then
                    ' For example, a version 20 file with SSL on and an MQTT port of 502 loads
                    ' 8883. With SSL off it loads 1883.
                    m_MQTTPort = 8883
                Else
                    m_MQTTPort = 1883
                End If
            End If
            ' The AWS broker port goes from 502 to 8883 whatever the SSL setting.
            If m_AWSBrokerPort = 502 Then
                m_AWSBrokerPort = 8883
            End If
            ' For example, a version 40 file whose MQTT port came out as 502 passes 502 to the
            ' failover before the primary upgrade runs. This test then gives the failover the same
            ' 1883 or 8883 as the primary.
            If m_Failover_MQTTPort = 502 Then
                ' The failover port follows the primary m_SSL setting; no separate failover
                ' SSL value is read here.
                If m_SSL = True Then
                    m_Failover_MQTTPort = 8883
                Else
                    m_Failover_MQTTPort = 1883
                End If
            End If
            ' Like the primary AWS broker port, a failover value of 502 becomes 8883 whatever the
            ' SSL setting.
            If m_Failover_AWSBrokerPort = 502 Then
                m_Failover_AWSBrokerPort = 8883
            End If

            ' Set on every read that completes, whether or not anything was upgraded. It is
            ' skipped when an exception occurs.
            OASDrivers.ADriverPropertyChanged = True 'Set flag that there was a low level change, so needs to be saved and then update drivers

            ' m_SystemErrorConfig08 records that a configuration error was logged. A
            ' successful read logs the recovery and clears it.
            If m_SystemErrorConfig08 Then
                m_SystemErrorConfig08 = False
                ' Uses the same source, name, category and code 8 as the failure entry in the
                ' Catch. It differs in the second argument and in the message, which ends in OK.
                OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 008", 8, "ClassDriverInterface: Constructor New: OK", False, False, "")
            End If

        Catch ex As Exception
            ' Logged only when the flag is not already set, so repeated failures give a single
            ' entry until a successful read clears it.
            If Not m_SystemErrorConfig08 Then
                m_SystemErrorConfig08 = True
                ' The message carries the exception's text, and a stack frame for the current
                ' method, with file information, is passed along for the log.
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 008", 8, "ClassDriverInterface: Constructor New: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
        End Try
        ' Runs outside the Try, so it also applies after an exception. For example, a record
        ' starting at entry 40 with a stored length of 300 always leaves IndexWithinArray at
        ' 340, however many entries were actually read.
        If LocalDataLength > -1 Then IndexWithinArray = StartingIndexWithinArray + LocalDataLength

    End Sub

#End Region

End Class
