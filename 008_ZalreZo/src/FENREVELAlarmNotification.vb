' Removes alarm notification groups and sets their parameters, each through three layers: a Secure
' method that checks the caller's rights with ValidUserID, a local dispatcher, and a Process
' method that does the work. The dispatcher runs the Process method on the calling thread when
' CallDirectly is set or the runtime is stopped. Otherwise it puts a ClassNameAndObject, tagged
' with the method name and a new GUID, on the shared m_AlarmDBConfigQueue. It then blocks until
' m_AlarmDBConfigResponses holds a reply under that GUID. Every result is a string array:
' {"Success"} with one element, or {"Error", message} with two, and exceptions are logged when
' m_LogErrors is set.
Option Explicit On
Option Strict On

Partial Friend Class OASAlarmNotification

#Region "Secure RemoveAlarmNotifications"

    ''' <summary>
    ''' Checks the "DeleteAlarmNotificationGroup" right before delegating. On refusal it returns a
    ''' two-element error with the reason text appended after a blank line. An exception from
    ''' validation or from anything below becomes a generic error here.
    ''' </summary>
    Friend Shared Function SecureRemoveAlarmNotifications(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Names() As String, ByVal CallDirectly As Boolean) As String()
        Dim temp(1) As String

        Try
            Dim reason As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarmNotificationGroup", reason, False) Then
                temp(0) = "Error"
                temp(1) = "Invalid Security Access for Deleting Alarm Notification Groups" & vbNewLine & vbNewLine & reason
                Return temp
            End If
            Return localRemoveAlarmNotifications(Names, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: SecureRemoveAlarmNotifications: Main Exception: " & ex.Message)
            End If
            temp(0) = "Error"
            temp(1) = "Error Deleting Alarm Notification Groups"
            Return temp
        End Try
    End Function

    ''' <summary>
    ''' Dispatcher for group removal: it validates the name list, then either runs the removal now
    ''' or hands it to the config queue and waits for the reply.
    ''' </summary>
    Private Shared Function localRemoveAlarmNotifications(ByVal Names() As String, ByVal CallDirectly As Boolean) As String()
        Dim temp(1) As String

        Try
            ' An empty array is rejected before anything is queued. A Nothing array throws here
            ' and ends up as the generic error in the Catch.
            If Names.GetLength(0) < 1 Then
                temp(0) = "Error"
                temp(1) = "Cannot Delete Alarm Notrification Groups, Group Names are not specified"
                Return temp
            End If

            ' Or evaluates both operands, and either one being True selects the direct path.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localRemoveAlarmNotificationsProcess(Names)
            Else
                ' A fresh GUID keys this request, so its reply can be picked out of the shared
                ' response dictionary while other requests are outstanding.
                Dim identifier As String = Guid.NewGuid.ToString

                ' The lock keeps concurrent callers from enqueuing into the same queue at the same
                ' time.
                SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                    FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localRemoveAlarmNotifications", Names, identifier))
                End SyncLock

                ' Polls every 50 ms, and there is no exit until a response under this identifier
                ' appears.
                Do
                    Threading.Thread.Sleep(50)
                Loop While Not FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(identifier)

                ' The reply's Value must be a String array. Any other type makes CType throw,
                ' which the Catch turns into the generic error.
                Dim nameAndObject As ClassNameAndObject =
                    CType(FENREVELAlarmLog.m_AlarmDBConfigResponses(identifier), ClassNameAndObject)
                ' Removing the entry after reading it leaves no reply for this identifier in the
                ' shared dictionary.
                FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(identifier)
                Return CType(nameAndObject.Value, String())
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localRemoveAlarmNotifications: Main Exception: " & ex.Message)
            End If
            ReDim temp(1)
            temp(0) = "Error"
            temp(1) = "Error removing Alarm Notification Groups"
            Return temp
        End Try
    End Function

    ''' <summary>
    ''' Calls RemoveNotification for each name and keeps going past failures, so every name is
    ''' attempted. For example, with {"A", "B"} where only "B" fails, "A" is still removed and the
    ''' result is the two-element error.
    ''' </summary>
    Friend Shared Function localRemoveAlarmNotificationsProcess(ByVal Names() As String) As String()
        Dim temp(1) As String

        Try
            Dim AllOK As Boolean = True
            For I As Integer = 0 To Names.GetLength(0) - 1
                Dim Name As String = Names(I)
                If Not AlarmNotifications.RemoveNotification(Name) Then AllOK = False
            Next

            If AllOK Then
                ' Shrinks the array so that success is reported as the single element "Success".
                ReDim temp(0)
                temp(0) = "Success"
                Return temp
            Else
                temp(0) = "Error"
                temp(1) = "Could not delete one or more of the Alarm Notification Groups"
                Return temp
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localRemoveAlarmNotifications: Main Exception: " & ex.Message)
            End If
            ' Re-dimensions to two slots so the error pair fits whatever size temp had when the
            ' exception occurred.
            ReDim temp(1)
            temp(0) = "Error"
            temp(1) = "Error removing Alarm Notification Groups"
            Return temp
        End Try
    End Function

