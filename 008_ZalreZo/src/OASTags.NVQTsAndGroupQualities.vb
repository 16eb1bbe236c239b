' Hands each client the tag and group name/quality changes pending for it, records tag quality
' changes and rolls them up into group quality, and answers group name and quality queries.
' UpdateNVQT stores a tag's latest quality in m_NewNVQTs and pushes that quality into every group
' the tag belongs to, plus the root group, in m_GroupQList. Tags_GetNewTagNQsProcess empties the
' per-client pending dictionaries and stamps the client's access time. Group queries pick a
' reference group, build full names and call Groups_GetGroupNQs, which puts a request on
' m_TagNVQTsQueue and blocks until a response with the same GUID appears in m_TagNVQTsResponses.
' The remaining functions pass their arguments through or copy the CSV import mappings.
Imports System.Threading
Imports BrateRa
Imports BrilaRel

Partial Friend Class OASTags

#Region "Variables"



#End Region 'Variables

#Region "Routines"

#Region "Main Routines"

#Region "Get New NVQTs"

    ''' <summary>
    ''' Returns a two-element array: pending tag NQs first, pending group NQs second. Each array is
    ''' empty when the client has no dictionary or nothing is pending.
    ''' </summary>
    Private Shared Function Tags_GetNewTagNQsProcess(ClientID As String, currentTime As Date) As Object()
        Dim NewTagNqs(-1) As TagNQ
        Dim NewGroupNqs(-1) As GroupNQ

        Try
            ' add new values and remember their last update time
            If m_NVQTNewValuesClientList.ContainsKey(ClientID) Then
                Dim NewValuesDict As Dictionary(Of String, Object) = CType(m_NVQTNewValuesClientList(ClientID), Dictionary(Of String, Object))
                ' ReDim to Count - 1 gives bounds (-1) when the dictionary is empty, which is an
                ' empty array. For that reason CopyTo only runs when Count > 0.
                ReDim NewTagNqs(NewValuesDict.Count - 1)
                If NewValuesDict.Count > 0 Then
                    NewValuesDict.Values.CopyTo(NewTagNqs, 0)
                    ' Clearing right after the copy hands each pending value to this client once.
                    ' The next call returns only entries added after this one.
                    NewValuesDict.Clear()
                End If
            End If

            If m_NQNewGroupClientList.ContainsKey(ClientID) Then
                Dim NewGroupNqsDict As Dictionary(Of String, Object) = CType(m_NQNewGroupClientList(ClientID), Dictionary(Of String, Object))
                ReDim NewGroupNqs(NewGroupNqsDict.Count - 1)
                If NewGroupNqsDict.Count > 0 Then
                    NewGroupNqsDict.Values.CopyTo(NewGroupNqs, 0)
                    NewGroupNqsDict.Clear()
                End If
            End If

            ' The access time is written on every call, even when nothing was pending. The
            ' client's entry is created on its first call.
            If m_NVQTLastTimeClientAccessed.ContainsKey(ClientID) Then
                m_NVQTLastTimeClientAccessed(ClientID) = currentTime
            Else
                m_NVQTLastTimeClientAccessed.Add(ClientID, currentTime)
            End If
        Catch ex As Exception
            ' Errors are logged, not rethrown. The caller still gets the two arrays as they were
            ' at the moment of failure.
            OASLogs.LogError("Tags_GetNewTagNQsProcess Main Exception: " & ex.Message)
        End Try

        Return {NewTagNqs, NewGroupNqs}

    End Function

    ''' <summary>
    ''' Records a tag's new quality for pickup and updates the quality of each listed group and the
    ''' root group.
    ''' </summary>
    Friend Shared Sub UpdateNVQT(FullTagName As String, ShortTagName As String, Quality As Boolean, GroupNames() As String)

        Dim NVQTItem As New TagNQ
        NVQTItem.FullName = FullTagName
        NVQTItem.ShortName = ShortTagName
        NVQTItem.Quality = Quality

        ' Entries are keyed by full tag name. If a tag is updated twice before pickup, only the
        ' second quality is kept.
        SyncLock m_NewNVQTs
            If m_NewNVQTs.ContainsKey(FullTagName) Then
                m_NewNVQTs(FullTagName) = NVQTItem   'update this tag, has not been picked up.
            Else
                m_NewNVQTs.Add(FullTagName, NVQTItem)
            End If
        End SyncLock

        'Update Quality For each Group the tag belongs to
        SyncLock m_GroupQList
            Dim GroupQ As ClassGroupQ
            ' Each named group gets a ClassGroupQ on first use. A name that appears twice in
            ' GroupNames calls UpdateQuality twice on the same object.
            For x = 0 To GroupNames.Length - 1
                If m_GroupQList.ContainsKey(GroupNames(x)) Then
                    GroupQ = CType(m_GroupQList(GroupNames(x)), ClassGroupQ)
                Else
                    'Create new Group Description Item
                    GroupQ = New ClassGroupQ
                    m_GroupQList.Add(GroupNames(x), GroupQ)
                End If
                GroupQ.UpdateQuality(Quality, FullTagName, GroupNames(x))
            Next

            ' The root group is updated for every tag, whatever GroupNames holds. If GroupNames
            ' already contains the root name, the root group is updated twice.
            Dim GroupName As String = m_RootNameGroup
            'update root group
            If m_GroupQList.ContainsKey(GroupName) Then
                GroupQ = CType(m_GroupQList(GroupName), ClassGroupQ)
            Else
                GroupQ = New ClassGroupQ
                m_GroupQList.Add(GroupName, GroupQ)
            End If
            GroupQ.UpdateQuality(Quality, FullTagName, GroupName)

        End SyncLock

    End Sub

