' Keeps a trend client attached to one network node and moves that node's chart data into a local
' queue, optionally relayed through the node to a remote SCADA host. A 100 ms timer runs
' ProcessValuesMaster, which in turn detects server versions, checks whether runtime is started,
' honours the history block handshake, unregisters after StopRuntime, re-sends the runtime tag
' list when flagged, and polls chart data into trendDataQueue. Callers use the Friend members:
' SecureSyncRefreshChartData and GetAllHistoryData say what to trend, GetValues drains the queue,
' and StopRuntime ends the cycle. Most server calls choose one of these routes by node and
' version: direct OASTrends calls for an unrelayed localhost node, protobuf OASPacket commands
' through SecureBrilaRel from version 300 when the connection uses protobuf, or object arrays
' through SecureOPCSystems, routed to the remote host or not. Failures set the stored versions to
' 0, and the next tick then re-detects versions or reconnects.
Imports System.Threading
Imports BrilaRel
Imports ProtoBuf

''' <summary>
''' The timer thread and Friend callers share this object's state; the queue and the runtime tag set
''' have their own locks, while the Friend Boolean fields are read and written from both sides
''' without one.
''' </summary>
Friend Class ClassTrendNetworkNode

    ''' <summary>
    ''' Connection to the node. Only GetZalreZoAsync assigns a new connection, and several failure
    ''' paths set it to Nothing so that a later tick builds a fresh one. It is not used when the
    ''' node is an unrelayed localhost.
    ''' </summary>
    Private m_OPCWCF As IOPCWCF
    Private m_NetworkNode As String
    ''' <summary>
    ''' Empty means the node itself serves the data; a name makes requests go through the node to
    ''' that host, as version 2 packets on the protobuf route or as eVer.ver2 routed arrays on the
    ''' object-array routes.
    ''' </summary>
    Private m_RemoteSCADAHostName As String
    ''' <summary>
    ''' Appended after the node and remote host names to form the chart instance name under which
    ''' the server keeps this client's data.
    ''' </summary>
    Private m_InstanceGUID As String = ""
    Private m_UserName As String = "", m_EncrPassword As String = ""

    Private Function theUser() As String
        Return m_UserName
    End Function

    Private Function theEncryptedPassword() As String
        Return m_EncrPassword
    End Function

    ''' <summary>
    ''' Version reported by the connected server itself. Zero means unknown, and then
    ''' GetZalreZoAsync discards the connection and opens a new one on the next tick.
    ''' </summary>
    Private m_BaseOPCSystemsVersion As Integer = 0
    ''' <summary>
    ''' Version of the server that holds the data: the remote SCADA host when one is set, otherwise
    ''' the same as the base version. Every feature gate in this class compares against it, and
    ''' below 1 most methods return at once without calling the server.
    ''' </summary>
    Private m_NodeOPCSystemsVersion As Integer = 0
    ''' <summary>
    ''' True once the data server reports its runtime as started; the refresh step in
    ''' ProcessValuesMaster runs only while this is True.
    ''' </summary>
    Private m_RuntimeStatus As Boolean = False
    ''' <summary>
    ''' Counts polls that brought back no rows; once it passes 10, ProcessValuesMaster calls
    ''' CheckRuntimeStatus, which sets it back to 0 for non-local nodes.
    ''' </summary>
    Private m_NoValuesCount As Integer = 0
    ''' <summary>
    ''' Set by StopRuntime and consumed once by ProcessRemoveZalreZo on the next tick.
    ''' </summary>
    Private m_RemoveService As Boolean = False
    ''' <summary>
    ''' True after a refresh step ran at node version 17 or higher; ProcessRemoveZalreZo only sends
    ''' an unregister call when it is set.
    ''' </summary>
    Private m_PrevRefreshCalled As Boolean = False
    ''' <summary>
    ''' Set whenever a poll returns a non-empty array. When data stops while runtime still reports
    ''' started, GetSyncValues clears it and requests one refresh, so repeated empty results do not
    ''' keep requesting refreshes until data flows again.
    ''' </summary>
    Private m_ObjectValuesReceived As Boolean = False
    Private m_NETRemotingWaitCount As Integer = 200
    ''' <summary>
    ''' Guard against overlapping ticks: a tick that finds it True does nothing at all.
    ''' </summary>
    Private m_InProcessValuesMaster As Boolean = False
    ''' <summary>
    ''' Created disabled with due time and period of -1; Init starts it. Timer callbacks run on
    ''' thread pool threads and a new one can start while an earlier one is still running, which is
    ''' why the guard above exists.
    ''' </summary>
    Private ProcessValuesTimer As New Threading.Timer(AddressOf ProcessValuesMaster, Nothing, -1, -1)
    ''' <summary>
    ''' Set by SecureSyncRefreshChartData and by several failure paths. The next tick with a known
    ''' node version and started runtime clears it, and in runtime sends the tag list again.
    ''' </summary>
    Private m_SecureSyncRefreshChartData As Boolean = False
    ''' <summary>
    ''' Used as a set of tag names and also as the lock object for the three runtime settings on the
    ''' next line, so tags and settings are always read together as one snapshot.
    ''' </summary>
    Private m_colRuntimeTags As New Dictionary(Of String, Object)
    Private m_RuntimeSampleRate As Double, m_RuntimeTimeFrame As Double, m_RuntimeSamplesOnly As Boolean

    ''' <summary>
    ''' Holds ClassTrendData items from polls until GetValues takes all of them at once.
    ''' </summary>
    Private trendDataQueue As New Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Guards the queue swap in GetValues against the enqueue loop in GetSyncValues; without it an
    ''' item added to the old queue after GetValues copied it would be lost.
    ''' </summary>
    Private ReadOnly trendDataQueueLock As New Object

    ''' <summary>
    ''' Request side of the history block handshake, set by RequestGetAllHistoryBlock and consumed
    ''' by the next tick.
    ''' </summary>
    Private m_RequestGetAllHistoryBlock As Boolean = False
    ''' <summary>
    ''' Acknowledge side of the handshake: True while a timer tick is parked in its sleep loop;
    ''' ReleaseGetAllHistoryBlock sets it False so the tick can continue.
    ''' </summary>
    Friend GetAllHistoryBlocked As Boolean = False
    ''' <summary>
    ''' Matching index from the last GetAllHistoryData call; GetSyncValues(True) appends it to the
    ''' chart instance name so history polls read the instance that call set up.
    ''' </summary>
    Private m_HistoryMatchingIndex As Integer = 0

    ''' <summary>
    ''' While True in runtime, each tick polls the history instance as well as the runtime instance.
    ''' </summary>
    Friend WaitingForHistoryMode2 As Boolean = False
    ''' <summary>
    ''' Chooses what a tick polls: only history data when False, runtime data (plus history while
    ''' WaitingForHistoryMode2 is set) when True. Tag list refreshes are also only sent while True.
    ''' </summary>
    Friend InRuntime As Boolean = False

    ''' <summary>
    ''' Takes effect on the next tick, which then stops all further work until
    ''' ReleaseGetAllHistoryBlock is called.
    ''' </summary>
    Friend Sub RequestGetAllHistoryBlock()
        m_RequestGetAllHistoryBlock = True
    End Sub

    Friend Sub ReleaseGetAllHistoryBlock()
        GetAllHistoryBlocked = False
    End Sub

    ''' <summary>
    ''' The unregister call happens on the next tick in ProcessRemoveZalreZo; Removed turns True
    ''' when that step has run.
    ''' </summary>
    Friend Sub StopRuntime()
        m_RemoveService = True
    End Sub

    ''' <summary>
    ''' Set once removal has run; the same tick disposes the timer, so no later ticks do any work.
    ''' </summary>
    Friend Removed As Boolean = False

    ''' <summary>
    ''' Only stores connection details and starts the timer; connecting and version detection happen
    ''' on the first tick, about 100 ms later.
    ''' </summary>
    Public Sub New(NetworkNodeName As String, NewRemoteSCADAHostName As String, NewInstanceGUID As String, UserName As String, EncrPassword As String)
        m_NetworkNode = NetworkNodeName
        m_RemoteSCADAHostName = NewRemoteSCADAHostName
        m_InstanceGUID = NewInstanceGUID
        m_UserName = UserName
        m_EncrPassword = EncrPassword
        Init()
    End Sub

    Private Sub Init()
        ' Due time and period are both 100 ms, so a tick starts every 100 ms; one still running
        ' makes the later ones return without work.
        ProcessValuesTimer.Change(100, 100)
    End Sub

    ''' <summary>
    ''' Takes every queued trend value by copying the queue into an array and putting a new empty
    ''' queue in its place, all inside the lock. With nothing queued it returns an empty array, not
    ''' Nothing. Copying into a ClassTrendData array works because GetSyncValues only ever enqueues
    ''' ClassTrendData items.
    ''' </summary>
    Friend Function GetValues() As ClassTrendData()

        Dim ReturnValues() As ClassTrendData = {}
        SyncLock trendDataQueueLock
            If trendDataQueue.Count > 0 Then
                ReDim ReturnValues(trendDataQueue.Count - 1)
                trendDataQueue.CopyTo(ReturnValues, 0)
                ' Replacing the queue empties it in one step instead of dequeuing item by item.
                trendDataQueue = New Concurrent.ConcurrentQueue(Of Object)
            End If
        End SyncLock

        Return ReturnValues

    End Function

    ''' <summary>
    ''' Asks the node which history tag names belong to a pen's tag path. Returns Nothing when the
    ''' node version is unknown and also after a failure, because the function then ends without a
    ''' Return; a failure also zeroes the versions so the next tick re-detects them.
    ''' </summary>
    Friend Function GetHistoryTagNames_FromTagPath(Pen_TagPath As String, ShortTagNameFromPen As String) As String()

        If m_NodeOPCSystemsVersion < 1 Then

            Return Nothing

        End If

        Try
            Dim HistoryTagArray() As String

            ' Unrelayed localhost: the server runs in this process, so OASTrends is called
            ' directly and no short tag name is passed.
            If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                'give dirct command to this ZalreZo
                HistoryTagArray = OASTrends.GetHistoryTagNames_FromTagPath(Pen_TagPath, "", False)
            ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                'Modernization Calls
                Dim ms As New IO.MemoryStream
                ' The request body is serialized first and then wrapped as DataAsBytes inside an
                ' OASPacket, whose CommandNumber tells the server which action to run; every
                ' protobuf route in this class uses this two-step pattern.
                Dim GetNames As New Ver_User_Pass_String_String
                GetNames.Version = 1

                ' Before 311, credentials travel in the message body. From 311 the body carries
                ' only the computed value, and only when a remote host is set. Credentials are
                ' always passed to SecureBrilaRel as well.
                If m_NodeOPCSystemsVersion < 311 Then
                    GetNames.UserName = theUser()
                    GetNames.EncryptedPassword = theEncryptedPassword()
                Else
                    If m_RemoteSCADAHostName <> "" Then
                        GetNames.UserName = ""
                        GetNames.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword())
                    End If
                End If
                GetNames.StringValue1 = Pen_TagPath
                If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                    GetNames.StringValue2 = ""
                Else
                    GetNames.StringValue2 = ShortTagNameFromPen
                End If
                Serializer.Serialize(ms, GetNames)
                Dim Ar() As Byte = ms.ToArray()

                Dim ms2 As New IO.MemoryStream
                Dim POPC As New OASPacket
                ' Version 2 packets carry LDCMode and LDCHost to target m_RemoteSCADAHostName.
                ' Version 1 targets the connected server. The last SecureBrilaRel argument must
                ' agree with this choice.
                If m_RemoteSCADAHostName <> "" Then
                    POPC.Version = 2
                    POPC.LDCMode = 1
                    POPC.LDCHost = m_RemoteSCADAHostName
                Else
                    POPC.Version = 1
                End If
                ' Command 171 is the tag-name lookup; its reply deserializes to a string array.
                POPC.CommandNumber = 171
                POPC.DataAsBytes = Ar
                Serializer.Serialize(ms2, POPC)
                Dim Ar2() As Byte = ms2.ToArray()
                Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))

                HistoryTagArray = Serializer.Deserialize(Of String())(New IO.MemoryStream(Ar3))

            ElseIf m_RemoteSCADAHostName <> "" Then
                'give SecureSetOPCSystemsObject for WebSocketService
                HistoryTagArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "GetHistoryTagNames_FromTagPath", New Object() {eVer.ver1, Pen_TagPath, ShortTagNameFromPen}})))
            ElseIf m_NetworkNode = "localhost" Then
                HistoryTagArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "GetHistoryTagNames_FromTagPath", New Object() {eVer.ver1, Pen_TagPath, ""}})))
            Else
                'give SecureSetOPCSystemsObject for remote localhost ZalreZo
                HistoryTagArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "GetHistoryTagNames_FromTagPath", New Object() {eVer.ver1, Pen_TagPath, ShortTagNameFromPen}})))
            End If

            Return HistoryTagArray
        Catch ex As Exception
            ' With a remote host the base version is kept, so GetZalreZoAsync takes its node-only
            ' branch and queries just the remote host again; without one, both versions are
            ' re-detected over a new connection.
            If m_RemoteSCADAHostName = "" Then
                m_BaseOPCSystemsVersion = 0
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
        End Try

    End Function

    ''' <summary>
    ''' Asks the node for a sample rate that suits the given history tags over HistoryTimeFrame.
    ''' Returns 0 when the node version is unknown and also after a failure, since the function then
    ''' ends without a Return and a Double defaults to 0.
    ''' </summary>
    Friend Function GetHistorySampleRate(HistoryTags() As String, HistoryTimeFrame As Double) As Double

        If m_NodeOPCSystemsVersion < 1 Then

            Return 0

        End If

        Dim ReturnSampleRate As Double = 0.0
        Try
            If m_NetworkNode = "localhost" AndAlso m_RemoteSCADAHostName = "" Then
                ReturnSampleRate = OASTrends.GetHistorySampleRate(HistoryTags, HistoryTimeFrame)
            ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                'Modernization Calls
                Dim ms As New IO.MemoryStream
                Dim GetNames As New BrilaRel.Get_History_Sample_Rate
                GetNames.Version = 1
                GetNames.HistoryTags = HistoryTags
                GetNames.HistoryTimeFrame = HistoryTimeFrame
                Serializer.Serialize(ms, GetNames)
                Dim Ar() As Byte = ms.ToArray()

                Dim ms2 As New IO.MemoryStream
                Dim POPC As New OASPacket
                If m_RemoteSCADAHostName <> "" Then
                    POPC.Version = 2
                    POPC.LDCMode = 1
                    POPC.LDCHost = m_RemoteSCADAHostName
                Else
                    POPC.Version = 1
                End If
                ' Command 295 returns the sample rate; its reply deserializes directly to a
                ' Double.
                POPC.CommandNumber = 295
                POPC.DataAsBytes = Ar
                Serializer.Serialize(ms2, POPC)
                Dim Ar2() As Byte = ms2.ToArray()
                Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))

                ReturnSampleRate = Serializer.Deserialize(Of Double)(New IO.MemoryStream(Ar3))

            ElseIf m_RemoteSCADAHostName <> "" Then
                'give SecureSetOPCSystemsObject for WebSocketService
                ReturnSampleRate = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "GetHistorySampleRate", New Object() {eVer.ver1, HistoryTags, HistoryTimeFrame}})))(0)
            Else
                'give SecureSetOPCSystemsObject for remote localhost ZalreZo
                ReturnSampleRate = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "GetHistorySampleRate", New Object() {eVer.ver1, HistoryTags, HistoryTimeFrame}})))(0)
            End If

            ' On the two object-array routes the reply is an array and its element 0 is taken as
            ' the rate.
            Return ReturnSampleRate
        Catch ex As Exception
            ' Same version reset as the other failure paths: the base version survives only when a
            ' remote host is set.
            If m_RemoteSCADAHostName = "" Then
                m_BaseOPCSystemsVersion = 0
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
        End Try

    End Function

    ''' <summary>
    ''' Asks the node to prepare history for a chart instance named from node, remote host, instance
    ''' GUID and HistoryMatchingIndex. Nothing comes back here; the prepared values are fetched
    ''' later by GetSyncValues(True), which appends the same stored index. A custom query form and a
    ''' date-range form exist, each gated by node version.
    ''' </summary>
    Friend Sub GetAllHistoryData(CustomHistoryEnable As Boolean _
             , HistoryTags() As String _
             , FullTagPaths() As String _
             , StatProcessing() As Integer _
             , MinSampleRate As Double _
             , XAxis_DateAndTimeAsLocal As Boolean _
             , HistoryStartDateTime As Date _
             , HistoryEndDateTime As Date _
             , HistoryStartDateTime2 As Date _
             , HistoryEndDateTime2 As Date _
             , HistoryTimeFrame As Double _
             , HistoryTimeFrame2 As Double _
             , HistoryMatchingIndex As Integer _
             , HistoryCustomQuery As String _
             , ReturnFullHistory As Boolean _
             , ReturnFullHistorySelected As Boolean _
             , LoadHistoryToSecondAxis As Boolean)

        ' Stored before the version check, so later history polls use this index even when no
        ' request goes out.
        m_HistoryMatchingIndex = HistoryMatchingIndex
        ' Example: node "localhost", no remote host, instance GUID "G" and index 1 give
        ' "localhost.RemoteSCADAHost.G1"; runtime polling and unregistering use the same name
        ' without the index.
        Dim ChartInstanceGUID As String = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUID
        ChartInstanceGUID &= HistoryMatchingIndex.ToString

        If m_NodeOPCSystemsVersion < 1 Then
            Return
        End If

        Try
            ' Below 20 no history request of either kind is sent.
            If m_NodeOPCSystemsVersion >= 20 Then 'FEATURED_CUSTOM_HISTORY_QUERY check after we verify NodeOPCSystemsVersion 1
                If CustomHistoryEnable Then
                    ' Ten-slot array in this order: version, instance name, tags, full paths, stat
                    ' processing, query, minimum sample rate, matching index, full-history flag
                    ' and local-time flag; it is passed whole both to OASTrends and on the
                    ' object-array routes.
                    Dim CustomHistoryData(9) As Object
                    CustomHistoryData(0) = eVer.ver2
                    CustomHistoryData(1) = ChartInstanceGUID
                    CustomHistoryData(2) = HistoryTags
                    CustomHistoryData(3) = FullTagPaths
                    CustomHistoryData(4) = StatProcessing
                    CustomHistoryData(5) = HistoryCustomQuery
                    CustomHistoryData(6) = MinSampleRate
                    CustomHistoryData(7) = HistoryMatchingIndex
                    ' Nodes below 52 get False in place of ReturnFullHistory; the protobuf message
                    ' carries the caller's value because that route needs version 300 anyway.
                    If m_NodeOPCSystemsVersion >= 52 Then
                        CustomHistoryData(8) = ReturnFullHistory
                    Else
                        CustomHistoryData(8) = False
                    End If
                    CustomHistoryData(9) = XAxis_DateAndTimeAsLocal
                    If m_NodeOPCSystemsVersion >= 60 Then 'Started FEATURE_SECURE_SYNC_GETCHARTDATA from server remote side 8/6/10
                        ' The two gates together mean a custom history request goes out only at
                        ' version 128 or higher; from 20 to 127 nothing is sent.
                        If m_NodeOPCSystemsVersion >= 128 Then
                            If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                                ' Direct in-process call; the password argument is the value
                                ' ComputeABAsString derives from the user name and encrypted
                                ' password.
                                OASTrends.HistoryChartDataWithCustomFields(m_UserName, BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), CustomHistoryData, False)
                            ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                                'Modernization Calls
                                Dim ms As New IO.MemoryStream
                                Dim Hist_Data As New BrilaRel.History_Chart_Data_With_Custom_Fields
                                If m_NodeOPCSystemsVersion < 311 Then
                                    Hist_Data.UserName = theUser()
                                    Hist_Data.EncryptedPassword = theEncryptedPassword()
                                Else
                                    If m_RemoteSCADAHostName <> "" Then
                                        Hist_Data.UserName = ""
                                        Hist_Data.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword())
                                    End If
                                End If
                                ' Sent below as command 296; no reply is read.
                                Hist_Data.Version = 2
                                Hist_Data.InstanceGUID = ChartInstanceGUID
                                Hist_Data.HistoryTags = HistoryTags
                                Hist_Data.FullTagPaths = FullTagPaths
                                Hist_Data.StatProcessing = StatProcessing
                                Hist_Data.HistoryCustomQuery = HistoryCustomQuery
                                Hist_Data.MinSampleRate = MinSampleRate
                                Hist_Data.HistoryMatchingIndex = HistoryMatchingIndex
                                Hist_Data.ReturnFullHistory = ReturnFullHistory
                                Hist_Data.XAxis_DateAndTimeAsLocal = XAxis_DateAndTimeAsLocal

                                Serializer.Serialize(ms, Hist_Data)
                                Dim Ar() As Byte = ms.ToArray()

                                Dim ms2 As New IO.MemoryStream
                                Dim POPC As New OASPacket
                                If m_RemoteSCADAHostName <> "" Then
                                    POPC.Version = 2
                                    POPC.LDCMode = 1
                                    POPC.LDCHost = m_RemoteSCADAHostName
                                Else
                                    POPC.Version = 1
                                End If
                                POPC.CommandNumber = 296
                                POPC.DataAsBytes = Ar
                                Serializer.Serialize(ms2, POPC)
                                Dim Ar2() As Byte = ms2.ToArray()
                                m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))

                            ElseIf m_RemoteSCADAHostName <> "" Then
                                'give SecureSetOPCSystemsObject for WebSocketService
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "SecureSetOPCSystemsObject", New Object() {eVer.ver1, theUser(), theEncryptedPassword(), "HistoryChartDataWithCustomFields", CustomHistoryData}}))
                            Else
                                'give SecureSetOPCSystemsObject for remote localhost ZalreZo
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "SecureSetOPCSystemsObject", New Object() {eVer.ver1, theUser(), theEncryptedPassword(), "HistoryChartDataWithCustomFields", CustomHistoryData}}))
                            End If
                        End If
                    End If
                Else 'old default History processing 
                    Dim StartDateOASStr As String
                    Dim EndDateOASStr As String

                    ' A second-axis load uses the second date pair and, further down, the second
                    ' time frame; otherwise the first pair and frame are used.
                    If LoadHistoryToSecondAxis Then
                        If XAxis_DateAndTimeAsLocal Then
                            ' When the x axis shows local time, the dates are converted with
                            ' ToUniversalTime before formatting, so for example 14:30 local at
                            ' UTC+2 is sent as 12:30; otherwise they are formatted as given.
                            Dim StartDateUTC As Date = HistoryStartDateTime2.ToUniversalTime
                            Dim EndDateUTC As Date = HistoryEndDateTime2.ToUniversalTime
                            StartDateOASStr = StartDateUTC.ToString("MM/dd/yyyy HH:mm:ss")
                            EndDateOASStr = EndDateUTC.ToString("MM/dd/yyyy HH:mm:ss")
                        Else
                            StartDateOASStr = HistoryStartDateTime2.ToString("MM/dd/yyyy HH:mm:ss")
                            EndDateOASStr = HistoryEndDateTime2.ToString("MM/dd/yyyy HH:mm:ss")
                        End If
                    Else
                        If XAxis_DateAndTimeAsLocal Then
                            Dim StartDateUTC As Date = HistoryStartDateTime.ToUniversalTime
                            Dim EndDateUTC As Date = HistoryEndDateTime.ToUniversalTime
                            StartDateOASStr = StartDateUTC.ToString("MM/dd/yyyy HH:mm:ss")
                            EndDateOASStr = EndDateUTC.ToString("MM/dd/yyyy HH:mm:ss")
                        Else
                            StartDateOASStr = HistoryStartDateTime.ToString("MM/dd/yyyy HH:mm:ss")
                            EndDateOASStr = HistoryEndDateTime.ToString("MM/dd/yyyy HH:mm:ss")
                        End If
                    End If

                    'This all processes this in one call to the HistoryTrendServer            
                    If ReturnFullHistory And m_NodeOPCSystemsVersion >= 52 Then
                        ' ReturnFullHistory at version 52 or higher takes the return-all-data
                        ' form, but a request goes out only at 128 or higher; from 52 to 127
                        ' nothing is sent, and the date-string form below is not tried instead.
                        If m_NodeOPCSystemsVersion >= 60 Then 'Started FEATURE_SECURE_SYNC_GETCHARTDATA from server remote side 8/6/10
                            If m_NodeOPCSystemsVersion >= 128 Then '2/26/19 added m_RemoteSCADAHostName to these 2 calls to correct multiple tag paths on WebSocket layer
                                ' The time frame follows the axis chosen for the dates above.
                                Dim UseHistoryTimeFrame As Double
                                If LoadHistoryToSecondAxis Then
                                    UseHistoryTimeFrame = HistoryTimeFrame2
                                Else
                                    UseHistoryTimeFrame = HistoryTimeFrame
                                End If
                                If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                                    OASTrends.SecureSyncHistoryChartDataReturnAllData(m_UserName, BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateOASStr, EndDateOASStr, UseHistoryTimeFrame, MinSampleRate, HistoryMatchingIndex, False, XAxis_DateAndTimeAsLocal)
                                ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                                    'Modernization Calls
                                    Dim ms As New IO.MemoryStream
                                    Dim S_History As New Sync_History_Chart_Data_ReturnAllData
                                    If m_NodeOPCSystemsVersion < 311 Then
                                        S_History.UserName = theUser()
                                        S_History.EncryptedPassword = theEncryptedPassword()
                                    Else
                                        If m_RemoteSCADAHostName <> "" Then
                                            S_History.UserName = ""
                                            S_History.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword())
                                        End If
                                    End If
                                    S_History.Version = 2
                                    S_History.InstanceGUID = ChartInstanceGUID
                                    S_History.HistoryTags = HistoryTags
                                    S_History.FullTagPaths = FullTagPaths
                                    S_History.StatProcessing = StatProcessing
                                    S_History.StartDateAsString = StartDateOASStr
                                    S_History.EndDateAsString = EndDateOASStr
                                    S_History.TimeFrame = UseHistoryTimeFrame
                                    S_History.SampleRate = MinSampleRate
                                    S_History.HistoryMatchingIndex = HistoryMatchingIndex
                                    S_History.XAxis_DateAndTimeAsLocal = XAxis_DateAndTimeAsLocal
                                    Serializer.Serialize(ms, S_History)
                                    Dim Ar() As Byte = ms.ToArray()

                                    Dim ms2 As New IO.MemoryStream
                                    Dim POPC As New OASPacket
                                    If m_RemoteSCADAHostName <> "" Then
                                        POPC.Version = 2
                                        POPC.LDCMode = 1
                                        POPC.LDCHost = m_RemoteSCADAHostName
                                    Else
                                        POPC.Version = 1
                                    End If
                                    ' Command 294 asks for all data; the date-string form below
                                    ' reuses the same message type with command 293.
                                    POPC.CommandNumber = 294
                                    POPC.DataAsBytes = Ar
                                    Serializer.Serialize(ms2, POPC)
                                    Dim Ar2() As Byte = ms2.ToArray()
                                    m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))
                                ElseIf m_RemoteSCADAHostName <> "" Then 'version 2.5 FEATURED_CUSTOM_HISTORY_QUERY - security fields
                                    m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "SecureSyncHistoryChartDataReturnAllData", New Object() {eVer.ver2, theUser(), theEncryptedPassword(), ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateOASStr, EndDateOASStr, UseHistoryTimeFrame, MinSampleRate, HistoryMatchingIndex, XAxis_DateAndTimeAsLocal}}))
                                Else
                                    m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "SecureSyncHistoryChartDataReturnAllData", New Object() {eVer.ver2, theUser(), theEncryptedPassword(), ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateOASStr, EndDateOASStr, UseHistoryTimeFrame, MinSampleRate, HistoryMatchingIndex, XAxis_DateAndTimeAsLocal}}))
                                End If
                            End If
                        End If
                    ElseIf m_NodeOPCSystemsVersion >= 60 Then 'FEATURED_HISTORY_MULTI_TIMEFRAME was 130 now back to 60 (the original) for FEATURE_SECURE_SYNC_GETCHARTDATA from server remote side 8/6/10
                        ' Reached without ReturnFullHistory, or with it below version 52. Again a
                        ' request is only sent at 128 or higher.
                        Dim UseHistoryTimeFrame As Double
                        If LoadHistoryToSecondAxis Then
                            UseHistoryTimeFrame = HistoryTimeFrame2
                        Else
                            UseHistoryTimeFrame = HistoryTimeFrame
                        End If
                        If m_NodeOPCSystemsVersion >= 128 Then 'FEATURE_SECURE_SYNC_CHARTDATA_RETURNALLDATA
                            If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                                OASTrends.SecureSyncHistoryChartDataWithStrings(m_UserName, BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateOASStr, EndDateOASStr, UseHistoryTimeFrame, MinSampleRate, HistoryMatchingIndex, XAxis_DateAndTimeAsLocal, False)
                            ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                                'Modernization Calls
                                Dim ms As New IO.MemoryStream
                                Dim S_History As New Sync_History_Chart_Data_ReturnAllData
                                If m_NodeOPCSystemsVersion < 311 Then
                                    S_History.UserName = theUser()
                                    S_History.EncryptedPassword = theEncryptedPassword()
                                Else
                                    If m_RemoteSCADAHostName <> "" Then
                                        S_History.UserName = ""
                                        S_History.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword())
                                    End If
                                End If
                                S_History.Version = 2
                                S_History.InstanceGUID = ChartInstanceGUID
                                S_History.HistoryTags = HistoryTags
                                S_History.FullTagPaths = FullTagPaths
                                S_History.StatProcessing = StatProcessing
                                S_History.StartDateAsString = StartDateOASStr
                                S_History.EndDateAsString = EndDateOASStr
                                S_History.TimeFrame = UseHistoryTimeFrame
                                S_History.SampleRate = MinSampleRate
                                S_History.HistoryMatchingIndex = HistoryMatchingIndex
                                S_History.XAxis_DateAndTimeAsLocal = XAxis_DateAndTimeAsLocal
                                Serializer.Serialize(ms, S_History)
                                Dim Ar() As Byte = ms.ToArray()

                                Dim ms2 As New IO.MemoryStream
                                Dim POPC As New OASPacket
                                If m_RemoteSCADAHostName <> "" Then
                                    POPC.Version = 2
                                    POPC.LDCMode = 1
                                    POPC.LDCHost = m_RemoteSCADAHostName
                                Else
                                    POPC.Version = 1
                                End If
                                ' Command 293 is the date-string history request; no reply is
                                ' read.
                                POPC.CommandNumber = 293
                                POPC.DataAsBytes = Ar
                                Serializer.Serialize(ms2, POPC)
                                Dim Ar2() As Byte = ms2.ToArray()
                                m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))
                            Else 'version 2 FEATURED_CUSTOM_HISTORY_QUERY - security fields
                                ' Thirteen-element argument array used by both object-array
                                ' routes; it starts with eVer.ver2 and the credentials.
                                Dim Custom_History_Data() As Object = {eVer.ver2, theUser(), theEncryptedPassword(), ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateOASStr, EndDateOASStr, UseHistoryTimeFrame, MinSampleRate, HistoryMatchingIndex, XAxis_DateAndTimeAsLocal}
                                If m_RemoteSCADAHostName <> "" Then
                                    m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "SecureSyncHistoryChartDataWithStrings", Custom_History_Data}))
                                Else
                                    m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "SecureSyncHistoryChartDataWithStrings", Custom_History_Data}))
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' A failed history request leaves the stored matching index in place, so history
            ' polling continues against the same instance name after reconnection.
            If m_RemoteSCADAHostName = "" Then
                m_BaseOPCSystemsVersion = 0
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
        End Try

    End Sub

    ''' <summary>
    ''' Polls one batch of chart data and queues it as ClassTrendData. True polls the history
    ''' instance (name plus matching index), False the runtime instance. Every route ends with
    ''' AllValues in one layout: element 0 the format version, element 1 the row count n, elements 2
    ''' to n+1 one object array per row, and from version 2 element n+2 the TimeStampIsUTC flag.
    ''' </summary>
    Private Sub GetSyncValues(GetValuesFromHistory As Boolean)

        Dim AllValues() As Object = Nothing

        Dim Get_Chart_Data_Successful As Boolean = False
        Try

            ' Only versions 18 and up poll; lower versions return without touching any counter or
            ' flag.
            If m_NodeOPCSystemsVersion > 17 Then 'SyncGetChartData available
                Dim ChartInstanceGUID As String = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUID

                If GetValuesFromHistory Then
                    ChartInstanceGUID &= m_HistoryMatchingIndex.ToString
                End If

                If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                    'call SyncGetChartData with SampleRate = 0 to only call append the LastTrendedValue back as full OLEDate values
                    Dim SampleRate As Double = 0
                    Dim TimeFrame As Double = 0
                    If m_RuntimeSamplesOnly = False Then
                        SampleRate = m_RuntimeSampleRate
                        TimeFrame = m_RuntimeTimeFrame
                    End If
                    AllValues = OASTrends.SyncGetChartData(ChartInstanceGUID, SampleRate, TimeFrame, False, False)
                ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                    'Modernization Calls added version 2 for the GetQualityAsByte on 3/6/21
                    Dim ms As New IO.MemoryStream
                    ' Version 2 request, sent below as command 368; its reply is a Chart_Data
                    ' message.
                    Dim S_Get_Chart_Data As New Get_Chart_Data
                    S_Get_Chart_Data.Version = eVer.ver2
                    S_Get_Chart_Data.ChartInstanceGUID = ChartInstanceGUID
                    If m_RuntimeSamplesOnly Then
                        S_Get_Chart_Data.SampleRate = 0
                        S_Get_Chart_Data.TimeFrame = 0
                    Else
                        S_Get_Chart_Data.SampleRate = m_RuntimeSampleRate
                        S_Get_Chart_Data.TimeFrame = m_RuntimeTimeFrame
                    End If
                    S_Get_Chart_Data.FromGetWebTrendData = False
                    Serializer.Serialize(ms, S_Get_Chart_Data)
                    Dim Ar() As Byte = ms.ToArray()

                    Dim ms2 As New IO.MemoryStream
                    Dim POPC As New OASPacket
                    If m_RemoteSCADAHostName <> "" Then
                        POPC.Version = 2
                        POPC.LDCMode = 1
                        POPC.LDCHost = m_RemoteSCADAHostName
                    Else
                        POPC.Version = 1
                    End If
                    POPC.CommandNumber = 368
                    POPC.DataAsBytes = Ar
                    Serializer.Serialize(ms2, POPC)
                    Dim Ar2() As Byte = ms2.ToArray()
                    Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))

                    ' A successful reply with version 0 or no rows leaves AllValues Nothing but
                    ' marks the call successful, so no runtime check follows.
                    Dim Get_Chart_Data_Response As Chart_Data = Serializer.Deserialize(Of Chart_Data)(New IO.MemoryStream(Ar3))
                    If Get_Chart_Data_Response.Success Then
                        Get_Chart_Data_Successful = True
                        If Get_Chart_Data_Response.Version > 0 AndAlso Get_Chart_Data_Response.RowsOfOASValues IsNot Nothing Then 'added second condition on 2/20/14 for null reference error
                            'new version of Get_Chart_Data
                            Dim RowIndexStart As Integer = Get_Chart_Data_Response.RowsOfOASValues.Length + 2 'extra value with number of rows where the values to be plotted are
                            If Get_Chart_Data_Response.Version >= 2 Then 'Added TimeStampsAreUTC for version 2 of this interface 2/7/19
                                RowIndexStart += 1
                            End If
                            ReDim AllValues(RowIndexStart - 1)
                            AllValues(0) = Get_Chart_Data_Response.Version
                            AllValues(1) = Get_Chart_Data_Response.RowsOfOASValues.Length
                            For Row_Counter As Integer = 0 To Get_Chart_Data_Response.RowsOfOASValues.Length - 1
                                Dim OASValuesForRow(Get_Chart_Data_Response.RowsOfOASValues(Row_Counter).OASValues.Length) As Object
                                For Col_Counter As Integer = 0 To Get_Chart_Data_Response.RowsOfOASValues(Row_Counter).OASValues.Length - 1
                                    ' Each column value is turned back into a plain object by
                                    ' GetValue before being stored in the row array.
                                    OASValuesForRow(Col_Counter) = Get_Chart_Data_Response.RowsOfOASValues(Row_Counter).OASValues(Col_Counter).GetValue()
                                Next
                                AllValues(Row_Counter + 2) = OASValuesForRow
                            Next
                            If Get_Chart_Data_Response.Version >= 2 Then
                                AllValues(Get_Chart_Data_Response.RowsOfOASValues.Length + 2) = Get_Chart_Data_Response.TimeStampIsUTC
                            End If
                        End If
                    End If

                ElseIf m_RemoteSCADAHostName <> "" Then
                    'give SecureSetOPCSystemsObject for WebSocketService
                    Dim ChartDataArgs(4) As Object
                    ChartDataArgs(0) = eVer.ver2
                    ChartDataArgs(1) = ChartInstanceGUID
                    If m_RuntimeSamplesOnly Then
                        ChartDataArgs(2) = 0
                        ChartDataArgs(3) = 0
                    Else
                        ChartDataArgs(2) = m_RuntimeSampleRate
                        ChartDataArgs(3) = m_RuntimeTimeFrame
                    End If
                    ChartDataArgs(4) = False
                    AllValues = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "SyncGetChartData", ChartDataArgs})))
                Else
                    'give SecureSetOPCSystemsObject for remote localhost ZalreZo
                    Dim ChartDataArgs(4) As Object
                    ChartDataArgs(0) = eVer.ver2
                    ChartDataArgs(1) = ChartInstanceGUID
                    If m_RuntimeSamplesOnly Then
                        ChartDataArgs(2) = 0
                        ChartDataArgs(3) = 0
                    Else
                        ChartDataArgs(2) = m_RuntimeSampleRate
                        ChartDataArgs(3) = m_RuntimeTimeFrame
                    End If
                    ChartDataArgs(4) = False
                    AllValues = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "SyncGetChartData", ChartDataArgs})))
                End If
                ' No data from a failed call can mean either a stopped runtime or a broken link;
                ' CheckRuntimeStatus decides which.
                If AllValues Is Nothing Then
                    If Get_Chart_Data_Successful = False Then
                        CheckRuntimeStatus()
                        If m_RuntimeStatus = False Then
                            ' Runtime stopped: flag a refresh, which the refresh step sends only
                            ' after runtime is reported started again, so the tag list is
                            ' registered anew.
                            If InRuntime Then
                                m_SecureSyncRefreshChartData = True
                            End If
                        Else 'connect and start requesting tags
                            ' Runtime is up but data stopped arriving: request one refresh and
                            ' clear the received flag so the next empty results do not request
                            ' another.
                            If m_ObjectValuesReceived Then
                                'disconnect from tags for this window until we are re-connected
                                m_ObjectValuesReceived = False
                                If InRuntime Then
                                    m_SecureSyncRefreshChartData = True
                                End If
                            End If
                        End If
                    End If
                ElseIf AllValues.GetLength(0) > 0 Then
                    m_ObjectValuesReceived = True
                    Dim Row_Counter As Integer
                    Dim Row_Data() As Object
                    ' Header of the shared layout; the UTC flag sits right after the last row, at
                    ' index NumberOfRows + 2.
                    Dim Version As Integer = AllValues(0)
                    Dim NumberOfRows As Integer = AllValues(1)
                    Dim TimeStampIsUTC As Boolean = False
                    If Version >= 2 Then
                        TimeStampIsUTC = AllValues(NumberOfRows + 2)
                    End If
                    If NumberOfRows > 0 Then  'was AllValues.GetLength(0) > 0 changed on 8/15/09 second row added on 8/16/09
                        ' Rows arrived, so the empty-poll counter starts over.
                        m_NoValuesCount = 0
                        'FEATURE_SERVER_CACHED_HISTORY_OF_CURRENT_DAY_GRAPHS processing here
                        SyncLock trendDataQueueLock
                            For Row_Counter = 0 To CInt(NumberOfRows - 1)
                                Row_Data = AllValues(Row_Counter + 2)
                                'Row_Data(0) should have the Tag Name
                                'Row_Data(1) should have the OLE Automation Date value (as a double) 
                                'Row_Data(2) should have the quality (as an integer)
                                trendDataQueue.Enqueue(New ClassTrendData(Row_Data, m_NetworkNode, m_RemoteSCADAHostName, TimeStampIsUTC))

                            Next
                        End SyncLock
                    Else
                        ' An empty poll counts toward the threshold of more than 10 that forces a
                        ' runtime check in ProcessValuesMaster.
                        m_NoValuesCount += 1
                    End If
                Else
                    m_NoValuesCount += 1
                End If
            End If
        Catch ex As Exception
            ' Any failure while polling zeroes the versions, marks runtime as not started and, in
            ' runtime, flags a refresh so the tag list is sent again after reconnection.
            If m_RemoteSCADAHostName = "" Then
                m_BaseOPCSystemsVersion = 0
            End If
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
            If InRuntime Then
                m_SecureSyncRefreshChartData = True
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Detects versions and, when needed, opens the connection. An unrelayed localhost takes both
    ''' versions from this process. Otherwise an unknown base version builds a new connection and
    ''' queries base then node version; a known base with an unknown node queries only the node, and
    ''' if that fails queries the base again and drops the connection when that fails too.
    ''' </summary>
    Private Sub GetZalreZoAsync()

        If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
            m_BaseOPCSystemsVersion = OASVersion.VersionNumber
            m_NodeOPCSystemsVersion = OASVersion.VersionNumber
            Return
        End If

        Dim GetVersion As Boolean = False

        If m_BaseOPCSystemsVersion < 1 Then
            GetVersion = True
        End If

        Dim OASVersionNumber As Integer

        If GetVersion = True Then
            Try
                ' Discarded first, so any failure below leaves no half-built connection behind.
                m_OPCWCF = Nothing

                Dim ClientGUID As String = Guid.NewGuid.ToString()
                Dim ErrMsg As Boolean = False

                ' Defaults used when the node name carries no port.
                Dim OASServerPortNumber As Integer = ClientTCPPortNumber
                Dim OASServerListenPort As Integer = 58724
                Dim ServerHost As String = m_NetworkNode
                ' A node written as host:port is split at the last colon. Example: "server1:58725"
                ' gives host "server1" and 58725 for both ports; a non-numeric part after the
                ' colon keeps both defaults but is still cut from the host.
                Dim PortIndex As Integer = m_NetworkNode.LastIndexOf(":")
                Dim UsePreferred As Boolean
                If PortIndex > -1 Then
                    Dim StartPort As String = m_NetworkNode.Remove(0, PortIndex + 1)
                    ServerHost = m_NetworkNode.Remove(PortIndex)
                    Try
                        OASServerPortNumber = Convert.ToInt32(StartPort)
                        OASServerListenPort = OASServerPortNumber
                    Catch
                    End Try
                End If

                ' The preferred network check decides whether a TCP client is created. If not,
                ' m_OPCWCF stays Nothing, both versions stay unknown and the next tick tries
                ' again.
                UsePreferred = OASNetwork.CheckPreferredNetwork(ServerHost, OASServerPortNumber, OASServerListenPort, ClientGUID, False, ErrMsg)
                If ErrMsg Then
                    m_OPCWCF = Nothing
                    m_BaseOPCSystemsVersion = 0
                    m_NodeOPCSystemsVersion = 0
                    m_RuntimeStatus = False
                    Return
                End If

                If UsePreferred Then
                    Dim OASMaster As New BrilaRel.OASTCP.OASTCPClient
                    OASMaster.Connect(ServerHost, OASServerPortNumber)
                    m_OPCWCF = OASMaster
                End If

                If m_OPCWCF IsNot Nothing Then
                    Dim DoBackup As Boolean = False
                    Try
                        Dim ms As New IO.MemoryStream
                        ' Version query: command 300 with the integer 6 as body, sent to the
                        ' connected server itself (packet version 1 and False as the last
                        ' argument).
                        Dim GetVer = 6
                        Serializer.Serialize(ms, GetVer)
                        Dim Ar() As Byte = ms.ToArray()

                        Dim ms2 As New IO.MemoryStream
                        Dim POPC As New OASPacket
                        POPC.Version = 1
                        POPC.CommandNumber = 300
                        POPC.DataAsBytes = Ar
                        Serializer.Serialize(ms2, POPC)
                        Dim Ar2() As Byte = ms2.ToArray()
                        Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), False)

                        Dim GVRet As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(Ar3))
                        OASVersionNumber = GVRet.OASVersion
                        ' A reply below 1, or any exception, falls back to the object-array
                        ' GetVersion call, whose element 0 is the version.
                        If GVRet.OASVersion < 1 Then DoBackup = True Else m_BaseOPCSystemsVersion = OASVersionNumber

                    Catch ex As Exception
                        DoBackup = True
                    End Try
                    If DoBackup Then
                        OASVersionNumber = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "GetVersion", New Object() {6}})))(0)
                        m_BaseOPCSystemsVersion = OASVersionNumber
                    End If

                    Try
                        ' With a remote host the same query is routed on to it; without one the
                        ' node is the connected server and shares its version.
                        If m_RemoteSCADAHostName <> "" Then
                            Dim NeedBackupRSH As Boolean = False
                            ' The protobuf route is chosen by the base version here, because the
                            ' query has to pass through the connected server first.
                            If m_BaseOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                                Try
                                    'Modernization Calls
                                    Dim ms As New IO.MemoryStream
                                    Dim GetVer = 6
                                    Serializer.Serialize(ms, GetVer)
                                    Dim Ar() As Byte = ms.ToArray()

                                    Dim ms2 As New IO.MemoryStream
                                    Dim POPC As New OASPacket
                                    POPC.Version = 2
                                    POPC.LDCMode = 1
                                    POPC.LDCHost = m_RemoteSCADAHostName
                                    POPC.CommandNumber = 300
                                    POPC.DataAsBytes = Ar
                                    Serializer.Serialize(ms2, POPC)
                                    Dim Ar2() As Byte = ms2.ToArray()
                                    Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), True)

                                    Dim GVRet As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(Ar3))
                                    OASVersionNumber = GVRet.OASVersion
                                    If GVRet.OASVersion < 1 Then NeedBackupRSH = True Else m_NodeOPCSystemsVersion = OASVersionNumber

                                Catch ex As Exception
                                    NeedBackupRSH = True
                                End Try
                            Else
                                NeedBackupRSH = True
                            End If
                            If NeedBackupRSH Then
                                OASVersionNumber = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "GetVersion", New Object() {6}})))(0)
                                m_NodeOPCSystemsVersion = OASVersionNumber
                            End If
                        Else
                            m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                        End If
                    Catch ex As Exception
                        ' Only the node query failed: the connection and base version are kept, so
                        ' the next tick enters the node-only branch below.
                        m_NodeOPCSystemsVersion = 0
                        m_RuntimeStatus = False
                    End Try
                End If
            Catch ex As Exception
                ' The connection itself failed, so everything is reset and the next tick starts
                ' over with a new connection.
                m_OPCWCF = Nothing
                m_BaseOPCSystemsVersion = 0
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
            End Try
        ElseIf m_NodeOPCSystemsVersion < 1 Then
            'does this numbered version of ZalreZo support the Version call?
            Try
                ' Base version is known but the node version is not; this branch queries only the
                ' node, without building a new connection.
                If m_RemoteSCADAHostName <> "" Then
                    Dim NeedBackupRSH As Boolean = False
                    If m_BaseOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                        Try
                            'Modernization Calls
                            Dim ms As New IO.MemoryStream
                            Dim GetVer = 6
                            Serializer.Serialize(ms, GetVer)
                            Dim Ar() As Byte = ms.ToArray()

                            Dim ms2 As New IO.MemoryStream
                            Dim POPC As New OASPacket
                            POPC.Version = 2
                            POPC.LDCMode = 1
                            POPC.LDCHost = m_RemoteSCADAHostName
                            POPC.CommandNumber = 300
                            POPC.DataAsBytes = Ar
                            Serializer.Serialize(ms2, POPC)
                            Dim Ar2() As Byte = ms2.ToArray()
                            Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), True)

                            Dim GVRet As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(Ar3))
                            OASVersionNumber = GVRet.OASVersion
                            If GVRet.OASVersion < 1 Then NeedBackupRSH = True Else m_NodeOPCSystemsVersion = OASVersionNumber

                        Catch ex As Exception
                            NeedBackupRSH = True
                        End Try
                    Else
                        NeedBackupRSH = True
                    End If
                    If NeedBackupRSH Then
                        OASVersionNumber = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "GetVersion", New Object() {6}})))(0)
                        m_NodeOPCSystemsVersion = OASVersionNumber
                    End If
                Else
                    m_NodeOPCSystemsVersion = m_BaseOPCSystemsVersion
                End If
            Catch ex As Exception
                ' The node query failed; the connected server is then asked for its version again,
                ' first by command 300 and then by the object-array call.
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
                Dim Backup As Boolean = False
                Try
                    Dim ms As New IO.MemoryStream
                    Dim GetVer = 6
                    Serializer.Serialize(ms, GetVer)
                    Dim Ar() As Byte = ms.ToArray()

                    Dim ms2 As New IO.MemoryStream
                    Dim POPC As New OASPacket
                    POPC.Version = 1
                    POPC.CommandNumber = 300
                    POPC.DataAsBytes = Ar
                    Serializer.Serialize(ms2, POPC)
                    Dim Ar2() As Byte = ms2.ToArray()
                    Dim Ar3() As Byte = m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), False)

                    Dim GVRet As Response_GetVersion_6 = Serializer.Deserialize(Of Response_GetVersion_6)(New IO.MemoryStream(Ar3))
                    If GVRet.OASVersion < 1 Then
                        Backup = True
                    Else
                        OASVersionNumber = GVRet.OASVersion
                        m_BaseOPCSystemsVersion = OASVersionNumber
                    End If

                Catch ex2 As Exception
                    Backup = True
                End Try

                If Backup Then
                    Try
                        OASVersionNumber = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "GetVersion", New Object() {6}})))(0)
                        m_BaseOPCSystemsVersion = OASVersionNumber
                    Catch
                        ' The connected server cannot be reached either, so the connection is
                        ' dropped and the next tick builds a new one.
                        m_OPCWCF = Nothing
                        m_BaseOPCSystemsVersion = 0
                    End Try
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Asks the data server whether its runtime is started and stores the answer in
    ''' m_RuntimeStatus.
    ''' </summary>
    Private Sub CheckRuntimeStatus()

        ' An unrelayed localhost reads the in-process runtime flag and skips everything else.
        If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
            'give dirct command to this ZalreZo
            m_RuntimeStatus = RuntimeStarted
            Return
        End If

        ' Restarting the empty-poll count gives the node more than ten further polls before the
        ' count forces another check.
        m_NoValuesCount = 0  'added to try to improve reconnect to runtime

        If m_NodeOPCSystemsVersion < 1 Then
            m_RuntimeStatus = False
            Return
        End If

        Dim StartCheck As Boolean = False
        Try
            If m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                'Modernization Calls
                Dim ms As New IO.MemoryStream
                Dim POPC As New OASPacket
                If m_RemoteSCADAHostName <> "" Then
                    POPC.Version = 2
                    POPC.LDCMode = 1
                    POPC.LDCHost = m_RemoteSCADAHostName
                Else
                    POPC.Version = 1
                End If
                ' Command 310 has no body; its reply is a single Boolean.
                POPC.CommandNumber = 310
                Serializer.Serialize(ms, POPC)
                Dim Ar() As Byte = ms.ToArray()
                Dim Ar2() As Byte = m_OPCWCF.SecureBrilaRel(Ar, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))
                StartCheck = Serializer.Deserialize(Of Boolean)(New IO.MemoryStream(Ar2))

            Else
                Dim StartCheckArray() As Object
                If m_RemoteSCADAHostName <> "" Then
                    'give SecureGetOPCSystemsObject for WebSocketService
                    StartCheckArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "SecureGetOPCSystemsObject", New Object() {eVer.ver1, theUser(), theEncryptedPassword(), "Started"}})))
                Else
                    'give SecureGetOPCSystemsObject for remote localhost ZalreZo
                    StartCheckArray = ClassByteConvert.FromByte(m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "SecureGetOPCSystemsObject", New Object() {eVer.ver1, theUser(), theEncryptedPassword(), "Started"}})))
                End If
                If StartCheckArray IsNot Nothing Then
                    If StartCheckArray.GetLength(0) > 1 Then
                        ' The object-array reply holds "Success" in element 0 and the started flag
                        ' in element 1; any other reply leaves StartCheck False.
                        If CStr(StartCheckArray(0)) = "Success" Then StartCheck = CBool(StartCheckArray(1))
                    End If
                Else
                    ' Nothing back means the node could not answer: its version is forgotten, and
                    ' without a remote host so are the connection and base version.
                    m_NodeOPCSystemsVersion = 0
                    If m_RemoteSCADAHostName = "" Then
                        m_OPCWCF = Nothing
                        m_BaseOPCSystemsVersion = 0
                    End If
                End If
            End If
            m_RuntimeStatus = StartCheck
        Catch ex As Exception
            ' Unlike the other failure handlers here, this one also drops the connection and base
            ' version when a remote host is set, so the next tick reconnects from the start.
            m_OPCWCF = Nothing
            m_BaseOPCSystemsVersion = 0
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
        End Try

    End Sub

    ''' <summary>
    ''' Records the runtime tag list and sample settings under the m_colRuntimeTags lock and flags a
    ''' refresh; the list is sent later by a timer tick, not by this call.
    ''' </summary>
    Friend Sub SecureSyncRefreshChartData(TrendTags() As String _
                                          , SampleRate As Double _
                                          , TimeFrame As Double _
                                          , SamplesOnly As Boolean)

        SyncLock m_colRuntimeTags
            m_RuntimeSampleRate = SampleRate
            m_RuntimeTimeFrame = TimeFrame
            m_RuntimeSamplesOnly = SamplesOnly
            ' Duplicates collapse to one key: {"A", "B", "A"} stores A and B.
            m_colRuntimeTags.Clear()  'clear it first
            Dim TagString As String
            For Each TagString In TrendTags
                If m_colRuntimeTags.ContainsKey(TagString) = False Then
                    m_colRuntimeTags.Add(TagString, TagString)
                End If
            Next
        End SyncLock

        ' The flag is cleared on the next tick that has a known version and started runtime; if
        ' InRuntime is False at that moment, the list is not sent.
        m_SecureSyncRefreshChartData = True  'begin queueing tag data for return on GetValues() call 
    End Sub

    ''' <summary>
    ''' Sends the stored runtime tag list and settings so the server collects runtime data under the
    ''' chart instance name without a matching index. Called only from ProcessValuesMaster after it
    ''' clears the refresh flag; a failure sets the flag again so a later tick retries.
    ''' </summary>
    Private Sub SecureSyncRefreshChartDataProcess()

        If m_NodeOPCSystemsVersion < 1 Then Return
        If m_RuntimeStatus = False Then Return
        If m_NodeOPCSystemsVersion <= 0 Then
            'SecureSyncRefreshChartData and UnregisterTrends are not available
            Return
        End If

        Dim RuntimeTagsArray() As String = {}
        Dim SampleRate As Double, TimeFrame As Double, SamplesOnly As Boolean
        ' Takes a consistent snapshot of settings and tags under the same lock
        ' SecureSyncRefreshChartData writes them with.
        SyncLock m_colRuntimeTags
            SampleRate = m_RuntimeSampleRate
            TimeFrame = m_RuntimeTimeFrame
            SamplesOnly = m_RuntimeSamplesOnly
            'FEATURE_SERVER_CACHED_HISTORY_OF_CURRENT_DAY_GRAPHS
            If m_colRuntimeTags.Count > 0 Then
                ReDim RuntimeTagsArray(m_colRuntimeTags.Count - 1)
                m_colRuntimeTags.Keys.CopyTo(RuntimeTagsArray, 0)     'copy the collection of tags into the array
            End If
        End SyncLock
        ' Samples-only mode needs version 163 or higher; below that nothing is sent and
        ' m_PrevRefreshCalled is left unchanged.
        If SamplesOnly And m_NodeOPCSystemsVersion < 163 Then Return

        Dim ChartInstanceGUID As String = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUID
        Try
            If m_NodeOPCSystemsVersion >= 17 Then 'If secure over network then m_NodeOPCSystemsVersion <> 0 
                If m_NodeOPCSystemsVersion >= 60 Then 'Started FEATURE_SECURE_SYNC_GETCHARTDATA from server remote side 8/6/10
                    If m_NodeOPCSystemsVersion >= 128 Then '2/26/19 added m_RemoteSCADAHostName to these 2 calls to correct multiple tag paths on WebSocket layer
                        If m_NetworkNode = "localhost" And m_RemoteSCADAHostName = "" Then
                            ' Samples-only sends rate and time frame 0 with data version
                            ' eVer.ver2; otherwise the stored values with eVer.ver1. The protobuf
                            ' and object-array routes below use the same pairing.
                            Dim SampleRate2 As Double = 0, TimeFrame2 As Double = 0, VerToUseForData As Integer = eVer.ver2
                            If Not SamplesOnly Then
                                SampleRate2 = SampleRate
                                TimeFrame2 = TimeFrame
                                VerToUseForData = eVer.ver1
                            End If
                            OASTrends.SecureSyncRefreshChartData(m_UserName, BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), ChartInstanceGUID, SampleRate2, TimeFrame2, RuntimeTagsArray, VerToUseForData)
                        ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                            'Modernization Calls
                            Dim ms As New IO.MemoryStream
                            Dim Refresh_Chart_Data As New Refresh_Chart_Data
                            Refresh_Chart_Data.Version = 2
                            If m_NodeOPCSystemsVersion < 311 Then
                                Refresh_Chart_Data.UserName = theUser()
                                Refresh_Chart_Data.EncryptedPassword = theEncryptedPassword()
                            Else
                                If m_RemoteSCADAHostName <> "" Then
                                    Refresh_Chart_Data.UserName = ""
                                    Refresh_Chart_Data.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword())
                                End If
                            End If
                            Refresh_Chart_Data.InstanceGUID = ChartInstanceGUID
                            If SamplesOnly Then
                                Refresh_Chart_Data.UpdateRate = 0
                                Refresh_Chart_Data.TimeFrame = 0
                            Else
                                Refresh_Chart_Data.UpdateRate = SampleRate
                                Refresh_Chart_Data.TimeFrame = TimeFrame
                            End If
                            Refresh_Chart_Data.TrendTags = RuntimeTagsArray
                            If SamplesOnly Then
                                Refresh_Chart_Data.VersionForData = eVer.ver2
                            Else
                                Refresh_Chart_Data.VersionForData = eVer.ver1
                            End If
                            Serializer.Serialize(ms, Refresh_Chart_Data)
                            Dim Ar() As Byte = ms.ToArray()

                            Dim ms2 As New IO.MemoryStream
                            Dim POPC As New OASPacket
                            If m_RemoteSCADAHostName <> "" Then
                                POPC.Version = 2
                                POPC.LDCMode = 1
                                POPC.LDCHost = m_RemoteSCADAHostName
                            Else
                                POPC.Version = 1
                            End If
                            ' Command 292 registers the runtime tag list; no reply is read.
                            POPC.CommandNumber = 292
                            POPC.DataAsBytes = Ar
                            Serializer.Serialize(ms2, POPC)
                            Dim Ar2() As Byte = ms2.ToArray()
                            m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))
                        Else
                            Dim ChartDataArray() As Object
                            If SamplesOnly Then

                                ' Eight elements: call version, credentials, instance name, rate,
                                ' time frame, tags and data version.
                                ChartDataArray = {eVer.ver2, theUser(), theEncryptedPassword(), ChartInstanceGUID, 0, 0, RuntimeTagsArray, eVer.ver2}

                            Else

                                ChartDataArray = {eVer.ver2, theUser(), theEncryptedPassword(), ChartInstanceGUID, SampleRate, TimeFrame, RuntimeTagsArray, eVer.ver1}

                            End If

                            If m_RemoteSCADAHostName <> "" Then
                                'give SecureSetOPCSystemsObject for WebSocketService
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "SecureSyncRefreshChartData", ChartDataArray}))
                            Else
                                'give SecureSetOPCSystemsObject for remote localhost ZalreZo
                                m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "SecureSyncRefreshChartData", ChartDataArray}))
                            End If
                        End If
                    End If
                End If
                ' Set for any version from 17 up, even where nothing was sent.
                ' ProcessRemoveZalreZo uses it to decide whether to send an unregister
                ' call.
                m_PrevRefreshCalled = True
            End If
        Catch ex As Exception
            m_NodeOPCSystemsVersion = 0
            m_RuntimeStatus = False
            m_SecureSyncRefreshChartData = True 'add this tag back with the others that need to be refreshed
            If m_RemoteSCADAHostName = "" Then
                m_BaseOPCSystemsVersion = 0
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs once after StopRuntime: unregisters this chart instance from the node and sets Removed.
    ''' The server call is skipped when no refresh was recorded or the version is unknown, and
    ''' Removed is set even when the call fails.
    ''' </summary>
    Private Sub ProcessRemoveZalreZo()

        If m_RemoveService Then
            m_RemoveService = False
            If m_PrevRefreshCalled = False Then
                Removed = True
                Return
            Else
                m_PrevRefreshCalled = False
            End If
            If m_NodeOPCSystemsVersion < 1 Then
                Removed = True
                Return
            End If
            Try
                ' The same name without matching index that the refresh step registered; it is
                ' passed as both the network node and the chart instance to remove.
                Dim ClientName As String = m_NetworkNode & ".RemoteSCADAHost." & m_RemoteSCADAHostName & m_InstanceGUID

                If m_NetworkNode = "localhost" AndAlso m_RemoteSCADAHostName = "" Then
                    OASTrends.RemoveTrendBroadcasts(ClientName, ClientName, False)
                ElseIf m_NodeOPCSystemsVersion >= 300 And m_OPCWCF.UseProtobuf Then
                    'Modernization Calls
                    Dim ms As New IO.MemoryStream
                    Dim Rem_Trend_Broad As New Remove_Trend_Broadcasts
                    Rem_Trend_Broad.Version = 1
                    Rem_Trend_Broad.NetworkNodeGUIDToRemove = ClientName
                    Rem_Trend_Broad.ChartInstanceGUIDToRemove = ClientName
                    Rem_Trend_Broad.RefreshConnections = False
                    Serializer.Serialize(ms, Rem_Trend_Broad)
                    Dim Ar() As Byte = ms.ToArray()

                    Dim ms2 As New IO.MemoryStream
                    Dim POPC As New OASPacket
                    If m_RemoteSCADAHostName <> "" Then
                        POPC.Version = 2
                        POPC.LDCMode = 1
                        POPC.LDCHost = m_RemoteSCADAHostName
                    Else
                        POPC.Version = 1
                    End If
                    ' Command 37 removes trend broadcasts; no reply is read.
                    POPC.CommandNumber = 37
                    POPC.DataAsBytes = Ar
                    Serializer.Serialize(ms2, POPC)
                    Dim Ar2() As Byte = ms2.ToArray()
                    m_OPCWCF.SecureBrilaRel(Ar2, theUser(), theEncryptedPassword(), (m_RemoteSCADAHostName <> ""))

                Else
                    Dim RemoveArgs() As Object = {eVer.ver1, ClientName, ClientName, False}
                    If m_RemoteSCADAHostName <> "" Then
                        'give SecureSetOPCSystemsObject for WebSocketService
                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver2, 1, m_RemoteSCADAHostName, "", "RemoveTrendBroadcasts", RemoveArgs}))
                    Else
                        'give SecureSetOPCSystemsObject for remote localhost ZalreZo
                        m_OPCWCF.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {eVer.ver1, "RemoveTrendBroadcasts", RemoveArgs}))
                    End If
                End If

            Catch ex As Exception
                If m_RemoteSCADAHostName = "" Then
                    m_BaseOPCSystemsVersion = 0
                End If
                m_NodeOPCSystemsVersion = 0
                m_RuntimeStatus = False
            End Try
            ' Set after both success and failure, so removal never blocks disposal of the timer.
            Removed = True

        End If

    End Sub

    ''' <summary>
    ''' Timer callback for one cycle. Each step relies on state left by the earlier ones: the
    ''' runtime check sends nothing until a version is known, and the refresh goes out only once
    ''' both a version and a started runtime are known.
    ''' </summary>
    Private Sub ProcessValuesMaster(state As Object)
        If m_InProcessValuesMaster = False Then
            m_InProcessValuesMaster = True
            ' Detection runs only while the node version is unknown, so the zeroing in failure
            ' paths is what triggers re-detection or, with an unknown base, a new connection.
            If m_NodeOPCSystemsVersion < 1 Then 'allow it to stay low if it is over 0 after first check
                GetZalreZoAsync()
            End If
            ' Checks runtime while it is not known to be started, and after more than ten empty
            ' polls in a row.
            If m_RuntimeStatus = False Or m_NoValuesCount > 10 Then CheckRuntimeStatus()

            ' Acknowledges the block request by setting GetAllHistoryBlocked, then parks this
            ' tick.
            If m_RequestGetAllHistoryBlock Then
                m_RequestGetAllHistoryBlock = False
                GetAllHistoryBlocked = True
                ' Rechecks every 100 ms; this tick stays here, and the guard makes later ticks
                ' return at once, until ReleaseGetAllHistoryBlock is called.
                Do Until GetAllHistoryBlocked = False
                    Thread.Sleep(100)
                Loop
            End If

            ProcessRemoveZalreZo()
            ' The rest of this tick still runs after the timer is disposed.
            If Removed Then ProcessValuesTimer.Dispose()

            If m_SecureSyncRefreshChartData And m_NodeOPCSystemsVersion > 0 And m_RuntimeStatus Then 'explicitly exclude RuntimeStatus = False after first GetZalreZoAsync() call which failed
                ' Cleared before the InRuntime test, so a refresh flagged while not in runtime is
                ' dropped rather than kept for later.
                m_SecureSyncRefreshChartData = False
                If InRuntime Then
                    SecureSyncRefreshChartDataProcess()
                End If
            End If

            ' Outside runtime only the history instance is polled; in runtime the history instance
            ' is polled first when waiting for mode 2, then the runtime instance.
            If Not InRuntime Then
                GetSyncValues(True)
            Else
                If WaitingForHistoryMode2 Then
                    GetSyncValues(True)
                End If

                GetSyncValues(False)

            End If
            ' Released only at the end, so no other tick starts work while this one is blocked,
            ' connecting or polling.
            m_InProcessValuesMaster = False
        End If
    End Sub

End Class