#End Region

#Region "Secure SetAlarmNotification_Parameter_Values"

    ''' <summary>
    ''' When localMasterOverride is True the rights check is skipped entirely. Otherwise the caller
    ''' needs "SetAlarmNotificationParameter".
    ''' </summary>
    Friend Shared Function SecureSetAlarmNotification_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                                        ByVal ParameterTypes() As String, ByVal Values() As Object, ByVal Name As String,
                                                                       ByVal Version As Integer, ByVal CallDirectly As Boolean,
                                                                       ByVal localMasterOverride As Boolean) As String()
        Dim temp(1) As String

        Try
            Dim reason As String = ""
            If Not localMasterOverride AndAlso Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmNotificationParameter", reason, False) Then
                temp(0) = "Error"
                temp(1) = "Invalid Security Access for Setting Alarm Notification Group Parameter" & vbNewLine & vbNewLine & reason
                Return temp
            End If
            Return localSetAlarmNotification_Parameter_Values(ParameterTypes, Values, Name, Version, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: SecureSetAlarmNotification_Parameter_Values: Main Exception: " & ex.Message)
            End If
            temp(0) = "Error"
            temp(1) = "Error Setting Alarm Notification Group Parameter"
            Return temp
        End Try
    End Function

    ''' <summary>
    ''' Dispatcher for applying several parameters to one group. On the queued path the four
    ''' arguments travel as one Object array in the fixed order types, values, name, version.
    ''' </summary>
    Private Shared Function localSetAlarmNotification_Parameter_Values(ByVal ParameterTypes() As String,
                                                                       ByVal Values() As Object, ByVal Name As String, ByVal Version As Integer,
                                                                       ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localSetAlarmNotification_Parameter_ValuesProcess(ParameterTypes, Values, Name, Version)
            Else
                Dim paramList(3) As Object
                paramList(0) = ParameterTypes
                paramList(1) = Values
                paramList(2) = Name
                paramList(3) = Version

                Dim identifier As String = Guid.NewGuid.ToString

                SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                    FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSetAlarmNotification_Parameter_Values", paramList, identifier))
                End SyncLock

                Do
                    Threading.Thread.Sleep(50)
                Loop While Not FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(identifier)

                Dim nameAndObject As ClassNameAndObject =
                    CType(FENREVELAlarmLog.m_AlarmDBConfigResponses(identifier), ClassNameAndObject)
                FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(identifier)
                Return CType(nameAndObject.Value, String())
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSetAlarmNotification_Parameter_Values: Main Exception: " & ex.Message)
            End If
            Return New String() {"Error", "Error setting Alarm Notification parameter values"}
        End Try
    End Function

    ''' <summary>
    ''' Applies each ParameterTypes(I)/Values(I) pair to the named group while holding the lock on
    ''' colNotifications. Each pair is wrapped in its own Try, so one failing pair does not stop the
    ''' rest.
    ''' </summary>
    Friend Shared Function localSetAlarmNotification_Parameter_ValuesProcess(ByVal ParameterTypes() As String,
                                                                             ByVal Values() As Object, ByVal Name As String, ByVal Version As Integer) As String()
        Dim temp(1) As String

        Try
            Dim AllOK As Boolean = True

            Dim NotificationGroup As ClassAlarmNotification
            Dim ChangedName As Boolean = False

            ' The lock is held across the lookup, all updates and the rename. Each Return inside
            ' it still releases the lock on the way out.
            SyncLock AlarmNotifications.colNotifications
                If Not AlarmNotifications.colNotifications.ContainsKey(Name) Then
                    temp(0) = "Error"
                    temp(1) = "Cannot Set Alarm Notification Parameters, Alarm Notification Group does not exist"
                    Return temp
                End If

                NotificationGroup = CType(AlarmNotifications.colNotifications(Name), ClassAlarmNotification)

                ' The loop count comes from Values. If ParameterTypes is shorter, for example 3
                ' values and 2 types, the third pass throws inside the inner Try, so AllOK becomes
                ' False after the first two pairs were applied.
                For I As Integer = 0 To Values.GetLength(0) - 1
                    Try
                        ' A True result from SetAlarmNotification_Parameter_Value is treated as a
                        ' change to the group's name.
                        If SetAlarmNotification_Parameter_Value(ParameterTypes(I), Values(I), NotificationGroup, Version) Then ChangedName = True
                    Catch
                        AllOK = False
                    End Try
                Next

                ' The rename runs once, after all pairs are applied, from the original key Name to
                ' the group's current Name.
                If ChangedName Then AlarmNotifications.ChangeNotificationName(Name, NotificationGroup.Name)

                If AllOK Then
                    ReDim temp(0)
                    temp(0) = "Success"
                    Return temp

                Else
                    temp(0) = "Error"
                    temp(1) = "Could not set one or more of the Alarm Notification Parameters"
                    Return temp
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSetAlarmNotification_Parameter_Values: Main Exception: " & ex.Message)
            End If
            ReDim temp(1)
            temp(0) = "Error"
            temp(1) = "Error setting Alarm Notification parameter values"
            Return temp
        End Try
    End Function

#End Region

#Region "Secure SetAlarmNotification_Parameter_Value"

    ''' <summary>
    ''' Single-parameter entry that always performs the "SetAlarmNotificationParameter" check, with
    ''' no override flag.
    ''' </summary>
    Friend Shared Function SecureSetAlarmNotification_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                                       ByVal ParameterType As String, ByVal Value As Object, ByVal Name As String,
                                                                       ByVal Version As Integer, ByVal CallDirectly As Boolean) As String()
        Dim temp(1) As String

        Try
            Dim reason As String = ""
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmNotificationParameter", reason, False) Then
                temp(0) = "Error"
                temp(1) = "Invalid Security Access for Setting Alarm Notification Group Parameter" & vbNewLine & vbNewLine & reason
                Return temp
            End If
            Return localSetAlarmNotification_Parameter_Value(ParameterType, Value, Name, Version, CallDirectly)
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: SecureSetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
            End If
            temp(0) = "Error"
            temp(1) = "Error Setting Alarm Notification Group Parameter"
            Return temp
        End Try
    End Function

    ''' <summary>
    ''' Dispatcher for a single parameter, which packs type, value, name and version in that order
    ''' for the queued path.
    ''' </summary>
    Private Shared Function localSetAlarmNotification_Parameter_Value(ByVal ParameterType As String, ByVal Value As Object,
                                                                      ByVal Name As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localSetAlarmNotification_Parameter_ValueProcess(ParameterType, Value, Name, Version)
            Else
                Dim paramList(3) As Object
                paramList(0) = ParameterType
                paramList(1) = Value
                paramList(2) = Name
                paramList(3) = Version

                Dim identifier As String = Guid.NewGuid.ToString

                SyncLock FENREVELAlarmLog.m_AlarmDBConfigQueue
                    FENREVELAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSetAlarmNotification_Parameter_Value", paramList, identifier))
                End SyncLock

                Do
                    Threading.Thread.Sleep(50)
                Loop While Not FENREVELAlarmLog.m_AlarmDBConfigResponses.ContainsKey(identifier)

                Dim nameAndObject As ClassNameAndObject =
                    CType(FENREVELAlarmLog.m_AlarmDBConfigResponses(identifier), ClassNameAndObject)
                FENREVELAlarmLog.m_AlarmDBConfigResponses.Remove(identifier)
                Return CType(nameAndObject.Value, String())
            End If
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
            End If
            Return New String() {"Error", "Error setting Alarm Notification parameter value"}
        End Try
    End Function

    ''' <summary>
    ''' Sets one parameter under the lock on colNotifications. Unlike the multi-value version, it
    ''' has no per-item Try, so a failing set falls to the outer Catch. Otherwise the result is
    ''' "Success" whenever the group exists.
    ''' </summary>
    Friend Shared Function localSetAlarmNotification_Parameter_ValueProcess(ByVal ParameterType As String, ByVal Value As Object, ByVal Name As String, ByVal Version As Integer) As String()
        Dim temp(1) As String

        Try
            SyncLock AlarmNotifications.colNotifications
                If AlarmNotifications.colNotifications.ContainsKey(Name) Then
                    Dim NotificationGroup As ClassAlarmNotification = CType(AlarmNotifications.colNotifications(Name), ClassAlarmNotification)
                    If SetAlarmNotification_Parameter_Value(ParameterType, Value, NotificationGroup, Version) Then
                        ' Re-keys the group when the set reports a name change.
                        AlarmNotifications.ChangeNotificationName(Name, NotificationGroup.Name)
                    End If
                    ReDim temp(0)
                    temp(0) = "Success"
                    Return temp
                Else
                    ' A missing group is logged together with the parameter type before the error
                    ' is returned.
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SetAlarmNotification_Parameter_Value: Alarm Notification Group does not exist ParameterType: " & ParameterType & " Name: " & Name)
                    temp(0) = "Error"
                    temp(1) = "Cannot Set Alarm Notification Parameter, Alarm Notification Group does not exist"
                    Return temp
                End If
            End SyncLock

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: localSetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
            End If
            ReDim temp(1)
            temp(0) = "Error"
            temp(1) = "Error setting Alarm Notification parameter value"
            Return temp
        End Try
    End Function

#End Region

End Class
