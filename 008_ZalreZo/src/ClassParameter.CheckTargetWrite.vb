' Decides, on each call, whether a tag's configured target should be written, and passes the
' result to OASTarget or to the shared MQTT queue. The checks run in a fixed order. Missing or
' disabled target settings unregister the route, and bad quality is filtered out. Non-continuous
' MQTT source updates are queued directly, and bad-quality and repeat-when-bad writes are paced.
' For other destinations, good values are compared with the target value, and unchanged ones are
' dropped. Writes only go out when DataRoute_License or Azure_License is set, and a change in
' license state raises a system alarm once. The flags m_PreviousTargetAdded,
' m_PreviousTargetWrite, m_TargetParameterChanged and m_LastOPCQualityForTarget carry state
' between calls and choose between a full registration and a value-only update.
Imports ToolboxVB
Imports System.Diagnostics.Eventing.Reader
Imports System.Diagnostics.Stopwatch
Imports System.Reflection.Metadata.Ecma335
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml.Serialization
Imports Google.Protobuf
Imports Microsoft.Azure.Devices.Common
Imports Microsoft.Azure.Devices.Common.Security.Authorization
Imports Newtonsoft.Json.Linq
Imports NModbus
Imports NormeTra.UaServer
Imports CallaTec

Partial Friend Class ClassParameter
#Region "Set Driver Parameter"

    ''' <summary>
    ''' Check if need to write Target value to OPC Item or Tag
    ''' </summary>
    Private Sub CheckTargetWrite(ByVal FromSourceUpdate As Boolean)
        ' Tags without a target object do nothing at all; every branch below reads
        ' m_ParameterTarget, so this one test guards the whole method.
        If m_ParameterTarget IsNot Nothing Then

            ' Counted for every tag that has a target, before any configuration, quality or
            ' license check, so the count includes calls that end up writing nothing.
            TestInstrumentation.IncrementRoute(Me.m_FullTagPath)

            ' Any exception that is not caught by an inner handler lands in the catch at the end,
            ' for example one from the text comparison, which has no Try of its own. It is logged
            ' there and ends the call with no write. Flags changed before the failure stay
            ' changed.
            Try

                ' And and AndAlso bind tighter than Or, so this reads: target disabled, or the
                ' chosen destination lacks its address. The address is the OPC item, the tag, the
                ' Azure IoT driver interface, or the MQTT driver interface or topic. Or does not
                ' short-circuit, so every term is evaluated. For example, an MQTT target with an
                ' interface but an empty topic counts as unconfigured and is removed.
                If m_ParameterTarget.m_TargetEnable = False Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem AndAlso m_ParameterTarget.m_TargetOPCItem = "" Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag AndAlso m_ParameterTarget.m_TargetTag = "" Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.AzureIoT AndAlso m_ParameterTarget.m_TargetAzureIoTDriverInterface = "" Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.MQTT AndAlso (m_ParameterTarget.m_TargetMQTTDriverInterface = "" Or m_ParameterTarget.m_TargetMQTTTopic = "") Then

                    'If target value is configured as disabled, or no server item has been assigned to the target. Set target write to false.
                    If m_ParameterTarget.m_PreviousTargetAdded = True Then
                        'Need to remove target settings on quality/write frequency change
                        OASTarget.RemoveTargetWrite(m_FullTagPath)
                        ' Cleared right after the removal, so RemoveTargetWrite runs once when the
                        ' target becomes unconfigured and not again on every later call.
                        m_ParameterTarget.m_PreviousTargetAdded = False
                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "Target disabled in " & Me.m_FullTagPath)
                    End If
                    ' After this both flags are False. So when the target is configured again, the
                    ' next call that reaches the comparison branch skips the equality check and
                    ' always registers a fresh write.
                    m_ParameterTarget.m_PreviousTargetWrite = False
                    Exit Sub

                End If

                ' Not binds tighter than And, and And tighter than Or, while each = comparison
                ' binds before Not. So this reads: the destination is neither Azure IoT nor MQTT,
                ' and either the source is bad, or m_TargetQuality and WriteWhenBad are both
                ' False. A bad source is let through only when IncludeQualityWithWrites is set and
                ' the destination is an OPC item. Example: a Tag target with good quality,
                ' m_TargetQuality False and WriteWhenBad False exits here. Azure IoT and MQTT
                ' targets never stop here.
                If (Not (Me.m_Quality Or (ModuleCommon.IncludeQualityWithWrites And m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem)) Or Not m_ParameterTarget.m_TargetQuality And Not ModuleCommon.WriteWhenBad) And Not m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.AzureIoT And Not m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.MQTT Then

                    ' Only a log line; no flag changes, so a later good value carries on from the
                    ' same state.
                    If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "Quality is bad from " & Me.m_FullTagPath)

                    Exit Sub

                ElseIf FromSourceUpdate = True AndAlso m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.MQTT And m_ParameterTarget.m_TargetWriteContinuously = False Then
                    ' Write to MQTT on source and non write continusouly write to MQTT

                    Dim Values(8) As Object

                    ' Only a source update for an MQTT target that is not written continuously
                    ' reaches this branch. Continuous MQTT targets and calls not from a source
                    ' update fall to the paced branch instead. Nothing here checks the license or
                    ' OASTarget. Bad-quality values are queued too, because the quality filter
                    ' above never applies to MQTT. The nine entries go into one flat list, each
                    ' known only by its position, so they are added inside one SyncLock to stay
                    ' together.
                    SyncLock MQTTWriteValuesQueue
                        MQTTWriteValuesQueue.Add("MQTT")
                        MQTTWriteValuesQueue.Add(m_ParameterTarget.m_TargetMQTTDriverInterface)
                        MQTTWriteValuesQueue.Add(m_ParameterTarget.m_TargetMQTTTopic)
                        ' QoS is stored as a plain Integer rather than in its configured type.
                        MQTTWriteValuesQueue.Add(CInt(m_ParameterTarget.m_TargetMQTTQoS))
                        MQTTWriteValuesQueue.Add(m_ParameterTarget.m_TargetMQTTIncludeTimeStamp)
                        MQTTWriteValuesQueue.Add(m_ParameterTarget.m_TargetMQTTIncludeQuality)
                        ' The value sent is m_ValueToUse, here and in every OASTarget call below,
                        ' while the equality checks further down compare m_Value with the target
                        ' value.
                        MQTTWriteValuesQueue.Add(m_ValueToUse) 'Must use the deadband converted value
                        ' This entry uses m_LastTimeStamp, whereas the OASTarget calls below pass
                        ' the TimeStamp member.
                        MQTTWriteValuesQueue.Add(m_LastTimeStamp)
                        MQTTWriteValuesQueue.Add(m_Quality)

                        ' The log text is built while the queue lock is still held, so slow
                        ' logging also holds up other code that locks MQTTWriteValuesQueue.
                        If OASLogs.m_LogTransactionsDataRoute = True Then
                            Dim LogString As String = "MQTT write from " & Me.m_FullTagPath
                            ' ToString on a value of Nothing throws; the catch appends the
                            ' exception message instead, so the log line is still written.
                            Try
                                LogString = LogString & ControlChars.NewLine
                                LogString = LogString & "Driver Interface: " & m_ParameterTarget.m_TargetMQTTDriverInterface
                                LogString = LogString & ControlChars.NewLine
                                LogString = LogString & "Topic: " & m_ParameterTarget.m_TargetMQTTTopic
                                LogString = LogString & ControlChars.NewLine
                                If m_Quality = True Then
                                    LogString = LogString & "Value: " & m_ValueToUse.ToString
                                Else
                                    LogString = LogString & "Bad Quality"
                                End If

                            Catch ex As Exception
                                LogString = LogString & "Exception converting values to string " & ex.Message
                            End Try
                            OASLogs.LogCustomString("DataRoute-TagToTag", LogString)
                        End If

                    End SyncLock

                    ' Returning here keeps this path from also registering with OASTarget or
                    ' changing m_PreviousTargetWrite and m_PreviousTargetAdded.
                    Exit Sub


                ElseIf ModuleCommon.WriteWhenBad And Not m_ParameterTarget.m_TargetQuality Or Not m_Quality Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.AzureIoT Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.MQTT Then

                    'If source quality is bad and quality write when bad is set and target quality is not used 
                    '     or if source quality is bad OR target quality is bad and target quality is used.
                    '
                    'Use of write frequency when bad. Continue to write the target at the configured frequency if the source tag is bad. This
                    '   allows a watchdog to be created in a PLC if the target value is monitored

                    Dim ContinueToWrite As Boolean = True
                    ' This branch is reached when WriteWhenBad is set and m_TargetQuality is
                    ' False, or the source is bad, or the destination is Azure IoT or MQTT.
                    ' Because m_Quality False always lands here, the final else branch only ever
                    ' sees good quality. A WriteFrequencyWhenBad of 0 or above 1000000 turns the
                    ' repeat off. Azure IoT and MQTT targets obey the same timing rules in this
                    ' branch.
                    If ModuleCommon.WriteFrequencyWhenBad = 0 Or ModuleCommon.WriteFrequencyWhenBad > 1000000 Then
                        'If watchdog is disabled then only write once when bad
                        If m_Quality = True And FromSourceUpdate = True Then
                            ' A good value from a source update falls through to a single write,
                            ' passed to OASTarget with ContinueToWrite False. With the repeat off,
                            ' this is the only way out of this If that leads to a write.
                            ContinueToWrite = False
                        Else
                            If FromSourceUpdate = True Then
                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "Source Quality is bad from " & Me.m_FullTagPath)
                            End If
                            ' Bad values, and all calls not from a source update, return without
                            ' writing. Only source updates are logged, so repeated calls of the
                            ' other kind stay quiet.
                            Exit Sub
                        End If
                    ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.AzureIoT Or m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.MQTT Or (OASTime.UTCTimePlusWriteFrequencyWhenBad > m_ParameterTarget.m_LastBadQualityWriteTime.AddSeconds(ModuleCommon.WriteFrequencyWhenBad) Or OASTime.UTCTimePlusWriteFrequencyWhenBad < m_ParameterTarget.m_LastBadQualityWriteTime) Then
                        ' Every Azure IoT and MQTT call restamps the time and goes on to write.
                        ' Other destinations restamp once WriteFrequencyWhenBad seconds have
                        ' passed since the last stamp, or when the clock reads earlier than the
                        ' stamp, which recovers after the clock is set back. With a frequency of
                        ' 10 and a stamp at T, a call at T+5 takes the else branch, and one at
                        ' T+11 restamps and writes with ContinueToWrite True.
                        m_ParameterTarget.m_LastBadQualityWriteTime = OASTime.UTCTimePlusWriteFrequencyWhenBad
                    Else
                        ' The interval is not yet reached. A good source update still writes once
                        ' with ContinueToWrite False, but the stamp is left alone, so the interval
                        ' keeps running from the last paced write.
                        If m_Quality = True And FromSourceUpdate = True Then
                            'If Source goes good then only write once when bad in this transaction cycle.
                            ContinueToWrite = False
                        Else
                            'If source is still bad then wait for next transaction cycle to see if frequency when bad timer is reached
                            If FromSourceUpdate = True Then
                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "Source Quality is bad from " & Me.m_FullTagPath)
                            End If
                            ' Still bad, or not a source update. Nothing is written, and the next
                            ' call tests the interval again.
                            Exit Sub
                        End If
                    End If

                    ' Either license flag enables writes for every destination type. Only when
                    ' both are False does the else branch raise the not-licensed alarm.
                    If DataRoute_License = True Or Azure_License = True Then

                        ' A change in m_OPCQuality since the last full registration forces a full
                        ' AddTargetWrite. The value-only call carries only the Boolean m_Quality
                        ' and not m_OPCQuality.
                        If m_TargetParameterChanged = False AndAlso m_LastOPCQualityForTarget <> m_OPCQuality Then
                            m_TargetParameterChanged = True
                        End If

                        ' While m_Quality is False, the value argument is 0 in both calls, so the
                        ' source value is not forwarded while it is bad.
                        If m_Quality = False Then

                            'Send values to Target write
                            If m_TargetParameterChanged = True Then
                                ' The full call carries every destination setting, all keyed by
                                ' m_FullTagPath. It includes the update rate scaled by 1000 and
                                ' rounded to Integer (0.25 becomes 250), the continuous-write
                                ' settings, both qualities, the data type name, ContinueToWrite
                                ' and the time stamp. TimeStamp here is the class member, because
                                ' the local TimeStamp declared further down exists only inside its
                                ' own If block.
                                OASTarget.AddTargetWrite(m_FullTagPath, m_ParameterTarget.m_TargetOPCItem, m_ParameterTarget.m_TargetOPCAccessPath, CInt(m_ParameterTarget.m_TargetOPCUpdateRate * 1000), 0, m_ParameterTarget.m_TargetWriteContinuously, m_ParameterTarget.m_TargetWriteContinuouslyFrequency, m_OPCQuality, m_ParameterTarget.m_TargetDestinationType, m_ParameterTarget.m_TargetTag, m_ParameterTarget.m_TargetAzureIoTDriverInterface, m_Quality, DataType.ToString, ContinueToWrite, TimeStamp, m_ParameterTarget.m_TargetMQTTDriverInterface, m_ParameterTarget.m_TargetMQTTTopic, m_ParameterTarget.m_TargetMQTTQoS, m_ParameterTarget.m_TargetMQTTIncludeTimeStamp, m_ParameterTarget.m_TargetMQTTIncludeQuality)
                                ' The quality is recorded and the flag cleared only after a full
                                ' call. Later calls then send value-only updates until the OPC
                                ' quality changes or other code sets m_TargetParameterChanged
                                ' again.
                                m_LastOPCQualityForTarget = m_OPCQuality
                                m_TargetParameterChanged = False
                            Else
                                ' Sends only path, value, ContinueToWrite, quality and time stamp,
                                ' and relies on the settings sent by an earlier full call for the
                                ' same path.
                                OASTarget.AddTargetWriteValueOnly(m_FullTagPath, 0, ContinueToWrite, m_Quality, TimeStamp)
                            End If

                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "Writing Bad Quality from " & Me.m_FullTagPath)

                        Else

                            If m_TargetParameterChanged = True Then
                                ' Same full call as in the bad-quality case except that
                                ' m_ValueToUse is forwarded; Me.TimeStamp is the same member as
                                ' the unqualified TimeStamp above.
                                OASTarget.AddTargetWrite(m_FullTagPath, m_ParameterTarget.m_TargetOPCItem, m_ParameterTarget.m_TargetOPCAccessPath, CInt(m_ParameterTarget.m_TargetOPCUpdateRate * 1000), m_ValueToUse, m_ParameterTarget.m_TargetWriteContinuously, m_ParameterTarget.m_TargetWriteContinuouslyFrequency, m_OPCQuality, m_ParameterTarget.m_TargetDestinationType, m_ParameterTarget.m_TargetTag, m_ParameterTarget.m_TargetAzureIoTDriverInterface, m_Quality, DataType.ToString, ContinueToWrite, Me.TimeStamp, m_ParameterTarget.m_TargetMQTTDriverInterface, m_ParameterTarget.m_TargetMQTTTopic, m_ParameterTarget.m_TargetMQTTQoS, m_ParameterTarget.m_TargetMQTTIncludeTimeStamp, m_ParameterTarget.m_TargetMQTTIncludeQuality)
                                m_LastOPCQualityForTarget = m_OPCQuality
                                m_TargetParameterChanged = False
                            Else
                                ' Value-only counterpart, used while neither a configuration
                                ' change nor an OPC quality change is pending.
                                OASTarget.AddTargetWriteValueOnly(m_FullTagPath, m_ValueToUse, ContinueToWrite, m_Quality, TimeStamp)
                            End If

                            ' Built inside a Try, so a value whose ToString throws still yields a
                            ' log line that ends with the exception text.
                            If OASLogs.m_LogTransactionsDataRoute = True Then
                                Dim LogString As String = "Write from " & Me.m_FullTagPath
                                Try
                                    LogString = LogString & ControlChars.NewLine

                                    Select Case m_ParameterTarget.m_TargetDestinationType
                                        Case ClassParameterTarget.TargetDestinationTypes.AzureIoT, ClassParameterTarget.TargetDestinationTypes.MQTT
                                            LogString = LogString & "to Topic: " & m_ParameterTarget.m_TargetMQTTTopic
                                        Case ClassParameterTarget.TargetDestinationTypes.OPCItem
                                            LogString = LogString & "to OPC Item: " & m_ParameterTarget.m_TargetOPCItem
                                        Case ClassParameterTarget.TargetDestinationTypes.Tag
                                            LogString = LogString & "to Tag: " & m_ParameterTarget.m_TargetTag
                                    End Select

                                    LogString = LogString & ControlChars.NewLine
                                    If m_Quality = True Then
                                        LogString = LogString & "Value: " & m_ValueToUse.ToString
                                    Else
                                        LogString = LogString & "Bad Quality"
                                    End If

                                Catch ex As Exception
                                    LogString = LogString & "Exception converting values to string " & ex.Message
                                End Try
                                OASLogs.LogCustomString("DataRoute-TagToTag", LogString)
                            End If

                        End If

                        ' Both flags are set after any licensed write. Because of them, a later
                        ' unconfigured call removes the registration, and the comparison branch
                        ' checks for a match instead of always writing.
                        m_ParameterTarget.m_PreviousTargetWrite = True
                        m_ParameterTarget.m_PreviousTargetAdded = True

                        ' PreviousRouteNotLicensed makes the license alarms fire on change only.
                        ' The licensed notice is sent on the first licensed write after an
                        ' unlicensed period, not on every write.
                        If PreviousRouteNotLicensed = True Then

                            'route is licensed. Set PreviousRoute not licensed to False so that if it is enabled again an alarm will be generated.
                            PreviousRouteNotLicensed = False

                            ' This local lives only inside this If block. It holds the alarm time,
                            ' UTC or local according to TimeStampIsUTC, and does not touch the
                            ' TimeStamp member used by the write calls.
                            Dim TimeStamp As Date
                            If TimeStampIsUTC = True Then
                                TimeStamp = Date.UtcNow
                            Else
                                TimeStamp = Date.Now
                            End If

                            ' Uses the same alarm name as the not-licensed alarm, with the sixth
                            ' argument False instead of True, so both calls address one alarm in
                            ' opposite states.
                            Dim SystemAlarm As ClassAlarmToProcess = New ClassAlarmToProcess("DataRoute_NotLicensed", "System", "System", 0, "Data Route Licensed", False, 0.0, TimeStamp, 0, False, False)

                            'Log System Error Log, External Event Log and Alarm
                            LogSystemError(0, False, "License", "Data Route", "License", LogMessageType.Information, "Data Route is licensed", False, False, "")

                            ' Locked like every other AlarmsToProcessQueue access in this method,
                            ' since the queue is a shared collection outside this object.
                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(SystemAlarm)
                            End SyncLock
                        End If

                    Else

                        'Route is not licensed. Enable alarm if this is the first time the route is not licensed occurs
                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "*** Data Route not licensed " & Me.m_FullTagPath)

                        ' Raised only on the first unlicensed call after a licensed one. Later
                        ' unlicensed calls just write the route log line above, so the alarm queue
                        ' and system log are not flooded.
                        If PreviousRouteNotLicensed = False Then

                            ' The flag is set before the alarm is built, so even if building or
                            ' logging the alarm throws, later calls will not try to raise it
                            ' again.
                            PreviousRouteNotLicensed = True

                            Dim TimeStamp As Date
                            If TimeStampIsUTC = True Then
                                TimeStamp = Date.UtcNow
                            Else
                                TimeStamp = Date.Now
                            End If

                            ' The sixth argument is True, the opposite of the licensed notice. The
                            ' log call after it passes StackFrame(0, True), the current frame with
                            ' file and line details when debug symbols are present.
                            Dim SystemAlarm As ClassAlarmToProcess = New ClassAlarmToProcess("DataRoute_NotLicensed", "System", "System", 0, "Data Route Not Licensed", True, 0.0, TimeStamp, 0, False, False)

                            'Log System Error Log, External Event Log and Alarm
                            LogSystemErrorWithStack(0, True, "License", "Data Route", "License", LogMessageType.Information, "Data Route is not licensed to write Target values", False, False, "", New StackFrame(0, True))

                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(SystemAlarm)
                            End SyncLock

                        End If
                    End If

                Else

                    'Check if need to write Target value to OPC Item or Tag
                    If m_ParameterTarget.m_PreviousTargetAdded = True Then

                        'Need to remove target settings on quality/write frequency change
                        Select Case Me.m_DataType

                            ' Only good-quality calls for destinations other than Azure IoT and
                            ' MQTT reach this comparison, and only after an earlier write was
                            ' added, so a first write always goes out. Each case converts source
                            ' and target to the tag's type and exits on a match. If a write is
                            ' pending and not continuous, the match also removes it. A failed
                            ' conversion is logged, and the call then falls through to the write
                            ' below.
                            Case DataTypeTypes.DoubleFloat

                                ' Source and target are read into fresh locals, so a conversion
                                ' that throws leaves them unused and the catch decides what
                                ' happens next.
                                Dim Value As Double
                                Dim TargetValue As Double
                                Try
                                    Value = Convert.ToDouble(m_Value)
                                    TargetValue = Convert.ToDouble(m_ParameterTarget.m_TargetValue)
                                    ' A positive deadband treats any value strictly inside target
                                    ' plus or minus deadband as unchanged. With target 50 and
                                    ' deadband 0.5, the values 50.4 and 49.6 are skipped, but 50.5
                                    ' is written. A zero or negative deadband falls back to exact
                                    ' equality.
                                    If m_ParameterTarget.m_TargetDeadband > 0.0 Then
                                        If Value < (TargetValue + m_ParameterTarget.m_TargetDeadband) And Value > (TargetValue - m_ParameterTarget.m_TargetDeadband) Then
                                            ' The removal happens once per match, because
                                            ' m_PreviousTargetWrite is cleared below. Further
                                            ' matching values skip it until a write sets the flag
                                            ' again.
                                            If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                                If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                    'Only remove from target writes queue if the target is not being written continuously
                                                    OASTarget.RemoveTargetWrite(m_FullTagPath)
                                                End If
                                                m_ParameterTarget.m_PreviousTargetWrite = False
                                            End If
                                            ' The exit also skips the license block, so a matching
                                            ' value produces neither a write nor a license alarm.
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target value within deadband")
                                            Exit Sub
                                        End If
                                    Else
                                        If Value = TargetValue Then
                                            If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                                If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                    'Only remove from target writes queue if the target is not being written continuously
                                                    OASTarget.RemoveTargetWrite(m_FullTagPath)
                                                End If
                                                m_ParameterTarget.m_PreviousTargetWrite = False
                                            End If
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Conversion errors are reported only when m_LogErrors is on,
                                    ' and to the route log as well when transaction logging is on.
                                    ' The message names the OPC item or the tag according to the
                                    ' destination type.
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Double: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Double: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Double: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Double: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Double: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Double: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.IntegerNumber

                                Dim Value As Integer
                                Dim TargetValue As Integer

                                Try

                                    ' Convert.ToInt32 rounds fractions to the nearest even
                                    ' integer. So a source of 2.5 and a target of 2 compare equal
                                    ' and nothing is written, while 3.5 becomes 4. Values outside
                                    ' the Integer range throw, are logged, and the write goes
                                    ' ahead.
                                    Value = Convert.ToInt32(m_Value)
                                    TargetValue = Convert.ToInt32(m_ParameterTarget.m_TargetValue)

                                    ' On a match, the pending write is removed only for a
                                    ' non-continuous target. A continuous target stays registered
                                    ' in OASTarget, and only m_PreviousTargetWrite is cleared.
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If

                                Catch ex As Exception

                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Integer: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Integer: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Integer: Exception: " & ex.Message)
                                        End If
                                    End If

                                End Try

                            Case DataTypeTypes.LogicalDiscrete

                                Dim Value As Boolean
                                Dim TargetValue As Boolean
                                Try
                                    ' CBool is tried first. If it throws, the fallback uses
                                    ' Convert.ToBoolean on the Value property rather than on
                                    ' m_Value.
                                    If CBool(m_Value) Then
                                        Value = True
                                    Else
                                        Value = False
                                    End If
                                Catch ex As Exception
                                    ' If both conversions fail, the error is logged but Value
                                    ' keeps its default False. Unlike the numeric cases, the
                                    ' comparison below still runs with that default.
                                    Try
                                        Value = Convert.ToBoolean(Me.Value)
                                    Catch ex2 As Exception
                                        If OASLogs.m_LogErrors = True Then
                                            If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                                OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                            ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                                OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                            Else
                                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                                OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                            End If
                                        End If
                                    End Try
                                End Try
                                Try
                                    ' The target value goes through the same two steps, so a
                                    ' target that cannot be converted also ends up as False.
                                    If CBool(m_ParameterTarget.m_TargetValue) Then
                                        TargetValue = True
                                    Else
                                        TargetValue = False
                                    End If
                                Catch ex As Exception
                                    Try
                                        TargetValue = Convert.ToBoolean(m_ParameterTarget.m_TargetValue)
                                    Catch ex2 As Exception
                                        If OASLogs.m_LogErrors = True Then
                                            If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                                ' The route log line reports the CBool exception,
                                                ' and the error log line reports the
                                                ' Convert.ToBoolean one.
                                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                                OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Boolean: Exception: " & ex2.Message)
                                            ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                                OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Boolean: Exception: " & ex2.Message)
                                            Else
                                                If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Boolean: Exception: " & ex.Message)
                                                OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Boolean: Exception: " & ex2.Message)
                                            End If
                                        End If
                                    End Try
                                End Try
                                ' Example: a source of False and a target that failed both
                                ' conversions are both False here, so the call exits without
                                ' writing.
                                If Value = TargetValue Then
                                    If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                        If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                            'Only remove from target writes queue if the target is not being written continuously
                                            OASTarget.RemoveTargetWrite(m_FullTagPath)
                                        End If
                                        m_ParameterTarget.m_PreviousTargetWrite = False
                                    End If
                                    If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                    Exit Sub
                                End If

                            Case DataTypeTypes.TextString, DataTypeTypes.JSON

                                Dim Value As String
                                Dim TargetValue As String
                                ' There is no Try around the string conversions, so a CStr that
                                ' throws goes to the method's outer catch, and no write is made.
                                Value = CStr(m_Value)
                                TargetValue = CStr(m_ParameterTarget.m_TargetValue)
                                ' Visual Basic's = treats Nothing and an empty string as equal, so
                                ' those two count as a match. A match here exits without a route
                                ' log line.
                                If Value = TargetValue Then
                                    If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                        If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                            'Only remove from target writes queue if the target is not being written continuously
                                            OASTarget.RemoveTargetWrite(m_FullTagPath)
                                        End If
                                        m_ParameterTarget.m_PreviousTargetWrite = False
                                    End If
                                    Exit Sub
                                End If

                            Case DataTypeTypes.SingleFloat

                                Dim Value As Single
                                Dim TargetValue As Single
                                Try
                                    ' Both sides become Single before the test, so differences
                                    ' smaller than Single precision disappear before the deadband
                                    ' or equality check.
                                    Value = Convert.ToSingle(m_Value)
                                    TargetValue = Convert.ToSingle(m_ParameterTarget.m_TargetValue)

                                    ' Same deadband rule as the Double case: target 10 and
                                    ' deadband 1 skip 10.9 but write 11.
                                    If m_ParameterTarget.m_TargetDeadband > 0.0 Then
                                        If Value < (TargetValue + m_ParameterTarget.m_TargetDeadband) And Value > (TargetValue - m_ParameterTarget.m_TargetDeadband) Then
                                            If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                                If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                    'Only remove from target writes queue if the target is not being written continuously
                                                    OASTarget.RemoveTargetWrite(m_FullTagPath)
                                                End If
                                                m_ParameterTarget.m_PreviousTargetWrite = False
                                            End If
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target value within deadband")
                                            Exit Sub
                                        End If
                                    Else
                                        If Value = TargetValue Then
                                            If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                                If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                    'Only remove from target writes queue if the target is not being written continuously
                                                    OASTarget.RemoveTargetWrite(m_FullTagPath)
                                                End If
                                                m_ParameterTarget.m_PreviousTargetWrite = False
                                            End If
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                            Exit Sub
                                        End If
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Single: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Single: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Single: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Single: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Single: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Single: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.SByteInteger

                                Dim Value As SByte
                                Dim TargetValue As SByte
                                Try
                                    ' The SByte range is -128 to 127. A value of 200 throws
                                    ' OverflowException, which is logged, and the write still goes
                                    ' ahead.
                                    Value = Convert.ToSByte(m_Value)
                                    TargetValue = Convert.ToSByte(m_ParameterTarget.m_TargetValue)
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to SByte: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to SByte: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to SByte: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to SByte: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to SByte: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to SByte: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.ByteInteger

                                Dim Value As Byte
                                Dim TargetValue As Byte
                                Try
                                    ' The Byte range is 0 to 255. A source of -1 or 256 throws
                                    ' here, so that value is written even if the target holds the
                                    ' same number.
                                    Value = Convert.ToByte(m_Value)
                                    TargetValue = Convert.ToByte(m_ParameterTarget.m_TargetValue)
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Byte: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Byte: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Byte: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Byte: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Byte: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Byte: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.ShortInteger

                                Dim Value As Short
                                Dim TargetValue As Short

                                Try
                                    ' The Short range is -32768 to 32767. Fractions round to even,
                                    ' so 4.5 and 4 compare equal.
                                    Value = Convert.ToInt16(m_Value)
                                    TargetValue = Convert.ToInt16(m_ParameterTarget.m_TargetValue)
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Short Integer: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Short Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Short Integer: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Short Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Short Integer: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.UShortInteger

                                Dim Value As UShort
                                Dim TargetValue As UShort
                                Try
                                    ' A negative value cannot become UShort. When both sides hold
                                    ' -1, both conversions throw, and the write proceeds after the
                                    ' error is logged.
                                    Value = Convert.ToUInt16(m_Value)
                                    TargetValue = Convert.ToUInt16(m_ParameterTarget.m_TargetValue)
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Short Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Unsigned Short Integer: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Unsigned Short Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Unsigned Short Integer: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Unsigned Short Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Unsigned Short Integer: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.UIntegerNumber

                                Dim Value As UInteger
                                Dim TargetValue As UInteger
                                Try
                                    ' The UInteger range is 0 to 4294967295. A target of
                                    ' 5000000000 throws here, and the source is written without a
                                    ' comparison.
                                    Value = Convert.ToUInt32(m_Value)
                                    TargetValue = Convert.ToUInt32(m_ParameterTarget.m_TargetValue)
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Unsigned Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Unsigned Integer: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Unsigned Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Unsigned Integer: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Unsigned Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Unsigned Integer: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.LongInteger

                                Dim Value As Long
                                Dim TargetValue As Long
                                Try
                                    ' Convert.ToInt64 also rounds to even, so a source of 7.5 and
                                    ' a target of 8 match and nothing is written.
                                    Value = Convert.ToInt64(m_Value)
                                    TargetValue = Convert.ToInt64(m_ParameterTarget.m_TargetValue)
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Long Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Long Integer: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Long Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Long Integer: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Long Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Long Integer: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                            Case DataTypeTypes.ULongInteger

                                Dim Value As Long
                                Dim TargetValue As Long
                                Try
                                    ' Both sides are read as UInt64 and then narrowed with CLng.
                                    ' Any value above 9223372036854775807 makes CLng throw, which
                                    ' is logged, and the write still goes ahead. Smaller values
                                    ' compare exactly.
                                    Value = CLng(Convert.ToUInt64(m_Value))
                                    TargetValue = CLng(Convert.ToUInt64(m_ParameterTarget.m_TargetValue))
                                    If Value = TargetValue Then
                                        If m_ParameterTarget.m_PreviousTargetWrite = True Then
                                            If m_ParameterTarget.m_TargetWriteContinuously = False Then
                                                'Only remove from target writes queue if the target is not being written continuously
                                                OASTarget.RemoveTargetWrite(m_FullTagPath)
                                            End If
                                            m_ParameterTarget.m_PreviousTargetWrite = False
                                        End If
                                        If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", Me.m_FullTagPath & " Target equals source")
                                        Exit Sub
                                    End If
                                Catch ex As Exception
                                    If OASLogs.m_LogErrors = True Then
                                        If m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Unsigned Long Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target OPC Item " & m_ParameterTarget.m_TargetOPCItem & " Cannot convert value to Unsigned Long Integer: Exception: " & ex.Message)
                                        ElseIf m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Then
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Unsigned Long Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Target Tag " & m_ParameterTarget.m_TargetTag & " Cannot convert value to Unsigned Long Integer: Exception: " & ex.Message)
                                        Else
                                            If OASLogs.m_LogTransactionsDataRoute = True Then OASLogs.LogCustomString("DataRoute-TagToTag", "***" & Me.m_FullTagPath & "Source Tag " & Me.m_FullTagPath & " Cannot convert value to Unsigned Long Integer: Exception: " & ex.Message)
                                            OASLogs.LogError("ClassParameter: CheckTargetWrite : Source Tag " & Me.m_FullTagPath & " Cannot convert value to Unsigned Long Integer: Exception: " & ex.Message)
                                        End If
                                    End If
                                End Try

                        End Select

                    End If

                    ' Every call that gets here writes: a first write, a value that differs from
                    ' the target, or a value whose conversion failed. m_Quality is True on this
                    ' path, so there is no zero-value case, and ContinueToWrite is passed as a
                    ' fixed True.
                    If DataRoute_License = True Or Azure_License = True Then

                        ' Same OPC quality check as in the paced branch; a change forces the full
                        ' registration so the new m_OPCQuality goes out.
                        If m_TargetParameterChanged = False AndAlso m_LastOPCQualityForTarget <> m_OPCQuality Then
                            m_TargetParameterChanged = True
                        End If

                        If m_TargetParameterChanged = True Then
                            ' Identical to the paced branch's full call except that
                            ' ContinueToWrite is always True.
                            OASTarget.AddTargetWrite(m_FullTagPath, m_ParameterTarget.m_TargetOPCItem, m_ParameterTarget.m_TargetOPCAccessPath, CInt(m_ParameterTarget.m_TargetOPCUpdateRate * 1000), m_ValueToUse, m_ParameterTarget.m_TargetWriteContinuously, m_ParameterTarget.m_TargetWriteContinuouslyFrequency, m_OPCQuality, m_ParameterTarget.m_TargetDestinationType, m_ParameterTarget.m_TargetTag, m_ParameterTarget.m_TargetAzureIoTDriverInterface, m_Quality, DataType.ToString, True, TimeStamp, m_ParameterTarget.m_TargetMQTTDriverInterface, m_ParameterTarget.m_TargetMQTTTopic, m_ParameterTarget.m_TargetMQTTQoS, m_ParameterTarget.m_TargetMQTTIncludeTimeStamp, m_ParameterTarget.m_TargetMQTTIncludeQuality)
                            m_LastOPCQualityForTarget = m_OPCQuality
                            m_TargetParameterChanged = False
                        Else
                            ' Value-only update; it relies on an earlier full call having
                            ' registered this path with OASTarget.
                            OASTarget.AddTargetWriteValueOnly(m_FullTagPath, m_ValueToUse, True, m_Quality, TimeStamp)
                        End If

                        ' The log text is assembled inside a Try so that a failing ToString still
                        ' produces a log entry.
                        If OASLogs.m_LogTransactionsDataRoute = True Then
                            Dim LogString As String = "Write from " & Me.m_FullTagPath
                            Try
                                LogString = LogString & ControlChars.NewLine

                                Select Case m_ParameterTarget.m_TargetDestinationType
                                    Case ClassParameterTarget.TargetDestinationTypes.AzureIoT, ClassParameterTarget.TargetDestinationTypes.MQTT
                                        LogString = LogString & "to Topic: " & m_ParameterTarget.m_TargetMQTTTopic
                                    Case ClassParameterTarget.TargetDestinationTypes.OPCItem
                                        LogString = LogString & "to OPC Item: " & m_ParameterTarget.m_TargetOPCItem
                                    Case ClassParameterTarget.TargetDestinationTypes.Tag
                                        LogString = LogString & "to Tag: " & m_ParameterTarget.m_TargetTag
                                End Select

                                LogString = LogString & ControlChars.NewLine
                                If m_Quality = True Then
                                    LogString = LogString & "Value: " & m_ValueToUse.ToString
                                Else
                                    LogString = LogString & "Bad Quality"
                                End If

                            Catch ex As Exception
                                LogString = LogString & "Exception converting values to string " & ex.Message
                            End Try
                            OASLogs.LogCustomString("DataRoute-TagToTag", LogString)
                        End If

                        ' Setting both flags arms the comparison branch for the next call. When
                        ' the source later matches the target, a non-continuous write is removed
                        ' once.
                        m_ParameterTarget.m_PreviousTargetWrite = True
                        m_ParameterTarget.m_PreviousTargetAdded = True

                        ' Same edge check as the paced branch: the licensed notice goes out only
                        ' on the first write after an unlicensed period.
                        If PreviousRouteNotLicensed = True Then

                            'route is licensed. Set PreviousRoute not licensed to False so that if it is enabled again an alarm will be generated.
                            PreviousRouteNotLicensed = False

                            Dim TimeStamp As Date
                            If TimeStampIsUTC = True Then
                                TimeStamp = Date.UtcNow
                            Else
                                TimeStamp = Date.Now
                            End If

                            ' The sixth argument is False, the counterpart of the True used when
                            ' the license is missing.
                            Dim SystemAlarm As ClassAlarmToProcess = New ClassAlarmToProcess("DataRoute_NotLicensed", "System", "System", 0, "Data Route Licensed", False, 0.0, TimeStamp, 0, False, False)

                            'Log System Error Log, External Event Log and Alarm
                            LogSystemError(0, False, "License", "Data Route", "License", LogMessageType.Information, "Data Route is licensed", False, False, "")

                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(SystemAlarm)
                            End SyncLock
                        End If

                    Else

                        'Route is not licensed. Enable alarm if this is the first time the route is not licensed occurs
                        If PreviousRouteNotLicensed = False Then

                            ' This unlicensed path writes no route log line, only the one-time
                            ' alarm and the system log entry below.
                            PreviousRouteNotLicensed = True

                            Dim TimeStamp As Date
                            If TimeStampIsUTC = True Then
                                TimeStamp = Date.UtcNow
                            Else
                                TimeStamp = Date.Now
                            End If

                            ' The alarm time comes from the local set just above, UTC or local per
                            ' TimeStampIsUTC, and the alarm is queued under the same lock as the
                            ' other alarm entries.
                            Dim SystemAlarm As ClassAlarmToProcess = New ClassAlarmToProcess("DataRoute_NotLicensed", "System", "System", 0, "Data Route Not Licensed", True, 0.0, TimeStamp, 0, False, False)

                            'Log System Error Log, External Event Log and Alarm
                            LogSystemErrorWithStack(0, True, "License", "Data Route", "License", LogMessageType.Information, "Data Route is not licensed to write Target values", False, False, "", New StackFrame(0, True))

                            SyncLock AlarmsToProcessQueue
                                AlarmsToProcessQueue.Enqueue(SystemAlarm)
                            End SyncLock

                        End If
                    End If

                End If

            Catch ex As Exception
                ' Exceptions that escaped the inner handlers end here and are only logged. The
                ' caller never sees them, and the next call starts from whatever flags were
                ' already set.
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassParameter: CheckTargetWrite: Main Exception: " & ex.Message)
            End Try

        End If
    End Sub

#End Region

End Class
