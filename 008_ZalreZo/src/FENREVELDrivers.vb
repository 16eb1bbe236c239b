' Carries driver-interface configuration requests from a queue to their handlers and returns each
' result to a thread waiting on that request's Id. ProcessDriverInterfaces drains
' DriverInterfaceManager's queue, dispatches each request by Name, and posts the result through
' PostDriverInterfaceConfigResponse, which stores it and sets the waiter's event.
' WaitForDriverInterfaceConfigResponse registers that event, blocks until it is set or times out,
' and then takes the stored result. The response dictionary also serves as the lock for the
' abandoned set, so a response and a timeout for the same Id are settled in a single order. After
' the requests, a pending property change is copied into the runtime configuration under a flag
' handshake with ModuleCommon.
Imports BrilaRel

Partial Friend Class OASDrivers
    Friend Shared RuntimeChangedToActive As Boolean = False
    ''' <summary>
    ''' Holds results keyed by request Id until they are taken; this instance is also the lock
    ''' object for itself and for m_DriverInterfaceConfigAbandoned.
    ''' </summary>
    Private Shared m_DriverInterfaceConfigResponses As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds one event per Id that a caller is waiting on; posting sets it, and the waiter removes
    ''' and disposes it when done.
    ''' </summary>
    Private Shared ReadOnly m_DriverInterfaceConfigSignals As New Concurrent.ConcurrentDictionary(Of String, Threading.ManualResetEventSlim)
    ''' <summary>
    ''' Holds Ids whose waiter gave up before a result arrived, so that a later post for such an Id
    ''' is dropped instead of staying in the response dictionary.
    ''' </summary>
    Private Shared ReadOnly m_DriverInterfaceConfigAbandoned As New HashSet(Of String)
    Friend Shared ModbusInts As New Dictionary(Of String, Object)

    Private Shared Sub PostDriverInterfaceConfigResponse(id As String, response As ClassNameAndObject)
        SyncLock m_DriverInterfaceConfigResponses
            ' For example, after a waiter for Id A times out with no response, A is in the
            ' abandoned set; the late post for A finds it here, clears the mark and returns
            ' without storing anything.
            If m_DriverInterfaceConfigAbandoned.Remove(id) Then Return
            m_DriverInterfaceConfigResponses(id) = response
        End SyncLock
        Dim evt As Threading.ManualResetEventSlim = Nothing
        ' The event is set after the lock is released; if no waiter has registered yet, the stored
        ' response is picked up by the waiter's first take before it blocks.
        If m_DriverInterfaceConfigSignals.TryGetValue(id, evt) Then evt.Set()
    End Sub
    Friend Shared Function WaitForDriverInterfaceConfigResponse(localGUID As String, Optional timeoutMs As Integer = 30000) As ClassNameAndObject
        Dim evt As New Threading.ManualResetEventSlim(False)
        ' GetOrAdd returns the existing event if another caller already waits on the same Id, so
        ' both callers then wait on one event.
        evt = m_DriverInterfaceConfigSignals.GetOrAdd(localGUID, evt)
        Try
            ' This check runs before blocking because the response may have been posted before the
            ' event was registered, in which case no Set reached this event.
            Dim quick = TryTakeDriverInterfaceConfigResponse(localGUID)
            If quick IsNot Nothing Then Return quick
            ' With the default of 30000 ms, the caller gives up after 30 seconds.
            If Not evt.Wait(timeoutMs) Then
                SyncLock m_DriverInterfaceConfigResponses
                    ' On timeout, a response that arrived just now is discarded; if none arrived,
                    ' the Id is marked abandoned so the handler's later post is dropped. Either
                    ' way the caller gets Nothing.
                    If Not m_DriverInterfaceConfigResponses.Remove(localGUID) Then m_DriverInterfaceConfigAbandoned.Add(localGUID)
                End SyncLock
                Return Nothing
            End If
            ' This returns Nothing if another caller sharing the same event took the result first.
            Return TryTakeDriverInterfaceConfigResponse(localGUID)
        Finally
            Dim removed As Threading.ManualResetEventSlim = Nothing
            ' Once the event is removed, later posts for this Id find no event to set.
            m_DriverInterfaceConfigSignals.TryRemove(localGUID, removed)
            Try
                evt.Dispose()
            Catch
            End Try
        End Try
    End Function
    ''' <summary>
    ''' Reads and removes under the same lock that posting uses, so a stored result is handed out
    ''' only once; returns Nothing when the Id has no stored result.
    ''' </summary>
    Private Shared Function TryTakeDriverInterfaceConfigResponse(id As String) As ClassNameAndObject
        SyncLock m_DriverInterfaceConfigResponses
            If m_DriverInterfaceConfigResponses.ContainsKey(id) Then
                Dim result = CType(m_DriverInterfaceConfigResponses(id), ClassNameAndObject)
                m_DriverInterfaceConfigResponses.Remove(id)
                Return result
            End If
        End SyncLock
        Return Nothing
    End Function
    Friend Shared Sub ProcessDriverInterfaces()
        Dim cnt As New Integer
        Dim DriverInterfaceNameAndValues() As ClassNameAndObject = {}
        Dim DriverInterfaceRequests As New List(Of ClassNameAndObject)
        'local requests--------------------------------------------------------------------------------------------
        Dim request As ClassNameAndObject
        ' The whole queue is drained up front, so requests enqueued while this batch runs wait for
        ' the next call.
        Do While DriverInterfaceManager.Instance.m_DriverInterfaceConfigQueue.TryDequeue(request)
            DriverInterfaceRequests.Add(request)
        Loop
        cnt = DriverInterfaceRequests.Count
        DriverInterfaceNameAndValues = DriverInterfaceRequests.ToArray
        Try
            If cnt > 0 Then
                'we have a request
                For c = 0 To cnt - 1
                    ' Each case unpacks the request's Value by position, calls the matching
                    ' handler and wraps the result with the request's Name and Id. Names not
                    ' listed here get no response, and their waiter times out.
                    Select Case DriverInterfaceNameAndValues(c).Name
                        Case "localGetDriverInterfaceNames"
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localGetDriverInterfaceNamesProcess(), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        Case "localGetDriverInterfaceTypes"
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localGetDriverInterfaceTypesProcess(1), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        Case "localGetDriverInterfaceProperties"
                            ' Value must be an Object() of five items in this order: String,
                            ' Integer, Integer, Boolean, Boolean. Any other shape throws and ends
                            ' the loop.
                            Dim Vals() = DirectCast(DriverInterfaceNameAndValues(c).Value, Object())
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localGetDriverInterfacePropertiesProcess(CType(Vals(0), String), CType(Vals(1), Integer), CType(Vals(2), Integer), CType(Vals(3), Boolean), CType(Vals(4), Boolean)), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        Case "localSetDriverInterfaceProperties"
                            Dim Vals() = DirectCast(DriverInterfaceNameAndValues(c).Value, Object())
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localSetDriverInterfacePropertiesProcess(CType(Vals(0), Object()), CType(Vals(1), Integer), CType(Vals(2), String)), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        ' The result is built but not posted, so a caller that waits on this
                        ' request's Id gets Nothing after its timeout.
                        Case "localSetDriverInterfacePropertiesNoReturn"
                            Dim Vals() = DirectCast(DriverInterfaceNameAndValues(c).Value, Object())
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localSetDriverInterfacePropertiesProcess(CType(Vals(0), Object()), CType(Vals(1), Integer), CType(Vals(2), String)), DriverInterfaceNameAndValues(c).Id)
                        Case "localRemoveDriverInterface"
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localRemoveDriverInterfaceProcess(CStr(DriverInterfaceNameAndValues(c).Value)), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        Case "localSecureCSVImportDriverInterfaces"
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localSecureCSVImportDriverInterfacesProcess(CType(DriverInterfaceNameAndValues(c).Value, String())), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        Case "localGetCSVDriverInterfaces"
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localGetCSVDriverInterfacesProcess(), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                        Case "localGetDriverInterfaceNamesAndTypes"
                            Dim Vals() = DirectCast(DriverInterfaceNameAndValues(c).Value, Object())
                            Dim Result = New ClassNameAndObject(DriverInterfaceNameAndValues(c).Name, localGetDriverInterfaceNamesAndTypesProcess(CType(Vals(0), Integer), CType(Vals(1), Boolean)), DriverInterfaceNameAndValues(c).Id)
                            PostDriverInterfaceConfigResponse(DriverInterfaceNameAndValues(c).Id, Result)
                    End Select
                Next
            End If

            If ADriverPropertyChanged Then
                ADriverPropertyChanged = False
                'we need to put this dynamic into the runtime dynamic and start all tag syncing
                'pause here until ok to dynamic config
                ModuleCommon.DriverInterfaceConfigRequest = True 'request exclusive control to update the new object
                Do While Not ModuleCommon.OKToDriverInterfaceConfig
                    Threading.Thread.Sleep(10)
                Loop
                ' The runtime copy is cleared and refilled from m_DriverInterfaces, so it holds
                ' exactly the current interfaces rather than a merge;
                ' ADriverInterfaceRuntimesChanged then marks that the copy changed.
                DriverInterfaceManager.Instance.DriverInterfaceConfigsForRuntime.Clear()
                For Each tmp In DriverInterfaceManager.Instance.m_DriverInterfaces
                    DriverInterfaceManager.Instance.DriverInterfaceConfigsForRuntime.Add(tmp.Key, tmp.Value)
                Next
                DriverInterfaceManager.Instance.ADriverInterfaceRuntimesChanged = True
                ModuleCommon.DriverInterfaceConfigRequest = False
                ModuleCommon.OKToDriverInterfaceConfig = False 'release control of the new dynamic
            End If
        Catch ex As Exception
            ' Any exception ends the batch: requests after the failing one are neither handled nor
            ' answered, and the property-change step is skipped for this call.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ProcessDriverInterfaces Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
