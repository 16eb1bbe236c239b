' Keeps a named set of data route groups and moves live tag values from a shared raw-value queue
' into the groups that watch those tags. Groups are added, renamed and removed through this class.
' Each of those operations, and serialization, locks the group dictionary. ProcessValues is meant
' to be called repeatedly: it builds a tag-to-group map from groups that report changed tags,
' registers those tags for refresh, then drains raw values and hands each group its own values
' with one shared timestamp. Configuration requests are queued and later run in a batch by
' ProcessConfigs. Paired error flags let each failure be logged with a stack, and a single "OK"
' entry be written once the same step next succeeds.
Imports MQTTnet
Imports MQTTnet.Extensions.ManagedClient
Imports System.Runtime.Serialization
Imports ToolboxVB


''' <summary>
''' Serialized through ISerializable: GetObjectData writes a version number, a count and one entry
''' per group, and the protected constructor reads them back in the same key scheme.
''' </summary>
<Serializable()> Public Class ClassDataRoutes
    Implements ISerializable


#Region "System Errors"
    ''' <summary>
    ''' Each flag below is set when its step fails and cleared, with an "OK" log entry, the next
    ''' time that step succeeds, so a recovery is logged only once after a failure.
    ''' </summary>
    Private m_SystemErrorDataRouteProcess1 As Boolean

    Private m_SystemErrorDataRouteProcess2 As Boolean
    Private m_SystemErrorDataRouteProcess3 As Boolean

    Private m_SystemErrorDataRouteGetParameters1 As Boolean
    Private m_SystemErrorDataRouteGetParameters2 As Boolean

    Private m_SystemErrorServiceDataRouteFile1 As Boolean
    Private m_SystemErrorServiceDataRouteFile2 As Boolean

    Private m_SystemErrorDataRoute02 As Boolean
    Private m_SystemErrorDataRoute03 As Boolean

    Private m_SystemErrorDataRouteAdd1 As Boolean
    Private m_SystemErrorDataRouteAdd3 As Boolean
    Private m_SystemErrorDataRouteAdd4 As Boolean
    Private m_SystemErrorDataRouteAdd5 As Boolean

    Private m_SystemErrorDataRouteRemove1 As Boolean
    Private m_SystemErrorDataRouteRemove2 As Boolean
    Private m_SystemErrorDataRouteRemove3 As Boolean
    Private m_SystemErrorDataRouteRemove4 As Boolean
    Private m_SystemErrorDataRouteRemove5 As Boolean

    Private m_SystemErrorDataRouteChange1 As Boolean
    Private m_SystemErrorLicense As Boolean


