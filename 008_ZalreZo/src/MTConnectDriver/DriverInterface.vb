' Keeps one connection to an MTConnect agent and turns what it sends into tag data. Probe
' responses become new tag definitions, and current and sample documents become timestamped values
' pushed to the tags configured for each data item id. Client callbacks only fill m_DataQueue and
' the sent-tag set. A 30 ms timer does the rest in order: it picks the primary or failover URL,
' reconnects when a flag asks for it, rebuilds the id-to-tag map after TagConfigChange, then
' delivers queued values. Setting changes and forced switches only raise flags, so they take
' effect on the next tick. Error flags pair a logged failure with a logged clear on recovery or
' Shutdown.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Google.Protobuf.WellKnownTypes
Imports MTConnect
Imports MTConnect.Clients
Imports MTConnect.Observations
Imports Newtonsoft.Json

Namespace MTConnectDriver
''' <summary>
''' One instance serves one configured MTConnect driver interface. m_Name prefixes every tag path it
''' creates and every alarm key it raises.
''' </summary>
Public Class DriverInterface

    ''' <summary>
    ''' Name of this driver interface. It is the first segment of each auto-added tag path (Cell1
    ''' gives Cell1.Mill.xpos) and the prefix of alarm keys such as Cell1_Communications-002.
    ''' UpdateDriverInterfaceInfo can replace it.
    ''' </summary>
    Private m_Name As String = ""

    Dim downloadFromUrl As Boolean = True

    ''' <summary>
    ''' True while the failover URL is the one Connect uses. The timer's failover state machine sets
    ''' and clears it, and the connection error handler clears it when failover is not allowed.
    ''' </summary>
    Friend ReadOnly Property IsUsingFailoverParameters As Boolean
        Get
            Return m_UseFailoverSettings
        End Get
    End Property

    ''' <summary>
    ''' Changes only act when failover is enabled. A change raises the parameter-changed flag, so
    ''' the next timer tick reconnects. With the flag on, that tick moves to the failover URL.
    ''' Turning it off resets the state machine to FirstConnect, which makes the tick reconnect to
    ''' the primary.
    ''' </summary>
    Friend Property ForceFailover As Boolean
        Set(value As Boolean)
            ' Writing the value it already holds does nothing, so a reconnect is requested only on
            ' a real change.
            If value <> m_ForceFailover Then
                m_ForceFailover = value

                If m_EnableFailover Then
                    If m_ForceFailover = False Then
                        'Restore back to last failover mode and reset last failover reconnect time.
                        m_LastFailoverMode = FailOverState.FirstConnect
                    End If

                    'Force reconnect
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End Set
        Get
            Return m_ForceFailover
        End Get
    End Property

    ''' <summary>
    ''' Only setting it to True acts, and only when failover is enabled and the failover URL is in
    ''' use. The mode then resets to FirstConnect and a reconnect is requested, which the timer
    ''' turns into a connection to the primary. While True, FailoverAllowed is False, so later
    ''' primary failures retry the primary instead of switching. Setting it back to False requests
    ''' nothing.
    ''' </summary>
    Friend Property ForcePrimary As Boolean
        Set(value As Boolean)
            If value <> m_ForcePrimary Then
                m_ForcePrimary = value

                If value = True Then
                    If m_EnableFailover AndAlso m_UseFailoverSettings Then
                        m_LastFailoverMode = FailOverState.FirstConnect
                        m_DriverInterfaceParameterHasChanged = True
                    End If
                End If
            End If
        End Set
        Get
            Return m_ForcePrimary
        End Get
    End Property

    ''' <summary>
    ''' Gate read by the connection error handler and by the Primary case of the timer's state
    ''' machine. Forced failover does not go through it, so ForceFailover works even while
    ''' ForcePrimary is set.
    ''' </summary>
    Private ReadOnly Property FailoverAllowed As Boolean
        Get
            Return (m_EnableFailover AndAlso (Not m_ForcePrimary))
        End Get
    End Property

    ''' <summary>
    ''' Primary agent URL. Connect uses it whenever m_UseFailoverSettings is False and hands it to
    ''' the client only if it is a well-formed absolute URI.
    ''' </summary>
    Private m_liveDataUrl As String = ""

    ''' <summary>
    ''' When False, DevicesSuccessful returns before reading the probe, so no tags are created.
    ''' Turning it on through UpdateDriverInterfaceInfo forces a reconnect, so the next probe is
    ''' processed from scratch.
    ''' </summary>
    Private m_AddTagsAutomtically As Boolean = False
    Private m_Enable As Boolean = False
    ''' <summary>
    ''' Polling interval in seconds. Connect multiplies it by 1000 for the client (0.5 gives 500 ms)
    ''' and uses three intervals as the lowest allowed timeout.
    ''' </summary>
    Private m_Interval As Double = 0.5
    ''' <summary>
    ''' Milliseconds; Connect gives the client at least three intervals.
    ''' </summary>
    Private m_Timeout As Integer = 5000
    ''' <summary>
    ''' Latch for SetAllAsBadQuality. It is True after all tags were marked bad, so repeated
    ''' disconnect events do that work once. It returns to False when a real value reaches a tag, in
    ''' TagConfigChange or TimerRoutine, or when marking fails.
    ''' </summary>
    Private m_BadSet As Boolean = False

    Private m_EnableFailover As Boolean = False
    ''' <summary>
    ''' Connect uses this instead of the primary URL while m_UseFailoverSettings is True. Changing
    ''' it or m_EnableFailover through UpdateDriverInterfaceInfo does not raise the
    ''' parameter-changed flag, so the new value is only used at the next reconnect.
    ''' </summary>
    Private m_Failover_liveDataUrl As String = ""

    ''' <summary>
    ''' Selects which URL Connect uses. It is written by the timer's state machine and by the
    ''' reconnect path, and cleared by the connection error handler when failover is not allowed.
    ''' </summary>
    Private m_UseFailoverSettings As Boolean = False
    Private m_ForceFailover As Boolean = False
    Private m_ForcePrimary As Boolean = False

    ''' <summary>
    ''' Set by a connection error while failover is allowed, by an invalid URL and by a failed
    ''' Connect. While set, each timer tick runs the failover state machine until one of its
    ''' branches asks for a reconnect, and GetUIStatus reports connecting unless an error flag
    ''' outranks it.
    ''' </summary>
    Private m_NeedsReconnect As Boolean = False
    ''' <summary>
    ''' Time of the last primary attempt made by the state machine. Starting a century back makes
    ''' the first elapsed-time check pass at once. Both retry times are kept on the timer's clock,
    ''' UTC or local per TimeStampIsUTC.
    ''' </summary>
    Private m_LastReconnectTime As Date = Date.UtcNow.AddYears(-100)
    ''' <summary>
    ''' Time of the last switch to the failover URL. The Primary case and the forced-failover branch
    ''' wait m_CheckToReturnToOnlineRate seconds from it before switching again.
    ''' </summary>
    Private m_LastFailoverReconnectTime As Date = Date.UtcNow.AddYears(-100)
    ''' <summary>
    ''' Seconds that must pass before the same endpoint is tried again by the state machine. It is
    ''' used through AddSeconds, so fractional values work.
    ''' </summary>
    Private m_CheckToReturnToOnlineRate As Double = 60.0R
    ''' <summary>
    ''' State of the failover machine in TimerRoutine. FirstConnect means no state-machine attempt
    ''' since startup or reset, and sends the next reconnect to the primary without waiting. Primary
    ''' and Failover record which endpoint was tried last.
    ''' </summary>
    Private m_LastFailoverMode As FailOverState = FailOverState.FirstConnect


    ''' <summary>
    ''' With RestartShutdown True the method does nothing at all. Otherwise it stops the client and,
    ''' for every error flag still raised, writes the matching cleared system-error entry, so the
    ''' log does not show the interface as faulted after it stops. Config02, Config03, Config04,
    ''' Comm01, Comm02 and License01 also queue a cleared alarm when IncludeOPCErrorsInAlarms is
    ''' set. The other flags only log.
    ''' </summary>
    Friend Sub Shutdown(RestartShutdown As Boolean)

        If RestartShutdown = False Then
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " Shutdown")
            ' Stopping comes before the flag checks. monitorDevice(False) marks all tags bad if
            ' the client had been started, and a successful stop already clears Comm03 with its
            ' own log entry.
            monitorDevice(False)


            ' Config01 is cleared under m_LastNameForSystemError, the name stored when
            ' TagConfigChange raised it. The clear therefore matches the original entry even if
            ' m_Name has changed since.
            If m_SystemErrorMTConnectConfig01 Then
                m_SystemErrorMTConnectConfig01 = False
                LogSystemError(0, False, "MTConnect", m_LastNameForSystemError, "Configuration - 001", 1, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMTConnectConfig02 Then
                m_SystemErrorMTConnectConfig02 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 002", 2, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    ' Alarm timestamps follow the system-wide TimeStampIsUTC setting. The sixth
                    ' argument is False here, marking a cleared alarm, where the raising paths
                    ' pass True.
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.Now, 0, False, True)
                    End If
                    ' The alarm queue is shared with other code, so each enqueue is done under a
                    ' lock on the queue itself.
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If

            End If
            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                LogSystemError(0, False, NameOf(DriverInterface), m_Name, "Configuration - 003", 3, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_SystemErrorConfig04 Then
                m_SystemErrorConfig04 = False
                LogSystemError(0, False, NameOf(DriverInterface), m_Name, "Configuration - 004", 4, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_SystemErrorConfig05 Then
                m_SystemErrorConfig05 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 005", 5, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig06 Then
                m_SystemErrorConfig06 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 006", 6, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig07 Then
                m_SystemErrorConfig07 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 007", 7, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig08 Then
                m_SystemErrorConfig08 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 008", 8, "Shutdown", False, False, "")
            End If
            If m_SystemErrorConfig09 Then
                m_SystemErrorConfig09 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 009", 9, "Shutdown", False, False, "")
            End If

            If m_SystemErrorComm01 Then
                m_SystemErrorComm01 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 001", 1, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_SystemErrorComm02 Then
                m_SystemErrorComm02 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 002", 2, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_SystemErrorComm03 Then
                m_SystemErrorComm03 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 003", 3, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm04 Then
                m_SystemErrorComm04 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 004", 4, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm05 Then
                m_SystemErrorComm05 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 005", 5, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm06 Then
                m_SystemErrorComm06 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 006", 6, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm07 Then
                m_SystemErrorComm07 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 007", 7, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm08 Then
                m_SystemErrorComm08 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 008", 8, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm09 Then
                m_SystemErrorComm09 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 009", 9, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm10 Then
                m_SystemErrorComm10 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 010", 10, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm11 Then
                m_SystemErrorComm11 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 011", 11, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm12 Then
                m_SystemErrorComm12 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 012", 12, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm13 Then
                m_SystemErrorComm13 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 013", 13, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm14 Then
                m_SystemErrorComm14 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 014", 14, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm15 Then
                m_SystemErrorComm15 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 015", 15, "Shutdown", False, False, "")
            End If
            If m_SystemErrorComm16 Then
                m_SystemErrorComm16 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 016", 16, "Shutdown", False, False, "")
            End If
            If m_SystemErrorMTConnectLicense01 Then
                m_SystemErrorMTConnectLicense01 = False
                LogSystemError(0, False, "MTConnect", m_Name, "License - 001", 1, "Shutdown", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Shutdown", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Stores the settings and connects at once. A disabled interface only stops monitoring, and an
    ''' invalid URL leaves m_NeedsReconnect set for the timer to retry. m_UseFailoverSettings starts
    ''' False, so this first attempt goes to the primary URL. Any exception is logged as
    ''' Communications 6 and the object is left for the timer to recover.
    ''' </summary>
    Public Sub New(ByVal NewName As String,
                   ByVal liveDataUrl As String,
                   ByVal AddTagsAutomatically As Boolean,
                   ByVal Enable As Boolean,
                   ByVal EnableFailover As Boolean,
                   ByVal Failover_liveDataUrl As String,
                   ByVal CheckToReturnToOnlineRate As Double,
                   ByVal Interval As Double,
                   ByVal Timeout As Integer)
        Try

            m_Driver = DriverTypes.MTConnect
            m_Name = NewName
            m_liveDataUrl = liveDataUrl
            m_AddTagsAutomtically = AddTagsAutomatically
            m_Enable = Enable
            m_EnableFailover = EnableFailover
            m_Failover_liveDataUrl = Failover_liveDataUrl
            m_CheckToReturnToOnlineRate = CheckToReturnToOnlineRate
            m_Interval = Interval
            m_Timeout = Timeout
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & vbNewLine &
                                                                "Live Data Url: " & m_liveDataUrl & vbNewLine &
                                                                "Enable Failover: " & m_EnableFailover.ToString & vbNewLine &
                                                                "Failover Live Data Url: " & m_Failover_liveDataUrl & vbNewLine &
                                                                    "Enabled: " & m_Enable.ToString() & vbNewLine &
                                                                    "Interval: " & m_Interval.ToString() & vbNewLine &
                                                                    "Timeout: " & m_Timeout.ToString() & vbNewLine &
                                                                    "Add Tags Automatically: " & m_AddTagsAutomtically.ToString & vbNewLine)

            Connect()

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications", 6, "Constructor Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & "Constructor Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Driver type as last set. The constructor sets MTConnect, and UpdateDriverInterfaceInfo
    ''' overwrites it and requests a reconnect when it changes.
    ''' </summary>
    Private m_Driver As DriverTypes = DriverTypes.Modbus
    ''' <summary>
    ''' Each m_SystemError flag mirrors one system-error code. Failure paths raise it and log with
    ''' the second argument True; the next success path, or Shutdown, clears it and logs the same
    ''' code with False. Config01 to Config04, Comm01, Comm02 and License01 log only the first
    ''' failure while raised. Comm03, Comm07 to Comm10 and Config05 log every failure.
    ''' </summary>
    Private m_SystemErrorMTConnectConfig01 As Boolean = False
    ''' <summary>
    ''' Interface name captured when Config01 was raised, reused when that code is cleared.
    ''' </summary>
    Private m_LastNameForSystemError As String = ""
    Private m_SystemErrorMTConnectConfig02 As Boolean = False
    Private m_SystemErrorConfig03 As Boolean = False
    Private m_SystemErrorConfig04 As Boolean = False
    Private m_SystemErrorConfig05 As Boolean = False
    Private m_SystemErrorConfig06 As Boolean = False
    Private m_SystemErrorConfig07 As Boolean = False
    Private m_SystemErrorConfig08 As Boolean = False
    Private m_SystemErrorConfig09 As Boolean = False
    Private m_SystemErrorComm01 As Boolean = False
    Private m_SystemErrorComm02 As Boolean = False
    Private m_SystemErrorComm03 As Boolean = False
    Private m_SystemErrorComm04 As Boolean = False
    Private m_SystemErrorComm05 As Boolean = False
    Private m_SystemErrorComm06 As Boolean = False
    Private m_SystemErrorComm07 As Boolean = False
    Private m_SystemErrorComm08 As Boolean = False
    Private m_SystemErrorComm09 As Boolean = False
    Private m_SystemErrorComm10 As Boolean = False
    Private m_SystemErrorComm11 As Boolean = False
    Private m_SystemErrorComm12 As Boolean = False
    Private m_SystemErrorComm13 As Boolean = False
    Private m_SystemErrorComm14 As Boolean = False
    Private m_SystemErrorComm15 As Boolean = False
    Private m_SystemErrorComm16 As Boolean = False
    Private m_SystemErrorMTConnectLicense01 As Boolean = False

#Region "Client Routines"
    ''' <summary>
    ''' Fires TimerRoutine on a thread-pool thread every 30 ms, starting 30 ms after the object is
    ''' built. Holding it in a field keeps the timer from being collected. Ticks that arrive while
    ''' one is still running are dropped through m_InTimerRoutine.
    ''' </summary>
    Dim localTimer As System.Threading.Timer = New Timer(AddressOf TimerRoutine, Nothing, 30, 30)

    ''' <summary>
    ''' Replaced by every Connect that has a valid URL. It is Nothing until the first such Connect,
    ''' which monitorDevice and GetUIStatus treat as not connected.
    ''' </summary>
    Private client As MTConnectHttpClient = Nothing
    ''' <summary>
    ''' Entry guard for TimerRoutine, read and set only under m_TimerRoutineLock.
    ''' </summary>
    Private m_InTimerRoutine As Boolean = False
    Private ReadOnly m_TimerRoutineLock As New Object
    ''' <summary>
    ''' Reconnect request consumed by the next timer tick. It is set by setting changes, by
    ''' ForceFailover and ForcePrimary, by the forced-failover branch of the state machine, and by
    ''' TagConfigChange after a shutdown.
    ''' </summary>
    Private m_DriverInterfaceParameterHasChanged As Boolean
    ''' <summary>
    ''' True after the first UpdateDriverInterfaceInfo. TagConfigChange only requests a reconnect
    ''' once settings exist.
    ''' </summary>
    Private m_DriverInterfaceParameterHaveBeenSetOnce As Boolean
    ''' <summary>
    ''' While True, the timer skips the failover state machine. TagConfigChange clears it.
    ''' </summary>
    Private m_HasBeenShutdown As Boolean
    ''' <summary>
    ''' Tells the next tick to rebuild m_AddressesAndDelegates from MTConnect_IdList. It is set by
    ''' TagConfigChange and after every reconnect.
    ''' </summary>
    Private m_TagsHaveChanged As Boolean
    ''' <summary>
    ''' Last Start value passed to monitorDevice. A True followed by False is treated as a
    ''' disconnect.
    ''' </summary>
    Dim prevStart As Boolean = False

    'all tags
    'Holds the address and id assembled with device and address and signal
    Dim MTConnect_IdList As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a data item id to a Dictionary of FullTagPath to that tag's update object.
    ''' SetupTagDelegatesInGroup builds it from MTConnect_IdList, and value delivery and
    ''' SetAllAsBadQuality read it. Keying by path lets one id feed several tags, each once.
    ''' </summary>
    Dim m_AddressesAndDelegates As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Values unpacked from stream documents on the client's callback, waiting for the timer. The
    ''' timer swaps in a new queue rather than dequeuing from this one.
    ''' </summary>
    Dim m_DataQueue As New ConcurrentQueue(Of Object)
    Private ReadOnly m_DataQueueLock As New Object
    ''' <summary>
    ''' Last value and timestamp per data item id. TagConfigChange uses it to give a newly
    ''' configured tag the current value at once. SetAllAsBadQuality empties it, so no value from
    ''' before a disconnect is handed out.
    ''' </summary>
    Dim m_Values As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Keys are FullTagPath followed directly by the address, with no separator. For example,
    ''' Cell1.Mill.Xpos plus xpos gives Cell1.Mill.Xposxpos. Nothing here removes entries, so each
    ''' tag/address pair receives its initial value in TagConfigChange once per object.
    ''' </summary>
    Dim m_TagsAndAddressesThatHaveBeenAddedBefore As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Start True attaches this object's handlers to the current client and starts it. False stops
    ''' it and detaches the three document handlers, leaving the stop and error handlers on that
    ''' client object. Delegate.Combine adds to whatever is already attached, and Connect builds a
    ''' new client before every Start. With no client the method returns before prevStart is
    ''' updated.
    ''' </summary>
    Public Sub monitorDevice(Optional Start As Boolean = False)
        If client Is Nothing Then
            If Start AndAlso m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " *** monitorDevice client is null ***")
            Exit Sub
        End If

        Try
            If Start Then

                ' Current and sample documents both go to StreamsSuccessful, since both carry
                ' observations. Probe documents go to DevicesSuccessful for tag creation.
                client.OnSampleReceived = DirectCast([Delegate].Combine(client.OnSampleReceived, New EventHandler(Of MTConnect.Streams.IStreamsResponseDocument)(Sub(sender As Object, document As MTConnect.Streams.IStreamsResponseDocument) Me.StreamsSuccessful(document))), EventHandler(Of MTConnect.Streams.IStreamsResponseDocument))
                client.OnCurrentReceived = DirectCast([Delegate].Combine(client.OnCurrentReceived, New EventHandler(Of MTConnect.Streams.IStreamsResponseDocument)(Sub(sender As Object, document As MTConnect.Streams.IStreamsResponseDocument) Me.StreamsSuccessful(document))), EventHandler(Of MTConnect.Streams.IStreamsResponseDocument))
                client.OnProbeReceived = DirectCast([Delegate].Combine(client.OnProbeReceived, New EventHandler(Of MTConnect.Devices.IDevicesResponseDocument)(Sub(sender As Object, document As MTConnect.Devices.IDevicesResponseDocument) Me.DevicesSuccessful(document))), EventHandler(Of MTConnect.Devices.IDevicesResponseDocument))

                ' A client stop, whatever its cause, marks every tag bad quality.
                client.OnClientStopped = DirectCast([Delegate].Combine(client.OnClientStopped, New EventHandler(Sub(sender As Object, document As EventArgs)
                                                                                                                      SetAllAsBadQuality()

                                                                                                                  End Sub)), EventHandler)

                client.OnConnectionError = DirectCast([Delegate].Combine(client.OnConnectionError, New EventHandler(Of Exception)(Sub(sender As Object, document As Exception)
                                                                                                                                  LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications", 10, "Connection Error Exception: " & document.Message, False, False, "", New StackFrame(0, True))
                                                                                                                                  m_SystemErrorComm10 = True

                                                                                                                                  If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " Connection Error Exception: " & document.Message)

                                                                                                                                  ' Stream timeouts are logged and raise Comm10 but
                                                                                                                                  ' leave values and reconnect state alone. Any other
                                                                                                                                  ' error marks tags bad and then either requests a
                                                                                                                                  ' reconnect through the state machine or falls back
                                                                                                                                  ' to the primary URL.
                                                                                                                                  If document.Message.Contains("Stream Timeout Exceeded") Then
                                                                                                                                      'We don't want to take any action if stream timeout exceeded.
                                                                                                                                      Exit Sub
                                                                                                                                  End If

                                                                                                                                  SetAllAsBadQuality()

                                                                                                                                  ' With failover allowed, m_NeedsReconnect hands the
                                                                                                                                  ' next step to the timer's state machine. Otherwise
                                                                                                                                  ' no reconnect is requested here; only the URL
                                                                                                                                  ' choice falls back to primary, which takes effect
                                                                                                                                  ' at the next Connect.
                                                                                                                                  If FailoverAllowed Then
                                                                                                                                      m_NeedsReconnect = True
                                                                                                                                  Else
                                                                                                                                      'Set back to primary.  m_NeedsReconnect is handled in the timer.  
                                                                                                                                      'If Parameter has changed then we will reconnect.
                                                                                                                                      m_UseFailoverSettings = False
                                                                                                                                  End If
                                                                                                                              End Sub)), EventHandler(Of Exception))
                client.Start()

            Else

                client.Stop()

                client.OnSampleReceived = Nothing
                client.OnCurrentReceived = Nothing
                client.OnProbeReceived = Nothing

            End If
            ' Comm03 is cleared by a successful start or stop alike.
            If m_SystemErrorComm03 Then
                m_SystemErrorComm03 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 003", 3, "Monitor Device OK", False, False, "")
            End If
        Catch ex As Exception
            ' A failure while stopping is not reported. A failure while starting raises Comm03,
            ' which GetUIStatus shows as error, and marks tags bad.
            If Start Then
                m_SystemErrorComm03 = True
                LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications - 003", 3, "Monitor Device Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " Monitor Device Exception: " & ex.Message)
                'Treat as disconnected.
                SetAllAsBadQuality()
            End If
        End Try

        ' Tags go bad only on a started-to-stopped transition, so repeated stop calls do not reach
        ' SetAllAsBadQuality.
        If Not Start And prevStart Then
            'Treat as disconnected.
            SetAllAsBadQuality()
        End If

        prevStart = Start
    End Sub

    ''' <summary>
    ''' Checks run in priority order. A disabled interface reports disabled even with errors raised.
    ''' An invalid URL (Comm09), or a failed connect, start or connection (Comm02, Comm03, Comm10),
    ''' reports error ahead of any connecting state. For example, an enabled interface with Comm10
    ''' raised and m_NeedsReconnect True gives error, not connecting. Any exception gives na.
    ''' </summary>
    Friend Function GetUIStatus() As String
        Try

            If m_Enable = False Then
                Return "disabled"
            ElseIf m_SystemErrorComm09 Then
                Return "error"
            ElseIf m_SystemErrorComm02 OrElse m_SystemErrorComm03 OrElse m_SystemErrorComm10 Then
                Return "error"
            ElseIf client Is Nothing OrElse m_NeedsReconnect Then
                'Client will be nothing during startup or when perfoming shudown and not restart.
                'm_NeedsReconnect true when we are setting up to reconnect but have not gotten a reply yet.
                Return "connecting"
            Else
                Return "connected"
            End If
        Catch
            Return "na"
        End Try

    End Function

    ''' <summary>
    ''' Runs on the client's callback thread. It only unpacks observations into m_DataQueue as
    ''' TagClass entries of id, value and timestamp; the cache and the tags are updated later on the
    ''' timer. Receiving any document clears Comm10, which a connection error raised.
    ''' </summary>
    Private Sub StreamsSuccessful(document As MTConnect.Streams.IStreamsResponseDocument)
        Dim sb As New StringBuilder
        If m_SystemErrorComm10 Then
            m_SystemErrorComm10 = False
            LogSystemError(0, False, "MTConnect", m_Name, "Communications", 10, "Connection Successful", False, False, "")
        End If
        Try

            ' Holding m_DataQueueLock for the whole document keeps the timer from swapping queues
            ' mid-document, so all of one document's values land in the same batch.
            SyncLock m_DataQueueLock
                For Each deviceStream As MTConnect.Streams.IDeviceStream In document.Streams

                    ' Each value of a condition becomes its own entry with the condition's id and
                    ' timestamp. A condition with two values therefore produces two updates in
                    ' order, and the tag and cache end on the second.
                    For Each observation As MTConnect.Observations.ConditionObservation In deviceStream.Conditions
                        For Each value In DirectCast(observation, MTConnect.Observations.Observation).Values
                            m_DataQueue.Enqueue(New TagClass(observation.DataItemId, value.Value, observation.Timestamp))
                        Next
                    Next


                    For Each obs As EventObservation In deviceStream.Events
                        Dim worked As Boolean = False
                        'If the observation is time series then it doesn't seem to pick up anything from instance.Value.
                        'even though it seems to populate instance.Values.
                        'Instance.Value will contain information for other observations relative to the default.

                        If DirectCast(obs, MTConnect.Observations.Observation).Values IsNot Nothing Then
                            For Each value As MTConnect.Observations.ObservationValue In DirectCast(obs, MTConnect.Observations.Observation).Values
                                m_DataQueue.Enqueue(New TagClass(DirectCast(obs, MTConnect.Observations.Observation).DataItemId, value.Value, DirectCast(obs, MTConnect.Observations.Observation).Timestamp))
                                worked = True
                            Next
                        End If

                        ' An event whose Values are missing or empty still produces one entry with
                        ' an empty value, so the tag receives the new timestamp.
                        If Not worked Then
                            m_DataQueue.Enqueue(New TagClass(DirectCast(obs, MTConnect.Observations.Observation).DataItemId, "", DirectCast(obs, MTConnect.Observations.Observation).Timestamp))
                        End If

                    Next

                    ' Samples have no such fallback; a sample with an empty Values list enqueues
                    ' nothing.
                    For Each cadence_observation As SampleObservation In deviceStream.Samples
                        For Each value As MTConnect.Observations.ObservationValue In DirectCast(cadence_observation, MTConnect.Observations.Observation).Values
                            m_DataQueue.Enqueue(New TagClass(DirectCast(cadence_observation, MTConnect.Observations.Observation).DataItemId, value.Value, DirectCast(cadence_observation, MTConnect.Observations.Observation).Timestamp))
                        Next
                    Next
                Next
            End SyncLock

            If m_SystemErrorComm07 Then
                m_SystemErrorComm07 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications", 7, "Stream OK", False, False, "")
            End If
        Catch ex As Exception
            ' Comm07 is raised and logged on every failed document. Entries enqueued before the
            ' failure stay in the queue and are still delivered by the timer.
            LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications", 7, "Stream Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorComm07 = True
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & "Stream Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Turns a probe response into tag definitions. Each data item becomes a tag whose group is the
    ''' device name followed by up to four levels of component names, joined with dots. Device Mill,
    ''' component Axes, sub-component X and item id xpos give key Mill.Axes.X.xpos and tag
    ''' Cell1.Mill.Axes.X.xpos for an interface named Cell1. Items below the fourth component level
    ''' are not visited.
    ''' </summary>
    Private Sub DevicesSuccessful(document As MTConnect.Devices.IDevicesResponseDocument)
        If m_SystemErrorComm10 Then
            m_SystemErrorComm10 = False
            LogSystemError(0, False, "MTConnect", m_Name, "Communications", 10, "Connection Successful", False, False, "")
        End If

        ' With automatic adding off, probes are ignored entirely, and Comm08 is cleared because
        ' nothing here can fail.
        If m_AddTagsAutomtically = False Then
            If m_SystemErrorComm08 Then
                m_SystemErrorComm08 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications", 8, "Device OK, Add Tags Automatically has been disabled.", False, False, "")
            End If
            Exit Sub
        End If

        Dim sb As New StringBuilder

        Try
            Dim tagsToAdd As New List(Of Object)

            sb.AppendLine("DevicesSuccessful: Driver Interface: " & m_Name)

            ' m_TagsPrevAdded is locked for the whole walk because Connect clears it under the
            ' same lock. The set skips items already sent since the last Connect, so repeated
            ' probes on one connection add nothing new.
            SyncLock m_TagsPrevAdded
                Dim deviceName As String = ""
                Dim tagName As String = ""
                For Each d As MTConnect.Devices.IDevice In document.Devices
                    Dim displayName As String = d.Name

                    For Each dataItem As MTConnect.Devices.IDataItem In d.DataItems
                        ' Device-level items use the device name alone as the group.
                        deviceName = displayName
                        tagName = dataItem.Id

                        ' The key leaves out m_Name. The same id under two components gives two
                        ' distinct keys, for example Mill.Axes.X.load and Mill.Axes.Y.load.
                        If m_TagsPrevAdded.ContainsKey(deviceName & "." & tagName) = False Then
                            'Hasn't been added yet.
                            If m_LogTransactionsMTConnect Then
                                sb.Append(" Tag: ")
                                sb.AppendLine(m_Name & "." & deviceName & "." & tagName)

                                sb.Append(" Category: ")
                                sb.AppendLine(dataItem.Category.ToString)
                                sb.Append(" Id: ")
                                sb.AppendLine(dataItem.Id)
                                sb.Append(" Name: ")
                                sb.AppendLine(dataItem.Name)
                                sb.Append(" Type: ")
                                sb.AppendLine(dataItem.Type)
                                sb.Append(" SubType: ")
                                sb.AppendLine(dataItem.SubType)
                                sb.Append(" Units: ")
                                sb.AppendLine(dataItem.Units)
                                sb.Append(" NativeUnits: ")
                                sb.AppendLine(dataItem.NativeUnits)
                                sb.Append(" Statistic: ")
                                sb.AppendLine(CStr(dataItem.Statistic))
                                sb.Append(" Representation: ")
                                sb.AppendLine(CStr(dataItem.Representation))
                                sb.Append(" NativeScale: ")
                                sb.AppendLine(CStr(dataItem.NativeScale))
                                sb.Append(" SignificantDigits: ")
                                sb.AppendLine(CStr(dataItem.SignificantDigits))
                                sb.Append(" SampleRate: ")
                                sb.AppendLine(CStr(dataItem.SampleRate))
                                sb.Append(" CoordinateSystem: ")
                                sb.AppendLine(CStr(dataItem.CoordinateSystem))
                                sb.AppendLine("")
                            End If

                            m_TagsPrevAdded.Add(deviceName & "." & tagName, deviceName & "." & tagName)

                            ' ClassMTConnectTag carries the group and id plus the item's
                            ' descriptive fields converted to text; SignificantDigits and
                            ' SampleRate are passed unconverted.
                            tagsToAdd.Add(New ClassMTConnectTag(deviceName, tagName, dataItem.Category.ToString,
                                                              dataItem.Id,
                                                              dataItem.Name,
                                                              dataItem.Type,
                                                              dataItem.SubType,
                                                              dataItem.Units,
                                                              dataItem.NativeUnits,
                                                              dataItem.Statistic.ToString,
                                                              dataItem.Representation.ToString,
                                                              dataItem.NativeScale.ToString,
                                                              dataItem.SignificantDigits,
                                                              dataItem.SampleRate,
                                                              dataItem.CoordinateSystem.ToString))
                        End If

                    Next


                    ' Component items use device.component as the group. Each deeper loop below
                    ' repeats the same check, log, record and add steps with one more name
                    ' segment.
                    For Each component As MTConnect.Devices.IComponent In d.Components

                        For Each dataItem As MTConnect.Devices.IDataItem In component.DataItems
                            deviceName = displayName & "." & component.Name
                            tagName = dataItem.Id

                            If m_TagsPrevAdded.ContainsKey(deviceName & "." & tagName) = False Then
                                'Hasn't been added yet.
                                If m_LogTransactionsMTConnect Then
                                    sb.Append(" Tag: ")
                                    sb.AppendLine(m_Name & "." & deviceName & "." & tagName)

                                    sb.Append(" Category: ")
                                    sb.AppendLine(dataItem.Category.ToString)
                                    sb.Append(" Id: ")
                                    sb.AppendLine(dataItem.Id)
                                    sb.Append(" Name: ")
                                    sb.AppendLine(dataItem.Name)
                                    sb.Append(" Type: ")
                                    sb.AppendLine(dataItem.Type)
                                    sb.Append(" SubType: ")
                                    sb.AppendLine(dataItem.SubType)
                                    sb.Append(" Units: ")
                                    sb.AppendLine(dataItem.Units)
                                    sb.Append(" NativeUnits: ")
                                    sb.AppendLine(dataItem.NativeUnits)
                                    sb.Append(" Statistic: ")
                                    sb.AppendLine(CStr(dataItem.Statistic))
                                    sb.Append(" Representation: ")
                                    sb.AppendLine(CStr(dataItem.Representation))
                                    sb.Append(" NativeScale: ")
                                    sb.AppendLine(CStr(dataItem.NativeScale))
                                    sb.Append(" SignificantDigits: ")
                                    sb.AppendLine(CStr(dataItem.SignificantDigits))
                                    sb.Append(" SampleRate: ")
                                    sb.AppendLine(CStr(dataItem.SampleRate))
                                    sb.Append(" CoordinateSystem: ")
                                    sb.AppendLine(CStr(dataItem.CoordinateSystem))
                                    sb.AppendLine("")
                                End If

                                m_TagsPrevAdded.Add(deviceName & "." & tagName, deviceName & "." & tagName)

                                tagsToAdd.Add(New ClassMTConnectTag(deviceName, tagName, dataItem.Category.ToString,
                                                              dataItem.Id,
                                                              dataItem.Name,
                                                              dataItem.Type,
                                                              dataItem.SubType,
                                                              dataItem.Units,
                                                              dataItem.NativeUnits,
                                                              dataItem.Statistic.ToString,
                                                              dataItem.Representation.ToString,
                                                              dataItem.NativeScale.ToString,
                                                              dataItem.SignificantDigits,
                                                              dataItem.SampleRate,
                                                              dataItem.CoordinateSystem.ToString))
                            End If
                        Next

                        For Each subComponent As MTConnect.Devices.IComponent In component.Components

                            For Each dataItem As MTConnect.Devices.IDataItem In subComponent.DataItems
                                ' Second component level, giving groups such as Mill.Axes.X.
                                deviceName = displayName & "." & component.Name & "." & subComponent.Name
                                tagName = dataItem.Id

                                If m_TagsPrevAdded.ContainsKey(deviceName & "." & tagName) = False Then
                                    'Hasn't been added yet.
                                    If m_LogTransactionsMTConnect Then
                                        sb.Append(" Tag: ")
                                        sb.AppendLine(m_Name & "." & deviceName & "." & tagName)

                                        sb.Append(" Category: ")
                                        sb.AppendLine(dataItem.Category.ToString)
                                        sb.Append(" Id: ")
                                        sb.AppendLine(dataItem.Id)
                                        sb.Append(" Name: ")
                                        sb.AppendLine(dataItem.Name)
                                        sb.Append(" Type: ")
                                        sb.AppendLine(dataItem.Type)
                                        sb.Append(" SubType: ")
                                        sb.AppendLine(dataItem.SubType)
                                        sb.Append(" Units: ")
                                        sb.AppendLine(dataItem.Units)
                                        sb.Append(" NativeUnits: ")
                                        sb.AppendLine(dataItem.NativeUnits)
                                        sb.Append(" Statistic: ")
                                        sb.AppendLine(CStr(dataItem.Statistic))
                                        sb.Append(" Representation: ")
                                        sb.AppendLine(CStr(dataItem.Representation))
                                        sb.Append(" NativeScale: ")
                                        sb.AppendLine(CStr(dataItem.NativeScale))
                                        sb.Append(" SignificantDigits: ")
                                        sb.AppendLine(CStr(dataItem.SignificantDigits))
                                        sb.Append(" SampleRate: ")
                                        sb.AppendLine(CStr(dataItem.SampleRate))
                                        sb.Append(" CoordinateSystem: ")
                                        sb.AppendLine(CStr(dataItem.CoordinateSystem))
                                        sb.AppendLine("")
                                    End If

                                    m_TagsPrevAdded.Add(deviceName & "." & tagName, deviceName & "." & tagName)

                                    tagsToAdd.Add(New ClassMTConnectTag(deviceName, tagName, dataItem.Category.ToString,
                                                              dataItem.Id,
                                                              dataItem.Name,
                                                              dataItem.Type,
                                                              dataItem.SubType,
                                                              dataItem.Units,
                                                              dataItem.NativeUnits,
                                                              dataItem.Statistic.ToString,
                                                              dataItem.Representation.ToString,
                                                              dataItem.NativeScale.ToString,
                                                              dataItem.SignificantDigits,
                                                              dataItem.SampleRate,
                                                              dataItem.CoordinateSystem.ToString))
                                End If
                            Next

                            For Each subComponent2 As MTConnect.Devices.IComponent In subComponent.Components
                                For Each dataItem As MTConnect.Devices.IDataItem In subComponent2.DataItems
                                    ' Third component level, giving groups such as
                                    ' Mill.Axes.X.Motor.
                                    deviceName = displayName & "." & component.Name & "." & subComponent.Name & "." & subComponent2.Name
                                    tagName = dataItem.Id

                                    If m_TagsPrevAdded.ContainsKey(deviceName & "." & tagName) = False Then
                                        'Hasn't been added yet.
                                        If m_LogTransactionsMTConnect Then
                                            sb.Append(" Tag: ")
                                            sb.AppendLine(m_Name & "." & deviceName & "." & tagName)

                                            sb.Append(" Category: ")
                                            sb.AppendLine(dataItem.Category.ToString)
                                            sb.Append(" Id: ")
                                            sb.AppendLine(dataItem.Id)
                                            sb.Append(" Name: ")
                                            sb.AppendLine(dataItem.Name)
                                            sb.Append(" Type: ")
                                            sb.AppendLine(dataItem.Type)
                                            sb.Append(" SubType: ")
                                            sb.AppendLine(dataItem.SubType)
                                            sb.Append(" Units: ")
                                            sb.AppendLine(dataItem.Units)
                                            sb.Append(" NativeUnits: ")
                                            sb.AppendLine(dataItem.NativeUnits)
                                            sb.Append(" Statistic: ")
                                            sb.AppendLine(CStr(dataItem.Statistic))
                                            sb.Append(" Representation: ")
                                            sb.AppendLine(CStr(dataItem.Representation))
                                            sb.Append(" NativeScale: ")
                                            sb.AppendLine(CStr(dataItem.NativeScale))
                                            sb.Append(" SignificantDigits: ")
                                            sb.AppendLine(CStr(dataItem.SignificantDigits))
                                            sb.Append(" SampleRate: ")
                                            sb.AppendLine(CStr(dataItem.SampleRate))
                                            sb.Append(" CoordinateSystem: ")
                                            sb.AppendLine(CStr(dataItem.CoordinateSystem))
                                            sb.AppendLine("")
                                        End If

                                        m_TagsPrevAdded.Add(deviceName & "." & tagName, deviceName & "." & tagName)

                                        tagsToAdd.Add(New ClassMTConnectTag(deviceName, tagName, dataItem.Category.ToString,
                                                              dataItem.Id,
                                                              dataItem.Name,
                                                              dataItem.Type,
                                                              dataItem.SubType,
                                                              dataItem.Units,
                                                              dataItem.NativeUnits,
                                                              dataItem.Statistic.ToString,
                                                              dataItem.Representation.ToString,
                                                              dataItem.NativeScale.ToString,
                                                              dataItem.SignificantDigits,
                                                              dataItem.SampleRate,
                                                              dataItem.CoordinateSystem.ToString))
                                    End If
                                Next

                                ' Fourth and deepest level visited; components nested under
                                ' subComponent3 are not read.
                                For Each subComponent3 As MTConnect.Devices.IComponent In subComponent2.Components
                                    For Each dataItem As MTConnect.Devices.IDataItem In subComponent3.DataItems
                                        deviceName = displayName & "." & component.Name & "." & subComponent.Name & "." & subComponent2.Name & "." & subComponent3.Name
                                        tagName = dataItem.Id

                                        If m_TagsPrevAdded.ContainsKey(deviceName & "." & tagName) = False Then
                                            'Hasn't been added yet.
                                            If m_LogTransactionsMTConnect Then
                                                sb.Append(" Tag: ")
                                                sb.AppendLine(m_Name & "." & deviceName & "." & tagName)

                                                sb.Append(" Category: ")
                                                sb.AppendLine(dataItem.Category.ToString)
                                                sb.Append(" Id: ")
                                                sb.AppendLine(dataItem.Id)
                                                sb.Append(" Name: ")
                                                sb.AppendLine(dataItem.Name)
                                                sb.Append(" Type: ")
                                                sb.AppendLine(dataItem.Type)
                                                sb.Append(" SubType: ")
                                                sb.AppendLine(dataItem.SubType)
                                                sb.Append(" Units: ")
                                                sb.AppendLine(dataItem.Units)
                                                sb.Append(" NativeUnits: ")
                                                sb.AppendLine(dataItem.NativeUnits)
                                                sb.Append(" Statistic: ")
                                                sb.AppendLine(CStr(dataItem.Statistic))
                                                sb.Append(" Representation: ")
                                                sb.AppendLine(CStr(dataItem.Representation))
                                                sb.Append(" NativeScale: ")
                                                sb.AppendLine(CStr(dataItem.NativeScale))
                                                sb.Append(" SignificantDigits: ")
                                                sb.AppendLine(CStr(dataItem.SignificantDigits))
                                                sb.Append(" SampleRate: ")
                                                sb.AppendLine(CStr(dataItem.SampleRate))
                                                sb.Append(" CoordinateSystem: ")
                                                sb.AppendLine(CStr(dataItem.CoordinateSystem))
                                                sb.AppendLine("")
                                            End If

                                            m_TagsPrevAdded.Add(deviceName & "." & tagName, deviceName & "." & tagName)

                                            tagsToAdd.Add(New ClassMTConnectTag(deviceName, tagName, dataItem.Category.ToString,
                                                              dataItem.Id,
                                                              dataItem.Name,
                                                              dataItem.Type,
                                                              dataItem.SubType,
                                                              dataItem.Units,
                                                              dataItem.NativeUnits,
                                                              dataItem.Statistic.ToString,
                                                              dataItem.Representation.ToString,
                                                              dataItem.NativeScale.ToString,
                                                              dataItem.SignificantDigits,
                                                              dataItem.SampleRate,
                                                              dataItem.CoordinateSystem.ToString))
                                        End If
                                    Next
                                Next
                            Next

                        Next

                    Next
                Next
            End SyncLock

            ' Both flags are read again here, after the walk. The table goes to
            ' SecureSetTagProperties only when something new was found and the interface is still
            ' enabled with automatic adding on.
            If tagsToAdd.Count > 0 AndAlso m_AddTagsAutomtically And m_Enable Then
                SecureSetTagProperties("", "", GetMTConnectTagsToAdd(tagsToAdd), False, True, "")
            End If

            If m_LogTransactionsMTConnect Then LogTransaction(sb.ToString)

            If m_SystemErrorComm08 Then
                m_SystemErrorComm08 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications", 8, "Device OK", False, False, "")
            End If

        Catch ex As Exception
            ' Comm08 is raised and logged on every failed probe, and cleared by the next probe
            ' that completes.
            LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications", 8, "Device Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorComm08 = True
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & "Device Exception: " & ex.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Builds the table passed to SecureSetTagProperties. Element 0 is a header row of 19 column
    ''' names, and each following element is one tag's 19 values in the same order, so a new column
    ''' must be added to both lists at the same position. An empty list returns only the header. An
    ''' element that is not a ClassMTConnectTag throws, raises Config05 and returns Nothing.
    ''' </summary>
    Public Function GetMTConnectTagsToAdd(tags As List(Of Object)) As Object()
        Try

            Dim tagsForPLC As New List(Of Object)
            Dim tagStringParts As New List(Of Object)

            tagStringParts.Add("Tag")
            tagStringParts.Add("Value - Data Type")
            tagStringParts.Add("Value - Source")
            tagStringParts.Add("Value - Driver Interface")
            tagStringParts.Add("Value - MTConnect Data Type")
            tagStringParts.Add("Value - MTConnect Id")
            tagStringParts.Add("Value - MTConnect Name")
            tagStringParts.Add("Value - MTConnect Type")
            tagStringParts.Add("Value - MTConnect Sub Type")
            tagStringParts.Add("Value - MTConnect Category")
            tagStringParts.Add("Value - MTConnect Statistic")
            tagStringParts.Add("Value - MTConnect Representation")
            tagStringParts.Add("Value - MTConnect Native Units")
            tagStringParts.Add("Value - MTConnect Units")
            tagStringParts.Add("Value - Units")
            tagStringParts.Add("Value - MTConnect Native Scale")
            tagStringParts.Add("Value - MTConnect Significant Digits")
            tagStringParts.Add("Value - MTConnect Sample Rate")
            tagStringParts.Add("Value - MTConnect Coordinate System")

            tagsForPLC.Add(tagStringParts.ToArray)

            For Each t As ClassMTConnectTag In tags
                Dim l As New List(Of Object)

                ' Full tag path made of interface name, group and id, for example
                ' Cell1.Mill.Axes.X.xpos.
                l.Add(m_Name & "." & t.TagGroup & "." & t.TagName) 'Tag
                l.Add(t.DataType)                                  'Value - Data Type
                ' Source, driver interface and MTConnect data type are the same for every row of
                ' one call.
                l.Add("MTConnect")                                 'Value - Source 
                l.Add(m_Name)                                      'Value - Driver Interface
                l.Add("DataItem")                                  'Value - MTConnect Data Type
                l.Add(t.Id)                                        'Value - MTConnect Id
                l.Add(t.Name)                                      'Value - MTConnect Name
                l.Add(t.MTConnectType)                             'Value - MTConnect Type
                l.Add(t.MTConnectSubType)                          'Value - MTConnect Sub Type
                l.Add(t.Category)                                  'Value - MTConnect Category
                l.Add(t.Statistic)                                 'Value - MTConnect Statistic
                l.Add(t.Representation)                            'Value - MTConnect Representation
                l.Add(t.NativeUnits)                               'Value - MTConnect Native Units
                ' Units fills both the MTConnect Units and the general Units column.
                l.Add(t.Units)                                     'Value - MTConnect Units
                l.Add(t.Units)                                     'Value - Units 
                l.Add(t.NativeScale)                               'Value - MTConnect Native Scale
                l.Add(t.SignificantDigits)                         'Value - MTConnect Significant Digits
                l.Add(t.SampleRate)                                'Value - MTConnect Sample Rate
                l.Add(t.CoordinateSystem)                          'Value - MTConnect Coordinate System

                tagsForPLC.Add(l.ToArray)
            Next

            If m_SystemErrorConfig05 Then
                m_SystemErrorConfig05 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 005", 5, "GetTagsToAdd OK", False, False, "")
            End If

            Return tagsForPLC.ToArray

        Catch ex As Exception
            m_SystemErrorConfig05 = True
            LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Configuration - 005", 5, "GetTagsToAdd Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " GetTagsToAdd Exception: " & ex.Message)

            Return Nothing

        End Try
    End Function

    ''' <summary>
    ''' Applies a settings row by fixed index: 1 name, 2 driver type, 5 primary URL, 6 add-tags
    ''' flag, 7 enable, 8 failover enable, 9 failover URL, 10 retry seconds, 11 interval, 12
    ''' timeout. Indexes 0, 3 and 4 are not read. It never connects by itself; it only raises the
    ''' parameter-changed flag for the next timer tick.
    ''' </summary>
    Friend Sub UpdateDriverInterfaceInfo(ByVal DriverInterfaceInfo As Object())
        Try

            Dim OldDriverType As DriverTypes = m_Driver
            Dim Old_liveDataUrl As String = m_liveDataUrl
            Dim OldAddTagsAutomtically As Boolean = m_AddTagsAutomtically
            Dim OldEnable As Boolean = m_Enable
            Dim OldEnableFailover As Boolean = m_EnableFailover
            Dim OldFailover_liveDataUrl As String = m_Failover_liveDataUrl
            Dim OldInterval As Double = m_Interval
            Dim OldTimeout As Integer = m_Timeout
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo")

            ' Values are converted implicitly. A value that does not convert throws into the
            ' catch, and the fields assigned before it keep their new values.
            m_Name = DriverInterfaceInfo(1) 'key
            m_Driver = CInt(DriverInterfaceInfo(2))
            m_liveDataUrl = DriverInterfaceInfo(5)
            m_AddTagsAutomtically = DriverInterfaceInfo(6)
            m_Enable = DriverInterfaceInfo(7)
            m_EnableFailover = DriverInterfaceInfo(8)
            m_Failover_liveDataUrl = DriverInterfaceInfo(9)
            m_CheckToReturnToOnlineRate = CDbl(DriverInterfaceInfo(10))
            m_Interval = CDbl(DriverInterfaceInfo(11))
            m_Timeout = DriverInterfaceInfo(12)


            ' Both retry times move a century back and the mode returns to FirstConnect. A
            ' reconnect triggered below therefore goes to the primary URL at once instead of
            ' waiting out m_CheckToReturnToOnlineRate, unless ForceFailover moves it to the
            ' failover URL.
            m_LastReconnectTime = Date.UtcNow.AddYears(-100)
            m_LastFailoverReconnectTime = m_LastReconnectTime
            m_LastFailoverMode = FailOverState.FirstConnect

            ' Only these changes force a reconnect; an interval changing from 0.5 to 1.0, for
            ' example, does. Turning automatic adding off does not, because DevicesSuccessful
            ' checks the flag itself. Changes to failover enable, failover URL and retry rate wait
            ' for the next reconnect.
            If OldDriverType <> m_Driver Then m_DriverInterfaceParameterHasChanged = True
            If Not (Old_liveDataUrl = m_liveDataUrl) Then m_DriverInterfaceParameterHasChanged = True
            If Not (OldInterval = m_Interval) Then m_DriverInterfaceParameterHasChanged = True
            If Not (OldTimeout = m_Timeout) Then m_DriverInterfaceParameterHasChanged = True
            If Not (OldAddTagsAutomtically = m_AddTagsAutomtically) And m_AddTagsAutomtically = True Then m_DriverInterfaceParameterHasChanged = True
            If Not (OldEnable = m_Enable) Then m_DriverInterfaceParameterHasChanged = True

            ' From now on, TagConfigChange may request a reconnect after a shutdown.
            m_DriverInterfaceParameterHaveBeenSetOnce = True

            If m_SystemErrorMTConnectConfig02 Then
                m_SystemErrorMTConnectConfig02 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Configuration - 002", 2, "UpdateDriverInterfaceInfo: OK", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-002", "OPC", "Communications", 0, m_Name & " UpdateDriverInterfaceInfo: OK", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-002", "OPC", "Communications", 0, m_Name & " UpdateDriverInterfaceInfo: OK", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            ' Config02 is raised and alarmed once; later failures while it is raised only write
            ' the transaction log.
            If m_SystemErrorMTConnectConfig02 = False Then
                m_SystemErrorMTConnectConfig02 = True
                LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Configuration - 002", 2, "UpdateDriverInterfaceInfo: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-002", "OPC", "Communications", 0, m_Name & " UpdateDriverInterfaceInfo: Exception: " & ex.Message, True, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-002", "OPC", "Communications", 0, m_Name & " UpdateDriverInterfaceInfo: Exception: " & ex.Message, True, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " UpdateDriverInterfaceInfo: Exception: " & ex.Message)
        End Try

    End Sub

#Region "Tag Config"
    ''' <summary>
    ''' Minute of the last enabled status line, from 0 to 59. The timer writes that line when the
    ''' minute changes.
    ''' </summary>
    Private m_LastMinuteForTransactionStatus As Integer = 0
    ''' <summary>
    ''' Keys of tags already sent for automatic adding, as group.id without the interface name.
    ''' Connect empties it, so each new connection's first probe sends every data item again.
    ''' </summary>
    Private m_TagsPrevAdded As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Rebuilds MTConnect_IdList from the configured tags. The two arrays are parallel: entry i of
    ''' the values belongs to key i. Only entries whose source is MTConnect and whose address (the
    ''' data item id) is not empty are kept. Several tags may share an id, and each gets its own
    ''' update object in that id's list. The map used for delivery is rebuilt later by the timer,
    ''' through m_TagsHaveChanged.
    ''' </summary>
    Friend Sub TagConfigChange(DevicesForTagsKeys() As String, DevicesForTagsValues() As ClassDriverInterfaceTagAndDelegate)

        ' After a shutdown, a reconnect is requested when no MTConnect tags were held and settings
        ' exist.
        If m_HasBeenShutdown Then
            m_HasBeenShutdown = False
            If MTConnect_IdList.Count = 0 Then
                If m_DriverInterfaceParameterHaveBeenSetOnce Then
                    m_DriverInterfaceParameterHasChanged = True
                End If
            End If
        End If

        Dim Address As String

        Dim DriverParam As ClassDriverInterfaceTagAndDelegate

        Try

            ' MTConnect_IdList is locked before m_Values, and no method in this class takes them
            ' in the opposite order.
            SyncLock MTConnect_IdList
                SyncLock m_Values
                    ' The list is cleared and refilled, so tags removed from the configuration
                    ' drop out. The delivery map keeps them until the timer rebuilds it.
                    MTConnect_IdList.Clear()

                    For i As Integer = 0 To DevicesForTagsKeys.GetLength(0) - 1
                        Dim key As String = DevicesForTagsKeys(i)
                        DriverParam = DevicesForTagsValues(i)

                        'Address and TagDelegate 
                        If DriverParam.DataSource = ClassParameter.ParameterSourceType.MTConnect Then
                            ' Element 2 of the tag's driver data is the MTConnect data item id.
                            Address = DirectCast(DriverParam.DriverInterfaceData, Object())(2)

                            'Address is the MTConnect Data Item Id value.
                            If Address <> "" Then
                                Dim l As List(Of Object)
                                If MTConnect_IdList.ContainsKey(Address) Then
                                    l = MTConnect_IdList(Address)
                                Else
                                    l = New List(Of Object)
                                    MTConnect_IdList.Add(Address, l)
                                End If
                                'Add the General Information.

                                Dim ParameterInformation As New ClassDriverInterfaceMTConnectRuntimeAddressUpdate(DriverParam.DriverInterface, Address, DriverParam.FullTagPath)

                                ParameterInformation.UpdateDelegate = DriverParam.DelegateForValueUpdate

                                l.Add(ParameterInformation)
                                ' A tag/address pair gets an initial value only the first time it
                                ' appears. That value is the cached one with good quality if the
                                ' cache holds the id, otherwise Nothing with bad quality stamped
                                ' with local time.
                                If m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(DriverParam.FullTagPath & Address) = False Then

                                    m_TagsAndAddressesThatHaveBeenAddedBefore.Add(DriverParam.FullTagPath & Address, Address)
                                    If m_Values.ContainsKey(Address) Then
                                        Dim tag As TagClass = m_Values(Address)
                                        ParameterInformation.UpdateValue(tag.Value, tag.TimeStamp, True)
                                        ' A delivered value re-arms SetAllAsBadQuality.
                                        m_BadSet = False
                                    Else
                                        ParameterInformation.UpdateValue(Nothing, Date.Now, False)
                                    End If
                                End If
                            End If
                        End If

                    Next
                End SyncLock
            End SyncLock

            ' The delivery map is rebuilt on the next tick. Values arriving in between still go to
            ' the tags of the previous configuration.
            m_TagsHaveChanged = True

            If m_SystemErrorMTConnectConfig01 Then
                m_SystemErrorMTConnectConfig01 = False
                LogSystemError(0, False, "MTConnect", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceMTConnectRuntime: TagConfigChange: OK", False, False, "")
            End If


        Catch ex As Exception
            If m_SystemErrorMTConnectConfig01 = False Then
                ' The current name is kept, so the later clear of Config01 is logged under the
                ' same name even if the interface is renamed.
                m_SystemErrorMTConnectConfig01 = True
                m_LastNameForSystemError = m_Name
                LogSystemErrorWithStack(0, True, "MTConnect", m_LastNameForSystemError, "Configuration - 001", 1, "ClassDriverInterfaceMTConnectRuntime: TagConfigChange: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            End If
            If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " ClassDriverInterfaceMTConnectRuntime: TagConfigChange: Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds m_AddressesAndDelegates from MTConnect_IdList on the timer thread. For id xpos with
    ''' update objects for tags A and B it stores xpos mapped to A and B with their objects. A
    ''' second object for the same tag path under one id replaces the first. Step1 records how far
    ''' the method got and is written into any error message.
    ''' </summary>
    Private Sub SetupTagDelegatesInGroup()

        Dim Step1 As Integer = 0
        Dim Id As String

        Try
            Step1 = 1

            Dim sb As New StringBuilder

            If m_LogTransactionsMTConnect Then sb.AppendLine("Driver Interface: " & m_Name & " SetupTagDelegatesInGroup")

            Step1 = 2

            Dim ParameterInformationList As List(Of Object)

            Step1 = 5

            Step1 = 6

            ' MTConnect_IdList is locked before m_AddressesAndDelegates. Value delivery and
            ' SetAllAsBadQuality need the second lock, so they wait until the rebuild is finished.
            SyncLock MTConnect_IdList

                If MTConnect_IdList.Count > 0 Then
                    Step1 = 7

                End If

                Step1 = 8
                Step1 = 9

                SyncLock m_AddressesAndDelegates
                ' Cleared first, so ids that are no longer configured lose their tags.
                m_AddressesAndDelegates.Clear()

                Step1 = 10

                Step1 = 11
                Dim addresses As New List(Of Object)
                Step1 = 12
                For Each entry As KeyValuePair(Of String, Object) In MTConnect_IdList
                    Id = entry.Key

                    ' Each id has its own Try. A failing id raises Config04 once and the loop goes
                    ' on with the remaining ids; Config03 covers failures outside the loop.
                    Try
                        'Address is the MTConnect Data Item Id value.
                        Step1 = 13

                        ParameterInformationList = entry.Value

                        Step1 = 14

                        addresses.Add(Id)

                        ' The cast to ClassDriverInterfaceMTConnectRuntimeAddressUpdate relies on
                        ' TagConfigChange having put only those objects in the lists.
                        For Each MTConnectInfo As ClassDriverInterfaceMTConnectRuntimeAddressUpdate In ParameterInformationList
                            If m_AddressesAndDelegates.ContainsKey(Id) = True Then
                                Dim NodeAddressesAndDelegates As Dictionary(Of String, Object) = m_AddressesAndDelegates(Id)
                                If NodeAddressesAndDelegates.ContainsKey(MTConnectInfo.FullTagPath) Then
                                    NodeAddressesAndDelegates(MTConnectInfo.FullTagPath) = MTConnectInfo
                                Else
                                    NodeAddressesAndDelegates.Add(MTConnectInfo.FullTagPath, MTConnectInfo)
                                End If
                            Else
                                Step1 = 27
                                Dim NodeAddressesAndDelegates As New Dictionary(Of String, Object)
                                NodeAddressesAndDelegates.Add(MTConnectInfo.FullTagPath, MTConnectInfo)
                                m_AddressesAndDelegates.Add(Id, NodeAddressesAndDelegates)
                            End If
                        Next
                        Step1 = 24

                        Step1 = 25
                        ' Config04 is cleared after the first id that completes once it had been
                        ' raised.
                        If m_SystemErrorConfig04 Then
                            m_SystemErrorConfig04 = False
                            LogSystemError(0, False, NameOf(DriverInterface), m_Name, "Configuration - 004", 4, "SetupTagDelegatesInGroup: OK", False, False, "")
                            If IncludeOPCErrorsInAlarms Then
                                Dim AlarmToProcess As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 4: OK", False, 0.0, Date.UtcNow, 0, False, True)
                                Else
                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 4: OK", False, 0.0, Date.Now, 0, False, True)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                                End SyncLock
                            End If
                        End If
                    Catch ex As Exception
                        If m_SystemErrorConfig04 = False Then
                            m_SystemErrorConfig04 = True
                            LogSystemErrorWithStack(0, True, NameOf(DriverInterface), m_Name, "Configuration - 004", 4, "SetupTagDelegatesInGroup: Id: " & Id & " Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                            If IncludeOPCErrorsInAlarms Then
                                Dim AlarmToProcess As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 4: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0.0, Date.UtcNow, 0, False, True)
                                Else
                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-004", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 4: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0.0, Date.Now, 0, False, True)
                                End If
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                                End SyncLock
                            End If
                        End If
                        If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " SetupTagDelegatesInGroup: Id: " & Id & " Step: " & Step1.ToString & " Exception: " & ex.Message)
                    End Try

                Next
                End SyncLock

                Step1 = 28
                Step1 = 29

            End SyncLock

            If m_LogTransactionsMTConnect AndAlso sb.Length > 0 Then
                LogTransaction(sb.ToString)
            End If

            If m_SystemErrorConfig03 Then
                m_SystemErrorConfig03 = False
                LogSystemError(0, False, NameOf(DriverInterface), m_Name, "Configuration - 003", 3, "SetupTagDelegatesInGroup: OK", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 3: OK", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 3: OK", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
        Catch ex As Exception

            If m_SystemErrorConfig03 = False Then
                m_SystemErrorConfig03 = True
                LogSystemErrorWithStack(0, True, NameOf(DriverInterface), m_Name, "Configuration - 003", 3, "SetupTagDelegatesInGroup: Step: " & Step1.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 3: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Configuration-003", "OPC", "Communications", 0, m_Name & " SetupTagDelegatesInGroup - 3: Step: " & Step1.ToString & " Exception: " & ex.Message, True, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " SetupTagDelegatesInGroup: Step: " & Step1.ToString & " Exception: " & ex.Message)
        End Try


    End Sub


#End Region

    ''' <summary>
    ''' The driver's single worker. Each tick runs, in order, the failover state machine, a
    ''' reconnect if one was requested, the delivery-map rebuild if tags changed, and delivery of
    ''' queued values. Reconnects happen under the entry guard, so two ticks never run Connect at
    ''' the same time.
    ''' </summary>
    Private Sub TimerRoutine(State As Object)

        Dim EnterRoutine As Boolean = False
        ' The check and set happen under a lock, so only one thread enters. A tick that finds the
        ' flag set returns at once instead of waiting, so a slow tick only causes later ticks to
        ' be dropped.
        SyncLock m_TimerRoutineLock
            If m_InTimerRoutine = False Then
                m_InTimerRoutine = True
                EnterRoutine = True
            End If
        End SyncLock
        If EnterRoutine Then

            Try

                Dim dtUTC As System.DateTime = Date.UtcNow
                Dim dt As DateTime
                Dim TimeBuffer As String
                Dim TimeBufferOffset As Integer = 0
                ' dt is the clock for all failover timing and for the minute status line. It is
                ' UTC or local per TimeStampIsUTC, matching how the retry times were stored.
                If TimeStampIsUTC Then
                    dt = dtUTC
                    TimeBufferOffset = 8
                Else
                    dt = Date.Now
                    TimeBufferOffset = 12
                End If
                TimeBuffer = dt.ToString("HH:mm:ss.fff")


                Dim sb As New StringBuilder

                ' Writes the enabled line once per minute change when transaction logging is on.
                If dt.Minute <> m_LastMinuteForTransactionStatus Then
                    m_LastMinuteForTransactionStatus = dt.Minute
                    If m_LogTransactionsMTConnect Then sb.AppendLine("Driver Interface: " & m_Name & " is enabled.")
                End If

                Dim NewFailoverReconnect As Boolean = False
                ' The state machine runs only while a reconnect is pending and the interface is
                ' not shut down. It decides which URL to use and whether to reconnect on this
                ' tick. If no branch fires, m_NeedsReconnect stays set and the next tick checks
                ' again.
                If m_NeedsReconnect AndAlso Not m_HasBeenShutdown Then

                    ' Forced failover bypasses the normal states. It reconnects to the failover
                    ' URL when the last attempt was not a failover, or once
                    ' m_CheckToReturnToOnlineRate seconds have passed since that attempt. A dt
                    ' earlier than the stored time, as after a clock change, also retries at once.
                    If m_ForceFailover AndAlso m_EnableFailover Then
                        If m_LastFailoverMode <> FailOverState.Failover OrElse dt < m_LastFailoverReconnectTime OrElse dt > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                            ' A pending reconnect while already in Failover mode means the
                            ' failover endpoint itself failed, so that failure is logged before
                            ' retrying.
                            If m_LastFailoverMode = FailOverState.Failover Then ForcedFailoverLog.LogForcedFailoverFailure(NameOf(MTConnect), m_Name, "not connected to the failover endpoint")
                            m_UseFailoverSettings = True
                            ' The reconnect is requested through the parameter-changed flag rather
                            ' than NewFailoverReconnect; both lead to the same Connect below.
                            m_DriverInterfaceParameterHasChanged = True
                            m_LastFailoverReconnectTime = dt
                            m_LastFailoverMode = FailOverState.Failover
                        End If
                    Else
                        Select Case m_LastFailoverMode
                            ' No attempt through the state machine yet, so the primary is retried
                            ' immediately, with no wait.
                            Case FailOverState.FirstConnect
                                'We just started and primary connect never worked.
                                NewFailoverReconnect = True
                                m_UseFailoverSettings = False
                                m_LastReconnectTime = dt
                                m_LastFailoverMode = FailOverState.Primary
                            Case FailOverState.Primary
                                ' After a failed primary attempt with failover allowed, the
                                ' failover URL is tried once m_CheckToReturnToOnlineRate seconds
                                ' have passed since the last switch; the first switch happens at
                                ' once because that time starts a century back. With 60 seconds, a
                                ' primary failing at 10:00:00 after a switch at 09:59:30 waits
                                ' until just after 10:00:30.
                                If FailoverAllowed Then
                                    'Primary failed so lets try the failover.
                                    If dt < m_LastFailoverReconnectTime Or dt > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = True
                                        NewFailoverReconnect = True
                                        m_LastFailoverReconnectTime = dt
                                        m_LastFailoverMode = FailOverState.Failover
                                    End If
                                Else
                                    'Failover was not enabled but primary has failed, lets try the primary
                                    If dt < m_LastReconnectTime Or dt > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                        m_UseFailoverSettings = False
                                        NewFailoverReconnect = True
                                        m_LastReconnectTime = dt
                                        m_LastFailoverMode = FailOverState.Primary
                                    End If
                                End If

                            Case FailOverState.Failover
                                'Implies Failover is enabled but failover has failed, lets try the primary
                                If dt < m_LastReconnectTime Or dt > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    m_UseFailoverSettings = False
                                    NewFailoverReconnect = True
                                    m_LastReconnectTime = dt
                                    m_LastFailoverMode = FailOverState.Primary
                                End If

                        End Select
                    End If
                End If

                ' Both request flags are cleared before Connect. A Connect that fails or meets an
                ' invalid URL sets m_NeedsReconnect again, and the state machine continues from
                ' the mode recorded here.
                If m_DriverInterfaceParameterHasChanged Or NewFailoverReconnect Then

                    If m_LastFailoverMode = FailOverState.FirstConnect Then
                        'When first starting it is possible that timer min reconnect time has not been satisfied and yet we have parameter changed.
                        'This guarantees that we will start with the best address if min reconnect time has not been met.
                        m_UseFailoverSettings = False
                        m_LastReconnectTime = dt
                        m_LastFailoverMode = FailOverState.Primary
                    End If

                    If m_ForceFailover AndAlso m_EnableFailover AndAlso m_UseFailoverSettings = False Then
                        'Do this in case failover settings changed.
                        m_UseFailoverSettings = True
                        m_LastFailoverReconnectTime = dt
                        m_LastFailoverMode = FailOverState.Failover
                    End If
                    m_NeedsReconnect = False
                    If m_LogTransactionsMTConnect Then sb.AppendLine("Driver Interface: " & m_Name & " Parameters have changed")
                    m_DriverInterfaceParameterHasChanged = False
                    Connect()
                    ' The delivery map is rebuilt after every reconnect.
                    m_TagsHaveChanged = True

                End If

                If m_TagsHaveChanged Then
                    m_TagsHaveChanged = False
                    'In Class Routine
                    SetupTagDelegatesInGroup()
                End If

                ' Tags stays empty unless the queue had entries. CopyTo keeps queue order, so
                ' values reach the cache and the tags in arrival order and the last value for an
                ' id wins.
                Dim Tags() As TagClass = {}
                SyncLock m_DataQueueLock
                    ' The array is sized from Count and filled by CopyTo, then the queue is
                    ' replaced rather than drained. StreamsSuccessful enqueues inside a SyncLock
                    ' on this same lock object, so the copy and swap do not overlap a document being
                    ' unpacked into the queue being replaced.
                    If m_DataQueue.Count > 0 Then
                        ReDim Tags(m_DataQueue.Count - 1)
                        m_DataQueue.CopyTo(Tags, 0)
                        m_DataQueue = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock

                If Tags.GetLength(0) > 0 Then
                    Dim Tag As TagClass
                    Dim TagSB As New StringBuilder
                    ' m_Values is locked before m_AddressesAndDelegates, the same order
                    ' SetAllAsBadQuality uses.
                    SyncLock m_Values

                        SyncLock m_AddressesAndDelegates

                            For Each Tag In Tags
                                Try   'Make sure tag values came through OK from the PLC or at least get everything set if possible.

                                    If m_LogTransactionsMTConnect Then
                                        TagSB.AppendLine(Tag.Id & " " & Tag.Value)
                                    End If

                                    ' The cache always takes the newest value for the id, even
                                    ' when delivery is refused for licensing, so TagConfigChange
                                    ' can seed new tags from it.
                                    If m_Values.ContainsKey(Tag.Id) = True Then
                                        m_Values(Tag.Id) = New TagClass(Tag.Id, Tag.Value, Tag.TimeStamp)
                                    Else
                                        m_Values.Add(Tag.Id, New TagClass(Tag.Id, Tag.Value, Tag.TimeStamp))
                                    End If

                                    ' Values are delivered while licensed, and also before the
                                    ' license has been scanned. Every tag registered for the id
                                    ' receives the value with good quality. Ids with no configured
                                    ' tag are only cached.
                                    If MTConnect_License Or LicenseScanned = False Then
                                        If m_AddressesAndDelegates.ContainsKey(Tag.Id) Then
                                            Dim InfoDic As Dictionary(Of String, Object) = m_AddressesAndDelegates(Tag.Id)
                                            For Each valueClass As ClassDriverInterfaceMTConnectRuntimeAddressUpdate In InfoDic.Values
                                                valueClass.UpdateValue(Tag.Value, Tag.TimeStamp, True)
                                            Next
                                            m_BadSet = False
                                        End If

                                        ' License01 is cleared by the first delivered value after
                                        ' it was raised.
                                        If m_SystemErrorMTConnectLicense01 Then
                                            m_SystemErrorMTConnectLicense01 = False
                                            LogSystemError(0, False, "MTConnect", m_Name, "License - 001", 1, "MTConnect Licensed", False, False, "")
                                            If IncludeOPCErrorsInAlarms Then
                                                Dim AlarmToProcess As ClassAlarmToProcess
                                                If TimeStampIsUTC Then
                                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " MTConnect Licensed", False, 0.0, Date.UtcNow, 0, False, True)
                                                Else
                                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " MTConnect Licensed", False, 0.0, Date.Now, 0, False, True)
                                                End If
                                                SyncLock AlarmsToProcessQueue
                                                    AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                                                End SyncLock
                                            End If
                                        End If
                                    Else
                                        ' Without a license, License01 and its alarm are raised
                                        ' once, but the transaction line is written for every
                                        ' value that arrives.
                                        If m_SystemErrorMTConnectLicense01 = False Then
                                            m_SystemErrorMTConnectLicense01 = True
                                            LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "License - 001", 1, "MTConnect Not Licensed", False, False, "", New StackFrame(0, True))
                                            If IncludeOPCErrorsInAlarms Then
                                                Dim AlarmToProcess As ClassAlarmToProcess
                                                If TimeStampIsUTC Then
                                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " MTConnect Not Licensed", True, 0.0, Date.UtcNow, 0, False, True)
                                                Else
                                                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " MTConnect Not Licensed", True, 0.0, Date.Now, 0, False, True)
                                                End If
                                                SyncLock AlarmsToProcessQueue
                                                    AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                                                End SyncLock
                                            End If
                                        End If
                                        If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " MTConnect Not Licensed")
                                    End If
                                Catch ex As Exception

                                End Try

                            Next

                        End SyncLock

                    End SyncLock

                    If m_LogTransactionsMTConnect AndAlso TagSB.Length > 0 Then
                        LogTransaction("MTConnect Data Change Values:" & vbNewLine & TagSB.ToString)
                    End If
                End If

                If m_LogTransactionsMTConnect AndAlso sb.Length > 0 Then
                    LogTransaction(sb.ToString)
                End If

                ' Comm01 is cleared by the first tick that completes without an exception.
                If m_SystemErrorComm01 Then
                    m_SystemErrorComm01 = False
                    LogSystemError(0, False, "MTConnect", m_Name, "Communications - 001", 1, "TimerRoutine: OK", False, False, "")
                    If IncludeOPCErrorsInAlarms Then
                        Dim AlarmToProcess As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " TimerRoutine: OK", False, 0.0, Date.UtcNow, 0, False, True)
                        Else
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " TimerRoutine: OK", False, 0.0, Date.Now, 0, False, True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                        End SyncLock
                    End If
                End If


            Catch ex As Exception
                ' Any failure outside the per-value handler skips the rest of that tick's work and
                ' raises Comm01 and its alarm once.
                If m_SystemErrorComm01 = False Then
                    m_SystemErrorComm01 = True
                    LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications - 001", 1, "TimerRoutine: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                    If IncludeOPCErrorsInAlarms Then
                        Dim AlarmToProcess As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " TimerRoutine: Exception: " & ex.Message, True, 0.0, Date.UtcNow, 0, False, True)
                        Else
                            AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " TimerRoutine: Exception: " & ex.Message, True, 0.0, Date.Now, 0, False, True)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                        End SyncLock
                    End If
                End If
                If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " TimerRoutine: Exception: " & ex.Message)
            End Try

            ' Released outside the Try. Every exception is caught above, so the flag always comes
            ' back down and the next tick can enter.
            m_InTimerRoutine = False

        End If

    End Sub

    ''' <summary>
    ''' Marks every registered tag bad quality, with Nothing as value and local time, and empties
    ''' the value cache. Callers are the client stop handler, connection errors other than stream
    ''' timeouts, a failed monitor start, stopping a started client and a failed Connect. The
    ''' m_BadSet latch makes repeated calls cheap until a good value is delivered again.
    ''' </summary>
    Private Sub SetAllAsBadQuality()

        If m_BadSet = False Then
            m_BadSet = True
            Try

                Dim DTTimeStamp As Date = Date.Now
                Dim InfoDic As Dictionary(Of String, Object)

                SyncLock m_Values
                    SyncLock m_AddressesAndDelegates
                        m_Values.Clear()
                        ' Tags are reached through m_AddressesAndDelegates, so only tags in the
                        ' map as last rebuilt are marked here.
                        For Each InfoDic In m_AddressesAndDelegates.Values
                            For Each valueClass As ClassDriverInterfaceMTConnectRuntimeAddressUpdate In InfoDic.Values
                                valueClass.UpdateValue(Nothing, DTTimeStamp, False)
                            Next
                        Next
                    End SyncLock
                End SyncLock

            Catch ex As Exception
                ' The latch is released so a later call marks the tags bad again.
                m_BadSet = False
                If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " SetAllAsBadQuality: Exception: " & ex.Message)
            End Try

        End If
    End Sub


