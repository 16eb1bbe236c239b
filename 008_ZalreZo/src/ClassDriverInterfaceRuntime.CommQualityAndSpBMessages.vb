' Partial class members that track communication quality, pass forced-failover settings to each
' driver's channel, and build Sparkplug B death and rebirth messages. ApplyForceFailover turns the
' two force flags into a state code, logs changes and flags a reconnect for some drivers, then
' pushes the flags to whichever channel object the driver type uses. The quality routines share
' the m_Quality_* counters and timers. UpdateReadQuality closes a good or bad interval on each
' transition, and UpdateQualityTime publishes running totals between transitions; all tag output
' is queued through OASWriteTagValues. The Sparkplug routines queue rebirth topics under locks and
' emit death messages whose per-node sequence numbers continue in m_SpBNodeSeq.
Option Explicit On
Option Strict On
Option Compare Binary
Imports System.Collections.Concurrent

Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Google.Protobuf
Imports OAS_ControlLogixDriver
Imports BrateRa
Imports OPC
Imports OPC.UA
Imports OPC.UA.Configuration
Imports ZalreZo.ModuleCommon
Imports ToolboxVB

Partial Public Class ClassDriverInterfaceRuntime

    ' Passes the forced failover / forced primary state on to the channel of this driver.
    ' State: 0 = none, 1 = forced failover, 2 = forced primary.
    Private Sub ApplyForceFailover()
        ' Any exception is logged with the driver name and swallowed, so one bad channel does not
        ' stop the caller.
        Try
            Dim bForceFailoverActive As Boolean = ForceFailoverActive
            Dim bForcePrimaryActive As Boolean = ForcePrimaryActive
            ' Failover takes precedence over primary. If both flags are set the code is 1, so only
            ' the failover state is logged and compared.
            Dim currentState As Integer = If(bForceFailoverActive, 1,
                                          If(bForcePrimaryActive, 2, 0))

            ' Logging and reconnect flagging happen only when the code changes. The channel flags
            ' below are pushed on every call whether or not it changed.
            If currentState <> m_ForceFailoverLastApplied Then
                ' A stored value of -1 means no state has been applied yet. The first evaluation
                ' after start therefore counts as having no previous state.
                Dim g_bPreviousState As Boolean = (m_ForceFailoverLastApplied <> -1)
                m_ForceFailoverLastApplied = currentState
                ' On the first evaluation a change is logged only if a force is active. After
                ' that, every change is logged, including a return to 0.
                If g_bPreviousState OrElse currentState <> 0 Then
                    ForcedFailoverLog.LogForcedFailoverChanged(m_Driver.ToString, m_Name, currentState)
                End If
                ' On the first evaluation, forcing only primary does not flag a reconnect; forcing
                ' failover does. Later changes always flag it for ABLogix and CANBus.
                If g_bPreviousState OrElse bForceFailoverActive Then
                    If m_Driver = DriverTypes.ABLogix OrElse m_Driver = DriverTypes.CANBus Then
                        m_OneOfTheConnectionPropertiesHasChanged = True
                    End If
                End If
            End If

            ' A channel field that is Nothing is skipped silently, so a force set before the
            ' channel exists reaches it on a later call.
            Select Case m_Driver
                ' These three driver types share the same channel field.
                Case DriverTypes.ABLogix,
                     DriverTypes.ABClassic,
                     DriverTypes.Siemens
                    If m_AutomatedSolutionsChannel IsNot Nothing Then
                        m_AutomatedSolutionsChannel.ForceFailover = bForceFailoverActive
                        m_AutomatedSolutionsChannel.ForcePrimary = bForcePrimaryActive
                    End If
                Case DriverTypes.ABSmart
                    If m_ABSmartChannel IsNot Nothing Then
                        m_ABSmartChannel.ForceFailover = bForceFailoverActive
                        m_ABSmartChannel.ForcePrimary = bForcePrimaryActive
                    End If
                Case DriverTypes.SNMP
                    If m_SNMPChannel IsNot Nothing Then
                        m_SNMPChannel.ForceFailover = bForceFailoverActive
                        m_SNMPChannel.ForcePrimary = bForcePrimaryActive
                    End If

                Case DriverTypes.MTConnect
                    If m_MTConnectDriver IsNot Nothing Then
                        m_MTConnectDriver.ForceFailover = bForceFailoverActive
                        m_MTConnectDriver.ForcePrimary = bForcePrimaryActive
                    End If

                Case DriverTypes.AzureIoT
                    If m_AzureIoT_45 IsNot Nothing Then
                        m_AzureIoT_45.ForceFailover = bForceFailoverActive
                        m_AzureIoT_45.ForcePrimary = bForcePrimaryActive
                    End If

                ' Plain MQTT and Sparkplug B share one channel.
                Case DriverTypes.MQTT,
                     DriverTypes.SparkplugB
                    If m_MQTTChannel IsNot Nothing Then
                        m_MQTTChannel.ForceFailover = bForceFailoverActive
                        m_MQTTChannel.ForcePrimary = bForcePrimaryActive
                    End If

                ' These three drivers take the flags through a call keyed by the driver name
                ' instead of a per-instance channel field.
                Case DriverTypes.OPCUA
                    OPCUAMaster.SetForceFailover(m_Name, bForceFailoverActive, bForcePrimaryActive)

                Case DriverTypes.Kafka
                    Kafka_45.SetForceFailover(m_Name, bForceFailoverActive, bForcePrimaryActive)

                Case DriverTypes.AWSIoTGateway
                    AWSIoTGateway_45.SetForceFailover(m_Name, bForceFailoverActive, bForcePrimaryActive)

            End Select

        Catch ex As Exception
            OASLogs.LogError(ex, "ClassDriverInterfaceRuntime: ApplyForceFailover: " & m_Name)
        End Try
    End Sub


    ' Mirrors the Kafka channel's connected / buffering state into the configured comm status tags.
    Private Sub UpdateCommStatusForKafka()

        ' Only Kafka drivers take part. Every other driver leaves the Kafka markers untouched.
        If m_Driver <> DriverTypes.Kafka Then Exit Sub

        ' The markers are -1 (unknown), 0 or 1. Setting them to -1 while disabled makes every
        ' enabled tag be written again on the first call after re-enabling.
        If Not m_EnableToUse Then
            ' reset last-written markers so that next enable forces a fresh write
            m_KafkaCommBadLastWritten = -1
            m_KafkaCommGoodLastWritten = -1
            m_KafkaCommBufferingLastWritten = -1
            Exit Sub
        End If

        ' An output counts only when its option is on and a tag name is set. A disabled output has
        ' its marker reset, so re-enabling it forces a write.
        Dim bBadEnabled As Boolean = (m_Comm_Bad AndAlso m_Comm_BadTag <> "")
        Dim bGoodEnabled As Boolean = (m_Comm_Good AndAlso m_Comm_GoodTag <> "")
        Dim bBufferingEnabled As Boolean = (m_Comm_Buffering AndAlso m_Comm_BufferingTag <> "")
        If Not bBadEnabled Then m_KafkaCommBadLastWritten = -1
        If Not bGoodEnabled Then m_KafkaCommGoodLastWritten = -1
        If Not bBufferingEnabled Then m_KafkaCommBufferingLastWritten = -1

        ' When no status output is configured, the Kafka status query is skipped.
        If bBadEnabled OrElse bGoodEnabled OrElse bBufferingEnabled Then
            Dim bConnected As Boolean = False
            Dim bBuffering As Boolean = False
            ' When GetCommStatus returns False, nothing is written and the markers keep their old
            ' values, so the tags hold their last states.
            If Kafka_45.GetCommStatus(m_Name, bConnected, bBuffering) Then
                ' The bad tag receives the inverse of the connected flag.
                If bBadEnabled Then WriteKafkaCommStatusTag(m_Comm_BadTag, Not bConnected, m_KafkaCommBadLastTag, m_KafkaCommBadLastWritten)
                If bGoodEnabled Then WriteKafkaCommStatusTag(m_Comm_GoodTag, bConnected, m_KafkaCommGoodLastTag, m_KafkaCommGoodLastWritten)
                If bBufferingEnabled Then WriteKafkaCommStatusTag(m_Comm_BufferingTag, bBuffering, m_KafkaCommBufferingLastTag, m_KafkaCommBufferingLastWritten)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Writes a status tag only on change. It compares the new state as 0 or 1 with LastWritten and
    ''' compares the tag name with LastTag. For example, with LastWritten 1, a True state and the
    ''' same tag, nothing is queued; if the tag is renamed, the value is written again even though
    ''' it is unchanged.
    ''' </summary>
    Private Sub WriteKafkaCommStatusTag(TagName As String, NewState As Boolean, ByRef LastTag As String, ByRef LastWritten As Integer)
        Dim newVal As Integer = If(NewState, 1, 0)
        If newVal <> LastWritten OrElse Not String.Equals(TagName, LastTag, StringComparison.Ordinal) Then
            ' The tag receives a Boolean, while the marker keeps its integer form so that -1 can
            ' mean unknown.
            OASWriteTagValues.AddWriteValue(TagName, NewState)
            LastTag = TagName
            LastWritten = newVal
        End If
    End Sub


    ''' <summary>
    ''' Called with each read result. The good and bad status tags are queued on every call, not
    ''' only on change. GoodCount and BadCount count transitions, plus the initial state, while
    ''' GoodReadCount and BadReadCount count every read.
    ''' </summary>
    Private Sub UpdateReadQuality(NewQuality As Boolean)

        If (m_Comm_Bad AndAlso m_Comm_BadTag <> "") Then OASWriteTagValues.AddWriteValue(m_Comm_BadTag, Not NewQuality)
        If (m_Comm_Good AndAlso m_Comm_GoodTag <> "") Then OASWriteTagValues.AddWriteValue(m_Comm_GoodTag, NewQuality)

        ' After the first call, time and transition counts change only when quality flips.
        If m_Quality_SetOnce Then

            If m_Quality_Prev <> NewQuality Then

                Dim utcTime As DateTime = OASTime.UTCTime
                ' The elapsed span is the time spent in the previous quality since the last
                ' transition.
                Dim tsLast As TimeSpan = utcTime.Subtract(m_Quality_LastTime)
                m_Quality_LastTime = utcTime

                ' Going good closes a bad interval, so the elapsed seconds go into BadTime. For
                ' example, 2.5 s is 25,000,000 ticks, and dividing by 10,000,000 adds 2.5.
                If NewQuality = True Then
                    m_Quality_GoodCount += 1
                    m_Quality_BadTime += (tsLast.Ticks / 10000000)
                    If m_Comm_GoodCount AndAlso m_Comm_GoodCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_GoodCountTag, m_Quality_GoodCount)
                    If m_Comm_BadTime AndAlso m_Comm_BadTimeTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_BadTimeTag, m_Quality_BadTime)
                Else
                    m_Quality_BadCount += 1
                    m_Quality_GoodTime += (tsLast.Ticks / 10000000)
                    If m_Comm_BadCount AndAlso m_Comm_BadCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_BadCountTag, m_Quality_BadCount)
                    If m_Comm_GoodTime AndAlso m_Comm_GoodTimeTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_GoodTimeTag, m_Quality_GoodTime)
                End If

            End If

        Else

            ' The first result starts the clock and counts the initial state as one transition. No
            ' time is accumulated yet because there is no prior interval.
            m_Quality_LastTime = OASTime.UTCTime

            If NewQuality = True Then
                m_Quality_GoodCount += 1
                If m_Comm_GoodCount AndAlso m_Comm_GoodCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_GoodCountTag, m_Quality_GoodCount)
            Else
                m_Quality_BadCount += 1
                If m_Comm_BadCount AndAlso m_Comm_BadCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_BadCountTag, m_Quality_BadCount)
            End If

            m_Quality_SetOnce = True

        End If

        ' Per-read counters increase on every call, whether or not quality changed.
        If NewQuality = True Then
            m_Quality_GoodReadCount += 1
            If m_Comm_GoodReadCount AndAlso m_Comm_GoodReadCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_GoodReadCountTag, m_Quality_GoodReadCount)
        Else
            m_Quality_BadReadCount += 1
            If m_Comm_BadReadCount AndAlso m_Comm_BadReadCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_BadReadCountTag, m_Quality_BadReadCount)
        End If

        ' The stored previous quality drives the next transition test and tells UpdateQualityTime
        ' which total is open.
        m_Quality_Prev = NewQuality
    End Sub

    ''' <summary>
    ''' Called with a time argument, but it reads OASTime.UTCTime itself. While disabled, unless
    ''' good quality is kept when disabled, the open interval is closed once and the clock keeps
    ''' being reset, so disabled time adds to neither total.
    ''' </summary>
    Friend Sub UpdateQualityTime(newUTCTime As DateTime)

        If Not m_EnableToUse And Not m_GoodQualityWhenDisabled Then
            ' When just disabled, add the time elapsed up to now to the current quality state
            If m_PrevEnableToUseForCommTime AndAlso m_Quality_SetOnce Then
                Dim utcTime As DateTime = OASTime.UTCTime
                Dim tsLast As TimeSpan = utcTime.Subtract(m_Quality_LastTime)
                If m_Quality_Prev Then m_Quality_GoodTime += (tsLast.Ticks / 10000000) Else m_Quality_BadTime += (tsLast.Ticks / 10000000)
            End If
            m_PrevEnableToUseForCommTime = m_EnableToUse
            ' Resetting the start time on each disabled call makes the next measured interval
            ' begin no earlier than the last disabled call.
            m_Quality_LastTime = OASTime.UTCTime
            Exit Sub
        End If
        m_PrevEnableToUseForCommTime = m_EnableToUse

        ' Requires time tracking to be enabled and at least one read result, since m_Quality_Prev
        ' is meaningless before that.
        If Not m_QualityTrackTime OrElse Not m_Quality_SetOnce Then Exit Sub

        Dim utcTimeForSplit As DateTime = OASTime.UTCTime

        Dim tsDiff As TimeSpan = utcTimeForSplit.Subtract(m_Quality_LastTime)

        ' Elapsed seconds since the last transition. Under one second nothing is written, which
        ' limits tag writes.
        Dim delSeconds As Double = (tsDiff.Ticks / 10000000)
        If delSeconds < 1 Then Exit Sub

        ' Publishes stored total plus the open interval without saving it; the stored totals
        ' change only on transitions or on disabling. For example, GoodTime 100 with 3.2 s in the
        ' current good state writes 103.2.
        If m_Quality_Prev Then
            If m_Comm_GoodTime AndAlso m_Comm_GoodTimeTag <> "" Then
                OASWriteTagValues.AddWriteValue(m_Comm_GoodTimeTag, m_Quality_GoodTime + delSeconds)
            End If
        Else
            If m_Comm_BadTime AndAlso m_Comm_BadTimeTag <> "" Then
                OASWriteTagValues.AddWriteValue(m_Comm_BadTimeTag, m_Quality_BadTime + delSeconds)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Counts each write result into the good or bad write counter. No time is tracked for writes.
    ''' </summary>
    Private Sub UpdateWriteQuality(NewQuality As Boolean)

        If NewQuality = True Then
            m_Quality_GoodWriteCount += 1
            If m_Comm_GoodWriteCount AndAlso m_Comm_GoodWriteCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_GoodWriteCountTag, m_Quality_GoodWriteCount)
        Else
            m_Quality_BadWriteCount += 1
            If m_Comm_BadWriteCount AndAlso m_Comm_BadWriteCountTag <> "" Then OASWriteTagValues.AddWriteValue(m_Comm_BadWriteCountTag, m_Quality_BadWriteCount)
        End If

    End Sub


    ''' <summary>
    ''' Maps the enum to its numeric baud rate. An enum value not listed falls through, and the
    ''' function returns Integer's default of 0.
    ''' </summary>
    Private Function ReturnBaudRateAsInteger(localBaudRate As BaudRateTypes) As Integer
        Select Case localBaudRate
            Case BaudRateTypes.BaudRate_110 : Return 110
            Case BaudRateTypes.BaudRate_300 : Return 300
            Case BaudRateTypes.BaudRate_600 : Return 600
            Case BaudRateTypes.BaudRate_1200 : Return 1200
            Case BaudRateTypes.BaudRate_2400 : Return 2400
            Case BaudRateTypes.BaudRate_4800 : Return 4800
            Case BaudRateTypes.BaudRate_9600 : Return 9600
            Case BaudRateTypes.BaudRate_14400 : Return 14400
            Case BaudRateTypes.BaudRate_19200 : Return 19200
            Case BaudRateTypes.BaudRate_28800 : Return 28800
            Case BaudRateTypes.BaudRate_38400 : Return 38400
            Case BaudRateTypes.BaudRate_56000 : Return 56000
            Case BaudRateTypes.BaudRate_57600 : Return 57600
            Case BaudRateTypes.BaudRate_115200 : Return 115200
            Case BaudRateTypes.BaudRate_128000 : Return 128000
            Case BaudRateTypes.BaudRate_153600 : Return 153600
            Case BaudRateTypes.BaudRate_230400 : Return 230400
            Case BaudRateTypes.BaudRate_256000 : Return 256000
            Case BaudRateTypes.BaudRate_460800 : Return 460800
            Case BaudRateTypes.BaudRate_921600 : Return 921600
        End Select
    End Function

    ''' <summary>
    ''' Only 7 and 8 are mapped; any other value returns 0.
    ''' </summary>
    Private Function ReturnDataBitsAsInteger(localDataBits As DataBitsTypes) As Integer
        Select Case localDataBits
            Case DataBitsTypes.DataBits_7 : Return 7
            Case DataBitsTypes.DataBits_8 : Return 8
        End Select
    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits followed by a space, so the result has a trailing
    ''' space. For example, {&amp;H0A, &amp;HFF} gives "0A FF ", and an empty array gives "".
    ''' </summary>
    Public Function ByteArrayToHexString(Bytes() As Byte) As String
        Dim Result As New System.Text.StringBuilder(Bytes.Length * 2)
        Dim HexAlphabet As String = "0123456789ABCDEF"

        For Each B As Byte In Bytes
            ' The shift selects the high nibble and the mask selects the low nibble; each indexes
            ' the 16-character alphabet.
            Result.Append(HexAlphabet(CInt(B >> 4)))
            Result.Append(HexAlphabet(CInt(B And &HF)))
            Result.Append(" ")
        Next

        Return Result.ToString()

    End Function


    ''' <summary>
    ''' Passes each incoming value to the update delegate registered for its TagId, as a two-element
    ''' array of driver name and value, plus timestamp and quality. Unknown ids are ignored.
    ''' </summary>
    Public Sub UDIAsyncCallback(TagData() As ClassTagValue)
        Dim oTagData As ClassTagValue
        For Each oTagData In TagData
            Dim oNewValue As Object = oTagData.Value
            If m_TagConfigAll.ContainsKey(oTagData.TagId) Then
                Dim OneValue(1) As Object
                OneValue(0) = m_Name
                OneValue(1) = oNewValue
                Dim oClassDriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate = CType(m_TagConfigAll(oTagData.TagId), ClassDriverInterfaceTagAndDelegate)
                Try
                    ' Exceptions from a delegate are swallowed so the remaining tags in the batch
                    ' are still delivered.
                    oClassDriverInterfaceTagAndDelegate.DelegateForValueUpdate.Invoke(OneValue, oTagData.TimeStamp, oTagData.Quality, False)
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Chooses the primary or failover host and resolves it through DNS. It returns True only when
    ''' resolution yields at least one IPv4 address. A resolution failure or an IPv6-only result
    ''' returns False; no connection is attempted.
    ''' </summary>
    Private Function CheckSocket(UseFailOverSettings As Boolean) As Boolean
        Dim GoodResultForServerLevel As Boolean = False
        Dim GoodResultForSocketLevel As Boolean = False

        Dim CheckIPAddress As String
        Dim CheckTCPPortNumber As Integer

        If UseFailOverSettings Then
            CheckIPAddress = m_Failover_IPAddress
            CheckTCPPortNumber = m_Failover_TCPPortNumber
        Else
            CheckIPAddress = m_IPAddress
            CheckTCPPortNumber = m_TCPPortNumber
        End If

        Try

            Dim IPList As System.Net.IPAddress()

            Dim IPAddr As System.Net.IPAddress

            IPList = System.Net.Dns.GetHostAddresses(CheckIPAddress)

            For Each IPAddr In IPList

                If IPAddr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                    GoodResultForSocketLevel = True
                    Exit For
                End If

            Next ' IPAddr
        Catch
        End Try

        If GoodResultForSocketLevel Then
            Return True
        End If
        Return GoodResultForServerLevel

    End Function

    ''' <summary>
    ''' Floors a timestamp to the start of the interval given by the update rate in milliseconds.
    ''' For example, 5000 ms turns 10:07:23.4 into 10:07:20, because 23 Mod 5 is 3 and the fraction
    ''' is dropped. Any exception returns the input unchanged.
    ''' </summary>
    Private Function GetBaseDate(TimeStamp As Date, UpdateRate As Double) As Date
        Try
            ' CInt rounds to even, so the step can differ from the raw ratio. For example, 2500 ms
            ' gives 2 seconds and 90000 ms gives 2 minutes.
            Dim Interval As Integer = CInt(UpdateRate / 1000)
            Dim Intervals As Integer = CInt(UpdateRate / 60000)
            Dim Hours As Integer = CInt(UpdateRate / 3600000)
            ' A rate of one second or less only removes the fractional second.
            If UpdateRate <= 1000.0 Then
                ' The remainder is below TicksPerSecond, so it fits in an Integer.
                Dim TicksInFractionalSecond As TimeSpan = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                Return TimeStamp.Subtract(TicksInFractionalSecond)
            ElseIf UpdateRate <= 60000.0 Then
                Dim BaseDate As DateTime = TimeStamp
                Dim SecondsMinusLastIntervals As TimeSpan = TimeSpan.FromSeconds(TimeStamp.Second Mod Interval)
                BaseDate = BaseDate.Subtract(SecondsMinusLastIntervals)
                Dim TicksInFractionalSecond As TimeSpan = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseDate = BaseDate.Subtract(TicksInFractionalSecond)
                Return BaseDate
            ElseIf UpdateRate <= 3600000.0 Then
                Dim BaseDate As DateTime = TimeStamp
                Dim MinutesMinusLastIntervals As TimeSpan = TimeSpan.FromMinutes(TimeStamp.Minute Mod Intervals)
                BaseDate = BaseDate.Subtract(MinutesMinusLastIntervals)
                Dim Seconds As TimeSpan = TimeSpan.FromSeconds(TimeStamp.Second)
                BaseDate = BaseDate.Subtract(Seconds)
                Dim TicksInFractionalSecond As TimeSpan = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseDate = BaseDate.Subtract(TicksInFractionalSecond)
                Return BaseDate
            Else
                Dim BaseDate As DateTime = TimeStamp
                Dim HoursMinusLastIntervals As TimeSpan = TimeSpan.FromHours(TimeStamp.Hour Mod Hours)
                BaseDate = BaseDate.Subtract(HoursMinusLastIntervals)
                Dim Minutes As TimeSpan = TimeSpan.FromMinutes(TimeStamp.Minute)
                BaseDate = BaseDate.Subtract(Minutes)
                Dim Seconds As TimeSpan = TimeSpan.FromSeconds(TimeStamp.Second)
                BaseDate = BaseDate.Subtract(Seconds)
                Dim TicksInFractionalSecond As TimeSpan = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseDate = BaseDate.Subtract(TicksInFractionalSecond)
                Return BaseDate
            End If
        Catch ex As Exception
            Return TimeStamp
        End Try
    End Function

    ''' <summary>
    ''' Gives a value only for Sparkplug B with a channel in place; otherwise it returns an empty
    ''' string.
    ''' </summary>
    Friend Function MQTTHostAndClientID() As String
        If m_Driver = DriverTypes.SparkplugB AndAlso m_MQTTChannel IsNot Nothing Then
            Return m_MQTTChannel.HostAndClientID()
        Else
            Return ""
        End If
    End Function
    ''' <summary>
    ''' The MQTT channel is created on the first write if needed. Other driver types ignore the
    ''' call.
    ''' </summary>
    Friend Sub MQTT_WriteValue(ByVal DriverSpecificInfo() As Object)
        If m_Driver = DriverTypes.MQTT Or m_Driver = DriverTypes.SparkplugB Then
            If m_MQTTChannel Is Nothing Then m_MQTTChannel = New ClassMQTTChannel_45(m_Name, Me)
            m_MQTTChannel.WriteValue(DriverSpecificInfo)
        End If
    End Sub

    ''' <summary>
    ''' Marks that a node rebirth is needed and clears m_SpBDATASendOK before queuing the topics.
    ''' The list is guarded by locking the list itself, so code that reads or drains it must lock
    ''' the same object.
    ''' </summary>
    Friend Sub ResendNodeBirth(NewBirthTopic As String, NewNBirthTopic As String, NewDeathTopic As String)
        m_SpBNodeRebirthNeeded = True
        m_SpBDATASendOK = False
        SyncLock m_SpBRebirthNodes
            m_SpBRebirthNodes.Add(New SpBBirthAndDeathTopics(NewBirthTopic, NewNBirthTopic, NewDeathTopic))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Device rebirths only queue their topics; unlike node rebirths, no flags change.
    ''' </summary>
    Friend Sub ResendDeviceBirth(NewBirthTopic As String, NewNBirthTopic As String, NewDeathTopic As String)
        SyncLock m_SpBRebirthDevices
            m_SpBRebirthDevices.Add(New SpBBirthAndDeathTopics(NewBirthTopic, NewNBirthTopic, NewDeathTopic))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Forgets which node births were sent, then sends node deaths only, without setting shutdown.
    ''' </summary>
    Friend Sub SendSpBTakeOffline()
        m_SpBNodeBirthsSent.Clear()
        SendSpBDeathMessages(True, False)
    End Sub

    ''' <summary>
    ''' Acts only for Sparkplug B. For each node it can emit device deaths and then the node death,
    ''' but only for topics still in m_SpBBirthActive, meaning a birth was sent. Each message takes
    ''' the node's next sequence number, wrapping after 255 and saved back. For example, a stored
    ''' 254 gives a device death 255 and the node death 0.
    ''' </summary>
    Private Sub SendSpBDeathMessages(NodeOnly As Boolean, setShutdown As Boolean)
        If m_Driver = DriverTypes.SparkplugB Then
            Dim DeathMessages As New List(Of Object)
            Dim dtNow As DateTime = DateTime.UtcNow   ' Important to work with UTC dates
            Dim tsFromRef As TimeSpan = dtNow.Subtract(OASTime.dt1970)
            ' Milliseconds since the Unix epoch, computed from UTC so the value does not shift
            ' with the local time zone.
            Dim iUTCTimeStamp As ULong = CULng(tsFromRef.TotalMilliseconds)
            For Each SpbNodeDeathTopic In m_SpBDeathTopics_To_Publish
                Dim NodeBaseTopicKey As String = SpbNodeDeathTopic.Key
                Dim NodeDeath As SpBNodeDeathTopicToPublish = CType(SpbNodeDeathTopic.Value, SpBNodeDeathTopicToPublish)
                Dim iSeq As ULong = 0
                ' Firstly the device deaths (if any)
                If Not NodeOnly Then
                    For Each DeviceDeathTopic In NodeDeath.DeviceDeathList.Keys
                        If m_SpBBirthActive.ContainsKey(DeviceDeathTopic) Then ' If present then a device birth was sent
                            ' Removing the birth entry keeps a later call from sending the same
                            ' death twice.
                            m_SpBBirthActive.Remove(DeviceDeathTopic)
                            Dim payload = New Com.Cirruslink.Sparkplug.Protobuf.Payload()
                            payload.Timestamp = iUTCTimeStamp     ' set time stamp (optional)
                            iSeq = 0
                            If m_SpBNodeSeq.ContainsKey(NodeBaseTopicKey) Then
                                iSeq = CULng(m_SpBNodeSeq.Item(NodeBaseTopicKey))
                            End If
                            iSeq += 1UL
                            If iSeq > 255 Then iSeq = 0UL
                            payload.Seq = iSeq                           ' set sequence ID (required)
                            If m_SpBNodeSeq.ContainsKey(NodeBaseTopicKey) Then
                                m_SpBNodeSeq.Item(NodeBaseTopicKey) = iSeq
                            Else
                                m_SpBNodeSeq.Add(NodeBaseTopicKey, iSeq)
                            End If
                            Dim message = New MQTTnet.MqttApplicationMessage()
                            message.Topic = DeviceDeathTopic
                            ' Device deaths use QoS 0, while the node death below uses QoS 1.
                            message.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtMostOnce
                            message.PayloadSegment = payload.ToByteArray()                  ' set payload to protobuf
                            DeathMessages.Add(message)
                        End If
                    Next
                End If
                ' Then the node death
                If m_SpBBirthActive.ContainsKey(NodeDeath.NodeDeathTopic) Then ' If present then a birth was sent
                    m_SpBBirthActive.Remove(NodeDeath.NodeDeathTopic)
                    Dim payload = New Com.Cirruslink.Sparkplug.Protobuf.Payload()
                    ' The node death carries the channel's connect time, not the current time used
                    ' for device deaths.
                    payload.Timestamp = m_MQTTChannel.m_SpBConnectTime       ' set time stamp (optional)
                    iSeq = 0
                    If m_SpBNodeSeq.ContainsKey(NodeBaseTopicKey) Then
                        iSeq = CULng(m_SpBNodeSeq.Item(NodeBaseTopicKey))
                    End If
                    iSeq += 1UL
                    If iSeq > 255 Then iSeq = 0UL
                    payload.Seq = iSeq                           ' set sequence ID (required)
                    If m_SpBNodeSeq.ContainsKey(NodeBaseTopicKey) Then
                        m_SpBNodeSeq.Item(NodeBaseTopicKey) = iSeq
                    Else
                        m_SpBNodeSeq.Add(NodeBaseTopicKey, iSeq)
                    End If
                    Dim message = New MQTTnet.MqttApplicationMessage()
                    message.Topic = NodeDeath.NodeDeathTopic
                    message.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtLeastOnce
                    message.PayloadSegment = payload.ToByteArray()                  ' set payload to protobuf
                    DeathMessages.Add(message)
                End If
            Next

            ' Every remaining birth record is cleared, including any whose topics were not in the
            ' death list.
            m_SpBBirthActive.Clear()

            ' Assemble the death objects
            Dim DeathObjects As New List(Of Object)
            ' The list is flat: each message takes nine slots, the "SpB" marker, driver name,
            ' message and six Nothing entries. Its length is therefore always a multiple of nine.
            If DeathMessages.Count > 0 Then
                For Each NDeath As MQTTnet.MqttApplicationMessage In DeathMessages
                    DeathObjects.Add("SpB") : DeathObjects.Add(m_Name) : DeathObjects.Add(NDeath)
                    DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing)
                    DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing)
                Next
            End If

            If Not NodeOnly Then
                ' A full shutdown, not node-only, also publishes a retained offline STATE message
                ' when this driver acts as host application or as a self-hosted edge node.
                If m_SpBMode = ClassOASProperties.SpBModes.Host_x_App Or (m_SpBMode = ClassOASProperties.SpBModes.Edge_x_Node AndAlso m_SpBSCADAHostMode = ClassOASProperties.SpBSCADAHostModes.Self_x_Hosted) Then
                    Dim MessageSCADAState = New MQTTnet.MqttApplicationMessage()
                    Select Case m_SpBVersion
                        ' Version 2.2 uses the bare STATE topic, and version 3.0 prefixes it with
                        ' spBv1.0.
                        Case ClassOASProperties.SpBVersions.V2_2 : MessageSCADAState.Topic = "STATE/" + m_SpBSCADAHostID
                        Case ClassOASProperties.SpBVersions.V3_0 : MessageSCADAState.Topic = "spBv1.0/STATE/" + m_SpBSCADAHostID
                    End Select
                    MessageSCADAState.QualityOfServiceLevel = MQTTnet.Protocol.MqttQualityOfServiceLevel.AtLeastOnce
                    MessageSCADAState.Retain = True
                    Select Case m_SpBVersion
                        Case ClassOASProperties.SpBVersions.V2_2
                            ' Version 2.2 sends the plain text OFFLINE. Version 3.0 sends JSON
                            ' with online set to false and the same millisecond timestamp.
                            MessageSCADAState.PayloadSegment = System.Text.Encoding.UTF8.GetBytes("OFFLINE")
                        Case ClassOASProperties.SpBVersions.V3_0
                            Dim oJsonStateObject As New Newtonsoft.Json.Linq.JObject()
                            Dim oJsonOnline As New Newtonsoft.Json.Linq.JProperty("online", False)
                            oJsonStateObject.Add(oJsonOnline)
                            Dim oJsonTimestamp As New Newtonsoft.Json.Linq.JProperty("timestamp", iUTCTimeStamp)
                            oJsonStateObject.Add(oJsonTimestamp)
                            MessageSCADAState.PayloadSegment = System.Text.Encoding.UTF8.GetBytes(oJsonStateObject.ToString)
                    End Select

                    ' Add into DeathObjects
                    DeathObjects.Add("SpB") : DeathObjects.Add(m_Name) : DeathObjects.Add(MessageSCADAState)
                    DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing)
                    DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing) : DeathObjects.Add(Nothing)
                End If
            End If

            ' Send now
            If DeathObjects.Count > 0 AndAlso m_MQTTChannel IsNot Nothing Then
                ' Sends only when at least one message was built and a channel exists. The
                ' shutdown flag is passed through to the channel.
                m_MQTTChannel.SendSpBDeathMessages(DeathObjects, setShutdown)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Forwards the write to the channel if it exists; otherwise the write is dropped.
    ''' </summary>
    Private Sub WriteAutomatedSolutionsValue(ByVal DriverSpecificInfo() As Object)
        If m_AutomatedSolutionsChannel IsNot Nothing Then
            m_AutomatedSolutionsChannel.WriteValue(DriverSpecificInfo)
        End If
    End Sub
    Private Sub WriteABSmartValue(ByRef DriverSpecificInfo() As Object)
        If m_ABSmartChannel IsNot Nothing Then
            m_ABSmartChannel.WriteValue(DriverSpecificInfo)
        End If
    End Sub

    ''' <summary>
    ''' Without an SNMP channel the write still finishes. If the flag in slot 14 is set, a result is
    ''' reported using slots 16 and 15 with code 20, and the quality delegate in slot 13 is called
    ''' with False. Any failure in these steps is swallowed.
    ''' </summary>
    Private Sub WriteSNMPValue(ByRef DriverSpecificInfo() As Object)
        If m_SNMPChannel IsNot Nothing Then
            m_SNMPChannel.WriteValue(DriverSpecificInfo)
        Else
            Try
                If CType(DriverSpecificInfo(14), Boolean) Then
                    SetWriteTagsResult(True, CType(DriverSpecificInfo(16), String), CType(DriverSpecificInfo(15), Integer), 20)
                End If
                Dim Quality_Set As DelegateQualityUpdate = CType(DriverSpecificInfo(13), DelegateQualityUpdate)
                Quality_Set.Invoke(False)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Forwards the write only when a database driver instance exists.
    ''' </summary>
    Private Sub WriteDatabaseValue(ByVal DriverSpecificInfo() As Object)
        If m_DatabaseDriver IsNot Nothing Then
            m_DatabaseDriver.WriteValue(DriverSpecificInfo)
        End If
    End Sub

End Class
