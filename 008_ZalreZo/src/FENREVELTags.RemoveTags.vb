' Removes tags from the tag store, one at a time or in batches, with an optional user check in
' front. The Secure functions check the user for the "DeleteTag" action unless localMasterOverride
' is set, then hand off to the local functions. The local functions either run the removal on the
' calling thread or place a GUID-labelled request on m_TagConfigQueue and poll
' m_TagConfigResponses until the matching reply arrives. In runtime, the single-tag process clears
' the tag's entries from many shared lookup tables, client collections and the file data source
' queue before removing it from its group. Tags_RemoveTag and Tags_RemoveTags only edit m_Tags,
' under its lock.
Imports System.Threading
Partial Class OASTags

#Region "Remove Tags"
    ''' <summary>
    ''' Returns a string array whose first element is "Success" or "Error". The two-element error
    ''' arrays built here carry a message in the second slot. localMasterOverride skips the user
    ''' check entirely, so the tag is removed with no credential validation.
    ''' </summary>
    Friend Shared Function SecureRemoveTag(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim result(1) As String
        Try
            Dim ErrMessage As String = ""
            If Not localMasterOverride Then
                ' ErrMessage is appended after a blank line, so any text ValidUserID leaves in it
                ' reaches the caller together with the access error.
                If ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteTag", ErrMessage, False) = False Then
                    result(0) = "Error"
                    result(1) = "Invalid Security Access for Deleting Tag" & vbCrLf & vbCrLf & ErrMessage
                    Return result
                End If
            End If
            ' localRemoveTag may block until a queued request is answered, so this call can take
            ' as long as the tag configuration consumer needs.
            Dim TagSuccess() As String = localRemoveTag(TagName, ReferenceGroup, CallDirectly)
            ' Both log lines require a non-null result whose first element is "Success", so failed
            ' or errored removals are never logged as deletions.
            If m_LogTransactionsConfig = True AndAlso TagSuccess IsNot Nothing AndAlso TagSuccess(0) = "Success" Then LogTransaction("Tag: " & TagName & " deleted by User: " & SecUserName & " from Group: " & ReferenceGroup)
            If OPCUATracking = True AndAlso TagSuccess IsNot Nothing AndAlso TagSuccess(0) = "Success" Then LogCustomString("OPCUATracking", "Tag: " & TagName & " deleted by User: " & SecUserName & " from Group: " & ReferenceGroup)
            Return TagSuccess
        Catch ex As Exception
            ' Any exception, including one raised inside logging, is turned into a generic error
            ' pair, so callers never see the exception itself.
            If m_LogErrors = True Then LogError("Tags: SecureRemoveTag: Main Exception: " & ex.Message)
            result(0) = "Error"
            result(1) = "Error Deleting Tag"
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Batch counterpart of SecureRemoveTag, using the same "DeleteTag" check but a plural error
    ''' text.
    ''' </summary>
    Friend Shared Function SecureRemoveTags(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagNames() As String, ByVal ReferenceGroups() As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()
        Dim result(1) As String
        Try
            Dim ErrMessage As String = ""
            If Not localMasterOverride Then
                If ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteTag", ErrMessage, False) = False Then
                    result(0) = "Error"
                    result(1) = "Invalid Security Access for Deleting Tags" & vbCrLf & vbCrLf & ErrMessage
                    Return result
                End If
            End If
            ' Unlike the single-tag path, no transaction or OPCUATracking log entry is written
            ' here after a successful batch.
            Return localRemoveTags(TagNames, ReferenceGroups, CallDirectly)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("Tags: SecureRemoveTags: Main Exception: " & ex.Message)
            result(0) = "Error"
            result(1) = "Error Deleting Tags"
            Return result
        End Try
    End Function

    ''' <summary>
    ''' Callers pass the full dotted path, for example "Group.Tag", because that is the key used in
    ''' m_Tags.
    ''' </summary>
    Friend Shared Sub Tags_RemoveTag(ByVal FullTagPath As String)
        'Remove a tag from the Collection, this code is done after removing from another source and did not/should not call the tag group
        SyncLock (m_Tags)
            If m_Tags.ContainsKey(FullTagPath) Then
                ' Deleting is called while the entry is still in m_Tags, then the entry is
                ' removed. TagSetChanged fires only when a key was actually present.
                CType(m_Tags(FullTagPath), ClassTag).Value.Deleting()
                m_Tags.Remove(FullTagPath)
                TagSetChanged()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Selects tags by key shape. With an empty ReferenceGroup it takes keys with no dot, or every
    ''' key when GetAllTagsInThisGroupSubGroups is set. Otherwise it takes keys under
    ''' "ReferenceGroup." that have exactly one more dot than the group, or any depth with the flag
    ''' set. Example: for group "Plant.Line1" (1 dot), "Plant.Line1.Pump" (2 dots) matches.
    ''' "Plant.Line1.Sub.Pump" (3 dots) matches only with the flag.
    ''' </summary>
    Friend Shared Sub Tags_RemoveTags(ByVal ReferenceGroup As String, ByVal GetAllTagsInThisGroupSubGroups As Boolean)
        'Used to remove tags associated with a group when the group is deleted or cleared
        Dim CheckAllGroups As Boolean = False
        If ReferenceGroup = "" Then CheckAllGroups = True
        Dim colTagsToRemoveFromThisGroup As New List(Of Object)
        Dim foundTagName As String
        ' The trailing dot keeps group "Plant.Line1" from matching keys such as
        ' "Plant.Line10.Pump".
        Dim TargetTagStartsWith As String = ReferenceGroup & "."
        SyncLock (m_Tags)
            For Each KVP As KeyValuePair(Of String, Object) In m_Tags
                foundTagName = KVP.Key
                If CheckAllGroups = True Then
                    If GetAllTagsInThisGroupSubGroups = True Or CountCharacter(foundTagName, "."c) = 0 Then
                        colTagsToRemoveFromThisGroup.Add(foundTagName)
                    End If
                Else
                    If foundTagName.StartsWith(TargetTagStartsWith) = True Then
                        If GetAllTagsInThisGroupSubGroups = True Or CountCharacter(foundTagName, "."c) = CountCharacter(ReferenceGroup, "."c) + 1 Then
                            colTagsToRemoveFromThisGroup.Add(foundTagName)
                        End If
                    End If
                End If
            Next
            ' Keys are gathered in the first pass and removed in this second pass, so m_Tags is
            ' never modified while it is being enumerated. Both passes run under the same lock.
            For Each TagNameToRemoveObj As Object In colTagsToRemoveFromThisGroup
                foundTagName = TagNameToRemoveObj
                If m_Tags.ContainsKey(foundTagName) Then
                    CType(m_Tags(foundTagName), ClassTag).Value.Deleting()
                    m_Tags.Remove(foundTagName)
                    ' TagSetChanged is raised once per removed tag, not once per batch.
                    TagSetChanged()
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Validates the name, then either runs localRemoveTagProcess directly or queues the request
    ''' and waits for its reply.
    ''' </summary>
    Private Shared Function localRemoveTag(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()
        'Removing a Tag
        Dim blankResultarray(1) As String
        Try
            If TagName = "" Then
                blankResultarray(0) = "Error"
                blankResultarray(1) = "Could not Remove Tag, Tag Name is Blank"
                Return blankResultarray
            End If
            ' When CallDirectly is True or m_Stopped is set, the removal runs on this thread and
            ' skips the queue entirely.
            If CallDirectly = True Or m_Stopped = True Then
                Return localRemoveTagProcess(TagName, ReferenceGroup)
            End If
            ' The request carries the tag name at index 0 and the group at index 1, labelled
            ' "localRemoveTag", with a GUID that the reply must echo.
            Dim newdata((1)) As Object
            newdata(0) = TagName
            newdata(1) = ReferenceGroup
            ' A fresh GUID per call lets concurrent callers each pick out their own reply from the
            ' shared response table.
            Dim guidstring As String = Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRemoveTag", newdata, guidstring))
            End SyncLock
            'Waiting for Response
            Do
                ' Checks every 50 ms and leaves the loop only once a reply with this GUID is
                ' present, so the call blocks until the consumer answers.
                Threading.Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(guidstring) = True
            Dim theResponse As ClassNameAndObject = m_TagConfigResponses(guidstring)
            ' The reply is removed once read so the response table does not keep finished entries.
            ' Its Value is cast back to the String() result.
            m_TagConfigResponses.Remove(guidstring)
            Return CType(theResponse.Value, String())
        Catch ex As Exception
            If m_LogErrors = True Then LogError("Tags: localRemoveTag: Main Exception: " & ex.Message)
            blankResultarray(0) = "Error"
            blankResultarray(1) = "Error removing Tag"
            Return blankResultarray
        End Try
    End Function

    ''' <summary>
    ''' An empty ReferenceGroup means the tag sits in BaseGroup, and lookup keys are then just "Tag"
    ''' instead of "Group.Tag". Success returns a one-element array. Failure returns an "Error"
    ''' pair.
    ''' </summary>
    Private Shared Function localRemoveTagProcess(ByVal TagName As String, ByVal ReferenceGroup As String) As String()
        'Removing a Tag
        Dim blankResultarray(1) As String
        Try
            'Find the Group
            Dim RefreshClassGroup As ClassGroup
            If ReferenceGroup = "" Then
                RefreshClassGroup = BaseGroup
            Else
                ' GetGroupFromBase returning Nothing for an unknown group ends the call before any
                ' table is touched.
                RefreshClassGroup = GetGroupFromBase(ReferenceGroup)
            End If
            If RefreshClassGroup Is Nothing Then
                blankResultarray(0) = "Error"
                blankResultarray(1) = "Could not Remove Tag, Group does not exist"
                Return blankResultarray
            End If
            Dim TagRemoved As Boolean = False
            ' The cleanup of broadcast, alarm, update and client tables happens only in runtime.
            ' Outside runtime only the group removal below runs.
            If m_InRuntime Then
                If ReferenceGroup <> "" Then
                    ' The UDP broadcast entry is addressed by the tag's Value parameter, for
                    ' example "Plant.Pump.Value", or "Pump.Value" at the base.
                    m_UDPBroadcastRuntime.DeleteTag(ReferenceGroup & "." & TagName & ".Value")
                Else
                    m_UDPBroadcastRuntime.DeleteTag(TagName & ".Value")
                End If

                ' This table and the five after it are keyed by the tag path without a parameter
                ' suffix. Each is locked separately, and a missing key is simply skipped.
                SyncLock (hashTableOfProcessAlarms)
                    If ReferenceGroup <> "" Then
                        If hashTableOfProcessAlarms.ContainsKey(ReferenceGroup & "." & TagName) = True Then
                            hashTableOfProcessAlarms.Remove(ReferenceGroup & "." & TagName)
                        End If
                    Else
                        If hashTableOfProcessAlarms.ContainsKey(TagName) = True Then
                            hashTableOfProcessAlarms.Remove(TagName)
                        End If
                    End If
                End SyncLock
                SyncLock (hashTableOfCentralTimeUpdates)
                    If ReferenceGroup <> "" Then
                        If hashTableOfCentralTimeUpdates.ContainsKey(ReferenceGroup & "." & TagName) = True Then
                            hashTableOfCentralTimeUpdates.Remove(ReferenceGroup & "." & TagName)
                        End If
                    Else
                        If hashTableOfCentralTimeUpdates.ContainsKey(TagName) = True Then
                            hashTableOfCentralTimeUpdates.Remove(TagName)
                        End If
                    End If
                End SyncLock
                SyncLock (hashTableOfQualityTimeUpdates)
                    If ReferenceGroup <> "" Then
                        If hashTableOfQualityTimeUpdates.ContainsKey(ReferenceGroup & "." & TagName) = True Then
                            hashTableOfQualityTimeUpdates.Remove(ReferenceGroup & "." & TagName)
                        End If
                    Else
                        If hashTableOfQualityTimeUpdates.ContainsKey(TagName) = True Then
                            hashTableOfQualityTimeUpdates.Remove(TagName)
                        End If
                    End If
                End SyncLock
                SyncLock (hashTableOfAVGUpdates)
                    If ReferenceGroup <> "" Then
                        If hashTableOfAVGUpdates.ContainsKey(ReferenceGroup & "." & TagName) = True Then
                            hashTableOfAVGUpdates.Remove(ReferenceGroup & "." & TagName)
                        End If
                    Else
                        If hashTableOfAVGUpdates.ContainsKey(TagName) = True Then
                            hashTableOfAVGUpdates.Remove(TagName)
                        End If
                    End If
                End SyncLock
                SyncLock (FENREVELTags.m_TagReferencesForValues)
                    If ReferenceGroup <> "" Then
                        If FENREVELTags.m_TagReferencesForValues.ContainsKey(ReferenceGroup & "." & TagName) = True Then
                            FENREVELTags.m_TagReferencesForValues.Remove(ReferenceGroup & "." & TagName)
                        End If
                    Else
                        If FENREVELTags.m_TagReferencesForValues.ContainsKey(TagName) = True Then
                            FENREVELTags.m_TagReferencesForValues.Remove(TagName)
                        End If
                    End If
                End SyncLock
                SyncLock (hashTableOfRefreshValues)
                    If ReferenceGroup <> "" Then
                        If hashTableOfRefreshValues.ContainsKey(ReferenceGroup & "." & TagName) = True Then
                            hashTableOfRefreshValues.Remove(ReferenceGroup & "." & TagName)
                        End If
                    Else
                        If hashTableOfRefreshValues.ContainsKey(TagName) = True Then
                            hashTableOfRefreshValues.Remove(TagName)
                        End If
                    End If
                End SyncLock
                ' These four locks are held together, in this order, for the whole parameter loop.
                ' Code elsewhere that takes them in another order could deadlock against this
                ' block.
                SyncLock (hashTableOfDateTimeUpdates)
                    SyncLock (hashTableOfSimulationUpdates)
                        SyncLock (FENREVELFileDataSource.m_ConfigToDataSourceFilesInCPU)
                            SyncLock (hashTableOfTotalUpdates)
                                ' The ".ROC" key here and localKey below are always built as
                                ' ReferenceGroup & "." & TagName. For a base-level tag "T1" that
                                ' gives ".T1.ROC" and ".T1.Value". localShortKey drops the leading
                                ' dot, giving "T1.Value".
                                If hashTableOfDateTimeUpdates.ContainsKey(ReferenceGroup & "." & TagName & ".ROC") = True Then
                                    hashTableOfDateTimeUpdates.Remove(ReferenceGroup & "." & TagName & ".ROC")
                                End If
                                Dim LoopCounter As Integer
                                Dim TargetParameterName As String = ""
                                ' Walks the seven per-tag parameters, from Value through
                                ' ROCAlarmLimit, clearing every table entry tied to each one. The
                                ' Case Else branch is never reached with these bounds.
                                For LoopCounter = 0 To 6
                                    Select Case LoopCounter
                                        Case 0
                                            TargetParameterName = "Value"
                                        Case 1
                                            TargetParameterName = "HighHighAlarmLimit"
                                        Case 2
                                            TargetParameterName = "HighAlarmLimit"
                                        Case 3
                                            TargetParameterName = "LowAlarmLimit"
                                        Case 4
                                            TargetParameterName = "LowLowAlarmLimit"
                                        Case 5
                                            TargetParameterName = "DigitalAlarmLimit"
                                        Case 6
                                            TargetParameterName = "ROCAlarmLimit"
                                        Case Else
                                            TargetParameterName = ""
                                    End Select
                                    Dim localKey As String = ReferenceGroup & "." & TagName & "." & TargetParameterName
                                    Dim localShortKey As String
                                    If ReferenceGroup = "" Then
                                        localShortKey = TagName & "." & TargetParameterName
                                    Else
                                        localShortKey = localKey
                                    End If
                                    If hashTableOfDateTimeUpdates.ContainsKey(localKey) = True Then hashTableOfDateTimeUpdates.Remove(localKey)
                                    If hashTableOfTotalUpdates.ContainsKey(localKey) = True Then hashTableOfTotalUpdates.Remove(localKey)
                                    If hashTableOfSimulationUpdates.ContainsKey(localKey) = True Then hashTableOfSimulationUpdates.Remove(localKey)
                                    ' Three removal requests, one each for the binary, text and
                                    ' XML file tables, are queued to the file data source using
                                    ' the short key. They are queued rather than applied here.
                                    FENREVELFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "RemoveFrom hashTableOfUpdateFileBinaryValue", localShortKey))
                                    FENREVELFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "RemoveFrom hashTableOfUpdateFileTextValue", localShortKey))
                                    FENREVELFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "RemoveFrom hashTableOfUpdateFileXMLValue", localShortKey))
                                    ' The parameter object is looked up before the tag leaves its
                                    ' group, because after RemoveTag it could no longer be found.
                                    Dim ValueParam As ClassParameter = GetTag_Parameter(TargetParameterName, TagName, ReferenceGroup, False)
                                    If ValueParam IsNot Nothing Then
                                        ' Any pending target write is cleared first. Then, if the
                                        ' parameter is fed by a driver interface, its driver tag
                                        ' is removed using the same name form as localShortKey.
                                        ValueParam.CheckToRemoveTargetWrite()

                                        Dim tmpParameterSource As String
                                        tmpParameterSource = ValueParam.ParameterSource
                                        If ValueParam.ParameterSourceIsDriverInterface = True Then
                                            Dim DrvTagName As String
                                            If ReferenceGroup = "" Then
                                                DrvTagName = TagName & "." & TargetParameterName
                                            Else
                                                DrvTagName = ReferenceGroup & "." & TagName & "." & TargetParameterName
                                            End If
                                            RemoveDriverInterfaceTags({DrvTagName})
                                        End If
                                    End If
                                    ' When none of the four OK flags is set, this raises the
                                    ' request flag and waits up to 10000 ms on m_Ev_lRmTPSet, then
                                    ' resets it. The code continues after a timeout too, so the
                                    ' wait only delays, never aborts, the removal.
                                    If Not (OKToTagCSVImportForProcessAllClientRawValues Or OKToSetTagFromSingleForProcessAllClientRawValues Or OKToTagConfigForProcessAllClientRawValues Or OKToAddTagWithParametersForProcessAllClientRawValues) Then
                                        localRemoveTagProcessRequestForProcessAllClientRawValues = True
                                        m_Ev_lRmTPSet.Wait(10000)
                                        m_Ev_lRmTPSet.Reset()
                                    End If
                                    ' colTagClientTags and colTagClientCalcs map a parameter key
                                    ' to the client tag names using it. Each client entry drops
                                    ' that parameter and is removed outright when
                                    ' RemoveTagParameter returns True. The parameter key is then
                                    ' dropped from the map.
                                    SyncLock (colTagClientValues)
                                        If colTagClientValues.Count > 0 Then
                                            If colTagClientTags.ContainsKey(localShortKey) = True Then
                                                Dim tmpParamHashSet As HashSet(Of String) = colTagClientTags(localShortKey)
                                                For Each tmpTagName As String In tmpParamHashSet
                                                    If colTagClientValues.ContainsKey(tmpTagName) = True Then
                                                        If CType(colTagClientValues(tmpTagName), ClassTagClientValue).RemoveTagParameter(localShortKey) = True Then
                                                            colTagClientValues.Remove(tmpTagName)
                                                        End If
                                                    End If
                                                Next
                                                colTagClientTags.Remove(localShortKey)
                                            End If
                                            If colTagClientCalcs.ContainsKey(localShortKey) = True Then
                                                Dim tmpParamHashSet As HashSet(Of String) = colTagClientCalcs(localShortKey)
                                                For Each tmpTagName As String In tmpParamHashSet
                                                    If colTagClientValues.ContainsKey(tmpTagName) = True Then
                                                        If CType(colTagClientValues(tmpTagName), ClassTagClientValue).RemoveTagParameter(localShortKey) = True Then
                                                            colTagClientValues.Remove(tmpTagName)
                                                        End If
                                                    End If
                                                Next
                                                colTagClientCalcs.Remove(localShortKey)
                                            End If
                                        End If
                                    End SyncLock
                                    ' Both handshake flags are cleared after every parameter,
                                    ' whether or not the wait above ran.
                                    localRemoveTagProcessRequestForProcessAllClientRawValues = False
                                    OKTolocalRemoveTagProcessForProcessAllClientRawValues = False
                                    ' Same pattern for UDP clients: strip the parameter from each
                                    ' listed client value, drop emptied clients, then drop the
                                    ' key.
                                    SyncLock (colUDPClientValues)
                                        If colUDPClientValues.Count > 0 AndAlso colUDPClientTags.ContainsKey(localShortKey) = True Then
                                            Dim tmpParamHashSet As HashSet(Of String) = colUDPClientTags(localShortKey)
                                            For Each tmpTagName As String In tmpParamHashSet
                                                If colUDPClientValues.ContainsKey(tmpTagName) = True Then
                                                    If CType(colUDPClientValues(tmpTagName), ClassUDPClientValue).RemoveTagParameter(localShortKey) = True Then
                                                        colUDPClientValues.Remove(tmpTagName)
                                                    End If
                                                End If
                                            Next
                                            colUDPClientTags.Remove(localShortKey)
                                        End If
                                    End SyncLock
                                Next
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End If

            ' Only the group's RemoveTag result decides success, so table cleanup done above stays
            ' in place even when this returns False.
            If RefreshClassGroup.RemoveTag(TagName, m_InRuntime) = True Then TagRemoved = True

            If TagRemoved = True Then
                Dim FinalRefName As String
                If ReferenceGroup = "" Then
                    FinalRefName = TagName
                Else
                    FinalRefName = ReferenceGroup & "." & TagName
                End If
                ' Builds every ancestor prefix of the full name. Example: "Plant.Line1.Pump" gives
                ' {"Plant", "Plant.Line1"}. A base-level "Pump" has no ancestors and gets an empty
                ' array.
                Dim NameLevels() As String = FinalRefName.Split(".")
                Dim SubLevelNames() As String
                If NameLevels.Length > 1 Then
                    ReDim SubLevelNames((NameLevels.Length - 2))
                    For subnameindex As Integer = 0 To NameLevels.Length - 2
                        Dim CurrentTotalString As String = ""
                        For subsubnameindex As Integer = 0 To subnameindex
                            If subsubnameindex > 0 Then
                                CurrentTotalString += "."
                            End If
                            CurrentTotalString += NameLevels(subsubnameindex)
                        Next
                        SubLevelNames(subnameindex) = CurrentTotalString
                    Next
                    UpdateNVQT(FinalRefName, TagName, True, SubLevelNames)
                Else
                    UpdateNVQT(FinalRefName, TagName, True, {})
                End If

                ' The success array has one element, while error arrays have two, so callers
                ' should read index 1 only after seeing "Error".
                Dim result(0) As String
                result(0) = "Success"
                Return result
            End If
            blankResultarray(0) = "Error"
            blankResultarray(1) = "Could not Remove Tag"
            Return blankResultarray
        Catch ex As Exception
            ' The handshake flags are reset here too, so a failure partway through the parameter
            ' loop does not leave them set.
            localRemoveTagProcessRequestForProcessAllClientRawValues = False
            OKTolocalRemoveTagProcessForProcessAllClientRawValues = False
            If m_LogErrors = True Then LogError("Tags: localRemoveTag: Main Exception: " & ex.Message)
            blankResultarray(0) = "Error"
            blankResultarray(1) = "Error removing Tag"
            Return blankResultarray
        End Try
    End Function

    ''' <summary>
    ''' Batch version of localRemoveTag. The two arrays are passed on unchanged, and any pairing of
    ''' names to groups is left to localRemoveTagsProcess.
    ''' </summary>
    Private Shared Function localRemoveTags(ByVal TagNames() As String, ByVal ReferenceGroups() As String, ByVal CallDirectly As Boolean) As String()
        'Removing Tags
        Dim blankResultarray(1) As String
        Try
            ' An empty TagNames array is rejected here. A null one throws on GetLength and ends up
            ' in the Catch with the generic message.
            If TagNames.GetLength(0) < 1 Then
                blankResultarray(0) = "Error"
                blankResultarray(1) = "Could not Remove Tags, Tag Names were not specified"
                Return blankResultarray
            End If
            ' Same direct-or-queued choice as the single-tag path. The queued request is labelled
            ' "localRemoveTags" and carries both arrays.
            If CallDirectly = True Or m_Stopped = True Then
                Return localRemoveTagsProcess(TagNames, ReferenceGroups)
            End If
            Dim newdata((1)) As Object
            newdata(0) = TagNames
            newdata(1) = ReferenceGroups
            Dim guidstring As String = Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRemoveTags", newdata, guidstring))
            End SyncLock
            'Waiting for Response
            Do
                ' Polls every 50 ms and leaves the loop only when the reply with this GUID
                ' appears, then removes that reply from the shared table.
                Threading.Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(guidstring) = True
            Dim theResponse As ClassNameAndObject = m_TagConfigResponses(guidstring)
            m_TagConfigResponses.Remove(guidstring)
            Return CType(theResponse.Value, String())
        Catch ex As Exception
            If m_LogErrors = True Then LogError("Tags: localRemoveTags: Main Exception: " & ex.Message)
            blankResultarray(0) = "Error"
            blankResultarray(1) = "Error removing tags"
            Return blankResultarray
        End Try
    End Function
#End Region

End Class