#End Region

    ''' <summary>
    ''' Group name to ClassDataRoute, stored as Object and cast on every read; this dictionary is
    ''' also the lock object for all group access, including iteration in ProcessValues.
    ''' </summary>
    Friend colConfigDataRoutes As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Tag name to a HashSet of group names that want that tag; filled in ProcessValues and used to
    ''' route each incoming raw value to every interested group.
    ''' </summary>
    Private m_GroupsWithTags As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Last runtime state pushed to the groups; new groups copy it in AddDataRoute.
    ''' </summary>
    Private m_OPCSystemsRuntimeActive As Boolean = False

    ''' <summary>
    ''' Reads Count without taking the dictionary lock.
    ''' </summary>
    Friend Function NumberOfDataRouteGroups() As Integer
        Return Me.colConfigDataRoutes.Count
    End Function

    ''' <summary>
    ''' Write-only; setting the same value again does nothing, so groups are only touched on a real
    ''' change.
    ''' </summary>
    Public WriteOnly Property OPCSystemsRuntimeActive As Boolean
        Set(ByVal value As Boolean)

            Dim SendClearTagList As Boolean = False

            ' Compare before storing, otherwise the change could not be detected.
            If Me.m_OPCSystemsRuntimeActive <> value Then
                SendClearTagList = True
            End If

            Me.m_OPCSystemsRuntimeActive = value


            If SendClearTagList = True Then
                SyncLock Me.colConfigDataRoutes
                    ' Propagate the new state to every group under the lock so no add or remove
                    ' runs mid-loop.
                    For Each loopDataRoute As ClassDataRoute In Me.colConfigDataRoutes.Values
                        If loopDataRoute IsNot Nothing Then
                            loopDataRoute.OPCSystemsRuntimeActive = Me.m_OPCSystemsRuntimeActive
                        End If
                    Next
                End SyncLock

                ' When the runtime becomes active the tag map starts empty and is rebuilt in
                ' ProcessValues, but only from groups whose TagsHaveChanged is true.
                If Me.m_OPCSystemsRuntimeActive Then
                    Me.m_GroupsWithTags.Clear()
                End If

            End If

        End Set
    End Property

    Private m_InProcessPendingResults As Boolean = False
    Private m_ConfigQueue As New Queue
    Private m_ConfigResponses As New Dictionary(Of String, Object)


    ''' <summary>
    ''' Deserialization constructor; field initializers still run first, so colConfigDataRoutes
    ''' exists before the loop adds to it.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Try

            Dim DataRoutesVersionNumber As Integer = info.GetInt32("DataRoutesVersionNumber")

            ' Only version 1 or later carries group data; a lower number leaves the collection
            ' empty without error.
            If DataRoutesVersionNumber >= 1 Then

                Dim colDataRouteCount As Integer = info.GetInt32("DataRouteCount")

                Dim loopDataRoute As ClassDataRoute

                SyncLock Me.colConfigDataRoutes
                    For loopDR As Integer = 0 To colDataRouteCount - 1
                        ' Keys are "DataRoute0", "DataRoute1" and so on, matching the indexes
                        ' written by GetObjectData; a count of 3 reads three keys, with indexes 0
                        ' to 2.
                        loopDataRoute = CType(info.GetValue("DataRoute" & loopDR.ToString("0"), GetType(ClassDataRoute)), ClassDataRoute)
                        ' Groups are re-keyed by their own Name; a duplicate name makes Add throw,
                        ' the outer Catch logs it, and groups added before it stay.
                        Me.colConfigDataRoutes.Add(loopDataRoute.Name, loopDataRoute)
                    Next
                End SyncLock

            End If

            If Me.m_SystemErrorServiceDataRouteFile1 = True Then
                Me.m_SystemErrorServiceDataRouteFile1 = False

                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Service", "DataRoute", "File - 001", 1, "New: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Service", "DataRoute", "File - 001", 1, "New: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            Me.m_SystemErrorServiceDataRouteFile1 = True
        End Try
    End Sub

    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        Try
            ' Version 1 is the value the deserialization constructor checks for with ">= 1".
            Dim DataRoutesVersionNumber As Integer = 1
            info.AddValue("DataRoutesVersionNumber", DataRoutesVersionNumber)

            ' The count and the entries are written under one lock so the count always matches the
            ' number of "DataRouteN" keys.
            SyncLock Me.colConfigDataRoutes
                info.AddValue("DataRouteCount", Me.colConfigDataRoutes.Count)

                Dim loopDataRoute As ClassDataRoute
                Dim j As Integer = 0
                For Each loopDataRoute In Me.colConfigDataRoutes.Values
                    info.AddValue("DataRoute" & j.ToString("0"), loopDataRoute, GetType(ClassDataRoute))
                    j += 1
                Next
            End SyncLock

            If Me.m_SystemErrorServiceDataRouteFile2 = True Then
                Me.m_SystemErrorServiceDataRouteFile2 = False

                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Service", "DataRoute", "File - 002", 2, "GetObjectData: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Service", "DataRoute", "File - 002", 2, "GetObjectData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            Me.m_SystemErrorServiceDataRouteFile2 = True
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when a new, non-blank name was inserted; an existing group with the same
    ''' name is never replaced.
    ''' </summary>
    Public Function AddDataRoute(ByRef localDataRoute As ClassDataRoute) As Boolean
        Try
            ' A blank name is rejected before the lock is taken.
            If localDataRoute.Name = "" Then
                OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Add Group", "001", 1, "AddDataRoute: Name is blank", False, False, "", New StackFrame(0, True))

                Me.m_SystemErrorDataRouteAdd1 = True

                Return False
            End If

            Dim ReturnVar As Boolean = True

            SyncLock Me.colConfigDataRoutes

                Try
                    If Me.colConfigDataRoutes.ContainsKey(localDataRoute.Name) = False Then
                        Me.colConfigDataRoutes.Add(localDataRoute.Name, localDataRoute)

                        ' Align the new group with the current runtime state, since the property
                        ' setter only pushes changes to groups already in the dictionary.
                        localDataRoute.OPCSystemsRuntimeActive = Me.m_OPCSystemsRuntimeActive
                    Else
                        OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Add Group", "003", 3, "AddDataRoute: Logging Group Already Exists: Name: " & localDataRoute.Name, False, False, "", New StackFrame(0, True))

                        Me.m_SystemErrorDataRouteAdd3 = True

                        ' Returning from inside SyncLock still releases the lock; this path skips
                        ' the recovery "OK" logging below.
                        Return False
                    End If
                Catch ex As Exception
                    OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Add Group", "004", 4, "AddDataRoute: Name: " & localDataRoute.Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                    Me.m_SystemErrorDataRouteAdd4 = True

                    ReturnVar = False
                End Try

            End SyncLock

            ' Recovery checks run after the lock is released, so logging does not hold up other
            ' threads.
            If Me.m_SystemErrorDataRouteAdd1 Then
                Me.m_SystemErrorDataRouteAdd1 = False
                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Add Group", "001", 1, "AddDataRoute: OK", False, False, "")
            End If
            If Me.m_SystemErrorDataRouteAdd3 Then
                Me.m_SystemErrorDataRouteAdd3 = False
                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Add Group", "003", 3, "AddDataRoute: OK", False, False, "")
            End If
            If Me.m_SystemErrorDataRouteAdd4 Then
                Me.m_SystemErrorDataRouteAdd4 = False
                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Add Group", "004", 4, "AddDataRoute: OK", False, False, "")
            End If
            If Me.m_SystemErrorDataRouteAdd5 Then
                Me.m_SystemErrorDataRouteAdd5 = False
                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Add Group", "005", 5, "AddDataRoute: OK", False, False, "")
            End If

            Return ReturnVar
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Add Group", "005", 5, "AddDataRoute: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            Me.m_SystemErrorDataRouteAdd5 = True

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when the group existed and was removed; a blank or unknown name returns False
    ''' and logs an error.
    ''' </summary>
    Public Function RemoveDataRoute(ByVal Name As String) As Boolean
        Try
            If Name = "" Then
                OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Remove Group", "001", 1, "RemoveDataRoute: Name is blank", False, False, "", New StackFrame(0, True))

                Me.m_SystemErrorDataRouteRemove1 = True

                Return False
            Else
                ' A non-blank name counts as recovery for the blank-name error.
                If Me.m_SystemErrorDataRouteRemove1 Then
                    Me.m_SystemErrorDataRouteRemove1 = False

                    OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Remove Group", "001", 1, "RemoveDataRoute: Name is not blank", False, False, "")
                End If
            End If

            Dim ReturnVar As Boolean = True

            SyncLock Me.colConfigDataRoutes

                Try
                    If Me.colConfigDataRoutes.ContainsKey(Name) = False Then
                        OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Remove Group", "002", 2, "RemoveDataRoute: Logging Group Does Not Exist Name: " & Name, False, False, "", New StackFrame(0, True))

                        Me.m_SystemErrorDataRouteRemove2 = True

                        Return False
                    Else
                        If Me.m_SystemErrorDataRouteRemove2 Then
                            Me.m_SystemErrorDataRouteRemove2 = False

                            OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Remove Group", "002", 2, "RemoveDataRoute: Logging Group Does Exist Name: " & Name, False, False, "")
                        End If
                    End If
                    ' ClearSystemErrors runs before the group leaves the dictionary.
                    Dim DataRoute2Remove As ClassDataRoute = CType(Me.colConfigDataRoutes(Name), ClassDataRoute)
                    DataRoute2Remove.ClearSystemErrors()
                    ' Tag map entries that still name this group stay in place; ProcessValues
                    ' skips names that are no longer in the dictionary.
                    Me.colConfigDataRoutes.Remove(Name)
                    ' Both flags are set on every successful removal.
                    NeedsSendOfDBsToBeRunning_45 = True
                    NeedsSendOfDBsToBeRunning_Local = True

                    If Me.m_SystemErrorDataRouteRemove3 Then
                        Me.m_SystemErrorDataRouteRemove3 = False

                        OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Remove Group", "003", 3, "RemoveDataRoute: Name: " & Name & " OK", False, False, "")
                    End If
                Catch ex As Exception
                    OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Remove Group", "003", 3, "RemoveDataRoute: Name: " & Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                    Me.m_SystemErrorDataRouteRemove3 = True

                    ReturnVar = False
                End Try

            End SyncLock

            If Me.m_SystemErrorDataRouteRemove4 Then
                Me.m_SystemErrorDataRouteRemove4 = False

                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Remove Group", "004", 4, "RemoveDataRoute: Name: " & Name & " Main OK", False, False, "")
            End If

            Return ReturnVar
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Remove Group", "004", 4, "RemoveDataRoute: Name: " & Name & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            Me.m_SystemErrorDataRouteRemove4 = True
        End Try

        ' Reached only after the outer Catch, since every other path returns earlier.
        Return False
    End Function

    ''' <summary>
    ''' Renames in place and re-keys the dictionary; an unknown old name or a new name already in
    ''' use leaves everything unchanged with no log.
    ''' </summary>
    Public Sub ChangeDataRouteName(ByVal OldName As String, ByVal NewName As String)
        Try
            SyncLock Me.colConfigDataRoutes

                Dim DataRoute2Change As ClassDataRoute
                Try
                    ' The Dictionary indexer throws KeyNotFoundException for an unknown name; the
                    ' Catch turns that into a silent return.
                    DataRoute2Change = CType(Me.colConfigDataRoutes(OldName), ClassDataRoute)
                    If DataRoute2Change Is Nothing Then
                        Return
                    End If
                Catch ex As Exception
                    Return
                End Try

                ' Checked before anything is changed, so a clash cannot leave the group half
                ' renamed.
                If Me.colConfigDataRoutes.ContainsKey(NewName) Then
                    Return
                End If

                ' The object's Name is set before re-keying so the key and Name agree once the add
                ' completes.
                DataRoute2Change.Name = NewName
                DataRoute2Change.ClearSystemErrors()

                Try
                    ' Remove then Add under the same lock, so no other thread sees the group
                    ' missing or under both names.
                    Me.colConfigDataRoutes.Remove(OldName)
                Catch ex As Exception

                End Try
                Try
                    Me.colConfigDataRoutes.Add(NewName, DataRoute2Change)
                Catch ex As Exception

                End Try
            End SyncLock

            If Me.m_SystemErrorDataRouteChange1 Then
                Me.m_SystemErrorDataRouteChange1 = False

                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Change Group", "001", 1, "ChangeDataRouteName: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Change Group", "001", 1, "ChangeDataRouteName: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            Me.m_SystemErrorDataRouteChange1 = True
        End Try

        Return
    End Sub

    ''' <summary>
    ''' No lock and no existence check; an unknown name makes the indexer throw to the caller.
    ''' </summary>
    Public Function GetDataRoute(ByVal Name As String) As ClassDataRoute
        Return CType(Me.colConfigDataRoutes(Name), ClassDataRoute)
    End Function

    ''' <summary>
    ''' Returns the names sorted with the default comparer.
    ''' </summary>
    Public Function GetDataRouteNames() As String()
        ' An exception while listing is swallowed, and any names gathered so far are still
        ' returned.
        Try
            Dim RouteNames As New List(Of Object)
            Try
                SyncLock Me.colConfigDataRoutes
                    For Each loopKeyValuePair As KeyValuePair(Of String, Object) In Me.colConfigDataRoutes
                        RouteNames.Add(loopKeyValuePair.Key)
                    Next
                End SyncLock
            Catch ex As Exception

            End Try

            ' Declaring the array with upper bound Count - 1 gives an empty array when there are
            ' no groups, for example Count 0 gives bound -1.
            Dim ReturnVar(RouteNames.Count - 1) As String
            If RouteNames.Count > 0 Then
                ' Sort and copy only run when there is at least one name.
                RouteNames.Sort()
                RouteNames.CopyTo(ReturnVar, 0)
            End If

            If Me.m_SystemErrorDataRouteGetParameters2 Then
                Me.m_SystemErrorDataRouteGetParameters2 = False

                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "GetParameters", "002", 2, "GetDataRouteNames: Main OK", False, False, "")
            End If

            Return ReturnVar
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "GetParameters", "002", 2, "GetDataRouteNames: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

            Me.m_SystemErrorDataRouteGetParameters2 = True

            ' On failure the caller gets an empty array, not Nothing.
            Return Array.Empty(Of String)
        End Try
    End Function


    ''' <summary>
    ''' Parameterless constructor for a new, empty set of groups; the fields are set by their
    ''' initializers.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Called repeatedly; m_InProcessValues makes a call that arrives while another pass is running
    ''' return at once without doing anything.
    ''' </summary>
    Friend Sub ProcessValues(ByVal AlwaysProcess As Boolean)
        If Me.m_InProcessValues = False Then
            Me.m_InProcessValues = True
            Try
                If Me.colConfigDataRoutes.Count > 0 Then
                    ' While groups exist but the license check fails, nothing is processed, and
                    ' the license error is logged only once until the state changes.
                    If OASLicense.DataRoute_License = False Then
                        If Me.m_SystemErrorLicense = False Then
                            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "License", "Error", 1, "Data Route is not licensed, email License Code to " & OEMSettings.OEM_Support_Email, False, False, "", New StackFrame(0, True))
                            Me.m_SystemErrorLicense = True
                        End If
                        ' The flag must be cleared by hand here because this early Return skips
                        ' the reset at the end of the method.
                        Me.m_InProcessValues = False
                        Return
                    Else
                        If Me.m_SystemErrorLicense = True Then
                            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, False, "Data Route", "License", "Error", 1, "Data Route is licensed.", False, False, "", New StackFrame(0, True))
                            Me.m_SystemErrorLicense = False
                        End If
                    End If
                Else
                    ' With no groups left, a pending license error is cleared, and the whole pass
                    ' runs but finds nothing to do.
                    If Me.m_SystemErrorLicense = True Then
                        OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "License", "Error", 1, "Data Route configurations have been removed.", False, False, "", New StackFrame(0, True))
                        Me.m_SystemErrorLicense = False
                    End If
                End If

                Dim RefreshTagList As New List(Of String)

                SyncLock Me.colConfigDataRoutes

                    ' Only groups reporting TagsHaveChanged add tags; each tag gets the group's
                    ' name added to its set, and a HashSet keeps the name from being added twice.
                    For Each loopDataRoute As ClassDataRoute In Me.colConfigDataRoutes.Values
                        If loopDataRoute.TagsHaveChanged Then
                            Dim tagNames As String() = loopDataRoute.GetTagsToRefresh
                            If tagNames.Length > 0 Then
                                For Each loopTagName As String In tagNames
                                    Dim ClientNames As HashSet(Of String)
                                    If Me.m_GroupsWithTags.ContainsKey(loopTagName) Then
                                        ClientNames = CType(Me.m_GroupsWithTags.Item(loopTagName), HashSet(Of String))
                                    Else
                                        ClientNames = New HashSet(Of String)
                                        Me.m_GroupsWithTags.Add(loopTagName, ClientNames)
                                    End If
                                    If ClientNames.Contains(loopDataRoute.Name) = False Then
                                        ClientNames.Add(loopDataRoute.Name)
                                    End If
                                Next
                                ' Duplicates across groups may end up in this list; it is passed
                                ' as it stands to AddRefreshTags.
                                RefreshTagList.AddRange(tagNames)
                            End If
                        End If
                    Next
                End SyncLock

                If RefreshTagList.Count > 0 Then
                    ' Tags are registered for refresh outside the group lock.
                    OASClientTags.DataRouteClientTags.AddRefreshTags(RefreshTagList.ToArray, False, "", "")
                End If

                'Returns: TagName, Value, Quality
                Dim ObjectRefreshValues As New List(Of Object)
                Dim RawValues As Object() = Nothing
                ' Drains everything queued so far; values that arrive after the loop ends wait for
                ' the next pass.
                Do While OASClientTags.DataRouteRawValuesQueue.TryDequeue(RawValues)
                    ObjectRefreshValues.Add(RawValues)
                Loop
                Dim RefreshValues As Object() = ObjectRefreshValues.ToArray()
                Dim PendingLineValues As New List(Of Object)
                Dim TempNewTagValues As New Dictionary(Of String, Object)

                ' One timestamp is shared by SetValues and SetTime so every group in this pass
                ' sees the same time.
                Dim SetTime As Date = Date.UtcNow

                If RefreshValues IsNot Nothing Then
                    Dim ClientNames2ClassTags As New Dictionary(Of String, Object)
                    For Each loopRawObjectValues As Object() In RefreshValues
                        ' Each raw array holds records of five slots: slot 0 is the tag name, 1
                        ' the value and 2 the quality; a 10-element array gives two records, at
                        ' offsets 0 and 5.
                        Dim CheckLimit As Integer = CInt(loopRawObjectValues.GetLength(0) / 5)
                        If CheckLimit > 0 Then
                            For loopAux As Integer = 0 To CheckLimit - 1
                                Dim TagName As String = CStr(loopRawObjectValues(loopAux * 5))
                                ' Values for tags that no group asked for are dropped.
                                If Me.m_GroupsWithTags.ContainsKey(TagName) Then
                                    Dim ClientNames As HashSet(Of String)
                                    ClientNames = CType(Me.m_GroupsWithTags.Item(TagName), HashSet(Of String))
                                    For Each loopClientName As String In ClientNames
                                        Dim ClientValues As List(Of Object)
                                        If ClientNames2ClassTags.ContainsKey(loopClientName) Then
                                            ClientValues = CType(ClientNames2ClassTags.Item(loopClientName), List(Of Object))
                                        Else
                                            ClientValues = New List(Of Object)
                                            ClientNames2ClassTags.Add(loopClientName, ClientValues)
                                        End If
                                        ' Every group in the tag's set gets its own
                                        ' ClassTagAndValue for the same reading, so one raw value
                                        ' can feed several groups.
                                        ClientValues.Add(New ClassTagAndValue(TagName, loopRawObjectValues(loopAux * 5 + 1), CBool(loopRawObjectValues(loopAux * 5 + 2))))
                                    Next
                                End If
                            Next
                        End If
                    Next

                    ' Values are grouped by group name first, so each group's SetValues is called
                    ' once per pass, under the lock.
                    If ClientNames2ClassTags.Count > 0 Then
                        SyncLock Me.colConfigDataRoutes
                            For Each loopKeyValuePair As KeyValuePair(Of String, Object) In ClientNames2ClassTags
                                Dim ClientName As String = loopKeyValuePair.Key
                                ' Names in the tag map may belong to groups removed since the map
                                ' was built; those are skipped.
                                If Me.colConfigDataRoutes.ContainsKey(ClientName) Then
                                    Dim localDataRoute As ClassDataRoute = CType(Me.colConfigDataRoutes.Item(ClientName), ClassDataRoute)
                                    Dim ClientValues As List(Of Object) = CType(loopKeyValuePair.Value, List(Of Object))
                                    localDataRoute.SetValues(ClientValues, SetTime)
                                End If
                            Next
                        End SyncLock
                    End If

                End If

                SyncLock Me.colConfigDataRoutes
                    ' Every group gets SetTime on each pass, even groups that received no values.
                    For Each loopDataRoute As ClassDataRoute In Me.colConfigDataRoutes.Values
                        loopDataRoute.SetTime(SetTime)
                    Next
                End SyncLock

                If Me.m_SystemErrorDataRouteProcess2 Then
                    Me.m_SystemErrorDataRouteProcess2 = False

                    OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Process", "002", 2, "ProcessValues: Main OK", False, False, "")
                End If
            Catch ex As Exception
                OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Process", "002", 2, "ProcessValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))

                Me.m_SystemErrorDataRouteProcess2 = True
            End Try
            ' Released on both the normal path and after an exception.
            Me.m_InProcessValues = False
        End If
    End Sub

