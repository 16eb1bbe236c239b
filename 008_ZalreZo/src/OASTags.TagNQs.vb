' Answers tag and group quality queries and keeps a change buffer for each client that polls
' later. Callers never touch the observer dictionaries. RequestTagNVQTs queues a named request
' under a GUID and waits until ProcessTagNVQTs, a timer callback, files the answer under that
' GUID. Each pass first copies pending qualities into every registered client's dictionary, then
' drops idle clients, then answers the queued requests and registers clients as it goes.
Imports System.Threading
Imports BrilaRel

Partial Friend Class OASTags

    ''' <summary>Tag names and qualities of a group, for a user (the group filters by the user's rights).</summary>
    Friend Shared Function SecureGetTagNQs(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, OverrideSecurityCheck As Boolean, ClientID As String) As Get_TagNQsResult
        Return localGetTagNQs(SecUserName, SecPasswordEncrypted, ReferenceGroup, localGetAllTagNames, OverrideSecurityCheck, ClientID)
    End Function

    ''' <summary>
    ''' The group's tag names with their current quality. A ClientID is then registered as an
    ''' observer and gets later quality changes from Tags_NewGetTagNQsAndGroupNQs.
    ''' </summary>
    Private Shared Function Tags_GetTagNQs(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, onlyGetCustomTags As Boolean, OverrideSecurityCheck As Boolean, ClientID As String) As Get_TagNQsResult
        ' An empty ReferenceGroup means the base group, and a name that GetGroupFromBase cannot
        ' resolve is reported as a missing group.
        Dim ReferenceNode As ClassGroup = If(ReferenceGroup = "", BaseGroup, OASTagGroups.GetGroupFromBase(ReferenceGroup))
        If ReferenceNode Is Nothing Then
            Return New Get_TagNQsResult With {.Success = False, .ErrorString = "Could not return Tag Names, Group does not exist"}
        End If
        Dim SortedTagNames() As String = ReferenceNode.GetSortedTagNames(SecUserName, SecPasswordEncrypted, localGetAllTagNames, OverrideSecurityCheck)
        ' Only Nothing counts as a failure here. An empty array goes on and yields an empty
        ' result.
        If SortedTagNames Is Nothing Then
            Return New Get_TagNQsResult With {.Success = False, .ErrorString = "Could not return Tag Names"}
        End If
        Dim FullTagNames(SortedTagNames.Length - 1) As String
        For i As Integer = 0 To SortedTagNames.Length - 1
            ' Names get the group prefix unless all tag names were asked for or the base group is
            ' used. For example, group "Area1" and "Pump" give "Area1.Pump", the key
            ' ProcessTagNVQTs looks up in m_Tags.
            FullTagNames(i) = If(localGetAllTagNames OrElse ReferenceGroup = "", SortedTagNames(i), ReferenceGroup & "." & SortedTagNames(i))
        Next
        ' Sending ClientID with the names lets the worker read the current qualities and register
        ' the client in one step. A blank ClientID only reads.
        Dim TagNQs = CType(RequestTagNVQTs("GetTagNQs", New Object() {ClientID, FullTagNames}), TagNQ())
        Return New Get_TagNQsResult With {.Success = True, .TagNQs = TagNQs}
    End Function

    ''' <summary>{TagNQ(), GroupNQ()}: the quality changes since this client last asked.</summary>
    Friend Shared Function Tags_NewGetTagNQsAndGroupNQs(ClientID As String) As Object()
        Return CType(RequestTagNVQTs("GetNewTagNQsAndGroupNQs", New Object() {ClientID}), Object())
    End Function

    ''' <summary>Queues a request for ProcessTagNVQTs, the one thread that owns the observer lists, and waits for its answer.</summary>
    Private Shared Function RequestTagNVQTs(RequestName As String, Parameters() As Object) As Object
        ' The GUID pairs this caller with its own answer, so many threads can wait on the shared
        ' response dictionary at once.
        Dim RequestID As String = Guid.NewGuid().ToString()
        m_TagNVQTsQueue.Enqueue(New ClassNameAndObject(RequestName, Parameters, RequestID))
        ' This polls every 10 ms with no timeout, so it returns only after some ProcessTagNVQTs
        ' pass has answered this request.
        Do
            Thread.Sleep(10)
        Loop Until m_TagNVQTsResponses.ContainsKey(RequestID)
        SyncLock m_TagNVQTsResponses
            Dim Response = CType(m_TagNVQTsResponses(RequestID), ClassNameAndObject)
            m_TagNVQTsResponses.Remove(RequestID)
            Return Response.Value
        End SyncLock
    End Function

    ''' <summary>
    ''' Timer callback: hands new tag and group qualities to every observing client, forgets
    ''' clients that have not asked for five minutes, and answers the queued requests.
    ''' </summary>
    Private Shared Sub ProcessTagNVQTs(state As Object)
        ' A tick that starts while an earlier one is still running returns at once instead of
        ' working alongside it.
        If m_InProcessTagNVQTs Then Exit Sub
        m_InProcessTagNVQTs = True
        Try
            Dim CurrentTime As DateTime = DateTime.UtcNow
            SyncLock m_NewNVQTs
                ' Each new quality is written by key into every client's own dictionary. A key
                ' that changed twice before the client polls holds only the last value, and
                ' clearing afterwards hands each change out once.
                For Each Client As Dictionary(Of String, Object) In m_NVQTNewValuesClientList.Values
                    For Each NewNQ In m_NewNVQTs
                        Client(NewNQ.Key) = NewNQ.Value
                    Next
                Next
                m_NewNVQTs.Clear()
            End SyncLock
            SyncLock m_NewGroupNQs
                For Each Client As Dictionary(Of String, Object) In m_NQNewGroupClientList.Values
                    For Each NewNQ In m_NewGroupNQs
                        Client(NewNQ.Key) = NewNQ.Value
                    Next
                Next
                m_NewGroupNQs.Clear()
            End SyncLock

            ' The idle sweep runs at most once a minute. Keys.ToList copies the keys so entries
            ' can be removed inside the loop. A client unseen for over 5 minutes leaves both
            ' change lists and must ask again to be registered.
            If CurrentTime.Subtract(m_NVQTLastCheckTime).TotalSeconds >= 60 Then
                m_NVQTLastCheckTime = CurrentTime
                For Each ClientID In m_NVQTLastTimeClientAccessed.Keys.ToList()
                    If CurrentTime.Subtract(CDate(m_NVQTLastTimeClientAccessed(ClientID))).TotalMinutes > 5 Then
                        m_NVQTLastTimeClientAccessed.Remove(ClientID)
                        m_NVQTNewValuesClientList.Remove(ClientID)
                        m_NQNewGroupClientList.Remove(ClientID)
                    End If
                Next
            End If

            ' Changes are fanned out before requests are answered, so a GetNewTagNQsAndGroupNQs
            ' request in this pass also gets the changes gathered in this pass.
            Dim Item As Object = Nothing
            While m_TagNVQTsQueue.TryDequeue(Item)
                Dim Request = CType(Item, ClassNameAndObject)
                Dim Parameters = CType(Request.Value, Object())
                Dim ClientID As String = CStr(Parameters(0))
                Dim Response As Object = Nothing
                Try
                    Select Case Request.Name
                        Case "GetTagNQs"
                            Dim FullTagNames = CType(Parameters(1), String())
                            Dim TagNQs(FullTagNames.Length - 1) As TagNQ
                            For i As Integer = 0 To FullTagNames.Length - 1
                                Dim Tag As ClassTag = Nothing
                                SyncLock m_Tags
                                    If m_Tags.ContainsKey(FullTagNames(i)) Then Tag = CType(m_Tags(FullTagNames(i)), ClassTag)
                                End SyncLock
                                ' ShortName is the text after the last dot, so "Area1.Pump.Speed"
                                ' gives "Speed". A name with no dot stays whole because
                                ' LastIndexOf returns -1. Quality is False when the tag or its
                                ' Value is missing.
                                TagNQs(i) = New TagNQ With {.FullName = FullTagNames(i),
                                                            .ShortName = FullTagNames(i).Substring(FullTagNames(i).LastIndexOf("."c) + 1),
                                                            .Quality = Tag IsNot Nothing AndAlso Tag.Value IsNot Nothing AndAlso Tag.Value.Quality}
                            Next
                            If ClientID <> "" Then
                                ' A new client starts with an empty dictionary, so it receives
                                ' only changes fanned out after this request. An existing client
                                ' keeps what is already buffered.
                                If Not m_NVQTNewValuesClientList.ContainsKey(ClientID) Then m_NVQTNewValuesClientList.Add(ClientID, New Dictionary(Of String, Object))
                                m_NVQTLastTimeClientAccessed(ClientID) = CurrentTime
                            End If
                            Response = TagNQs
                        Case "GetGroupNQs"
                            Dim FullGroupNames = CType(Parameters(1), String())
                            ' Parameters(1) and (2) are parallel arrays of full and short group
                            ' names. Parameters(3) adds the root group first with an empty short
                            ' name.
                            Dim SortedGroupNames = CType(Parameters(2), String())
                            Dim GroupNQs As New List(Of GroupNQ)
                            Dim AddGroup = Sub(FullName As String, ShortName As String)
                                               Dim GroupQ As ClassGroupQ = Nothing
                                               SyncLock m_GroupQList
                                                   If m_GroupQList.ContainsKey(FullName) Then GroupQ = CType(m_GroupQList(FullName), ClassGroupQ)
                                               End SyncLock
                                               GroupNQs.Add(New GroupNQ With {.FullName = FullName, .ShortName = ShortName,
                                                                              .Quality = GroupQ Is Nothing OrElse GroupQ.Quality,
                                                                              .NumberOfBadTags = If(GroupQ Is Nothing, 0, GroupQ.NumberOfBadTags())})
                                           End Sub
                            If CBool(Parameters(3)) Then AddGroup(m_RootNameGroup, "")
                            For i As Integer = 0 To FullGroupNames.Length - 1
                                AddGroup(FullGroupNames(i), SortedGroupNames(i))
                            Next
                            If ClientID <> "" Then
                                If Not m_NQNewGroupClientList.ContainsKey(ClientID) Then m_NQNewGroupClientList.Add(ClientID, New Dictionary(Of String, Object))
                                ' Both request kinds refresh the same access time, so polling
                                ' either list keeps the client alive for both.
                                m_NVQTLastTimeClientAccessed(ClientID) = CurrentTime
                            End If
                            Response = GroupNQs.ToArray()
                        Case "GetNewTagNQsAndGroupNQs"
                            Response = Tags_GetNewTagNQsProcess(ClientID, CurrentTime)
                    End Select
                Catch ex As Exception
                    ' A failed request still gets an entry below with Value Nothing, so its
                    ' waiting caller wakes instead of polling forever.
                    If m_LogErrors Then LogError("Tags: ProcessTagNVQTs: " & Request.Name & ": Exception: " & ex.Message)
                End Try
                SyncLock m_TagNVQTsResponses
                    m_TagNVQTsResponses(Request.Id) = New ClassNameAndObject(Request.Name, Response, Request.Id)
                End SyncLock
            End While
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: ProcessTagNVQTs: Main Exception: " & ex.Message)
        Finally
            ' The flag is cleared in Finally so the next tick can run even after an exception.
            m_InProcessTagNVQTs = False
        End Try
    End Sub

End Class
