' Drains the pending tag-configuration request queue in one batch, runs each request through its
' handler and stores the results by request Id for the callers waiting on them. Before the batch
' runs, it raises a flag in OASClientTags and waits up to 10 seconds on an event, and afterwards
' it clears the flags and sets a second event, so the two sides take turns. RefreshAllValues
' separately asks every registered refresh delegate for fresh values while in runtime.
Partial Friend Class OASTags

    ''' <summary>
    ''' Pairs a result Value with an event that starts unset, so a thread can block on Signal until
    ''' another thread fills Value.
    ''' </summary>
    Private NotInheritable Class ClassTagGetTagPropertiesSlot
        Public ReadOnly Signal As New Threading.ManualResetEventSlim(False)
        Public Value As Object
    End Class

    Friend Shared Sub ProcessTagConfigsSetValues()

        Dim NumberOfConfigTagValuesRequests As Integer
        Dim TagConfigRequestArray As ClassNameAndObject() = Array.Empty(Of ClassNameAndObject)()

        ' Count, copy and queue swap all happen under one lock, so anything enqueued afterwards
        ' lands in the fresh queue and waits for the next call. An empty queue returns before any
        ' flag or event is touched.
        SyncLock m_TagConfigQueue
            NumberOfConfigTagValuesRequests = m_TagConfigQueue.Count
            If NumberOfConfigTagValuesRequests < 1 Then
                Exit Sub
            End If

            ReDim TagConfigRequestArray(NumberOfConfigTagValuesRequests - 1)
            m_TagConfigQueue.CopyTo(TagConfigRequestArray, 0)
            m_TagConfigQueue = New Concurrent.ConcurrentQueue(Of Object)
        End SyncLock

        OASClientTags.TagConfigRequestForProcessAllClientRawValues = True

        ' Processing continues whether the event was set or the 10 seconds ran out, and Reset
        ' makes the next batch wait again.
        OASClientTags.m_Ev_TgCfgAllSet.Wait(10000) 'set flag that config request can run
        OASClientTags.m_Ev_TgCfgAllSet.Reset()

        Try

            ' The response table stays locked for the whole batch, so other threads reading it
            ' wait until every response in this snapshot has been added.
            SyncLock m_TagConfigResponses
            For I% = 0 To NumberOfConfigTagValuesRequests - 1

                Dim TagConfigRequestCNO As ClassNameAndObject = TagConfigRequestArray(I%)

                Try
                ' Each request's Value is normally an Object() of positional arguments for its
                ' handler. A name that matches no Case gets no response.
                Select Case TagConfigRequestCNO.Name

                    Case "localAddTag"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localAddTagProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localDuplicateTag"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localDuplicateTagProcess(RequestParameters(0), RequestParameters(1), RequestParameters(2)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localRemoveTag"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localRemoveTagProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localRemoveTags"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localRemoveTagsProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localRenameGroup"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localRenameGroupProcess(RequestParameters(0), RequestParameters(1), RequestParameters(2), RequestParameters(3), RequestParameters(4)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localSetTag_Parameter_Values"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        ' The six positional values go to the Version2 handler in the same order
                        ' they were queued.
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localSetTag_Parameter_ValuesProcessVersion2(RequestParameters(0), RequestParameters(1), RequestParameters(2), RequestParameters(3), RequestParameters(4), RequestParameters(5)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localSetMultipleTags"
                        ' Value is passed whole, and no response is added, so nothing keyed by
                        ' this request's Id appears in the table.
                        localSetMultipleTags(TagConfigRequestCNO.Value)

                    Case "localResetTrendXSamples"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, OASTrends.localResetTrendXSamplesProcess(RequestParameters(0)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localDeleteAllTags"
                        ' Takes no arguments, so Value is not read.
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localDeleteAllTagsProcess(), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localAddGroup"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localAddGroupProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localRemoveGroup"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localRemoveGroupProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localRemoveGroups"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localRemoveGroupsProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localSaveConfiguration"
                        Dim RequestParameters As Object() = TagConfigRequestCNO.Value
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localSaveConfigurationProcess(RequestParameters(0), RequestParameters(1)), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)

                    Case "localLoadConfiguration"
                        ' Unlike the other cases, Value goes to the handler as is, without being
                        ' unpacked as an array.
                        Dim NewClassCNO As New ClassNameAndObject(TagConfigRequestCNO.Name, localLoadConfigurationProcess(TagConfigRequestCNO.Value), TagConfigRequestCNO.Id)
                        m_TagConfigResponses.Add(TagConfigRequestCNO.Id, NewClassCNO)
                End Select
                Catch ex As Exception
                    ' A failing request, such as a duplicate Id on Add or a too-short Value
                    ' array, gets no response, and the rest of the snapshot still runs.
                    If m_LogErrors Then LogError("ProcessTagConfigsSetValues Main Exception: " & ex.Message)
                End Try

            Next
            End SyncLock

        Catch ex As Exception
            If m_LogErrors Then
                LogError("ProcessTagConfigsSetValues Main Exception: " & ex.Message)
            End If
        End Try

        ' Reached after the batch whether or not an exception occurred, because the outer Catch
        ' absorbs it; clearing both flags and setting m_Ev_TgCfgAllClr releases the other side.
        OASClientTags.TagConfigRequestForProcessAllClientRawValues = False
        OASClientTags.OKToTagConfigForProcessAllClientRawValues = False
        OASClientTags.m_Ev_TgCfgAllClr.Set()

    End Sub

    Friend Shared Sub RefreshAllValues()
        If m_InRuntime Then
            Try
                ' The lock stops the delegate table from changing while it is walked.
                SyncLock hashTableOfRefreshValues
                    If hashTableOfRefreshValues.Count > 0 Then
                        For Each RefreshDelegate As ModuleCommon.DelegateRefreshValues In hashTableOfRefreshValues.Values
                            Try
                                ' Each call has its own Try, so one failing delegate does not stop
                                ' the remaining ones from refreshing.
                                RefreshDelegate(False, False, False, "") 'retrieve latest values at driver
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End SyncLock
            Catch ex As Exception
                If m_LogErrors Then
                    LogError("ModuleCommon: RefreshAllValues: Main Exception: " & ex.Message)
                End If
            End Try
        End If
    End Sub
End Class
