' Connect creates or reuses the ASCommStd channel and device objects for whichever driver the
' channel is set to (AB Logix, AB Classic or Siemens), then pushes the current settings onto the
' device. For each driver it builds a route path from either the primary or the failover settings,
' so the same calls can retarget an existing device. Success and failure are reported through
' m_SystemErrorABComm02 only when that state changes, and an alarm is queued for each change when
' alarms are enabled. When transaction logging is on, a text trace is built up during the call and
' written once at the end, whether or not an exception occurred. Shutdown is reached through the
' IDriverChannel implementation, which goes through the parameterless Friend overload to
' Shutdown(False).
Imports System.IO
Imports System.Net.Mail
Imports ZalreZo.OPCData
Imports AutomatedSolutions

Partial Public Class ClassAutomatedSolutionsChannel
    Implements IDriverChannel


    '<summary>
    ' Connect common to both PLC5, SLC500, ControlLogix and Siemens
    ' Use variables for routpath set with Initialize
    '</summary>
    Private Sub Connect(SourceOfConnect As String)
        ' The flag is copied once so that every later guard uses the same value that decided
        ' whether MyStringBuilder was created; the builder is only assigned when this local is
        ' True.
        Dim LogTransactions As Boolean = False
        Dim MyStringBuilder As Text.StringBuilder

        If m_LogTransactionsABandSiemens Then
            LogTransactions = True
            MyStringBuilder = New Text.StringBuilder
            ' The time format gives hours, minutes, seconds and milliseconds, so the start and end
            ' lines of the trace show how long the connect took.
            MyStringBuilder.AppendLine("Connect: From " & SourceOfConnect & " " & DateTime.Now.ToString("HH:mm:ss.fff"))
        End If

        Try
            ' These locals are only assigned inside the branch for the matching driver, and each
            ' is used only in that branch.
            Dim MyABDriver As ASCommStd.AB.Legacy.Net.Driver
            Dim MyABModel As ASCommStd.AB.Legacy.Model
            Dim MySiemensModel As ASCommStd.SI.S7.Model

            ' Both error flags are reset at the start of every attempt, so a failure from an
            ' earlier attempt does not carry into this one.
            m_ChannelError = False
            m_DeviceError = False

            '<summary>
            ' Connect to ABLOGIX
            '</summary>
            If m_Driver = OPCData.DriverTypes.ABLogix Then
                ' The channel is built only on the first call and reused afterwards, so the Error
                ' handler is attached once and repeated connects do not stack duplicate handlers.
                If myABLogixChannel Is Nothing Then
                    If LogTransactions Then MyStringBuilder.AppendLine(" Constructing Channel")
                    myABLogixChannel = New ASCommStd.AB.Logix.Net.Channel
                    myABLogixChannel.Label = "channel_" & m_Name
                    AddHandler myABLogixChannel.Error, AddressOf Channel_ErrorEvent
                End If
                Dim MyRoutePath As String
                If m_UseFailoverSettings Then
                    ' Or is not short-circuiting, so Contains always runs; a Nothing address
                    ' throws here and the attempt ends in the Catch block.
                    If m_Failover_IPAddress.Contains(",") Or m_ABLogixProcessorType = ABlogixProcessorTypes.Micro800 Then
                        ' Failover IP Address has path contains comma's - use this directly for route path
                        MyRoutePath = m_Failover_IPAddress
                    Else
                        ' Default IP Address does not have path - use backplane and slot to build routpath
                        MyRoutePath = m_Failover_IPAddress & "," & m_Failover_Backplane.ToString & "," & m_Failover_Slot.ToString
                    End If
                Else
                    If m_IPAddress.Contains(",") Or m_ABLogixProcessorType = ABlogixProcessorTypes.Micro800 Then
                        'Always add routpath like 192.168.0.1,0,3
                        MyRoutePath = m_IPAddress
                    Else
                        'Make the routepath from IP Address and Backplane, Slot
                        MyRoutePath = m_IPAddress & "," & m_Backplane.ToString & "," & m_Slot.ToString
                    End If
                End If
                ' IsNewDevice records whether the device still has to be added to the channel at
                ' the end; an existing device is only updated, so it is never added twice.
                Dim IsNewDevice As Boolean = False
                If myABLogixDevice Is Nothing Then
                    IsNewDevice = True
                    If LogTransactions Then MyStringBuilder.AppendLine(" Constructing Device")
                    myABLogixDevice = New ASCommStd.AB.Logix.Device(MyRoutePath)
                    AddHandler myABLogixDevice.Error, AddressOf Device_ErrorEvent
                Else
                    ' Comparing first means the route path is only written when it changes, such
                    ' as when switching between primary and failover settings, which retargets the
                    ' existing device in place.
                    If myABLogixDevice.RoutePath <> MyRoutePath Then
                        myABLogixDevice.RoutePath = MyRoutePath
                    End If
                End If

                ' Set Channel Properties
                myABLogixDevice.Label = "device_" & m_Name
                myABLogixDevice.Simulate = m_Simulate
                myABLogixDevice.TimeoutTransaction = m_TransactionTimeout
                myABLogixDevice.TimeoutConnect = m_ConnectionTimeout
                ' There is no Case Else, so any other processor type leaves Model as it was: the
                ' library default on a new device, or the previous value on a reused one.
                Select Case m_ABLogixProcessorType
                    Case ABlogixProcessorTypes.ControlLogix
                        myABLogixDevice.Model = ASCommStd.AB.Logix.Model.ControlLogix
                    Case ABlogixProcessorTypes.Micro800
                        myABLogixDevice.Model = ASCommStd.AB.Logix.Model.Micro800
                End Select
                If LogTransactions Then
                    MyStringBuilder.AppendLine(" Simulate: " & m_Simulate.ToString)
                    MyStringBuilder.AppendLine(" Route Path: " & MyRoutePath)
                    MyStringBuilder.AppendLine(" TimeoutTransaction: " & m_TransactionTimeout.ToString)
                    MyStringBuilder.AppendLine(" TimeoutConnect: " & m_ConnectionTimeout.ToString)
                    MyStringBuilder.AppendLine(" Processor Type: " & m_ABLogixProcessorType.ToString)
                End If
                ' The device is added only after all its properties are set, so it joins the
                ' channel already configured.
                If IsNewDevice = True Then
                    myABLogixChannel.Devices.Add(myABLogixDevice)
                End If
            End If

            '<summary>
            ' Connect to ABClassic
            '</summary>
            If m_Driver = OPCData.DriverTypes.ABClassic Then

                ' Set Driver Type
                Select Case m_ABDriver
                    ' Each driver case logs the supported-driver message only while
                    ' m_SystemErrorABComm03 is True, then clears it so later connects stay quiet
                    ' until the flag is set again.
                    Case OPCData.ABDriverTypes.CLG_DH
                        MyABDriver = ASCommStd.AB.Legacy.Net.Driver.CLX_GW
                        If m_SystemErrorABComm03 = True Then
                            m_SystemErrorABComm03 = False
                            LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Channel: Connect: CLX_GW driver type is supported", False, False, "")
                        End If
                    Case OPCData.ABDriverTypes.CSP
                        MyABDriver = ASCommStd.AB.Legacy.Net.Driver.CSP
                        If m_SystemErrorABComm03 = True Then
                            m_SystemErrorABComm03 = False
                            LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Channel: Connect: CSP driver type is supported", False, False, "")
                        End If
                    Case OPCData.ABDriverTypes.ENI
                        MyABDriver = ASCommStd.AB.Legacy.Net.Driver.ENI
                        If m_SystemErrorABComm03 = True Then
                            m_SystemErrorABComm03 = False
                            LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Channel: Connect: ENI driver type is supported", False, False, "")
                        End If
                    Case OPCData.ABDriverTypes.EIP
                        MyABDriver = ASCommStd.AB.Legacy.Net.Driver.EIP
                        If m_SystemErrorABComm03 = True Then
                            m_SystemErrorABComm03 = False
                            LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 003", 3, "Channel: Connect: EIP driver type is supported", False, False, "")
                        End If

                End Select
                ' Create the Channel
                ' As of ASCommStd version 3.2.3 the driver type of a channel cannot be modified after creation
                If myABClassicChannel Is Nothing Then
                    If LogTransactions Then MyStringBuilder.AppendLine(" Constructing Channel")
                    ' MyABDriver is only consumed here, so on later calls a changed m_ABDriver
                    ' still changes the port suffix of the route path but not the driver of the
                    ' existing channel.
                    myABClassicChannel = New ASCommStd.AB.Legacy.Net.Channel(MyABDriver)
                    myABClassicChannel.Label = "channel_" & m_Name
                    AddHandler myABClassicChannel.Error, AddressOf Channel_ErrorEvent
                End If

                ' Set Processor Type
                Select Case m_ABClassicProcessorType
                    ' MicroLogix is mapped to the MicroLogix1000 model; any other value leaves
                    ' MyABModel unassigned.
                    Case ABProcessorTypes.MicroLogix
                        MyABModel = ASCommStd.AB.Legacy.Model.MicroLogix1000
                    Case ABProcessorTypes.PLC5
                        MyABModel = ASCommStd.AB.Legacy.Model.PLC5
                    Case ABProcessorTypes.SLC500
                        MyABModel = ASCommStd.AB.Legacy.Model.SLC
                End Select

                Dim MyRoutePath As String
                If m_UseFailoverSettings Then
                    MyRoutePath = m_Failover_IPAddress

                    ' If CSP then add port
                    If m_ABDriver = OPCData.ABDriverTypes.CSP Then
                        MyRoutePath = MyRoutePath & ":" & m_Failover_AB_CSP_TCPPortNumber.ToString
                    End If
                    If m_ABDriver = OPCData.ABDriverTypes.EIP Then
                        ' Append EIP port number
                        MyRoutePath = MyRoutePath & ":" & m_Failover_AB_EIP_TCPPortNumber.ToString
                    End If
                Else
                    MyRoutePath = m_IPAddress
                    ' Add CSP port number
                    If m_ABDriver = OPCData.ABDriverTypes.CSP Then
                        MyRoutePath = MyRoutePath & ":" & m_AB_CSP_TCPPortNumber.ToString
                    End If
                    If m_ABDriver = OPCData.ABDriverTypes.EIP Then
                        ' Append EIP port number
                        MyRoutePath = MyRoutePath & ":" & m_AB_EIP_TCPPortNumber.ToString
                    End If
                End If

                Dim IsNewDevice As Boolean = False
                If myABClassicDevice Is Nothing Then
                    If LogTransactions Then MyStringBuilder.AppendLine(" Constructing Device")
                    IsNewDevice = True
                    myABClassicDevice = New ASCommStd.AB.Legacy.Device(MyRoutePath, MyABModel)
                    AddHandler myABClassicDevice.Error, AddressOf Device_ErrorEvent
                Else
                    If myABClassicDevice.RoutePath <> MyRoutePath Then
                        myABClassicDevice.RoutePath = MyRoutePath
                    End If
                    ' The model is written on every call, unlike the route path, so a changed
                    ' processor type takes effect on a reused device.
                    myABClassicDevice.Model = MyABModel
                End If

                ' Set Device Properties
                myABClassicDevice.Label = "device_" & m_Name
                myABClassicDevice.Simulate = m_Simulate
                myABClassicDevice.TimeoutTransaction = m_TransactionTimeout
                myABClassicDevice.TimeoutConnect = m_ConnectionTimeout
                If LogTransactions Then
                    MyStringBuilder.AppendLine(" Simulate: " & m_Simulate.ToString)
                    MyStringBuilder.AppendLine(" Route Path: " & MyRoutePath)
                    MyStringBuilder.AppendLine(" TimeoutTransaction: " & m_TransactionTimeout.ToString)
                    MyStringBuilder.AppendLine(" TimeoutConnect: " & m_ConnectionTimeout.ToString)
                    MyStringBuilder.AppendLine(" Processor Type: " & m_ABClassicProcessorType.ToString)
                End If
                ' Same rule as the Logix branch: only a newly constructed device is added to the
                ' channel's Devices.
                If IsNewDevice = True Then
                    myABClassicChannel.Devices.Add(myABClassicDevice)
                End If

            End If

            '<summary>
            ' Connect to Siemens
            '</summary>
            If m_Driver = OPCData.DriverTypes.Siemens Then
                ' The Siemens channel follows the same create-once pattern as the other two
                ' drivers.
                If mySiemensChannel Is Nothing Then
                    If LogTransactions Then MyStringBuilder.AppendLine(" Constructing Channel")
                    mySiemensChannel = New ASCommStd.SI.S7.Net.Channel
                    mySiemensChannel.Label = "channel_" & m_Name
                    AddHandler mySiemensChannel.Error, AddressOf Channel_ErrorEvent
                End If
                ' Set Processor Type
                Select Case m_SiemensProcessorType
                    Case SiemensProcessorTypes.S7_200
                        MySiemensModel = ASCommStd.SI.S7.Model.S7_200
                    Case SiemensProcessorTypes.S7_300
                        MySiemensModel = ASCommStd.SI.S7.Model.S7_300
                    Case SiemensProcessorTypes.S7_400
                        MySiemensModel = ASCommStd.SI.S7.Model.S7_400
                    Case SiemensProcessorTypes.S7_1200
                        MySiemensModel = ASCommStd.SI.S7.Model.S7_1200
                    Case SiemensProcessorTypes.S7_1500
                        MySiemensModel = ASCommStd.SI.S7.Model.S7_1500
                End Select

                Dim MyRoutePath As String
                If m_UseFailoverSettings Then
                    If m_Failover_IPAddress.Contains(",") Or m_SiemensProcessorType = SiemensProcessorTypes.S7_200 Then
                        ' Failover IP Address has path contains comma's - use this directly for route path
                        MyRoutePath = m_Failover_IPAddress
                    Else
                        ' Default IP Address does not have path - use backplane and slot to build routpath
                        MyRoutePath = m_Failover_IPAddress & "," & m_Failover_SiemensRack.ToString & "," & m_Failover_SiemensSlot.ToString
                    End If
                Else
                    If m_IPAddress.Contains(",") Or m_SiemensProcessorType = SiemensProcessorTypes.S7_200 Then
                        'Always add routpath like 192.168.0.1,0,3
                        MyRoutePath = m_IPAddress
                    Else
                        'Make the routepath
                        MyRoutePath = m_IPAddress & "," & m_SiemensRack.ToString & "," & m_SiemensSlot.ToString
                    End If
                End If

                Dim IsNewDevice As Boolean = False
                If mySiemensDevice Is Nothing Then
                    If LogTransactions Then MyStringBuilder.AppendLine(" Constructing Device")
                    IsNewDevice = True
                    mySiemensDevice = New ASCommStd.SI.S7.Device(MyRoutePath, MySiemensModel)
                    AddHandler mySiemensDevice.Error, AddressOf Device_ErrorEvent
                Else
                    If mySiemensDevice.RoutePath <> MyRoutePath Then
                        mySiemensDevice.RoutePath = MyRoutePath
                    End If
                    mySiemensDevice.Model = MySiemensModel
                End If


                ' Any link type other than PC, OP or PG leaves the device's Link property
                ' unchanged.
                Select Case m_SiemensLinkType
                    Case SiemensLinkTypes.PC
                        mySiemensDevice.Link = ASCommStd.SI.S7.LinkType.PCToPLC
                    Case SiemensLinkTypes.OP
                        mySiemensDevice.Link = ASCommStd.SI.S7.LinkType.OP
                    Case SiemensLinkTypes.PG
                        mySiemensDevice.Link = ASCommStd.SI.S7.LinkType.PG
                End Select

                ' Set Device Properties
                mySiemensDevice.Label = "device_" & m_Name
                mySiemensDevice.Simulate = m_Simulate
                mySiemensDevice.TimeoutTransaction = m_TransactionTimeout
                mySiemensDevice.TimeoutConnect = m_ConnectionTimeout
                If LogTransactions Then
                    MyStringBuilder.AppendLine(" Simulate: " & m_Simulate.ToString)
                    MyStringBuilder.AppendLine(" Route Path: " & MyRoutePath)
                    MyStringBuilder.AppendLine(" TimeoutTransaction: " & m_TransactionTimeout.ToString)
                    MyStringBuilder.AppendLine(" TimeoutConnect: " & m_ConnectionTimeout.ToString)
                    MyStringBuilder.AppendLine(" Processor Type: " & m_SiemensProcessorType.ToString)
                    MyStringBuilder.AppendLine(" Link Type: " & m_SiemensLinkType.ToString)
                End If
                If IsNewDevice = True Then
                    mySiemensChannel.Devices.Add(mySiemensDevice)
                End If
            End If

            ' This is reached only when no exception was thrown, including when m_Driver matches
            ' none of the three branches and nothing was built.
            m_ConnectCalled = True

            ' Success is reported only when the previous attempt had failed, so a run of good
            ' connects logs a single OK entry after a failure.
            If m_SystemErrorABComm02 = True Then
                m_SystemErrorABComm02 = False
                LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 002", 2, "Channel: Connect: OK", False, False, "")

                If IncludeOPCErrorsInAlarms = True Then
                    Dim MyAlarmToProcess As ClassAlarmToProcess
                    ' The timestamp is taken in UTC or local time to match TimeStampIsUTC; the
                    ' alarm ID is the same as the failure alarm, so both refer to one alarm per
                    ' channel.
                    If TimeStampIsUTC Then
                        MyAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Channel: Connect: OK", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        MyAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Channel: Connect: OK", False, 0, DateTime.Now, 0, False, True)
                    End If
                    ' Enqueue is done while holding a lock on the queue object itself, so any
                    ' consumer that locks the same object sees a consistent queue.
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(MyAlarmToProcess)
                    End SyncLock
                End If
            End If
        Catch ex As Exception

            ' Mirror of the success path: only the first failure after a success logs and queues
            ' an alarm; repeated failures stay silent until a connect succeeds again.
            If m_SystemErrorABComm02 = False Then
                m_SystemErrorABComm02 = True
                ' StackFrame(0, True) captures the current frame with file and line information
                ' for the stack-aware log entry.
                LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 002", 2, "Channel: Connect: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                If IncludeOPCErrorsInAlarms = True Then
                    Dim MyAlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        ' This differs from the recovery alarm in its message and in the sixth
                        ' argument, which is True here and False in the success path.
                        MyAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Channel: Connect: Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        MyAlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Channel: Connect: Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(MyAlarmToProcess)
                    End SyncLock
                End If
            End If
            ' The exception text goes into the trace on every failure, even when the system log
            ' entry above was suppressed by the flag.
            If LogTransactions Then MyStringBuilder.AppendLine(" Connect: Exception: " & ex.Message)
        End Try
        ' Writing the trace after the Try block means every attempt, successful or failed,
        ' produces one entry under Driver- plus the channel name.
        If LogTransactions Then
            MyStringBuilder.AppendLine(" Connect Completed " & DateTime.Now.ToString("HH:mm:ss.fff"))
            LogCustomString("Driver-" & m_Name, MyStringBuilder.ToString)
        End If

    End Sub


    '<summary> 
    'Sub Shutdown
    '</summary>
    Friend Sub Shutdown()
        ' The parameterless overload always passes False.
        Shutdown(False)
    End Sub

    ''' <summary>
    ''' The interface member goes through the Friend overload, so callers via IDriverChannel and
    ''' internal callers run the same shutdown path.
    ''' </summary>
    Private Sub IDriverChannel_Shutdown() Implements IDriverChannel.Shutdown
        Me.Shutdown()
    End Sub

End Class
