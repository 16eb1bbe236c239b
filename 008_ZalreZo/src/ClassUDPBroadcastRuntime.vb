' Keeps a snapshot of current tag values and broadcasts it over UDP to a set of listeners at a
' configurable rate. A ClassClientTags instance feeds value changes into m_TagValues through its
' ValuesChanged event. The local tag lists decide which tags it subscribes to: either all local
' tags or a specific set. A 100 ms timer runs BroadcastMessages, which first applies pending
' runtime property changes (rate, listeners, enable state, tag selection). Then, once per
' broadcast interval, it rebuilds the packed message if values changed and hands the bytes to one
' ClassUDPSender per listener. m_NewValuesAreAvailable links the two sides: every change to
' m_TagValues sets it, and the broadcast clears it when it rebuilds.
Imports BrateRa
Imports System.Net.Sockets
Imports System.Net
Imports Google.Protobuf
Imports VB = Microsoft.VisualBasic
Imports System.Threading
Imports NormeTra.UaClient

Public Class ClassUDPBroadcastRuntime

    ''' <summary>
    ''' Backing field for EnableBroadcast. It is also read directly by the tag methods and by
    ''' StartClientTags to decide whether to subscribe.
    ''' </summary>
    Private m_EnableBroadcast As Boolean = False
    ''' <summary>
    ''' The client tag subscription starts or stops only when the value actually changes and the
    ''' runtime is started. The broadcast timer gate is always brought in line with the value.
    ''' BroadcastMessages assigns this on every property change, so assigning the same value again
    ''' has no effect on the subscription.
    ''' </summary>
    Private Property EnableBroadcast() As Boolean
        Get
            Return (m_EnableBroadcast)
        End Get
        Set(ByVal Value As Boolean)
            Try

                Dim ApplyClientTags As Boolean = False

                If Value <> m_EnableBroadcast Then
                    ApplyClientTags = True
                End If

                ' Assigned before StartClientTags runs, because that method checks
                ' m_EnableBroadcast and would do nothing while it is still False.
                m_EnableBroadcast = Value

                If m_EnableBroadcast Then

                    If ApplyClientTags And RuntimeStarted Then
                        StartClientTags()
                    End If

                    'Start the broadcast timer
                    If Not BroadcastTimerIsEnabled Then
                        ' This flag does not stop the timer itself. BroadcastMessages checks it on
                        ' each tick and leaves before sending when it is False.
                        BroadcastTimerIsEnabled = True

                    End If

                Else

                    If ApplyClientTags And RuntimeStarted Then
                        StopClientTags()
                    End If

                    'Stop the broadcast timer
                    If BroadcastTimerIsEnabled Then
                        BroadcastTimerIsEnabled = False

                    End If

                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassUDPBroadcast: EnableBroadcast: Main Exception: " & ex.Message)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Broadcast interval in seconds. It is compared against elapsed time in BroadcastMessages and
    ''' passed on to each sender.
    ''' </summary>
    Private m_BroadcastRate As Double = 0.5
    Private Property BroadcastRate() As Double
        Get
            Return (m_BroadcastRate)
        End Get
        Set(ByVal Value As Double)
            'Set minimum broadcast rate
            If Value < 0.1 Then Value = 0.1

            m_BroadcastRate = Value

        End Set

    End Property


    ''' <summary>
    ''' Replaces the list of all local tags used when UDPSendAllTags is set, skipping empty names
    ''' and duplicates. It does not change the subscription itself; StartClientTags reads the new
    ''' list the next time it runs.
    ''' </summary>
    Friend Sub SetAllTags(ByVal Tags() As String)
        Try
            Dim tn As String
            Dim TagNameUpper As String

            SyncLock m_ListOfAllLocalTags
                m_ListOfAllLocalTags.Clear()

                For Each tn In Tags
                    TagNameUpper = tn
                    If tn <> "" Then
                        If Not m_ListOfAllLocalTags.ContainsKey(TagNameUpper) Then
                            m_ListOfAllLocalTags.Add(TagNameUpper, TagNameUpper)
                        End If
                    End If
                Next

            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: SetAllTags: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces the specific tag set used when UDPSendAllTags is False. BroadcastMessages calls
    ''' this with UDPTagsToSend and then calls StartClientTags.
    ''' </summary>
    Friend Sub SetSpecificTags(ByVal Tags() As String)
        Try
            Dim tn As String
            Dim TagNameUpper As String

            SyncLock m_ListOfSpecificTagsToSend
                m_ListOfSpecificTagsToSend.Clear()

                For Each tn In Tags
                    TagNameUpper = tn
                    If tn <> "" Then
                        If Not m_ListOfSpecificTagsToSend.ContainsKey(TagNameUpper) Then
                            m_ListOfSpecificTagsToSend.Add(TagNameUpper, TagNameUpper)
                        End If
                    End If
                Next

            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: SetSpecificTags: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Adds one name. When broadcasting in all-tags mode, the new tag is subscribed at once through
    ''' a one-element array passed to RefreshAllClientTagData with False, whereas StartClientTags
    ''' passes the full list with True.
    ''' </summary>
    Friend Sub AddTag(ByVal TagName As String)
        Try
            If TagName <> "" Then
                Dim TagNameUpper As String = TagName
                SyncLock m_ListOfAllLocalTags
                    If Not m_ListOfAllLocalTags.ContainsKey(TagNameUpper) Then
                        m_ListOfAllLocalTags.Add(TagNameUpper, TagNameUpper)

                        ' In specific-tags mode, or while not broadcasting, only the list changes;
                        ' StartClientTags uses it later.
                        If m_EnableBroadcast And RuntimeStarted And UDPSendAllTags Then
                            'Runtime is running and broadcast is enabled
                            Dim PassTagsToAdd(0) As String
                            PassTagsToAdd(0) = TagNameUpper

                            m_ValuesClientTags.RefreshAllClientTagData(PassTagsToAdd, False)

                        End If

                    End If
                End SyncLock

            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: AddTag: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Batch form of AddTag. It collects only the names that were actually new and subscribes them
    ''' with a single call while still holding the lock. A name repeated inside TagNames is added
    ''' once, because the ContainsKey check sees the earlier addition.
    ''' </summary>
    Friend Sub AddTags(ByVal TagNames() As String)
        Try
            Dim tn As String
            Dim TagNameUpper As String
            Dim PassTagsToAdd As New List(Of String)

            SyncLock m_ListOfAllLocalTags
                For Each tn In TagNames
                    TagNameUpper = tn
                    If tn <> "" Then
                        If Not m_ListOfAllLocalTags.ContainsKey(TagNameUpper) Then
                            m_ListOfAllLocalTags.Add(TagNameUpper, TagNameUpper)

                            If m_EnableBroadcast And RuntimeStarted And UDPSendAllTags Then
                                'Runtime is running and broadcast is enabled

                                PassTagsToAdd.Add(TagNameUpper)

                            End If

                        End If
                    End If
                Next
                If PassTagsToAdd.Count > 0 Then
                    m_ValuesClientTags.RefreshAllClientTagData(PassTagsToAdd.ToArray, False)
                End If
            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: AddTags: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Removes one tag from the list and, when broadcasting in all-tags mode, unsubscribes it. In
    ''' all-tags mode its last value is also dropped from m_TagValues, so the next rebuilt message
    ''' no longer carries it.
    ''' </summary>
    Friend Sub DeleteTag(ByVal TagName As String)

        If TagName <> "" Then
            Try
                Dim TagNameUpper As String = TagName

                SyncLock m_ListOfAllLocalTags
                    If m_ListOfAllLocalTags.ContainsKey(TagNameUpper) Then
                        m_ListOfAllLocalTags.Remove(TagNameUpper)

                        If m_EnableBroadcast And RuntimeStarted And UDPSendAllTags Then

                            Dim PassTagsToDelete(0) As String
                            PassTagsToDelete(0) = TagNameUpper

                            m_ValuesClientTags.RemoveClientTagData(PassTagsToDelete)

                        End If

                    End If
                End SyncLock
                ' Runs outside the list lock and whether or not broadcasting is on, so a deleted
                ' tag's value does not stay in the snapshot.
                If UDPSendAllTags Then
                    'Delete the tag from the tag values list

                    SyncLock m_TagValues
                        If m_TagValues.ContainsKey(TagNameUpper) Then
                            m_TagValues.Remove(TagNameUpper)
                            m_NewValuesAreAvailable = True
                        End If
                    End SyncLock

                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassUDPBroadcast: DeleteTag: Main Exception: " & ex.Message)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Batch form of DeleteTag. Both locks are held for the whole loop, taken as m_TagValues first
    ''' and then m_ListOfAllLocalTags; code that nests these two locks elsewhere needs the same
    ''' order.
    ''' </summary>
    Friend Sub DeleteTags(ByVal TagNames() As String)
        Try
            Dim tn As String
            Dim TagNameUpper As String
            Dim PassTagsToDelete As New List(Of String)

            SyncLock m_TagValues

                SyncLock m_ListOfAllLocalTags
                    For Each tn In TagNames
                        TagNameUpper = tn
                        If tn <> "" Then
                            If m_ListOfAllLocalTags.ContainsKey(TagNameUpper) Then
                                m_ListOfAllLocalTags.Remove(TagNameUpper)

                                If m_EnableBroadcast And RuntimeStarted And UDPSendAllTags Then

                                    PassTagsToDelete.Add(TagNameUpper)

                                End If

                            End If

                            If UDPSendAllTags Then
                                'Delete the tag from the tag values list

                                If m_TagValues.ContainsKey(TagNameUpper) Then
                                    m_TagValues.Remove(TagNameUpper)
                                    m_NewValuesAreAvailable = True
                                End If

                            End If

                        End If
                    Next
                    ' All unsubscriptions go out in one RemoveClientTagData call after the loop.
                    If PassTagsToDelete.Count > 0 Then
                        m_ValuesClientTags.RemoveClientTagData(PassTagsToDelete.ToArray)
                    End If
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: DeleteTags: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Resubscribes from scratch: it marks the client tags active, empties the snapshot, then
    ''' passes the whole current list (all local tags or the specific set, chosen by UDPSendAllTags)
    ''' with True. It does nothing while m_EnableBroadcast is False.
    ''' </summary>
    Friend Sub StartClientTags()

        If m_EnableBroadcast Then

            Try
                m_ValuesClientTags.RuntimeActive = True

                SyncLock m_TagValues
                    ' Clearing and flagging means the next rebuilt message is empty until
                    ' ValuesChanged supplies values for the new tag set.
                    m_TagValues.Clear()
                    m_NewValuesAreAvailable = True
                End SyncLock

                If UDPSendAllTags Then

                    SyncLock m_ListOfAllLocalTags

                        ' With an empty list, Count - 1 is -1, which declares a zero-length array,
                        ' so an empty array is passed on.
                        Dim Tags(m_ListOfAllLocalTags.Count - 1) As String
                        m_ListOfAllLocalTags.Keys.CopyTo(Tags, 0)
                        m_ValuesClientTags.RefreshAllClientTagData(Tags, True)

                    End SyncLock

                Else

                    SyncLock m_ListOfSpecificTagsToSend

                        Dim Tags(m_ListOfSpecificTagsToSend.Count - 1) As String
                        m_ListOfSpecificTagsToSend.Keys.CopyTo(Tags, 0)
                        m_ValuesClientTags.RefreshAllClientTagData(Tags, True)

                    End SyncLock

                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassUDPBroadcast: StartClientTags: Main Exception: " & ex.Message)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Marks client tags inactive and empties the snapshot. The flag makes the next rebuilt message
    ''' carry zero tags.
    ''' </summary>
    Friend Sub StopClientTags()

        Try
            m_ValuesClientTags.RuntimeActive = False
            SyncLock m_TagValues
                m_TagValues.Clear()
                m_NewValuesAreAvailable = True
            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: StopClientTags: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Keyed by the listener key from UDPBroadcastTempListOfClients, with one ClassUDPSender per
    ''' listener; only BroadcastMessages changes it.
    ''' </summary>
    Private m_ListOfUDPSenders As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Ticks every 100 ms from the moment the instance is created. BroadcastMessages decides from
    ''' RuntimeStarted, BroadcastTimerIsEnabled and m_BroadcastRate whether a tick does any work.
    ''' </summary>
    Private BroadcastTimer As New System.Threading.Timer(AddressOf BroadcastMessages, Nothing, 100, 100)
    Private BroadcastTimerIsEnabled As Boolean = False
    ''' <summary>
    ''' Set while a tick is running, so an overlapping timer callback returns at once.
    ''' </summary>
    Private m_InBroadcastMessages As Boolean = False
    Private Sub BroadcastMessages(ByVal state As Object)

        If Not m_InBroadcastMessages And RuntimeStarted Then

            'Prevent reentrant
            m_InBroadcastMessages = True

            Try

                'Find out if the broadcast property has chnaged (this flag is set
                'to true when the user changes any of the runtime properties.
                If UDPBroadcastPropertyChanged Then
                    ' The flag is cleared first, so a change made while this block runs is picked
                    ' up on a later tick.
                    UDPBroadcastPropertyChanged = False

                    'Set the broadcast rate
                    Me.BroadcastRate = UDPBroadcastBroadcastRate

                    'Add or remove any listeners that changed the broadcast list
                    '==========================================================================
                    'I need to copy the runtime list and add or remove from
                    'this copy because when the user changes the listeners in the runtime
                    'using the property page, the runtime list disappears and is
                    'reloaded using the new listeners.  If the runtime is using this
                    'listener then an error is generated because that listener is
                    'removed while the runtime is executing.
                    SyncLock (UDPBroadcastTempListOfClients)

                        ' Removals are collected first and applied after the loop, because
                        ' removing entries from m_ListOfUDPSenders while enumerating its Keys
                        ' would throw.
                        Dim ListOfListenersToRemove As New System.Collections.Generic.List(Of Object)

                        'Create a list of the listeners to be removed
                        For Each strClientKey In m_ListOfUDPSenders.Keys

                            If Not UDPBroadcastTempListOfClients.ContainsKey(strClientKey) Then
                                'This listener was removed
                                ListOfListenersToRemove.Add(strClientKey)
                            End If

                        Next

                        'Add any new listeners
                        For Each KeyValuePair In UDPBroadcastTempListOfClients

                            If Not m_ListOfUDPSenders.ContainsKey(KeyValuePair.Key) Then

                                ' The port comes from the dictionary value, not from the key text.
                                Dim intPortNumber As Integer = UDPBroadcastTempListOfClients(KeyValuePair.Key)

                                Dim strClientKey As String = KeyValuePair.Key
                                'This is a new listener that was added
                                Dim index As Integer = strClientKey.LastIndexOf("_")
                                ' The address is the key text before its last underscore: for a
                                ' key "a_b_c", the part "a_b" is parsed. A key whose address part
                                ' does not parse gets no sender.
                                Dim strIPAddress As String = strClientKey.Remove(index)
                                Dim tempIPAddress As IPAddress = Nothing
                                If IPAddress.TryParse(strIPAddress, tempIPAddress) Then
                                    m_ListOfUDPSenders.Add(KeyValuePair.Key, New ClassUDPSender(strIPAddress, intPortNumber))

                                End If


                            End If

                        Next

                        'Remove any listeners that are renoved
                        If ListOfListenersToRemove.Count > 0 Then
                            'Remove any listeners that was removed
                            For Each ListenerKey As String In ListOfListenersToRemove
                                m_ListOfUDPSenders.Remove(ListenerKey)

                            Next

                        End If

                    End SyncLock

                    'Set the enable broadcast
                    Me.EnableBroadcast = UDPBroadcastEnableBroadcast

                    If EnableBroadcast Then

                        Dim ApplyClientTagsChanges As Boolean = False

                        'Restart the client tags if the broadcast type changed
                        If UDPSendAllTags <> PrevUDPSendAllTags Then
                            ApplyClientTagsChanges = True
                            PrevUDPSendAllTags = UDPSendAllTags
                        End If

                        'Restart the client tags if the tags to send change
                        If UDPTagsToSendChanged Then
                            UDPTagsToSendChanged = False
                            Call SetSpecificTags(UDPTagsToSend)
                            ApplyClientTagsChanges = True
                        End If

                        If ApplyClientTagsChanges Then
                            ' Called once even when both the mode and the specific list changed in
                            ' the same pass.
                            Call StartClientTags()
                        End If

                    End If

                End If

                '==============================================================================

                'Is the broadcast enabled?
                If Not Me.BroadcastTimerIsEnabled Then
                    ' The flag must be reset here because Exit Sub skips the reset at the end of
                    ' the method.
                    m_InBroadcastMessages = False
                    Exit Sub
                End If

                'Is it time to send the next broadcast message?
                Dim UtcTimeNow As DateTime = DateTime.UtcNow
                ' Interval check, with a rate of 0.5 and the last send at time t. A tick at t+0.4
                ' gives t-0.1, which is before t, so it is skipped. A tick at t+0.5 gives exactly
                ' t and sends. The first clause also sends if the clock has moved back past the
                ' last send time.
                Dim GreaterThanLastUpdateTime As DateTime = UtcTimeNow.AddSeconds(-m_BroadcastRate)

                If UtcTimeNow < m_LastStartMessageTime Or GreaterThanLastUpdateTime >= m_LastStartMessageTime Then

                    ' Recorded before building and sending, so the interval is measured from the
                    ' start of each broadcast.
                    m_LastStartMessageTime = UtcTimeNow

                    ' When nothing changed, m_data from the previous broadcast is sent again, so
                    ' listeners still get the last snapshot each interval.
                    If Me.m_NewValuesAreAvailable Then
                        m_NewValuesAreAvailable = False
                        'Values were changed

                        Dim TagValuesMessage() As Object = {}

                        SyncLock (Me.m_TagValues)

                            Dim ValuesCount As Integer = m_TagValues.Count
                            Dim Index As Integer = 0

                            ' The layout is 1, InstanceGUID, the tag count, then five fields per
                            ' tag. ReDim sets the upper bound, so 2 tags give a bound of 12 and 13
                            ' elements: 3 header items plus 10 tag fields.
                            ReDim TagValuesMessage(2 + ValuesCount * 5)

                            'Build message protocol
                            TagValuesMessage(Index) = 1
                            Index += 1
                            TagValuesMessage(Index) = InstanceGUID
                            Index += 1

                            TagValuesMessage(Index) = ValuesCount
                            Index += 1

                            Dim ClientTagData As ClassClientTagData

                            ' Each tag contributes TagName, Value, Quality, TimeStamp and
                            ' OPCQuality in this fixed order, so a receiver reads the body in
                            ' groups of five.
                            For Each ClientTagData In m_TagValues.Values
                                TagValuesMessage(Index) = ClientTagData.TagName
                                Index += 1
                                TagValuesMessage(Index) = ClientTagData.Value
                                Index += 1
                                TagValuesMessage(Index) = ClientTagData.Quality
                                Index += 1
                                TagValuesMessage(Index) = ClientTagData.TimeStamp
                                Index += 1
                                TagValuesMessage(Index) = ClientTagData.OPCQuality
                                Index += 1
                            Next
                        End SyncLock

                        ' Packed outside the lock; the bytes stay in m_data for resending on later
                        ' intervals.
                        Me.m_data = ClassMessagePack.ToBinary(TagValuesMessage)

                    End If

                    ' An empty string means no adapter binding. Each sender compares this value
                    ' with the address it last bound to.
                    Dim NetworkAdapterIPAddress As String = ""
                    'See if binding to a Newtork Adapater
                    If BindToNetworkAdapter Then
                        NetworkAdapterIPAddress = OASUDPBroadcast.NetworkAdapterIPAddress
                    End If

                    'Send the message to all clients
                    SyncLock m_ListOfUDPSenders

                        For Each ClientObject As ClassUDPSender In m_ListOfUDPSenders.Values
                            ' This only queues the bytes; each ClassUDPSender transmits on its own
                            ' timer.
                            ClientObject.SendNewMessage(m_data, m_BroadcastRate, NetworkAdapterIPAddress)
                        Next

                    End SyncLock

                End If

            Catch ex As Exception
                If m_LogErrors Then LogError("ClassUDPBroadcast: BroadcastMessages: Main Exception: " & ex.Message)
            End Try

            'Prevent reentrant
            m_InBroadcastMessages = False

        End If

    End Sub

    ''' <summary>
    ''' Last packed message, reused until values change again.
    ''' </summary>
    Private m_data() As Byte

    ''' <summary>
    ''' Source of live values; its ValuesChanged event is wired up in New.
    ''' </summary>
    Private m_ValuesClientTags As New ClassClientTags("LocalValuesForUDPBroadcast", True)
    ''' <summary>
    ''' Snapshot keyed by tag name, holding ClassClientTagData; only tags whose data is valid are
    ''' kept.
    ''' </summary>
    Private m_TagValues As New Dictionary(Of String, Object)
    ''' <summary>
    ''' True at start, so the first broadcast builds a message even before any values arrive.
    ''' </summary>
    Private m_NewValuesAreAvailable As Boolean = True
    ''' <summary>
    ''' values is flat, five items per tag: name, value, valid flag, timestamp and OPC quality.
    ''' Valid entries are added or replaced, and invalid ones remove the tag. For 10 items
    ''' valuesCount is 2, reading indexes 0-4 and then 5-9.
    ''' </summary>
    Private Sub m_ValuesClientTags_ValuesChanged(values() As Object, UserNameAndPasswordKey As String)

        Try
            Dim intValue As Integer

            Dim valuesCount As Integer = CInt(values.GetLength(0) / 5)

            If valuesCount > 0 Then

                SyncLock m_TagValues
                    For intValue = 0 To valuesCount - 1

                        Dim TagName As String = values((intValue * 5) + 0)
                        Dim TagValue As Object = values((intValue * 5) + 1)
                        Dim ValidData As Boolean = values((intValue * 5) + 2)
                        Dim TimeStamp As DateTime = values((intValue * 5) + 3)
                        Dim OPCQuality As Short = values((intValue * 5) + 4)

                        If ValidData Then
                            'The tag data is valid

                            If m_TagValues.ContainsKey(TagName) Then
                                'Update the tag value
                                m_TagValues(TagName) = New ClassClientTagData(TagName, TagValue, ValidData, TimeStamp, OPCQuality)
                            Else
                                'Add a new tag value
                                m_TagValues.Add(TagName, New ClassClientTagData(TagName, TagValue, ValidData, TimeStamp, OPCQuality))
                            End If

                            m_NewValuesAreAvailable = True

                        Else
                            'The tag data is not valid
                            If m_TagValues.ContainsKey(TagName) Then
                                m_TagValues.Remove(TagName)

                                ' An invalid value for a tag that is not in the snapshot changes
                                ' nothing, so it triggers no rebuild.
                                m_NewValuesAreAvailable = True

                            End If

                        End If

                    Next

                End SyncLock

            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassUDPBroadcast: m_ValuesClientTags_ValuesChanged: Main Exception: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Key and value both hold the tag name; only the keys are read.
    ''' </summary>
    Private m_ListOfAllLocalTags As New Dictionary(Of String, Object)
    Private m_ListOfSpecificTagsToSend As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Set a year in the past, so the first tick passes the interval check and broadcasts at once.
    ''' </summary>
    Private m_LastStartMessageTime As DateTime = DateTime.UtcNow.AddYears(-1)

    ''' <summary>
    ''' The handler must be attached here for value changes to reach m_TagValues.
    ''' </summary>
    Public Sub New()

        AddHandler m_ValuesClientTags.ValuesChanged, AddressOf m_ValuesClientTags_ValuesChanged

    End Sub

End Class
