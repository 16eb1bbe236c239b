' Tracks one source tag's latest value and quality and fans each update out to listeners. The
' listeners are kept in four dictionaries keyed by target: plain tag targets, calculated targets,
' calculated targets that also set alarm text, and named event targets. A constructor seeds one
' dictionary, the Add methods register or replace listeners, and the Remove methods drop them and
' return True once all four are empty. UpdateDelValues and UpdateCalcValue notify listeners and
' drop any whose delegate throws, while UpdateValue only stores the value and quality.
Imports System.Collections.Generic


Friend Class ClassTagClientValue

    ''' <summary>
    ''' Maps a target parameter path to its delegate; each of the four dictionaries is also the lock
    ''' object that guards it.
    ''' </summary>
    Private colTargetTagParameters As New Dictionary(Of String, Object)
    Private colTargetCalcTagParameters As New Dictionary(Of String, Object)
    Private colTargetSetAlarmTextCalcTagParameters As New Dictionary(Of String, Object)
    Private colTargetEvents As New Dictionary(Of String, Object)
    Private m_SourceTagPath As String
    ''' <summary>
    ''' Until UpdateValue is first called, the value is a plain placeholder Object and the quality
    ''' is False.
    ''' </summary>
    Private m_Value As Object = New Object
    Public ReadOnly Property Value() As Object
        Get
            Value = m_Value
        End Get
    End Property

    Private m_Quality As Boolean = False
    Public ReadOnly Property Quality() As Boolean
        Get
            Quality = m_Quality
        End Get
    End Property

    ''' <summary>
    ''' Each constructor stores the source path and seeds exactly one dictionary with one listener;
    ''' the other dictionaries stay empty until an Add method fills them.
    ''' </summary>
    Public Sub New(ByVal SourceFullParameterPath As String, ByVal TargetFullParameterPath As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateClientTagUpdateValues)
        m_SourceTagPath = SourceFullParameterPath
        m_Quality = False
        colTargetTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
    End Sub
    ''' <summary>
    ''' SetAlarmText picks the dictionary, and that choice later sets the fifth argument
    ''' UpdateCalcValue passes to this delegate.
    ''' </summary>
    Public Sub New(ByVal SourceFullParameterPath As String, ByVal TargetFullParameterPath As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateCalcClientTagUpdateValues, ByVal SetAlarmText As Boolean)
        m_SourceTagPath = SourceFullParameterPath
        m_Quality = False
        If SetAlarmText Then
            colTargetSetAlarmTextCalcTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
        Else
            colTargetCalcTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
        End If
    End Sub
    ''' <summary>
    ''' Event listeners are keyed by a target name rather than a parameter path, and that name is
    ''' handed back to the delegate on every update.
    ''' </summary>
    Public Sub New(ByVal SourceFullParameterPath As String, ByVal TargetName As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateDBEventTagUpdate)
        m_SourceTagPath = SourceFullParameterPath
        m_Quality = False
        colTargetEvents.Add(TargetName, DelegateUpdateValue)
    End Sub

    Public ReadOnly Property SourceTagPath() As String
        Get
            SourceTagPath = m_SourceTagPath
        End Get
    End Property

    ''' <summary>
    ''' Adds or replaces the delegate for a target, so a target never holds two delegates. Any
    ''' exception, such as the ArgumentNullException a Nothing key raises, is caught and ignored.
    ''' </summary>
    Friend Sub AddTagParameter(ByVal TargetFullParameterPath As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateClientTagUpdateValues)
        Try
            SyncLock colTargetTagParameters
                If colTargetTagParameters.ContainsKey(TargetFullParameterPath) Then
                    colTargetTagParameters(TargetFullParameterPath) = DelegateUpdateValue
                Else
                    colTargetTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The flag chooses the set, so one target path can sit in both calculated sets at once if it
    ''' is registered once with each flag.
    ''' </summary>
    Friend Sub AddCalcTagParameter(ByVal TargetFullParameterPath As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateCalcClientTagUpdateValues, ByVal SetAlarmText As Boolean)

        Try
            If SetAlarmText Then
                SyncLock colTargetSetAlarmTextCalcTagParameters
                    If colTargetSetAlarmTextCalcTagParameters.ContainsKey(TargetFullParameterPath) Then
                        colTargetSetAlarmTextCalcTagParameters(TargetFullParameterPath) = DelegateUpdateValue
                    Else
                        colTargetSetAlarmTextCalcTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
                    End If
                End SyncLock
            Else
                SyncLock colTargetCalcTagParameters
                    If colTargetCalcTagParameters.ContainsKey(TargetFullParameterPath) Then
                        colTargetCalcTagParameters(TargetFullParameterPath) = DelegateUpdateValue
                    Else
                        colTargetCalcTagParameters.Add(TargetFullParameterPath, DelegateUpdateValue)
                    End If
                End SyncLock
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Follows the same replace-or-add rule as AddTagParameter, keyed by target name.
    ''' </summary>
    Friend Sub AddTargetEvent(ByVal TargetName As String, ByRef DelegateUpdateValue As ModuleCommon.DelegateDBEventTagUpdate)
        Try
            SyncLock colTargetEvents
                If colTargetEvents.ContainsKey(TargetName) Then
                    colTargetEvents(TargetName) = DelegateUpdateValue
                Else
                    colTargetEvents.Add(TargetName, DelegateUpdateValue)
                End If
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Calls each plain tag listener with (value, timestamp, quality) and each event listener with
    ''' (key, value, quality, timestamp); note the two argument orders differ. Calculated listeners
    ''' are not called here.
    ''' </summary>
    Friend Sub UpdateDelValues(ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        ' Keys of delegates that threw are gathered and removed only after each loop, because
        ' removing from a Dictionary while enumerating it throws InvalidOperationException.
        Dim FailedDelegateKeys As New List(Of Object)
        Dim colKey As String

        ' The count check skips taking the lock when the set is empty.
        If colTargetTagParameters.Count > 0 Then
            SyncLock colTargetTagParameters
                ' Delegates run while the lock is held, so a delegate must not add to or remove
                ' from this same dictionary, or the enumeration breaks.
                For Each deEnumerator In colTargetTagParameters
                    Try
                        CType(deEnumerator.Value, ModuleCommon.DelegateClientTagUpdateValues).Invoke(Value, TimeStamp, Quality)
                    Catch ex As Exception
                        ' A delegate that throws counts as a dead listener: it is dropped, and the
                        ' remaining delegates still run.
                        FailedDelegateKeys.Add(deEnumerator.Key)
                    End Try
                Next

                If FailedDelegateKeys.Count > 0 Then
                    For Each colKey In FailedDelegateKeys
                        If colTargetTagParameters.ContainsKey(colKey) Then
                            colTargetTagParameters.Remove(colKey)
                        End If
                    Next
                End If

            End SyncLock

        End If

        If colTargetEvents.Count > 0 Then
            ' A fresh list is used so that keys collected from the tag set are not looked up in
            ' the event set.
            FailedDelegateKeys = New List(Of Object)
            SyncLock colTargetEvents
                For Each deEnumerator In colTargetEvents
                    Try
                        CType(deEnumerator.Value, ModuleCommon.DelegateDBEventTagUpdate).Invoke(deEnumerator.Key, Value, Quality, TimeStamp)
                    Catch ex As Exception
                        FailedDelegateKeys.Add(deEnumerator.Key)
                    End Try
                Next

                If FailedDelegateKeys.Count > 0 Then
                    For Each colKey In FailedDelegateKeys
                        If colTargetEvents.ContainsKey(colKey) Then
                            colTargetEvents.Remove(colKey)
                        End If
                    Next
                End If

            End SyncLock

        End If

    End Sub

    ''' <summary>
    ''' Lets callers check whether UpdateCalcValue has anyone to notify; it reads only the two
    ''' calculated sets.
    ''' </summary>
    Friend Function HasACalcDelegate() As Boolean

        If colTargetCalcTagParameters.Count > 0 Then Return True
        If colTargetSetAlarmTextCalcTagParameters.Count > 0 Then Return True

        Return False

    End Function

    ''' <summary>
    ''' Uses the same invoke-then-prune pattern as UpdateDelValues on the two calculated sets and
    ''' passes TagName through. The fifth argument is False for the plain calculated set and True
    ''' for the alarm-text set, and the sixth is True for both.
    ''' </summary>
    Friend Sub UpdateCalcValue(ByVal TagName As String, ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        Dim FailedDelegateKeys As New List(Of Object)
        Dim colKey As String

        If colTargetCalcTagParameters.Count > 0 Then
            SyncLock colTargetCalcTagParameters
                For Each deEnumerator In colTargetCalcTagParameters
                    Try
                        CType(deEnumerator.Value, ModuleCommon.DelegateCalcClientTagUpdateValues).Invoke(TagName, Value, TimeStamp, Quality, False, True)
                    Catch ex As Exception
                        FailedDelegateKeys.Add(deEnumerator.Key)
                    End Try
                Next

                If FailedDelegateKeys.Count > 0 Then
                    For Each colKey In FailedDelegateKeys
                        If colTargetCalcTagParameters.ContainsKey(colKey) Then
                            colTargetCalcTagParameters.Remove(colKey)
                        End If
                    Next
                End If

            End SyncLock

        End If

        If colTargetSetAlarmTextCalcTagParameters.Count > 0 Then
            FailedDelegateKeys = New List(Of Object)
            SyncLock colTargetSetAlarmTextCalcTagParameters
                For Each deEnumerator In colTargetSetAlarmTextCalcTagParameters
                    Try
                        CType(deEnumerator.Value, ModuleCommon.DelegateCalcClientTagUpdateValues).Invoke(TagName, Value, TimeStamp, Quality, True, True)
                    Catch ex As Exception
                        FailedDelegateKeys.Add(deEnumerator.Key)
                    End Try
                Next

                If FailedDelegateKeys.Count > 0 Then
                    For Each colKey In FailedDelegateKeys
                        If colTargetSetAlarmTextCalcTagParameters.ContainsKey(colKey) Then
                            colTargetSetAlarmTextCalcTagParameters.Remove(colKey)
                        End If
                    Next
                End If

            End SyncLock
        End If

    End Sub

    ''' <summary>True when no listeners of any of the four kinds remain.</summary>
    Private Function NoListeners() As Boolean
        Return colTargetTagParameters.Count < 1 And colTargetEvents.Count < 1 And colTargetCalcTagParameters.Count < 1 And colTargetSetAlarmTextCalcTagParameters.Count < 1
    End Function

    ''' <summary>
    ''' Removes the target and its ".AlarmText", ".ResetTimeOnAndCount" and ".ExecuteDeviceRead"
    ''' variants. For example, "A.B" also removes "A.B.AlarmText". Returns True when no listeners of
    ''' any of the four kinds remain.
    ''' </summary>
    Friend Function RemoveTagParameter(ByVal TargetFullParameterPath As String) As Boolean
        ' Returns True at once when all four sets are already empty, without looking for the key.
        If NoListeners() Then Return True

        Try

            ' The suffix variants are removed only from the plain tag set; the calculated and
            ' event sets keep any entries under these names.
            SyncLock colTargetTagParameters
                If colTargetTagParameters.ContainsKey(TargetFullParameterPath) Then
                    colTargetTagParameters.Remove(TargetFullParameterPath)
                End If

                If colTargetTagParameters.ContainsKey(TargetFullParameterPath & ".AlarmText") Then
                    colTargetTagParameters.Remove(TargetFullParameterPath & ".AlarmText")
                End If

                If colTargetTagParameters.ContainsKey(TargetFullParameterPath & ".ResetTimeOnAndCount") Then
                    colTargetTagParameters.Remove(TargetFullParameterPath & ".ResetTimeOnAndCount")
                End If

                If colTargetTagParameters.ContainsKey(TargetFullParameterPath & ".ExecuteDeviceRead") Then
                    colTargetTagParameters.Remove(TargetFullParameterPath & ".ExecuteDeviceRead")
                End If

            End SyncLock

            ' Checks all four sets again, so True needs the calculated and event sets to be empty
            ' as well, not just the plain tag set.
            If NoListeners() Then Return True

            Return False

        Catch ex As Exception
            ' On an exception the result is False, even if every set happens to be empty.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassTagClientValue: RemoveTagParameter: Main Exception: " & ex.Message)

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Removes the target from the plain calculated set only, never from the alarm-text set, so a
    ''' target added with SetAlarmText True stays registered.
    ''' </summary>
    Friend Function RemoveCalcTagParameter(ByVal TargetFullParameterPath As String) As Boolean
        If NoListeners() Then Return True

        Try
            SyncLock colTargetCalcTagParameters
                If colTargetCalcTagParameters.ContainsKey(TargetFullParameterPath) Then
                    colTargetCalcTagParameters.Remove(TargetFullParameterPath)
                End If
            End SyncLock

        Catch
        End Try
        ' This check runs even after an ignored exception, so the result reflects the current
        ' counts of all four sets.
        If NoListeners() Then Return True

        Return False

    End Function
    ''' <summary>
    ''' Removes one event listener by name; the result follows the same all-four-empty rule as the
    ''' other Remove methods.
    ''' </summary>
    Friend Function RemoveDBEvent(ByVal TargetName As String) As Boolean
        If NoListeners() Then Return True

        Try
            SyncLock colTargetEvents
                If colTargetEvents.ContainsKey(TargetName) Then
                    colTargetEvents.Remove(TargetName)
                End If
            End SyncLock
        Catch ex As Exception

        End Try

        If NoListeners() Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Only stores the value and quality read by the Value and Quality properties and calls no
    ''' delegates; notification is the job of UpdateDelValues or UpdateCalcValue.
    ''' </summary>
    Friend Sub UpdateValue(ByVal Value As Object, ByVal Quality As Boolean)
        m_Value = Value
        m_Quality = Quality
    End Sub
End Class
