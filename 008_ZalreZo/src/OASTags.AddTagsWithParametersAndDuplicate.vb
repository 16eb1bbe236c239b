' Bulk-imports tags and duplicates single tags in the tag configuration.
' localProcessAddTagsWithParameters checks the caller's rights, turns display column headings into
' internal parameter names, creates any missing groups and tags under an optional parent group,
' and writes each row's values through SecureSetTag_Parameter_Values. SecureDuplicateTag checks
' the AddTag right, hands off to localDuplicateTag and logs successful copies. localDuplicateTag
' checks the names, then either runs localDuplicateTagProcess on the calling thread or queues the
' request on m_TagConfigQueue and waits for the matching reply in m_TagConfigResponses. Failures
' come back as an "Error" string pair or a Result_And_ErrorString rather than as thrown
' exceptions.
Option Explicit On
Option Strict On

Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Data
Imports System.Text
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports BrateRa
Imports BrilaRel
Imports BrilaRel.cipService.Types
Imports EvviRen
Imports OAS_DriverManager.DriverManager
Partial Friend Class OASTags


#Region "Configuration Database Access"
    ''' <summary>
    ''' localArrayOfValues is read by position: 0 a length flag, 1 user name, 2 encrypted password,
    ''' 3 parent group, 4 overwrite flag, 5 the column headings, 6 the row count, and 7 an array
    ''' holding one value array per heading, in heading order. The result is {"Success" or "Error",
    ''' message}.
    ''' </summary>
    Friend Shared Function localProcessAddTagsWithParameters(ByVal localArrayOfValues() As Object) As String()


        ' Two elements, 0 and 1: the status word and the message.
        Dim ReturnArray(1) As String
        Try

            Dim ArrayLength As Integer = CInt(localArrayOfValues(0))
            Dim SecUserName As String = CStr(localArrayOfValues(1))
            Dim SecPasswordEncrypted As String = CStr(localArrayOfValues(2))
            Dim ErrorString As String = ""

            ' The three rights are checked in turn, and the first one the user lacks returns at
            ' once. No group or tag is touched unless the user holds all three.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", ErrorString, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Adding Tag Groups" & vbCrLf & vbCrLf & ErrorString
                Return ReturnArray
            End If

            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTag", ErrorString, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Adding Tags" & vbCrLf & vbCrLf & ErrorString
                Return ReturnArray
            End If
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetTagParameter", ErrorString, False) Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Invalid Security Access for Setting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnArray
            End If

            Dim ParentGroupName As String
            Dim Overwrite As Boolean
            Dim ListOfFields() As String
            Dim ValuesCount As Integer
            Dim ListOfValueArrays() As Object
            ' When ArrayLength is below 1 the locals keep their defaults, so ValuesCount stays 0
            ' and the next check returns "no Items" before ListOfFields is used.
            If ArrayLength >= 1 Then
                ParentGroupName = CStr(localArrayOfValues(3))
                Overwrite = CBool(localArrayOfValues(4))
                ListOfFields = CType(localArrayOfValues(5), String())
                ValuesCount = CInt(localArrayOfValues(6))
                ListOfValueArrays = CType(localArrayOfValues(7), Object())
            End If
            If ValuesCount < 1 Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "There were no Items to add"
                Return ReturnArray
            End If
            ' A "Tag" column must exist, because its index later picks each row's tag name.
            If Array.IndexOf(ListOfFields, "Tag") < 0 Then
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Tag parameter was not defined"
                Return ReturnArray
            End If
            ' These arrays are one shorter than the heading list because the Tag column is left
            ' out of them. For example, headings {"Tag","Desc","Value - Value"} give arrays of
            ' length 2.
            Dim NewListOfFields((ListOfFields.GetLength(0) - 2)) As String
            Dim FinalListOfFields((ListOfFields.GetLength(0) - 2)) As String
            Dim NewListOfValueArrays((ListOfFields.GetLength(0) - 2)) As Object
            Dim NewIndex As Integer = 0
            Dim NewCount As Integer = ListOfFields.GetLength(0)

            Dim TagNameIndex As Integer = -1
            ' For each heading other than Tag, a known prefix such as "Value - " is stripped in
            ' place, and its kind goes into NewListOfFields. The rest is then mapped to an
            ' internal name in FinalListOfFields. For example, "HighAlarmLimit - Desc" gives
            ' "HighAlarmLimit" and "Desc". Each Remove count equals its prefix length: "Value - "
            ' is 8 characters. A heading with no known prefix or no known name leaves Nothing in
            ' that slot.
            For index As Integer = 0 To (ListOfFields.GetLength(0) - 1)
                If ListOfFields(index) = "Tag" Then
                    TagNameIndex = index
                Else
                    If ListOfFields(index).StartsWith("Value - ") Then
                        NewListOfFields(NewIndex) = "Value"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 8)
                    ElseIf ListOfFields(index).StartsWith("HighHighAlarmLimit - ") Then
                        NewListOfFields(NewIndex) = "HighHighAlarmLimit"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 21)
                    ElseIf ListOfFields(index).StartsWith("HighAlarmLimit - ") Then
                        NewListOfFields(NewIndex) = "HighAlarmLimit"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 17)
                    ElseIf ListOfFields(index).StartsWith("LowAlarmLimit - ") Then
                        NewListOfFields(NewIndex) = "LowAlarmLimit"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 16)
                    ElseIf ListOfFields(index).StartsWith("LowLowAlarmLimit - ") Then
                        NewListOfFields(NewIndex) = "LowLowAlarmLimit"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 19)
                    ElseIf ListOfFields(index).StartsWith("DigitalAlarmLimit - ") Then
                        NewListOfFields(NewIndex) = "DigitalAlarmLimit"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 20)
                    ElseIf ListOfFields(index).StartsWith("ROCAlarmLimit - ") Then
                        NewListOfFields(NewIndex) = "ROCAlarmLimit"
                        ListOfFields(index) = ListOfFields(index).Remove(0, 16)
                    End If
                    ' Maps the spaced display names to the compact internal names, for example
                    ' "Data Type" to "DataType" and "Source" to "ParameterSource".
                    Select Case ListOfFields(index)
                        Case "Data Type"
                            FinalListOfFields(NewIndex) = "DataType"
                        Case "Driver Interface"
                            FinalListOfFields(NewIndex) = "DriverInterface"
                        Case "Driver Interface Polling Rate"
                            FinalListOfFields(NewIndex) = "DriverInterfacePollingRate"
                        Case "OPCUA IdType"
                            FinalListOfFields(NewIndex) = "OPCUAIdType"
                        Case "OPCUA NodeID"
                            FinalListOfFields(NewIndex) = "OPCUANodeID"
                        Case "OPCUA Namespace"
                            FinalListOfFields(NewIndex) = "OPCUANamespace"
                        Case "OPCUA Register NodeID"
                            FinalListOfFields(NewIndex) = "OPCUARegisterNodeID"
                        Case "OPCUA Queue Size"
                            FinalListOfFields(NewIndex) = "OPCUAQueueSize"
                        Case "OPCUA Discard Oldest"
                            FinalListOfFields(NewIndex) = "OPCUADiscardOldest"
                        Case "OPCUA Sampling Interval"
                            FinalListOfFields(NewIndex) = "OPCUASamplingInterval"
                        Case "OPCUA Data Change Trigger"
                            FinalListOfFields(NewIndex) = "OPCUADataChangeTrigger"
                        Case "OPCUA Deadband Type"
                            FinalListOfFields(NewIndex) = "OPCUADeadbandType"
                        Case "OPCUA Deadband"
                            FinalListOfFields(NewIndex) = "OPCUADeadband"
                        Case "OPCUA Structure Conversion"
                            FinalListOfFields(NewIndex) = "OPCUAStructureConversion"
                        Case "Source"
                            FinalListOfFields(NewIndex) = "ParameterSource"
                        Case "OPC Item"
                            FinalListOfFields(NewIndex) = "OPCItem"
                        Case "Is Trend Point"
                            FinalListOfFields(NewIndex) = "IsTrendPoint"
                        Case "Desc"
                            FinalListOfFields(NewIndex) = "Desc"
                        Case "Units"
                            FinalListOfFields(NewIndex) = "Units"
                        Case "Document"
                            FinalListOfFields(NewIndex) = "Document"
                        Case "TagID"
                            FinalListOfFields(NewIndex) = "TagID"
                        Case "OPC Update Rate"
                            FinalListOfFields(NewIndex) = "OPCUpdateRate"
                        Case "SimulationRate"
                            FinalListOfFields(NewIndex) = "SimulationRate"
                        Case "SimulationType"
                            FinalListOfFields(NewIndex) = "SimulationType"
                        Case "EnableBitmask"
                            FinalListOfFields(NewIndex) = "EnableBitmask"
                        Case "BitmaskCompress"
                            FinalListOfFields(NewIndex) = "BitmaskCompress"
                        Case "Bitmask"
                            FinalListOfFields(NewIndex) = "Bitmask"
                        Case "Gain"
                            FinalListOfFields(NewIndex) = "Gain"
                        Case "Offset"
                            FinalListOfFields(NewIndex) = "Offset"
                        Case "High Range"
                            FinalListOfFields(NewIndex) = "HighRange"
                        Case "Low Range"
                            FinalListOfFields(NewIndex) = "LowRange"
                        Case "Limit Writes"
                            FinalListOfFields(NewIndex) = "LimitWrites"
                        Case "Latch Enable"
                            FinalListOfFields(NewIndex) = "LatchEnable"
                        Case "Out Of Range"
                            FinalListOfFields(NewIndex) = "OutOfRange"
                        Case "Read Only Value"
                            FinalListOfFields(NewIndex) = "ReadOnlyValue"
                        Case "Write Only Value"
                            FinalListOfFields(NewIndex) = "WriteOnlyValue"
                    End Select
                    ' NewIndex moves only for non-Tag columns, so NewListOfFields,
                    ' FinalListOfFields and the per-row values stay aligned position by position.
                    NewIndex += 1
                End If
            Next index
            Dim MessageString As String = "? Tags Imported Successfully"
            Dim stb_ErrorTags As New StringBuilder
            Dim TagsAdded As Integer = 0
            Dim TagsUpdated As Integer = 0
            Dim stbTagName As New StringBuilder
            Dim CurrentTimeStamp As DateTime
            ' One timestamp is taken before the loop and shared by every row, either UTC or local
            ' time depending on TimeStampIsUTC.
            If TimeStampIsUTC Then
                CurrentTimeStamp = Date.UtcNow
            Else
                CurrentTimeStamp = Date.Now
            End If

            For ValueIndex As Integer = 0 To (ValuesCount - 1)
                Dim TagName As String
                ' Each column array is indexed by row. A blank tag name skips the row without
                ' counting it as an error.
                TagName = CStr(CType(ListOfValueArrays(TagNameIndex), Object())(ValueIndex))
                If TagName <> "" Then
                    ' The parent group is put in front of the name, so parent "Plant" and name
                    ' "Line1.Temp" give "Plant.Line1.Temp".
                    If ParentGroupName <> "" Then
                        TagName = ParentGroupName & "." & TagName
                    End If
                    ' The last dot-separated segment becomes TagName, and stbTagName keeps the
                    ' group path. For "Plant.Line1.Temp" (16 characters), TagName is "Temp" and
                    ' Remove(16-4-1=11, 5) leaves "Plant.Line1".
                    Dim SingleTagNameSplit() As String = TagName.Split(".")
                    If SingleTagNameSplit.GetLength(0) > 1 Then
                        ' stbTagName is reused for every row, so it is cleared before each name is
                        ' written into it.
                        stbTagName.Length = 0
                        stbTagName.Append(TagName)
                        TagName = SingleTagNameSplit.GetValue(SingleTagNameSplit.GetLength(0) - 1).ToString
                        stbTagName.Remove((stbTagName.Length - TagName.Length - 1), TagName.Length + 1)
                    Else
                        stbTagName.Length = 0
                    End If
                    Dim TagObject As ClassTag = Nothing
                    Dim NewTagAdded As Boolean = False
                    Dim GroupObject As ClassGroup
                    ' An empty group path means the tag goes directly in BaseGroup.
                    If stbTagName.Length = 0 Then
                        GroupObject = BaseGroup
                    Else
                        GroupObject = OASTagGroups.GetGroupFromBase(stbTagName.ToString)
                    End If
                    ' When the path is not found, each segment is looked up or added under the
                    ' previous one, starting from BaseGroup. GroupObject ends at the deepest
                    ' group, or at Nothing if an add fails. TagObject stays Nothing, so the tag is
                    ' added next.
                    If GroupObject Is Nothing Then
                        Dim CurrentGroup As ClassGroup = BaseGroup
                        For Index As Integer = 0 To SingleTagNameSplit.GetLength(0) - 2
                            GroupObject = CurrentGroup.GetGroup(SingleTagNameSplit.GetValue(Index).ToString)
                            If GroupObject Is Nothing Then
                                CurrentGroup.AddGroup(SingleTagNameSplit.GetValue(Index).ToString)
                                GroupObject = CurrentGroup.GetGroup(SingleTagNameSplit.GetValue(Index).ToString)
                                If GroupObject Is Nothing Then
                                    Exit For
                                End If
                            End If
                            CurrentGroup = GroupObject
                        Next Index
                    Else
                        ' An exception from GetTag is treated as "tag not present", so the row
                        ' falls through to being added.
                        Try
                            TagObject = GroupObject.GetTag(TagName)
                        Catch ex As Exception
                            TagObject = Nothing
                        End Try
                    End If


                    ' The tag is created through SecureAddTag with the same credentials and then
                    ' looked up again. It counts as added only if that lookup finds it.
                    If TagObject Is Nothing AndAlso Not GroupObject Is Nothing Then
                        '  Add a New Tag
                        SecureAddTag(SecUserName, SecPasswordEncrypted, TagName, stbTagName.ToString, True, False)
                        TagObject = GroupObject.GetTag(TagName)
                        If TagObject IsNot Nothing Then
                            TagsAdded += 1
                            NewTagAdded = True
                        End If
                    End If

                    ' Names that could not be found or created are gathered into a comma-separated
                    ' list for the error message.
                    If TagObject Is Nothing Then
                        If stb_ErrorTags.Length = 0 Then
                            stb_ErrorTags.Append(TagName)
                        Else
                            stb_ErrorTags.Append(", " & TagName)
                        End If
                    Else
                        ' New tags always receive the row's values. Existing tags are rewritten
                        ' only when Overwrite is set.
                        If NewTagAdded Or Overwrite Then
                            ' NewIndex is reused here to gather this row's value from every column
                            ' except Tag, in the same order as the field arrays.
                            ' NewListOfValueArrays is overwritten on each row.
                            NewIndex = 0
                            For Index As Integer = 0 To (NewCount - 1)
                                If Index <> TagNameIndex Then
                                    NewListOfValueArrays(NewIndex) = CType(ListOfValueArrays(Index), Object())(ValueIndex)
                                    NewIndex += 1
                                End If
                            Next Index
                            ' One tag is written per call, hence the count of 1, using the shared
                            ' timestamp.
                            SecureSetTag_Parameter_Values(SecUserName, SecPasswordEncrypted, NewListOfFields, FinalListOfFields, NewListOfValueArrays, TagName, stbTagName.ToString, 1, True, CurrentTimeStamp, False)
                            ' TagsUpdated counts only tags that already existed and were
                            ' overwritten. Tags added in this row were already counted as added.
                            If Not NewTagAdded Then
                                TagsUpdated += 1
                            End If
                        End If
                    End If
                End If
            Next ValueIndex
            ' Example message: "3 Tags Added 2 Tags Updated".
            MessageString = TagsAdded.ToString & " Tags Added " & TagsUpdated.ToString & " Tags Updated"
            ' "Success" only when every non-blank name resolved to a tag. Transaction and
            ' OPCUATracking logging happen only on this path.
            If stb_ErrorTags.Length = 0 Then
                ReturnArray(0) = "Success"
                ReturnArray(1) = MessageString
                If m_LogTransactionsConfig Then
                    LogTransaction(TagsAdded.ToString & " Tags Added " & TagsUpdated.ToString & " Tags Updated by User: " & SecUserName)
                End If
                If OPCUATracking Then
                    LogCustomString("OPCUATracking", TagsAdded.ToString & " Tags Added " & TagsUpdated.ToString & " Tags Updated by User: " & SecUserName)
                End If
                Return ReturnArray
            Else
                ' The error message still includes the added and updated counts, because earlier
                ' rows are already applied and are not undone.
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Errors in adding tags:" & stb_ErrorTags.ToString & vbCrLf & MessageString
            End If
        Catch ex As Exception
            ' Any exception, such as a failed cast of the packed array, becomes an "Error" result
            ' with the exception text.
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Exception: " & ex.Message
        End Try
        Return ReturnArray
    End Function


    ''' <summary>
    ''' Only the AddTag right is needed. On success, NewTagName is logged under the user's name when
    ''' transaction logging or OPCUATracking is on.
    ''' </summary>
    Friend Shared Function SecureDuplicateTag(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal NewTagName As String, ByVal OldTagName As String, ByVal Version As Int16, ByVal CallDirectly As Boolean) As Result_And_ErrorString
        Try

            Dim ErrorString As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTag", ErrorString, False) Then
                Return New Result_And_ErrorString With {.ErrorString = "Invalid Security Access for Adding Tag" & vbCrLf & vbCrLf & ErrorString}
            End If

            ' localDuplicateTag does the name checks and chooses whether the copy runs directly or
            ' through the configuration queue.
            Dim localResults As Result_And_ErrorString = localDuplicateTag(NewTagName, OldTagName, Version, CallDirectly)
            ' Logging happens only when the copy succeeded, so refused or failed requests leave no
            ' transaction entry.
            If m_LogTransactionsConfig AndAlso localResults.Success Then
                OASLogs.LogTransaction("Tag: " & NewTagName & " added by User: " & SecUserName)
            End If
            If OPCUATracking AndAlso localResults.Success Then
                LogCustomString("OPCUATracking", "Tag: " & NewTagName & " added by User: " & SecUserName)
            End If
            Return localResults
        Catch ex As Exception
            ' Any exception becomes a failed Result_And_ErrorString that carries the message, so
            ' callers never see it thrown.
            If m_LogErrors Then
                LogError("Tags: SecureAddTag: Main Exception: " & ex.Message)
            End If
            Return New Result_And_ErrorString With {.ErrorString = "Error Adding Tag" & vbCrLf & vbCrLf & ex.Message}
        End Try
    End Function
    ''' <summary>
    ''' The copy is refused when either name is blank or when the upper-cased new name equals
    ''' RemoteSCADAHostingStringUpperCase. The whole name is compared, not a substring.
    ''' </summary>
    Private Shared Function localDuplicateTag(ByVal NewTagName As String, ByVal OldTagName As String, ByVal Version As Int16, ByVal CallDirectly As Boolean) As Result_And_ErrorString
        Try
            If NewTagName = "" Then
                Return New Result_And_ErrorString With {.ErrorString = "Could not Add Tag, New Tag Name is Blank"}
            End If
            If OldTagName = "" Then
                Return New Result_And_ErrorString With {.ErrorString = "Could not Add Tag, Old Tag Name is Blank"}
            End If
            If NewTagName.ToUpper = RemoteSCADAHostingStringUpperCase Then
                Return New Result_And_ErrorString With {.ErrorString = "Cannot Add Tag with Tag Name that contains " & RemoteSCADAHostingStringUpperCase}
            End If

            ' The copy runs on this thread when the caller asks for it or when m_Stopped is set.
            ' Otherwise it goes through the configuration queue, so that tag changes are applied
            ' in queue order.
            If CallDirectly Or m_Stopped Then
                Return localDuplicateTagProcess(NewTagName, OldTagName, Version)
            Else
                ' The request is packed as {new name, old name, version} under the name
                ' "localDuplicateTag", with a fresh GUID that keys the reply.
                Dim localArrayOfValues() As Object = {NewTagName, OldTagName, Version}
                Dim tempGUID As String = Guid.NewGuid.ToString
                ' The queue is locked while enqueueing because other callers add to it at the same
                ' time.
                SyncLock m_TagConfigQueue
                    m_TagConfigQueue.Enqueue(New ClassNameAndObject("localDuplicateTag", localArrayOfValues, tempGUID))
                End SyncLock
                ' The calling thread checks every 50 ms, with no timeout, until a reply keyed by
                ' its GUID appears in m_TagConfigResponses.
                Do
                    Thread.Sleep(50)
                Loop Until m_TagConfigResponses.ContainsKey(tempGUID)
                Dim localObject As ClassNameAndObject = CType(m_TagConfigResponses(tempGUID), ClassNameAndObject)
                ' The reply is removed once read, so m_TagConfigResponses does not keep finished
                ' entries.
                m_TagConfigResponses.Remove(tempGUID)
                Return CType(localObject.Value, Result_And_ErrorString)
            End If

        Catch ex As Exception
            ' Exceptions here, including a failed cast of the queued reply, give a generic failure
            ' result and are logged only when m_LogErrors is on.
            If m_LogErrors Then
                LogError("Tags: localAddTag: Main Exception: " & ex.Message)
            End If
            Return New Result_And_ErrorString With {.ErrorString = "Error adding Tag"}
        End Try
    End Function
#End Region


End Class
