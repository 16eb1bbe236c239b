' Lists tag names (optionally with their data types) under a group, maps tag IDs back to tag
' names, reduces addressed tag names to a base name, and adds tags to groups. Secure* entry points
' first check user rights through OASUsers.ValidUserID and then pass the request to local*
' wrappers, which call *Process functions that lock m_Tags, filter keys by group prefix and sort
' them. Adding a tag either runs on the calling thread or is queued on m_TagConfigQueue, with the
' caller polling m_TagConfigResponses for a reply matched by a GUID. Results are string arrays
' whose first element is "Success" or "Error".
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent


Partial Friend Class OASTags 'instance value for OAS tags that will behave somewhat like the OPCTags object

#Region "Get Tag Names"

    ''' <summary>
    ''' Requires both the GetTagGroupNames and GetTagNames rights, checked in that order; the first
    ''' failed check returns ["Error", reason plus any text ValidUserID produced], and an exception
    ''' returns a generic error pair.
    ''' </summary>
    Friend Shared Function SecureGetTagNamesByGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()

        ' Two slots serve every error reply: index 0 holds "Error" and index 1 holds the message.
        Dim TempArray(1) As String

        Try

            'Make sure User has Authorization to browse for Tags
            Dim Message As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", Message, False) = False Then
                TempArray(0) = "Error" : TempArray(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbCrLf & vbCrLf & Message
                Return TempArray
            End If
            ' Message is reset before the second check so its reply carries only text produced by
            ' that check.
            Message = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", Message, False) = False Then
                TempArray(0) = "Error" : TempArray(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & Message
                Return TempArray
            End If

            Return localGetTagNamesByGroup(SecUserName, SecPasswordEncrypted, ReferenceGroup, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: SecureGetTagNamesByGroup: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error Obtaining Tag Group Names"
            Return TempArray
        End Try

    End Function


    ''' <summary>
    ''' Performs the same two rights checks as SecureGetTagNamesByGroup, but on success returns tag
    ''' names interleaved with their data types.
    ''' </summary>
    Friend Shared Function SecureGetTagNamesAndDataTypesByGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()

        Dim TempArray(1) As String

        Try

            'Make sure User has Authorization to browse for Tags
            Dim Message As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", Message, False) = False Then
                TempArray(0) = "Error" : TempArray(1) = "Invalid Security Access for Obtaining Tag Group Names" & vbCrLf & vbCrLf & Message
                Return TempArray
            End If
            Message = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", Message, False) = False Then
                TempArray(0) = "Error" : TempArray(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & Message
                Return TempArray
            End If

            Return localGetTagNamesAndDataTypesByGroup(SecUserName, SecPasswordEncrypted, ReferenceGroup, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: SecureGetTagNamesAndDataTypesByGroup: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error Obtaining Tag Group Names"
            Return TempArray
        End Try

    End Function

    ''' <summary>
    ''' An exception here yields a zero-length array rather than an ["Error", message] pair, so
    ''' callers have to handle both shapes.
    ''' </summary>
    Private Shared Function localGetTagNamesByGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()

        Dim TempArray(1) As String

        Try

            Return localGetTagNamesByGroupProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTagNamesByGroup: Main Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try

    End Function

    ''' <summary>
    ''' Builds ["Success", name1, name2, ...] for every tag whose key lies under ReferenceGroup, or
    ''' for all tags when ReferenceGroup is empty. When nothing matches, it returns an error pair
    ''' instead.
    ''' </summary>
    Private Shared Function localGetTagNamesByGroupProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String) As String()

        Dim TempArray(1) As String

        Try

            Dim TagArray As New List(Of String)
            TagArray.Add("Success")
            Dim TagCount As Integer = 0

            Dim ReferenceLevel As String = ""
            ' The trailing dot keeps sibling groups with a shared prefix apart: for ReferenceGroup
            ' "Line1", "Line1.Pump" matches but "Line10.Pump" does not.
            If ReferenceGroup <> "" Then ReferenceLevel = ReferenceGroup & "."

            ' The lock is held across the key scan and the lookups, so keys collected in the first
            ' loop are still present when read in the second.
            SyncLock m_Tags
                Dim TagKey As String
                Dim TheTag As ClassTag
                '--------------------------------------------------------------------------------------------------------
                '1/5/16 - added logic to obtain a list of tag keys in sorted order so they are obtained alphabetically
                '--------------------------------------------------------------------------------------------------------
                Dim SortedTagKeys As New List(Of String)
                For Each key As String In m_Tags.Keys
                    If ReferenceGroup = "" Then
                        SortedTagKeys.Add(key)
                    Else
                        If key.StartsWith(ReferenceLevel) Then
                            SortedTagKeys.Add(key)
                        End If
                    End If
                Next
                ' Sort uses the default string comparer, so names come back in alphabetical order
                ' regardless of dictionary order.
                SortedTagKeys.Sort()
                '--------------------------------------------------------------------------------------------------------
                For Each TagKey In SortedTagKeys
                    ' Entries that are missing or Nothing are skipped and not counted.
                    If m_Tags.ContainsKey(TagKey) Then TheTag = m_Tags(TagKey) Else TheTag = Nothing
                    If TheTag IsNot Nothing Then
                        ' The reported name is rebuilt from the tag's own ReferencePath and Name
                        ' rather than taken from the dictionary key; a tag with no ReferencePath
                        ' is reported by its bare Name.
                        If TheTag.ReferencePath = "" Then
                            TagArray.Add(TheTag.Name)
                        Else
                            TagArray.Add(TheTag.ReferencePath & "." & TheTag.Name)
                        End If
                        TagCount += 1
                    End If
                Next
            End SyncLock

            ' TagCount counts the names added after "Success"; zero means the list holds only
            ' "Success", and it is replaced by an error pair.
            If TagCount > 0 Then
                Return TagArray.ToArray
            Else
                TempArray(0) = "Error" : TempArray(1) = "There are no Tags to Export"
                Return TempArray
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTagNamesByGroup: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error obtaining Tag Names by Group"
            Return TempArray
        End Try

    End Function

    Private Shared Function localGetTagNamesAndDataTypesByGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()

        Dim TempArray(1) As String

        Try

            Return localGetTagNamesAndDataTypesByGroupProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTagNamesAndDataTypesByGroup: Main Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try

    End Function

    ''' <summary>
    ''' Produces ["Success", key1, type1, key2, type2, ...], where each type is the string form of
    ''' the tag Value's DataType. Unlike the names-only list, names here are the dictionary keys.
    ''' Tags whose Value cannot be read are left out.
    ''' </summary>
    Private Shared Function localGetTagNamesAndDataTypesByGroupProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ReferenceGroup As String) As String()

        Dim TempArray(1) As String

        Try

            Dim TagArray As New List(Of String)
            Dim DataTypeArray As New List(Of Object)
            TagArray.Add("Success")
            Dim TagCount As Integer = 0

            Dim TagKey As String
            Dim TheTag As ClassTag
            Dim ParmValue As ClassParameter
            Dim TagUnavailable As Boolean

            Dim DataTypeHashtable As New Dictionary(Of String, Object)

            Dim ReferenceLevel As String = ""
            If ReferenceGroup <> "" Then ReferenceLevel = ReferenceGroup & "."

            SyncLock m_Tags
                '--------------------------------------------------------------------------------------------------------
                '1/5/16 - added logic to obtain a list of tag keys in sorted order so they are obtained alphabetically
                '--------------------------------------------------------------------------------------------------------
                Dim SortedTagKeys As New List(Of String)
                For Each key As String In m_Tags.Keys
                    If ReferenceGroup = "" Then
                        SortedTagKeys.Add(key)
                    Else
                        If key.StartsWith(ReferenceLevel) Then
                            SortedTagKeys.Add(key)
                        End If
                    End If
                Next
                SortedTagKeys.Sort()
                '--------------------------------------------------------------------------------------------------------
                For Each TagKey In SortedTagKeys
                    If m_Tags.ContainsKey(TagKey) Then TheTag = m_Tags(TagKey) Else TheTag = Nothing
                    If TheTag IsNot Nothing Then
                        TagUnavailable = False
                        ' A tag whose Value getter throws is skipped instead of aborting the whole
                        ' listing.
                        Try
                            ParmValue = TheTag.Value
                        Catch ex As Exception
                            TagUnavailable = True
                            ParmValue = Nothing
                        End Try
                        If TagUnavailable = False Then
                            ' DataTypeHashtable keeps one type per key; because the keys come from
                            ' a dictionary, each name is added once.
                            If DataTypeHashtable.ContainsKey(TagKey) = False Then
                                DataTypeArray.Add(TagKey)
                                DataTypeHashtable.Add(TagKey, ParmValue.DataType.ToString)
                                TagCount += 1
                            End If
                        End If
                    End If
                Next
            End SyncLock

            If TagCount > 0 Then
                ' DataTypeArray holds the names as strings, so this sort orders them
                ' alphabetically again before the pairs are written out.
                DataTypeArray.Sort()
                ' Example: keys "G.A" and "G.B" give ["Success", "G.A", type of A, "G.B", type of
                ' B], with the output length equal to 1 + 2 × TagCount.
                For Each TagName As String In DataTypeArray
                    TagArray.Add(TagName)
                    TagArray.Add(CStr(DataTypeHashtable(TagName)))
                Next
                Return TagArray.ToArray
            Else
                ' With no readable tags under the group, only this error pair is returned.
                TempArray(0) = "Error" : TempArray(1) = "There are no Tags in the Group."
                Return TempArray
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetTagNamesAndDataTypesByGroupProcess: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error obtaining Tag Names and Data Types by Group"
            Return TempArray
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Requires the GetTagParameter right. Returns {"Success", array of string arrays}, with one
    ''' inner array per input ID in input order. Each inner array lists the sorted tag keys whose
    ''' current Value.TagID equals that ID. The rights check and the Nothing check run outside the
    ''' Try block.
    ''' </summary>
    Friend Shared Function GetTagNamesFromTagIDs(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal localTagIDs() As String) As Object()

        Dim TempMessage As String = ""
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", TempMessage, False) = False Then Return {"Error", "Invalid Security Access for obtaining Tag Parameters" & vbCrLf & vbCrLf & TempMessage}

        If localTagIDs Is Nothing Then Return {"Error", "TagIDs was blank"}

        Try

            Dim localTagNames As New List(Of Object)

            ' Both locks are taken, m_Tags first and then m_TagIDs, so that neither collection
            ' changes while IDs are resolved. Any code that takes both should use the same order
            ' to avoid deadlock.
            SyncLock m_Tags
                SyncLock m_TagIDs
                    For Each TagID As String In localTagIDs
                        Dim TempList As New List(Of String)
                        ' Blank IDs and IDs missing from m_TagIDs fall through to an empty inner
                        ' array.
                        If TagID <> "" Then
                            If m_TagIDs.ContainsKey(TagID) Then
                                Dim TempKeyValPairs As Dictionary(Of String, Object) = m_TagIDs(TagID)
                                For Each ComputedKey As String In TempKeyValPairs.Keys
                                    ' Each candidate key in m_TagIDs is confirmed against m_Tags
                                    ' and against the tag's current TagID, so entries that no
                                    ' longer match are dropped from the result.
                                    If m_Tags.ContainsKey(ComputedKey) Then 'normal case is that the computed key is a valid tag name
                                        'See if the tag corresponds to the requested tag
                                        If CType(m_Tags(ComputedKey), ClassTag).Value.TagID = TagID Then
                                            TempList.Add(ComputedKey)
                                        End If
                                    End If
                                Next
                                If TempList.Count > 0 Then TempList.Sort()

                            End If
                        End If
                        ' An inner array is added for every input ID, even an empty one, so result
                        ' index i always answers localTagIDs(i).
                        localTagNames.Add(TempList.ToArray)
                    Next

                End SyncLock
            End SyncLock

            ' The names travel as a nested Object array in the second slot, not as extra top-level
            ' elements.
            Return {"Success", localTagNames.ToArray}

        Catch ex As Exception
            ' Any exception discards partial results and returns an error pair carrying the
            ' exception message.
            Return {"Error", "Exception: " & ex.Message}
        End Try

    End Function

    ''' <summary>
    ''' Reduces an addressed tag name to the name it is based on, testing the forms in a fixed
    ''' order: DirectOPC, then JSON, then array index, then bit.
    ''' </summary>
    Friend Shared Function GetOriginalFromBitOrArrayName(ByVal TagName As String) As String
        '5-2-18
        'new logic below to support ".Bit#" as being a remapped bit in the array
        '6-24-20 added logic to support ability to read from or write to JSON data inside of String Tags
        Try
            ' Names with the "DirectOPC:" prefix are returned unchanged before any other form is
            ' tested.
            If TagName.StartsWith("DirectOPC:") Then
                Return TagName
            ElseIf TagName.Contains(".JSON-") Then
                ' The name is split at the last ".JSON-" and rejoined with a dot, so
                ' "T.Value.JSON-Level" splits into "T.Value" and "JSON-Level" and is rejoined as
                ' "T.Value.JSON-Level".
                Dim Remove11 As Integer = TagName.LastIndexOf(".JSON-")
                Dim JustTheTagFirstPart As String = TagName.Remove(Remove11)
                Dim JustJSON As String = TagName.Remove(0, Remove11 + 1)
                Return JustTheTagFirstPart & "." & JustJSON
            ElseIf TagName.EndsWith("]") Then 'ignore if this may be a Strings array which ends with "[]"
                ' The index suffix from the last "[" onward is removed: "Arr.Value[3]" becomes
                ' "Arr.Value", and a name ending in "]" with no "[" is returned unchanged.
                Dim FindStart As Integer = TagName.LastIndexOf("[")
                If FindStart > -1 Then
                    Return TagName.Substring(0, FindStart)
                Else
                    Return TagName
                End If
            Else 'check if tag name is bit array
                Dim LastThreeCharacters As String
                ' This matches only ".Bit" followed by exactly two characters: "Motor.Bit12"
                ' (length 11, Substring(5,4) = ".Bit") becomes "Motor.Value", while "Motor.Bit5"
                ' is not matched and is returned as is. The length test keeps Substring in range.
                If TagName.Length > 6 Then
                    LastThreeCharacters = TagName.Substring(TagName.Length - 6, 4)
                    If LastThreeCharacters = ".Bit" Then
                        Return TagName.Substring(0, TagName.Length - 6) & ".Value"
                    End If
                End If

                Return TagName
            End If

        Catch ex As Exception
            ' On any exception, including a Nothing TagName, the input is returned unchanged.
            Return TagName
        End Try

    End Function

    ''' <summary>
    ''' Stores a tag under its full path. Replacing an existing key exits before TagSetChanged is
    ''' called, so only a brand-new key raises that notification.
    ''' </summary>
    Friend Shared Sub Tags_AddTag(ByVal FullTagPath As String, ByVal TagToAdd As ClassTag)

        SyncLock m_Tags
            If m_Tags.ContainsKey(FullTagPath) Then m_Tags(FullTagPath) = TagToAdd : Exit Sub
            m_Tags.Add(FullTagPath, TagToAdd)
            TagSetChanged()
        End SyncLock

    End Sub

    ''' <summary>
    ''' When localMasterOverride is True, both the AddTag right check and the group browse check are
    ''' skipped. Otherwise, the AddTag right check is followed by CheckIfOKToBrowse for
    ''' ReferenceGroup. A successful add is written to the transaction log and to the OPCUATracking
    ''' log when those are enabled.
    ''' </summary>
    Friend Shared Function SecureAddTag(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean, ByVal localMasterOverride As Boolean) As String()

        Dim TempArray(1) As String

        Try

            If localMasterOverride = False Then
                'Make sure User has Authorization to Add Tag
                Dim TempMessage As String = ""
                If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTag", TempMessage, False) = False Then
                    TempArray(0) = "Error" : TempArray(1) = "Invalid Security Access for Adding Tag" & vbCrLf & vbCrLf & TempMessage
                    Return TempArray
                Else
                    If OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, ReferenceGroup, localMasterOverride) = False Then : TempArray(0) = "Error" : TempArray(1) = "Invalid Security Access for Adding Tag" : Return TempArray : End If
                End If
            End If

            ' Only a first element of "Success" triggers the log entries below; error replies are
            ' passed back without logging.
            Dim ReturnArray() As String = localAddTag(TagName, ReferenceGroup, CallDirectly)
            '4-26-16 added logging transactions
            If OASLogs.m_LogTransactionsConfig AndAlso ReturnArray IsNot Nothing AndAlso ReturnArray(0) = "Success" Then OASLogs.LogTransaction("Tag: " & TagName & " added by User: " & SecUserName & " to Group: " & ReferenceGroup)

            If OASLogs.OPCUATracking AndAlso ReturnArray IsNot Nothing AndAlso ReturnArray(0) = "Success" Then OASLogs.LogCustomString("OPCUATracking", "Tag: " & TagName & " added by User: " & SecUserName & " to Group: " & ReferenceGroup)

            Return ReturnArray

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: SecureAddTag: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error Adding Tag"
            Return TempArray
        End Try

    End Function


    ''' <summary>
    ''' Rejects blank names and the reserved RemoteSCADA hosting name. It then either adds the tag
    ''' on this thread, when CallDirectly is set or the runtime is stopped, or queues the request
    ''' and blocks until a reply with its GUID appears.
    ''' </summary>
    Private Shared Function localAddTag(ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()

        Dim TempArray(1) As String

        Try

            'Catch logic to not allow RemoteSCADA Tags to be added
            If TagName = "" Then TempArray(0) = "Error" : TempArray(1) = "Could not Add Tag, Tag Name is Blank" : Return TempArray
            ' Upper-casing TagName before comparing it with the upper-case constant makes the
            ' reserved-name check case-insensitive.
            If TagName.ToUpper = OASLDC.RemoteSCADAHostingStringUpperCase Then TempArray(0) = "Error" : TempArray(1) = "Cannot Add Tag with Tag Name " & TagName : Return TempArray

            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localAddTagProcess(TagName, ReferenceGroup)
            End If

            ' The request is queued under the name "localAddTag", with TagName at index 0 and
            ' ReferenceGroup at index 1.
            Dim parameterArray(1) As Object
            parameterArray(0) = TagName : parameterArray(1) = ReferenceGroup
            ' A fresh GUID ties the reply to this request, so concurrent callers each take only
            ' their own reply from m_TagConfigResponses.
            Dim uniqueGUID As String = System.Guid.NewGuid.ToString

            SyncLock m_TagConfigQueue
                m_TagConfigQueue.Enqueue(New ClassNameAndObject("localAddTag", parameterArray, uniqueGUID))
            End SyncLock

            Dim returnArray As ClassNameAndObject = Nothing
            ' The loop polls every 50 ms and has no time limit; it ends only when a reply with
            ' this GUID arrives or an exception occurs.
            Do 'wait for response
                Threading.Thread.Sleep(50)
                SyncLock m_TagConfigResponses
                    If m_TagConfigResponses.ContainsKey(uniqueGUID) Then
                        returnArray = m_TagConfigResponses(uniqueGUID)
                        ' The reply is removed as soon as it is read, so each reply is consumed
                        ' once.
                        m_TagConfigResponses.Remove(uniqueGUID)
                    End If
                End SyncLock
            Loop While returnArray Is Nothing

            Return returnArray.Value

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localAddTag: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error adding Tag"
            Return TempArray
        End Try

    End Function

    ''' <summary>
    ''' Resolves the target group (BaseGroup when ReferenceGroup is empty), creates the tag, and
    ''' asks the group to add it. While the runtime is live, it also registers the tag's Value with
    ''' the UDP broadcaster and its RefreshValues delegate in hashTableOfRefreshValues.
    ''' </summary>
    Private Shared Function localAddTagProcess(ByVal TagName As String, ByVal ReferenceGroup As String) As String()

        Dim TempArray(1) As String

        Try

            Dim TheGroup As ClassGroup
            If ReferenceGroup = "" Then TheGroup = BaseGroup Else TheGroup = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            ' A non-empty ReferenceGroup that GetGroupFromBase cannot resolve stops the add before
            ' any tag is created.
            If TheGroup Is Nothing Then TempArray(0) = "Error" : TempArray(1) = "Could not Add Tag, Group does not exist" : Return TempArray

            Dim TempTag As New ClassTag(TagName, ReferenceGroup)
            If TheGroup.AddTag(TempTag) Then

                ' The success reply has a single element, whereas error replies have two.
                TempArray = New String() {"Success"}

                If OASRuntime.m_InRuntime Then
                    ' Both registrations key on the full path: ReferenceGroup "Line1" and TagName
                    ' "Pump" give broadcast name "Line1.Pump.Value" and refresh key "Line1.Pump";
                    ' with no group, they give "Pump.Value" and "Pump".
                    If ReferenceGroup <> "" Then
                        OASUDPBroadcast.m_UDPBroadcastRuntime.AddTag(ReferenceGroup & "." & TagName & ".Value")
                    Else
                        OASUDPBroadcast.m_UDPBroadcastRuntime.AddTag(TagName & ".Value")
                    End If
                    SyncLock hashTableOfRefreshValues
                        If ReferenceGroup <> "" Then
                            If hashTableOfRefreshValues.ContainsKey(ReferenceGroup & "." & TagName) Then
                                ' An existing entry is overwritten so the key points at the newly
                                ' created tag's RefreshValues rather than an older instance.
                                hashTableOfRefreshValues(ReferenceGroup & "." & TagName) = New ModuleCommon.DelegateRefreshValues(AddressOf TempTag.RefreshValues)
                            Else
                                hashTableOfRefreshValues.Add(ReferenceGroup & "." & TagName, New ModuleCommon.DelegateRefreshValues(AddressOf TempTag.RefreshValues))
                            End If
                        Else
                            If hashTableOfRefreshValues.ContainsKey(TagName) Then
                                hashTableOfRefreshValues(TagName) = New ModuleCommon.DelegateRefreshValues(AddressOf TempTag.RefreshValues)
                            Else
                                hashTableOfRefreshValues.Add(TagName, New ModuleCommon.DelegateRefreshValues(AddressOf TempTag.RefreshValues))
                            End If
                        End If
                    End SyncLock
                End If
            Else
                ' When the group refuses the tag, TempArray is still the original two-slot array,
                ' which is filled with the error pair.
                TempArray(0) = "Error" : TempArray(1) = "Could not Add Tag"
            End If

            Return TempArray

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localAddTag: Main Exception: " & ex.Message)
            TempArray(0) = "Error" : TempArray(1) = "Error adding Tag"
            Return TempArray
        End Try

    End Function

    ''' <summary>
    ''' Wraps the values with a GUID, queues them on m_AddTagsAndParametersQueue, and polls
    ''' m_AddTagsAndParametersResultsHashtable every 100 ms until a String() result with that GUID
    ''' appears. An exception ends the wait, and the method then returns an empty array.
    ''' </summary>
    Friend Shared Function localAddTagsWithParameters(ByVal localArrayOfValues() As Object) As String()

        Try

            Dim AddTagsAndParametersGUID As String
            SyncLock m_AddTagsAndParametersQueue
                Dim TempObject As New ClassObjectArrayWithGUID(localArrayOfValues)
                ' The GUID is read inside the same lock as the enqueue, so the wait below looks
                ' for exactly the item just queued.
                AddTagsAndParametersGUID = TempObject.UniqueGUID
                m_AddTagsAndParametersQueue.Enqueue(TempObject)
            End SyncLock

            'wait for results to be returned
            Do
                SyncLock m_AddTagsAndParametersResultsHashtable
                    If m_AddTagsAndParametersResultsHashtable.ContainsKey(AddTagsAndParametersGUID) Then
                        ' Returning from inside the SyncLock releases the lock. The stored result
                        ' must be a String() or the cast throws, which ends in an empty array.
                        Dim ReturnArray() As String = CType(m_AddTagsAndParametersResultsHashtable(AddTagsAndParametersGUID), String())
                        m_AddTagsAndParametersResultsHashtable.Remove(AddTagsAndParametersGUID)
                        Return ReturnArray
                    End If
                End SyncLock
                ' Each pass checks for the result before sleeping, so an already-available result
                ' is returned without delay.
                Threading.Thread.Sleep(100)
            Loop

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localAddTagsWithParameters: Main Exception: " & ex.Message)
        End Try

        Return Array.Empty(Of String)

    End Function


End Class
