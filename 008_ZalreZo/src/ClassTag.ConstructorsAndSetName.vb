Imports System.Device.Gpio
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Web
Imports System.Xml.Serialization

Partial Friend Class ClassTag
  Implements ISerializable

#Region "Members"

#End Region

#Region "Constructors"

  ''' <summary>
  ''' Serialization constructor. Field presence depends on TagVersionNumber: 2 drops a trailing "|"
  ''' fix, 3 adds integers 01 to 05, 4 adds an Exists flag before each limit, 5 adds the ROC limit,
  ''' 6 stops discarding default limits and 7 adds integers 06 to 08. Any exception is logged and
  ''' swallowed, so a bad stream yields a partly filled tag instead of a failed deserialization.
  ''' </summary>
  Protected Sub New(info As SerializationInfo, context As StreamingContext)

    Try

      Dim TagVersionNumberRead As Integer = info.GetInt32("TagVersionNumber")

      ' With a version below 1, the name, path, value and limits are not read and keep their field
      ' defaults.
      If TagVersionNumberRead >= 1 Then

        m_Name = info.GetString("Name")
        Dim m_NameSP As String
        ' m_NameSP is only a temporary that holds the raw path before the trailing "|" is trimmed.
        ' For example, "Plant.Area|" becomes "Plant.Area", while a path without the "|" is kept
        ' unchanged.
        If TagVersionNumberRead < 2 Then
          'Older versions left an extra "|" character at the end of the reference path, remove it
          m_NameSP = info.GetString("ReferencePath")
          If m_NameSP.EndsWith("|") Then
            m_ReferencePath = m_NameSP.Remove(m_NameSP.Length - 1, 1)
          Else
            m_ReferencePath = m_NameSP
          End If
        Else
          m_ReferencePath = info.GetString("ReferencePath")
        End If
        ' The parameter is read as an object graph and then linked back to this tag with
        ' SetParentTag, so its parent reference points at the tag being built.
        Value = info.GetValue("Value", GetType(ClassParameter))
        Value.SetParentTag(Me)
        ' From version 4, an Exists boolean precedes each limit. When it is False, the limit entry
        ' is never read and the field stays Nothing.
        If TagVersionNumberRead >= 4 Then
          Dim HighHighAlarmLimitExists As Boolean = info.GetBoolean("HighHighAlarmLimitExists")
          If HighHighAlarmLimitExists = True Then
            HighHighAlarmLimit = info.GetValue("HighHighAlarmLimit", GetType(ClassParameter))
            ' Versions 4 and 5 may still hold limits that CheckIfAlarmDefault reports as default,
            ' and those are dropped to Nothing. From version 6, any limit that was written is kept
            ' as stored.
            If TagVersionNumberRead >= 6 Then
              HighHighAlarmLimit.SetParentTag(Me)
            Else
              If HighHighAlarmLimit.CheckIfAlarmDefault = True Then
                HighHighAlarmLimit = Nothing
              Else
                HighHighAlarmLimit.SetParentTag(Me)
              End If
            End If
          End If
        Else
          ' Before version 4, every limit was always written, so it is read without a flag and
          ' kept only when CheckIfAlarmDefault returns False.
          HighHighAlarmLimit = info.GetValue("HighHighAlarmLimit", GetType(ClassParameter))
          If HighHighAlarmLimit.CheckIfAlarmDefault = True Then
            HighHighAlarmLimit = Nothing
          Else
            HighHighAlarmLimit.SetParentTag(Me)
          End If
        End If
        If TagVersionNumberRead >= 4 Then
          Dim HighAlarmLimitExists As Boolean = info.GetBoolean("HighAlarmLimitExists")
          If HighAlarmLimitExists = True Then
            HighAlarmLimit = info.GetValue("HighAlarmLimit", GetType(ClassParameter))
            If TagVersionNumberRead >= 6 Then
              HighAlarmLimit.SetParentTag(Me)
            Else
              If HighAlarmLimit.CheckIfAlarmDefault = True Then
                HighAlarmLimit = Nothing
              Else
                HighAlarmLimit.SetParentTag(Me)
              End If
            End If
          End If
        Else
          HighAlarmLimit = info.GetValue("HighAlarmLimit", GetType(ClassParameter))
          If HighAlarmLimit.CheckIfAlarmDefault = True Then
            HighAlarmLimit = Nothing
          Else
            HighAlarmLimit.SetParentTag(Me)
          End If
        End If
        If TagVersionNumberRead >= 4 Then
          Dim LowAlarmLimitExists As Boolean = info.GetBoolean("LowAlarmLimitExists")
          If LowAlarmLimitExists = True Then
            LowAlarmLimit = info.GetValue("LowAlarmLimit", GetType(ClassParameter))
            If TagVersionNumberRead >= 6 Then
              LowAlarmLimit.SetParentTag(Me)
            Else
              If LowAlarmLimit.CheckIfAlarmDefault = True Then
                LowAlarmLimit = Nothing
              Else
                LowAlarmLimit.SetParentTag(Me)
              End If
            End If
          End If
        Else
          LowAlarmLimit = info.GetValue("LowAlarmLimit", GetType(ClassParameter))
          If LowAlarmLimit.CheckIfAlarmDefault = True Then
            LowAlarmLimit = Nothing
          Else
            LowAlarmLimit.SetParentTag(Me)
          End If
        End If
        If TagVersionNumberRead >= 4 Then
          Dim LowLowAlarmLimitExists As Boolean = info.GetBoolean("LowLowAlarmLimitExists")
          If LowLowAlarmLimitExists = True Then
            LowLowAlarmLimit = info.GetValue("LowLowAlarmLimit", GetType(ClassParameter))
            If TagVersionNumberRead >= 6 Then
              LowLowAlarmLimit.SetParentTag(Me)
            Else
              If LowLowAlarmLimit.CheckIfAlarmDefault = True Then
                LowLowAlarmLimit = Nothing
              Else
                LowLowAlarmLimit.SetParentTag(Me)
              End If
            End If
          End If
        Else
          LowLowAlarmLimit = info.GetValue("LowLowAlarmLimit", GetType(ClassParameter))
          If LowLowAlarmLimit.CheckIfAlarmDefault = True Then
            LowLowAlarmLimit = Nothing
          Else
            LowLowAlarmLimit.SetParentTag(Me)
          End If
        End If
        If TagVersionNumberRead >= 4 Then
          Dim DigitalAlarmLimitExists As Boolean = info.GetBoolean("DigitalAlarmLimitExists")
          If DigitalAlarmLimitExists = True Then
            DigitalAlarmLimit = info.GetValue("DigitalAlarmLimit", GetType(ClassParameter))
            If TagVersionNumberRead >= 6 Then
              DigitalAlarmLimit.SetParentTag(Me)
            Else
              If DigitalAlarmLimit.CheckIfAlarmDefault = True Then
                DigitalAlarmLimit = Nothing
              Else
                DigitalAlarmLimit.SetParentTag(Me)
              End If
            End If
          End If
        Else
          DigitalAlarmLimit = info.GetValue("DigitalAlarmLimit", GetType(ClassParameter))
          If DigitalAlarmLimit.CheckIfAlarmDefault = True Then
            DigitalAlarmLimit = Nothing
          Else
            DigitalAlarmLimit.SetParentTag(Me)
          End If
        End If
        ' The ROC limit exists only from version 5. Older streams have no pre-version-4 fallback
        ' for it, so ROCAlarmLimit stays Nothing.
        If TagVersionNumberRead >= 5 Then
          Dim ROCAlarmLimitExists As Boolean = info.GetBoolean("ROCAlarmLimitExists")
          If ROCAlarmLimitExists = True Then
            ROCAlarmLimit = info.GetValue("ROCAlarmLimit", GetType(ClassParameter))
            If TagVersionNumberRead >= 6 Then
              ROCAlarmLimit.SetParentTag(Me)
            Else
              If ROCAlarmLimit.CheckIfAlarmDefault = True Then
                ROCAlarmLimit = Nothing
              Else
                ROCAlarmLimit.SetParentTag(Me)
              End If
            End If
          End If
        End If

        ' Rebuilds the dotted path that SetName splits apart. Reference path "Plant.Area" with
        ' name "Pump1" gives "Plant.Area.Pump1", and an empty reference path gives just "Pump1".
        Dim FullTagPath As String
        If m_ReferencePath = "" Then
          FullTagPath = m_Name
        Else
          FullTagPath = m_ReferencePath & "." & m_Name
        End If

        ' The time-on trackers are not read from the stream. They are rebuilt from each
        ' parameter's settings, keyed by FullTagPath plus a fixed suffix. This has to run after
        ' the limits are read and pruned, so that a limit dropped as default gets no tracker.
        If Value.TimeOnAndCountEnable = True Then
          ValueTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "Value", Value.TimeOnAndCountCurrentDayResetHour, Value.TimeOnAndCountCurrentDayResetMinute, Value.TimeOnAndCountPeriod1Minutes, Value.TimeOnAndCountPeriod2Minutes, Value.IsTrendPoint, Value.TimeOnUnits)
        End If
        If Not HighHighAlarmLimit Is Nothing Then
          If HighHighAlarmLimit.TimeOnAndCountEnable = True Then
            AlarmHighHighTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmHighHigh", HighHighAlarmLimit.TimeOnAndCountCurrentDayResetHour, HighHighAlarmLimit.TimeOnAndCountCurrentDayResetMinute, HighHighAlarmLimit.TimeOnAndCountPeriod1Minutes, HighHighAlarmLimit.TimeOnAndCountPeriod2Minutes, HighHighAlarmLimit.IsTrendPoint, HighHighAlarmLimit.TimeOnUnits)
          End If
        End If
        If Not HighAlarmLimit Is Nothing Then
          If HighAlarmLimit.TimeOnAndCountEnable = True Then
            AlarmHighTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmHigh", HighAlarmLimit.TimeOnAndCountCurrentDayResetHour, HighAlarmLimit.TimeOnAndCountCurrentDayResetMinute, HighAlarmLimit.TimeOnAndCountPeriod1Minutes, HighAlarmLimit.TimeOnAndCountPeriod2Minutes, HighAlarmLimit.IsTrendPoint, HighAlarmLimit.TimeOnUnits)
          End If
        End If
        If Not LowAlarmLimit Is Nothing Then
          If LowAlarmLimit.TimeOnAndCountEnable = True Then
            AlarmLowTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmLow", LowAlarmLimit.TimeOnAndCountCurrentDayResetHour, LowAlarmLimit.TimeOnAndCountCurrentDayResetMinute, LowAlarmLimit.TimeOnAndCountPeriod1Minutes, LowAlarmLimit.TimeOnAndCountPeriod2Minutes, LowAlarmLimit.IsTrendPoint, LowAlarmLimit.TimeOnUnits)
          End If
        End If
        If Not LowLowAlarmLimit Is Nothing Then
          If LowLowAlarmLimit.TimeOnAndCountEnable = True Then
            AlarmLowLowTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmLowLow", LowLowAlarmLimit.TimeOnAndCountCurrentDayResetHour, LowLowAlarmLimit.TimeOnAndCountCurrentDayResetMinute, LowLowAlarmLimit.TimeOnAndCountPeriod1Minutes, LowLowAlarmLimit.TimeOnAndCountPeriod2Minutes, LowLowAlarmLimit.IsTrendPoint, LowLowAlarmLimit.TimeOnUnits)
          End If
        End If
        If Not DigitalAlarmLimit Is Nothing Then
          If DigitalAlarmLimit.TimeOnAndCountEnable = True Then
            AlarmDigitalTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmDigital", DigitalAlarmLimit.TimeOnAndCountCurrentDayResetHour, DigitalAlarmLimit.TimeOnAndCountCurrentDayResetMinute, DigitalAlarmLimit.TimeOnAndCountPeriod1Minutes, DigitalAlarmLimit.TimeOnAndCountPeriod2Minutes, DigitalAlarmLimit.IsTrendPoint, DigitalAlarmLimit.TimeOnUnits)
          End If
        End If
        If Not ROCAlarmLimit Is Nothing Then
          If ROCAlarmLimit.TimeOnAndCountEnable = True Then
            AlarmROCTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmROC", ROCAlarmLimit.TimeOnAndCountCurrentDayResetHour, ROCAlarmLimit.TimeOnAndCountCurrentDayResetMinute, ROCAlarmLimit.TimeOnAndCountPeriod1Minutes, ROCAlarmLimit.TimeOnAndCountPeriod2Minutes, ROCAlarmLimit.IsTrendPoint, ROCAlarmLimit.TimeOnUnits)
          End If
        End If

      End If

      ' Streams older than version 3 leave these five integers at their field defaults.
      If TagVersionNumberRead >= 3 Then

        AdditionalAlarmLogDataInteger01 = info.GetInt32("AdditionalAlarmLogDataInteger01")
        AdditionalAlarmLogDataInteger02 = info.GetInt32("AdditionalAlarmLogDataInteger02")
        AdditionalAlarmLogDataInteger03 = info.GetInt32("AdditionalAlarmLogDataInteger03")
        AdditionalAlarmLogDataInteger04 = info.GetInt32("AdditionalAlarmLogDataInteger04")
        AdditionalAlarmLogDataInteger05 = info.GetInt32("AdditionalAlarmLogDataInteger05")

      End If

      ' Version 7 adds three more integers, and older streams leave them at their defaults.
      If TagVersionNumberRead >= 7 Then

        AdditionalAlarmLogDataInteger06 = info.GetInt32("AdditionalAlarmLogDataInteger06")
        AdditionalAlarmLogDataInteger07 = info.GetInt32("AdditionalAlarmLogDataInteger07")
        AdditionalAlarmLogDataInteger08 = info.GetInt32("AdditionalAlarmLogDataInteger08")

      End If

      ' The flag is cleared, and one alarm evaluation is then run with the clock that
      ' TimeStampIsUTC selects, local or UTC.
      m_WaitOnProcessingAlarms = False
      If TimeStampIsUTC = True Then
        ProcessAlarms(Date.UtcNow, "", False)
      Else
        ProcessAlarms(Date.Now, "", False)
      End If
      ' The time is read again after ProcessAlarms, so the stamped times can be slightly later
      ' than the time given to the evaluation.
      Dim CurrentTime As Date
      If TimeStampIsUTC = True Then
        CurrentTime = Date.UtcNow
      Else
        CurrentTime = Date.Now
      End If
      LastOneOrMoreAlarmsDisabledTime = CurrentTime
      LastOneOrMoreAlarmsPotentiallyDisabledTime = CurrentTime

    Catch ex As Exception

      ' The exception is only logged, and only when m_LogErrors is set. It is never rethrown.
      If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassTag: New: Main Exception: " & ex.Message)

    End Try

  End Sub

  ''' <summary>
  ''' Splits a full dotted path at its last period into m_Name and m_ReferencePath, passes the new
  ''' name to every parameter present and reruns alarms at CurrentTime. "Plant.Area.Pump1" gives
  ''' name "Pump1" and path "Plant.Area". "Pump1" gives an empty path. ".Pump1" has its last period
  ''' at index 0, so it gives name "Pump1" and an empty path. An empty string or a path ending in
  ''' "." such as "Plant." returns False and changes nothing. Value must already exist.
  ''' </summary>
  Friend Function SetName(ByVal FullTagPath As String, ByVal CurrentTime As Date) As Boolean

    If FullTagPath = "" Then
      Return False
    End If
    If FullTagPath.Contains(".") = True Then
      Dim LastPeriodIndex As Integer = FullTagPath.LastIndexOf(".")
      If LastPeriodIndex = FullTagPath.Length - 1 Then
        Return False
      End If
      ' The name is everything after the last period, and the reference path is everything before
      ' it; the period itself belongs to neither.
      m_Name = FullTagPath.Remove(0, LastPeriodIndex + 1)
      m_ReferencePath = FullTagPath.Remove(LastPeriodIndex)
    Else
      m_Name = FullTagPath
      m_ReferencePath = ""
    End If

    ' Each parameter receives both the full path and the short name. Limits that are Nothing are
    ' skipped, so only the limits this tag has are renamed.
    Value.SetName(FullTagPath, m_Name)
    If Not HighHighAlarmLimit Is Nothing Then
      HighHighAlarmLimit.SetName(FullTagPath, m_Name)
    End If
    If Not HighAlarmLimit Is Nothing Then
      HighAlarmLimit.SetName(FullTagPath, m_Name)
    End If
    If Not LowAlarmLimit Is Nothing Then
      LowAlarmLimit.SetName(FullTagPath, m_Name)
    End If
    If Not LowLowAlarmLimit Is Nothing Then
      LowLowAlarmLimit.SetName(FullTagPath, m_Name)
    End If
    If Not DigitalAlarmLimit Is Nothing Then
      DigitalAlarmLimit.SetName(FullTagPath, m_Name)
    End If
    If Not ROCAlarmLimit Is Nothing Then
      ROCAlarmLimit.SetName(FullTagPath, m_Name)
    End If

    ' Renaming always triggers a fresh alarm evaluation at the caller's time, unlike the array
    ' constructor, which can skip it.
    m_WaitOnProcessingAlarms = False
    ProcessAlarms(CurrentTime, "", False)
    LastOneOrMoreAlarmsDisabledTime = CurrentTime
    LastOneOrMoreAlarmsPotentiallyDisabledTime = CurrentTime

    Return True

  End Function

  ''' <summary>
  ''' Reads one tag record starting at IndexWithinArray and advances that ByRef index past it, so
  ''' the caller can read consecutive tags from the same array. The record layout is board number,
  ''' version, a record length from version 8 on, name, reference path, the Value block, six limit
  ''' blocks and eight integers. Parse errors are logged and swallowed.
  ''' </summary>
  Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Integer, ByVal CurrentTime As Date, ByVal EnableProcessAlarms As Boolean)

    ' -1 means the record carries no length, in which case the final index is wherever parsing
    ' stopped.
    Dim TagValueLength As Integer = -1
    Dim StartingIndex As Integer
    Try

      ' The record's start is kept so that a length from version 8 can position the index
      ' independently of how far parsing got.
      StartingIndex = IndexWithinArray

      Dim IOBoardNumberRead As Integer = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      Dim TagVersionNumberRead As Integer = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1

      ' Only records of version 8 or later store their total element count here.
      If TagVersionNumberRead >= 8 Then

        TagValueLength = CInt(ValuesArray(IndexWithinArray))
        IndexWithinArray += 1

      End If

      m_Name = CStr(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      m_ReferencePath = CStr(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1

      ' FullTagPath has to be built before the Value block is read, because a default Value is
      ' named from it.
      Dim FullTagPath As String
      If m_ReferencePath = "" Then
        FullTagPath = m_Name
      Else
        FullTagPath = m_ReferencePath & "." & m_Name
      End If

      ' A flag precedes Value. When it is True, ClassParameter parses the following elements and
      ' moves the index itself. When it is False, only the flag is consumed and a default
      ' parameter named "Value" is created, so Value is set on either branch.
      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        Value = New ClassParameter(ValuesArray, IndexWithinArray)
      Else
        IndexWithinArray += 1
        Value = New ClassParameter(FullTagPath, "Value", Me)
      End If
      Value.SetParentTag(Me)

      ' Each limit block starts with a flag. When it and the next element are both True, both are
      ' consumed and the limit is parsed from the array. Otherwise the field stays Nothing. The
      ' same layout repeats for the High, Low, LowLow, Digital and ROC limits.
      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        If CBool(ValuesArray(IndexWithinArray)) = True Then
          IndexWithinArray += 1
          HighHighAlarmLimit = New ClassParameter(ValuesArray, IndexWithinArray)
          HighHighAlarmLimit.SetParentTag(Me)
        End If
      Else
        IndexWithinArray += 1
      End If

      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        If CBool(ValuesArray(IndexWithinArray)) = True Then
          IndexWithinArray += 1
          HighAlarmLimit = New ClassParameter(ValuesArray, IndexWithinArray)
          HighAlarmLimit.SetParentTag(Me)
        End If
      Else
        IndexWithinArray += 1
      End If

      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        If CBool(ValuesArray(IndexWithinArray)) = True Then
          IndexWithinArray += 1
          LowAlarmLimit = New ClassParameter(ValuesArray, IndexWithinArray)
          LowAlarmLimit.SetParentTag(Me)
        End If
      Else
        IndexWithinArray += 1
      End If

      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        If CBool(ValuesArray(IndexWithinArray)) = True Then
          IndexWithinArray += 1
          LowLowAlarmLimit = New ClassParameter(ValuesArray, IndexWithinArray)
          LowLowAlarmLimit.SetParentTag(Me)
        End If
      Else
        IndexWithinArray += 1
      End If

      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        If CBool(ValuesArray(IndexWithinArray)) = True Then
          IndexWithinArray += 1
          DigitalAlarmLimit = New ClassParameter(ValuesArray, IndexWithinArray)
          DigitalAlarmLimit.SetParentTag(Me)
        End If
      Else
        IndexWithinArray += 1
      End If

      If CBool(ValuesArray(IndexWithinArray)) = True Then
        IndexWithinArray += 1
        If CBool(ValuesArray(IndexWithinArray)) = True Then
          IndexWithinArray += 1
          ROCAlarmLimit = New ClassParameter(ValuesArray, IndexWithinArray)
          ROCAlarmLimit.SetParentTag(Me)
        End If
      Else
        IndexWithinArray += 1
      End If

      ' Unlike the serialized form, all eight integers are read here with no version check, so
      ' each record must contain them.
      AdditionalAlarmLogDataInteger01 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      AdditionalAlarmLogDataInteger02 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      AdditionalAlarmLogDataInteger03 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      AdditionalAlarmLogDataInteger04 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      AdditionalAlarmLogDataInteger05 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1

      AdditionalAlarmLogDataInteger06 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      AdditionalAlarmLogDataInteger07 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1
      AdditionalAlarmLogDataInteger08 = CInt(ValuesArray(IndexWithinArray))
      IndexWithinArray += 1

      ' The trackers are rebuilt exactly as in the serialization constructor, from the parameters
      ' that survived parsing.
      If Value.TimeOnAndCountEnable = True Then
        ValueTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "Value", Value.TimeOnAndCountCurrentDayResetHour, Value.TimeOnAndCountCurrentDayResetMinute, Value.TimeOnAndCountPeriod1Minutes, Value.TimeOnAndCountPeriod2Minutes, Value.IsTrendPoint, Value.TimeOnUnits)
      End If
      If Not HighHighAlarmLimit Is Nothing Then
        If HighHighAlarmLimit.TimeOnAndCountEnable = True Then
          AlarmHighHighTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmHighHigh", HighHighAlarmLimit.TimeOnAndCountCurrentDayResetHour, HighHighAlarmLimit.TimeOnAndCountCurrentDayResetMinute, HighHighAlarmLimit.TimeOnAndCountPeriod1Minutes, HighHighAlarmLimit.TimeOnAndCountPeriod2Minutes, HighHighAlarmLimit.IsTrendPoint, HighHighAlarmLimit.TimeOnUnits)
        End If
      End If
      If Not HighAlarmLimit Is Nothing Then
        If HighAlarmLimit.TimeOnAndCountEnable = True Then
          AlarmHighTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmHigh", HighAlarmLimit.TimeOnAndCountCurrentDayResetHour, HighAlarmLimit.TimeOnAndCountCurrentDayResetMinute, HighAlarmLimit.TimeOnAndCountPeriod1Minutes, HighAlarmLimit.TimeOnAndCountPeriod2Minutes, HighAlarmLimit.IsTrendPoint, HighAlarmLimit.TimeOnUnits)
        End If
      End If
      If Not LowAlarmLimit Is Nothing Then
        If LowAlarmLimit.TimeOnAndCountEnable = True Then
          AlarmLowTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmLow", LowAlarmLimit.TimeOnAndCountCurrentDayResetHour, LowAlarmLimit.TimeOnAndCountCurrentDayResetMinute, LowAlarmLimit.TimeOnAndCountPeriod1Minutes, LowAlarmLimit.TimeOnAndCountPeriod2Minutes, LowAlarmLimit.IsTrendPoint, LowAlarmLimit.TimeOnUnits)
        End If
      End If
      If Not LowLowAlarmLimit Is Nothing Then
        If LowLowAlarmLimit.TimeOnAndCountEnable = True Then
          AlarmLowLowTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmLowLow", LowLowAlarmLimit.TimeOnAndCountCurrentDayResetHour, LowLowAlarmLimit.TimeOnAndCountCurrentDayResetMinute, LowLowAlarmLimit.TimeOnAndCountPeriod1Minutes, LowLowAlarmLimit.TimeOnAndCountPeriod2Minutes, LowLowAlarmLimit.IsTrendPoint, LowLowAlarmLimit.TimeOnUnits)
        End If
      End If
      If Not DigitalAlarmLimit Is Nothing Then
        If DigitalAlarmLimit.TimeOnAndCountEnable = True Then
          AlarmDigitalTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmDigital", DigitalAlarmLimit.TimeOnAndCountCurrentDayResetHour, DigitalAlarmLimit.TimeOnAndCountCurrentDayResetMinute, DigitalAlarmLimit.TimeOnAndCountPeriod1Minutes, DigitalAlarmLimit.TimeOnAndCountPeriod2Minutes, DigitalAlarmLimit.IsTrendPoint, DigitalAlarmLimit.TimeOnUnits)
        End If
      End If
      If Not ROCAlarmLimit Is Nothing Then
        If ROCAlarmLimit.TimeOnAndCountEnable = True Then
          AlarmROCTimeOnAndCount = New ClassTimeOnAndCountParameter(FullTagPath, "AlarmROC", ROCAlarmLimit.TimeOnAndCountCurrentDayResetHour, ROCAlarmLimit.TimeOnAndCountCurrentDayResetMinute, ROCAlarmLimit.TimeOnAndCountPeriod1Minutes, ROCAlarmLimit.TimeOnAndCountPeriod2Minutes, ROCAlarmLimit.IsTrendPoint, ROCAlarmLimit.TimeOnUnits)
        End If
      End If

      ' The caller can skip the initial alarm evaluation, for example when it loads many tags at
      ' once. The two disabled times are stamped either way.
      m_WaitOnProcessingAlarms = False
      If EnableProcessAlarms = True Then
        ProcessAlarms(CurrentTime, "", False)
      End If
      LastOneOrMoreAlarmsDisabledTime = CurrentTime
      LastOneOrMoreAlarmsPotentiallyDisabledTime = CurrentTime

    Catch ex As Exception

      ' Logged and swallowed. If a length was read before the failure, the repositioning below
      ' still moves the index to the end of the record.
      If FENREVELLogs.m_LogErrors = True Then FENREVELLogs.LogError("ClassTag: New from file: Main Exception: " & ex.Message)

    End Try

    ' This sits outside the Try, so it runs even after an exception and overrides the parsed
    ' position. For example, StartingIndex 100 and TagValueLength 40 leave IndexWithinArray at
    ' 140, whatever the parsing consumed. If the failure came before the length was read, the
    ' index stays where parsing stopped.
    If TagValueLength > -1 Then
      IndexWithinArray = StartingIndex + TagValueLength
    End If

  End Sub

#End Region

End Class
