' Pushes new values into a parameter's target and tracks whether the link to that target is
' healthy, for targets that are either OPC items or tags. Each update method first checks that a
' target exists, is enabled, matches its destination type and names an item. It then reduces the
' incoming quality to one good or bad flag, hands the value to UpdateTargetValue, and compares
' that flag with the failure flag stored on the target. Only a change between good and bad queues
' an alarm or writes a log entry, so repeated bad readings stay silent. ResetClientFailures clears
' the stored flags, so the next bad reading counts as a new failure.
Imports BrateRa.ClassCommDriver
Imports System.Drawing
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Schema
Imports System.Text.Json.Nodes

Partial Friend Class ClassParameter
    Implements System.Runtime.Serialization.ISerializable


#Region "Class Memory Variables"

#End Region

#Region "Ability to update target parameter value if the source parameter has changed - Helps to reduce strain on the CPU as well as the comm to the PLC. SE-1321"
    ''' <summary>
    ''' Only raises the flag; nothing in this file clears it.
    ''' </summary>
    Friend Sub SetTargetParameterChanged()
        Me.m_TargetParameterChanged = True
    End Sub
#End Region

#Region "Reset Client Failures - Done during sleep and wake up"
    ''' <summary>
    ''' Clearing these flags makes the next bad reading look like a fresh failure, so it raises its
    ''' alarm again. An OPC item or target that is Nothing is skipped.
    ''' </summary>
    Friend Sub ResetClientFailures()
        If Me.m_ParameterOPCItem IsNot Nothing Then
            Me.m_ParameterOPCItem.m_OPCFailure = False
        End If
        If Me.m_ParameterTarget IsNot Nothing Then
            Me.m_ParameterTarget.m_TargetOPCFailure = False
        End If
        Me.m_TagClientFailure = False
    End Sub
#End Region

#Region "OPC Client Target Management"
    ''' <summary>
    ''' Handles a value read from an OPC server for this parameter's target, with quality given as
    ''' integer bit flags. The result is always Nothing, whether the method returns early, finishes,
    ''' or catches an exception.
    ''' </summary>
    Friend Function TargetOPCClientValueUpdate(Value As Object, TimeStamp As Date, Quality As Integer) As Object()
        Try

            If Me.m_ParameterTarget Is Nothing Then
                Return Nothing
            ElseIf Not Me.m_ParameterTarget.m_TargetEnable Or Not Me.m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.OPCItem Or Me.m_ParameterTarget.m_TargetOPCItem = "" Then
                Return Nothing
            End If
            'OPC Comm processing
            Dim Q2 As Integer = 128
            Dim Q3 As Integer = 64
            Dim TargetGood As Boolean = False
            ' Both bits must be set. For example, 192 and 200 count as good, while 128 or 64 alone
            ' is bad. A nonzero masked Integer becomes True under AndAlso.
            If (Quality And Q2) AndAlso (Quality And Q3) Then TargetGood = True
            ' A reading with good quality but no value is still treated as bad.
            If TargetGood AndAlso Value Is Nothing Then TargetGood = False
            Dim QualityGood As Boolean
            If TargetGood Then QualityGood = True Else QualityGood = False

            ' Runs before the alarm logic for both good and bad readings, so the target always
            ' receives the quality of the latest reading.
            Me.UpdateTargetValue(Value, TimeStamp, QualityGood)

            If QualityGood = True Then
                If True Then
                    ' Alarms are edge-triggered. A Good entry is queued only when the target is
                    ' recovering from a recorded failure.
                    If Me.m_ParameterTarget.m_TargetOPCFailure Then
                        'OPC Coms has been restored
                        'Add normal alarm condition for OPC errors
                        If IncludeOPCErrorsInAlarms Then
                            Dim DoubleValue As Double

                            ' If m_TargetValue cannot be converted to Double, the alarm carries 0
                            ' instead of aborting the update.
                            Try
                                DoubleValue = Me.m_ParameterTarget.m_TargetValue
                            Catch ex As Exception
                                DoubleValue = 0
                            End Try
                            Dim AlarmItem As ClassAlarmToProcess
                            ' OEM_ZALDETOR only changes the third argument, which becomes the tag
                            ' path instead of "OPC". The key, the text and the flags stay the
                            ' same.
                            If OEM_ZALDETOR = True Then
                                ' The key ends in "_TargetOPC" for both the Good and the Bad
                                ' entries, so they refer to the same alarm. False in the sixth
                                ' argument marks this entry as the return to normal.
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetOPC", "OPC", Me.m_FullTagPath, 0, Me.m_FullTagPath & " OPC Comm with " & Me.m_ParameterTarget.m_TargetOPCItem & " is Good", False, DoubleValue, TimeStamp, 0, False, False)
                            Else
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetOPC", "OPC", "OPC", 0, Me.m_FullTagPath & " OPC Comm with " & Me.m_ParameterTarget.m_TargetOPCItem & " is Good", False, DoubleValue, TimeStamp, 0, False, False)
                            End If
                            ' Locking on the queue object serializes this enqueue with any other
                            ' code that locks the same queue.
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                Call FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmItem)
                            End SyncLock
                        End If
                        'Clear client failure
                        Me.m_ParameterTarget.m_TargetOPCFailure = False
                    End If
                End If
            Else
                If True Then
                    ' Skipped once a failure is recorded, so a run of bad readings yields one
                    ' alarm and one log line.
                    If Not Me.m_ParameterTarget.m_TargetOPCFailure Then
                        If IncludeOPCErrorsInAlarms Then
                            Dim DoubleValue As Double
                            Try
                                DoubleValue = Me.m_ParameterTarget.m_TargetValue
                            Catch ex As Exception
                                DoubleValue = 0
                            End Try
                            Dim AlarmItem As ClassAlarmToProcess
                            If OEM_ZALDETOR = True Then