#Region "Configuration"

    ''' <summary>
    ''' With CallDirectly the refresh runs at once and is also queued, so ProcessConfigs runs it a
    ''' second time later; without it, only the queued run happens.
    ''' </summary>
    Friend Sub RefreshAllRemoteRouteGroups(ByVal CallDirectly As Boolean)
        If CallDirectly Then
            RefreshAllRemoteRouteGroupsProcess()
        End If
        ' A fresh GUID makes each queued request unique even when the same request is queued
        ' again.
        Dim UniqueName As String = Guid.NewGuid.ToString
        SyncLock Me.m_ConfigQueue
            Me.m_ConfigQueue.Enqueue(New ClassNameAndObject("RefreshAllRemoteRouteGroups", Nothing, UniqueName))
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs from RefreshAllRemoteRouteGroups or ProcessConfigs, visiting each group under the
    ''' dictionary lock.
    ''' </summary>
    Private Sub RefreshAllRemoteRouteGroupsProcess()
        Try
            SyncLock Me.colConfigDataRoutes
                For Each LoopDataRoute As ClassDataRoute In Me.colConfigDataRoutes.Values
                Next
            End SyncLock
            If Me.m_SystemErrorDataRouteProcess3 Then
                Me.m_SystemErrorDataRouteProcess3 = False
                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "Data Route", "Process", "003", 3, "RefreshAllRemoteRouteGroups: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "Data Route", "Process", "003", 3, "RefreshAllRemoteRouteGroups: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            Me.m_SystemErrorDataRouteProcess3 = True
        End Try
    End Sub