#End Region 'Get New NVQTs

#Region "Get NQs"

    ''' <summary>
    ''' Checks only that the reference group exists (an empty name means BaseGroup) and then hands
    ''' off to Tags_GetTagNQs. The node it finds is used for nothing else.
    ''' </summary>
    Private Shared Function localGetTagNQs(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, OverrideSecurityCheck As Boolean, ClientID As String) As Get_TagNQsResult
        Dim ReturnMessage = New String(1) {"", "OK"}

        Try

            Dim SortedTagNames(-1) As String
            Dim ReferenceNode As ClassGroup

            If ReferenceGroup = "" Then
                ReferenceNode = BaseGroup
            Else
                ReferenceNode = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If ReferenceNode Is Nothing Then
                Return New Get_TagNQsResult With {.Success = False, .ErrorString = "Could not return Tag Names, Group does not exist"}
            End If

            ' Custom-tags-only mode is simply the inverse of the get-all flag.
            Dim onlyGetCustomTags As Boolean = Not localGetAllTagNames

            Return Tags_GetTagNQs(SecUserName, SecPasswordEncrypted, ReferenceGroup, localGetAllTagNames, onlyGetCustomTags, OverrideSecurityCheck, ClientID)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTagNQs: Main Exception: " & ex.Message)
            Return New Get_TagNQsResult With {.Success = False, .ErrorString = "Error Obtaining Tag Names Exception:" & ControlChars.NewLine & ControlChars.NewLine & ex.Message}
        End Try

    End Function

    ''' <summary>
    ''' Lists the group names under a reference group, turns them into full names and fetches their
    ''' qualities through the request queue.
    ''' </summary>
    Private Shared Function localGetGroupNamesAndQualities(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean, ClientID As String, ReturnRootNode As Boolean, GetAllGroupNames As Boolean) As Get_GroupNQsResult

        Dim ReturnMessage = New String(1) {"", "OK"}

        Try
            Dim SortedGroupNames(-1) As String
            Dim ReferenceNode As ClassGroup

            ' Asking for all group names always starts from the base group, whatever reference
            ' group was passed.
            If GetAllGroupNames Then
                ReferenceGroup = ""
            End If


            If ReferenceGroup = "" Then
                ReferenceNode = BaseGroup
            Else
                'No root node returned for downstream groups
                ReturnRootNode = False

                ReferenceNode = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If ReferenceNode Is Nothing Then
                Return New Get_GroupNQsResult With {.Success = False, .ErrorString = "Cannot retrieve Group Names, Group does not exist"}
            Else
                SortedGroupNames = ReferenceNode.GetSortedGroupNames(SecUserName, SecPasswordEncrypted, OverrideSecurityCheck, GetAllGroupNames)

                ' A Nothing result from GetSortedGroupNames becomes a failure result. An empty
                ' array instead goes ahead and gives an empty GroupNQs.
                If SortedGroupNames Is Nothing Then
                    Return New Get_GroupNQsResult With {.Success = False, .ErrorString = "Cannot retrieve Group Names"}
                End If

                'Adjust names to include Full Group Name
                Dim Results As New Get_GroupNQsResult With {.Success = True}
                Dim GroupNames(SortedGroupNames.Length - 1) As String

                ' Names are relative to the reference node. With ReferenceGroup "Plant" and sorted
                ' name "Area1", the full name becomes "Plant.Area1". At the base group the names
                ' stay as they are.
                For z = 0 To SortedGroupNames.Length - 1
                    If ReferenceGroup = "" Then
                        GroupNames(z) = SortedGroupNames(z)
                    Else
                        GroupNames(z) = ReferenceGroup & "." & SortedGroupNames(z)
                    End If
                Next

                ' Both the full and the relative names are sent, in the same order, so the entry
                ' at each index refers to the same group.
                Results.GroupNQs = Groups_GetGroupNQs(ClientID, GroupNames, SortedGroupNames, ReturnRootNode)
                Return Results

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetGroupNamesAndQualities: Main Exception: " & ex.Message)
            Return New Get_GroupNQsResult With {.Success = False, .ErrorString = "Cannot retrieve Group Names, Main Exception: " & ex.Message}
        End Try


    End Function

    ''' <summary>
    ''' Friend-level entry point that passes straight through to the private group name and quality
    ''' query.
    ''' </summary>
    Friend Shared Function GetGroupNamesAndQualitiesInternal(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean, ClientID As String, ReturnRootNode As Boolean, GetAllGroupNames As Boolean) As Get_GroupNQsResult
        Return localGetGroupNamesAndQualities(SecUserName, SecPasswordEncrypted, ReferenceGroup, OverrideSecurityCheck, ClientID, ReturnRootNode, GetAllGroupNames)

    End Function

