' Builds, for a web client, a dictionary keyed by tag name that holds each requested tag's value,
' quality, lowercase type name and timestamp. GetWebClientTagValues first filters the request
' through CheckReadTags. Tags found in the per-user store
' ModuleCommon.UserListForWebClientTagValues are answered from it. Local tags not yet in that
' store are read directly through FENREVELTags.SyncReadTags, and every other tag gets a
' bad-quality entry. Tags missing from the store are also handed to RefreshAllClientTagData on a
' per-user ClassClientTags kept in WebClientTagsHashtable. When a client id is given,
' m_NewValuesOnlyClients remembers the last entry sent per tag, so that later calls return only
' changes.
Imports BrilaRel.ABFunctions
Imports FENREVELSecurity

Partial Friend Class OASWebComm

    ''' <summary>
    ''' Caches tag name to network node as returned by GetNetworkNodeFromTag, so each tag name is
    ''' parsed only once for the life of the process; it is only read or written while its own lock
    ''' is held.
    ''' </summary>
    Friend Shared m_GetWebClientTagsPreviousTags As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps each remote network node (any node other than empty or "localhost") to the UTC time a
    ''' readable tag on it was last requested.
    ''' </summary>
    Friend Shared m_GetWebClientTagsActiveNodes As New Dictionary(Of String, Object)
    ''' <summary>
    ''' One ClassClientTags per user key, created on first need with its ValuesChanged and
    ''' SetAsBadQuality handlers attached once at creation.
    ''' </summary>
    Friend Shared WebClientTagsHashtable As New Dictionary(Of String, Object) 'Hold the ClassClientTagsHashtable
    ''' <summary>
    ''' Client id to ClassIdAndTags; entries idle for more than 300 seconds are dropped on the next
    ''' new-values-only call.
    ''' </summary>
    Private Shared m_NewValuesOnlyClients As New Dictionary(Of String, Object) 'Holds the List of the Tags last sent to the Web Client for the NewValuesOnly option

    ''' <summary>
    ''' RequestTags may contain duplicates, and the entry built last for a name wins in the output.
    ''' InitCall only changes the password string passed to CheckReadTags; SyncReadTags and the
    ''' stored ClassClientTags still get localEncrPassword unchanged.
    ''' </summary>
    Friend Shared Function GetWebClientTagValues(ByVal localUserName As String, ByVal localEncrPassword As String, ByVal RequestTags() As String, ByVal newValuesOnly As Boolean, ByVal skipinit As Boolean, ByVal id As String, ByVal InitCall As Boolean) As Dictionary(Of String, Object)

        ' skipinit implies new-values-only mode: the first sight of a tag is recorded as a
        ' baseline but not returned.
        If skipinit = True Then newValuesOnly = True

        ' Without an id there is nothing to remember sent values against, so change filtering is
        ' turned off; skipinit stays True and still suppresses queuing of direct reads further
        ' down.
        If id = "" Then
            newValuesOnly = False
        End If

        Dim Proj As ClassIdAndTags
        ' Proj is assigned only in this branch, and every later use of it is guarded by
        ' newValuesOnly.
        If newValuesOnly = True Then
            'Check if this ID exists or has not been used in the Last 5 min
            Dim tNow As DateTime = Date.UtcNow
            SyncLock m_NewValuesOnlyClients
                If m_NewValuesOnlyClients.ContainsKey(id) Then
                    Proj = m_NewValuesOnlyClients(id)
                Else
                    Proj = New ClassIdAndTags(id)
                    m_NewValuesOnlyClients.Add(id, Proj)
                End If
                ' The timestamp is refreshed before the sweep, so the entry for the calling id is
                ' never removed in the same call.
                Proj.LastTime = tNow

                Dim ProjToRemove As ClassIdAndTags
                Dim listOfIDsToRemove As New List(Of Object)
                ' Expired ids are collected first and removed afterwards, because a Dictionary
                ' cannot be changed while it is being enumerated.
                For Each ProjToRemove In m_NewValuesOnlyClients.Values
                    If ProjToRemove.LastTime.AddSeconds(300) < tNow Then
                        listOfIDsToRemove.Add(ProjToRemove.Id)
                    End If
                Next
                For Each IdToR In listOfIDsToRemove
                    m_NewValuesOnlyClients.Remove(IdToR)
                Next
            End SyncLock
        End If


        ' The user key groups cached data and ClassClientTags per credential pair; for example
        ' "op" with password "x" gives "op_x", and both blank gives the shared blank key.
        Dim pUserKey As String = FENREVELProcess.UserNamePasswordKeyBlank
        If localUserName <> "" Or localEncrPassword <> "" Then
            pUserKey = localUserName + "_" + localEncrPassword
        End If


        Dim i As Integer
        Dim CheckAccess() As ClassClientTagDataSource
        Dim TagSecurityEnabled As Boolean
        Dim output As New Dictionary(Of String, Object)
        ' A null request returns an empty dictionary at once, before any security check or cache
        ' update.
        If RequestTags Is Nothing Then
            GetWebClientTagValues = output
            Exit Function
        End If
        ' This holds the array length rather than the upper bound, and the loop below runs from 0
        ' to length minus 1.
        Dim RequestTagUBound As Integer = RequestTags.GetLength(0)

        Dim localEncrPasswordCh As String = localEncrPassword
        ' Only on the initial call is the password replaced by ComputeABAsString of user name and
        ' password before the security check.
        If InitCall Then
            localEncrPasswordCh = ComputeABAsString(localUserName, localEncrPassword)
        End If

        ' TagSecurityEnabled and CheckAccess are passed in to be filled by the call; the returned
        ' array lists the names the user may read.
        Dim ListOftagsToCheck() As String = FENREVELSecurity.Securities.CheckReadTags(localUserName, localEncrPasswordCh, RequestTags, CheckAccess, "", True, False, TagSecurityEnabled)
        Dim ReadAllTags As Boolean = False

        Dim ListOftagsToCheckHS As New Dictionary(Of String, Object)

        ' A null list from the security check also yields an empty result for the whole request.
        If ListOftagsToCheck Is Nothing Then
            GetWebClientTagValues = output
            Exit Function
        End If

        ' With tag security off every tag counts as readable. Otherwise the allowed names go into
        ' a dictionary for constant-time lookup, and empty names and duplicates are dropped.
        If TagSecurityEnabled = False Then
            ReadAllTags = True
        Else
            Dim tmpTagName As String
            For Each tmpTagName In ListOftagsToCheck
                If tmpTagName <> "" Then
                    If ListOftagsToCheckHS.ContainsKey(tmpTagName) = False Then
                        ListOftagsToCheckHS.Add(tmpTagName, tmpTagName)
                    End If
                End If
            Next
        End If

        ' Collects tags that were not in the per-user store and were not added recently; after the
        ' loop they are passed to RefreshAllClientTagData.
        Dim TagValuesWithQual As New Dictionary(Of String, Object)
        Dim i2 As Integer
        ' tagListToGet holds local tag names for the direct read, and tagListIndex holds, at the
        ' same position, the index of the original name in RequestTags.
        Dim tagListToGet As New List(Of String)
        Dim tagListIndex As New List(Of Object)
        Dim tNow2 As DateTime = Date.UtcNow
        Dim currentStep As Integer = 0
        ' currentStep records how far the current tag got, so the logged message shows where an
        ' exception happened. An exception ends the whole loop, but entries and queued reads
        ' already built are kept.
        Try


            ' The locks are nested in the order previous tags, per-user store, active nodes, with
            ' WebClientTagsHashtable taken inside; taking them in another order elsewhere could
            ' deadlock.
            SyncLock m_GetWebClientTagsPreviousTags
                SyncLock ModuleCommon.UserListForWebClientTagValues
                    SyncLock m_GetWebClientTagsActiveNodes

                        Dim tmpUserHs As Dictionary(Of String, Object)
                        ' The per-user store for this key is created empty on first use, so every
                        ' later lookup in the loop has a dictionary to search.
                        If ModuleCommon.UserListForWebClientTagValues.ContainsKey(pUserKey) Then
                            tmpUserHs = ModuleCommon.UserListForWebClientTagValues(pUserKey)
                        Else
                            tmpUserHs = New Dictionary(Of String, Object)
                            ModuleCommon.UserListForWebClientTagValues.Add(pUserKey, tmpUserHs)
                        End If

                        For i = 0 To RequestTagUBound - 1
                            currentStep = 1
                            ' A null name, or any name while the runtime is not active, produces
                            ' no output entry; only a null name while in runtime is logged.
                            If RequestTags(i) Is Nothing = True Or FENREVELRuntime.m_InRuntime = False Then
                                currentStep = 2
                                If FENREVELRuntime.m_InRuntime = True And FENREVELLogs.m_LogErrors = True Then
                                    FENREVELLogs.LogError("GetWebClientTagValues: Tag name was null")
                                End If
                            ElseIf RequestTags(i) = "" Then
                                ' Empty names are ignored silently.
                                currentStep = 3
                            Else
                                ' SkipTag True marks a tag the user may read and leads to the
                                ' value path; False takes the no-access path below.
                                Dim SkipTag As Boolean = False
                                'Skip to test only for the tags that the user has access
                                If ReadAllTags = True Then
                                    SkipTag = True
                                ElseIf ListOftagsToCheckHS.ContainsKey(RequestTags(i)) Then
                                    SkipTag = True
                                End If
                                ' No-access tags get a bad-quality entry, unless change filtering
                                ' shows there is nothing new to report.
                                If SkipTag = False Then
                                    Dim SkipOneTag As Boolean = False
                                    ' In change mode, a tag never sent before is suppressed only
                                    ' under skipinit, and a tag already sent with bad quality is
                                    ' not sent again.
                                    If newValuesOnly Then
                                        If Not Proj.TagList.ContainsKey(RequestTags(i)) Then
                                            If skipinit = True Then
                                                SkipOneTag = True
                                            End If
                                        ElseIf CType(Proj.TagList(RequestTags(i)), ClassTagValueQualAndDataType).Quality = False Then
                                            SkipOneTag = True
                                        End If
                                    End If
                                    If SkipOneTag = False Then

                                        'The next section create a dataset for this tag and send it back to the calling function
                                        Dim TagDataValNewDataSet As New ClassTagValueQualAndDataType(RequestTags(i), Nothing, False, "", FENREVELTime.dt1970)
                                        If output.ContainsKey(RequestTags(i)) Then
                                            output(RequestTags(i)) = TagDataValNewDataSet
                                        Else
                                            output.Add(RequestTags(i), TagDataValNewDataSet)
                                        End If
                                        ' Recording the bad entry means the next call sends this
                                        ' tag only if it changes.
                                        If newValuesOnly Then
                                            If Proj.TagList.ContainsKey(RequestTags(i)) Then
                                                Proj.TagList(RequestTags(i)) = TagDataValNewDataSet
                                            Else
                                                Proj.TagList.Add(RequestTags(i), TagDataValNewDataSet)
                                            End If
                                        End If

                                    End If

                                Else
                                    ' The node lookup is cached per tag name, so
                                    ' GetNetworkNodeFromTag runs once per distinct name.
                                    Dim NetworkNode As String
                                    If m_GetWebClientTagsPreviousTags.ContainsKey(RequestTags(i)) Then
                                        NetworkNode = m_GetWebClientTagsPreviousTags(RequestTags(i))
                                    Else
                                        NetworkNode = ModuleCommon_Utils.GetNetworkNodeFromTag(RequestTags(i))
                                        m_GetWebClientTagsPreviousTags.Add(RequestTags(i), NetworkNode)
                                    End If
                                    ' Only remote nodes are stamped as active; local and unparsed
                                    ' tags leave m_GetWebClientTagsActiveNodes unchanged.
                                    If NetworkNode <> "" And NetworkNode <> "localhost" Then
                                        If m_GetWebClientTagsActiveNodes.ContainsKey(NetworkNode) = True Then
                                            m_GetWebClientTagsActiveNodes(NetworkNode) = tNow2
                                        Else
                                            m_GetWebClientTagsActiveNodes.Add(NetworkNode, tNow2)
                                        End If
                                    End If
                                    ' A tag already in the per-user store is answered from that
                                    ' data without reading the tag again.
                                    If tmpUserHs.ContainsKey(RequestTags(i)) Then

                                        Dim tagValue As ClassClientTagData = tmpUserHs(RequestTags(i))

                                        ' SendItem puts the entry in the output and records it in
                                        ' Proj; SendItemInit only records it, giving the baseline
                                        ' for the next call.
                                        Dim SendItem As Boolean = False
                                        Dim SendItemInit As Boolean = False
                                        'Simply copy the ClientTagData to the output
                                        If newValuesOnly AndAlso Proj.TagList.ContainsKey(RequestTags(i)) Then
                                            Dim tagDataToCompare As ClassTagValueQualAndDataType
                                            tagDataToCompare = CType(Proj.TagList(RequestTags(i)), ClassTagValueQualAndDataType)
                                            If tagDataToCompare.Quality <> tagValue.Quality Then
                                                SendItem = True
                                            Else
                                                If tagValue.Quality = True Then
                                                    Try
                                                        ' String comparison lets different numeric types
                                                        ' with the same text match: a last sent Int32 5 and
                                                        ' a current Double 5.0 both give "5", so nothing is
                                                        ' sent. Values that cannot be converted are always
                                                        ' sent.
                                                        If CType(tagDataToCompare.Value, String) <> CType(tagValue.Value, String) Then
                                                            SendItem = True
                                                        End If
                                                    Catch ex2 As Exception
                                                        SendItem = True
                                                    End Try
                                                Else
                                                    'Do nothing
                                                End If
                                            End If
                                        ElseIf skipinit = True Then
                                            ' In skipinit mode a tag not yet sent to this client
                                            ' is recorded as a baseline but left out of the
                                            ' output.
                                            SendItemInit = True
                                        Else
                                            SendItem = True
                                        End If

                                        If SendItem = True Or SendItemInit = True Then
                                            'The next section create a dataset for this tag and send it back to the calling function
                                            currentStep = 4
                                            Dim ReplyNewQual As Boolean
                                            ReplyNewQual = tagValue.Quality
                                            currentStep = 5
                                            Dim ReplyNewValue As Object
                                            Dim ReplyNewQualType As String
                                            ' Only good-quality data carries its value and type;
                                            ' bad quality gives a null value and an empty type,
                                            ' while the cached timestamp is kept.
                                            If tagValue.Quality = True Then
                                                currentStep = 6
                                                ReplyNewValue = tagValue.Value
                                                currentStep = 7
                                                Dim typeName As String = ""
                                                ' A good-quality tag whose value is null makes
                                                ' GetType throw, which is caught here and leaves the
                                                ' type empty.
                                                Try
                                                    typeName = tagValue.Value.GetType().Name
                                                Catch
                                                    typeName = ""
                                                End Try
                                                ' All integer types collapse to "int" and all
                                                ' floating or decimal types to "float"; any other
                                                ' type gives its lowercase name, such as "boolean"
                                                ' or "string".
                                                Select Case typeName

                                                    Case "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64", "Byte", "SByte"
                                                        currentStep = 8
                                                        ReplyNewQualType = "int"

                                                    Case "Single", "Double", "Decimal"
                                                        currentStep = 9
                                                        ReplyNewQualType = "float"
                                                    Case Else
                                                        currentStep = 10
                                                        If typeName <> "" Then
                                                            ReplyNewQualType = typeName.ToLower
                                                        Else
                                                            ReplyNewQualType = ""
                                                        End If
                                                End Select
                                            Else
                                                currentStep = 11
                                                ReplyNewQualType = ""
                                                ReplyNewValue = Nothing
                                            End If

                                            ' The entry keeps the timestamp from the cached client
                                            ' data, not the time of this call.
                                            Dim TagDataVal As New ClassTagValueQualAndDataType(RequestTags(i), ReplyNewValue, ReplyNewQual, ReplyNewQualType, tagValue.TimeStamp)
                                            If SendItem = True Then
                                                If output.ContainsKey(RequestTags(i)) Then
                                                    output(RequestTags(i)) = TagDataVal
                                                Else
                                                    output.Add(RequestTags(i), TagDataVal)
                                                End If
                                            End If
                                            If newValuesOnly Then
                                                If Proj.TagList.ContainsKey(RequestTags(i)) Then
                                                    Proj.TagList(RequestTags(i)) = TagDataVal
                                                Else
                                                    Proj.TagList.Add(RequestTags(i), TagDataVal)
                                                End If
                                            End If

                                        End If
                                    Else
                                        'Need to add the tag to the clientTags
                                        currentStep = 12
                                        ' Tags not yet in the per-user store go down one of three
                                        ' paths: they are registered for refresh, read directly if
                                        ' local, or marked bad.
                                        Dim SetBadQuality As Boolean
                                        ' The per-user ClassClientTags is created here the same
                                        ' way as after the loop, so whichever runs first creates
                                        ' it and attaches the handlers once.
                                        SyncLock WebClientTagsHashtable
                                            Dim WebClientTags As ClassClientTags
                                            If WebClientTagsHashtable.ContainsKey(pUserKey) Then
                                                WebClientTags = WebClientTagsHashtable(pUserKey)
                                            Else
                                                WebClientTags = New ClassClientTags("WebClientTags")
                                                WebClientTags.UserName = localUserName
                                                WebClientTags.EncrPassword = localEncrPassword
                                                AddHandler WebClientTags.ValuesChanged, AddressOf WebClientTags_ValuesChanged
                                                AddHandler WebClientTags.SetAsBadQuality, AddressOf WebClientTags_SetAsBadQuality
                                                WebClientTags.RuntimeActive = FENREVELRuntime.m_InRuntime
                                                WebClientTagsHashtable.Add(pUserKey, WebClientTags)
                                            End If

                                            ' A tag added recently is not queued again for
                                            ' refresh, so repeated requests at short intervals
                                            ' trigger one refresh.
                                            If WebClientTags.CheckIfTagAddedRecently(RequestTags(i), tNow2) = False Then
                                                If TagValuesWithQual.ContainsKey(RequestTags(i)) = False Then
                                                    TagValuesWithQual.Add(RequestTags(i), False)
                                                End If
                                            End If
                                        End SyncLock
                                        Dim TagNetworkNode As String
                                        Dim TagRemoteSCADAHost As String
                                        Dim LocalTagName As String
                                        ' Splits the requested name into node, remote host and
                                        ' local tag name; an empty result means the name could not
                                        ' be parsed, and the tag is marked bad.
                                        Dim ParsedTag As String = ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(RequestTags(i), TagNetworkNode, TagRemoteSCADAHost, LocalTagName)
                                        SetBadQuality = False
                                        If ParsedTag <> "" Then
                                            ' Called for every parsed tag before the licence flags
                                            ' are checked.
                                            UsageLedger.RecordFirstSeen("WebOrRestOrUI_Activity", "license-check-FENREVELWebComm-tag-read")
                                            ' A direct read needs a localhost node, no remote host
                                            ' and at least one of the three licence flags;
                                            ' anything else is marked bad. Under skipinit even
                                            ' local tags are not queued.
                                            If TagNetworkNode = "localhost" And TagRemoteSCADAHost = "" And (FENREVELLicense.WebHMI_License Or FENREVELLicense.REST_License Or FENREVELLicense.UIEngine_License) Then
                                                If skipinit = False Then
                                                    tagListToGet.Add(LocalTagName)
                                                    tagListIndex.Add(i)
                                                End If
                                            Else
                                                SetBadQuality = True
                                            End If
                                        Else
                                            SetBadQuality = True
                                        End If
                                        ' A bad tag is sent only when it is news: when it was
                                        ' never sent (and skipinit is off) or when it was last
                                        ' sent with good quality.
                                        If SetBadQuality = True Then
                                            Dim SendBadItem As Boolean = False
                                            Dim SendBadItemInit As Boolean = False
                                            ' A tag last sent with bad quality is neither sent nor
                                            ' recorded again.
                                            If newValuesOnly AndAlso Proj.TagList.ContainsKey(RequestTags(i)) Then
                                                If CType(Proj.TagList(RequestTags(i)), ClassTagValueQualAndDataType).Quality = True Then
                                                    SendBadItem = True
                                                End If
                                            ElseIf skipinit = True Then
                                                SendBadItemInit = True
                                            Else
                                                SendBadItem = True
                                            End If
                                            ' As above, skipinit only records the bad entry as a
                                            ' baseline and does not place it in the output.
                                            If SendBadItem = True Or SendBadItemInit = True Then
                                                Dim TagDataBad As New ClassTagValueQualAndDataType(RequestTags(i), Nothing, False, "", FENREVELTime.dt1970)
                                                If SendBadItem = True Then
                                                    If output.ContainsKey(RequestTags(i)) Then
                                                        output(RequestTags(i)) = TagDataBad
                                                    Else
                                                        output.Add(RequestTags(i), TagDataBad)
                                                    End If
                                                End If
                                                If newValuesOnly Then
                                                    If Proj.TagList.ContainsKey(RequestTags(i)) Then
                                                        Proj.TagList(RequestTags(i)) = TagDataBad
                                                    Else
                                                        Proj.TagList.Add(RequestTags(i), TagDataBad)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End SyncLock
                End SyncLock
            End SyncLock
        Catch ex As Exception
            ' The error is only logged; the caller still gets whatever output was built before the
            ' exception.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("GetWebClientTagValues: Exception at step: " & currentStep.ToString & " Exception: " & ex.Message)
            End If
        End Try
        '*****************************************************************
        If tagListToGet.Count > 0 Then
            Dim TagValues As Object()
            ' The direct read runs after all locks are released. Its result is used at index 1
            ' (values), 2 (qualities) and 3 (timestamps), each aligned with tagListToGet.
            TagValues = FENREVELTags.SyncReadTags(localUserName, localEncrPassword, tagListToGet.ToArray, True, False)
            If TagValues Is Nothing Then
            Else
                ' A null result from the read leaves every queued tag out of the output.
                Dim TagValuesQ() As Object = TagValues(1)
                Dim TagValuesQual() As Integer = TagValues(2)
                Dim TagValuesTimest() As DateTime = TagValues(3)

                ' With no values array at all, every queued tag is treated as bad quality with the
                ' dt1970 timestamp.
                If TagValuesQ Is Nothing Then
                    ' tagListIndex(i2) maps the read position back to RequestTags; for example, if
                    ' only request indexes 0 and 3 were queued, i2 = 1 refers to RequestTags(3).
                    For i2 = 0 To tagListIndex.Count - 1

                        Dim SendItem As Boolean = False
                        'Simply copy the ClientTagData to the output
                        If newValuesOnly Then
                            If Proj.TagList.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                Dim tagDataToCompare As ClassTagValueQualAndDataType
                                tagDataToCompare = CType(Proj.TagList(RequestTags(tagListIndex(i2))), ClassTagValueQualAndDataType)
                                If tagDataToCompare.Quality = True Then
                                    SendItem = True
                                End If
                            Else
                                SendItem = True
                            End If
                        Else
                            SendItem = True
                        End If

                        If SendItem = True Then

                            'The next section create a dataset for this tag and send it back to the calling function
                            Dim TagDataVal As New ClassTagValueQualAndDataType(RequestTags(tagListIndex(i2)), Nothing, False, "", FENREVELTime.dt1970)
                            If output.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                output(RequestTags(tagListIndex(i2))) = TagDataVal
                            Else
                                output.Add(RequestTags(tagListIndex(i2)), TagDataVal)
                            End If
                            If newValuesOnly Then
                                If Proj.TagList.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                    Proj.TagList(RequestTags(tagListIndex(i2))) = TagDataVal
                                Else
                                    Proj.TagList.Add(RequestTags(tagListIndex(i2)), TagDataVal)
                                End If
                            End If

                        End If
                    Next
                Else

                    ' Each read value is handled on its own: a null value gives bad quality, and
                    ' any other value gives good quality.
                    For i2 = 0 To tagListIndex.Count - 1
                        Dim ReplyNewQualType As String = ""
                        ' Unlike the no-values case, this bad entry carries the timestamp returned
                        ' by the read, and it is sent unless the tag was last sent with bad
                        ' quality.
                        If TagValuesQ(i2) Is Nothing Then
                            Dim SendItem As Boolean = False
                            'Simply copy the ClientTagData to the output
                            If newValuesOnly Then
                                If Proj.TagList.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                    Dim tagDataToCompare As ClassTagValueQualAndDataType
                                    tagDataToCompare = CType(Proj.TagList(RequestTags(tagListIndex(i2))), ClassTagValueQualAndDataType)
                                    If tagDataToCompare.Quality = True Then
                                        SendItem = True
                                    End If
                                Else
                                    SendItem = True
                                End If
                            Else
                                SendItem = True
                            End If

                            If SendItem = True Then
                                'The next section create a dataset for this tag and send it back to the calling function
                                Dim TagDataVal As New ClassTagValueQualAndDataType(RequestTags(tagListIndex(i2)), Nothing, False, "", TagValuesTimest(i2))
                                If output.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                    output(RequestTags(tagListIndex(i2))) = TagDataVal
                                Else
                                    output.Add(RequestTags(tagListIndex(i2)), TagDataVal)
                                End If
                                If newValuesOnly Then
                                    If Proj.TagList.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                        Proj.TagList(RequestTags(tagListIndex(i2))) = TagDataVal
                                    Else
                                        Proj.TagList.Add(RequestTags(tagListIndex(i2)), TagDataVal)
                                    End If
                                End If
                            End If

                        Else
                            ' A non-null read value is taken as good quality; the integer quality
                            ' array is not consulted.
                            Dim ReplyNewQual As Boolean
                            ReplyNewQual = True
                            ' The same type mapping as for cached data; the value here is
                            ' non-null, so GetType cannot fail at this point.
                            Dim typeName As String = TagValuesQ(i2).GetType().Name
                            Select Case typeName

                                Case "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64", "Byte", "SByte"
                                    ReplyNewQualType = "int"

                                Case "Single", "Double", "Decimal"
                                    ReplyNewQualType = "float"
                                Case Else
                                    Dim typeName2 As String = ""
                                    Try
                                        typeName2 = TagValuesQ(i2).GetType().Name
                                    Catch
                                        typeName2 = ""
                                    End Try
                                    If typeName2 <> "" Then
                                        ReplyNewQualType = typeName2.ToLower
                                    Else
                                        ReplyNewQualType = ""
                                    End If
                            End Select


                            ' Same change test as for cached data: a tag never sent is always sent
                            ' here, because skipinit never queues direct reads.
                            Dim SendItem As Boolean = False
                            'Simply copy the ClientTagData to the output
                            If newValuesOnly Then
                                If Proj.TagList.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                    Dim tagDataToCompare As ClassTagValueQualAndDataType
                                    tagDataToCompare = CType(Proj.TagList(RequestTags(tagListIndex(i2))), ClassTagValueQualAndDataType)
                                    If tagDataToCompare.Quality <> ReplyNewQual Then
                                        SendItem = True
                                    Else
                                        If tagDataToCompare.Quality = True Then
                                            Try
                                                ' Values are compared as strings, and a conversion
                                                ' failure counts as a change.
                                                If CType(tagDataToCompare.Value, String) <> CType(TagValuesQ(i2), String) Then
                                                    SendItem = True
                                                End If
                                            Catch ex As Exception
                                                SendItem = True
                                            End Try
                                        Else
                                            'Do nothing
                                        End If
                                    End If
                                Else
                                    SendItem = True
                                End If
                            Else
                                SendItem = True
                            End If

                            ' The read value is returned as it is, with the timestamp from the
                            ' read, and recorded as this client's last sent entry.
                            If SendItem = True Then
                                Dim TagDataVal As New ClassTagValueQualAndDataType(RequestTags(tagListIndex(i2)), TagValuesQ(i2), ReplyNewQual, ReplyNewQualType, TagValuesTimest(i2))
                                If output.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                    output(RequestTags(tagListIndex(i2))) = TagDataVal
                                Else
                                    output.Add(RequestTags(tagListIndex(i2)), TagDataVal)
                                End If
                                If newValuesOnly Then
                                    If Proj.TagList.ContainsKey(RequestTags(tagListIndex(i2))) Then
                                        Proj.TagList(RequestTags(tagListIndex(i2))) = TagDataVal
                                    Else
                                        Proj.TagList.Add(RequestTags(tagListIndex(i2)), TagDataVal)
                                    End If
                                End If
                            End If

                        End If
                    Next
                End If
            End If


        End If
        '*****************************************************************
        If TagValuesWithQual.Count > 0 Then
            ' The keys are copied into an array of exactly Count elements before the
            ' WebClientTagsHashtable lock is taken.
            Dim ListOftagsToSetInit(TagValuesWithQual.Count - 1) As String
            TagValuesWithQual.Keys.CopyTo(ListOftagsToSetInit, 0)
            ' The ClassClientTags is created here if no uncached tag reached the creation code
            ' inside the loop; it is built and given its handlers in the same way.
            SyncLock WebClientTagsHashtable
                Dim WebClientTags As ClassClientTags
                If WebClientTagsHashtable.ContainsKey(pUserKey) Then
                    WebClientTags = WebClientTagsHashtable(pUserKey)
                Else
                    WebClientTags = New ClassClientTags("WebClientTags")
                    WebClientTags.UserName = localUserName
                    WebClientTags.EncrPassword = localEncrPassword
                    AddHandler WebClientTags.ValuesChanged, AddressOf WebClientTags_ValuesChanged
                    AddHandler WebClientTags.SetAsBadQuality, AddressOf WebClientTags_SetAsBadQuality

                    WebClientTags.RuntimeActive = FENREVELRuntime.m_InRuntime
                    WebClientTagsHashtable.Add(pUserKey, WebClientTags)

                End If
                ' All newly seen tags are handed over in one call, with False as the second
                ' argument.
                WebClientTags.RefreshAllClientTagData(ListOftagsToSetInit, False)
            End SyncLock
        End If

        ' Every tag that had nothing new to report is absent, so in change mode an empty
        ' dictionary means nothing changed.
        GetWebClientTagValues = output
    End Function


End Class
