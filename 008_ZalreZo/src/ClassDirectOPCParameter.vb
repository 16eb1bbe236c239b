''' <summary>
''' Holds one tag that is fed from an OPC item and turns each incoming value into a typed value plus
''' a quality flag. Every path that changes the value, quality or data type ends in UpdateValue,
''' which stores the raw value, converts it to the configured DataTypeTypes member and hands the
''' result to trend, log and client consumers. For updates that come from OPC, those consumers get
''' queued records instead of direct calls, and the client queue is filled under a lock.
''' OPCClientValueUpdate also keeps an m_OPCFailure latch, so that a "Bad" or "Good" communication
''' alarm is queued only when OPC quality moves between the two states. Until the first update, no
''' timestamp exists, so the refresh and setter paths stamp with the current time, in UTC or local
''' time as TimeStampIsUTC chooses.
''' </summary>
Friend Class ClassDirectOPCParameter

    Enum DataTypeTypes
        DoubleFloat
        SingleFloat
        SByteInteger
        ByteInteger
        ShortInteger
        UShortInteger
        IntegerNumber
        UIntegerNumber
        LongInteger
        ULongInteger
        LogicalDiscrete
        TextString
        ArrayDouble
        ArrayInteger
        ArrayString
        ArraySingle
        ArrayByte
        ArrayBool
        ObjectType
        JSON
    End Enum

    ''' <summary>
    ''' Unless the constructor maps a known type string, values are passed through unconverted as
    ''' ObjectType.
    ''' </summary>
    Private m_DataType As DataTypeTypes = DataTypeTypes.ObjectType
    Private m_FullTagPath As String
    ''' <summary>
    ''' m_Value keeps the raw incoming value, so a later DataType change can convert it again, while
    ''' m_ValueToUse holds the converted result that callers read.
    ''' </summary>
    Private m_Value As Object
    Private m_ValueToUse As Object
    ''' <summary>
    ''' Starts out good, so a Quality setter call with False counts as a change and republishes the
    ''' value.
    ''' </summary>
    Private m_Quality As Boolean = True
    ''' <summary>
    ''' Raw OPC quality word, forwarded unchanged to client tag data next to the Boolean m_Quality.
    ''' </summary>
    Private m_OPCQuality As Short = 0
    ''' <summary>
    ''' Becomes True on the first UpdateValue call; until then m_LastTimeStamp is the default
    ''' DateTime and refreshes stamp with the current time.
    ''' </summary>
    Private m_LastTimeStampSet As Boolean
    Private m_LastTimeStamp As DateTime

    Private m_OPCItem As String
    Private m_OPCAccessPath As String
    Private m_OPCUpdateRate As Double = 1.0
    Private m_IsTrendPoint As Boolean
    ''' <summary>
    ''' Latch for the communication alarm: True after a "Bad" alarm has been queued, False after a
    ''' "Good" one, so repeated updates of the same state raise no more alarms.
    ''' </summary>
    Private m_OPCFailure As Boolean = False
    Private m_KeepOPCItemOnScan As Boolean = True


    ''' <summary>
    ''' Quality is an OPC quality word; CShort throws for values above 32767, and the outer catch
    ''' then logs the error and latches m_OPCFailure without queuing an alarm.
    ''' </summary>
    Friend Sub OPCClientValueUpdate(ByVal Value As Object, ByVal TimeStamp As DateTime, ByVal Quality As Integer)
        Try

            Dim Good As Boolean


            Dim GoodQualityMask As Integer = 128
            Dim UncertainQualityMask As Integer = 64

            m_OPCQuality = CShort(Quality)

            Dim OPCQualityGood As Boolean = False
            ' Both bits must be set for good quality: 192 passes, while 128 alone or 64 alone
            ' counts as bad.
            If ((m_OPCQuality And GoodQualityMask) <> 0) AndAlso ((m_OPCQuality And UncertainQualityMask) <> 0) Then
                OPCQualityGood = True
            End If
            ' A good quality word carrying no value is still treated as bad.
            If OPCQualityGood AndAlso (Value Is Nothing) Then OPCQualityGood = False
            If OPCQualityGood Then
                Good = True
            Else
                Good = False
            End If

            ' The value is stored and published before the alarm check, so the alarm below uses
            ' the value that was just converted.
            UpdateValue(Value, TimeStamp, False, Good, False, UpdateValueTypes.FromOPC)

            If Good Then
                ' Only a good update that follows a latched failure queues the "Good" alarm; a
                ' good update when no failure was latched, as at start-up, queues nothing.
                If m_OPCFailure Then
                    Dim NewValue As Double = 0.0
                    Try
                        ' Arrays, text and Nothing that cannot become a Double leave the alarm
                        ' value at 0.0.
                        NewValue = Convert.ToDouble(m_ValueToUse)
                    Catch ex As Exception

                    End Try
                    Dim NewAlarm As ClassAlarmToProcess
                    ' The only difference between the two branches is the third constructor
                    ' argument, which is the tag path in one and the literal "OPC" in the other.
                    If ModuleCommon.OEM_ZALDETOR Then
                        NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", m_FullTagPath, 0, m_FullTagPath & " OPC Comm with " & m_OPCItem & " is Good", False, NewValue, TimeStamp, 0, False, False)
                    Else
                        NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", "OPC", 0, m_FullTagPath & " OPC Comm with " & m_OPCItem & " is Good", False, NewValue, TimeStamp, 0, False, False)
                    End If
                    ' The alarm queue is locked while enqueuing because it is reached from this
                    ' client callback.
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                    End SyncLock
                    m_OPCFailure = False
                End If
            Else
                ' Only the first bad update after a good state raises the "Bad" alarm and the log
                ' entry; later bad updates keep the latch and stay quiet.
                If m_OPCFailure = False Then
                    Dim NewValue As Double = 0.0
                    Try
                        NewValue = Convert.ToDouble(m_ValueToUse)
                    Catch ex As Exception

                    End Try
                    Dim NewAlarm As ClassAlarmToProcess
                    If ModuleCommon.OEM_ZALDETOR Then
                        NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", m_FullTagPath, 0, m_FullTagPath & " OPC Comm with " & m_OPCItem & " is Bad", True, NewValue, TimeStamp, 0, False, False)
                    Else
                        NewAlarm = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", "OPC", 0, m_FullTagPath & " OPC Comm with " & m_OPCItem & " is Bad", True, NewValue, TimeStamp, 0, False, False)
                    End If
                    SyncLock OASAlarms.AlarmsToProcessQueue
                        OASAlarms.AlarmsToProcessQueue.Enqueue(NewAlarm)
                    End SyncLock
                    If m_LogOPCErrors Then LogOPCError("ClassDirectOPCParameter: OPCClientValueUpdate : Tag " & m_FullTagPath & " Source OPC Item " & m_OPCItem & " Source OPC Item quality is bad, check OPC Server.")
                    m_OPCFailure = True
                End If
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassDirectOPCParameter: OPCClientValueUpdate: Main Exception: " & ex.Message)
            m_OPCFailure = True
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the latch means the next good update raises no "Good" alarm, and the next bad
    ''' update raises a fresh "Bad" alarm.
    ''' </summary>
    Friend Sub ResetClientFailures()
        m_OPCFailure = False
    End Sub


    ''' <summary>
    ''' The item stays on scan when the tag is trended or when keeping it on scan was requested,
    ''' even if no client needs it.
    ''' </summary>
    Friend Function NeedToKeepOnScan() As Boolean
        If m_IsTrendPoint Then Return True
        If m_KeepOPCItemOnScan Then Return True
        Return False
    End Function


    ''' <summary>
    ''' The caller supplies the timestamp; a Nothing value is stored with bad quality, and any other
    ''' value with good quality.
    ''' </summary>
    Friend Sub WriteValue(ByVal Value As Object, ByVal TimeStamp As Date)
        If Value Is Nothing Then
            UpdateValue(Value, TimeStamp, False, False, False, UpdateValueTypes.FromOther)
        Else
            UpdateValue(Value, TimeStamp, False, True, False, UpdateValueTypes.FromOther)
        End If
    End Sub

    Public Property Value() As Object
        Get
            Return m_ValueToUse
        End Get
        Set(ByVal value As Object)
            ' A value written after the first update reuses the last timestamp instead of the
            ' current time, so a write does not move the tag's time forward.
            If m_LastTimeStampSet Then
                If value Is Nothing Then
                    UpdateValue(value, m_LastTimeStamp, False, False, False, UpdateValueTypes.FromOther)
                Else
                    UpdateValue(value, m_LastTimeStamp, False, True, False, UpdateValueTypes.FromOther)
                End If
            Else
                If value Is Nothing Then
                    If TimeStampIsUTC Then
                        UpdateValue(value, Date.UtcNow, False, False, False, UpdateValueTypes.FromOther)
                    Else
                        UpdateValue(value, Date.Now, False, False, False, UpdateValueTypes.FromOther)
                    End If
                Else
                    If TimeStampIsUTC Then
                        UpdateValue(value, Date.UtcNow, False, True, False, UpdateValueTypes.FromOther)
                    Else
                        UpdateValue(value, Date.Now, False, True, False, UpdateValueTypes.FromOther)
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gives the stored value as text; any failure, including a missing value or an array of
    ''' another element type, makes the result an empty string instead of an exception.
    ''' </summary>
    Friend Function ValueString() As String
        Try
            Dim TempValue As String = ""
            Try
                Select Case m_DataType
                    Case DataTypeTypes.ObjectType
                        ' ObjectType formats the raw value; a Nothing value throws here and the
                        ' inner catch turns it into an empty string.
                        TempValue = m_Value.ToString
                    Case DataTypeTypes.DoubleFloat
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.IntegerNumber
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.LogicalDiscrete
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.TextString, DataTypeTypes.JSON
                        TempValue = CStr(m_ValueToUse)
                    Case DataTypeTypes.SingleFloat
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.UIntegerNumber
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.ShortInteger
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.UShortInteger
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.SByteInteger
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.ByteInteger
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.LongInteger
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.ULongInteger
                        TempValue = m_ValueToUse.ToString
                    Case DataTypeTypes.ArrayDouble
                        ' Array cases read the raw m_Value, and assigning it to a typed array
                        ' throws if the stored array has another element type, which again yields
                        ' an empty string.
                        Dim TempArray() As Double = m_Value
                        If TempArray IsNot Nothing Then
                            If (TempArray.GetLength(0) > 0) Then
                                For i As Integer = 0 To TempArray.GetLength(0) - 1
                                    ' The delimiter goes before each element except the first, so
                                    ' {1, 2, 3} becomes "1", delimiter, "2", delimiter, "3", with
                                    ' no delimiter at the end.
                                    If i > 0 Then TempValue = TempValue & CSVDelimiter
                                    TempValue = TempValue & TempArray(i).ToString
                                Next i
                            Else
                                TempValue = ""
                            End If
                        Else
                            TempValue = ""
                        End If
                    Case DataTypeTypes.ArrayInteger
                        Dim TempArray() As Integer = m_Value
                        If TempArray IsNot Nothing Then
                            If (TempArray.GetLength(0) > 0) Then
                                For i As Integer = 0 To TempArray.GetLength(0) - 1
                                    If i > 0 Then TempValue = TempValue & CSVDelimiter
                                    TempValue = TempValue & TempArray(i).ToString
                                Next i
                            Else
                                TempValue = ""
                            End If
                        Else
                            TempValue = ""
                        End If
                    Case DataTypeTypes.ArrayString
                        Dim TempArray() As String = m_Value
                        If TempArray IsNot Nothing Then
                            If (TempArray.GetLength(0) > 0) Then
                                For i As Integer = 0 To TempArray.GetLength(0) - 1
                                    If i > 0 Then TempValue = TempValue & CSVDelimiter
                                    TempValue = TempValue & CStr(TempArray(i))
                                Next i
                            Else
                                TempValue = ""
                            End If
                        Else
                            TempValue = ""
                        End If
                    Case DataTypeTypes.ArraySingle
                        Dim TempArray() As Single = m_Value
                        If TempArray IsNot Nothing Then
                            If (TempArray.GetLength(0) > 0) Then
                                For i As Integer = 0 To TempArray.GetLength(0) - 1
                                    If i > 0 Then TempValue = TempValue & CSVDelimiter
                                    TempValue = TempValue & TempArray(i).ToString
                                Next i
                            Else
                                TempValue = ""
                            End If
                        Else
                            TempValue = ""
                        End If
                    Case DataTypeTypes.ArrayByte
                        Dim TempArray() As Byte = m_Value
                        If TempArray IsNot Nothing Then
                            If (TempArray.GetLength(0) > 0) Then
                                For i As Integer = 0 To TempArray.GetLength(0) - 1
                                    If i > 0 Then TempValue = TempValue & CSVDelimiter
                                    TempValue = TempValue & TempArray(i).ToString
                                Next i
                            Else
                                TempValue = ""
                            End If
                        Else
                            TempValue = ""
                        End If
                    Case DataTypeTypes.ArrayBool
                        Dim TempArray() As Boolean = m_Value
                        If TempArray IsNot Nothing Then
                            If (TempArray.GetLength(0) > 0) Then
                                For i As Integer = 0 To TempArray.GetLength(0) - 1
                                    If i > 0 Then TempValue = TempValue & CSVDelimiter
                                    TempValue = TempValue & TempArray(i).ToString
                                Next i
                            Else
                                TempValue = ""
                            End If
                        Else
                            TempValue = ""
                        End If
                End Select
            Catch ex As Exception
                TempValue = ""
            End Try
            Return TempValue
        Catch ex1 As Exception
            If m_LogErrors Then LogError("ClassDirectOPCParameter: ValueString: Main Exception: " & ex1.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Publishes the current state again without taking a new value; a client-only refresh sends
    ''' just the client data and a trend-only refresh sends just trend data, both with the stored
    ''' timestamp.
    ''' </summary>
    Friend Sub RefreshValue(AddForClients As Boolean, ClientRefreshOnly As Boolean, TrendRefreshOnly As Boolean, ParameterNameToRefresh As String)
        If m_LastTimeStampSet Then
            If ClientRefreshOnly Then
                UpdateClientTagData(m_FullTagPath, m_ValueToUse, m_LastTimeStamp, m_Quality, m_OPCQuality)
            Else
                If TrendRefreshOnly Then
                    ' A trend-only refresh of a tag that is not trended does nothing.
                    If m_IsTrendPoint Then
                        Dim NewValue As Object = Nothing
                        ' As in UpdateValue, booleans are trended as 1 or 0, and a bad-quality
                        ' point sends Nothing instead of a value.
                        If m_Quality AndAlso m_IsTrendPoint Then
                            If m_DataType = DataTypeTypes.LogicalDiscrete Then
                                If CBool(m_ValueToUse) Then
                                    NewValue = 1
                                Else
                                    NewValue = 0
                                End If
                            Else
                                NewValue = m_ValueToUse
                            End If
                        End If
                        UpdateTrendData(m_FullTagPath, NewValue, m_LastTimeStamp, m_Quality)
                    End If
                Else
                    ' ClientRefreshOnly is always False on this branch, so the full update runs:
                    ' the raw value is converted again and trend, log and client data are
                    ' republished.
                    UpdateValue(m_Value, m_LastTimeStamp, False, Quality, ClientRefreshOnly, UpdateValueTypes.FromOther)
                End If
            End If
        Else
            ' Before the first update there is no stored timestamp, so the full update is stamped
            ' with the current time whatever the flags request.
            If TimeStampIsUTC Then
                UpdateValue(m_Value, Date.UtcNow, False, Quality, False, UpdateValueTypes.FromOther)
            Else
                UpdateValue(m_Value, Date.Now, False, Quality, False, UpdateValueTypes.FromOther)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the Boolean quality directly and republishes, unless the quality is unchanged and the
    ''' point is not an alarm status point, in which case nothing happens.
    ''' </summary>
    Friend Sub RefreshValueWithQuality(NewQuality As Boolean, PointIsAlarmStatus As Boolean, ClientRefreshOnly As Boolean)
        If Not (m_Quality = NewQuality) Or PointIsAlarmStatus Then
            m_Quality = NewQuality
            If m_LastTimeStampSet Then
                ' Quality here reads back the m_Quality just assigned, so the new quality is
                ' passed on.
                UpdateValue(m_Value, m_LastTimeStamp, PointIsAlarmStatus, Quality, ClientRefreshOnly, UpdateValueTypes.FromOther)
            Else
                If TimeStampIsUTC Then
                    UpdateValue(m_Value, Date.UtcNow, PointIsAlarmStatus, Quality, False, UpdateValueTypes.FromOther)
                Else
                    UpdateValue(m_Value, Date.Now, PointIsAlarmStatus, Quality, False, UpdateValueTypes.FromOther)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks the tag bad and clears the raw OPC quality to 0, then republishes the stored value so
    ''' every consumer sees the bad state.
    ''' </summary>
    Friend Sub SetAsBadValue()
        m_Quality = False
        m_OPCQuality = 0
        If m_LastTimeStampSet Then
            UpdateValue(m_Value, m_LastTimeStamp, False, Quality, False, UpdateValueTypes.FromOther)
        Else
            If TimeStampIsUTC Then
                UpdateValue(m_Value, Date.UtcNow, False, Quality, False, UpdateValueTypes.FromOther)
            Else
                UpdateValue(m_Value, Date.Now, False, Quality, False, UpdateValueTypes.FromOther)
            End If
        End If
    End Sub

    Private Enum UpdateValueTypes
        FromOther
        FromOPC
        FromCalc
        FromTag
    End Enum
    ''' <summary>
    ''' All publishing goes through here: store the timestamp and raw value, convert, then feed
    ''' trend, log and client data in that order.
    ''' </summary>
    Private Sub UpdateValue(ByVal Value As Object, ByVal CurrentTimeValue As Date, ByVal AlarmStatusPoint As Boolean, ByVal Quality As Boolean, ByVal ClientRefreshOnly As Boolean, ByVal fromType As UpdateValueTypes)
        Try
            m_LastTimeStamp = CurrentTimeValue
            m_LastTimeStampSet = True

            ' The raw value is kept even if conversion fails, so a later DataType change or
            ' refresh can try again.
            m_Value = Value

            Try
                ' Convert turns Nothing into 0 or False for numeric and Boolean targets;
                ' out-of-range or unparseable input throws, and the catch below leaves
                ' m_ValueToUse as Nothing, so 300 as ByteInteger gives Nothing.
                Select Case m_DataType
                    Case DataTypeTypes.ObjectType
                        m_ValueToUse = m_Value
                    Case DataTypeTypes.DoubleFloat
                        m_ValueToUse = Convert.ToDouble(m_Value)
                    Case DataTypeTypes.IntegerNumber
                        m_ValueToUse = Convert.ToInt32(m_Value)
                    Case DataTypeTypes.LogicalDiscrete
                        ' Strings such as "1" fail Convert.ToBoolean, so they are retried as
                        ' integers: "1" gives True and "0" gives False, and text that fails both
                        ' falls to the outer catch.
                        Try
                            m_ValueToUse = Convert.ToBoolean(m_Value)
                        Catch ex As Exception
                            If Convert.ToInt32(m_Value) <> 0 Then
                                m_ValueToUse = True
                            Else
                                m_ValueToUse = False
                            End If
                        End Try
                    Case DataTypeTypes.LongInteger
                        m_ValueToUse = Convert.ToInt64(m_Value)
                    Case DataTypeTypes.ByteInteger
                        m_ValueToUse = Convert.ToByte(m_Value)
                    Case DataTypeTypes.SByteInteger
                        m_ValueToUse = Convert.ToSByte(m_Value)
                    Case DataTypeTypes.ShortInteger
                        m_ValueToUse = Convert.ToInt16(m_Value)
                    Case DataTypeTypes.SingleFloat
                        m_ValueToUse = Convert.ToSingle(m_Value)
                    Case DataTypeTypes.TextString, DataTypeTypes.JSON
                        m_ValueToUse = Convert.ToString(m_Value)
                    Case DataTypeTypes.UIntegerNumber
                        m_ValueToUse = Convert.ToUInt32(m_Value)
                    Case DataTypeTypes.ULongInteger
                        m_ValueToUse = Convert.ToUInt64(m_Value)
                    Case DataTypeTypes.UShortInteger
                        m_ValueToUse = Convert.ToUInt16(m_Value)
                    ' Array types are passed through without a check on element type; ValueString
                    ' does the typed cast.
                    Case DataTypeTypes.ArrayBool
                        m_ValueToUse = m_Value
                    Case DataTypeTypes.ArrayByte
                        m_ValueToUse = m_Value
                    Case DataTypeTypes.ArrayDouble
                        m_ValueToUse = m_Value
                    Case DataTypeTypes.ArrayInteger
                        m_ValueToUse = m_Value
                    Case DataTypeTypes.ArraySingle
                        m_ValueToUse = m_Value
                    Case DataTypeTypes.ArrayString
                        m_ValueToUse = m_Value
                End Select
            Catch ex As Exception
                m_ValueToUse = Nothing
            End Try
            ' The quality argument replaces the stored quality even when conversion has just
            ' failed.
            m_Quality = Quality
            Dim NewValue As Object = Nothing
            ' Trend values are Nothing for bad quality and 1 or 0 for booleans, so True is trended
            ' as 1.
            If m_Quality AndAlso m_IsTrendPoint Then
                If m_DataType = DataTypeTypes.LogicalDiscrete Then
                    If CBool(m_ValueToUse) Then
                        NewValue = 1
                    Else
                        NewValue = 0
                    End If
                Else
                    NewValue = m_ValueToUse
                End If
            End If
            If m_IsTrendPoint Then
                ' OPC updates are queued for later processing, while updates from other sources
                ' write trend data directly.
                If fromType = UpdateValueTypes.FromOPC Then
                    Dim NewData As New ClassTagData(m_FullTagPath, NewValue, m_Quality, CurrentTimeValue)
                    OPCSource_chartDataQueue.Enqueue(NewData)
                Else
                    UpdateTrendData(m_FullTagPath, NewValue, CurrentTimeValue, m_Quality)
                End If
            End If
            If LogHostDataExists Then
                Dim NewLogvalue As Object = Nothing
                ' Logged values follow the same rule as trend values, Nothing when quality is bad,
                ' but booleans are logged as converted and not as 1 or 0.
                If m_Quality Then
                    NewLogvalue = m_ValueToUse
                End If
                If fromType = UpdateValueTypes.FromOPC Then
                    Dim NewData As New ClassLogDataSource(m_FullTagPath, NewLogvalue, m_Quality, CurrentTimeValue)
                    OPCSource_logDataQueue.Enqueue(NewData)
                Else
                    UpdateLogData(m_FullTagPath, NewLogvalue, CurrentTimeValue, m_Quality)
                End If
            End If

            If fromType = UpdateValueTypes.FromOPC Then
                ' Client records carry both the Boolean quality and the raw OPC quality word.
                Dim NewData As New ClassClientTagDataSource(m_FullTagPath, m_ValueToUse, m_Quality, CurrentTimeValue, m_OPCQuality)
                SyncLock OPCSource_clientTagsDataQueue
                    OPCSource_clientTagsDataQueue.Enqueue(NewData)
                End SyncLock
            Else
                UpdateClientTagData(m_FullTagPath, m_ValueToUse, CurrentTimeValue, m_Quality, m_OPCQuality)
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("ClassDirectOPCParameter: UpdateValue: Main Exception: " & ex.Message)
        End Try
    End Sub


    Public ReadOnly Property Name() As String
        Get
            Return m_FullTagPath
        End Get
    End Property

    ''' <summary>
    ''' The setter republishes only when the quality actually changes; setting the same value again
    ''' sends nothing.
    ''' </summary>
    Public Property Quality() As Boolean
        Get
            Return m_Quality
        End Get
        Set(ByVal value As Boolean)
            Try
                Dim QualityChanged As Boolean = False
                If m_Quality <> value Then QualityChanged = True
                m_Quality = value
                If QualityChanged Then
                    If m_LastTimeStampSet Then
                        ' UpdateValue assigns m_Quality again from this argument, which reads back
                        ' the value just set, so the new quality is kept.
                        UpdateValue(m_Value, m_LastTimeStamp, False, Quality, False, UpdateValueTypes.FromOther)
                    Else
                        If TimeStampIsUTC Then
                            UpdateValue(m_Value, Date.UtcNow, False, Quality, False, UpdateValueTypes.FromOther)
                        Else
                            UpdateValue(m_Value, Date.Now, False, Quality, False, UpdateValueTypes.FromOther)
                        End If
                    End If
                End If
            Catch ex As Exception
                If m_LogErrors Then LogError("ClassDirectOPCParameter: Quality: Main Exception: " & ex.Message)
            End Try
        End Set
    End Property

    Public ReadOnly Property TimeStamp() As Date
        Get
            Return m_LastTimeStamp
        End Get
    End Property

    ''' <summary>
    ''' Changing the type converts the stored raw value again and republishes it: a raw Double 12.7
    ''' gives 13 as IntegerNumber, while the raw string "12.7" fails as IntegerNumber and succeeds
    ''' as DoubleFloat.
    ''' </summary>
    Public Property DataType() As DataTypeTypes
        Get
            Return m_DataType
        End Get
        Set(ByVal value As DataTypeTypes)
            Dim DataTypeChanged As Boolean = False
            If m_DataType <> value Then DataTypeChanged = True
            m_DataType = value
            If DataTypeChanged Then
                If m_LastTimeStampSet Then
                    UpdateValue(m_Value, m_LastTimeStamp, False, Quality, False, UpdateValueTypes.FromOther)
                Else
                    If TimeStampIsUTC Then
                        UpdateValue(m_Value, Date.UtcNow, False, Quality, False, UpdateValueTypes.FromOther)
                    Else
                        UpdateValue(m_Value, Date.Now, False, Quality, False, UpdateValueTypes.FromOther)
                    End If
                End If
            End If

        End Set
    End Property

    Public Property OPCItem() As String
        Get
            Return m_OPCItem
        End Get
        Set(ByVal value As String)
            ' The item name appears in the communication alarm texts and in the OPC error log
            ' entry.
            m_OPCItem = value
        End Set
    End Property

    Public Property OPCAccessPath() As String
        Get
            Return m_OPCAccessPath
        End Get
        Set(ByVal value As String)
            m_OPCAccessPath = value
        End Set
    End Property

    Public Property OPCUpdateRate() As Double
        Get
            Return m_OPCUpdateRate
        End Get
        Set(ByVal value As Double)
            m_OPCUpdateRate = value
        End Set
    End Property


    Public Property IsTrendPoint() As Boolean
        Get
            Return m_IsTrendPoint
        End Get
        Set(ByVal value As Boolean)
            m_IsTrendPoint = value
        End Set
    End Property

    Public Property KeepOPCItemOnScan() As Boolean
        Get
            Return m_KeepOPCItemOnScan
        End Get
        Set(ByVal value As Boolean)
            m_KeepOPCItemOnScan = value
        End Set
    End Property

    ''' <summary>
    ''' Only the fields are set here and no update runs, so the tag has no timestamp and no
    ''' converted value until the first write or OPC update; IsTrendPoint stays False unless set
    ''' later.
    ''' </summary>
    Public Sub New(ByVal FullTagPath As String, ByVal OPCItemString As String, ByVal localOPCUpdateRate As Double, ByVal localOPCAccessPath As String, ByVal DataTypeString As String, ByVal localKeepOPCItemOnScan As Boolean)
        Try
            m_FullTagPath = FullTagPath
            m_OPCItem = OPCItemString
            m_OPCAccessPath = localOPCAccessPath
            m_OPCUpdateRate = localOPCUpdateRate
            m_KeepOPCItemOnScan = localKeepOPCItemOnScan
            ' The match is exact and case-sensitive, so "double float" or any unknown string falls
            ' to ObjectType and the value passes through unconverted.
            Select Case DataTypeString
                Case "Double Float"
                    m_DataType = DataTypeTypes.DoubleFloat
                Case "Single Float"
                    m_DataType = DataTypeTypes.SingleFloat
                Case "Signed Byte"
                    m_DataType = DataTypeTypes.SByteInteger
                Case "Unsigned Byte"
                    m_DataType = DataTypeTypes.ByteInteger
                Case "Short Integer"
                    m_DataType = DataTypeTypes.ShortInteger
                Case "Unsigned Short Integer"
                    m_DataType = DataTypeTypes.UShortInteger
                Case "Integer"
                    m_DataType = DataTypeTypes.IntegerNumber
                Case "Unsigned Integer"
                    m_DataType = DataTypeTypes.UIntegerNumber
                Case "Long Integer"
                    m_DataType = DataTypeTypes.LongInteger
                Case "Unsigned Long Integer"
                    m_DataType = DataTypeTypes.ULongInteger
                Case "Boolean"
                    m_DataType = DataTypeTypes.LogicalDiscrete
                Case "String"
                    m_DataType = DataTypeTypes.TextString
                Case "JSON"
                    m_DataType = DataTypeTypes.JSON
                Case "Array Double"
                    m_DataType = DataTypeTypes.ArrayDouble
                Case "Array Integer"
                    m_DataType = DataTypeTypes.ArrayInteger
                Case "Array String"
                    m_DataType = DataTypeTypes.ArrayString
                Case "Array Single"
                    m_DataType = DataTypeTypes.ArraySingle
                Case "Array Byte"
                    m_DataType = DataTypeTypes.ArrayByte
                Case "Array Bool"
                    m_DataType = DataTypeTypes.ArrayBool
                Case "Object Type"
                    m_DataType = DataTypeTypes.ObjectType
                Case Else
                    m_DataType = DataTypeTypes.ObjectType
            End Select

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassDirectOPCParameter: New: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
