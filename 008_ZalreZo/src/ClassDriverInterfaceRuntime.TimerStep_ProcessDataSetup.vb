Imports System.Net.Sockets
Imports BrateRa
Imports BrilaRel
Imports System.Threading
Imports System.Text
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Net
Imports System.Security.Cryptography
Imports System.Net.Mime.MediaTypeNames
Imports System.Net.NetworkInformation
Imports ToolboxVB

Partial Public Class ClassDriverInterfaceRuntime
    ''' <summary>
    ''' Reads the tick time and Modbus logging settings from the shared state once, so every time
    ''' comparison below uses the same instant and any log lines are appended to the StringBuilder
    ''' held by the state.
    ''' </summary>
    Private Sub TimerStep_ProcessDataSetup(state As DriverRuntimeState)
        Dim CurrentTime As Date = state.CurrentTime
        Dim LogModbus As Boolean = state.LogModbus
        Dim LogModbusString As System.Text.StringBuilder = state.LogModbusString

        ' A driver not enabled for use skips every check and falls to the Else, which marks it for
        ' processing; an enabled driver with m_Run False gets nothing set here.
        If m_EnableToUse Then
            'Error checking to ensure driver has one subtype set or data precessing will fail
            If m_Run Then

                'SHOULD NOT NEED THE DRIVER IF THERE IS NO CONNECTION SET UP
                If m_Connection = ConnectionTypes.Simulation Then
                    ' No connection is opened in simulation, and only these driver types are
                    ' marked for processing, so a Modbus or CANBus driver set to Simulation never
                    ' gets ProcessData from this method.
                    If m_Driver = DriverTypes.ABClassic Or m_Driver = DriverTypes.ABLogix Or m_Driver = DriverTypes.ABSmart Or
                                m_Driver = DriverTypes.AWSIoTGateway Or m_Driver = DriverTypes.MQTT Or m_Driver = DriverTypes.SparkplugB Or m_Driver = DriverTypes.Kafka Or
                                m_Driver = DriverTypes.Siemens Or m_Driver = DriverTypes.OPCUA Or m_Driver = DriverTypes.UDI Then
                        state.ProcessData = True
                    End If
                Else
                    If m_Driver = DriverTypes.Modbus Then

                        ' Records step 29 in the shared state before the Modbus checks; the CANBus
                        ' branch records 30.
                        state.StepNumber = 29
                        ' A license that has not been scanned yet is treated as valid, so Modbus
                        ' proceeds while LicenseScanned is False even without Modbus_License.
                        If FENREVELLicense.Modbus_License Or FENREVELLicense.LicenseScanned = False Then
                            ' What counts as disconnected depends on the mode: an Ethernet master
                            ' checks its TCP client, an Ethernet slave its TCP listener, and any
                            ' serial link its port; a reconnect is considered only when the
                            ' relevant flag is False.
                            If (m_ModbusType = ModbusTypes.Master And m_Connection = ConnectionTypes.Ethernet And m_TCPClientConnected = False) _
                                            Or (m_ModbusType = ModbusTypes.Slave And m_Connection = ConnectionTypes.Ethernet And m_TCPListenerConnected = False) _
                                            Or (m_Connection = ConnectionTypes.Serial And m_PortConnected = False) Then

                                ' A tag-forced failover overrides the normal state machine: if the
                                ' mode is not yet Failover it connects to the failover endpoint at
                                ' once, and while still disconnected in Failover mode it retries
                                ' only after the throttle window.
                                If ForceFailoverActive Then
                                    ' Throttle example: with m_CheckToReturnToOnlineRate = 30 and
                                    ' the last failover attempt at 10:00:00, a tick at 10:00:20
                                    ' does nothing and one at 10:00:31 retries; a CurrentTime
                                    ' earlier than the stored time, as after a clock change, also
                                    ' retries so the driver is not left waiting.
                                    If Not m_LastFailoverMode = FailOverState.Failover OrElse CurrentTime < m_LastFailoverReconnectTime OrElse CurrentTime > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        If m_LastFailoverMode = FailOverState.Failover Then
                                            ' Being in Failover mode here means the previous
                                            ' forced attempt did not connect, so that failure is
                                            ' logged before the retry.
                                            ForcedFailoverLog.LogForcedFailoverFailure("Modbus", m_Name, "not connected to the failover endpoint")
                                        End If
                                        If LogModbus Then
                                            LogModbusString.AppendLine("Trying Connect with Failover (forced by tag)")
                                        End If
                                        Connect(True)
                                        'LastFailoverReconnectTime is the controlling variable which enforces the reconnect throttle
                                        m_LastFailoverReconnectTime = CurrentTime
                                        m_LastFailoverMode = FailOverState.Failover
                                    End If

                                    '//EnableFailover = No
                                    '//LastFailoverMode is empty on the first pass - try to connect to the primary address
                                ElseIf m_LastFailoverMode = FailOverState.FirstConnect Then
                                    If LogModbus Then
                                        LogModbusString.AppendLine("Trying Connect")
                                    End If
                                    ' On the first pass the primary endpoint is tried at once with
                                    ' no throttle, and the mode moves to Primary so later attempts
                                    ' are spaced by m_LastReconnectTime.
                                    Connect(False)
                                    m_LastReconnectTime = CurrentTime
                                    m_LastFailoverMode = FailOverState.Primary

                                ElseIf m_LastFailoverMode = FailOverState.Primary Then
                                    'LastFailoverMode "Primary" means that the primary address has been tied and failed/inactivity timeout has been triggered
                                    If m_EnableFailover AndAlso Not ForcePrimaryActive Then
                                        ' With failover enabled and the primary not forced, a
                                        ' failed primary leads to a failover attempt; together
                                        ' with the Failover branch below, the link alternates
                                        ' between endpoints, each switch gated by its own
                                        ' timestamp.
                                        If CurrentTime < m_LastFailoverReconnectTime Or CurrentTime > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                            If LogModbus Then
                                                LogModbusString.AppendLine("Trying Connect with Failover")
                                            End If
                                            Connect(True)
                                            'LastFailoverReconnectTime is the controlling variable which enforces the reconnect throttle
                                            m_LastFailoverReconnectTime = CurrentTime
                                            m_LastFailoverMode = FailOverState.Failover
                                        End If
                                    Else
                                        'Try to reconnect to the primary address if it is not connected.
                                        If CurrentTime < m_LastReconnectTime Or CurrentTime > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                            If LogModbus Then
                                                LogModbusString.AppendLine("Trying Connect")
                                            End If
                                            ' Without failover, or with the primary forced, only
                                            ' the primary is retried, at most once per
                                            ' m_CheckToReturnToOnlineRate seconds, and the mode
                                            ' stays Primary.
                                            Connect(False)
                                            m_LastReconnectTime = CurrentTime
                                            m_LastFailoverMode = FailOverState.Primary
                                        End If
                                    End If
                                ElseIf m_LastFailoverMode = FailOverState.Failover Then
                                    'Normal Failover Mode - start with a reconnect attempt with the primary address
                                    If CurrentTime < m_LastReconnectTime Or CurrentTime > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        If LogModbus Then
                                            LogModbusString.AppendLine("Trying Connect")
                                        End If
                                        ' After a failover attempt that left the link down, the
                                        ' next attempt returns to the primary, gated by
                                        ' m_LastReconnectTime rather than the failover timestamp.
                                        Connect(False)
                                        m_LastReconnectTime = CurrentTime
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If
                                End If

                                ' Runs after any connect attempt and before the connection flags
                                ' are read again, so if the flags are already set at that point,
                                ' processing starts in this same tick; otherwise it waits for a
                                ' later tick.
                                UpdateFailoverState()

                                REM try to switch connections

                                If (m_ModbusType = ModbusTypes.Master And m_Connection = ConnectionTypes.Ethernet And m_TCPClientConnected) _
                                                Or (m_ModbusType = ModbusTypes.Slave And m_Connection = ConnectionTypes.Ethernet And m_TCPListenerConnected) _
                                                Or (m_Connection = ConnectionTypes.Serial And m_PortConnected) Then
                                    REM // port connected
                                    state.ProcessData = True
                                End If
                            ElseIf m_Connection = ConnectionTypes.Ethernet Or m_Connection = ConnectionTypes.Serial Then
                                REM //port is connected so process data
                                state.ProcessData = True
                            End If

                            REM // inside license loop - port connected check
                            If m_SystemErrorModbusLicense01 Then
                                ' Reaching here means licensed; if the not-licensed flag was
                                ' raised earlier it is cleared and the licensed message is logged
                                ' and posted once under the same alarm name, so these fire only on
                                ' the transition.
                                m_SystemErrorModbusLicense01 = False
                                FENREVELLogs.LogSystemError(Nothing, False, "Modbus", m_Name, "License - 001", 1, "Modbus Licensed", False, False, "")
                                FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-License", "OPC", "Communications", AlarmSubTypes.Device, "Modbus Driver " & m_Name & " Modbus Licensed", False, 0)
                            End If
                        ElseIf (Not m_SystemErrorModbusLicense01) Then
                            ' Unlicensed: the flag makes the log entry, stack capture and alarm
                            ' happen once, later unlicensed ticks do nothing, and ProcessData is
                            ' not set, so no Modbus data is processed.
                            If LogModbus Then
                                LogModbusString.AppendLine("Not Licensed")
                            End If
                            m_SystemErrorModbusLicense01 = True
                            FENREVELLogs.LogSystemErrorWithStack(Nothing, True, "Modbus", m_Name, "License - 001", 1, "Modbus Not Licensed", False, False, "", New System.Diagnostics.StackFrame(0, True))
                            FENREVELAlarms.PostAlarm("Modbus-" & m_Name & "-License", "OPC", "Communications", AlarmSubTypes.Device, "Modbus Driver " & m_Name & " Modbus Not Licensed", True, 0)
                        End If
                    End If

                    ' CANBus repeats the Modbus reconnect state machine but checks only
                    ' m_PortConnected whatever the connection type, writes no Modbus log lines and
                    ' has no license check; since m_Driver holds one value, at most one of the two
                    ' branches runs.
                    If m_Driver = DriverTypes.CANBus Then
                        state.StepNumber = 30
                        If Not m_PortConnected Then

                            If ForceFailoverActive Then
                                ' Same forced-failover rule as the Modbus branch: an immediate
                                ' attempt when the mode is not yet Failover, then throttled
                                ' retries with a logged failure each time.
                                If Not m_LastFailoverMode = FailOverState.Failover OrElse CurrentTime < m_LastFailoverReconnectTime OrElse CurrentTime > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    If m_LastFailoverMode = FailOverState.Failover Then
                                        ForcedFailoverLog.LogForcedFailoverFailure("CANBus", m_Name, "not connected to the failover endpoint")
                                    End If
                                    Connect(True)
                                    'LastFailoverReconnectTime is the controlling variable which enforces the reconnect throttle
                                    m_LastFailoverReconnectTime = CurrentTime
                                    m_LastFailoverMode = FailOverState.Failover
                                End If

                                '//EnableFailover = No
                                '//LastFailoverMode is empty on the first pass - try to connect to the primary address
                            ElseIf m_LastFailoverMode = FailOverState.FirstConnect Then
                                Connect(False)
                                m_LastReconnectTime = CurrentTime
                                m_LastFailoverMode = FailOverState.Primary

                            ElseIf m_LastFailoverMode = FailOverState.Primary Then
                                'LastFailoverMode "Primary" means that the primary address has been tied and failed/inactivity timeout has been triggered
                                If m_EnableFailover AndAlso Not ForcePrimaryActive Then
                                    If CurrentTime < m_LastFailoverReconnectTime Or CurrentTime > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        Connect(True)
                                        'LastFailoverReconnectTime is the controlling variable which enforces the reconnect throttle
                                        m_LastFailoverReconnectTime = CurrentTime
                                        m_LastFailoverMode = FailOverState.Failover
                                    End If
                                Else
                                    'Try to reconnect to the primary address if it is not connected.
                                    If CurrentTime < m_LastReconnectTime Or CurrentTime > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        Connect(False)
                                        m_LastReconnectTime = CurrentTime
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If
                                End If
                            ElseIf m_LastFailoverMode = FailOverState.Failover Then
                                'Normal Failover Mode - start with a reconnect attempt with the primary address
                                If CurrentTime < m_LastReconnectTime Or CurrentTime > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    Connect(False)
                                    m_LastReconnectTime = CurrentTime
                                    m_LastFailoverMode = FailOverState.Primary
                                End If
                            End If

                            ' As in the Modbus branch, the port flag is read again after the
                            ' attempt and the failover update, so a connection made in this tick
                            ' enables processing at once.
                            UpdateFailoverState()

                            REM try to switch connections

                            If m_PortConnected Then
                                REM // port connected
                                state.ProcessData = True
                            End If
                        Else
                            REM //port is connected so process data
                            state.ProcessData = True
                        End If
                    End If

                End If

            End If

        Else
            ' Drivers not enabled for use are marked for processing with no connection or license
            ' checks.
            state.ProcessData = True
        End If
        ''// driver enabled to use
    End Sub

End Class
