' Alarm-text and metadata properties of ClassParameter keep their values either in the class's own
' fields or in helper objects (m_ParameterAlarm, m_ParameterTimeOnAndCount). Those helper objects
' are created only when a non-empty or True value first arrives, so the getters fall back to "" or
' False while they are absent. After storing, each setter copies the value to a client tag at
' m_FullTagPath plus a dot plus a suffix. The suffix depends on the first role flag that is set
' (isValueParam, isHighHighParam and so on), and CheckForNeedsPosting, checked with that same
' suffix, decides whether the post happens. The alarm-text tag and calculation setters then also
' rebuild AlarmTextToUse from m_Desc and the cached m_LastAlarmTextValue, following the alarm's
' SetAlarmText mode, and pass the result to UpdateAlarmTextToUse. Every post uses m_CommonTime as
' its timestamp and the DoNotPostToClients write type.
Imports CallaTec
Imports BrateRa

Imports System.Linq.Expressions
Imports System.Math
Imports NModbus.Device

Partial Friend Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

    ''' <summary>
    ''' Gets or sets the tag consulted for dynamic alarm text. The getter returns "" both when no
    ''' alarm object exists and when the stored tag is blank, so callers cannot tell those two
    ''' states apart.
    ''' </summary>
    Public Property SetAlarmTextTag As String
        Get
            If m_ParameterAlarm Is Nothing Then Return ""
            Return m_ParameterAlarm.m_SetAlarmTextTag
        End Get
        Set(value As String)
            ' bChanged becomes True only when the value was stored on an alarm object, either an
            ' existing one or one just created. It gates the AlarmTextToUse rebuild further down,
            ' so a blank value on a parameter with no alarm object only takes the plain m_Desc
            ' fallback.
            Dim bChanged As Boolean
            Try

                ' An existing alarm object accepts any value, including "". Clearing the tag
                ' therefore still counts as a change, and in Preset, Append or Overwrite mode it
                ' later falls into the no-tag branch that resets the text to m_Desc.
                If m_ParameterAlarm IsNot Nothing Then
                    m_ParameterAlarm.m_SetAlarmTextTag = value
                    bChanged = True
                ElseIf value <> "" Then
                    ' The alarm object is built only for a non-empty value, with this value in the
                    ' tag position and empty or Nothing arguments elsewhere. A blank value with no
                    ' object leaves m_ParameterAlarm Nothing and posts "" below.
                    m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", Nothing, Nothing, Nothing, "", value, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, "", Nothing, "", "", "", Nothing, Nothing)
                    bChanged = True
                Else 'if what was already there is empty or should be blank, then set the property for the AlarmTextToUse to the Desc
                    ' With no alarm object and a blank value, the description is used as the text.
                    ' When m_Desc is Nothing, AlarmTextToUse keeps its previous value and
                    ' UpdateAlarmTextToUse is not called at all.
                    If m_Desc IsNot Nothing Then
                        AlarmTextToUse = m_Desc
                        ' Cr and Lf are replaced one at a time, so a Windows line break becomes
                        ' two spaces. For example, "Pump 1" & vbCrLf & "Trip" becomes "Pump 1
                        ' Trip".
                        If RemoveCRLFFromAlarms = True Then
                            AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                        End If
                        ' UpdateAlarmTextToUse is called with the string after CR/LF removal, so
                        ' it receives the same stripped text that AlarmTextToUse now holds.
                        Call UpdateAlarmTextToUse(AlarmTextToUse)
                    End If
                End If
                ' svalue takes what is actually stored rather than the incoming value. The two
                ' match unless no alarm object exists, in which case "" is posted.
                Dim svalue As String = ""
                If m_ParameterAlarm Is Nothing Then
                    svalue = ""
                Else
                    svalue = m_ParameterAlarm.m_SetAlarmTextTag
                End If
                ' The branches are ElseIf, so only the first role flag that is set produces a
                ' post. There is no isValueParam branch here, so a parameter flagged only as a
                ' value posts no dynamic alarm-text tag.
                If isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmDynamicAlarmTextTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDynamicAlarmTextTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmDynamicAlarmTextTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDynamicAlarmTextTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)


                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmDynamicAlarmTextTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDynamicAlarmTextTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmDynamicAlarmTextTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDynamicAlarmTextTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmDynamicAlarmTextTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDynamicAlarmTextTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmDynamicAlarmTextTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDynamicAlarmTextTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
                End If
                ' The client tag has already been posted at this point, so it is updated even when
                ' the text rebuild below exits early or throws.
                If bChanged Then
                    ' m_ParameterAlarm cannot be Nothing here, because bChanged is set only after
                    ' the object has been assigned to or created. The checks below are tried in
                    ' order, and the first one that matches ends the setter.
                    If m_ParameterAlarm.m_SetAlarmText = 0 Then
                        'if we don't want to set the alarms so that they are clearable when the parameter value is marked down, then just make sure the AlarmTextToUse is the Desc and we are done
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                        Exit Property
                    End If

                    ' In VB, a String that is Nothing compares equal to "", so a tag that was
                    ' never set counts as blank here. Calculation mode is not part of this test,
                    ' so a blank tag does not reset the text in that mode.
                    If m_ParameterAlarm.m_SetAlarmTextTag = "" And (m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Preset Or m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Append Or m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Overwrite) Then
                        'if we don't have a tag to check for new alarm text, then just make sure the AlarmTextToUse is the Desc and we are done
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                        Exit Property
                    End If
                    ' This is the matching check for Calculation mode. A blank calculation resets
                    ' the text to m_Desc, while the state of the tag does not matter in this mode.
                    If m_ParameterAlarm.m_SetAlarmTextCalculation = "" And m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Calculation Then
                        'if we don't have a calculation to create new alarm text, then just make sure the AlarmTextToUse is the Desc and we are done
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                        Exit Property
                    End If

                    'If we already have alarm text saved from a previous time then we should use it so that we don't have to go through the process of getting new alarm text
                    'unless we have to change the alarm text 
                    If m_ParameterAlarm.m_LastAlarmTextValueSet = True Then
                        ' This is reached only when a previous text value is cached. A mode
                        ' outside the four listed cases leaves AlarmTextToUse unchanged. Each case
                        ' also does nothing when the cached value is Nothing, and Append and
                        ' Preset also need m_Desc to be non-Nothing.
                        Select Case m_ParameterAlarm.m_SetAlarmText
                            Case SetAlarmTextTypes.Calculation
                                'don't going get the alarm text from the calculation each time
                                If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    ' Calculation mode uses the cached text as it is and ignores
                                    ' m_Desc entirely, just like Overwrite below.
                                    AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                            Case SetAlarmTextTypes.Append
                                'This one should change anyway because of the Desc
                                If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    ' Append puts the description first and joins the parts with
                                    ' one space. For example, m_Desc "Pump 1" and cached "tripped"
                                    ' give "Pump 1 tripped".
                                    AlarmTextToUse = m_Desc & " " & m_ParameterAlarm.m_LastAlarmTextValue
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                            Case SetAlarmTextTypes.Overwrite
                                If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    ' Overwrite replaces the description outright. For example,
                                    ' cached "Seal leak" gives "Seal leak" whatever m_Desc holds.
                                    AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                            Case SetAlarmTextTypes.Preset
                                If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    ' Preset is the reverse of Append. For example, cached
                                    ' "tripped" and m_Desc "Pump 1" give "tripped Pump 1".
                                    AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue & " " & m_Desc
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                        End Select
                    Else
                        'This should probably be changing with the Desc, but if not then go ahead and set it anyway
                        If m_Desc IsNot Nothing Then
                            ' When no text is cached yet, the description alone is used, whatever
                            ' the mode is.
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception ends the setter after the steps that already ran, so the value may
                ' be stored even though the post or the text rebuild did not complete. The
                ' exception is logged only when m_LogErrors is True and is otherwise dropped.
                If m_LogErrors = True Then LogError("ClassParameter: SetAlarmTextTag: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the expression used to build alarm text in Calculation mode. It follows the
    ''' same store, post and rebuild steps as SetAlarmTextTag, and it also calls SetupCalc when the
    ''' expression is new.
    ''' </summary>
    Public Property SetAlarmTextCalculation As String
        Get
            If m_ParameterAlarm Is Nothing Then Return ""
            Return m_ParameterAlarm.m_SetAlarmTextCalculation
        End Get
        Set(value As String)
            Dim bChanged As Boolean
            Try
                'Check to see if the Calculation has changed
                Dim bCalcChanged As Boolean = False
                ' bCalcChanged is True only for a non-empty value that either differs from the
                ' stored expression or arrives while no alarm object exists. For example, stored
                ' "A+B" with new "A+B" gives False, new "A*B" gives True, and clearing to "" gives
                ' False, so SetupCalc is not called.
                If value <> "" Then
                    If m_ParameterAlarm Is Nothing Then
                        bCalcChanged = True
                    Else
                        If value <> m_ParameterAlarm.m_SetAlarmTextCalculation Then
                            bCalcChanged = True
                        End If
                    End If
                End If

                ' Like the tag setter, an existing alarm object accepts "", so clearing the
                ' expression still sets bChanged and leads to the Calculation-mode fallback to
                ' m_Desc.
                If m_ParameterAlarm IsNot Nothing Then
                    m_ParameterAlarm.m_SetAlarmTextCalculation = value
                    bChanged = True
                ElseIf value <> "" Then
                    ' The object is created lazily, as for the tag, but with the value in the
                    ' calculation position of the constructor and "" in the tag position.
                    m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, "", Nothing, "", "", value, Nothing, Nothing)
                    bChanged = True
                Else 'if what was already there is empty or should be blank, then set the property for the AlarmTextToUse to the Desc
                    If m_Desc IsNot Nothing Then
                        AlarmTextToUse = m_Desc
                        If RemoveCRLFFromAlarms = True Then
                            AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                        End If
                        Call UpdateAlarmTextToUse(AlarmTextToUse)
                    End If
                End If

                ' The posted value comes from the alarm object, so it is "" exactly when no object
                ' exists.
                Dim svalue As String = ""
                If m_ParameterAlarm Is Nothing Then
                    svalue = ""
                Else
                    svalue = m_ParameterAlarm.m_SetAlarmTextCalculation
                End If

                ' As with the tag, only the first role flag that is set produces a post, and there
                ' is no branch for a value parameter.
                If isHighHighParam Then
                    If CheckForNeedsPosting("HighHighAlarmDynamicAlarmTextCalculation") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDynamicAlarmTextCalculation", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isHighParam Then
                    If CheckForNeedsPosting("HighAlarmDynamicAlarmTextCalculation") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDynamicAlarmTextCalculation", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isLowParam Then
                    If CheckForNeedsPosting("LowAlarmDynamicAlarmTextCalculation") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDynamicAlarmTextCalculation", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isLowLowParam Then
                    If CheckForNeedsPosting("LowLowAlarmDynamicAlarmTextCalculation") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDynamicAlarmTextCalculation", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isDigitalParam Then
                    If CheckForNeedsPosting("DigitalAlarmDynamicAlarmTextCalculation") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDynamicAlarmTextCalculation", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

                ElseIf isROCParam Then
                    If CheckForNeedsPosting("ROCAlarmDynamicAlarmTextCalculation") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDynamicAlarmTextCalculation", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
                End If
                ' SetupCalc runs only after the new expression has been stored and posted, and
                ' before AlarmTextToUse is rebuilt below.
                If bCalcChanged = True Then
                    SetupCalc(True)
                End If

                ' From here on, the rebuild repeats the one in SetAlarmTextTag line for line. Both
                ' copies follow the same mode rules and need to stay alike if the rules change.
                If bChanged Then
                    ' m_ParameterAlarm is guaranteed to exist here for the same reason as in the
                    ' tag setter: bChanged is set only after it has been assigned to or created.
                    If m_ParameterAlarm.m_SetAlarmText = 0 Then 'Not completely necessary, just skips the important analysis done on this and lower down apart from resetting AlarmTextToUse to the Desc
                        'if we don't want to set the alarms so that they are clearable when the parameter value is marked down, then just make sure the AlarmTextToUse is the Desc and we are done
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                        Exit Property
                    End If
                    ' The tag test still applies in this setter. In Preset, Append or Overwrite
                    ' mode, a missing tag resets the text to m_Desc even though only the
                    ' calculation was changed.
                    If m_ParameterAlarm.m_SetAlarmTextTag = "" And (m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Preset Or m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Append Or m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Overwrite) Then
                        'if we don't have a tag to check for new alarm text, then just make sure the AlarmTextToUse is the Desc and we are done
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                        Exit Property
                    End If
                    ' A calculation cleared to "" in Calculation mode lands here and resets the
                    ' text to m_Desc, with no SetupCalc call before it.
                    If m_ParameterAlarm.m_SetAlarmTextCalculation = "" And m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Calculation Then
                        'if we don't have a calculation to create new alarm text, then just make sure the AlarmTextToUse is the Desc and we are done
                        If m_Desc IsNot Nothing Then
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                        Exit Property
                    End If
                    'If we already have alarm text saved from a previous time then we should use it so that we don't have to go through the process of getting new alarm text
                    'unless we have to change the alarm text 
                    If m_ParameterAlarm.m_LastAlarmTextValueSet = True Then
                        ' The cached m_LastAlarmTextValue is reused even when bCalcChanged was
                        ' True, so a new expression does not by itself change AlarmTextToUse
                        ' within this setter.
                        Select Case m_ParameterAlarm.m_SetAlarmText
                            Case SetAlarmTextTypes.Calculation
                                'don't going get the alarm text from the calculation each time
                                If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                            Case SetAlarmTextTypes.Append
                                'This one should change anyway because of the Desc
                                If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    ' The spacing is the same as in the tag setter. For example,
                                    ' m_Desc "Tank A" and cached "high" give "Tank A high".
                                    AlarmTextToUse = m_Desc & " " & m_ParameterAlarm.m_LastAlarmTextValue
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                            Case SetAlarmTextTypes.Overwrite
                                If m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                            Case SetAlarmTextTypes.Preset
                                If m_Desc IsNot Nothing And m_ParameterAlarm.m_LastAlarmTextValue IsNot Nothing Then
                                    ' For example, cached "high" and m_Desc "Tank A" give "high
                                    ' Tank A".
                                    AlarmTextToUse = m_ParameterAlarm.m_LastAlarmTextValue & " " & m_Desc
                                    If RemoveCRLFFromAlarms = True Then
                                        AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                                    End If
                                    Call UpdateAlarmTextToUse(AlarmTextToUse)
                                End If
                        End Select
                    Else
                        'This should probably be changing with the Desc, but if not then go ahead and set it anyway
                        If m_Desc IsNot Nothing Then
                            ' Without cached text, the description is used whatever the mode is,
                            ' and it is stripped of CR/LF like every other branch.
                            AlarmTextToUse = m_Desc
                            If RemoveCRLFFromAlarms = True Then
                                AlarmTextToUse = AlarmTextToUse.Replace(vbCr, " ").Replace(vbLf, " ")
                            End If
                            Call UpdateAlarmTextToUse(AlarmTextToUse)
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The error message names this property, so logged failures can be told apart from
                ' those of SetAlarmTextTag.
                If m_LogErrors = True Then LogError("ClassParameter: SetAlarmTextCalculation: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Gets or sets the text for the True state of a digital alarm. It only stores and posts the
    ''' value and never touches AlarmTextToUse. It posts under one fixed suffix, whatever the
    ''' parameter's role flags are.
    ''' </summary>
    Public Property DigitalAlarmTextAppendTrue As String
        Get
            If m_ParameterAlarm Is Nothing Then Return ""
            Return m_ParameterAlarm.m_DigitalAlarmTextAppendTrue
        End Get
        Set(value As String)
            Try
                ' Any value, including "", replaces the stored text on an existing alarm object. A
                ' blank value never creates a new object.
                If m_ParameterAlarm IsNot Nothing Then
                    m_ParameterAlarm.m_DigitalAlarmTextAppendTrue = value
                ElseIf value <> "" Then
                    ' The value goes into the constructor position for the True text. The
                    ' False-text setter below uses the next position instead.
                    m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, "", Nothing, value, "", "", Nothing, Nothing)
                End If
                Dim svalue As String = ""
                If m_ParameterAlarm Is Nothing Then
                    svalue = ""
                Else
                    svalue = m_ParameterAlarm.m_DigitalAlarmTextAppendTrue
                End If
                ' Whether the post happens depends only on CheckForNeedsPosting, not on the role
                ' flags.
                If CheckForNeedsPosting("DigitalAlarmTextAppendTrue") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTextAppendTrue", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassParameter: DigitalAlarmTextAppendTrue : Main Exception: " & ex.Message)
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Mirror of DigitalAlarmTextAppendTrue for the False state, with the same creation, posting
    ''' and error-logging rules, storing into m_DigitalAlarmTextAppendFalse.
    ''' </summary>
    Public Property DigitalAlarmTextAppendFalse As String
        Get
            If m_ParameterAlarm Is Nothing Then Return ""
            Return m_ParameterAlarm.m_DigitalAlarmTextAppendFalse
        End Get
        Set(value As String)
            Try
                If m_ParameterAlarm IsNot Nothing Then
                    m_ParameterAlarm.m_DigitalAlarmTextAppendFalse = value
                ElseIf value <> "" Then
                    ' The object is created only for a non-empty value, with this value in the
                    ' False-text position and "" in the True-text position.
                    m_ParameterAlarm = New ClassParameterAlarm(False, False, 0, "", Nothing, Nothing, Nothing, "", "", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, Nothing, "", Nothing, "", value, "", Nothing, Nothing)
                End If
                Dim svalue As String = ""
                If m_ParameterAlarm Is Nothing Then
                    svalue = ""
                Else
                    svalue = m_ParameterAlarm.m_DigitalAlarmTextAppendFalse
                End If
                If CheckForNeedsPosting("DigitalAlarmTextAppendFalse") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTextAppendFalse", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassParameter: DigitalAlarmTextAppendFalse : Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Holds the reset-enable flag on m_ParameterTimeOnAndCount, and the getter returns False while
    ''' that object is absent. Neither this setter nor the tag setter below has a Try block, so
    ''' exceptions from posting reach the caller.
    ''' </summary>
    Public Property ResetTimeOnAndCount As Boolean
        Get
            If m_ParameterTimeOnAndCount Is Nothing Then Return False
            Return m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount
        End Get
        Set(value As Boolean)
            ' Setting False on a parameter without the helper object leaves it Nothing. Only True
            ' creates the object, with the tag set to "" and Minutes as the time-on type.
            If m_ParameterTimeOnAndCount IsNot Nothing Then
                m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount = value
            ElseIf value <> False Then
                ' The incoming value, which is always True on this path, is passed as the first
                ' constructor argument, so the new object starts with the reset enabled.
                m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(value, "", False, Nothing, Nothing, Nothing, Nothing, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
            End If
            ' Assigning Nothing to a Boolean gives False, so svalue is False whenever no helper
            ' object exists.
            Dim svalue As Boolean
            If m_ParameterTimeOnAndCount Is Nothing Then
                svalue = Nothing
            Else
                svalue = m_ParameterTimeOnAndCount.m_ResetTimeOnAndCount
            End If
            ' Unlike the alarm-text properties, this chain has an isValueParam branch and checks
            ' it first. A parameter flagged as a value therefore posts under the unprefixed suffix
            ' TimeOnAndCountsResetEnable, even if an alarm flag is also set.
            If isValueParam Then
                If CheckForNeedsPosting("TimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsResetEnable") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsResetEnable", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
            End If
        End Set
    End Property
    ''' <summary>
    ''' The tag used to reset time-on and counts. The helper object is created only for a non-empty
    ''' value, and the value is posted through the same role-based suffix chain as the enable flag.
    ''' </summary>
    Public Property ResetTimeOnAndCountTag As String
        Get
            If m_ParameterTimeOnAndCount Is Nothing Then Return ""
            Return m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag
        End Get
        Set(value As String)
            If m_ParameterTimeOnAndCount IsNot Nothing Then
                m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag = value
            ElseIf value <> "" Then
                ' The constructor receives False for the enable flag here, so creating the object
                ' through the tag does not switch the reset on.
                m_ParameterTimeOnAndCount = New ClassParameterTimeOnAndCount(False, value, False, Nothing, Nothing, Nothing, Nothing, ClassParameterTimeOnAndCount.TimeOnTypes.Minutes)
            End If
            Dim svalue As String
            If m_ParameterTimeOnAndCount Is Nothing Then
                svalue = ""
            Else
                svalue = m_ParameterTimeOnAndCount.m_ResetTimeOnAndCountTag
            End If
            ' The suffixes follow the same pattern as the enable flag: "TimeOnAndCountsResetTag"
            ' for a value parameter, and that same suffix prefixed with the alarm role otherwise.
            If isValueParam Then
                If CheckForNeedsPosting("TimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".TimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmTimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmTimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmTimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmTimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmTimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmTimeOnAndCountsResetTag") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTimeOnAndCountsResetTag", svalue, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Units are kept directly in m_Units, with no helper object, so any value, including Nothing,
    ''' is stored and then posted as it is.
    ''' </summary>
    Public Property Units As String
        Get
            Return m_Units
        End Get
        Set(value As String)
            m_Units = value
            ' A parameter with none of the role flags set still stores the units but posts
            ' nothing.
            If isValueParam Then
                If CheckForNeedsPosting("Units") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".Units", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmUnits") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmUnits", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmUnits") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmUnits", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmUnits") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmUnits", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmUnits") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmUnits", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmUnits") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmUnits", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmUnits") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmUnits", m_Units, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Follows the same pattern as Units: the value is stored directly in m_Document, then posted
    ''' through the role-based chain, with no exception handling.
    ''' </summary>
    Public Property Document As String
        Get
            Return m_Document
        End Get
        Set(value As String)
            ' m_Document is assigned before any posting, so the getter returns the new value even
            ' if a post throws.
            m_Document = value
            If isValueParam Then
                If CheckForNeedsPosting("Document") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".Document", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmDocument") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDocument", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmDocument") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDocument", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmDocument") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDocument", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmDocument") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDocument", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmDocument") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDocument", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)

            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmDocument") = True Then Call FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDocument", m_Document, m_CommonTime, True, OPCClientServerWriteTypes.DoNotPostToClients)
            End If
        End Set
    End Property
End Class
