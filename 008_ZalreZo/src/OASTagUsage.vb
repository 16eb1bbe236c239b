' Tracks, per tag, which client kinds write it and which read or subscribe to it, so callers can
' ask whether a tag is in use. Writes go through RecordWrite into a producer table, and
' subscriptions and reads go through AddSub, RemoveSub and RecordRead into a separate consumer
' table; both tables are keyed by the normalized tag name. Each table entry holds one lazily
' created slot per client kind, updated with Interlocked operations so concurrent callers need no
' lock. GetProducers and GetConsumers turn those slots into snapshots and mark each one active
' against its own time window. A 60-second timer stamps reads for tags that live clients are
' watching.
Option Strict Off

Module OASTagUsage

    Friend Enum ClientType
        WebHMI
        DotNetBinary
        Rest
        OpcUaServer
        Udp
        LdcRemote
        Mqtt
    End Enum

    ''' <summary>
    ''' Sizes the per-tag slot arrays and bounds every index check; it equals the number of
    ''' ClientType members, whose values 0 to 6 are used directly as array indexes.
    ''' </summary>
    Friend Const ClientTypeCount As Integer = 7

    ''' <summary>
    ''' When False, every recording method returns at once and both query methods return an empty
    ''' list, so stored data is kept but not shown.
    ''' </summary>
    Friend TrackTagUsage As Boolean = True
    ''' <summary>
    ''' Windows are turned into ticks by multiplying by 10,000: 86400000 ms is 24 hours for writes,
    ''' and ReadWindowMs is 5 minutes for reads.
    ''' </summary>
    Friend WriteWindowMs As Long = 86400000
    Friend ReadWindowMs As Long = 300000

    ''' <summary>
    ''' Each thread sees its own value, so a channel set on one thread does not affect writes made
    ''' on another; Nothing means no channel is set.
    ''' </summary>
    <ThreadStatic> Private s_writeChannel As ClientType?
    Private ReadOnly s_index As New Concurrent.ConcurrentDictionary(Of String, TagProducers)(System.StringComparer.Ordinal)
    ''' <summary>
    ''' Fires 60 seconds after the module is first used and then every 60 seconds; the field keeps
    ''' the timer referenced for as long as the module lives.
    ''' </summary>
    Private ReadOnly s_watcherSweepTimer As New Threading.Timer(AddressOf SweepLiveWatchers, Nothing, 60000, 60000)
    Private ReadOnly s_consumers As New Concurrent.ConcurrentDictionary(Of String, TagConsumers)(System.StringComparer.Ordinal)

    Private NotInheritable Class ProducerEntry
        Public Count As Long
        Public LastSeenTicks As Long
    End Class

    Private NotInheritable Class TagProducers
        ''' <summary>
        ''' Indexed by CInt(ClientType); slots stay Nothing until the first write from that kind.
        ''' </summary>
        Public ReadOnly ByType As ProducerEntry() = New ProducerEntry(ClientTypeCount - 1) {}
    End Class

    Friend Structure ProducerInfo
        Public Type As ClientType
        Public Active As Boolean
        Public Count As Long
        Public LastSeenUtc As Date
    End Structure

    Private NotInheritable Class ConsumerEntry
        Public ActiveSubs As Integer
        Public LastSeenTicks As Long
    End Class

    Private NotInheritable Class TagConsumers
        Public ReadOnly ByType As ConsumerEntry() = New ConsumerEntry(ClientTypeCount - 1) {}
    End Class

    Friend Structure ConsumerInfo
        Public Type As ClientType
        Public Active As Boolean
        Public ActiveSubs As Integer
        Public LastSeenUtc As Date
    End Structure

    ''' <summary>
    ''' Trims and drops a trailing ".Value" in any case, so " Pump1.value " and "Pump1" share one
    ''' entry; a null or empty tag gives "", which every caller treats as "ignore".
    ''' </summary>
    Private Function NormalizeTag(tag As String) As String
        If String.IsNullOrEmpty(tag) Then Return ""
        Dim tagName = tag.Trim()
        If tagName.EndsWith(".Value", StringComparison.OrdinalIgnoreCase) Then
            tagName = tagName.Substring(0, tagName.Length - 6)
        End If
        Return tagName
    End Function

    Friend Sub RecordWrite(tag As String, ct As ClientType)
        If Not TrackTagUsage Then Return
        Try
            Dim tagName = NormalizeTag(tag)
            If tagName = "" Then Return
            Dim tp = s_index.GetOrAdd(tagName, Function(k) New TagProducers())
            Dim i = CInt(ct)
            If i < 0 OrElse i >= ClientTypeCount Then Return
            Dim pe = tp.ByType(i)
            If pe Is Nothing Then
                ' CompareExchange installs a new entry only if the slot is still empty, so two
                ' first writers racing here both end up counting into the same entry.
                Threading.Interlocked.CompareExchange(tp.ByType(i), New ProducerEntry(), Nothing)
                pe = tp.ByType(i)
            End If
            Threading.Interlocked.Increment(pe.Count)
            Threading.Interlocked.Exchange(pe.LastSeenTicks, Date.UtcNow.Ticks)
        Catch
        End Try

    End Sub

    Friend Function GetProducers(tag As String) As List(Of ProducerInfo)
        Dim result As New List(Of ProducerInfo)

        If Not TrackTagUsage Then Return result

        Dim tagName = NormalizeTag(tag)
        Dim tp As TagProducers = Nothing
        If tagName = "" OrElse Not s_index.TryGetValue(tagName, tp) Then Return result

        Dim nowTicks = Date.UtcNow.Ticks
        ' 24 hours gives 864,000,000,000 ticks; a producer last seen 25 hours ago is still listed,
        ' with Active False.
        Dim windowTicks = WriteWindowMs * 10000

        For i = 0 To ClientTypeCount - 1
            Dim pe = tp.ByType(i)
            If pe Is Nothing Then Continue For
            Dim count = Threading.Interlocked.Read(pe.Count)
            ' A slot that exists but was never counted is left out of the result.
            If count = 0 Then Continue For
            Dim lastSeenTicks = Threading.Interlocked.Read(pe.LastSeenTicks)
            result.Add(New ProducerInfo With {
            .Type = CType(i, ClientType),
            .Active = (nowTicks - lastSeenTicks) <= windowTicks,
            .Count = count,
            .LastSeenUtc = New Date(lastSeenTicks, DateTimeKind.Utc)
        })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Runs on a timer thread. Each source has its own Try, so one failing source does not stop the
    ''' others, and MQTT is polled only when its server object exists. Rest, Udp and LdcRemote are
    ''' not swept here, so those kinds stay active only through their own calls.
    ''' </summary>
    Private Sub SweepLiveWatchers(state As Object)
        If Not TrackTagUsage Then Return

        Try
            For Each t In OASWebComm.GetWebWatchedTags()
                RecordRead(t, ClientType.WebHMI)
            Next
        Catch
        End Try

        Try
            For Each t In OASClientTags.GetBinaryWatchedTags()
                RecordRead(t, ClientType.DotNetBinary)
            Next
        Catch
        End Try

        Try
            For Each t In OASClientTags.GetOpcUaWatchedTags()
                RecordRead(t, ClientType.OpcUaServer)
            Next
        Catch
        End Try

        Try
            If OASMQTT.m_Server IsNot Nothing Then
                For Each t In OASMQTT.m_Server.GetMqttWatchedTags()
                    RecordRead(t, ClientType.Mqtt)
                Next
            End If
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Shared lookup for the consumer table: it returns Nothing for an empty tag or an out-of-range
    ''' kind, and otherwise creates the tag entry and slot on first use with the same race-free
    ''' CompareExchange step as RecordWrite.
    ''' </summary>
    Private Function ConsumerEntryFor(tag As String, ct As ClientType) As ConsumerEntry
        Dim tagName = NormalizeTag(tag)
        If tagName = "" Then Return Nothing
        Dim i = CInt(ct)
        If i < 0 OrElse i >= ClientTypeCount Then Return Nothing
        Dim tc = s_consumers.GetOrAdd(tagName, Function(k) New TagConsumers())
        Dim ce = tc.ByType(i)
        If ce Is Nothing Then
            Threading.Interlocked.CompareExchange(tc.ByType(i), New ConsumerEntry(), Nothing)
            ce = tc.ByType(i)
        End If
        Return ce
    End Function

    Friend Sub AddSub(tag As String, ct As ClientType)
        If Not TrackTagUsage Then Return
        Try
            Dim ce = ConsumerEntryFor(tag, ct)
            If ce Is Nothing Then Return
            Threading.Interlocked.Increment(ce.ActiveSubs)
            Threading.Interlocked.Exchange(ce.LastSeenTicks, Date.UtcNow.Ticks)
        Catch
        End Try

    End Sub

    Friend Sub RemoveSub(tag As String, ct As ClientType)
        If Not TrackTagUsage Then Return
        Try
            Dim ce = ConsumerEntryFor(tag, ct)
            If ce Is Nothing Then Return
            ' An unmatched RemoveSub takes 0 to -1, and the count is then set back to 0, so the
            ' subscriber count never stays negative.
            If Threading.Interlocked.Decrement(ce.ActiveSubs) < 0 Then
                Threading.Interlocked.Exchange(ce.ActiveSubs, 0)
            End If
            ' Stamping on removal keeps the tag active for ReadWindowMs after the last subscriber
            ' leaves.
            Threading.Interlocked.Exchange(ce.LastSeenTicks, Date.UtcNow.Ticks)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only refreshes the timestamp, so a polled read counts as active for 5 minutes without
    ''' changing the subscriber count.
    ''' </summary>
    Friend Sub RecordRead(tag As String, ct As ClientType)
        If Not TrackTagUsage Then Return
        Try
            Dim ce = ConsumerEntryFor(tag, ct)
            If ce Is Nothing Then Return
            Threading.Interlocked.Exchange(ce.LastSeenTicks, Date.UtcNow.Ticks)
        Catch
        End Try
    End Sub

    Friend Function GetConsumers(tag As String, Optional includeInactive As Boolean = False) As List(Of ConsumerInfo)
        Dim result As New List(Of ConsumerInfo)

        If Not TrackTagUsage Then Return result

        Dim tagName = NormalizeTag(tag)
        Dim tc As TagConsumers = Nothing
        If tagName = "" OrElse Not s_consumers.TryGetValue(tagName, tc) Then Return result

        Dim nowTicks = Date.UtcNow.Ticks
        Dim windowTicks = ReadWindowMs * 10000

        For i = 0 To ClientTypeCount - 1
            Dim ce = tc.ByType(i)
            If ce Is Nothing Then Continue For
            Dim subs = ce.ActiveSubs
            Dim lastSeenTicks = Threading.Interlocked.Read(ce.LastSeenTicks)
            ' Skips a slot that was created but not yet stamped, since it shows no use at all.
            If subs <= 0 AndAlso lastSeenTicks = 0 Then Continue For
            ' For example, with 0 subscribers and a last read 6 minutes ago, 3,600,000,000 ticks
            ' exceeds the 3,000,000,000-tick window, so the slot is inactive and is listed only
            ' when includeInactive is True.
            Dim active = (subs > 0) OrElse ((nowTicks - lastSeenTicks) <= windowTicks)
            If Not active AndAlso Not includeInactive Then Continue For
            result.Add(New ConsumerInfo With {
            .Type = CType(i, ClientType),
            .Active = active,
            .ActiveSubs = subs,
            .LastSeenUtc = New Date(lastSeenTicks, DateTimeKind.Utc)
        })
        Next

        Return result
    End Function

    Friend Function TypeLabel(ct As ClientType) As String
        Select Case ct
            Case ClientType.WebHMI : Return "UI Engine"
            Case ClientType.DotNetBinary : Return ".NET / Binary"
            Case ClientType.Rest : Return "REST"
            Case ClientType.OpcUaServer : Return "OPC UA Server client"
            Case ClientType.Udp : Return "UDP"
            Case ClientType.LdcRemote : Return "Remote (LDC)"
            Case ClientType.Mqtt : Return "MQTT"
            ' A value outside the enum falls back to its number as text.
            Case Else : Return ct.ToString()
        End Select
    End Function

    ''' <summary>
    ''' REST and WebConfig audit sources count as REST writes; every other source is reported as
    ''' .NET / Binary.
    ''' </summary>
    Friend Function ClientTypeFromAudit() As ClientType
        Select Case OASConfig.CurrentSource()
            Case AuditSource.REST, AuditSource.WebConfig
                Return ClientType.Rest
            Case Else
                Return ClientType.DotNetBinary
        End Select
    End Function

    ''' <summary>
    ''' Callers set this before a write and clear it after, on the same thread, because the value is
    ''' per thread.
    ''' </summary>
    Friend Sub SetWriteChannel(ct As ClientType)
        s_writeChannel = ct
    End Sub

    Friend Sub ClearWriteChannel()
        s_writeChannel = Nothing
    End Sub

    Friend Function CurrentWriteChannel() As ClientType?
        Return s_writeChannel
    End Function

End Module