#End Region 'Get NQs

#Region "Group Management Routines"

    ''' <summary>
    ''' Friend-level wrappers that expose the private remove and rename routines unchanged.
    ''' </summary>
    Friend Shared Function RemoveGroupProcessInternal(GroupName As String, ReferenceGroup As String) As String()
        Return localRemoveGroupProcess(GroupName, ReferenceGroup)
    End Function

    Friend Shared Function RenameGroupProcessInternal(SecUserName As String, SecPasswordEncrypted As String, OldGroupName As String, NewGroupName As String, ReferenceGroup As String) As String()
        Return localRenameGroupProcess(SecUserName, SecPasswordEncrypted, OldGroupName, NewGroupName, ReferenceGroup)
    End Function

#End Region 'Group Management Routines

#Region "GroupQualities"

    ''' <summary>
    ''' Sends a "GetGroupNQs" request on the shared queue and waits for the matching response, so
    ''' the result depends on whatever processes m_TagNVQTsQueue.
    ''' </summary>
    Friend Shared Function Groups_GetGroupNQs(ClientID As String, FullGroupNames() As String, SortedGroupNames() As String, ReturnRootNode As Boolean) As GroupNQ()

        Dim GroupNQResults() As GroupNQ
        ' The request packs its arguments in a fixed order: client ID, full names, relative names,
        ' root flag.
        Dim tempObjects(3) As Object

        tempObjects(0) = ClientID

        tempObjects(1) = FullGroupNames
        tempObjects(2) = SortedGroupNames
        tempObjects(3) = ReturnRootNode

        Dim RequestID As String
        ' A fresh GUID gives each request its own key in the response dictionary, so callers
        ' running at the same time each pick up only their own reply.
        Dim newGuid As Guid = Guid.NewGuid()
        RequestID = newGuid.ToString()

        SyncLock m_TagNVQTsQueue
            m_TagNVQTsQueue.Enqueue(New ClassNameAndObject("GetGroupNQs", tempObjects, RequestID))
        End SyncLock

        ' Checks every 50 ms with no timeout. The calling thread stays blocked until the response
        ' is posted.
        Do
            Thread.Sleep(50)
        Loop Until m_TagNVQTsResponses.ContainsKey(RequestID)

        Dim currentResponse As ClassNameAndObject

        ' The response is removed as it is read, so each request ID is consumed once and the
        ' dictionary does not grow.
        SyncLock (m_TagNVQTsResponses)
            currentResponse = CType(m_TagNVQTsResponses(RequestID), ClassNameAndObject)
            m_TagNVQTsResponses.Remove(RequestID)
        End SyncLock

        ' The response Value must be a GroupNQ array, or this cast throws.
        GroupNQResults = CType(currentResponse.Value, GroupNQ())

        Return GroupNQResults

    End Function

#End Region 'GroupQualities

#Region "CSV Import Export"

    ''' <summary>
    ''' Fills the mappings on first use, then copies them under the lock into a new typed
    ''' dictionary. Callers get their own dictionary, and each value is cast to
    ''' ClassCSVParameterAndPropertyName.
    ''' </summary>
    Friend Shared Function CSVImportTagPropertyNamesForTests() As Dictionary(Of String, ClassCSVParameterAndPropertyName)

        If m_CSVImportTagPropertyNames.Count = 0 Then
            SetupCSVParameterLists()
        End If

        Dim CSVOptions As New Dictionary(Of String, ClassCSVParameterAndPropertyName)
        SyncLock m_CSVImportTagPropertyNames

            For Each CSVOptionEntry As KeyValuePair(Of String, Object) In m_CSVImportTagPropertyNames
                CSVOptions.Add(CSVOptionEntry.Key, CType(CSVOptionEntry.Value, ClassCSVParameterAndPropertyName))
            Next
        End SyncLock

        Return CSVOptions

    End Function

#End Region 'CSV Import Export

#End Region 'Main Routines
#End Region 'Routines

End Class
