
' Answers trend-parameter queries for tags held in the shared m_Tags dictionary, returning results
' as object arrays whose first slot is "Success" or "Error". Each public-facing local function
' wraps a Process function and turns any escaped exception into a two-slot error array. A
' successful trend response has 17 slots: status, description, units, high range, low range, then
' four groups of alarm enable, limit value and out-of-range value for the HighHigh, High, Low and
' LowLow limits. Tags are keyed by TagName alone or by ReferenceGroup and TagName joined with a
' dot.
Partial Friend Class OASTags

#Region "Define Variables"

#End Region

#Region "GetTrend Parameters"

    ''' <summary>
    ''' Forwards the request to localGetTrend_ParametersProcess and returns its array unchanged. On
    ''' success that array has 17 slots, but on an exception here it has only two, so callers must
    ''' test Response(0) before reading any slot beyond index 1.
    ''' </summary>
    Private Shared Function localGetTrend_Parameters(ByVal Parameter As String, ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As Object()

        ' Two slots are enough because this array is only filled on the error path with a status
        ' and a message.
        Dim Response(1) As Object

        Try

            'All returns for this function must be from inside the function so that it will be called 
            'within the aux thread inside the major function
            Return localGetTrend_ParametersProcess(Parameter, TagName, ReferenceGroup)

        Catch ex As Exception
            ' Logging happens only when the shared m_LogErrors switch is on; the error array is
            ' returned either way.
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("Tags: localGetTrend_Parameters: Main Exception: " & ex.Message)
            Response(0) = "Error"
            Response(1) = "Error obtaining parameter value"
            Return Response
        End Try

    End Function

    ''' <summary>
    ''' Finds the tag under the built key, decides whether a requested alarm limit is configured on
    ''' it, then fills the 17-slot array from the tag's own data or from fixed defaults. Error
    ''' results come back in the same 17-slot array with only slots 0 and 1 set and the rest left
    ''' Nothing.
    ''' </summary>
    Private Shared Function localGetTrend_ParametersProcess(ByVal Parameter As String, ByVal TagName As String, ByVal ReferenceGroup As String) As Object()

        ' Indexes 0 through 16 make 17 slots, matching the layout every Success branch below fills
        ' completely.
        Dim Response(16) As Object

        Try

            Dim strKey As String
            ' For example, ReferenceGroup "Area1" with TagName "Pump" gives the key "Area1.Pump",
            ' while an empty group gives just "Pump". In VB a Nothing string also compares equal
            ' to "", so a null group takes the first branch.
            If ReferenceGroup = "" Then
                strKey = TagName
            Else
                strKey = ReferenceGroup & "." & TagName
            End If

            'NOTE: CAN ONLY GET TAG PARAMETER DESC, UNITS, HIGHRANGE AND LOWRANGE
            'ALL OTHER VALUES SET TO DEFAULT VALUES AND USER MUST PULL UP SCREEN TO SET
            Dim AvailableParameter As Boolean = False

            Dim ThisTag As ClassTag
            ' The lock guards only the lookup and the read of the entry. ThisTag is used after the
            ' lock is released, so its later reads are not serialized against other users of
            ' m_Tags.
            SyncLock m_Tags
                If m_Tags.ContainsKey(strKey) Then
                    ' The dictionary entry is cast to ClassTag; an entry of another type would
                    ' throw here and be caught by the outer handler.
                    ThisTag = CType(m_Tags.Item(strKey), ClassTag)
                Else
                    ' A missing key is reported as an error rather than falling back to defaults.
                    Response(0) = "Error"
                    Response(1) = "Cannot Obtain Tag Parameter, Tag does not exist"
                    Return Response
                End If
            End SyncLock

            'Get Available Flag
            Select Case Parameter

                Case "HighHighAlarmLimit"
                    If ThisTag.IsHighHighAlarmLimit Then AvailableParameter = True
                Case "HighAlarmLimit"
                    If ThisTag.IsHighAlarmLimit Then AvailableParameter = True
                Case "LowAlarmLimit"
                    If ThisTag.IsLowAlarmLimit Then AvailableParameter = True
                Case "LowLowAlarmLimit"
                    If ThisTag.IsLowLowAlarmLimit Then AvailableParameter = True
                Case "DigitalAlarmLimit"
                    If ThisTag.IsDigitalAlarmLimit Then AvailableParameter = True
                Case "ROCAlarmLimit"
                    If ThisTag.IsROCAlarmLimit Then AvailableParameter = True

            End Select

            ' Only the six alarm-limit names reach this block, and only when the tag's flag for
            ' that limit is off. These defaults are returned at once; the limit object is not
            ' read.
            If (Not AvailableParameter) AndAlso (Parameter = "HighHighAlarmLimit" Or Parameter = "HighAlarmLimit" _
                Or Parameter = "LowAlarmLimit" Or Parameter = "LowLowAlarmLimit" Or Parameter = "DigitalAlarmLimit" _
                Or Parameter = "ROCAlarmLimit") Then
                'If parameter is not available, then we need to send back default values
                Try
                    ' Desc and Units are returned empty. The high and low range slots are boxed as
                    ' Integer 100 and 0 here, whereas the other branches copy whatever type the
                    ' tag's properties hold.
                    Response(0) = "Success"
                    Response(1) = ""
                    Response(2) = ""
                    Response(3) = 100
                    Response(4) = 0
                    Response(5) = False
                    ' The default limits descend 100, 80, 40, 20 for HighHigh, High, Low and
                    ' LowLow. Every alarm-enable slot is False. The out-of-range slots use
                    ' Double.MaxValue for the two high limits and Double.MinValue for the two low
                    ' limits.
                    Response(6) = 100.0
                    Response(7) = Double.MaxValue
                    Response(8) = False
                    Response(9) = 80.0
                    Response(10) = Double.MaxValue
                    Response(11) = False
                    Response(12) = 40.0
                    Response(13) = Double.MinValue
                    Response(14) = False
                    Response(15) = 20.0
                    Response(16) = Double.MinValue
                Catch ex As Exception

                End Try
                Return Response
            End If

            ' Any exception while reading the tag's members is logged with the parameter, tag and
            ' group. It is then reported as "Parameter does not exist", whatever the real cause.
            Try

                Select Case Parameter

                    ' "Value" takes its description, units and ranges from the tag's Value object.
                    ' It then fills each of the four limit groups from the tag only where that
                    ' limit is flagged as present.
                    Case "Value"
                        Response(0) = "Success"
                        Response(1) = ThisTag.Value.Desc
                        Response(2) = ThisTag.Value.Units
                        Response(3) = ThisTag.Value.HighRange
                        Response(4) = ThisTag.Value.LowRange

                        'We will use default values for the remainder of the return variables
                        If ThisTag.IsHighHighAlarmLimit Then
                            Response(5) = ThisTag.HighHighAlarmLimit.AlarmEnable
                            Response(6) = ThisTag.HighHighAlarmLimit.Value
                            Response(7) = ThisTag.HighHighAlarmLimit.OutOfRange
                        Else
                            Response(5) = False
                            Response(6) = 100.0
                            Response(7) = Double.MaxValue
                        End If
                        If ThisTag.IsHighAlarmLimit Then
                            Response(8) = ThisTag.HighAlarmLimit.AlarmEnable
                            Response(9) = ThisTag.HighAlarmLimit.Value
                            Response(10) = ThisTag.HighAlarmLimit.OutOfRange
                        Else
                            Response(8) = False
                            Response(9) = 80.0
                            Response(10) = Double.MaxValue
                        End If
                        If ThisTag.IsLowAlarmLimit Then
                            Response(11) = ThisTag.LowAlarmLimit.AlarmEnable
                            Response(12) = ThisTag.LowAlarmLimit.Value
                            Response(13) = ThisTag.LowAlarmLimit.OutOfRange
                        Else
                            Response(11) = False
                            Response(12) = 40.0
                            Response(13) = Double.MinValue
                        End If
                        If ThisTag.IsLowLowAlarmLimit Then
                            Response(14) = ThisTag.LowLowAlarmLimit.AlarmEnable
                            Response(15) = ThisTag.LowLowAlarmLimit.Value
                            Response(16) = ThisTag.LowLowAlarmLimit.OutOfRange
                        Else
                            Response(14) = False
                            Response(15) = 20.0
                            Response(16) = Double.MinValue
                        End If

                    ' Each alarm-limit case is reached only when its flag is True, because
                    ' otherwise the default block has already returned. These cases take
                    ' description, units and ranges from the limit object itself, but slots 5 to
                    ' 16 always get the fixed defaults rather than any tag's real limit settings.
                    Case "HighHighAlarmLimit"
                        Response(0) = "Success"
                        Response(1) = ThisTag.HighHighAlarmLimit.Desc
                        Response(2) = ThisTag.HighHighAlarmLimit.Units
                        Response(3) = ThisTag.HighHighAlarmLimit.HighRange
                        Response(4) = ThisTag.HighHighAlarmLimit.LowRange
                        'We will use default values for the remainder of the return variables
                        Response(5) = False
                        Response(6) = 100.0
                        Response(7) = Double.MaxValue
                        Response(8) = False
                        Response(9) = 80.0
                        Response(10) = Double.MaxValue
                        Response(11) = False
                        Response(12) = 40.0
                        Response(13) = Double.MinValue
                        Response(14) = False
                        Response(15) = 20.0
                        Response(16) = Double.MinValue

                    Case "HighAlarmLimit"
                        Response(0) = "Success"
                        Response(1) = ThisTag.HighAlarmLimit.Desc
                        Response(2) = ThisTag.HighAlarmLimit.Units
                        Response(3) = ThisTag.HighAlarmLimit.HighRange
                        Response(4) = ThisTag.HighAlarmLimit.LowRange
                        'We will use default values for the remainder of the return variables
                        Response(5) = False
                        Response(6) = 100.0
                        Response(7) = Double.MaxValue
                        Response(8) = False
                        Response(9) = 80.0
                        Response(10) = Double.MaxValue
                        Response(11) = False
                        Response(12) = 40.0
                        Response(13) = Double.MinValue
                        Response(14) = False
                        Response(15) = 20.0
                        Response(16) = Double.MinValue

                    Case "LowAlarmLimit"
                        Response(0) = "Success"
                        Response(1) = ThisTag.LowAlarmLimit.Desc
                        Response(2) = ThisTag.LowAlarmLimit.Units
                        Response(3) = ThisTag.LowAlarmLimit.HighRange
                        Response(4) = ThisTag.LowAlarmLimit.LowRange
                        'We will use default values for the remainder of the return variables
                        Response(5) = False
                        Response(6) = 100.0
                        Response(7) = Double.MaxValue
                        Response(8) = False
                        Response(9) = 80.0
                        Response(10) = Double.MaxValue
                        Response(11) = False
                        Response(12) = 40.0
                        Response(13) = Double.MinValue
                        Response(14) = False
                        Response(15) = 20.0
                        Response(16) = Double.MinValue

                    Case "LowLowAlarmLimit"
                        Response(0) = "Success"
                        Response(1) = ThisTag.LowLowAlarmLimit.Desc
                        Response(2) = ThisTag.LowLowAlarmLimit.Units
                        Response(3) = ThisTag.LowLowAlarmLimit.HighRange
                        Response(4) = ThisTag.LowLowAlarmLimit.LowRange
                        'We will use default values for the remainder of the return variables
                        Response(5) = False
                        Response(6) = 100.0
                        Response(7) = Double.MaxValue
                        Response(8) = False
                        Response(9) = 80.0
                        Response(10) = Double.MaxValue
                        Response(11) = False
                        Response(12) = 40.0
                        Response(13) = Double.MinValue
                        Response(14) = False
                        Response(15) = 20.0
                        Response(16) = Double.MinValue

                    Case "DigitalAlarmLimit"
                        Response(0) = "Success"
                        Response(1) = ThisTag.DigitalAlarmLimit.Desc
                        Response(2) = ThisTag.DigitalAlarmLimit.Units
                        Response(3) = ThisTag.DigitalAlarmLimit.HighRange
                        Response(4) = ThisTag.DigitalAlarmLimit.LowRange
                        'We will use default values for the remainder of the return variables
                        Response(5) = False
                        Response(6) = 100.0
                        Response(7) = Double.MaxValue
                        Response(8) = False
                        Response(9) = 80.0
                        Response(10) = Double.MaxValue
                        Response(11) = False
                        Response(12) = 40.0
                        Response(13) = Double.MinValue
                        Response(14) = False
                        Response(15) = 20.0
                        Response(16) = Double.MinValue

                    Case "ROCAlarmLimit"
                        Response(0) = "Success"
                        Response(1) = ThisTag.ROCAlarmLimit.Desc
                        Response(2) = ThisTag.ROCAlarmLimit.Units
                        Response(3) = ThisTag.ROCAlarmLimit.HighRange
                        Response(4) = ThisTag.ROCAlarmLimit.LowRange
                        'We will use default values for the remainder of the return variables
                        Response(5) = False
                        Response(6) = 100.0
                        Response(7) = Double.MaxValue
                        Response(8) = False
                        Response(9) = 80.0
                        Response(10) = Double.MaxValue
                        Response(11) = False
                        Response(12) = 40.0
                        Response(13) = Double.MinValue
                        Response(14) = False
                        Response(15) = 20.0
                        Response(16) = Double.MinValue

                    ' A name matching none of the cases, for example "Quality", is rejected here.
                    ' It returns "Error" with only slots 0 and 1 filled.
                    Case Else
                        Response(0) = "Error"
                        Response(1) = "Cannot Obtain Tag Parameter, Parameter does not exist"
                        Return Response

                End Select

            Catch ex As Exception
                If (OASLogs.m_LogErrors) Then OASLogs.LogError("GetTrend_Parameters: Parameter: " & Parameter & " TagName: " & TagName & " ReferenceGroup: " & ReferenceGroup & " Exception: " & ex.Message)
                Response(0) = "Error"
                Response(1) = "Cannot Obtain Tag Parameter, Parameter does not exist"
                Return Response
            End Try

            ' Reached only after one of the named cases has filled all 17 slots with "Success" in
            ' slot 0.
            Return Response

        Catch ex As Exception
            ' Catches anything thrown outside the inner Try, such as during the key build, the
            ' lookup or the cast. It returns the 17-slot array with a generic error message.
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("Tags: localGetTrend_Parameters: Main Exception: " & ex.Message)
            Response(0) = "Error"
            Response(1) = "Error obtaining parameter value"
            Return Response
        End Try

    End Function

#End Region

#Region "GetTag Parameter Values"

    ''' <summary>
    ''' Forwards to localGetTag_Parameter_ValuesProcess with the Version value and returns its
    ''' result. Any exception becomes a two-slot "Error" array carrying a generic message, and it is
    ''' logged when m_LogErrors is set.
    ''' </summary>
    Private Shared Function localGetTag_Parameter_Values(ByVal Parameter As String, ByVal TagName As String, ByVal ReferenceGroup As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As Object()

        Dim Response(1) As Object

        Try

            Return localGetTag_Parameter_ValuesProcess(Parameter, TagName, ReferenceGroup, Version)

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("Tags: localGetTag_Parameter_Values: Main Exception: " & ex.Message)
            Response(0) = "Error"
            Response(1) = "Error obtaining parameter values"
            Return Response
        End Try

    End Function

#End Region

End Class
