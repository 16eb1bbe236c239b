' Opens or reopens the transport for one driver interface: a Modbus master or slave over Ethernet
' or a serial port, or a serial port for a CANBus driver. Each call first tears down any existing
' TCP client, slave network, listener and serial port. It then rebuilds the transport from either
' the primary or the failover settings. Connection state lives in the m_...Connected flags, which
' are cleared at the start and set again only as each stage succeeds. Failures are reported
' through latched system errors and alarms, and the Err06 progress index tells which step threw.
' When transaction logging is on for this interface, the steps are collected in a buffer and
' written once as a custom log.
Option Strict Off
Imports System
Imports System.Threading
Imports System.IO.Ports
Imports System.Xml.Serialization
Imports System.Net
Imports Newtonsoft.Json
Imports System.Net.Sockets
Imports System.Timers
Imports OASCIPLibrary
Imports EvviRen
Imports System.Text
Imports FENREVEL_Driver_Library
Imports UaClient
Imports UaBase
Imports ToolboxVB
Imports BrilaRel
Imports MTConnect.Shared
Imports FENREVELCommStd
Imports System.Net.Security
Imports System.Net.Mail
Imports SharpSnmpLib
Imports System.Diagnostics
Imports MTConnect.Devices
Imports Google.Protobuf.WellKnownTypes
Imports NModbus
Imports NModbus.Serial

