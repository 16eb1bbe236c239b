' Mirrors tag values and their alarm-related settings into up to three files that share one base
' path and name and differ by their ".bin", ".txt" and ".xml" extensions, driven by a shared
' one-second timer that calls ProcessDataSourceFiles. Callers change which tags each format holds
' by enqueuing ClassConfigData actions on m_ConfigToDataSourceFilesInCPU, which each tick drains
' and applies to three shared dictionaries under their locks. For each non-empty dictionary the
' tick then reads its file into a collection keyed by "tag.property", merges in values from
' memory, rewrites the file when something changed, raises or clears a directory alarm on
' transitions, and hands file values back to the tag entries.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml
''' <summary>
''' Every member is Shared, so the state is process-wide and the class is used without instances.
''' The timer field is created when the shared fields are initialized, and it then fires after 1000
''' ms and every 1000 ms after that.
''' </summary>
Public Class FENREVELFileDataSource
#Region "Variables Declaration"
    ' use a Timer to process the Data Source files. This gives a more
    ' consistent timing than just sleeping after the update is complete.
    Private Shared ProcessDataSourceFilesTimer As New System.Threading.Timer(AddressOf ProcessDataSourceFiles, Nothing, 1000, 1000)
    ''' <summary>
    ''' Busy flag for one run. It is set at the start of a run and reset at the end, and a tick that
    ''' finds it set returns at once, so the next tick does not re-enter a slow file pass.
    ''' </summary>
    Private Shared m_InProcessDataSourceFiles As Boolean = False
    ''' <summary>
    ''' Each of the three alarm flags records whether the "directory does not exist" alarm for its
    ''' format was last raised. This is why the raise and the clear are each enqueued once per
    ''' transition instead of on every tick.
    ''' </summary>
    Private Shared m_FileDataSourceBinaryInAlarm As Boolean ' Binary File Data Source is in alarm
    Private Shared m_FileDataSourceTextInAlarm As Boolean ' Text File Data Source is in alarm
    Private Shared m_FileDataSourceXMLInAlarm As Boolean ' XML File Data Source is in alarm
    ''' <summary>
    ''' The path is joined to the file name with no separator added. The companion field below is
    ''' what Directory.Exists checks when a file is absent, so the two fields must name the same
    ''' folder.
    ''' </summary>
    Friend Shared FileDataSourcePath As String ' path for Data Source files
    Friend Shared FileDataSourcePathWithoutSeparator As String ' path for Data Source files without the last "\" 
    ''' <summary>
    ''' Each dictionary is keyed by the tag key passed in an add action, and each value is a
    ''' ClassFileDataSource held as Object and cast back when read. Code here locks each dictionary
    ''' on the dictionary itself, and the configuration step takes the three locks in binary, text,
    ''' XML order.
    ''' </summary>
    Friend Shared hashTableOfUpdateFileBinaryValue As New Dictionary(Of String, Object)
    Friend Shared hashTableOfUpdateFileTextValue As New Dictionary(Of String, Object)
    Friend Shared hashTableOfUpdateFileXMLValue As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Work queue of ClassConfigData items. The Action string of each item picks a Case in
    ''' ProcessDataSourceFiles, and its Value carries either a key or a key-and-parameter array. The
    ''' queue is locked on itself while it is drained.
    ''' </summary>
    Friend Shared m_ConfigToDataSourceFilesInCPU As New System.Collections.Queue
    ''' <summary>
    ''' Base name shared by all three files. It follows FileDataSourcePath, and ".bin", ".txt" or
    ''' ".xml" is appended for each format.
    ''' </summary>
    Friend Shared FileDataSourceFileName As String = "FENREVELTagValues"
    ''' <summary>
    ''' Group passed with each of the three directory alarms: FileBinaryAlarm, FileTextAlarm and
    ''' FileXMLAlarm.
    ''' </summary>
    Friend Shared FileDataSourceAlarmGroup As String = "FileDataSource"