#Disable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                                ' Differs from the recovery entry only in the "is Bad" text and
                                ' True in the sixth argument.
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetOPC", "OPC", Me.m_FullTagPath, 0, Me.m_FullTagPath & " OPC Comm with " & Me.m_ParameterTarget.m_TargetOPCItem & " is Bad", True, DoubleValue, TimeStamp, 0, False, False)
#Enable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                            Else
#Disable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetOPC", "OPC", "OPC", 0, Me.m_FullTagPath & " OPC Comm with " & Me.m_ParameterTarget.m_TargetOPCItem & " is Bad", True, DoubleValue, TimeStamp, 0, False, False)
#Enable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                            End If
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                Call FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmItem)
                            End SyncLock
                        End If
                        ' The log line needs both this setting and m_LogErrors.
                        If IncludeOPCErrorsInErrorLog Then
                            If m_LogErrors Then
                                LogError("ClassParameter: TargetOPCClientValueUpdate : Tag " & Me.m_FullTagPath & " Target OPC Item " & Me.m_ParameterTarget.m_TargetOPCItem & " Target OPC Item quality is bad, check OPC Server.")
                            End If
                        End If
                        'Mark Failure
                        Me.m_ParameterTarget.m_TargetOPCFailure = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed after optional logging. If it is thrown before the
            ' failure flag is written, the flag keeps its old value and the next reading retries
            ' the transition.
            If m_LogErrors Then
                LogError("ClassParameter: TargetOPCClientValueUpdate: Main Exception: " & ex.Message)
            End If
        End Try
        Return Nothing
    End Function
#End Region


