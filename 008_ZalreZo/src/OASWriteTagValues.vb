' Applies batches of tag writes, sending each tag either to a locally held tag in OASTags or to
' the client tags. A shared cache of parsed ClassTagParameterPaths picks the route for each name.
' Local tags go through WriteTag_Parameter_ValueWithGuid, with an optional read-modify-write of a
' single bit before it and a queued operator event after it. Client tags are collected and passed
' to OASClientTags.AllClientTags.WriteValues in one call after the loop. The first method reports
' a result per write by guid and index and forwards operator credentials. The second adds
' per-write timestamps, descriptions, priorities and groups to the events.
Imports AutomatedSolutions.ASCommStd
Imports System.Math
Imports System.Management
Imports System.Threading.Thread
Imports BrateRa.OASDriverDeclarations
Imports BrateRa.OASDriverErrorCodes
Imports System.Globalization
Imports System.Linq.Expressions
Imports ZalreZo.ModuleOPCEndPoints
Imports NormeTra.UaClient
Imports System.Xml.Serialization
Imports NormeTra.UaBase
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Imports Newtonsoft

Partial Friend Class FENREVELWriteTagValues


    ''' <summary>
    ''' Shared cache from the tag string as given by the caller to its parsed
    ''' ClassTagParameterPaths, so each distinct name is parsed once and reused by later calls of
    ''' either method. Lookups and inserts are done under SyncLock on this dictionary.
    ''' </summary>
    Private Shared m_TagParameterPaths As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Every array is read at the position of the tag in Tags, so each one must have at least as
    ''' many entries as Tags. Outcomes are reported per write through SetWriteTagsResult rather than
    ''' returned, keyed by the WriteTagGuids and WriteIndexes entry at that position.
    ''' </summary>
    Friend Shared Sub WriteTagValuesWithResultWithTimestampsProcess(OperatorNames() As String, EncryptedPasswords() As String, Tags() As String, Values() As Object, TimeStamps() As DateTime, WriteIndexes() As Integer, WriteTagGuids() As String, ByVal LockDriverInterfaceWriteQueue As Boolean)

        Try

            ' Records the step reached; after an exception its value shows how far the last run
            ' got.
            m_LastIndexInProcessValuesStep29 = 0
            Dim ArrayLength = Tags.GetLength(0)
            Dim TagNameInArray As String
            Dim Tag As ClassTag
            Dim CurrentIndex As Integer = 0
            Dim TagIsLocal As Boolean
            Dim TagParameterPaths As ClassTagParameterPaths

            'Final list of non local tag values or closed OPC client tags (not currently being scanned)
            Dim AllClientTagsList As New List(Of String)
            Dim AllClientValuesList As New List(Of Object)
            Dim AllOperatorNamesList As New List(Of String)
            Dim AllEncryptedPasswordList As New List(Of String)

            Dim CurrentDateTime As DateTime = Date.Now
            ' Batch time used as the time of every operator event queued by this method, in UTC
            ' when TimeStampIsUTC is set. The write itself still uses the caller's TimeStamps
            ' entry.
            If TimeStampIsUTC = True Then
                CurrentDateTime = Date.UtcNow
            Else
                CurrentDateTime = Date.Now
            End If

            m_LastIndexInProcessValuesStep29 = 1

            m_LastIndexInProcessValuesStep29 = 2

            m_LastIndexInProcessValuesStep29 = 4
            For Each TagNameInArray In Tags
                ' The lock is held only for the lookup or insert of one name, so the tag writes
                ' below run outside it.
                SyncLock m_TagParameterPaths
                    If m_TagParameterPaths.ContainsKey(TagNameInArray) = True Then
                        TagParameterPaths = m_TagParameterPaths(TagNameInArray)
                    Else
                        TagParameterPaths = New ClassTagParameterPaths(TagNameInArray)
                        m_TagParameterPaths.Add(TagNameInArray, TagParameterPaths)
                    End If
                End SyncLock
                If TagParameterPaths.IsLocal = True Then
                    TagIsLocal = True
                    Dim PreviousValue As String = "Unknown"


                    m_LastIndexInProcessValuesStep29 = 5

                    m_LastIndexInProcessValuesStep29 = 7
                    If OASTags.m_Tags.ContainsKey(TagParameterPaths.TagNameIncludingGroup) = True Then
                        Tag = OASTags.m_Tags(TagParameterPaths.TagNameIncludingGroup)
                        ' Bit items are written as a whole word, merged into the last word cached
                        ' on the tag. For example, cached 5 (binary 101) with BitIndex 1 and True
                        ' gives 5 Or 2 = 7; BitIndex 0 and False gives 5 And Not 1 = 4.
                        If TagParameterPaths.IsBitItem = True Then
                            ' When neither ready flag is set, the caller's value is passed on
                            ' unchanged as the parameter value.
                            If Tag.Value.LastInt64ForBitWriteReady = True Then
                                Dim TmpValue As Int64 = Tag.Value.LastInt64ForBitWrite
                                If CBool(Values(CurrentIndex)) = True Then
                                    TmpValue = TmpValue Or (CLng(1) << TagParameterPaths.BitIndex)
                                Else
                                    TmpValue = TmpValue And Not (CLng(1) << TagParameterPaths.BitIndex)
                                End If
                                ' The caller's Values array is overwritten, so the write and the
                                ' operator event both carry the merged word rather than the single
                                ' bit.
                                Values(CurrentIndex) = TmpValue
                                ' The cached word is updated at once, so a later bit of the same
                                ' word in this batch builds on this change.
                                Tag.Value.LastInt64ForBitWrite = TmpValue
                            ElseIf Tag.Value.LastUInt64ForBitWriteReady = True Then
                                Dim TmpValue As UInt64 = Tag.Value.LastUInt64ForBitWrite
                                If CBool(Values(CurrentIndex)) = True Then
                                    TmpValue = TmpValue Or (CULng(1) << TagParameterPaths.BitIndex)
                                Else
                                    TmpValue = TmpValue And Not (CULng(1) << TagParameterPaths.BitIndex)
                                End If
                                Values(CurrentIndex) = TmpValue
                                Tag.Value.LastUInt64ForBitWrite = TmpValue
                            End If
                        End If

                        m_LastIndexInProcessValuesStep29 = 9
                        ' The old value is taken before the write so the event text can show both
                        ' the new and the previous value.
                        If EnableAllWritesAsOperatorEvents = True Then
                            If TagParameterPaths.ParameterName = "Value" Then
                                PreviousValue = Tag.Value.ValueString
                            Else
                                Dim TagList() As String = {TagNameInArray}
                                ' Parameters other than Value are read back through SyncReadTags.
                                ' Its result is used as an object array whose element 1 holds the
                                ' values and element 2 holds the error codes.
                                Dim OldObjects = OASTags.SyncReadTags("INTERNAL_ACCESS_KEY_PLACEHOLDER", "", TagList, False, True)
                                If IsNothing(OldObjects) = False Then
                                    Dim RawTuple As Object() = OldObjects
                                    Dim OldObjectsArray() As Object = RawTuple(1)
                                    Dim errorCodes() As Integer = RawTuple(2)

                                    ' Only one tag was requested, so only the first code is
                                    ' checked; any non-zero code leaves PreviousValue as
                                    ' "Unknown".
                                    If errorCodes(0) = 0 Then
                                        PreviousValue = (OldObjectsArray(0)).ToString
                                    End If
                                End If
                            End If
                        End If
                    Else
                        Tag = Nothing
                        If OASLogs.m_LogErrors = True Then
                            OASLogs.LogError("WriteTagValuesWithResultProcess: Tag does not exist Tag: " + TagParameterPaths.FullTagPath)
                        End If
                        TagIsLocal = False
                        ' A missing local tag is reported with code 8 and not written. The loop
                        ' then goes on with the next tag.
                        SetWriteTagsResult(True, WriteTagGuids(CurrentIndex), WriteIndexes(CurrentIndex), 8)
                    End If

                    If TagIsLocal = True Then
                        m_LastIndexInProcessValuesStep29 = 11

                        ' UseValueTime makes the write take the caller's timestamp. The guid and
                        ' index let the write report its own result through the write-tags result
                        ' path.
                        WriteTag_Parameter_ValueWithGuid(TagParameterPaths.ParameterName, Values(CurrentIndex), Tag, TimeStamps(CurrentIndex), New WriteTagOptions With {.LockDriverInterfaceWriteQueue = LockDriverInterfaceWriteQueue, .UseWriteTagsResult = True, .writeTagsIndex = WriteIndexes(CurrentIndex), .writeTagsGuid = WriteTagGuids(CurrentIndex), .UseValueTime = True})
                    End If


                    If EnableAllWritesAsOperatorEvents = True Then
                        If TagIsLocal = True Then
                            m_LastIndexInProcessValuesStep29 = 12

                            Try
                                Dim NewDouble As Double
                                ' Numeric part of the event; any value that is not numeric, or
                                ' fails to convert, is recorded as 0.
                                If CheckIfDouble(CStr(Values(CurrentIndex))) = True Then
                                    Try
                                        NewDouble = Convert.ToDouble(Values(CurrentIndex))
                                    Catch
                                        NewDouble = 0
                                    End Try
                                Else
                                    NewDouble = 0
                                End If

                                ' A Nothing value appears as empty text; any exception here is
                                ' logged and drops only this event.
                                Dim newAlarmToProcess As New ClassAlarmToProcess(TagNameInArray + "_OperatorEvent", "Operator Event", "Operator Events", 0, OperatorNames(CurrentIndex) + " requested change: " + TagNameInArray + " : " + Convert.ToString(Values(CurrentIndex)) + " Previous Value: " + PreviousValue, True, NewDouble, CurrentDateTime, 0, False, True)

                                ' The queue is locked on itself around Enqueue, the same way as
                                ' the other enqueue in this class.
                                SyncLock OASAlarms.AlarmsToProcessQueue
                                    OASAlarms.AlarmsToProcessQueue.Enqueue(newAlarmToProcess)
                                End SyncLock
                            Catch ex As Exception
                                If OASLogs.m_LogErrors Then OASLogs.LogError("WriteTagValuesWithResultWithTimestampsProcess: Operator event not queued Tag: " + TagNameInArray + " : " + ex.Message)
                            End Try

                        End If

                    End If
                Else


                    m_LastIndexInProcessValuesStep29 = 13


                    ' The four lists are always appended together, so position i in each still
                    ' refers to the same write when they become arrays.
                    AllClientTagsList.Add(TagNameInArray)
                    AllClientValuesList.Add(Values(CurrentIndex))
                    AllOperatorNamesList.Add(OperatorNames(CurrentIndex))
                    AllEncryptedPasswordList.Add(EncryptedPasswords(CurrentIndex))
                    ' Success is recorded when the write is queued for the client tags, before
                    ' WriteValues runs, so a later failure there is not reflected in this result.
                    SetWriteTagsResult(True, WriteTagGuids(CurrentIndex), WriteIndexes(CurrentIndex), 0)
                End If
                CurrentIndex = CurrentIndex + 1
            Next

            m_LastIndexInProcessValuesStep29 = 14
            ' WriteValues is only called when at least one tag took the client route.
            If AllClientTagsList.Count > 0 Then
                m_LastIndexInProcessValuesStep29 = 15

                OASClientTags.AllClientTags.WriteValues(AllOperatorNamesList.ToArray, AllEncryptedPasswordList.ToArray, AllClientTagsList.ToArray(), AllClientValuesList.ToArray())
            End If
            m_LastIndexInProcessValuesStep29 = 22

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ModuleCommon: WriteTagValuesWithGuidProcess: Main Exception: " + ex.Message)
            End If

        End Try


    End Sub

    ''' <summary>
    ''' Same routing as the method above but without per-write result reporting or credentials.
    ''' IncludeTimeStamps decides, per tag, whether TimeStamps is used, and Descriptions, Priorities
    ''' and Groups shape the operator event.
    ''' </summary>
    Friend Shared Sub WriteTagValuesProcess(OperatorNames() As String, Tags() As String, Values() As Object, IncludeTimeStamps() As Boolean, TimeStamps() As Date, Descriptions() As String, Priorities() As Integer, Groups() As String, IncludeQualities() As Boolean, OPCQualities() As Short, ByVal LockDriverInterfaceWriteQueue As Boolean)

        Try

            Dim ArrayLength = Tags.GetLength(0)
            Dim TagNameInArray As String


            Dim CurrentIndex As Integer = 0
            Dim TagIsLocal As Boolean

            'Final list of non local tag values or closed OPC client tags (not currently being scanned)
            Dim AllClientTagsList As New List(Of String)
            Dim AllClientValuesList As New List(Of Object)

            Dim ValueToWrite As Object
            Dim TimeToWrite As Date

            Dim CurrentDateTime As DateTime
            If TimeStampIsUTC = True Then
                CurrentDateTime = Date.UtcNow
            Else
                CurrentDateTime = Date.Now
            End If

            ' Unlike the method above, the cache lock is held for the whole loop, including the
            ' tag writes, the SyncReadTags calls and the event enqueues.
            SyncLock m_TagParameterPaths

                For Each TagNameInArray In Tags
                    Dim Tag As ClassTag
                    Dim TagParameterPaths As ClassTagParameterPaths

                    ' Reset for each tag; every failure path below clears it so that tag is not
                    ' written and gets no event.
                    TagIsLocal = True
                    If m_TagParameterPaths.ContainsKey(TagNameInArray) = True Then
                        TagParameterPaths = m_TagParameterPaths(TagNameInArray)
                    Else
                        TagParameterPaths = New ClassTagParameterPaths(TagNameInArray)
                        m_TagParameterPaths.Add(TagNameInArray, TagParameterPaths)
                    End If
                    If TagParameterPaths.IsLocal = True Then
                        Dim PreviousValue As String = "Unknown"

                        ' Direct OPC items are not written here, get no event and are not added to
                        ' the client lists, since that branch is only taken for non-local tags.
                        If TagParameterPaths.IsDirectOPC = True Then
                            TagIsLocal = False
                        Else

                            If OASTags.m_Tags.ContainsKey(TagParameterPaths.TagNameIncludingGroup) = True Then
                                ' An exception while merging a bit or reading the previous value
                                ' is logged as a missing tag, and that tag is skipped.
                                Try
                                    Tag = OASTags.m_Tags(TagParameterPaths.TagNameIncludingGroup)
                                    If TagParameterPaths.IsBitItem = True Then
                                        If Tag.Value.LastInt64ForBitWriteReady = True Then
                                            Dim TmpValue As Int64 = Tag.Value.LastInt64ForBitWrite
                                            If CBool(Values(CurrentIndex)) = True Then
                                                TmpValue = TmpValue Or (CLng(1) << TagParameterPaths.BitIndex)
                                            Else
                                                TmpValue = TmpValue And Not (CLng(1) << TagParameterPaths.BitIndex)
                                            End If
                                            Values(CurrentIndex) = TmpValue
                                            Tag.Value.LastInt64ForBitWrite = TmpValue
                                        ElseIf Tag.Value.LastUInt64ForBitWriteReady = True Then
                                            Dim TmpValue As UInt64 = Tag.Value.LastUInt64ForBitWrite
                                            If CBool(Values(CurrentIndex)) = True Then
                                                TmpValue = TmpValue Or (CULng(1) << TagParameterPaths.BitIndex)
                                            Else
                                                TmpValue = TmpValue And Not (CULng(1) << TagParameterPaths.BitIndex)
                                            End If
                                            Values(CurrentIndex) = TmpValue
                                            Tag.Value.LastUInt64ForBitWrite = TmpValue
                                        End If

                                    End If

                                    ' The previous value is captured before the write, so the
                                    ' event shows the value the tag had before this change.
                                    If EnableAllWritesAsOperatorEvents = True Then
                                        If TagParameterPaths.ParameterName = "Value" Then
                                            PreviousValue = Tag.Value.ValueString
                                        Else
                                            Dim TagList() As String = {TagNameInArray}
                                            Dim OldObjects = OASTags.SyncReadTags("INTERNAL_ACCESS_KEY_PLACEHOLDER", "", TagList, False, True)
                                            If IsNothing(OldObjects) = False Then
                                                Dim RawTuple As Object() = OldObjects
                                                Dim OldObjectsArray() As Object = RawTuple(1)
                                                Dim errorCodes() As Integer = RawTuple(2)

                                                If errorCodes(0) = 0 Then
                                                    PreviousValue = (OldObjectsArray(0)).ToString
                                                End If
                                            End If
                                        End If
                                    End If

                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        OASLogs.LogError("WriteTagValuesProcess: Tag does not exist Tag: " + TagParameterPaths.FullTagPath)
                                    End If
                                    TagIsLocal = False
                                    Tag = Nothing
                                End Try
                            Else
                                If OASLogs.m_LogErrors = True Then
                                    OASLogs.LogError("WriteTagValuesProcess: Tag does not exist Tag: " + TagParameterPaths.FullTagPath)
                                End If
                                TagIsLocal = False
                            End If

                            If TagIsLocal = True Then
                                ValueToWrite = Values(CurrentIndex)
                                TimeToWrite = TimeStamps(CurrentIndex)
                                ' The tag is written with the caller's timestamp when
                                ' IncludeTimeStamps is set. TimeToWrite also sets the event time:
                                ' that timestamp, otherwise the batch time.
                                WriteTag_Parameter_ValueWithGuid(TagParameterPaths.ParameterName, ValueToWrite, Tag, TimeToWrite, New WriteTagOptions With {.LockDriverInterfaceWriteQueue = LockDriverInterfaceWriteQueue, .UseValueTime = IncludeTimeStamps(CurrentIndex)})
                                ' After the write, tags without their own timestamp get the batch
                                ' time, which then becomes the event time.
                                If IncludeTimeStamps(CurrentIndex) = False Then
                                    TimeToWrite = CurrentDateTime

                                End If
                            End If
                        End If

                        If TagIsLocal = True Then
                            ' A Nothing value produces no operator event.
                            If ValueToWrite IsNot Nothing Then

                                ' Despite its name, this holds the newly written value as text; it
                                ' is followed in the message by PreviousValue.
                                Dim PreviousValueForAlarm As String
                                Try
                                    PreviousValueForAlarm = Convert.ToString(ValueToWrite)
                                Catch ex As Exception
                                    PreviousValueForAlarm = ""
                                End Try

                                Dim NewDouble As Double
                                Try
                                    ' Strings containing "." are parsed with en-US rules, so
                                    ' "12.5" gives 12.5 whatever the current culture is. Other
                                    ' strings and other types use the current culture, and any
                                    ' failure gives 0.
                                    If ValueToWrite.GetType Is GetType(String) Then
                                        If CType(ValueToWrite, String).Contains(".") = True Then
                                            Dim FormatProvider As IFormatProvider = New CultureInfo("en-US", True)
                                            NewDouble = Convert.ToDouble(ValueToWrite, FormatProvider)
                                        Else
                                            NewDouble = Convert.ToDouble(ValueToWrite)
                                        End If
                                    Else
                                        NewDouble = Convert.ToDouble(ValueToWrite)
                                    End If
                                Catch ex As Exception
                                    NewDouble = 0
                                End Try

                                Try
                                    ' Any exception while building or queuing the event is
                                    ' swallowed, so only that event is lost and the batch goes on.
                                    Dim newAlarmToProcess As New ClassAlarmToProcess(TagNameInArray + "_OperatorEvent", "Operator Event", Groups(CurrentIndex), Priorities(CurrentIndex), OperatorNames(CurrentIndex) + " requested change: " + Descriptions(CurrentIndex) + " : " + PreviousValueForAlarm + " Previous Value: " + PreviousValue, True, NewDouble, TimeToWrite, 0, False, True)

                                    SyncLock OASAlarms.AlarmsToProcessQueue
                                        OASAlarms.AlarmsToProcessQueue.Enqueue(newAlarmToProcess)
                                    End SyncLock
                                Catch
                                End Try
                            End If

                        End If

                    Else
                        ' Only the tag and value are kept for client tags; the other per-write
                        ' fields are not used on this route.
                        AllClientTagsList.Add(TagNameInArray)
                        AllClientValuesList.Add(Values(CurrentIndex))

                    End If
                    CurrentIndex = CurrentIndex + 1
                Next
            End SyncLock

            If AllClientTagsList.Count > 0 Then
                m_LastIndexInProcessValuesStep29 = 15
                ' The two-argument WriteValues call passes no operator names or passwords.
                OASClientTags.AllClientTags.WriteValues(AllClientTagsList.ToArray(), AllClientValuesList.ToArray())
            End If

        Catch ex As Exception
            ' Any exception ends the loop early and skips the client write. Tags already written
            ' stay written.
            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ModuleCommon: WriteTagValuesProcess: Main Exception: " + ex.Message)
            End If
        End Try
    End Sub

End Class
