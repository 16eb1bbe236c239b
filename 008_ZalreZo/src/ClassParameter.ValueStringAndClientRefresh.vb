' Turns a parameter's current value into text and pushes its value, trend and quality data out to
' client and trend consumers. Item names that clients subscribe to are collected in
' m_ClientItemsHashSet, which is seeded with "Value" when first created. Names with the "JSON-"
' prefix are also kept in m_JSONClientItemsHashSet and set m_JSON_Set. Refreshes either replay
' localUpdateClientTagData for a single name or for every registered name, or send the current
' value back through UpdateValue. The stored timestamp is used when m_LastTimeStampSet is True;
' otherwise the current clock is used. Quality fields are posted under names chosen by the first
' parameter-role flag that is set.
Partial Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable

#Region "Declarations"


#End Region

#Region "Value Functions"

    ''' <summary>
    ''' This function provides a string form of the value
    ''' </summary>
    ''' <returns></returns>
    Friend Function ValueString() As String
        ' Starts empty, so a data type that matches no Case, or an array that is Nothing or has no
        ' elements, returns an empty string.
        Dim retString As String = ""
        Try
            ' Scalar types format m_ValueToUse, while the array types and ObjectType read m_Value
            ' instead.
            Select Case m_DataType
                Case DataTypeTypes.DoubleFloat
                    ' ToString on a floating value follows the current culture, so 1.5 can come
                    ' out as "1,5". A Nothing m_ValueToUse throws here, and the outer Catch turns
                    ' that into "".
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.IntegerNumber
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.LogicalDiscrete
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.TextString, DataTypeTypes.JSON
                    ' CType is used instead of ToString, so a Nothing value is returned as Nothing
                    ' rather than throwing and becoming "".
                    retString = CType(m_ValueToUse, String)
                Case DataTypeTypes.SingleFloat
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.UIntegerNumber
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.ShortInteger
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.UShortInteger
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.SByteInteger
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.ByteInteger
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.LongInteger
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.ULongInteger
                    retString = m_ValueToUse.ToString
                Case DataTypeTypes.ArrayDouble
                    ' If m_Value holds a different array type, the cast throws and the outer Catch
                    ' returns "". This is the same for every array Case below.
                    Dim ValueArray() As Double = CType(m_Value, Double())
                    If ValueArray IsNot Nothing Then
                        If ValueArray.GetLength(0) > 0 Then
                            For PlacementPtr As Integer = 0 To ValueArray.GetLength(0) - 1
                                ' The delimiter goes only before the second and later elements, so
                                ' there is no leading or trailing separator. With a ',' delimiter,
                                ' {1.5, 2, 3} gives "1.5,2,3".
                                If PlacementPtr > 0 Then
                                    retString = retString & ModuleCommon.CSVDelimiter
                                End If
                                retString = retString & ValueArray(PlacementPtr).ToString
                            Next
                        Else
                            ' An empty array and a Nothing array give the same "", so callers
                            ' cannot tell them apart from the text.
                            retString = ""
                        End If
                    Else
                        retString = ""
                    End If
                Case DataTypeTypes.ArrayInteger
                    ' The integer array follows the same join as the double array, e.g. {4, -7}
                    ' becomes "4,-7" with a ',' delimiter.
                    Dim ValueArray() As Integer = CType(m_Value, Integer())
                    If ValueArray IsNot Nothing Then
                        If ValueArray.GetLength(0) > 0 Then
                            For PlacementPtr As Integer = 0 To ValueArray.GetLength(0) - 1
                                If PlacementPtr > 0 Then
                                    retString = retString & ModuleCommon.CSVDelimiter
                                End If
                                retString = retString & ValueArray(PlacementPtr).ToString
                            Next
                        Else
                            retString = ""
                        End If
                    Else
                        retString = ""
                    End If
                Case DataTypeTypes.ArrayString
                    Dim ValueArray() As String = CType(m_Value, String())
                    If ValueArray IsNot Nothing Then
                        If ValueArray.GetLength(0) > 0 Then
                            For PlacementPtr As Integer = 0 To ValueArray.GetLength(0) - 1
                                If PlacementPtr > 0 Then
                                    retString = retString & ModuleCommon.CSVDelimiter
                                End If
                                ' Strings are appended as they are, and a Nothing element adds no
                                ' characters but still gets its separator.
                                retString = retString & ValueArray(PlacementPtr)
                            Next
                        Else
                            retString = ""
                        End If
                    Else
                        retString = ""
                    End If
                Case DataTypeTypes.ArraySingle
                    Dim ValueArray() As Single = CType(m_Value, Single())
                    If ValueArray IsNot Nothing Then
                        If ValueArray.GetLength(0) > 0 Then
                            For PlacementPtr As Integer = 0 To ValueArray.GetLength(0) - 1
                                If PlacementPtr > 0 Then
                                    retString = retString & ModuleCommon.CSVDelimiter
                                End If
                                ' Singles are formatted with the current culture, the same as the
                                ' scalar float Cases.
                                retString = retString & ValueArray(PlacementPtr).ToString
                            Next
                        Else
                            retString = ""
                        End If
                    Else
                        retString = ""
                    End If
                Case DataTypeTypes.ArrayByte
                    Dim ValueArray() As Byte = CType(m_Value, Byte())
                    If ValueArray IsNot Nothing Then
                        If ValueArray.GetLength(0) > 0 Then
                            For PlacementPtr As Integer = 0 To ValueArray.GetLength(0) - 1
                                If PlacementPtr > 0 Then
                                    retString = retString & ModuleCommon.CSVDelimiter
                                End If
                                ' Bytes are written as decimal numbers, so {10, 255} becomes
                                ' "10,255" rather than hex.
                                retString = retString & ValueArray(PlacementPtr).ToString
                            Next
                        Else
                            retString = ""
                        End If
                    Else
                        retString = ""
                    End If
                Case DataTypeTypes.ArrayBool
                    Dim ValueArray() As Boolean = CType(m_Value, Boolean())
                    If ValueArray IsNot Nothing Then
                        If ValueArray.GetLength(0) > 0 Then
                            For PlacementPtr As Integer = 0 To ValueArray.GetLength(0) - 1
                                If PlacementPtr > 0 Then
                                    retString = retString & ModuleCommon.CSVDelimiter
                                End If
                                ' Booleans are written as "True" and "False", not as 1 and 0.
                                retString = retString & ValueArray(PlacementPtr).ToString
                            Next
                        Else
                            retString = ""
                        End If
                    Else
                        retString = ""
                    End If
                Case DataTypeTypes.ObjectType
                    Try
                        ' The conversion succeeds for strings and values convertible to String.
                        ' Otherwise the inner Catch returns the fixed text "Object Type", so a
                        ' failure here does not reach the outer Catch and blank the result.
                        retString = CType(m_Value, String)
                    Catch ex As Exception
                        retString = "Object Type"
                    End Try
            End Select
        Catch ex As Exception
            ' Any other conversion failure gives an empty string rather than an exception for the
            ' caller.
            retString = ""
        End Try
        Return retString
    End Function

    ''' <summary>
    ''' Registers a client item name and posts its current data at once. The set is created lazily
    ''' with "Value" already in it, so the main value is always among the items
    ''' RefreshAllClientItems replays.
    ''' </summary>
    Friend Sub AddClientItems(localParameterToAdd As String)
        If m_ClientItemsHashSet Is Nothing Then
            m_ClientItemsHashSet = New HashSet(Of String)
            Call m_ClientItemsHashSet.Add("Value")
        End If
        If m_ClientItemsHashSet.Contains(localParameterToAdd) = False Then
            Call m_ClientItemsHashSet.Add(localParameterToAdd)
        End If
        ' The "JSON-" prefix match is exact. A matching name is recorded a second time in the JSON
        ' set, and m_JSON_Set is turned on; nothing in these methods turns it off.
        If localParameterToAdd.StartsWith("JSON-") = True Then
            m_JSON_Set = True
            If m_JSONClientItemsHashSet Is Nothing Then
                m_JSONClientItemsHashSet = New HashSet(Of String)
            End If
            If m_JSONClientItemsHashSet.Contains(localParameterToAdd) = False Then
                Call m_JSONClientItemsHashSet.Add(localParameterToAdd)
            End If
        End If

        ' Runs even when the name was already registered, so a repeat call still re-sends that
        ' item.
        localUpdateClientTagData(localParameterToAdd)
    End Sub

    ''' <summary>
    ''' Does nothing until AddClientItems or RefreshValue has created the set. Otherwise it posts
    ''' every registered name, including the seeded "Value".
    ''' </summary>
    Friend Sub RefreshAllClientItems()
        If m_ClientItemsHashSet IsNot Nothing Then
            For Each localHashItem As String In m_ClientItemsHashSet
                Call localUpdateClientTagData(localHashItem)
            Next
        End If
    End Sub

    Friend Sub RefreshValue(AddForClients As Boolean, ClientRefreshOnly As Boolean, TrendRefreshOnly As Boolean, localParameterNameToRefresh As String)
        ' Registers the name exactly as AddClientItems does, but without posting it right away.
        ' The flags below decide what gets sent.
        If AddForClients = True Then
            If m_ClientItemsHashSet Is Nothing Then
                m_ClientItemsHashSet = New HashSet(Of String)
                Call m_ClientItemsHashSet.Add("Value")
            End If
            If m_ClientItemsHashSet.Contains(localParameterNameToRefresh) = False Then
                Call m_ClientItemsHashSet.Add(localParameterNameToRefresh)
            End If
            If localParameterNameToRefresh.StartsWith("JSON-") = True Then
                m_JSON_Set = True
                If m_JSONClientItemsHashSet Is Nothing Then
                    m_JSONClientItemsHashSet = New HashSet(Of String)
                End If
                If m_JSONClientItemsHashSet.Contains(localParameterNameToRefresh) = False Then
                    Call m_JSONClientItemsHashSet.Add(localParameterNameToRefresh)
                End If
            End If
        End If

        ' Once a value has arrived with a timestamp, refreshes reuse m_LastTimeStamp. Before that,
        ' the value is re-posted with the current clock.
        If m_LastTimeStampSet = True Then
            ' A client-only refresh sends just the named item and skips trends and UpdateValue.
            If ClientRefreshOnly = True Then
                Call localUpdateClientTagData(localParameterNameToRefresh)
            Else
                ' A trend-only refresh does nothing unless this parameter is a trend point.
                If TrendRefreshOnly = True Then
                    'Refreshing Trends
                    If m_IsTrendPoint = True Then
                        ' The value stays Nothing when quality is bad, so the trend receives no
                        ' value together with the bad quality flag.
                        Dim ValueToPost As Object = Nothing
                        If m_Quality = True Then
                            If m_IsTrendPoint = True Then
                                ' Discrete values are posted as numbers so trends can plot them:
                                ' True becomes 1 and False becomes 0.
                                If m_DataType = DataTypeTypes.LogicalDiscrete Then
                                    If CType(m_ValueToUse, Boolean) = True Then
                                        ValueToPost = 1
                                    Else
                                        ValueToPost = 0
                                    End If
                                Else
                                    ValueToPost = m_ValueToUse
                                End If
                            End If
                        End If
                        ' The trend key is the full tag path plus "." plus the parameter type. A
                        ' path "Tank1" with type "Value" gives "Tank1.Value".
                        Call OASTrends.UpdateTrendData(m_FullTagPath & "." & m_ParameterType, ValueToPost, m_LastTimeStamp, m_Quality)
                    End If
                Else
                    ' With no refresh flag set, the current value and quality go through the full
                    ' UpdateValue path again, keeping the stored timestamp.
                    Call UpdateValue(Me.Value, m_LastTimeStamp, False, Me.Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                End If
            End If
        Else           'we need to use the value in the tag
            ' When no timestamp exists yet, only a client refresh of some other item name is
            ' posted directly. A client refresh of this parameter's own type falls through and
            ' re-posts the whole value. Both operands of And are always evaluated.
            If ClientRefreshOnly = True And localParameterNameToRefresh <> m_ParameterType Then
                Call localUpdateClientTagData(localParameterNameToRefresh)
            Else
                Dim TimeStampToUse As Date
                ' ModuleCommon.TimeStampIsUTC picks UTC or local time for the new timestamp.
                If ModuleCommon.TimeStampIsUTC = True Then
                    TimeStampToUse = Date.UtcNow
                Else
                    TimeStampToUse = Date.Now
                End If
                Call UpdateValue(Me.Value, TimeStampToUse, False, Me.Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the first set flag is checked, in this order: value, HighHigh, High, Low, LowLow,
    ''' Digital, ROC. If no flag is set, nothing is posted. In each branch, m_Quality,
    ''' m_ActualQuality and m_OPCQuality go out under three names, each one only when
    ''' CheckForNeedsPosting approves that name.
    ''' </summary>
    Private Sub localQualityClientUpdate()
        If isValueParam = True Then
            If Me.CheckForNeedsPosting("Quality") = True Then
                ' The item name is the full tag path plus a suffix, e.g. "Tank1.Quality". Every
                ' post in this method uses m_LastTimeStamp and passes the same True and 192
                ' arguments.
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("QualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".QualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("OPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".OPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        ElseIf isHighHighParam = True Then
            ' The alarm roles post the same three fields but under prefixed names, e.g.
            ' "Tank1.HighHighAlarmQuality", so each alarm limit has its own quality items.
            If Me.CheckForNeedsPosting("HighHighAlarmQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmQuality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("HighHighAlarmQualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmQualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("HighHighAlarmOPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmOPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        ElseIf isHighParam = True Then
            If Me.CheckForNeedsPosting("HighAlarmQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmQuality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("HighAlarmQualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmQualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("HighAlarmOPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmOPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        ElseIf isLowParam = True Then
            If Me.CheckForNeedsPosting("LowAlarmQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmQuality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("LowAlarmQualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmQualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("LowAlarmOPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmOPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        ElseIf isLowLowParam = True Then
            If Me.CheckForNeedsPosting("LowLowAlarmQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmQuality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("LowLowAlarmQualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmQualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("LowLowAlarmOPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmOPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        ElseIf isDigitalParam = True Then
            ' The digital alarm role posts its quality fields under "DigitalAlarm" names.
            If Me.CheckForNeedsPosting("DigitalAlarmQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmQuality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("DigitalAlarmQualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmQualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("DigitalAlarmOPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmOPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        ElseIf isROCParam = True Then
            ' The ROC role is the last branch checked. A parameter that reaches it has none of the
            ' earlier role flags set.
            If Me.CheckForNeedsPosting("ROCAlarmQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmQuality", m_Quality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("ROCAlarmQualityActual") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmQualityActual", m_ActualQuality, m_LastTimeStamp, True, 192)
            End If
            If Me.CheckForNeedsPosting("ROCAlarmOPCQuality") = True Then
                Call OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmOPCQuality", m_OPCQuality, m_LastTimeStamp, True, 192)
            End If
        End If


    End Sub


#End Region

End Class
