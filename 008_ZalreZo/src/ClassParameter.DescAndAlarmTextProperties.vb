' These properties hold a parameter's description, alarm text mode, trend flag, UDP client item
' and timestamp offset. Each setter stores the new value and then publishes it as a client tag
' whose suffix depends on the parameter's role flag. A post happens only when CheckForNeedsPosting
' approves that tag name, and it goes through OASClientTags.UpdateClientTagData under
' m_FullTagPath with m_CommonTime. The Desc and SetAlarmText setters both rebuild AlarmTextToUse
' from m_Desc, the mode held in m_ParameterAlarm and the last dynamic alarm text, then pass it to
' UpdateAlarmTextToUse. AlarmText reads AlarmTextToUse back and adds the true or false suffix
' chosen by the current Value.
Imports BrateRa
Imports System.Text.Json
Imports MongoDB.Bson
Imports ZalreZo.BrilaRel
Imports MongoDB.Driver
Imports System.Xml.Serialization

Partial Class ClassParameter

    Implements System.Runtime.Serialization.ISerializable

#Region "Variable Declarations"


#End Region

#Region "Properties"

    ''' <summary>
    ''' UDPClientItem stores the item, then publishes it under a tag name that depends on which role
    ''' flag this parameter carries.
    ''' </summary>
    Public Property UDPClientItem As String
        Get

            Return m_UDPClientItem

        End Get
        Set(ByVal Value As String)
            m_UDPClientItem = Value

            ' The role flags are tested in a fixed order in one ElseIf chain, so only the first
            ' true flag posts. If no flag is set, the value is stored but nothing is posted.
            If isValueParam = True Then
                If CheckForNeedsPosting("UDPClientTag") = True Then
                    ' Each branch posts the stored value under m_FullTagPath plus a role suffix,
                    ' stamped with m_CommonTime. For example, a high alarm parameter with path
                    ' "Tank1" posts to "Tank1.HighAlarmUDPClientTag".
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".UDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmUDPClientTag") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmUDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmUDPClientTag") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmUDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmUDPClientTag") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmUDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmUDPClientTag") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmUDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmUDPClientTag") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmUDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmUDPClientTag") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmUDPClientTag", m_UDPClientItem, m_CommonTime, True, 192)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' IsTrendPoint publishes the flag like the other setters and also asks the parent tag to
    ''' rebuild its trend setup when the flag really changes.
    ''' </summary>
    Public Property IsTrendPoint As Boolean
        Get

            Return m_IsTrendPoint

        End Get
        Set(ByVal Value As Boolean)

            ' testValue is captured before the field is overwritten, because afterwards the old
            ' value is lost and a real change could no longer be told apart from a repeat
            ' assignment.
            Dim testValue As Boolean = False
            If m_IsTrendPoint <> Value Then
                testValue = True
            End If

            m_IsTrendPoint = Value

            If isValueParam = True Then
                If CheckForNeedsPosting("TrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".TrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            ElseIf isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTrendPoint") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTrendPoint", m_IsTrendPoint, m_CommonTime, True, 192)
                End If
            End If

            ' The parent's rebuild runs only after the post, and only on a change. Assigning True
            ' twice in a row calls SetupStatusTrendParmeters once, with this parameter's
            ' m_ParameterType.
            If testValue = True Then
                m_ParentTag.SetupStatusTrendParmeters(m_ParameterType)
            End If

        End Set
    End Property

    ''' <summary>
    ''' TimeStampOffsetHours has no branch for a value parameter, so in that role the offset is
    ''' stored but not posted. The tag names drop the "Hours" ending, for example
    ''' "HighAlarmTimeStampOffset".
    ''' </summary>
    Public Property TimeStampOffsetHours As Integer
        Get

            Return m_TimeStampOffsetHours

        End Get
        Set(ByVal Value As Integer)


            m_TimeStampOffsetHours = Value

            If isHighHighParam = True Then
                If CheckForNeedsPosting("HighHighAlarmTimeStampOffset") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeStampOffset", m_TimeStampOffsetHours, m_CommonTime, True, 192)
                End If
            ElseIf isHighParam = True Then
                If CheckForNeedsPosting("HighAlarmTimeStampOffset") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeStampOffset", m_TimeStampOffsetHours, m_CommonTime, True, 192)
                End If
            ElseIf isLowParam = True Then
                If CheckForNeedsPosting("LowAlarmTimeStampOffset") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeStampOffset", m_TimeStampOffsetHours, m_CommonTime, True, 192)
                End If
            ElseIf isLowLowParam = True Then
                If CheckForNeedsPosting("LowLowAlarmTimeStampOffset") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeStampOffset", m_TimeStampOffsetHours, m_CommonTime, True, 192)
                End If
            ElseIf isDigitalParam = True Then
                If CheckForNeedsPosting("DigitalAlarmTimeStampOffset") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeStampOffset", m_TimeStampOffsetHours, m_CommonTime, True, 192)
                End If
            ElseIf isROCParam = True Then
                If CheckForNeedsPosting("ROCAlarmTimeStampOffset") = True Then
                    OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeStampOffset", m_TimeStampOffsetHours, m_CommonTime, True, 192)
                End If
            End If
        End Set

    End Property


    ''' <summary>
    ''' AlarmText derives the display text from AlarmTextToUse, which the Desc and SetAlarmText
    ''' setters maintain, plus a suffix picked by the current Value.
    ''' </summary>
    Public ReadOnly Property AlarmText As String
        Get
            'This returns the alarm text based on the Value.

            Dim myAlarmText As String

            ' If AlarmTextToUse has not been set yet, an empty string is returned whatever Value
            ' is.
            If AlarmTextToUse Is Nothing Then

                myAlarmText = ""

            Else


                ' CBool(Value) chooses between the true and false suffixes. A suffix is joined
                ' with one space only when it is non-empty. For example, "Pump fault" with
                ' DigitalAlarmTextAppendTrue "ON" gives "Pump fault ON", while an empty suffix
                ' leaves "Pump fault".
                If CBool(Value) Then
                    If DigitalAlarmTextAppendTrue <> "" Then
                        myAlarmText = AlarmTextToUse & " " & DigitalAlarmTextAppendTrue

                    Else
                        myAlarmText = AlarmTextToUse
                    End If
                Else
                    If DigitalAlarmTextAppendFalse <> "" Then
                        myAlarmText = AlarmTextToUse & " " & DigitalAlarmTextAppendFalse

                        ' Only the false-with-suffix case is logged, and only when
                        ' m_LogTransactionsAlarmLog is on. The entry records the result and both
                        ' of its inputs.
                        If m_LogTransactionsAlarmLog = True Then
                            LogTransaction("Tracking DigitalAlarmTextAppendFalse: Case 01:" + vbCrLf +
                                       "localAlarmText: " & myAlarmText & vbCrLf &
                                       "AlarmTextToUse: " & AlarmTextToUse & vbCrLf &
                                       "DigitalAlarmTextAppendFalse: " & DigitalAlarmTextAppendFalse)
                        End If
                    Else
                        myAlarmText = AlarmTextToUse
                    End If

                End If

            End If

            Return myAlarmText

        End Get

    End Property


    ''' <summary>
    ''' Desc publishes the description under the role's tag name, then recomputes AlarmTextToUse
    ''' according to the alarm text mode.
    ''' </summary>
    Public Property Desc As String

        Get

            Return m_Desc

        End Get
        Set(ByVal Value As String)

            ' m_Desc is assigned before anything that can fail. An exception thrown while posting
            ' or rebuilding the alarm text therefore leaves the new description stored; the
            ' exception is caught below and only logged.
            Try

                m_Desc = Value

                ' A value parameter posts its description as "Description". Each alarm role posts
                ' the same string as that alarm's text tag, for example "HighAlarmText", so for
                ' alarm roles Desc is the alarm text.
                If isValueParam = True Then
                    If CheckForNeedsPosting("Description") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".Description", m_Desc, m_CommonTime, True, 192)
                    End If
                ElseIf isHighHighParam = True Then
                    If CheckForNeedsPosting("HighHighAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmText", m_Desc, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam = True Then
                    If CheckForNeedsPosting("HighAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmText", m_Desc, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam = True Then
                    If CheckForNeedsPosting("LowAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmText", m_Desc, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam = True Then
                    If CheckForNeedsPosting("LowLowAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmText", m_Desc, m_CommonTime, True, 192)
                    End If

                ElseIf isDigitalParam = True Then
                    If CheckForNeedsPosting("DigitalAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmText", m_Desc, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam = True Then
                    If CheckForNeedsPosting("ROCAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmText", m_Desc, m_CommonTime, True, 192)
                    End If
                End If

                ' With no alarm object, the description is always the alarm text, provided it is
                ' not Nothing.
                If m_ParameterAlarm Is Nothing Then

                    'No Alarm so no matter what the Desc is put that into the display for the Alarm Text, No matter what.

                    If m_Desc IsNot Nothing Then
                        AlarmTextToUse = m_Desc

                        ' RemoveCRLFFromAlarms replaces CR and LF with a space each, one at a
                        ' time. So "Line1" CR LF "Line2" becomes "Line1  Line2", with two spaces.
                        If RemoveCRLFFromAlarms = True Then
                            AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                        End If

                        ' UpdateAlarmTextToUse receives the finished text, after newline handling.
                        UpdateAlarmTextToUse(AlarmTextToUse)

                    End If

                Else
                    ' Comparing the mode with False matches a mode value of zero, which is None.
                    ' So an alarm object in None mode also just uses m_Desc.
                    If m_ParameterAlarm.m_SetAlarmText = False Then

                        'The Desc can change but since we are setting it to false then only change the AlarmTextToUse to the new Desc, as per the old code.
                        'So only set the AlarmTextToUse to the new Desc if it is not already, or has already been modified with the Optional AlarmText via the 
                        'Dynamic Alarming Parameters.

                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc

                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If

                            UpdateAlarmTextToUse(AlarmTextToUse)

                        End If

                    Else

                        'The Desc can change and the Alarm Text is set to use the Desc, as is witht he old code, but the AlarmText might have been modified
                        'via the SetAlarmText Function.  If so then do not change the AlarmTextToUse.

                        If m_ParameterAlarm.m_SetAlarmTextTag = "" And (m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Preset Or m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Overwrite Or m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Append) Then

                            ' Preset, Overwrite or Append with an empty m_SetAlarmTextTag has no
                            ' source to combine with, so the plain description is used.
                            If m_Desc IsNot Nothing Then
                                AlarmTextToUse = m_Desc

                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If

                                UpdateAlarmTextToUse(AlarmTextToUse)

                            End If
                        ElseIf m_ParameterAlarm.m_SetAlarmTextCalculation = "" And (m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Calculation) Then
                            ' In the same way, Calculation with an empty m_SetAlarmTextCalculation
                            ' falls back to the plain description.
                            If m_Desc IsNot Nothing Then
                                AlarmTextToUse = m_Desc

                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If

                                UpdateAlarmTextToUse(AlarmTextToUse)

                            End If

                        Else

                            ' When a source is configured, the last dynamic text is combined only
                            ' after one has been received, as m_LastAlarmTextValueSet shows. Until
                            ' then the description is shown.
                            If m_ParameterAlarm.m_LastAlarmTextValueSet = True Then
                                ' Calculation and Overwrite replace the description, Append puts
                                ' the dynamic text after it and Preset puts it before, each joined
                                ' by one space. With m_Desc "High level" and last value "Tank 3",
                                ' Append gives "High level Tank 3" and Preset gives "Tank 3 High
                                ' level". If a needed piece is Nothing, AlarmTextToUse is left as
                                ' it was and is not republished.
                                Select Case m_ParameterAlarm.m_SetAlarmText
                                    Case SetAlarmTextTypes.Calculation
                                        If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case SetAlarmTextTypes.Append
                                        If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_Desc & " " & m_ParameterAlarm.m_LastAlarmTextValue

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case SetAlarmTextTypes.Overwrite
                                        If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case SetAlarmTextTypes.Preset
                                        If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue & " " & m_Desc

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)
                                        End If
                                    ' Any other mode value leaves AlarmTextToUse and its published
                                    ' copy unchanged.
                                    Case Else

                                End Select

                            Else
                                ' No dynamic text has arrived yet, so the description stands in
                                ' until one does.
                                If m_Desc IsNot Nothing Then
                                    AlarmTextToUse = m_Desc

                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If

                                    UpdateAlarmTextToUse(AlarmTextToUse)

                                End If

                            End If

                        End If

                    End If
                End If

            Catch ex As Exception
                If m_LogErrors = True Then
                    LogError("ClassParameter: Desc: Main Exception: " & ex.Message)
                End If

            End Try

        End Set

    End Property

    ''' <summary>
    ''' The members take the values 0 to 4 in declared order. The numeric Select Case blocks in
    ''' SetAlarmText depend on this order, so inserting or reordering members would change how
    ''' stored modes are read.
    ''' </summary>
    Public Enum SetAlarmTextTypes
        None
        Preset
        Overwrite
        Append
        Calculation
    End Enum

    ''' <summary>
    ''' SetAlarmText reads and writes the mode stored in m_ParameterAlarm. A parameter without an
    ''' alarm object reports None.
    ''' </summary>
    Public Property SetAlarmText As SetAlarmTextTypes
        Get

            If m_ParameterAlarm Is Nothing Then
                Return SetAlarmTextTypes.None

            Else

                ' The stored mode is mapped by number: 0 is None, 1 Preset, 2 Overwrite, 3 Append
                ' and 4 Calculation.
                Select Case m_ParameterAlarm.m_SetAlarmText

                    Case 0
                        Return SetAlarmTextTypes.None

                    Case 1
                        Return SetAlarmTextTypes.Preset

                    Case 2
                        Return SetAlarmTextTypes.Overwrite

                    Case 3
                        Return SetAlarmTextTypes.Append

                    Case 4
                        Return SetAlarmTextTypes.Calculation

                End Select
            End If

        End Get
        Set(ByVal Value As SetAlarmTextTypes)
            ' isNewAlarmTextCalculation is true only when entering Calculation from another mode
            ' or from no alarm object. This way SetupCalc(True) runs on entry, not on every repeat
            ' assignment of Calculation.
            Dim isNewAlarmTextCalculation As Boolean = False
            Dim Sendupdate As Boolean

            Try
                If Value = SetAlarmTextTypes.Calculation Then
                    If m_ParameterAlarm Is Nothing Then
                        isNewAlarmTextCalculation = True
                    ElseIf m_ParameterAlarm.m_SetAlarmText <> 4 Then
                        isNewAlarmTextCalculation = True
                    End If
                End If

                ' An existing alarm object gets the mode in place. Sendupdate marks that
                ' AlarmTextToUse must be recomputed further down.
                If m_ParameterAlarm IsNot Nothing Then
                    m_ParameterAlarm.m_SetAlarmText = Value
                    Sendupdate = True
                Else
                    If Value <> SetAlarmTextTypes.None Then
                        ' With no alarm object and a mode other than None, a ClassParameterAlarm
                        ' is created with Value among otherwise fixed arguments, so later reads of
                        ' the mode find an object.
                        m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", 0, 0, False, "", "", Value, False, 0, 0, 0, 0, False, DateTime.MinValue, DateTime.MinValue, False, "", 0, "", "", "", False, False)
                        Sendupdate = True
                    Else

                        ' Setting None without an alarm object creates nothing. The description is
                        ' applied directly here, and Sendupdate stays False, so the recompute
                        ' below is skipped.
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc

                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If

                            UpdateAlarmTextToUse(AlarmTextToUse)

                        End If

                    End If
                End If

                ' x holds the mode's name for posting. It is read back from m_ParameterAlarm
                ' rather than from Value, so it reflects what was actually stored.
                Dim x As String = ""
                If m_ParameterAlarm Is Nothing Then
                    x = "None"

                Else

                    Select Case m_ParameterAlarm.m_SetAlarmText

                        Case 0
                            x = "None"

                        Case 1
                            x = "Preset"

                        Case 2
                            x = "Overwrite"

                        Case 3
                            x = "Append"

                        Case 4
                            x = "Calculation"

                    End Select
                End If


                ' SetupCalc runs after the new mode is stored and before the mode name is posted.
                If isNewAlarmTextCalculation = True Then
                    SetupCalc(True)
                End If

                ' There is no value-parameter branch here, so the mode name is posted only for
                ' alarm roles, under tags such as "HighAlarmDynamicAlarmText".
                If isHighHighParam = True Then
                    If CheckForNeedsPosting("HighHighAlarmDynamicAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDynamicAlarmText", x, m_CommonTime, True, 192)
                    End If
                ElseIf isHighParam = True Then
                    If CheckForNeedsPosting("HighAlarmDynamicAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDynamicAlarmText", x, m_CommonTime, True, 192)
                    End If
                ElseIf isLowParam = True Then
                    If CheckForNeedsPosting("LowAlarmDynamicAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDynamicAlarmText", x, m_CommonTime, True, 192)
                    End If
                ElseIf isLowLowParam = True Then
                    If CheckForNeedsPosting("LowLowAlarmDynamicAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDynamicAlarmText", x, m_CommonTime, True, 192)
                    End If
                ElseIf isDigitalParam = True Then
                    If CheckForNeedsPosting("DigitalAlarmDynamicAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDynamicAlarmText", x, m_CommonTime, True, 192)
                    End If
                ElseIf isROCParam = True Then
                    If CheckForNeedsPosting("ROCAlarmDynamicAlarmText") = True Then
                        OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDynamicAlarmText", x, m_CommonTime, True, 192)
                    End If
                End If

                ' The recompute branches on the requested Value and applies the same rules as the
                ' Desc setter. Whenever Sendupdate is True, m_ParameterAlarm exists, because it
                ' was either present or created above.
                If Sendupdate = True Then
                    ' None means no dynamic text, so the description is shown as it is.
                    If Value = 0 Then
                        'No Alarm so no matter what the Desc is put that into the display for the Alarm Text, No matter what.

                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc

                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If

                            UpdateAlarmTextToUse(AlarmTextToUse)

                        End If

                    Else

                        ' A combining mode with no source tag has nothing to combine with yet, so
                        ' the description is used.
                        If m_ParameterAlarm.m_SetAlarmTextTag = "" And (Value = SetAlarmTextTypes.Append Or Value = SetAlarmTextTypes.Overwrite Or Value = SetAlarmTextTypes.Preset) Then
                            'The Desc can change but since we are setting it to false then only change the AlarmTextToUse to the new Desc, as per the old code.
                            'So only set the AlarmTextToUse to the new Desc if it is not already, or has already been modified with the Optional AlarmText via the 
                            'Dynamic Alarming Parameters.
                            If m_Desc IsNot Nothing Then
                                AlarmTextToUse = m_Desc

                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If

                                UpdateAlarmTextToUse(AlarmTextToUse)

                            End If
                        ElseIf m_ParameterAlarm.m_SetAlarmTextCalculation = "" And Value = SetAlarmTextTypes.Calculation Then
                            ' Calculation without a calculation string also falls back to the
                            ' description.
                            If m_Desc IsNot Nothing Then
                                AlarmTextToUse = m_Desc

                                If RemoveCRLFFromAlarms = True Then
                                    AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                End If

                                UpdateAlarmTextToUse(AlarmTextToUse)

                            End If

                        Else

                            ' Once dynamic text has been received, switching modes immediately
                            ' applies the new rule. For example, going from Append to Preset turns
                            ' "High level Tank 3" into "Tank 3 High level".
                            If m_ParameterAlarm.m_LastAlarmTextValueSet = True Then
                                Select Case Value
                                    Case SetAlarmTextTypes.Calculation
                                        If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case SetAlarmTextTypes.Append
                                        If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_Desc & " " & m_ParameterAlarm.m_LastAlarmTextValue

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case SetAlarmTextTypes.Overwrite
                                        If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case SetAlarmTextTypes.Preset
                                        If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                            AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue & " " & m_Desc

                                            If RemoveCRLFFromAlarms = True Then
                                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                            End If

                                            UpdateAlarmTextToUse(AlarmTextToUse)

                                        End If
                                    Case Else

                                End Select

                            Else
                                ' No dynamic text yet, so the description stands in.
                                If m_Desc IsNot Nothing Then
                                    AlarmTextToUse = m_Desc

                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If

                                    UpdateAlarmTextToUse(AlarmTextToUse)

                                End If

                            End If

                        End If

                    End If
                End If

            Catch ex As Exception
                ' Any failure while storing, posting or recomputing is swallowed here and logged
                ' only when m_LogErrors is on, so callers see no exception.
                If m_LogErrors = True Then
                    LogError("ClassParameter: SetAlarmText: Main Exception: " & ex.Message)
                End If

            End Try

        End Set
    End Property

#End Region


End Class