Partial Public Class ClassDriverInterfaceRuntime

    ''' <summary>
    ''' Returns without throwing on the paths written here: an exception from any step lands in the
    ''' outer Catch, which records the failure. Callers judge success by the m_...Connected flags,
    ''' not by the returned task. Nothing in the body is awaited, so all work, including the timed
    ''' wait on the socket connect, runs synchronously on the caller's thread.
    ''' </summary>
    Private Async Function Connect(UseFailOverSettings As Boolean) As Task
        ' Progress marker reported in the outer Catch. For example, an exception thrown by
        ' m_Port.Open() on a Modbus serial port is logged as "Error Index: 41". A bad IP text in
        ' slave mode is logged as index 26.
        Dim Err06 As Integer

        ' The chosen address and port are kept in fields rather than locals, so the rest of the
        ' class sees which settings the live connection uses. The Ethernet address and port switch
        ' for both master and slave, but the Modbus serial branch switches only for a master.
        m_UseFailOverSettings = UseFailOverSettings
        If m_UseFailOverSettings = True Then
            m_IPAddressToUse = m_Failover_IPAddress
            m_PortToUse = m_Failover_TCPPortNumber
        Else
            m_IPAddressToUse = m_IPAddress
            m_PortToUse = m_TCPPortNumber
        End If

        ' Defaults to False, so it stays False when CheckSocket fails or when ConnectAsync throws.
        ' Only a connect that finishes within m_ConnectionTimeout makes it True.
        Dim ConnectAsyncIsComplete As Boolean

        Err06 = 0
        ' Detailed logging is decided inside the Try below. SBLog is only touched when this flag
        ' is True, so it is never used unassigned.
        Dim DoDetailedLog As Boolean = False
        Dim SBLog As StringBuilder
        Try

            ' Simulation mode reports a connected TCP client, listener and IP master without
            ' touching any socket or port. It also leaves existing connections and the other flags
            ' as they were. Exit Function here also skips the log flush at the end, which has
            ' nothing to write because DoDetailedLog is still False.
            If m_FakeModbusComm Then
                m_TCPClientConnected = True
                m_TCPListenerConnected = True
                m_ModbusIpMasterConnected = True
                Exit Function
            End If

            ' Every connection flag is cleared before anything is torn down. A failure at any
            ' later step therefore leaves the interface marked disconnected, even when the outer
            ' Catch is not reached.
            m_ModbusSerialMasterConnected = False
            m_ModbusIpMasterConnected = False
            m_ModbusTcpSlaveConnected = False
            m_ModbusSerialSlaveConnected = False

            m_TCPClientConnected = False
            m_TCPListenerConnected = False
            m_PortConnected = False

            ' Detailed logging needs global Modbus transaction logging and a Modbus driver. The
            ' interface filter must also be empty, which means all interfaces, or equal to this
            ' interface's name.
            If FENREVELLogs.m_LogTransactionsModbus = True Then
                If m_Driver = DriverTypes.Modbus Then
                    If FENREVELLogs.m_LogTransactionsModbus_DriverInterface = "" OrElse FENREVELLogs.m_LogTransactionsModbus_DriverInterface = m_Name Then
                        SBLog = New StringBuilder
                        DoDetailedLog = True
                    End If
                End If
            End If

            ' Closing the previous client ignores errors, so a socket that is already broken
            ' cannot stop the reconnect.
            Try
                If m_TCPClient IsNot Nothing Then
                    m_TCPClient.Close()
                End If
            Catch ex As Exception
            End Try

            Err06 = 1
            ' The old slave network and listener are released before a new listener is bound.
            ' Otherwise the new TcpListener on the same address and port could fail to start.
            Try
                If m_ModbusTcpSlaveNetwork IsNot Nothing Then
                    m_ModbusTcpSlaveNetwork.Dispose()
                End If

                If m_TCPListener IsNot Nothing Then
                    m_TCPListener.Stop()
                End If
            Catch
            End Try

            Err06 = 2
            ' The serial port is closed before any new SerialPort is created for the same device
            ' name. A port still held open would make the later Open fail.
            If m_Port IsNot Nothing Then
                Try
                    m_Port.Close()
                Catch
                End Try
            End If

            Err06 = 3

            Err06 = 4
            If m_Driver = DriverTypes.Modbus Then
                Err06 = 5
                ' Counts every Modbus attempt. m_ModbusConnectFailures is raised only on the
                ' socket failure path and in the outer Catch, so the two counters together give a
                ' failure ratio.
                m_ModbusConnectTries += 1

                If m_Connection = ConnectionTypes.Ethernet Then
                    If m_ModbusType = ModbusTypes.Master Then
                        Err06 = 6

                        Dim SocketCheckOK As Boolean = False
                        Dim SocketConnectOK As Boolean = False
                        Dim SocketConnectEx As String = "Not Attempted"

                        If DoDetailedLog Then
                            SBLog.AppendLine("Connect: Before CheckSocket")
                        End If

                        ' The reachability check gates the connect attempt. When it fails, no
                        ' TcpClient is created and control falls to the failure branch with
                        ' SocketCheckOK still False.
                        If CheckSocket(m_UseFailOverSettings) Then
                            If DoDetailedLog Then
                                SBLog.AppendLine("Connect: IP Address reachable")
                            End If

                            SocketCheckOK = True

                            Err06 = 7
                            m_TCPClient = New TcpClient()

                            Err06 = 8

                            If DoDetailedLog Then
                                SBLog.AppendLine("Connect: Before Connect")
                            End If

                            Try
                                ' Wait returns False when the connect has not finished within
                                ' m_ConnectionTimeout milliseconds. If the connect faults within
                                ' that time, Wait throws, typically an AggregateException, and the
                                ' Catch below handles it. For example, with a timeout of 3000 a
                                ' host that never answers yields False after about three seconds.
                                ConnectAsyncIsComplete = m_TCPClient.ConnectAsync(m_IPAddressToUse, m_PortToUse).Wait(System.TimeSpan.FromMilliseconds(m_ConnectionTimeout))

                            Catch ex As Exception

                                ' Errors from closing are swallowed so the original connect
                                ' exception stays the one reported.
                                Try
                                    m_TCPClient.Close()
                                Catch
                                End Try

                                SocketConnectEx = ex.Message

                                ' Read quality is marked bad at once, before the latched alarm
                                ' logic, so data consumers see the loss even when the alarm was
                                ' already raised earlier.
                                UpdateReadQuality(False)

                                ' Latch: the error and alarm are posted only on the first failure
                                ' in a row. Because the latch is now set, the failure branch below
                                ' will not post a second message for the same attempt.
                                If Not m_SystemErrorModbusComm07 Then
                                    m_SystemErrorModbusComm07 = True
                                    FENREVELLogs.LogSystemErrorWithStack(SystemErrorMainIDs.Modbus, True, "Modbus", m_Name, "Communications - 007", 1, "Modbus TCP connection was not accepted.  Socket connect failed. Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-007", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus TCP connection was not accepted.  Socket connect failed. Exception: " & ex.Message, True, 0)
                                End If

                                If DoDetailedLog Then
                                    SBLog.AppendLine("Connect: Before ConnectAsync")
                                End If

                                If DoDetailedLog Then
                                    SBLog.Append("*** Connect: ")
                                    SBLog.Append("Exception: ")
                                    SBLog.AppendLine(ex.Message)
                                End If

                            End Try

                            ' Records whether the connect finished in time, so the failure branch
                            ' can tell a timeout or exception apart from a failed reachability
                            ' check. After a timeout, SocketConnectEx still holds its initial
                            ' text.
                            SocketConnectOK = ConnectAsyncIsComplete

                            Err06 = 9
                        Else
                            Err06 = 10
                            If DoDetailedLog Then
                                SBLog.Append("*** Connect: ")
                                SBLog.Append("Socket cannot reach: ")
                                SBLog.AppendLine(m_IPAddressToUse)
                            End If
                        End If

                        Err06 = 11
                        ' Socket options and the Modbus master are set up only on a connected
                        ' client. Every other outcome goes to the Else branch, which counts the
                        ' failure and returns.
                        If ConnectAsyncIsComplete = True Then

                            Err06 = 12

                            ' NoDelay set to True turns off Nagle coalescing, so small Modbus
                            ' frames are sent at once.
                            m_TCPClient.NoDelay = m_DisableNagle

                            Err06 = 14

                            Err06 = 16
                            ' These socket timeouts use the same m_Timeout as the Modbus transport
                            ' below, so a stalled read fails at the same point either way.
                            m_TCPClient.ReceiveTimeout = m_Timeout

                            Err06 = 17
                            m_TCPClient.SendTimeout = m_Timeout

                            Err06 = 18
                            ' The Ethernet framing picks the master. RTU and ASCII frames are
                            ' carried over the TCP stream through TcpClientAdapter and use the
                            ' serial-master field. TCP framing is built by CreateModbusTCPMaster.
                            Select Case m_ModbusEthernetType
                                Case SerialTypes.RTU, SerialTypes.ENRON_RTU
                                    Err06 = 19
                                    Dim factory As New NModbus.ModbusFactory()
                                    m_ModbusSerialMaster = factory.CreateRtuMaster(New NModbus.IO.TcpClientAdapter(m_TCPClient))
                                    m_ModbusSerialMaster.Transport.ReadTimeout = m_Timeout
                                    m_ModbusSerialMaster.Transport.WriteTimeout = m_Timeout
                                    m_ModbusSerialMaster.Transport.Retries = m_NumberOfRetries
                                    ' The packet delay is scaled by 1000 into milliseconds and
                                    ' used as the retry wait, with 250 ms as the minimum. For
                                    ' example, 0.5 gives 500 ms. 0.1 gives 100, which is raised to
                                    ' 250. 0 also gives 250.
                                    If m_ModbusDelayBetweenPackets * 1000 > 250 Then
                                        m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = m_ModbusDelayBetweenPackets * 1000
                                    Else
                                        m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = 250
                                    End If
                                    ' The serial-master flag is used here even though the link is
                                    ' TCP, because the RTU master is stored in
                                    ' m_ModbusSerialMaster.
                                    m_ModbusSerialMasterConnected = True
                                Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII
                                    Err06 = 20
                                    Dim factory As New NModbus.ModbusFactory()
                                    m_ModbusSerialMaster = factory.CreateAsciiMaster(New NModbus.IO.TcpClientAdapter(m_TCPClient))
                                    m_ModbusSerialMaster.Transport.ReadTimeout = m_Timeout
                                    m_ModbusSerialMaster.Transport.WriteTimeout = m_Timeout
                                    m_ModbusSerialMaster.Transport.Retries = m_NumberOfRetries
                                    If m_ModbusDelayBetweenPackets * 1000 > 250 Then
                                        m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = m_ModbusDelayBetweenPackets * 1000
                                    Else
                                        m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = 250
                                    End If
                                    m_ModbusSerialMasterConnected = True
                                Case SerialTypes.TCP, SerialTypes.ENRON_TCP
                                    Err06 = 21
                                    CreateModbusTCPMaster()
                            End Select

                            Err06 = 22
                            ' The latched error is cleared only after the master is built. The
                            ' recovery message and alarm (with False as the active flag) are
                            ' posted once per outage.
                            m_TCPClientConnected = True
                            If m_SystemErrorModbusComm07 = True Then
                                m_SystemErrorModbusComm07 = False
                                FENREVELLogs.LogSystemError(SystemErrorMainIDs.Modbus, False, "Modbus", m_Name, "Communications - 007", 1, "Modbus TCP connected.", False, False, "")
                                FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-007", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus TCP connected.", False, 0)
                            End If

                            If DoDetailedLog Then
                                SBLog.AppendLine("Connect: Socket connected " & m_IPAddressToUse)
                            End If

                        Else

                            ' Failure path for any outcome except a connected socket: a failed
                            ' reachability check, a timeout, or a connect exception.
                            UpdateReadQuality(False)

                            ' The progress index tells the stages apart: 231 means the
                            ' reachability check failed, and 232 means the connect did not finish.
                            If SocketCheckOK = False Then
                                Err06 = 231
                            Else
                                If SocketConnectOK = False Then
                                    Err06 = 232
                                Else
                                    Err06 = 233
                                End If
                            End If

                            ' The flags are cleared again here, not only at the start. This path
                            ' returns before the end-of-method code, so the state must be final at
                            ' this point.
                            m_ModbusConnectFailures += 1
                            m_ModbusIpMasterConnected = False
                            m_ModbusSerialMasterConnected = False
                            m_ModbusTcpSlaveConnected = False
                            m_ModbusSerialSlaveConnected = False
                            m_TCPClientConnected = False
                            m_TCPListenerConnected = False
                            m_PortConnected = False

                            ' This block posts a message only if the Catch above did not already
                            ' set the latch. That happens on reachability failure and on timeout.
                            ' The message text names the stage that failed.
                            If Not m_SystemErrorModbusComm07 Then
                                m_SystemErrorModbusComm07 = True
                                If SocketCheckOK = False Then
                                    FENREVELLogs.LogSystemErrorWithStack(SystemErrorMainIDs.Modbus, True, "Modbus", m_Name, "Communications - 007", 1, "Modbus TCP connection was not accepted.  Socket Check failed.", False, False, "", New StackFrame(0, True))
                                    FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-007", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus TCP connection was not accepted.  Socket Check failed.", True, 0)
                                Else
                                    If SocketConnectOK = False Then
                                        FENREVELLogs.LogSystemErrorWithStack(SystemErrorMainIDs.Modbus, True, "Modbus", m_Name, "Communications - 007", 1, "Modbus TCP connection was not accepted.  Connect failed. Exception: " & SocketConnectEx, False, False, "", New StackFrame(0, True))
                                        FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-007", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus TCP connection was not accepted.  Connect failed. Exception: " & SocketConnectEx, True, 0)
                                    Else
                                        FENREVELLogs.LogSystemErrorWithStack(SystemErrorMainIDs.Modbus, True, "Modbus", m_Name, "Communications - 007", 1, "Modbus TCP connection was not accepted.  Socket Check was successful and Asyc Connect suceeded.", False, False, "", New StackFrame(0, True))
                                        FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-007", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus TCP connection was not accepted.  Socket Check was successful and Asyc Connect suceeded.", True, 0)
                                    End If
                                End If
                            End If

                            If DoDetailedLog Then
                                SBLog.AppendLine("*** Socket connect failed " & m_IPAddressToUse)
                            End If

                            ' The buffer is flushed here because the Exit Function below skips the
                            ' flush at the end of the method.
                            If DoDetailedLog Then
                                If SBLog.Length > 0 Then
                                    FENREVELLogs.LogCustom("Modbus-" & m_Name, SBLog.ToString)
                                End If
                            End If

                            Exit Function

                        End If

                    Else

                        ' Slave mode: this interface accepts Modbus TCP requests on the configured
                        ' address and port instead of connecting out.
                        If DoDetailedLog Then
                            SBLog.AppendLine("Constructing Modbus TCP Slave.")
                        End If

                        Err06 = 24
                        Dim DataStore As NModbus.ISlaveDataStore
                        ' Reusing the existing slave's data store keeps register and coil values
                        ' across reconnects. A new store is made only on the first connect.
                        If m_ModbusTcpSlave IsNot Nothing Then
                            If DoDetailedLog Then
                                SBLog.AppendLine("Slave data store already exists.")
                            End If

                            Err06 = 25
                            DataStore = m_ModbusTcpSlave.DataStore
                        Else
                            If DoDetailedLog Then
                                SBLog.AppendLine("Construction new slave data store.")
                            End If

                            DataStore = New NModbus.Data.SlaveDataStore
                        End If

                        Err06 = 26
                        ' IPAddress.Parse accepts only a literal address, not a host name. Bad
                        ' text throws FormatException, which the outer Catch reports with index
                        ' 26.
                        Dim ModbusTcpIpAddress As System.Net.IPAddress = System.Net.IPAddress.Parse(m_IPAddressToUse)

                        If DoDetailedLog Then
                            SBLog.AppendLine("Using IP address: " & m_IPAddressToUse)
                        End If

                        Err06 = 27
                        ' The listener is stopped a second time, because the teardown above can be
                        ' skipped when Dispose of the slave network throws first in that shared
                        ' Try.
                        If m_TCPListener IsNot Nothing Then
                            Try
                                m_TCPListener.Stop()
                            Catch ex As Exception

                            End Try
                        End If
                        m_TCPListener = New TcpListener(ModbusTcpIpAddress, m_PortToUse)

                        If DoDetailedLog Then
                            SBLog.AppendLine("Listener constructed on port " & m_PortToUse.ToString)
                        End If

                        Err06 = 28
                        ' Start binds the socket. An address that is not local, or a port already
                        ' in use, throws a SocketException, which is reported as index 28.
                        m_TCPListener.Start()

                        If DoDetailedLog Then
                            SBLog.AppendLine("Listener started.")
                        End If

                        Err06 = 29
                        Dim Factory As New NModbus.ModbusFactory()

                        ' The slave is rebuilt only when none exists or when the configured unit
                        ' id has changed. In both cases it gets the store chosen above, so data
                        ' survives a change of unit id.
                        If m_ModbusTcpSlave Is Nothing OrElse m_ModbusSlaveDeviceAddress <> m_ModbusTcpSlave.UnitId Then
                            m_ModbusTcpSlave = Factory.CreateSlave(m_ModbusSlaveDeviceAddress, DataStore)
                        End If

                        If DoDetailedLog Then
                            SBLog.AppendLine("Slave created.")
                        End If

                        ' A new slave network is built on each connect, because the previous one
                        ' was disposed during teardown.
                        m_ModbusTcpSlaveNetwork = Factory.CreateSlaveNetwork(m_TCPListener)

                        If DoDetailedLog Then
                            SBLog.AppendLine("Slave Network created.")
                        End If

                        Err06 = 30
                        m_ModbusTcpSlaveNetwork.AddSlave(m_ModbusTcpSlave)

                        If DoDetailedLog Then
                            SBLog.AppendLine("Slave added to network.")
                        End If

                        m_ModbusTcpSlaveConnected = True

                        Err06 = 33
                        ' ListenAsync is started but not awaited, so the method carries on while
                        ' the network accepts clients in the background. Errors raised later by
                        ' that task do not reach the Catch here.
                        m_ModbusTcpSlaveNetwork.ListenAsync()

                        If DoDetailedLog Then
                            SBLog.AppendLine("Slave network listening.")
                        End If

                        m_ModbusTcpSlaveConnected = True

                        Err06 = 34

                        Err06 = 35
                        m_TCPListenerConnected = True

                    End If
                ElseIf m_Connection = ConnectionTypes.Serial Then
                    Err06 = 36
                    ' Failover serial settings are used only for a Modbus master. A serial slave
                    ' always opens the primary port, even when failover was requested.
                    If m_ModbusType = ModbusTypes.Master And UseFailOverSettings Then

                        If FENREVELSystem.WinOS Then
                            ' On Windows the port name is built from a number, so 3 becomes
                            ' "COM3". On other systems the configured device name is used as it
                            ' is.
                            m_Port = New SerialPort("COM" & m_Failover_SerialPortNumber.ToString)
                        Else
                            m_Port = New SerialPort(m_Failover_SerialPortName)
                        End If

                        Err06 = 37
                        m_Port.BaudRate = ReturnBaudRateAsInteger(m_Failover_BaudRate)

                        Err06 = 38
                        m_Port.DataBits = ReturnDataBitsAsInteger(m_Failover_DataBits)

                        'this select case is to avoid an error with the SerialPort.  At times, an error occured setting the Parity property.  We may be able to bypass that error by verifying the value before a value is assigned.
                        Err06 = 39
                        ' Any value not listed leaves the SerialPort's own default parity in
                        ' place.
                        Select Case m_Failover_Parity
                            Case ParityTypes.None
                                m_Port.Parity = Parity.None
                            Case ParityTypes.Odd
                                m_Port.Parity = Parity.Odd
                            Case ParityTypes.Even
                                m_Port.Parity = Parity.Even
                            Case ParityTypes.Mark
                                m_Port.Parity = Parity.Mark
                            Case ParityTypes.Space
                                m_Port.Parity = Parity.Space
                        End Select

                        ' As with parity, an unlisted value leaves the SerialPort's default stop
                        ' bits unchanged.
                        Select Case m_Failover_StopBits
                            Case StopBitsTypes.None
                                m_Port.StopBits = System.IO.Ports.StopBits.None
                            Case StopBitsTypes.One
                                m_Port.StopBits = System.IO.Ports.StopBits.One
                            Case StopBitsTypes.Two
                                m_Port.StopBits = System.IO.Ports.StopBits.Two
                            Case StopBitsTypes.OnePointFive
                                m_Port.StopBits = System.IO.Ports.StopBits.OnePointFive
                        End Select
                    Else

                        ' Primary settings: used by a master that is not failing over, and always
                        ' by a slave.
                        If FENREVELSystem.WinOS Then
                            m_Port = New SerialPort("COM" & m_SerialPortNumber.ToString)
                        Else
                            m_Port = New SerialPort(m_SerialPortName)
                        End If

                        Err06 = 37
                        m_Port.BaudRate = ReturnBaudRateAsInteger(m_BaudRate)

                        Err06 = 38
                        m_Port.DataBits = ReturnDataBitsAsInteger(m_DataBits)

                        'this select case is to avoid an error with the SerialPort.  At times, an error occured setting the Parity property.  We may be able to bypass that error by verifying the value before a value is assigned.
                        Err06 = 39
                        Select Case m_Parity
                            Case ParityTypes.None
                                m_Port.Parity = Parity.None
                            Case ParityTypes.Odd
                                m_Port.Parity = Parity.Odd
                            Case ParityTypes.Even
                                m_Port.Parity = Parity.Even
                            Case ParityTypes.Mark
                                m_Port.Parity = Parity.Mark
                            Case ParityTypes.Space
                                m_Port.Parity = Parity.Space
                        End Select

                        Select Case m_StopBits
                            Case StopBitsTypes.None
                                m_Port.StopBits = System.IO.Ports.StopBits.None
                            Case StopBitsTypes.One
                                m_Port.StopBits = System.IO.Ports.StopBits.One
                            Case StopBitsTypes.Two
                                m_Port.StopBits = System.IO.Ports.StopBits.Two
                            Case StopBitsTypes.OnePointFive
                                m_Port.StopBits = System.IO.Ports.StopBits.OnePointFive
                        End Select
                    End If

                    Err06 = 40
                    ' These serial timeouts match the transport timeouts set on the master below.
                    m_Port.WriteTimeout = m_Timeout
                    m_Port.ReadTimeout = m_Timeout

                    ' The failover RTS setting follows the same master-only rule as the rest of
                    ' the failover serial settings.
                    If m_ModbusType = ModbusTypes.Master And UseFailOverSettings Then
                        m_Port.RtsEnable = m_Failover_RTSEnable
                    Else
                        m_Port.RtsEnable = m_RTSEnable
                    End If

                    Err06 = 41
                    ' All port properties are set before Open, so the device opens with its final
                    ' line settings. A missing or busy port throws here and is reported as index
                    ' 41.
                    m_Port.Open()

                    ' The logged port name is built again with the same failover and OS rules as
                    ' the constructor above, so it names the device that was opened.
                    If DoDetailedLog Then
                        SBLog.Append("Serial Port ")
                        If m_ModbusType = ModbusTypes.Master And UseFailOverSettings Then
                            If FENREVELSystem.WinOS Then
                                SBLog.Append("COM" & m_Failover_SerialPortNumber.ToString)
                            Else
                                SBLog.Append(m_Failover_SerialPortName)
                            End If
                        ElseIf FENREVELSystem.WinOS Then
                            SBLog.Append("COM" & m_SerialPortNumber.ToString)
                        Else
                            SBLog.Append(m_SerialPortName)
                        End If
                        SBLog.AppendLine(" Opened Successfully")
                    End If

                    Err06 = 42
                    If m_ModbusType = ModbusTypes.Master Then

                        ' On a serial link the master is built from the serial framing type, and
                        ' the master talks over the open port. RTU and ASCII use the same
                        ' retry-wait rule as the Ethernet masters: the delay times 1000 in
                        ' milliseconds, with at least 250.
                        Select Case m_SerialType
                            Case SerialTypes.RTU, SerialTypes.ENRON_RTU

                                Err06 = 43
                                Dim factory As New NModbus.ModbusFactory()
                                m_ModbusSerialMaster = factory.CreateRtuMaster(m_Port)
                                m_ModbusSerialMaster.Transport.ReadTimeout = m_Timeout
                                m_ModbusSerialMaster.Transport.WriteTimeout = m_Timeout
                                m_ModbusSerialMaster.Transport.Retries = m_NumberOfRetries
                                If m_ModbusDelayBetweenPackets * 1000 > 250 Then
                                    m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = m_ModbusDelayBetweenPackets * 1000
                                Else
                                    m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = 250
                                End If
                                m_ModbusSerialMasterConnected = True
                            Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII

                                Err06 = 44
                                Dim factory As New NModbus.ModbusFactory()
                                m_ModbusSerialMaster = factory.CreateAsciiMaster(m_Port)
                                m_ModbusSerialMaster.Transport.ReadTimeout = m_Timeout
                                m_ModbusSerialMaster.Transport.WriteTimeout = m_Timeout
                                m_ModbusSerialMaster.Transport.Retries = m_NumberOfRetries
                                If m_ModbusDelayBetweenPackets * 1000 > 250 Then
                                    m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = m_ModbusDelayBetweenPackets * 1000
                                Else
                                    m_ModbusSerialMaster.Transport.WaitToRetryMilliseconds = 250
                                End If
                                m_ModbusSerialMasterConnected = True
                            ' This case builds the IP master from m_TCPClient, not from the serial
                            ' port just opened, and stores it in m_ModbusIpMaster.
                            Case SerialTypes.TCP, SerialTypes.ENRON_TCP

                                Err06 = 45
                                Dim factory As New NModbus.ModbusFactory()
                                m_ModbusIpMaster = factory.CreateMaster(m_TCPClient)
                                m_ModbusIpMaster.Transport.ReadTimeout = m_Timeout
                                m_ModbusIpMaster.Transport.WriteTimeout = m_Timeout
                                m_ModbusIpMaster.Transport.Retries = m_NumberOfRetries
                                If m_ModbusDelayBetweenPackets * 1000 > 250 Then
                                    m_ModbusIpMaster.Transport.WaitToRetryMilliseconds = m_ModbusDelayBetweenPackets * 1000
                                Else
                                    m_ModbusIpMaster.Transport.WaitToRetryMilliseconds = 250
                                End If
                                m_ModbusIpMasterConnected = True
                        End Select

                        Err06 = 46
                    Else

                        ' Serial slave: a slave network is built on the open port, and the slave
                        ' keeps any existing data store, like the TCP slave.
                        Select Case m_SerialType
                            Case SerialTypes.RTU, SerialTypes.ENRON_RTU

                                Err06 = 47
                                Dim DataStore As NModbus.ISlaveDataStore
                                If m_ModbusSerialSlave IsNot Nothing Then
                                    DataStore = m_ModbusSerialSlave.DataStore
                                Else
                                    DataStore = New NModbus.Data.SlaveDataStore
                                End If

                                Err06 = 48
                                Dim Factory As New NModbus.ModbusFactory()
                                ' RTU framing selects the RTU slave network. The ASCII case below
                                ' differs only in using the ASCII network.
                                m_ModbusSerialSlaveNetwork = Factory.CreateRtuSlaveNetwork(m_Port)

                                ' Unlike the TCP slave, the serial slave is recreated on every
                                ' connect, even when the unit id has not changed. Only its data
                                ' store is carried over.
                                m_ModbusSerialSlave = Factory.CreateSlave(m_ModbusSlaveDeviceAddress, DataStore)

                                m_ModbusSerialSlaveNetwork.AddSlave(m_ModbusSerialSlave)

                                ' A new token source is stored next to the listen task, so the
                                ' background listener can be cancelled through its token.
                                m_ModbusSlaveSerialListenCts = New CancellationTokenSource

                                ' The listen task runs in the background and is kept in a field
                                ' rather than awaited, so Connect returns while the slave keeps
                                ' serving requests.
                                m_ModbusSlaveSerialListenTask = m_ModbusSerialSlaveNetwork.ListenInBackgroundAsync(m_ModbusSlaveSerialListenCts.Token)

                                Err06 = 49
                                Err06 = 50
                                Err06 = 51

                                m_ModbusSerialSlaveConnected = True
                            Case SerialTypes.ASCII, SerialTypes.ENRON_ASCII

                                Err06 = 52
                                Dim DataStore As NModbus.ISlaveDataStore
                                If m_ModbusSerialSlave IsNot Nothing Then
                                    DataStore = m_ModbusSerialSlave.DataStore
                                Else
                                    DataStore = New NModbus.Data.SlaveDataStore
                                End If

                                Err06 = 53
                                Dim Factory As New NModbus.ModbusFactory()
                                m_ModbusSerialSlaveNetwork = Factory.CreateAsciiSlaveNetwork(m_Port)

                                m_ModbusSerialSlave = Factory.CreateSlave(m_ModbusSlaveDeviceAddress, DataStore)

                                m_ModbusSerialSlaveNetwork.AddSlave(m_ModbusSerialSlave)

                                m_ModbusSlaveSerialListenCts = New CancellationTokenSource

                                m_ModbusSlaveSerialListenTask = m_ModbusSerialSlaveNetwork.ListenInBackgroundAsync(m_ModbusSlaveSerialListenCts.Token)

                                Err06 = 56
                                m_ModbusSerialSlaveConnected = True

                        End Select

                    End If

                    ' Set for both master and slave once the serial setup finishes. A serial
                    ' framing type that matches no case still gets this flag, without a master or
                    ' slave flag.
                    m_PortConnected = True
                End If
            End If

            ' This check is a separate If, not part of the Modbus chain, so it runs only for a
            ' CANBus driver. In that case only the teardown above and this block take effect.
            If m_Driver = DriverTypes.CANBus Then
                ' CanBus uses a serial port to receive data.
                Err06 = 57
                ' CANBus uses the failover serial settings whenever failover is requested, with no
                ' master or slave check.
                If UseFailOverSettings = True Then

                    If FENREVELSystem.WinOS Then
                        m_Port = New SerialPort("COM" & m_Failover_SerialPortNumber.ToString)
                    Else
                        m_Port = New SerialPort(m_Failover_SerialPortName)
                    End If

                    m_Port.BaudRate = ReturnBaudRateAsInteger(m_Failover_BaudRate)

                    m_Port.DataBits = ReturnDataBitsAsInteger(m_Failover_DataBits)

                    'this select case is to avoid an error with the SerialPort.  At times, an error occurred setting the Parity property.  We may be able to bypass that error by verifying the value before a value is assigned.
                    Select Case m_Failover_Parity
                        Case ParityTypes.None
                            m_Port.Parity = Parity.None
                        Case ParityTypes.Odd
                            m_Port.Parity = Parity.Odd
                        Case ParityTypes.Even
                            m_Port.Parity = Parity.Even
                        Case ParityTypes.Mark
                            m_Port.Parity = Parity.Mark
                        Case ParityTypes.Space
                            m_Port.Parity = Parity.Space
                    End Select

                    Select Case m_Failover_StopBits
                        Case StopBitsTypes.None
                            m_Port.StopBits = System.IO.Ports.StopBits.None
                        Case StopBitsTypes.One
                            m_Port.StopBits = System.IO.Ports.StopBits.One
                        Case StopBitsTypes.Two
                            m_Port.StopBits = System.IO.Ports.StopBits.Two
                        Case StopBitsTypes.OnePointFive
                            m_Port.StopBits = System.IO.Ports.StopBits.OnePointFive
                    End Select
                Else

                    If FENREVELSystem.WinOS Then
                        m_Port = New SerialPort("COM" & m_SerialPortNumber.ToString)
                    Else
                        m_Port = New SerialPort(m_SerialPortName)
                    End If

                    m_Port.BaudRate = ReturnBaudRateAsInteger(m_BaudRate)

                    m_Port.DataBits = ReturnDataBitsAsInteger(m_DataBits)

                    'this select case is to avoid an error with the SerialPort.  At times, an error occurred setting the Parity property.  We may be able to bypass that error by verifying the value before a value is assigned.
                    Select Case m_Parity
                        Case ParityTypes.None
                            m_Port.Parity = Parity.None
                        Case ParityTypes.Odd
                            m_Port.Parity = Parity.Odd
                        Case ParityTypes.Even
                            m_Port.Parity = Parity.Even
                        Case ParityTypes.Mark
                            m_Port.Parity = Parity.Mark
                        Case ParityTypes.Space
                            m_Port.Parity = Parity.Space
                    End Select

                    Select Case m_StopBits
                        Case StopBitsTypes.None
                            m_Port.StopBits = System.IO.Ports.StopBits.None
                        Case StopBitsTypes.One
                            m_Port.StopBits = System.IO.Ports.StopBits.One
                        Case StopBitsTypes.Two
                            m_Port.StopBits = System.IO.Ports.StopBits.Two
                        Case StopBitsTypes.OnePointFive
                            m_Port.StopBits = System.IO.Ports.StopBits.OnePointFive
                    End Select
                End If

                m_Port.WriteTimeout = m_Timeout
                m_Port.ReadTimeout = m_Timeout

                If UseFailOverSettings = True Then
                    m_Port.RtsEnable = m_Failover_RTSEnable
                Else
                    m_Port.RtsEnable = m_RTSEnable
                End If

                ' The larger receive buffer must be set before Open, because SerialPort does not
                ' allow its buffer size to change while the port is open.
                m_Port.ReadBufferSize = 10000

                Err06 = 58
                ' An exception from opening the CANBus port is reported by the outer Catch as
                ' index 58.
                m_Port.Open()

                If DoDetailedLog Then
                    SBLog.Append("Serial Port ")
                    If UseFailOverSettings = True Then
                        If FENREVELSystem.WinOS Then
                            SBLog.Append("COM" & m_Failover_SerialPortNumber.ToString)
                        Else
                            SBLog.Append(m_Failover_SerialPortName)
                        End If
                    ElseIf FENREVELSystem.WinOS Then
                        SBLog.Append("COM" & m_SerialPortNumber.ToString)
                    Else
                        SBLog.Append(m_SerialPortName)
                    End If
                    SBLog.AppendLine(" Opened Successfully")
                End If

                Err06 = 59

                ' For CANBus, the serial-master flag together with m_PortConnected marks the open
                ' port as connected.
                m_ModbusSerialMasterConnected = True
                m_PortConnected = True

            End If

            Err06 = 65
            ' Latch for general Connect errors: once a later call finishes the Try without an
            ' exception, the error and alarm are cleared a single time. The TCP-failure path
            ' returns before reaching this point, so it never clears this latch.
            If m_SystemError05 = True Then
                m_SystemError05 = False
                FENREVELLogs.LogSystemError(SystemErrorMainIDs.DriverInterface, False, "DriverInterface", m_Name, "System - 005", 5, "ClassDriverInterfaceRuntime: Connect: Main OK", False, False, "")
                FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-Config-005", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus Connect OK", False, 0)
            End If

        Catch ex As Exception
            ' Any exception from teardown, setup or Open ends here. The failure is counted, every
            ' flag is cleared, and the Err06 index is logged with the message so the failing step
            ' can be found.
            If DoDetailedLog Then
                SBLog.Append("*** Connect: ")
                SBLog.Append("Exception: ")
                SBLog.AppendLine(ex.Message)
            End If
            m_ModbusConnectFailures += 1
            m_ModbusIpMasterConnected = False
            m_ModbusSerialMasterConnected = False
            m_ModbusTcpSlaveConnected = False
            m_ModbusSerialSlaveConnected = False
            m_TCPClientConnected = False
            m_TCPListenerConnected = False
            m_PortConnected = False
            FENREVELLogs.LogSystemErrorWithStack(SystemErrorMainIDs.DriverInterface, True, "DriverInterface", m_Name, "System - 005", 5, "ClassDriverInterfaceRuntime: Connect: Error Index: " & Err06.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-Config-005", "OPC", "Communications", AlarmSeverity.Info, m_Name & " Modbus Connect ErrorIndex: " & Err06.ToString & " Exception: " & ex.Message, True, 0)
            ' Unlike the socket latch, this error and alarm are posted on every failing call, and
            ' the flag is only used to post the single recovery message.
            m_SystemError05 = True
        End Try

        ' The buffer is written once at the end, whether the Try finished or the Catch ran. The
        ' early returns for simulation and socket failure skip this point, and the socket failure
        ' path flushes its own log.
        If DoDetailedLog Then
            If SBLog.Length > 0 Then
                FENREVELLogs.LogCustom("Modbus-" & m_Name, SBLog.ToString)
            End If
        End If

    End Function

End Class
