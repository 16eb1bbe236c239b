' Holds the property accessors of a parameter whose settings live either in private fields or in
' lazily created alarm and totalizer objects, and mirrors many of those settings to client-side
' tags. Most setters follow one path: store the value, then, for value parameters and when
' CheckForNeedsPosting accepts the suffix, post it under m_FullTagPath plus "." and a suffix,
' stamped with the shared m_CommonTime. Some setters go further: Calculation may call SetupCalc,
' the JSON properties keep m_JSONStructureToUse in step and call SetupJSONStructure or
' JSONStructureValueUpdate, KeysAndTags may call SetupJSONCalc, and several totalizer setters
' recompute the totalizer's effective activity or gain. The alarm and totalizer objects are
' created only when a setter receives a value that differs from the default its getter reports
' while the object is missing, so reads give the same answer whether or not the object exists.
Imports System.Runtime.Serialization
Imports BrateRa

Partial Friend Class ClassParameter
    Implements ISerializable

    'isValueParam = No timestamp checks, So all updates will just flow through.

    Public Property ResetTimeDelay As Double
        Get
            Return m_ResetTimeDelay
        End Get
        Set(value As Double)
            ' Stored first so the post below sends the new value; the value is kept even when no
            ' post follows.
            m_ResetTimeDelay = value

            ' Only value parameters mirror this setting; any other kind just keeps it in
            ' m_ResetTimeDelay.
            If isValueParam Then
                ' The post goes to m_FullTagPath & ".ResetTimeDelay" with the shared m_CommonTime
                ' rather than the current clock, so it carries the same timestamp as the other
                ' posts made from that field.
                If CheckForNeedsPosting("ResetTimeDelay") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ResetTimeDelay", m_ResetTimeDelay, m_CommonTime, True, 192)
            End If

        End Set
    End Property

    ''' <summary>
    ''' The same m_Calculation text backs every parameter kind; the kind flags in the setter only
    ''' pick the client tag suffix under which it is mirrored.
    ''' </summary>
    Public Property Calculation As String
        Get
            Return m_Calculation
        End Get
        Set(value As String)

            ' Recalculation is wanted only when the text really changes while the parameter is
            ' sourced by Calc. Example: under Calc, replacing "A+B" with "A+C" sets the flag;
            ' assigning "A+B" again, or any text under another source, leaves it False.
            Dim needsToBeRecalc As Boolean = False
            If value = m_Calculation OrElse m_ParameterSource <> ParameterSourceType.Calc Then
            Else
                needsToBeRecalc = True
            End If

            ' Stored before the posts and the AVG and MOVSUM checks so that all of them see the
            ' new text.
            m_Calculation = value

            ' The flags are tested in this order and the first true one wins, so at most one
            ' suffix is posted per assignment, and nothing is posted when no flag is set.
            If isValueParam Then
                If CheckForNeedsPosting("Calculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Calculation", m_Calculation, m_CommonTime, True, 192)
            ElseIf isHighHighParam Then
                ' Alarm level parameters post the same text under an alarm-specific suffix such as
                ' ".HighHighAlarmCalculation" instead of ".Calculation".
                If CheckForNeedsPosting("HighHighAlarmCalculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmCalculation", m_Calculation, m_CommonTime, True, 192)
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmCalculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmCalculation", m_Calculation, m_CommonTime, True, 192)
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmCalculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmCalculation", m_Calculation, m_CommonTime, True, 192)
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmCalculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmCalculation", m_Calculation, m_CommonTime, True, 192)
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmCalculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmCalculation", m_Calculation, m_CommonTime, True, 192)
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmCalculation") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmCalculation", m_Calculation, m_CommonTime, True, 192)
            End If
            ' These two checks run on every assignment, including unchanged text and sources other
            ' than Calc.
            CheckIfAVGCalc()
            CheckIfMOVSUMCalc()


            ' SetupCalc(False) runs last, after the posts and checks, and only for a real text
            ' change under the Calc source.
            If needsToBeRecalc Then SetupCalc(False)

        End Set
    End Property

    ''' <summary>
    ''' Assigning the structure text always updates m_JSONStructure, but the text becomes the
    ''' structure in use only when the structure is not being read from a tag.
    ''' </summary>
    Public Property JSONStructure As String
        Get
            Return m_JSONStructure
        End Get
        Set(value As String)

            ' Raised only when the structure in use is replaced in this call, so repeated
            ' identical assignments do not rerun JSONStructureValueUpdate.
            Dim updateJSONField As Boolean = False

            m_JSONStructure = value

            ' The local text is the effective structure when reading from a tag is off or no tag
            ' name is given; otherwise m_JSONStructureToUse keeps what it holds and the new text
            ' waits until the tag source is dropped.
            If Not m_JSONStructureFromTag OrElse m_JSONStructureTag = "" Then
                'Then Save the tag Name
                If Not m_JSONStructureToUse = m_JSONStructure Then
                    'Then value is changing.
                    m_JSONStructureToUse = m_JSONStructure
                    ' The changed flag is raised only on a real difference; assigning the text
                    ' already in use leaves the flag and the field update untouched.
                    m_JSONStructureChanged = True

                    'Here is a value change AND we are talking about the current structure and NOT from the tag location.
                    'So we are able to update the fields right away.
                    updateJSONField = True

                End If
            End If

            ' Value parameters mirror the raw local text, whether or not it is the structure in
            ' use.
            If isValueParam Then
                If CheckForNeedsPosting("JSONStructure") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".JSONStructure", m_JSONStructure, m_CommonTime, True, 192)
            End If

            ' The field update runs after the post and only when m_JSONStructureToUse was replaced
            ' above.
            If updateJSONField Then JSONStructureValueUpdate()

        End Set
    End Property

    ''' <summary>
    ''' Turning this on with a tag name set rebuilds the structure through SetupJSONStructure for a
    ''' JSON source; turning it off makes the local m_JSONStructure the structure in use.
    ''' </summary>
    Public Property JSONStructureFromTag As Boolean
        Get
            Return m_JSONStructureFromTag
        End Get
        Set(value As Boolean)

            ' Three flags collect the follow-up work so that the post happens before either
            ' follow-up call.
            Dim setupStructure As Boolean = False
            Dim updateJSONField As Boolean = False
            Dim didValueChange As Boolean = False

            ' Assigning the current value again changes nothing; only the post below may still
            ' happen.
            If Not value = m_JSONStructureFromTag Then
                'Then Value is changing or being set for the first time.
                If value AndAlso Not m_JSONStructureTag = "" Then
                    'if changing to "True" and we have a Tag, to read from , then we need to reset the tag structure
                    setupStructure = True  'This is really the only way this value can change if the tag changes.
                End If

                ' The decision above is made from the incoming value before it is stored, so
                ' setupStructure reflects the switch being turned on.
                m_JSONStructureFromTag = value
                didValueChange = True
            End If

            If isValueParam Then
                If CheckForNeedsPosting("JSONStructureFromTag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".JSONStructureFromTag", m_JSONStructureFromTag, m_CommonTime, True, 192)
            End If

            ' After a real change the local structure is taken up when it is now the effective
            ' one. Example: switching from True to False with m_JSONStructure "X" while
            ' m_JSONStructureToUse holds "Y" copies "X", raises the changed flag and schedules the
            ' field update.
            If didValueChange Then
                If Not m_JSONStructureFromTag OrElse m_JSONStructureTag = "" Then
                    'Then Save the tag Name
                    If Not m_JSONStructureToUse = m_JSONStructure Then
                        'Then value is changing.
                        m_JSONStructureToUse = m_JSONStructure
                        m_JSONStructureChanged = True

                        'Here is is AND we are talking about the current structure and NOT from the tag location.
                        'So we are able to update the fields right away.
                        updateJSONField = True

                    End If
                End If
            End If

            ' setupStructure needs the flag turned on with a tag name, which makes the
            ' local-structure branch above false, so SetupJSONStructure and
            ' JSONStructureValueUpdate never both run in one call.
            If setupStructure AndAlso m_ParameterSource = ParameterSourceType.JSON Then SetupJSONStructure()
            If updateJSONField Then JSONStructureValueUpdate()

        End Set
    End Property

    ''' <summary>
    ''' Changing the tag name while reading from a tag is on rebuilds the structure for a JSON
    ''' source; clearing the name makes the local structure the one in use.
    ''' </summary>
    Public Property JSONStructureTag As String
        Get
            Return m_JSONStructureTag
        End Get
        Set(value As String)

            Dim setupStructure As Boolean = False
            Dim updateJSONField As Boolean = False
            Dim didValueChange As Boolean = False

            ' Assigning the current name again skips every follow-up; only the post may still
            ' happen.
            If Not value = m_JSONStructureTag Then
                'Then Value is changing or being set for the first time.
                If m_JSONStructureFromTag And Not value = "" Then
                    'if changing to "True" and we have a Tag, to read from , then we need to reset the tag structure
                    setupStructure = True  'This is really the only way this value can change if the tag changes.
                End If

                m_JSONStructureTag = value
                didValueChange = True

            End If

            If isValueParam Then
                If CheckForNeedsPosting("JSONStructureTag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".JSONStructureTag", m_JSONStructureTag, m_CommonTime, True, 192)
            End If

            ' Example: with reading from a tag on, changing the name from "TagA" to "" makes the
            ' local m_JSONStructure effective, so it is copied into m_JSONStructureToUse if it
            ' differs and the field update is scheduled.
            If didValueChange Then
                If Not m_JSONStructureFromTag OrElse m_JSONStructureTag = "" Then
                    'Then Save the tag Name
                    If Not m_JSONStructureToUse = m_JSONStructure Then
                        'Then value is changing.
                        m_JSONStructureToUse = m_JSONStructure
                        m_JSONStructureChanged = True

                        'Here is is AND we are talking about the current structure and NOT from the tag location.
                        'So we are able to update the fields right away.
                        updateJSONField = True

                    End If
                End If
            End If


            ' As in JSONStructureFromTag, setupStructure needs a non-empty name with reading from
            ' a tag on, which rules out the field update above, so at most one of these two calls
            ' runs.
            If setupStructure And m_ParameterSource = ParameterSourceType.JSON Then SetupJSONStructure()
            If updateJSONField Then JSONStructureValueUpdate()

        End Set
    End Property

    ''' <summary>
    ''' Entries are key and tag pairs joined by " _:_ "; the setter filters them and may rebuild the
    ''' JSON calculation.
    ''' </summary>
    Public Property KeysAndTags As String()
        Get
            ' Readers get an empty array when nothing is stored, while the field itself stays
            ' Nothing.
            If m_KeysAndTags Is Nothing Then Return {}
            Return m_KeysAndTags
        End Get
        Set(value As String())

            Dim needsToBeRecalc As Boolean = False

            Dim tempStringList As New List(Of String)

            ' Clearing asks for a rebuild only when a JSON-sourced parameter previously held at
            ' least one entry; clearing an already empty list does nothing further.
            If value Is Nothing Then
                If m_ParameterSource = ParameterSourceType.JSON Then
                    If Not m_KeysAndTags Is Nothing Then
                        If m_KeysAndTags.Length > 0 Then
                            needsToBeRecalc = True  'JSON with No key and tags - means we move to no calculation
                        End If
                    End If
                End If
                m_KeysAndTags = Nothing
            Else
                'We have key/tags - do the checks.
                Dim checkDict As New Dictionary(Of String, Object)
                ' An entry is kept only if it is non-empty, splits into exactly two non-empty
                ' parts and has a key not seen earlier in this array. Example: {"k1 _:_ TagA", "k1
                ' _:_ TagB", "bad", ""} keeps just "k1 _:_ TagA"; the later duplicate key loses.
                For Each sTemp As String In value
                    If Not sTemp = "" Then
                        ' StringSplitOptions.None keeps empty pieces, so "k1 _:_ " yields two
                        ' parts with an empty tag and "a _:_ b _:_ c" yields three; both fail the
                        ' check below.
                        Dim keyAndTagStrings() As String = sTemp.Split(New String() {" _:_ "}, StringSplitOptions.None)
                        If keyAndTagStrings.Length = 2 AndAlso Not keyAndTagStrings(0) = "" AndAlso Not keyAndTagStrings(1) = "" Then
                            ' The dictionary only detects repeated keys; the tag values stored in
                            ' it are not read afterwards.
                            If Not checkDict.ContainsKey(keyAndTagStrings(0)) Then
                                checkDict.Add(keyAndTagStrings(0), keyAndTagStrings(1))
                                ' The entry is kept exactly as given rather than reassembled from
                                ' its parts.
                                tempStringList.Add(sTemp)
                            End If
                        End If
                    End If
                Next

                ' Starting from no stored list, any valid entry asks for a rebuild; the source
                ' check is left to the final call.
                If m_KeysAndTags Is Nothing Then
                    If tempStringList.Count > 0 Then
                        needsToBeRecalc = True
                    End If
                Else
                    ' Against an existing list the comparison is positional, so the same pairs in
                    ' a new order also count as a change. Only a JSON source compares at all.
                    If m_ParameterSource = ParameterSourceType.JSON Then
                        If Not tempStringList.Count = m_KeysAndTags.Length Then
                            needsToBeRecalc = True
                        Else
                            For idx1 As Integer = 0 To tempStringList.Count - 1
                                If Not tempStringList(idx1) = m_KeysAndTags(idx1) Then
                                    needsToBeRecalc = True
                                End If
                            Next
                        End If
                    End If
                End If

                ' An input whose entries are all rejected ends in the same Nothing state as
                ' assigning Nothing.
                If tempStringList.Count = 0 Then
                    m_KeysAndTags = Nothing
                Else
                    m_KeysAndTags = tempStringList.ToArray
                End If

            End If

            If isValueParam Then
                ' The field is posted as stored, so an empty list goes out as Nothing rather than
                ' as the getter's empty array.
                If CheckForNeedsPosting("KeysAndTags") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".KeysAndTags", m_KeysAndTags, m_CommonTime, True, 192)
            End If

            ' Only a JSON-sourced parameter rebuilds; for other sources the filtered list is just
            ' stored and posted.
            If needsToBeRecalc And m_ParameterSource = ParameterSourceType.JSON Then SetupJSONCalc()

        End Set
    End Property

    ''' <summary>
    ''' The acknowledge-enable flag lives in the alarm object; without one it reads False.
    ''' </summary>
    Public Property EnableAlarmAck As Boolean
        Get
            If m_ParameterAlarm Is Nothing Then
                Return False
            Else
                Return m_ParameterAlarm.m_EnableAlarmAck
            End If
        End Get
        Set(value As Boolean)
            If Not m_ParameterAlarm Is Nothing Then
                m_ParameterAlarm.m_EnableAlarmAck = value
            Else
                ' An alarm object is created only to hold True; assigning False with no object
                ' stores nothing. The new value goes in the seventh argument, where AlarmAckGroups
                ' passes False, and the other arguments are fixed defaults.
                If value Then
                    'If havent already created an object with default settings we need to
                    m_ParameterAlarm = New ClassParameterAlarm(False, _
                                                               False, _
                                                               0, _
                                                               "", _
                                                               0, _
                                                               0, _
                                                               value, _
                                                               "", _
                                                               "", _
                                                               0, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               Date.MinValue, _
                                                               Date.MinValue, _
                                                               False, _
                                                               "", _
                                                               0, _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               False, _
                                                               False)
                End If
            End If
            ' The posted value is read back from the alarm object, so it shows what was actually
            ' stored, and False when no object exists.
            Dim valueToUse As Boolean
            If m_ParameterAlarm Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterAlarm.m_EnableAlarmAck
            End If

            If isValueParam Then
                ' The client tag suffix is "AcknowledgeAlarmsEnable", not the property name.
                If CheckForNeedsPosting("AcknowledgeAlarmsEnable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".AcknowledgeAlarmsEnable", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Lets other code mirror any named setting with its own value and timestamp instead of
    ''' m_CommonTime, under the same value-parameter and CheckForNeedsPosting gates the properties
    ''' use.
    ''' </summary>
    Friend Sub PostClientValueFromTag(ByVal localParameterName As String, ByVal localValueToSend As Object, ByVal localTimeToSend As DateTime)
        If isValueParam Then
            If CheckForNeedsPosting(localParameterName) Then OASClientTags.UpdateClientTagData(m_FullTagPath & "." & localParameterName, localValueToSend, localTimeToSend, True, 192)
        End If
    End Sub

    ''' <summary>
    ''' The acknowledge group list also lives in the alarm object; without one it reads as an empty
    ''' string.
    ''' </summary>
    Public Property AlarmAckGroups As String
        Get
            If m_ParameterAlarm Is Nothing Then
                Return ""
            Else
                Return m_ParameterAlarm.m_AlarmAckGroups
            End If
        End Get
        Set(value As String)
            If Not m_ParameterAlarm Is Nothing Then
                m_ParameterAlarm.m_AlarmAckGroups = value
            Else
                ' A non-empty list creates the alarm object with the list in the eighth argument,
                ' where EnableAlarmAck passes an empty string; an empty list with no object stores
                ' nothing.
                If Not value = "" Then
                    'If havent already created an object with default settings we need to
                    m_ParameterAlarm = New ClassParameterAlarm(False, _
                                                               False, _
                                                               0, _
                                                               "", _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               value, _
                                                               "", _
                                                               0, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               Date.MinValue, _
                                                               Date.MinValue, _
                                                               False, _
                                                               "", _
                                                               0, _
                                                               "", _
                                                               "", _
                                                               "", _
                                                               False, _
                                                               False)
                End If
            End If
            Dim valueToUse As String
            If m_ParameterAlarm Is Nothing Then
                valueToUse = ""
            Else
                valueToUse = m_ParameterAlarm.m_AlarmAckGroups
            End If

            If isValueParam Then
                ' Posted under "AcknowledgeAlarmsGroups" and read back from the alarm object, so
                ' an absent object posts an empty string.
                If CheckForNeedsPosting("AcknowledgeAlarmsGroups") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".AcknowledgeAlarmsGroups", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property


    ''' <summary>
    ''' Enabling creates the totalizer if needed; disabling an existing enabled totalizer resets its
    ''' running total to the initial value and posts the reset figures.
    ''' </summary>
    Public Property Total_Enable As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return False
            Else
                Return m_ParameterTotal.m_Enable
            End If
        End Get
        Set(value As Boolean)
            ' Marks a real change: an existing totalizer whose flag flips, or a new totalizer
            ' created to hold True.
            Dim didEnableSucceed As Boolean = False
            If Not m_ParameterTotal Is Nothing Then
                If Not m_ParameterTotal.m_Enable = value Then
                    didEnableSucceed = True
                End If
                m_ParameterTotal.m_Enable = value
            Else
                ' With no totalizer only True creates one; False keeps the absent state, which
                ' already reads as disabled.
                If value Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(value, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                    didEnableSucceed = True
                End If
            End If

            ' A new totalizer is only ever created with True here, so the reset branch below runs
            ' only when an existing totalizer goes from enabled to disabled.
            If didEnableSucceed Then
                If Not value Then
                    'Then negate the totalizer.
                    m_ParameterTotal.Total = m_ParameterTotal.m_Initial

                    ' The reset total is stamped with m_CommonTime and the sample count restarts
                    ' at zero. Example: a Total of 5.0 with an Initial of 2.0 becomes 2.0 with 0
                    ' samples.
                    m_ParameterTotal.TotalTimestamp = m_CommonTime
                    m_ParameterTotal.TotalSamples = 0

                    'Now Post everything client side.
                    If CheckForNeedsPosting("Total") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total", m_ParameterTotal.Total, m_CommonTime, True, 192)
                    ' These result posts are not limited to value parameters, unlike the setting
                    ' post at the end of this setter.
                    If CheckForNeedsPosting("TotalSamples") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".TotalSamples", m_ParameterTotal.TotalSamples, m_CommonTime, True, 192)
                    ' TotalSamples was just set to 0, so the average posted here is 0.0; the
                    ' sample-count guard keeps the division from running on zero.
                    If CheckForNeedsPosting("TotalAverage") Then
                        Dim localAverage As Double = 0.0
                        If m_ParameterTotal.TotalSamples > 0 Then localAverage = m_ParameterTotal.Total / m_ParameterTotal.TotalSamples
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".TotalAverage", localAverage, m_CommonTime, True, 192)
                    End If

                End If
            End If

            ' Read back from the totalizer so an absent one posts False, matching the getter.
            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterTotal.m_Enable
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Enable") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Enable", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' An absent totalizer reads as active, so True is the default here, unlike the other Boolean
    ''' totalizer settings.
    ''' </summary>
    Public Property Total_Active As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return True
            Else
                Return m_ParameterTotal.m_Active
            End If
        End Get
        Set(value As Boolean)
            ' The effective state is recomputed only when the configured flag really changes and
            ' activity is not driven by a tag, meaning tag control is off or no tag name is set.
            Dim didActiveSucceed As Boolean = False
            If Not m_ParameterTotal Is Nothing Then
                If Not m_ParameterTotal.m_Active = value AndAlso (Not m_ParameterTotal.m_Active_By_Tag Or m_ParameterTotal.m_Active_Tag = "") Then
                    didActiveSucceed = True
                End If
                ' The configured flag is stored even while a tag drives activity, so it takes
                ' effect later when that tag control is switched off or its name cleared.
                m_ParameterTotal.m_Active = value
            Else
                ' With no totalizer only False creates one, since True is what an absent totalizer
                ' already reports; the value goes in the second argument.
                If value = False Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               value, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                    didActiveSucceed = True
                End If
            End If

            ' IsActive, the state in effect, follows the configured flag; going inactive clears
            ' Last_Sample_Time_Set, the same flag Total_Sample_Rate checks before moving
            ' Last_Sample_Time.
            If didActiveSucceed Then
                m_ParameterTotal.IsActive = m_ParameterTotal.m_Active
                If Not m_ParameterTotal.IsActive Then m_ParameterTotal.Last_Sample_Time_Set = False
            End If

            ' An absent totalizer posts True, matching the getter's default.
            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = True
            Else
                valueToUse = m_ParameterTotal.m_Active
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Active") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Active", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Turning tag control off hands the effective activity back to the configured Total_Active
    ''' value.
    ''' </summary>
    Public Property Total_Active_By_Tag As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return False
            Else
                Return m_ParameterTotal.m_Active_By_Tag
            End If
        End Get
        Set(value As Boolean)
            ' Only a switch from True to False on an existing totalizer counts; turning tag
            ' control on leaves IsActive as it is, and creating a totalizer with True does not
            ' mark a change.
            Dim didActiveByTagSucceed As Boolean = False
            If Not m_ParameterTotal Is Nothing Then
                If Not m_ParameterTotal.m_Active_By_Tag = value AndAlso Not value = True Then
                    didActiveByTagSucceed = True
                End If
                m_ParameterTotal.m_Active_By_Tag = value
            Else
                If value = True Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               value, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If

            ' Same recomputation as in Total_Active, so the configured flag stored earlier now
            ' applies.
            If didActiveByTagSucceed Then
                m_ParameterTotal.IsActive = m_ParameterTotal.m_Active
                If Not m_ParameterTotal.IsActive Then m_ParameterTotal.Last_Sample_Time_Set = False
            End If

            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterTotal.m_Active_By_Tag
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Active_By_Tag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Active_By_Tag", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Clearing the activity tag name also hands the effective state back to the configured flag.
    ''' </summary>
    Public Property Total_Active_Tag As String
        Get
            If m_ParameterTotal Is Nothing Then
                Return ""
            Else
                Return m_ParameterTotal.m_Active_Tag
            End If
        End Get
        Set(value As String)
            ' Only a change to an empty name counts. Example: "TagX" to "" recomputes IsActive
            ' from m_Active, while "TagX" to "TagY" only stores the name.
            Dim didActiveTagSucceed As Boolean = False
            If Not m_ParameterTotal Is Nothing Then
                If Not m_ParameterTotal.m_Active_Tag = value AndAlso value = "" Then
                    didActiveTagSucceed = True
                End If
                m_ParameterTotal.m_Active_Tag = value
            Else
                ' A non-empty name creates the totalizer with the name in the fourth argument.
                If Not value = "" Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               value, _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If

            If didActiveTagSucceed Then
                m_ParameterTotal.IsActive = m_ParameterTotal.m_Active
                If Not m_ParameterTotal.IsActive Then m_ParameterTotal.Last_Sample_Time_Set = False
            End If

            Dim valueToUse As String
            If m_ParameterTotal Is Nothing Then
                valueToUse = ""
            Else
                valueToUse = m_ParameterTotal.m_Active_Tag
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Active_Tag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Active_Tag", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Changing the sample rate on a totalizer that already has a last sample time moves that time
    ''' to a base date computed for the new rate.
    ''' </summary>
    Public Property Total_Sample_Rate As Integer
        Get
            If m_ParameterTotal Is Nothing Then
                Return 1
            Else
                Return m_ParameterTotal.m_Sample_Rate
            End If
        End Get
        Set(value As Integer)
            ' Rates below 1 are raised to 1, so 0 or -5 are stored as 1, the same value an absent
            ' totalizer reports.
            If value < 1 Then value = 1
            If Not m_ParameterTotal Is Nothing Then
                ' An unchanged rate skips the base-date work; the assignment below still runs.
                If Not m_ParameterTotal.m_Sample_Rate = value Then
                    If m_ParameterTotal.Last_Sample_Time_Set Then
                        'The sample rate changes on the fly while a last sample time is already known.
                        '   Clearing it would lose the sample that records the 'Last_Sample_Time', which a
                        '   rate based totalizer needs for the time delta, so the base date is recalculated instead.

                        Dim rightNow As DateTime = DateTime.UtcNow
                        ' GetBaseDate receives the current UTC time and the new rate, and its
                        ' result replaces Last_Sample_Time while Last_Sample_Time_Set stays True.
                        Dim newBaseDateTime As DateTime = GetBaseDate(rightNow, value)
                        m_ParameterTotal.Last_Sample_Time = newBaseDateTime

                    End If
                End If
                m_ParameterTotal.m_Sample_Rate = value
            Else
                ' Only a rate other than 1 creates a totalizer, with the rate in the fifth
                ' argument.
                If Not value = 1 Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               value, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If
            Dim valueToUse As Integer
            If m_ParameterTotal Is Nothing Then
                valueToUse = 1
            Else
                valueToUse = m_ParameterTotal.m_Sample_Rate
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Sample_Rate") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Sample_Rate", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property

    ''' <summary>
    ''' The configured gain is kept in m_Gain; the gain in effect, Gain, follows it unless a gain
    ''' tag supplies it.
    ''' </summary>
    Public Property Total_Gain As Double
        Get
            If m_ParameterTotal Is Nothing Then
                Return 1.0
            Else
                Return m_ParameterTotal.m_Gain
            End If
        End Get
        Set(value As Double)
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Gain = value
            Else
                ' The comparison is exact, so only a gain of exactly 1.0 avoids creating the
                ' totalizer; the value goes in the sixth argument.
                If Not value = 1.0 Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               value, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If


            Dim valueToUse As Double
            If m_ParameterTotal Is Nothing Then
                valueToUse = 1.0
            Else
                valueToUse = m_ParameterTotal.m_Gain
                ' Gain is refreshed on every assignment when tag control is off or no gain tag
                ' name is set, including right after the totalizer was created above, and Gain_Set
                ' is raised with it.
                If Not m_ParameterTotal.m_Gain_By_Tag OrElse m_ParameterTotal.m_Gain_Tag = "" Then
                    m_ParameterTotal.Gain = m_ParameterTotal.m_Gain
                    m_ParameterTotal.Gain_Set = True
                End If
            End If

            If isValueParam Then
                ' The configured m_Gain is posted, not the gain in effect.
                If CheckForNeedsPosting("Total_Gain") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Gain", valueToUse, m_CommonTime, True, 192)
            End If


        End Set
    End Property
    ''' <summary>
    ''' Turning gain tag control off makes the configured m_Gain the gain in effect again.
    ''' </summary>
    Public Property Total_Gain_By_Tag As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return False
            Else
                Return m_ParameterTotal.m_Gain_By_Tag
            End If
        End Get
        Set(value As Boolean)
            Dim changedGainByTagType As Boolean = False
            If Not m_ParameterTotal Is Nothing Then
                ' Only True to False on an existing totalizer counts; creating one, or turning tag
                ' control on, leaves Gain alone.
                If Not m_ParameterTotal.m_Gain_By_Tag = value AndAlso Not value = True Then
                    changedGainByTagType = True
                End If
                m_ParameterTotal.m_Gain_By_Tag = value
            Else
                If value Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               value, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If


            ' Copies the configured gain into the gain in effect once tag control has been
            ' dropped.
            If changedGainByTagType Then
                m_ParameterTotal.Gain = m_ParameterTotal.m_Gain
                m_ParameterTotal.Gain_Set = True

            End If

            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterTotal.m_Gain_By_Tag
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Gain_By_Tag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Gain_By_Tag", valueToUse, m_CommonTime, True, 192)
            End If


        End Set
    End Property
    ''' <summary>
    ''' Clearing the gain tag name also returns the gain in effect to m_Gain.
    ''' </summary>
    Public Property Total_Gain_Tag As String
        Get
            If m_ParameterTotal Is Nothing Then
                Return ""
            Else
                Return m_ParameterTotal.m_Gain_Tag
            End If
        End Get
        Set(value As String)
            Dim didGainTagTypeChange As Boolean = False

            If Not m_ParameterTotal Is Nothing Then
                ' Only a change to an empty name counts. Example: "GainTag" to "" sets Gain from
                ' m_Gain, while renaming to another tag only stores the name.
                If Not m_ParameterTotal.m_Gain_Tag = value AndAlso value = "" Then
                    didGainTagTypeChange = True
                End If
                m_ParameterTotal.m_Gain_Tag = value
            Else
                ' A non-empty name creates the totalizer with the name in the eighth argument.
                If Not value = "" Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               value, _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If


            If didGainTagTypeChange Then
                m_ParameterTotal.Gain = m_ParameterTotal.m_Gain
                m_ParameterTotal.Gain_Set = True
            End If


            Dim valueToUse As String
            If m_ParameterTotal Is Nothing Then
                valueToUse = ""
            Else
                valueToUse = m_ParameterTotal.m_Gain_Tag
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Gain_Tag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Gain_Tag", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property


    ''' <summary>
    ''' The initial value takes effect later: it is what Total_Enable resets the running total to
    ''' when an enabled totalizer is disabled, and setting it does not change the current Total.
    ''' </summary>
    Public Property Total_Initial As Double
        Get
            If m_ParameterTotal Is Nothing Then
                Return 0.0
            Else
                Return m_ParameterTotal.m_Initial
            End If
        End Get
        Set(value As Double)
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Initial = value

            Else
                ' The comparison is exact, so only 0.0 avoids creating the totalizer; the value
                ' goes in the ninth argument.
                If Not value = 0.0 Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               value, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If


            Dim valueToUse As Double
            If m_ParameterTotal Is Nothing Then
                valueToUse = 0.0
            Else
                valueToUse = m_ParameterTotal.m_Initial
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Initial") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Initial", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' The daily reset flag is only stored and mirrored here; nothing in these setters acts on it.
    ''' A True value with no totalizer creates one with the flag in the tenth argument.
    ''' </summary>
    Public Property Total_Reset_Daily As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return False
            Else
                Return m_ParameterTotal.m_Reset_Daily
            End If
        End Get
        Set(value As Boolean)
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Reset_Daily = value
            Else
                If value Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               value, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If

            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterTotal.m_Reset_Daily
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Reset_Daily") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Reset_Daily", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' The monthly reset flag is likewise only stored and mirrored; True with no totalizer creates
    ''' one with the flag in the eleventh argument.
    ''' </summary>
    Public Property Total_Reset_Monthly As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return False
            Else
                Return m_ParameterTotal.m_Reset_Monthly
            End If
        End Get
        Set(value As Boolean)
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Reset_Monthly = value
            Else
                If value Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               value, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If

            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterTotal.m_Reset_Monthly
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Reset_Monthly") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Reset_Monthly", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Reset hour kept within 0 to 23; an absent totalizer reads 0.
    ''' </summary>
    Public Property Total_Reset_Hour As Integer
        Get
            If m_ParameterTotal Is Nothing Then
                Return 0
            Else
                Return m_ParameterTotal.m_Reset_Hour
            End If
        End Get
        Set(value As Integer)

            ' Out-of-range hours fall back to 0 rather than to the nearest bound. Example: 25 and
            ' -3 both become 0, while 23 stays 23.
            If value < 0 Then value = 0
            If value > 23 Then value = 0
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Reset_Hour = value
            Else
                ' Only a non-zero hour creates the totalizer, with the hour in the twelfth
                ' argument.
                If Not value = 0 Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               value, _
                                                               0, _
                                                               False, _
                                                               "")
                End If
            End If

            Dim valueToUse As Integer
            If m_ParameterTotal Is Nothing Then
                valueToUse = 0
            Else
                valueToUse = m_ParameterTotal.m_Reset_Hour
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Reset_Hour") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Reset_Hour", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' Reset minute kept within 0 to 59; an absent totalizer reads 0.
    ''' </summary>
    Public Property Total_Reset_Minute As Integer
        Get
            If m_ParameterTotal Is Nothing Then
                Return 0
            Else
                Return m_ParameterTotal.m_Reset_Minute
            End If
        End Get
        Set(value As Integer)

            ' Out-of-range minutes also fall back to 0: 60 and -1 become 0, while 59 stays 59.
            If value < 0 Then value = 0
            If value > 59 Then value = 0
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Reset_Minute = value
            Else
                ' Only a non-zero minute creates the totalizer, with the minute in the thirteenth
                ' argument.
                If Not value = 0 Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               value, _
                                                               False, _
                                                               "")
                End If
            End If

            Dim valueToUse As Integer
            If m_ParameterTotal Is Nothing Then
                valueToUse = 0
            Else
                valueToUse = m_ParameterTotal.m_Reset_Minute
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Reset_Minute") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Reset_Minute", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' The reset-by-tag flag is only stored and mirrored; unlike the gain and activity tag settings
    ''' it triggers no recomputation here. True with no totalizer creates one with the flag in the
    ''' fourteenth argument.
    ''' </summary>
    Public Property Total_Reset_By_Tag As Boolean
        Get
            If m_ParameterTotal Is Nothing Then
                Return False
            Else
                Return m_ParameterTotal.m_Reset_By_Tag
            End If
        End Get
        Set(value As Boolean)
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Reset_By_Tag = value
            Else
                If value Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               value, _
                                                               "")
                End If
            End If

            Dim valueToUse As Boolean
            If m_ParameterTotal Is Nothing Then
                valueToUse = False
            Else
                valueToUse = m_ParameterTotal.m_Reset_By_Tag
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Reset_By_Tag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Reset_By_Tag", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property
    ''' <summary>
    ''' The reset tag name is only stored and mirrored; a non-empty name with no totalizer creates
    ''' one with the name in the fifteenth and last argument.
    ''' </summary>
    Public Property Total_Reset_Tag As String
        Get
            If m_ParameterTotal Is Nothing Then
                Return ""
            Else
                Return m_ParameterTotal.m_Reset_Tag
            End If
        End Get
        Set(value As String)
            If Not m_ParameterTotal Is Nothing Then
                m_ParameterTotal.m_Reset_Tag = value
            Else
                If Not value = "" Then
                    'If havent already created a totalizer with default settings we need to
                    m_ParameterTotal = New ClassParameterTotal(False, _
                                                               True, _
                                                               False, _
                                                               "", _
                                                               1, _
                                                               1.0, _
                                                               False, _
                                                               "", _
                                                               0.0, _
                                                               False, _
                                                               False, _
                                                               0, _
                                                               0, _
                                                               False, _
                                                               value)
                End If
            End If

            Dim valueToUse As String
            If m_ParameterTotal Is Nothing Then
                valueToUse = ""
            Else
                valueToUse = m_ParameterTotal.m_Reset_Tag
            End If

            If isValueParam Then
                If CheckForNeedsPosting("Total_Reset_Tag") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Total_Reset_Tag", valueToUse, m_CommonTime, True, 192)
            End If

        End Set
    End Property

End Class