#End Region 'Variables Declaration
#Region "File Data Source"
    ''' <summary>
    ''' Timer callback; the state argument is unused. A run has fixed phases: apply queued
    ''' configuration actions, log a path or file-name change once, then handle binary, text and XML
    ''' in turn, skipping each format whose dictionary is empty. For example, with only a text tag
    ''' registered, the binary and XML sections are skipped and only the ".txt" file is read,
    ''' merged, possibly rewritten and fed back. Exceptions inside the outer Try are swallowed.
    ''' </summary>
    Friend Shared Sub ProcessDataSourceFiles(state As Object)
        ' Outside runtime the tick returns before any work, and queued actions stay in the queue
        ' until a later tick runs in runtime.
        If Not FENREVELRuntime.m_InRuntime Then Return
        Try
            ' With no registered tags and no queued actions there is nothing to read or write, so
            ' the tick ends before setting the busy flag.
            If hashTableOfUpdateFileBinaryValue.Count < 1 And hashTableOfUpdateFileTextValue.Count < 1 And hashTableOfUpdateFileXMLValue.Count < 1 And m_ConfigToDataSourceFilesInCPU.Count < 1 Then Return
            If m_InProcessDataSourceFiles Then Return
            m_InProcessDataSourceFiles = True
            ' Counts the runs that get past both guards. The counter lives in FENREVELProcess and
            ' is not decremented here.
            FENREVELProcess.ThreadCountProcessDataSourceFiles += 1
            Dim ConfigToDataSourceFilesCount As Integer
            Dim tempArrayOfConfigData() As ClassConfigData

            ' The queue is copied into an array and cleared while locked, and the copy is applied
            ' later under the dictionary locks. Producers therefore wait only for the copy, and
            ' actions are applied in the order they were enqueued. When the queue is empty the
            ' count stays 0 and the apply block is skipped.
            If m_ConfigToDataSourceFilesInCPU.Count > 0 Then
                SyncLock m_ConfigToDataSourceFilesInCPU
                    ConfigToDataSourceFilesCount = m_ConfigToDataSourceFilesInCPU.Count
                    ReDim tempArrayOfConfigData(0 To ConfigToDataSourceFilesCount - 1)
                    m_ConfigToDataSourceFilesInCPU.CopyTo(tempArrayOfConfigData, 0)
                    m_ConfigToDataSourceFilesInCPU.Clear()
                End SyncLock
            End If
            ' These locals are shared by all three format sections, and objR is also the loop
            ' variable of each hand-back loop.
            Dim TagInHash As ClassFileDataSource
            Dim TimeNowForAlarm As DateTime
            Dim FullFileName As String
            Dim objR As ClassSimpleTagValueWithTimestamp
            ' All three dictionary locks are held for the whole batch so that any action can touch
            ' any dictionary. Other code that needs more than one of these locks has to take them
            ' in this same order to avoid a deadlock.
            If ConfigToDataSourceFilesCount > 0 Then
                SyncLock hashTableOfUpdateFileBinaryValue
                    SyncLock hashTableOfUpdateFileTextValue
                        SyncLock hashTableOfUpdateFileXMLValue
                            ' Each action runs in its own Try, so an action whose Value has the
                            ' wrong shape is dropped while later actions still apply. An Action
                            ' string that matches no Case is ignored.
                            For Each objConfig In tempArrayOfConfigData
                                Try
                                    Select Case objConfig.Action
                                        ' Clear actions empty one format's dictionary but leave
                                        ' its file on disk. With an empty dictionary, that
                                        ' format's section is skipped on later ticks.
                                        Case "Clear hashTableOfUpdateFileBinaryValue"
                                            hashTableOfUpdateFileBinaryValue.Clear()
                                        Case "Clear hashTableOfUpdateFileTextValue"
                                            hashTableOfUpdateFileTextValue.Clear()
                                        Case "Clear hashTableOfUpdateFileXMLValue"
                                            hashTableOfUpdateFileXMLValue.Clear()
                                        ' For remove actions, Value is the key string itself, and
                                        ' a key that is not present is ignored; the text and XML
                                        ' cases below work the same way.
                                        Case "RemoveFrom hashTableOfUpdateFileBinaryValue"
                                            Dim tempKey As String = objConfig.Value
                                            If hashTableOfUpdateFileBinaryValue.ContainsKey(tempKey) Then hashTableOfUpdateFileBinaryValue.Remove(tempKey)
                                        Case "RemoveFrom hashTableOfUpdateFileTextValue"
                                            Dim tempKey2 As String = objConfig.Value
                                            If hashTableOfUpdateFileTextValue.ContainsKey(tempKey2) Then hashTableOfUpdateFileTextValue.Remove(tempKey2)
                                        Case "RemoveFrom hashTableOfUpdateFileXMLValue"
                                            Dim tempKey3 As String = objConfig.Value
                                            If hashTableOfUpdateFileXMLValue.ContainsKey(tempKey3) Then hashTableOfUpdateFileXMLValue.Remove(tempKey3)
                                        ' For add actions, Value is a two-element Object array:
                                        ' index 0 is the key and index 1 is the ClassParameter. An
                                        ' existing key keeps its entry and stored properties and
                                        ' only rebinds the callback, the source type and "Value".
                                        ' A new key gets a fresh ClassFileDataSource seeded with
                                        ' the value, timestamp and parameter type.
                                        Case "AddTo hashTableOfUpdateFileBinaryValue"
                                            Dim tempArray() As Object = objConfig.Value
                                            Dim tempObjKey As String = tempArray(0)
                                            Dim tempObjParam As ClassParameter = tempArray(1)
                                            If hashTableOfUpdateFileBinaryValue.ContainsKey(tempObjKey) Then
                                                TagInHash = hashTableOfUpdateFileBinaryValue(tempObjKey)
                                                ' The delegate is rebuilt from the newly supplied
                                                ' parameter, so later file updates reach that object
                                                ' rather than the one that was registered first.
                                                TagInHash.DelegateToUpdateTagValue = New ModuleCommon.DelegateUpdateFileValue(AddressOf tempObjParam.UpdateFileValue)
                                                TagInHash.FileTypeToUse = tempObjParam.ParameterSource
                                                TagInHash.UpdateValueFromTagParamter(tempObjParam.Value, tempObjParam.TimeStamp, "Value", False)
                                            Else
                                                ' For a new entry the value goes to the constructor,
                                                ' which is why only the existing-key path calls
                                                ' UpdateValueFromTagParamter for "Value".
                                                TagInHash = New ClassFileDataSource(tempObjParam.Value, tempObjParam.TimeStamp, tempObjParam.ParameterType, "Value")
                                                TagInHash.DelegateToUpdateTagValue = New ModuleCommon.DelegateUpdateFileValue(AddressOf tempObjParam.UpdateFileValue)
                                                TagInHash.FileTypeToUse = tempObjParam.ParameterSource
                                                hashTableOfUpdateFileBinaryValue.Add(tempObjKey, TagInHash)
                                            End If
                                            ' A plain "Value" parameter stores just that one
                                            ' property. Any other ParameterType also stores the
                                            ' ten alarm-related properties below, each under its
                                            ' own name, and that name later becomes the suffix of
                                            ' the "tag.property" file keys.
                                            If tempObjParam.ParameterType = "Value" Then Continue For 'if value then done
                                            ' Timestamps are shared by group: AlarmEnable and
                                            ' LatchEnable both use AlarmEnableTime, the four daily
                                            ' hour and minute fields use
                                            ' DailyTimeRangeDisableTime, and the three date-range
                                            ' fields use DateRangeDisableTime.
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.AlarmEnable, tempObjParam.AlarmEnableTime, "AlarmEnable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.LatchEnable, tempObjParam.AlarmEnableTime, "LatchEnable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisable, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableStartHour, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableStartHour", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableStartMinute, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableStartMinute", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableEndHour, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableEndHour", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableEndMinute, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableEndMinute", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisable, tempObjParam.DateRangeDisableTime, "DateRangeDisable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisableStart, tempObjParam.DateRangeDisableTime, "DateRangeDisableStart", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisableEnd, tempObjParam.DateRangeDisableTime, "DateRangeDisableEnd", False)

                                        ' Same handling as the binary add, applied to the text
                                        ' dictionary. A key registered in two formats gets a
                                        ' separate ClassFileDataSource in each dictionary.
                                        Case "AddTo hashTableOfUpdateFileTextValue"
                                            Dim tempArray() As Object = objConfig.Value
                                            Dim tempObjKey As String = tempArray(0)
                                            Dim tempObjParam As ClassParameter = tempArray(1)
                                            If hashTableOfUpdateFileTextValue.ContainsKey(tempObjKey) Then
                                                TagInHash = hashTableOfUpdateFileTextValue(tempObjKey)
                                                TagInHash.DelegateToUpdateTagValue = New ModuleCommon.DelegateUpdateFileValue(AddressOf tempObjParam.UpdateFileValue)
                                                TagInHash.FileTypeToUse = tempObjParam.ParameterSource
                                                TagInHash.UpdateValueFromTagParamter(tempObjParam.Value, tempObjParam.TimeStamp, "Value", False)
                                            Else
                                                TagInHash = New ClassFileDataSource(tempObjParam.Value, tempObjParam.TimeStamp, tempObjParam.ParameterType, "Value")
                                                TagInHash.DelegateToUpdateTagValue = New ModuleCommon.DelegateUpdateFileValue(AddressOf tempObjParam.UpdateFileValue)
                                                TagInHash.FileTypeToUse = tempObjParam.ParameterSource
                                                hashTableOfUpdateFileTextValue.Add(tempObjKey, TagInHash)
                                            End If
                                            If tempObjParam.ParameterType = "Value" Then Continue For 'if value then done
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.AlarmEnable, tempObjParam.AlarmEnableTime, "AlarmEnable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.LatchEnable, tempObjParam.AlarmEnableTime, "LatchEnable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisable, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableStartHour, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableStartHour", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableStartMinute, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableStartMinute", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableEndHour, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableEndHour", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableEndMinute, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableEndMinute", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisable, tempObjParam.DateRangeDisableTime, "DateRangeDisable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisableStart, tempObjParam.DateRangeDisableTime, "DateRangeDisableStart", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisableEnd, tempObjParam.DateRangeDisableTime, "DateRangeDisableEnd", False)

                                        ' Same handling again, applied to the XML dictionary.
                                        Case "AddTo hashTableOfUpdateFileXMLValue"
                                            Dim tempArray() As Object = objConfig.Value
                                            Dim tempObjKey As String = tempArray(0)
                                            Dim tempObjParam As ClassParameter = tempArray(1)
                                            If hashTableOfUpdateFileXMLValue.ContainsKey(tempObjKey) Then
                                                TagInHash = hashTableOfUpdateFileXMLValue(tempObjKey)
                                                TagInHash.DelegateToUpdateTagValue = New ModuleCommon.DelegateUpdateFileValue(AddressOf tempObjParam.UpdateFileValue)
                                                TagInHash.FileTypeToUse = tempObjParam.ParameterSource
                                                TagInHash.UpdateValueFromTagParamter(tempObjParam.Value, tempObjParam.TimeStamp, "Value", False)
                                            Else
                                                TagInHash = New ClassFileDataSource(tempObjParam.Value, tempObjParam.TimeStamp, tempObjParam.ParameterType, "Value")
                                                TagInHash.DelegateToUpdateTagValue = New ModuleCommon.DelegateUpdateFileValue(AddressOf tempObjParam.UpdateFileValue)
                                                TagInHash.FileTypeToUse = tempObjParam.ParameterSource
                                                hashTableOfUpdateFileXMLValue.Add(tempObjKey, TagInHash)
                                            End If
                                            If tempObjParam.ParameterType = "Value" Then Continue For 'if value then done
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.AlarmEnable, tempObjParam.AlarmEnableTime, "AlarmEnable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.LatchEnable, tempObjParam.AlarmEnableTime, "LatchEnable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisable, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableStartHour, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableStartHour", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableStartMinute, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableStartMinute", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableEndHour, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableEndHour", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DailyTimeRangeDisableEndMinute, tempObjParam.DailyTimeRangeDisableTime, "DailyTimeRangeDisableEndMinute", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisable, tempObjParam.DateRangeDisableTime, "DateRangeDisable", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisableStart, tempObjParam.DateRangeDisableTime, "DateRangeDisableStart", False)
                                            TagInHash.UpdateValueFromTagParamter(tempObjParam.DateRangeDisableEnd, tempObjParam.DateRangeDisableTime, "DateRangeDisableEnd", False)


                                    End Select
                                Catch ex As Exception

                                End Try
                            Next

                        End SyncLock
                    End SyncLock
                End SyncLock
            End If
            ' Logged once: SystemErrorFileDataSourcePath is set before logging, so later ticks
            ' skip the message while that flag stays True. The message is logged only while at
            ' least one format has registered tags.
            If FENREVELOptions.FileDataSourcePathChanged AndAlso ((hashTableOfUpdateFileBinaryValue.Count > 0) Or (hashTableOfUpdateFileTextValue.Count > 0) Or (hashTableOfUpdateFileXMLValue.Count > 0)) AndAlso FENREVELOptions.SystemErrorFileDataSourcePath = False Then
                FENREVELOptions.SystemErrorFileDataSourcePath = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "File Data Source", "Change", "Path", 1, "The File Data Source Path has been fixed to " & FileDataSourcePath & ".", False, False, "", New StackFrame(0, True))
            End If
            ' The same once-only log for a changed file name, guarded by
            ' SystemErrorFileDataSourceFileName.
            If FENREVELOptions.FileDataSourceFileNameChanged AndAlso ((hashTableOfUpdateFileBinaryValue.Count > 0) Or (hashTableOfUpdateFileTextValue.Count > 0) Or (hashTableOfUpdateFileXMLValue.Count > 0)) AndAlso FENREVELOptions.SystemErrorFileDataSourceFileName = False Then
                FENREVELOptions.SystemErrorFileDataSourceFileName = True
                FENREVELLogs.LogSystemErrorWithStack(0, True, "File Data Source", "Change", "File Name", 1, "The File Data Source File Name has been fixed to " & FileDataSourceFileName & ".", False, False, "", New StackFrame(0, True))
            End If

            ' The alarm time follows the UTC-or-local choice of ModuleCommon.TimeStampIsUTC. It is
            ' taken once per run and used for all three alarms.
            If ModuleCommon.TimeStampIsUTC Then
                TimeNowForAlarm = Date.UtcNow
            Else
                TimeNowForAlarm = Date.Now
            End If

            ' The path is expected to end in a separator. For example, a path ending in "\" plus
            ' "FENREVELTagValues" plus ".bin" gives the full binary file name.
            FullFileName = FileDataSourcePath & FileDataSourceFileName

            ' a dictionary containing tag name and collection of contain self defined objects
            Dim CollectionOfValuesInTheFileBinary As New Dictionary(Of String, Object)
            Dim CollectionOfValuesInTheFileText As New Dictionary(Of String, Object)
            Dim CollectionOfValuesInTheFileXML As New Dictionary(Of String, Object)
            ' The Write flag for a format is set when its file is missing but the folder exists,
            ' or when the merge changes or adds an entry. The Read flag is set once at least one
            ' complete item was read from the file, and it gates the hand-back to the tag entries.
            Dim WriteTheFileBinary As Boolean = False
            Dim WriteTheFileText As Boolean = False
            Dim WriteTheFileXML As Boolean = False
            Dim ReadTheFileBinary As Boolean = False
            Dim ReadTheFileText As Boolean = False
            Dim ReadTheFileXML As Boolean = False
            ' The binary file is a sequence of serialized objects: an Integer version, an Integer
            ' item count, then for each item a String name, the value as Object and a Date
            ' timestamp.
            If hashTableOfUpdateFileBinaryValue.Count > 0 Then
                Dim ValueFile As FileStream
                Dim aFormatter As BinaryFormatter
                Dim FileVersion As Integer
                Dim NumberOfItems As Integer
                Dim SimpleTagValue As String
                Dim VariantValue As Object
                Dim TagValueTimeStamp As Date
                Dim DirectoryExist As Boolean = False
                ' An existing file implies an existing folder, so DirectoryExist is set before
                ' reading, and a read failure does not change it.
                If File.Exists(FullFileName & ".bin") Then
                    aFormatter = New BinaryFormatter
                    ' The writer below sets the same binder, so reading and writing are configured
                    ' alike.
                    aFormatter.Binder = TypeOnlyBinder.Default
                    DirectoryExist = True
                    Try
                        ValueFile = New FileStream(FullFileName & ".bin", FileMode.Open)

                        ' The Integer assignments convert what Deserialize returns. A leading
                        ' object that cannot be converted throws to the catch below, and nothing
                        ' is read.
                        FileVersion = aFormatter.Deserialize(ValueFile)
                        NumberOfItems = aFormatter.Deserialize(ValueFile)
                        ' A version below 1, such as 0, skips every item. The collection then
                        ' stays empty and ReadTheFileBinary stays False.
                        If FileVersion >= 1 Then
                            Dim Cnt As Integer
                            ' A count of 0 or less runs no iterations.
                            For Cnt = 0 To NumberOfItems - 1
                                ' A failure on one item is swallowed, and the loop goes on reading
                                ' from the current stream position.
                                Try
                                    SimpleTagValue = aFormatter.Deserialize(ValueFile)
                                    VariantValue = aFormatter.Deserialize(ValueFile)
                                    TagValueTimeStamp = aFormatter.Deserialize(ValueFile)
                                    ' The flag is set as soon as one item is fully read, even when
                                    ' that item is then skipped as empty or duplicate.
                                    ReadTheFileBinary = True
                                    ' Empty names are dropped, and for a repeated name the first
                                    ' occurrence wins.
                                    If SimpleTagValue <> "" AndAlso Not CollectionOfValuesInTheFileBinary.ContainsKey(SimpleTagValue) Then
                                        CollectionOfValuesInTheFileBinary.Add(SimpleTagValue, New ClassSimpleTagValueWithTimestamp(SimpleTagValue, VariantValue, TagValueTimeStamp))
                                    End If
                                Catch ex2 As Exception
                                End Try
                            Next
                        End If
                        ValueFile.Close()
                    Catch ex2 As Exception
                        Try
                            If ValueFile IsNot Nothing Then ValueFile.Close()
                        Catch
                        End Try
                    End Try
                ElseIf Directory.Exists(FileDataSourcePathWithoutSeparator) Then
                    DirectoryExist = True
                    WriteTheFileBinary = True
                End If
                ' Merges memory into the file copy. File keys are the dictionary key, a dot and
                ' the property name: for example, key "Pump1" with property "AlarmEnable" gives
                ' "Pump1.AlarmEnable".
                SyncLock hashTableOfUpdateFileBinaryValue
                    For Each kvp As KeyValuePair(Of String, Object) In hashTableOfUpdateFileBinaryValue
                        TagInHash = kvp.Value
                        ' for each Property
                        For Each kvp2 As KeyValuePair(Of String, Object) In TagInHash.m_ColOfValues
                            With CType(kvp2.Value, ClassFileDataSourceValue)
                                ' A property flagged FullWrite overwrites the file copy with
                                ' LastValue and LastTimeStamp and requests a write. The flag is
                                ' cleared here, before the write below and whether or not that
                                ' write succeeds.
                                If .FullWrite Then
                                    .FullWrite = False
                                    WriteTheFileBinary = True
                                    ' update value in the in memory copy of file
                                    If CollectionOfValuesInTheFileBinary.ContainsKey(kvp.Key & "." & kvp2.Key) Then
                                        objR = CollectionOfValuesInTheFileBinary(kvp.Key & "." & kvp2.Key)
                                        objR.TagValue = .LastValue
                                        objR.TagTimeStamp = .LastTimeStamp
                                    Else
                                        CollectionOfValuesInTheFileBinary.Add(kvp.Key & "." & kvp2.Key, New ClassSimpleTagValueWithTimestamp(kvp.Key & "." & kvp2.Key, .LastValue, .LastTimeStamp))
                                    End If
                                ElseIf Not CollectionOfValuesInTheFileBinary.ContainsKey(kvp.Key & "." & kvp2.Key) Then ' may want this to update whole file cause they changed 
                                    CollectionOfValuesInTheFileBinary.Add(kvp.Key & "." & kvp2.Key, New ClassSimpleTagValueWithTimestamp(kvp.Key & "." & kvp2.Key, .LastValue, .LastTimeStamp))
                                    WriteTheFileBinary = True
                                End If
                            End With

                        Next kvp2
                    Next kvp
                End SyncLock
                ' Both writing and the alarm state depend only on whether the file or its folder
                ' was found.
                If DirectoryExist Then
                    ' An empty collection is not written, so an existing file is not replaced by
                    ' one with zero items.
                    If WriteTheFileBinary AndAlso CollectionOfValuesInTheFileBinary.Count > 0 Then
                        ' Version 1 passes the reader's "at least 1" check.
                        Dim FileVersionNumber As Integer = 1

                        Dim aNewFormatter As New BinaryFormatter
                        aNewFormatter.Binder = TypeOnlyBinder.Default
                        Dim ValueFileOut As FileStream = Nothing
                        Try
                            ' FileMode.Create truncates any existing file. The whole collection is
                            ' written in the layout the reader expects, and the count equals the
                            ' number of name, value and timestamp triples that follow.
                            ValueFileOut = New FileStream(FullFileName & ".bin", FileMode.Create)
                            ' write the version of the file
                            aNewFormatter.Serialize(ValueFileOut, FileVersionNumber)
                            ' write number of items
                            aNewFormatter.Serialize(ValueFileOut, CollectionOfValuesInTheFileBinary.Count)
                            ' Items go out in the collection's enumeration order. The reader
                            ' relies on the count and the triple layout, not on the order.
                            For Each tmpTagObj As ClassSimpleTagValueWithTimestamp In CollectionOfValuesInTheFileBinary.Values
                                aNewFormatter.Serialize(ValueFileOut, tmpTagObj.TagName)
                                aNewFormatter.Serialize(ValueFileOut, tmpTagObj.TagValue)
                                aNewFormatter.Serialize(ValueFileOut, tmpTagObj.TagTimeStamp)

                            Next
                            ValueFileOut.Close()
                        Catch ex As Exception
                            Try
                                If ValueFileOut IsNot Nothing Then ValueFileOut.Close()
                            Catch
                            End Try
                        End Try
                    End If
                    ' With the folder present, if the missing-folder alarm was raised earlier, the
                    ' same alarm name is enqueued again with the "exists" text and its Boolean
                    ' argument False. The flag is then reset, so this happens once per recovery.
                    If m_FileDataSourceBinaryInAlarm Then
                        m_FileDataSourceBinaryInAlarm = False
                        Dim alarmItem As New ClassAlarmToProcess(
                      "FileBinaryAlarm", "System", FileDataSourceAlarmGroup, 0,
                      "File Data Source directory for Binary exists", False, 0, TimeNowForAlarm,
                      0, False, False)
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmItem)
                        End SyncLock
                    End If
                Else
                    ' With the folder missing, the alarm is logged when error logging is on and
                    ' enqueued once. Later ticks see the flag set and do nothing until the folder
                    ' is found again.
                    If Not m_FileDataSourceBinaryInAlarm Then
                        m_FileDataSourceBinaryInAlarm = True
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("File Data Source directory for Binary does not exist")
                        Dim alarmItem As New ClassAlarmToProcess(
                      "FileBinaryAlarm", "System", FileDataSourceAlarmGroup, 0,
                      "File Data Source directory for Binary does not exist", True, 0, TimeNowForAlarm,
                      0, False, False)
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmItem)
                        End SyncLock
                    End If
                End If

                ' The hand-back runs only when something was read from the file this tick, and it
                ' includes values just merged in from memory. File entries whose key is no longer
                ' registered are ignored here, but they stay in the file whenever it is rewritten.
                If ReadTheFileBinary Then
                    SyncLock hashTableOfUpdateFileBinaryValue
                        For Each objR In CollectionOfValuesInTheFileBinary.Values
                            ' The lookup uses the entry's TagNameWithParameterType, not its full
                            ' stored name. PropertyName tells the entry which stored property to
                            ' update, and FileBinary marks where the value came from.
                            If hashTableOfUpdateFileBinaryValue.ContainsKey(objR.TagNameWithParameterType) Then
                                TagInHash = hashTableOfUpdateFileBinaryValue(objR.TagNameWithParameterType)
                                ' update value in the OPC tag
                                TagInHash.UpdateValueFromFile(objR.TagValue, ClassParameter.ParameterSourceType.FileBinary, objR.TagTimeStamp, objR.PropertyName)
                            End If
                        Next
                    End SyncLock
                End If
            End If
            ' The text file's first line is the version, followed by three lines per item: name,
            ' value and timestamp. Items are read until the end of the stream, with no item count.
            If hashTableOfUpdateFileTextValue.Count > 0 Then
                Dim ValueFile As StreamReader = Nothing
                Dim FileVersion As Integer
                Dim SimpleTagValue As String
                Dim VariantValue As String
                Dim TagValueTimeStamp As Date
                Dim DirectoryExist As Boolean = False
                ' As in the binary section, an existing file also counts as an existing folder.
                If File.Exists(FullFileName & ".txt") Then
                    DirectoryExist = True
                    Try
                        ValueFile = New StreamReader(FullFileName & ".txt")

                        ' A non-numeric first line throws here, the catch closes the reader, and
                        ' nothing is read.
                        FileVersion = Convert.ToInt32(ValueFile.ReadLine)
                        If FileVersion >= 1 Then
                            ' while not end of file
                            While Not ValueFile.EndOfStream
                                Try
                                    SimpleTagValue = ValueFile.ReadLine
                                    ' Values come back as strings, so values from the text file
                                    ' reach UpdateValueFromFile as String whatever type was
                                    ' written.
                                    VariantValue = ValueFile.ReadLine
                                    ' Timestamps are parsed with Convert.ToDateTime in the current
                                    ' culture, matching the culture-dependent short date written
                                    ' below.
                                    TagValueTimeStamp = Convert.ToDateTime(ValueFile.ReadLine)
                                    ' A bad timestamp throws only after all three lines are
                                    ' consumed, so the next item still starts on a name line.
                                    ReadTheFileText = True
                                    If SimpleTagValue <> "" AndAlso Not CollectionOfValuesInTheFileText.ContainsKey(SimpleTagValue) Then
                                        CollectionOfValuesInTheFileText.Add(SimpleTagValue, New ClassSimpleTagValueWithTimestamp(SimpleTagValue, VariantValue, TagValueTimeStamp))
                                    End If
                                Catch
                                End Try
                            End While
                        End If
                        ValueFile.Close()
                    Catch
                        Try
                            If ValueFile IsNot Nothing Then ValueFile.Close()
                        Catch
                        End Try
                    End Try
                ElseIf Directory.Exists(FileDataSourcePathWithoutSeparator) Then
                    DirectoryExist = True
                    WriteTheFileText = True
                End If

                ' Same merge rules as the binary section, applied against the text dictionary.
                SyncLock hashTableOfUpdateFileTextValue
                    For Each kvp As KeyValuePair(Of String, Object) In hashTableOfUpdateFileTextValue
                        TagInHash = kvp.Value
                        ' for each Property
                        For Each kvp2 As KeyValuePair(Of String, Object) In TagInHash.m_ColOfValues

                            With CType(kvp2.Value, ClassFileDataSourceValue)
                                If .FullWrite Then
                                    .FullWrite = False
                                    WriteTheFileText = True
                                    ' update value in the in memory copy of file
                                    If CollectionOfValuesInTheFileText.ContainsKey(kvp.Key & "." & kvp2.Key) Then
                                        objR = CollectionOfValuesInTheFileText(kvp.Key & "." & kvp2.Key)
                                        objR.TagValue = .LastValue
                                        objR.TagTimeStamp = .LastTimeStamp
                                    Else
                                        CollectionOfValuesInTheFileText.Add(kvp.Key & "." & kvp2.Key, New ClassSimpleTagValueWithTimestamp(kvp.Key & "." & kvp2.Key, .LastValue, .LastTimeStamp))
                                    End If
                                ElseIf Not CollectionOfValuesInTheFileText.ContainsKey(kvp.Key & "." & kvp2.Key) Then
                                    CollectionOfValuesInTheFileText.Add(kvp.Key & "." & kvp2.Key, New ClassSimpleTagValueWithTimestamp(kvp.Key & "." & kvp2.Key, .LastValue, .LastTimeStamp))
                                    WriteTheFileText = True
                                End If
                            End With

                        Next kvp2
                    Next kvp
                End SyncLock

                If DirectoryExist Then
                    ' Same write conditions as for the binary file.
                    If WriteTheFileText AndAlso CollectionOfValuesInTheFileText.Count > 0 Then
                        Dim FileVersionNumber As Integer = 1
                        Dim ValueFileOut As StreamWriter = Nothing
                        Try
                            ' Passing False for the append argument replaces the file's contents.
                            ValueFileOut = New StreamWriter(FullFileName & ".txt", False)
                            ' write the version of the file
                            ValueFileOut.WriteLine(FileVersionNumber.ToString)

                            For Each tmpTagObj As ClassSimpleTagValueWithTimestamp In CollectionOfValuesInTheFileText.Values
                                ValueFileOut.WriteLine(tmpTagObj.TagName)
                                ' Each value write is wrapped so that a failure writes an empty
                                ' line and keeps the three-lines-per-item layout. An example is a
                                ' date-range value that is neither a String nor convertible to
                                ' Date.
                                Try
                                    ' The two date-range properties keep String values as they are
                                    ' and format other values as a Date: short date, a space, then
                                    ' 24-hour time with milliseconds. For example, a time of
                                    ' 14:05:09.25 gives the time part "14:05:09.250".
                                    If tmpTagObj.PropertyName = "DateRangeDisableStart" Or tmpTagObj.PropertyName = "DateRangeDisableEnd" Then
                                        If tmpTagObj.TagValue.GetType Is GetType(String) Then
                                            ValueFileOut.WriteLine(tmpTagObj.TagValue)
                                        Else
                                            Dim DateTimeValue As Date = tmpTagObj.TagValue
                                            ValueFileOut.WriteLine(DateTimeValue.ToShortDateString & " " & DateTimeValue.ToString("HH:mm:ss.fff"))
                                        End If
                                    Else
                                        ValueFileOut.WriteLine(tmpTagObj.TagValue)
                                    End If
                                Catch ex As Exception
                                    ValueFileOut.WriteLine("")
                                End Try
                                ' The timestamp is written in the same date-and-time form that the
                                ' reader parses back with Convert.ToDateTime.
                                ValueFileOut.WriteLine(tmpTagObj.TagTimeStamp.ToShortDateString & " " & tmpTagObj.TagTimeStamp.ToString("HH:mm:ss.fff"))
                            Next

                            ValueFileOut.Close()
                        Catch
                            Try
                                If ValueFileOut IsNot Nothing Then ValueFileOut.Close()
                            Catch
                            End Try
                        End Try
                    End If
                    ' The text alarm follows the same once-per-transition rule as the binary
                    ' alarm, under the name FileTextAlarm.
                    If m_FileDataSourceTextInAlarm Then
                        m_FileDataSourceTextInAlarm = False
                        Dim alarmItem As New ClassAlarmToProcess(
                      "FileTextAlarm", "System", FileDataSourceAlarmGroup, 0,
                      "File Data Source directory for Text exists", False, 0, TimeNowForAlarm,
                      0, False, False)
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmItem)
                        End SyncLock
                    End If
                Else
                    If Not m_FileDataSourceTextInAlarm Then
                        m_FileDataSourceTextInAlarm = True
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("File Data Source directory for Text does not exist")
                        Dim alarmItem As New ClassAlarmToProcess(
                      "FileTextAlarm", "System", FileDataSourceAlarmGroup, 0,
                      "File Data Source directory for Text does not exist", True, 0, TimeNowForAlarm,
                      0, False, False)
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmItem)
                        End SyncLock
                    End If
                End If

                ' Hands file values back with FileText as the source. As in the binary section,
                ' keys that are not registered are ignored.
                If ReadTheFileText Then
                    SyncLock hashTableOfUpdateFileTextValue
                        For Each objR In CollectionOfValuesInTheFileText.Values
                            If hashTableOfUpdateFileTextValue.ContainsKey(objR.TagNameWithParameterType) Then
                                TagInHash = hashTableOfUpdateFileTextValue(objR.TagNameWithParameterType)

                                ' update value in the OPC tag
                                TagInHash.UpdateValueFromFile(objR.TagValue, ClassParameter.ParameterSourceType.FileText, objR.TagTimeStamp, objR.PropertyName)
                            End If
                        Next
                    End SyncLock
                End If
            End If
            ' The XML file is a "Tags" root. It holds "Version" and "NumberOfTags" elements,
            ' followed by one empty "Tag" element per item carrying Name, Value and TimeStamp
            ' attributes.
            If hashTableOfUpdateFileXMLValue.Count > 0 Then
                Dim ValueFile As XmlTextReader = Nothing
                Dim FileVersion As Integer
                Dim NumberOfItems As Integer
                Dim SimpleTagValue As String
                Dim VariantValue As String
                Dim TagValueTimeStamp As Date
                Dim DirectoryExist As Boolean = False

                If File.Exists(FullFileName & ".xml") Then
                    DirectoryExist = True
                    Try
                        ValueFile = New XmlTextReader(FullFileName & ".xml")
                        ' With XmlResolver set to Nothing, external resources referenced by the
                        ' document are not resolved.
                        ValueFile.XmlResolver = Nothing
                        ' Dropping whitespace nodes makes each Read land on the next markup or
                        ' text node, and the fixed sequence of Reads below depends on that.
                        ' Without it, the writer's indentation would add whitespace nodes between
                        ' elements.
                        ValueFile.WhitespaceHandling = WhitespaceHandling.None
                        ' The first Read lands on the XML declaration, the second on the "Tags"
                        ' start tag and the third on "Version".
                        ValueFile.Read()

                        ValueFile.Read()
                        ValueFile.Read()
                        ' Inside Version, one Read moves to the text node and another moves to its
                        ' end tag. If the element has another name, FileVersion stays 0 and no
                        ' items are read.
                        If ValueFile.Name = "Version" Then
                            ValueFile.Read()
                            ' Assigning the text to an Integer converts it, and non-numeric text
                            ' throws to the outer catch.
                            FileVersion = ValueFile.Value
                            ValueFile.Read()
                        End If
                        ' The next Read lands on "NumberOfTags", which is read the same way. If
                        ' that element is missing, the count stays 0 and no items are read.
                        ValueFile.Read()
                        If ValueFile.Name = "NumberOfTags" Then
                            ValueFile.Read()
                            NumberOfItems = ValueFile.Value
                            ValueFile.Read()
                        End If
                        If FileVersion >= 1 Then
                            Dim Cnt As Integer
                            ' Exactly NumberOfTags items are read, one Read each, each landing on
                            ' a "Tag" element. Tags beyond that count are ignored.
                            For Cnt = 0 To NumberOfItems - 1
                                Try
                                    ValueFile.Read()
                                    SimpleTagValue = ValueFile.GetAttribute("Name")
                                    ' As in the text file, values come back as strings.
                                    VariantValue = ValueFile.GetAttribute("Value")
                                    TagValueTimeStamp = Convert.ToDateTime(ValueFile.GetAttribute("TimeStamp"))
                                    ReadTheFileXML = True
                                    ' A missing Name yields Nothing, which Visual Basic compares
                                    ' equal to "", so that item is dropped like an empty name. For
                                    ' repeated names the first occurrence wins.
                                    If SimpleTagValue <> "" AndAlso Not CollectionOfValuesInTheFileXML.ContainsKey(SimpleTagValue) Then
                                        CollectionOfValuesInTheFileXML.Add(SimpleTagValue, New ClassSimpleTagValueWithTimestamp(SimpleTagValue, VariantValue, TagValueTimeStamp))
                                    End If
                                Catch ex21 As Exception
                                End Try
                            Next

                        End If
                        ValueFile.Close()
                    Catch ex2 As Exception
                        Try
                            If ValueFile IsNot Nothing Then ValueFile.Close()
                        Catch
                        End Try
                    End Try
                ElseIf Directory.Exists(FileDataSourcePathWithoutSeparator) Then
                    DirectoryExist = True
                    WriteTheFileXML = True
                End If
                SyncLock hashTableOfUpdateFileXMLValue
                    For Each kvp As KeyValuePair(Of String, Object) In hashTableOfUpdateFileXMLValue
                        TagInHash = kvp.Value
                        ' for each Property
                        For Each kvp2 As KeyValuePair(Of String, Object) In TagInHash.m_ColOfValues

                            With CType(kvp2.Value, ClassFileDataSourceValue)
                                If .FullWrite Then
                                    .FullWrite = False
                                    WriteTheFileXML = True
                                    ' update value in the in memory copy of file
                                    If CollectionOfValuesInTheFileXML.ContainsKey(kvp.Key & "." & kvp2.Key) Then
                                        objR = CollectionOfValuesInTheFileXML(kvp.Key & "." & kvp2.Key)
                                        objR.TagValue = .LastValue
                                        objR.TagTimeStamp = .LastTimeStamp
                                    Else
                                        CollectionOfValuesInTheFileXML.Add(kvp.Key & "." & kvp2.Key, New ClassSimpleTagValueWithTimestamp(kvp.Key & "." & kvp2.Key, .LastValue, .LastTimeStamp))
                                    End If
                                ElseIf Not CollectionOfValuesInTheFileXML.ContainsKey(kvp.Key & "." & kvp2.Key) Then
                                    CollectionOfValuesInTheFileXML.Add(kvp.Key & "." & kvp2.Key, New ClassSimpleTagValueWithTimestamp(kvp.Key & "." & kvp2.Key, .LastValue, .LastTimeStamp))
                                    WriteTheFileXML = True
                                End If
                            End With

                        Next kvp2
                    Next kvp
                End SyncLock
                If DirectoryExist Then
                    If WriteTheFileXML AndAlso CollectionOfValuesInTheFileXML.Count > 0 Then
                        Dim FileVersionNumber As Integer = 1
                        Dim ValueFileOut As XmlTextWriter = Nothing
                        Try
                            ' Overwrites the file in UTF-8, with a standalone declaration and
                            ' two-space indentation.
                            ValueFileOut = New XmlTextWriter(FullFileName & ".xml", Encoding.UTF8)
                            ValueFileOut.WriteStartDocument(True)
                            ValueFileOut.Formatting = Formatting.Indented
                            ValueFileOut.Indentation = 2
                            ValueFileOut.WriteStartElement("Tags")
                            ValueFileOut.WriteStartElement("Version")
                            ' write the version of the file
                            ValueFileOut.WriteValue(FileVersionNumber)
                            ValueFileOut.WriteEndElement()
                            ValueFileOut.WriteStartElement("NumberOfTags")
                            ' write number of items
                            ValueFileOut.WriteValue(CollectionOfValuesInTheFileXML.Count)
                            ValueFileOut.WriteEndElement()
                            For Each tmpTagObj As ClassSimpleTagValueWithTimestamp In CollectionOfValuesInTheFileXML.Values
                                ValueFileOut.WriteStartElement("Tag")
                                ValueFileOut.WriteAttributeString("Name", tmpTagObj.TagName)
                                ' Date-range values are formatted as in the text writer. Here
                                ' there is no per-value Try, so an exception for one value ends
                                ' the whole XML write in the catch below.
                                If tmpTagObj.PropertyName = "DateRangeDisableStart" Or tmpTagObj.PropertyName = "DateRangeDisableEnd" Then
                                    If tmpTagObj.TagValue.GetType Is GetType(String) Then
                                        ValueFileOut.WriteAttributeString("Value", tmpTagObj.TagValue.ToString)
                                    Else
                                        Dim DateTimeValue As Date = tmpTagObj.TagValue
                                        ValueFileOut.WriteAttributeString("Value", DateTimeValue.ToShortDateString & " " & DateTimeValue.ToString("HH:mm:ss.fff"))
                                    End If
                                Else
                                    ValueFileOut.WriteAttributeString("Value", tmpTagObj.TagValue.ToString)
                                End If
                                ' The timestamp is written in the same short-date plus
                                ' HH:mm:ss.fff form that Convert.ToDateTime parses back on read.
                                ValueFileOut.WriteAttributeString("TimeStamp", tmpTagObj.TagTimeStamp.ToShortDateString & " " & tmpTagObj.TagTimeStamp.ToString("HH:mm:ss.fff"))
                                ValueFileOut.WriteEndElement()
                            Next
                            ' Closes "Tags"; WriteEndDocument then closes any elements still open.
                            ValueFileOut.WriteEndElement()
                            ValueFileOut.WriteEndDocument()
                            ValueFileOut.Close()
                        Catch ex1 As Exception
                            Try
                                If ValueFileOut IsNot Nothing Then ValueFileOut.Close()
                            Catch
                            End Try
                        End Try
                    End If
                    ' The XML alarm follows the same once-per-transition rule, under the name
                    ' FileXMLAlarm.
                    If m_FileDataSourceXMLInAlarm Then
                        m_FileDataSourceXMLInAlarm = False
                        Dim alarmItem As New ClassAlarmToProcess(
                      "FileXMLAlarm", "System", FileDataSourceAlarmGroup, 0,
                      "File Data Source directory for XML exists", False, 0, TimeNowForAlarm,
                      0, False, False)
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmItem)
                        End SyncLock
                    End If
                Else
                    If Not m_FileDataSourceXMLInAlarm Then
                        m_FileDataSourceXMLInAlarm = True
                        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("File Data Source directory for XML does not exist")
                        Dim alarmItem As New ClassAlarmToProcess(
                      "FileXMLAlarm", "System", FileDataSourceAlarmGroup, 0,
                      "File Data Source directory for XML does not exist", True, 0, TimeNowForAlarm,
                      0, False, False)
                        SyncLock FENREVELAlarms.AlarmsToProcessQueue
                            FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmItem)
                        End SyncLock
                    End If
                End If

                ' Hands file values back with FileXML as the source, and ignores keys that are not
                ' registered.
                If ReadTheFileXML Then
                    SyncLock hashTableOfUpdateFileXMLValue
                        For Each objR In CollectionOfValuesInTheFileXML.Values
                            If hashTableOfUpdateFileXMLValue.ContainsKey(objR.TagNameWithParameterType) Then
                                TagInHash = hashTableOfUpdateFileXMLValue(objR.TagNameWithParameterType)

                                ' update value in the OPC tag
                                TagInHash.UpdateValueFromFile(objR.TagValue, ClassParameter.ParameterSourceType.FileXML, objR.TagTimeStamp, objR.PropertyName)
                            End If
                        Next
                    End SyncLock
                End If
            End If

        Catch ex As Exception

        End Try
        ' The reset comes after the outer Try, so a run that threw and was swallowed still lets
        ' the next tick proceed. Early returns inside the Try either never set the flag or found
        ' it already set by a run that resets it here.
        m_InProcessDataSourceFiles = False
    End Sub
#End Region 'File Data Source

End Class
