' Turns requests to write tag values into items on a set of shared concurrent queues, picking the
' queue by whether a write carries a timestamp, event data, an OPC UA completion handle or a
' request for per-tag results. The public entry points either enqueue directly with no checks, or
' forward to private methods that do the work. Those methods first return when the runtime is not
' running, then run the matching security check unless security is set to enable all, then enqueue
' one item per tag left. The result-returning functions register a result entry under a fresh GUID
' string in ModuleCommon.ColWriteTagsWithResults before queuing, block on that entry's MRE for up
' to 60 seconds, and then build one code per tag from the entry's Results. Tag, value, timestamp
' and event arrays are parallel and are indexed together throughout.
Imports System.Collections.Concurrent
Imports System.Globalization
Imports NormeTra.UaBase
Imports NormeTra.UaServer

Partial Class FENREVELWriteTagValues

    Friend Shared m_WriteTag_Parameter_Value_Index As Integer
    ''' <summary>
    ''' Latch for the security-restriction system error. It is set when a write ends with no tags,
    ''' so the error is logged once, and it is cleared with a "passed" message on the next write
    ''' that still has tags. Only localWriteTagValues reads or sets it.
    ''' </summary>
    Private Shared m_SystemErrorSecurityWriteFail01 As Boolean = False
    Private Shared m_SystemErrorWriteTagFailList As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    ''' <summary>
    ''' Plain writes with no timestamp, fed by the three Add methods, localWriteTagValues and the
    ''' no-timestamp branch of localWriteTagValuesWithEventData. Items from the Add methods carry an
    ''' empty user name and password.
    ''' </summary>
    Friend Shared writeValueQueue As New ConcurrentQueue(Of ClassWriteValue)
    ''' <summary>
    ''' Writes from WriteTagValuesWithGuid, each paired with the ClassOPCUAWriteData at the same
    ''' index so completion can be reported back to the OPC UA caller.
    ''' </summary>
    Friend Shared writeValueWithGuidQueue As New ConcurrentQueue(Of ClassWriteValueWithGuid)
    ''' <summary>
    ''' Result-tracked writes from WriteTagsWithResults; each item carries the tag's original index
    ''' and the GUID string that keys its ClassWriteTagsResultEntry.
    ''' </summary>
    Friend Shared writeValueWithResultQueue As New ConcurrentQueue(Of ClassWriteValueWithResult)
    ''' <summary>
    ''' Timestamped writes from both timestamp methods and from the timestamp-only branch of
    ''' localWriteTagValuesWithEventData.
    ''' </summary>
    Friend Shared writeValueQueueWithTimeStamps As New ConcurrentQueue(Of ClassWriteValue)
    ''' <summary>
    ''' Result-tracked timestamped writes from WriteTagsWithResultsWithTimeStamps, keyed by index
    ''' and GUID string the same way as writeValueWithResultQueue.
    ''' </summary>
    Friend Shared writeValueQueueWithResultsWithTimeStamps As New ConcurrentQueue(Of ClassWriteValueWithResult)
    ''' <summary>
    ''' Writes carrying event description, priority and group; only the event branch of
    ''' localWriteTagValuesWithEventData enqueues here, with the operator name in the user slot.
    ''' </summary>
    Friend Shared writeValueQueueWithEventData As New ConcurrentQueue(Of ClassWriteValue)

    ''' <summary>
    ''' Enqueues a single write with no runtime check and no security check, using empty
    ''' credentials.
    ''' </summary>
    Friend Shared Sub AddWriteValue(ByVal Tag As String, ByVal Value As Object)

        writeValueQueue.Enqueue(New ClassWriteValue("", "", Tag, Value))

    End Sub
    ''' <summary>
    ''' Takes a flat array of alternating entries, a tag at each even index and its value at the
    ''' following odd index, and queues each pair the way AddWriteValue does.
    ''' </summary>
    Friend Shared Sub AddRawWriteValues(ByVal TagsAndValues As Object())

        Try

            ' The division is floating point and CInt rounds halves to even. A length of 4 gives 2
            ' pairs. A length of 5 gives 2.5, rounded to 2, so the last tag is ignored. A length
            ' of 3 gives 1.5, rounded to 2, so the second pass reads index 3 and throws, and the
            ' Catch logs it after one pair has been queued.
            Dim NumberOfValuesToLog As Integer = CInt(TagsAndValues.GetLength(0) / 2)
            Dim ValueLoopIndex As Integer
            Dim LogTag As String
            Dim LogValue As Object
            Dim TagsAndValuesIndex As Integer = 0


            ' Pairs queued before an exception stay queued; nothing is undone.
            For ValueLoopIndex = 0 To NumberOfValuesToLog - 1
                LogTag = CStr(TagsAndValues(TagsAndValuesIndex))
                TagsAndValuesIndex += 1
                LogValue = CObj(TagsAndValues(TagsAndValuesIndex))
                TagsAndValuesIndex += 1

                writeValueQueue.Enqueue(New ClassWriteValue("", "", LogTag, LogValue))

            Next

        Catch ex As Exception
            ' Errors here and in the other Catch blocks are logged only when m_LogErrors is set;
            ' otherwise the exception is swallowed and the caller sees nothing.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleOPCSystems: AddRawWriteValues: Main Exception: " + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Queues Tags(i) with Values(i) for each index, with no runtime or security check. If Values
    ''' is shorter than Tags, indexing throws partway and the Catch logs it, leaving the earlier
    ''' pairs queued.
    ''' </summary>
    Friend Shared Sub AddWriteValues(ByVal Tags() As String, ByVal Values() As Object)

        Try
            ' An empty tag array returns at once; a Nothing array throws on GetLength and lands in
            ' the Catch.
            If (Tags.GetLength(0) < 1) Then
                Return
            End If

            Dim ValueLoopIndex As Integer

            For ValueLoopIndex = 0 To Tags.GetLength(0) - 1

                writeValueQueue.Enqueue(New ClassWriteValue("", "", Tags(ValueLoopIndex), Values(ValueLoopIndex)))

            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleOPCSystems: AddWriteValues: Main Exception: " + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Secured entry point; all the work, including the runtime check, happens in
    ''' localWriteTagValues.
    ''' </summary>
    Friend Shared Sub SecureWriteTagValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal RESTLogString As String, ByVal Tags() As String, ByVal Values() As Object, ByVal localMasterOverride As Boolean)

        localWriteTagValues(SecUserName, SecPasswordEncrypted, RESTLogString, Tags, Values, localMasterOverride)

    End Sub
    ''' <summary>
    ''' Passes empty credentials and an empty REST log string, so when SecurityEnableAll is set no
    ''' REST transaction is logged for these calls.
    ''' </summary>
    Friend Shared Sub WriteTagValues(ByVal Tags() As String, ByVal Values() As Object, ByVal localMasterOverride As Boolean)

        localWriteTagValues("", "", "", Tags, Values, localMasterOverride)

    End Sub

    Friend Shared Sub SecureWriteTagValuesWithTimeStamps(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Tags() As String, ByVal Values() As Object, ByVal TimeStamps() As DateTime)

        localWriteTagValuesWithTimeStamps(SecUserName, SecPasswordEncrypted, Tags, Values, TimeStamps)

    End Sub
    Friend Shared Sub SecureWriteTagValuesWithTimeStampValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Tags() As String, ByVal Values() As Object, ByVal TimeStampValues() As String)

        localWriteTagValuesWithTimeStampValues(SecUserName, SecPasswordEncrypted, Tags, Values, TimeStampValues)

    End Sub

    Friend Shared Sub SecureWriteTagValuesWithEventData(ByVal SecUserName As String _
                                                              , ByVal SecPasswordEncrypted As String _
                                                              , ByVal OperatorName As String _
                                                              , ByVal Tags() As String _
                                                              , ByVal Values() As Object _
                                                              , ByVal IncludeTimeStamps() As Boolean _
                                                              , ByVal TimeStampValues() As String _
                                                              , ByVal IncludeEventData() As Boolean _
                                                              , ByVal EventDescriptions() As String _
                                                              , ByVal EventPriorities() As Integer _
                                                              , ByVal EventGroups() As String)

        localWriteTagValuesWithEventData(SecUserName, SecPasswordEncrypted, OperatorName, Tags, Values, IncludeTimeStamps, TimeStampValues, IncludeEventData, EventDescriptions, EventPriorities, EventGroups)

    End Sub

    ''' <summary>
    ''' Shared path for WriteTagValues and SecureWriteTagValues. Outside runtime it returns at once,
    ''' so writes made then are dropped with no log entry.
    ''' </summary>
    Private Shared Sub localWriteTagValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal RESTLogString As String, ByVal Tags() As String, ByVal Values() As Object, ByVal localMasterOverride As Boolean)

        If Not FENREVELRuntime.m_InRuntime Then
            Return
        End If

        Try
            ' With security enforced, CheckWriteTags runs first, and the Nothing and empty checks
            ' below see whatever Tags holds after it. With enable-all, the only extra step is a
            ' transaction log entry, written only when REST transaction logging is on and a REST
            ' log string was passed.
            If Not ModuleCommon.SecurityEnableAll Then
                FENREVELSecurity.Securities.CheckWriteTags(SecUserName, SecPasswordEncrypted, RESTLogString, Tags, Values, localMasterOverride)
            ElseIf (FENREVELLogs.m_LogTransactionsRESTAPI AndAlso (RESTLogString <> "")) Then
                RESTLogString = "REST API taglists/set:" & vbCrLf & " All tags allowed to write with Enable All" & vbCrLf & RESTLogString
                FENREVELLogs.LogTransaction(RESTLogString)
            End If

            ' A Nothing list and an empty list both count as fully restricted by security; the
            ' latch keeps repeated empty writes from logging the same system error again.
            If Tags Is Nothing Then
                If Not m_SystemErrorSecurityWriteFail01 Then
                    m_SystemErrorSecurityWriteFail01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Write", "Security", "Failure - 001", 001, "All tags to write have been restriced by security.", False, False, "", New StackFrame(0, True))
                End If
                Return
            End If

            If Tags.GetLength(0) < 1 Then
                If Not m_SystemErrorSecurityWriteFail01 Then
                    m_SystemErrorSecurityWriteFail01 = True
                    FENREVELLogs.LogSystemErrorWithStack(0, True, "Write", "Security", "Failure - 001", 001, "All tags to write have been restriced by security.", False, False, "", New StackFrame(0, True))
                End If
                Return

            ElseIf m_SystemErrorSecurityWriteFail01 Then
                m_SystemErrorSecurityWriteFail01 = False
                FENREVELLogs.LogSystemError(0, False, "Write", "Security", "Failure - 001", 001, "Tags passed security check.")
            End If

            Dim ValueLoopIndex As Integer = 0
            ' Each tag is queued first, then metric emission and usage tracking run in their own
            ' Try blocks, so a failure in either is swallowed and cannot stop the remaining tags
            ' from being queued.
            For ValueLoopIndex = 0 To Tags.GetLength(0) - 1

                ' Add value to write queue
                writeValueQueue.Enqueue(New ClassWriteValue(SecUserName, SecPasswordEncrypted, Tags(ValueLoopIndex), Values(ValueLoopIndex)))

                ' Emit tag value write metric/event/trace
                Try
                    FENREVELConfig.EmitTagValueWrite(SecUserName, Tags(ValueLoopIndex), Values(ValueLoopIndex), Nothing)
                Catch
                End Try

                ' Record tag usage for dashboard (channel resolution chain)
                Try
                    If FENREVELTagUsage.TrackTagUsage Then
                        ' identity is True when the current audit context is a REST call or the
                        ' configuration app.
                        Dim identity = FENREVELConfig.AuditContext.IsRest OrElse FENREVELConfig.AuditContext.IsConfigApp
                        Dim writeChannel = FENREVELTagUsage.CurrentWriteChannel()
                        ' A write is recorded only when something identifies its source: an
                        ' explicit write channel, a user name, or a REST or configuration-app
                        ' context. When no explicit channel is set, the client type is taken from
                        ' the audit context.
                        If writeChannel.HasValue OrElse Not String.IsNullOrEmpty(SecUserName) OrElse identity Then
                            FENREVELTagUsage.RecordWrite(Tags(ValueLoopIndex), If(writeChannel.HasValue, writeChannel.Value, FENREVELTagUsage.ClientTypeFromAudit()))
                        End If
                    End If
                Catch
                End Try

            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localWriteTagValues: Main Exception: " + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Queues writes that came through the OPC UA server, pairing each tag with its
    ''' ClassOPCUAWriteData so the result can be reported to the client later. OPCUAWriteDatas is
    ''' indexed in step with Tags.
    ''' </summary>
    Friend Shared Sub WriteTagValuesWithGuid(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Tags() As String, ByVal Values() As Object, ByVal OPCUAWriteDatas() As ClassOPCUAWriteData, ByVal localMasterOverride As Boolean)

        ' Outside runtime every pending write fails at once. Entries marked okToUse get their
        ' transaction callback invoked with BadNoCommunication, and every entry, usable or not,
        ' gets result code 5 through SetWriteTagsResult. This loop sits outside the Try, so
        ' OPCUAWriteDatas must not be Nothing here.
        If Not FENREVELRuntime.m_InRuntime Then
            For Each OPCUAWriteData As ClassOPCUAWriteData In OPCUAWriteDatas
                Try
                    If OPCUAWriteData.okToUse Then
                        ' The transaction is held as Object and cast to TransactionHandle, and its
                        ' Callback is cast to WriteCompleteEventHandler. Any failed cast or
                        ' callback error is swallowed, so the result code below is still set.
                        DirectCast(DirectCast(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).Callback, NormeTra.UaServer.WriteCompleteEventHandler).Invoke(OPCUAWriteData.operationHandle, DirectCast(OPCUAWriteData.transaction, NormeTra.UaServer.TransactionHandle).CallbackData, CType(StatusCodes.BadNoCommunication, StatusCode), False)
                    End If
                Catch
                End Try
                ModuleCommon_Utils.SetWriteTagsResult(OPCUAWriteData.UseWriteTagsResult, OPCUAWriteData.writeTagsGuid, OPCUAWriteData.writeTagsIndex, 5)
            Next
            Return
        End If

        Try

            ' Unlike localWriteTagValues, a Nothing or empty list after the check returns without
            ' logging a system error.
            If Not ModuleCommon.SecurityEnableAll Then _
                FENREVELSecurity.Securities.CheckWriteTagsWithGuids(SecUserName _
                                                  , SecPasswordEncrypted _
                                                  , Tags _
                                                  , Values _
                                                  , OPCUAWriteDatas _
                                                  , localMasterOverride)

            If Tags Is Nothing Then
                Return
            End If

            If Tags.GetLength(0) < 1 Then
                Return
            End If

            Dim ValueLoopIndex As Integer = 0
            For ValueLoopIndex = 0 To Tags.GetLength(0) - 1
                writeValueWithGuidQueue.Enqueue(New ClassWriteValueWithGuid(SecUserName, SecPasswordEncrypted, Tags(ValueLoopIndex), Values(ValueLoopIndex), OPCUAWriteDatas(ValueLoopIndex)))
                ' Record tag usage for dashboard (OPC-UA write channel)
                Try
                    ' okToUse on the paired write data marks an OPC UA server write; failing that,
                    ' a user name marks a .NET binary client, and with neither no usage is
                    ' recorded.
                    If FENREVELTagUsage.TrackTagUsage Then
                        Dim d = OPCUAWriteDatas(ValueLoopIndex)
                        If d IsNot Nothing AndAlso d.okToUse Then
                            FENREVELTagUsage.RecordWrite(Tags(ValueLoopIndex), FENREVELTagUsage.ClientType.OpcUaServer)
                        ElseIf Not String.IsNullOrEmpty(SecUserName) Then
                            FENREVELTagUsage.RecordWrite(Tags(ValueLoopIndex), FENREVELTagUsage.ClientType.DotNetBinary)
                        End If
                    End If
                Catch
                End Try
            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: WriteTagValuesWithGuid: Main Exception: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Queues each tag with its index and a request GUID, then blocks the calling thread until the
    ''' result entry is signaled or 60 seconds pass. It returns one integer code per original tag
    ''' position.
    ''' </summary>
    Friend Shared Function WriteTagsWithResults(ByVal SecUserName As String _
                                              , ByVal SecPasswordEncrypted As String _
                                              , ByVal Tags() As String _
                                              , ByVal Values() As Object _
                                              , Optional ByVal ResultForEveryTag As Boolean = False) As Integer()

        ' Declared outside the Try so the Catch can tell whether the entry was registered and must
        ' be removed.
        Dim WriteResultsGuidS As String = Nothing
        Try

            ' Outside runtime every tag gets code 5 and nothing is queued. A Nothing Tags throws
            ' on Length here, and the Catch then returns Nothing.
            If Not FENREVELRuntime.m_InRuntime Then

                Dim returnValues(Tags.Length - 1) As Integer
                For ii = 0 To Tags.Length - 1
                    returnValues(ii) = 5
                Next
                Return returnValues

            End If

            ' The entry must be in ColWriteTagsWithResults before anything is queued, so that
            ' results for this GUID have an entry to land in. The add and both removals lock the
            ' shared collection.
            Dim WriteResultsGuid As Guid = System.Guid.NewGuid()
            WriteResultsGuidS = WriteResultsGuid.ToString
            Dim WriteTagsResultEntry As New ModuleCommon.ClassWriteTagsResultEntry(Tags.Length)
            SyncLock ModuleCommon.ColWriteTagsWithResults
                ModuleCommon.ColWriteTagsWithResults.Add(WriteResultsGuidS, WriteTagsResultEntry)
            End SyncLock


            ' Indexes starts as 0, 1, 2 and so on and goes to the security check with the tags.
            ' Each queued item carries Indexes(i), tying it to a slot in the caller's array, and
            ' Results is keyed by those slots.
            Dim Indexes(Tags.Length - 1) As Integer
            For ii = 0 To Tags.Length - 1
                Indexes(ii) = ii
            Next

            If ResultForEveryTag Then

                ' oneTag and oneValue start as references to the caller's arrays. The check
                ' receives these locals rather than Tags and Values, so Tags still refers to the
                ' caller's array when the result array is sized below.
                Dim oneTag() As String = Tags
                Dim oneValue() As Object = Values

                If Not ModuleCommon.SecurityEnableAll Then _
                    FENREVELSecurity.Securities.CheckWriteTagsWithResults(SecUserName,
                    SecPasswordEncrypted,
                    oneTag,
                    oneValue,
                    Indexes,
                    WriteResultsGuidS)

                If (oneTag Is Nothing) OrElse (oneTag.GetLength(0) <= 0) Then
                Else
                    Dim ValueLoopIndex As Integer = 0
                    For ValueLoopIndex = 0 To oneTag.GetLength(0) - 1
                        writeValueWithResultQueue.Enqueue(New ClassWriteValueWithResult(SecUserName, SecPasswordEncrypted, oneTag(ValueLoopIndex), oneValue(ValueLoopIndex), Indexes(ValueLoopIndex), WriteResultsGuidS))

                        ' Emit tag value write metric/event/trace
                        Try
                            FENREVELConfig.EmitTagValueWrite(SecUserName, oneTag(ValueLoopIndex), oneValue(ValueLoopIndex), Nothing)
                        Catch
                        End Try
                    Next

                End If

            Else

                ' Here Tags and Values themselves go to the check, so the later Tags.Length uses
                ' whatever Tags refers to afterwards.
                If Not ModuleCommon.SecurityEnableAll Then _
                    FENREVELSecurity.Securities.CheckWriteTagsWithResults(SecUserName,
                    SecPasswordEncrypted,
                    Tags,
                    Values,
                    Indexes,
                    WriteResultsGuidS)

                ' A Nothing or empty list queues nothing, yet the method still goes on to the wait
                ' below.
                If (Tags Is Nothing) OrElse (Tags.GetLength(0) <= 0) Then
                Else
                    Dim ValueLoopIndex As Integer = 0
                    For ValueLoopIndex = 0 To Tags.GetLength(0) - 1
                        writeValueWithResultQueue.Enqueue(New ClassWriteValueWithResult(SecUserName, SecPasswordEncrypted, Tags(ValueLoopIndex), Values(ValueLoopIndex), Indexes(ValueLoopIndex), WriteResultsGuidS))

                        ' Emit tag value write metric/event/trace
                        Try
                            FENREVELConfig.EmitTagValueWrite(SecUserName, Tags(ValueLoopIndex), Values(ValueLoopIndex), Nothing)
                        Catch
                        End Try
                    Next
                End If

            End If

            ' The Boolean that Wait returns is ignored, so a timeout is handled like completion
            ' and whatever results have arrived by then are used.
            WriteTagsResultEntry.MRE.Wait(60000)

            ' Removing the entry after the wait keeps finished requests from piling up in the
            ' shared collection.
            SyncLock ModuleCommon.ColWriteTagsWithResults
                ModuleCommon.ColWriteTagsWithResults.Remove(WriteResultsGuidS)
            End SyncLock

            Dim returnResults(Tags.Length - 1) As Integer
            ' Results maps an original tag index to its result code, and each reported code is
            ' copied into that slot.
            For Each kpv As KeyValuePair(Of Integer, Integer) In WriteTagsResultEntry.Results
                Dim myLoopIndex As Integer = kpv.Key
                Dim myLoopResults As Integer = kpv.Value
                returnResults(myLoopIndex) = myLoopResults
            Next

            ' Slots with no reported result get code 6. For example, with three tags and results
            ' only for 0 and 2, slot 1 becomes 6 while slots 0 and 2 keep their reported codes.
            If WriteTagsResultEntry.Results.Count <= Tags.Length Then
                For ii = 0 To Tags.Length - 1
                    If Not WriteTagsResultEntry.Results.ContainsKey(ii) Then
                        returnResults(ii) = 6
                    End If
                Next
            End If

            Return returnResults

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: WriteTagsWithResults: Main Exception: " + ex.Message)
            ' Removal is needed here too, because the normal removal after the wait is skipped
            ' when an exception occurs.
            If WriteResultsGuidS IsNot Nothing Then
                SyncLock ModuleCommon.ColWriteTagsWithResults
                    ModuleCommon.ColWriteTagsWithResults.Remove(WriteResultsGuidS)
                End SyncLock
            End If
            ' When Tags is set, every slot gets code 10. When Tags is Nothing, the function
            ' ends returning Nothing.
            If Tags IsNot Nothing Then
                Dim returnValues(Tags.Length - 1) As Integer
                For ii = 0 To Tags.Length - 1
                    returnValues(ii) = 10
                Next
                Return returnValues
            End If
        End Try

    End Function
    ''' <summary>
    ''' Follows the same register, queue, wait and collect sequence as WriteTagsWithResults, for
    ''' timestamped writes. TimeStamps is indexed in step with Tags and goes to the security check
    ''' together with Indexes.
    ''' </summary>
    Friend Shared Function WriteTagsWithResultsWithTimeStamps(ByVal SecUserName As String _
                                                            , ByVal SecPasswordEncrypted As String _
                                                            , ByVal Tags() As String _
                                                            , ByVal Values() As Object _
                                                            , ByVal TimeStamps() As DateTime) As Integer()
        Try

            ' Outside runtime every tag gets code 5 without queuing, as in WriteTagsWithResults.
            If Not FENREVELRuntime.m_InRuntime Then

                Dim returnValues(Tags.Length - 1) As Integer
                For ii = 0 To Tags.Length - 1
                    returnValues(ii) = 5
                Next
                Return returnValues

            End If


            Dim WriteResultsGuid As Guid = System.Guid.NewGuid()
            Dim WriteResultsGuidS As String = WriteResultsGuid.ToString
            Dim WriteTagsResultEntry As New ModuleCommon.ClassWriteTagsResultEntry(Tags.Length)
            SyncLock ModuleCommon.ColWriteTagsWithResults
                ModuleCommon.ColWriteTagsWithResults.Add(WriteResultsGuidS, WriteTagsResultEntry)
            End SyncLock

            Dim Indexes(Tags.Length - 1) As Integer
            For ii = 0 To Tags.Length - 1
                Indexes(ii) = ii
            Next

            If Not ModuleCommon.SecurityEnableAll Then _
                FENREVELSecurity.Securities.CheckWriteTagsWithResultsWithTimeStamps(SecUserName, SecPasswordEncrypted, Tags, Values, TimeStamps, Indexes, WriteResultsGuidS)

            If (Tags Is Nothing) OrElse (Tags.GetLength(0) <= 0) Then
            Else
                Dim ValueLoopIndex As Integer = 0
                For ValueLoopIndex = 0 To Tags.GetLength(0) - 1
                    ' The seven-argument ClassWriteValueWithResult carries the timestamp. If
                    ' Values or TimeStamps is shorter than Tags, indexing throws here and the
                    ' Catch fills every slot with code 10.
                    writeValueQueueWithResultsWithTimeStamps.Enqueue(New ClassWriteValueWithResult(SecUserName, SecPasswordEncrypted, Tags(ValueLoopIndex), Values(ValueLoopIndex), TimeStamps(ValueLoopIndex), Indexes(ValueLoopIndex), WriteResultsGuidS))

                    ' Emit tag value write metric/event/trace
                    Try
                        FENREVELConfig.EmitTagValueWrite(SecUserName, Tags(ValueLoopIndex), Values(ValueLoopIndex), Nothing)
                    Catch
                    End Try
                Next

            End If

            ' The Wait result is ignored here as well, so after 60 seconds whatever results have
            ' arrived are returned.
            WriteTagsResultEntry.MRE.Wait(60000)

            SyncLock ModuleCommon.ColWriteTagsWithResults
                ModuleCommon.ColWriteTagsWithResults.Remove(WriteResultsGuidS)
            End SyncLock

            Dim returnResults(Tags.Length - 1) As Integer
            For Each kpv As KeyValuePair(Of Integer, Integer) In WriteTagsResultEntry.Results
                Dim myLoopIndex As Integer = kpv.Key
                Dim myLoopResults As Integer = kpv.Value
                returnResults(myLoopIndex) = myLoopResults
            Next

            ' Any slot missing from Results gets code 6, the same as in WriteTagsWithResults.
            If WriteTagsResultEntry.Results.Count <= Tags.Length Then
                For ii = 0 To Tags.Length - 1
                    If Not WriteTagsResultEntry.Results.ContainsKey(ii) Then
                        returnResults(ii) = 6
                    End If
                Next
            End If

            Return returnResults

        Catch ex As Exception
            ' Code 10 fills every slot when Tags is set, and only a Nothing tag list is logged.
            If Tags IsNot Nothing Then
                Dim returnValues(Tags.Length - 1) As Integer
                For ii = 0 To Tags.Length - 1
                    returnValues(ii) = 10
                Next
                Return returnValues
            End If
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: WriteTagsWithResultsWithTimeStamps: Main Exception: " + ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Queues each tag with its explicit timestamp on writeValueQueueWithTimeStamps. Unlike
    ''' localWriteTagValues, there is no runtime check before queuing.
    ''' </summary>
    Private Shared Sub localWriteTagValuesWithTimeStamps(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Tags() As String, ByVal Values() As Object, ByVal TimeStamps() As Date)
        ' Takes two arrays of tag names and values
        ' and then writes these values to the specified tags.
        ' Both arrays must be ordered relative to each other 
        ' i.e. Value[0] is to be written to Tag[0] and so on.
        '
        Try

            If Not ModuleCommon.SecurityEnableAll Then _
                FENREVELSecurity.Securities.CheckWriteTagsWithTimeStamps(SecUserName, SecPasswordEncrypted, Tags, Values, TimeStamps)

            ' A Nothing or empty list after the security check returns quietly, with no system
            ' error logged.
            If Tags Is Nothing Then
                Return
            End If

            If Tags.GetLength(0) < 1 Then
                Return
            End If

            Dim ValueLoopIndex As Integer = 0
            Dim LogTag As String
            Dim LogValue As Object
            Dim LogTimeStamp As DateTime

            ' Values and TimeStamps must be at least as long as Tags. If one is shorter, indexing
            ' throws mid-loop and the Catch logs it, keeping the items already queued.
            For ValueLoopIndex = 0 To Tags.GetLength(0) - 1

                LogTag = Tags(ValueLoopIndex)
                LogValue = Values(ValueLoopIndex)
                LogTimeStamp = TimeStamps(ValueLoopIndex)

                writeValueQueueWithTimeStamps.Enqueue(New ClassWriteValue(SecUserName _
                                                                        , SecPasswordEncrypted _
                                                                        , LogTag _
                                                                        , LogValue _
                                                                        , LogTimeStamp))

            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localWriteTagValuesWithTimeStamps: Main Exception: " + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Does the same as localWriteTagValuesWithTimeStamps, but each timestamp comes in as a string
    ''' and is parsed before queuing.
    ''' </summary>
    Private Shared Sub localWriteTagValuesWithTimeStampValues(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Tags() As String, ByVal Values() As Object, ByVal TimeStampValues() As String)
        ' Takes two arrays of tag names and values
        ' and then writes these values to the specified tags.
        ' Both arrays must be ordered relative to each other 
        ' i.e. Value[0] is to be written to Tag[0] and so on.
        '
        Try

            If Not ModuleCommon.SecurityEnableAll Then _
                FENREVELSecurity.Securities.CheckWriteTagsWithTimeStampValues(SecUserName _
                                                           , SecPasswordEncrypted _
                                                           , Tags _
                                                           , Values _
                                                           , TimeStampValues)

            If Tags Is Nothing Then
                Return
            End If

            If Tags.GetLength(0) < 1 Then
                Return
            End If

            Dim ValueLoopIndex As Integer = 0
            Dim LogTag As String
            Dim LogValue As Object
            Dim LogTimeStamp As DateTime
            ' Parsing uses en-US rules whatever the server culture is, so a numeric date string is
            ' read month first. A string that cannot be parsed makes Convert.ToDateTime throw
            ' FormatException; the Catch logs it, and the tags after it are not queued.
            Dim enUS_format As IFormatProvider = New CultureInfo("en-US", True)

            For ValueLoopIndex = 0 To Tags.GetLength(0) - 1

                LogTag = Tags(ValueLoopIndex)
                LogValue = Values(ValueLoopIndex)
                LogTimeStamp = Convert.ToDateTime(TimeStampValues(ValueLoopIndex), enUS_format)


                writeValueQueueWithTimeStamps.Enqueue(New ClassWriteValue(SecUserName _
                                                                        , SecPasswordEncrypted _
                                                                        , LogTag _
                                                                        , LogValue _
                                                                        , LogTimeStamp))

            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localWriteTagValuesWithTimeStampValues: Main Exception: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Routes each tag to one of three queues by its flags: event data goes to
    ''' writeValueQueueWithEventData, otherwise a requested timestamp goes to
    ''' writeValueQueueWithTimeStamps, otherwise writeValueQueue. All of the array parameters are
    ''' indexed in step with Tags.
    ''' </summary>
    Private Shared Sub localWriteTagValuesWithEventData(ByVal SecUserName As String _
                                                      , ByVal SecPasswordEncrypted As String _
                                                      , ByVal OperatorName As String _
                                                      , ByVal Tags() As String _
                                                      , ByVal Values() As Object _
                                                      , ByVal IncludeTimeStamps() As Boolean _
                                                      , ByVal TimeStampValues() As String _
                                                      , ByVal IncludeEventData() As Boolean _
                                                      , ByVal EventDescriptions() As String _
                                                      , ByVal EventPriorities() As Integer _
                                                      , ByVal EventGroups() As String)
        ' Takes two arrays of tag names and values
        ' and then writes these values to the specified tags.
        ' Both arrays must be ordered relative to each other 
        ' i.e. Value[0] is to be written to Tag[0] and so on.
        '
        Try

            If Not ModuleCommon.SecurityEnableAll Then _
                FENREVELSecurity.Securities.CheckWriteTagsWithEventData(SecUserName _
                                                     , SecPasswordEncrypted _
                                                     , Tags _
                                                     , Values _
                                                     , IncludeTimeStamps _
                                                     , TimeStampValues _
                                                     , IncludeEventData _
                                                     , EventDescriptions _
                                                     , EventPriorities _
                                                     , EventGroups)

            If Tags Is Nothing Then
                Return
            End If

            If Tags.GetLength(0) < 1 Then
                Return
            End If

            ' An empty OperatorName falls back to the user name; VB's = also treats Nothing as
            ' empty. The operator name is used only for event-data items, which carry it in place
            ' of the user name.
            If OperatorName = "" Then
                OperatorName = SecUserName
            End If

            Dim ValueLoopIndex As Integer = 0
            Dim LogTimeStamp As DateTime
            Dim enUS_format As IFormatProvider = New CultureInfo("en-US", True)

            For ValueLoopIndex = 0 To Tags.GetLength(0) - 1

                ' IncludeEventData is checked before IncludeTimeStamps, so a tag with both flags
                ' goes to the event queue, keeping its parsed timestamp and a True
                ' IncludeTimeStamps flag.
                If IncludeEventData(ValueLoopIndex) Then
                    ' Queue the value with Events to be written
                    If IncludeTimeStamps(ValueLoopIndex) Then
                        LogTimeStamp = Convert.ToDateTime(TimeStampValues(ValueLoopIndex), enUS_format)
                    Else
                        ' With no supplied timestamp an event item still gets one, the current UTC
                        ' or local time according to ModuleCommon.TimeStampIsUTC, while the
                        ' IncludeTimeStamps value passed with it stays False.
                        If ModuleCommon.TimeStampIsUTC Then
                            LogTimeStamp = Date.UtcNow
                        Else
                            LogTimeStamp = Date.Now
                        End If
                    End If
                    writeValueQueueWithEventData.Enqueue(New ClassWriteValue(OperatorName _
                                                                           , SecPasswordEncrypted _
                                                                           , Tags(ValueLoopIndex) _
                                                                           , Values(ValueLoopIndex) _
                                                                           , IncludeTimeStamps(ValueLoopIndex) _
                                                                           , LogTimeStamp _
                                                                           , EventDescriptions(ValueLoopIndex) _
                                                                           , EventPriorities(ValueLoopIndex) _
                                                                           , EventGroups(ValueLoopIndex)))

                ElseIf IncludeTimeStamps(ValueLoopIndex) Then
                    ' Queue the value with TimeStamp to be written
                    LogTimeStamp = Convert.ToDateTime(TimeStampValues(ValueLoopIndex), enUS_format)
                    ' Timestamp-only items carry SecUserName, not OperatorName.
                    writeValueQueueWithTimeStamps.Enqueue(New ClassWriteValue(SecUserName _
                                                                            , SecPasswordEncrypted _
                                                                            , Tags(ValueLoopIndex) _
                                                                            , Values(ValueLoopIndex) _
                                                                            , LogTimeStamp))

                Else
                    ' No timestamp given
                    writeValueQueue.Enqueue(New ClassWriteValue(SecUserName, SecPasswordEncrypted, Tags(ValueLoopIndex), Values(ValueLoopIndex)))

                End If
            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localWriteTagValuesWithEventData: Main Exception: " + ex.Message)
        End Try

    End Sub

End Class
