' Answers one request for a tag's configuration. The tag is found in m_Tags under its lock, then
' each name in ParametersArray becomes one fixed-stride block of the flat array and, in the same
' pass, a run of prefixed name/value pairs. An unconfigured alarm limit is filled from constants;
' a configured value or limit is read field by field from its ClassParameter, with driver-side
' enums mapped onto ClassOASProperties members. Both paths end with the UDI driver properties,
' read under the SDK's m_AllDriversConfig lock. VersionForData then chooses whether the flat array
' or the converted property list goes back.
Imports System.ComponentModel
Imports System.Text
Imports OASCommLibrary
Imports OASEventLogLibrary
Imports OASModuleCommon.ModuleCommon
Imports BrilaRel.Version9
Imports BrateRa


Partial Class OASTags
    ''' <summary>
    ''' Builds every setting of one tag's value parameter and its alarm limits, in the order of
    ''' ParametersArray, in two forms at once. One form is a flat positional array
    ''' (ParameterAttributes); the other is a pair of parallel name and value lists. Only one form
    ''' is returned: the flat array when VersionForData is below 9, and the converted name/value
    ''' list from 9 up. Slot 0 of the result is "Success" or "Error", and slot 1 holds the data or
    ''' an error message.
    ''' </summary>
    Private Shared Function localGetAllTag_Parameter_ValuesProcess(TagName As String, ReferenceGroup As String, VersionForData As Integer, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean) As Object
        ' One variable is reused for four different codes in each configured block: data type
        ' (slot 1), source (slot 3), bad-quality mode (slot 39) and default-value type (slot 40).
        ' It keeps its value across parameters, so each use must assign it before it is written.
        Dim ParameterSourceInteger As Integer
        ' Shared across loop passes. Only the configured-parameter branch reads it, after the
        ' Select at the top of the pass has assigned it for the current name.
        Dim ParameterObject As ClassParameter
        ' Declares indices 0 to 2. Only 0 and 1 are ever filled, so index 2 is always Nothing.
        Dim ReturnArray(2) As Object

        ' Everything from the lookup to the final conversion sits inside this Try. Any exception
        ' that escapes a narrower handler ends in the Catch at the end, which overwrites both
        ' slots of ReturnArray. That covers the tag lookup, a field read on ParameterObject, the
        ' UDI loop and ConvertPropertiesToArray. The Try inside the loop guards only the Select
        ' that picks ParameterObject. The long runs of block writes after it are covered only by
        ' this outer handler, so one failing field there costs the whole response, not just its
        ' own parameter.
        Try
            '***********************************************************************************
            '*
            '* Purpose: This function returns the paramter values for the requested tag.
            '*
            '* Inputs: TagName, ReferenceGroup
            '*
            '* Returns: If Success, Array where array(0) is "Success" and
            '*                     array(1) is array of parameter values.
            '*          If error, array(0) is "Error" and array(1) is
            '*                     an error message
            '*
            '***********************************************************************************
            Dim FullTagName As String
            ' From data version 9 the client sends the full tag path in TagName, and
            ' ReferenceGroup is ignored. Older clients send a group and a name relative to it,
            ' which are joined with a dot, e.g. group "Line1" and tag "Pump" look up "Line1.Pump".
            ' An empty group means TagName is already the full path.
            If VersionForData >= 9 Then
                ' The name is used exactly as the client sent it. Nothing here trims it, changes
                ' its case or splits it into group and tag, so the text must match a key of m_Tags
                ' as stored.
                FullTagName = TagName
            Else
                ' VB's = operator treats a Nothing string as equal to "", so a client that sends
                ' no group at all also lands here and TagName alone is looked up. Any other group
                ' text, including one made only of spaces, is joined in front of the name.
                If ReferenceGroup = "" Then
                    FullTagName = TagName
                Else
                    ' The group is joined as given, so it must not already be part of TagName.
                    ' Group "Line1" with tag "Line1.Pump" builds "Line1.Line1.Pump", and a group
                    ' that ends in a dot gives two dots in a row, because nothing strips
                    ' separators before joining.
                    FullTagName = ReferenceGroup & "." & TagName
                End If
            End If
            ' Assigned only in the branch that finds the key. The other branch returns before
            ' leaving the SyncLock, so every statement after the lock sees lTag set to the
            ' looked-up entry.
            Dim lTag As ClassTag
            'if the tag exists, get it.
            'Otherwise, return error
            SyncLock m_Tags
                ' The lock covers only the lookup. lTag is read after the lock is released, so all
                ' of the tag's fields below are read without holding m_Tags.
                If m_Tags.ContainsKey(FullTagName) Then
                    ' ContainsKey and the indexer run under the same lock, so a thread that also
                    ' locks m_Tags cannot remove the key between the check and the read. The entry
                    ' is then cast to ClassTag. An entry of another type would raise here, and the
                    ' outer Catch would report its general failure text instead of the missing-tag
                    ' text.
                    lTag = CType(m_Tags(FullTagName), ClassTag)
                Else
                    ' A missing tag is reported through the return array rather than by raising.
                    ' The caller checks slot 0 for "Error" and reads the message from slot 1.
                    ReturnArray(0) = "Error"
                    ' This text differs from the one the outer Catch writes. A caller can
                    ' therefore tell a tag that was not found apart from a failure while building
                    ' the response just by reading slot 1.
                    ReturnArray(1) = "Cannot Obtain Tag Parameters, Tag does not exist"
                    ' Returning from inside SyncLock still releases the m_Tags lock, because the
                    ' block exits through an implicit Finally. The caller receives the same
                    ' three-slot array as on success, with slot 2 left Nothing.
                    Return ReturnArray
                End If
            End SyncLock
            Dim ParameterNumber As Integer = ParametersArray.GetLength(0)
            ' ParameterTypes is the stride of the flat array. Parameter number Counter owns slots
            ' Counter * ParameterTypes through (Counter + 1) * ParameterTypes - 1. The blocks
            ' below write offsets 0 to 231, so ParameterTypesArray must have at least 232 entries.
            ' With fewer, the first write past the newly grown upper bound raises, and the outer
            ' Catch turns the whole request into an error. Example with a stride of 232: the
            ' second returned parameter (Counter = 1) fills slots 232 to 463, and its value text
            ' sits at 234.
            Dim ParameterTypes As Integer = ParameterTypesArray.GetLength(0)

            ' Starts with no elements, and each returned parameter appends one block. If
            ' ParametersArray is empty or holds only unrecognised names, a zero-length array is
            ' returned together with "Success".
            Dim ParameterAttributes(-1) As Object
            ' ParameterNameList and ParameterValueList are parallel. Entry i of the names belongs
            ' to entry i of the values, and the version 9 conversion at the end pairs them only by
            ' index. Every name Add must be followed by exactly one value Add, including inside
            ' every Select Case. A branch that adds a name but no value moves every later value
            ' onto the wrong name without raising anything.
            Dim ParameterNameList As New List(Of String)
            ' Values are stored as Object, so Integers, Booleans, Doubles, Dates and enum members
            ' are boxed and keep their runtime type. The version 9 conversion therefore receives,
            ' for example, a ClassOASProperties.ModbusMemoryTypes member rather than its number.
            ' The literal type written at each Add, such as 100 against 100.0, is also the type
            ' that reaches the client.
            Dim ParameterValueList As New List(Of Object)
            ' Counts only parameters that produced data. Skipped names leave no empty block, so
            ' block n always starts at n * ParameterTypes.
            Dim Counter As Integer = 0
            ' Prefixes every property name with the parameter it belongs to, e.g. "HiHi_" and
            ' "Value" give "HiHi_Value". The version 9 conversion matches on these prefixed names
            ' ("_AlarmGroup", "_ParameterSource", a leading "Value"). Changing a prefix therefore
            ' changes which properties become enum lists.
            Dim PropertyNamePrefix As String = ""
            ' Blocks and list runs follow the order of ParametersArray, not the order of the
            ' Select cases below. A name that appears twice is processed twice. It produces two
            ' blocks and two runs of identical prefixed names in the list, because nothing here
            ' records which names were already handled.
            For Each ParamName As String In ParametersArray
                ' The explicit = False matters. A local declared inside a VB loop without an
                ' initializer keeps its value from the previous pass, so one skipped name would
                ' otherwise mark every later name as skipped too. Alarm, declared just below, is
                ' reset on every pass for the same reason.
                Dim NoParameterDataToReturn As Boolean = False
                ' Set when the tag has no such limit configured. The parameter is still returned,
                ' filled from fixed defaults, so a client always gets a block for every alarm
                ' limit it asked for.
                Dim Alarm As Boolean = False
                ' Only the property reads that pick the parameter object and test its Is flag are
                ' guarded here. If, say, lTag.IsHighAlarmLimit raises, the name is logged and
                ' skipped and Counter does not advance. The next name that succeeds then takes the
                ' block position this one would have had, so block positions never leave gaps.
                Try
                    ' Names are compared as strings under the file's Option Compare setting, which
                    ' is binary unless changed. With binary compare, "value" or "Value " match no
                    ' Case and are dropped through Case Else like any unknown name.
                    Select Case ParamName
                        Case "Value"
                            ' The value parameter has no "is configured" flag, so it never takes
                            ' the default block.
                            ParameterObject = lTag.Value
                            ' The exact spelling "Value_" is relied on further down. TagID and the
                            ' oBIX entries compare the prefix for equality with it. The version 9
                            ' conversion checks whether a ParameterSource name starts with "Value"
                            ' to decide which data source list the enum property offers.
                            PropertyNamePrefix = "Value_"
                        Case "HighHighAlarmLimit"
                            ' When the flag is False the tag's limit object is not read at all.
                            ' ParameterObject keeps whatever the previous pass left in it, which
                            ' the default block does not use.
                            If lTag.IsHighHighAlarmLimit Then
                                ParameterObject = lTag.HighHighAlarmLimit
                            Else
                                ' Alarm is the only thing that sends a recognised name into the
                                ' default block. It is set in the six limit branches and nowhere
                                ' else, so the value parameter and unknown names never reach that
                                ' block.
                                Alarm = True
                            End If
                            ' The prefix is assigned after the If, so it is set whether the limit
                            ' is configured or not. The default block needs it as much as the
                            ' configured branch does, since every name it adds starts with it.
                            PropertyNamePrefix = "HiHi_"
                        Case "HighAlarmLimit"
                            If lTag.IsHighAlarmLimit Then
                                ' Each limit branch follows the same steps as the one above. It
                                ' takes the tag's limit object only when its Is flag is True,
                                ' otherwise flags the pass for the default block, and then sets
                                ' the short prefix used for every name in that limit's run of the
                                ' list.
                                ParameterObject = lTag.HighAlarmLimit
                            Else
                                Alarm = True
                            End If
                            ' The prefixes must stay distinct from one another. The conversion and
                            ' the client see only the prefixed names, so two limits sharing a
                            ' prefix would give colliding names such as two "Hi_Value" entries in
                            ' one response.
                            PropertyNamePrefix = "Hi_"
                        Case "LowAlarmLimit"
                            If lTag.IsLowAlarmLimit Then
                                ParameterObject = lTag.LowAlarmLimit
                            Else
                                Alarm = True
                            End If
                            PropertyNamePrefix = "Lo_"
                        Case "LowLowAlarmLimit"
                            If lTag.IsLowLowAlarmLimit Then
                                ParameterObject = lTag.LowLowAlarmLimit
                            Else
                                Alarm = True
                            End If
                            PropertyNamePrefix = "LoLo_"
                        Case "DigitalAlarmLimit"
                            If lTag.IsDigitalAlarmLimit Then
                                ' The digital limit's run of the list leaves out the analog-only
                                ' fields. No AlarmDeadband, Gain, Offset, LimitWrites or
                                ' OutOfRange name is added under the "Dig_" prefix, in the default
                                ' block or the configured one. The configured branch still writes
                                ' the flat slots for those fields.
                                ParameterObject = lTag.DigitalAlarmLimit
                            Else
                                Alarm = True
                            End If
                            PropertyNamePrefix = "Dig_"
                        Case "ROCAlarmLimit"
                            If lTag.IsROCAlarmLimit Then
                                ' The ROC limit sits between the two groups. Like the level limits
                                ' it lists AlarmDeadband and LimitWrites, and it alone lists
                                ' ROCAlarmType. It never lists OutOfRange, in either branch.
                                ParameterObject = lTag.ROCAlarmLimit
                            Else
                                Alarm = True
                            End If
                            PropertyNamePrefix = "ROC_"
                        Case Else
                            ' Unrecognised names are dropped without an error or a log entry, and
                            ' they produce neither a flat block nor list entries.
                            NoParameterDataToReturn = True
                            ' Nothing reads ParameterObject on a skipped pass, because the flag
                            ' set just above bypasses the whole block. The next recognised name
                            ' assigns it again before any field is read.
                            ParameterObject = Nothing
                            ' The "?_" prefix never reaches either form. A skipped pass adds no
                            ' names, and the next recognised name overwrites the prefix before
                            ' anything is added.
                            PropertyNamePrefix = "?_"
                    End Select
                Catch ex As Exception
                    ' A failure while reading one parameter is logged, and only that parameter is
                    ' left out. The loop goes on with the rest, so the caller can get fewer blocks
                    ' than names requested while slot 0 still says "Success".
                    If OASLogs.m_LogErrors Then OASLogs.LogError("GetAllTag_Parameter_Values: TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)
                    ' Setting the flag is what keeps a half-chosen parameter out. A failure before
                    ' ParameterObject was assigned would otherwise let the configured branch build
                    ' a block from the previous parameter's object.
                    NoParameterDataToReturn = True
                    ' Nothing reads this value on the skipped pass. Clearing it matches the Case
                    ' Else path, so both ways of skipping leave the same state.
                    ParameterObject = Nothing
                End Try
                ' Skipped parameters, whether unknown or failed, add nothing to either form.
                If Not NoParameterDataToReturn Then
                    'redimension the array
                    ReDim Preserve ParameterAttributes((((Counter + 1) * ParameterTypes) - 1))
                    ' Default block for a limit the tag has not configured. Its slot layout must
                    ' match the configured branch offset by offset, because clients below data
                    ' version 9 read the fields by position, not by name.
                    If Alarm = True Then
                        ' Slot 0 carries the same "Success" text as a configured block. A reader
                        ' of the flat array cannot tell from slot 0 alone that this block holds
                        ' defaults rather than stored settings.
                        ParameterAttributes((Counter * ParameterTypes) + 0) = "Success"
                        ' Slot 1 uses the same data-type codes as the configured branch: 2
                        ' (logical) for the digital limit and 0 (double) for the analog and ROC
                        ' limits.
                        If ParamName = "DigitalAlarmLimit" Then
                            ParameterAttributes((Counter * ParameterTypes) + 1) = 2
                        Else
                            ParameterAttributes((Counter * ParameterTypes) + 1) = 0
                        End If
                        ' The name goes in before the Select, and the Select below has a Case for
                        ' each of the six limit names. Alarm is True only for those six, so
                        ' exactly one value follows this name and the two lists stay paired.
                        ParameterNameList.Add(PropertyNamePrefix & "Value")
                        ' Fixed defaults for an unconfigured limit: HiHi 100, Hi 80, Lo 20, LoLo
                        ' 0, ROC 100, digital True. The flat slot and the list value are set
                        ' together so both forms agree. These are numbers or a Boolean, while
                        ' configured blocks put text in slot 2.
                        Select Case ParamName
                            Case "HighHighAlarmLimit"
                                'return the default value
                                ParameterAttributes((Counter * ParameterTypes) + 2) = 100.0
                                ' A default limit sends its value to the list as a Double, 100.0
                                ' here. A configured limit sends CStr of its stored value, which
                                ' is a String. The same name, "HiHi_Value", can therefore carry a
                                ' number or text depending on whether the limit is configured.
                                ParameterValueList.Add(100.0)
                            Case "HighAlarmLimit"
                                'return the default value
                                ParameterAttributes((Counter * ParameterTypes) + 2) = 80.0
                                ParameterValueList.Add(80.0)
                            Case "LowAlarmLimit"
                                'return the default value
                                ParameterAttributes((Counter * ParameterTypes) + 2) = 20.0
                                ParameterValueList.Add(20.0)
                            Case "LowLowAlarmLimit"
                                'return the default value
                                ParameterAttributes((Counter * ParameterTypes) + 2) = 0.0
                                ParameterValueList.Add(0.0)
                            Case "DigitalAlarmLimit"
                                'return the default value
                                ParameterAttributes((Counter * ParameterTypes) + 2) = True
                                ' The digital default is the Boolean True in both forms. It is the
                                ' only default value in this Select that is not a number.
                                ParameterValueList.Add(True)
                            Case "ROCAlarmLimit"
                                'return the default value
                                ParameterAttributes((Counter * ParameterTypes) + 2) = 100.0
                                ParameterValueList.Add(100.0)
                        End Select
                        ' Source 0 in the flat array and "Value" in the list describe an
                        ' unconfigured limit as a plain value source.
                        ParameterAttributes((Counter * ParameterTypes) + 3) = 0
                        ' In the version 9 conversion this name ends with "_ParameterSource". With
                        ' a limit prefix such as "HiHi_" it does not start with "Value", so it
                        ' becomes an enum property built from localGetAllDataSources(False), with
                        ' "Value" as the selected entry.
                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSource")
                        ParameterValueList.Add("Value")

                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceFile")
                        ' File and time kinds are listed with Text and Date_x_Time_x_String. These
                        ' are the members the configured branch starts from before its source
                        ' Select, so a plain value source reports the same kinds in both branches.
                        ParameterValueList.Add(ClassOASProperties.DataSourcesFile.Text)

                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceTime")
                        ParameterValueList.Add(ClassOASProperties.DataSourcesTime.Date_x_Time_x_String)

                        ' Slots 4 and 5 hold the source item texts. A limit without its own
                        ' configuration has no item, so both forms get empty strings.
                        ParameterAttributes((Counter * ParameterTypes) + 4) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "OPCItem")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 5) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "TagClientItem")
                        ParameterValueList.Add("")
                        ' A default block always reports good quality: True in the flat slot and
                        ' "Good Quality" in the list. This is the same pair a configured parameter
                        ' produces when its Quality is True.
                        ParameterAttributes((Counter * ParameterTypes) + 6) = True
                        ParameterNameList.Add(PropertyNamePrefix & "DataQuality")
                        ParameterValueList.Add("Good Quality")
                        ParameterAttributes((Counter * ParameterTypes) + 7) = False
                        ParameterNameList.Add(PropertyNamePrefix & "IsTrendPoint")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 8) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "Desc")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 9) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "Units")
                        ParameterValueList.Add("")
                        ' OPCUpdateRate defaults to 1.0 in both forms, written as a Double each
                        ' time, so the two forms hold equal values of the same type here.
                        ParameterAttributes((Counter * ParameterTypes) + 10) = 1.0
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUpdateRate")
                        ParameterValueList.Add(1.0)
                        ParameterAttributes((Counter * ParameterTypes) + 11) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "OPCAccessPath")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 12) = False
                        ' An unconfigured limit is reported with alarming disabled, False in both
                        ' forms. A client that shows these defaults presents the limit as switched
                        ' off rather than as active at its default level.
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmEnable")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 13) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmPriority")
                        ParameterValueList.Add(0)
                        ParameterAttributes((Counter * ParameterTypes) + 14) = ""
                        ' In the version 9 conversion, any name containing "_AlarmGroup" becomes
                        ' an enum property offering localGetAlarmAlarmGroups(True), with this
                        ' value as the selection. CStr("") gives "", so the default selection is
                        ' empty.
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmGroup")
                        ParameterValueList.Add("")
                        ' The name is added once, before the If. Each branch of the If adds
                        ' exactly one value, so the pair stays aligned whether the limit is ROC or
                        ' not.
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmDelayTime")
                        ' The ROC limit defaults to a delay of 3600 in both forms; every other
                        ' limit defaults to 0.
                        If ParamName = "ROCAlarmLimit" Then
                            ParameterAttributes((Counter * ParameterTypes) + 15) = 3600
                            ParameterValueList.Add(3600)
                        Else
                            ParameterAttributes((Counter * ParameterTypes) + 15) = 0
                            ParameterValueList.Add(0)
                        End If
                        'don't have a value for deadband but need to set something for sorting... we'll set to 0
                        If ParamName = "HighHighAlarmLimit" Or
                                ParamName = "HighAlarmLimit" Or
                                ParamName = "LowAlarmLimit" Or
                                ParamName = "LowLowAlarmLimit" Or
                                ParamName = "ROCAlarmLimit" Then
                            ' Inside the If, so for the digital limit slot 16 stays Nothing in the
                            ' flat array and no AlarmDeadband name is listed.
                            ParameterAttributes((Counter * ParameterTypes) + 16) = 0.0
                            ' The flat slot holds the Double 0.0, but the list gets the Integer 0.
                            ' Configured limits send AlarmDeadband in whatever type the parameter
                            ' stores it, so the list type of this entry can differ between default
                            ' and configured blocks.
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmDeadband")
                            ParameterValueList.Add(0)
                        End If
                        ' Slots written with no list entry (17, 19 to 22, 24 to 26 and others)
                        ' hold fields that the list carries only for the value parameter. The flat
                        ' array still fills them, so every block has the full layout.
                        ParameterAttributes((Counter * ParameterTypes) + 17) = False
                        ParameterAttributes((Counter * ParameterTypes) + 18) = ""
                        ' Calculation is listed for every parameter in both branches, value and
                        ' limits alike, so the default block lists it too, with an empty string in
                        ' both forms.
                        ParameterNameList.Add(PropertyNamePrefix & "Calculation")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 19) = False
                        ParameterAttributes((Counter * ParameterTypes) + 20) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 21) = ""
                        ' Slots 19 to 22 take TargetEnable, TargetOPCItem, TargetOPCAccessPath and
                        ' TargetOPCUpdateRate in configured blocks. Default blocks fill them with
                        ' False, two empty strings and 1.0.
                        ParameterAttributes((Counter * ParameterTypes) + 22) = 1.0
                        ' A default block has no stored timestamp, so it reports the current time,
                        ' converted to UTC when TimeStampIsUTC is set. The format is the same as
                        ' in the configured branch: short date, a space, then "HH:mm:ss.fff".
                        Dim CurrentTimeStamp As Date = Date.Now
                        ' The clock is read once into CurrentTimeStamp, so the date text and the
                        ' time text come from the same instant. Reading Date.Now separately for
                        ' each part could pair one day's date with the next day's time when the
                        ' two reads fall on either side of midnight.
                        If TimeStampIsUTC Then
                            ' ToUniversalTime is applied to the same captured value twice and
                            ' gives the same result both times. The date part follows the current
                            ' culture's short date pattern, while the time part always has the
                            ' fixed shape such as 14:05:09.123.
                            ParameterAttributes((Counter * ParameterTypes) + 23) = CurrentTimeStamp.ToUniversalTime.ToShortDateString & " " & CurrentTimeStamp.ToUniversalTime.ToString("HH:mm:ss.fff")
                        Else
                            ' HH is the 24-hour clock and fff always gives three digits, so 5
                            ' milliseconds past a second is written ".005". Only the date part
                            ' varies with the culture.
                            ParameterAttributes((Counter * ParameterTypes) + 23) = CurrentTimeStamp.ToShortDateString & " " & CurrentTimeStamp.ToString("HH:mm:ss.fff")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 24) = False
                        ParameterAttributes((Counter * ParameterTypes) + 25) = ""
                        ' Slot 26 is TargetDeadband in configured blocks. The default writes 0.001
                        ' there and adds no list entry.
                        ParameterAttributes((Counter * ParameterTypes) + 26) = 0.001
                        ParameterAttributes((Counter * ParameterTypes) + 27) = False
                        ' The configured branch lists LogAsEvent only when ParamName is not
                        ' "Value". Default blocks are built only for limits, so both branches give
                        ' the same name set here.
                        ParameterNameList.Add(PropertyNamePrefix & "LogAsEvent")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 28) = False
                        ' The five time-on-and-count fields are listed for every parameter in both
                        ' branches, so each default block adds all five, with False or 0.
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountEnable")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 29) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountCurrentDayResetHour")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 30) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountCurrentDayResetMinute")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 31) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountPeriod1Minutes")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 32) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountPeriod2Minutes")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 33) = False
                        ParameterAttributes((Counter * ParameterTypes) + 34) = ""
                        ' SetAlarmTextTag reaches the list only for limits in the configured
                        ' branch. Default blocks are only ever built for limits, so the default
                        ' always adds it.
                        ParameterNameList.Add(PropertyNamePrefix & "SetAlarmTextTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 35) = False
                        ' ResetTimeOnAndCount and its tag are listed for every parameter in both
                        ' branches.
                        ParameterNameList.Add(PropertyNamePrefix & "ResetTimeOnAndCount")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 36) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "ResetTimeOnAndCountTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 37) = False
                        ' Slots 38 and 70 are Nothing in default blocks. Configured blocks hold
                        ' the parameter's enumerated values and enumerated index there as raw
                        ' objects.
                        ParameterAttributes((Counter * ParameterTypes) + 38) = Nothing
                        ' The flat 0 and the list member are set independently here. Nothing in
                        ' this code ties the number 0 to Normal_x_Bad_x_Quality, whereas the
                        ' configured branch derives its flat number from the stored member with
                        ' CInt.
                        ParameterAttributes((Counter * ParameterTypes) + 39) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "SourceValuesOnBadQuality")
                        ParameterValueList.Add(ClassOASProperties.SourceWhenBadTypes.Normal_x_Bad_x_Quality)

                        ' Slot 40 is 0 for every default block, including the digital limit, while
                        ' a configured digital limit gets 10 there. Slot 41, which holds the raw
                        ' default value, is the Integer 0.
                        ParameterAttributes((Counter * ParameterTypes) + 40) = 0
                        ParameterAttributes((Counter * ParameterTypes) + 41) = 0
                        ' DefaultValue follows the configured branch's typing for limits: Boolean
                        ' for the digital limit and a number for the others. The configured branch
                        ' converts to Double, while this default adds the Integer 0.
                        ParameterNameList.Add(PropertyNamePrefix & "DefaultValue")
                        'don't have default value for Digital Alarm but need to set something for sorting... we'll set to 0
                        If ParamName = "DigitalAlarmLimit" Then
                            ParameterValueList.Add(False)
                        Else
                            ParameterValueList.Add(0)
                        End If
                        ' The flat text "None" corresponds to static alarm text in the list. The
                        ' configured branch maps SetAlarmTextTypes.None to Static_x_Alarm_x_Text
                        ' the same way.
                        ParameterAttributes((Counter * ParameterTypes) + 42) = "None"
                        ParameterNameList.Add(PropertyNamePrefix & "SetAlarmTextType")
                        ' The list value is a ClassOASProperties.DynamicAlarmTextTypes member, not
                        ' text. The client therefore receives the enum member, while the flat
                        ' "None" stays a string.
                        ParameterValueList.Add(ClassOASProperties.DynamicAlarmTextTypes.Static_x_Alarm_x_Text)

                        ' Slot 43 holds KeepOPCItemOnScan in configured blocks, and the list
                        ' carries it only for the value parameter. The True here therefore appears
                        ' in the flat array only.
                        ParameterAttributes((Counter * ParameterTypes) + 43) = True
                        ParameterAttributes((Counter * ParameterTypes) + 44) = False
                        ParameterNameList.Add(PropertyNamePrefix & "EnableDeviceRead")
                        ' EnableDeviceRead, DeviceReadTag and UDPClientItem are listed for every
                        ' parameter in both branches.
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 45) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "DeviceReadTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 46) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "UDPClientItem")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 47) = 0
                        ' TimeStampOffsetHours is listed only for limits in the configured branch.
                        ' The default block, built only for limits, adds it with 0.
                        ParameterNameList.Add(PropertyNamePrefix & "TimeStampOffsetHours")
                        ParameterValueList.Add(0)
                        ParameterAttributes((Counter * ParameterTypes) + 48) = False
                        ' Slots 48 and 49 take TargetWriteContinuously and its frequency in
                        ' configured blocks. Both are value-only in the list, so the False and
                        ' 10.0 here exist in the flat array only.
                        ParameterAttributes((Counter * ParameterTypes) + 49) = 10.0
                        ParameterAttributes((Counter * ParameterTypes) + 50) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "TagForSourceOnBadQuality")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 51) = True
                        ParameterNameList.Add(PropertyNamePrefix & "OverrideOPCQualityOnBadQuality")
                        ' OverrideOPCQualityOnBadQuality defaults to True in both forms, one of
                        ' the few settings whose default is True.
                        ParameterValueList.Add(True)

                        ' The flat gain 1.0 is written for every limit, including the digital one,
                        ' while the list entries below skip the digital limit. A reader of the
                        ' flat array therefore always finds a gain in slot 52.
                        ParameterAttributes((Counter * ParameterTypes) + 52) = 1.0
                        'don't have gain or offset for Digital Alarm but need to set something for sorting... we'll set to 1's and 0's
                        If ParamName <> "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Gain")
                            ' Gain goes to the list as the Double 1.0. Offset below goes to the
                            ' list as the Integer 0 while its flat slot gets 0.0, so the two forms
                            ' differ in type for Offset.
                            ParameterValueList.Add(1.0)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 53) = 0.0
                        If ParamName <> "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Offset")
                            ParameterValueList.Add(0)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 54) = False
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisable")
                        ' The daily disable window defaults to off, with start and end at hour 0,
                        ' minute 0, in both forms.
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 55) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableStartHour")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 56) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableStartMinute")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 57) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableEndHour")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 58) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableEndMinute")
                        ParameterValueList.Add(0)
                        ParameterAttributes((Counter * ParameterTypes) + 59) = False
                        ParameterNameList.Add(PropertyNamePrefix & "DateRangeDisable")
                        ParameterValueList.Add(False)

                        ' Both ends of the date range default to Date.MinValue, as a Date in both
                        ' forms.
                        ParameterAttributes((Counter * ParameterTypes) + 60) = Date.MinValue
                        ParameterNameList.Add(PropertyNamePrefix & "DateRangeDisableStart")
                        ParameterValueList.Add(Date.MinValue)

                        ParameterAttributes((Counter * ParameterTypes) + 61) = Date.MinValue
                        ParameterNameList.Add(PropertyNamePrefix & "DateRangeDisableEnd")
                        ParameterValueList.Add(Date.MinValue)

                        ParameterAttributes((Counter * ParameterTypes) + 62) = 100.0
                        ParameterNameList.Add(PropertyNamePrefix & "HighRange")
                        ' HighRange is 100.0, a Double, in the flat array but 100, an Integer, in
                        ' the list. LowRange below likewise has 0.0 against 0. Configured blocks
                        ' send the parameter's own HighRange and LowRange in both places.
                        ParameterValueList.Add(100)

                        ParameterAttributes((Counter * ParameterTypes) + 63) = 0.0
                        ParameterNameList.Add(PropertyNamePrefix & "LowRange")
                        ParameterValueList.Add(0)
                        ParameterAttributes((Counter * ParameterTypes) + 64) = False
                        ' ReadOnlyValue, OPCEnableComm and OPCEnableCommTag are listed for every
                        ' parameter in both branches.
                        ParameterNameList.Add(PropertyNamePrefix & "ReadOnlyValue")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 65) = False
                        ParameterNameList.Add(PropertyNamePrefix & "OPCEnableComm")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 66) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "OPCEnableCommTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 67) = False
                        ' AlarmEnableWithTag and AlarmEnableTag are limit-only list entries in the
                        ' configured branch, so every default block lists both.
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmEnableWithTag")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 68) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmEnableTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 69) = False
                        ' Slots 69 and 70 take UseEnumeratedIndex and the EnumeratedIndex array in
                        ' configured blocks. Neither is listed for limits, so defaults fill only
                        ' the flat slots.
                        ParameterAttributes((Counter * ParameterTypes) + 70) = Nothing
                        ' The four level limits report an out-of-range of Double.MaxValue (high
                        ' side) or Double.MinValue (low side). ROC fills only the flat slot,
                        ' because the list never carries OutOfRange for ROC. The digital limit
                        ' leaves slot 71 Nothing.
                        Select Case ParamName
                            Case "HighHighAlarmLimit"
                                ' Double.MaxValue and Double.MinValue are the largest and the most
                                ' negative finite Doubles. The high-side limits get the first and
                                ' the low-side limits the second.
                                ParameterAttributes((Counter * ParameterTypes) + 71) = Double.MaxValue
                                ParameterNameList.Add(PropertyNamePrefix & "OutOfRange")
                                ParameterValueList.Add(Double.MaxValue)
                            Case "HighAlarmLimit"
                                ParameterAttributes((Counter * ParameterTypes) + 71) = Double.MaxValue
                                ParameterNameList.Add(PropertyNamePrefix & "OutOfRange")
                                ParameterValueList.Add(Double.MaxValue)
                            Case "LowAlarmLimit"
                                ParameterAttributes((Counter * ParameterTypes) + 71) = Double.MinValue
                                ParameterNameList.Add(PropertyNamePrefix & "OutOfRange")
                                ParameterValueList.Add(Double.MinValue)
                            Case "LowLowAlarmLimit"
                                ParameterAttributes((Counter * ParameterTypes) + 71) = Double.MinValue
                                ParameterNameList.Add(PropertyNamePrefix & "OutOfRange")
                                ParameterValueList.Add(Double.MinValue)
                            Case "ROCAlarmLimit"
                                ' The ROC flat slot takes Double.MaxValue like the high-side
                                ' limits, but no OutOfRange name is added for ROC. In every Case
                                ' of this Select, a value is added exactly when a name is.
                                ParameterAttributes((Counter * ParameterTypes) + 71) = Double.MaxValue
                        End Select
                        ' The flat slot is always written, but the list names the ROC type only
                        ' for the ROC limit. The configured branch follows the same rule.
                        ParameterAttributes((Counter * ParameterTypes) + 72) = "NegativeAndPositive"
                        ' ROCAlarmType becomes a name/value pair only here, so the list carries it
                        ' only for the ROC limit. Slot 72 above holds the same text for all six
                        ' limits.
                        If ParamName = "ROCAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "ROCAlarmType")
                            ParameterValueList.Add(ClassOASProperties.ROCAlarmTypes.Negative_x_And_x_Positive)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 73) = ""
                        ' The two append texts are digital-only list entries. Slots 73 and 74 are
                        ' still written as empty strings for every limit.
                        If ParamName = "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DigitalAlarmTextAppendTrue")
                            ParameterValueList.Add("")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 74) = ""
                        If ParamName = "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DigitalAlarmTextAppendFalse")
                            ParameterValueList.Add("")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 75) = ""
                        ' Document is listed for every parameter in both branches.
                        ParameterNameList.Add(PropertyNamePrefix & "Document")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 76) = ""
                        ' SetAlarmTextCalculation is a limit-only list entry in the configured
                        ' branch, so every default block includes it.
                        ParameterNameList.Add(PropertyNamePrefix & "SetAlarmTextCalculation")
                        ParameterValueList.Add("")

                        ParameterAttributes((Counter * ParameterTypes) + 77) = ""
                        ' DriverInterface and its polling rate are listed for every parameter. The
                        ' default sends an empty interface name and a rate of 1.0.
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterface")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 78) = 1.0
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfacePollingRate")
                        ParameterValueList.Add(1.0)
                        ' DriverInterfacePublishingInterval exists only in the list and has no
                        ' flat slot.
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfacePublishingInterval")
                        ' In the configured branch this name repeats the polling rate value. The
                        ' 1.0 here equals the default polling rate just above, so both branches
                        ' show the same number under both names.
                        ParameterValueList.Add(1.0)

                        ' Flat slots hold enum member names as text, built from the driver-side
                        ' enums. List entries hold ClassOASProperties members. The two families
                        ' are separate types and are set separately.
                        ParameterAttributes((Counter * ParameterTypes) + 79) = ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister.ToString
                        ' The flat text comes from ClassParameterModbusTag's enum and the list
                        ' member from ClassOASProperties. The configured branch uses the same
                        ' pairing, so HoldingRegister in slot 79 corresponds to Holding_x_Register
                        ' in the list.
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusMemoryType")
                        ParameterValueList.Add(ClassOASProperties.ModbusMemoryTypes.Holding_x_Register)

                        ParameterAttributes((Counter * ParameterTypes) + 80) = 1
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusDeviceAddress")
                        ParameterValueList.Add(1)

                        ParameterAttributes((Counter * ParameterTypes) + 81) = ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusDataType")
                        ' The default Modbus data type is SignedInteger16Bit in the flat array and
                        ' Int16 in the list. The configured branch's Select maps the first to the
                        ' second in the same way.
                        ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int16)

                        ParameterAttributes((Counter * ParameterTypes) + 82) = 1
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusAddress")
                        ' Device address 1, register address 1 and bit position 0 are sent as
                        ' Integers in both forms.
                        ParameterValueList.Add(1)

                        ParameterAttributes((Counter * ParameterTypes) + 83) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusBitPosition")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 84) = 2
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusNumberOfWordsForString")
                        ' The words-for-string count and the words-per-packet default are written
                        ' as Integers in both forms.
                        ParameterValueList.Add(2)

                        ParameterAttributes((Counter * ParameterTypes) + 85) = 125
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusMaxWordsPerPacket")
                        ParameterValueList.Add(125)

                        ParameterAttributes((Counter * ParameterTypes) + 86) = False
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusWordSwap")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 87) = False
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusByteSwap")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 88) = True
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusZeroBasedAddressing")
                        ' ModbusZeroBasedAddressing defaults to True in both forms, while word and
                        ' byte swapping default to False.
                        ParameterValueList.Add(True)

                        ' Slot 89 takes DriverInterfaceKeepItemOnScan in configured blocks, a
                        ' value-only list entry, so the True here is in the flat array only.
                        ParameterAttributes((Counter * ParameterTypes) + 89) = True
                        ParameterAttributes((Counter * ParameterTypes) + 90) = False
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceEnableDeviceRead")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 91) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceDeviceReadTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 92) = False
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceEnableComm")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 93) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceEnableCommTag")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 94) = ClassOASProperties.ABLogixDataTypes.AUTO.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "ABLogixDataType")
                        ' Here, unlike the Modbus fields, the flat text and the list value come
                        ' from the same ClassOASProperties.ABLogixDataTypes member. The configured
                        ' branch instead sends ParameterObject.ABLogixDataType to the list
                        ' unchanged and writes its name into the flat slot.
                        ParameterValueList.Add(ClassOASProperties.ABLogixDataTypes.AUTO)
                        ParameterAttributes((Counter * ParameterTypes) + 95) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "ABAddress")
                        ' The list name is ABAddress, the same name the configured branch uses
                        ' when it lists ABLogixAddress.
                        ParameterValueList.Add("")

                        ParameterAttributes((Counter * ParameterTypes) + 96) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "SiemensAddress")
                        ParameterValueList.Add("")
                        ' Slots 97 and 98 take the target destination type and tag in configured
                        ' blocks. Both are value-only in the list, so defaults fill only the flat
                        ' array.
                        ParameterAttributes((Counter * ParameterTypes) + 97) = ClassParameterTarget.TargetDestinationTypes.OPCItem.ToString
                        ParameterAttributes((Counter * ParameterTypes) + 98) = ""
                        ' "Int16" is written as plain text. This is the same form the configured
                        ' branch gets by stripping the SiemensDataType_ prefix from its member
                        ' name.
                        ParameterAttributes((Counter * ParameterTypes) + 99) = "Int16"
                        ParameterNameList.Add(PropertyNamePrefix & "SiemensDataType")
                        ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Int16)
                        ParameterAttributes((Counter * ParameterTypes) + 100) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTTopic")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 101) = "AtMostOnce"
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTQoS")
                        ' The flat text "AtMostOnce" and the list member
                        ' ClassOASProperties.QosTypes.AtMostOnce describe the same default. The
                        ' configured branch maps its own QoS enum onto the same three members.
                        ParameterValueList.Add(ClassOASProperties.QosTypes.AtMostOnce)

                        ParameterAttributes((Counter * ParameterTypes) + 102) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTTopicTimeout")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 103) = False
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTIncludeTimeStamp")
                        ' The MQTT include flags default to False in both forms, and the topic
                        ' timeout above defaults to 0.
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 104) = False
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTIncludeQuality")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 105) = 254
                        ParameterNameList.Add(PropertyNamePrefix & "SiemensStringLength")
                        ' SiemensStringLength defaults to 254, as an Integer in both forms, and is
                        ' listed for every parameter.
                        ParameterValueList.Add(254)

                        ParameterAttributes((Counter * ParameterTypes) + 106) = ""
                        ' Slot 106 takes TargetAzureIoTDriverInterface in configured blocks and is
                        ' value-only in the list. Slot 107 starts the AWS IoT gateway fields,
                        ' which every parameter lists.
                        ParameterAttributes((Counter * ParameterTypes) + 107) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayTopic")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 108) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayTopicTimeout")
                        ParameterValueList.Add(0)
                        ParameterAttributes((Counter * ParameterTypes) + 109) = False
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayIncludeTimeStamp")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 110) = False
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayIncludeQuality")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 111) = 0
                        ParameterNameList.Add(PropertyNamePrefix & "CANBusBlockNumber")
                        ParameterValueList.Add(0)

                        ParameterAttributes((Counter * ParameterTypes) + 112) = 1
                        ParameterNameList.Add(PropertyNamePrefix & "CANBusIndex")
                        ParameterValueList.Add(1)

                        ParameterAttributes((Counter * ParameterTypes) + 113) = ClassParameterCANBusTag.CANBusBlockTypes.Binary.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "CANBusBlockType")
                        ' The CANBus block type pairs ClassParameterCANBusTag's Binary name in the
                        ' flat slot with the ClassOASProperties Binary member in the list,
                        ' matching the configured branch's two-case Select.
                        ParameterValueList.Add(ClassOASProperties.CANBusBlockTypes.Binary)

                        ' Slots 114 to 123 hold constants in both branches and are never read from
                        ' the parameter. The two branches use different constants, for example 255
                        ' here against 0 in the configured branch for slots 117 and 120.
                        ParameterAttributes((Counter * ParameterTypes) + 114) = True
                        ParameterAttributes((Counter * ParameterTypes) + 115) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 116) = "Integer32Bit"
                        ParameterAttributes((Counter * ParameterTypes) + 117) = 255
                        ParameterAttributes((Counter * ParameterTypes) + 118) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 119) = "Integer32Bit"
                        ParameterAttributes((Counter * ParameterTypes) + 120) = 255

                        ParameterAttributes((Counter * ParameterTypes) + 121) = 0
                        ParameterAttributes((Counter * ParameterTypes) + 122) = "TableElement"
                        ParameterAttributes((Counter * ParameterTypes) + 123) = 1
                        ParameterAttributes((Counter * ParameterTypes) + 124) = ""

                        ParameterNameList.Add(PropertyNamePrefix & "OPCUANodeID")
                        ParameterValueList.Add(1)
                        ParameterAttributes((Counter * ParameterTypes) + 125) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUANamespace")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 126) = "String"
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUAIdType")
                        ' The id type is the text "String" in the flat array and the
                        ' OPCUAIDTypes.String member in the list. The configured branch writes the
                        ' same pair for IdTypeString.
                        ParameterValueList.Add(ClassOASProperties.OPCUAIDTypes.String)

                        ParameterAttributes((Counter * ParameterTypes) + 127) = 1
                        ParameterNameList.Add(PropertyNamePrefix & "ArrayLength")
                        ' ArrayLength defaults to 1 in both forms and is listed for every
                        ' parameter.
                        ParameterValueList.Add(1)

                        ParameterAttributes((Counter * ParameterTypes) + 128) = 0.0
                        ' Slots 128 and 129 take ResetTimeDelay and TagID in configured blocks.
                        ' Neither reaches the list for a limit.
                        ParameterAttributes((Counter * ParameterTypes) + 129) = ""
                        ' TagID and the oBIX fields are listed only for the value parameter. The
                        ' prefix is "Value_" exactly when ParamName is "Value".
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TagID")
                            ParameterValueList.Add("")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 130) = False 'WriteOnlyValue
                        ParameterAttributes((Counter * ParameterTypes) + 131) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 132) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 133) = ClassParameterTarget.QoSTypes.AtMostOnce.ToString
                        ParameterAttributes((Counter * ParameterTypes) + 134) = False
                        ' Slots 130 to 135 hold the write-only flag and the MQTT target settings.
                        ' All are value-only list entries, so default blocks fill them in the flat
                        ' array alone.
                        ParameterAttributes((Counter * ParameterTypes) + 135) = False

                        ParameterAttributes((Counter * ParameterTypes) + 136) = 1.0
                        ParameterNameList.Add(PropertyNamePrefix & "SimulationRate")
                        ParameterValueList.Add(1.0)
                        ParameterAttributes((Counter * ParameterTypes) + 137) = ClassParameter.SimulationTypes.Ramp.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "SimulationType")
                        ' The simulation defaults pair a rate of 1.0 with the Ramp type. Ramp is
                        ' written by name in the flat array and as a ClassOASProperties member in
                        ' the list.
                        ParameterValueList.Add(ClassOASProperties.SimulationTypes.Ramp)

                        ' Slots 138 to 151 hold the MTConnect settings, which the configured
                        ' branch lists only for the value parameter. Defaults therefore write
                        ' DataItem, empty texts and zeros here with no list entries.
                        ParameterAttributes((Counter * ParameterTypes) + 138) = ClassParameterMTConnectTag.MTConnectDataTypes.DataItem.ToString

                        ParameterAttributes((Counter * ParameterTypes) + 139) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 140) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 141) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 142) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 143) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 144) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 145) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 146) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 147) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 148) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 149) = 0
                        ParameterAttributes((Counter * ParameterTypes) + 150) = 0.0
                        ParameterAttributes((Counter * ParameterTypes) + 151) = ""

                        ParameterAttributes((Counter * ParameterTypes) + 152) = False
                        ParameterNameList.Add(PropertyNamePrefix & "AlarmEnableWithTagOnFalse")
                        ' AlarmEnableWithTagOnFalse and LatchEnable are limit-only entries in the
                        ' configured branch, so default blocks list both, with False.
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 153) = False
                        ParameterNameList.Add(PropertyNamePrefix & "LatchEnable")
                        ParameterValueList.Add(False)

                        ParameterAttributes((Counter * ParameterTypes) + 154) = ClassTimeOnAndCountParameter.TimeOnTypes.Minutes.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnUnits")
                        ' The time-on units default to Minutes. The flat slot holds the member
                        ' name as text and the list holds a ClassOASProperties member.
                        ParameterValueList.Add(ClassOASProperties.TimeOnTypes.Minutes)

                        ParameterAttributes((Counter * ParameterTypes) + 155) = False
                        If ParamName <> "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "LimitWrites")
                            ParameterValueList.Add(False)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 156) = BCMPins.GPIO5.ToString
                        ' Slots 156 and 157 hold the pin and pin mode as member names. The
                        ' configured branch lists them only for the value parameter, so defaults
                        ' leave them out of the list.
                        ParameterAttributes((Counter * ParameterTypes) + 157) = PinModes.Input.ToString

                        ParameterAttributes((Counter * ParameterTypes) + 158) = 2000
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusMaxBitsPerPacket")
                        ' ModbusMaxBitsPerPacket is listed for every parameter and defaults to
                        ' 2000 in both forms.
                        ParameterValueList.Add(2000)

                        ' Slot 159 takes KeysAndTags in configured blocks. The default leaves it
                        ' Nothing and adds no list entry, because the list carries it only for the
                        ' value parameter.
                        ParameterAttributes((Counter * ParameterTypes) + 159) = Nothing
                        ParameterAttributes((Counter * ParameterTypes) + 160) = "" 'JSONStructure
                        ParameterAttributes((Counter * ParameterTypes) + 161) = False 'JSONStructureFromTag
                        ParameterAttributes((Counter * ParameterTypes) + 162) = "" 'JSONStructureTag
                        ParameterAttributes((Counter * ParameterTypes) + 163) = "JSON" 'OPCUAStructureConversionType
                        ParameterAttributes((Counter * ParameterTypes) + 164) = False 'Register Node ID
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUARegisterNodeID")
                        ' OPCUARegisterNodeID is listed for every parameter, so the default adds
                        ' it with False. The bitmask slots before it are value-only and stay flat.
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 165) = False 'Enable Bitmask
                        ParameterAttributes((Counter * ParameterTypes) + 166) = "FFFFFFFFFFFFFFFF" 'Bitmask
                        ParameterAttributes((Counter * ParameterTypes) + 167) = False 'Compress Bitmask

                        ParameterAttributes((Counter * ParameterTypes) + 168) = 1 'OPCUAQueueSize
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUAQueueSize")
                        ParameterValueList.Add(1)

                        ParameterAttributes((Counter * ParameterTypes) + 169) = True 'OPCUADiscardOldest
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADiscardOldest")
                        ' The OPC UA queue size 1, DiscardOldest True and sampling interval -1.0
                        ' are listed for every parameter, with the same values and types in both
                        ' forms.
                        ParameterValueList.Add(True)

                        ParameterAttributes((Counter * ParameterTypes) + 170) = -1.0 'OPCUASamplingInterval
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUASamplingInterval")
                        ParameterValueList.Add(-1.0)

                        ParameterAttributes((Counter * ParameterTypes) + 171) = "" 'KafkaTopic
                        ParameterNameList.Add(PropertyNamePrefix & "KafkaTopic")
                        ' KafkaTopic is listed for every parameter, with an empty default.
                        ParameterValueList.Add("")

                        ' Slots 172 to 186 hold the Total_ settings, which the configured branch
                        ' lists only for the value parameter. Defaults therefore give them flat
                        ' values only.
                        ParameterAttributes((Counter * ParameterTypes) + 172) = False 'Total_Enable
                        ParameterAttributes((Counter * ParameterTypes) + 173) = True 'Total_Active
                        ParameterAttributes((Counter * ParameterTypes) + 174) = False 'Total_Active_By_Tag
                        ParameterAttributes((Counter * ParameterTypes) + 175) = "" 'Total_Active_Tag
                        ParameterAttributes((Counter * ParameterTypes) + 176) = 1 'Total_Sample_Rate
                        ParameterAttributes((Counter * ParameterTypes) + 177) = 1 'Total_Gain
                        ParameterAttributes((Counter * ParameterTypes) + 178) = False 'Total_Gain_By_Tag
                        ParameterAttributes((Counter * ParameterTypes) + 179) = "" 'Total_Gain_Tag
                        ParameterAttributes((Counter * ParameterTypes) + 180) = 0 'Total_Initial
                        ParameterAttributes((Counter * ParameterTypes) + 181) = False 'Total_Reset_Daily
                        ParameterAttributes((Counter * ParameterTypes) + 182) = False 'Total_Reset_Monthly
                        ParameterAttributes((Counter * ParameterTypes) + 183) = 0 'Total_Reset_Hour
                        ParameterAttributes((Counter * ParameterTypes) + 184) = 0 'Total_Reset_Minute
                        ParameterAttributes((Counter * ParameterTypes) + 185) = False 'Total_Reset_By_Tag
                        ParameterAttributes((Counter * ParameterTypes) + 186) = "" 'Total_Reset_Tag
                        ParameterAttributes((Counter * ParameterTypes) + 187) = "StatusValue" 'OPCUADataChangeTrigger
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADataChangeTrigger")
                        ' These OPC UA data change and deadband defaults go to the list as
                        ' ClassOASProperties members. The configured branch passes the parameter's
                        ' own enum values straight through instead.
                        ParameterValueList.Add(ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue)
                        ParameterAttributes((Counter * ParameterTypes) + 188) = "None" 'OPCUADeadbandType
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADeadbandType")
                        ParameterValueList.Add(ClassOASProperties.OPCUADeadbandTypes.None)
                        ParameterAttributes((Counter * ParameterTypes) + 189) = 0 'OPCUADeadband
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADeadband")
                        ParameterValueList.Add(0)
                        ParameterAttributes((Counter * ParameterTypes) + 190) = False 'Reset All Quality Stats by Tag
                        ' Slots 190 and 191 hold the quality statistics reset settings, which are
                        ' value-only in the list.
                        ParameterAttributes((Counter * ParameterTypes) + 191) = "" 'Reset All Quality Stats Tag

                        ParameterAttributes((Counter * ParameterTypes) + 192) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientGroupID")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 193) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientEdgeNodeID")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 194) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientDeviceID")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 195) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientMetricName")
                        ' The four SpBClient names are listed for every parameter. The SpBHost
                        ' fields in slots 196 to 199 are value-only, so defaults write them to the
                        ' flat array only.
                        ParameterValueList.Add("")

                        ParameterAttributes((Counter * ParameterTypes) + 196) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 197) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 198) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 199) = ""

                        ' Slot 200 takes TrimAtFirstNull in configured blocks and is value-only in
                        ' the list.
                        ParameterAttributes((Counter * ParameterTypes) + 200) = False
                        ParameterAttributes((Counter * ParameterTypes) + 201) = "" 'TableName
                        ParameterNameList.Add(PropertyNamePrefix & "TableName")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 202) = False 'UseTagValueForTableName
                        ParameterNameList.Add(PropertyNamePrefix & "UseTagValueForTableName")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 203) = "" 'TagForTableName
                        ParameterNameList.Add(PropertyNamePrefix & "TagForTableName")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 204) = "" 'FieldName
                        ParameterNameList.Add(PropertyNamePrefix & "FieldName")
                        ' The table, field, where and order-by settings are listed for every
                        ' parameter in both branches. Each default block therefore adds all of
                        ' them, with empty texts or False.
                        ParameterValueList.Add("")
                        ' The flat slot uses the DBFieldTypes name while the list uses a
                        ' DataTypeDBTypes member. The two are separate enums describing the same
                        ' default.
                        ParameterAttributes((Counter * ParameterTypes) + 205) = ClassOASProperties.DBFieldTypes.Double.ToString 'FieldDataType
                        ParameterNameList.Add(PropertyNamePrefix & "FieldDataType")
                        ParameterValueList.Add(ClassOASProperties.DataTypeDBTypes.DoubleFloatData)
                        ParameterAttributes((Counter * ParameterTypes) + 206) = "" 'WhereString
                        ParameterNameList.Add(PropertyNamePrefix & "WhereString")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 207) = False 'UseTagValueForWhereString
                        ParameterNameList.Add(PropertyNamePrefix & "UseTagValueForWhereString")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 208) = "" 'TagForWhereString
                        ParameterNameList.Add(PropertyNamePrefix & "TagForWhereString")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 209) = "" 'OrderByString
                        ParameterNameList.Add(PropertyNamePrefix & "OrderByString")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 210) = False 'UseTagValueForOrderByString
                        ParameterNameList.Add(PropertyNamePrefix & "UseTagValueForOrderByString")
                        ParameterValueList.Add(False)
                        ParameterAttributes((Counter * ParameterTypes) + 211) = "" 'TagForOrderByString
                        ParameterNameList.Add(PropertyNamePrefix & "TagForOrderByString")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 212) = False 'ModbusLittleEndian
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusLittleEndian")
                        ' ModbusLittleEndian defaults to False and is listed for every parameter.
                        ParameterValueList.Add(False)
                        ' Enum member names encode a space as "_x_", so the flat array gets
                        ' display text, e.g. CPU_x_Percent becomes "CPU Percent". The list keeps
                        ' the enum member.
                        ParameterAttributes((Counter * ParameterTypes) + 213) = ClassOASProperties.DataSourcesSystem.CPU_x_Percent.ToString.Replace("_x_", " ") 'ParameterSourceSystem
                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceSystem")
                        ParameterValueList.Add(ClassOASProperties.DataSourcesSystem.CPU_x_Percent)

                        ParameterAttributes((Counter * ParameterTypes) + 214) = ClassParameterSystemTag.SystemDriveTypes.DriveC.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "SystemDrive")
                        ' SystemDrive goes to the list as a ClassParameterSystemTag member, not a
                        ' ClassOASProperties one, in both branches. The flat slot holds the member
                        ' name.
                        ParameterValueList.Add(ClassParameterSystemTag.SystemDriveTypes.DriveC)

                        ParameterAttributes((Counter * ParameterTypes) + 215) = ""
                        ParameterNameList.Add(PropertyNamePrefix & "SNMPOid")
                        ParameterValueList.Add("")
                        ParameterAttributes((Counter * ParameterTypes) + 216) = ClassOASProperties.SNMPValueTypes.Auto.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "SNMPWriteType")
                        ' The SNMP write type default, Auto, is the member name in the flat array
                        ' and the member itself in the list.
                        ParameterValueList.Add(ClassOASProperties.SNMPValueTypes.Auto)

                        ' Slots 223 and 225 are typed UInteger by the 0UI literal. Slots 223 to
                        ' 231 are written before 217 to 222, which is harmless: the flat array is
                        ' indexed, and no list entries are added for these in default blocks.
                        ParameterAttributes((Counter * ParameterTypes) + 223) = 0UI
                        ' Slots 223 to 231 hold the BACnet settings, which are listed only for the
                        ' value parameter. Default blocks therefore write them to the flat array
                        ' without list entries.
                        ParameterAttributes((Counter * ParameterTypes) + 224) = ClassOASProperties.BACnetObjectTypes.AnalogInput.ToString
                        ParameterAttributes((Counter * ParameterTypes) + 225) = 0UI
                        ParameterAttributes((Counter * ParameterTypes) + 226) = ClassOASProperties.BACnetPropertyTypes.PresentValue.ToString
                        ParameterAttributes((Counter * ParameterTypes) + 227) = 0
                        ParameterAttributes((Counter * ParameterTypes) + 228) = -1
                        ParameterAttributes((Counter * ParameterTypes) + 229) = 16
                        ParameterAttributes((Counter * ParameterTypes) + 230) = False
                        ParameterAttributes((Counter * ParameterTypes) + 231) = 0.0

                        ParameterAttributes((Counter * ParameterTypes) + 217) = "" 'oBIX_Href
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_Href")
                            ParameterValueList.Add("")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 218) = ClassOASProperties.oBIXTagFields.Value.ToString 'oBIX_Field
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_Field")
                            ParameterValueList.Add(ClassOASProperties.oBIXTagFields.Value)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 219) = "out" 'oBIX_ValueChild
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_ValueChild")
                            ParameterValueList.Add("out")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 220) = ClassOASProperties.oBIXWriteMethods.Auto.ToString 'oBIX_WriteMethod
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_WriteMethod")
                            ParameterValueList.Add(ClassOASProperties.oBIXWriteMethods.Auto)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 221) = "set" 'oBIX_WriteOperation
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_WriteOperation")
                            ParameterValueList.Add("set")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 222) = 0 'oBIX_OverrideDuration
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_OverrideDuration")
                            ParameterValueList.Add(0)
                        End If

                        'Add UDI Tag Parameters from UDI Driver SDK
                        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                            ' The UDI names and default values are two lists matched by index,
                            ' read here under the m_AllDriversConfig lock. A default block sends
                            ' every UDI property with its default value.
                            For UDIPropertyIndex As Integer = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList.Count - 1 Step 1
                                ' The For bounds are evaluated once on entry, so the names list's
                                ' count is read once under the lock, and the defaults list is read
                                ' at the same index. If the defaults list held fewer entries than
                                ' the names list, the index would raise, and the outer Catch would
                                ' fail the request.
                                ParameterNameList.Add(PropertyNamePrefix & CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(UDIPropertyIndex)))
                                ' The defaults list entry is added as the same object, not a copy.
                                ' For an enum-style UDI property that object is the SDK's String()
                                ' array, so the default block sends whatever selection flags that
                                ' array holds. The configured branch sends a flagged copy instead.
                                ParameterValueList.Add(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(UDIPropertyIndex))
                            Next
                        End SyncLock
                    Else
                        ' The initial member matters only if the DataType Select below matches no
                        ' Case. In that case it is the member the list receives for the value
                        ' parameter.
                        Dim ParameterDataType As ClassOASProperties.DataType = ClassOASProperties.DataType.Double_x_Float
                        ' Slot 1 takes a data-type code from this table (0 to 19) and the list
                        ' takes the matching DataType member. This numbering is not the one used
                        ' for slot 40 further down. A Nothing ParameterObject raises on this
                        ' access, and the outer Catch fails the whole request, not only this
                        ' parameter.
                        Select Case CType(ParameterObject.DataType, ClassOASProperties.DataTypeTypes)
                            Case ClassOASProperties.DataTypeTypes.DoubleFloat
                                ' The trailing comments name the two uses: the integer drives the
                                ' client's icon, and the DataType member goes into the property
                                ' table.
                                ParameterSourceInteger = 0 'for the icon
                                ParameterDataType = ClassOASProperties.DataType.Double_x_Float 'for the table
                            ' The icon codes follow the order of this Select, not slot 40's table.
                            ' IntegerNumber is 1 here but 6 there, so a number from slot 1 and a
                            ' number from slot 40 cannot be compared with each other.
                            Case ClassOASProperties.DataTypeTypes.IntegerNumber
                                ParameterSourceInteger = 1
                                ParameterDataType = ClassOASProperties.DataType.Integer
                            Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                                ParameterSourceInteger = 2
                                ParameterDataType = ClassOASProperties.DataType.Boolean
                            Case ClassOASProperties.DataTypeTypes.TextString
                                ParameterSourceInteger = 3
                                ParameterDataType = ClassOASProperties.DataType.String
                            ' Array types take codes 4 to 9. For these types the value text is the
                            ' bracketed rendering further down, and the list DataType uses the
                            ' Array_x_ members.
                            Case ClassOASProperties.DataTypeTypes.ArrayDouble
                                ParameterSourceInteger = 4
                                ParameterDataType = ClassOASProperties.DataType.Array_x_Double_x_Float
                            Case ClassOASProperties.DataTypeTypes.ArrayInteger
                                ParameterSourceInteger = 5
                                ParameterDataType = ClassOASProperties.DataType.Array_x_Integer
                            Case ClassOASProperties.DataTypeTypes.ArrayString
                                ParameterSourceInteger = 6
                                ParameterDataType = ClassOASProperties.DataType.Array_x_String
                            Case ClassOASProperties.DataTypeTypes.ArraySingle
                                ParameterSourceInteger = 7
                                ParameterDataType = ClassOASProperties.DataType.Array_x_Single_x_Float
                            Case ClassOASProperties.DataTypeTypes.ArrayByte
                                ParameterSourceInteger = 8
                                ParameterDataType = ClassOASProperties.DataType.Array_x_Byte
                            Case ClassOASProperties.DataTypeTypes.ArrayBool
                                ParameterSourceInteger = 9
                                ParameterDataType = ClassOASProperties.DataType.Array_x_Boolean
                            ' ObjectType is code 10 here and 12 in slot 40's numbering.
                            Case ClassOASProperties.DataTypeTypes.ObjectType
                                ParameterSourceInteger = 10
                                ParameterDataType = ClassOASProperties.DataType.Object
                            ' Codes 11 to 18 cover Single and the sized integer types. For a
                            ' ShortInteger tag, slot 1 gets 15 and the list DataType is
                            ' Short_x_Integer, while a ShortInteger default type would give 4 in
                            ' slot 40.
                            Case ClassOASProperties.DataTypeTypes.SingleFloat
                                ParameterSourceInteger = 11
                                ParameterDataType = ClassOASProperties.DataType.Single_x_Float
                            Case ClassOASProperties.DataTypeTypes.UIntegerNumber
                                ParameterSourceInteger = 12
                                ParameterDataType = ClassOASProperties.DataType.Unsigned_x_Integer
                            Case ClassOASProperties.DataTypeTypes.SByteInteger
                                ParameterSourceInteger = 13
                                ParameterDataType = ClassOASProperties.DataType.SByte
                            Case ClassOASProperties.DataTypeTypes.ByteInteger
                                ParameterSourceInteger = 14
                                ParameterDataType = ClassOASProperties.DataType.Byte
                            Case ClassOASProperties.DataTypeTypes.ShortInteger
                                ParameterSourceInteger = 15
                                ParameterDataType = ClassOASProperties.DataType.Short_x_Integer
                            Case ClassOASProperties.DataTypeTypes.UShortInteger
                                ParameterSourceInteger = 16
                                ParameterDataType = ClassOASProperties.DataType.Unsigned_x_Short_x_Integer
                            Case ClassOASProperties.DataTypeTypes.LongInteger
                                ParameterSourceInteger = 17
                                ParameterDataType = ClassOASProperties.DataType.Long_x_Integer
                            Case ClassOASProperties.DataTypeTypes.ULongInteger
                                ParameterSourceInteger = 18
                                ParameterDataType = ClassOASProperties.DataType.Unsigned_x_Long_x_Integer
                            Case ClassOASProperties.DataTypeTypes.JSON
                                ' Below data version 9, a JSON value is reported as a text string:
                                ' code 3 in slot 1 and DataType.String in the list. Code 19 and
                                ' DataType.JSON are sent only to version 9 and later.
                                If VersionForData < 9 Then
                                    ParameterSourceInteger = 3
                                    ParameterDataType = ClassOASProperties.DataType.String
                                Else
                                    ' With version 9 or later, JSON keeps its own code and member.
                                    ' Those clients receive the list and not the flat array, so
                                    ' code 19 is written into slot 1 but never read by a client
                                    ' from there.
                                    ParameterSourceInteger = 19
                                    ParameterDataType = ClassOASProperties.DataType.JSON
                                End If
                        End Select
                        ' Slot 0 is "Success" in every block. A parameter that fails is left out
                        ' entirely and never gets a block marked otherwise.
                        ParameterAttributes((Counter * ParameterTypes) + 0) = "Success"
                        ' Slot 1 is written straight after the Select, before
                        ' ParameterSourceInteger is reused for the source number below. Writing it
                        ' after that point would send the source number instead of the data-type
                        ' code.
                        ParameterAttributes((Counter * ParameterTypes) + 1) = ParameterSourceInteger
                        ' DataType is listed only for the value parameter. Alarm limits carry only
                        ' the data-type code in flat slot 1.
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DataType")
                            ' The list gets the DataType member chosen above, boxed, so the client
                            ' sees, for example, ClassOASProperties.DataType.Integer rather than
                            ' the code 1.
                            ParameterValueList.Add(ParameterDataType)
                        End If

                        ' Starting from "" means that every failure inside the rendering Try, and
                        ' every Nothing scalar, leaves the same empty text in slot 2 and in the
                        ' value parameter's list entry.
                        Dim ParameterValueString As String = ""
                        Try
                            ' Arrays are rendered as bracketed text with ArrayDelimiter between
                            ' elements. With a comma delimiter, {1, 2, 3} becomes "[1,2,3]", and
                            ' an empty array becomes "[]". Numbers go through the current
                            ' culture's ToString. If the stored array does not match the declared
                            ' DataType, the cast raises and the Catch leaves the text as "". The
                            ' parameter is still returned in that case.
                            If IsArray(ParameterObject.Value) Then
                                ' IsArray is tested before DataType, so a scalar stored under an
                                ' array DataType is still written with plain ToString and no
                                ' brackets. Only values that really are arrays reach this Select.
                                Select Case CType(ParameterObject.DataType, ClassOASProperties.DataTypeTypes)
                                    Case ClassOASProperties.DataTypeTypes.ArrayBool
                                        ' CType on an Object holding a Boolean() is a reference
                                        ' cast with no element conversion. Each element prints as
                                        ' "True" or "False", so with a comma delimiter the result
                                        ' looks like "[True,False]".
                                        Dim ArrayBoolean() As Boolean = CType(ParameterObject.Value, Boolean())
                                        Dim ArrayBooleanStrBuilder As New StringBuilder
                                        ArrayBooleanStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArrayBoolean.GetLength(0) - 1 Step 1
                                            ' The delimiter goes before every element except the
                                            ' first, so there is never a leading or trailing
                                            ' delimiter.
                                            If Index > 0 Then ArrayBooleanStrBuilder.Append(ArrayDelimiter)
                                            ArrayBooleanStrBuilder.Append(ArrayBoolean(Index).ToString)
                                        Next
                                        ArrayBooleanStrBuilder.Append("]")
                                        ParameterValueString = ArrayBooleanStrBuilder.ToString
                                    Case ClassOASProperties.DataTypeTypes.ArrayByte
                                        ' Bytes print as decimal numbers, so {1, 255} with a comma
                                        ' delimiter becomes "[1,255]", not hex digits or
                                        ' characters.
                                        Dim ArrayByte() As Byte = CType(ParameterObject.Value, Byte())
                                        Dim ArrayByteStrBuilder As New StringBuilder
                                        ArrayByteStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArrayByte.GetLength(0) - 1 Step 1
                                            If Index > 0 Then ArrayByteStrBuilder.Append(ArrayDelimiter)
                                            ArrayByteStrBuilder.Append(ArrayByte(Index).ToString)
                                        Next
                                        ArrayByteStrBuilder.Append("]")
                                        ParameterValueString = ArrayByteStrBuilder.ToString
                                    Case ClassOASProperties.DataTypeTypes.ArrayDouble
                                        ' Double.ToString follows the current culture. Under a
                                        ' culture with a decimal comma and a comma ArrayDelimiter,
                                        ' {1.5, 2} renders as "[1,5,2]", which has the same shape
                                        ' as a three-element array.
                                        Dim ArrayDouble() As Double = CType(ParameterObject.Value, Double())
                                        Dim ArrayDoubleStrBuilder As New StringBuilder
                                        ArrayDoubleStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArrayDouble.GetLength(0) - 1 Step 1
                                            If Index > 0 Then ArrayDoubleStrBuilder.Append(ArrayDelimiter)
                                            ArrayDoubleStrBuilder.Append(ArrayDouble(Index).ToString)
                                        Next
                                        ArrayDoubleStrBuilder.Append("]")
                                        ParameterValueString = ArrayDoubleStrBuilder.ToString
                                    Case ClassOASProperties.DataTypeTypes.ArrayInteger
                                        ' Integers print without group separators, so {-3, 1000}
                                        ' with a comma delimiter gives "[-3,1000]".
                                        Dim ArrayInteger() As Integer = CType(ParameterObject.Value, Integer())
                                        Dim ArrayIntegerStrBuilder As New StringBuilder
                                        ArrayIntegerStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArrayInteger.GetLength(0) - 1 Step 1
                                            If Index > 0 Then ArrayIntegerStrBuilder.Append(ArrayDelimiter)
                                            ArrayIntegerStrBuilder.Append(ArrayInteger(Index).ToString)
                                        Next
                                        ArrayIntegerStrBuilder.Append("]")
                                        ParameterValueString = ArrayIntegerStrBuilder.ToString
                                    Case ClassOASProperties.DataTypeTypes.ArraySingle
                                        ' Singles follow the same culture-dependent formatting as
                                        ' the Double case above.
                                        Dim ArraySingle() As Single = CType(ParameterObject.Value, Single())
                                        Dim ArraySingleStrBuilder As New StringBuilder
                                        ArraySingleStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArraySingle.GetLength(0) - 1 Step 1
                                            If Index > 0 Then ArraySingleStrBuilder.Append(ArrayDelimiter)
                                            ArraySingleStrBuilder.Append(ArraySingle(Index).ToString)
                                        Next
                                        ArraySingleStrBuilder.Append("]")
                                        ParameterValueString = ArraySingleStrBuilder.ToString
                                    Case ClassOASProperties.DataTypeTypes.ArrayString
                                        ' The cast needs the stored array to be a String() itself.
                                        ' An Object() that merely holds strings fails it, because
                                        ' array casts check the array's own element type, and the
                                        ' text stays empty.
                                        Dim ArrayString() As String = CType(ParameterObject.Value, String())
                                        Dim ArrayStringStrBuilder As New StringBuilder
                                        ArrayStringStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArrayString.GetLength(0) - 1 Step 1
                                            If Index > 0 Then ArrayStringStrBuilder.Append(ArrayDelimiter)
                                            ' String elements are appended as they are. A Nothing
                                            ' element adds nothing, and a delimiter inside an
                                            ' element is not escaped, so the text cannot always be
                                            ' split back into the same elements.
                                            ArrayStringStrBuilder.Append(ArrayString(Index))
                                        Next
                                        ArrayStringStrBuilder.Append("]")
                                        ParameterValueString = ArrayStringStrBuilder.ToString
                                    Case Else
                                        ' Any other array is cast to Object(). A value-type array
                                        ' of a kind not listed above cannot be cast that way, and
                                        ' neither can a Nothing element be rendered; both end in
                                        ' the Catch and leave "".
                                        Dim ArrayObject() As Object = CType(ParameterObject.Value, Object())
                                        ' Case Else covers any declared DataType without an array
                                        ' case of its own, for example an ObjectType tag whose
                                        ' value happens to be an array. An Object(), or any
                                        ' reference-type array such as a String(), passes the cast
                                        ' above through array covariance.
                                        Dim ArrayObjectStrBuilder As New StringBuilder
                                        ArrayObjectStrBuilder.Append("[")
                                        For Index As Integer = 0 To ArrayObject.GetLength(0) - 1 Step 1
                                            If Index > 0 Then ArrayObjectStrBuilder.Append(ArrayDelimiter)
                                            ArrayObjectStrBuilder.Append(ArrayObject(Index).ToString)
                                        Next
                                        ArrayObjectStrBuilder.Append("]")
                                        ParameterValueString = ArrayObjectStrBuilder.ToString
                                End Select
                            Else
                                ' A Nothing scalar value leaves the text as "".
                                If ParameterObject.Value IsNot Nothing Then ParameterValueString = ParameterObject.Value.ToString
                            End If
                        Catch
                            'leave as ""
                        End Try

                        ' Configured blocks always carry text in slot 2, whatever the parameter's
                        ' type.
                        ParameterAttributes((Counter * ParameterTypes) + 2) = ParameterValueString
                        ' The Value name is added for every configured parameter. Only the source
                        ' of its value, chosen in the If below, differs between the value
                        ' parameter and the limits.
                        ParameterNameList.Add(PropertyNamePrefix & "Value")
                        ' Only the value parameter sends the rendered text, with brackets for
                        ' arrays, in the list. Alarm limits send CStr of the raw value instead. An
                        ' array value there makes CStr raise, and the outer Catch fails the whole
                        ' request.
                        If ParamName = "Value" Then
                            ' The value parameter sends the same text that went into slot 2, so
                            ' the two forms agree for it.
                            ParameterValueList.Add(ParameterValueString)
                        Else
                            ' CStr of Nothing gives "" in VB, so a limit with no stored value
                            ' sends an empty string. Numbers are formatted with the current
                            ' culture, so a limit of 80.5 becomes "80,5" under a decimal-comma
                            ' culture.
                            ParameterValueList.Add(CStr(ParameterObject.Value))
                        End If

                        ' Older data versions number the sources differently. For VersionForData 1
                        ' to 7, a source at or above a per-version threshold is moved down by a
                        ' fixed offset. Versions 8 and up get the raw number. Example: version 2
                        ' with a raw source of 15 sends 5; version 7 with a raw source of 12 sends
                        ' 8. Sources below the threshold pass through unchanged. The shift affects
                        ' only flat slot 3; the list gets a source name from the Select that
                        ' follows.
                        ParameterSourceInteger = CInt(ParameterObject.ParameterSource)
                        ' For every version from 1 to 7, the threshold plus the offset is 12. A
                        ' raw source of 12 therefore always lands exactly on the threshold: 1 for
                        ' version 1, 2 for version 2, 4 for version 3, and so on up to 8 for
                        ' version 7.
                        If VersionForData = 1 Then
                            ' Version 1 shifts every source from 1 upward, so only raw 0 passes
                            ' through unchanged. Raw 12 becomes 1 and raw 20 becomes 9.
                            If CInt(ParameterObject.ParameterSource) >= 1 Then
                                ParameterSourceInteger = ParameterSourceInteger - 11
                            End If
                        End If
                        If VersionForData = 2 Then
                            ' Each test reads the raw ParameterSource again rather than the
                            ' running ParameterSourceInteger. VersionForData can equal only one of
                            ' these numbers, so at most one shift is applied. For version 2, raw 1
                            ' stays 1 and raw 14 becomes 4.
                            If CInt(ParameterObject.ParameterSource) >= 2 Then
                                ParameterSourceInteger = ParameterSourceInteger - 10
                            End If
                        End If
                        If VersionForData = 3 Then
                            ' For version 3, raw 3 stays 3 and raw 16 becomes 8.
                            If CInt(ParameterObject.ParameterSource) >= 4 Then
                                ParameterSourceInteger = ParameterSourceInteger - 8
                            End If
                        End If
                        If VersionForData = 4 Then
                            ' For version 4, raw 4 stays 4 and raw 12 becomes 5.
                            If CInt(ParameterObject.ParameterSource) >= 5 Then
                                ParameterSourceInteger = ParameterSourceInteger - 7
                            End If
                        End If
                        If VersionForData = 5 Then
                            ' For version 5, raw 5 stays 5 and raw 18 becomes 12.
                            If CInt(ParameterObject.ParameterSource) >= 6 Then
                                ParameterSourceInteger = ParameterSourceInteger - 6
                            End If
                        End If
                        If VersionForData = 6 Then
                            ' For version 6, raw 6 stays 6 and raw 13 becomes 8.
                            If CInt(ParameterObject.ParameterSource) >= 7 Then
                                ParameterSourceInteger = ParameterSourceInteger - 5
                            End If
                        End If
                        If VersionForData = 7 Then
                            ' Version 7 is the last shifted version: raw 7 stays 7 and raw 20
                            ' becomes 16. A VersionForData of 0 or below, or of 8 and above,
                            ' matches none of these tests and keeps the raw number.
                            If CInt(ParameterObject.ParameterSource) >= 8 Then
                                ParameterSourceInteger = ParameterSourceInteger - 4
                            End If
                        End If
                        ' Slot 3 is written only after the version shift, so older clients read
                        ' the renumbered source. The list never carries this number at all, only
                        ' the text chosen in the Select below.
                        ParameterAttributes((Counter * ParameterTypes) + 3) = ParameterSourceInteger
                        ' The name is added here, and its value must come from exactly one Case of
                        ' the Select that follows. The Select has no Case Else. A ParameterSource
                        ' member that is not listed adds no value, and every later name/value pair
                        ' in the response is shifted by one. A new source type therefore needs its
                        ' own Case here.
                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSource")
                        ' These start at Text, Date_x_Time_x_String and CPU_x_Percent, and only
                        ' the File, Time and System cases change them. Every other source still
                        ' sends a defined member for all three.
                        Dim ParameterSourceFile As ClassOASProperties.DataSourcesFile = ClassOASProperties.DataSourcesFile.Text
                        Dim ParameterSourceTime As ClassOASProperties.DataSourcesTime = ClassOASProperties.DataSourcesTime.Date_x_Time_x_String
                        Dim ParameterSourceSystem As ClassOASProperties.DataSourcesSystem = ClassOASProperties.DataSourcesSystem.CPU_x_Percent
                        Select Case ParameterObject.ParameterSource
                            ' Every Sys source reports the same list text, "System". Which measure
                            ' it is travels separately in ParameterSourceSystem, which is listed
                            ' after this Select.
                            Case ClassParameter.ParameterSourceType.SysCPUPercent
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.CPU_x_Percent
                            Case ClassParameter.ParameterSourceType.SysWorkingSetMB
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.WorkingSet_x_MB
                            Case ClassParameter.ParameterSourceType.SysPrivateBytesMB
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.PrivateBytes_x_MB
                            Case ClassParameter.ParameterSourceType.SysManagedHeapMB
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.ManagedHeap_x_MB
                            Case ClassParameter.ParameterSourceType.SysThreadCount
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Thread_x_Count
                            Case ClassParameter.ParameterSourceType.SysHandleCount
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Handle_x_Count
                            Case ClassParameter.ParameterSourceType.SysGCGen0
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.GC_x_Gen0
                            Case ClassParameter.ParameterSourceType.SysGCGen1
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.GC_x_Gen1
                            Case ClassParameter.ParameterSourceType.SysGCGen2
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.GC_x_Gen2
                            Case ClassParameter.ParameterSourceType.SysUptimeSeconds
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Uptime_x_Seconds
                            Case ClassParameter.ParameterSourceType.SysDiskFreePercent
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Disk_x_Free_x_Percent
                            Case ClassParameter.ParameterSourceType.SysDiskFreeBytes
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Disk_x_Free_x_Bytes
                            Case ClassParameter.ParameterSourceType.SysDiskTotalBytes
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Disk_x_Total_x_Bytes
                            Case ClassParameter.ParameterSourceType.SysDiskUsedPercent
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Disk_x_Used_x_Percent
                            Case ClassParameter.ParameterSourceType.SysProcessCPUPercent
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Process_x_CPU_x_Percent
                            Case ClassParameter.ParameterSourceType.SysMemoryUsedPercent
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Memory_x_Used_x_Percent
                            Case ClassParameter.ParameterSourceType.SysMemoryUsedMB
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Memory_x_Used_x_MB
                            Case ClassParameter.ParameterSourceType.SysMemoryTotalMB
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Memory_x_Total_x_MB
                            Case ClassParameter.ParameterSourceType.SysMemoryAvailableMB
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Memory_x_Available_x_MB
                            Case ClassParameter.ParameterSourceType.SysSystemUptimeSeconds
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.System_x_Uptime_x_Seconds
                            Case ClassParameter.ParameterSourceType.SysProcessCount
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Process_x_Count
                            Case ClassParameter.ParameterSourceType.SysNetworkReceivedKbps
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Network_x_Received_x_Kbps
                            Case ClassParameter.ParameterSourceType.SysNetworkSentKbps
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Network_x_Sent_x_Kbps
                            Case ClassParameter.ParameterSourceType.SysNetworkErrorsPerSec
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Network_x_Errors_x_Per_x_Sec
                            Case ClassParameter.ParameterSourceType.SysNetworkAvailable
                                ParameterValueList.Add("System")
                                ParameterSourceSystem = ClassOASProperties.DataSourcesSystem.Network_x_Available
                            Case ClassParameter.ParameterSourceType.ABClassic
                                ' From data version 9 several source names are sent with spaces
                                ' ("AB Classic", "OPC UA", "Sparkplug B" and others). Older
                                ' versions get the joined form.
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("AB Classic")
                                Else
                                    ParameterValueList.Add("ABClassic")
                                End If
                            Case ClassParameter.ParameterSourceType.ABLogix
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("AB Logix")
                                Else
                                    ParameterValueList.Add("ABLogix")
                                End If
                            Case ClassParameter.ParameterSourceType.ABSmart
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("AB Smart")
                                Else
                                    ParameterValueList.Add("ABSmart")
                                End If
                            ' SNMP, JSON, CANBus, Modbus, MTConnect, BACnet, MQTT, Kafka, Siemens,
                            ' Database, Tag, Simulation, GPIO and oBIX send the same text in every
                            ' data version.
                            Case ClassParameter.ParameterSourceType.SNMP
                                ParameterValueList.Add("SNMP")
                            Case ClassParameter.ParameterSourceType.AWSIoTGateway
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("AWS IoT Gateway")
                                Else
                                    ParameterValueList.Add("AWSIoTGateway")
                                End If
                            ' The Calc source is listed under the longer text "Calculation", not
                            ' under its member name.
                            Case ClassParameter.ParameterSourceType.Calc
                                ParameterValueList.Add("Calculation")
                            Case ClassParameter.ParameterSourceType.JSON
                                ParameterValueList.Add("JSON")
                            Case ClassParameter.ParameterSourceType.CANBus
                                ParameterValueList.Add("CANBus")
                            ' Every time-based source reports "Time". The exact kind goes to
                            ' ParameterSourceTime, and the local and UTC variants differ only in
                            ' that member.
                            Case ClassParameter.ParameterSourceType.DateTimeString
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Date_x_Time_x_String
                            Case ClassParameter.ParameterSourceType.Day
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Day
                            ' The three file sources share the text "File". ParameterSourceFile
                            ' records whether the file is binary, text or XML.
                            Case ClassParameter.ParameterSourceType.FileBinary
                                ParameterValueList.Add("File")
                                ParameterSourceFile = ClassOASProperties.DataSourcesFile.Binary
                            Case ClassParameter.ParameterSourceType.FileText
                                ParameterValueList.Add("File")
                                ParameterSourceFile = ClassOASProperties.DataSourcesFile.Text
                            Case ClassParameter.ParameterSourceType.FileXML
                                ParameterValueList.Add("File")
                                ParameterSourceFile = ClassOASProperties.DataSourcesFile.XML
                            Case ClassParameter.ParameterSourceType.Hour
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Hour
                            Case ClassParameter.ParameterSourceType.Minute
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Minute
                            Case ClassParameter.ParameterSourceType.Modbus
                                ParameterValueList.Add("Modbus")
                            Case ClassParameter.ParameterSourceType.MTConnect
                                ParameterValueList.Add("MTConnect")
                            Case ClassParameter.ParameterSourceType.BACnet
                                ParameterValueList.Add("BACnet")
                            Case ClassParameter.ParameterSourceType.Month
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Month
                            Case ClassParameter.ParameterSourceType.MQTT
                                ParameterValueList.Add("MQTT")
                            Case ClassParameter.ParameterSourceType.SparkplugB
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("Sparkplug B")
                                Else
                                    ParameterValueList.Add("SparkplugB")
                                End If
                            Case ClassParameter.ParameterSourceType.Kafka
                                ParameterValueList.Add("Kafka")
                            ' OPCItem is listed as "OPC" in every version, which differs from its
                            ' member name.
                            Case ClassParameter.ParameterSourceType.OPCItem
                                ParameterValueList.Add("OPC")
                            Case ClassParameter.ParameterSourceType.OPCUA
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("OPC UA")
                                Else
                                    ParameterValueList.Add("OPCUA")
                                End If
                            ' The OPTO source is listed as "Value", the same text as a plain value
                            ' source, so the list's source text alone does not tell these two
                            ' apart.
                            Case ClassParameter.ParameterSourceType.OPTO
                                ParameterValueList.Add("Value")
                            Case ClassParameter.ParameterSourceType.Second
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Second
                            Case ClassParameter.ParameterSourceType.SecondsToday
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Seconds_x_Today
                            Case ClassParameter.ParameterSourceType.Siemens
                                ParameterValueList.Add("Siemens")
                            Case ClassParameter.ParameterSourceType.Database
                                ParameterValueList.Add("Database")
                            Case ClassParameter.ParameterSourceType.Tag
                                ParameterValueList.Add("Tag")
                            ' From version 9 the text is "UDP Client Tag". Older versions get
                            ' "UDPClient", which is not the member name UDPClientTag either.
                            Case ClassParameter.ParameterSourceType.UDPClientTag
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("UDP Client Tag")
                                Else
                                    ParameterValueList.Add("UDPClient")
                                End If
                            Case ClassParameter.ParameterSourceType.UTCDateTimeString
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Date_x_Time_x_String
                            Case ClassParameter.ParameterSourceType.UTCDay
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Day
                            Case ClassParameter.ParameterSourceType.UTCHour
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Hour
                            Case ClassParameter.ParameterSourceType.UTCMinute
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Minute
                            Case ClassParameter.ParameterSourceType.UTCMonth
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Month
                            Case ClassParameter.ParameterSourceType.UTCSecond
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Second
                            Case ClassParameter.ParameterSourceType.UTCSecondsToday
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Seconds_x_Today
                            Case ClassParameter.ParameterSourceType.UTCWeekday
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Weekday
                            Case ClassParameter.ParameterSourceType.UTCWeekdayName
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Weekday_x_Name
                            Case ClassParameter.ParameterSourceType.UTCYear
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.UTC_x_Year
                            ' A plain value source is reported as "Value", the same text the
                            ' default block sends.
                            Case ClassParameter.ParameterSourceType.Value
                                ParameterValueList.Add("Value")
                            Case ClassParameter.ParameterSourceType.Weekday
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Weekday
                            Case ClassParameter.ParameterSourceType.WeekdayName
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Weekday_x_Name
                            Case ClassParameter.ParameterSourceType.Year
                                ParameterValueList.Add("Time")
                                ParameterSourceTime = ClassOASProperties.DataSourcesTime.Year
                            Case ClassParameter.ParameterSourceType.Simulation
                                ParameterValueList.Add("Simulation")
                            Case ClassParameter.ParameterSourceType.AzureIoT
                                If VersionForData >= 9 Then
                                    ParameterValueList.Add("Azure IoT")
                                Else
                                    ParameterValueList.Add("AzureIoT")
                                End If
                            Case ClassParameter.ParameterSourceType.GPIO
                                ParameterValueList.Add("GPIO")
                            Case ClassParameter.ParameterSourceType.oBIX
                                ParameterValueList.Add("oBIX")
                            ' A UDI source is listed under the parameter's UDIType, so the list
                            ' shows the driver's own name rather than "UDI". In the version 9
                            ' conversion this value goes through CStr and becomes the selected
                            ' entry of the data source enum property.
                            Case ClassParameter.ParameterSourceType.UDI
                                'The specific UDI Driver name is added in place of the UDI parameter source
                                ParameterValueList.Add(ParameterObject.UDIType)
                        End Select
                        ' The file, time and system source kinds are listed for every parameter
                        ' whatever its source. They are picked by the Select above or left at
                        ' their starting members.
                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceFile")
                        ' These three entries are boxed enum members, not text, while the
                        ' ParameterSource entry above is text.
                        ParameterValueList.Add(ParameterSourceFile)

                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceTime")
                        ParameterValueList.Add(ParameterSourceTime)
                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceSystem")
                        ParameterValueList.Add(ParameterSourceSystem)

                        ParameterNameList.Add(PropertyNamePrefix & "SystemDrive")
                        ParameterValueList.Add(ParameterObject.SystemDrive)

                        ParameterAttributes((Counter * ParameterTypes) + 4) = ParameterObject.OPCItem
                        ParameterNameList.Add(PropertyNamePrefix & "OPCItem")
                        ' OPCItem and TagClientItem are listed for every parameter with the stored
                        ' text, and the flat slots receive the same values.
                        ParameterValueList.Add(ParameterObject.OPCItem)
                        ParameterAttributes((Counter * ParameterTypes) + 5) = ParameterObject.TagClientItem
                        ParameterNameList.Add(PropertyNamePrefix & "TagClientItem")
                        ParameterValueList.Add(ParameterObject.TagClientItem)
                        ' Flat slot 6 is the Boolean quality. The list gets the text "Good
                        ' Quality" or "Bad Quality".
                        ParameterAttributes((Counter * ParameterTypes) + 6) = ParameterObject.Quality
                        ParameterNameList.Add(PropertyNamePrefix & "DataQuality")
                        ' Quality is a Boolean. True gives "Good Quality" and False gives "Bad
                        ' Quality", so the list never carries any other quality text.
                        If ParameterObject.Quality Then
                            ParameterValueList.Add("Good Quality")
                        Else
                            ParameterValueList.Add("Bad Quality")
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 7) = ParameterObject.IsTrendPoint
                        ParameterNameList.Add(PropertyNamePrefix & "IsTrendPoint")
                        ' IsTrendPoint, Desc, Units, OPCUpdateRate and OPCAccessPath go to both
                        ' forms, for every parameter, with the stored values.
                        ParameterValueList.Add(ParameterObject.IsTrendPoint)
                        ParameterAttributes((Counter * ParameterTypes) + 8) = ParameterObject.Desc
                        ParameterNameList.Add(PropertyNamePrefix & "Desc")
                        ParameterValueList.Add(ParameterObject.Desc)
                        ParameterAttributes((Counter * ParameterTypes) + 9) = ParameterObject.Units
                        ParameterNameList.Add(PropertyNamePrefix & "Units")
                        ParameterValueList.Add(ParameterObject.Units)
                        ParameterAttributes((Counter * ParameterTypes) + 10) = ParameterObject.OPCUpdateRate
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUpdateRate")
                        ParameterValueList.Add(ParameterObject.OPCUpdateRate)
                        ParameterAttributes((Counter * ParameterTypes) + 11) = ParameterObject.OPCAccessPath
                        ParameterNameList.Add(PropertyNamePrefix & "OPCAccessPath")
                        ParameterValueList.Add(ParameterObject.OPCAccessPath)
                        ParameterAttributes((Counter * ParameterTypes) + 12) = ParameterObject.AlarmEnable
                        ' From here many fields reach the list only for alarm limits (ParamName <>
                        ' "Value") or only for the value parameter (ParamName = "Value"). The flat
                        ' slot is always written, so the flat layout is the same for every
                        ' parameter while the list carries only the fields that apply.
                        If ParamName <> "Value" Then
                            ' AlarmEnable, AlarmPriority, AlarmGroup and AlarmDelayTime reach the
                            ' list only for limits. For the value parameter these fields exist
                            ' only in slots 12 to 15.
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmEnable")
                            ParameterValueList.Add(ParameterObject.AlarmEnable)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 13) = ParameterObject.AlarmPriority
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmPriority")
                            ParameterValueList.Add(ParameterObject.AlarmPriority)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 14) = ParameterObject.AlarmGroup
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmGroup")
                            ' In the version 9 conversion, a limit's group name listed here
                            ' becomes the selected entry of an enum property that offers the
                            ' current alarm groups.
                            ParameterValueList.Add(ParameterObject.AlarmGroup)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 15) = ParameterObject.AlarmDelayTime
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmDelayTime")
                            ParameterValueList.Add(ParameterObject.AlarmDelayTime)
                        End If
                        ' The list carries AlarmDeadband for the four level limits and ROC, but
                        ' not for the value parameter or the digital limit. The flat slot is
                        ' written for all of them.
                        ParameterAttributes((Counter * ParameterTypes) + 16) = ParameterObject.AlarmDeadband
                        If ParamName = "HighHighAlarmLimit" Or
                                ParamName = "HighAlarmLimit" Or
                                ParamName = "LowAlarmLimit" Or
                                ParamName = "LowLowAlarmLimit" Or
                                ParamName = "ROCAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmDeadband")
                            ' AlarmDeadband goes to the list in the type the parameter stores it
                            ' in, which can differ from the Integer 0 used by default blocks.
                            ParameterValueList.Add(ParameterObject.AlarmDeadband)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 17) = ParameterObject.ResetValue
                        ' ResetValue, the target settings below and EnableAlarmAck are value-only
                        ' list entries. Limits carry them only in the flat slots.
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "ResetValue")
                            ParameterValueList.Add(ParameterObject.ResetValue)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 18) = ParameterObject.Calculation
                        ' Calculation is listed for every parameter, value and limits alike, with
                        ' the stored expression text.
                        ParameterNameList.Add(PropertyNamePrefix & "Calculation")
                        ParameterValueList.Add(ParameterObject.Calculation)
                        ParameterAttributes((Counter * ParameterTypes) + 19) = ParameterObject.TargetEnable
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetEnable")
                            ParameterValueList.Add(ParameterObject.TargetEnable)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 20) = ParameterObject.TargetOPCItem
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetOPCItem")
                            ParameterValueList.Add(ParameterObject.TargetOPCItem)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 21) = ParameterObject.TargetOPCAccessPath
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetOPCAccessPath")
                            ParameterValueList.Add(ParameterObject.TargetOPCAccessPath)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 22) = ParameterObject.TargetOPCUpdateRate
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetOPCUpdateRate")
                            ParameterValueList.Add(ParameterObject.TargetOPCUpdateRate)
                        End If
                        ' The stored timestamp is sent as it is, without the UTC conversion
                        ' applied to default blocks. The format is the culture's short date, a
                        ' space, then 24-hour time with milliseconds.
                        ParameterAttributes((Counter * ParameterTypes) + 23) = ParameterObject.TimeStamp.ToShortDateString & " " & ParameterObject.TimeStamp.ToString("HH:mm:ss.fff")
                        ParameterAttributes((Counter * ParameterTypes) + 24) = ParameterObject.EnableAlarmAck
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "EnableAlarmAck")
                            ParameterValueList.Add(ParameterObject.EnableAlarmAck)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 25) = ParameterObject.AlarmAckGroups
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmAckGroups")
                            ' Groups are separated by ";". An empty string gives an empty array,
                            ' because splitting "" would yield one empty group name instead of
                            ' none.
                            Dim AlarmGroupsArray(-1) As String
                            ' Split keeps empty pieces, so "Ops;Maint" gives {"Ops", "Maint"} and
                            ' "Ops;" gives {"Ops", ""}. VB's <> treats Nothing like "", so a
                            ' Nothing AlarmAckGroups also yields the empty array.
                            If ParameterObject.AlarmAckGroups <> "" Then AlarmGroupsArray = ParameterObject.AlarmAckGroups.Split(";")
                            ' The list receives a String array, while slot 25 keeps the
                            ' semicolon-separated text.
                            ParameterValueList.Add(AlarmGroupsArray)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 26) = ParameterObject.TargetDeadband
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetDeadband")
                            ParameterValueList.Add(ParameterObject.TargetDeadband)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 27) = ParameterObject.LogAsEvent
                        ' LogAsEvent is a limit-only list entry. For the value parameter it exists
                        ' in slot 27 only.
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "LogAsEvent")
                            ParameterValueList.Add(ParameterObject.LogAsEvent)
                        End If

                        ' Time-on-and-count fields are listed for every parameter, value and
                        ' limits alike.
                        ParameterAttributes((Counter * ParameterTypes) + 28) = ParameterObject.TimeOnAndCountEnable
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountEnable")
                        ParameterValueList.Add(ParameterObject.TimeOnAndCountEnable)

                        ParameterAttributes((Counter * ParameterTypes) + 29) = ParameterObject.TimeOnAndCountCurrentDayResetHour
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountCurrentDayResetHour")
                        ParameterValueList.Add(ParameterObject.TimeOnAndCountCurrentDayResetHour)

                        ParameterAttributes((Counter * ParameterTypes) + 30) = ParameterObject.TimeOnAndCountCurrentDayResetMinute
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountCurrentDayResetMinute")
                        ParameterValueList.Add(ParameterObject.TimeOnAndCountCurrentDayResetMinute)

                        ParameterAttributes((Counter * ParameterTypes) + 31) = ParameterObject.TimeOnAndCountPeriod1Minutes
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountPeriod1Minutes")
                        ParameterValueList.Add(ParameterObject.TimeOnAndCountPeriod1Minutes)

                        ParameterAttributes((Counter * ParameterTypes) + 32) = ParameterObject.TimeOnAndCountPeriod2Minutes
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnAndCountPeriod2Minutes")
                        ParameterValueList.Add(ParameterObject.TimeOnAndCountPeriod2Minutes)

                        ' Slot 33 is True whenever SetAlarmText is not its zero member. Slot 42
                        ' carries the mode's name.
                        ParameterAttributes((Counter * ParameterTypes) + 33) = (ParameterObject.SetAlarmText <> 0)
                        ' SetAlarmTextTag is listed only for limits. The flag in slot 33 and the
                        ' mode text in slot 42 are written to the flat array for every parameter.
                        ParameterAttributes((Counter * ParameterTypes) + 34) = ParameterObject.SetAlarmTextTag
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SetAlarmTextTag")
                            ParameterValueList.Add(ParameterObject.SetAlarmTextTag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 35) = ParameterObject.ResetTimeOnAndCount
                        ' ResetTimeOnAndCount and its tag are listed for every parameter.
                        ParameterNameList.Add(PropertyNamePrefix & "ResetTimeOnAndCount")
                        ParameterValueList.Add(ParameterObject.ResetTimeOnAndCount)

                        ParameterAttributes((Counter * ParameterTypes) + 36) = ParameterObject.ResetTimeOnAndCountTag
                        ParameterNameList.Add(PropertyNamePrefix & "ResetTimeOnAndCountTag")
                        ParameterValueList.Add(ParameterObject.ResetTimeOnAndCountTag)

                        ParameterAttributes((Counter * ParameterTypes) + 37) = ParameterObject.OPCEnumerated
                        ' OPCEnumerated is a value-only list entry, while slot 37 holds it for
                        ' every parameter.
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "OPCEnumerated")
                            ParameterValueList.Add(ParameterObject.OPCEnumerated)
                        End If

                        ' The flat slot holds the raw array. The list gets it joined into one
                        ' string by GetStringFromArrayOfStrings.
                        ParameterAttributes((Counter * ParameterTypes) + 38) = ParameterObject.OPCEnumeratedValues
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "OPCEnumeratedValues")
                            ' The list receives one string built by GetStringFromArrayOfStrings,
                            ' while slot 38 keeps the raw array object.
                            ParameterValueList.Add(ModuleCommon_Utils.GetStringFromArrayOfStrings(ParameterObject.OPCEnumeratedValues))
                        End If

                        ' Reused here for the numeric bad-quality mode. Slot 39 is that number,
                        ' and the list gets the matching member.
                        ParameterSourceInteger = CInt(ParameterObject.SourceValuesOnBadQuality)
                        ' Slot 39 is the bad-quality mode as a number through CInt, so its meaning
                        ' rests on the numeric values of ValuesOnBadQualityTypes. The list carries
                        ' a ClassOASProperties member instead.
                        ParameterAttributes((Counter * ParameterTypes) + 39) = ParameterSourceInteger
                        ParameterNameList.Add(PropertyNamePrefix & "SourceValuesOnBadQuality")
                        ' No Case Else. A mode outside these four adds SourceValuesOnBadQuality
                        ' with no value and shifts the rest of the list.
                        Select Case ParameterObject.SourceValuesOnBadQuality
                            ' Each internal mode maps to one SourceWhenBadTypes member.
                            ' HoldToLastGoodValue, for example, becomes
                            ' Hold_x_Sources_x_To_x_Last_x_Good_x_Value.
                            Case ClassParameter.ValuesOnBadQualityTypes.HoldToLastGoodValue
                                ParameterValueList.Add(ClassOASProperties.SourceWhenBadTypes.Hold_x_Sources_x_To_x_Last_x_Good_x_Value)
                            Case ClassParameter.ValuesOnBadQualityTypes.NormalBadQuality
                                ParameterValueList.Add(ClassOASProperties.SourceWhenBadTypes.Normal_x_Bad_x_Quality)
                            Case ClassParameter.ValuesOnBadQualityTypes.SetToDefaults
                                ParameterValueList.Add(ClassOASProperties.SourceWhenBadTypes.Set_x_Sources_x_To_x_Default_x_Value)
                            Case ClassParameter.ValuesOnBadQualityTypes.SetToTagValue
                                ParameterValueList.Add(ClassOASProperties.SourceWhenBadTypes.Set_x_Sources_x_To_x_Tag_x_Value)
                        End Select

                        ' Slot 40 uses its own type numbering: Double 0, Single 1, SByte 2, Byte
                        ' 3, Short 4, UShort 5, Integer 6, UInteger 7, Long 8, ULong 9, Boolean
                        ' 10, String 11, Object 12. Alarm limits are not looked up. The digital
                        ' limit gets 10 (Boolean), and every other limit gets 0 (Double).
                        ParameterSourceInteger = 0
                        ' Only the value parameter looks up its DefaultValueType. Limits take
                        ' fixed codes in the Else, so DefaultValueType is never listed for them.
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DefaultValueType")
                            ' Only scalar types have a Case. An array or JSON default type adds
                            ' the DefaultValueType name with no value, which misaligns the rest of
                            ' the list.
                            Select Case CType(ParameterObject.DefaultValueType, ClassOASProperties.DataTypeTypes)
                                ' A default type of IntegerNumber gives 6 in slot 40 and
                                ' DefaultDataTypes.Integer in the list, while the same type's icon
                                ' code in slot 1 is 1.
                                Case ClassOASProperties.DataTypeTypes.DoubleFloat
                                    ParameterSourceInteger = 0
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Double_x_Float)
                                Case ClassOASProperties.DataTypeTypes.SingleFloat
                                    ParameterSourceInteger = 1
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Single_x_Float)
                                Case ClassOASProperties.DataTypeTypes.SByteInteger
                                    ParameterSourceInteger = 2
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.SByte)
                                Case ClassOASProperties.DataTypeTypes.ByteInteger
                                    ParameterSourceInteger = 3
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Byte)
                                Case ClassOASProperties.DataTypeTypes.ShortInteger
                                    ParameterSourceInteger = 4
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Short_x_Integer)
                                Case ClassOASProperties.DataTypeTypes.UShortInteger
                                    ParameterSourceInteger = 5
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Unsigned_x_Short_x_Integer)
                                Case ClassOASProperties.DataTypeTypes.IntegerNumber
                                    ParameterSourceInteger = 6
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Integer)
                                Case ClassOASProperties.DataTypeTypes.UIntegerNumber
                                    ParameterSourceInteger = 7
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Unsigned_x_Integer)
                                Case ClassOASProperties.DataTypeTypes.LongInteger
                                    ParameterSourceInteger = 8
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Long_x_Integer)
                                Case ClassOASProperties.DataTypeTypes.ULongInteger
                                    ParameterSourceInteger = 9
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Unsigned_x_Long_x_Integer)
                                ' LogicalDiscrete is 10 here, the same code the Else assigns to
                                ' the digital limit. A Boolean default type therefore reads the
                                ' same in slot 40 for the value parameter and for the digital
                                ' limit.
                                Case ClassOASProperties.DataTypeTypes.LogicalDiscrete
                                    ParameterSourceInteger = 10
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Boolean)
                                Case ClassOASProperties.DataTypeTypes.TextString
                                    ParameterSourceInteger = 11
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.String)
                                Case ClassOASProperties.DataTypeTypes.ObjectType
                                    ParameterSourceInteger = 12
                                    ParameterValueList.Add(ClassOASProperties.DefaultDataTypes.Object)
                            End Select
                        Else
                            ' Limits never read DefaultValueType. The digital limit is treated as
                            ' Boolean, and the analog and ROC limits as Double.
                            If ParamName = "DigitalAlarmLimit" Then
                                ParameterSourceInteger = 10
                            Else
                                ParameterSourceInteger = 0
                            End If
                        End If
                        ' Slot 40 is written after both paths. It holds whichever assignment ran
                        ' last: a Case above, the Else, or the reset to 0 just before the If.
                        ParameterAttributes((Counter * ParameterTypes) + 40) = ParameterSourceInteger

                        ' Slot 41 holds the raw default object. The list converts it to a type
                        ' that suits the parameter: text for the value, Double for analog and ROC
                        ' limits, Boolean for the digital limit.
                        ParameterAttributes((Counter * ParameterTypes) + 41) = ParameterObject.DefaultValue
                        ' Exactly one Case of the Select below adds the value, because ParamName
                        ' here is always "Value" or one of the six limit names.
                        ParameterNameList.Add(PropertyNamePrefix & "DefaultValue")
                        Select Case ParamName
                            Case "Value"
                                ' The value parameter's default is sent as text. It starts as "0",
                                ' so a failed ToString still leaves number-like text.
                                Dim DefaultValueString As String = "0"
                                Try
                                    ' A Nothing default makes ToString raise, so the text stays
                                    ' "0".
                                    DefaultValueString = ParameterObject.DefaultValue.ToString
                                Catch ex As Exception

                                End Try
                                ' The text is the default's own ToString, so a Double default of
                                ' 2.5 follows the current culture.
                                ParameterValueList.Add(DefaultValueString)
                            ' The four level limits and the ROC limit share one conversion to
                            ' Double, so the ROC limit is treated like the level limits here.
                            Case "HighHighAlarmLimit", "HighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "ROCAlarmLimit"
                                'don't have default value for any analog Alarm but need to set something for sorting... we'll set to 0
                                Dim DefaultValueD As Double = 0
                                Try
                                    ' A default that cannot be converted to Double is sent as 0.
                                    DefaultValueD = Convert.ToDouble(ParameterObject.DefaultValue)
                                Catch ex As Exception

                                End Try
                                ParameterValueList.Add(DefaultValueD)
                            Case "DigitalAlarmLimit"
                                'don't have default value for Digital Alarm but need to set something for sorting... we'll set to False
                                Dim DefaultValueB As Boolean = False
                                Try
                                    ' A default that cannot be converted to Boolean is sent as
                                    ' False.
                                    DefaultValueB = Convert.ToBoolean(ParameterObject.DefaultValue)
                                Catch ex As Exception

                                End Try
                                ' Convert.ToBoolean of Nothing returns False. Text converts only
                                ' from "True" or "False", in any letter case, so "1" ends in the
                                ' Catch and False is sent.
                                ParameterValueList.Add(DefaultValueB)
                            Case Else
                        End Select

                        ' Slot 42 holds the mode's member name, for example "None" or "Append",
                        ' for every parameter. The mapped member goes to the list only for limits.
                        ParameterAttributes((Counter * ParameterTypes) + 42) = ParameterObject.SetAlarmText.ToString
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SetAlarmTextType")
                            Select Case ParameterObject.SetAlarmText
                                ' Append, Overwrite and Preset take the _x_Alarm_x_Text ending,
                                ' None becomes Static_x_Alarm_x_Text, and Calculation keeps its
                                ' name.
                                Case ClassParameter.SetAlarmTextTypes.Append
                                    ParameterValueList.Add(ClassOASProperties.DynamicAlarmTextTypes.Append_x_Alarm_x_Text)
                                Case ClassParameter.SetAlarmTextTypes.Calculation
                                    ParameterValueList.Add(ClassOASProperties.DynamicAlarmTextTypes.Calculation)
                                Case ClassParameter.SetAlarmTextTypes.None
                                    ParameterValueList.Add(ClassOASProperties.DynamicAlarmTextTypes.Static_x_Alarm_x_Text)
                                Case ClassParameter.SetAlarmTextTypes.Overwrite
                                    ParameterValueList.Add(ClassOASProperties.DynamicAlarmTextTypes.Overwrite_x_Alarm_x_Text)
                                Case ClassParameter.SetAlarmTextTypes.Preset
                                    ParameterValueList.Add(ClassOASProperties.DynamicAlarmTextTypes.Preset_x_Alarm_x_Text)
                            End Select
                        End If

                        ' KeepOPCItemOnScan reaches the list only for the value parameter. Slot 43
                        ' holds it for every parameter.
                        ParameterAttributes((Counter * ParameterTypes) + 43) = ParameterObject.KeepOPCItemOnScan
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "KeepOPCItemOnScan")
                            ParameterValueList.Add(ParameterObject.KeepOPCItemOnScan)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 44) = ParameterObject.EnableDeviceRead
                        ParameterNameList.Add(PropertyNamePrefix & "EnableDeviceRead")
                        ' The device read settings and the UDP client item are listed for every
                        ' parameter.
                        ParameterValueList.Add(ParameterObject.EnableDeviceRead)
                        ParameterAttributes((Counter * ParameterTypes) + 45) = ParameterObject.DeviceReadTag
                        ParameterNameList.Add(PropertyNamePrefix & "DeviceReadTag")
                        ParameterValueList.Add(ParameterObject.DeviceReadTag)
                        ParameterAttributes((Counter * ParameterTypes) + 46) = ParameterObject.UDPClientItem
                        ParameterNameList.Add(PropertyNamePrefix & "UDPClientItem")
                        ParameterValueList.Add(ParameterObject.UDPClientItem)
                        ParameterAttributes((Counter * ParameterTypes) + 47) = ParameterObject.TimeStampOffsetHours
                        ' TimeStampOffsetHours is listed only for limits.
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TimeStampOffsetHours")
                            ParameterValueList.Add(ParameterObject.TimeStampOffsetHours)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 48) = ParameterObject.TargetWriteContinuously
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetWriteContinuously")
                            ' The continuous write flag and its frequency are value-only list
                            ' entries.
                            ParameterValueList.Add(ParameterObject.TargetWriteContinuously)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 49) = ParameterObject.TargetWriteContinuouslyFrequency
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetWriteContinuouslyFrequency")
                            ParameterValueList.Add(ParameterObject.TargetWriteContinuouslyFrequency)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 50) = ParameterObject.TagForSourceOnBadQuality
                        ParameterNameList.Add(PropertyNamePrefix & "TagForSourceOnBadQuality")
                        ' The bad-quality tag and the OPC quality override are listed for every
                        ' parameter.
                        ParameterValueList.Add(ParameterObject.TagForSourceOnBadQuality)

                        ParameterAttributes((Counter * ParameterTypes) + 51) = ParameterObject.OverrideOPCQualityOnBadQuality
                        ParameterNameList.Add(PropertyNamePrefix & "OverrideOPCQualityOnBadQuality")
                        ParameterValueList.Add(ParameterObject.OverrideOPCQualityOnBadQuality)

                        ' Gain and Offset are listed for every parameter except the digital limit.
                        ' The flat slots are always written.
                        ParameterAttributes((Counter * ParameterTypes) + 52) = ParameterObject.Gain
                        If ParamName <> "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Gain")
                            ParameterValueList.Add(ParameterObject.Gain)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 53) = ParameterObject.Offset
                        If ParamName <> "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Offset")
                            ParameterValueList.Add(ParameterObject.Offset)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 54) = ParameterObject.DailyTimeRangeDisable
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisable")
                        ' The daily and date range disable settings are listed for every
                        ' parameter, with the stored values.
                        ParameterValueList.Add(ParameterObject.DailyTimeRangeDisable)
                        ParameterAttributes((Counter * ParameterTypes) + 55) = ParameterObject.DailyTimeRangeDisableStartHour
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableStartHour")
                        ParameterValueList.Add(ParameterObject.DailyTimeRangeDisableStartHour)
                        ParameterAttributes((Counter * ParameterTypes) + 56) = ParameterObject.DailyTimeRangeDisableStartMinute
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableStartMinute")
                        ParameterValueList.Add(ParameterObject.DailyTimeRangeDisableStartMinute)
                        ParameterAttributes((Counter * ParameterTypes) + 57) = ParameterObject.DailyTimeRangeDisableEndHour
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableEndHour")
                        ParameterValueList.Add(ParameterObject.DailyTimeRangeDisableEndHour)
                        ParameterAttributes((Counter * ParameterTypes) + 58) = ParameterObject.DailyTimeRangeDisableEndMinute
                        ParameterNameList.Add(PropertyNamePrefix & "DailyTimeRangeDisableEndMinute")
                        ParameterValueList.Add(ParameterObject.DailyTimeRangeDisableEndMinute)
                        ParameterAttributes((Counter * ParameterTypes) + 59) = ParameterObject.DateRangeDisable
                        ParameterNameList.Add(PropertyNamePrefix & "DateRangeDisable")
                        ParameterValueList.Add(ParameterObject.DateRangeDisable)
                        ParameterAttributes((Counter * ParameterTypes) + 60) = ParameterObject.DateRangeDisableStart
                        ParameterNameList.Add(PropertyNamePrefix & "DateRangeDisableStart")
                        ' Date values go to the list as Date, unformatted, unlike the timestamp in
                        ' slot 23, which is text.
                        ParameterValueList.Add(ParameterObject.DateRangeDisableStart)
                        ParameterAttributes((Counter * ParameterTypes) + 61) = ParameterObject.DateRangeDisableEnd
                        ParameterNameList.Add(PropertyNamePrefix & "DateRangeDisableEnd")
                        ParameterValueList.Add(ParameterObject.DateRangeDisableEnd)

                        ParameterAttributes((Counter * ParameterTypes) + 62) = ParameterObject.HighRange
                        ParameterNameList.Add(PropertyNamePrefix & "HighRange")
                        ' HighRange and LowRange are listed for every parameter, in their stored
                        ' types.
                        ParameterValueList.Add(ParameterObject.HighRange)

                        ParameterAttributes((Counter * ParameterTypes) + 63) = ParameterObject.LowRange
                        ParameterNameList.Add(PropertyNamePrefix & "LowRange")
                        ParameterValueList.Add(ParameterObject.LowRange)

                        ParameterAttributes((Counter * ParameterTypes) + 64) = ParameterObject.ReadOnlyValue
                        ParameterNameList.Add(PropertyNamePrefix & "ReadOnlyValue")
                        ' ReadOnlyValue and the OPC comm settings are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.ReadOnlyValue)

                        ParameterAttributes((Counter * ParameterTypes) + 65) = ParameterObject.OPCEnableComm
                        ParameterNameList.Add(PropertyNamePrefix & "OPCEnableComm")
                        ParameterValueList.Add(ParameterObject.OPCEnableComm)
                        ParameterAttributes((Counter * ParameterTypes) + 66) = ParameterObject.OPCEnableCommTag
                        ParameterNameList.Add(PropertyNamePrefix & "OPCEnableCommTag")
                        ParameterValueList.Add(ParameterObject.OPCEnableCommTag)
                        ParameterAttributes((Counter * ParameterTypes) + 67) = ParameterObject.AlarmEnableWithTag
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmEnableWithTag")
                            ' The tag-controlled alarm enable settings are limit-only list
                            ' entries.
                            ParameterValueList.Add(ParameterObject.AlarmEnableWithTag)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 68) = ParameterObject.AlarmEnableTag
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmEnableTag")
                            ParameterValueList.Add(ParameterObject.AlarmEnableTag)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 69) = ParameterObject.UseEnumeratedIndex
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "UseEnumeratedIndex")
                            ' The enumerated index flag is value-only. The index array is kept raw
                            ' in slot 70, while the list gets it as one string from
                            ' GetStringFromArrayOfInts.
                            ParameterValueList.Add(ParameterObject.UseEnumeratedIndex)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 70) = ParameterObject.EnumeratedIndex
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "EnumeratedIndex")
                            ParameterValueList.Add(ModuleCommon_Utils.GetStringFromArrayOfInts(ParameterObject.EnumeratedIndex))
                        End If
                        ' OutOfRange is listed only for the four level limits, the same set the
                        ' default block lists.
                        ParameterAttributes((Counter * ParameterTypes) + 71) = ParameterObject.OutOfRange
                        If ParamName = "HighHighAlarmLimit" Or
                                ParamName = "HighAlarmLimit" Or
                                ParamName = "LowAlarmLimit" Or
                                ParamName = "LowLowAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "OutOfRange")
                            ' The stored OutOfRange value is listed for the four level limits, in
                            ' the parameter's own type.
                            ParameterValueList.Add(ParameterObject.OutOfRange)
                        End If
                        ' Slot 72 holds the ROC type name for every parameter, including the value
                        ' parameter and the level limits.
                        ParameterAttributes((Counter * ParameterTypes) + 72) = ParameterObject.ROCAlarmType.ToString
                        If ParamName = "ROCAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "ROCAlarmType")
                            Select Case ParameterObject.ROCAlarmType
                                ' The three ROC types map onto Negative_x_And_x_Positive,
                                ' Negative_x_Only and Positive_x_Only.
                                Case ClassParameter.ROCAlarmTypes.NegativeAndPositive
                                    ParameterValueList.Add(ClassOASProperties.ROCAlarmTypes.Negative_x_And_x_Positive)
                                Case ClassParameter.ROCAlarmTypes.NegativeOnly
                                    ParameterValueList.Add(ClassOASProperties.ROCAlarmTypes.Negative_x_Only)
                                Case ClassParameter.ROCAlarmTypes.PositiveOnly
                                    ParameterValueList.Add(ClassOASProperties.ROCAlarmTypes.Positive_x_Only)
                            End Select
                        End If
                        ' The append texts are listed only for the digital limit.
                        ParameterAttributes((Counter * ParameterTypes) + 73) = ParameterObject.DigitalAlarmTextAppendTrue
                        If ParamName = "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DigitalAlarmTextAppendTrue")
                            ' The digital append texts are listed with the stored strings, only in
                            ' the "Dig_" run.
                            ParameterValueList.Add(ParameterObject.DigitalAlarmTextAppendTrue)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 74) = ParameterObject.DigitalAlarmTextAppendFalse
                        If ParamName = "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DigitalAlarmTextAppendFalse")
                            ParameterValueList.Add(ParameterObject.DigitalAlarmTextAppendFalse)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 75) = ParameterObject.Document
                        ParameterNameList.Add(PropertyNamePrefix & "Document")
                        ' Document is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.Document)
                        ParameterAttributes((Counter * ParameterTypes) + 76) = ParameterObject.SetAlarmTextCalculation
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SetAlarmTextCalculation")
                            ' SetAlarmTextCalculation is a limit-only list entry.
                            ParameterValueList.Add(ParameterObject.SetAlarmTextCalculation)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 77) = ParameterObject.DriverInterface
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterface")
                        ' DriverInterface and its polling rate are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.DriverInterface)
                        ParameterAttributes((Counter * ParameterTypes) + 78) = ParameterObject.DriverInterfacePollingRate
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfacePollingRate")
                        ParameterValueList.Add(ParameterObject.DriverInterfacePollingRate)

                        ' The list sends the polling rate again under this name. No separate
                        ' publishing-interval field is read, and there is no flat slot for it.
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfacePublishingInterval")
                        ParameterValueList.Add(ParameterObject.DriverInterfacePollingRate)

                        ' The flat slot gets the member name as text, and the list gets a
                        ' ClassOASProperties member. The two enums are separate types, so each
                        ' field is mapped by hand. This Select and the similar ones below have no
                        ' Case Else, so each must cover every member of the source enum or the
                        ' list shifts.
                        ParameterAttributes((Counter * ParameterTypes) + 79) = ParameterObject.ModbusMemoryType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusMemoryType")
                        ' Each of the four memory types maps to its _x_ spelling. The flat slot
                        ' keeps ClassParameterModbusTag's own name, such as "CoilStatus" against
                        ' Coil_x_Status in the list.
                        Select Case ParameterObject.ModbusMemoryType
                            Case ClassParameterModbusTag.ModbusMemoryTypes.CoilStatus
                                ParameterValueList.Add(ClassOASProperties.ModbusMemoryTypes.Coil_x_Status)
                            Case ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister
                                ParameterValueList.Add(ClassOASProperties.ModbusMemoryTypes.Holding_x_Register)
                            Case ClassParameterModbusTag.ModbusMemoryTypes.InputRegister
                                ParameterValueList.Add(ClassOASProperties.ModbusMemoryTypes.Input_x_Register)
                            Case ClassParameterModbusTag.ModbusMemoryTypes.InputStatus
                                ParameterValueList.Add(ClassOASProperties.ModbusMemoryTypes.Input_x_Status)
                        End Select
                        ParameterAttributes((Counter * ParameterTypes) + 80) = ParameterObject.ModbusDeviceAddress
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusDeviceAddress")
                        ' The device address, register address, bit position and word settings go
                        ' to both forms with the stored values.
                        ParameterValueList.Add(ParameterObject.ModbusDeviceAddress)
                        ParameterAttributes((Counter * ParameterTypes) + 81) = ParameterObject.ModbusDataType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusDataType")
                        ' Modbus data types map to shorter names. The BitAsBoolean members become
                        ' Int16, Int32 or Int64 with _x_As_x_Boolean, the signed and unsigned
                        ' integers become Int and UInt names, and StringType becomes String.
                        Select Case ParameterObject.ModbusDataType
                            Case ClassParameterModbusTag.ModbusDataTypes.Float32Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Float32)
                            Case ClassParameterModbusTag.ModbusDataTypes.Float64Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Float64)
                            Case ClassParameterModbusTag.ModbusDataTypes.Integer16BitAsBoolean
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int16_x_As_x_Boolean)
                            Case ClassParameterModbusTag.ModbusDataTypes.Integer32BitAsBoolean
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int32_x_As_x_Boolean)
                            Case ClassParameterModbusTag.ModbusDataTypes.Integer64BitAsBoolean
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int64_x_As_x_Boolean)
                            Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int16)
                            Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger32Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int32)
                            Case ClassParameterModbusTag.ModbusDataTypes.SignedInteger64Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.Int64)
                            Case ClassParameterModbusTag.ModbusDataTypes.StringType
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.String)
                            Case ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger16Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.UInt16)
                            Case ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger32Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.UInt32)
                            Case ClassParameterModbusTag.ModbusDataTypes.UnsignedInteger64Bit
                                ParameterValueList.Add(ClassOASProperties.ModbusDataTypes.UInt64)
                        End Select
                        ParameterAttributes((Counter * ParameterTypes) + 82) = ParameterObject.ModbusAddress
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusAddress")
                        ParameterValueList.Add(ParameterObject.ModbusAddress)
                        ParameterAttributes((Counter * ParameterTypes) + 83) = ParameterObject.ModbusBitPosition
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusBitPosition")
                        ParameterValueList.Add(ParameterObject.ModbusBitPosition)
                        ParameterAttributes((Counter * ParameterTypes) + 84) = ParameterObject.ModbusNumberOfWordsForString
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusNumberOfWordsForString")
                        ParameterValueList.Add(ParameterObject.ModbusNumberOfWordsForString)
                        ParameterAttributes((Counter * ParameterTypes) + 85) = ParameterObject.ModbusMaxWordsPerPacket
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusMaxWordsPerPacket")
                        ParameterValueList.Add(ParameterObject.ModbusMaxWordsPerPacket)
                        ParameterAttributes((Counter * ParameterTypes) + 86) = ParameterObject.ModbusWordSwap
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusWordSwap")
                        ParameterValueList.Add(ParameterObject.ModbusWordSwap)
                        ParameterAttributes((Counter * ParameterTypes) + 87) = ParameterObject.ModbusByteSwap
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusByteSwap")
                        ParameterValueList.Add(ParameterObject.ModbusByteSwap)
                        ParameterAttributes((Counter * ParameterTypes) + 88) = ParameterObject.ModbusZeroBasedAddressing
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusZeroBasedAddressing")
                        ' The swap flags and zero-based addressing are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.ModbusZeroBasedAddressing)

                        ParameterAttributes((Counter * ParameterTypes) + 89) = ParameterObject.DriverInterfaceKeepItemOnScan
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceKeepItemOnScan")
                            ' DriverInterfaceKeepItemOnScan is value-only. The other driver
                            ' interface flags and tags below are listed for every parameter.
                            ParameterValueList.Add(ParameterObject.DriverInterfaceKeepItemOnScan)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 90) = ParameterObject.DriverInterfaceEnableDeviceRead
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceEnableDeviceRead")
                        ParameterValueList.Add(ParameterObject.DriverInterfaceEnableDeviceRead)
                        ParameterAttributes((Counter * ParameterTypes) + 91) = ParameterObject.DriverInterfaceDeviceReadTag
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceDeviceReadTag")
                        ParameterValueList.Add(ParameterObject.DriverInterfaceDeviceReadTag)
                        ParameterAttributes((Counter * ParameterTypes) + 92) = ParameterObject.DriverInterfaceEnableComm
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceEnableComm")
                        ParameterValueList.Add(ParameterObject.DriverInterfaceEnableComm)
                        ParameterAttributes((Counter * ParameterTypes) + 93) = ParameterObject.DriverInterfaceEnableCommTag
                        ParameterNameList.Add(PropertyNamePrefix & "DriverInterfaceEnableCommTag")
                        ParameterValueList.Add(ParameterObject.DriverInterfaceEnableCommTag)

                        ParameterAttributes((Counter * ParameterTypes) + 94) = ParameterObject.ABLogixDataType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "ABLogixDataType")
                        ' ABLogixDataType goes to the list as the parameter's own enum value,
                        ' without mapping, while the flat slot takes its name.
                        ParameterValueList.Add(ParameterObject.ABLogixDataType)

                        ' The flat slot and the list entry "ABAddress" both come from
                        ' ABLogixAddress.
                        ParameterAttributes((Counter * ParameterTypes) + 95) = ParameterObject.ABLogixAddress
                        ParameterNameList.Add(PropertyNamePrefix & "ABAddress")
                        ParameterValueList.Add(ParameterObject.ABLogixAddress)

                        ParameterAttributes((Counter * ParameterTypes) + 96) = ParameterObject.SiemensAddress
                        ParameterNameList.Add(PropertyNamePrefix & "SiemensAddress")
                        ' SiemensAddress is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.SiemensAddress)

                        ' Slot 97 holds the target destination's member name for every parameter.
                        ParameterAttributes((Counter * ParameterTypes) + 97) = ParameterObject.TargetDestinationType.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetDestinationType")
                            ' AzureIoT and AzureIoTEdge targets both appear as Azure_x_IoT in the
                            ' list. The flat slot keeps the distinct member name.
                            Select Case ParameterObject.TargetDestinationType
                                ' Of the other destinations, OPCItem maps to OPC, while Tag and
                                ' MQTT keep their names.
                                Case ClassParameterTarget.TargetDestinationTypes.AzureIoT
                                    ParameterValueList.Add(ClassOASProperties.TargetTypes.Azure_x_IoT)
                                Case ClassParameterTarget.TargetDestinationTypes.AzureIoTEdge
                                    ParameterValueList.Add(ClassOASProperties.TargetTypes.Azure_x_IoT)
                                Case ClassParameterTarget.TargetDestinationTypes.OPCItem
                                    ParameterValueList.Add(ClassOASProperties.TargetTypes.OPC)
                                Case ClassParameterTarget.TargetDestinationTypes.Tag
                                    ParameterValueList.Add(ClassOASProperties.TargetTypes.Tag)
                                Case ClassParameterTarget.TargetDestinationTypes.MQTT
                                    ParameterValueList.Add(ClassOASProperties.TargetTypes.MQTT)
                            End Select
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 98) = ParameterObject.TargetTag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetTag")
                            ' TargetTag is a value-only list entry.
                            ParameterValueList.Add(ParameterObject.TargetTag)
                        End If
                        ' Drops the 16-character "SiemensDataType_" prefix from the enum member
                        ' name, so "SiemensDataType_Int16" becomes "Int16", the same text the
                        ' default block writes. A member name shorter than 16 characters would
                        ' make Remove raise, and the outer Catch would fail the whole request.
                        ParameterAttributes((Counter * ParameterTypes) + 99) = ParameterObject.SiemensDataType.ToString.Remove(0, 16)
                        ParameterNameList.Add(PropertyNamePrefix & "SiemensDataType")
                        ' Most Siemens members map to the name that follows the SiemensDataType_
                        ' prefix, so SiemensDataType_BCD16 becomes BCD16. SiemensDataType_DATE
                        ' maps to the member Date, which differs in letter case.
                        Select Case ParameterObject.SiemensDataType
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD16
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.BCD16)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD32
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.BCD32)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_BCD8
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.BCD8)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Byte
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Byte)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_COUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.COUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DATE
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Date)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DT
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.DT)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_DTL
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.DTL)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_ERROR_STRUCT
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.ERROR_STRUCT)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_COUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_COUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_DCOUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_DCOUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_SCOUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_SCOUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_TIMER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_TIMER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_UCOUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_UCOUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_UDCOUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_UDCOUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_IEC_USCOUNTER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.IEC_USCOUNTER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int16
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Int16)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Int32
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Int32)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_SByte
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.SByte)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Single
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Single)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_String
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.String)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_WString
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.WString)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_Structure
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.Structure)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIME
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.TIME)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIMER
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.TIMER)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_TIME_OF_DAY
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.TIME_OF_DAY)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_UInt16
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.UInt16)
                            Case ClassParameterSiemensTag.SiemensDataTypes.SiemensDataType_UInt32
                                ParameterValueList.Add(ClassOASProperties.SiemensDataTypes.UInt32)
                        End Select

                        ParameterAttributes((Counter * ParameterTypes) + 100) = ParameterObject.MQTTTopic
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTTopic")
                        ' MQTTTopic is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.MQTTTopic)
                        ParameterAttributes((Counter * ParameterTypes) + 101) = ParameterObject.MQTTQoS.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTQoS")
                        ' The source QoS uses ClassParameterMQTTTag's enum, while the target QoS
                        ' further down uses ClassParameterTarget's. Both map onto
                        ' ClassOASProperties.QosTypes members with the same names.
                        Select Case ParameterObject.MQTTQoS
                            Case ClassParameterMQTTTag.QoSTypes.AtLeastOnce
                                ParameterValueList.Add(ClassOASProperties.QosTypes.AtLeastOnce)
                            Case ClassParameterMQTTTag.QoSTypes.AtMostOnce
                                ParameterValueList.Add(ClassOASProperties.QosTypes.AtMostOnce)
                            Case ClassParameterMQTTTag.QoSTypes.ExactlyOnce
                                ParameterValueList.Add(ClassOASProperties.QosTypes.ExactlyOnce)
                        End Select

                        ParameterAttributes((Counter * ParameterTypes) + 102) = ParameterObject.MQTTTopicTimeout
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTTopicTimeout")
                        ' The MQTT timeout and include flags are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.MQTTTopicTimeout)

                        ParameterAttributes((Counter * ParameterTypes) + 103) = ParameterObject.MQTTIncludeTimeStamp
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTIncludeTimeStamp")
                        ParameterValueList.Add(ParameterObject.MQTTIncludeTimeStamp)

                        ParameterAttributes((Counter * ParameterTypes) + 104) = ParameterObject.MQTTIncludeQuality
                        ParameterNameList.Add(PropertyNamePrefix & "MQTTIncludeQuality")
                        ParameterValueList.Add(ParameterObject.MQTTIncludeQuality)

                        ParameterAttributes((Counter * ParameterTypes) + 105) = ParameterObject.SiemensStringLength
                        ParameterNameList.Add(PropertyNamePrefix & "SiemensStringLength")
                        ' SiemensStringLength is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.SiemensStringLength)

                        ParameterAttributes((Counter * ParameterTypes) + 106) = ParameterObject.TargetAzureIoTDriverInterface
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetAzureIoTDriverInterface")
                            ' TargetAzureIoTDriverInterface is a value-only list entry.
                            ParameterValueList.Add(ParameterObject.TargetAzureIoTDriverInterface)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 107) = ParameterObject.AWSIoTGatewayTopic
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayTopic")
                        ' The AWS IoT gateway settings are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.AWSIoTGatewayTopic)

                        ParameterAttributes((Counter * ParameterTypes) + 108) = ParameterObject.AWSIoTGatewayTopicTimeout
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayTopicTimeout")
                        ParameterValueList.Add(ParameterObject.AWSIoTGatewayTopicTimeout)

                        ParameterAttributes((Counter * ParameterTypes) + 109) = ParameterObject.AWSIoTGatewayIncludeTimeStamp
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayIncludeTimeStamp")
                        ParameterValueList.Add(ParameterObject.AWSIoTGatewayIncludeTimeStamp)

                        ParameterAttributes((Counter * ParameterTypes) + 110) = ParameterObject.AWSIoTGatewayIncludeQuality
                        ParameterNameList.Add(PropertyNamePrefix & "AWSIoTGatewayIncludeQuality")
                        ParameterValueList.Add(ParameterObject.AWSIoTGatewayIncludeQuality)

                        ParameterAttributes((Counter * ParameterTypes) + 111) = ParameterObject.CANBusBlockNumber
                        ParameterNameList.Add(PropertyNamePrefix & "CANBusBlockNumber")
                        ' CANBus block number and index are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.CANBusBlockNumber)

                        ParameterAttributes((Counter * ParameterTypes) + 112) = ParameterObject.CANBusIndex
                        ParameterNameList.Add(PropertyNamePrefix & "CANBusIndex")
                        ParameterValueList.Add(ParameterObject.CANBusIndex)

                        ParameterAttributes((Counter * ParameterTypes) + 113) = ParameterObject.CANBusBlockType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "CANBusBlockType")
                        ' Binary and Analog map onto ClassOASProperties members with the same
                        ' names.
                        Select Case ParameterObject.CANBusBlockType
                            Case ClassParameterCANBusTag.CANBusBlockTypes.Binary
                                ParameterValueList.Add(ClassOASProperties.CANBusBlockTypes.Binary)
                            Case ClassParameterCANBusTag.CANBusBlockTypes.Analog
                                ParameterValueList.Add(ClassOASProperties.CANBusBlockTypes.Analog)
                        End Select

                        ' Slots 114 to 123 are constants here as well and are not read from the
                        ' parameter. They differ from the default block's constants.
                        ParameterAttributes((Counter * ParameterTypes) + 114) = False
                        ParameterAttributes((Counter * ParameterTypes) + 115) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 116) = "Integer32Bit"
                        ParameterAttributes((Counter * ParameterTypes) + 117) = 0
                        ParameterAttributes((Counter * ParameterTypes) + 118) = ""
                        ParameterAttributes((Counter * ParameterTypes) + 119) = "Integer32Bit"
                        ParameterAttributes((Counter * ParameterTypes) + 120) = 0

                        ParameterAttributes((Counter * ParameterTypes) + 121) = 0
                        ParameterAttributes((Counter * ParameterTypes) + 122) = "Variable" 'ArrayElementType
                        ParameterAttributes((Counter * ParameterTypes) + 123) = 0 'ArrayElementIndex
                        ParameterAttributes((Counter * ParameterTypes) + 124) = ParameterObject.OPCUANodeID
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUANodeID")
                        ' OPCUANodeID and OPCUANamespace are listed for every parameter, with the
                        ' stored values.
                        ParameterValueList.Add(ParameterObject.OPCUANodeID)
                        ParameterAttributes((Counter * ParameterTypes) + 125) = ParameterObject.OPCUANamespace
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUANamespace")
                        ParameterValueList.Add(ParameterObject.OPCUANamespace)
                        ' The id type name is added before the Select that writes both its flat
                        ' text and its list value, so slot 126 and the list entry are set
                        ' together.
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUAIdType")
                        ' Slot 126 is written only inside the Select. An id type outside these
                        ' four leaves the slot Nothing and adds no list value after the name.
                        Select Case ParameterObject.OPCUAIdType
                            ' Each id type writes slot 126 as text matching the ClassOASProperties
                            ' member name, so IdTypeGuid writes "Guid".
                            Case ClassParameterOPCUATag.IdTypes.IdTypeGuid
                                ParameterAttributes((Counter * ParameterTypes) + 126) = "Guid"
                                ParameterValueList.Add(ClassOASProperties.OPCUAIDTypes.Guid)
                            Case ClassParameterOPCUATag.IdTypes.IdTypeNumeric
                                ParameterAttributes((Counter * ParameterTypes) + 126) = "Numeric"
                                ParameterValueList.Add(ClassOASProperties.OPCUAIDTypes.Numeric)
                            Case ClassParameterOPCUATag.IdTypes.IdTypeOpaque
                                ParameterAttributes((Counter * ParameterTypes) + 126) = "Opaque"
                                ParameterValueList.Add(ClassOASProperties.OPCUAIDTypes.Opaque)
                            Case ClassParameterOPCUATag.IdTypes.IdTypeString
                                ParameterAttributes((Counter * ParameterTypes) + 126) = "String"
                                ParameterValueList.Add(ClassOASProperties.OPCUAIDTypes.String)
                        End Select
                        ParameterAttributes((Counter * ParameterTypes) + 127) = ParameterObject.ArrayLength
                        ParameterNameList.Add(PropertyNamePrefix & "ArrayLength")
                        ' ArrayLength is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.ArrayLength)

                        ParameterAttributes((Counter * ParameterTypes) + 128) = ParameterObject.ResetTimeDelay
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "ResetTimeDelay")
                            ' ResetTimeDelay is a value-only list entry.
                            ParameterValueList.Add(ParameterObject.ResetTimeDelay)
                        End If

                        ' The check on the prefix is the same as ParamName = "Value". The oBIX
                        ' entries further down use the same test.
                        ParameterAttributes((Counter * ParameterTypes) + 129) = ParameterObject.TagID
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TagID")
                            ' TagID is listed only for the value parameter, tested through the
                            ' same prefix comparison the default block uses.
                            ParameterValueList.Add(ParameterObject.TagID)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 130) = ParameterObject.WriteOnlyValue 'WriteOnlyValue
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "WriteOnlyValue")
                            ' WriteOnlyValue is a value-only list entry.
                            ParameterValueList.Add(ParameterObject.WriteOnlyValue)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 131) = ParameterObject.TargetMQTTDriverInterface
                        If ParamName = "Value" Then
                            ' The MQTT target settings are value-only list entries.
                            ParameterNameList.Add(PropertyNamePrefix & "TargetMQTTDriverInterface")
                            ParameterValueList.Add(ParameterObject.TargetMQTTDriverInterface)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 132) = ParameterObject.TargetMQTTTopic
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetMQTTTopic")
                            ParameterValueList.Add(ParameterObject.TargetMQTTTopic)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 133) = ParameterObject.TargetMQTTQoS.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetMQTTQoS")
                            Select Case ParameterObject.TargetMQTTQoS
                                ' The target QoS comes from ClassParameterTarget's enum, the same
                                ' enum the default block reads for slot 133's text.
                                Case ClassParameterTarget.QoSTypes.AtLeastOnce
                                    ParameterValueList.Add(ClassOASProperties.QosTypes.AtLeastOnce)
                                Case ClassParameterTarget.QoSTypes.AtMostOnce
                                    ParameterValueList.Add(ClassOASProperties.QosTypes.AtMostOnce)
                                Case ClassParameterTarget.QoSTypes.ExactlyOnce
                                    ParameterValueList.Add(ClassOASProperties.QosTypes.ExactlyOnce)
                            End Select
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 134) = ParameterObject.TargetMQTTIncludeTimeStamp
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetMQTTIncludeTimeStamp")
                            ParameterValueList.Add(ParameterObject.TargetMQTTIncludeTimeStamp)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 135) = ParameterObject.TargetMQTTIncludeQuality
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TargetMQTTIncludeQuality")
                            ParameterValueList.Add(ParameterObject.TargetMQTTIncludeQuality)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 136) = ParameterObject.SimulationRate
                        ParameterNameList.Add(PropertyNamePrefix & "SimulationRate")
                        ' SimulationRate and SimulationType are listed for every parameter.
                        ParameterValueList.Add(ParameterObject.SimulationRate)
                        ParameterAttributes((Counter * ParameterTypes) + 137) = ParameterObject.SimulationType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "SimulationType")
                        ' The four simulation types map onto ClassOASProperties members with the
                        ' same names.
                        Select Case ParameterObject.SimulationType
                            Case ClassParameter.SimulationTypes.Ramp
                                ParameterValueList.Add(ClassOASProperties.SimulationTypes.Ramp)
                            Case ClassParameter.SimulationTypes.Random
                                ParameterValueList.Add(ClassOASProperties.SimulationTypes.Random)
                            Case ClassParameter.SimulationTypes.Sine
                                ParameterValueList.Add(ClassOASProperties.SimulationTypes.Sine)
                            Case ClassParameter.SimulationTypes.Toggle
                                ParameterValueList.Add(ClassOASProperties.SimulationTypes.Toggle)
                        End Select

                        ParameterAttributes((Counter * ParameterTypes) + 138) = ParameterObject.MTConnectDataType.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnectDataType")
                            ' Unlike the other mappings, this one has a Case Else that falls back
                            ' to Other, so it always adds exactly one value.
                            Select Case ParameterObject.MTConnectDataType
                                Case ClassParameterMTConnectTag.MTConnectDataTypes.Other
                                    ParameterValueList.Add(ClassOASProperties.MTConnectDataTypes.Other)
                                Case ClassParameterMTConnectTag.MTConnectDataTypes.DataItem
                                    ParameterValueList.Add(ClassOASProperties.MTConnectDataTypes.DataItem)
                                Case Else
                                    ParameterValueList.Add(ClassOASProperties.MTConnectDataTypes.Other)
                            End Select
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 139) = ParameterObject.MTConnect_Id
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Id")
                            ' The MTConnect fields in slots 139 to 151 are all value-only list
                            ' entries.
                            ParameterValueList.Add(ParameterObject.MTConnect_Id)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 140) = ParameterObject.MTConnect_Name
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Name")
                            ParameterValueList.Add(ParameterObject.MTConnect_Name)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 141) = ParameterObject.MTConnect_Type
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Type")
                            ParameterValueList.Add(ParameterObject.MTConnect_Type)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 142) = ParameterObject.MTConnect_SubType
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_SubType")
                            ParameterValueList.Add(ParameterObject.MTConnect_SubType)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 143) = ParameterObject.MTConnect_Category
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Category")
                            ParameterValueList.Add(ParameterObject.MTConnect_Category)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 144) = ParameterObject.MTConnect_Statistic
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Statistic")
                            ParameterValueList.Add(ParameterObject.MTConnect_Statistic)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 145) = ParameterObject.MTConnect_Representation
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Representation")
                            ParameterValueList.Add(ParameterObject.MTConnect_Representation)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 146) = ParameterObject.MTConnect_NativeUnits
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_NativeUnits")
                            ParameterValueList.Add(ParameterObject.MTConnect_NativeUnits)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 147) = ParameterObject.MTConnect_Units
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_Units")
                            ParameterValueList.Add(ParameterObject.MTConnect_Units)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 148) = ParameterObject.MTConnect_NativeScale
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_NativeScale")
                            ParameterValueList.Add(ParameterObject.MTConnect_NativeScale)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 149) = ParameterObject.MTConnect_SignificantDigits
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_SignificantDigits")
                            ParameterValueList.Add(ParameterObject.MTConnect_SignificantDigits)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 150) = ParameterObject.MTConnect_SampleRate
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_SampleRate")
                            ParameterValueList.Add(ParameterObject.MTConnect_SampleRate)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 151) = ParameterObject.MTConnect_CoordinateSystem
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "MTConnect_CoordinateSystem")
                            ParameterValueList.Add(ParameterObject.MTConnect_CoordinateSystem)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 152) = ParameterObject.AlarmEnableWithTagOnFalse
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "AlarmEnableWithTagOnFalse")
                            ' AlarmEnableWithTagOnFalse and LatchEnable are limit-only list
                            ' entries.
                            ParameterValueList.Add(ParameterObject.AlarmEnableWithTagOnFalse)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 153) = ParameterObject.LatchEnable
                        If ParamName <> "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "LatchEnable")
                            ParameterValueList.Add(ParameterObject.LatchEnable)
                        End If

                        ' Slot 154 takes the units' member name for every parameter.
                        ParameterAttributes((Counter * ParameterTypes) + 154) = ParameterObject.TimeOnUnits.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "TimeOnUnits")
                        Select Case ParameterObject.TimeOnUnits
                            ' Hours, Minutes and Seconds map onto ClassOASProperties members with
                            ' the same names.
                            Case ClassParameterTimeOnAndCount.TimeOnTypes.Hours
                                ParameterValueList.Add(ClassOASProperties.TimeOnTypes.Hours)
                            Case ClassParameterTimeOnAndCount.TimeOnTypes.Minutes
                                ParameterValueList.Add(ClassOASProperties.TimeOnTypes.Minutes)
                            Case ClassParameterTimeOnAndCount.TimeOnTypes.Seconds
                                ParameterValueList.Add(ClassOASProperties.TimeOnTypes.Seconds)
                        End Select

                        ' LimitWrites is listed for the value parameter and the analog limits, but
                        ' not for the digital limit.
                        ParameterAttributes((Counter * ParameterTypes) + 155) = ParameterObject.LimitWrites
                        If ParamName <> "DigitalAlarmLimit" Then
                            ParameterNameList.Add(PropertyNamePrefix & "LimitWrites")
                            ' LimitWrites sends the parameter's stored flag.
                            ParameterValueList.Add(ParameterObject.LimitWrites)
                        End If

                        ' Slot 156 gets the pin's member name, while the list gets the raw value
                        ' without mapping.
                        ParameterAttributes((Counter * ParameterTypes) + 156) = ParameterObject.BCMPin.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BCMPin")
                            ParameterValueList.Add(ParameterObject.BCMPin)
                        End If
                        ' PinMode follows the same pattern: member name in the flat slot, raw
                        ' value in the list.
                        ParameterAttributes((Counter * ParameterTypes) + 157) = ParameterObject.PinMode.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "PinMode")
                            ParameterValueList.Add(ParameterObject.PinMode)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 158) = ParameterObject.ModbusMaxBitsPerPacket
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusMaxBitsPerPacket")
                        ' ModbusMaxBitsPerPacket is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.ModbusMaxBitsPerPacket)

                        ' "StoredProcedureLogging" is added without the prefix and is always
                        ' False. It appears only alongside the value parameter.
                        ParameterAttributes((Counter * ParameterTypes) + 159) = ParameterObject.KeysAndTags
                        If ParamName = "Value" Then
                            ' This is the only name added without PropertyNamePrefix, so each
                            ' processed value parameter adds one unprefixed
                            ' "StoredProcedureLogging" entry. In the version 9 conversion it
                            ' matches neither special name rule and keeps its plain False.
                            ParameterNameList.Add("StoredProcedureLogging")
                            ParameterValueList.Add(False)
                            ParameterNameList.Add(PropertyNamePrefix & "KeysAndTags")
                            ' KeysAndTags goes to both forms as the stored object. In default
                            ' blocks slot 159 is Nothing.
                            ParameterValueList.Add(ParameterObject.KeysAndTags)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 160) = ParameterObject.JSONStructure
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "JSONStructure")
                            ' The JSON structure settings are value-only list entries.
                            ParameterValueList.Add(ParameterObject.JSONStructure)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 161) = ParameterObject.JSONStructureFromTag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "JSONStructureFromTag")
                            ParameterValueList.Add(ParameterObject.JSONStructureFromTag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 162) = ParameterObject.JSONStructureTag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "JSONStructureTag")
                            ParameterValueList.Add(ParameterObject.JSONStructureTag)
                        End If

                        ' Slot 163 stays Nothing if the conversion type is neither JSON nor None,
                        ' and the list Select after it then adds no value.
                        Select Case ParameterObject.OPCUAStructureConversion
                            Case ClassParameterOPCUATag.StructureConversionTypes.JSON
                                ParameterAttributes((Counter * ParameterTypes) + 163) = "JSON"
                            Case ClassParameterOPCUATag.StructureConversionTypes.None
                                ParameterAttributes((Counter * ParameterTypes) + 163) = "None"
                        End Select
                        ' The list entry is value-only and uses the same two cases as the flat
                        ' slot above.
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "OPCUAStructureConversion")
                            Select Case ParameterObject.OPCUAStructureConversion
                                Case ClassParameterOPCUATag.StructureConversionTypes.JSON
                                    ParameterValueList.Add(ClassOASProperties.OPCUAStructureConversionTypes.JSON)
                                Case ClassParameterOPCUATag.StructureConversionTypes.None
                                    ParameterValueList.Add(ClassOASProperties.OPCUAStructureConversionTypes.None)
                            End Select
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 164) = ParameterObject.OPCUARegisterNodeID
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUARegisterNodeID")
                        ' OPCUARegisterNodeID is listed for every parameter, while the bitmask
                        ' settings below are value-only.
                        ParameterValueList.Add(ParameterObject.OPCUARegisterNodeID)

                        ParameterAttributes((Counter * ParameterTypes) + 165) = ParameterObject.EnableBitmask
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "EnableBitmask")
                            ParameterValueList.Add(ParameterObject.EnableBitmask)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 166) = ParameterObject.Bitmask
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Bitmask")
                            ParameterValueList.Add(ParameterObject.Bitmask)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 167) = ParameterObject.BitmaskCompress
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BitmaskCompress")
                            ParameterValueList.Add(ParameterObject.BitmaskCompress)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 168) = ParameterObject.OPCUAQueueSize
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUAQueueSize")
                        ' The OPC UA queue size, discard flag and sampling interval are listed for
                        ' every parameter.
                        ParameterValueList.Add(ParameterObject.OPCUAQueueSize)

                        ParameterAttributes((Counter * ParameterTypes) + 169) = ParameterObject.OPCUADiscardOldest
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADiscardOldest")
                        ParameterValueList.Add(ParameterObject.OPCUADiscardOldest)

                        ParameterAttributes((Counter * ParameterTypes) + 170) = ParameterObject.OPCUASamplingInterval
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUASamplingInterval")
                        ParameterValueList.Add(ParameterObject.OPCUASamplingInterval)

                        ParameterAttributes((Counter * ParameterTypes) + 171) = ParameterObject.KafkaTopic
                        ParameterNameList.Add(PropertyNamePrefix & "KafkaTopic")
                        ' KafkaTopic is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.KafkaTopic)

                        ParameterAttributes((Counter * ParameterTypes) + 172) = ParameterObject.Total_Enable
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Enable")
                            ' The Total_ settings in slots 172 to 186 are value-only list entries,
                            ' each copied straight from the parameter.
                            ParameterValueList.Add(ParameterObject.Total_Enable)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 173) = ParameterObject.Total_Active
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Active")
                            ParameterValueList.Add(ParameterObject.Total_Active)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 174) = ParameterObject.Total_Active_By_Tag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Active_By_Tag")
                            ParameterValueList.Add(ParameterObject.Total_Active_By_Tag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 175) = ParameterObject.Total_Active_Tag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Active_Tag")
                            ParameterValueList.Add(ParameterObject.Total_Active_Tag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 176) = ParameterObject.Total_Sample_Rate
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Sample_Rate")
                            ParameterValueList.Add(ParameterObject.Total_Sample_Rate)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 177) = ParameterObject.Total_Gain
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Gain")
                            ParameterValueList.Add(ParameterObject.Total_Gain)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 178) = ParameterObject.Total_Gain_By_Tag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Gain_By_Tag")
                            ParameterValueList.Add(ParameterObject.Total_Gain_By_Tag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 179) = ParameterObject.Total_Gain_Tag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Gain_Tag")
                            ParameterValueList.Add(ParameterObject.Total_Gain_Tag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 180) = ParameterObject.Total_Initial
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Initial")
                            ParameterValueList.Add(ParameterObject.Total_Initial)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 181) = ParameterObject.Total_Reset_Daily
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Reset_Daily")
                            ParameterValueList.Add(ParameterObject.Total_Reset_Daily)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 182) = ParameterObject.Total_Reset_Monthly
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Reset_Monthly")
                            ParameterValueList.Add(ParameterObject.Total_Reset_Monthly)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 183) = ParameterObject.Total_Reset_Hour
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Reset_Hour")
                            ParameterValueList.Add(ParameterObject.Total_Reset_Hour)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 184) = ParameterObject.Total_Reset_Minute
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Reset_Minute")
                            ParameterValueList.Add(ParameterObject.Total_Reset_Minute)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 185) = ParameterObject.Total_Reset_By_Tag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Reset_By_Tag")
                            ParameterValueList.Add(ParameterObject.Total_Reset_By_Tag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 186) = ParameterObject.Total_Reset_Tag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "Total_Reset_Tag")
                            ParameterValueList.Add(ParameterObject.Total_Reset_Tag)
                        End If

                        ' These OPC UA settings go to the list as the parameter's own enum
                        ' members, without mapping, and to the flat array as member names.
                        ParameterAttributes((Counter * ParameterTypes) + 187) = ParameterObject.OPCUADataChangeTrigger.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADataChangeTrigger")
                        ParameterValueList.Add(ParameterObject.OPCUADataChangeTrigger)

                        ParameterAttributes((Counter * ParameterTypes) + 188) = ParameterObject.OPCUADeadbandType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADeadbandType")
                        ParameterValueList.Add(ParameterObject.OPCUADeadbandType)

                        ParameterAttributes((Counter * ParameterTypes) + 189) = ParameterObject.OPCUADeadband
                        ParameterNameList.Add(PropertyNamePrefix & "OPCUADeadband")
                        ParameterValueList.Add(ParameterObject.OPCUADeadband)

                        ParameterAttributes((Counter * ParameterTypes) + 190) = ParameterObject.QualityStatsResetByTag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "QualityStatsResetByTag")
                            ' The quality statistics reset settings are value-only list entries.
                            ParameterValueList.Add(ParameterObject.QualityStatsResetByTag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 191) = ParameterObject.QualityStatsResetTag
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "QualityStatsResetTag")
                            ParameterValueList.Add(ParameterObject.QualityStatsResetTag)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 192) = ParameterObject.SpBClientGroupID
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientGroupID")
                        ' The SpBClient names are listed for every parameter, while the SpBHost
                        ' names below are value-only.
                        ParameterValueList.Add(ParameterObject.SpBClientGroupID)

                        ParameterAttributes((Counter * ParameterTypes) + 193) = ParameterObject.SpBClientEdgeNodeID
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientEdgeNodeID")
                        ParameterValueList.Add(ParameterObject.SpBClientEdgeNodeID)

                        ParameterAttributes((Counter * ParameterTypes) + 194) = ParameterObject.SpBClientDeviceID
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientDeviceID")
                        ParameterValueList.Add(ParameterObject.SpBClientDeviceID)

                        ParameterAttributes((Counter * ParameterTypes) + 195) = ParameterObject.SpBClientMetricName
                        ParameterNameList.Add(PropertyNamePrefix & "SpBClientMetricName")
                        ParameterValueList.Add(ParameterObject.SpBClientMetricName)

                        ParameterAttributes((Counter * ParameterTypes) + 196) = ParameterObject.SpBHostGroupID
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SpBHostGroupID")
                            ParameterValueList.Add(ParameterObject.SpBHostGroupID)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 197) = ParameterObject.SpBHostEdgeNodeID
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SpBHostEdgeNodeID")
                            ParameterValueList.Add(ParameterObject.SpBHostEdgeNodeID)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 198) = ParameterObject.SpBHostDeviceID
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SpBHostDeviceID")
                            ParameterValueList.Add(ParameterObject.SpBHostDeviceID)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 199) = ParameterObject.SpBHostMetricName
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "SpBHostMetricName")
                            ParameterValueList.Add(ParameterObject.SpBHostMetricName)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 200) = ParameterObject.TrimAtFirstNull
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "TrimAtFirstNull")
                            ' TrimAtFirstNull is a value-only list entry.
                            ParameterValueList.Add(ParameterObject.TrimAtFirstNull)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 201) = ParameterObject.TableName  'TableName
                        ParameterNameList.Add(PropertyNamePrefix & "TableName")
                        ' The database settings from TableName to TagForOrderByString are listed
                        ' for every parameter, with the stored values.
                        ParameterValueList.Add(ParameterObject.TableName)
                        ParameterAttributes((Counter * ParameterTypes) + 202) = ParameterObject.UseTagValueForTableName  'UseTagValueForTableName
                        ParameterNameList.Add(PropertyNamePrefix & "UseTagValueForTableName")
                        ParameterValueList.Add(ParameterObject.UseTagValueForTableName)
                        ParameterAttributes((Counter * ParameterTypes) + 203) = ParameterObject.TagForTableName  'TagForTableName
                        ParameterNameList.Add(PropertyNamePrefix & "TagForTableName")
                        ParameterValueList.Add(ParameterObject.TagForTableName)
                        ParameterAttributes((Counter * ParameterTypes) + 204) = ParameterObject.FieldName  'FieldName
                        ParameterNameList.Add(PropertyNamePrefix & "FieldName")
                        ParameterValueList.Add(ParameterObject.FieldName)
                        ParameterAttributes((Counter * ParameterTypes) + 205) = ParameterObject.FieldDataType.ToString  'FieldDataType
                        ParameterNameList.Add(PropertyNamePrefix & "FieldDataType")
                        ' FieldDataType goes to the list as the stored value without mapping,
                        ' while the flat slot holds its member name.
                        ParameterValueList.Add(ParameterObject.FieldDataType)
                        ParameterAttributes((Counter * ParameterTypes) + 206) = ParameterObject.WhereString  'WhereString
                        ParameterNameList.Add(PropertyNamePrefix & "WhereString")
                        ParameterValueList.Add(ParameterObject.WhereString)
                        ParameterAttributes((Counter * ParameterTypes) + 207) = ParameterObject.UseTagValueForWhereString  'UseTagValueForWhereString
                        ParameterNameList.Add(PropertyNamePrefix & "UseTagValueForWhereString")
                        ParameterValueList.Add(ParameterObject.UseTagValueForWhereString)
                        ParameterAttributes((Counter * ParameterTypes) + 208) = ParameterObject.TagForWhereString  'TagForWhereString
                        ParameterNameList.Add(PropertyNamePrefix & "TagForWhereString")
                        ParameterValueList.Add(ParameterObject.TagForWhereString)
                        ParameterAttributes((Counter * ParameterTypes) + 209) = ParameterObject.OrderByString   'OrderByString
                        ParameterNameList.Add(PropertyNamePrefix & "OrderByString")
                        ParameterValueList.Add(ParameterObject.OrderByString)
                        ParameterAttributes((Counter * ParameterTypes) + 210) = ParameterObject.UseTagValueForOrderByString   'UseTagValueForOrderByString
                        ParameterNameList.Add(PropertyNamePrefix & "UseTagValueForOrderByString")
                        ParameterValueList.Add(ParameterObject.UseTagValueForOrderByString)
                        ParameterAttributes((Counter * ParameterTypes) + 211) = ParameterObject.TagForOrderByString   'TagForOrderByString
                        ParameterNameList.Add(PropertyNamePrefix & "TagForOrderByString")
                        ParameterValueList.Add(ParameterObject.TagForOrderByString)
                        ParameterAttributes((Counter * ParameterTypes) + 212) = ParameterObject.ModbusLittleEndian   'ModbusLittleEndian
                        ParameterNameList.Add(PropertyNamePrefix & "ModbusLittleEndian")
                        ' ModbusLittleEndian is listed for every parameter.
                        ParameterValueList.Add(ParameterObject.ModbusLittleEndian)

                        ' The flat slot gets display text with "_x_" replaced by spaces, as in
                        ' default blocks, so WorkingSet_x_MB appears as "WorkingSet MB".
                        ParameterAttributes((Counter * ParameterTypes) + 213) = ParameterObject.ParameterSourceSystem.ToString.Replace("_x_", " ")
                        ParameterNameList.Add(PropertyNamePrefix & "ParameterSourceSystem")
                        ParameterValueList.Add(ParameterObject.ParameterSourceSystem)
                        ParameterAttributes((Counter * ParameterTypes) + 214) = ParameterObject.SystemDrive.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "SystemDrive")
                        ParameterValueList.Add(ParameterObject.SystemDrive)

                        ParameterAttributes((Counter * ParameterTypes) + 215) = ParameterObject.SNMPOid
                        ParameterNameList.Add(PropertyNamePrefix & "SNMPOid")
                        ' SNMPOid and SNMPWriteType are listed for every parameter. The write type
                        ' goes to the list without mapping.
                        ParameterValueList.Add(ParameterObject.SNMPOid)
                        ParameterAttributes((Counter * ParameterTypes) + 216) = ParameterObject.SNMPWriteType.ToString
                        ParameterNameList.Add(PropertyNamePrefix & "SNMPWriteType")
                        ParameterValueList.Add(ParameterObject.SNMPWriteType)

                        ' The BACnet slots, 223 to 231, come before the oBIX slots, 217 to 222, in
                        ' code order. Slot positions, not write order, define the flat layout. The
                        ' list entries, however, keep the order in which they are added.
                        ParameterAttributes((Counter * ParameterTypes) + 223) = ParameterObject.BACnet_DeviceInstance
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_DeviceInstance")
                            ' The BACnet settings are value-only list entries, each copied from
                            ' the parameter.
                            ParameterValueList.Add(ParameterObject.BACnet_DeviceInstance)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 224) = ParameterObject.BACnet_ObjectType.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_ObjectType")
                            ParameterValueList.Add(ParameterObject.BACnet_ObjectType)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 225) = ParameterObject.BACnet_ObjectInstance
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_ObjectInstance")
                            ParameterValueList.Add(ParameterObject.BACnet_ObjectInstance)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 226) = ParameterObject.BACnet_Property.ToString
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_Property")
                            ParameterValueList.Add(ParameterObject.BACnet_Property)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 227) = ParameterObject.BACnet_PropertyNumber
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_PropertyNumber")
                            ParameterValueList.Add(ParameterObject.BACnet_PropertyNumber)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 228) = ParameterObject.BACnet_ArrayIndex
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_ArrayIndex")
                            ParameterValueList.Add(ParameterObject.BACnet_ArrayIndex)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 229) = ParameterObject.BACnet_WritePriority
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_WritePriority")
                            ParameterValueList.Add(ParameterObject.BACnet_WritePriority)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 230) = ParameterObject.BACnet_UseCOV
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_UseCOV")
                            ParameterValueList.Add(ParameterObject.BACnet_UseCOV)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 231) = ParameterObject.BACnet_ReleaseAfter
                        If ParamName = "Value" Then
                            ParameterNameList.Add(PropertyNamePrefix & "BACnet_ReleaseAfter")
                            ParameterValueList.Add(ParameterObject.BACnet_ReleaseAfter)
                        End If

                        ParameterAttributes((Counter * ParameterTypes) + 217) = ParameterObject.oBIX_Href
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_Href")
                            ' The oBIX settings are value-only list entries, tested through the
                            ' prefix like TagID.
                            ParameterValueList.Add(ParameterObject.oBIX_Href)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 218) = ParameterObject.oBIX_Field.ToString
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_Field")
                            ParameterValueList.Add(ParameterObject.oBIX_Field)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 219) = ParameterObject.oBIX_ValueChild
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_ValueChild")
                            ParameterValueList.Add(ParameterObject.oBIX_ValueChild)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 220) = ParameterObject.oBIX_WriteMethod.ToString
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_WriteMethod")
                            ParameterValueList.Add(ParameterObject.oBIX_WriteMethod)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 221) = ParameterObject.oBIX_WriteOperation
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_WriteOperation")
                            ParameterValueList.Add(ParameterObject.oBIX_WriteOperation)
                        End If
                        ParameterAttributes((Counter * ParameterTypes) + 222) = ParameterObject.oBIX_OverrideDuration
                        If PropertyNamePrefix = "Value_" Then
                            ParameterNameList.Add(PropertyNamePrefix & "oBIX_OverrideDuration")
                            ParameterValueList.Add(ParameterObject.oBIX_OverrideDuration)
                        End If

                        'Send UDI Tag Parameters from UDI Driver SDK
                        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
                            ' Names always come from the SDK list, so every tag reports the same
                            ' UDI property names. A tag's own value is used when it has one for
                            ' that name; otherwise the SDK default is sent.
                            For UDIPropertyIndex As Integer = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList.Count - 1 Step 1
                                ' The name from CStr serves both as the list name after the prefix
                                ' and as the key for looking up the tag's own value. A tag value
                                ' stored under a differently spelled key is therefore treated as
                                ' missing, and the default is sent for it.
                                ParameterNameList.Add(PropertyNamePrefix & CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(UDIPropertyIndex)))
                                ' A tag whose UDIProperties were never loaded sends the default
                                ' for every UDI property.
                                If ParameterObject.UDIProperties Is Nothing Then
                                    'UDIProperties for this Tag has not been initialized with loaded values, use the default value
                                    ParameterValueList.Add(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(UDIPropertyIndex))
                                ElseIf ParameterObject.UDIProperties.ContainsKey(CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(UDIPropertyIndex))) = True Then
                                    ' For an enum property, the default value is a String() laid
                                    ' out in triples. The second entry of each triple is compared
                                    ' with the tag's current value. The third entry is set to "1"
                                    ' for the match and "0" for every other triple. Example:
                                    ' defaults {"A", "a", "0", "B", "b", "0"} with a current value
                                    ' of "b" are sent as {"A", "a", "0", "B", "b", "1"}.
                                    If CBool(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyIsEnum(UDIPropertyIndex)) = True Then
                                        ' The tag's current value is turned into text with
                                        ' ToString. A Nothing stored value would make this raise,
                                        ' and the outer Catch would then fail the whole request.
                                        Dim CurrentValue As String = ParameterObject.UDIProperties(CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(UDIPropertyIndex))).ToString
                                        ' The cast requires an enum property's default to be a
                                        ' String(). Any other type raises here and reaches the
                                        ' outer Catch.
                                        Dim DefaultListValues As String() = CType(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(UDIPropertyIndex), String())
                                        ' Working on a copy keeps the shared default array
                                        ' unchanged. Writing the selection flags into the SDK's
                                        ' array would alter the defaults seen by every later tag
                                        ' and request.
                                        Dim EnumListValues(DefaultListValues.GetLength(0) - 1) As String
                                        ' CopyTo fills the new array from index 0, and the array
                                        ' has the default's length, so the copy holds every entry,
                                        ' including any beyond the last full triple.
                                        DefaultListValues.CopyTo(EnumListValues, 0)
                                        ' ValueLineCounter is the index of each triple's first
                                        ' entry and advances by 3, so on every pass it equals
                                        ' EnumNameIndex * 3.
                                        Dim ValueLineCounter As Integer = 0
                                        ' Integer division counts only whole triples, so entries
                                        ' beyond the last multiple of three are copied but never
                                        ' compared or flagged. An empty default array gives no
                                        ' pass at all and is sent empty.
                                        For EnumNameIndex As Integer = 0 To (EnumListValues.GetLength(0) \ 3) - 1
                                            ' The comparison uses VB's = under Option Compare, so
                                            ' "b" and "B" differ under the default binary setting.
                                            If EnumListValues(ValueLineCounter + 1) = CurrentValue Then
                                                'set to select
                                                EnumListValues(ValueLineCounter + 2) = "1"
                                            Else
                                                ' Every triple that does not match is set to "0", so
                                                ' a "1" left in the defaults is cleared in the copy.
                                                ' If two triples hold the current value, both are
                                                ' flagged "1".
                                                EnumListValues(ValueLineCounter + 2) = "0"
                                            End If
                                            ValueLineCounter = ValueLineCounter + 3
                                        Next
                                        ' The list receives the flagged copy, a String() with the
                                        ' same length and order as the SDK default.
                                        ParameterValueList.Add(EnumListValues)
                                    Else
                                        'UDIProperties for this Tag has been initialized with loaded values, use the value
                                        ParameterValueList.Add(ParameterObject.UDIProperties(CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(UDIPropertyIndex))))
                                    End If
                                Else
                                    'UDIProperty is missing for this Tag, use the default value
                                    ParameterValueList.Add(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(UDIPropertyIndex))
                                End If
                            Next
                        End SyncLock
                    End If

                    ' Advanced only after a block was written. This keeps each block at Counter *
                    ' ParameterTypes and the upper bound from the ReDim exactly at the end of the
                    ' last block.
                    Counter = Counter + 1
                End If
            Next
            ' Slot 0 is set to "Success" only after every requested name was processed without an
            ' exception escaping. Skipped names do not change it.
            ReturnArray(0) = "Success"
            ' Both forms were built for every parameter, but only one is returned. Version 9 and
            ' later get the name/value list converted by ClassOASProperties; older versions get
            ' the flat array.
            If VersionForData >= 9 Then
                ' The conversion walks the two lists by index, which is why every name added above
                ' must be followed by exactly one value.
                Dim FilteredProperties As New List(Of BrateRa.ClassProperty)
                ' One ClassOASProperties instance serves both for creating the enum properties and
                ' for the final ConvertPropertiesToArray call.
                Dim OASPropertiesClass As New ClassOASProperties
                ' The loop bound comes from the names list, and each value is read at the same
                ' index.
                For PropertyIndex As Integer = 0 To ParameterNameList.Count - 1 Step 1
                    Dim CurrentProperty As New BrateRa.ClassProperty
                    ' A fresh ClassProperty is created for every name. For alarm groups and
                    ' sources it is replaced by the one CreateDelayedEnumProp returns, which
                    ' receives the name again.
                    CurrentProperty.PropName = ParameterNameList(PropertyIndex)
                    ' Alarm groups and data sources become enum properties. Their choices come
                    ' from the current group list and source list, and the stored value is the
                    ' selection. Contains matches the prefixed names such as "HiHi_AlarmGroup".
                    ' Every other name keeps its plain value.
                    If CurrentProperty.PropName.Contains("_AlarmGroup") Then
                        'Groups
                        CurrentProperty = OASPropertiesClass.CreateDelayedEnumProp(CurrentProperty.PropName,
                                                           OASAlarms.localGetAlarmAlarmGroups(True),
                                                           CStr(ParameterValueList(PropertyIndex)))
                    ElseIf CurrentProperty.PropName.EndsWith("_ParameterSource") Then
                        'Data Sources
                        If CurrentProperty.PropName.StartsWith("Value") Then
                            ' A name starting with "Value" is the value parameter's source (prefix
                            ' "Value_"). It is offered the list from localGetAllDataSources(True),
                            ' while alarm limit sources are offered the list from the False call.
                            CurrentProperty = OASPropertiesClass.CreateDelayedEnumProp(CurrentProperty.PropName,
                                                           ModuleCommon_Status.localGetAllDataSources(True),
                                                           CStr(ParameterValueList(PropertyIndex)))
                        Else
                            ' Example: "HiHi_ParameterSource" with the value "Tag" becomes an enum
                            ' property offering localGetAllDataSources(False), with "Tag"
                            ' selected.
                            CurrentProperty = OASPropertiesClass.CreateDelayedEnumProp(CurrentProperty.PropName,
                                                           ModuleCommon_Status.localGetAllDataSources(False),
                                                           CStr(ParameterValueList(PropertyIndex)))
                        End If
                    Else
                        ' Names that are not alarm groups or sources pass their value object
                        ' through unchanged, so the types chosen above are what the client
                        ' receives.
                        CurrentProperty.PropValue = ParameterValueList(PropertyIndex)
                    End If
                    ' Each name produces one property, in order, so the converted result keeps the
                    ' order in which names were added, duplicates included.
                    FilteredProperties.Add(CurrentProperty)
                Next
                ' ConvertPropertiesVersion and UseProtobuf are used only here and have no effect
                ' on the flat array returned to older clients.
                ReturnArray(1) = OASPropertiesClass.ConvertPropertiesToArray(FilteredProperties, ConvertPropertiesVersion, UseProtobuf)
            Else
                ' Older clients get the flat array, whose length is the number of returned
                ' parameters times ParameterTypes. A request that returns no parameters gives a
                ' zero-length array.
                ReturnArray(1) = ParameterAttributes
            End If
        Catch ex As Exception
            ' Any exception in the build, including one from a single field, discards all partial
            ' results. The caller gets only "Error" and a fixed message. The exception text goes
            ' to the log when m_LogErrors is set.
            If OASLogs.m_LogErrors Then OASLogs.LogError("Tags: localGetAllTag_Parameter_Values: Main Exception: " & ex.Message)
            ' Whatever slot 1 held from the partial build is replaced, so an error response never
            ' carries partial data.
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining all parameter values"
        End Try
        ' The same three-element array is returned on success and on error, and slot 2 is Nothing
        ' in every outcome.
        Return ReturnArray
    End Function

End Class
