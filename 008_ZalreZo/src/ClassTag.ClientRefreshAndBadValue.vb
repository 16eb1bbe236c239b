' Routes client subscriptions, value refreshes and bad-quality marking from a tag to the parts it
' holds: the main Value, up to six optional alarm limits (high-high, high, low, low-low, digital,
' rate of change) and one time-on-and-count tracker for each of those seven. Every method handles
' Value first and then the limits, so limit alarm status is settled before the separate levels.
' Parameter names from clients are matched by prefix or exact name, and the alarm prefixes never
' overlap, so a name reaches at most one alarm level. RefreshValues and SetAsBadValue hold
' m_WaitOnProcessingAlarms while parts change, then run ProcessAlarms once.
Option Strict Off
Option Explicit On

Imports System.DateTime
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization

Partial Class ClassTag
   Implements ISerializable

#Region "***** Parameter Declarations *****"

#End Region

#Region "***** Scan Functions *****"

   ''' <summary>
   ''' Registers each requested client parameter with the part that owns it, checking or creating
   ''' nothing for names that match no part. A name found in FENREVELLists.AddClientItemsList goes
   ''' to Value alone and skips every alarm and counter check. Any other name is tested against each
   ''' alarm level in turn. For example, "AlarmLowCount" fails the "LowAlarm" and "LowLowAlarm"
   ''' prefixes and reaches AlarmLowTimeOnAndCount only if LowAlarmLimit exists and has
   ''' TimeOnAndCountEnable set.
   ''' </summary>
   Friend Sub AddClientItems(localParametersToAdd As String())
      Dim localParameterName As String
      Dim localTimestamp As DateTime

      ' One timestamp is taken before the loop, so every CheckIf call for this batch gets the same
      ' time, UTC or local as TimeStampIsUTC selects.
      If TimeStampIsUTC Then localTimestamp = DateTime.UtcNow Else localTimestamp = DateTime.Now

      ' Names are handled in array order, and a duplicate name is passed to its owner again.
      For Each localParameterName In localParametersToAdd

         'Check for ConnectionParamters
         If FENREVELLists.AddClientItemsList.Contains(localParameterName) Then
            ' Names in this list belong to Value. The GoTo stops them from also being matched
            ' against the alarm prefixes below.
            Value.AddClientItems(localParameterName)
            ' Jumps to the label just before Next, which acts as a continue for this loop.
            GoTo EndOfNext
         End If

         'Start parsing tag string variable
         If Value.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("ValueTimeOn") Or localParameterName.StartsWith("ValueCount")) Then ValueTimeOnAndCount.AddClientItems(localParameterName)

         'Need to make sure limit alarm status gets processed before HH, H, etc.
         If localParameterName.StartsWith("HighHighAlarm") Or localParameterName = "AlarmStatusHighHigh" Then CheckIfHighHighAlarmLimit(localTimestamp)
         ' The CheckIf call just above runs before this null test, so a limit that the call sets
         ' up is already seen here for the same name. A name for another level skips the CheckIf,
         ' and this block then runs only if the limit already exists.
         If HighHighAlarmLimit IsNot Nothing Then
            If localParameterName.StartsWith("HighHighAlarm") Or localParameterName = "AlarmStatusHighHigh" Then HighHighAlarmLimit.AddClientItems(localParameterName)
            ' The counter is reached only through its limit's TimeOnAndCountEnable, so a counter
            ' field is never touched while its limit is Nothing.
            If HighHighAlarmLimit.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("AlarmHighHighTimeOn") Or localParameterName.StartsWith("AlarmHighHighCount")) Then AlarmHighHighTimeOnAndCount.AddClientItems(localParameterName)
         End If

         ' "HighAlarm" cannot match "HighHighAlarm..." names: the fifth letter is "A" here but "H"
         ' there. The same holds for "LowAlarm" against "LowLowAlarm".
         If localParameterName.StartsWith("HighAlarm") Or localParameterName = "AlarmStatusHigh" Then CheckIfHighAlarmLimit(localTimestamp)
         If HighAlarmLimit IsNot Nothing Then
            If localParameterName.StartsWith("HighAlarm") Or localParameterName = "AlarmStatusHigh" Then HighAlarmLimit.AddClientItems(localParameterName)
            If HighAlarmLimit.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("AlarmHighTimeOn") Or localParameterName.StartsWith("AlarmHighCount")) Then AlarmHighTimeOnAndCount.AddClientItems(localParameterName)
         End If

         If localParameterName.StartsWith("LowAlarm") Or localParameterName = "AlarmStatusLow" Then CheckIfLowAlarmLimit(localTimestamp)
         If LowAlarmLimit IsNot Nothing Then
            If localParameterName.StartsWith("LowAlarm") Or localParameterName = "AlarmStatusLow" Then LowAlarmLimit.AddClientItems(localParameterName)
            If LowAlarmLimit.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("AlarmLowTimeOn") Or localParameterName.StartsWith("AlarmLowCount")) Then AlarmLowTimeOnAndCount.AddClientItems(localParameterName)
         End If

         If localParameterName.StartsWith("LowLowAlarm") Or localParameterName = "AlarmStatusLowLow" Then CheckIfLowLowAlarmLimit(localTimestamp)
         If LowLowAlarmLimit IsNot Nothing Then
            If localParameterName.StartsWith("LowLowAlarm") Or localParameterName = "AlarmStatusLowLow" Then LowLowAlarmLimit.AddClientItems(localParameterName)
            If LowLowAlarmLimit.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("AlarmLowLowTimeOn") Or localParameterName.StartsWith("AlarmLowLowCount")) Then AlarmLowLowTimeOnAndCount.AddClientItems(localParameterName)
         End If

         ' Digital and rate-of-change levels follow the same three steps as the four analog
         ' levels: check the limit, register on the limit, then register on its counter.
         If localParameterName.StartsWith("DigitalAlarm") Or localParameterName = "AlarmStatusDigital" Then CheckIfDigitalAlarmLimit(localTimestamp)
         If DigitalAlarmLimit IsNot Nothing Then
            If localParameterName.StartsWith("DigitalAlarm") Or localParameterName = "AlarmStatusDigital" Then DigitalAlarmLimit.AddClientItems(localParameterName)
            If DigitalAlarmLimit.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("AlarmDigitalTimeOn") Or localParameterName.StartsWith("AlarmDigitalCount")) Then AlarmDigitalTimeOnAndCount.AddClientItems(localParameterName)
         End If

         If localParameterName.StartsWith("ROCAlarm") Or localParameterName = "AlarmStatusROC" Then CheckIfROCAlarmLimit(localTimestamp)
         If ROCAlarmLimit IsNot Nothing Then
            If localParameterName.StartsWith("ROCAlarm") Or localParameterName = "AlarmStatusROC" Then ROCAlarmLimit.AddClientItems(localParameterName)
            If ROCAlarmLimit.TimeOnAndCountEnable = True AndAlso (localParameterName.StartsWith("AlarmROCTimeOn") Or localParameterName.StartsWith("AlarmROCCount")) Then AlarmROCTimeOnAndCount.AddClientItems(localParameterName)
         End If