#Region "Target Tag Management"
    ''' <summary>
    ''' Tag counterpart of the OPC handler. Quality arrives already as a Boolean, and the method
    ''' uses the same m_TargetOPCFailure flag on the target. Because a target has one destination
    ''' type, only one of the two methods gets past its early checks for a given target.
    ''' </summary>
    Friend Function TargetTagValueUpdate(Value As Object, TimeStamp As Date, Quality As Boolean) As Object()
        Try

            If Me.m_ParameterTarget Is Nothing Then
                Return Nothing
            ElseIf Not Me.m_ParameterTarget.m_TargetEnable Or Not Me.m_ParameterTarget.m_TargetDestinationType = ClassParameterTarget.TargetDestinationTypes.Tag Or Me.m_ParameterTarget.m_TargetTag = "" Then
                Return Nothing
            End If

            Dim QualityGood As Boolean = Quality
            ' As on the OPC path, a missing value overrides a good quality flag.
            If QualityGood AndAlso Value Is Nothing Then QualityGood = False

            Me.UpdateTargetValue(Value, TimeStamp, QualityGood)

            If QualityGood = True Then
                'Tag processing
                If True Then
                    ' A failure recorded earlier by this method means this good reading is a
                    ' recovery, so a Good entry is queued and the flag is cleared.
                    If Me.m_ParameterTarget.m_TargetOPCFailure Then
                        'Tag Coms has been restored
                        'Add normal alarm condition for Tag Client errors
                        If IncludeTagErrorsInAlarms Then
                            Dim DoubleValue As Double
                            Try
                                DoubleValue = Me.m_ParameterTarget.m_TargetValue
                            Catch ex As Exception
                                DoubleValue = 0
                            End Try
                            Dim AlarmItem As ClassAlarmToProcess
                            If OEM_ZALDETOR = True Then
                                ' The key ends in "_TargetTag", so tag alarms never share a key
                                ' with the OPC alarms of the same parameter.
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetTag", "Tag Client", Me.m_FullTagPath, 0, Me.m_FullTagPath & " Tag Comm with " & Me.m_ParameterTarget.m_TargetTag & " is Good", False, DoubleValue, TimeStamp, 0, False, False)
                            Else
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetTag", "Tag Client", "Tag Client", 0, Me.m_FullTagPath & " Tag Comm with " & Me.m_ParameterTarget.m_TargetTag & " is Good", False, DoubleValue, TimeStamp, 0, False, False)
                            End If
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                Call FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmItem)
                            End SyncLock
                        End If
                        'Clear client failure
                        Me.m_ParameterTarget.m_TargetOPCFailure = False
                    End If
                End If
            Else
                'Tag processing
                If True Then
                    ' Reports only the first bad reading after a good one. Later bad readings fall
                    ' through without an alarm or a log entry.
                    If Not Me.m_ParameterTarget.m_TargetOPCFailure Then
                        If IncludeTagErrorsInAlarms Then
                            Dim DoubleValue As Double
                            Try
                                ' A value that cannot be converted becomes 0 instead of ending the
                                ' update early.
                                DoubleValue = Me.m_ParameterTarget.m_TargetValue
                            Catch ex As Exception
                                DoubleValue = 0
                            End Try
                            Dim AlarmItem As ClassAlarmToProcess
                            If OEM_ZALDETOR = True Then
#Disable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetTag", "Tag Client", Me.m_FullTagPath, 0, Me.m_FullTagPath & " Tag Comm with " & Me.m_ParameterTarget.m_TargetTag & " is Bad", True, DoubleValue, TimeStamp, 0, False, False)
#Enable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                            Else
#Disable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                                AlarmItem = New ClassAlarmToProcess(Me.m_FullTagPath & "_TargetTag", "Tag Client", "Tag Client", 0, Me.m_FullTagPath & " Tag Comm with " & Me.m_ParameterTarget.m_TargetTag & " is Bad", True, DoubleValue, TimeStamp, 0, False, False)
#Enable Warning BC42016 ' Conversion from 'Double' to 'Single' may cause loss of data.
                            End If
                            ' Uses the same queue and lock as the OPC path.
                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                Call FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmItem)
                            End SyncLock
                        End If
                        If IncludeTagErrorsInAlarms Then
                            If m_LogErrors Then
                                LogError("ClassParameter: TargetTagValueUpdate : Tag " & Me.m_FullTagPath & " Target Tag " & Me.m_ParameterTarget.m_TargetTag & " Target Tag quality is bad, check Tag.")
                            End If
                        End If
                        'Mark Failure
                        Me.m_ParameterTarget.m_TargetOPCFailure = True
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only the message is logged. The caller still receives Nothing, as on every other
            ' path.
            If m_LogErrors Then
                LogError("ClassParameter: TargetTagValueUpdate: Main Exception: " & ex.Message)
            End If
        End Try
        Return Nothing
    End Function
#End Region

End Class
