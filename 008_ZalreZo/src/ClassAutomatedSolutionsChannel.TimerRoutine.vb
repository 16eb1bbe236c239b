' Runs one tick of a channel worker that talks to an AB Logix, AB Classic or Siemens controller
' through ASComm device, group and item objects. The tick first decides whether a reconnect is due
' and whether the next Connect uses the primary or the failover endpoint, and re-enables groups
' after an offline period. It then takes the queued writes, sends them to the controller, and
' answers each caller through an OPC UA callback, a write-tags result code and a tag quality
' delegate. Next it takes the values queued from item updates and pushes them to each tag
' registered on the item's address. Last, it creates or re-reads on-demand items. State shared
' with other threads sits in queues and dictionaries guarded by SyncLock, and faults are latched
' in flags so each one is logged and alarmed once until it clears.
Imports System.Collections.Concurrent
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Partial Public Class ClassAutomatedSolutionsChannel
    Implements IDriverChannel

#Region "Private Methods"

    '---------------------------------------------------------------------------------
    ' TimerRoutine
    '   -- This method is called when the timer expires.
    '   -- This is where the connection to the PLC/controller is created when the parameters change,
    '   -- and where the queued writes, the received values and the new device reads are processed.
    '   -- It is not recursive.
    '
    '   Changed signature to prevent help errors
    Private Sub TimerRoutine(State As Object)


        ' A tick that arrives while the previous one is still running is dropped, not queued. The
        ' flag is reset at the end of the method.
        If m_InTimerRoutine Then Exit Sub
        ' From here on the flag stays True until the reset after the Try. A tick that finds it set
        ' returns without taking anything from the write, value or read queues, so that work waits
        ' for the next run that gets past this check.
        m_InTimerRoutine = True

        ' StepNumber is used only in the outer Catch message. It is moved forward at checkpoints,
        ' so an exception that escapes names roughly where it came from. For example, step 15 is
        ' building the AB Logix write batch, 20 is sending it, and 38 is the on-demand read block.
        Dim StepNumber As Integer = 0
        ' A snapshot of the shared setting. The builder exists only when this is True, and every
        ' use of the builder checks this local copy, so a change to the setting mid-run cannot
        ' reach a builder that was never created.
        Dim FENREVELTransactionLogging As Boolean = False
        Dim builder As System.Text.StringBuilder
        If FENREVELLogs.m_LogTransactionsABandSiemens Then
            FENREVELTransactionLogging = True
            builder = New System.Text.StringBuilder
        End If

        Try
            Dim PresentTime As DateTime
            ' All interval checks use this UTC time, so a local clock shift such as daylight
            ' saving does not move them. PresentTime follows TimeStampIsUTC and is used only for
            ' the minute check and log text.
            Dim PresentTimeFromEpochUTCStart As DateTime = DateTime.UtcNow
            ' TimeStampIsUTC also decides which clock stamps each alarm queued in this routine, so
            ' log text and alarm times follow the same setting.
            If TimeStampIsUTC = True Then
                PresentTime = PresentTimeFromEpochUTCStart
            Else
                PresentTime = DateTime.Now
            End If
            StepNumber = 1
            ' Formatted once per tick, so each write logged during this run carries the same time
            ' text, such as "14:03:07.250", even if sending the batch takes a while.
            Dim PresentTimePart As String = PresentTime.ToString("HH:mm:ss.fff")


            ' Writes the status summary once each time the minute changes, not on every tick.
            If PresentTime.Minute <> m_LastMinuteForTransactionStatus Then
                ' Stored before the logging test, so the minute is used up even when logging is
                ' off. If logging is switched on partway through a minute, the first summary
                ' appears only at the next minute change.
                m_LastMinuteForTransactionStatus = PresentTime.Minute
                If FENREVELTransactionLogging Then
                    ' The summary covers only the device objects of the driver named by m_Driver.
                    ' Objects belonging to the other drivers are not inspected.
                    builder.AppendLine("Driver Interface: is active.")
                    ' m_ConnectCalled separates a channel that has never been connected from one
                    ' whose channel or device object is Nothing, which the nested checks below
                    ' report.
                    If m_ConnectCalled Then
                        Select Case m_Driver
                            Case DriverTypes.ABClassic
                                If myABClassicChannel Is Nothing Then
                                    builder.AppendLine(" Channel is null")
                                Else
                                    builder.AppendLine(" Channel is active")
                                    If myABClassicDevice Is Nothing Then
                                        builder.AppendLine(" Device is null")
                                    Else
                                        builder.AppendLine(" Device is active")
                                        ' This count is the size of the write index, not the
                                        ' number of read items.
                                        builder.AppendLine(" Number of items active: " & m_WriteAddressesWithIndexList.Count.ToString)
                                    End If
                                End If
                            Case DriverTypes.ABLogix
                                If myABLogixChannel Is Nothing Then
                                    builder.AppendLine(" Channel is null")
                                Else
                                    builder.AppendLine(" Channel is active")
                                    If myABLogixDevice Is Nothing Then
                                        builder.AppendLine(" Device is null")
                                    Else
                                        builder.AppendLine(" Device is active")
                                        builder.AppendLine(" Number of items active: " & m_WriteAddressesWithIndexList.Count.ToString)
                                    End If
                                End If
                            Case DriverTypes.Siemens
                                If mySiemensChannel Is Nothing Then
                                    builder.AppendLine(" Channel is null")
                                Else
                                    builder.AppendLine(" Channel is active")
                                    If mySiemensDevice Is Nothing Then
                                        builder.AppendLine(" Device is null")
                                    Else
                                        builder.AppendLine(" Device is active")
                                        builder.AppendLine(" Number of items active: " & m_WriteAddressesWithIndexList.Count.ToString)
                                    End If
                                End If
                        End Select
                    Else
                        builder.AppendLine(" Not yet connected")
                    End If
                End If
            End If

            ' A pending restart decides which endpoint the next Connect uses. A reconnect is
            ' attempted only after m_CheckToReturnToOnlineRate seconds have passed since the last
            ' attempt on that side, or when the UTC clock has moved back before that attempt. For
            ' example, with a rate of 30 and a last attempt at 10:00:00, the next attempt comes
            ' after 10:00:30. Until then the restart stays pending and is checked again on later
            ' ticks.
            If m_NeedsChannelRestart Then
                ' Nothing in this block calls Connect. It only chooses m_UseFailoverSettings,
                ' moves the timestamps and raises m_DriverInterfaceParameterHasChanged. The
                ' Connect call happens in the parameter-change block further down in the same
                ' tick.
                StepNumber = 5
                ' Forced failover always targets the failover endpoint, whatever the current mode.
                If m_ForceFailover AndAlso m_EnableFailover Then
                    ' In Primary or FirstConnect mode the first test passes at once. In Failover
                    ' mode the test passes only after the rate has elapsed. For example, with a
                    ' rate of 20 and the last failover attempt at 09:15:00, the next forced
                    ' attempt comes on the first tick after 09:15:20.
                    If m_LastFailoverMode <> FailOverState.Failover OrElse PresentTimeFromEpochUTCStart < m_LastFailoverReconnectTime OrElse PresentTimeFromEpochUTCStart > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                        ' A restart still needed while already in failover mode is logged as a
                        ' forced failover failure before the next failover attempt.
                        If m_LastFailoverMode = FailOverState.Failover Then
                            ' Written before the timestamps below are moved, so the entry refers
                            ' to the failover attempt that has just failed to clear the restart.
                            ForcedFailoverLog.LogForcedFailoverFailure("DriverInterface", m_Name, "not connected to the failover endpoint")
                        End If
                        ' These assignments are what the parameter-change block acts on later in
                        ' this tick. m_NeedsChannelRestart stays True until that block clears it.
                        m_UseFailoverSettings = True
                        m_DriverInterfaceParameterHasChanged = True
                        ' Moving this timestamp starts the wait again, so the next forced-failover
                        ' attempt is at least m_CheckToReturnToOnlineRate seconds away.
                        m_LastFailoverReconnectTime = PresentTimeFromEpochUTCStart
                        m_LastFailoverMode = FailOverState.Failover
                    End If
                Else
                    ' Without forced failover, m_LastFailoverMode records the endpoint of the last
                    ' attempt. Each case below either picks the other endpoint or retries the same
                    ' one, depending on FailoverAllowed.
                    Select Case m_LastFailoverMode
                        ' The first connection always uses the primary settings.
                        Case FailOverState.FirstConnect
                            ' The very first connection has no wait. It is requested on the first
                            ' tick that sees a pending restart.
                            m_DriverInterfaceParameterHasChanged = True
                            m_UseFailoverSettings = False
                            m_LastReconnectTime = PresentTimeFromEpochUTCStart
                            m_LastFailoverMode = FailOverState.Primary
                        ' On the primary with failover allowed, the next attempt switches to the
                        ' failover endpoint, timed from the last failover attempt. Without
                        ' failover it retries the primary, timed from the last primary attempt.
                        Case FailOverState.Primary
                            ' FailoverAllowed is read on every pass, so a change to it between
                            ' ticks changes which timer governs the next attempt.
                            If FailoverAllowed Then
                                ' Example: with a rate of 60 and m_LastFailoverReconnectTime at
                                ' 07:00:00, a tick at 07:00:45 leaves the mode on Primary and the
                                ' restart pending, while a tick at 07:01:01 switches the next
                                ' Connect to the failover settings.
                                If PresentTimeFromEpochUTCStart < m_LastFailoverReconnectTime Or PresentTimeFromEpochUTCStart > m_LastFailoverReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    m_UseFailoverSettings = True
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_LastFailoverReconnectTime = PresentTimeFromEpochUTCStart
                                    m_LastFailoverMode = FailOverState.Failover
                                End If
                            Else
                                ' Paced by m_LastReconnectTime, which is kept apart from the
                                ' failover timestamp, so primary retries and failover attempts
                                ' each have their own timer.
                                If PresentTimeFromEpochUTCStart < m_LastReconnectTime Or PresentTimeFromEpochUTCStart > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                    m_UseFailoverSettings = False
                                    m_DriverInterfaceParameterHasChanged = True
                                    m_LastReconnectTime = PresentTimeFromEpochUTCStart
                                    m_LastFailoverMode = FailOverState.Primary
                                End If
                            End If
                        ' From failover the next attempt returns to the primary, timed from the
                        ' last primary attempt. Repeated restarts therefore alternate between the
                        ' two endpoints.
                        Case FailOverState.Failover
                            ' Example: with the last primary attempt at 11:00:00 and a rate of 30,
                            ' a failover session that still needs a restart returns to the primary
                            ' on the first tick after 11:00:30.
                            If PresentTimeFromEpochUTCStart < m_LastReconnectTime Or PresentTimeFromEpochUTCStart > m_LastReconnectTime.AddSeconds(m_CheckToReturnToOnlineRate) Then
                                m_UseFailoverSettings = False
                                m_DriverInterfaceParameterHasChanged = True
                                m_LastReconnectTime = PresentTimeFromEpochUTCStart
                                m_LastFailoverMode = FailOverState.Primary
                            End If
                    End Select
                End If

            End If

            ' Step 1.5 If the channel is offline then try to restart it as needed
            If m_ChannelOffline And Not m_HasBeenShutdown Then
                ' Offline retry: with a rate of 10 and the channel offline at 12:00:00, the groups
                ' are re-enabled on the first tick after 12:00:10. The second test also re-enables
                ' them when the clock reads more than 10 seconds before the offline time.
                If m_LastChannelOfflineTime.AddSeconds(m_CheckToReturnToOnlineRate) < PresentTimeFromEpochUTCStart Or m_LastChannelOfflineTime.AddSeconds(-m_CheckToReturnToOnlineRate) > PresentTimeFromEpochUTCStart Then
                    ' Cleared before the groups are reactivated, so writes later in this tick go
                    ' to the device instead of being failed as offline.
                    m_ChannelOffline = False
                    ' This timestamp equals the current tick's time, so with a non-negative
                    ' m_ChannelStableClearSeconds the stable-time test just below cannot clear the
                    ' channel error in this same tick. The earliest clear comes on a later tick.
                    m_LastChannelOnlineTime = PresentTimeFromEpochUTCStart

                    ' Each driver's device is checked for Nothing on its own instead of through
                    ' m_Driver, so groups are re-enabled on any device object that exists.
                    If myABLogixDevice IsNot Nothing Then
                        For Each group As AutomatedSolutions.ASCommStd.AB.Logix.Group In myABLogixDevice.Groups
                            ' Only groups listed as should-be-active are switched back on. Any
                            ' other group keeps its current state.
                            If m_GroupsThatShouldBeActive.Contains(group.Label) Then
                                ' Setting Active is the only change made. The items, update rate
                                ' and handlers on the group stay as they were.
                                group.Active = True
                            End If
                        Next
                    End If

                    ' The AB Classic groups use the same rule: a label must appear in
                    ' m_GroupsThatShouldBeActive before its group is switched back on.
                    If myABClassicDevice IsNot Nothing Then
                        For Each group As AutomatedSolutions.ASCommStd.AB.Legacy.Group In myABClassicDevice.Groups
                            If m_GroupsThatShouldBeActive.Contains(group.Label) Then
                                group.Active = True
                            End If
                        Next
                    End If
                    ' S7 groups are handled like the AB groups above, matched by their Label.
                    If mySiemensDevice IsNot Nothing Then
                        For Each group As AutomatedSolutions.ASCommStd.SI.S7.Group In mySiemensDevice.Groups
                            If m_GroupsThatShouldBeActive.Contains(group.Label) Then
                                group.Active = True
                            End If
                        Next
                    End If
                End If
            End If


            ' Within this routine, the channel error flag is lowered only here and in the
            ' good-quality paths of the value processing further down.
            If m_SystemErrorChannel01 Then
                ' The error is not cleared while the channel is still offline or after shutdown,
                ' even once the stable time has passed.
                If Not m_ChannelOffline AndAlso Not m_HasBeenShutdown Then
                    ' The channel error clears here only after the channel has stayed online for
                    ' m_ChannelStableClearSeconds. For example, with 5 seconds and the channel
                    ' back online at 08:00:00, it clears on the first tick after 08:00:05. A good
                    ' read value further down can clear it sooner.
                    If m_LastChannelOnlineTime.AddSeconds(m_ChannelStableClearSeconds) < PresentTimeFromEpochUTCStart Then
                        m_SystemErrorChannel01 = False
                        ' Only a log entry is written here. Unlike the good-value path further
                        ' down, no clear alarm is queued when the error clears through this route.
                        FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Channel: Connected", False, False, "")
                    End If
                End If
            End If

            ' Both flags are cleared before Connect, so a change raised while Connect runs stays
            ' set for the next tick.
            If m_DriverInterfaceParameterHasChanged Then
                StepNumber = 7
                ' Covers a parameter change made before any restart pass has run: the first
                ' connection still uses the primary.
                If m_LastFailoverMode = FailOverState.FirstConnect Then
                    ' Setting Primary here means the FirstConnect case in the restart block will
                    ' not run on a later tick.
                    m_UseFailoverSettings = False
                    m_LastReconnectTime = PresentTimeFromEpochUTCStart
                    m_LastFailoverMode = FailOverState.Primary
                End If
                ' Forced failover overrides the choice above, unless the failover settings are
                ' already selected.
                If m_ForceFailover AndAlso m_EnableFailover Then
                    If m_UseFailoverSettings = False Then
                        m_UseFailoverSettings = True
                        ' This takes a fresh DateTime.UtcNow instead of the tick's snapshot, so
                        ' this timestamp can be slightly later than the others set during the same
                        ' tick.
                        m_LastFailoverReconnectTime = DateTime.UtcNow
                        m_LastFailoverMode = FailOverState.Failover
                    End If
                End If
                ' When failover is not allowed, the primary is used whatever was decided above.
                If FailoverAllowed = False Then
                    m_UseFailoverSettings = False
                End If
                If FENREVELTransactionLogging Then
                    builder.AppendLine("Parameters have changed")
                End If
                ' Clearing m_NeedsChannelRestart here means any pending restart request is met by
                ' this Connect, whether the parameter change came from the restart block or from
                ' elsewhere.
                m_NeedsChannelRestart = False
                m_DriverInterfaceParameterHasChanged = False
                ' The string names what triggered the call. The on-demand read block passes
                ' "DeviceRead" to the same method.
                Connect("DriverInterfaceParameterHasChanged")
            End If
            ' Tag delegates are rebuilt before this tick's writes and read values are processed.
            If m_TagsHaveChanged Then
                ' Cleared before the rebuild, so a tag change that arrives while
                ' SetupTagDelegatesInGroup runs sets the flag again and is rebuilt on the next
                ' tick.
                m_TagsHaveChanged = False
                SetupTagDelegatesInGroup()
            End If


            ' Every queued write entry is an Object array with a fixed layout used by all branches
            ' below: 2 address, 4 value, 11 whether an OPC UA write is waiting (12 holds its
            ' ClassOPCUAWriteData), 13 the tag's DelegateQualityUpdate, 14 whether a write-tags
            ' result is wanted (15 index, 16 guid). A change to that layout has to be made in
            ' every driver branch here.
            Dim myWriteValues() As Object = Array.Empty(Of Object)
            ' The whole queue is taken in one go and emptied. Writes queued after that wait for
            ' the next tick.
            SyncLock m_WriteValuesQueue
                If m_WriteValuesQueue.Count > 0 Then
                    ReDim myWriteValues(m_WriteValuesQueue.Count - 1)
                    ' CopyTo fills the array in the collection's order, and the latest-value
                    ' collapse below relies on that order to decide which duplicate is newest.
                    m_WriteValuesQueue.CopyTo(myWriteValues, 0)
                    ' Cleared inside the same lock as the copy, so no write can be added between
                    ' the copy and the clear and then be lost.
                    m_WriteValuesQueue.Clear()
                End If
            End SyncLock

            ' An empty snapshot skips all three driver write branches, including their licence
            ' checks. The value-processing blocks further down run their own licence checks.
            If myWriteValues.GetLength(0) > 0 Then
                StepNumber = 8
                ' Latest-value-only collapses duplicates per address. Each address keeps the slot
                ' of its first occurrence but takes its last value, so A=1, B=5, A=2 becomes A=2,
                ' B=5. A superseded entry is answered right here, before anything reaches the
                ' controller.
                If m_WriteLatestValueOnly = True Then
                    Dim myTemporaryWriteList As New List(Of Object)
                    Dim myTagIndex As New Dictionary(Of String, Object)
                    ' Both dictionaries are keyed by address and hold the OPC UA data and the
                    ' write-tags slot of the newest entry seen so far, so the next duplicate knows
                    ' which earlier caller to answer.
                    Dim myPreviousOPCWriteData As New Dictionary(Of String, Object)
                    Dim myPreviousWriteTags As New Dictionary(Of String, Object)

                    For Each myItem As Object() In myWriteValues
                        Try
                            StepNumber = 9
                            ' The address is read before anything is recorded, so an entry whose
                            ' index 2 cannot be read never enters the collapsed list.
                            Dim myAddress As String = myItem(2)

                            'this is a list of all values written so that we only write the
                            ' latest value 
                            If myTagIndex.ContainsKey(myAddress) Then
                                ' Dictionary values are Object, so the stored slot number comes
                                ' back as an Int32 through late-bound conversion.
                                Dim myIndex As Int32 = myTagIndex(myAddress)
                                StepNumber = 10
                                ' The earlier entry is overwritten in place, so the order in which
                                ' different addresses first appeared is kept.
                                myTemporaryWriteList(myIndex) = myItem

                                ' we need to set the result to false if an OPC write is required and exists
                                If myPreviousOPCWriteData.ContainsKey(myAddress) Then
                                    Try
                                        ' The stored ClassOPCUAWriteData belongs to the entry
                                        ' being replaced, not to the current item, so the Bad
                                        ' answer goes to the older caller.
                                        Dim myOpcWrite As ClassOPCUAWriteData = myPreviousOPCWriteData(myAddress)
                                        ' okToUse gates each callback in this routine. When it is
                                        ' False, the OPC UA caller for that write is not called
                                        ' back.
                                        If myOpcWrite.okToUse Then
                                            ' This Bad status code is used only for a superseded
                                            ' write. It differs from the code sent for offline,
                                            ' missing-address and device failures below.
                                            CType(CType(myOpcWrite.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWrite.operationHandle, CType(myOpcWrite.transaction, TransactionHandle).CallbackData, CType(&H809F0000UI, StatusCode), False)
                                        End If
                                    Catch
                                    End Try
                                End If

                                'set the write tags result to false
                                If myPreviousWriteTags.ContainsKey(myAddress) Then
                                    ' As with the OPC UA data, this is the write-tags slot of the
                                    ' replaced entry. Code 14 lands on the older request, and the
                                    ' newer one is answered later by the driver branch.
                                    Dim myWriteTag As ClassIndexAndGuid = myPreviousWriteTags(myAddress)
                                    ' Result code 14 is used only for a write that a newer value
                                    ' for the same address replaced.
                                    SetWriteTagsResult(True, myWriteTag.WriteTagsGuid, myWriteTag.WriteIndex, 14)
                                End If
                            Else
                                ' First time this address appears in the batch: its slot in the
                                ' collapsed list is remembered here.
                                myTagIndex.Add(myAddress, myTemporaryWriteList.Count)
                                ' The slot recorded just before this Add equals the new element's
                                ' index. For example, the third distinct address gets slot 2.
                                myTemporaryWriteList.Add(myItem)
                            End If

                            StepNumber = 11
                            ' Recorded after the duplicate check, so the dictionary holds the
                            ' newest entry's OPC UA data when the next duplicate arrives.
                            If myItem(11) Then

                                ' we need to setup the previous OPC write if exists
                                StepNumber = 12
                                ' Index 12 is read only when index 11 is True, so entries without
                                ' an OPC UA caller are not required to fill it.
                                Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)

                                If myPreviousOPCWriteData.ContainsKey(myAddress) Then
                                    myPreviousOPCWriteData(myAddress) = myOpcWriteData
                                Else
                                    myPreviousOPCWriteData.Add(myAddress, myOpcWriteData)
                                End If
                            End If

                            StepNumber = 13
                            ' Index 14 follows the same rule as 11: the index and guid at 15 and
                            ' 16 are read only when it is True.
                            If myItem(14) Then
                                StepNumber = 14
                                Dim myWriteTagsIndex As Int32 = myItem(15)
                                Dim myWriteTagsGuid As String = myItem(16)
                                Dim myWriteIndexAndGuid As New ClassIndexAndGuid(myWriteTagsIndex, myWriteTagsGuid)
                                If myPreviousWriteTags.ContainsKey(myAddress) Then
                                    myPreviousWriteTags(myAddress) = myWriteIndexAndGuid
                                Else
                                    myPreviousWriteTags.Add(myAddress, myWriteIndexAndGuid)
                                End If
                            End If

                        Catch ex As Exception

                        End Try
                    Next
                    ' The counts match only when no address repeated and no entry failed before it
                    ' was recorded. In that case the original snapshot is written unchanged.
                    ' Otherwise the array is rebuilt from the collapsed list, without any entry
                    ' that threw before being recorded. If every entry failed, the rebuilt array
                    ' is empty.
                    If myTemporaryWriteList.Count <> myWriteValues.GetLength(0) Then
                        ReDim myWriteValues(myTemporaryWriteList.Count - 1)
                        ' After this copy the snapshot holds one entry per address, in the order
                        ' each address first appeared, each carrying its newest value and
                        ' callbacks.
                        myTemporaryWriteList.CopyTo(myWriteValues, 0)
                    End If
                End If

                ' The write-tags result codes this routine passes are: 0 success, 10 an exception
                ' while handling the write, 14 replaced by a newer value, 20 the device rejected
                ' the write, 21 address not in the write index, 22 driver not licensed, 23 channel
                ' offline.
                If m_Driver = DriverTypes.ABLogix Then
                    ' Writes go ahead while the licence has not been scanned yet, so the driver
                    ' works before the scan completes. Once the scan has run, a missing licence
                    ' sends every queued write down the unlicensed branch.
                    If FENREVELLicense.ABLogix_License Or FENREVELLicense.LicenseScanned = False Then
                        ' The lock is held while the batch is built and sent. Other code locking
                        ' this dictionary waits until the group and item numbers looked up here
                        ' have been used.
                        SyncLock m_WriteAddressesWithIndexList
                            ' The per-entry loop runs only when at least one address is indexed.
                            ' With an empty index this branch does not walk the snapshot.
                            If m_WriteAddressesWithIndexList.Count > 0 Then
                                StepNumber = 15
                                ' These are seven parallel lists. Every write accepted for the
                                ' controller appends one entry to each, so a single index
                                ' addresses the item, its value and its result bookkeeping. A new
                                ' per-write field must be appended at the same point for every
                                ' accepted write.
                                Dim myItemsForWriteListTemp As New List(Of Object)
                                Dim myVariantListTemp As New List(Of Object)
                                Dim myUseOPCUAWriteDataListTemp As New List(Of Object)
                                Dim myOPCUAWriteDataListTemp As New List(Of Object)
                                Dim myTagQualityUpdateListTemp As New List(Of Object)
                                Dim myUseWriteTagsResultIndexList As New List(Of Object)
                                ' The seven lists are local to this batch and are filled and read
                                ' under the write-index lock, so no other thread sees them.
                                Dim myWriteIndexAndGuidListTemp As New List(Of Object)

                                ' Each entry that does not throw ends in exactly one place: the
                                ' offline branch, the accepted lists, or the missing-address
                                ' branch. An exception sends it to the Catch below.
                                For Each myItem() As Object In myWriteValues

                                    ' Placeholder so the catch below has something to log when the
                                    ' failure happens before the address is read from the entry.
                                    Dim myAddress As String = "Unknown Address"
                                    Try


                                        ' Index 2 is converted to String by late binding. If that
                                        ' conversion fails, the Catch reports the failure with the
                                        ' placeholder address.
                                        Dim myWriteCommand As String = myItem(2)
                                        myAddress = myWriteCommand

                                        ' While offline, every queued write fails at once and is
                                        ' not kept for a later tick. The caller gets a Bad status,
                                        ' result code 23 and a Bad quality update.
                                        If m_ChannelOffline Then

                                            If myItem(11) Then
                                                Try
                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                    If myOpcWriteData.okToUse Then
                                                        ' This is the general Bad code used for offline,
                                                        ' missing-address, exception and device-failure
                                                        ' answers. Only the superseded and unlicensed cases
                                                        ' use different codes.
                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                    End If
                                                Catch

                                                End Try
                                            End If

                                            Dim myUseWriteTagResult As Boolean = myItem(14)
                                            If myUseWriteTagResult Then
                                                Dim myIndex As Int32 = myItem(15)
                                                Dim myGuid As String = myItem(16)
                                                SetWriteTagsResult(myUseWriteTagResult, myGuid, myIndex, 23)
                                            End If
                                            Try
                                                ' False tells the tag its quality is bad. A failure
                                                ' inside the delegate is swallowed so that one tag
                                                ' cannot stop the remaining writes.
                                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try
                                            If FENREVELTransactionLogging Then
                                                builder.AppendLine("Write to Address: " & myWriteCommand & " Controller is Offline")
                                            End If
                                            ' The per-address error list makes sure a fault is
                                            ' logged only once. An entry is removed only when a
                                            ' bulk write later reports success for an item whose
                                            ' HWTagName matches the key, and that removal logs the
                                            ' clear.
                                            If Not m_SystemErrorABLogixWriteItemList.ContainsKey(myWriteCommand) Then
                                                ' The address is stored as both key and value. Only
                                                ' the key is used, for the once-per-address test.
                                                m_SystemErrorABLogixWriteItemList.Add(myWriteCommand, myWriteCommand)
                                                ' Raised faults are logged with True in the second
                                                ' argument, while the matching clears elsewhere in
                                                ' this routine pass False.
                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "ABLogix", m_Name, "Write-" & myWriteCommand, 1, "Controller is Offline", False, False, "", New StackFrame(0, True))
                                            End If
                                        Else

                                            ' The write index maps an address to the group and
                                            ' item numbers of an existing ASComm item. Writes go
                                            ' only to items already created in the device's
                                            ' groups.
                                            If m_WriteAddressesWithIndexList.ContainsKey(myWriteCommand) Then
                                                ' The stored numbers are positions, not labels. They
                                                ' point at the right item only while the device's
                                                ' Groups and each group's Items keep their order.
                                                Dim myGroupAndItem As ClassABGroupNumberAndItemNumber = m_WriteAddressesWithIndexList(myWriteCommand)

                                                ' The group and item numbers must still match the
                                                ' device's collections. The lock taken above keeps
                                                ' the index from changing meanwhile.
                                                Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Logix.Item = myABLogixDevice.Groups(myGroupAndItem.GroupNumber).Items(myGroupAndItem.ItemNumber)

                                                ' The item is added only after its value is
                                                ' converted. The count check further down compares
                                                ' these two lists.

                                                If FENREVELTransactionLogging Then
                                                    builder.AppendLine("Write to ABLogixItem Address: " & myWriteCommand & " Time: " & PresentTimePart)
                                                End If
                                                ' Multi-element items are written from an Object
                                                ' array, so typed arrays are copied element by
                                                ' element. For example, an Int32 array {1, 2, 3}
                                                ' becomes an Object array {1, 2, 3}. Scalars and
                                                ' types not listed here pass through unchanged.
                                                If myItem1.Elements > 1 Then
                                                    ' The runtime type name of the queued value picks
                                                    ' the conversion. For example, a Double array
                                                    ' reports "System.Double[]".
                                                    Select Case myItem(4).GetType().ToString
                                                        Case "System.Boolean[]"
                                                            Dim myArray() As Boolean = myItem(4)
                                                            ' Using GetLength(0) - 1 as the upper bound gives an
                                                            ' Object array the same length as the source. An
                                                            ' empty source gives an empty Object array.
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Double[]"
                                                            Dim myArray() As Double = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Single[]"
                                                            Dim myArray() As Single = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.String[]"
                                                            Dim myArray() As String = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Int32[]", "System.Integer[]"
                                                            Dim myArray() As Int32 = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Int16[]", "System.Short[]"
                                                            Dim myArray() As Int16 = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Int64[]", "System.Long[]"
                                                            Dim myArray() As Long = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Byte[]"
                                                            Dim myArray() As Byte = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        ' An Object array or any unlisted type is passed
                                                        ' through as it is.
                                                        Case Else
                                                            ' A scalar sent to a multi-element item also takes
                                                            ' this path and is passed to Write unchanged.
                                                            myVariantListTemp.Add(myItem(4))
                                                    End Select
                                                Else
                                                    ' A single-element item takes the queued value as it
                                                    ' is, with no type conversion in this routine.
                                                    myVariantListTemp.Add(myItem(4))
                                                End If
                                                myItemsForWriteListTemp.Add(myItem1)


                                                ' A write without an OPC UA caller still gets a
                                                ' ClassOPCUAWriteData placeholder, so the parallel
                                                ' lists stay the same length. The flag list decides
                                                ' whether its callback is ever used.
                                                Dim myUseOPCUAWriteData As Boolean = myItem(11)
                                                myUseOPCUAWriteDataListTemp.Add(myUseOPCUAWriteData)
                                                Dim myOPCUAWriteData As ClassOPCUAWriteData
                                                If myUseOPCUAWriteData Then
                                                    myOPCUAWriteData = myItem(12)
                                                Else
                                                    myOPCUAWriteData = New ClassOPCUAWriteData
                                                End If

                                                ' Index 13 is stored without a cast. It is cast to
                                                ' DelegateQualityUpdate only when the result is
                                                ' reported.
                                                myTagQualityUpdateListTemp.Add(myItem(13))

                                                Dim myUseWriteTagResult As Boolean = myItem(14)
                                                myUseWriteTagsResultIndexList.Add(myUseWriteTagResult)

                                                ' The write-tags index and guid are stored on the
                                                ' OPC UA data object as well as in the separate list
                                                ' used for the result.
                                                If myUseWriteTagResult Then
                                                    Dim myIndex As Int32 = myItem(15)
                                                    Dim myGuid As String = myItem(16)
                                                    ' Copying the write-tags details onto the OPC UA
                                                    ' data object lets one object carry both answers. On
                                                    ' a placeholder object they are set, but its
                                                    ' callback is not used because its flag is False.
                                                    myOPCUAWriteData.UseWriteTagsResult = myUseWriteTagResult
                                                    myOPCUAWriteData.writeTagsIndex = myIndex
                                                    myOPCUAWriteData.writeTagsGuid = myGuid
                                                    Dim myWriteIndexAndGuid As New ClassIndexAndGuid(myIndex, myGuid)
                                                    myWriteIndexAndGuidListTemp.Add(myWriteIndexAndGuid)
                                                Else
                                                    ' Nothing keeps the list aligned. It is read only
                                                    ' where the matching flag is True.
                                                    myWriteIndexAndGuidListTemp.Add(Nothing)
                                                End If

                                                ' Added last, so its position matches the item and
                                                ' value appended above.
                                                myOPCUAWriteDataListTemp.Add(myOPCUAWriteData)
                                            Else


                                                ' When the address is missing from the write index,
                                                ' the write fails with a Bad status, result code 21
                                                ' and a Bad quality update.
                                                If myItem(11) Then
                                                    Try
                                                        Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                        If myOpcWriteData.okToUse Then
                                                            CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                        End If
                                                    Catch

                                                    End Try
                                                End If

                                                Dim myUseWriteTagFlag As Boolean = myItem(14)
                                                If myUseWriteTagFlag Then
                                                    Dim myIndex As Int32 = myItem(15)
                                                    Dim myGuid As String = myItem(16)
                                                    ' The missing-address case answers with code 21 even
                                                    ' when the device is online, because the write index
                                                    ' has no group and item positions for the address.
                                                    SetWriteTagsResult(myUseWriteTagFlag, myGuid, myIndex, 21)
                                                End If

                                                Try
                                                    CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                                Catch
                                                End Try
                                                If FENREVELTransactionLogging Then
                                                    builder.AppendLine("Write to ABLogixItem Address: " & myWriteCommand & " Address was not found in index list: Time: " & PresentTimePart)
                                                End If
                                                If Not m_SystemErrorABLogixWriteItemList.ContainsKey(myWriteCommand) Then
                                                    m_SystemErrorABLogixWriteItemList.Add(myWriteCommand, myWriteCommand)
                                                    ' The text is the same in all three driver branches.
                                                    ' Only the source name passed to the logger differs.
                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "ABLogix", m_Name, "Write-" & myWriteCommand, 1, "Addresss was not found in write index", False, False, "", New StackFrame(0, True))
                                                End If
                                                ' This alarm is queued on every occurrence, while
                                                ' the system error above is logged only once per
                                                ' address.
                                                If IncludeOPCErrorsInAlarms Then
                                                    Dim myAlarm As ClassAlarmToProcess
                                                    If TimeStampIsUTC Then
                                                        ' Every missing address on this channel shares the
                                                        ' alarm id ending in _Write-002. Only the message
                                                        ' text names the address.
                                                        myAlarm = New ClassAlarmToProcess(m_Name & "_Write-002", "OPC", "Communications", 0, m_Name & " " & myWriteCommand & " was not found in write index", True, 0, DateTime.UtcNow, 0, False, True)
                                                    Else
                                                        myAlarm = New ClassAlarmToProcess(m_Name & "_Write-002", "OPC", "Communications", 0, m_Name & " " & myWriteCommand & " was not found in write index", True, 0, DateTime.Now, 0, False, True)
                                                    End If
                                                    ' Each alarm in this routine is enqueued under a
                                                    ' SyncLock on the queue object itself, so these
                                                    ' enqueues are serialized with any other code that
                                                    ' locks the same object.
                                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                                    End SyncLock
                                                End If
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' An exception while handling one write ends only that
                                        ' write. It is reported with a Bad status, result code 10
                                        ' and a Bad quality update, and the loop carries on with
                                        ' the next entry. Unlike the cases above, this log and
                                        ' alarm are raised every time.
                                        StepNumber = 16
                                        ' A second Try wraps the reporting, so a failure while
                                        ' answering cannot escape to the outer Catch and stop the
                                        ' remaining entries.
                                        Try

                                            If myItem(11) Then
                                                StepNumber = 17
                                                Try
                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                    If myOpcWriteData.okToUse Then
                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                    End If
                                                Catch
                                                End Try
                                            End If
                                            StepNumber = 18
                                            ' Index 14 is read again here. If the entry itself is
                                            ' malformed this throws as well, and the surrounding
                                            ' Try ends the reporting for this entry.
                                            Dim myUseWriteTagFlag As Boolean = myItem(14)
                                            If myUseWriteTagFlag Then
                                                StepNumber = 19
                                                Dim myIndex As Int32 = myItem(15)
                                                Dim myGuid As String = myItem(16)
                                                SetWriteTagsResult(myUseWriteTagFlag, myGuid, myIndex, 10)
                                            End If

                                            Try
                                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try
                                            If FENREVELTransactionLogging Then
                                                builder.AppendLine("*** Write to ABLogixItem Address: " & myAddress & " Exception: " & ex.Message)
                                            End If
                                            ' The address here is "Unknown Address" when the
                                            ' failure came before the address was read from the
                                            ' entry.
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Write - 003", 3, myAddress & " Exception: " & ex.Message, False, True, myAddress, New StackFrame(0, True))

                                            ' The Write-003 alarm id is shared by all exception
                                            ' cases on this channel. The message carries the
                                            ' address and the exception text.
                                            If IncludeOPCErrorsInAlarms Then
                                                Dim myAlarm As ClassAlarmToProcess
                                                If TimeStampIsUTC Then
                                                    myAlarm = New ClassAlarmToProcess(m_Name & "_Write-003", "OPC", "Communications", 0, m_Name & " " & myAddress & " Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                                                Else
                                                    myAlarm = New ClassAlarmToProcess(m_Name & "_Write-003", "OPC", "Communications", 0, m_Name & " " & myAddress & " Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                                                End If
                                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                                End SyncLock
                                            End If
                                        Catch
                                        End Try
                                    End Try
                                Next

                                'Write Values
                                If myVariantListTemp.Count > 0 Then
                                    ' An exception thrown by Device.Write in bulk mode is not
                                    ' caught inside the lock. It reaches the outer Catch with this
                                    ' step number, and the rest of the tick, including value
                                    ' processing and on-demand reads, is skipped.
                                    StepNumber = 20
                                    ' The write step runs only when every item in the batch has
                                    ' its value.
                                    If myItemsForWriteListTemp.Count = myVariantListTemp.Count Then
                                        ' Single-write mode sends each value with its own
                                        ' Item.Write call. Success is reported as soon as Write
                                        ' returns without throwing.
                                        If m_SingleWrite = True Then
                                            StepNumber = 21
                                            ' One index walks all seven parallel lists together,
                                            ' which is why they must stay the same length.
                                            For myTagIndex As Int32 = 0 To myVariantListTemp.Count - 1
                                                ' The flag separates a failing Write from a failure
                                                ' in the reporting or Read that follows it. Only a
                                                ' failing Write is answered with code 20.
                                                Dim myWriteSucceeded As Boolean = False
                                                Try
                                                    Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Logix.Item = myItemsForWriteListTemp(myTagIndex)
                                                    ' Item.Write is judged only by whether it throws. No
                                                    ' result object is checked in single-write mode.
                                                    myItem1.Write(myVariantListTemp(myTagIndex))
                                                    myWriteSucceeded = True
                                                    ' Good is reported per item as soon as its own Write
                                                    ' returns, before the next item in the batch is
                                                    ' written.
                                                    If myUseOPCUAWriteDataListTemp(myTagIndex) Then
                                                        Try
                                                            Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(myTagIndex)
                                                            If myOpcWriteData.okToUse Then
                                                                CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                                                            End If
                                                        Catch

                                                        End Try
                                                    End If
                                                    Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(myTagIndex)
                                                    If myUseWriteTagFlag Then
                                                        Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(myTagIndex)
                                                        SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 0)
                                                    End If
                                                    Try
                                                        CType(myTagQualityUpdateListTemp(myTagIndex), DelegateQualityUpdate).Invoke(True)
                                                    Catch
                                                    End Try
                                                    ' The item is read back from the controller straight
                                                    ' after its own write.
                                                    If m_ReadAfterWrite = True Then
                                                        ' If this Read throws, the Catch sees
                                                        ' myWriteSucceeded already True, so nothing further
                                                        ' is reported or logged for the item.
                                                        myItem1.Read()
                                                    End If
                                                Catch ex As Exception
                                                    If Not myWriteSucceeded Then
                                                        Try
                                                            If myUseOPCUAWriteDataListTemp(myTagIndex) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(myTagIndex)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End If
                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(myTagIndex)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(myTagIndex)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 20)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(myTagIndex), DelegateQualityUpdate).Invoke(False)
                                                            Catch
                                                            End Try
                                                            ' The item is fetched again from the list so that
                                                            ' its HWTagName, rather than the queued address,
                                                            ' names the fault.
                                                            Dim myFailedItem As AutomatedSolutions.ASCommStd.AB.Logix.Item = myItemsForWriteListTemp(myTagIndex)
                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Error writing to AB Address " & myFailedItem.HWTagName & " Exception: " & ex.Message)
                                                            End If
                                                            ' This log is written on every failed single write
                                                            ' and does not touch
                                                            ' m_SystemErrorABLogixWriteItemList.
                                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "ABLogix", m_Name, "Write-" & myFailedItem.HWTagName, 1, "Error writing to AB Address " & myFailedItem.HWTagName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                        Catch
                                                        End Try
                                                    End If
                                                End Try
                                            Next
                                        Else
                                            ' Bulk mode sends the whole batch in one Device.Write
                                            ' call. Results are matched to items by position.
                                            Dim myDeviceWriteResultList As New List(Of AutomatedSolutions.ASCommStd.Result)
                                            ' The item and value arrays come from the parallel
                                            ' lists, so position n in each refers to the same
                                            ' write. The result list is then read by position.
                                            myABLogixDevice.Write(myItemsForWriteListTemp.Cast(Of AutomatedSolutions.ASCommStd.AB.Logix.Item).ToArray, myVariantListTemp.ToArray, myDeviceWriteResultList)
                                            ' Results are matched by position only when there is
                                            ' exactly one result per item.
                                            If myDeviceWriteResultList IsNot Nothing AndAlso myDeviceWriteResultList.Count = myItemsForWriteListTemp.Count Then

                                                ' With three items and three results, result 0
                                                ' answers the first write, result 1 the second, and
                                                ' so on.
                                                For rcount As Int32 = 0 To myDeviceWriteResultList.Count - 1
                                                    ' Each result has its own Try, so a throwing
                                                    ' SetWriteTagsResult for one item does not skip the
                                                    ' others.
                                                    Try
                                                        StepNumber = 22
                                                        ' A good result clears any earlier write fault for
                                                        ' this item's HWTagName. It then reports Good to the
                                                        ' OPC UA caller, result code 0 and a Good quality
                                                        ' update.
                                                        If myDeviceWriteResultList(rcount).IsOK Then
                                                            ' The Count test skips fetching the item when no
                                                            ' write faults are outstanding.
                                                            If m_SystemErrorABLogixWriteItemList.Count > 0 Then
                                                                Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Logix.Item = myItemsForWriteListTemp(rcount)
                                                                If m_SystemErrorABLogixWriteItemList.ContainsKey(myItem1.HWTagName) Then
                                                                    m_SystemErrorABLogixWriteItemList.Remove(myItem1.HWTagName)
                                                                    FENREVELLogs.LogSystemError(0, False, "ABLogix", m_Name, "Write-" & myItem1.HWTagName, 1, "Success writing to AB Address " & myItem1.HWTagName, False, False, "")
                                                                End If
                                                            End If

                                                            If myUseOPCUAWriteDataListTemp(rcount) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(rcount)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                                                                    End If
                                                                Catch

                                                                End Try
                                                            End If
                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(rcount)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(rcount)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 0)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(rcount), DelegateQualityUpdate).Invoke(True)
                                                            Catch

                                                            End Try

                                                        Else

                                                            ' The device rejected this item. The fault is logged
                                                            ' once per HWTagName, and the caller gets a Bad
                                                            ' status, result code 20 and a Bad quality update.
                                                            Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Logix.Item = myItemsForWriteListTemp(rcount)
                                                            ' Bulk faults are keyed by HWTagName, while the
                                                            ' offline and missing-address branches key on the
                                                            ' queued address. The two match only when the
                                                            ' address string equals the item's HWTagName.
                                                            If Not m_SystemErrorABLogixWriteItemList.ContainsKey(myItem1.HWTagName) Then
                                                                m_SystemErrorABLogixWriteItemList.Add(myItem1.HWTagName, myItem1.HWTagName)
                                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "ABLogix", m_Name, "Write-" & myItem1.HWTagName, 1, "Error writing to AB Address " & myItem1.HWTagName, False, False, "", New StackFrame(0, True))
                                                            End If

                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Error writing to AB Address " & myItem1.HWTagName)
                                                            End If

                                                            If myUseOPCUAWriteDataListTemp(rcount) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(rcount)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End If


                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(rcount)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(rcount)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 20)
                                                            End If

                                                            Try
                                                                CType(myTagQualityUpdateListTemp(rcount), DelegateQualityUpdate).Invoke(False)
                                                            Catch

                                                            End Try
                                                        End If

                                                    Catch ex As Exception
                                                    End Try
                                                Next
                                            End If

                                            ' Read-back covers every item in the batch, whatever
                                            ' its write result was.
                                            If m_ReadAfterWrite = True Then
                                                ' Read-back walks the item list, not the results, so
                                                ' it also runs when the result count did not match.
                                                For myTagIndex As Int32 = 0 To myVariantListTemp.Count - 1
                                                    Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Logix.Item = myItemsForWriteListTemp(myTagIndex)
                                                    ' An exception from Read leaves the SyncLock, which
                                                    ' releases the write-index lock, and then reaches
                                                    ' the outer Catch.
                                                    myItem1.Read()
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End SyncLock
                        ' Reaching the licensed branch clears a previously raised licence error
                        ' once and queues the matching clear alarm.
                        If m_SystemErrorABLogixLicense01 Then
                            ' Reached for any non-empty snapshot while licensed, whether or not
                            ' the write index held anything, so a restored licence clears the
                            ' error on the next tick that has queued writes.
                            m_SystemErrorABLogixLicense01 = False
                            FENREVELLogs.LogSystemError(0, False, "ABLogix", m_Name, "License - 001", 1, "AB Logix Licensed", False, False, "")
                            If IncludeOPCErrorsInAlarms Then
                                Dim myAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    ' The sixth argument is False on clear alarms and True on the
                                    ' matching raise alarms, such as the Not Licensed alarm that
                                    ' shares this id.
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Licensed", False, 0, DateTime.UtcNow, 0, False, True)
                                Else
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Licensed", False, 0, DateTime.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                End SyncLock
                            End If
                        End If
                    Else
                        ' Unlicensed: nothing is sent to the controller. Every queued write is
                        ' answered at once with result code 22 and a Bad quality update.
                        For Each myItem() As Object In myWriteValues
                            Try
                                StepNumber = 23

                                If myItem(11) Then
                                    Try
                                        Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                        If myOpcWriteData.okToUse Then
                                            ' This Bad code is used only for the unlicensed case
                                            ' and differs from the device failure code above.
                                            CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H81100000UI, StatusCode), False)
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' Unlicensed entries are answered directly from the queued entry,
                                ' because nothing was looked up in the write index.
                                Dim myUseWriteTag As Boolean = myItem(14)
                                If myUseWriteTag Then
                                    Dim myIndex As Int32 = myItem(15)
                                    Dim myGuid As String = myItem(16)
                                    SetWriteTagsResult(myUseWriteTag, myGuid, myIndex, 22)
                                End If

                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                            Catch ex As Exception
                            End Try
                        Next
                        ' The licence flag latches, so the error and alarm are raised once per
                        ' unlicensed period rather than on every tick.
                        If Not m_SystemErrorABLogixLicense01 Then
                            ' Set before logging, so if the logger throws, the next tick still
                            ' sees the flag and does not log the error again.
                            m_SystemErrorABLogixLicense01 = True
                            If FENREVELTransactionLogging Then
                                builder.AppendLine("*** AB Logix Not Licensed")
                            End If
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "ABLogix", m_Name, "License - 001", 1, "AB Logix Not Licensed", False, False, "", New StackFrame(0, True))
                            If IncludeOPCErrorsInAlarms Then
                                Dim myAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Not Licensed", True, 0, DateTime.UtcNow, 0, False, True)
                                Else
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Not Licensed", True, 0, DateTime.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                End SyncLock
                            End If
                        End If
                    End If
                End If


                ' Same flow as the AB Logix writes above, using the Legacy item types, the AB
                ' Classic error list and the AB Classic licence flag.
                If m_Driver = DriverTypes.ABClassic Then
                    ' As for AB Logix, writes are allowed until the licence scan has run.
                    If FENREVELLicense.ABClassic_License Or FENREVELLicense.LicenseScanned = False Then
                        ' The same write-index dictionary serves all three drivers. The branch
                        ' taken depends only on m_Driver.
                        SyncLock m_WriteAddressesWithIndexList
                            If m_WriteAddressesWithIndexList.Count > 0 Then
                                StepNumber = 24
                                Dim myItemsForWriteListTemp As New List(Of Object)
                                Dim myVariantListTemp As New List(Of Object)
                                Dim myUseOPCUAWriteDataListTemp As New List(Of Object)
                                Dim myOPCUAWriteDataListTemp As New List(Of Object)
                                Dim myTagQualityUpdateListTemp As New List(Of Object)
                                Dim myUseWriteTagsResultIndexList As New List(Of Object)
                                Dim myWriteIndexAndGuidListTemp As New List(Of Object)
                                ' Each entry follows the same three-way path as in AB Logix:
                                ' offline, accepted into the lists, or missing from the write
                                ' index.
                                For Each myItem() As Object In myWriteValues

                                    Dim myAddress As String = "Unknown Address"
                                    Try


                                        Dim myWriteCommand As String = myItem(2)
                                        myAddress = myWriteCommand

                                        ' While offline, every write fails at once with a Bad
                                        ' status, result code 23 and a Bad quality update. The
                                        ' fault is logged once per address.
                                        If m_ChannelOffline Then

                                            ' The offline answer goes out before the offline fault
                                            ' is logged, so the caller is answered even if logging
                                            ' fails later in this entry.
                                            If myItem(11) Then
                                                Try
                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                    If myOpcWriteData.okToUse Then
                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                    End If
                                                Catch

                                                End Try
                                            End If

                                            Dim myUseWriteTagResult As Boolean = myItem(14)
                                            If myUseWriteTagResult Then
                                                Dim myIndex As Int32 = myItem(15)
                                                Dim myGuid As String = myItem(16)
                                                SetWriteTagsResult(myUseWriteTagResult, myGuid, myIndex, 23)
                                            End If
                                            Try
                                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try

                                            If FENREVELTransactionLogging Then
                                                builder.AppendLine("Write to Address: " & myWriteCommand & " Controller is Offline")
                                            End If
                                            If Not m_SystemErrorABClassicWriteItemList.ContainsKey(myWriteCommand) Then
                                                m_SystemErrorABClassicWriteItemList.Add(myWriteCommand, myWriteCommand)
                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "ABClassic", m_Name, "Write-" & myWriteCommand, 1, "Controller is Offline", False, False, "", New StackFrame(0, True))
                                            End If
                                        Else

                                            ' Only addresses already in the write index reach the
                                            ' controller. Anything else is failed with result code
                                            ' 21.
                                            If m_WriteAddressesWithIndexList.ContainsKey(myWriteCommand) Then
                                                ' The same group and item positions are used, but
                                                ' they index myABClassicDevice instead of the Logix
                                                ' device.
                                                Dim myGroupAndItem As ClassABGroupNumberAndItemNumber = m_WriteAddressesWithIndexList(myWriteCommand)

                                                Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myABClassicDevice.Groups(myGroupAndItem.GroupNumber).Items(myGroupAndItem.ItemNumber)

                                                If FENREVELTransactionLogging Then
                                                    builder.AppendLine("Write to ABClassicItem Address: " & myWriteCommand & " Time: " & PresentTimePart)
                                                End If
                                                ' Multi-element Legacy items take an Object array
                                                ' built element by element. Scalars and unlisted
                                                ' types pass through as they are.
                                                If myItem1.Elements > 1 Then
                                                    ' Uses the same type-name test as the AB Logix
                                                    ' branch. A new array type has to be added in all
                                                    ' three driver branches for them to behave alike.
                                                    Select Case myItem(4).GetType().ToString
                                                        Case "System.Boolean[]"
                                                            Dim myArray() As Boolean = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Double[]"
                                                            Dim myArray() As Double = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Single[]"
                                                            Dim myArray() As Single = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.String[]"
                                                            Dim myArray() As String = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Int32[]", "System.Integer[]"
                                                            Dim myArray() As Int32 = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Int16[]", "System.Short[]"
                                                            Dim myArray() As Int16 = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Int64[]", "System.Long[]"
                                                            Dim myArray() As Long = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case "System.Byte[]"
                                                            Dim myArray() As Byte = myItem(4)
                                                            Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                            For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                myValueArray(myIndex) = myArray(myIndex)
                                                            Next
                                                            myVariantListTemp.Add(myValueArray)
                                                        Case Else
                                                            myVariantListTemp.Add(myItem(4))
                                                    End Select
                                                Else
                                                    myVariantListTemp.Add(myItem(4))
                                                End If
                                                myItemsForWriteListTemp.Add(myItem1)


                                                ' A placeholder ClassOPCUAWriteData keeps the
                                                ' parallel lists aligned when no OPC UA caller is
                                                ' waiting.
                                                Dim myUseOPCUAWriteData As Boolean = myItem(11)
                                                ' The flag, the data object, the quality delegate
                                                ' and the write-tags slot are appended in the same
                                                ' order as in AB Logix, so the reporting below can
                                                ' index them the same way.
                                                myUseOPCUAWriteDataListTemp.Add(myUseOPCUAWriteData)
                                                Dim myOPCUAWriteData As ClassOPCUAWriteData
                                                If myUseOPCUAWriteData Then
                                                    myOPCUAWriteData = myItem(12)
                                                Else
                                                    myOPCUAWriteData = New ClassOPCUAWriteData
                                                End If

                                                myTagQualityUpdateListTemp.Add(myItem(13))

                                                Dim myUseWriteTagResult As Boolean = myItem(14)
                                                myUseWriteTagsResultIndexList.Add(myUseWriteTagResult)

                                                If myUseWriteTagResult Then
                                                    Dim myIndex As Int32 = myItem(15)
                                                    Dim myGuid As String = myItem(16)
                                                    myOPCUAWriteData.UseWriteTagsResult = myUseWriteTagResult
                                                    myOPCUAWriteData.writeTagsIndex = myIndex
                                                    myOPCUAWriteData.writeTagsGuid = myGuid
                                                    Dim myWriteIndexAndGuid As New ClassIndexAndGuid(myIndex, myGuid)
                                                    myWriteIndexAndGuidListTemp.Add(myWriteIndexAndGuid)
                                                Else
                                                    ' Nothing keeps the list aligned and is read only
                                                    ' where the flag is True.
                                                    myWriteIndexAndGuidListTemp.Add(Nothing)
                                                End If

                                                myOPCUAWriteDataListTemp.Add(myOPCUAWriteData)

                                            Else

                                                ' A missing address is answered at once and never
                                                ' appended to the lists, so it cannot affect how the
                                                ' rest of the batch is written.
                                                If myItem(11) Then
                                                    Try
                                                        Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                        If myOpcWriteData.okToUse Then
                                                            CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                        End If
                                                    Catch

                                                    End Try
                                                End If

                                                Dim myUseWriteTagFlag As Boolean = myItem(14)
                                                If myUseWriteTagFlag Then
                                                    Dim myIndex As Int32 = myItem(15)
                                                    Dim myGuid As String = myItem(16)
                                                    SetWriteTagsResult(myUseWriteTagFlag, myGuid, myIndex, 21)
                                                End If

                                                Try
                                                    CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                                Catch
                                                End Try
                                                If FENREVELTransactionLogging Then
                                                    builder.AppendLine("*** Write to ABClassicItem Address: " & myWriteCommand & " Address was not found in index list: Time: " & PresentTimePart)
                                                End If
                                                ' The once-per-address key goes into the AB Classic
                                                ' list, kept apart from the Logix and Siemens lists.
                                                If Not m_SystemErrorABClassicWriteItemList.ContainsKey(myWriteCommand) Then
                                                    m_SystemErrorABClassicWriteItemList.Add(myWriteCommand, myWriteCommand)
                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "ABClassic", m_Name, "Write-" & myWriteCommand, 1, "Addresss was not found in write index", False, False, "", New StackFrame(0, True))
                                                End If
                                                If IncludeOPCErrorsInAlarms Then
                                                    Dim myAlarm As ClassAlarmToProcess
                                                    If TimeStampIsUTC Then
                                                        myAlarm = New ClassAlarmToProcess(m_Name & "_Write-002", "OPC", "Communications", 0, m_Name & " " & myWriteCommand & " was not found in write index", True, 0, DateTime.UtcNow, 0, False, True)
                                                    Else
                                                        myAlarm = New ClassAlarmToProcess(m_Name & "_Write-002", "OPC", "Communications", 0, m_Name & " " & myWriteCommand & " was not found in write index", True, 0, DateTime.Now, 0, False, True)
                                                    End If
                                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                                    End SyncLock
                                                End If
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' An exception ends only this write: it gets result code
                                        ' 10 and a Write-003 log and alarm every time it happens.
                                        StepNumber = 25
                                        Try
                                            If myItem(11) Then
                                                Try
                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                    If myOpcWriteData.okToUse Then
                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                    End If
                                                Catch
                                                End Try
                                            End If
                                            Dim myUseWriteTagFlag As Boolean = myItem(14)
                                            If myUseWriteTagFlag Then
                                                Dim myIndex As Int32 = myItem(15)
                                                Dim myGuid As String = myItem(16)
                                                SetWriteTagsResult(myUseWriteTagFlag, myGuid, myIndex, 10)
                                            End If

                                            Try
                                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try

                                            If FENREVELTransactionLogging Then
                                                builder.AppendLine("*** Write to ABClassicItem Address: " & myAddress & " Exception: " & ex.Message)
                                            End If
                                            ' Logged under the DriverInterface source with 3 in
                                            ' the position where the per-driver write logs pass 1,
                                            ' and with the address passed a second time.
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Write - 003", 3, myAddress & " Exception: " & ex.Message, False, True, myAddress, New StackFrame(0, True))
                                            If IncludeOPCErrorsInAlarms Then
                                                Dim myAlarm As ClassAlarmToProcess
                                                If TimeStampIsUTC Then
                                                    myAlarm = New ClassAlarmToProcess(m_Name & "_Write-003", "OPC", "Communications", 0, m_Name & " " & myAddress & " Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                                                Else
                                                    myAlarm = New ClassAlarmToProcess(m_Name & "_Write-003", "OPC", "Communications", 0, m_Name & " " & myAddress & " Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                                                End If
                                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                                End SyncLock
                                            End If

                                        Catch

                                        End Try
                                    End Try
                                Next


                                'Write Values
                                If myVariantListTemp.Count > 0 Then
                                    ' The write step runs only when every item in the batch has
                                    ' its value.
                                    If myItemsForWriteListTemp.Count = myVariantListTemp.Count Then
                                        StepNumber = 26
                                        ' Each value is written separately, and success is assumed
                                        ' once Write returns.
                                        If m_SingleWrite = True Then
                                            ' This is writing single data
                                            For myTagIndex As Int32 = 0 To myVariantListTemp.Count - 1
                                                ' As in AB Logix, this flag tells a failed Write
                                                ' apart from a failure that happens after a
                                                ' successful Write.
                                                Dim myWriteSucceeded As Boolean = False
                                                Try
                                                    Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myItemsForWriteListTemp(myTagIndex)
                                                    myItem1.Write(myVariantListTemp(myTagIndex))
                                                    myWriteSucceeded = True
                                                    ' Good is reported right after this item's Write,
                                                    ' even if later items in the batch fail.
                                                    If myUseOPCUAWriteDataListTemp(myTagIndex) Then
                                                        Try
                                                            Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(myTagIndex)
                                                            If myOpcWriteData.okToUse Then
                                                                CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                                                            End If
                                                        Catch
                                                        End Try
                                                    End If
                                                    Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(myTagIndex)
                                                    If myUseWriteTagFlag Then
                                                        Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(myTagIndex)
                                                        SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 0)
                                                    End If

                                                    Try
                                                        CType(myTagQualityUpdateListTemp(myTagIndex), DelegateQualityUpdate).Invoke(True)
                                                    Catch
                                                    End Try


                                                    If m_ReadAfterWrite = True Then
                                                        myItem1.Read()
                                                    End If

                                                Catch ex As Exception
                                                    ' Only a failing Write is answered as failed. A
                                                    ' later Read failure for the same item leaves its
                                                    ' Good answer in place.
                                                    If Not myWriteSucceeded Then
                                                        Try
                                                            If myUseOPCUAWriteDataListTemp(myTagIndex) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(myTagIndex)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End If
                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(myTagIndex)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(myTagIndex)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 20)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(myTagIndex), DelegateQualityUpdate).Invoke(False)
                                                            Catch
                                                            End Try
                                                            Dim myFailedItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myItemsForWriteListTemp(myTagIndex)
                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Error writing to AB Address " & myFailedItem.HWTagName & " Exception: " & ex.Message)
                                                            End If
                                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "ABClassic", m_Name, "Write-" & myFailedItem.HWTagName, 1, "Error writing to AB Address " & myFailedItem.HWTagName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                        Catch
                                                        End Try
                                                    End If
                                                End Try
                                            Next
                                        Else
                                            ' Bulk write for the batch. Results are paired with
                                            ' items by position only when their counts match.
                                            Dim myDeviceWriteResultList As New List(Of AutomatedSolutions.ASCommStd.Result)
                                            ' The Object list is cast element by element to Legacy
                                            ' items. An element of another type would throw in
                                            ' Cast before the device is called.
                                            myABClassicDevice.Write(myItemsForWriteListTemp.Cast(Of AutomatedSolutions.ASCommStd.AB.Legacy.Item).ToArray, myVariantListTemp.ToArray, myDeviceWriteResultList)
                                            ' When the result count differs from the item count,
                                            ' no per-item answers are made from the results.
                                            If myDeviceWriteResultList IsNot Nothing AndAlso myDeviceWriteResultList.Count = myItemsForWriteListTemp.Count Then

                                                For rcount As Int32 = 0 To myDeviceWriteResultList.Count - 1
                                                    Try
                                                        StepNumber = 27
                                                        ' Success clears any logged write fault for this
                                                        ' HWTagName and reports Good with result code 0.
                                                        If myDeviceWriteResultList(rcount).IsOK Then
                                                            ' A success clears only a fault keyed by this item's
                                                            ' HWTagName. Faults keyed by another form of the
                                                            ' address stay listed.
                                                            If m_SystemErrorABClassicWriteItemList.Count > 0 Then
                                                                Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myItemsForWriteListTemp(rcount)
                                                                If m_SystemErrorABClassicWriteItemList.ContainsKey(myItem1.HWTagName) Then
                                                                    m_SystemErrorABClassicWriteItemList.Remove(myItem1.HWTagName)
                                                                    FENREVELLogs.LogSystemError(0, False, "ABClassic", m_Name, "Write-" & myItem1.HWTagName, 1, "Success writing to AB Address " & myItem1.HWTagName, False, False, "")
                                                                End If
                                                            End If

                                                            If myUseOPCUAWriteDataListTemp(rcount) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(rcount)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                                                                    End If
                                                                Catch

                                                                End Try
                                                            End If
                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(rcount)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(rcount)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 0)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(rcount), DelegateQualityUpdate).Invoke(True)
                                                            Catch
                                                            End Try


                                                        Else

                                                            ' A rejected item is logged once per HWTagName and
                                                            ' answered with a Bad status and result code 20.
                                                            Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myItemsForWriteListTemp(rcount)
                                                            ' The first rejection of an HWTagName logs the
                                                            ' fault. Later rejections find the key already
                                                            ' listed and only answer the caller.
                                                            If Not m_SystemErrorABClassicWriteItemList.ContainsKey(myItem1.HWTagName) Then
                                                                m_SystemErrorABClassicWriteItemList.Add(myItem1.HWTagName, myItem1.HWTagName)
                                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "ABClassic", m_Name, "Write-" & myItem1.HWTagName, 1, "Error writing to AB Address " & myItem1.HWTagName, False, False, "", New StackFrame(0, True))
                                                            End If

                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Error writing to AB Address " & myItem1.HWTagName)
                                                            End If

                                                            If myUseOPCUAWriteDataListTemp(rcount) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(rcount)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End If

                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(rcount)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(rcount)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 20)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(rcount), DelegateQualityUpdate).Invoke(False)
                                                            Catch
                                                            End Try
                                                        End If

                                                    Catch ex As Exception
                                                    End Try
                                                Next
                                            End If


                                            ' All items in the batch are read back, including
                                            ' those the device rejected.
                                            If m_ReadAfterWrite = True Then
                                                ' Every item in the batch is read, including those
                                                ' with no matching result.
                                                For myTagIndex As Int32 = 0 To myVariantListTemp.Count - 1
                                                    Dim myItem1 As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myItemsForWriteListTemp(myTagIndex)
                                                    myItem1.Read()
                                                Next
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End SyncLock

                        ' The licence error, if raised earlier, is cleared once here, together
                        ' with its clear alarm.
                        If m_SystemErrorABClassicLicense01 Then
                            m_SystemErrorABClassicLicense01 = False
                            FENREVELLogs.LogSystemError(0, False, "ABClassic", m_Name, "License - 001", 1, "AB Classic Licensed", False, False, "")
                            If IncludeOPCErrorsInAlarms Then
                                Dim myAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Licensed", False, 0, DateTime.UtcNow, 0, False, True)
                                Else
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Licensed", False, 0, DateTime.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                End SyncLock
                            End If
                        End If
                    Else
                        ' Unlicensed: nothing is sent. Each write is answered with the unlicensed
                        ' Bad code, result code 22 and a Bad quality update.
                        For Each myItem() As Object In myWriteValues
                            ' StepNumber is set before the per-entry Try, so it reads 28 for every
                            ' unlicensed entry, including one whose reporting threw and was
                            ' swallowed.
                            StepNumber = 28
                            Try


                                If myItem(11) Then
                                    Try
                                        Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                        If myOpcWriteData.okToUse Then
                                            CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H81100000UI, StatusCode), False)
                                        End If
                                    Catch
                                    End Try
                                End If
                                ' The unlicensed answer uses code 22 no matter whether the address
                                ' exists in the write index.
                                Dim myUseWriteTag As Boolean = myItem(14)
                                If myUseWriteTag Then
                                    Dim myIndex As Int32 = myItem(15)
                                    Dim myGuid As String = myItem(16)
                                    SetWriteTagsResult(myUseWriteTag, myGuid, myIndex, 22)
                                End If
                                Try
                                    CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                Catch
                                End Try
                            Catch ex As Exception
                            End Try
                        Next
                        ' The licence error latches and is raised once until a licensed run clears
                        ' it.
                        If Not m_SystemErrorABClassicLicense01 Then
                            ' Set before the log call, so a failing logger cannot cause the error
                            ' to be raised again on the next tick.
                            m_SystemErrorABClassicLicense01 = True
                            If FENREVELTransactionLogging Then
                                builder.AppendLine("*** AB Classic Not Licensed")
                            End If
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "ABClassic", m_Name, "License - 001", 1, "AB Classic Not Licensed", False, False, "", New StackFrame(0, True))
                            If IncludeOPCErrorsInAlarms Then
                                Dim myAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Not Licensed", True, 0, DateTime.UtcNow, 0, False, True)
                                Else
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Not Licensed", True, 0, DateTime.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                End SyncLock
                            End If
                        End If
                    End If
                End If
                ' Same flow as the AB Logix writes, with two differences: S7 strings are
                ' truncated, and single-item batches always use Item.Write.
                If m_Driver = DriverTypes.Siemens Then
                    If FENREVELLicense.Siemens_License Or FENREVELLicense.LicenseScanned = False Then
                        ' The write-index lock is held across the Siemens batch build and send as
                        ' well, so the stored positions cannot change mid-batch.
                        SyncLock m_WriteAddressesWithIndexList
                            If m_WriteAddressesWithIndexList.Count > 0 Then
                                StepNumber = 29
                                Dim myItemsForWriteListTemp As New List(Of Object)
                                Dim myVariantListTemp As New List(Of Object)
                                Dim myUseOPCUAWriteDataListTemp As New List(Of Object)
                                Dim myOPCUAWriteDataListTemp As New List(Of Object)
                                Dim myTagQualityUpdateListTemp As New List(Of Object)
                                Dim myUseWriteTagsResultIndexList As New List(Of Object)
                                Dim myWriteIndexAndGuidListTemp As New List(Of Object)
                                ' Siemens entries follow the same three-way path, with string
                                ' truncation as the extra step for accepted writes.
                                For Each myItem() As Object In myWriteValues

                                    Dim myAddress As String = "Unknown Address"
                                    Try

                                        Dim myWriteCommand As String = myItem(2)
                                        myAddress = myWriteCommand

                                        ' While offline, every write fails at once with result
                                        ' code 23. The fault is logged once per address in the
                                        ' Siemens error list.
                                        If m_ChannelOffline Then

                                            ' Offline answers go out without touching
                                            ' mySiemensDevice, so they work even when the device
                                            ' object is Nothing.
                                            If myItem(11) Then
                                                Try
                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                    If myOpcWriteData.okToUse Then
                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                    End If
                                                Catch

                                                End Try
                                            End If

                                            Dim myUseWriteTagResult As Boolean = myItem(14)
                                            If myUseWriteTagResult Then
                                                Dim myIndex As Int32 = myItem(15)
                                                Dim myGuid As String = myItem(16)
                                                SetWriteTagsResult(myUseWriteTagResult, myGuid, myIndex, 23)
                                            End If
                                            Try
                                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try
                                            If FENREVELTransactionLogging Then
                                                builder.AppendLine("Write to Address: " & myWriteCommand & " Controller is Offline")
                                            End If
                                            ' The Siemens fault list is separate from the AB
                                            ' lists, so the same address text can be listed for
                                            ' more than one driver.
                                            If Not m_SystemErrorSiemensWriteItemList.ContainsKey(myWriteCommand) Then
                                                m_SystemErrorSiemensWriteItemList.Add(myWriteCommand, myWriteCommand)
                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "Siemens", m_Name, "Write-" & myWriteCommand, 1, "Controller is Offline", False, False, "", New StackFrame(0, True))
                                            End If
                                        Else

                                            ' Addresses missing from the write index are failed
                                            ' with result code 21 and are not sent.
                                            If m_WriteAddressesWithIndexList.ContainsKey(myWriteCommand) Then
                                                Dim myGroupAndItem As ClassABGroupNumberAndItemNumber = m_WriteAddressesWithIndexList(myWriteCommand)

                                                ' The S7 item comes from the same stored positions,
                                                ' applied to mySiemensDevice. The position class is
                                                ' the same one used for the AB drivers.
                                                Dim myItem1 As AutomatedSolutions.ASCommStd.SI.S7.Item = mySiemensDevice.Groups(myGroupAndItem.GroupNumber).Items(myGroupAndItem.ItemNumber)

                                                If FENREVELTransactionLogging Then
                                                    builder.AppendLine("Write to SiemensItem Address: " & myWriteCommand & " Time: " & PresentTimePart)
                                                End If


                                                ' S7 string items are cut to the item's StringLength
                                                ' before writing. For example, StringLength 10 and
                                                ' "ABCDEFGHIJKL" gives "ABCDEFGHIJ". A non-string
                                                ' value is converted to text first. A Nothing value
                                                ' throws on Length and is reported through the catch
                                                ' below with result code 10.
                                                If myItem1.HWDataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.[String] Then
                                                    If FENREVELTransactionLogging Then
                                                        builder.Append(" Write to string ")
                                                    End If
                                                    ' Late-bound conversion to String, so a number such
                                                    ' as 42 becomes "42" before the length test.
                                                    Dim myValue As String = myItem(4)
                                                    ' A StringLength of 0 cuts any non-empty string to
                                                    ' "", because any length above 0 exceeds it.
                                                    If myValue.Length > myItem1.StringLength Then
                                                        myValue = myValue.Substring(0, myItem1.StringLength)
                                                    End If
                                                    ' Only the possibly shortened text is queued, so the
                                                    ' controller never receives more characters than the
                                                    ' item's StringLength.
                                                    myVariantListTemp.Add(myValue)
                                                    If FENREVELTransactionLogging Then
                                                        builder.AppendLine(myValue)
                                                    End If

                                                Else
                                                    ' Multi-element S7 items take an Object array copied
                                                    ' element by element. A single element is passed as
                                                    ' it is.
                                                    If myItem1.Elements > 1 Then
                                                        If FENREVELTransactionLogging Then
                                                            builder.AppendLine("Write to array")
                                                        End If
                                                        Select Case myItem(4).GetType().ToString
                                                            Case "System.Boolean[]"
                                                                Dim myArray() As Boolean = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.Double[]"
                                                                Dim myArray() As Double = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.Single[]"
                                                                Dim myArray() As Single = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.String[]"
                                                                Dim myArray() As String = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.Int32[]", "System.Integer[]"
                                                                Dim myArray() As Int32 = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.Int16[]", "System.Short[]"
                                                                Dim myArray() As Int16 = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.Int64[]", "System.Long[]"
                                                                Dim myArray() As Long = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case "System.Byte[]"
                                                                Dim myArray() As Byte = myItem(4)
                                                                Dim myValueArray(myArray.GetLength(0) - 1) As Object
                                                                For myIndex As Integer = 0 To myArray.GetLength(0) - 1
                                                                    myValueArray(myIndex) = myArray(myIndex)
                                                                Next
                                                                myVariantListTemp.Add(myValueArray)
                                                            Case Else
                                                                myVariantListTemp.Add(myItem(4))
                                                        End Select
                                                    Else
                                                        If FENREVELTransactionLogging Then
                                                            builder.Append("Write to value ")
                                                            ' A value whose ToString throws only changes the log
                                                            ' text. The write still goes ahead.
                                                            Try
                                                                builder.AppendLine(myItem(4).ToString)
                                                            Catch ex As Exception
                                                                builder.AppendLine("*** could not convert value to string ***")
                                                            End Try
                                                        End If

                                                        myVariantListTemp.Add(myItem(4))
                                                    End If
                                                End If
                                                ' The S7 item is appended only after the string or
                                                ' array conversion has succeeded, which keeps the
                                                ' item and value lists paired.
                                                myItemsForWriteListTemp.Add(myItem1)


                                                ' The placeholder for writes without an OPC UA
                                                ' caller keeps every parallel list the same length.
                                                Dim myUseOPCUAWriteData As Boolean = myItem(11)
                                                ' The remaining per-write fields are appended in the
                                                ' same order as in the AB branches, so the reporting
                                                ' code below matches theirs.
                                                myUseOPCUAWriteDataListTemp.Add(myUseOPCUAWriteData)
                                                Dim myOPCUAWriteData As ClassOPCUAWriteData
                                                If myUseOPCUAWriteData Then
                                                    myOPCUAWriteData = myItem(12)
                                                Else
                                                    myOPCUAWriteData = New ClassOPCUAWriteData
                                                End If

                                                myTagQualityUpdateListTemp.Add(myItem(13))

                                                Dim myUseWriteTagResult As Boolean = myItem(14)
                                                myUseWriteTagsResultIndexList.Add(myUseWriteTagResult)

                                                If myUseWriteTagResult Then
                                                    Dim myIndex As Int32 = myItem(15)
                                                    Dim myGuid As String = myItem(16)
                                                    myOPCUAWriteData.UseWriteTagsResult = myUseWriteTagResult
                                                    myOPCUAWriteData.writeTagsIndex = myIndex
                                                    myOPCUAWriteData.writeTagsGuid = myGuid
                                                    Dim myWriteIndexAndGuid As New ClassIndexAndGuid(myIndex, myGuid)
                                                    myWriteIndexAndGuidListTemp.Add(myWriteIndexAndGuid)
                                                Else
                                                    myWriteIndexAndGuidListTemp.Add(Nothing)
                                                End If

                                                myOPCUAWriteDataListTemp.Add(myOPCUAWriteData)
                                            Else
                                                ' A missing address is answered here and never
                                                ' appended, so the batch counts below cover only
                                                ' indexed addresses.
                                                If myItem(11) Then
                                                    Try
                                                        Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                        If myOpcWriteData.okToUse Then
                                                            CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                        End If
                                                    Catch

                                                    End Try
                                                End If

                                                Dim myUseWriteTagFlag As Boolean = myItem(14)
                                                If myUseWriteTagFlag Then
                                                    Dim myIndex As Int32 = myItem(15)
                                                    Dim myGuid As String = myItem(16)
                                                    SetWriteTagsResult(myUseWriteTagFlag, myGuid, myIndex, 21)
                                                End If

                                                Try
                                                    CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                                Catch
                                                End Try
                                                If FENREVELTransactionLogging Then
                                                    builder.AppendLine("*** Write to SiemensItem Address: " & myWriteCommand & " Address was not found in index list: Time: " & PresentTimePart)
                                                End If
                                                ' Logged once per address in the Siemens fault list.
                                                ' Only a successful bulk write for a matching
                                                ' HWTagName removes the key.
                                                If Not m_SystemErrorSiemensWriteItemList.ContainsKey(myWriteCommand) Then
                                                    m_SystemErrorSiemensWriteItemList.Add(myWriteCommand, myWriteCommand)
                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Siemens", m_Name, "Write-" & myWriteCommand, 1, "Addresss was not found in write index", False, False, "", New StackFrame(0, True))
                                                End If
                                                If IncludeOPCErrorsInAlarms Then
                                                    Dim myAlarm As ClassAlarmToProcess
                                                    If TimeStampIsUTC Then
                                                        myAlarm = New ClassAlarmToProcess(m_Name & "_Write-002", "OPC", "Communications", 0, m_Name & " " & myWriteCommand & " was not found in write index", True, 0, DateTime.UtcNow, 0, False, True)
                                                    Else
                                                        myAlarm = New ClassAlarmToProcess(m_Name & "_Write-002", "OPC", "Communications", 0, m_Name & " " & myWriteCommand & " was not found in write index", True, 0, DateTime.Now, 0, False, True)
                                                    End If
                                                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                                    End SyncLock
                                                End If
                                            End If
                                        End If

                                    Catch ex As Exception
                                        ' An exception ends only this write, which gets result
                                        ' code 10. The log and alarm are raised every time.
                                        StepNumber = 30
                                        Try
                                            If myItem(11) Then
                                                Try
                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                                    If myOpcWriteData.okToUse Then
                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                    End If
                                                Catch
                                                End Try
                                            End If
                                            Dim myUseWriteTagFlag As Boolean = myItem(14)
                                            If myUseWriteTagFlag Then
                                                Dim myIndex As Int32 = myItem(15)
                                                Dim myGuid As String = myItem(16)
                                                SetWriteTagsResult(myUseWriteTagFlag, myGuid, myIndex, 10)
                                            End If

                                            Try
                                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                                            Catch
                                            End Try

                                            If FENREVELTransactionLogging Then
                                                builder.AppendLine("*** Write to SiemensItem Address: " & myAddress & " Exception: " & ex.Message)
                                            End If
                                            ' The DriverInterface source and Write - 003 id are
                                            ' the same as in the AB branches, so exceptions from
                                            ' all three drivers share one log id.
                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Write - 003", 3, myAddress & " Exception: " & ex.Message, False, True, myAddress, New StackFrame(0, True))

                                            If IncludeOPCErrorsInAlarms Then
                                                Dim myAlarm As ClassAlarmToProcess
                                                If TimeStampIsUTC Then
                                                    myAlarm = New ClassAlarmToProcess(m_Name & "_Write-003", "OPC", "Communications", 0, m_Name & " " & myAddress & " Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                                                Else
                                                    myAlarm = New ClassAlarmToProcess(m_Name & "_Write-003", "OPC", "Communications", 0, m_Name & " " & myAddress & " Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                                                End If
                                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                                End SyncLock
                                            End If
                                        Catch
                                        End Try
                                    End Try
                                Next


                                'Write Values
                                If myVariantListTemp.Count > 0 Then
                                    ' The counts differ only if an entry threw after its value was
                                    ' added but before its item was added. The mismatch is logged
                                    ' in the Else branch below.
                                    If myItemsForWriteListTemp.Count = myVariantListTemp.Count Then
                                        StepNumber = 31
                                        ' A batch of one always goes through Item.Write, even when
                                        ' bulk writes are configured.
                                        If m_SingleWrite = True Or myItemsForWriteListTemp.Count = 1 Then
                                            ' This is writing single data
                                            For myTagIndex As Int32 = 0 To myVariantListTemp.Count - 1
                                                ' The flag is reset for every item, so one failure
                                                ' does not mark the next item as failed.
                                                Dim myWriteSucceeded As Boolean = False
                                                Try
                                                    Dim myItem1 As AutomatedSolutions.ASCommStd.SI.S7.Item = myItemsForWriteListTemp(myTagIndex)
                                                    ' These sub-step numbers narrow down which call
                                                    ' failed, but only if the failure reaches the outer
                                                    ' catch.
                                                    StepNumber = 311
                                                    myItem1.Write(myVariantListTemp(myTagIndex))
                                                    myWriteSucceeded = True
                                                    StepNumber = 312
                                                    If myUseOPCUAWriteDataListTemp(myTagIndex) Then
                                                        Try
                                                            Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(myTagIndex)
                                                            If myOpcWriteData.okToUse Then
                                                                CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                                                            End If
                                                        Catch

                                                        End Try
                                                    End If
                                                    ' The write-tags slot for this item is used only
                                                    ' when its flag is True. A Nothing slot is never
                                                    ' dereferenced when the flag is False.
                                                    Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(myTagIndex)
                                                    If myUseWriteTagFlag Then
                                                        Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(myTagIndex)
                                                        SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 0)
                                                    End If


                                                    Try
                                                        CType(myTagQualityUpdateListTemp(myTagIndex), DelegateQualityUpdate).Invoke(True)
                                                    Catch
                                                    End Try


                                                    ' Read-back here follows each item's own write,
                                                    ' unlike bulk mode, which reads the batch after all
                                                    ' results are handled.
                                                    If m_ReadAfterWrite = True Then
                                                        StepNumber = 313
                                                        myItem1.Read()
                                                    End If

                                                Catch ex As Exception
                                                    ' A Write failure is answered with code 20 and a Bad
                                                    ' quality update, while a Read failure after a good
                                                    ' Write is swallowed with no further report.
                                                    If Not myWriteSucceeded Then
                                                        Try
                                                            If myUseOPCUAWriteDataListTemp(myTagIndex) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(myTagIndex)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End If
                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(myTagIndex)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(myTagIndex)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 20)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(myTagIndex), DelegateQualityUpdate).Invoke(False)
                                                            Catch
                                                            End Try
                                                            ' Fetched again so that the log names the item's
                                                            ' HWTagName rather than the queued address.
                                                            Dim myFailedItem As AutomatedSolutions.ASCommStd.SI.S7.Item = myItemsForWriteListTemp(myTagIndex)
                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Error writing to Siemens Address " & myFailedItem.HWTagName & " Exception: " & ex.Message)
                                                            End If
                                                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Siemens", m_Name, "Write-" & myFailedItem.HWTagName, 1, "Error writing to Siemens Address " & myFailedItem.HWTagName & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                        Catch
                                                        End Try
                                                    End If
                                                End Try
                                            Next

                                        Else
                                            ' Reached only when bulk writes are configured and the
                                            ' batch holds at least two items.
                                            StepNumber = 314
                                            Dim myDeviceWriteResultList As New List(Of AutomatedSolutions.ASCommStd.Result)
                                            ' Bulk write for the batch. Results are paired with
                                            ' items by position only when their counts match.
                                            mySiemensDevice.Write(myItemsForWriteListTemp.Cast(Of AutomatedSolutions.ASCommStd.SI.S7.Item).ToArray, myVariantListTemp.ToArray, myDeviceWriteResultList)
                                            StepNumber = 32
                                            ' Per-item answers are made only when the device
                                            ' returned exactly one result per item. With any other
                                            ' count, no callbacks come from this block.
                                            If myDeviceWriteResultList IsNot Nothing AndAlso myDeviceWriteResultList.Count = myItemsForWriteListTemp.Count Then

                                                For rcount As Int32 = 0 To myDeviceWriteResultList.Count - 1
                                                    Try
                                                        ' Success clears any logged write fault for this
                                                        ' HWTagName and reports Good with result code 0.
                                                        If myDeviceWriteResultList(rcount).IsOK Then
                                                            ' Only the Siemens branch writes each successful
                                                            ' bulk item to the transaction buffer.
                                                            If FENREVELTransactionLogging Then
                                                                Dim myItem1 As AutomatedSolutions.ASCommStd.SI.S7.Item = myItemsForWriteListTemp(rcount)
                                                                builder.AppendLine("Write Successful for item " & myItem1.HWTagName)
                                                            End If

                                                            ' The Count test avoids the lookup when no Siemens
                                                            ' write faults are outstanding.
                                                            If m_SystemErrorSiemensWriteItemList.Count > 0 Then
                                                                Dim myItem1 As AutomatedSolutions.ASCommStd.SI.S7.Item = myItemsForWriteListTemp(rcount)
                                                                If m_SystemErrorSiemensWriteItemList.ContainsKey(myItem1.HWTagName) Then
                                                                    m_SystemErrorSiemensWriteItemList.Remove(myItem1.HWTagName)
                                                                    FENREVELLogs.LogSystemError(0, False, "Siemens", m_Name, "Write-" & myItem1.HWTagName, 1, "Success writing to Siemens Address " & myItem1.HWTagName, False, False, "")
                                                                End If
                                                            End If
                                                            If myUseOPCUAWriteDataListTemp(rcount) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(rcount)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                                                                    End If
                                                                Catch

                                                                End Try
                                                            End If
                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(rcount)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(rcount)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 0)
                                                            End If


                                                            Try
                                                                CType(myTagQualityUpdateListTemp(rcount), DelegateQualityUpdate).Invoke(True)
                                                            Catch

                                                            End Try


                                                        Else

                                                            ' A rejected item is logged once per HWTagName and
                                                            ' answered with a Bad status, result code 20 and a
                                                            ' Bad quality update.
                                                            Dim myItem1 As AutomatedSolutions.ASCommStd.SI.S7.Item = myItemsForWriteListTemp(rcount)
                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Write Failure for item " & myItem1.HWTagName)
                                                            End If

                                                            ' As in the AB branches, the rejection is logged
                                                            ' once per HWTagName, and a later success for the
                                                            ' same name logs the clear.
                                                            If Not m_SystemErrorSiemensWriteItemList.ContainsKey(myItem1.HWTagName) Then
                                                                m_SystemErrorSiemensWriteItemList.Add(myItem1.HWTagName, myItem1.HWTagName)
                                                                FENREVELLogs.LogSystemErrorWithStack(0, True, "Siemens", m_Name, "Write-" & myItem1.HWTagName, 1, "Error writing to Siemens Address " & myItem1.HWTagName, False, False, "", New StackFrame(0, True))
                                                            End If
                                                            If FENREVELTransactionLogging Then
                                                                builder.AppendLine("*** Error writing to Siemens Address " & myItem1.HWTagName)
                                                            End If

                                                            If myUseOPCUAWriteDataListTemp(rcount) Then
                                                                Try
                                                                    Dim myOpcWriteData As ClassOPCUAWriteData = myOPCUAWriteDataListTemp(rcount)
                                                                    If myOpcWriteData.okToUse Then
                                                                        CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H80000000UI, StatusCode), False)
                                                                    End If
                                                                Catch
                                                                End Try
                                                            End If

                                                            Dim myUseWriteTagFlag As Boolean = myUseWriteTagsResultIndexList(rcount)
                                                            If myUseWriteTagFlag Then
                                                                Dim myWriteIndex As ClassIndexAndGuid = myWriteIndexAndGuidListTemp(rcount)
                                                                SetWriteTagsResult(myUseWriteTagFlag, myWriteIndex.WriteTagsGuid, myWriteIndex.WriteIndex, 20)
                                                            End If
                                                            Try
                                                                CType(myTagQualityUpdateListTemp(rcount), DelegateQualityUpdate).Invoke(False)
                                                            Catch
                                                            End Try

                                                        End If

                                                    Catch ex As Exception
                                                    End Try
                                                Next
                                            End If

                                            ' Every item in the batch is read back, whatever its
                                            ' result.
                                            If m_ReadAfterWrite = True Then
                                                ' Every S7 item in the batch is read back, with the
                                                ' same typed cast as in the write.
                                                For myTagIndex As Int32 = 0 To myVariantListTemp.Count - 1
                                                    Dim myItem1 As AutomatedSolutions.ASCommStd.SI.S7.Item = myItemsForWriteListTemp(myTagIndex)
                                                    myItem1.Read()
                                                Next
                                            End If
                                        End If
                                    Else
                                        ' Only this driver logs the mismatch. The write step is
                                        ' still skipped for the whole batch.
                                        If FENREVELTransactionLogging Then
                                            builder.AppendLine("*** Number of Items to Write " & myItemsForWriteListTemp.Count.ToString & " does not match number of Values to Write " & myVariantListTemp.Count.ToString)
                                        End If
                                    End If
                                End If
                            End If
                        End SyncLock
                        ' A licence error raised earlier is cleared once here, together with its
                        ' clear alarm.
                        If m_SystemErrorSiemensLicense01 Then
                            ' Reached for any non-empty snapshot while licensed, so the clear is
                            ' logged on the first such tick after the licence returns.
                            m_SystemErrorSiemensLicense01 = False
                            FENREVELLogs.LogSystemError(0, False, "Siemens", m_Name, "License - 001", 1, "Siemens Licensed", False, False, "")
                            If IncludeOPCErrorsInAlarms Then
                                Dim myAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Licensed", False, 0, DateTime.UtcNow, 0, False, True)
                                Else
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Licensed", False, 0, DateTime.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                End SyncLock
                            End If
                        End If
                    Else
                        ' Unlicensed: nothing is sent. Each write is answered with the unlicensed
                        ' Bad code, result code 22 and a Bad quality update.
                        StepNumber = 33
                        For Each myItem() As Object In myWriteValues
                            Try


                                If myItem(11) Then
                                    Try
                                        Dim myOpcWriteData As ClassOPCUAWriteData = myItem(12)
                                        If myOpcWriteData.okToUse Then
                                            ' The unlicensed Bad code is the same for all three
                                            ' drivers and is used only for this case.
                                            CType(CType(myOpcWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(myOpcWriteData.operationHandle, CType(myOpcWriteData.transaction, TransactionHandle).CallbackData, CType(&H81100000UI, StatusCode), False)
                                        End If
                                    Catch
                                    End Try
                                End If
                                Dim myUseWriteTag As Boolean = myItem(14)
                                If myUseWriteTag Then
                                    Dim myIndex As Int32 = myItem(15)
                                    Dim myGuid As String = myItem(16)
                                    SetWriteTagsResult(myUseWriteTag, myGuid, myIndex, 22)
                                End If
                                CType(myItem(13), DelegateQualityUpdate).Invoke(False)
                            Catch ex As Exception
                            End Try
                        Next
                        ' The licence error latches and is raised once until a licensed run clears
                        ' it.
                        If Not m_SystemErrorSiemensLicense01 Then
                            ' The buffer line is added only the first time, together with the
                            ' latched log and alarm.
                            If FENREVELTransactionLogging Then
                                builder.AppendLine("*** Siemens Not Licensed")
                            End If
                            m_SystemErrorSiemensLicense01 = True
                            FENREVELLogs.LogSystemErrorWithStack(0, True, "Siemens", m_Name, "License - 001", 1, "Siemens Not Licensed", False, False, "", New StackFrame(0, True))
                            If IncludeOPCErrorsInAlarms Then
                                Dim myAlarm As ClassAlarmToProcess
                                If TimeStampIsUTC Then
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Not Licensed", True, 0, DateTime.UtcNow, 0, False, True)
                                Else
                                    myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Not Licensed", True, 0, DateTime.Now, 0, False, True)
                                End If
                                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                End SyncLock
                            End If
                        End If
                    End If
                End If
            End If

            ' Process the values received from the AB Logix items
            If m_Driver = DriverTypes.ABLogix Then
                ' Same take-and-swap as the write queue. Values queued after the swap are handled
                ' on the next tick.
                Dim myABLogixValues() As ABLogixValue = Array.Empty(Of ABLogixValue)
                SyncLock m_ABLogixDataQueue
                    If m_ABLogixDataQueue.Count > 0 Then
                        ReDim myABLogixValues(m_ABLogixDataQueue.Count - 1)
                        ' The copied array holds the queue's contents in arrival order, so values
                        ' are delivered in the order the item updates queued them.
                        m_ABLogixDataQueue.CopyTo(myABLogixValues, 0)
                        ' A new instance replaces the old queue instead of draining it, which
                        ' empties it in one step while the lock is held.
                        m_ABLogixDataQueue = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                ' Once the licence scan has run without a licence, the values taken above are
                ' discarded and tags receive nothing.
                If FENREVELLicense.ABLogix_License Or FENREVELLicense.LicenseScanned = False Then
                    If myABLogixValues.GetLength(0) > 0 Then
                        ' Values are handled in queue order, so when one item changes twice in a
                        ' batch, its tags end up with the later value.
                        For Each myABLogixValue As ABLogixValue In myABLogixValues
                            ' Good quality from any item counts as proof that the channel and
                            ' device are connected. It clears those errors and queues clear
                            ' alarms, without waiting for the stable time checked near the top.
                            If myABLogixValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                ' The per-item error is cleared only for an item that logged one.
                                ' The Count test skips the lookup when none are outstanding.
                                If m_SystemErrorItem01List.Count > 0 AndAlso m_SystemErrorItem01List.ContainsKey(myABLogixValue.TheItem.HWTagName) Then
                                    m_SystemErrorItem01List.Remove(myABLogixValue.TheItem.HWTagName)
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, myABLogixValue.TheItem.HWTagName, 1, "Good Quality", False, False, "")
                                End If
                                If m_SystemErrorChannel01 Then
                                    ' Cleared on the first good value in the batch. Later good
                                    ' values find the flag already False and log nothing.
                                    m_SystemErrorChannel01 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Channel: Connected", False, False, "")
                                    If IncludeOPCErrorsInAlarms Then
                                        Dim myAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC Then
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Channel-001", "OPC", "Communications", 0, m_Name & " Channel: Connected", False, 0, DateTime.UtcNow, 0, False, True)
                                        Else
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Channel-001", "OPC", "Communications", 0, m_Name & " Channel: Connected", False, 0, DateTime.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                        End SyncLock
                                    End If
                                End If
                                If m_SystemErrorDevice01 Then
                                    ' The device error latch clears the same way, on any good
                                    ' value, with its own log entry and Device-001 clear alarm.
                                    m_SystemErrorDevice01 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Device - 001", 1, "Connected", False, False, "")
                                    If IncludeOPCErrorsInAlarms Then
                                        Dim myAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC Then
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Device-001", "OPC", "Communications", 0, m_Name & " Connected", False, 0, DateTime.UtcNow, 0, False, True)
                                        Else
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Device-001", "OPC", "Communications", 0, m_Name & " Connected", False, 0, DateTime.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                        End SyncLock
                                    End If
                                End If
                            End If
                            If FENREVELTransactionLogging Then
                                builder.Append("ABLogix.HWTagName: " & myABLogixValue.TheItem.HWTagName & " ABLogix.Quality: " & myABLogixValue.TheItem.Quality.ToString)
                                If myABLogixValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                    Try
                                        ' The cast to Object() throws if Values has another shape,
                                        ' and the catch turns that into "Cannot convert to
                                        ' string".
                                        builder.Append(" ABLogix.NumberOfValues: " & CType(myABLogixValue.TheItem.Values, Object()).GetLength(0).ToString & " ABLogix.Value : ")
                                        ' The first value is touched on its own, so an empty array
                                        ' or a Nothing first value throws before any value text is
                                        ' appended and sends the line to the catch.
                                        Call CType(myABLogixValue.TheItem.Values, Object())(0).ToString()
                                        For myValueIndex As Integer = 0 To CType(myABLogixValue.TheItem.Values, Object()).GetLength(0) - 1
                                            If myValueIndex > 0 Then
                                                builder.Append(", ")
                                            End If
                                            ' A Nothing element after the first throws here and
                                            ' ends the line with the fallback text after some
                                            ' values have already been appended.
                                            builder.Append(CType(myABLogixValue.TheItem.Values, Object())(myValueIndex).ToString)
                                        Next
                                    Catch
                                        builder.Append(" Cannot convert to string")
                                    End Try
                                Else
                                    builder.Append(" ABLogix.NumberOfValues: ? ABLogix.Value : Bad Quality")
                                End If
                                ' The log shows the item's own timestamp. The tags receive
                                ' TheTimestamp stored with the queued value.
                                builder.AppendLine(" TimeStamp: " & myABLogixValue.TheItem.Timestamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                            End If
                            ' One controller address can feed several tags. The outer key is the
                            ' address and the inner key is the full tag path, each with its own
                            ' update object.
                            If m_AddressesAndDelegates.ContainsKey(myABLogixValue.TheItem.HWTagName) Then
                                StepNumber = 34
                                ' The inner dictionary is keyed by full tag path. Its values are
                                ' update objects such as those created in the on-demand read block
                                ' below.
                                Dim myInnerList As Dictionary(Of String, Object) = m_AddressesAndDelegates(myABLogixValue.TheItem.HWTagName)
                                ' There is no per-tag Try here, unlike the Siemens path, so an
                                ' exception inside this loop leaves it and reaches the outer
                                ' Catch.
                                For Each myRuntimeUpdate As ClassDriverInterfaceABLogixRuntimeAddressUpdate In myInnerList.Values
                                    If myABLogixValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                        ' These flags are cleared by any good value, separately
                                        ' from the alarm flags above.
                                        m_ChannelError = False
                                        m_DeviceError = False
                                        Dim myUpdateValue As Object
                                        ' A tag with ArrayLength 1 takes only the first element.
                                        ' Longer tags get a separate Object array holding all
                                        ' values, so the tag does not hold the item's own array.
                                        If myRuntimeUpdate.ArrayLength = 1 Then
                                            ' The first element is passed as it is. An item that
                                            ' returned no values throws on index 0.
                                            myUpdateValue = CType(myABLogixValue.TheItem.Values, Object())(0)
                                        Else
                                            ' Upper bound Count - 1 gives an array of the same
                                            ' length. For example, 10 values produce an array
                                            ' indexed 0 to 9.
                                            Dim myValueArray(CType(myABLogixValue.TheItem.Values, Object()).GetLength(0) - 1) As Object
                                            CType(myABLogixValue.TheItem.Values, Object()).CopyTo(myValueArray, 0)
                                            myUpdateValue = myValueArray
                                        End If
                                        myRuntimeUpdate.UpdateValue(myUpdateValue, myABLogixValue.TheTimestamp, True)
                                    Else
                                        ' Bad quality still notifies every tag on this address,
                                        ' with Nothing and a False quality flag.
                                        myRuntimeUpdate.UpdateValue(Nothing, myABLogixValue.TheTimestamp, False)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' A licence error raised earlier is cleared once when values are processed
                    ' under a valid licence.
                    If m_SystemErrorABLogixLicense01 Then
                        ' Runs on every licensed tick, even one with no queued values, so a
                        ' restored licence clears the error on the next tick.
                        m_SystemErrorABLogixLicense01 = False
                        FENREVELLogs.LogSystemError(0, False, "ABLogix", m_Name, "License - 001", 1, "AB Logix Licensed", False, False, "")
                        If IncludeOPCErrorsInAlarms Then
                            Dim myAlarm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Licensed", False, 0, DateTime.UtcNow, 0, False, True)
                            Else
                                myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Licensed", False, 0, DateTime.Now, 0, False, True)
                            End If
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                            End SyncLock
                        End If
                    End If
                ElseIf Not m_SystemErrorABLogixLicense01 Then
                    If FENREVELTransactionLogging Then
                        builder.AppendLine("*** AB Logix Not Licensed")
                    End If
                    ' Raised only once, because the ElseIf is skipped while the flag is already
                    ' set.
                    m_SystemErrorABLogixLicense01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "ABLogix", m_Name, "License - 001", 1, "AB Logix Not Licensed", False, False, "", New StackFrame(0, True))
                    If IncludeOPCErrorsInAlarms Then
                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Not Licensed", True, 0, DateTime.UtcNow, 0, False, True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Logix Not Licensed", True, 0, DateTime.Now, 0, False, True)
                        End If
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
            End If

            ' Process the values received from the AB Classic items
            If m_Driver = DriverTypes.ABClassic Then
                ' Same take-and-swap as for AB Logix. Values queued after the swap are handled on
                ' the next tick.
                Dim myABClassicValues() As ABClassicValue = Array.Empty(Of ABClassicValue)
                SyncLock m_ABClassicDataQueue
                    If m_ABClassicDataQueue.Count > 0 Then
                        ReDim myABClassicValues(m_ABClassicDataQueue.Count - 1)
                        m_ABClassicDataQueue.CopyTo(myABClassicValues, 0)
                        ' Replacing the queue empties it under the lock, the same way as for AB
                        ' Logix.
                        m_ABClassicDataQueue = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                ' Once the licence scan has run without a licence, these values are discarded.
                If FENREVELLicense.ABClassic_License Or FENREVELLicense.LicenseScanned = False Then
                    If myABClassicValues.GetLength(0) > 0 Then
                        ' AB Classic values go through the same clear, log and update steps as AB
                        ' Logix, with Legacy item fields.
                        For Each myABClassicValue As ABClassicValue In myABClassicValues
                            ' Any good value clears item, channel and device errors, each with its
                            ' own clear log and alarm.
                            If myABClassicValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                ' Here the clear log is written before the key is removed, the
                                ' reverse of the AB Logix order. The result is the same.
                                If m_SystemErrorItem01List.Count > 0 AndAlso m_SystemErrorItem01List.ContainsKey(myABClassicValue.TheItem.HWTagName) Then
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, myABClassicValue.TheItem.HWTagName, 1, "Good Quality", False, False, "")
                                    m_SystemErrorItem01List.Remove(myABClassicValue.TheItem.HWTagName)
                                End If
                                If m_SystemErrorChannel01 Then
                                    m_SystemErrorChannel01 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Channel: Connected", False, False, "")
                                    If IncludeOPCErrorsInAlarms Then
                                        Dim myAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC Then
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Channel-001", "OPC", "Communications", 0, m_Name & " Channel: Connected", False, 0, DateTime.UtcNow, 0, False, True)
                                        Else
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Channel-001", "OPC", "Communications", 0, m_Name & " Channel: Connected", False, 0, DateTime.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                        End SyncLock
                                    End If
                                End If
                                If m_SystemErrorDevice01 Then
                                    m_SystemErrorDevice01 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Device - 001", 1, "Connected", False, False, "")
                                    If IncludeOPCErrorsInAlarms Then
                                        Dim myAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC Then
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Device-001", "OPC", "Communications", 0, m_Name & " Connected", False, 0, DateTime.UtcNow, 0, False, True)
                                        Else
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Device-001", "OPC", "Communications", 0, m_Name & " Connected", False, 0, DateTime.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                        End SyncLock
                                    End If
                                End If
                            End If
                            If FENREVELTransactionLogging Then
                                builder.Append("ABClassic.HWTagName: " & myABClassicValue.TheItem.HWTagName & " ABClassic.Quality: " & myABClassicValue.TheItem.Quality.ToString)
                                If myABClassicValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                    Try
                                        ' Only the element count and the first value are logged
                                        ' for AB Classic.
                                        builder.Append(" ABClassic.NumberOfValues: " & CType(myABClassicValue.TheItem.Values, Object()).GetLength(0).ToString & " ABClassic.Value : " & CType(myABClassicValue.TheItem.Values, Object())(0).ToString)
                                    Catch
                                        builder.Append(" ABClassic.NumberOfValues: " & CType(myABClassicValue.TheItem.Values, Object()).GetLength(0).ToString & " ABClassic.Value : Cannot convert to string")
                                    End Try
                                Else
                                    builder.Append(" ABClassic.NumberOfValues: ? ABClassic.Value : Bad Quality")
                                End If
                                ' The log shows the item's own timestamp, while the tags receive
                                ' the timestamp stored with the queued value.
                                builder.AppendLine(" TimeStamp: " & myABClassicValue.TheItem.Timestamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                            End If
                            ' Each tag registered on this address receives the update through its
                            ' own update object.
                            If m_AddressesAndDelegates.ContainsKey(myABClassicValue.TheItem.HWTagName) Then
                                StepNumber = 35
                                Dim myInnerList As Dictionary(Of String, Object) = m_AddressesAndDelegates(myABClassicValue.TheItem.HWTagName)
                                ' The update objects for AB Classic are the same class as for AB
                                ' Logix. Only the source of the value differs.
                                For Each myRuntimeUpdate As ClassDriverInterfaceABLogixRuntimeAddressUpdate In myInnerList.Values
                                    If myABClassicValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                        m_ChannelError = False
                                        m_DeviceError = False
                                        Dim myUpdateValue As Object
                                        ' ArrayLength 1 takes the first element. Longer tags get a
                                        ' separate copy of the whole values array.
                                        If myRuntimeUpdate.ArrayLength = 1 Then
                                            myUpdateValue = CType(myABClassicValue.TheItem.Values, Object())(0)
                                        Else
                                            Dim myValueArray(CType(myABClassicValue.TheItem.Values, Object()).GetLength(0) - 1) As Object
                                            CType(myABClassicValue.TheItem.Values, Object()).CopyTo(myValueArray, 0)
                                            myUpdateValue = myValueArray
                                        End If
                                        ' A good value clears m_ChannelError and m_DeviceError
                                        ' before each tag's update, as in AB Logix.
                                        myRuntimeUpdate.UpdateValue(myUpdateValue, myABClassicValue.TheTimestamp, True)
                                    Else
                                        ' Bad quality is passed to every tag as Nothing with a
                                        ' False quality flag.
                                        myRuntimeUpdate.UpdateValue(Nothing, myABClassicValue.TheTimestamp, False)
                                    End If
                                Next
                            End If
                        Next
                    End If
                    ' Cleared once on a licensed tick, with its clear alarm, whether or not values
                    ' arrived.
                    If m_SystemErrorABClassicLicense01 Then
                        m_SystemErrorABClassicLicense01 = False
                        FENREVELLogs.LogSystemError(0, False, "ABClassic", m_Name, "License - 001", 1, "AB Classic Licensed", False, False, "")
                        If IncludeOPCErrorsInAlarms Then
                            Dim myAlarm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Licensed", False, 0, DateTime.UtcNow, 0, False, True)
                            Else
                                myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Licensed", False, 0, DateTime.Now, 0, False, True)
                            End If
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                            End SyncLock
                        End If
                    End If
                ElseIf Not m_SystemErrorABClassicLicense01 Then
                    If FENREVELTransactionLogging Then
                        builder.AppendLine("*** AB Classic Not Licensed")
                    End If
                    m_SystemErrorABClassicLicense01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "ABClassic", m_Name, "License - 001", 1, "AB Classic Not Licensed", False, False, "", New StackFrame(0, True))
                    If IncludeOPCErrorsInAlarms Then
                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Not Licensed", True, 0, DateTime.UtcNow, 0, False, True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " AB Classic Not Licensed", True, 0, DateTime.Now, 0, False, True)
                        End If
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
            End If

            ' Process the values received from the Siemens items
            If m_Driver = DriverTypes.Siemens Then
                ' Same take-and-swap as the other drivers. Values queued after the swap are
                ' handled on the next tick.
                Dim mySiemensValues() As SiemensValue = Array.Empty(Of SiemensValue)
                SyncLock m_SiemensDataQueue
                    If m_SiemensDataQueue.Count > 0 Then
                        ReDim mySiemensValues(m_SiemensDataQueue.Count - 1)
                        ' The Siemens values are copied in arrival order, like the AB values.
                        m_SiemensDataQueue.CopyTo(mySiemensValues, 0)
                        m_SiemensDataQueue = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                ' Once the licence scan has run without a licence, these values are discarded.
                If FENREVELLicense.Siemens_License Or FENREVELLicense.LicenseScanned = False Then
                    If mySiemensValues.GetLength(0) > 0 Then
                        ' Each value first updates the error latches, then the transaction buffer,
                        ' then the tags on its address.
                        For Each mySiemensValue As SiemensValue In mySiemensValues
                            If mySiemensValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                ' Per-item errors clear only for the HWTagName that logged them.
                                ' The Count test avoids the lookup when none are outstanding.
                                If m_SystemErrorItem01List.Count > 0 AndAlso m_SystemErrorItem01List.ContainsKey(mySiemensValue.TheItem.HWTagName) Then
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, mySiemensValue.TheItem.HWTagName, 1, "Good Quality", False, False, "")
                                    m_SystemErrorItem01List.Remove(mySiemensValue.TheItem.HWTagName)
                                End If
                                If m_SystemErrorChannel01 Then
                                    m_SystemErrorChannel01 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Channel - 001", 1, "Channel: Connected", False, False, "")
                                    If IncludeOPCErrorsInAlarms Then
                                        Dim myAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC Then
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Channel-001", "OPC", "Communications", 0, m_Name & " Channel: Connected", False, 0, DateTime.UtcNow, 0, False, True)
                                        Else
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Channel-001", "OPC", "Communications", 0, m_Name & " Channel: Connected", False, 0, DateTime.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                        End SyncLock
                                    End If
                                End If
                                If m_SystemErrorDevice01 Then
                                    m_SystemErrorDevice01 = False
                                    FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Device - 001", 1, "Connected", False, False, "")
                                    If IncludeOPCErrorsInAlarms Then
                                        Dim myAlarm As ClassAlarmToProcess
                                        If TimeStampIsUTC Then
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Device-001", "OPC", "Communications", 0, m_Name & " Connected", False, 0, DateTime.UtcNow, 0, False, True)
                                        Else
                                            myAlarm = New ClassAlarmToProcess(m_Name & "_Device-001", "OPC", "Communications", 0, m_Name & " Connected", False, 0, DateTime.Now, 0, False, True)
                                        End If
                                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                                        End SyncLock
                                    End If
                                End If
                            End If
                            ' Only the first value is logged for Siemens. A Nothing first value
                            ' falls to the fallback text.
                            If FENREVELTransactionLogging Then
                                builder.Append("Siemens.HWTagName: " & mySiemensValue.TheItem.HWTagName & " Siemens.Quality: " & mySiemensValue.TheItem.Quality.ToString)
                                If mySiemensValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                    Try
                                        ' Only the first value is logged, without an element
                                        ' count.
                                        builder.Append(" Siemens.Value : " & CType(mySiemensValue.TheItem.Values, Object())(0).ToString)
                                    Catch
                                        builder.Append(" Siemens.Value : Cannot convert to string")
                                    End Try
                                Else
                                    builder.Append(" Siemens.Value : Bad Quality")
                                End If
                                builder.AppendLine(" TimeStamp: " & mySiemensValue.TheItem.Timestamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                            End If
                            If m_AddressesAndDelegates.ContainsKey(mySiemensValue.TheItem.HWTagName) Then
                                StepNumber = 36
                                ' The same address-to-tags map used by the AB drivers. One S7
                                ' address can feed several tags.
                                Dim myInnerList As Dictionary(Of String, Object) = m_AddressesAndDelegates(mySiemensValue.TheItem.HWTagName)
                                For Each myRuntimeUpdate As ClassDriverInterfaceABLogixRuntimeAddressUpdate In myInnerList.Values
                                    ' Each tag has its own Try, so one failed conversion does not
                                    ' stop the remaining tags on this address.
                                    Try
                                        If mySiemensValue.TheItem.Quality = AutomatedSolutions.ASCommStd.Quality.Good Then
                                            m_ChannelError = False
                                            m_DeviceError = False
                                            ' An empty Description marks a plain item. Structure
                                            ' items were given their type name as Description when
                                            ' they were created, and that name picks which field
                                            ' becomes the tag value. A Description not listed
                                            ' below leaves the tag unchanged.
                                            If mySiemensValue.TheItem.Description = "" Then
                                                If myRuntimeUpdate.ArrayLength = 1 Then
                                                    ' A plain item with ArrayLength 1 passes only its
                                                    ' first value to the tag.
                                                    Dim myUpdateValue As Object = CType(mySiemensValue.TheItem.Values, Object())(0)
                                                    myRuntimeUpdate.UpdateValue(myUpdateValue, mySiemensValue.TheTimestamp, True)
                                                Else
                                                    Dim myUpdateValue As Object
                                                    ' Longer tags get their own copy of the values
                                                    ' array, so the tag does not share the item's array.
                                                    Dim myValueArray(CType(mySiemensValue.TheItem.Values, Object()).GetLength(0) - 1) As Object
                                                    CType(mySiemensValue.TheItem.Values, Object()).CopyTo(myValueArray, 0)
                                                    myUpdateValue = myValueArray
                                                    myRuntimeUpdate.UpdateValue(myUpdateValue, mySiemensValue.TheTimestamp, True)
                                                End If
                                            Else
                                                ' These names match the Description strings set when
                                                ' the on-demand items were created, one Case per
                                                ' structure type.
                                                Select Case mySiemensValue.TheItem.Description
                                                    Case "COUNTER"
                                                        Dim myCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.COUNTER
                                                        ' GetStructuredValues fills the new structure from
                                                        ' the item's raw data. Only the field passed to
                                                        ' UpdateValue reaches the tag.
                                                        mySiemensValue.TheItem.GetStructuredValues(myCounter)
                                                        myRuntimeUpdate.UpdateValue(myCounter.Current, mySiemensValue.TheTimestamp, True)
                                                    Case "DATE"
                                                        Dim myDate As New AutomatedSolutions.ASCommStd.SI.S7.Data.DATE
                                                        mySiemensValue.TheItem.GetStructuredValues(myDate)
                                                        ' DATE, TIME and TIME_OF_DAY deliver the library's
                                                        ' string form, so these tags receive text rather
                                                        ' than a DateTime.
                                                        myRuntimeUpdate.UpdateValue(myDate.DateString, mySiemensValue.TheTimestamp, True)
                                                    Case "DT"
                                                        Try
                                                            Dim myDT As New AutomatedSolutions.ASCommStd.SI.S7.Data.DT
                                                            mySiemensValue.TheItem.GetStructuredValues(myDT)
                                                            Dim myYear As Integer = myDT.Year
                                                            ' A year below 2000 has 2000 added, so 24 becomes
                                                            ' 2024.
                                                            If myYear < 2000 Then
                                                                ' Years from 2000 upward are kept as they are, so
                                                                ' 2031 stays 2031 and 99 becomes 2099.
                                                                myYear = myYear + 2000
                                                            End If
                                                            ' An out-of-range field makes this constructor
                                                            ' throw. The local catch then skips only this tag's
                                                            ' update.
                                                            Dim myDateTime As New DateTime(myYear, myDT.Month, myDT.Day, myDT.Hour, myDT.Minute, myDT.Second, myDT.Millisecond)
                                                            ' The date part follows the current culture's short
                                                            ' date format. The time is always 24-hour with
                                                            ' milliseconds.
                                                            Dim myDateTimeString As String = myDateTime.ToShortDateString & " " & myDateTime.ToString("HH:mm:ss.fff")
                                                            myRuntimeUpdate.UpdateValue(myDateTimeString, mySiemensValue.TheTimestamp, True)
                                                        Catch ex As Exception
                                                        End Try
                                                    Case "DTL"
                                                        Dim myDTL As New AutomatedSolutions.ASCommStd.SI.S7.Data.DTL
                                                        mySiemensValue.TheItem.GetStructuredValues(myDTL)
                                                        ' The value is passed as a DateTime rather than a
                                                        ' string, and the milliseconds are left out.
                                                        Dim myDateTime As New DateTime(myDTL.Year, myDTL.Month, myDTL.Day, myDTL.Hour, myDTL.Minute, myDTL.Second)
                                                        ' An invalid DTL field throws in the constructor
                                                        ' above. The per-tag Try then skips only this tag's
                                                        ' update.
                                                        myRuntimeUpdate.UpdateValue(myDateTime, mySiemensValue.TheTimestamp, True)
                                                    Case "ERROR_STRUCT"
                                                        Dim myErrorStruct As New AutomatedSolutions.ASCommStd.SI.S7.Data.ERROR_STRUCT
                                                        mySiemensValue.TheItem.GetStructuredValues(myErrorStruct)
                                                        myRuntimeUpdate.UpdateValue(myErrorStruct.ERROR_ID, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_COUNTER"
                                                        Dim myIECCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_COUNTER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECCounter)
                                                        myRuntimeUpdate.UpdateValue(myIECCounter.COUNT_VALUE, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_DCOUNTER"
                                                        Dim myIECDCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_DCOUNTER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECDCounter)
                                                        myRuntimeUpdate.UpdateValue(myIECDCounter.COUNT_VALUE, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_SCOUNTER"
                                                        Dim myIECSCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_SCOUNTER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECSCounter)
                                                        myRuntimeUpdate.UpdateValue(myIECSCounter.COUNT_VALUE, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_TIMER"
                                                        Dim myIECTimer As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_TIMER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECTimer)
                                                        ' Only ELAPSED from the IEC_TIMER structure is
                                                        ' delivered. Its other fields are read but not
                                                        ' passed on.
                                                        myRuntimeUpdate.UpdateValue(myIECTimer.ELAPSED, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_UCOUNTER"
                                                        Dim myIECUCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_UCOUNTER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECUCounter)
                                                        myRuntimeUpdate.UpdateValue(myIECUCounter.COUNT_VALUE, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_UDCOUNTER"
                                                        Dim myIECUDCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_UDCOUNTER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECUDCounter)
                                                        myRuntimeUpdate.UpdateValue(myIECUDCounter.COUNT_VALUE, mySiemensValue.TheTimestamp, True)
                                                    Case "IEC_USCOUNTER"
                                                        Dim myIECUSCounter As New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_USCOUNTER
                                                        mySiemensValue.TheItem.GetStructuredValues(myIECUSCounter)
                                                        myRuntimeUpdate.UpdateValue(myIECUSCounter.COUNT_VALUE, mySiemensValue.TheTimestamp, True)
                                                    Case "TIME"
                                                        Dim myTime As New AutomatedSolutions.ASCommStd.SI.S7.Data.TIME
                                                        mySiemensValue.TheItem.GetStructuredValues(myTime)
                                                        myRuntimeUpdate.UpdateValue(myTime.TimeString, mySiemensValue.TheTimestamp, True)
                                                    Case "TIME_OF_DAY"
                                                        Dim myTimeOfDay As New AutomatedSolutions.ASCommStd.SI.S7.Data.TIME_OF_DAY
                                                        mySiemensValue.TheItem.GetStructuredValues(myTimeOfDay)
                                                        myRuntimeUpdate.UpdateValue(myTimeOfDay.TimeString, mySiemensValue.TheTimestamp, True)
                                                    Case "TIMER"
                                                        Dim myTimer As New AutomatedSolutions.ASCommStd.SI.S7.Data.TIMER
                                                        mySiemensValue.TheItem.GetStructuredValues(myTimer)
                                                        myRuntimeUpdate.UpdateValue(myTimer.Current, mySiemensValue.TheTimestamp, True)
                                                End Select
                                            End If
                                        Else
                                            ' Bad quality is passed to every tag as Nothing with a
                                            ' False quality flag.
                                            myRuntimeUpdate.UpdateValue(Nothing, mySiemensValue.TheTimestamp, False)
                                        End If
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                        Next
                    End If
                    ' Cleared once on a licensed tick, with its clear alarm, whether or not values
                    ' arrived.
                    If m_SystemErrorSiemensLicense01 Then
                        m_SystemErrorSiemensLicense01 = False
                        FENREVELLogs.LogSystemError(0, False, "Siemens", m_Name, "License - 001", 1, "Siemens Licensed", False, False, "")
                        If IncludeOPCErrorsInAlarms Then
                            Dim myAlarm As ClassAlarmToProcess
                            If TimeStampIsUTC Then
                                myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Licensed", False, 0, DateTime.UtcNow, 0, False, True)
                            Else
                                myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Licensed", False, 0, DateTime.Now, 0, False, True)
                            End If
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                            End SyncLock
                        End If
                    End If
                ElseIf Not m_SystemErrorSiemensLicense01 Then
                    If FENREVELTransactionLogging Then
                        builder.AppendLine("*** Siemens Not Licensed")
                    End If
                    ' Latched so the log and alarm are raised once per unlicensed period.
                    m_SystemErrorSiemensLicense01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Siemens", m_Name, "License - 001", 1, "Siemens Not Licensed", False, False, "", New StackFrame(0, True))
                    If IncludeOPCErrorsInAlarms Then
                        Dim myAlarm As ClassAlarmToProcess
                        If TimeStampIsUTC Then
                            myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Not Licensed", True, 0, DateTime.UtcNow, 0, False, True)
                        Else
                            myAlarm = New ClassAlarmToProcess(m_Name & "_License-001", "OPC", "Communications", 0, m_Name & " Siemens Not Licensed", True, 0, DateTime.Now, 0, False, True)
                        End If
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                        End SyncLock
                    End If
                End If
            End If

            ' Check for new addresses to read; new items are added to the group with an update rate of 0
            If m_DeviceReadItemsAvailable Then
                ' The flag is cleared before the snapshot, so a request queued after this point
                ' raises it again and is handled on the next tick.
                m_DeviceReadItemsAvailable = False
                Dim myNumberOfReadingItemUpdates As Int32 = 0

                ' Starts empty, so the loops below do nothing when no requests were taken.
                Dim myNewReadingItemUpdates() As ClassDriverInterfaceTagAndDelegate = Array.Empty(Of ClassDriverInterfaceTagAndDelegate)
                ' The requests are taken and cleared under one lock, so each request is handled
                ' once.
                SyncLock m_DeviceReadItems
                    myNumberOfReadingItemUpdates = m_DeviceReadItems.Count
                    If myNumberOfReadingItemUpdates > 0 Then

                        ReDim myNewReadingItemUpdates(myNumberOfReadingItemUpdates - 1)
                        m_DeviceReadItems.CopyTo(myNewReadingItemUpdates, 0)
                        ' Cleared under the same lock as the copy, so a request added between copy
                        ' and clear cannot be lost.
                        m_DeviceReadItems.Clear()
                    End If
                End SyncLock

                ' reconnect if necessary
                If m_Driver = DriverTypes.ABLogix Then
                    ' Connect is requested only when the device object is Nothing. An existing
                    ' device object is left as it is here.
                    If myABLogixDevice Is Nothing Then
                        Connect("DeviceRead")
                    End If
                End If
                If m_Driver = DriverTypes.ABClassic Then
                    If myABClassicDevice Is Nothing Then
                        Connect("DeviceRead")
                    End If
                End If
                If m_Driver = DriverTypes.Siemens Then
                    If mySiemensDevice Is Nothing Then
                        Connect("DeviceRead")
                    End If
                End If
                ' The device connection is handled above even when no read requests are waiting.
                If myNumberOfReadingItemUpdates > 0 Then
                    StepNumber = 38
                    Dim myReadItemValuesAndIndexTemporaryList As New List(Of Object)
                    Dim myReadIndex As Int32

                    If m_Driver = DriverTypes.ABLogix Then
                        Dim myGroupExists As Boolean = False
                        Dim myGroup1 As AutomatedSolutions.ASCommStd.AB.Logix.Group
                        ' On-demand reads share one group with UpdateRate 0, which is the value
                        ' this search looks for. If none exists, one is created with False and a
                        ' rate of 0 and labelled group_<channel name>_0.
                        If myABLogixDevice.Groups.Count > 0 Then
                            ' The first group found with UpdateRate 0 is used. If several exist,
                            ' only that one receives on-demand items.
                            For mGroupIndex As Integer = 0 To myABLogixDevice.Groups.Count - 1
                                If myABLogixDevice.Groups(mGroupIndex).UpdateRate = 0 Then
                                    myGroup1 = myABLogixDevice.Groups(mGroupIndex)
                                    myGroupExists = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not myGroupExists Then
                            ' The group is added to the device before any item, so the search
                            ' above finds it on later ticks.
                            myGroup1 = New AutomatedSolutions.ASCommStd.AB.Logix.Group(False, 0)
                            myGroup1.Label = "group_" & m_Name & "_0"
                            myABLogixDevice.Groups.Add(myGroup1)
                        End If

                        For Each myTagData In myNewReadingItemUpdates
                            ' The Try is per request, so in the AB Logix loop one bad request does
                            ' not stop the others.
                            Try
                                ' The DriverInterfaceData layout: 0 source type, 1 data type, 2
                                ' address without bit, 4 string length, used as the element count.
                                ' For Logix, slot 5 is the last constructor argument of the update
                                ' object; for Siemens, slot 5 is the array length and slot 6 the
                                ' last argument.
                                Dim myDriverName As ClassParameter.ParameterSourceType = CType(myTagData.DriverInterfaceData(0), ClassParameter.ParameterSourceType)
                                Dim myDataType As ClassFENREVELProperties.ABLogixDataTypes = myTagData.DriverInterfaceData(1)
                                Dim myNameWithoutBit As String = myTagData.DriverInterfaceData(2)
                                Dim myStringLength As Int32 = myTagData.DriverInterfaceData(4)
                                ' Only requests for this channel's driver type are applied. The
                                ' enum names are compared as text.
                                If myDriverName.ToString() = m_Driver.ToString Then
                                    Dim myABLogixRuntimeUpdate As ClassDriverInterfaceABLogixRuntimeAddressUpdate
                                    myABLogixRuntimeUpdate = New ClassDriverInterfaceABLogixRuntimeAddressUpdate(m_Name, myNameWithoutBit, myDataType, 0, myStringLength, myTagData.FullTagPath, myTagData.DriverInterfaceData(5))
                                    ' The request's delegate is attached before the update object
                                    ' is registered, so each registered object carries its tag's
                                    ' delegate.
                                    myABLogixRuntimeUpdate.UpdateDelegate = myTagData.DelegateForValueUpdate

                                    ' Registering the same full tag path again replaces its update
                                    ' object, so each tag has at most one per address.
                                    If m_AddressesAndDelegates.ContainsKey(myNameWithoutBit) Then
                                        Dim myInnerList As Dictionary(Of String, Object)
                                        myInnerList = m_AddressesAndDelegates(myNameWithoutBit)
                                        If myInnerList.ContainsKey(myTagData.FullTagPath) Then
                                            myInnerList(myTagData.FullTagPath) = myABLogixRuntimeUpdate
                                        Else
                                            myInnerList.Add(myTagData.FullTagPath, myABLogixRuntimeUpdate)
                                        End If
                                    Else
                                        Dim myInnerList As New Dictionary(Of String, Object)
                                        myInnerList.Add(myTagData.FullTagPath, myABLogixRuntimeUpdate)
                                        m_AddressesAndDelegates.Add(myNameWithoutBit, myInnerList)
                                    End If
                                    ' The key is the address followed by the full tag path, so two
                                    ' tags on the same address get two separate items in the
                                    ' group. A repeated request for an existing key only triggers
                                    ' a fresh Read of that item.
                                    If m_ItemsForDeviceRead.ContainsKey(myNameWithoutBit & myTagData.FullTagPath) = False Then
                                        Dim myASCItem As AutomatedSolutions.ASCommStd.AB.Logix.Item

                                        ' In simulation, the ASComm type follows the tag's own
                                        ' data type. Arrays, strings, JSON and object tags use the
                                        ' tag's ArrayLength as the element count. Any type not
                                        ' listed falls back to a single LREAL.
                                        If m_Simulate Then
                                            ' TagDataType is cast to DataTypeTypes, so a simulated
                                            ' item's type follows the tag, not the configured AB
                                            ' Logix type.
                                            Select Case CType(myABLogixRuntimeUpdate.TagDataType, ClassFENREVELProperties.DataTypeTypes)
                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayBool
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.BOOL)
                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayByte
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.SINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayDouble
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL)
                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.DINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.ArraySingle
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.REAL)
                                                Case ClassFENREVELProperties.DataTypeTypes.ArrayString
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.STR)
                                                Case ClassFENREVELProperties.DataTypeTypes.ByteInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.USINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.DoubleFloat
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL)
                                                Case ClassFENREVELProperties.DataTypeTypes.IntegerNumber
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.DINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.TextString, ClassFENREVELProperties.DataTypeTypes.JSON
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.STR)
                                                Case ClassFENREVELProperties.DataTypeTypes.LogicalDiscrete
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.BOOL)
                                                Case ClassFENREVELProperties.DataTypeTypes.LongInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.ObjectType
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myABLogixRuntimeUpdate.ArrayLength, AutomatedSolutions.ASCommStd.AB.Logix.TagType.AUTO)
                                                Case ClassFENREVELProperties.DataTypeTypes.SByteInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.SINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.ShortInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.INT)
                                                Case ClassFENREVELProperties.DataTypeTypes.SingleFloat
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.REAL)
                                                Case ClassFENREVELProperties.DataTypeTypes.UIntegerNumber
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.UDINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.ULongInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.ULINT)
                                                Case ClassFENREVELProperties.DataTypeTypes.UShortInteger
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.UINT)

                                                Case Else
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL)
                                            End Select
                                        Else
                                            ' AUTO uses the constructor without a type.
                                            If myDataType = ClassFENREVELProperties.ABLogixDataTypes.AUTO Then
                                                myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit)
                                            Else
                                                Dim myTagType As AutomatedSolutions.ASCommStd.AB.Logix.TagType
                                                Select Case myDataType
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.AUTO
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.AUTO
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.BOOL
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.BOOL
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.SINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.SINT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.DINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.DINT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.REAL
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.REAL
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.STR
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.STR
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.LINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.LINT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.USINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.USINT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.UDINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.UDINT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.ULINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.ULINT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.LREAL
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.LREAL
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.DWORD
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.DWORD
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.INT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.INT
                                                    Case ClassFENREVELProperties.ABLogixDataTypes.UINT
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.UINT
                                                    Case Else
                                                        myTagType = AutomatedSolutions.ASCommStd.AB.Logix.TagType.AUTO
                                                End Select
                                                ' A string length above 1 is used as the element
                                                ' count of the item.
                                                If myStringLength > 1 Then
                                                    ' Example: a string length of 20 creates a
                                                    ' 20-element item, and Elements is set to 20 again
                                                    ' on the next line.
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, myStringLength, myTagType)
                                                    myASCItem.Elements = myStringLength
                                                Else
                                                    myASCItem = New AutomatedSolutions.ASCommStd.AB.Logix.Item(myNameWithoutBit, myNameWithoutBit, 1, myTagType)
                                                End If
                                            End If
                                        End If
                                        ' Handlers are attached before the item joins the group
                                        ' and is read, so the first read's DataChanged and Error
                                        ' events are caught.
                                        AddHandler myASCItem.DataChanged, AddressOf ABLogixItem_DataChanged
                                        ' Item_ErrorEvent is shared by the items of all three
                                        ' drivers in this routine.
                                        AddHandler myASCItem.Error, AddressOf Item_ErrorEvent
                                        myGroup1.Items.Add(myASCItem)

                                        ' The stored value is the item's position in the on-demand
                                        ' group. The first item added gets 0, the second 1, and so
                                        ' on. The Else branch below uses this number to index the
                                        ' group's Items. That only lines up while every item in
                                        ' this group is added here, in this order, and none is
                                        ' removed.
                                        m_ItemsForDeviceRead.Add(myNameWithoutBit & myTagData.FullTagPath, m_ItemsForDeviceRead.Count)
                                        ' The item is entered in the index before its first read.
                                        myASCItem.Read()
                                    Else
                                        ' This index comes from the map above. It points into the
                                        ' same on-demand group that was found or created earlier
                                        ' in this tick.
                                        myReadIndex = m_ItemsForDeviceRead.Item(myNameWithoutBit & myTagData.FullTagPath)
                                        Dim myabItem As AutomatedSolutions.ASCommStd.AB.Logix.Item = myGroup1.Items(myReadIndex)
                                        ' Only a Read is issued for an existing item. The update
                                        ' object registered above still replaces any earlier one
                                        ' for this tag path.
                                        myabItem.Read()
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If

                    ' Same flow as AB Logix, using Legacy items that are created without a type.
                    If m_Driver = DriverTypes.ABClassic Then
                        Dim myGroupExists As Boolean = False
                        Dim myGroup1 As AutomatedSolutions.ASCommStd.AB.Legacy.Group
                        If myABClassicDevice.Groups.Count > 0 Then
                            For mGroupIndex As Integer = 0 To myABClassicDevice.Groups.Count - 1
                                If myABClassicDevice.Groups(mGroupIndex).UpdateRate = 0 Then
                                    myGroup1 = myABClassicDevice.Groups(mGroupIndex)
                                    myGroupExists = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' As for AB Logix, the on-demand group is created once and found by its
                        ' update rate on later ticks.
                        If Not myGroupExists Then
                            myGroup1 = New AutomatedSolutions.ASCommStd.AB.Legacy.Group(False, 0)
                            myGroup1.Label = "group_" & m_Name & "_0"
                            myABClassicDevice.Groups.Add(myGroup1)
                        End If

                        ' This loop has no per-request Try, so an exception while handling one
                        ' request leaves the loop and ends the tick through the outer Catch with
                        ' step 38.
                        For Each myTagData In myNewReadingItemUpdates
                            Dim myDriverName As ClassParameter.ParameterSourceType = CType(myTagData.DriverInterfaceData(0), ClassParameter.ParameterSourceType)
                            Dim myDataType As ClassFENREVELProperties.ABLogixDataTypes = myTagData.DriverInterfaceData(1)
                            Dim myNameWithoutBit As String = myTagData.DriverInterfaceData(2)
                            Dim myStringLength As Int32 = myTagData.DriverInterfaceData(4)
                            If myDriverName.ToString() = m_Driver.ToString Then
                                Dim myABLogixRuntimeUpdate As New ClassDriverInterfaceABLogixRuntimeAddressUpdate(m_Name, myNameWithoutBit, myDataType, 0, myStringLength, myTagData.FullTagPath, myTagData.DriverInterfaceData(4))
                                myABLogixRuntimeUpdate.UpdateDelegate = myTagData.DelegateForValueUpdate

                                If m_AddressesAndDelegates.ContainsKey(myNameWithoutBit) Then
                                    Dim myInnerList As Dictionary(Of String, Object)
                                    myInnerList = m_AddressesAndDelegates(myNameWithoutBit)
                                    If myInnerList.ContainsKey(myTagData.FullTagPath) Then
                                        myInnerList(myTagData.FullTagPath) = myABLogixRuntimeUpdate
                                    Else
                                        myInnerList.Add(myTagData.FullTagPath, myABLogixRuntimeUpdate)
                                    End If
                                Else
                                    Dim myInnerList As New Dictionary(Of String, Object)
                                    myInnerList.Add(myTagData.FullTagPath, myABLogixRuntimeUpdate)
                                    m_AddressesAndDelegates.Add(myNameWithoutBit, myInnerList)
                                End If

                                ' The key combines address and full tag path, as in AB Logix, so
                                ' each tag on an address gets its own Legacy item.
                                If m_ItemsForDeviceRead.ContainsKey(myNameWithoutBit & myTagData.FullTagPath) = False Then
                                    Dim myASCItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item
                                    ' A string length above 1 becomes the element count. Otherwise
                                    ' the item holds a single element.
                                    If myStringLength > 1 Then
                                        ' Legacy items are created without a data type. Only the
                                        ' element count differs between the two cases.
                                        myASCItem = New AutomatedSolutions.ASCommStd.AB.Legacy.Item(myNameWithoutBit, myNameWithoutBit, myStringLength)
                                        myASCItem.Elements = myStringLength
                                    Else
                                        myASCItem = New AutomatedSolutions.ASCommStd.AB.Legacy.Item(myNameWithoutBit, myNameWithoutBit)
                                    End If

                                    ' Handlers are attached before the item is added and read, so
                                    ' the first result is not missed.
                                    AddHandler myASCItem.DataChanged, AddressOf ABClassicItem_DataChanged
                                    AddHandler myASCItem.Error, AddressOf Item_ErrorEvent
                                    myGroup1.Items.Add(myASCItem)

                                    ' The index value is the item's position in the on-demand
                                    ' group and must stay in step with the group's Items.
                                    m_ItemsForDeviceRead.Add(myNameWithoutBit & myTagData.FullTagPath, m_ItemsForDeviceRead.Count)
                                    myASCItem.Read()
                                Else
                                    myReadIndex = m_ItemsForDeviceRead.Item(myNameWithoutBit & myTagData.FullTagPath)
                                    ' The stored position indexes the on-demand group found or
                                    ' created above.
                                    Dim myabItem As AutomatedSolutions.ASCommStd.AB.Legacy.Item = myGroup1.Items(myReadIndex)
                                    myabItem.Read()
                                End If
                            End If
                        Next
                    End If

                    ' Same flow as the other drivers, but the S7 data type and any structure
                    ' layout are set on the item here.
                    If m_Driver = DriverTypes.Siemens Then

                        Dim mySiemensGroupExists As Boolean = False
                        Dim mySiemensGroup1 As AutomatedSolutions.ASCommStd.SI.S7.Group
                        If mySiemensDevice.Groups.Count > 0 Then
                            For mGroupIndex As Integer = 0 To mySiemensDevice.Groups.Count - 1
                                If mySiemensDevice.Groups(mGroupIndex).UpdateRate = 0 Then
                                    mySiemensGroup1 = mySiemensDevice.Groups(mGroupIndex)
                                    mySiemensGroupExists = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not mySiemensGroupExists Then
                            mySiemensGroup1 = New AutomatedSolutions.ASCommStd.SI.S7.Group(False, 0)
                            mySiemensGroup1.Label = "group_" & m_Name & "_0"
                            mySiemensDevice.Groups.Add(mySiemensGroup1)
                        End If
                        ' Like AB Classic, this loop has no per-request Try, so one failing
                        ' request ends the tick through the outer Catch.
                        For Each myTagData In myNewReadingItemUpdates
                            Dim myDriverName As ClassParameter.ParameterSourceType = CType(myTagData.DriverInterfaceData(0), ClassParameter.ParameterSourceType)
                            ' Index 1 is read as a SiemensDataTypes value here, while the AB
                            ' branches read it as ABLogixDataTypes.
                            Dim mySiemensDataType As ClassParameterSiemensTag.SiemensDataTypes = CType(myTagData.DriverInterfaceData(1), ClassParameterSiemensTag.SiemensDataTypes)
                            Dim myNameWithoutBit As String = myTagData.DriverInterfaceData(2)
                            Dim myStringLength As Int32 = myTagData.DriverInterfaceData(4)
                            Dim myArrayLength As Int32 = myTagData.DriverInterfaceData(5)
                            If myDriverName.ToString() = m_Driver.ToString Then
                                ' The Siemens data type, string length and array length fill the
                                ' third to fifth arguments, where the AB calls pass the AB type, 0
                                ' and the string length.
                                Dim myABLogixRuntimeUpdate As New ClassDriverInterfaceABLogixRuntimeAddressUpdate(m_Name, myNameWithoutBit, mySiemensDataType, myStringLength, myArrayLength, myTagData.FullTagPath, myTagData.DriverInterfaceData(6))
                                myABLogixRuntimeUpdate.UpdateDelegate = myTagData.DelegateForValueUpdate

                                If m_AddressesAndDelegates.ContainsKey(myNameWithoutBit) Then
                                    Dim myInnerList As Dictionary(Of String, Object)
                                    myInnerList = m_AddressesAndDelegates(myNameWithoutBit)
                                    If myInnerList.ContainsKey(myTagData.FullTagPath) Then
                                        myInnerList(myTagData.FullTagPath) = myABLogixRuntimeUpdate
                                    Else
                                        myInnerList.Add(myTagData.FullTagPath, myABLogixRuntimeUpdate)
                                    End If
                                Else
                                    Dim myInnerList As New Dictionary(Of String, Object)
                                    myInnerList.Add(myTagData.FullTagPath, myABLogixRuntimeUpdate)
                                    m_AddressesAndDelegates.Add(myNameWithoutBit, myInnerList)
                                End If


                                If m_ItemsForDeviceRead.ContainsKey(myNameWithoutBit & myTagData.FullTagPath) = False Then

                                    Dim myDescription As String = ""
                                    ' -2 means no structure length. Only the structure types below
                                    ' set a positive length, and only a positive length is applied
                                    ' to the item.
                                    Dim myDataLength As Int32 = -2
                                    ' A data type not listed below leaves myS7DataType at its
                                    ' default value.
                                    Dim myS7DataType As AutomatedSolutions.ASCommStd.SI.S7.DataType
                                    Select Case mySiemensDataType
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD16
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.BCD16
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD32
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.BCD32
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD8
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.BCD8
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Byte
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.UInt8
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Int16
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int32
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Int32
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_SByte
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Int8
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Single
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Real
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_String
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.[String]
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_WString
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.WString
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Structure
                                            ' A plain Structure gets Struct with no Description
                                            ' and no structure length, so the value path treats it
                                            ' as a plain item.
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_UInt16
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.UInt16
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_UInt32
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.UInt32
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_COUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            ' The Description set here is what the Siemens read
                                            ' path matches to decode the structure into a single
                                            ' value.
                                            myDescription = "COUNTER"
                                            ' A new instance supplies the length the library
                                            ' reports for the structure. It is applied to the item
                                            ' only if positive.
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.COUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DATE
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "DATE"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.DATE).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DT
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "DT"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.DT).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DTL
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "DTL"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.DTL).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_ERROR_STRUCT
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "ERROR_STRUCT"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.ERROR_STRUCT).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_COUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_COUNTER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_COUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_DCOUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_DCOUNTER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_DCOUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_SCOUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_SCOUNTER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_SCOUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_TIMER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_TIMER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_TIMER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_UCOUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_UCOUNTER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_UCOUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_UDCOUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_UDCOUNTER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_UDCOUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_USCOUNTER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "IEC_USCOUNTER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.IEC_USCOUNTER).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIME
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "TIME"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.TIME).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIME_OF_DAY
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "TIME_OF_DAY"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.TIME_OF_DAY).GetStructureLength
                                        Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIMER
                                            myS7DataType = AutomatedSolutions.ASCommStd.SI.S7.DataType.Struct
                                            myDescription = "TIMER"
                                            myDataLength = (New AutomatedSolutions.ASCommStd.SI.S7.Data.TIMER).GetStructureLength
                                    End Select
                                    ' The item starts with myArrayLength elements and the chosen
                                    ' type. The properties set below complete it before it joins
                                    ' the group.
                                    Dim myItem1 As New AutomatedSolutions.ASCommStd.SI.S7.Item(myNameWithoutBit, myNameWithoutBit, myArrayLength, myS7DataType)
                                    If myDataLength > 0 Then
                                        myItem1.StructureLength = myDataLength
                                    End If
                                    ' Elements follows the tag's array length, and the string
                                    ' length is applied for every data type.
                                    myItem1.Elements = myArrayLength
                                    myItem1.StringLength = myStringLength
                                    myItem1.Description = myDescription

                                    ' Handlers are attached before the item is added and read, so
                                    ' the first DataChanged and Error events are not missed.
                                    AddHandler myItem1.DataChanged, AddressOf SiemensItem_DataChanged
                                    AddHandler myItem1.Error, AddressOf Item_ErrorEvent
                                    mySiemensGroup1.Items.Add(myItem1)

                                    ' The index value is the item's position in the on-demand
                                    ' group, matching the lookup in the Else branch.
                                    m_ItemsForDeviceRead.Add(myNameWithoutBit & myTagData.FullTagPath, m_ItemsForDeviceRead.Count)
                                    myItem1.Read()
                                Else
                                    ' The stored position indexes the on-demand S7 group found or
                                    ' created at the start of this block.
                                    myReadIndex = m_ItemsForDeviceRead.Item(myNameWithoutBit & myTagData.FullTagPath)
                                    Dim myabItem As AutomatedSolutions.ASCommStd.SI.S7.Item
                                    myabItem = mySiemensGroup1.Items(myReadIndex)
                                    myabItem.Read()
                                End If
                            End If
                        Next
                    End If
                End If
            End If

            ' This point is reached only when nothing escaped to the outer catch, so a run without
            ' such an exception clears a Communications-001 error once.
            If m_SystemErrorABComm01 Then
                ' Cleared only when it was set, so a healthy channel does not write an OK entry on
                ' every tick.
                m_SystemErrorABComm01 = False
                FENREVELLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Communications - 001", 1, "Channel: TimerRoutine: OK", False, False, "")
                If IncludeOPCErrorsInAlarms Then
                    Dim myAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        myAlarm = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " Channel: TimerRoutine: OK", False, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        myAlarm = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " Channel: TimerRoutine: OK", False, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                    End SyncLock
                End If
            End If

        Catch ex As Exception
            ' The error latches: it is logged and alarmed once until a later run clears it.
            ' StepNumber shows the last step reached. Exceptions swallowed by the inner Try blocks
            ' never get here.
            If m_SystemErrorABComm01 = False Then
                m_SystemErrorABComm01 = True
                ' The step number in the message points at the area that failed. For example,
                ' "Step: 38" means the on-demand read block.
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Communications - 001", 1, "Channel: TimerRoutine: Step: " & StepNumber.ToString & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                If IncludeOPCErrorsInAlarms Then
                    Dim myAlarm As ClassAlarmToProcess
                    If TimeStampIsUTC Then
                        myAlarm = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " Channel: TimerRoutine: Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        myAlarm = New ClassAlarmToProcess(m_Name & "_Communications-001", "OPC", "Communications", 0, m_Name & " Channel: TimerRoutine: Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, True)
                    End If
                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(myAlarm)
                    End SyncLock
                End If
            End If
            ' Written straight to the transaction log, because the buffered text is written
            ' separately after the Try.
            If FENREVELLogs.m_LogTransactionsABandSiemens Then
                ' Checks the shared setting again instead of the local snapshot, so this line is
                ' written even if logging was switched on during the run.
                FENREVELLogs.LogCustomString("Driver-" & m_Name, "*** Driver Interface: " & m_Name & " TimerRoutine: Exception: " & ex.Message)
            End If
        End Try

        ' Flushed after the Try, so text gathered before an exception is still written.
        If FENREVELTransactionLogging Then
            If builder.Length > 0 Then
                ' All text gathered in this tick goes out in one log call, so the lines of one run
                ' stay together.
                FENREVELLogs.LogCustomString("Driver-" & m_Name, builder.ToString)
            End If
        End If
        ' Reset after the Try. The catch swallows the exception, so a failed run still releases
        ' the guard for the next tick.
        m_InTimerRoutine = False
    End Sub


#End Region

End Class
