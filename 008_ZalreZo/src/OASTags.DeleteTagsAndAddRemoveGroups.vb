' Removes tags and adds or removes tag groups in the shared OASTags state, and keeps the per-tag
' update caches, client subscriptions and the file data source queue in step with those removals.
' SecureDeleteAllTags checks the user first. Each local* method then either runs its *Process
' worker inline, when CallDirectly is set or m_Stopped is true, or it queues a request on
' m_TagConfigQueue under a GUID key and polls m_TagConfigResponses every 50 ms for the answer.
' localRemoveTagsProcess does the core tag removal: under one fixed nesting of locks it purges
' each tag's cache entries, removes the tag from its group, and only after releasing the locks
' tells the UDP broadcast runtime and the driver interface layer which paths are gone. Results are
' string arrays whose first element is "Success" or "Error", with a message as the second element
' on error.
Imports BrilaRel

Partial Class OASTags

    '==============================================================

    Friend Shared hashTableOfCentralTimeUpdates As New Dictionary(Of String, Object) '(Of Data source path, having updates from DS to HMI with Top level Central Time)'
    Friend Shared hashTableOfQualityTimeUpdates As New Dictionary(Of String, Object) '(Of Data source path, having updates from DS to HMI with Top level Quality Time)'
    Friend Shared hashTableOfProcessAlarms As New Dictionary(Of String, Object) '(Of Data source path, having updates from DS to HMI with Alarm limits)'
    Friend Shared hashTableOfAVGUpdates As New Dictionary(Of String, Object) '(Of Data source path, having updates from DS to HMI with AVG)'

    ''' <summary>
    ''' Holds per-parameter keys such as "Area1.Pump.HighAlarmLimit" and a tag-level key such as
    ''' "Area1.Pump.ROC". localRemoveTagsProcess clears both forms.
    ''' </summary>
    Friend Shared hashTableOfDateTimeUpdates As New Dictionary(Of String, Object) '(Of Datetime path, having updates from DS to HMI with DateTime stamp - for Retentive Value source)'
    ''' <summary>
    ''' localRemoveTagsProcess removes entries from this map and from the simulation map below by
    ''' the parameter path, such as "Area1.Pump.Value", once for each of a tag's seven parameters.
    ''' </summary>
    Friend Shared hashTableOfTotalUpdates As New Dictionary(Of String, Object) '(Of "TimeString,TagName", means both, Total)'

    Friend Shared hashTableOfSimulationUpdates As New Dictionary(Of String, Object) '(Of "State,TagName" means both )

    ''' <summary>
    ''' Removes each tag in TagNames from the group at the same index in ReferenceGroups, or from
    ''' BaseGroup when ReferenceGroups is empty. It returns {"Success", "n / m tags deleted"} or
    ''' {"Error", message}. In runtime it first purges the caches, file data source entries, client
    ''' subscriptions and driver registrations for the tag and its seven parameters; outside runtime
    ''' only Group.RemoveTag runs. A Nothing array throws at GetLength and ends in the Catch.
    ''' </summary>
    Private Shared Function localRemoveTagsProcess(TagNames() As String, ReferenceGroups() As String) As String()

        Dim retStrings(1) As String
        Try
            Dim Group As ClassGroup
            ' An empty ReferenceGroups puts every tag at base level. Otherwise the two arrays pair
            ' by index, so a group list of any other length is rejected before any lock is taken.
            ' The Group set here is overwritten for each name inside the loop.
            If ReferenceGroups.GetLength(0) < 1 Then
                Group = BaseGroup
            ElseIf TagNames.GetLength(0) <> ReferenceGroups.GetLength(0) Then
                retStrings(0) = "Error"
                retStrings(1) = "Could not Remove Tags, Number of Tag Names did not match with Number of Group Names"
                Return retStrings
            End If

            Dim Name As String
            Dim ReferenceGroup As String
            Dim tagDriverInterfaceRemoveList As New List(Of String)
            Dim tagBroadcastRemoveList As New List(Of String)
            Dim numberDeleted As Integer = 0
            Dim totalNames As Integer = 0
            Dim index As Integer = 0  'make sure this is the loop variable
            Dim tagname As String

            ' These twelve locks are taken in this fixed order and held for the whole loop, so a
            ' batch changes every cache, both client collections and the file data source queue as
            ' one unit. Code elsewhere that nests any two of these locks in the opposite order
            ' could deadlock with this method.
            SyncLock colTagClientValues
                SyncLock colUDPClientValues
                    SyncLock hashTableOfCentralTimeUpdates
                        SyncLock hashTableOfQualityTimeUpdates
                            SyncLock hashTableOfProcessAlarms
                                SyncLock hashTableOfAVGUpdates
                                    SyncLock hashTableOfRefreshValues
                                        SyncLock hashTableOfDateTimeUpdates
                                            SyncLock hashTableOfTotalUpdates
                                                SyncLock hashTableOfSimulationUpdates
                                                    SyncLock OASFileDataSource.m_ConfigToDataSourceFilesInCPU
                                                        SyncLock m_TagReferencesForValues
                                                            For index = 0 To TagNames.GetLength(0) - 1
                                                                Name = TagNames(index)
                                                                totalNames += 1
                                                                ' After the length check, a non-empty
                                                                ' ReferenceGroups always matches TagNames index for
                                                                ' index. The Else branch runs only for an empty
                                                                ' list; it leaves ReferenceGroup blank, which
                                                                ' selects the bare-name key forms below.
                                                                If ReferenceGroups.GetLength(0) > index Then
                                                                    ReferenceGroup = ReferenceGroups(index)
                                                                    Group = GetGroupFromBase(ReferenceGroup)
                                                                Else
                                                                    Group = BaseGroup
                                                                    ReferenceGroup = ""
                                                                End If
                                                                ' When GetGroupFromBase cannot find the group, the
                                                                ' tag is skipped entirely: no cache is touched and
                                                                ' numberDeleted stays the same, although totalNames
                                                                ' has already been increased.
                                                                If Group IsNot Nothing Then
                                                                    ' Cache, subscription and driver cleanup happen only
                                                                    ' while running. In configuration mode only the
                                                                    ' group's own tag list changes.
                                                                    If m_InRuntime Then

                                                                        If ReferenceGroup <> "" Then
                                                                            ' Collects the tag's Value path, for example
                                                                            ' "Area1.Pump.Value", or "Pump.Value" at base level.
                                                                            ' All of them go to one batched
                                                                            ' m_UDPBroadcastRuntime.DeleteTags call after the
                                                                            ' locks are released.
                                                                            tagDriverInterfaceRemoveList.Add(ReferenceGroup & "." & Name & ".Value")
                                                                        Else
                                                                            tagDriverInterfaceRemoveList.Add(Name & ".Value")
                                                                        End If

                                                                        ' The tag-level caches are keyed by "Group.Name"
                                                                        ' when a group is given and by the bare name
                                                                        ' otherwise. Both branches clear the same six maps;
                                                                        ' only the key differs.
                                                                        If ReferenceGroup <> "" Then
                                                                            ' to remove the tag values from the Hashtable of Tags
                                                                            If hashTableOfCentralTimeUpdates.ContainsKey(ReferenceGroup & "." & Name) Then
                                                                                hashTableOfCentralTimeUpdates.Remove(ReferenceGroup & "." & Name)
                                                                            End If
                                                                            If hashTableOfQualityTimeUpdates.ContainsKey(ReferenceGroup & "." & Name) Then
                                                                                hashTableOfQualityTimeUpdates.Remove(ReferenceGroup & "." & Name)
                                                                            End If

                                                                            ' to remove the Process Alarms from the Hashtable of Tags
                                                                            If hashTableOfProcessAlarms.ContainsKey(ReferenceGroup & "." & Name) Then
                                                                                hashTableOfProcessAlarms.Remove(ReferenceGroup & "." & Name)
                                                                            End If

                                                                            'To remove the AVG Values from the Hashtable of Tags
                                                                            If hashTableOfAVGUpdates.ContainsKey(ReferenceGroup & "." & Name) Then
                                                                                hashTableOfAVGUpdates.Remove(ReferenceGroup & "." & Name)
                                                                            End If

                                                                            'To remove the hashTableOfRefreshValues values from the Hashtable of Tags
                                                                            If hashTableOfRefreshValues.ContainsKey(ReferenceGroup & "." & Name) Then
                                                                                hashTableOfRefreshValues.Remove(ReferenceGroup & "." & Name)
                                                                            End If
                                                                            If m_TagReferencesForValues.ContainsKey(ReferenceGroup & "." & Name) Then
                                                                                m_TagReferencesForValues.Remove(ReferenceGroup & "." & Name)
                                                                            End If
                                                                        Else
                                                                            If hashTableOfRefreshValues.ContainsKey(Name) Then
                                                                                hashTableOfRefreshValues.Remove(Name)
                                                                            End If
                                                                            If m_TagReferencesForValues.ContainsKey(Name) Then
                                                                                m_TagReferencesForValues.Remove(Name)
                                                                            End If
                                                                            If hashTableOfCentralTimeUpdates.ContainsKey(Name) Then
                                                                                hashTableOfCentralTimeUpdates.Remove(Name)
                                                                            End If
                                                                            If hashTableOfQualityTimeUpdates.ContainsKey(Name) Then
                                                                                hashTableOfQualityTimeUpdates.Remove(Name)
                                                                            End If
                                                                            If hashTableOfProcessAlarms.ContainsKey(Name) Then
                                                                                hashTableOfProcessAlarms.Remove(Name)
                                                                            End If
                                                                            If hashTableOfAVGUpdates.ContainsKey(Name) Then
                                                                                hashTableOfAVGUpdates.Remove(Name)
                                                                            End If
                                                                        End If

                                                                        ' To remove Retentive Value tag datetime from updates
                                                                        If hashTableOfDateTimeUpdates.ContainsKey(ReferenceGroup & "." & Name & ".ROC") Then
                                                                            hashTableOfDateTimeUpdates.Remove(ReferenceGroup & "." & Name & ".ROC")
                                                                        End If

                                                                        ' Walks the tag's seven parameters, Value plus six
                                                                        ' alarm limits. For each one it clears the
                                                                        ' per-parameter cache entries, queues the file data
                                                                        ' source removals, drops client subscriptions and
                                                                        ' collects driver registrations.
                                                                        For numberOfAlarms = 0 To 6
                                                                            'for each parameter of a tag, the number of alarm limit is seven so
                                                                            Select Case numberOfAlarms
                                                                                Case 0
                                                                                    tagname = "Value"
                                                                                Case 1
                                                                                    tagname = "HighHighAlarmLimit"
                                                                                Case 2
                                                                                    tagname = "HighAlarmLimit"
                                                                                Case 3
                                                                                    tagname = "LowAlarmLimit"
                                                                                Case 4
                                                                                    tagname = "LowLowAlarmLimit"
                                                                                Case 5
                                                                                    tagname = "DigitalAlarmLimit"
                                                                                Case 6
                                                                                    tagname = "ROCAlarmLimit"
                                                                                Case Else
                                                                                    tagname = ""
                                                                            End Select
                                                                            ' stringPath keys the three per-parameter caches
                                                                            ' below. TagFullIDString, which drops the group
                                                                            ' prefix at base level, keys the file data source
                                                                            ' requests and the client maps. For group "Area1",
                                                                            ' tag "Pump" and pass 2, both strings are
                                                                            ' "Area1.Pump.HighAlarmLimit"; with no group,
                                                                            ' TagFullIDString is "Pump.HighAlarmLimit".
                                                                            Dim stringPath As String = ReferenceGroup & "." & Name & "." & tagname
                                                                            Dim TagFullIDString As String
                                                                            If ReferenceGroup = "" Then
                                                                                TagFullIDString = Name & "." & tagname
                                                                            Else
                                                                                TagFullIDString = stringPath
                                                                            End If
                                                                            'To remove the Date and Time in Central Time from the Hashtable of Tags

                                                                            If hashTableOfDateTimeUpdates.ContainsKey(stringPath) Then
                                                                                hashTableOfDateTimeUpdates.Remove(stringPath)
                                                                            End If


                                                                            'To remove the Total Start and Total Values from the Hashtable of Tags
                                                                            If hashTableOfTotalUpdates.ContainsKey(stringPath) Then
                                                                                hashTableOfTotalUpdates.Remove(stringPath)
                                                                            End If

                                                                            'To remove the On simulation state from the Hashtable of Tags
                                                                            If hashTableOfSimulationUpdates.ContainsKey(stringPath) Then
                                                                                hashTableOfSimulationUpdates.Remove(stringPath)
                                                                            End If

                                                                            ' Three removal requests per parameter, one each for
                                                                            ' the binary, text and XML update maps, are queued
                                                                            ' with the full ID instead of being applied here.
                                                                            ' The queue's lock is already held by the outer
                                                                            ' SyncLock. With seven parameters, each removed tag
                                                                            ' adds 21 requests.
                                                                            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "RemoveFrom hashTableOfUpdateFileBinaryValue", TagFullIDString))
                                                                            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "RemoveFrom hashTableOfUpdateFileTextValue", TagFullIDString))
                                                                            OASFileDataSource.m_ConfigToDataSourceFilesInCPU.Enqueue(New ClassConfigData(1, "RemoveFrom hashTableOfUpdateFileXMLValue", TagFullIDString))

                                                                            ' When no parameter object comes back, driver
                                                                            ' cleanup for this parameter is skipped. Otherwise
                                                                            ' CheckToRemoveTargetWrite runs on it before its
                                                                            ' source is inspected.
                                                                            Dim parameter As ClassParameter = GetTag_Parameter(tagname, Name, ReferenceGroup, False)
                                                                            If parameter IsNot Nothing Then
                                                                                parameter.CheckToRemoveTargetWrite()
                                                                                Dim ParameterSource As String = parameter.ParameterSource
                                                                                ' Only parameters whose source is the driver
                                                                                ' interface are collected. They are collected by
                                                                                ' full ID for the single RemoveDriverInterfaceTags
                                                                                ' call made after the locks are released.
                                                                                If parameter.ParameterSourceIsDriverInterface() Then
                                                                                    Dim DriverTagString As String
                                                                                    If ReferenceGroup = "" Then
                                                                                        DriverTagString = Name & "." & tagname
                                                                                    Else
                                                                                        DriverTagString = ReferenceGroup & "." & Name & "." & tagname
                                                                                    End If
                                                                                    tagBroadcastRemoveList.Add(DriverTagString)

                                                                                End If

                                                                            End If

                                                                            ' colTagClientTags and colTagClientCalcs each map a
                                                                            ' full ID to the set of client keys that use it.
                                                                            ' Each such client drops the parameter, and a client
                                                                            ' whose RemoveTagParameter returns True is removed
                                                                            ' from colTagClientValues. The ID's entry is then
                                                                            ' removed from the map. This whole block is skipped
                                                                            ' while colTagClientValues is empty.
                                                                            If colTagClientValues.Count > 0 Then
                                                                                If colTagClientTags.ContainsKey(TagFullIDString) Then
                                                                                    Dim ClientList As HashSet(Of String) = DirectCast(colTagClientTags.Item(TagFullIDString), HashSet(Of String))
                                                                                    For Each Client As String In ClientList
                                                                                        If colTagClientValues.ContainsKey(Client) Then
                                                                                            Dim ClientValue As ClassTagClientValue = DirectCast(colTagClientValues.Item(Client), ClassTagClientValue)
                                                                                            If ClientValue.RemoveTagParameter(TagFullIDString) Then
                                                                                                colTagClientValues.Remove(Client)
                                                                                            End If
                                                                                        End If
                                                                                    Next
                                                                                    colTagClientTags.Remove(TagFullIDString)
                                                                                End If
                                                                                If colTagClientCalcs.ContainsKey(TagFullIDString) Then
                                                                                    Dim ClientList As HashSet(Of String) = DirectCast(colTagClientCalcs.Item(TagFullIDString), HashSet(Of String))
                                                                                    For Each Client As String In ClientList
                                                                                        If colTagClientValues.ContainsKey(Client) Then
                                                                                            Dim ClientValue As ClassTagClientValue = DirectCast(colTagClientValues.Item(Client), ClassTagClientValue)
                                                                                            If ClientValue.RemoveTagParameter(TagFullIDString) Then
                                                                                                colTagClientValues.Remove(Client)
                                                                                            End If
                                                                                        End If
                                                                                    Next
                                                                                    colTagClientCalcs.Remove(TagFullIDString)
                                                                                End If
                                                                            End If

                                                                            ' UDP clients get the same treatment against
                                                                            ' colUDPClientTags and colUDPClientValues, but with
                                                                            ' no empty-collection check in front of it.
                                                                            If colUDPClientTags.ContainsKey(TagFullIDString) Then
                                                                                Dim ClientList As HashSet(Of String) = DirectCast(colUDPClientTags.Item(TagFullIDString), HashSet(Of String))
                                                                                For Each Client As String In ClientList
                                                                                    If colUDPClientValues.ContainsKey(Client) Then
                                                                                        Dim ClientValue As ClassUDPClientValue = DirectCast(colUDPClientValues.Item(Client), ClassUDPClientValue)
                                                                                        If ClientValue.RemoveTagParameter(TagFullIDString) Then
                                                                                            colUDPClientValues.Remove(Client)
                                                                                        End If
                                                                                    End If
                                                                                Next
                                                                                colUDPClientTags.Remove(TagFullIDString)
                                                                            End If

                                                                        Next
                                                                    End If

                                                                    ' RemoveTag runs in both modes. Only a True result
                                                                    ' counts the tag as deleted and triggers UpdateNVQT
                                                                    ' for its path.
                                                                    If Group.RemoveTag(Name, m_InRuntime) Then


                                                                        numberDeleted += 1

                                                                        Dim ReferencePath As String
                                                                        If ReferenceGroup = "" Then
                                                                            ReferencePath = Name
                                                                        Else
                                                                            ReferencePath = ReferenceGroup & "." & Name
                                                                        End If
                                                                        ' Builds every ancestor group path of the removed
                                                                        ' tag for UpdateNVQT. For ReferencePath
                                                                        ' "Plant.Line1.Pump", ModelReferences is {"Plant",
                                                                        ' "Line1", "Pump"} and ReferenceGroups2 becomes
                                                                        ' {"Plant", "Plant.Line1"}. A base-level "Pump"
                                                                        ' splits into one part and gets an empty array.
                                                                        Dim ModelReferences As String() = ReferencePath.Split(".", StringSplitOptions.None)
                                                                        If ModelReferences.Length > 1 Then
                                                                            Dim ReferenceGroups2(ModelReferences.Length - 2) As String
                                                                            For iLevel As Integer = 0 To ModelReferences.Length - 2
                                                                                Dim ReferenceLocal As String = ""
                                                                                ' Joins the first iLevel + 1 segments back together
                                                                                ' with dots, so level 0 gives "Plant" and level 1
                                                                                ' gives "Plant.Line1".
                                                                                For iKeep As Integer = 0 To iLevel
                                                                                    If iKeep > 0 Then ReferenceLocal &= "."
                                                                                    ReferenceLocal &= ModelReferences(iKeep)
                                                                                Next
                                                                                ReferenceGroups2(iLevel) = ReferenceLocal
                                                                            Next
                                                                            UpdateNVQT(ReferencePath, Name, True, ReferenceGroups2)
                                                                        Else
                                                                            Dim ReferenceGroups2() As String = {}
                                                                            UpdateNVQT(ReferencePath, Name, True, ReferenceGroups2)
                                                                        End If
                                                                    End If
                                                                End If
                                                            Next
                                                        End SyncLock
                                                    End SyncLock
                                                End SyncLock
                                            End SyncLock
                                        End SyncLock
                                    End SyncLock
                                End SyncLock
                            End SyncLock
                        End SyncLock
                    End SyncLock
                End SyncLock
            End SyncLock

            ' Both external notifications happen only after every lock above has been released,
            ' and only when their list has entries. Each one receives all collected paths in a
            ' single array.
            If tagDriverInterfaceRemoveList.Count > 0 Then
                m_UDPBroadcastRuntime.DeleteTags(tagDriverInterfaceRemoveList.ToArray)
            End If
            If tagBroadcastRemoveList.Count > 0 Then
                RemoveDriverInterfaceTags(tagBroadcastRemoveList.ToArray)
            End If

            ' The success message counts removed tags against all names given, for example "2 / 3
            ' tags deleted" when one of three groups could not be found.
            retStrings = New String(1) {}
            retStrings(0) = "Success"
            retStrings(1) = numberDeleted.ToString & " / " & totalNames.ToString & " tags deleted"
            Return retStrings
        Catch ex As Exception
            ' Any exception ends up here. Tags removed earlier in the batch stay removed, and
            ' because the two notification calls come after the loop, they are not made.
            If m_LogErrors Then LogError("Tags: localRemoveTags: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error removing tags"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Checks the caller against the "DeleteAllTags" right with ValidUserID, then runs
    ''' localDeleteAllTags and returns its result unchanged. A failed check returns {"Error",
    ''' message}, with the contents of invalidSecurity after the call appended after a blank line.
    ''' On a "Success" result it writes a transaction log entry and, when OPCUATracking is on, a
    ''' custom "OPCUATracking" log line; both name SecUserName.
    ''' </summary>
    Friend Shared Function SecureDeleteAllTags(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean) As String()
        Dim retStrings(1) As String

        Try
            Dim invalidSecurity As String = ""
            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAllTags", invalidSecurity, False) Then
                retStrings(0) = "Error"
                retStrings(1) = "Invalid Security Access for Deleting All Tags" & vbCrLf & vbCrLf & invalidSecurity
                Return retStrings
            End If

            Dim localStrings() As String = localDeleteAllTags(CallDirectly)
            If m_LogTransactionsConfig Then
                If localStrings IsNot Nothing Then
                    If localStrings(0) = "Success" Then
                        LogTransaction("All Tags deleted by User: " & SecUserName)
                    End If
                End If
            End If
            If OPCUATracking Then
                If localStrings IsNot Nothing Then
                    If localStrings(0) = "Success" Then
                        LogCustomString("OPCUATracking", "All Tags deleted by User: " & SecUserName)
                    End If
                End If
            End If
            Return localStrings
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureDeleteAllTags: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Deleting All Tags"
            Return retStrings
        End Try

    End Function

    ''' <summary>
    ''' Deletes every tag, either inline when CallDirectly is set or m_Stopped is true, or by
    ''' posting a "localDeleteAllTags" request with no parameters on m_TagConfigQueue and blocking
    ''' until the reply arrives. Returns whatever String() the reply carries, or an empty array on
    ''' any exception.
    ''' </summary>
    Private Shared Function localDeleteAllTags(ByVal CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            If CallDirectly Or m_Stopped Then Return localDeleteAllTagsProcess()

            ' A fresh GUID is the correlation key. The request carries it and the reply is looked
            ' up in m_TagConfigResponses under the same key, so concurrent callers each pick up
            ' only their own answer.
            Dim tagname As String = System.Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localDeleteAllTags", Nothing, tagname))
            End SyncLock

            ' Polls every 50 ms with no time limit, so the calling thread stays here until a reply
            ' for this key appears. The reply is removed from the responses dictionary as soon as
            ' it is read.
            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(tagname)
            Dim tco As ClassNameAndObject = DirectCast(m_TagConfigResponses(tagname), ClassNameAndObject)
            m_TagConfigResponses.Remove(tagname)

            Dim retobject As Object = tco.Value
            ' The reply's Value has to be a String(). Any other type makes DirectCast throw, which
            ' leads to the Catch and an empty result.
            Return DirectCast(retobject, String())

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localDeleteAllTags: Main Exception: " & ex.Message)
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Worker that empties the whole tag set. In runtime it first routes every tag through
    ''' SecureRemoveTags. It then clears m_Tags and m_TagIDs and the group tree's tags, and outside
    ''' runtime it also clears m_TagReferencesForValues. Returns {"Success"}, or an empty array on
    ''' exception.
    ''' </summary>
    Private Shared Function localDeleteAllTagsProcess() As String()
        Dim retStrings(1) As String
        Try
            If m_LogTransactionsTagConfig Then
                LogTransaction("Starting to DeleteAllTags")
            End If
            If m_InRuntime Then
                'Call Secure Remove Tags, to disable Data Sources and Resources possibly being used by the tag
                Dim tag As ClassTag
                Dim RemoveTagNames As New List(Of String)
                Dim RemoveReferenceGroups As New List(Of String)
                ' Tag names and reference paths are copied while m_Tags is locked, and that lock
                ' is released before SecureRemoveTags is called. The two lists stay aligned index
                ' for index, which matches the by-index name and group pairing that the removal
                ' takes.
                SyncLock m_Tags
                    For Each tag In m_Tags.Values
                        RemoveTagNames.Add(tag.Name)
                        RemoveReferenceGroups.Add(tag.ReferencePath)
                    Next
                End SyncLock
                SecureRemoveTags("", "", RemoveTagNames.ToArray, RemoveReferenceGroups.ToArray, True, True)
            End If
            ' Clears both tag indexes under nested locks, with m_Tags outside m_TagIDs, and calls
            ' TagSetChanged while both locks are still held.
            SyncLock m_Tags
                SyncLock m_TagIDs
                    m_Tags.Clear()
                    m_TagIDs.Clear()
                    TagSetChanged()
                End SyncLock
            End SyncLock
            ' The group tree's tags are cleared separately, after the indexes. The
            ' restricted-count flag is reset once GetTagCount is back within
            ' RestrictedNumberOfTags.
            BaseGroup.DeleteAllTags()
            If GetTagCount() <= RestrictedNumberOfTags Then RestrictedNumberOfTagsExceeded = False

            ' Only outside runtime is the whole reference map cleared here. In runtime this method
            ' does not clear it wholesale.
            If Not m_InRuntime Then
                SyncLock m_TagReferencesForValues
                    m_TagReferencesForValues.Clear()
                End SyncLock
            End If

            If m_LogTransactionsTagConfig Then
                LogTransaction("Finished DeleteAllTags")
            End If
            ' Success is a one-element array, unlike the two-element shape used for errors in this
            ' file.
            Return {"Success"}
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localDeleteAllTags: Main Exception: " & ex.Message)
            Return {}
        End Try
    End Function

    ''' <summary>
    ''' Rejects a blank GroupName up front. It then either runs localAddGroupProcess inline or
    ''' queues a "localAddGroup" request with parameters {GroupName, ReferenceGroup} and waits for
    ''' the reply the same way localDeleteAllTags does. Any exception yields {"Error", "Error Adding
    ''' Group"}.
    ''' </summary>
    Private Shared Function localAddGroup(ByVal GroupName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try

            If GroupName = "" Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Add Group, Group Name is Blank"
                Return retStrings
            End If

            If CallDirectly Or m_Stopped Then Return localAddGroupProcess(GroupName, ReferenceGroup)

            Dim ParameterArray(1) As Object
            ParameterArray(0) = GroupName
            ParameterArray(1) = ReferenceGroup

            Dim tagname As String = System.Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localAddGroup", ParameterArray, tagname))
            End SyncLock

            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(tagname)
            Dim tco As ClassNameAndObject = DirectCast(m_TagConfigResponses(tagname), ClassNameAndObject)
            m_TagConfigResponses.Remove(tagname)

            Dim retobject As Object = tco.Value
            Return DirectCast(retobject, String())

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localAddGroup: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Adding Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Adds GroupName as a child of ReferenceGroup, or of BaseGroup when ReferenceGroup is blank. A
    ''' name that equals RemoteSCADAHostingStringUpperCase is refused; it is compared after
    ''' upper-casing, so case does not matter. Success returns the one-element {"Success"}; a parent
    ''' that cannot be found or a False from AddGroup returns {"Error", "Group was not added"}.
    ''' </summary>
    Private Shared Function localAddGroupProcess(ByVal GroupName As String, ByVal ReferenceGroup As String) As String()
        Dim retStrings(1) As String
        Try
            If GroupName.ToUpper = RemoteSCADAHostingStringUpperCase Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Add Group with Group Name " & GroupName
                Return retStrings
            End If

            Dim pGroup As ClassGroup
            If ReferenceGroup = "" Then
                pGroup = BaseGroup
            Else
                pGroup = GetGroupFromBase(ReferenceGroup)
            End If
            If pGroup Is Nothing Then
                retStrings(0) = "Error"
                retStrings(1) = "Group was not added"
                Return retStrings
            End If
            If pGroup.AddGroup(GroupName) Then
                retStrings = New String(0) {}
                retStrings(0) = "Success"
                Return retStrings
            Else
                retStrings(0) = "Error"
                retStrings(1) = "Group was not added"
                Return retStrings
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localAddGroup: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Adding Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Uses the same queue-or-inline pattern as localAddGroup, under the request name
    ''' "localRemoveGroup". A blank GroupName is refused before anything is queued.
    ''' </summary>
    Private Shared Function localRemoveGroup(ByVal GroupName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            If GroupName = "" Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Delete Group, Group Name is Blank"
                Return retStrings
            End If

            If CallDirectly Or m_Stopped Then Return localRemoveGroupProcess(GroupName, ReferenceGroup)

            Dim ParameterArray(1) As Object
            ParameterArray(0) = GroupName
            ParameterArray(1) = ReferenceGroup

            Dim tagname As String = System.Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRemoveGroup", ParameterArray, tagname))
            End SyncLock

            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(tagname)
            Dim tco As ClassNameAndObject = DirectCast(m_TagConfigResponses(tagname), ClassNameAndObject)
            m_TagConfigResponses.Remove(tagname)

            Dim retobject As Object = tco.Value
            Return DirectCast(retobject, String())

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localRemoveGroup: Main Exception: " & ex.Message)
            retStrings = New String(1) {}
            retStrings(0) = "Error"
            retStrings(1) = "Error Removing Group"
            Return retStrings
        End Try
    End Function
    ''' <summary>
    ''' Removes the group at ReferenceGroup.GroupName, together with every tag in it and in all
    ''' groups below it, and then detaches the group from its parent. ReferencePath names the group
    ''' being removed, for example "Plant.Line1" for ReferenceGroup "Plant" and GroupName "Line1".
    ''' The variable ParentGroup first holds that target group and is reassigned to the real parent
    ''' further down.
    ''' </summary>
    Private Shared Function localRemoveGroupProcess(ByVal GroupName As String, ByVal ReferenceGroup As String) As String()
        Dim retStrings(1) As String
        Try
            Dim ReferencePath As String
            If ReferenceGroup = "" Then
                ReferencePath = GroupName
            Else
                ReferencePath = ReferenceGroup & "." & GroupName
            End If

            Dim pGroup, ParentGroup As ClassGroup

            ' An empty combined path resolves to BaseGroup. A path that GetGroupFromBase cannot
            ' find returns the "does not exist" error without changing anything.
            If ReferencePath = "" Then
                ParentGroup = BaseGroup
            Else
                ParentGroup = GetGroupFromBase(ReferencePath)
            End If
            If ParentGroup Is Nothing Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Delete Group, Group does not exist"
                Return retStrings
            End If

            Try
                Dim NumberOfTagsRemoved As Integer = 0

                Dim GroupsWithoutDescendents() As ClassGroup
                Dim iGroupsWithoutDescendents As Integer = 1

                ' Walks the subtree level by level. The array holds one level of groups; each pass
                ' handles that level's tags and collects its child groups as the next level, and
                ' the loop stops on a pass that finds no children. ReDim Preserve allocates a new
                ' array, so the For Each keeps walking the current level while the next level is
                ' filled from index 0. Example: target A with children B and C, where B has child
                ' D, gives the passes {A}, {B, C}, {D}.
                iGroupsWithoutDescendents = 1
                ReDim GroupsWithoutDescendents(0)
                GroupsWithoutDescendents(0) = ParentGroup
                Do Until iGroupsWithoutDescendents <= 0
                    iGroupsWithoutDescendents = 0
                    For Each CheckGroup As ClassGroup In GroupsWithoutDescendents
                        Dim tags As ClassTag() = CheckGroup.GetTags
                        If tags IsNot Nothing Then
                            Dim numberOfTags As Integer = tags.GetLength(0)
                            NumberOfTagsRemoved += numberOfTags
                            ' In runtime each tag is removed through its own SecureRemoveTag call
                            ' with blank credentials, before any group is detached. Outside
                            ' runtime the tags are only counted.
                            If m_InRuntime Then
                                For iTags As Integer = 0 To numberOfTags - 1
                                    Dim tag As ClassTag = tags(iTags)
                                    If tag IsNot Nothing Then
                                        SecureRemoveTag("", "", tag.Name, tag.ReferencePath, True, True)
                                    End If
                                Next
                            End If
                        End If
                        For Each GroupName1 As String In CheckGroup.GetGroupNames
                            pGroup = CheckGroup.GetGroup(GroupName1)
                            If pGroup IsNot Nothing Then
                                iGroupsWithoutDescendents += 1
                                ReDim Preserve GroupsWithoutDescendents(iGroupsWithoutDescendents - 1)
                                GroupsWithoutDescendents(iGroupsWithoutDescendents - 1) = pGroup
                            End If
                        Next
                    Next
                Loop

                'Delete the tags in the group
                ParentGroup.DeleteAllTags()
                ' The restricted-count flag is cleared once GetTagCount is back within
                ' RestrictedNumberOfTags.
                If GetTagCount() <= RestrictedNumberOfTags Then RestrictedNumberOfTagsExceeded = False

                ' ParentGroup is re-resolved to the true parent, which is BaseGroup for a blank
                ' ReferenceGroup, so that RemoveGroup detaches GroupName from it.
                If ReferenceGroup = "" Then
                    ParentGroup = BaseGroup
                Else
                    ParentGroup = GetGroupFromBase(ReferenceGroup)
                End If

                If ParentGroup.RemoveGroup(GroupName) Then
                    retStrings = New String(0) {}
                    retStrings(0) = "Success"
                    Return retStrings
                Else
                    retStrings(0) = "Error"
                    retStrings(1) = "Group was not deleted"
                    Return retStrings
                End If
            Catch ex As Exception
                retStrings(0) = "Error"
                retStrings(1) = "Error deleting group " & ex.Message
                Return retStrings
            End Try
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localRemoveGroup: Main Exception: " & ex.Message)
            retStrings = New String(1) {}
            retStrings(0) = "Error"
            retStrings(1) = "Error Removing Group"
            Return retStrings
        End Try
    End Function

    ''' <summary>
    ''' Rejects an empty GroupNames list. It then either runs localRemoveGroupsProcess inline or
    ''' queues "localRemoveGroups" with both arrays as parameters and waits for the reply. A Nothing
    ''' GroupNames throws at GetLength and returns the "Error Deleting Groups" pair.
    ''' </summary>
    Private Shared Function localRemoveGroups(ByVal GroupNames() As String, ByVal ReferenceGroups() As String, ByVal CallDirectly As Boolean) As String()
        Dim retStrings(1) As String
        Try
            If GroupNames.GetLength(0) < 1 Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Delete Groups, No Group Names Were Specified"
                Return retStrings
            End If

            If CallDirectly Or m_Stopped Then Return localRemoveGroupsProcess(GroupNames, ReferenceGroups)

            Dim ParameterArray(1) As Object
            ParameterArray(0) = GroupNames
            ParameterArray(1) = ReferenceGroups

            Dim tagname As String = System.Guid.NewGuid.ToString
            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRemoveGroups", ParameterArray, tagname))
            End SyncLock

            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_TagConfigResponses.ContainsKey(tagname)
            Dim tco As ClassNameAndObject = DirectCast(m_TagConfigResponses(tagname), ClassNameAndObject)
            m_TagConfigResponses.Remove(tagname)

            Dim retobject As Object = tco.Value
            Return DirectCast(retobject, String())

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localRemoveGroups: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Deleting Groups"
            Return retStrings
        End Try
    End Function
    ''' <summary>
    ''' Detaches each named group from the group at the same index in ReferenceGroups, or from
    ''' BaseGroup when ReferenceGroups is empty. The length rule is the same as in
    ''' localRemoveTagsProcess. Each group is passed straight to RemoveGroup; this method does not
    ''' remove tags one by one.
    ''' </summary>
    Private Shared Function localRemoveGroupsProcess(ByVal GroupNames() As String, ByVal ReferenceGroups() As String) As String()
        Dim retStrings(1) As String
        Try
            Dim retBool As Boolean = True
            Dim Group As ClassGroup
            If ReferenceGroups.GetLength(0) < 1 Then
                Group = BaseGroup
            ElseIf GroupNames.GetLength(0) <> ReferenceGroups.GetLength(0) Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Delete Groups, Group Names and Reference Groups are not the same number"
                Return retStrings
            End If

            Dim GroupName As String
            Dim index As Integer = 0
            For index = 0 To GroupNames.GetLength(0) - 1
                GroupName = GroupNames(index)

                If ReferenceGroups.GetLength(0) > index Then
                    Group = GetGroupFromBase(ReferenceGroups(index))
                Else
                    Group = BaseGroup
                End If
                ' A failure does not stop the loop. Later groups are still tried, and retBool
                ' records that at least one failed; both kinds of failure report the same message.
                ' Example: {"A", "B", "C"} with only B missing removes A and C and returns
                ' {"Error", ...}.
                If Group Is Nothing Then
                    retStrings(0) = "Error"
                    retStrings(1) = "Could Not Delete One of the Groups, Group did not exist"
                    retBool = False
                ElseIf Not (Group.RemoveGroup(GroupName)) Then
                    retStrings(0) = "Error"
                    retStrings(1) = "Could Not Delete One of the Groups, Group did not exist"
                    retBool = False
                End If
            Next
            ' The result is shrunk to the one-element {"Success"} only when every group was
            ' removed.
            If retBool Then
                ReDim retStrings(0)
                retStrings(0) = "Success"
            End If
            Return retStrings
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localRemoveGroups: Main Exception: " & ex.Message)
            retStrings(0) = "Error"
            retStrings(1) = "Error Deleting Groups"
            Return retStrings
        End Try
    End Function

End Class
