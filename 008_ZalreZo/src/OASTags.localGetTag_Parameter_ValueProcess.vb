' Answers a request for one attribute of one parameter of a tag and returns a three-element array
' of status, value and timestamp. The tag is found in the class-level m_Tags collection under its
' group-qualified name, and the exact pair "Value"/"Value" is answered at once from the tag's
' Value parameter. Every other request first checks the tag's alarm-limit flags: a limit that is
' not configured is answered from a fixed table of defaults, and anything else goes on to choose a
' parameter object by Parameter. ParameterType then selects either a bit test on that parameter's
' value or one of its properties, with enum members turned into text, and time-on and count totals
' read from separate per-parameter objects on the tag. Failures are logged through LogError when
' m_LogErrors is set, and each failure is returned as an "Error" array.
Option Strict On
Option Explicit On
Imports System.Text.RegularExpressions
Imports System.IO.Ports
Imports System.Xml.Serialization
Imports System.Net.Sockets


Imports OASEngineService.ModuleCommon_Utils

Partial Class OASTags


#Region "Variables"

    ''' <summary>
    ''' Retrieve a specific tag parameter value
    ''' </summary>
    ''' <param name="Parameter"></param>
    ''' <param name="ParameterType"></param>
    ''' <param name="TagName"></param>
    ''' <param name="ReferenceGroup"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function localGetTag_Parameter_ValueProcess(Parameter As String, ParameterType As String, TagName As String, ReferenceGroup As String) As Object()
        ' Every answer is a three-element array: status "Success" or "Error", then the value or an
        ' error message, then a timestamp. Every error answer uses OASTime.dt1970 as its
        ' timestamp, and some successful answers do too, so callers must judge by element 0.
        Dim nReturn(2) As Object

        ' The inner handlers all sit inside this Try, so an exception raised in one of them, even
        ' one thrown by LogError, still lands in the outer catch and becomes an error array. Only
        ' a failure in the outer catch's own logging call would reach the caller as an exception.
        ' Each successful path ends in an explicit Return of nReturn, so control never falls off
        ' the end of the function.
        Try
            ' nLocalIndex records how far the function got. Only the log in the conversion block's
            ' catch reports it, and a failure there shows 6.
            Dim nLocalIndex As Integer = 0

            ' Holds the answer chosen by the conversion Select near the end. Only the final
            ' Success exit returns it. The bit test, the early shortcut, the default table and the
            ' few conversion cases that return directly write nReturn themselves and never touch
            ' this variable.
            Dim nCurrentParameterValue As Object = Nothing
            ' Receives a value only after the parameter lookup succeeds. Each conversion branch
            ' that sets it also chooses which of the parameter's times dates the answer: TimeStamp
            ' for most, TimeStampPolled or PreviousTimeStamp for the polled and previous forms.
            Dim nCurrentTimeStamp As Date


            nLocalIndex = 1

            ' Assigned only inside the lookup Try, and every path in that Try that does not assign
            ' it returns. Code after the Try therefore sees either the cast collection entry or
            ' Nothing. Nothing is possible only when the key exists with a Nothing entry, and that
            ' case is checked explicitly further down.
            Dim nTag As ClassTag
            ' Raised only by the alarm-limit Select further down. It is the switch between the
            ' fixed default table and the path that reads a real parameter object, and it is never
            ' set for "Value" or for unknown Parameter names.
            Dim nfoundTheParameter As Boolean = False

            nLocalIndex = 2

            'First find the correct tag
            Dim nGlobalTagName As String
            ' Tags are keyed by their full name. An empty ReferenceGroup uses TagName as given;
            ' otherwise the two are joined with a dot, so ReferenceGroup "Area1" and TagName
            ' "Pump" look up "Area1.Pump".
            If ReferenceGroup = "" Then
                ' VB string equality treats Nothing as equal to "", so a Nothing ReferenceGroup
                ' also takes this branch and uses TagName unchanged. Callers may therefore pass an
                ' already joined name. TagName "Area1.Pump" with an empty group reaches the same
                ' key as group "Area1" with TagName "Pump".
                nGlobalTagName = TagName
            Else
                ' String concatenation treats a Nothing TagName as empty. Group "Area1" with no
                ' tag name therefore looks up "Area1.", which answers as a missing tag unless a
                ' key with a trailing dot exists in the collection.
                nGlobalTagName = ReferenceGroup & "." & TagName
            End If

            Try
                ' The key is tested before the indexer is read. An absent name therefore takes the
                ' Else branch, which answers with an error and writes no log line, instead of
                ' going through the logging catch below.
                If m_Tags.ContainsKey(nGlobalTagName) Then
                    ' ClassTag is a reference type, as the Is Nothing test further down requires.
                    ' nTag therefore refers to the object held in the collection, not to a
                    ' snapshot. Every later property read on nTag, including the limit objects and
                    ' the time-on objects, sees the tag's state at the moment of that read.
                    nTag = CType(m_Tags(nGlobalTagName), ClassTag)

                    ' This check runs before the alarm-limit and conversion steps, so a
                    ' "Value"/"Value" request never reaches the general Value case further down.
                    ' Here a bad-quality value reads as Nothing, yet the status is still Success
                    ' and the tag's timestamp is still returned.
                    If Parameter = "Value" And ParameterType = "Value" Then
                        ' This shortcut never says whether the value was withheld. To tell a
                        ' bad-quality answer from a stored Nothing, a caller has to make a second
                        ' request with ParameterType "Quality". That request goes through the
                        ' conversion Select instead of this shortcut.
                        nReturn(0) = "Success"
                        If nTag.Value.Quality = True Then
                            ' The value is returned exactly as the parameter stores it. There is
                            ' no conversion by data type, so the boxed type the caller receives is
                            ' whatever object the Value parameter currently holds.
                            nReturn(1) = nTag.Value.Value
                        Else
                            nReturn(1) = Nothing
                        End If

                        ' The tag's timestamp is returned even when the value is withheld for bad
                        ' quality.
                        nReturn(2) = nTag.Value.TimeStamp

                        ' Returning here skips the alarm-flag check, the default table, the bit
                        ' test and the conversion Select. No string form, count or total is ever
                        ' produced for the exact pair "Value"/"Value". A caller wanting the Value
                        ' parameter's other attributes must name a different ParameterType.
                        Return nReturn
                    End If
                Else
                    ' Unlike the catch below, this branch logs nothing. A request for an unknown
                    ' tag name leaves no entry in the error log even when m_LogErrors is True, and
                    ' the caller sees only the error text in element 1.
                    nReturn(0) = "Error"
                    nReturn(1) = "Cannot Obtain Tag Parameter, Tag does not exist"
                    nReturn(2) = OASTime.dt1970

                    Return nReturn  'Tag does not exist
                End If

            Catch ex As Exception
                ' Any exception while looking up or casting the tag, or while reading its value
                ' above, is reported as a missing tag. This message therefore does not prove that
                ' the name was absent.
                If m_LogErrors = True Then LogError("GetTag_Parameter_Value: Error Accessing Tag from group: Parameter: " & Parameter & " ParameterType: " & ParameterType & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)

                ' The error answer is word for word the same as the not-found answer above. A
                ' caller cannot tell a thrown lookup from an absent name; only the log line, when
                ' logging is enabled, separates the two, and it includes the exception message.
                nReturn(0) = "Error"
                nReturn(1) = "Cannot Obtain Tag Parameter, Tag does not exist"
                nReturn(2) = OASTime.dt1970

                Return nReturn  'Tag does not exist
            End Try

            ' Reached only when the key exists but its stored entry is Nothing. CType of Nothing
            ' gives Nothing without throwing.
            If nTag Is Nothing Then
                ' This log line says "Tag did not exist" and carries no exception text. In the log
                ' it is therefore distinct from the catch above, which reports a thrown exception.
                ' Both paths give the caller the same three elements as a missing key.
                If m_LogErrors = True Then LogError("GetTag_Parameter_Value: Error Accessing Tag from group Tag did not exist: Parameter: " & Parameter & " ParameterType: " & ParameterType & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup)

                nReturn(0) = "Error"
                nReturn(1) = "Cannot Obtain Tag Parameter, Tag does not exist"
                nReturn(2) = OASTime.dt1970

                Return nReturn  'Tag does not exist
            End If

            nLocalIndex = 3

            'Process the parameter return options
            Select Case Parameter
                ' Only the six alarm limits carry an "is configured" flag, and the flag is raised
                ' only when that limit exists on the tag. "Value" and any other Parameter leave it
                ' False, and the next block ignores them because it matches alarm-limit names
                ' only.
                Case "HighHighAlarmLimit"
                    ' When this flag is False, nfoundTheParameter stays False and the request is
                    ' answered from the default table further down. For almost every ParameterType
                    ' the tag's HighHighAlarmLimit object is then never read for this request.
                    If nTag.IsHighHighAlarmLimit = True Then nfoundTheParameter = True
                Case "HighAlarmLimit"
                    ' Whether a limit exists is decided only by the tag's matching Is...AlarmLimit
                    ' property. The parameter object for the limit is not consulted here, so a
                    ' stored object does not count as configured while its flag is False.
                    If nTag.IsHighAlarmLimit = True Then nfoundTheParameter = True
                Case "LowAlarmLimit"
                    If nTag.IsLowAlarmLimit = True Then nfoundTheParameter = True
                Case "LowLowAlarmLimit"
                    If nTag.IsLowLowAlarmLimit = True Then nfoundTheParameter = True
                Case "DigitalAlarmLimit"
                    ' The digital limit follows the same rule. Its defaults further down differ
                    ' from those of the numeric limits in DataType, which is "Discrete", and in
                    ' Value, which is a Boolean. It also has no OutOfRange default.
                    If nTag.IsDigitalAlarmLimit = True Then nfoundTheParameter = True
                Case "ROCAlarmLimit"
                    ' The ROC limit's defaults differ from the other limits in AlarmDelayTime,
                    ' which is 3600. Like the digital limit, it also has no OutOfRange entry in
                    ' the default table.
                    If nTag.IsROCAlarmLimit = True Then nfoundTheParameter = True
            End Select

            nLocalIndex = 4

            'Find the correct parameter
            Dim nParameter As ClassParameter

            ' Defaults apply only when Parameter is an alarm limit whose flag stayed False. A
            ' configured limit skips this block and reads its real parameter below.
            If nfoundTheParameter = False Then
                ' This Select has no Case Else. A Parameter of "Value", or an unknown name, passes
                ' straight through to the parameter lookup. There "Value" is served from
                ' nTag.Value and unknown names get the parameter-not-exist error.
                Select Case Parameter
                    ' An alarm limit that is not configured answers from fixed defaults without
                    ' touching any parameter object. Every answer in this block carries
                    ' OASTime.dt1970 as its timestamp, since no parameter exists to supply one.
                    Case "HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "DigitalAlarmLimit", "ROCAlarmLimit"

                        'The alarm limit is not defined, return the default settings
                        Try
                            ' An exception raised in this block is caught and dropped. The request
                            ' then continues to the configured-parameter lookup below.
                            Select Case ParameterType
                                ' TimeDelayRemaining and OPCQuality share this zero with the
                                ' time-on and count totals. On a configured parameter the
                                ' conversion Select reads them from AlarmDelayTimeRemaining and
                                ' OPCQuality, so only this path lumps them together with the
                                ' counts.
                                Case "TimeOn", "TimeOnCurrentDay", "TimeOnPeriod1", "TimeOnPeriod2", "TimeOnTotal", "CountCurrentDay", "CountPeriod1", "CountPeriod2", "CountTotal", "OPCQuality", "TimeDelayRemaining"
                                    nReturn(0) = "Success"
                                    ' Numeric defaults are boxed with the type of their literal: 0
                                    ' is an Integer and 0.0 is a Double. Callers that check the
                                    ' boxed type will see a difference between, for example,
                                    ' TimeOn and Offset.
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' On a configured parameter, AlarmStatus, Active and AlarmActive
                                ' read the parameter's AlarmActive, and Acknowledged reads
                                ' AlarmAcknowledged. Here all seven names answer False, because
                                ' there is no parameter object to read.
                                Case "AlarmStatus", "Active", "AlarmActive", "Acknowledge", "Acknowledged", "LatchReset", "TimeOnAndCountsReset"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' IsReadOnly and IsWriteOnly both default to False, as do
                                ' ReadOnlyValue and WriteOnlyValue further down. An unconfigured
                                ' limit therefore reports none of the four flags as set. The
                                ' configured path reads each of the four from its own property.
                                Case "IsReadOnly"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "IsWriteOnly"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DataType"
                                    ' The digital limit defaults to Discrete. The other five
                                    ' limits default to Float.
                                    If Parameter = "DigitalAlarmLimit" Then
                                        nReturn(0) = "Success"
                                        nReturn(1) = "Discrete"
                                        nReturn(2) = OASTime.dt1970

                                        Return nReturn
                                    End If
                                    nReturn(0) = "Success"
                                    nReturn(1) = "Float"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Value"
                                    ' Default limit values are HighHigh 100, High 80, Low 20,
                                    ' LowLow 0, Digital True and ROC 100.
                                    Select Case Parameter
                                        Case "HighHighAlarmLimit"
                                            nReturn(0) = "Success"
                                            ' The five numeric limit defaults are Double literals,
                                            ' so a caller receives a boxed Double for them. The
                                            ' digital limit is the exception and returns a
                                            ' Boolean.
                                            nReturn(1) = 100.0
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "HighAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = 80.0
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "LowAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = 20.0
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "LowLowAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = 0.0
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "DigitalAlarmLimit"
                                            nReturn(0) = "Success"
                                            ' The digital limit's default Value is the Boolean
                                            ' True rather than a number. This matches its default
                                            ' DataType of "Discrete", so a caller that switches on
                                            ' DataType before reading Value gets a consistent
                                            ' pair.
                                            nReturn(1) = True
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "ROCAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = 100.0
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                    End Select
                                ' The simulation rate defaults to Double 1.0. SimulationType,
                                ' next, answers with an enum member name rather than a number, in
                                ' the same text form the configured path gives.
                                Case "SimulationRate"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SimulationType"
                                    nReturn(0) = "Success"
                                    ' Defaults taken from enum members use ToString. They
                                    ' therefore read the same as the configured answers further
                                    ' down, which also return the member name.
                                    nReturn(1) = ClassParameter.SimulationTypes.Ramp.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Gain"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Offset"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The default range runs from LowRange 0.0 to HighRange 100.0.
                                ' This spans the default LowLow and HighHigh values listed under
                                ' the Value type above, 0.0 and 100.0, so the default limits sit
                                ' at the ends of the default range.
                                Case "HighRange"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 100.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "LowRange"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "LimitWrites"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OutOfRange"
                                    ' Only the four numeric high and low limits are listed. For
                                    ' DigitalAlarmLimit or ROCAlarmLimit no case matches and this
                                    ' Select ends without a Return. The request then continues to
                                    ' the parameter lookup and reads OutOfRange from the tag's own
                                    ' limit object, even though that limit is not configured.
                                    Select Case Parameter
                                        Case "HighHighAlarmLimit"
                                            nReturn(0) = "Success"
                                            ' Out-of-range defaults take the extreme Double
                                            ' values: MaxValue for the two high limits and
                                            ' MinValue for the two low limits.
                                            nReturn(1) = Double.MaxValue
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "HighAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = Double.MaxValue
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "LowAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = Double.MinValue
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                        Case "LowLowAlarmLimit"
                                            nReturn(0) = "Success"
                                            nReturn(1) = Double.MinValue
                                            nReturn(2) = OASTime.dt1970

                                            Return nReturn
                                    End Select
                                Case "ReadOnlyValue"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "WriteOnlyValue"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The text "Value" is the same string that the configured mapping
                                ' produces for ParameterSourceType.Value. Callers can therefore
                                ' compare default and configured answers as plain text without
                                ' caring which path produced them.
                                Case "ParameterSource"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "Value"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Item, address and name settings default to "" rather than
                                ' Nothing. On the configured path the same requests return
                                ' whatever string the parameter holds, so only that path can hand
                                ' back Nothing for them.
                                Case "OPCItem"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TagClientItem"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "UDPClientItem"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' An unconfigured limit answers True, good quality, for both
                                ' Quality and QualityActual. The configured path reads these from
                                ' two separate properties, Quality and ActualQuality. Neither path
                                ' withholds values for bad quality the way the early
                                ' "Value"/"Value" shortcut does.
                                Case "Quality", "QualityActual"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "IsTrendPoint"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeStampOffsetHours"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Desc"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Units"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Document"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TagID"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Update and polling rates default to Double 1.0. The same value
                                ' is used further down for TargetOPCUpdateRate and
                                ' DriverInterfacePollingRate, so all three rate defaults match.
                                Case "OPCUpdateRate"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCAccessPath"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Alarm enable and latch default to False. AlarmPriority further
                                ' down defaults to Integer 0 and AlarmGroup to "". A caller
                                ' reading an unconfigured limit thus sees it disabled, unlatched
                                ' and ungrouped.
                                Case "AlarmEnable"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "LatchEnable"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmPriority"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmGroup"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmEnableWithTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmEnableTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmEnableWithTagOnFalse"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The daily disable window defaults to four Integer zeros for
                                ' start and end hour and minute, and DailyTimeRangeDisable itself
                                ' is False. A default window therefore starts and ends at 0:00.
                                Case "DailyTimeRangeDisable"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DailyTimeRangeDisableStartHour"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DailyTimeRangeDisableStartMinute"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DailyTimeRangeDisableEndHour"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DailyTimeRangeDisableEndMinute"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Date range bounds default to Date.MinValue, the earliest
                                ' DateTime value. The default start and end are the same instant,
                                ' and the String forms below format that same instant.
                                Case "DateRangeDisable"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DateRangeDisableStart"
                                    nReturn(0) = "Success"
                                    nReturn(1) = Date.MinValue
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DateRangeDisableEnd"
                                    nReturn(0) = "Success"
                                    nReturn(1) = Date.MinValue
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DateRangeDisableEndString"
                                    nReturn(0) = "Success"
                                    ' This string is built the same way as the configured date
                                    ' strings further down: the culture's short date, a space,
                                    ' then the time as HH:mm:ss in 24-hour form.
                                    nReturn(1) = Date.MinValue.ToShortDateString & " " & Date.MinValue.ToString("HH:mm:ss")
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The start string is built the same way as the end string above.
                                ' Both defaults are therefore the same text, produced from
                                ' Date.MinValue in the current culture's short date pattern.
                                Case "DateRangeDisableStartString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = Date.MinValue.ToShortDateString & " " & Date.MinValue.ToString("HH:mm:ss")
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmDelayTime"
                                    ' The ROC limit's default delay time is 3600. All other limits
                                    ' default to 0.
                                    If Parameter = "ROCAlarmLimit" Then
                                        nReturn(0) = "Success"
                                        nReturn(1) = 3600
                                        nReturn(2) = OASTime.dt1970

                                        Return nReturn
                                    End If
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' ROCAlarmType defaults to Integer 0, while the configured path
                                ' returns the enum member name through ToString. The same request
                                ' therefore yields an Integer on one path and a String on the
                                ' other, and callers must accept both.
                                Case "ROCAlarmType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmDeadband"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TrimAtFirstNull"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ResetValue"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ResetTimeDelay"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Calculation"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' KeepOPCItemOnScan defaults to True, unlike the neighbouring
                                ' EnableDeviceRead and OPCEnableComm, which default to False. The
                                ' driver-interface counterparts further down follow the same
                                ' pattern: keep-on-scan is True, while device read and comm enable
                                ' are False.
                                Case "KeepOPCItemOnScan"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "EnableDeviceRead"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DeviceReadTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCEnableComm"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCEnableCommTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TargetOPCItem"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TargetOPCAccessPath"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TargetOPCUpdateRate"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' On an unconfigured limit, timestamp requests return the current
                                ' clock as the value, UTC or local according to
                                ' ModuleCommon.TimeStampIsUTC. Element 2 still holds
                                ' OASTime.dt1970.
                                Case "TimeStamp", "Timestamp", "PreviousTimestamp", "TimeStampPolled"
                                    ' Only the spellings listed on this Case are served here.
                                    ' "TimestampPolled", which the configured path also accepts,
                                    ' is not listed, so on an unconfigured limit it reaches Case
                                    ' Else and answers Nothing.
                                    nReturn(0) = "Success"
                                    If ModuleCommon.TimeStampIsUTC = True Then
                                        ' The clock is read at the moment of the request. Two
                                        ' calls for the same unconfigured limit therefore return
                                        ' different values, and the polled and previous variants
                                        ' return the same current time, because no parameter holds
                                        ' those times.
                                        nReturn(1) = Date.UtcNow
                                    Else
                                        nReturn(1) = Date.Now
                                    End If
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' String forms of the current time, still for an unconfigured
                                ' limit. Every name in this list, whether plain, polled or
                                ' previous, formats the same now-time.
                                Case "TimestampString", "PreviousTimestampString", "TimeStampPolledString"
                                    nReturn(0) = "Success"
                                    Dim nNow As Date
                                    If ModuleCommon.TimeStampIsUTC = True Then
                                        ' The clock is read once into nNow so that the date part
                                        ' and the time part of the string come from the same
                                        ' instant. Reading Date.Now twice could straddle midnight
                                        ' and pair one day's date with the next day's time.
                                        nNow = Date.UtcNow
                                    Else
                                        nNow = Date.Now
                                    End If
                                    nReturn(1) = nNow.ToShortDateString & " " & nNow.ToString("HH:mm:ss")
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The tick forms give the current clock as a Long, with no
                                ' rounding to seconds. Consecutive calls can therefore differ by
                                ' very small amounts.
                                Case "TimestampTicks", "PreviousTimestampTicks", "TimeStampPolledTicks"
                                    nReturn(0) = "Success"
                                    If ModuleCommon.TimeStampIsUTC = True Then
                                        ' Ticks count 100-nanosecond intervals since
                                        ' DateTime.MinValue, so the UTC and local forms differ by
                                        ' the local UTC offset.
                                        nReturn(1) = Date.UtcNow.Ticks
                                    Else
                                        nReturn(1) = Date.Now.Ticks
                                    End If
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Only two UNIX spellings are listed here. "PreviousTimestampUNIX"
                                ' reaches Case Else and answers Nothing, and the configured path
                                ' has no case for that spelling either.
                                Case "TimestampUNIX", "TimeStampPolledUNIX"
                                    nReturn(0) = "Success"
                                    If ModuleCommon.TimeStampIsUTC = True Then
                                        ' This is the number of seconds elapsed since
                                        ' OASTime.dt1970, as a Double with a fractional part.
                                        ' Subtract ignores DateTime.Kind, so the local form
                                        ' differs from the UTC form by the local offset.
                                        nReturn(1) = Date.UtcNow.Subtract(OASTime.dt1970).TotalSeconds
                                    Else
                                        ' Worked example: if Date.Now is 90.25 seconds after
                                        ' OASTime.dt1970, the answer is the Double 90.25. The
                                        ' fraction of a second is kept because TotalSeconds is not
                                        ' rounded.
                                        nReturn(1) = Date.Now.Subtract(OASTime.dt1970).TotalSeconds
                                    End If
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' An unconfigured limit has no earlier sample, so PreviousValue
                                ' answers Success with Nothing. A caller must treat Nothing here
                                ' as "no previous value" rather than as an error.
                                Case "PreviousValue"
                                    nReturn(0) = "Success"
                                    nReturn(1) = Nothing
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "EnableAlarmAck"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AlarmAckGroups"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' TargetDeadband defaults to the Double 0.001, and
                                ' TargetWriteContinuouslyFrequency further down to the Double
                                ' 10.0. These are the only non-round numeric defaults among the
                                ' target settings.
                                Case "TargetDeadband"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0.001
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TargetWriteContinuously"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TargetWriteContinuouslyFrequency"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 10.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "LogAsEvent"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeOnAndCountEnable"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeOnAndCountCurrentDayResetHour"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeOnAndCountCurrentDayResetMinute"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeOnUnits"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassTimeOnAndCountParameter.TimeOnTypes.Minutes.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeOnAndCountPeriod1Minutes"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TimeOnAndCountPeriod2Minutes"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SetAlarmText"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SetAlarmTextType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "None"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SetAlarmTextTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SetAlarmTextCalculation"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DigitalAlarmTextAppendTrue"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DigitalAlarmTextAppendFalse"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ResetTimeOnAndCount"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ResetTimeOnAndCountTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' OPCEnumerated defaults to False. OPCEnumeratedValues and
                                ' EnumeratedIndex further down default to Nothing rather than to
                                ' an empty list or a zero, so a caller must check for Nothing
                                ' before indexing.
                                Case "OPCEnumerated"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCEnumeratedValues"
                                    nReturn(0) = "Success"
                                    nReturn(1) = Nothing
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "UseEnumeratedIndex"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "EnumeratedIndex"
                                    nReturn(0) = "Success"
                                    nReturn(1) = Nothing
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DriverInterface"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DriverInterfacePollingRate"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DriverInterfaceKeepItemOnScan"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Two spellings are accepted here. The configured path lists only
                                ' "DriverInterfaceEnableDeviceRead", so "DriverEnableDeviceRead"
                                ' sent for a configured parameter reaches the final Case Else and
                                ' returns the generic error.
                                Case "DriverEnableDeviceRead", "DriverInterfaceEnableDeviceRead"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DriverInterfaceDeviceReadTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DriverInterfaceEnableComm"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DriverInterfaceEnableCommTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "QualityStatsResetByTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "QualityStatsResetTag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Table, field, where and order-by settings default to "", and
                                ' each of their UseTagValueFor flags defaults to False. An
                                ' unconfigured limit therefore names no table and draws nothing
                                ' from a tag.
                                Case "TableName"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "UseTagValueForTableName"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TagForTableName"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "FieldName"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' FieldDataType defaults to the member name of
                                ' DBFieldTypes.Double. The configured path returns member names
                                ' too, so both answers have the same text form.
                                Case "FieldDataType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassOASProperties.DBFieldTypes.Double.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "WhereString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "UseTagValueForWhereString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TagForWhereString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OrderByString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "UseTagValueForOrderByString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TagForOrderByString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The memory type default is the member name HoldingRegister. The
                                ' device address and register address default to Integer 1, the
                                ' bit position to 0 and the string word count to 2.
                                Case "ModbusMemoryType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusDeviceAddress"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusDataType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusAddress"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusBitPosition"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusNumberOfWordsForString"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 2
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusMaxWordsPerPacket"
                                    nReturn(0) = "Success"
                                    ' 125 words and 2000 bits are the largest counts that one
                                    ' Modbus read request may carry.
                                    nReturn(1) = 125
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusMaxBitsPerPacket"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 2000
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The byte-order flags LittleEndian, WordSwap and ByteSwap default
                                ' to False, while ModbusZeroBasedAddressing further down defaults
                                ' to True.
                                Case "ModbusLittleEndian"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ParameterSourceSystem"
                                    nReturn(0) = "Success"
                                    ' "_x_" in the enum member name is replaced by a space, so
                                    ' CPU_x_Percent becomes "CPU Percent". The configured answer
                                    ' further down applies the same replacement.
                                    nReturn(1) = ClassOASProperties.DataSourcesSystem.CPU_x_Percent.ToString.Replace("_x_", " ")
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SystemDrive"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassParameterSystemTag.SystemDriveTypes.DriveC.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SNMPOid"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SNMPWriteType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassOASProperties.SNMPValueTypes.Auto.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "oBIX_Href"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "oBIX_Field"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassOASProperties.oBIXTagFields.Value.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "oBIX_ValueChild"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "out"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "oBIX_WriteMethod"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassOASProperties.oBIXWriteMethods.Auto.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "oBIX_WriteOperation"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "set"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "oBIX_OverrideDuration"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusWordSwap"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusByteSwap"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ModbusZeroBasedAddressing"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "CANBusBlockNumber"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "CANBusIndex"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "CANBusBlockType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassParameterCANBusTag.CANBusBlockTypes.Binary.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ABLogixDataType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ClassOASProperties.ABLogixDataTypes.AUTO.ToString
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "ABAddress"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SiemensAddress"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' This default is the literal text "Int16". The configured path
                                ' instead builds its text by trimming the enum member name, so the
                                ' two paths should be compared only as strings.
                                Case "SiemensDataType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "Int16"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SiemensStringLength"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 254
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' Topic names for the brokers default to "" and their topic
                                ' timeouts to Integer 0. The include-timestamp and include-quality
                                ' flags default to False on each.
                                Case "KafkaTopic"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "MQTTTopic"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The QoS default is written as the literal "AtMostOnce". The
                                ' configured path returns the enum member name through ToString,
                                ' so both are text.
                                Case "MQTTQoS"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "AtMostOnce"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "MQTTTopicTimeout"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "MQTTIncludeTimeStamp"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "MQTTIncludeQuality"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SpBClientGroupID"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SpBClientEdgeNodeID"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SpBClientDeviceID"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "SpBClientMetricName"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AWSIoTGatewayTopic"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AWSIoTGatewayTopicTimeout"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AWSIoTGatewayIncludeTimeStamp"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "AWSIoTGatewayIncludeQuality"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCUANodeID"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCUANamespace"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The Id type default "String" is one of the four texts the
                                ' configured mapping can produce, so a default and a configured
                                ' answer compare as equal strings.
                                Case "OPCUAIdType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "String"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCUARegisterNodeID"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCUAQueueSize"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCUADiscardOldest"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The sampling interval defaults to the Double -1.0.
                                ' OPCUAQueueSize defaults to Integer 1 and OPCUADiscardOldest to
                                ' True.
                                Case "OPCUASamplingInterval"
                                    nReturn(0) = "Success"
                                    nReturn(1) = -1.0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The trigger default "StatusValue" and the deadband type default
                                ' "None" are texts that the configured mappings also produce for
                                ' their matching enum members.
                                Case "OPCUADataChangeTrigger"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "StatusValue"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OPCUADeadbandType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "None"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' OPCUADeadband defaults to Integer 0. The configured path returns
                                ' the parameter's stored value with its own type, so the boxed
                                ' type can differ between the two paths.
                                Case "OPCUADeadband"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' DefaultValueType defaults to "Float" and DefaultValue to Integer
                                ' 0. The type text does not match the boxed Integer zero, so
                                ' callers should not infer one from the other on this path.
                                Case "DefaultValueType"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "Float"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "DefaultValue"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "TagForSourceOnBadQuality"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The default "NormalBadQuality" is the same text as the first of
                                ' the four answers the configured path gives for
                                ' SourceValuesOnBadQuality.
                                Case "SourceValuesOnBadQuality"
                                    nReturn(0) = "Success"
                                    nReturn(1) = "NormalBadQuality"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "OverrideOPCQualityOnBadQuality"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' AlarmAcknowledged answers False here. The related name
                                ' Acknowledged was already answered False by the seven-name case
                                ' near the top of this table.
                                Case "AlarmAcknowledged"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' AlarmDelayTimeRemaining answers Integer 0 here. Its alias
                                ' TimeDelayRemaining is answered by the first Case of this table,
                                ' so both names give the same zero.
                                Case "AlarmDelayTimeRemaining"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' The totalizer defaults to disabled, yet Total_Active, next,
                                ' defaults to True. The sample rate and gain default to Integer 1,
                                ' the initial total to 0, and the reset options to False or 0.
                                Case "Total_Enable"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Active"
                                    nReturn(0) = "Success"
                                    nReturn(1) = True
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Active_By_Tag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Active_Tag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Sample_Rate"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Gain"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 1
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Gain_By_Tag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Gain_Tag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Initial"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Reset_Daily"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Reset_Monthly"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Reset_Hour"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Reset_Minute"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Reset_By_Tag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = False
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                Case "Total_Reset_Tag"
                                    nReturn(0) = "Success"
                                    nReturn(1) = ""
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' All six total readings answer Integer 0 for an unconfigured
                                ' limit. The configured path reads each one from the parameter
                                ' with its stored type.
                                Case "Total", "TotalPrevious", "TotalSamples", "TotalPreviousSamples", "TotalAverage", "TotalPreviousAverage"
                                    nReturn(0) = "Success"
                                    nReturn(1) = 0
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                                ' For an unconfigured limit, any ParameterType not listed above,
                                ' including Bit tests, answers Success with Nothing rather than an
                                ' error.
                                Case Else
                                    nReturn(0) = "Success"
                                    nReturn(1) = Nothing
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                            End Select
                        Catch ex As Exception
                        End Try
                End Select
            End If

            ' nParameter is chosen by Parameter alone. Only "Value" and the six alarm limits
            ' exist, so any other Parameter ends here with an error, whatever ParameterType asked
            ' for.
            nLocalIndex = 5

            ' This Try guards only the property read on nTag. nTag cannot be Nothing here, because
            ' that case returned above.
            Try
                Select Case Parameter
                    ' Reached for "Value" with any ParameterType other than "Value", since the
                    ' early check already answered that pair.
                    Case "Value"
                        ' nTag.Value is itself a parameter object, the same one whose Quality,
                        ' Value and TimeStamp the early shortcut read. The conversion Select
                        ' therefore treats the Value parameter and the six limits alike.
                        nParameter = nTag.Value
                    Case "HighHighAlarmLimit"
                        ' If a limit property returns Nothing, nParameter is Nothing and the first
                        ' access to it in the conversion block throws. That request then gets the
                        ' error answer carrying the exception text, and the log shows index 6.
                        nParameter = nTag.HighHighAlarmLimit
                    Case "HighAlarmLimit"
                        nParameter = nTag.HighAlarmLimit
                    Case "LowAlarmLimit"
                        nParameter = nTag.LowAlarmLimit
                    Case "LowLowAlarmLimit"
                        nParameter = nTag.LowLowAlarmLimit
                    Case "DigitalAlarmLimit"
                        nParameter = nTag.DigitalAlarmLimit
                    Case "ROCAlarmLimit"
                        nParameter = nTag.ROCAlarmLimit

                    ' Unlike the catch below, this branch writes no log line. Unknown Parameter
                    ' names are reported only through the error text returned to the caller.
                    Case Else
                        'Error no match
                        nReturn(0) = "Error"
                        nReturn(1) = "Cannot Obtain Tag Parameter, Parameter does not exist"
                        nReturn(2) = OASTime.dt1970

                        Return nReturn
                End Select
            Catch ex As Exception
                ' Reading the property off the tag threw an exception, and this is reported as a
                ' missing parameter.
                If m_LogErrors = True Then LogError("GetTag_Parameter_Value: Could not access tag parameter. Parameter: " & Parameter & " ParameterType: " & ParameterType & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)

                nReturn(0) = "Error"
                nReturn(1) = "Cannot Obtain Tag Parameter, Parameter does not exist"
                nReturn(2) = OASTime.dt1970

                Return nReturn
            End Try

            ' Any branch below that sets no timestamp answers with OASTime.dt1970. Any branch that
            ' sets no value answers Success with Nothing, for example SourceValuesOnBadQuality
            ' holding a value that none of its four cases name.
            nCurrentTimeStamp = OASTime.dt1970

            ' Holds the time-on and count object picked by Parameter. It is read only in the count
            ' branch at the end of the conversion Select and is not assigned anywhere else.
            Dim lParameterTimeOnAndCount As ClassTimeOnAndCountParameter

            nLocalIndex = 6

            'Do type conversions
            Try
                ' Every ParameterType beginning with "Bit" is handled here as a bit test, before
                ' any named case below is tried. The last two characters give the bit position, so
                ' positions below 10 need a leading zero. "Bit05" tests bit 5, while "Bit5" yields
                ' "t5", which is not a bit number and ends in an error answer.
                If ParameterType.StartsWith("Bit") Then
                    Dim nBitValue As ULong
                    Dim nBitTestString As String
                    Dim nBit As Integer
                    ' A fractional value is rounded by the ULong conversion below before any bit
                    ' is tested, with halves going to the even neighbour. Worked example: 37.4
                    ' becomes 37 and 2.5 becomes 2, so the bits tested are those of the rounded
                    ' integer.
                    Dim nBit1 As ULong

                    ' The parameter value must convert to ULong. A negative or non-numeric value
                    ' throws here, and the catch at the end of this block turns it into an error
                    ' answer that carries the exception message.
                    nBitValue = CType(nParameter.Value, ULong)
                    ' Only the last two characters are read, so longer suffixes are cut short:
                    ' "Bit123" tests bit 23 and "Bit100" tests bit 0. The value conversion above
                    ' runs first, so a value that cannot become ULong fails with its own exception
                    ' text even when the suffix is also bad.
                    nBitTestString = ParameterType.Substring(ParameterType.Length - 2, 2)
                    ' CheckIfLong decides whether the two characters are usable as a number. If it
                    ' rejects them, control skips the shift and drops to the bit-value error
                    ' answer.
                    If CheckIfLong(nBitTestString) Then
                        ' If the suffix is "-1" and it passes the number test, ToInt32 gives -1,
                        ' which the range check then rejects. A suffix such as "99" parses but
                        ' also fails the range check, so the largest usable suffix is "63".
                        nBit = Convert.ToInt32(nBitTestString)

                        nBit1 = 1
                        ' Only positions 0 to 63 fit in a ULong. This range check matters because
                        ' VB masks a ULong shift count to six bits, so a shift of 64 would test
                        ' bit 0 instead of failing.
                        If nBit >= 0 And nBit < 64 Then
                            nBit1 = nBit1 << nBit   'Remake the bit in to bit position 1, 2, 4, 8, 16, etc

                            ' Worked example: the value 37 is binary 100101. For "Bit05" the mask
                            ' is 1 << 5 = 32, and 37 And 32 = 32, so the answer is True. For
                            ' "Bit01" the mask is 2, and 37 And 2 = 0, so the answer is False.
                            Dim nCheck As ULong = nBitValue And nBit1
                            If nCheck > 0 Then   'We have a match
                                nCurrentParameterValue = True
                            Else
                                nCurrentParameterValue = False
                            End If

                            ' A passing bit test returns here with the parameter's own TimeStamp
                            ' and never reaches the shared Success exit. A failed bit (False) is
                            ' still a Success answer, not an error.
                            nReturn(0) = "Success"
                            nReturn(1) = nCurrentParameterValue
                            nReturn(2) = nParameter.TimeStamp

                            Return nReturn
                        End If
                    End If


                    ' Reached when the last two characters are not a number from 0 to 63.
                    nReturn(0) = "Error"
                    nReturn(1) = "Cannot Obtain Bit Value from Integer"
                    nReturn(2) = OASTime.dt1970

                    Return nReturn
                Else
                    ' VB runs only the first Case whose list matches ParameterType. The named
                    ' cases below either return directly or set the value and timestamp for the
                    ' shared exit after this Try. Names matching nothing fall to the count branch
                    ' at the end.
                    Select Case ParameterType
                        ' These types read back False every time. Only the timestamp comes from
                        ' the parameter.
                        Case "Acknowledge", "LatchReset", "TimeOnAndCountsReset"
                            nCurrentParameterValue = False
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DataType"
                            ' An unknown data type value reads as Nothing with a Success status,
                            ' not as an error.
                            Select Case CType(nParameter.DataType, ClassOASProperties.DataTypeTypes)
                                ' DataType is converted to DataTypeTypes before matching, so the
                                ' cases follow that enum. DoubleFloat answers "Float", the same
                                ' text as the unconfigured default, while SingleFloat answers
                                ' "Single".
                                Case ClassOASProperties.DataTypeTypes.DoubleFloat
                                    nCurrentParameterValue = "Float"
                                ' IntegerNumber answers "Integer" and LogicalDiscrete answers
                                ' "Discrete", the same text the digital limit's default DataType
                                ' uses.
                                Case ClassOASProperties.DataTypeTypes.IntegerNumber
                                    nCurrentParameterValue = "Integer"
                                Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                                    nCurrentParameterValue = "Discrete"
                                Case ClassOASProperties.DataTypeTypes.TextString
                                    nCurrentParameterValue = "Text"
                                Case ClassOASProperties.DataTypeTypes.JSON
                                    nCurrentParameterValue = "JSON"
                                Case ClassOASProperties.DataTypeTypes.SingleFloat
                                    nCurrentParameterValue = "Single"
                                Case ClassOASProperties.DataTypeTypes.SByteInteger
                                    nCurrentParameterValue = "SByte"
                                Case ClassOASProperties.DataTypeTypes.ByteInteger
                                    nCurrentParameterValue = "Byte"
                                Case ClassOASProperties.DataTypeTypes.ShortInteger
                                    nCurrentParameterValue = "Short"
                                Case ClassOASProperties.DataTypeTypes.UShortInteger
                                    nCurrentParameterValue = "UShort"
                                Case ClassOASProperties.DataTypeTypes.UIntegerNumber
                                    nCurrentParameterValue = "UInteger"
                                Case ClassOASProperties.DataTypeTypes.LongInteger
                                    nCurrentParameterValue = "Long"
                                Case ClassOASProperties.DataTypeTypes.ULongInteger
                                    nCurrentParameterValue = "ULong"
                                Case ClassOASProperties.DataTypeTypes.ArrayDouble
                                    nCurrentParameterValue = "ArrayDouble"
                                Case ClassOASProperties.DataTypeTypes.ArrayInteger
                                    nCurrentParameterValue = "ArrayInteger"
                                Case ClassOASProperties.DataTypeTypes.ArrayString
                                    nCurrentParameterValue = "ArrayString"
                                Case ClassOASProperties.DataTypeTypes.ArraySingle
                                    nCurrentParameterValue = "ArraySingle"
                                Case ClassOASProperties.DataTypeTypes.ArrayByte
                                    nCurrentParameterValue = "ArrayByte"
                                Case ClassOASProperties.DataTypeTypes.ArrayBool
                                    nCurrentParameterValue = "ArrayBool"
                                Case ClassOASProperties.DataTypeTypes.ObjectType
                                    nCurrentParameterValue = "ObjectType"
                                Case Else
                                    nCurrentParameterValue = Nothing
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DefaultValueType"
                            ' This list has no JSON or array names, so those default value types
                            ' read as Nothing.
                            Select Case CType(nParameter.DefaultValueType, ClassOASProperties.DataTypeTypes)
                                ' DefaultValueType uses a shorter list than DataType above. A
                                ' stored ArrayDouble, for example, answers "ArrayDouble" under
                                ' DataType but Nothing under DefaultValueType.
                                Case ClassOASProperties.DataTypeTypes.DoubleFloat
                                    nCurrentParameterValue = "Float"
                                Case ClassOASProperties.DataTypeTypes.IntegerNumber
                                    nCurrentParameterValue = "Integer"
                                Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                                    nCurrentParameterValue = "Discrete"
                                Case ClassOASProperties.DataTypeTypes.TextString
                                    nCurrentParameterValue = "Text"
                                Case ClassOASProperties.DataTypeTypes.SingleFloat
                                    nCurrentParameterValue = "Single"
                                Case ClassOASProperties.DataTypeTypes.SByteInteger
                                    nCurrentParameterValue = "SByte"
                                Case ClassOASProperties.DataTypeTypes.ByteInteger
                                    nCurrentParameterValue = "Byte"
                                Case ClassOASProperties.DataTypeTypes.ShortInteger
                                    nCurrentParameterValue = "Short"
                                Case ClassOASProperties.DataTypeTypes.UShortInteger
                                    nCurrentParameterValue = "UShort"
                                Case ClassOASProperties.DataTypeTypes.UIntegerNumber
                                    nCurrentParameterValue = "UInteger"
                                Case ClassOASProperties.DataTypeTypes.LongInteger
                                    nCurrentParameterValue = "Long"
                                Case ClassOASProperties.DataTypeTypes.ULongInteger
                                    nCurrentParameterValue = "ULong"
                                Case ClassOASProperties.DataTypeTypes.ObjectType
                                    nCurrentParameterValue = "ObjectType"
                                Case Else
                                    nCurrentParameterValue = Nothing
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DefaultValue"
                            ' The default value is returned exactly as the parameter stores it. It
                            ' is not converted to match DefaultValueType, so the boxed type is
                            ' whatever object was stored.
                            nCurrentParameterValue = nParameter.DefaultValue
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TagForSourceOnBadQuality"
                            nCurrentParameterValue = nParameter.TagForSourceOnBadQuality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SourceValuesOnBadQuality"
                            ' These four answers return at once with the parameter's timestamp. A
                            ' value matching none of them falls through with no value and no
                            ' timestamp set.
                            Select Case nParameter.SourceValuesOnBadQuality
                                Case ClassParameter.ValuesOnBadQualityTypes.NormalBadQuality
                                    nReturn(0) = "Success"
                                    nReturn(1) = "NormalBadQuality"
                                    nReturn(2) = nParameter.TimeStamp

                                    Return nReturn
                                Case ClassParameter.ValuesOnBadQualityTypes.SetToDefaults
                                    nReturn(0) = "Success"
                                    nReturn(1) = "SetToDefaults"
                                    nReturn(2) = nParameter.TimeStamp

                                    Return nReturn
                                Case ClassParameter.ValuesOnBadQualityTypes.HoldToLastGoodValue
                                    nReturn(0) = "Success"
                                    nReturn(1) = "HoldToLastGoodValue"
                                    nReturn(2) = nParameter.TimeStamp

                                    Return nReturn
                                Case ClassParameter.ValuesOnBadQualityTypes.SetToTagValue
                                    nReturn(0) = "Success"
                                    nReturn(1) = "SetToTagValue"
                                    nReturn(2) = nParameter.TimeStamp

                                    Return nReturn
                            End Select
                        Case "OverrideOPCQualityOnBadQuality"
                            ' Like the four SourceValuesOnBadQuality answers above, this case
                            ' returns directly with the parameter's TimeStamp instead of going
                            ' through the shared exit.
                            nReturn(0) = "Success"
                            nReturn(1) = nParameter.OverrideOPCQualityOnBadQuality
                            nReturn(2) = nParameter.TimeStamp

                            Return nReturn
                        ' The value is returned whatever its quality. Only the "Value"/"Value"
                        ' request answered near the top withholds bad-quality values.
                        Case "Value"
                            nCurrentParameterValue = nParameter.Value
                            nCurrentTimeStamp = nParameter.TimeStamp
                        ' Acknowledged reads AlarmAcknowledged, the same property as the
                        ' AlarmAcknowledged type further down. On a configured parameter the two
                        ' names therefore give the same answer.
                        Case "Acknowledged"
                            nCurrentParameterValue = nParameter.AlarmAcknowledged
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SimulationRate"
                            nCurrentParameterValue = nParameter.SimulationRate
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SimulationType"
                            ' ToString gives the enum member name. The answer is therefore text
                            ' such as "Ramp", in the same form as the unconfigured default.
                            nCurrentParameterValue = nParameter.SimulationType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "EnableBitmask"
                            ' EnableBitmask does not begin with "Bit", so this request reaches the
                            ' named cases here instead of being treated as a bit test.
                            nCurrentParameterValue = nParameter.EnableBitmask
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BitmaskCompress"
                            nCurrentParameterValue = nParameter.BitmaskCompress
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Bitmask"
                            nCurrentParameterValue = nParameter.Bitmask
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Gain"
                            nCurrentParameterValue = nParameter.Gain
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Offset"
                            nCurrentParameterValue = nParameter.Offset
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "HighRange"
                            nCurrentParameterValue = nParameter.HighRange
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "LowRange"
                            nCurrentParameterValue = nParameter.LowRange
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "LimitWrites"
                            nCurrentParameterValue = nParameter.LimitWrites
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OutOfRange"
                            nCurrentParameterValue = nParameter.OutOfRange
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ReadOnlyValue"
                            nCurrentParameterValue = nParameter.ReadOnlyValue
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "WriteOnlyValue"
                            nCurrentParameterValue = nParameter.WriteOnlyValue
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OneOrMoreAlarmsDisabled"
                            ' This is read from the tag, not the parameter, so every Parameter
                            ' gives the same value. Only the timestamp differs.
                            nCurrentParameterValue = nTag.OneOrMoreAlarmsDisabled
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OneOrMoreAlarmsPotentiallyDisabled"
                            ' Like OneOrMoreAlarmsDisabled, this flag is read from the tag, not
                            ' the parameter. It is dated with the TimeStamp of whichever parameter
                            ' was selected.
                            nCurrentParameterValue = nTag.OneOrMoreAlarmsPotentiallyDisabled
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ParameterSource"
                            ' This mapping writes each text out explicitly instead of using
                            ' ToString. Adding a member to ParameterSourceType therefore needs a
                            ' matching Case here, or that member answers Nothing.
                            Select Case nParameter.ParameterSource
                                Case ClassParameter.ParameterSourceType.Value
                                    nCurrentParameterValue = "Value"
                                Case ClassParameter.ParameterSourceType.OPCItem
                                    nCurrentParameterValue = "OPCItem"
                                Case ClassParameter.ParameterSourceType.Modbus
                                    nCurrentParameterValue = "Modbus"
                                Case ClassParameter.ParameterSourceType.MTConnect
                                    nCurrentParameterValue = "MTConnect"
                                Case ClassParameter.ParameterSourceType.BACnet
                                    nCurrentParameterValue = "BACnet"
                                Case ClassParameter.ParameterSourceType.ABLogix
                                    nCurrentParameterValue = "ABLogix"
                                Case ClassParameter.ParameterSourceType.ABSmart
                                    nCurrentParameterValue = "ABSmart"
                                Case ClassParameter.ParameterSourceType.SNMP
                                    nCurrentParameterValue = "SNMP"
                                Case ClassParameter.ParameterSourceType.ABClassic
                                    nCurrentParameterValue = "ABClassic"
                                Case ClassParameter.ParameterSourceType.Siemens
                                    nCurrentParameterValue = "Siemens"
                                Case ClassParameter.ParameterSourceType.Database
                                    nCurrentParameterValue = "Database"
                                Case ClassParameter.ParameterSourceType.MQTT
                                    nCurrentParameterValue = "MQTT"
                                Case ClassParameter.ParameterSourceType.SparkplugB
                                    nCurrentParameterValue = "SparkplugB"
                                Case ClassParameter.ParameterSourceType.Kafka
                                    nCurrentParameterValue = "Kafka"
                                Case ClassParameter.ParameterSourceType.AWSIoTGateway
                                    nCurrentParameterValue = "AWSIoTGateway"
                                Case ClassParameter.ParameterSourceType.CANBus
                                    nCurrentParameterValue = "CANBus"
                                Case ClassParameter.ParameterSourceType.oBIX
                                    nCurrentParameterValue = "oBIX"
                                Case ClassParameter.ParameterSourceType.OPCUA
                                    nCurrentParameterValue = "OPCUA"
                                Case ClassParameter.ParameterSourceType.Calc
                                    ' The Calc source is answered as "Calculation", not by its
                                    ' enum member name.
                                    nCurrentParameterValue = "Calculation"
                                Case ClassParameter.ParameterSourceType.JSON
                                    nCurrentParameterValue = "JSON"
                                Case ClassParameter.ParameterSourceType.Tag
                                    nCurrentParameterValue = "Tag"
                                Case ClassParameter.ParameterSourceType.Year
                                    nCurrentParameterValue = "Year"
                                Case ClassParameter.ParameterSourceType.Month
                                    nCurrentParameterValue = "Month"
                                Case ClassParameter.ParameterSourceType.Day
                                    nCurrentParameterValue = "Day"
                                Case ClassParameter.ParameterSourceType.Hour
                                    nCurrentParameterValue = "Hour"
                                Case ClassParameter.ParameterSourceType.Minute
                                    nCurrentParameterValue = "Minute"
                                Case ClassParameter.ParameterSourceType.Second
                                    nCurrentParameterValue = "Second"
                                Case ClassParameter.ParameterSourceType.SecondsToday
                                    nCurrentParameterValue = "SecondsToday"
                                Case ClassParameter.ParameterSourceType.Weekday
                                    nCurrentParameterValue = "Weekday"
                                Case ClassParameter.ParameterSourceType.WeekdayName
                                    nCurrentParameterValue = "WeekdayName"
                                Case ClassParameter.ParameterSourceType.DateTimeString
                                    nCurrentParameterValue = "DateTimeString"
                                Case ClassParameter.ParameterSourceType.UTCYear
                                    nCurrentParameterValue = "UTCYear"
                                Case ClassParameter.ParameterSourceType.UTCMonth
                                    nCurrentParameterValue = "UTCMonth"
                                Case ClassParameter.ParameterSourceType.UTCDay
                                    nCurrentParameterValue = "UTCDay"
                                Case ClassParameter.ParameterSourceType.UTCHour
                                    nCurrentParameterValue = "UTCHour"
                                Case ClassParameter.ParameterSourceType.UTCMinute
                                    nCurrentParameterValue = "UTCMinute"
                                Case ClassParameter.ParameterSourceType.UTCSecond
                                    nCurrentParameterValue = "UTCSecond"
                                Case ClassParameter.ParameterSourceType.UTCSecondsToday
                                    nCurrentParameterValue = "UTCSecondsToday"
                                Case ClassParameter.ParameterSourceType.UTCWeekday
                                    nCurrentParameterValue = "UTCWeekday"
                                Case ClassParameter.ParameterSourceType.UTCWeekdayName
                                    nCurrentParameterValue = "UTCWeekdayName"
                                Case ClassParameter.ParameterSourceType.UTCDateTimeString
                                    nCurrentParameterValue = "UTCDateTimeString"
                                Case ClassParameter.ParameterSourceType.UDPClientTag
                                    nCurrentParameterValue = "UDPClientTag"
                                Case ClassParameter.ParameterSourceType.FileBinary
                                    nCurrentParameterValue = "FileBinary"
                                Case ClassParameter.ParameterSourceType.FileText
                                    nCurrentParameterValue = "FileText"
                                Case ClassParameter.ParameterSourceType.FileXML
                                    nCurrentParameterValue = "FileXML"
                                Case ClassParameter.ParameterSourceType.Simulation
                                    nCurrentParameterValue = "Simulation"
                                Case ClassParameter.ParameterSourceType.AzureIoT
                                    nCurrentParameterValue = "AzureIoT"
                                Case ClassParameter.ParameterSourceType.GPIO
                                    nCurrentParameterValue = "GPIO"
                                ' All system-metric sources answer as "System".
                                ' ParameterSourceSystem tells which metric it is.
                                Case ClassParameter.ParameterSourceType.SysCPUPercent, ClassParameter.ParameterSourceType.SysWorkingSetMB, ClassParameter.ParameterSourceType.SysPrivateBytesMB, ClassParameter.ParameterSourceType.SysManagedHeapMB, ClassParameter.ParameterSourceType.SysThreadCount, ClassParameter.ParameterSourceType.SysHandleCount, ClassParameter.ParameterSourceType.SysGCGen0, ClassParameter.ParameterSourceType.SysGCGen1, ClassParameter.ParameterSourceType.SysGCGen2, ClassParameter.ParameterSourceType.SysUptimeSeconds, ClassParameter.ParameterSourceType.SysDiskFreePercent, ClassParameter.ParameterSourceType.SysDiskFreeBytes, ClassParameter.ParameterSourceType.SysDiskTotalBytes, ClassParameter.ParameterSourceType.SysDiskUsedPercent, ClassParameter.ParameterSourceType.SysProcessCPUPercent, ClassParameter.ParameterSourceType.SysMemoryUsedPercent, ClassParameter.ParameterSourceType.SysMemoryUsedMB, ClassParameter.ParameterSourceType.SysMemoryTotalMB, ClassParameter.ParameterSourceType.SysMemoryAvailableMB, ClassParameter.ParameterSourceType.SysSystemUptimeSeconds, ClassParameter.ParameterSourceType.SysProcessCount, ClassParameter.ParameterSourceType.SysNetworkReceivedKbps, ClassParameter.ParameterSourceType.SysNetworkSentKbps, ClassParameter.ParameterSourceType.SysNetworkErrorsPerSec, ClassParameter.ParameterSourceType.SysNetworkAvailable
                                    nCurrentParameterValue = "System"
                                Case Else
                                    ' Sources not listed above answer Nothing.
                                    nCurrentParameterValue = Nothing
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCItem"
                            nCurrentParameterValue = nParameter.OPCItem
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCAccessPath"
                            nCurrentParameterValue = nParameter.OPCAccessPath
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TagClientItem"
                            nCurrentParameterValue = nParameter.TagClientItem
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "UDPClientItem"
                            nCurrentParameterValue = nParameter.UDPClientItem
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality"
                            ' Quality and QualityActual read two separate properties, Quality and
                            ' ActualQuality, on the same parameter object.
                            nCurrentParameterValue = nParameter.Quality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "QualityActual"
                            nCurrentParameterValue = nParameter.ActualQuality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        ' Both spellings are accepted.
                        Case "TimeStamp", "Timestamp"
                            nCurrentParameterValue = nParameter.TimeStamp
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimestampString"
                            ' The date part follows the current culture's short date pattern, so
                            ' the same timestamp reads differently under different regional
                            ' settings. The time part is always 24-hour HH:mm:ss and drops
                            ' milliseconds.
                            nCurrentParameterValue = nParameter.TimeStamp.ToShortDateString & " " & nParameter.TimeStamp.ToString("HH:mm:ss")
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimestampTicks"
                            ' Ticks come from the stored timestamp as it is, whatever its Kind.
                            ' Unlike the default table, no UTC or local choice is applied here.
                            nCurrentParameterValue = nParameter.TimeStamp.Ticks
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimestampUNIX"
                            ' A stored timestamp earlier than OASTime.dt1970 gives a negative
                            ' number of seconds, and any fraction of a second is kept.
                            nCurrentParameterValue = nParameter.TimeStamp.Subtract(OASTime.dt1970).TotalSeconds
                            nCurrentTimeStamp = nParameter.TimeStamp
                        ' Polled and previous timestamp types report their own time as element 2,
                        ' not the parameter's main TimeStamp.
                        Case "TimeStampPolled", "TimestampPolled"
                            nCurrentParameterValue = nParameter.TimeStampPolled
                            nCurrentTimeStamp = nParameter.TimeStampPolled
                        Case "TimestampPolledString", "TimeStampPolledString"
                            nCurrentParameterValue = nParameter.TimeStampPolled.ToShortDateString & " " & nParameter.TimeStampPolled.ToString("HH:mm:ss")
                            nCurrentTimeStamp = nParameter.TimeStampPolled
                        Case "TimestampPolledTicks", "TimeStampPolledTicks"
                            nCurrentParameterValue = nParameter.TimeStampPolled.Ticks
                            nCurrentTimeStamp = nParameter.TimeStampPolled
                        Case "TimestampPolledUNIX", "TimeStampPolledUNIX"
                            nCurrentParameterValue = nParameter.TimeStampPolled.Subtract(OASTime.dt1970).TotalSeconds
                            nCurrentTimeStamp = nParameter.TimeStampPolled
                        Case "PreviousTimestamp"
                            ' PreviousTimestamp has String and Ticks forms but no UNIX form.
                            ' "PreviousTimestampUNIX" therefore reaches the final Case Else and
                            ' returns the generic error.
                            nCurrentParameterValue = nParameter.PreviousTimeStamp
                            nCurrentTimeStamp = nParameter.PreviousTimeStamp
                        Case "PreviousTimestampString"
                            nCurrentParameterValue = nParameter.PreviousTimeStamp.ToShortDateString & " " & nParameter.PreviousTimeStamp.ToString("HH:mm:ss")
                            nCurrentTimeStamp = nParameter.PreviousTimeStamp
                        Case "PreviousTimestampTicks"
                            nCurrentParameterValue = nParameter.PreviousTimeStamp.Ticks
                            nCurrentTimeStamp = nParameter.PreviousTimeStamp
                        Case "PreviousValue"
                            nCurrentParameterValue = nParameter.PreviousValue
                            ' PreviousValue is dated with PreviousTimeStamp, so the value and the
                            ' timestamp describe the same earlier sample.
                            nCurrentTimeStamp = nParameter.PreviousTimeStamp
                        Case "TextValue"
                            ' TextValue and AlarmText both return AlarmText.
                            nCurrentParameterValue = nParameter.AlarmText
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "IsTrendPoint"
                            nCurrentParameterValue = nParameter.IsTrendPoint
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeStampOffsetHours"
                            nCurrentParameterValue = nParameter.TimeStampOffsetHours
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Desc"
                            nCurrentParameterValue = nParameter.Desc
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmText"
                            nCurrentParameterValue = nParameter.AlarmText
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SetAlarmText"
                            ' SetAlarmText and SetAlarmTextType read the same field. Here any
                            ' nonzero value reads True, while SetAlarmTextType returns the value's
                            ' name.
                            If nParameter.SetAlarmText <> 0 Then
                                nCurrentParameterValue = True
                            Else
                                nCurrentParameterValue = False
                            End If
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SetAlarmTextType"
                            ' The stored value is turned into text with ToString. If the field
                            ' holds an enum, the answer is its member name; otherwise it is the
                            ' value's own text.
                            nCurrentParameterValue = nParameter.SetAlarmText.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SetAlarmTextTag"
                            nCurrentParameterValue = nParameter.SetAlarmTextTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SetAlarmTextCalculation"
                            nCurrentParameterValue = nParameter.SetAlarmTextCalculation
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DigitalAlarmTextAppendTrue"
                            nCurrentParameterValue = nParameter.DigitalAlarmTextAppendTrue
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DigitalAlarmTextAppendFalse"
                            nCurrentParameterValue = nParameter.DigitalAlarmTextAppendFalse
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ResetTimeOnAndCount"
                            nCurrentParameterValue = nParameter.ResetTimeOnAndCount
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ResetTimeOnAndCountTag"
                            nCurrentParameterValue = nParameter.ResetTimeOnAndCountTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Units"
                            nCurrentParameterValue = nParameter.Units
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Document"
                            nCurrentParameterValue = nParameter.Document
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TagID"
                            nCurrentParameterValue = nParameter.TagID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUpdateRate"
                            nCurrentParameterValue = nParameter.OPCUpdateRate
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCEnumerated"
                            nCurrentParameterValue = nParameter.OPCEnumerated
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCEnumeratedValues"
                            nCurrentParameterValue = nParameter.OPCEnumeratedValues
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "UseEnumeratedIndex"
                            nCurrentParameterValue = nParameter.UseEnumeratedIndex
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "EnumeratedIndex"
                            nCurrentParameterValue = nParameter.EnumeratedIndex
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterface"
                            nCurrentParameterValue = nParameter.DriverInterface
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterfacePollingRate"
                            nCurrentParameterValue = nParameter.DriverInterfacePollingRate
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterfaceKeepItemOnScan"
                            nCurrentParameterValue = nParameter.DriverInterfaceKeepItemOnScan
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterfaceEnableDeviceRead"
                            nCurrentParameterValue = nParameter.DriverInterfaceEnableDeviceRead
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterfaceDeviceReadTag"
                            nCurrentParameterValue = nParameter.DriverInterfaceDeviceReadTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterfaceEnableComm"
                            nCurrentParameterValue = nParameter.DriverInterfaceEnableComm
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DriverInterfaceEnableCommTag"
                            nCurrentParameterValue = nParameter.DriverInterfaceEnableCommTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "QualityStatsResetByTag"
                            nCurrentParameterValue = nParameter.QualityStatsResetByTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "QualityStatsResetTag"
                            nCurrentParameterValue = nParameter.QualityStatsResetTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnectDataType"
                            ' Enum-valued settings on this path are turned into member names with
                            ' ToString, while plain settings keep their stored types. Callers
                            ' should expect text for every setting whose case calls ToString.
                            nCurrentParameterValue = nParameter.MTConnectDataType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Id"
                            nCurrentParameterValue = nParameter.MTConnect_Id
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Name"
                            nCurrentParameterValue = nParameter.MTConnect_Name
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Type"
                            nCurrentParameterValue = nParameter.MTConnect_Type
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_SubType"
                            nCurrentParameterValue = nParameter.MTConnect_SubType
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Category"
                            nCurrentParameterValue = nParameter.MTConnect_Category
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Statistic"
                            nCurrentParameterValue = nParameter.MTConnect_Statistic
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Representation"
                            nCurrentParameterValue = nParameter.MTConnect_Representation
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_NativeUnits"
                            nCurrentParameterValue = nParameter.MTConnect_NativeUnits
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_Units"
                            nCurrentParameterValue = nParameter.MTConnect_Units
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_NativeScale"
                            nCurrentParameterValue = nParameter.MTConnect_NativeScale
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_SignificantDigits"
                            nCurrentParameterValue = nParameter.MTConnect_SignificantDigits
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_SampleRate"
                            nCurrentParameterValue = nParameter.MTConnect_SampleRate
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MTConnect_CoordinateSystem"
                            nCurrentParameterValue = nParameter.MTConnect_CoordinateSystem
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_DeviceInstance"
                            nCurrentParameterValue = nParameter.BACnet_DeviceInstance
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_ObjectType"
                            nCurrentParameterValue = nParameter.BACnet_ObjectType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_ObjectInstance"
                            nCurrentParameterValue = nParameter.BACnet_ObjectInstance
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_Property"
                            nCurrentParameterValue = nParameter.BACnet_Property.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_PropertyNumber"
                            nCurrentParameterValue = nParameter.BACnet_PropertyNumber
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_ArrayIndex"
                            nCurrentParameterValue = nParameter.BACnet_ArrayIndex
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_WritePriority"
                            nCurrentParameterValue = nParameter.BACnet_WritePriority
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_UseCOV"
                            nCurrentParameterValue = nParameter.BACnet_UseCOV
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BACnet_ReleaseAfter"
                            nCurrentParameterValue = nParameter.BACnet_ReleaseAfter
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "BCMPin"
                            ' The pin and the mode are returned as text through ToString, not as
                            ' numbers.
                            nCurrentParameterValue = nParameter.BCMPin.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "PinMode"
                            nCurrentParameterValue = nParameter.PinMode.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TableName"
                            nCurrentParameterValue = nParameter.TableName
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "UseTagValueForTableName"
                            nCurrentParameterValue = nParameter.UseTagValueForTableName
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TagForTableName"
                            nCurrentParameterValue = nParameter.TagForTableName
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "FieldName"
                            nCurrentParameterValue = nParameter.FieldName
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "FieldDataType"
                            ' FieldDataType becomes its member name, the same form as the
                            ' unconfigured default.
                            nCurrentParameterValue = nParameter.FieldDataType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "WhereString"
                            nCurrentParameterValue = nParameter.WhereString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "UseTagValueForWhereString"
                            nCurrentParameterValue = nParameter.UseTagValueForWhereString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TagForWhereString"
                            nCurrentParameterValue = nParameter.TagForWhereString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OrderByString"
                            nCurrentParameterValue = nParameter.OrderByString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "UseTagValueForOrderByString"
                            nCurrentParameterValue = nParameter.UseTagValueForOrderByString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TagForOrderByString"
                            nCurrentParameterValue = nParameter.TagForOrderByString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusMemoryType"
                            nCurrentParameterValue = nParameter.ModbusMemoryType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusDeviceAddress"
                            nCurrentParameterValue = nParameter.ModbusDeviceAddress
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusDataType"
                            nCurrentParameterValue = nParameter.ModbusDataType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusAddress"
                            nCurrentParameterValue = nParameter.ModbusAddress
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusBitPosition"
                            nCurrentParameterValue = nParameter.ModbusBitPosition
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusNumberOfWordsForString"
                            nCurrentParameterValue = nParameter.ModbusNumberOfWordsForString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusMaxWordsPerPacket"
                            nCurrentParameterValue = nParameter.ModbusMaxWordsPerPacket
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusMaxBitsPerPacket"
                            nCurrentParameterValue = nParameter.ModbusMaxBitsPerPacket
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusLittleEndian"
                            nCurrentParameterValue = nParameter.ModbusLittleEndian
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ParameterSourceSystem"
                            nCurrentParameterValue = nParameter.ParameterSourceSystem.ToString.Replace("_x_", " ")
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SystemDrive"
                            nCurrentParameterValue = nParameter.SystemDrive.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SNMPOid"
                            nCurrentParameterValue = nParameter.SNMPOid
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SNMPWriteType"
                            nCurrentParameterValue = nParameter.SNMPWriteType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "oBIX_Href"
                            nCurrentParameterValue = nParameter.oBIX_Href
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "oBIX_Field"
                            nCurrentParameterValue = nParameter.oBIX_Field.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "oBIX_ValueChild"
                            nCurrentParameterValue = nParameter.oBIX_ValueChild
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "oBIX_WriteMethod"
                            nCurrentParameterValue = nParameter.oBIX_WriteMethod.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "oBIX_WriteOperation"
                            nCurrentParameterValue = nParameter.oBIX_WriteOperation
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "oBIX_OverrideDuration"
                            nCurrentParameterValue = nParameter.oBIX_OverrideDuration
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusWordSwap"
                            nCurrentParameterValue = nParameter.ModbusWordSwap
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusByteSwap"
                            nCurrentParameterValue = nParameter.ModbusByteSwap
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ModbusZeroBasedAddressing"
                            nCurrentParameterValue = nParameter.ModbusZeroBasedAddressing
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "CANBusBlockNumber"
                            nCurrentParameterValue = nParameter.CANBusBlockNumber
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "CANBusIndex"
                            nCurrentParameterValue = nParameter.CANBusIndex
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "CANBusBlockType"
                            nCurrentParameterValue = nParameter.CANBusBlockType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ABLogixDataType"
                            nCurrentParameterValue = nParameter.ABLogixDataType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ABAddress"
                            ' The request name and the property differ here: ABAddress reads the
                            ' parameter's ABLogixAddress property.
                            nCurrentParameterValue = nParameter.ABLogixAddress
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SiemensAddress"
                            nCurrentParameterValue = nParameter.SiemensAddress
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SiemensDataType"
                            ' This drops the first 16 characters of the enum member name. A name
                            ' shorter than 16 characters makes Remove throw, which ends in the
                            ' error answer at the end of this block.
                            nCurrentParameterValue = nParameter.SiemensDataType.ToString.Remove(0, 16)
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SiemensStringLength"
                            nCurrentParameterValue = nParameter.SiemensStringLength
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ArrayLength"
                            ' ArrayLength has no entry in the default table, so an unconfigured
                            ' limit answers Success with Nothing for it.
                            nCurrentParameterValue = nParameter.ArrayLength
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "KafkaTopic"
                            nCurrentParameterValue = nParameter.KafkaTopic
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MQTTTopic"
                            nCurrentParameterValue = nParameter.MQTTTopic
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MQTTQoS"
                            ' The QoS setting becomes its member name. The unconfigured default
                            ' "AtMostOnce" is written as a literal, so both paths return text.
                            nCurrentParameterValue = nParameter.MQTTQoS.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MQTTTopicTimeout"
                            nCurrentParameterValue = nParameter.MQTTTopicTimeout
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MQTTIncludeTimeStamp"
                            nCurrentParameterValue = nParameter.MQTTIncludeTimeStamp
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "MQTTIncludeQuality"
                            nCurrentParameterValue = nParameter.MQTTIncludeQuality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBClientGroupID"
                            nCurrentParameterValue = nParameter.SpBClientGroupID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBClientEdgeNodeID"
                            nCurrentParameterValue = nParameter.SpBClientEdgeNodeID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBClientDeviceID"
                            nCurrentParameterValue = nParameter.SpBClientDeviceID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBClientMetricName"
                            nCurrentParameterValue = nParameter.SpBClientMetricName
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBHostGroupID"
                            ' The host-side identifiers have no defaults in the table above, so an
                            ' unconfigured limit answers Nothing for them. The client-side
                            ' identifiers, by contrast, default to "".
                            nCurrentParameterValue = nParameter.SpBHostGroupID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBHostEdgeNodeID"
                            nCurrentParameterValue = nParameter.SpBHostEdgeNodeID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBHostDeviceID"
                            nCurrentParameterValue = nParameter.SpBHostDeviceID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "SpBHostMetricName"
                            nCurrentParameterValue = nParameter.SpBHostMetricName
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AWSIoTGatewayTopic"
                            nCurrentParameterValue = nParameter.AWSIoTGatewayTopic
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AWSIoTGatewayTopicTimeout"
                            nCurrentParameterValue = nParameter.AWSIoTGatewayTopicTimeout
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AWSIoTGatewayIncludeTimeStamp"
                            nCurrentParameterValue = nParameter.AWSIoTGatewayIncludeTimeStamp
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AWSIoTGatewayIncludeQuality"
                            nCurrentParameterValue = nParameter.AWSIoTGatewayIncludeQuality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUANodeID"
                            nCurrentParameterValue = nParameter.OPCUANodeID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUANamespace"
                            nCurrentParameterValue = nParameter.OPCUANamespace
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUAIdType"
                            ' An Id type outside these four leaves the value Nothing. The same
                            ' holds for the data change trigger, deadband type and structure
                            ' conversion below.
                            Select Case nParameter.OPCUAIdType
                                Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                                    nCurrentParameterValue = "Guid"
                                Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                                    nCurrentParameterValue = "Numeric"
                                Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                                    nCurrentParameterValue = "Opaque"
                                Case ClassParameterOPCUATag.IdTypes.IdTypeString
                                    nCurrentParameterValue = "String"
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUARegisterNodeID"
                            nCurrentParameterValue = nParameter.OPCUARegisterNodeID
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUAQueueSize"
                            nCurrentParameterValue = nParameter.OPCUAQueueSize
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUADiscardOldest"
                            nCurrentParameterValue = nParameter.OPCUADiscardOldest
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUASamplingInterval"
                            nCurrentParameterValue = nParameter.OPCUASamplingInterval
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUADataChangeTrigger"
                            Select Case nParameter.OPCUADataChangeTrigger
                                Case ClassOASProperties.OPCUADataChangeTriggerTypes.Status
                                    nCurrentParameterValue = "Status"
                                Case ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue
                                    nCurrentParameterValue = "StatusValue"
                                Case ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValueTimestamp
                                    nCurrentParameterValue = "StatusValueTimestamp"
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUADeadbandType"
                            Select Case nParameter.OPCUADeadbandType
                                Case ClassOASProperties.OPCUADeadbandTypes.Absolute
                                    nCurrentParameterValue = "Absolute"
                                Case ClassOASProperties.OPCUADeadbandTypes.None
                                    nCurrentParameterValue = "None"
                                Case ClassOASProperties.OPCUADeadbandTypes.Percent
                                    nCurrentParameterValue = "Percent"
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUADeadband"
                            nCurrentParameterValue = nParameter.OPCUADeadband
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCUAStructureConversion"
                            Select Case nParameter.OPCUAStructureConversion
                                Case ClassParameterOPCUATag.StructureConversionTypes.JSON
                                    nCurrentParameterValue = "JSON"
                                Case ClassParameterOPCUATag.StructureConversionTypes.None
                                    nCurrentParameterValue = "None"
                            End Select
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmEnable"
                            nCurrentParameterValue = nParameter.AlarmEnable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "LatchEnable"
                            nCurrentParameterValue = nParameter.LatchEnable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "LogAsEvent"
                            nCurrentParameterValue = nParameter.LogAsEvent
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmPriority"
                            nCurrentParameterValue = nParameter.AlarmPriority
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmGroup"
                            nCurrentParameterValue = nParameter.AlarmGroup
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmEnableWithTag"
                            nCurrentParameterValue = nParameter.AlarmEnableWithTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmEnableTag"
                            nCurrentParameterValue = nParameter.AlarmEnableTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmEnableWithTagOnFalse"
                            nCurrentParameterValue = nParameter.AlarmEnableWithTagOnFalse
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DailyTimeRangeDisable"
                            nCurrentParameterValue = nParameter.DailyTimeRangeDisable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DailyTimeRangeDisableStartHour"
                            nCurrentParameterValue = nParameter.DailyTimeRangeDisableStartHour
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DailyTimeRangeDisableStartMinute"
                            nCurrentParameterValue = nParameter.DailyTimeRangeDisableStartMinute
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DailyTimeRangeDisableEndHour"
                            nCurrentParameterValue = nParameter.DailyTimeRangeDisableEndHour
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DailyTimeRangeDisableEndMinute"
                            nCurrentParameterValue = nParameter.DailyTimeRangeDisableEndMinute
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DateRangeDisable"
                            nCurrentParameterValue = nParameter.DateRangeDisable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DateRangeDisableStart"
                            ' The date range bounds are returned as Date values. The String forms
                            ' below format them the same way as the timestamps.
                            nCurrentParameterValue = nParameter.DateRangeDisableStart
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DateRangeDisableEnd"
                            nCurrentParameterValue = nParameter.DateRangeDisableEnd
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DateRangeDisableStartString"
                            nCurrentParameterValue = nParameter.DateRangeDisableStart.ToShortDateString & " " & nParameter.DateRangeDisableStart.ToString("HH:mm:ss")
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DateRangeDisableEndString"
                            nCurrentParameterValue = nParameter.DateRangeDisableEnd.ToShortDateString & " " & nParameter.DateRangeDisableEnd.ToString("HH:mm:ss")
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmDelayTime"
                            nCurrentParameterValue = nParameter.AlarmDelayTime
                            nCurrentTimeStamp = nParameter.TimeStamp
                        ' TimeDelayRemaining is accepted as another name for
                        ' AlarmDelayTimeRemaining.
                        Case "AlarmDelayTimeRemaining", "TimeDelayRemaining"
                            nCurrentParameterValue = nParameter.AlarmDelayTimeRemaining
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ROCAlarmType"
                            nCurrentParameterValue = nParameter.ROCAlarmType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmDeadband"
                            nCurrentParameterValue = nParameter.AlarmDeadband
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TrimAtFirstNull"
                            nCurrentParameterValue = nParameter.TrimAtFirstNull
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ResetValue"
                            nCurrentParameterValue = nParameter.ResetValue
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "ResetTimeDelay"
                            nCurrentParameterValue = nParameter.ResetTimeDelay
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Calculation"
                            nCurrentParameterValue = nParameter.Calculation
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "JSONStructure"
                            ' The JSON structure settings and KeysAndTags have no defaults in the
                            ' table above, so an unconfigured limit answers Nothing for them.
                            nCurrentParameterValue = nParameter.JSONStructure
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "JSONStructureFromTag"
                            nCurrentParameterValue = nParameter.JSONStructureFromTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "JSONStructureTag"
                            nCurrentParameterValue = nParameter.JSONStructureTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "KeysAndTags"
                            nCurrentParameterValue = nParameter.KeysAndTags
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetEnable"
                            ' TargetEnable, and every target setting after
                            ' TargetWriteContinuouslyFrequency, has no default in the table above.
                            ' An unconfigured limit therefore answers Nothing for each of them.
                            nCurrentParameterValue = nParameter.TargetEnable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetOPCItem"
                            nCurrentParameterValue = nParameter.TargetOPCItem
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetOPCAccessPath"
                            nCurrentParameterValue = nParameter.TargetOPCAccessPath
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetOPCUpdateRate"
                            nCurrentParameterValue = nParameter.TargetOPCUpdateRate
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetDeadband"
                            nCurrentParameterValue = nParameter.TargetDeadband
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetWriteContinuously"
                            nCurrentParameterValue = nParameter.TargetWriteContinuously
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetWriteContinuouslyFrequency"
                            nCurrentParameterValue = nParameter.TargetWriteContinuouslyFrequency
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetDestinationType"
                            nCurrentParameterValue = nParameter.TargetDestinationType.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetTag"
                            nCurrentParameterValue = nParameter.TargetTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetAzureIoTDriverInterface"
                            nCurrentParameterValue = nParameter.TargetAzureIoTDriverInterface
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetMQTTDriverInterface"
                            nCurrentParameterValue = nParameter.TargetMQTTDriverInterface
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetMQTTTopic"
                            nCurrentParameterValue = nParameter.TargetMQTTTopic
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetMQTTQoS"
                            nCurrentParameterValue = nParameter.TargetMQTTQoS.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetMQTTIncludeTimeStamp"
                            nCurrentParameterValue = nParameter.TargetMQTTIncludeTimeStamp
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TargetMQTTIncludeQuality"
                            nCurrentParameterValue = nParameter.TargetMQTTIncludeQuality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "EnableAlarmAck"
                            nCurrentParameterValue = nParameter.EnableAlarmAck
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmAckGroups"
                            nCurrentParameterValue = nParameter.AlarmAckGroups
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeOnAndCountEnable"
                            nCurrentParameterValue = nParameter.TimeOnAndCountEnable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeOnAndCountCurrentDayResetHour"
                            nCurrentParameterValue = nParameter.TimeOnAndCountCurrentDayResetHour
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeOnAndCountCurrentDayResetMinute"
                            nCurrentParameterValue = nParameter.TimeOnAndCountCurrentDayResetMinute
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeOnUnits"
                            nCurrentParameterValue = nParameter.TimeOnUnits.ToString
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeOnAndCountPeriod1Minutes"
                            nCurrentParameterValue = nParameter.TimeOnAndCountPeriod1Minutes
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TimeOnAndCountPeriod2Minutes"
                            nCurrentParameterValue = nParameter.TimeOnAndCountPeriod2Minutes
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Enable"
                            nCurrentParameterValue = nParameter.Total_Enable
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Active"
                            nCurrentParameterValue = nParameter.Total_Active
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Active_By_Tag"
                            nCurrentParameterValue = nParameter.Total_Active_By_Tag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Active_Tag"
                            nCurrentParameterValue = nParameter.Total_Active_Tag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Sample_Rate"
                            nCurrentParameterValue = nParameter.Total_Sample_Rate
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Gain"
                            nCurrentParameterValue = nParameter.Total_Gain
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Gain_By_Tag"
                            nCurrentParameterValue = nParameter.Total_Gain_By_Tag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Gain_Tag"
                            nCurrentParameterValue = nParameter.Total_Gain_Tag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Initial"
                            nCurrentParameterValue = nParameter.Total_Initial
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Reset_Daily"
                            nCurrentParameterValue = nParameter.Total_Reset_Daily
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Reset_Monthly"
                            nCurrentParameterValue = nParameter.Total_Reset_Monthly
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Reset_Hour"
                            nCurrentParameterValue = nParameter.Total_Reset_Hour
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Reset_Minute"
                            nCurrentParameterValue = nParameter.Total_Reset_Minute
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Reset_By_Tag"
                            nCurrentParameterValue = nParameter.Total_Reset_By_Tag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Total_Reset_Tag"
                            nCurrentParameterValue = nParameter.Total_Reset_Tag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "KeepOPCItemOnScan"
                            nCurrentParameterValue = nParameter.KeepOPCItemOnScan
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "EnableDeviceRead"
                            nCurrentParameterValue = nParameter.EnableDeviceRead
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "DeviceReadTag"
                            nCurrentParameterValue = nParameter.DeviceReadTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCEnableComm"
                            nCurrentParameterValue = nParameter.OPCEnableComm
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCEnableCommTag"
                            nCurrentParameterValue = nParameter.OPCEnableCommTag
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "OPCQuality"
                            ' OPCQuality is read from the parameter here, but the default table
                            ' answers it with Integer 0.
                            nCurrentParameterValue = nParameter.OPCQuality
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "IsReadOnly"
                            nCurrentParameterValue = nParameter.IsReadOnly
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "IsWriteOnly"
                            nCurrentParameterValue = nParameter.IsWriteOnly
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmStatus", "Active", "AlarmActive"
                            ' Three names give the same AlarmActive reading. On an unconfigured
                            ' limit all three answer False instead.
                            nCurrentParameterValue = nParameter.AlarmActive
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "AlarmAcknowledged"
                            nCurrentParameterValue = nParameter.AlarmAcknowledged
                            nCurrentTimeStamp = nParameter.TimeStamp

                        'GetTagTotal functions
                        Case "Total"
                            ' Totals come straight from the parameter object. The time-on and
                            ' count readings in the branch below come from separate objects on the
                            ' tag instead.
                            nCurrentParameterValue = nParameter.Total
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TotalPrevious"
                            nCurrentParameterValue = nParameter.TotalPrevious
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TotalSamples"
                            nCurrentParameterValue = nParameter.TotalSamples
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TotalPreviousSamples"
                            nCurrentParameterValue = nParameter.TotalPreviousSamples
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TotalAverage"
                            nCurrentParameterValue = nParameter.TotalAverage
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "TotalPreviousAverage"
                            nCurrentParameterValue = nParameter.TotalPreviousAverage
                            nCurrentTimeStamp = nParameter.TimeStamp

                        Case "Quality_BadCount"
                            ' The quality statistics, and Quality_ResetCountsAndTime, have no
                            ' defaults in the table above. An unconfigured limit therefore answers
                            ' Nothing for each of them.
                            nCurrentParameterValue = nParameter.Quality_BadCount
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_BadReadCount"
                            nCurrentParameterValue = nParameter.Quality_BadReadCount
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_BadTime"
                            nCurrentParameterValue = nParameter.Quality_BadTime
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_BadWriteCount"
                            nCurrentParameterValue = nParameter.Quality_BadWriteCount
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_GoodCount"
                            nCurrentParameterValue = nParameter.Quality_GoodCount
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_GoodReadCount"
                            nCurrentParameterValue = nParameter.Quality_GoodReadCount
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_GoodTime"
                            nCurrentParameterValue = nParameter.Quality_GoodTime
                            nCurrentTimeStamp = nParameter.TimeStamp
                        Case "Quality_GoodWriteCount"
                            nCurrentParameterValue = nParameter.Quality_GoodWriteCount
                            nCurrentTimeStamp = nParameter.TimeStamp

                        ' Like Acknowledge, LatchReset and TimeOnAndCountsReset, this type always
                        ' reads False.
                        Case "Quality_ResetCountsAndTime"
                            nCurrentParameterValue = False
                            nCurrentTimeStamp = nParameter.TimeStamp

                        ' Time-on and count totals are held in separate objects on the tag, one
                        ' per Parameter, not on nParameter. Parameter is already one of the seven
                        ' names checked above, so one of these branches always assigns
                        ' lParameterTimeOnAndCount.
                        Case Else
                            Select Case ParameterType
                                ' These nine names are the only ParameterTypes served by the
                                ' time-on objects. Any other name reaching this point is answered
                                ' with the generic error.
                                Case "TimeOn", "TimeOnCurrentDay", "TimeOnPeriod1", "TimeOnPeriod2", "TimeOnTotal", "CountCurrentDay", "CountPeriod1", "CountPeriod2", "CountTotal"
                                    Select Case Parameter
                                        Case "Value"
                                            ' The Value parameter has its own time-on object,
                                            ' ValueTimeOnAndCount, kept separate from the six
                                            ' alarm objects.
                                            lParameterTimeOnAndCount = nTag.ValueTimeOnAndCount
                                        Case "HighHighAlarmLimit"
                                            lParameterTimeOnAndCount = nTag.AlarmHighHighTimeOnAndCount
                                        Case "HighAlarmLimit"
                                            lParameterTimeOnAndCount = nTag.AlarmHighTimeOnAndCount
                                        Case "LowAlarmLimit"
                                            lParameterTimeOnAndCount = nTag.AlarmLowTimeOnAndCount
                                        Case "LowLowAlarmLimit"
                                            lParameterTimeOnAndCount = nTag.AlarmLowLowTimeOnAndCount
                                        Case "DigitalAlarmLimit"
                                            lParameterTimeOnAndCount = nTag.AlarmDigitalTimeOnAndCount
                                        Case "ROCAlarmLimit"
                                            lParameterTimeOnAndCount = nTag.AlarmROCTimeOnAndCount
                                    End Select

                                    ' When counting is disabled on the parameter, the value stays
                                    ' Nothing while the status is Success and the timestamp is
                                    ' set. An unconfigured alarm limit instead answers 0 from the
                                    ' default block.
                                    Select Case ParameterType
                                        Case "TimeOn"
                                            ' Worked example: with TimeOnAndCountEnable True on
                                            ' HighAlarmLimit, "CountTotal" returns
                                            ' AlarmHighTimeOnAndCount.CountTotal. With it False,
                                            ' the answer is Success with a value of Nothing and
                                            ' the limit's TimeStamp.
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.TimeOn
                                        Case "TimeOnCurrentDay"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.TimeOnCurrentDay
                                        Case "TimeOnPeriod1"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.TimeOnPeriod1
                                        Case "TimeOnPeriod2"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.TimeOnPeriod2
                                        Case "TimeOnTotal"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.TimeOnTotal
                                        Case "CountCurrentDay"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.CountCurrentDay
                                        Case "CountPeriod1"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.CountPeriod1
                                        Case "CountPeriod2"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.CountPeriod2
                                        Case "CountTotal"
                                            If nParameter.TimeOnAndCountEnable = True Then nCurrentParameterValue = lParameterTimeOnAndCount.CountTotal
                                    End Select

                                    ' The count answer is dated with nParameter.TimeStamp, the
                                    ' same time used by the parameter's other settings.
                                    nCurrentTimeStamp = nParameter.TimeStamp

                                Case Else
                                    ' Any ParameterType that no case recognizes is logged and
                                    ' answered as an error.
                                    If m_LogErrors = True Then LogError("GetTag_Parameter_Value: Other value Parameter: " & Parameter & " ParameterType: " & ParameterType & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup)

                                    ' The generic message says nothing about which name was
                                    ' unknown. Only the log line, when enabled, records the
                                    ' Parameter and ParameterType that were asked for.
                                    nReturn(0) = "Error"
                                    nReturn(1) = "Cannot Obtain Tag Parameter"
                                    nReturn(2) = OASTime.dt1970

                                    Return nReturn
                            End Select
                    End Select

                End If

                nLocalIndex = 7

            Catch ex As Exception
                If m_LogErrors = True Then LogError("GetTag_Parameter_Value: localErrorIndex: " & nLocalIndex.ToString & " Parameter: " & Parameter & " ParameterType: " & ParameterType & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)

                nReturn(0) = "Error"
                ' vbCrLf splits the message into two lines: the fixed text, then the exception's
                ' message. A caller showing it as a single line will meet a line break.
                nReturn(1) = "Cannot Obtain Tag Parameter" & vbCrLf & "Exception: " & ex.Message
                nReturn(2) = OASTime.dt1970

                Return nReturn
            End Try

            ' This is the normal exit for the conversion cases. The value can be Nothing, for
            ' example counts with counting disabled or an enum value with no name mapped.
            nReturn(0) = "Success"
            nReturn(1) = nCurrentParameterValue
            nReturn(2) = nCurrentTimeStamp

            Return nReturn
        Catch ex As Exception
            ' Catches anything the inner handlers did not, such as a failure outside their Try
            ' blocks.
            If m_LogErrors = True Then LogError("Tags: localGetTag_Parameter_Value: Main Exception: " & ex.Message)

            ' This message differs from every inner error text. A caller seeing it can tell that
            ' the failure came from outside the inner handlers.
            nReturn(0) = "Error"
            nReturn(1) = "Error obtaining parameter value"
            nReturn(2) = OASTime.dt1970

            Return nReturn
        End Try
    End Function
#End Region


End Class
