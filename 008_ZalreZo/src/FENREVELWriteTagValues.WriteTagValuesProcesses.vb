' Applies batches of tag writes that arrive as parallel arrays of operator names, encrypted
' passwords, tag strings and values, with position i in every array describing the same write. For
' each tag, a parsed ClassTagParameterPaths is taken from the shared m_TagParameterPaths cache, or
' built and added on first use. Entries whose path reports IsLocal are written to the matching
' ClassTag in m_Tags through WriteTag_Parameter_ValueWithGuid, with bit items first merged into a
' cached 64-bit word. All other entries are gathered and passed in one batch to
' AllClientTags.WriteValues after the loop. When EnableAllWritesAsOperatorEvents is set, each
' local entry that is not rejected also enqueues an operator event on AlarmsToProcessQueue. The
' four routines differ in locking scope, timestamp source and how per-entry outcomes are reported
' (OPC UA write callbacks, write-tag results by GUID and index, or none).
Imports System.Collections.Concurrent
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Partial Friend Class FENREVELWriteTagValues

    'Dictionary of parameter path for each tag
    'trading off locks for faster access since the number of tags will be limited
    'This cache has tag parameter path so for each read we don't have to resolve what type of tag it is all over again
    'key = tag including driver, value = ClassTagParameterPaths

    Friend Shared Sub WriteTagValuesProcess(ByVal OperatorNames() As String, ByVal EncryptedPasswords() As String, ByVal Tags() As String, ByVal Values() As Object, ByVal IncludeQualities() As Boolean, ByVal OPCQualities() As Short, ByVal LockDriverInterfaceWriteQueue As Boolean)
        ' Anything not handled inside the loop lands in this Catch, is logged when m_LogErrors is
        ' set, and is not rethrown. A failure part way through therefore leaves earlier local tags
        ' written and skips the rest, including the batched client write after the loop.
        Try
            Dim locTagName As String
            Dim locTagObj As ClassTag = Nothing
            Dim locIndex As Integer
            Dim locOK As Boolean
            Dim locBrowseParam As ClassTagParameterPaths
            ' These four lists grow together, one entry per non-local tag, so the same list
            ' position refers to the same write when they become arrays for
            ' AllClientTags.WriteValues.
            Dim locClientTags As New List(Of String)
            Dim locClientValues As New List(Of Object)
            Dim locClientOperatorNames As New List(Of String)
            Dim locClientEncryptedPasswords As New List(Of String)
            Dim locTimeStamp As DateTime = Now
            Dim locAlarmValue As Double
            Dim locOperatorEventAlarmToProcess As ClassAlarmToProcess

            ' m_LastIndexInProcessValuesStep29 is a shared progress marker set to fixed step
            ' numbers through the routine, ending at 22 on normal completion. Because it is
            ' shared, overlapping calls overwrite each other's steps, so it shows the most recent
            ' writer.
            ModuleCommon.m_LastIndexInProcessValuesStep29 = 0

            ' Reading the length throws when Tags is Nothing, which sends the call to the outer
            ' Catch before anything is written. locIndex is reset to zero before the loop anyway.
            locIndex = Tags.GetLength(0)

            ' One timestamp is taken before the loop and shared by every local write and operator
            ' event in this call, so all tags of a batch carry the same time. TimeStampIsUTC
            ' selects the UTC or the local clock.
            If TimeStampIsUTC Then
                locTimeStamp = Date.UtcNow
            Else
                locTimeStamp = Date.Now
            End If

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 1
            ' In this routine the whole loop runs while holding the cache lock, including the tag
            ' writes, synchronous reads and alarm queueing. Any other code locking
            ' m_TagParameterPaths waits for the entire batch. The Guid and Result routines hold it
            ' only around the lookup.
            SyncLock m_TagParameterPaths
                ModuleCommon.m_LastIndexInProcessValuesStep29 = 2
                locIndex = 0
                ModuleCommon.m_LastIndexInProcessValuesStep29 = 4
                ' Tags are visited in array order, and locIndex is incremented at the end of every
                ' pass. So locIndex is always the current tag's position and indexes Values,
                ' OperatorNames and EncryptedPasswords in step.
                For Each locTagName In Tags

                    ' The key is the tag string exactly as passed. On a miss the path is parsed
                    ' once and stored, and this routine only ever adds entries, so the cache gains
                    ' one entry per distinct tag string written.
                    If m_TagParameterPaths.ContainsKey(locTagName) Then
                        locBrowseParam = m_TagParameterPaths.Item(locTagName)
                    Else
                        locBrowseParam = New ClassTagParameterPaths(locTagName)
                        m_TagParameterPaths.Add(locTagName, locBrowseParam)
                    End If

                    ' Only IsLocal entries are written here. Every other entry falls to the Else
                    ' branch and is forwarded unchanged to the client interface after the loop.
                    If locBrowseParam.IsLocal Then
                        ' locOK starts True for each local entry and is cleared only when the tag
                        ' is not found. Only entries still True are written and produce operator
                        ' events.
                        locOK = True

                        ' The previous value stays "Unknown" unless operator events are enabled
                        ' and the current value can actually be obtained below.
                        Dim locPreviousValue As String = "Unknown"

                        ModuleCommon.m_LastIndexInProcessValuesStep29 = 5
                        ' An IsDirectOPC entry is not written, but locOK stays True. With operator
                        ' events enabled it still queues an event whose previous value is
                        ' "Unknown".
                        If locBrowseParam.IsDirectOPC Then
                            'Value Write Directly to OPC Server not Supported
                        Else
                            'Local Tag Write

                            ModuleCommon.m_LastIndexInProcessValuesStep29 = 7
                            ' The lookup uses TagNameIncludingGroup rather than the full tag
                            ' string, so writes addressed to different parameters of one tag
                            ' resolve to the same ClassTag object.
                            If m_Tags.ContainsKey(locBrowseParam.TagNameIncludingGroup) Then
                                locTagObj = m_Tags.Item(locBrowseParam.TagNameIncludingGroup)
                                ' Bit writes are a read-modify-write on a 64-bit word cached on
                                ' the tag value. The chosen bit is set or cleared, and the whole
                                ' word replaces the boolean in Values and is stored back, so a
                                ' later bit write to the same tag builds on it. Example: cached
                                ' word 5 (binary 101) with BitIndex 1 and True gives 5 Or 2 = 7;
                                ' with BitIndex 2 and False gives 5 And Not 4 = 1.
                                If locBrowseParam.IsBitItem Then
                                    'Change to obtain INT64 bits so bits past 31 can be accessed and written

                                    If locTagObj.Value.LastInt64ForBitWriteReady Then
                                        Dim locValue As Long
                                        locValue = locTagObj.Value.LastInt64ForBitWrite
                                        ' CType to Boolean accepts True/False, numbers and text
                                        ' such as "True". A value that cannot convert throws here
                                        ' with no local Catch, so the outer Catch ends the whole
                                        ' batch.
                                        If CType(Values(locIndex), Boolean) = True Then
                                            ' VB masks the shift count of a Long to its low six
                                            ' bits, so only BitIndex values 0 to 63 select
                                            ' distinct bits; 64 acts like 0.
                                            locValue = locValue Or (1L << locBrowseParam.BitIndex)
                                        Else
                                            'Clear bit
                                            locValue = locValue And Not (1L << locBrowseParam.BitIndex)
                                        End If
                                        ' The caller's Values array is modified in place, so after
                                        ' the call it holds the merged word. The operator event
                                        ' text below also shows the whole word rather than the
                                        ' requested boolean.
                                        Values(locIndex) = locValue
                                        locTagObj.Value.LastInt64ForBitWrite = locValue
                                    ElseIf locTagObj.Value.LastUInt64ForBitWriteReady Then
                                        Dim locValue As ULong
                                        locValue = locTagObj.Value.LastUInt64ForBitWrite
                                        If CType(Values(locIndex), Boolean) = True Then
                                            locValue = locValue Or (1UL << locBrowseParam.BitIndex)
                                        Else
                                            'Clear bit
                                            locValue = locValue And Not (1UL << locBrowseParam.BitIndex)
                                        End If
                                        Values(locIndex) = locValue
                                        locTagObj.Value.LastUInt64ForBitWrite = locValue
                                    End If

                                End If


                                ModuleCommon.m_LastIndexInProcessValuesStep29 = 9


                                ' The previous value is captured here, before the write is issued
                                ' below, so the event can show both old and new values.
                                If EnableAllWritesAsOperatorEvents = True Then
                                    ' For the "Value" parameter the text comes straight from the
                                    ' tag object. Any other parameter is fetched by reading the
                                    ' full tag string through SyncReadTags.
                                    If locBrowseParam.ParameterName = "Value" Then
                                        locPreviousValue = locTagObj.Value.ValueString
                                    Else
                                        'Read value of parameter for operator events
                                        Dim locTags(0) As String
                                        locTags(0) = locTagName
                                        Dim locReadResult As Object

                                        ' The result is treated as an object array with the values
                                        ' in element 1 and error numbers in element 2, one slot
                                        ' per requested tag. Only an error number of 0 replaces
                                        ' "Unknown".
                                        locReadResult = SyncReadTags("YOUR_MODULE_INTERFACE_KEY", "", locTags, False, True)
                                        If locReadResult IsNot Nothing Then
                                            Dim locObjArray As Object()
                                            Dim locValuesArray As Object()
                                            Dim locErrorNumberArray As Integer()

                                            locObjArray = CType(locReadResult, Object())
                                            locValuesArray = CType(locObjArray(1), Object())
                                            locErrorNumberArray = CType(locObjArray(2), Integer())
                                            If locErrorNumberArray(0) = 0 Then
                                                locPreviousValue = locValuesArray(0).ToString()
                                            End If
                                        End If
                                    End If
                                End If


                            Else
                                ' A missing tag is logged and locOK is cleared, so this entry gets
                                ' neither a write nor an operator event while the loop goes on to
                                ' the next tag.
                                locTagObj = Nothing
                                If m_LogErrors Then LogError("WriteTagValuesProcess: Tag does not exist Tag: " & locBrowseParam.FullTagPath)
                                locOK = False
                            End If

                            If locOK = True Then

                                ModuleCommon.m_LastIndexInProcessValuesStep29 = 11


                                ' The options carry only LockDriverInterfaceWriteQueue, with no
                                ' GUID or result tracking, so callers of this routine receive no
                                ' per-tag outcome.
                                WriteTag_Parameter_ValueWithGuid(locBrowseParam.ParameterName, Values(locIndex), locTagObj, locTimeStamp, New WriteTagOptions With {.LockDriverInterfaceWriteQueue = LockDriverInterfaceWriteQueue})

                            End If
                        End If

                        ' Events are built after the write, from the value actually passed to it,
                        ' which for bit items is the merged 64-bit word.
                        If EnableAllWritesAsOperatorEvents = True Then
                            If locOK = True Then
                                ModuleCommon.m_LastIndexInProcessValuesStep29 = 12
                                'Generate Operator Event
                                Try
                                    If CheckIfDouble(CStr(Values(locIndex))) Then
                                        Try
                                            locAlarmValue = Convert.ToDouble(Values(locIndex))
                                        Catch
                                            locAlarmValue = 0
                                        End Try
                                    Else
                                        locAlarmValue = 0
                                    End If


                                    ' The source name is the tag name plus "_OperatorEvent",
                                    ' giving each tag its own event source. A Nothing value
                                    ' appears as empty text; any exception here is logged and
                                    ' drops only this event.
                                    locOperatorEventAlarmToProcess = New ClassAlarmToProcess(locTagName & "_OperatorEvent", "Operator Event", "Operator Events", 0, OperatorNames(locIndex) & " requested change: " & locTagName & " : " & Convert.ToString(Values(locIndex)) & " Previous Value: " & locPreviousValue, True, locAlarmValue, locTimeStamp, 0, False, True)
                                    ' Enqueue is done while holding the queue object's own lock,
                                    ' the same object every routine here locks before enqueuing an
                                    ' operator event.
                                    SyncLock AlarmsToProcessQueue
                                        AlarmsToProcessQueue.Enqueue(locOperatorEventAlarmToProcess)
                                    End SyncLock
                                Catch ex As Exception
                                    If m_LogErrors Then LogError("WriteTagValuesProcess: Operator event not queued Tag: " & locTagName & " : " & ex.Message)
                                End Try


                            End If
                        End If

                    Else
                        ModuleCommon.m_LastIndexInProcessValuesStep29 = 13
                        ' Non-local entries carry only their tag, value, operator name and
                        ' encrypted password. They get no timestamp, no bit merging and no
                        ' operator event here.
                        locClientTags.Add(locTagName)
                        locClientValues.Add(Values(locIndex))
                        locClientOperatorNames.Add(OperatorNames(locIndex))
                        locClientEncryptedPasswords.Add(EncryptedPasswords(locIndex))

                    End If


                    locIndex += 1
                Next
            End SyncLock

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 14
            ' The client batch is sent once after the cache lock is released and is skipped
            ' entirely when every tag was local.
            If locClientTags.Count > 0 Then
                ModuleCommon.m_LastIndexInProcessValuesStep29 = 15
                AllClientTags.WriteValues(locClientOperatorNames.ToArray(), locClientEncryptedPasswords.ToArray(), locClientTags.ToArray(), locClientValues.ToArray())
            End If

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 22

        Catch ex As Exception
            ' Errors are only logged; the caller is not told that some tags may not have been
            ' written.
            If m_LogErrors Then LogError("ModuleCommon: WriteTagValuesProcess: Main Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Processes the same parallel arrays, plus one ClassOPCUAWriteData per tag that carries an OPC
    ''' UA write transaction and write-tag result keys. Rejected local entries and forwarded client
    ''' entries are completed here through the transaction callback and SetWriteTagsResult. Local
    ''' entries that reach the write pass their write data on in WriteTagOptions. Unlike the first
    ''' routine, there is no IsDirectOPC check, and the cache lock covers only the lookup.
    ''' </summary>
    Friend Shared Sub WriteTagValuesWithGuidProcess(ByVal OperatorNames() As String, ByVal EncryptedPasswords() As String, ByVal Tags() As String, ByVal Values() As Object, ByVal OPCUAWriteDatas() As ClassOPCUAWriteData, ByVal LockDriverInterfaceWriteQueue As Boolean)
        Try
            Dim locTagName As String
            Dim locTagObj As ClassTag = Nothing
            Dim locIndex As Integer = 0
            Dim locOK As Boolean
            Dim locBrowseParam As ClassTagParameterPaths
            Dim locClientTags As New List(Of String)
            Dim locClientValues As New List(Of Object)
            Dim locClientOperatorNames As New List(Of String)
            Dim locClientEncryptedPasswords As New List(Of String)
            Dim locTimeStamp As DateTime = Now
            Dim locAlarmValue As Double
            Dim locOperatorEventAlarmToProcess As ClassAlarmToProcess


            Dim locOPCUAWriteData As ClassOPCUAWriteData

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 0

            ' Reading the length throws when Tags is Nothing, which the outer Catch logs before
            ' any entry is handled or completed.
            locIndex = Tags.GetLength(0)

            If TimeStampIsUTC Then
                locTimeStamp = Date.UtcNow
            Else
                locTimeStamp = Date.Now
            End If

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 1

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 2
            locIndex = 0
            ModuleCommon.m_LastIndexInProcessValuesStep29 = 4
            ' OPCUAWriteDatas is indexed by the same locIndex, so it must be at least as long as
            ' Tags. A shorter array throws into the outer Catch and stops the batch.
            For Each locTagName In Tags

                ' Only the cache lookup and insert are locked, so the writes, reads and alarm
                ' queueing of concurrent calls can interleave.
                SyncLock m_TagParameterPaths
                    If m_TagParameterPaths.ContainsKey(locTagName) Then
                        locBrowseParam = m_TagParameterPaths.Item(locTagName)
                    Else
                        locBrowseParam = New ClassTagParameterPaths(locTagName)
                        m_TagParameterPaths.Add(locTagName, locBrowseParam)
                    End If
                End SyncLock

                ' locOK and the previous value are reset for each local entry, exactly as in the
                ' first routine.
                If locBrowseParam.IsLocal Then
                    locOK = True

                    Dim locPreviousValue As String = "Unknown"

                    ModuleCommon.m_LastIndexInProcessValuesStep29 = 5

                    'Local Tag Write

                    ModuleCommon.m_LastIndexInProcessValuesStep29 = 7
                    ' The tag is resolved by TagNameIncludingGroup, shared by all parameter paths
                    ' of the same tag.
                    If m_Tags.ContainsKey(locBrowseParam.TagNameIncludingGroup) Then
                        locTagObj = m_Tags.Item(locBrowseParam.TagNameIncludingGroup)
                        ' Wrapping the bit merge means a value that cannot convert to Boolean
                        ' fails only this entry, which is reported as a type mismatch, instead of
                        ' ending the batch.
                        Try
                        If locBrowseParam.IsBitItem Then
                            'Change to obtain INT64 bits so bits past 31 can be accessed and written

                            If locTagObj.Value.LastInt64ForBitWriteReady Then
                                Dim locValue As Long
                                locValue = locTagObj.Value.LastInt64ForBitWrite
                                If CType(Values(locIndex), Boolean) = True Then
                                    locValue = locValue Or (1L << locBrowseParam.BitIndex)
                                Else
                                    'Clear bit
                                    locValue = locValue And Not (1L << locBrowseParam.BitIndex)
                                End If
                                Values(locIndex) = locValue
                                locTagObj.Value.LastInt64ForBitWrite = locValue
                            ElseIf locTagObj.Value.LastUInt64ForBitWriteReady Then
                                Dim locValue As ULong
                                locValue = locTagObj.Value.LastUInt64ForBitWrite
                                If CType(Values(locIndex), Boolean) = True Then
                                    locValue = locValue Or (1UL << locBrowseParam.BitIndex)
                                Else
                                    'Clear bit
                                    locValue = locValue And Not (1UL << locBrowseParam.BitIndex)
                                End If
                                Values(locIndex) = locValue
                                locTagObj.Value.LastUInt64ForBitWrite = locValue
                            End If

                        End If
                        Catch ex As Exception
                            If m_LogErrors Then LogError("WriteTagValuesWithGuidProcess: Bit value not valid Tag: " & locBrowseParam.FullTagPath & " : " & ex.Message)
                            ' Clearing locOK stops the write and the operator event. The
                            ' previous-value read below still runs, but its result is not queued
                            ' for this entry.
                            locOK = False
                            locOPCUAWriteData = OPCUAWriteDatas(locIndex)
                            Try
                                ' The callback is invoked only when okToUse is set. Any exception
                                ' it throws is swallowed so one client callback cannot abort the
                                ' remaining tags.
                                If locOPCUAWriteData.okToUse Then
                                    CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.BadTypeMismatch, StatusCode), False)
                                End If
                            Catch
                            End Try
                            ' The write-tag result is set whatever okToUse is, using the entry's
                            ' own UseWriteTagsResult flag, GUID and index.
                            SetWriteTagsResult(locOPCUAWriteData.UseWriteTagsResult, locOPCUAWriteData.writeTagsGuid, locOPCUAWriteData.writeTagsIndex, SimpleEnums.WriteTagResult.Bad)
                        End Try


                        ModuleCommon.m_LastIndexInProcessValuesStep29 = 9


                        ' The previous value is read before the write below, by the same
                        ' direct-text or SyncReadTags route as the first routine.
                        If EnableAllWritesAsOperatorEvents = True Then
                            If locBrowseParam.ParameterName = "Value" Then
                                locPreviousValue = locTagObj.Value.ValueString
                            Else
                                'Read value of parameter for operator events
                                Dim locTags(0) As String
                                locTags(0) = locTagName
                                Dim locReadResult As Object

                                ' Only a zero error number in element 2 lets the value in element
                                ' 1 replace "Unknown".
                                locReadResult = SyncReadTags("YOUR_MODULE_INTERFACE_KEY", "", locTags, False, True)
                                If locReadResult IsNot Nothing Then
                                    Dim locObjArray As Object()
                                    Dim locValuesArray As Object()
                                    Dim locErrorNumberArray As Integer()

                                    locObjArray = CType(locReadResult, Object())
                                    locValuesArray = CType(locObjArray(1), Object())
                                    locErrorNumberArray = CType(locObjArray(2), Integer())
                                    If locErrorNumberArray(0) = 0 Then
                                        locPreviousValue = locValuesArray(0).ToString()
                                    End If
                                End If
                            End If
                        End If

                    Else
                        ' A tag not found in m_Tags is completed at once as BadNodeIdInvalid and
                        ' marked Bad. Nothing is written and no event is queued.
                        locTagObj = Nothing
                        If m_LogErrors Then LogError("WriteTagValuesWithGuidProcess: Tag does not exist Tag: " & locBrowseParam.FullTagPath)
                        locOK = False
                        locOPCUAWriteData = OPCUAWriteDatas(locIndex)

                        Try
                            If locOPCUAWriteData.okToUse Then
                                CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.BadNodeIdInvalid, StatusCode), False)
                            End If
                        Catch
                        End Try

                        SetWriteTagsResult(locOPCUAWriteData.UseWriteTagsResult, locOPCUAWriteData.writeTagsGuid, locOPCUAWriteData.writeTagsIndex, SimpleEnums.WriteTagResult.Bad)


                    End If

                    If locOK = True Then

                        ModuleCommon.m_LastIndexInProcessValuesStep29 = 11


                        ' UseGuid and the entry's OPCUAWriteData go along with the write. This
                        ' routine sends no completion of its own for a local entry that reaches
                        ' here.
                        WriteTag_Parameter_ValueWithGuid(locBrowseParam.ParameterName, Values(locIndex), locTagObj, locTimeStamp, New WriteTagOptions With {.LockDriverInterfaceWriteQueue = LockDriverInterfaceWriteQueue, .UseGuid = True, .locOPCUAWriteData = OPCUAWriteDatas(locIndex)})

                    End If

                    ' Operator events are queued exactly as in the first routine, stamped with the
                    ' batch timestamp.
                    If EnableAllWritesAsOperatorEvents = True Then
                        If locOK = True Then
                            ModuleCommon.m_LastIndexInProcessValuesStep29 = 12
                            'Generate Operator Event
                            Try
                                ' CStr of Nothing gives empty text, and any value that cannot be
                                ' read as a double records 0 as the event's numeric value.
                                If CheckIfDouble(CStr(Values(locIndex))) Then
                                    Try
                                        locAlarmValue = Convert.ToDouble(Values(locIndex))
                                    Catch
                                        locAlarmValue = 0
                                    End Try
                                Else
                                    locAlarmValue = 0
                                End If


                                ' A Nothing value appears as empty text; any exception here is logged
                                ' and drops only this event.
                                locOperatorEventAlarmToProcess = New ClassAlarmToProcess(locTagName & "_OperatorEvent", "Operator Event", "Operator Events", 0, OperatorNames(locIndex) & " requested change: " & locTagName & " : " & Convert.ToString(Values(locIndex)) & " Previous Value: " & locPreviousValue, True, locAlarmValue, locTimeStamp, 0, False, True)
                                ' The queue is locked on its own object, matching every other
                                ' enqueue in these routines.
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(locOperatorEventAlarmToProcess)
                                End SyncLock
                            Catch ex As Exception
                                If m_LogErrors Then LogError("WriteTagValuesWithGuidProcess: Operator event not queued Tag: " & locTagName & " : " & ex.Message)
                            End Try


                        End If
                    End If

                Else
                    ModuleCommon.m_LastIndexInProcessValuesStep29 = 13
                    ' The entry is queued for the client batch with its operator name and
                    ' encrypted password, in step with the other three lists.
                    locClientTags.Add(locTagName)
                    locClientValues.Add(Values(locIndex))
                    locClientOperatorNames.Add(OperatorNames(locIndex))
                    locClientEncryptedPasswords.Add(EncryptedPasswords(locIndex))

                    locOPCUAWriteData = OPCUAWriteDatas(locIndex)
                    Try
                        If locOPCUAWriteData.okToUse Then
                            ' Forwarded entries are reported Good as soon as they are queued. The
                            ' later AllClientTags.WriteValues call runs after the loop, and its
                            ' outcome does not change this status.
                            CType(CType(locOPCUAWriteData.transaction, TransactionHandle).Callback, WriteCompleteEventHandler).Invoke(locOPCUAWriteData.operationHandle, CType(locOPCUAWriteData.transaction, TransactionHandle).CallbackData, CType(StatusCodes.Good, StatusCode), False)
                        End If
                    Catch
                    End Try


                    ' The write-tag result also records Good for a forwarded entry at queue time,
                    ' keyed by the entry's GUID and index.
                    SetWriteTagsResult(locOPCUAWriteData.UseWriteTagsResult, locOPCUAWriteData.writeTagsGuid, locOPCUAWriteData.writeTagsIndex, SimpleEnums.WriteTagResult.Good)


                End If


                locIndex += 1
            Next

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 14
            If locClientTags.Count > 0 Then
                ModuleCommon.m_LastIndexInProcessValuesStep29 = 15
                ' One batched call after the loop sends every forwarded entry, and is skipped when
                ' none were collected.
                AllClientTags.WriteValues(locClientOperatorNames.ToArray(), locClientEncryptedPasswords.ToArray(), locClientTags.ToArray(), locClientValues.ToArray())
            End If

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 22

        Catch ex As Exception
            ' Errors are logged only; entries not reached before the failure get no callback or
            ' result from this routine.
            If m_LogErrors Then LogError("ModuleCommon: WriteTagValuesWithGuidProcess: Main Exception: " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' A variant whose outcomes go only to SetWriteTagsResult, always with the tracking flag True
    ''' and keyed by WriteTagGuids and WriteIndexes at the tag's position, without OPC UA callbacks.
    ''' Both arrays must be at least as long as Tags. As in the Guid routine, only the cache lookup
    ''' is locked and there is no IsDirectOPC check.
    ''' </summary>
    Friend Shared Sub WriteTagValuesWithResultProcess(ByVal OperatorNames() As String, ByVal EncryptedPasswords() As String, ByVal Tags() As String, ByVal Values() As Object, ByVal WriteIndexes() As Integer, ByVal WriteTagGuids() As String, ByVal LockDriverInterfaceWriteQueue As Boolean)
        Try
            Dim locTagName As String
            Dim locTagObj As ClassTag = Nothing
            Dim locIndex As Integer = 0
            Dim locOK As Boolean
            Dim locBrowseParam As ClassTagParameterPaths
            Dim locClientTags As New List(Of String)
            Dim locClientValues As New List(Of Object)
            Dim locClientOperatorNames As New List(Of String)
            Dim locClientEncryptedPasswords As New List(Of String)
            Dim locTimeStamp As DateTime = Now
            Dim locAlarmValue As Double
            Dim locOperatorEventAlarmToProcess As ClassAlarmToProcess

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 0

            locIndex = Tags.GetLength(0)

            If TimeStampIsUTC Then
                locTimeStamp = Date.UtcNow
            Else
                locTimeStamp = Date.Now
            End If

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 1

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 2
            locIndex = 0
            ModuleCommon.m_LastIndexInProcessValuesStep29 = 4
            For Each locTagName In Tags

                ' The lock covers only the cache lookup and insert; everything after it runs
                ' unlocked.
                SyncLock m_TagParameterPaths
                    If m_TagParameterPaths.ContainsKey(locTagName) Then
                        locBrowseParam = m_TagParameterPaths.Item(locTagName)
                    Else
                        locBrowseParam = New ClassTagParameterPaths(locTagName)
                        m_TagParameterPaths.Add(locTagName, locBrowseParam)
                    End If
                End SyncLock

                ' locOK and the previous value are reset for each local entry before the lookup.
                If locBrowseParam.IsLocal Then
                    locOK = True

                    Dim locPreviousValue As String = "Unknown"

                    ModuleCommon.m_LastIndexInProcessValuesStep29 = 5

                    'Local Tag Write

                    ModuleCommon.m_LastIndexInProcessValuesStep29 = 7
                    ' The tag is found by TagNameIncludingGroup, so parameter writes reach the
                    ' same ClassTag.
                    If m_Tags.ContainsKey(locBrowseParam.TagNameIncludingGroup) Then
                        locTagObj = m_Tags.Item(locBrowseParam.TagNameIncludingGroup)
                        ' The bit merge is guarded so a value that cannot convert to Boolean marks
                        ' only this entry Bad and lets the loop continue.
                        Try
                        If locBrowseParam.IsBitItem Then
                            'Change to obtain INT64 bits so bits past 31 can be accessed and written

                            If locTagObj.Value.LastInt64ForBitWriteReady Then
                                Dim locValue As Long
                                locValue = locTagObj.Value.LastInt64ForBitWrite
                                If CType(Values(locIndex), Boolean) = True Then
                                    locValue = locValue Or (1L << locBrowseParam.BitIndex)
                                Else
                                    'Clear bit
                                    locValue = locValue And Not (1L << locBrowseParam.BitIndex)
                                End If
                                Values(locIndex) = locValue
                                locTagObj.Value.LastInt64ForBitWrite = locValue
                            ElseIf locTagObj.Value.LastUInt64ForBitWriteReady Then
                                Dim locValue As ULong
                                locValue = locTagObj.Value.LastUInt64ForBitWrite
                                If CType(Values(locIndex), Boolean) = True Then
                                    locValue = locValue Or (1UL << locBrowseParam.BitIndex)
                                Else
                                    'Clear bit
                                    locValue = locValue And Not (1UL << locBrowseParam.BitIndex)
                                End If
                                Values(locIndex) = locValue
                                locTagObj.Value.LastUInt64ForBitWrite = locValue
                            End If

                        End If
                        Catch ex As Exception
                            If m_LogErrors Then LogError("WriteTagValuesWithResultProcess: Bit value not valid Tag: " & locBrowseParam.FullTagPath & " : " & ex.Message)
                            locOK = False
                            ' The failure is recorded under this entry's GUID and index. Clearing
                            ' locOK prevents both the write and the operator event.
                            SetWriteTagsResult(True, WriteTagGuids(locIndex), WriteIndexes(locIndex), SimpleEnums.WriteTagResult.Bad)
                        End Try


                        ModuleCommon.m_LastIndexInProcessValuesStep29 = 9


                        ' The previous value is taken before the write, by the same direct-text or
                        ' SyncReadTags route as the other routines.
                        If EnableAllWritesAsOperatorEvents = True Then
                            If locBrowseParam.ParameterName = "Value" Then
                                locPreviousValue = locTagObj.Value.ValueString
                            Else
                                'Read value of parameter for operator events
                                Dim locTags(0) As String
                                locTags(0) = locTagName
                                Dim locReadResult As Object

                                locReadResult = SyncReadTags("YOUR_MODULE_INTERFACE_KEY", "", locTags, False, True)
                                If locReadResult IsNot Nothing Then
                                    Dim locObjArray As Object()
                                    Dim locValuesArray As Object()
                                    Dim locErrorNumberArray As Integer()

                                    locObjArray = CType(locReadResult, Object())
                                    locValuesArray = CType(locObjArray(1), Object())
                                    locErrorNumberArray = CType(locObjArray(2), Integer())
                                    If locErrorNumberArray(0) = 0 Then
                                        locPreviousValue = locValuesArray(0).ToString()
                                    End If
                                End If
                            End If
                        End If

                    Else
                        locTagObj = Nothing
                        If m_LogErrors Then LogError("WriteTagValuesWithResultProcess: Tag does not exist Tag: " & locBrowseParam.FullTagPath)
                        locOK = False
                        ' A missing tag is marked Bad immediately, and nothing is written for it.
                        SetWriteTagsResult(True, WriteTagGuids(locIndex), WriteIndexes(locIndex), SimpleEnums.WriteTagResult.Bad)
                    End If

                    If locOK = True Then

                        ModuleCommon.m_LastIndexInProcessValuesStep29 = 11


                        ' The GUID and index travel with the write in WriteTagOptions. This
                        ' routine records no result itself for a local entry that reaches here.
                        WriteTag_Parameter_ValueWithGuid(locBrowseParam.ParameterName, Values(locIndex), locTagObj, locTimeStamp, New WriteTagOptions With {.LockDriverInterfaceWriteQueue = LockDriverInterfaceWriteQueue, .UseWriteTagsResult = True, .writeTagsIndex = WriteIndexes(locIndex), .writeTagsGuid = WriteTagGuids(locIndex)})

                    End If

                    If EnableAllWritesAsOperatorEvents = True Then
                        If locOK = True Then
                            ModuleCommon.m_LastIndexInProcessValuesStep29 = 12
                            'Generate Operator Event
                            Try
                                If CheckIfDouble(CStr(Values(locIndex))) Then
                                    Try
                                        locAlarmValue = Convert.ToDouble(Values(locIndex))
                                    Catch
                                        locAlarmValue = 0
                                    End Try
                                Else
                                    locAlarmValue = 0
                                End If


                                ' A Nothing value appears as empty text; any exception here is logged
                                ' and drops only this event.
                                locOperatorEventAlarmToProcess = New ClassAlarmToProcess(locTagName & "_OperatorEvent", "Operator Event", "Operator Events", 0, OperatorNames(locIndex) & " requested change: " & locTagName & " : " & Convert.ToString(Values(locIndex)) & " Previous Value: " & locPreviousValue, True, locAlarmValue, locTimeStamp, 0, False, True)
                                ' Enqueue happens under the queue object's own lock, as in every
                                ' routine here.
                                SyncLock AlarmsToProcessQueue
                                    AlarmsToProcessQueue.Enqueue(locOperatorEventAlarmToProcess)
                                End SyncLock
                            Catch ex As Exception
                                If m_LogErrors Then LogError("WriteTagValuesWithResultProcess: Operator event not queued Tag: " & locTagName & " : " & ex.Message)
                            End Try


                        End If
                    End If

                Else
                    ModuleCommon.m_LastIndexInProcessValuesStep29 = 13
                    locClientTags.Add(locTagName)
                    locClientValues.Add(Values(locIndex))
                    locClientOperatorNames.Add(OperatorNames(locIndex))
                    locClientEncryptedPasswords.Add(EncryptedPasswords(locIndex))

                    ' Forwarded entries are marked Good when they are queued, before the batched
                    ' AllClientTags.WriteValues call after the loop.
                    SetWriteTagsResult(True, WriteTagGuids(locIndex), WriteIndexes(locIndex), SimpleEnums.WriteTagResult.Good)
                End If


                locIndex += 1
            Next

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 14
            If locClientTags.Count > 0 Then
                ModuleCommon.m_LastIndexInProcessValuesStep29 = 15
                ' All forwarded entries go out in one call, skipped when none were collected.
                AllClientTags.WriteValues(locClientOperatorNames.ToArray(), locClientEncryptedPasswords.ToArray(), locClientTags.ToArray(), locClientValues.ToArray())
            End If

            ModuleCommon.m_LastIndexInProcessValuesStep29 = 22

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: WriteTagValuesWithGuidProcess: Main Exception: " & ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' An overload that takes one timestamp per tag. Each timestamp is used both for the write,
    ''' with UseValueTime set, and for the operator event, instead of one time for the batch. Like
    ''' the first routine, it holds the cache lock for the whole loop and gives the caller no
    ''' outcomes. It also rejects any tag string without a dot.
    ''' </summary>
    Friend Shared Sub WriteTagValuesProcess(ByVal OperatorNames() As String, ByVal EncryptedPasswords() As String, ByVal Tags() As String, ByVal Values() As Object, ByVal TimeStamps() As DateTime, ByVal IncludeQualities() As Boolean, ByVal OPCQualities() As Short, ByVal LockDriverInterfaceWriteQueue As Boolean)
        Try

            'Client Tags are passed into this sub in arrays
            Dim locTagName As String
            Dim locTagObj As ClassTag = Nothing
            Dim locIndex As Integer
            Dim locOK As Boolean

            'Tracks which value changes were processed
            Dim locValueChangeProcessed(Tags.GetLength(0) - 1) As Boolean
            Dim locBrowseParam As ClassTagParameterPaths


            'Client tags passed back into OPCClientTags
            Dim locClientTags As New List(Of String)
            Dim locClientValues As New List(Of Object)
            Dim locClientOperatorNames As New List(Of String)
            Dim locClientEncryptedPasswords As New List(Of String)

            Dim locAlarmValue As Double
            Dim locOperatorEventAlarmToProcess As ClassAlarmToProcess


            ' The entire loop runs under the cache lock, so other callers locking
            ' m_TagParameterPaths wait for all writes, reads and alarm queueing in this batch.
            SyncLock m_TagParameterPaths

                'Parse Tags
                locIndex = 0
                For Each locTagName In Tags

                    ' locOK is reset for every entry, local or not, so a rejection on one tag
                    ' never carries over to the next.
                    locOK = True

                    If m_TagParameterPaths.ContainsKey(locTagName) Then
                        locBrowseParam = m_TagParameterPaths.Item(locTagName)
                    Else
                        locBrowseParam = New ClassTagParameterPaths(locTagName)
                        m_TagParameterPaths.Add(locTagName, locBrowseParam)
                    End If

                    ' Only local entries are written here; the rest are forwarded to the client
                    ' interface after the lock is released.
                    If locBrowseParam.IsLocal Then

                        Dim locPreviousValue As String = "Unknown"

                        ' An IsDirectOPC entry is not written, but locOK stays True, so it can
                        ' still produce an operator event and counts as processed.
                        If locBrowseParam.IsDirectOPC Then
                            'Value Write Directly to OPC Server not Supported

                        Else
                            'Local Tag Write

                            If m_Tags.ContainsKey(locBrowseParam.TagNameIncludingGroup) Then

                                ' The lookup, bit merge and previous-value read share one Try. Any
                                ' exception among them, such as a value that cannot convert to
                                ' Boolean, is logged with the tag's path and drops only this
                                ' entry.
                                Try
                                    locTagObj = m_Tags.Item(locBrowseParam.TagNameIncludingGroup)

                                    ' The merge matches the other routines: set or clear the
                                    ' chosen bit in the cached 64-bit word, then replace the value
                                    ' with that word and store it back.
                                    If locBrowseParam.IsBitItem Then
                                        'Change to obtain INT64 bits so bits past 31 can be accessed and written
                                        If locTagObj.Value.LastInt64ForBitWriteReady Then
                                            Dim locValue As Long
                                            locValue = locTagObj.Value.LastInt64ForBitWrite
                                            If CType(Values(locIndex), Boolean) = True Then
                                                locValue = locValue Or (1L << locBrowseParam.BitIndex)
                                            Else
                                                'Clear bit
                                                locValue = locValue And Not (1L << locBrowseParam.BitIndex)
                                            End If
                                            Values(locIndex) = locValue
                                            locTagObj.Value.LastInt64ForBitWrite = locValue
                                        ElseIf locTagObj.Value.LastUInt64ForBitWriteReady Then
                                            Dim locValue As ULong
                                            locValue = locTagObj.Value.LastUInt64ForBitWrite
                                            If CType(Values(locIndex), Boolean) = True Then
                                                locValue = locValue Or (1UL << locBrowseParam.BitIndex)
                                            Else
                                                'Clear bit
                                                locValue = locValue And Not (1UL << locBrowseParam.BitIndex)
                                            End If
                                            Values(locIndex) = locValue
                                            locTagObj.Value.LastUInt64ForBitWrite = locValue
                                        End If


                                    End If

                                    ' The previous value is captured before the write, by direct
                                    ' text for "Value" and by SyncReadTags for other parameters.
                                    If EnableAllWritesAsOperatorEvents = True Then
                                        If locBrowseParam.ParameterName = "Value" Then
                                            locPreviousValue = locTagObj.Value.ValueString
                                        Else
                                            'Read value of parameter for operator events
                                            Dim locTags(0) As String
                                            locTags(0) = locTagName
                                            Dim locReadResult As Object

                                            locReadResult = SyncReadTags("YOUR_MODULE_INTERFACE_KEY", "", locTags, False, True)
                                            If locReadResult IsNot Nothing Then
                                                Dim locObjArray As Object()
                                                Dim locValuesArray As Object()
                                                Dim locErrorNumberArray As Integer()

                                                locObjArray = CType(locReadResult, Object())
                                                locValuesArray = CType(locObjArray(1), Object())
                                                locErrorNumberArray = CType(locObjArray(2), Integer())
                                                ' Only error number 0 lets the read value replace
                                                ' "Unknown".
                                                If locErrorNumberArray(0) = 0 Then
                                                    locPreviousValue = locValuesArray(0).ToString()
                                                End If
                                            End If
                                        End If
                                    End If

                                Catch ex As Exception
                                    If m_LogErrors Then LogError("WriteTagValuesProcess: Tag does not exist Tag: " & locBrowseParam.FullTagPath)
                                    locOK = False
                                    locTagObj = Nothing
                                End Try

                            Else
                                ' When m_Tags has no such key, locTagObj is cleared so the check
                                ' below logs the tag as missing.
                                locTagObj = Nothing
                            End If

                            ' This check also rejects a key that maps to Nothing, and locTagObj is
                            ' never Nothing when locOK stays True afterwards.
                            If locOK = True AndAlso locTagObj Is Nothing Then
                                If m_LogErrors Then LogError("WriteTagValuesProcess: Tag does not exist Tag: " & locBrowseParam.FullTagPath)
                                locOK = False


                            End If

                            If locOK = True Then
                                ' The tag string must contain at least one dot. Example: "Tank1"
                                ' splits into 1 part and is rejected without a log entry, while
                                ' "Group.Tank1" gives 2 parts and is written.
                                If locTagName.Split(".").GetLength(0) < 2 Then
                                    'need full path on tag name to write into
                                    locOK = False

                                End If
                            End If
                            If locOK = True Then
                                ' Each write uses the caller's own timestamp for this position,
                                ' and UseValueTime passes that choice on to
                                ' WriteTag_Parameter_ValueWithGuid.
                                WriteTag_Parameter_ValueWithGuid(locBrowseParam.ParameterName, Values(locIndex), locTagObj, TimeStamps(locIndex), New WriteTagOptions With {.LockDriverInterfaceWriteQueue = LockDriverInterfaceWriteQueue, .UseValueTime = True})
                            End If
                        End If

                        ' The event reflects the final locOK, so entries rejected by the dot check
                        ' produce no event.
                        If EnableAllWritesAsOperatorEvents = True Then
                            If locOK = True Then

                                'Generate Operator Event
                                Try
                                    ' CStr of Nothing gives empty text. Text that is not a double,
                                    ' or that fails to convert, records 0 as the event value.
                                    If CheckIfDouble(CStr(Values(locIndex))) Then
                                        Try
                                            locAlarmValue = Convert.ToDouble(Values(locIndex))
                                        Catch
                                            locAlarmValue = 0
                                        End Try
                                    Else
                                        locAlarmValue = 0
                                    End If


                                    ' A Nothing value appears as empty text; any exception here is logged
                                    ' and drops only this event.
                                    locOperatorEventAlarmToProcess = New ClassAlarmToProcess(locTagName & "_OperatorEvent", "Operator Event", "Operator Events", 0, OperatorNames(locIndex) & " requested change: " & locTagName & " : " & Convert.ToString(Values(locIndex)) & " Previous Value: " & locPreviousValue, True, locAlarmValue, TimeStamps(locIndex), 0, False, True)
                                    SyncLock AlarmsToProcessQueue
                                        AlarmsToProcessQueue.Enqueue(locOperatorEventAlarmToProcess)
                                    End SyncLock
                                Catch ex As Exception
                                    If m_LogErrors Then LogError("WriteTagValuesProcess: Operator event not queued Tag: " & locTagName & " : " & ex.Message)
                                End Try
                            End If
                        End If

                        ' The outcome is recorded by position for local entries only; forwarded
                        ' entries keep the array's default of False.
                        locValueChangeProcessed(locIndex) = locOK

                    Else
                        ' Forwarded entries keep their operator name and encrypted password in
                        ' step with the tag and value, but their per-tag timestamps are not passed
                        ' on.
                        locClientTags.Add(locTagName)
                        locClientValues.Add(Values(locIndex))
                        locClientOperatorNames.Add(OperatorNames(locIndex))
                        locClientEncryptedPasswords.Add(EncryptedPasswords(locIndex))

                    End If

                    locIndex += 1
                Next

            End SyncLock

            'Send remaining items to OPC Client Interface
            If locClientTags.Count > 0 Then
                ' The client batch is sent after the cache lock is released, so slow client writes
                ' do not hold other users of the cache.
                ModuleCommon.m_LastIndexInProcessValuesStep29 = 15
                AllClientTags.WriteValues(locClientOperatorNames.ToArray(), locClientEncryptedPasswords.ToArray(), locClientTags.ToArray(), locClientValues.ToArray())
            End If

        Catch ex As Exception
            ' Failures are logged only; the caller is not told which tags were written before the
            ' exception.
            If m_LogErrors Then LogError("ModuleCommon: WriteTagValuesProcess: Main Exception: " & ex.Message)

        End Try
    End Sub

End Class