#Region "Class Routines"
    ''' <summary>
    ''' Replaces the client with a new one on the primary or failover URL, chosen by
    ''' m_UseFailoverSettings, and starts it. The constructor and the timer call it. Failures are
    ''' reported through m_NeedsReconnect, so the timer's state machine schedules the next attempt.
    ''' </summary>
    Private Sub Connect()

        Try
            'Allow disable of an existing connextion
            If m_Enable = False Then
                If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " Disabled")
                monitorDevice(False)
                Exit Sub
            End If
            If m_LogTransactionsMTConnect Then LogTransaction("Driver Interface: " & m_Name & " Connect")

            ' Emptying the sent-tag set makes the new connection's first probe offer every data
            ' item for automatic adding again.
            SyncLock m_TagsPrevAdded
                m_TagsPrevAdded.Clear()
            End SyncLock

            If m_Enable Then

                Dim useUrl As String
                If m_UseFailoverSettings Then
                    useUrl = m_Failover_liveDataUrl
                Else
                    useUrl = m_liveDataUrl
                End If

                ' Only an absolute, well-formed URI is used. A relative value such as /current is
                ' rejected: Comm09 is raised, which GetUIStatus shows as error, and a reconnect is
                ' requested while the existing client is left as it is.
                If System.Uri.IsWellFormedUriString(useUrl, UriKind.Absolute) Then
                    If m_SystemErrorComm09 Then
                        m_SystemErrorComm09 = False
                        LogSystemError(0, False, "MTConnect", m_Name, "Communications", 9, "Valid Url", False, False, "")
                    End If
                    If client Is Nothing Then
                        client = New MTConnectHttpClient(useUrl, "", "XML")
                        client.ContentEncodings = Nothing
                    Else

                        ' A failure while stopping the old client is ignored, so the new one is
                        ' still built.
                        Try
                            client.Stop()
                        Catch ex As Exception
                            'Nothing to do here
                        End Try
                        client = New MTConnectHttpClient(useUrl, "", "XML")
                        client.ContentEncodings = Nothing
                    End If


                    ' The client timeout is raised to at least three polling intervals, and the
                    ' configured value is kept. An interval of 0.5 s gives a floor of 1500 ms, so the
                    ' default 5000 is used. An interval of 2 s gives 6000 ms, which is used instead of 5000.
                    Dim useTimeout As Integer = m_Timeout
                    If useTimeout < m_Interval * 1000.0R * 3.0R Then
                        useTimeout = CInt(m_Interval * 1000.0R * 3.0R)
                    End If

                    client.Timeout = useTimeout
                    client.Interval = CInt(m_Interval * 1000.0R)
                    client.MaximumSampleCount = 10000
                    ' Start attaches handlers to the new client; any earlier client was stopped
                    ' above.
                    monitorDevice(True)
                Else
                    m_NeedsReconnect = True
                    m_SystemErrorComm09 = True
                    LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications", 9, "Invalid Url", False, False, "", New StackFrame(0, True))
                End If
            Else
                monitorDevice(False)
            End If
            ' Comm02 is cleared after any pass that did not throw, including the invalid-URL
            ' branch.
            If m_SystemErrorComm02 Then
                m_SystemErrorComm02 = False
                LogSystemError(0, False, "MTConnect", m_Name, "Communications - 002", 2, "Connect: OK", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Connect: OK", False, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Connect: OK", False, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
        Catch ex As Exception
            ' A throw raises Comm02 and its alarm once. After that the tags are marked bad and a
            ' reconnect is requested, so the timer retries through the state machine.
            If m_SystemErrorComm02 = False Then
                m_SystemErrorComm02 = True
                LogSystemErrorWithStack(0, True, "MTConnect", m_Name, "Communications - 002", 2, "Connect: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                If IncludeOPCErrorsInAlarms Then
                    Dim AlarmToProcess As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Connect: Exception: " & ex.Message, True, 0.0, Date.UtcNow, 0, False, True)
                    Else
                        AlarmToProcess = New ClassAlarmToProcess(m_Name & "_Communications-002", "OPC", "Communications", 0, m_Name & " Connect: Exception: " & ex.Message, True, 0.0, Date.Now, 0, False, True)
                    End If
                    SyncLock AlarmsToProcessQueue
                        AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                    End SyncLock
                End If
            End If
            If m_LogTransactionsMTConnect Then LogTransaction("*** Driver Interface: " & m_Name & " Connect: Exception: " & ex.Message)
            SetAllAsBadQuality()
            m_NeedsReconnect = True
        End Try

    End Sub

#End Region


End Class
End Namespace