#End Region

#Region "Process from tag name"

    ''' <summary>
    ''' Returns "node.RemoteSCADAHost.host". For "\\node1\RemoteSCADAHosting.HostA.Tag.Value", the
    ''' split gives node1, and 3 + 5 = 8 characters are removed. The text after
    ''' "RemoteSCADAHosting." (19 characters) then gives HostA, so the result is
    ''' "node1.RemoteSCADAHost.HostA".
    ''' </summary>
    Private Function GetNetworkNodeAndRemoteSCADAHostFromTag(ByVal TagName As String) As String
        Try
            Dim TagNameCopy As String = TagName
            Dim NetworkNode As String
            Dim NetworkNodeStartPosition As Integer
            ' Only a leading double backslash names a network node; any other tag is treated as
            ' local.
            If TagNameCopy.StartsWith("\\") Then
                Dim TagNameArray() As String = TagNameCopy.Split("\", StringSplitOptions.None)
                If TagNameArray.GetLength(0) > 2 Then
                    NetworkNode = TagNameArray(2)
                    ' The 3 covers the two leading backslashes and the one after the node name.
                    NetworkNodeStartPosition = 3 + NetworkNode.Length
                Else
                    NetworkNodeStartPosition = 0
                    NetworkNode = "localhost"
                End If
            Else
                NetworkNodeStartPosition = 0
                ' A local tag with no hosting part, such as "Ramp.Value", gives
                ' "localhost.RemoteSCADAHost.".
                NetworkNode = "localhost"
            End If
            TagNameCopy = TagNameCopy.Remove(0, NetworkNodeStartPosition)

            Dim RemoteScadaHostStartPosition As Integer = TagNameCopy.IndexOf("RemoteSCADAHosting.")
            Dim RemoteSCADAHost As String
            If RemoteScadaHostStartPosition > -1 Then
                TagNameCopy = TagNameCopy.Remove(0, RemoteScadaHostStartPosition + 19)
                Dim TagNameComponents() As String = TagNameCopy.Split(".", StringSplitOptions.None)
                ' The host name must be followed by at least one more dotted part; otherwise the
                ' whole result is an empty string.
                If TagNameComponents.GetLength(0) > 1 Then
                    RemoteSCADAHost = TagNameComponents(0)
                Else
                    RemoteSCADAHost = ""
                    NetworkNode = ""
                    Return ""
                End If
            Else
                RemoteSCADAHost = ""
            End If

            Return NetworkNode & ".RemoteSCADAHost." & RemoteSCADAHost
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassDataRoutes: GetNetworkNodeAndRemoteSCADAHostFromTag: Main Exception: " & ex.Message)
            End If

            ' Any exception also yields an empty string, logged only when OASLogs.m_LogErrors is
            ' set.
            Return ""
        End Try
    End Function

#End Region

#Region "Process Configs and TagValueAssignments"

    ''' <summary>
    ''' Takes a snapshot of the queue under its lock and clears it, then handles the copied requests
    ''' outside the lock, so callers queuing new requests are not blocked while they run.
    ''' </summary>
    Friend Sub ProcessConfigs()
        Dim NumberOfRecords As Integer
        Dim Configs() As ClassNameAndObject = Array.Empty(Of ClassNameAndObject)
        Dim NoRecords As Boolean = False
        Try
            SyncLock Me.m_ConfigQueue
                NumberOfRecords = Me.m_ConfigQueue.Count
                If NumberOfRecords < 1 Then
                    NoRecords = True
                Else
                    ReDim Configs(NumberOfRecords - 1)
                    ' The non-generic Queue copies its items in dequeue order into the typed
                    ' array; each item must be a ClassNameAndObject or the copy throws.
                    Me.m_ConfigQueue.CopyTo(Configs, 0)
                    Me.m_ConfigQueue.Clear()
                End If
            End SyncLock
            If NoRecords = False Then
                For LoopConfig As Integer = 0 To NumberOfRecords - 1
                    Dim Name As String = Configs(LoopConfig).Name
                    ' Only the "RefreshAllRemoteRouteGroups" name is acted on; other names are
                    ' taken from the queue and ignored.
                    Select Case Name
                        Case "RefreshAllRemoteRouteGroups"
                            RefreshAllRemoteRouteGroupsProcess()
                    End Select
                Next
            End If

            If Me.m_SystemErrorDataRoute02 Then
                Me.m_SystemErrorDataRoute02 = False
                OASLogs.LogSystemError(ENUM_LogTypes.General, False, "DataRoute", "ProcessDataRouteConfigs", "ProcessDataRouteConfigs - 002", 2, "ProcessConfigs: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(ENUM_LogTypes.General, True, "DataRoute", "ProcessDataRouteConfigs", "ProcessDataRouteConfigs - 002", 2, "ProcessConfigs: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            Me.m_SystemErrorDataRoute02 = True
        End Try
    End Sub

    Private m_ConfigValuesHashtable As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Reentrancy flag for ProcessValues; it is a plain Boolean, not an atomic lock.
    ''' </summary>
    Private m_InProcessValues As Boolean = False

#End Region

End Class

''' <summary>
''' Holds a value to be written to a tag at a later time.
''' </summary>
Public Class ClassDelayedWrite
    Friend DestinationTag As String
    Friend WriteValue As Object
    Friend WriteTime As Date

    Public Sub New(ByVal localTagName As String, ByVal localValue As Object, ByVal localTime As Date, ByVal localDelayTime As Double)
        DestinationTag = localTagName
        WriteValue = localValue
        ' The due time is the given time plus the delay in seconds; 10:00:00 with a delay of 2.5
        ' gives 10:00:02.5.
        WriteTime = localTime.AddSeconds(localDelayTime)
    End Sub
End Class

''' <summary>
''' One tag reading for a single group, built in ProcessValues from slots 0, 1 and 2 of a raw record
''' and passed to ClassDataRoute.SetValues.
''' </summary>
Public Class ClassTagAndValue
    Friend TagName As String
    Friend Value As Object
    Friend Quality As Boolean
    Public Sub New(ByVal localTagName As String, ByVal localValue As Object, ByVal localQuality As Boolean)
        Me.TagName = localTagName
        Me.Value = localValue
        Me.Quality = localQuality
    End Sub
End Class
