Imports System.Threading
Imports ZalreZo.OPCDriverClient
Imports System.Net.Sockets
Imports System.Text
Imports NormeTra.UaBase
Imports NormeTra.UaServer
Imports System.BitConverter
Imports NModbus
Imports NModbus.Device
Imports NModbus.IO
Imports NModbus.Extensions.Enron
Imports Google.Protobuf
Imports OpcV1
Imports System.Buffers.Binary
Partial Public Class ClassDriverInterfaceRuntime

    Private Sub TimerStep_ProcessData(ByVal state As DriverRuntimeState)

        If Me.m_Driver = DriverTypes.Modbus Then

            If m_ModbusDriverInterface IsNot Nothing Then

                Dim lngDeviceNumber As Int32
                Dim MemoryType As ClassParameterModbusTag.ModbusMemoryTypes
                Dim lngStartAddress As UInt16
                Dim lngNumberOfPoints As UInt16
                Dim lngRow As Int32
                Dim lngColumn As Int32
                Dim MemoryTypeDictionary As Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)
                Dim AddressDictionary As Dictionary(Of String, Object)
                Dim AddressUpdateObject As ClassDriverInterfaceModbusRuntimeObjects
                Dim SerialUpdateListForAddresses As List(Of Object)
                Dim SerialUpdateObject As ClassDriverInterfaceModbusRuntimeAddressUpdate
                Dim lngSerialAddress As Int32
                Dim ModbusBitData As Boolean()
                Dim ModbusRegisterData As UInt16()
                Dim ModbusU32RegisterData As UInt32()
                Dim booModbusEnron32Bit As Boolean = False

                For Each DeviceEntry As KeyValuePair(Of Int32, Dictionary(Of ClassParameterModbusTag.ModbusMemoryTypes, Object)) In Me.m_ModbusDriverInterface.ModbusDevicesOrderedList

                    lngDeviceNumber = DeviceEntry.Key
                    MemoryTypeDictionary = DeviceEntry.Value

                    For Each MemoryTypeDictionaryEntry As KeyValuePair(Of ClassParameterModbusTag.ModbusMemoryTypes, Object) In MemoryTypeDictionary

                        MemoryType = MemoryTypeDictionaryEntry.Key
                        AddressDictionary = MemoryTypeDictionaryEntry.Value

                        For Each AddressDictionaryEntry As KeyValuePair(Of String, Object) In AddressDictionary

                            lngColumn = AddressDictionaryEntry.Key
                            AddressUpdateObject = AddressDictionaryEntry.Value

                            If AddressUpdateObject.TimeToPoll(state.CurrentTime) Then
                                ' Poll the device

                                For lngRow = 0 To AddressUpdateObject.ListOfStartingAddressesForPoll.Count - 1

                                    Dim yesNeedsRefresh As Boolean = False

                                    m_ModbusReadWasDeviceException = False
                                    m_ModbusReadWasAddressError = False

                                    Dim SerialUpdateDictionary As SortedDictionary(Of Integer, List(Of Object)) = DirectCast(AddressUpdateObject.ListOfUpdates(lngRow), SortedDictionary(Of Integer, List(Of Object)))

                                    If CInt(AddressUpdateObject.ListOfStartingAddressesForPoll(lngRow)) < 0 Then
                                        'Error
                                        yesNeedsRefresh = True
                                        m_ModbusReadWasAddressError = True
                                        If m_SystemErrorModbusComm03 = False Then
                                            m_SystemErrorModbusComm03 = True
                                            OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 003", 3, "Modbus Comm Failure: Start Address is invalid as a negative number.  Use Zero Based Addressing or set Modbus Address greater than 0", False, False, "", New StackFrame(0, True))
                                            OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "003", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Start Address is invalid as a negative number.  Use Zero Based Addressing or set Modbus Address greater than 0", True, 0)
                                        End If

                                    Else

                                        If m_SystemErrorModbusComm03 = True Then
                                            m_SystemErrorModbusComm03 = False
                                            OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 003", 3, "Modbus Comm OK", False, False, "")
                                            OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "003", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                        End If

                                        lngStartAddress = AddressUpdateObject.ListOfStartingAddressesForPoll(lngRow)
                                        lngNumberOfPoints = AddressUpdateObject.ListOfLengthForPoll(lngRow)

                                        Try

                                            Dim DeviceID As Byte = lngDeviceNumber

                                            If (m_Connection = ConnectionTypes.Ethernet Or m_Connection = ConnectionTypes.Serial) And Me.m_EnableToUse = True Then

                                                If Me.m_FakeModbusComm Then

                                                    Thread.Sleep(100)

                                                    Select Case MemoryType

                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus

                                                            ModbusBitData = New Boolean((lngNumberOfPoints - 1)) {}

                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.InputRegister, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister

                                                            ModbusRegisterData = New UInt16((lngNumberOfPoints - 1)) {}

                                                            Dim lngValue As UInt16
                                                            lngValue = DateTime.Now.Second
                                                            For lngSerialAddress = 0 To ModbusRegisterData.GetLength(0) - 1
                                                                ModbusRegisterData(lngSerialAddress) = lngValue
                                                            Next

                                                    End Select

                                                Else

                                                    Select Case MemoryType

                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus

                                                            Select Case state.LocalSerialType
                                                                Case SerialTypes.RTU, SerialTypes.ASCII, SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                                                    'Serial

                                                                    Select Case m_ModbusType
                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            If m_Connection = ConnectionTypes.Serial Then
                                                                                'Serial

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("ReadCoils: ")
                                                                                    state.LogModbusString.Append(" Start Address: ")
                                                                                    state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                    state.LogModbusString.Append(" Number of Points: ")
                                                                                    state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                End If

                                                                                Try
                                                                                    ModbusBitData = m_ModbusSerialMaster.ReadCoils(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                Catch exs As NModbus.SlaveException
                                                                                    m_ModbusReadWasDeviceException = True
                                                                                    Throw
                                                                                End Try

                                                                                If state.LogModbus Then
                                                                                    Dim iAddress As Integer = lngStartAddress
                                                                                    state.LogModbusString.AppendLine("ReadCoils:")
                                                                                    state.LogModbusString.AppendLine("Address Value")
                                                                                    For Each booValue As Boolean In ModbusBitData
                                                                                        state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                        iAddress += 1
                                                                                    Next
                                                                                End If

                                                                                UpdateReadQuality(True)

                                                                                If m_ModbusDelayBetweenPackets > 0 Then
                                                                                    Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                End If

                                                                            Else
                                                                                'TCP Socket read

                                                                                Dim blnNewSocket As Boolean = False   'Flag to know if socket is created and connected.

                                                                                Try
                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadCoils: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusBitData = m_ModbusSerialMaster.ReadCoils(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadCoils:")
                                                                                            state.LogModbusString.AppendLine("Address Value")
                                                                                            For Each booValue As Boolean In ModbusBitData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadCoils Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    ModbusBitData = Nothing

                                                                                    Try
                                                                                        'Socket errors

                                                                                        Dim booNeedNewSocket As Boolean = False

                                                                                        If (m_TCPClient IsNot Nothing) Then
                                                                                            If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                                booNeedNewSocket = True
                                                                                                m_TCPClient.Close()
                                                                                            End If
                                                                                        Else
                                                                                            booNeedNewSocket = True
                                                                                        End If

                                                                                        If booNeedNewSocket Then
                                                                                            If CheckSocket(m_UseFailOverSettings) Then

                                                                                                m_TCPClient = New TcpClient()

                                                                                                blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                                If blnNewSocket Then
                                                                                                    m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                    m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                    m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                    Select Case Me.m_ModbusEthernetType
                                                                                                        'Cases RTU and ASCII create master on TCP

                                                                                                        Case SerialTypes.RTU, SerialTypes.ENRON_RTU
                                                                                                            'TCP Enron RTU
                                                                                                            CreateModbusRTUTCPMaster()
                                                                                                        Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII
                                                                                                            'TCP Enron ASCII
                                                                                                            CreateModbusASCIITCPMaster()
                                                                                                    End Select

                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("Socket connected: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                Else
                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                            If blnNewSocket = False Then
                                                                                                m_DriverInterfaceBadCount = 0
                                                                                                m_ModbusIpMasterConnected = False
                                                                                                m_ModbusSerialMasterConnected = False
                                                                                                m_ModbusTcpSlaveConnected = False
                                                                                                m_ModbusSerialSlaveConnected = False
                                                                                                m_TCPClientConnected = False
                                                                                                m_TCPListenerConnected = False
                                                                                                m_PortConnected = False
                                                                                                yesNeedsRefresh = True
                                                                                                state.LocalAllValuesAreBad = True
                                                                                            End If
                                                                                        End If

                                                                                    Catch ex1 As System.Exception

                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** Socket failure: ")
                                                                                            state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                            state.LogModbusString.Append(" Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex1.Message)
                                                                                        End If

                                                                                        If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                            OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                        End If

                                                                                    End Try

                                                                                End Try

                                                                                'For TCPClient, try to read values from the socket if it is connected.
                                                                                If blnNewSocket Then

                                                                                    Try
                                                                                        If m_TCPClient.Connected Then

                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("ReadCoils: ")
                                                                                                state.LogModbusString.Append(" Start Address: ")
                                                                                                state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                                state.LogModbusString.Append(" Number of Points: ")
                                                                                                state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                            End If

                                                                                            Try
                                                                                                ModbusBitData = m_ModbusSerialMaster.ReadCoils(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                            Catch exs As NModbus.SlaveException
                                                                                                m_ModbusReadWasDeviceException = True
                                                                                                Throw
                                                                                            End Try

                                                                                            If state.LogModbus Then
                                                                                                Dim iAddress As Integer = lngStartAddress
                                                                                                state.LogModbusString.AppendLine("ReadCoils:")
                                                                                                state.LogModbusString.AppendLine("Address Value")
                                                                                                For Each booValue As Boolean In ModbusBitData
                                                                                                    state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                                    iAddress += 1
                                                                                                Next
                                                                                            End If

                                                                                            UpdateReadQuality(True)

                                                                                            If m_ModbusDelayBetweenPackets > 0 Then
                                                                                                Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                            End If

                                                                                        End If

                                                                                    Catch ex As System.Exception
                                                                                        UpdateReadQuality(False)

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** ReadCoils Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex.Message)
                                                                                        End If

                                                                                        If m_SystemErrorModbusComm06 = False Then
                                                                                            m_SystemErrorModbusComm06 = True
                                                                                            OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                            OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                        End If

                                                                                        'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                        If ex.Message.Contains("socket") Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End Try

                                                                                End If

                                                                                If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                    m_SystemErrorModbusComm06 = False
                                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                                End If

                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'Serial - Slave
                                                                            ModbusBitData = m_ModbusSerialSlave.DataStore.CoilDiscretes.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select
                                                                Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                                                                    'TCP

                                                                    Select Case m_ModbusType
                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            Dim blnNewSocket As Boolean = False  ' create a flag to know if socket is created and connected.

                                                                            Try
                                                                                If m_TCPClient.Connected Then

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("ReadCoils: ")
                                                                                        state.LogModbusString.Append(" Start Address: ")
                                                                                        state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                        state.LogModbusString.Append(" Number of Points: ")
                                                                                        state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                    End If

                                                                                    Try
                                                                                        ModbusBitData = m_ModbusIpMaster.ReadCoils(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    If state.LogModbus Then
                                                                                        Dim iAddress As Integer = lngStartAddress
                                                                                        state.LogModbusString.AppendLine("ReadCoils:")
                                                                                        state.LogModbusString.AppendLine("Address Value")
                                                                                        For Each booValue As Boolean In ModbusBitData
                                                                                            state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                            iAddress += 1
                                                                                        Next
                                                                                    End If

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            Catch ex As System.Exception
                                                                                '-1. Failed to read.
                                                                                UpdateReadQuality(False)

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("*** ReadCoils Exception: ")
                                                                                    state.LogModbusString.AppendLine(ex.Message)
                                                                                End If

                                                                                If m_SystemErrorModbusComm06 = False Then
                                                                                    m_SystemErrorModbusComm06 = True
                                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                End If

                                                                                ModbusBitData = Nothing

                                                                                Try

                                                                                    Dim booNeedNewSocket As Boolean = False

                                                                                    If (m_TCPClient IsNot Nothing) Then
                                                                                        If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                            booNeedNewSocket = True
                                                                                            m_TCPClient.Close()
                                                                                        End If
                                                                                    Else
                                                                                        booNeedNewSocket = True
                                                                                    End If

                                                                                    If booNeedNewSocket Then
                                                                                        If CheckSocket(m_UseFailOverSettings) Then

                                                                                            m_TCPClient = New TcpClient()
                                                                                            blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                            If blnNewSocket Then

                                                                                                m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                CreateModbusTCPMaster()

                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("Socket connected: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                        Else
                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                            End If

                                                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                            End If

                                                                                        End If

                                                                                        If blnNewSocket = False Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End If

                                                                                Catch ex1 As System.Exception
                                                                                    m_DriverInterfaceBadCount = 0
                                                                                    m_ModbusIpMasterConnected = False
                                                                                    m_ModbusSerialMasterConnected = False
                                                                                    m_ModbusTcpSlaveConnected = False
                                                                                    m_ModbusSerialSlaveConnected = False
                                                                                    m_TCPClientConnected = False
                                                                                    m_TCPListenerConnected = False
                                                                                    m_PortConnected = False
                                                                                    yesNeedsRefresh = True
                                                                                    state.LocalAllValuesAreBad = True

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** Socket failure: ")
                                                                                        state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                        state.LogModbusString.Append(" Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex1.Message)
                                                                                    End If

                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                    End If

                                                                                End Try

                                                                            End Try

                                                                            'For TCPClient, try to read values from the socket if it is connected.
                                                                            If blnNewSocket Then

                                                                                Try
                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadCoils: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusBitData = m_ModbusIpMaster.ReadCoils(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadCoils:")
                                                                                            state.LogModbusString.AppendLine("Address Value")
                                                                                            For Each booValue As Boolean In ModbusBitData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadCoils Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                    If ex.Message.Contains("socket") Then
                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True
                                                                                    End If

                                                                                End Try

                                                                            End If

                                                                            If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                m_SystemErrorModbusComm06 = False
                                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'TCP Slave
                                                                            ModbusBitData = m_ModbusTcpSlave.DataStore.CoilDiscretes.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                            End Select

                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.InputStatus

                                                            Select Case state.LocalSerialType
                                                                Case SerialTypes.RTU, SerialTypes.ASCII, SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                                                    'Serial

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            If m_Connection = ConnectionTypes.Serial Then
                                                                                'Serial

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("ReadInputs: ")
                                                                                    state.LogModbusString.Append(" Start Address: ")
                                                                                    state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                    state.LogModbusString.Append(" Number of Points: ")
                                                                                    state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                End If

                                                                                Try
                                                                                    ModbusBitData = m_ModbusSerialMaster.ReadInputs(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                Catch exs As NModbus.SlaveException
                                                                                    m_ModbusReadWasDeviceException = True
                                                                                    Throw
                                                                                End Try

                                                                                If state.LogModbus Then
                                                                                    Dim iAddress As Integer = lngStartAddress
                                                                                    state.LogModbusString.AppendLine("ReadInputs:")
                                                                                    state.LogModbusString.AppendLine("Address Value")
                                                                                    For Each booValue As Boolean In ModbusBitData
                                                                                        state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                        iAddress += 1
                                                                                    Next
                                                                                End If

                                                                                UpdateReadQuality(True)

                                                                                If m_ModbusDelayBetweenPackets > 0 Then
                                                                                    Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                End If

                                                                            Else
                                                                                'TCP Socket read

                                                                                Dim blnNewSocket As Boolean = False   'Flag to know if socket is created and connected.

                                                                                Try 'To reconnect if not connected

                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadInputs: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusBitData = m_ModbusSerialMaster.ReadInputs(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadInputs:")
                                                                                            state.LogModbusString.AppendLine("Address Value")
                                                                                            For Each booValue As Boolean In ModbusBitData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadInputs Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    ModbusBitData = Nothing

                                                                                    Try
                                                                                        'Socket errors

                                                                                        Dim booNeedNewSocket As Boolean = False

                                                                                        If (m_TCPClient IsNot Nothing) Then
                                                                                            If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                                booNeedNewSocket = True
                                                                                                m_TCPClient.Close()
                                                                                            End If
                                                                                        Else
                                                                                            booNeedNewSocket = True
                                                                                        End If

                                                                                        If booNeedNewSocket Then
                                                                                            If CheckSocket(m_UseFailOverSettings) Then

                                                                                                m_TCPClient = New TcpClient()
                                                                                                blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                                If blnNewSocket Then
                                                                                                    m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                    m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                    m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                    'Case RTU and ASCII create master on TCP
                                                                                                    Select Case Me.m_ModbusEthernetType
                                                                                                        Case SerialTypes.RTU, SerialTypes.ENRON_RTU
                                                                                                            'TCP Enron RTU
                                                                                                            CreateModbusRTUTCPMaster()
                                                                                                        Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII
                                                                                                            'TCP Enron ASCII
                                                                                                            CreateModbusASCIITCPMaster()
                                                                                                    End Select

                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("Socket connected: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                Else
                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                            If blnNewSocket = False Then
                                                                                                m_DriverInterfaceBadCount = 0
                                                                                                m_ModbusIpMasterConnected = False
                                                                                                m_ModbusSerialMasterConnected = False
                                                                                                m_ModbusTcpSlaveConnected = False
                                                                                                m_ModbusSerialSlaveConnected = False
                                                                                                m_TCPClientConnected = False
                                                                                                m_TCPListenerConnected = False
                                                                                                m_PortConnected = False
                                                                                                yesNeedsRefresh = True
                                                                                                state.LocalAllValuesAreBad = True
                                                                                            End If
                                                                                        End If

                                                                                    Catch ex1 As System.Exception

                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** Socket failure: ")
                                                                                            state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                            state.LogModbusString.Append(" Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex1.Message)
                                                                                        End If

                                                                                        If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                            OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                        End If

                                                                                    End Try

                                                                                End Try

                                                                                'For TCPClient, try to read values from the socket if it is connected.
                                                                                If blnNewSocket Then

                                                                                    Try
                                                                                        If m_TCPClient.Connected Then

                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("ReadInputs: ")
                                                                                                state.LogModbusString.Append(" Start Address: ")
                                                                                                state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                                state.LogModbusString.Append(" Number of Points: ")
                                                                                                state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                            End If

                                                                                            Try
                                                                                                ModbusBitData = m_ModbusSerialMaster.ReadInputs(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                            Catch exs As NModbus.SlaveException
                                                                                                m_ModbusReadWasDeviceException = True
                                                                                                Throw
                                                                                            End Try

                                                                                            If state.LogModbus Then
                                                                                                Dim iAddress As Integer = lngStartAddress
                                                                                                state.LogModbusString.AppendLine("ReadInputs:")
                                                                                                state.LogModbusString.AppendLine("Address Value")
                                                                                                For Each booValue As Boolean In ModbusBitData
                                                                                                    state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                                    iAddress += 1
                                                                                                Next
                                                                                            End If

                                                                                            UpdateReadQuality(True)

                                                                                            If m_ModbusDelayBetweenPackets > 0 Then
                                                                                                Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                            End If

                                                                                        End If

                                                                                    Catch ex As System.Exception
                                                                                        UpdateReadQuality(False)

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** ReadInputs Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex.Message)
                                                                                        End If

                                                                                        If m_SystemErrorModbusComm06 = False Then
                                                                                            m_SystemErrorModbusComm06 = True
                                                                                            OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                            OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                        End If

                                                                                        'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                        If ex.Message.Contains("socket") Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End Try

                                                                                End If

                                                                                If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                    m_SystemErrorModbusComm06 = False
                                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                                End If

                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'Serial - Slave
                                                                            ModbusBitData = m_ModbusSerialSlave.DataStore.CoilInputs.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                                                                    'TCP

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            Dim blnNewSocket As Boolean = False  ' create a flag to know if socket is created and connected.

                                                                            Try
                                                                                If m_TCPClient.Connected Then

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("ReadInputs: ")
                                                                                        state.LogModbusString.Append(" Start Address: ")
                                                                                        state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                        state.LogModbusString.Append(" Number of Points: ")
                                                                                        state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                    End If

                                                                                    Try
                                                                                        ModbusBitData = m_ModbusIpMaster.ReadInputs(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    If state.LogModbus Then
                                                                                        Dim iAddress As Integer = lngStartAddress
                                                                                        state.LogModbusString.AppendLine("ReadInputs:")
                                                                                        state.LogModbusString.AppendLine("Address Value")
                                                                                        For Each booValue As Boolean In ModbusBitData
                                                                                            state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                            iAddress += 1
                                                                                        Next
                                                                                    End If

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            Catch ex As System.Exception
                                                                                '-1. Failed to read.
                                                                                UpdateReadQuality(False)

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("*** ReadInputs Exception: ")
                                                                                    state.LogModbusString.AppendLine(ex.Message)
                                                                                End If

                                                                                If m_SystemErrorModbusComm06 = False Then
                                                                                    m_SystemErrorModbusComm06 = True
                                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                End If

                                                                                ModbusBitData = Nothing

                                                                                Try

                                                                                    Dim booNeedNewSocket As Boolean = False

                                                                                    If (m_TCPClient IsNot Nothing) Then
                                                                                        If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                            booNeedNewSocket = True
                                                                                            m_TCPClient.Close()
                                                                                        End If
                                                                                    Else
                                                                                        booNeedNewSocket = True
                                                                                    End If

                                                                                    If booNeedNewSocket Then
                                                                                        If CheckSocket(m_UseFailOverSettings) Then

                                                                                            m_TCPClient = New TcpClient()
                                                                                            blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                            If blnNewSocket Then

                                                                                                m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                CreateModbusTCPMaster()

                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("Socket connected: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                        Else
                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                            End If

                                                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                            End If

                                                                                        End If

                                                                                        If blnNewSocket = False Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End If

                                                                                Catch ex1 As System.Exception
                                                                                    m_DriverInterfaceBadCount = 0
                                                                                    m_ModbusIpMasterConnected = False
                                                                                    m_ModbusSerialMasterConnected = False
                                                                                    m_ModbusTcpSlaveConnected = False
                                                                                    m_ModbusSerialSlaveConnected = False
                                                                                    m_TCPClientConnected = False
                                                                                    m_TCPListenerConnected = False
                                                                                    m_PortConnected = False
                                                                                    yesNeedsRefresh = True
                                                                                    state.LocalAllValuesAreBad = True

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** Socket failure: ")
                                                                                        state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                        state.LogModbusString.Append(" Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex1.Message)
                                                                                    End If

                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                    End If

                                                                                End Try

                                                                            End Try

                                                                            'For TCPClient, try to read values from the socket if it is connected.
                                                                            If blnNewSocket Then

                                                                                Try
                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadInputs: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusBitData = m_ModbusIpMaster.ReadInputs(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadInputs:")
                                                                                            state.LogModbusString.AppendLine("Address Value")
                                                                                            For Each booValue As Boolean In ModbusBitData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & booValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadInputs Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                    If ex.Message.Contains("socket") Then
                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True
                                                                                    End If

                                                                                End Try

                                                                            End If

                                                                            If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                m_SystemErrorModbusComm06 = False
                                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'TCP
                                                                            ModbusBitData = m_ModbusTcpSlave.DataStore.CoilInputs.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                            End Select

                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.InputRegister

                                                            Select Case state.LocalSerialType
                                                                Case SerialTypes.RTU, SerialTypes.ASCII
                                                                    'Serial

                                                                    Select Case m_ModbusType
                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            If m_Connection = ConnectionTypes.Serial Then
                                                                                'Serial

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                    state.LogModbusString.Append(" Start Address: ")
                                                                                    state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                    state.LogModbusString.Append(" Number of Points: ")
                                                                                    state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                End If

                                                                                Try
                                                                                    ModbusRegisterData = m_ModbusSerialMaster.ReadInputRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                Catch exs As NModbus.SlaveException
                                                                                    m_ModbusReadWasDeviceException = True
                                                                                    Throw
                                                                                End Try

                                                                                If state.LogModbus Then
                                                                                    Dim iAddress As Integer = lngStartAddress
                                                                                    state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                    state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                    For Each uintValue As UInt16 In ModbusRegisterData
                                                                                        state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                        iAddress += 1
                                                                                    Next
                                                                                End If

                                                                                UpdateReadQuality(True)

                                                                                If m_ModbusDelayBetweenPackets > 0 Then
                                                                                    Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                End If

                                                                            Else
                                                                                'TCP Socket read

                                                                                Dim blnNewSocket As Boolean = False   'Flag to know if socket is created and connected.

                                                                                Try 'To reconnect if not connected

                                                                                    If m_TCPClient.Connected Then
                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusRegisterData = m_ModbusSerialMaster.ReadInputRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                            state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                            For Each uintValue As UInt16 In ModbusRegisterData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadInputRegisters Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    ModbusRegisterData = Nothing

                                                                                    Try
                                                                                        'Socket errors

                                                                                        Dim booNeedNewSocket As Boolean = False

                                                                                        If (m_TCPClient IsNot Nothing) Then
                                                                                            If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                                booNeedNewSocket = True
                                                                                                m_TCPClient.Close()
                                                                                            End If
                                                                                        Else
                                                                                            booNeedNewSocket = True
                                                                                        End If

                                                                                        If booNeedNewSocket Then
                                                                                            If CheckSocket(m_UseFailOverSettings) Then

                                                                                                m_TCPClient = New TcpClient()
                                                                                                blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                                If blnNewSocket Then
                                                                                                    m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                    m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                    m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                    'Case RTU and ASCII create master on TCP
                                                                                                    Select Case Me.m_ModbusEthernetType
                                                                                                        Case SerialTypes.RTU, SerialTypes.ENRON_RTU
                                                                                                            'TCP Enron RTU
                                                                                                            CreateModbusRTUTCPMaster()
                                                                                                        Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII
                                                                                                            'TCP Enron ASCII
                                                                                                            CreateModbusASCIITCPMaster()
                                                                                                    End Select

                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("Socket connected: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                Else
                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                            If blnNewSocket = False Then
                                                                                                m_DriverInterfaceBadCount = 0
                                                                                                m_ModbusIpMasterConnected = False
                                                                                                m_ModbusSerialMasterConnected = False
                                                                                                m_ModbusTcpSlaveConnected = False
                                                                                                m_ModbusSerialSlaveConnected = False
                                                                                                m_TCPClientConnected = False
                                                                                                m_TCPListenerConnected = False
                                                                                                m_PortConnected = False
                                                                                                yesNeedsRefresh = True
                                                                                                state.LocalAllValuesAreBad = True
                                                                                            End If
                                                                                        End If

                                                                                    Catch ex1 As System.Exception

                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** Socket failure: ")
                                                                                            state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                            state.LogModbusString.Append(" Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex1.Message)
                                                                                        End If

                                                                                        If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                            OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                        End If

                                                                                    End Try

                                                                                End Try

                                                                                'For TCPClient, try to read values from the socket if it is connected.
                                                                                If blnNewSocket Then

                                                                                    Try
                                                                                        If m_TCPClient.Connected Then

                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                                state.LogModbusString.Append(" Start Address: ")
                                                                                                state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                                state.LogModbusString.Append(" Number of Points: ")
                                                                                                state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                            End If

                                                                                            Try
                                                                                                ModbusRegisterData = m_ModbusSerialMaster.ReadInputRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                            Catch exs As NModbus.SlaveException
                                                                                                m_ModbusReadWasDeviceException = True
                                                                                                Throw
                                                                                            End Try

                                                                                            If state.LogModbus Then
                                                                                                Dim iAddress As Integer = lngStartAddress
                                                                                                state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                                state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                                For Each uintValue As UInt16 In ModbusRegisterData
                                                                                                    state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                    iAddress += 1
                                                                                                Next
                                                                                            End If

                                                                                            UpdateReadQuality(True)

                                                                                            If m_ModbusDelayBetweenPackets > 0 Then
                                                                                                Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                            End If

                                                                                        End If

                                                                                    Catch ex As System.Exception
                                                                                        UpdateReadQuality(False)

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** ReadInputRegisters Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex.Message)
                                                                                        End If

                                                                                        If m_SystemErrorModbusComm06 = False Then
                                                                                            m_SystemErrorModbusComm06 = True
                                                                                            OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                            OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                        End If

                                                                                        'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                        If ex.Message.Contains("socket") Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End Try

                                                                                End If

                                                                                If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                    m_SystemErrorModbusComm06 = False
                                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                                End If

                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'Serial - Slave
                                                                            ModbusRegisterData = m_ModbusSerialSlave.DataStore.InputRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.TCP
                                                                    'TCP

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            Dim blnNewSocket As Boolean = False  ' create a flag to know if socket is created and connected.

                                                                            Try
                                                                                If m_TCPClient.Connected Then

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                        state.LogModbusString.Append(" Start Address: ")
                                                                                        state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                        state.LogModbusString.Append(" Number of Points: ")
                                                                                        state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                    End If

                                                                                    Try
                                                                                        ModbusRegisterData = m_ModbusIpMaster.ReadInputRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    If state.LogModbus Then
                                                                                        Dim iAddress As Integer = lngStartAddress
                                                                                        state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                        state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                        For Each uintValue As UInt16 In ModbusRegisterData
                                                                                            state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                            iAddress += 1
                                                                                        Next
                                                                                    End If

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            Catch ex As System.Exception
                                                                                '-1. Failed to read.
                                                                                UpdateReadQuality(False)

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("*** ReadInputRegisters Exception: ")
                                                                                    state.LogModbusString.AppendLine(ex.Message)
                                                                                End If

                                                                                If m_SystemErrorModbusComm06 = False Then
                                                                                    m_SystemErrorModbusComm06 = True
                                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                End If

                                                                                ModbusRegisterData = Nothing

                                                                                Try

                                                                                    Dim booNeedNewSocket As Boolean = False

                                                                                    If (m_TCPClient IsNot Nothing) Then
                                                                                        If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                            booNeedNewSocket = True
                                                                                            m_TCPClient.Close()
                                                                                        End If
                                                                                    Else
                                                                                        booNeedNewSocket = True
                                                                                    End If

                                                                                    If booNeedNewSocket Then
                                                                                        If CheckSocket(m_UseFailOverSettings) Then

                                                                                            m_TCPClient = New TcpClient()
                                                                                            blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                            If blnNewSocket Then

                                                                                                m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                CreateModbusTCPMaster()

                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("Socket connected: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                        Else
                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                            End If

                                                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                            End If

                                                                                        End If

                                                                                        If blnNewSocket = False Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End If

                                                                                Catch ex1 As System.Exception
                                                                                    m_DriverInterfaceBadCount = 0
                                                                                    m_ModbusIpMasterConnected = False
                                                                                    m_ModbusSerialMasterConnected = False
                                                                                    m_ModbusTcpSlaveConnected = False
                                                                                    m_ModbusSerialSlaveConnected = False
                                                                                    m_TCPClientConnected = False
                                                                                    m_TCPListenerConnected = False
                                                                                    m_PortConnected = False
                                                                                    yesNeedsRefresh = True
                                                                                    state.LocalAllValuesAreBad = True

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** Socket failure: ")
                                                                                        state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                        state.LogModbusString.Append(" Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex1.Message)
                                                                                    End If

                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                    End If

                                                                                End Try

                                                                            End Try

                                                                            'For TCPClient, try to read values from the socket if it is connected.
                                                                            If blnNewSocket Then

                                                                                Try
                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusRegisterData = m_ModbusIpMaster.ReadInputRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                            state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                            For Each uintValue As UInt16 In ModbusRegisterData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadInputRegisters Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                    If ex.Message.Contains("socket") Then
                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True
                                                                                    End If

                                                                                End Try

                                                                            End If

                                                                            If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                m_SystemErrorModbusComm06 = False
                                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'TCP
                                                                            ModbusRegisterData = m_ModbusTcpSlave.DataStore.InputRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                                                    'Serial - Enron 32

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            If state.LogModbus Then
                                                                                state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                state.LogModbusString.Append(" Start Address: ")
                                                                                state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                state.LogModbusString.Append(" Number of Points: ")
                                                                                state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                            End If

                                                                            Try
                                                                                ModbusU32RegisterData = EnronModbus.ReadInputRegisters32(m_ModbusSerialMaster, DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                            Catch exs As NModbus.SlaveException
                                                                                m_ModbusReadWasDeviceException = True
                                                                                Throw
                                                                            End Try

                                                                            If state.LogModbus Then
                                                                                Dim iAddress As Integer = lngStartAddress
                                                                                state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                state.LogModbusString.AppendLine("Address UInt32 Value")
                                                                                For Each uintValue As UInt32 In ModbusU32RegisterData
                                                                                    state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                    iAddress += 1
                                                                                Next
                                                                            End If

                                                                            UpdateReadQuality(True)
                                                                            booModbusEnron32Bit = True

                                                                            If m_ModbusDelayBetweenPackets > 0 Then
                                                                                Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'Serial - Slave
                                                                            ModbusRegisterData = m_ModbusSerialSlave.DataStore.InputRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.ENRON_TCP
                                                                    'TCP - Enron 32

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            Dim blnNewSocket As Boolean = False  ' create a flag to know if socket is created and connected.

                                                                            Try
                                                                                If m_TCPClient.Connected Then

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                        state.LogModbusString.Append(" Start Address: ")
                                                                                        state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                        state.LogModbusString.Append(" Number of Points: ")
                                                                                        state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                    End If

                                                                                    Try
                                                                                        ModbusU32RegisterData = EnronModbus.ReadInputRegisters32(m_ModbusIpMaster, DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    If state.LogModbus Then
                                                                                        Dim iAddress As Integer = lngStartAddress
                                                                                        state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                        state.LogModbusString.AppendLine("Address UInt32 Value")
                                                                                        For Each uintValue As UInt32 In ModbusU32RegisterData
                                                                                            state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                            iAddress += 1
                                                                                        Next
                                                                                    End If

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            Catch ex As System.Exception
                                                                                '-1. Failed to read.
                                                                                UpdateReadQuality(False)

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("*** ReadInputRegisters Exception: ")
                                                                                    state.LogModbusString.AppendLine(ex.Message)
                                                                                End If

                                                                                If m_SystemErrorModbusComm06 = False Then
                                                                                    m_SystemErrorModbusComm06 = True
                                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                End If

                                                                                ModbusU32RegisterData = Nothing

                                                                                Try

                                                                                    Dim booNeedNewSocket As Boolean = False

                                                                                    If (m_TCPClient IsNot Nothing) Then
                                                                                        If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                            booNeedNewSocket = True
                                                                                            m_TCPClient.Close()
                                                                                        End If
                                                                                    Else
                                                                                        booNeedNewSocket = True
                                                                                    End If

                                                                                    If booNeedNewSocket Then
                                                                                        If CheckSocket(m_UseFailOverSettings) Then

                                                                                            m_TCPClient = New TcpClient()
                                                                                            blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                            If blnNewSocket Then

                                                                                                m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                CreateModbusTCPMaster()

                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("Socket connected: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                        Else
                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                            End If

                                                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                            End If

                                                                                        End If

                                                                                        If blnNewSocket = False Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End If

                                                                                Catch ex1 As System.Exception
                                                                                    m_DriverInterfaceBadCount = 0
                                                                                    m_ModbusIpMasterConnected = False
                                                                                    m_ModbusSerialMasterConnected = False
                                                                                    m_ModbusTcpSlaveConnected = False
                                                                                    m_ModbusSerialSlaveConnected = False
                                                                                    m_TCPClientConnected = False
                                                                                    m_TCPListenerConnected = False
                                                                                    m_PortConnected = False
                                                                                    yesNeedsRefresh = True
                                                                                    state.LocalAllValuesAreBad = True

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** Socket failure: ")
                                                                                        state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                        state.LogModbusString.Append(" Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex1.Message)
                                                                                    End If

                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                    End If

                                                                                End Try

                                                                            End Try

                                                                            'For TCPClient, try to read values from the socket if it is connected.
                                                                            If blnNewSocket Then

                                                                                Try
                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadInputRegisters: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusU32RegisterData = EnronModbus.ReadInputRegisters32(m_ModbusIpMaster, DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadInputRegisters:")
                                                                                            state.LogModbusString.AppendLine("Address UInt32 Value")
                                                                                            For Each uintValue As UInt32 In ModbusU32RegisterData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadInputRegisters Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                    If ex.Message.Contains("socket") Then
                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True
                                                                                    End If

                                                                                End Try

                                                                            End If

                                                                            If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                m_SystemErrorModbusComm06 = False
                                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                            End If

                                                                            booModbusEnron32Bit = True

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'TCP
                                                                            ModbusRegisterData = m_ModbusTcpSlave.DataStore.InputRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                            End Select

                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister

                                                            Select Case state.LocalSerialType
                                                                Case SerialTypes.RTU, SerialTypes.ASCII

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            If m_Connection = ConnectionTypes.Serial Then
                                                                                'Serial

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                    state.LogModbusString.Append(" Start Address: ")
                                                                                    state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                    state.LogModbusString.Append(" Number of Points: ")
                                                                                    state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                End If

                                                                                Try
                                                                                    ModbusRegisterData = m_ModbusSerialMaster.ReadHoldingRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                Catch exs As NModbus.SlaveException
                                                                                    m_ModbusReadWasDeviceException = True
                                                                                    Throw
                                                                                End Try

                                                                                If state.LogModbus Then
                                                                                    Dim iAddress As Integer = lngStartAddress
                                                                                    state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                    state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                    For Each uintValue As UInt16 In ModbusRegisterData
                                                                                        state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                        iAddress += 1
                                                                                    Next
                                                                                End If

                                                                                UpdateReadQuality(True)

                                                                                If m_ModbusDelayBetweenPackets > 0 Then
                                                                                    Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                End If

                                                                            Else
                                                                                'TCP Socket read

                                                                                Dim blnNewSocket As Boolean = False   'Flag to know if socket is created and connected.

                                                                                Try 'To reconnect if not connected

                                                                                    If m_TCPClient.Connected Then
                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusRegisterData = m_ModbusSerialMaster.ReadHoldingRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                            state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                            For Each uintValue As UInt16 In ModbusRegisterData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadHoldingRegisters Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    ModbusRegisterData = Nothing

                                                                                    Try
                                                                                        'Socket errors

                                                                                        Dim booNeedNewSocket As Boolean = False

                                                                                        If (m_TCPClient IsNot Nothing) Then
                                                                                            If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                                booNeedNewSocket = True
                                                                                                m_TCPClient.Close()
                                                                                            End If
                                                                                        Else
                                                                                            booNeedNewSocket = True
                                                                                        End If

                                                                                        If booNeedNewSocket Then
                                                                                            If CheckSocket(m_UseFailOverSettings) Then

                                                                                                m_TCPClient = New TcpClient()
                                                                                                blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                                If blnNewSocket Then
                                                                                                    m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                    m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                    m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                    Select Case Me.m_ModbusEthernetType
                                                                                                        'Cases RTU and ASCII create master on TCP

                                                                                                        Case SerialTypes.RTU, SerialTypes.ENRON_RTU
                                                                                                            'TCP Enron RTU
                                                                                                            CreateModbusRTUTCPMaster()
                                                                                                        Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII
                                                                                                            'TCP Enron ASCII
                                                                                                            CreateModbusASCIITCPMaster()
                                                                                                    End Select

                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("Socket connected: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                Else
                                                                                                    If state.LogModbus Then
                                                                                                        state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                        state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                    End If

                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                            If blnNewSocket = False Then
                                                                                                m_DriverInterfaceBadCount = 0
                                                                                                m_ModbusIpMasterConnected = False
                                                                                                m_ModbusSerialMasterConnected = False
                                                                                                m_ModbusTcpSlaveConnected = False
                                                                                                m_ModbusSerialSlaveConnected = False
                                                                                                m_TCPClientConnected = False
                                                                                                m_TCPListenerConnected = False
                                                                                                m_PortConnected = False
                                                                                                yesNeedsRefresh = True
                                                                                                state.LocalAllValuesAreBad = True
                                                                                            End If
                                                                                        End If

                                                                                    Catch ex1 As System.Exception

                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** Socket failure: ")
                                                                                            state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                            state.LogModbusString.Append(" Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex1.Message)
                                                                                        End If

                                                                                        If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                            OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                        End If

                                                                                    End Try

                                                                                End Try

                                                                                'For TCPClient, try to read values from the socket if it is connected.
                                                                                If blnNewSocket Then

                                                                                    Try
                                                                                        If m_TCPClient.Connected Then

                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                                state.LogModbusString.Append(" Start Address: ")
                                                                                                state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                                state.LogModbusString.Append(" Number of Points: ")
                                                                                                state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                            End If

                                                                                            Try
                                                                                                ModbusRegisterData = m_ModbusSerialMaster.ReadHoldingRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                            Catch exs As NModbus.SlaveException
                                                                                                m_ModbusReadWasDeviceException = True
                                                                                                Throw
                                                                                            End Try

                                                                                            If state.LogModbus Then
                                                                                                Dim iAddress As Integer = lngStartAddress
                                                                                                state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                                state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                                For Each uintValue As UInt16 In ModbusRegisterData
                                                                                                    state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                    iAddress += 1
                                                                                                Next
                                                                                            End If

                                                                                            UpdateReadQuality(True)

                                                                                            If m_ModbusDelayBetweenPackets > 0 Then
                                                                                                Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                            End If

                                                                                        End If

                                                                                    Catch ex As System.Exception
                                                                                        UpdateReadQuality(False)

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("*** ReadHoldingRegisters Exception: ")
                                                                                            state.LogModbusString.AppendLine(ex.Message)
                                                                                        End If

                                                                                        If m_SystemErrorModbusComm06 = False Then
                                                                                            m_SystemErrorModbusComm06 = True
                                                                                            OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                            OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                        End If

                                                                                        'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                        If ex.Message.Contains("socket") Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End Try

                                                                                End If

                                                                                If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                    m_SystemErrorModbusComm06 = False
                                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                                End If

                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'Serial - Slave
                                                                            ModbusRegisterData = m_ModbusSerialSlave.DataStore.HoldingRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.TCP
                                                                    'TCP

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            Dim blnNewSocket As Boolean = False  ' create a flag to know if socket is created and connected.

                                                                            Try
                                                                                If m_TCPClient.Connected Then

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                        state.LogModbusString.Append(" Start Address: ")
                                                                                        state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                        state.LogModbusString.Append(" Number of Points: ")
                                                                                        state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                    End If

                                                                                    Try
                                                                                        ModbusRegisterData = m_ModbusIpMaster.ReadHoldingRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    If state.LogModbus Then
                                                                                        Dim iAddress As Integer = lngStartAddress
                                                                                        state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                        state.LogModbusString.AppendLine("Address UInt16 Value")
                                                                                        For Each uintValue As UInt16 In ModbusRegisterData
                                                                                            state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                            iAddress += 1
                                                                                        Next
                                                                                    End If

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            Catch ex As System.Exception
                                                                                '-1. Failed to read.
                                                                                UpdateReadQuality(False)

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("*** ReadHoldingRegisters Exception: ")
                                                                                    state.LogModbusString.AppendLine(ex.Message)
                                                                                End If

                                                                                If m_SystemErrorModbusComm06 = False Then
                                                                                    m_SystemErrorModbusComm06 = True
                                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                End If

                                                                                ModbusRegisterData = Nothing

                                                                                Try

                                                                                    Dim booNeedNewSocket As Boolean = False

                                                                                    If (m_TCPClient IsNot Nothing) Then
                                                                                        If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                            booNeedNewSocket = True
                                                                                            m_TCPClient.Close()
                                                                                        End If
                                                                                    Else
                                                                                        booNeedNewSocket = True
                                                                                    End If

                                                                                    If booNeedNewSocket Then
                                                                                        If CheckSocket(m_UseFailOverSettings) Then

                                                                                            m_TCPClient = New TcpClient()
                                                                                            blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                            If blnNewSocket Then

                                                                                                m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                CreateModbusTCPMaster()

                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("Socket connected: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                        Else
                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                            End If

                                                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                            End If

                                                                                        End If

                                                                                        If blnNewSocket = False Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End If

                                                                                Catch ex1 As System.Exception
                                                                                    m_DriverInterfaceBadCount = 0
                                                                                    m_ModbusIpMasterConnected = False
                                                                                    m_ModbusSerialMasterConnected = False
                                                                                    m_ModbusTcpSlaveConnected = False
                                                                                    m_ModbusSerialSlaveConnected = False
                                                                                    m_TCPClientConnected = False
                                                                                    m_TCPListenerConnected = False
                                                                                    m_PortConnected = False
                                                                                    yesNeedsRefresh = True
                                                                                    state.LocalAllValuesAreBad = True

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** Socket failure: ")
                                                                                        state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                        state.LogModbusString.Append(" Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex1.Message)
                                                                                    End If

                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                    End If

                                                                                End Try

                                                                                'For TCPClient, try to read values from the socket if it is connected.
                                                                                If blnNewSocket Then

                                                                                    Try
                                                                                        ModbusRegisterData = m_ModbusIpMaster.ReadHoldingRegisters(DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            End Try

                                                                            If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                m_SystemErrorModbusComm06 = False
                                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'TCP
                                                                            ModbusRegisterData = m_ModbusTcpSlave.DataStore.HoldingRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.ENRON_RTU, SerialTypes.ENRON_ASCII
                                                                    'Serial - Enron 32

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            If state.LogModbus Then
                                                                                state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                state.LogModbusString.Append(" Start Address: ")
                                                                                state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                state.LogModbusString.Append(" Number of Points: ")
                                                                                state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                            End If

                                                                            Try
                                                                                ModbusU32RegisterData = EnronModbus.ReadHoldingRegisters32(m_ModbusSerialMaster, DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                            Catch exs As NModbus.SlaveException
                                                                                m_ModbusReadWasDeviceException = True
                                                                                Throw
                                                                            End Try

                                                                            If state.LogModbus Then
                                                                                Dim iAddress As Integer = lngStartAddress
                                                                                state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                state.LogModbusString.AppendLine("Address UInt32 Value")
                                                                                For Each uintValue As UInt32 In ModbusU32RegisterData
                                                                                    state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                    iAddress += 1
                                                                                Next
                                                                            End If

                                                                            UpdateReadQuality(True)
                                                                            booModbusEnron32Bit = True

                                                                            If m_ModbusDelayBetweenPackets > 0 Then
                                                                                Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                            End If

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'Serial - Slave
                                                                            ModbusRegisterData = m_ModbusSerialSlave.DataStore.HoldingRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                                Case SerialTypes.ENRON_TCP
                                                                    'TCP - Enron 32

                                                                    Select Case m_ModbusType

                                                                        Case ModbusTypeList.Master 'OAS is Modbus Master

                                                                            m_ModbusPacketPolls += 1

                                                                            Dim blnNewSocket As Boolean = False  ' create a flag to know if socket is created and connected.

                                                                            Try
                                                                                If m_TCPClient.Connected Then

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                        state.LogModbusString.Append(" Start Address: ")
                                                                                        state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                        state.LogModbusString.Append(" Number of Points: ")
                                                                                        state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                    End If

                                                                                    Try
                                                                                        ModbusU32RegisterData = EnronModbus.ReadHoldingRegisters32(m_ModbusIpMaster, DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                    Catch exs As NModbus.SlaveException
                                                                                        m_ModbusReadWasDeviceException = True
                                                                                        Throw
                                                                                    End Try

                                                                                    If state.LogModbus Then
                                                                                        Dim iAddress As Integer = lngStartAddress
                                                                                        state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                        state.LogModbusString.AppendLine("Address UInt32 Value")
                                                                                        For Each uintValue As UInt32 In ModbusU32RegisterData
                                                                                            state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                            iAddress += 1
                                                                                        Next
                                                                                    End If

                                                                                    UpdateReadQuality(True)

                                                                                    If m_ModbusDelayBetweenPackets > 0 Then
                                                                                        Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                    End If

                                                                                End If

                                                                            Catch ex As System.Exception
                                                                                '-1. Failed to read.
                                                                                UpdateReadQuality(False)

                                                                                If state.LogModbus Then
                                                                                    state.LogModbusString.Append("*** ReadHoldingRegisters Exception: ")
                                                                                    state.LogModbusString.AppendLine(ex.Message)
                                                                                End If

                                                                                If m_SystemErrorModbusComm06 = False Then
                                                                                    m_SystemErrorModbusComm06 = True
                                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                End If

                                                                                ModbusU32RegisterData = Nothing

                                                                                Try

                                                                                    Dim booNeedNewSocket As Boolean = False

                                                                                    If (m_TCPClient IsNot Nothing) Then
                                                                                        If (m_TCPClient.Connected = False OrElse ModbusFramingDesync(ex)) Then
                                                                                            booNeedNewSocket = True
                                                                                            m_TCPClient.Close()
                                                                                        End If
                                                                                    Else
                                                                                        booNeedNewSocket = True
                                                                                    End If

                                                                                    If booNeedNewSocket Then
                                                                                        If CheckSocket(m_UseFailOverSettings) Then

                                                                                            m_TCPClient = New TcpClient()
                                                                                            blnNewSocket = m_TCPClient.ConnectAsync(state.LocalIPAddressToUse, state.LocalPortToUse).Wait(TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                                                                                            If blnNewSocket Then

                                                                                                m_TCPClient.NoDelay = Me.m_DisableNagle
                                                                                                m_TCPClient.ReceiveTimeout = Me.m_Timeout
                                                                                                m_TCPClient.SendTimeout = Me.m_Timeout

                                                                                                CreateModbusTCPMaster()

                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("Socket connected: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connected " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            Else
                                                                                                If state.LogModbus Then
                                                                                                    state.LogModbusString.Append("*** Socket connect failed: ")
                                                                                                    state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                                End If

                                                                                                If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                    OASLogs.LogCustomString("Modbus - " & m_Name, "Socket connect failed " & state.LocalIPAddressToUse)
                                                                                                End If

                                                                                            End If

                                                                                        Else
                                                                                            If state.LogModbus Then
                                                                                                state.LogModbusString.Append("*** Socket cannot be reached: ")
                                                                                                state.LogModbusString.AppendLine(state.LocalIPAddressToUse)
                                                                                            End If

                                                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                                OASLogs.LogCustomString("Modbus - " & m_Name, "Socket cannot reach " & state.LocalIPAddressToUse)
                                                                                            End If

                                                                                        End If

                                                                                        If blnNewSocket = False Then
                                                                                            m_DriverInterfaceBadCount = 0
                                                                                            m_ModbusIpMasterConnected = False
                                                                                            m_ModbusSerialMasterConnected = False
                                                                                            m_ModbusTcpSlaveConnected = False
                                                                                            m_ModbusSerialSlaveConnected = False
                                                                                            m_TCPClientConnected = False
                                                                                            m_TCPListenerConnected = False
                                                                                            m_PortConnected = False
                                                                                            yesNeedsRefresh = True
                                                                                            state.LocalAllValuesAreBad = True
                                                                                        End If

                                                                                    End If

                                                                                Catch ex1 As System.Exception
                                                                                    m_DriverInterfaceBadCount = 0
                                                                                    m_ModbusIpMasterConnected = False
                                                                                    m_ModbusSerialMasterConnected = False
                                                                                    m_ModbusTcpSlaveConnected = False
                                                                                    m_ModbusSerialSlaveConnected = False
                                                                                    m_TCPClientConnected = False
                                                                                    m_TCPListenerConnected = False
                                                                                    m_PortConnected = False
                                                                                    yesNeedsRefresh = True
                                                                                    state.LocalAllValuesAreBad = True

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** Socket failure: ")
                                                                                        state.LogModbusString.Append(state.LocalIPAddressToUse)
                                                                                        state.LogModbusString.Append(" Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex1.Message)
                                                                                    End If

                                                                                    If OASLogs.m_LogTransactionsDriverInterface Then
                                                                                        OASLogs.LogCustomString("Modbus - " & m_Name, "Socket failure " & state.LocalIPAddressToUse & " Exception: " & ex1.Message)
                                                                                    End If

                                                                                End Try

                                                                            End Try

                                                                            'For TCPClient, try to read values from the socket if it is connected.
                                                                            If blnNewSocket Then

                                                                                Try
                                                                                    If m_TCPClient.Connected Then

                                                                                        If state.LogModbus Then
                                                                                            state.LogModbusString.Append("ReadHoldingRegisters: ")
                                                                                            state.LogModbusString.Append(" Start Address: ")
                                                                                            state.LogModbusString.Append(lngStartAddress.ToString)
                                                                                            state.LogModbusString.Append(" Number of Points: ")
                                                                                            state.LogModbusString.AppendLine(lngNumberOfPoints.ToString)
                                                                                        End If

                                                                                        Try
                                                                                            ModbusU32RegisterData = EnronModbus.ReadHoldingRegisters32(m_ModbusIpMaster, DeviceID, lngStartAddress, lngNumberOfPoints)
                                                                                        Catch exs As NModbus.SlaveException
                                                                                            m_ModbusReadWasDeviceException = True
                                                                                            Throw
                                                                                        End Try

                                                                                        If state.LogModbus Then
                                                                                            Dim iAddress As Integer = lngStartAddress
                                                                                            state.LogModbusString.AppendLine("ReadHoldingRegisters:")
                                                                                            state.LogModbusString.AppendLine("Address UInt32 Value")
                                                                                            For Each uintValue As UInt32 In ModbusU32RegisterData
                                                                                                state.LogModbusString.AppendLine(iAddress.ToString & " " & uintValue.ToString)
                                                                                                iAddress += 1
                                                                                            Next
                                                                                        End If

                                                                                        UpdateReadQuality(True)

                                                                                        If m_ModbusDelayBetweenPackets > 0 Then
                                                                                            Thread.Sleep(CInt(m_ModbusDelayBetweenPackets * 1000))
                                                                                        End If

                                                                                    End If

                                                                                Catch ex As System.Exception
                                                                                    UpdateReadQuality(False)

                                                                                    If state.LogModbus Then
                                                                                        state.LogModbusString.Append("*** ReadHoldingRegisters Exception: ")
                                                                                        state.LogModbusString.AppendLine(ex.Message)
                                                                                    End If

                                                                                    If m_SystemErrorModbusComm06 = False Then
                                                                                        m_SystemErrorModbusComm06 = True
                                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm Failure: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure " & ex.Message, True, 0)
                                                                                    End If

                                                                                    'The socket is closed by the .net system if a Modbus exception is reported.
                                                                                    If ex.Message.Contains("socket") Then
                                                                                        m_DriverInterfaceBadCount = 0
                                                                                        m_ModbusIpMasterConnected = False
                                                                                        m_ModbusSerialMasterConnected = False
                                                                                        m_ModbusTcpSlaveConnected = False
                                                                                        m_ModbusSerialSlaveConnected = False
                                                                                        m_TCPClientConnected = False
                                                                                        m_TCPListenerConnected = False
                                                                                        m_PortConnected = False
                                                                                        yesNeedsRefresh = True
                                                                                        state.LocalAllValuesAreBad = True
                                                                                    End If

                                                                                End Try

                                                                            End If

                                                                            If m_SystemErrorModbusComm06 AndAlso yesNeedsRefresh = False Then
                                                                                m_SystemErrorModbusComm06 = False
                                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 006", 1, "Modbus Comm: OK", False, False, "")
                                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "006", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                            End If

                                                                            booModbusEnron32Bit = True

                                                                        Case Else 'OAS is Modbus Slave

                                                                            'TCP
                                                                            ModbusRegisterData = m_ModbusTcpSlave.DataStore.HoldingRegisters.ReadPoints(lngStartAddress, lngNumberOfPoints)

                                                                    End Select

                                                            End Select

                                                    End Select

                                                End If

                                            Else

                                                If m_EnableToUse Then

                                                    Select Case MemoryType
                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus
                                                            ModbusBitData = New Boolean((lngNumberOfPoints - 1)) {}
                                                        Case ClassParameterModbusTag.ModbusMemoryTypes.InputRegister, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister
                                                            ModbusRegisterData = New UInt16((lngNumberOfPoints - 1)) {}
                                                    End Select

                                                Else 'Disabled from communicating

                                                    If m_GoodQualityWhenDisabled = True Then

                                                        'In this case, always good quality when disabled (as when the driver is paired with a virtual driver interface).
                                                        UpdateReadQuality(True)

                                                    End If
                                                End If

                                            End If

                                            If m_EnableToUse = True Then

                                                Select Case MemoryType
                                                    Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus, ClassParameterModbusTag.ModbusMemoryTypes.InputStatus

                                                        If ModbusBitData Is Nothing Then
                                                            'Values are bad

                                                            m_ModbusPacketFailures += 1

                                                            yesNeedsRefresh = True

                                                            If state.LogModbus Then
                                                                state.LogModbusString.Append("*** Values returned are null: ")
                                                                state.LogModbusString.AppendLine(MemoryType.ToString)
                                                            End If

                                                            If m_SystemErrorModbusComm04 = False Then
                                                                m_SystemErrorModbusComm04 = True
                                                                OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm Failure: Read values are null", False, False, "", New StackFrame(0, True))
                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "004", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Read values are null", True, 0)
                                                            End If

                                                        Else

                                                            If m_SystemErrorModbusComm04 = True Then
                                                                m_SystemErrorModbusComm04 = False
                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm: Read values are OK", False, False, "")
                                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "004", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                            End If

                                                            If ModbusBitData.GetLength(0) <> lngNumberOfPoints Then

                                                                m_ModbusPacketFailures += 1

                                                                yesNeedsRefresh = True

                                                                If state.LogModbus Then
                                                                    state.LogModbusString.Append("*** Number of elements returned does not match number polled: ")
                                                                    state.LogModbusString.AppendLine(MemoryType.ToString)
                                                                End If

                                                                If m_SystemErrorModbusComm05 = False Then
                                                                    m_SystemErrorModbusComm05 = True
                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm Failure: Read values array does not match number of points", False, False, "", New StackFrame(0, True))
                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "005", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Read values array does not match number of points", True, 0)
                                                                End If

                                                            Else

                                                                If m_SystemErrorModbusComm05 = True Then
                                                                    m_SystemErrorModbusComm05 = False
                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm: Read values array number of points is OK", False, False, "")
                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "005", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                End If

                                                                For Each SerialUpdateEntry As KeyValuePair(Of Integer, List(Of Object)) In SerialUpdateDictionary
                                                                    lngSerialAddress = SerialUpdateEntry.Key
                                                                    SerialUpdateListForAddresses = SerialUpdateEntry.Value
                                                                    For Each SerialUpdateObject In SerialUpdateListForAddresses
                                                                        SerialUpdateObject.UpdateValue(ModbusBitData(lngSerialAddress - lngStartAddress), state.CurrentTimeForUpdates, True, True, False)
                                                                    Next
                                                                Next

                                                            End If

                                                        End If

                                                    Case ClassParameterModbusTag.ModbusMemoryTypes.InputRegister, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister

                                                        If booModbusEnron32Bit = True Then

                                                            If ModbusU32RegisterData Is Nothing Then
                                                                'Values are bad

                                                                m_ModbusPacketFailures += 1

                                                                yesNeedsRefresh = True

                                                                If state.LogModbus Then
                                                                    state.LogModbusString.Append("*** Values returned are null: ")
                                                                    state.LogModbusString.AppendLine(MemoryType.ToString)
                                                                End If

                                                                If m_SystemErrorModbusComm04 = False Then
                                                                    m_SystemErrorModbusComm04 = True
                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm Failure: Read values are null", False, False, "", New StackFrame(0, True))
                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "004", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Read values are null", True, 0)
                                                                End If

                                                            Else

                                                                If m_SystemErrorModbusComm04 = True Then
                                                                    m_SystemErrorModbusComm04 = False
                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm: Read values are OK", False, False, "")
                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "004", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                End If

                                                                If ModbusU32RegisterData.GetLength(0) <> lngNumberOfPoints Then

                                                                    m_ModbusPacketFailures += 1

                                                                    yesNeedsRefresh = True

                                                                    If state.LogModbus Then
                                                                        state.LogModbusString.Append("*** Number of elements returned does not match number polled: ")
                                                                        state.LogModbusString.AppendLine(MemoryType.ToString)
                                                                    End If

                                                                    If m_SystemErrorModbusComm05 = False Then
                                                                        m_SystemErrorModbusComm05 = True
                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm Failure: Read values array does not match number of points", False, False, "", New StackFrame(0, True))
                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "005", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Read values array does not match number of points", True, 0)
                                                                    End If

                                                                Else

                                                                    If m_SystemErrorModbusComm05 = True Then
                                                                        m_SystemErrorModbusComm05 = False
                                                                        OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm: Read values array number of points is OK", False, False, "")
                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "005", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                    End If

                                                                    'The number of data received from circuit matches what is expected.
                                                                    'Update points with the good data.

                                                                    For Each SerialUpdateEntry As KeyValuePair(Of Integer, List(Of Object)) In SerialUpdateDictionary
                                                                        lngSerialAddress = SerialUpdateEntry.Key
                                                                        SerialUpdateListForAddresses = SerialUpdateEntry.Value
                                                                        For Each SerialUpdateObject In SerialUpdateListForAddresses
                                                                            Dim U32Values(SerialUpdateObject.Length - 1) As UInt32

                                                                            For lngColumn = 0 To SerialUpdateObject.Length - 1
                                                                                ' For each value (usually 1)
                                                                                If ((lngSerialAddress - lngStartAddress) + lngColumn) < ModbusU32RegisterData.GetLength(0) Then
                                                                                    U32Values(lngColumn) = ModbusU32RegisterData((lngSerialAddress - lngStartAddress) + lngColumn)
                                                                                End If
                                                                            Next

                                                                            SerialUpdateObject.UpdateValue(U32Values, state.CurrentTimeForUpdates, True, False, True)
                                                                        Next
                                                                    Next
                                                                End If
                                                            End If
                                                        Else
                                                            If ModbusRegisterData Is Nothing Then
                                                                'Values are bad

                                                                m_ModbusPacketFailures += 1

                                                                yesNeedsRefresh = True

                                                                If state.LogModbus Then
                                                                    state.LogModbusString.Append("*** Values returned are null: ")
                                                                    state.LogModbusString.AppendLine(MemoryType.ToString)
                                                                End If

                                                                If m_SystemErrorModbusComm04 = False Then
                                                                    m_SystemErrorModbusComm04 = True
                                                                    OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm Failure: Read values are null", False, False, "", New StackFrame(0, True))
                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "004", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Read values are null", True, 0)
                                                                End If

                                                            Else

                                                                If m_SystemErrorModbusComm04 = True Then
                                                                    m_SystemErrorModbusComm04 = False
                                                                    OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 004", 4, "Modbus Comm: Read values are OK", False, False, "")
                                                                    OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "004", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                End If

                                                                If ModbusRegisterData.GetLength(0) <> lngNumberOfPoints Then

                                                                    m_ModbusPacketFailures += 1

                                                                    yesNeedsRefresh = True

                                                                    If state.LogModbus Then
                                                                        state.LogModbusString.Append("*** Number of elements returned does not match number polled: ")
                                                                        state.LogModbusString.AppendLine(MemoryType.ToString)
                                                                    End If

                                                                    If m_SystemErrorModbusComm05 = False Then
                                                                        m_SystemErrorModbusComm05 = True
                                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm Failure: Read values array does not match number of points", False, False, "", New StackFrame(0, True))
                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "005", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: Read values array does not match number of points", True, 0)
                                                                    End If

                                                                Else

                                                                    If m_SystemErrorModbusComm05 = True Then
                                                                        m_SystemErrorModbusComm05 = False
                                                                        OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 005", 5, "Modbus Comm: Read values array number of points is OK", False, False, "")
                                                                        OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "005", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                                                    End If

                                                                    'The number of data received from circuit matches what is expected.
                                                                    'Update points with the good data.

                                                                    For Each SerialUpdateEntry As KeyValuePair(Of Integer, List(Of Object)) In SerialUpdateDictionary
                                                                        lngSerialAddress = SerialUpdateEntry.Key
                                                                        SerialUpdateListForAddresses = SerialUpdateEntry.Value
                                                                        For Each SerialUpdateObject In SerialUpdateListForAddresses
                                                                            Dim U16Values(SerialUpdateObject.Length - 1) As UInt16

                                                                            For lngColumn = 0 To SerialUpdateObject.Length - 1
                                                                                ' For each value (usually 1)
                                                                                If ((lngSerialAddress - lngStartAddress) + lngColumn) < ModbusRegisterData.GetLength(0) Then
                                                                                    U16Values(lngColumn) = ModbusRegisterData((lngSerialAddress - lngStartAddress) + lngColumn)
                                                                                End If
                                                                            Next

                                                                            SerialUpdateObject.UpdateValue(U16Values, state.CurrentTimeForUpdates, True, False, False)
                                                                        Next
                                                                    Next
                                                                End If

                                                            End If

                                                        End If

                                                End Select

                                            End If

                                            If m_SystemErrorModbusComm01 = True Then
                                                m_SystemErrorModbusComm01 = False
                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "Modbus", m_Name, "Communications - 001", 1, "Modbus Comm OK", False, False, "")
                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "001", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm OK", False, 0)
                                            End If

                                        Catch ex As System.Exception
                                            '-1. Failed to read.

                                            UpdateReadQuality(False)

                                            m_ModbusPacketFailures += 1

                                            yesNeedsRefresh = True

                                            If m_SystemErrorModbusComm01 = False Then
                                                m_SystemErrorModbusComm01 = True
                                                Dim modbusErrMsg As String = ex.Message
                                                If (modbusErrMsg.StartsWith("Index was outside the bounds of the array")) Then
                                                    modbusErrMsg = "It is possible that Enron protocol should be enabled or disabled in the Driver Interface: " & modbusErrMsg
                                                End If
                                                OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "Modbus", m_Name, "Communications - 001", 1, "Modbus Comm Failure: " & modbusErrMsg, False, False, "", New StackFrame(0, True))
                                                OASAlarms.PostAlarm("Modbus" & "-" & m_Name & "-" & "001", "OPC", "Communications", OASAlarms.AlarmLevels.NoAction, m_Name & " Modbus Comm Failure: " & modbusErrMsg, True, 0)
                                            End If

                                        End Try

                                    End If

                                    If yesNeedsRefresh Then
                                        'Need to write to variables that values are currently bad.

                                        If state.LogModbus Then
                                            OASLogs.LogCustomString("Driver-" & m_Name, "Values are posted as bad")
                                        End If

                                        If Not m_AddValuesPostedAsBad Then
                                            For Each SerialUpdateListForAddresses In SerialUpdateDictionary.Values
                                                For Each SerialUpdateObject In SerialUpdateListForAddresses
                                                    SerialUpdateObject.UpdateValue(Nothing, state.CurrentTimeForUpdates, False, True, False)
                                                Next
                                            Next
                                        End If

                                        If m_ModbusReadWasDeviceException OrElse m_ModbusReadWasAddressError Then
                                            ClearModbusCommErrors()
                                        Else

                                            m_DriverInterfaceBadCount += 1
                                            If (m_DriverInterfaceBadCount >= m_NumberOfBadMessagesToOffline And m_NumberOfBadMessagesToOffline > 0) Or (m_EnableFailover AndAlso ForcePrimaryActive = False) And m_NumberOfBadMessagesToOffline = 0 Then
                                                'Number of bad messages is greater than or equal to the number to force the device reset.

                                                m_DriverInterfaceBadCount = 0
                                                m_ModbusIpMasterConnected = False
                                                m_ModbusSerialMasterConnected = False
                                                m_ModbusTcpSlaveConnected = False
                                                m_ModbusSerialSlaveConnected = False
                                                m_TCPClientConnected = False
                                                m_TCPListenerConnected = False
                                                m_PortConnected = False
                                                state.LocalAllValuesAreBad = True

                                                Exit For
                                            End If

                                        End If

                                    Else
                                        m_AddValuesPostedAsBad = False
                                    End If

                                Next

                            End If

                        Next

                    Next

                Next

            End If

        End If

        If Me.m_Driver = DriverTypes.CANBus Then

            If Me.m_CANBusDriverInterface IsNot Nothing Then

                Dim intIndex As Integer
                Dim intBytesAvailable As Integer
                Dim CANBusReturnData() As Byte
                Dim CANBusData() As Byte
                Dim bytValue As Byte
                Dim bytArrayTemp As Byte()  'Byte array used for converting received values.
                Dim bytArrayStartByte() As Byte
                Dim intFrameLength As Integer
                Dim enErrorHalt As Integer
                Dim intFrameIndex As Integer

                Dim AddressUpdateObject As ClassDriverInterfaceCANBusRuntimeObjects
                Dim SerialUpdateObject As ClassDriverInterfaceCANBusRuntimeUpdate
                Dim CANBusMessage As ClassCANBusMessage
                Dim MemoryTypeDictionary As Dictionary(Of String, Object)

                Dim sb As StringBuilder

                enErrorHalt = 0

                Try

                    'FA F5 00 00 00 01 00 00 00 10 mm mm mm mm
                    CANBusReturnData = New Byte(15) {}  'Add header bytes
                    bytValue = &HFA
                    CANBusReturnData(0) = bytValue
                    bytValue = &HF5
                    CANBusReturnData(1) = bytValue
                    bytArrayStartByte = System.BitConverter.GetBytes(CType(0, System.Int16))
                    CANBusReturnData(2) = bytArrayStartByte(1)  'CAN Address for the BAS system
                    CANBusReturnData(3) = bytArrayStartByte(0)  'CAN Address for the BAS system
                    bytValue = &H0
                    CANBusReturnData(4) = bytValue  '&H0
                    bytValue = &H1
                    CANBusReturnData(5) = bytValue  '&H1
                    bytValue = &H0
                    CANBusReturnData(6) = bytValue  '&H0
                    bytValue = &H0
                    CANBusReturnData(7) = bytValue  '&H0
                    bytValue = &H0
                    CANBusReturnData(8) = bytValue  '&H0
                    bytValue = &H10
                    CANBusReturnData(9) = bytValue  ' Length of frame is 16 bytes
                    intFrameLength = 0
                    For intIndex = 0 To 9
                        intFrameLength += CANBusReturnData(intIndex)
                    Next
                    bytArrayStartByte = System.BitConverter.GetBytes(CType(intFrameLength, System.Int32))
                    CANBusReturnData(10) = bytArrayStartByte(3)
                    CANBusReturnData(11) = bytArrayStartByte(2)
                    CANBusReturnData(12) = bytArrayStartByte(1)
                    CANBusReturnData(13) = bytArrayStartByte(0)
                    bytValue = &HAF ' 175
                    CANBusReturnData(14) = bytValue  ' Stop byte 1
                    bytValue = &H5F ' 95
                    CANBusReturnData(15) = bytValue  ' Stop byte 2

                    If OASLogs.m_LogTransactionsDriverInterface Then
                        OASLogs.LogTransaction(m_Name & " CANBus TX: " & ByteArrayToHexString(CANBusReturnData))
                    End If

                    'Send Command
                    m_Port.Write(CANBusReturnData, 0, 16)

                    enErrorHalt = 1

                    intBytesAvailable = CType(m_Port.BytesToRead, Int32)

                    If intBytesAvailable > 0 Then 'Data is in the input buffer

                        enErrorHalt = 2

                        ReDim CANBusData(intBytesAvailable - 1)
                        m_Port.Read(CANBusData, 0, intBytesAvailable) 'Read all characters from the port

                        If OASLogs.m_LogTransactionsDriverInterface Then
                            OASLogs.LogTransaction(m_Name & " CANBus RX Raw: " & ByteArrayToHexString(CANBusData))
                        End If

                        If m_CurrentCANBusReceiveList.Count >= 10000 Then
                            If m_SystemErrorCANBusComm03 = False Then
                                m_SystemErrorCANBusComm03 = True
                                OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "CANBus", m_Name, "Communications - 003", 1, "ClassDriverInterfaceRuntime: CANBus Had to clear m_CurrentCANBusReceiveList due to large byte count and no valid header.", False, False, "", New StackFrame(0, True))
                            End If
                            m_CurrentCANBusReceiveList.Clear()
                        End If

                        For intIndex = 0 To CANBusData.GetLength(0) - 1
                            If m_CurrentCANBusReceiveList.Count = 0 Then
                                enErrorHalt = 3
                                If CANBusData(intIndex) = &HFA Then  'Header
                                    enErrorHalt = 4
                                    m_CurrentCANBusReceiveList.Add(CANBusData(intIndex))
                                End If
                            ElseIf m_CurrentCANBusReceiveList.Count = 1 Then
                                enErrorHalt = 5
                                If CANBusData(intIndex) = &HF5 Then
                                    enErrorHalt = 6
                                    m_CurrentCANBusReceiveList.Add(CANBusData(intIndex))
                                Else
                                    enErrorHalt = 7
                                    m_CurrentCANBusReceiveList.Clear()
                                End If
                            ElseIf m_CurrentCANBusReceiveList.Count >= 2 Then
                                enErrorHalt = 8
                                m_CurrentCANBusReceiveList.Add(CANBusData(intIndex))
                                If CANBusData(intIndex) = &H5F Then 'This is the ending of a packet
                                    enErrorHalt = 9
                                    If m_CurrentCANBusReceiveList(m_CurrentCANBusReceiveList.Count - 2) = &HAF Then
                                        Dim intCanBusBlockStartByte As Int16
                                        intCanBusBlockStartByte = -1
                                        Dim intFrameDictionaryIndex As Int16
                                        enErrorHalt = 10
                                        If m_CurrentCANBusReceiveList.Count >= 10 Then
                                            enErrorHalt = 11
                                            bytArrayTemp = New Byte(1) {}
                                            bytArrayTemp(0) = m_CurrentCANBusReceiveList(3)
                                            bytArrayTemp(1) = m_CurrentCANBusReceiveList(2)
                                            intFrameDictionaryIndex = System.BitConverter.ToInt16(bytArrayTemp, 0)
                                            enErrorHalt = 12
                                            bytArrayTemp(0) = m_CurrentCANBusReceiveList(5)
                                            bytArrayTemp(1) = m_CurrentCANBusReceiveList(4)
                                            intCanBusBlockStartByte = System.BitConverter.ToInt16(bytArrayTemp, 0)
                                            If intCanBusBlockStartByte = 2 Then
                                                intCanBusBlockStartByte = 0
                                            ElseIf intCanBusBlockStartByte = 3 Then
                                                intCanBusBlockStartByte = 1
                                            Else
                                                intCanBusBlockStartByte = -1
                                            End If
                                            enErrorHalt = 13
                                            If intCanBusBlockStartByte > -1 Then
                                                enErrorHalt = 14
                                                bytArrayTemp = New Byte(3) {}
                                                bytArrayTemp(0) = m_CurrentCANBusReceiveList(9)
                                                bytArrayTemp(1) = m_CurrentCANBusReceiveList(8)
                                                bytArrayTemp(2) = m_CurrentCANBusReceiveList(7)
                                                bytArrayTemp(3) = m_CurrentCANBusReceiveList(6)
                                                Try
                                                    Dim intFrameLengthSent As Int32 = System.BitConverter.ToInt32(bytArrayTemp, 0)
                                                    enErrorHalt = 15
                                                    Try
                                                        Dim intFrameLengthChecksumCalculated As Int32 = 0
                                                        Dim intLoopIndex As Int32
                                                        For intLoopIndex = 0 To m_CurrentCANBusReceiveList.Count - 7
                                                            intFrameLengthChecksumCalculated += m_CurrentCANBusReceiveList(intLoopIndex)
                                                        Next
                                                        bytArrayTemp(0) = m_CurrentCANBusReceiveList(m_CurrentCANBusReceiveList.Count - 3)
                                                        bytArrayTemp(1) = m_CurrentCANBusReceiveList(m_CurrentCANBusReceiveList.Count - 4)
                                                        bytArrayTemp(2) = m_CurrentCANBusReceiveList(m_CurrentCANBusReceiveList.Count - 5)
                                                        bytArrayTemp(3) = m_CurrentCANBusReceiveList(m_CurrentCANBusReceiveList.Count - 6)
                                                        Dim intFrameLengthSentFromChecksum As Int32 = System.BitConverter.ToInt32(bytArrayTemp, 0)
                                                        If intFrameLengthSentFromChecksum = intFrameLengthChecksumCalculated Then
                                                            enErrorHalt = 16
                                                            If m_SystemErrorCANBusComm03 = True Then
                                                                m_SystemErrorCANBusComm03 = False
                                                                OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "CANBus", m_Name, "Communications - 003", 1, "ClassDriverInterfaceRuntime: CANBus OK", False, False, "")
                                                            End If
                                                            CANBusMessage = New ClassCANBusMessage(intCanBusBlockStartByte, intFrameDictionaryIndex, m_CurrentCANBusReceiveList.ToArray)
                                                            intFrameIndex = intFrameDictionaryIndex
                                                            If m_CANBusReceivedMessages.ContainsKey(CStr(intFrameIndex)) Then
                                                                m_CANBusReceivedMessages(CStr(intFrameIndex)) = CANBusMessage
                                                            Else
                                                                m_CANBusReceivedMessages.Add(CStr(intFrameIndex), CANBusMessage)
                                                            End If
                                                            enErrorHalt = 17
                                                            If OASLogs.m_LogTransactionsDriverInterface Then
                                                                OASLogs.LogTransaction(m_Name & " CANBus RX: " & ByteArrayToHexString(CANBusMessage.ReceivedBytes))
                                                            End If
                                                            m_CurrentCANBusReceiveList.Clear()
                                                        Else
                                                            enErrorHalt = 18
                                                            If m_SystemErrorCANBusComm03 = False Then
                                                                m_SystemErrorCANBusComm03 = True
                                                                OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "CANBus", m_Name, "Communications - 003", 1, "ClassDriverInterfaceRuntime: CANBus Invalid Checksum from received bytes.", False, False, "", New StackFrame(0, True))
                                                            End If
                                                        End If
                                                    Catch ex As Exception
                                                        enErrorHalt = 19
                                                        If m_SystemErrorCANBusComm03 = False Then
                                                            m_SystemErrorCANBusComm03 = True
                                                            OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "CANBus", m_Name, "Communications - 003", 1, "ClassDriverInterfaceRuntime: CANBus Invalid Checksum from received bytes.", False, False, "", New StackFrame(0, True))
                                                        End If
                                                    End Try
                                                Catch ex As Exception
                                                    enErrorHalt = 20
                                                    If m_SystemErrorCANBusComm03 = False Then
                                                        m_SystemErrorCANBusComm03 = True
                                                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "CANBus", m_Name, "Communications - 003", 1, "ClassDriverInterfaceRuntime: CANBus Could not convert Frame Size from received bytes.", False, False, "", New StackFrame(0, True))
                                                    End If
                                                End Try
                                            Else
                                                enErrorHalt = 21
                                            End If
                                        Else
                                            enErrorHalt = 22
                                        End If
                                    Else
                                        enErrorHalt = 23
                                    End If
                                Else
                                    enErrorHalt = 24
                                End If
                                If CANBusData(intIndex) = &HF5 Then  'Header 2
                                    enErrorHalt = 25
                                    If m_CurrentCANBusReceiveList(m_CurrentCANBusReceiveList.Count - 2) = &HFA Then
                                        enErrorHalt = 26
                                        m_CurrentCANBusReceiveList.Clear()
                                        bytValue = &HFA
                                        m_CurrentCANBusReceiveList.Add(bytValue)
                                        bytValue = &HF5
                                        m_CurrentCANBusReceiveList.Add(bytValue)
                                    End If
                                End If
                            End If
                        Next
                    End If

                    If OASLogs.m_LogTransactionsDriverInterface Then
                        OASLogs.LogTransaction(m_Name & " CANBus state.StepNumber: " & enErrorHalt.ToString)
                    End If

                    If m_SystemErrorCANBusComm01 = True Then
                        m_SystemErrorCANBusComm01 = False
                        OASLogs.LogSystemError(OASLogs.LogPriorities.NoAction, False, "CANBus", m_Name, "Communications - 001", 1, "ClassDriverInterfaceRuntime: CANBus Comm OK", False, False, "")
                    End If

                Catch ex As Exception

                    If m_SystemErrorCANBusComm01 = False Then
                        m_SystemErrorCANBusComm01 = True
                        Dim strError As String = ex.Message

                        OASLogs.LogSystemErrorWithStack(OASLogs.LogPriorities.NoAction, True, "CANBus", m_Name, "Communications - 001", 1, "ClassDriverInterfaceRuntime: CANBus Comm Failure: " & strError, False, False, "", New StackFrame(0, True))
                    End If

                End Try

                'Foreach device, check to see if the data was updated from the CANBus in the list.
                'If so, update the values in the real time array.

                sb = New StringBuilder 'Store information based on the Logs where the communications is posted or not posted and what is posted.

                For Each DeviceEntry As KeyValuePair(Of Integer, Dictionary(Of String, Object)) In Me.m_CANBusDriverInterface.CANBusDevicesOrderedList

                    MemoryTypeDictionary = DeviceEntry.Value
                    For Each AddressDictionaryEntry As KeyValuePair(Of String, Object) In MemoryTypeDictionary

                        AddressUpdateObject = AddressDictionaryEntry.Value

                        If m_CANBusReceivedMessages.ContainsKey(CStr(AddressUpdateObject.BlockNumber)) Then
                            'In this case, the bytes include the block, so it needs to be converted to data objects and models for opc-ua

                            CANBusMessage = m_CANBusReceivedMessages(CStr(AddressUpdateObject.BlockNumber))

                            If Not AddressUpdateObject.GoodValuesPosted Or Not CANBusMessage.Posted Then
                                'If the CAN Bus message was already posted successfully, but the good values for the address were not posted,
                                'execute the code below that will post it to the real time address, queues, drivers, set up subscriptions, etc.

                                If OASLogs.m_LogTransactionsDriverInterface Then
                                    sb.AppendLine(m_Name & " CANBus Message Posting: BlockNumber: " & AddressUpdateObject.BlockNumber.ToString)
                                    sb.Append(" Indexes:")
                                End If

                                CANBusMessage.Posted = True 'Post the CAN Bus message has was posted - even though a address in the message may not be posted.  Only do it once.

                                Dim intIndexForUpdate As Int32
                                Dim CANBusUpdateList As List(Of Object)
                                Dim ex3 As Exception

                                For Each CANBusIntegerIndex As KeyValuePair(Of Integer, List(Of Object)) In AddressUpdateObject.ListOfIndexesForUpdate
                                    Try
                                        intIndexForUpdate = CANBusIntegerIndex.Key
                                        If OASLogs.m_LogTransactionsDriverInterface Then
                                            sb.Append(" " & intIndexForUpdate.ToString)
                                        End If
                                        CANBusUpdateList = CANBusIntegerIndex.Value
                                        For Each SerialUpdateObject In CANBusUpdateList
                                            'Posts the good new reading to the CANBus update object as indexed by the frame index
                                            SerialUpdateObject.UpdateValue(CANBusMessage.ReceivedBytes, state.CurrentTimeForUpdates, True)
                                        Next
                                    Catch ex3
                                        If OASLogs.m_LogTransactionsDriverInterface Then
                                            sb.AppendLine(" Exception: " & ex3.Message)
                                        End If
                                    End Try
                                Next
                                If OASLogs.m_LogTransactionsDriverInterface Then
                                    sb.AppendLine(" ")
                                End If
                            End If
                            If AddressUpdateObject.BadValuesPosted = True Then
                                AddressUpdateObject.BadValuesPosted = False
                            End If

                            'Set this flag so it doesn't continuously post bad values for every PLC address

                            If AddressUpdateObject.GoodValuesPosted = False Then
                                AddressUpdateObject.GoodValuesPosted = True
                            End If

                            'Mark that we didn't just post bad values if we got here.
                            'Use m_AddValuesPostedAsBad to only post bad values once and set it back to false when good values are posted so bad values are posted if the connection goes bad.
                            m_AddValuesPostedAsBad = False

                        Else

                            If AddressUpdateObject.BadValuesPosted = False Then
                                'Doesn't have good values
                                AddressUpdateObject.BadValuesPosted = True
                                Dim SerialUpdateList1 As List(Of Object)
                                Dim SerialUpdateObject1 As ClassDriverInterfaceCANBusRuntimeUpdate
                                For Each SerialUpdateList1 In AddressUpdateObject.ListOfIndexesForUpdate.Values
                                    For Each SerialUpdateObject1 In SerialUpdateList1
                                        SerialUpdateObject1.UpdateValue(Nothing, state.CurrentTimeForUpdates, False)
                                    Next
                                Next
                            End If

                            AddressUpdateObject.GoodValuesPosted = False

                        End If

                    Next

                Next

                If OASLogs.m_LogTransactionsDriverInterface AndAlso sb.Length > 0 Then
                    OASLogs.LogTransaction(sb.ToString)
                End If

            End If

        End If

    End Sub

End Class