' Every name ends here, whether it was claimed by Value or tested against all six levels.
EndOfNext:

      Next

   End Sub

   ''' <summary>
   ''' Asks every existing part to resend its client items. Value is always present here, and each
   ''' limit is null-checked. Limits are refreshed before any counter.
   ''' </summary>
   Friend Sub RefreshAllClientItems()

      Value.RefreshAllClientItems()
      If HighHighAlarmLimit IsNot Nothing Then HighHighAlarmLimit.RefreshAllClientItems()
      If HighAlarmLimit IsNot Nothing Then HighAlarmLimit.RefreshAllClientItems()
      If LowAlarmLimit IsNot Nothing Then LowAlarmLimit.RefreshAllClientItems()
      If LowLowAlarmLimit IsNot Nothing Then LowLowAlarmLimit.RefreshAllClientItems()
      If ROCAlarmLimit IsNot Nothing Then ROCAlarmLimit.RefreshAllClientItems()
      If DigitalAlarmLimit IsNot Nothing Then DigitalAlarmLimit.RefreshAllClientItems()

      ' Counters are gated by the enable flag on their owner instead of a null check. An owning
      ' limit that is Nothing is tested first, and AndAlso skips the counter.
      If Value.TimeOnAndCountEnable = True Then ValueTimeOnAndCount.RefreshAllClientItems()
      If HighHighAlarmLimit IsNot Nothing AndAlso HighHighAlarmLimit.TimeOnAndCountEnable = True Then AlarmHighHighTimeOnAndCount.RefreshAllClientItems()
      If HighAlarmLimit IsNot Nothing AndAlso HighAlarmLimit.TimeOnAndCountEnable = True Then AlarmHighTimeOnAndCount.RefreshAllClientItems()
      If LowAlarmLimit IsNot Nothing AndAlso LowAlarmLimit.TimeOnAndCountEnable = True Then AlarmLowTimeOnAndCount.RefreshAllClientItems()
      If LowLowAlarmLimit IsNot Nothing AndAlso LowLowAlarmLimit.TimeOnAndCountEnable = True Then AlarmLowLowTimeOnAndCount.RefreshAllClientItems()
      If DigitalAlarmLimit IsNot Nothing AndAlso DigitalAlarmLimit.TimeOnAndCountEnable = True Then AlarmDigitalTimeOnAndCount.RefreshAllClientItems()
      If ROCAlarmLimit IsNot Nothing AndAlso ROCAlarmLimit.TimeOnAndCountEnable = True Then AlarmROCTimeOnAndCount.RefreshAllClientItems()

   End Sub

   ''' <summary>
   ''' Refreshes the Value, the limits and their counters for one of three modes. A full refresh has
   ''' ClientRefreshOnly False and reaches every part. A trend refresh has TrendRefreshOnly True and
   ''' also reaches every part. A client refresh has only ClientRefreshOnly True and reaches just
   ''' the part that owns ParameterNameToRefresh. Only a full refresh then runs ProcessAlarms.
   ''' ParameterNameToRefresh must not be Nothing, because the alarm sections call StartsWith on it
   ''' whatever the flags are.
   ''' </summary>
   Friend Sub RefreshValues(AddForClients As Boolean, ClientRefreshOnly As Boolean, TrendRefreshOnly As Boolean, ParameterNameToRefresh As String)

      Try
         ' Raised before any part changes and lowered only after the last limit and counter are
         ' refreshed, so other code that reads this flag can wait for a finished set of limit
         ' states.
         m_WaitOnProcessingAlarms = True

         '*****************************************************************************************************************************
         'Need to make sure limit alarm status gets processed before HH, H, etc.

         'Process CurrentValue
         If ClientRefreshOnly = False OrElse TrendRefreshOnly = True OrElse ParameterNameToRefresh.StartsWith("Value") OrElse ParameterNameToRefresh = "Total" OrElse ParameterNameToRefresh = "TotalPrevious" OrElse ParameterNameToRefresh = "TotalSamples" OrElse ParameterNameToRefresh = "TotalPreviousSamples" OrElse ParameterNameToRefresh = "TotalAverage" OrElse ParameterNameToRefresh = "TotalPreviousAverage" OrElse ParameterNameToRefresh.StartsWith("Total_") OrElse ParameterNameToRefresh.StartsWith("Quality_") OrElse ParameterNameToRefresh.StartsWith("JSON-") OrElse ParameterNameToRefresh = "Description" OrElse ParameterNameToRefresh = "TagName" OrElse ParameterNameToRefresh = "TagNameWithoutGroups" OrElse ParameterNameToRefresh = "OneOrMoreAlarmsDisabled" OrElse ParameterNameToRefresh = "OneOrMoreAlarmsPotentiallyDisabled" OrElse ParameterNameToRefresh = "Quality" OrElse ParameterNameToRefresh = "QualityActual" OrElse ParameterNameToRefresh = "OPCQuality" OrElse ParameterNameToRefresh = "TrimAtFirstNull" OrElse ParameterNameToRefresh = "ResetValue" OrElse ParameterNameToRefresh = "ResetTimeDelay" OrElse ParameterNameToRefresh = "TrendPoint" OrElse ParameterNameToRefresh = "Timestamp" OrElse ParameterNameToRefresh = "TimeStamp" OrElse ParameterNameToRefresh = "TimestampString" OrElse ParameterNameToRefresh = "TimestampTicks" OrElse ParameterNameToRefresh = "TimestampUNIX" OrElse ParameterNameToRefresh = "TimestampPolled" OrElse ParameterNameToRefresh = "TimestampPolledString" OrElse ParameterNameToRefresh = "TimestampPolledTicks" OrElse ParameterNameToRefresh = "TimestampPolledUNIX" OrElse ParameterNameToRefresh = "PreviousTimestamp" OrElse ParameterNameToRefresh = "PreviousTimestampString" OrElse ParameterNameToRefresh = "PreviousTimestampTicks" OrElse ParameterNameToRefresh = "PreviousValue" OrElse ParameterNameToRefresh = "Gain" OrElse ParameterNameToRefresh = "Offset" OrElse ParameterNameToRefresh = "HighRange" OrElse ParameterNameToRefresh = "LowRange" OrElse ParameterNameToRefresh = "ReadOnlyValue" OrElse ParameterNameToRefresh = "WriteOnlyValue" OrElse ParameterNameToRefresh = "IsReadOnly" OrElse ParameterNameToRefresh = "DataSource" OrElse ParameterNameToRefresh = "Calculation" OrElse ParameterNameToRefresh = "KeysAndTags" OrElse ParameterNameToRefresh = "OPCItem" OrElse ParameterNameToRefresh = "Tag" OrElse ParameterNameToRefresh = "UDPClientTag" OrElse ParameterNameToRefresh = "DataType" OrElse ParameterNameToRefresh = "SourceWhenBad" OrElse ParameterNameToRefresh = "SimulationRate" OrElse ParameterNameToRefresh = "SimulationType" OrElse ParameterNameToRefresh = "EnableBitmask" OrElse ParameterNameToRefresh = "BitmaskCompress" OrElse ParameterNameToRefresh = "Bitmask" OrElse ParameterNameToRefresh = "DefaultValueWhenBad" OrElse ParameterNameToRefresh = "DefaultValueDataTypeWhenBad" OrElse ParameterNameToRefresh = "OPCUpdateRate" OrElse ParameterNameToRefresh = "OPCItemKeepOnScan" OrElse ParameterNameToRefresh = "OverrideOPCQualityWhenBad" OrElse ParameterNameToRefresh = "JSONStructure" OrElse ParameterNameToRefresh = "JSONStructureFromTag" OrElse ParameterNameToRefresh = "JSONStructureTag" OrElse ParameterNameToRefresh = "OPCDeviceRead" OrElse ParameterNameToRefresh = "OPCDeviceReadTag" OrElse ParameterNameToRefresh = "ABAddress" OrElse ParameterNameToRefresh = "SiemensAddress" OrElse ParameterNameToRefresh = "OPCEnumerate" OrElse ParameterNameToRefresh = "OPCEnumerateStrings" OrElse ParameterNameToRefresh = "TargetEnableOPCItem" OrElse ParameterNameToRefresh = "TargetEnable" OrElse ParameterNameToRefresh = "TargetOPCItem" OrElse ParameterNameToRefresh = "TargetOPCUpdateRate" OrElse ParameterNameToRefresh = "TargetFloatDeadband" OrElse ParameterNameToRefresh = "TargetWriteContinuously" OrElse ParameterNameToRefresh = "TargetWriteContinuouslyFrequency" OrElse ParameterNameToRefresh = "Units" OrElse ParameterNameToRefresh = "Document" OrElse ParameterNameToRefresh = "TagID" OrElse ParameterNameToRefresh = "TimeOnAndCountsEnable" OrElse ParameterNameToRefresh = "TimeOnAndCountsDailyResetHour" OrElse ParameterNameToRefresh = "TimeOnAndCountsDailyResetMinute" OrElse ParameterNameToRefresh = "TimeOnAndCountsPeriod1" OrElse ParameterNameToRefresh = "TimeOnAndCountsPeriod2" OrElse ParameterNameToRefresh = "TimeOnAndCountsResetEnable" OrElse ParameterNameToRefresh = "TimeOnAndCountsResetTag" OrElse ParameterNameToRefresh = "TimeOnUnits" OrElse ParameterNameToRefresh = "LimitWrites" OrElse ParameterNameToRefresh = "AlarmsDailyTimeRangeDisable" OrElse ParameterNameToRefresh = "AlarmsDailyTimeRangeDisableStartHour" OrElse ParameterNameToRefresh = "AlarmsDailyTimeRangeDisableStartMinute" OrElse ParameterNameToRefresh = "AlarmsDailyTimeRangeDisableEndHour" OrElse ParameterNameToRefresh = "AlarmsDailyTimeRangeDisableEndMinute" OrElse ParameterNameToRefresh = "AlarmsDateRangeDisable" OrElse ParameterNameToRefresh = "AlarmsDateRangeDisableStart" OrElse ParameterNameToRefresh = "AlarmsDateRangeDisableStartString" OrElse ParameterNameToRefresh = "AlarmsDateRangeDisableEnd" OrElse ParameterNameToRefresh = "AlarmsDateRangeDisableEndString" Then
            ' Reached on a full or trend refresh, or when the name is one Value owns: a "Value",
            ' "Total_", "Quality_" or "JSON-" prefix, or one of the exact names in the list. Any
            ' other client name, such as "HighAlarmSetpoint", skips Value and is left to the alarm
            ' sections.
            Value.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If


         ' A "ValueTime..." or "ValueCount..." name also starts with "Value", so on a client
         ' refresh it reaches both Value.RefreshValue above and this counter.
         If Value.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("ValueTime") Or ParameterNameToRefresh.StartsWith("ValueCount")) Then
            ValueTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If

         ' Unlike in AddClientItems, the CheckIf calls here take no timestamp. Each one runs only
         ' when the name belongs to its own level, even during a full refresh.
         If ParameterNameToRefresh.StartsWith("HighHighAlarm") Or ParameterNameToRefresh = "AlarmStatusHighHigh" Then CheckIfHighHighAlarmLimit()
         If HighHighAlarmLimit IsNot Nothing Then
            ' VB's Or evaluates every operand. The result is the same as OrElse, but StartsWith
            ' still runs when ClientRefreshOnly is False.
            If ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("HighHighAlarm") Or ParameterNameToRefresh = "AlarmStatusHighHigh" Then HighHighAlarmLimit.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)

            ' Worked case: ClientRefreshOnly True, TrendRefreshOnly False, name
            ' "AlarmHighHighCount". The limit refresh on the line above is skipped because the
            ' name lacks "HighHighAlarm", and this counter refreshes if the limit has
            ' TimeOnAndCountEnable set.
            If HighHighAlarmLimit.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("AlarmHighHighTime") Or ParameterNameToRefresh.StartsWith("AlarmHighHighCount")) Then
               AlarmHighHighTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
            End If
         End If

         If ParameterNameToRefresh.StartsWith("HighAlarm") Or ParameterNameToRefresh = "AlarmStatusHigh" Then CheckIfHighAlarmLimit()
         If HighAlarmLimit IsNot Nothing Then
            If ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("HighAlarm") Or ParameterNameToRefresh = "AlarmStatusHigh" Then HighAlarmLimit.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)

            ' "AlarmHighTime" cannot match "AlarmHighHighTime..." names, because they differ at
            ' the tenth letter. The "AlarmLowTime" and "AlarmLowLowTime" prefixes differ in the
            ' same way.
            If HighAlarmLimit.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("AlarmHighTime") Or ParameterNameToRefresh.StartsWith("AlarmHighCount")) Then AlarmHighTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If

         If ParameterNameToRefresh.StartsWith("LowAlarm") Or ParameterNameToRefresh = "AlarmStatusLow" Then CheckIfLowAlarmLimit()
         If LowAlarmLimit IsNot Nothing Then
            If ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("LowAlarm") Or ParameterNameToRefresh = "AlarmStatusLow" Then LowAlarmLimit.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)

            If LowAlarmLimit.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("AlarmLowTime") Or ParameterNameToRefresh.StartsWith("AlarmLowCount")) Then AlarmLowTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If

         If ParameterNameToRefresh.StartsWith("LowLowAlarm") Or ParameterNameToRefresh = "AlarmStatusLowLow" Then CheckIfLowLowAlarmLimit()
         If LowLowAlarmLimit IsNot Nothing Then
            If ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("LowLowAlarm") Or ParameterNameToRefresh = "AlarmStatusLowLow" Then LowLowAlarmLimit.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)

            If LowLowAlarmLimit.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("AlarmLowLowTime") Or ParameterNameToRefresh.StartsWith("AlarmLowLowCount")) Then AlarmLowLowTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If

         If ParameterNameToRefresh.StartsWith("DigitalAlarm") Or ParameterNameToRefresh = "AlarmStatusDigital" Then CheckIfDigitalAlarmLimit()
         If DigitalAlarmLimit IsNot Nothing Then
            If ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("DigitalAlarm") Or ParameterNameToRefresh = "AlarmStatusDigital" Then DigitalAlarmLimit.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
            If DigitalAlarmLimit.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("AlarmDigitalTime") Or ParameterNameToRefresh.StartsWith("AlarmDigitalCount")) Then AlarmDigitalTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If

         If ParameterNameToRefresh.StartsWith("ROCAlarm") Or ParameterNameToRefresh = "AlarmStatusROC" Then CheckIfROCAlarmLimit()
         If ROCAlarmLimit IsNot Nothing Then
            If ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("ROCAlarm") Or ParameterNameToRefresh = "AlarmStatusROC" Then ROCAlarmLimit.RefreshValue(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
            If ROCAlarmLimit.TimeOnAndCountEnable = True AndAlso (ClientRefreshOnly = False Or TrendRefreshOnly = True Or ParameterNameToRefresh.StartsWith("AlarmROCTime") Or ParameterNameToRefresh.StartsWith("AlarmROCCount")) Then AlarmROCTimeOnAndCount.RefreshValues(AddForClients, ClientRefreshOnly, TrendRefreshOnly, ParameterNameToRefresh)
         End If

         '*****************************************************************************************************************************

         m_WaitOnProcessingAlarms = False

         ' Alarm evaluation runs only on a full refresh. A trend pass or a single client parameter
         ' refresh leaves alarm state as it is.
         If ClientRefreshOnly = False And TrendRefreshOnly = False Then
            If TimeStampIsUTC Then
               ProcessAlarms(DateTime.UtcNow, "", False)
            Else
               ProcessAlarms(DateTime.Now, "", False)
            End If
         End If

      Catch ex As Exception
         ' Any exception ends the refresh where it happened. It is logged only when error logging
         ' is on and is not rethrown to the caller.
         If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: RefreshValues: Exception: " & ex.Message)
      End Try

   End Sub

#End Region

#Region "***** Bad Tag Handling  *****"

   ''' <summary>
   ''' Marks the tag's value and every existing limit as bad and evaluates alarms on that state. The
   ''' time-on-and-count trackers are marked bad only after that evaluation.
   ''' </summary>
   Friend Sub SetAsBadValue()
      Try
         ' Held until all six limits are marked, so the limits are seen together with the Value
         ' already set bad.
         m_WaitOnProcessingAlarms = True

         'Need to make sure limit alarm status gets processed before HH, H, etc.
         Value.SetAsBadValue()

         ' Only limits that exist are marked. Order follows Value first, so limit alarm status is
         ' processed before the levels.
         If HighHighAlarmLimit IsNot Nothing Then HighHighAlarmLimit.SetAsBadValue()
         If HighAlarmLimit IsNot Nothing Then HighAlarmLimit.SetAsBadValue()
         If LowAlarmLimit IsNot Nothing Then LowAlarmLimit.SetAsBadValue()
         If LowLowAlarmLimit IsNot Nothing Then LowLowAlarmLimit.SetAsBadValue()
         If DigitalAlarmLimit IsNot Nothing Then DigitalAlarmLimit.SetAsBadValue()
         If ROCAlarmLimit IsNot Nothing Then ROCAlarmLimit.SetAsBadValue()

         ' Lowered before ProcessAlarms, which runs exactly once for the whole bad transition
         ' rather than once per part.
         m_WaitOnProcessingAlarms = False

         ' Unlike RefreshValues, this evaluation has no mode flag and runs on every call.
         If TimeStampIsUTC Then
            ProcessAlarms(DateTime.UtcNow, "", False)
         Else
            ProcessAlarms(DateTime.Now, "", False)
         End If

         'TimeOnAndCounters Setting as Bad
         If ValueTimeOnAndCount IsNot Nothing Then ValueTimeOnAndCount.SetAsBadValue()
         ' Counters are chosen by null check alone, not by their owner's TimeOnAndCountEnable. So
         ' a counter that exists for a limit with counting turned off is still marked bad.
         If AlarmHighHighTimeOnAndCount IsNot Nothing Then AlarmHighHighTimeOnAndCount.SetAsBadValue()
         If AlarmHighTimeOnAndCount IsNot Nothing Then AlarmHighTimeOnAndCount.SetAsBadValue()
         If AlarmLowTimeOnAndCount IsNot Nothing Then AlarmLowTimeOnAndCount.SetAsBadValue()
         If AlarmLowLowTimeOnAndCount IsNot Nothing Then AlarmLowLowTimeOnAndCount.SetAsBadValue()
         If AlarmDigitalTimeOnAndCount IsNot Nothing Then AlarmDigitalTimeOnAndCount.SetAsBadValue()
         If AlarmROCTimeOnAndCount IsNot Nothing Then AlarmROCTimeOnAndCount.SetAsBadValue()

      Catch ex As Exception
         ' On any exception the remaining parts are left unmarked. The message is logged when
         ' error logging is on, and the exception does not reach the caller.
         If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTag: SetAsBadValue: Main Exception: " & ex.Message)
      End Try
   End Sub

#End Region

End Class
