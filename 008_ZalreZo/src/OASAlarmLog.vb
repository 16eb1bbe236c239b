' Manages the alarm logging groups held in AlarmDBs: it adds a group, removes one or several, and
' sets one or many parameters on a group. Each Secure entry point checks the caller with
' OASUsers.ValidUserID and then hands off to a private local method. That method runs the matching
' Process method at once when CallDirectly is set or OASRuntime.m_Stopped is true. Otherwise it
' puts a tagged request on the shared m_AlarmDBConfigQueue and polls m_AlarmDBConfigResponses for
' the reply stored under a fresh GUID transaction ID. The Process methods and error paths answer
' with {"Success"} alone or {"Error", message}.
Imports System.Collections.Concurrent

Partial Class OASAlarmLog


    ''' <summary>
    ''' Builds a ClassAlarmDB for DBName and adds it to AlarmDBs. On success the array shrinks to
    ''' one "Success" element. A rejected add, or any exception (including one thrown by the
    ''' ClassAlarmDB constructor), yields "Error" plus a message.
    ''' </summary>
    Private Shared Function localAddAlarmDBProcess(ByVal DBName As String) As String()

        Dim ReturnValue(1) As String
        Try
            Dim Value As ClassAlarmDB

            Value = New ClassAlarmDB(DBName)

            ' AddDB returning False is the ordinary rejection path and is reported without
            ' logging; only exceptions reach the error log.
            If (AlarmDBs.AddDB(Value)) Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Add Alarm Logging Group"
            End If

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localAddAlarmDB: Main Exception: " + ex.Message)
            ' Makes sure the array has the two slots the error reply needs before filling them.
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error adding Alarm Logging Group"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' When the user lacks the DeleteAlarmLoggingGroup right, the reply joins a fixed message, a
    ''' blank line and the Reason text. Otherwise the result of localRemoveAlarmDB is passed back
    ''' unchanged.
    ''' </summary>
    Friend Shared Function SecureRemoveAlarmDB(ByVal SecUserName As String _
                                 , ByVal SecPasswordEncrypted As String _
                                 , ByVal DBName As String _
                                 , ByVal CallDirectly As Boolean) As String()

        Dim ReturnValue(1) As String

        Try
            Dim Reason As String

            ' Reason starts empty and is handed to ValidUserID; whatever it holds afterwards is
            ' appended to the denial message.
            Reason = ""

            If Not (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarmLoggingGroup", Reason, False)) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Deleting Alarm Logging Group" + vbCrLf _
                                + vbCrLf _
                                + Reason
                Return ReturnValue
            End If

            Return localRemoveAlarmDB(DBName, CallDirectly)

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: SecureRemoveAlarmDB: Main Exception: " + ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Deleting Alarm Logging Group"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Routes a single removal either inline or through the configuration queue, so the caller gets
    ''' the same kind of reply either way.
    ''' </summary>
    Private Shared Function localRemoveAlarmDB(ByVal DBName As String _
                           , ByVal CallDirectly As Boolean) As String()

        Dim ReturnValue(1) As String

        Try
            ' In Visual Basic a Nothing string compares equal to "", so a missing name is also
            ' rejected here, before anything is queued.
            If (DBName = "") Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Delete Alarm Logging Group, Logging Group Name is Blank"
                Return ReturnValue
            End If

            ' With CallDirectly set, or with the runtime stopped, the removal runs on the caller's
            ' thread and skips the queue and the wait below.
            If (CallDirectly Or OASRuntime.m_Stopped) Then Return localRemoveAlarmDBProcess(DBName)

            ' A new GUID per request keys the reply, so concurrent callers waiting on the same
            ' responses collection each collect only their own result.
            Dim TransactionID As String = Guid.NewGuid.ToString
            ' The SyncLock on the queue object serialises enqueues from concurrent callers.
            SyncLock m_AlarmDBConfigQueue
                ' The first argument tags the operation and the group name travels as the payload;
                ' the TransactionID is the key the reply must come back under.
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localRemoveAlarmDB", DBName, TransactionID))
            End SyncLock

            ' Blocks the calling thread, checking every 50 ms until an entry for this
            ' TransactionID appears in m_AlarmDBConfigResponses.
            Do
                Threading.Thread.Sleep(50)
            Loop While Not (m_AlarmDBConfigResponses.ContainsKey(TransactionID))
            ' The reply is read and then removed, so finished transactions do not pile up in the
            ' responses collection; its Value is returned as the String() result.
            Dim nao As ClassNameAndObject = m_AlarmDBConfigResponses(TransactionID)
            m_AlarmDBConfigResponses.Remove(TransactionID)
            Return nao.Value

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localRemoveAlarmDB: Main Exception: " + ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error removing Alarm Logging Group"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Removes the named group from AlarmDBs. A False from RemoveDB gives "Cannot Delete Alarm
    ''' Logging Group", while an exception is logged and gives the generic removal error.
    ''' </summary>
    Private Shared Function localRemoveAlarmDBProcess(ByVal DBName As String) As String()

        Dim ReturnValue(1) As String
        Try
            If (AlarmDBs.RemoveDB(DBName)) Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Delete Alarm Logging Group"
            End If

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localRemoveAlarmDB: Main Exception: " + ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error removing Alarm Logging Group"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Same permission check as the single removal, against the same DeleteAlarmLoggingGroup right;
    ''' on success it defers to localRemoveAlarmDBs.
    ''' </summary>
    Friend Shared Function SecureRemoveAlarmDBs(ByVal SecUserName As String _
                                 , ByVal SecPasswordEncrypted As String _
                                 , ByVal DBNames() As String _
                                 , ByVal CallDirectly As Boolean) As String()

        Dim ReturnValue(1) As String

        Try
            Dim Reason As String

            Reason = ""

            If Not (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteAlarmLoggingGroup", Reason, False)) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Deleting Alarm Logging Groups" + vbCrLf _
                                + vbCrLf _
                                + Reason
                Return ReturnValue
            End If

            Return localRemoveAlarmDBs(DBNames, CallDirectly)

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: SecureRemoveAlarmDBs: Main Exception: " + ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Deleting Alarm Logging Groups"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Routes a removal of several groups inline or through the queue, in the same way as
    ''' localRemoveAlarmDB.
    ''' </summary>
    Private Shared Function localRemoveAlarmDBs(ByVal DBNames() As String _
                           , ByVal CallDirectly As Boolean) As String()

        Dim ReturnValue(1) As String

        Try
            ' An empty array is rejected here. A Nothing array throws on GetLength and ends in the
            ' catch below with the generic error instead.
            If (DBNames.GetLength(0) < 1) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Delete Alarm Logging Groups, Logging Group Names are not specified"
                Return ReturnValue
            End If

            ' Inline path, taken when CallDirectly is set or the runtime is stopped.
            If (CallDirectly Or OASRuntime.m_Stopped) Then Return localRemoveAlarmDBsProcess(DBNames)

            Dim TransactionID As String = Guid.NewGuid.ToString
            SyncLock m_AlarmDBConfigQueue
                ' The whole DBNames array is queued as one request, so all names are handled by a
                ' single reply.
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localRemoveAlarmDBs", DBNames, TransactionID))
            End SyncLock

            Do
                Threading.Thread.Sleep(50)
            Loop While Not (m_AlarmDBConfigResponses.ContainsKey(TransactionID))
            Dim nao As ClassNameAndObject = m_AlarmDBConfigResponses(TransactionID)
            m_AlarmDBConfigResponses.Remove(TransactionID)
            Return nao.Value

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localRemoveAlarmDBs: Main Exception: " + ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error removing Alarm Logging Groups"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Attempts every name in order and keeps going after a failure. Removals before and after a
    ''' failed name still take effect.
    ''' </summary>
    Private Shared Function localRemoveAlarmDBsProcess(ByVal DBNames() As String) As String()

        Dim ReturnValue(1) As String
        Try
            ' Despite its name, HadError starts True and is cleared on any failed removal, so True
            ' here means every removal succeeded. Example: with {"A","B"} where only B cannot be
            ' removed, HadError ends False and the reply is an Error, yet A stays removed.
            Dim HadError As Boolean = True
            Dim i As Integer
            Dim Value As String

            i = 0

            For i = 0 To DBNames.GetLength(0) - 1
                Value = DBNames(i)
                If Not (AlarmDBs.RemoveDB(Value)) Then
                    HadError = False
                End If
            Next

            If (HadError) Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Could not delete one or more of the Alarm Logging Groups"
            End If

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localRemoveAlarmDBs: Main Exception: " + ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error removing Alarm Logging Groups"
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' A True localMasterOverride skips the SetAlarmLoggingParameter permission check entirely, so
    ''' the credentials are then not looked at. Every other path checks the user first.
    ''' </summary>
    Friend Shared Function SecureSetAlarmDB_Parameter_Values _
                            (ByVal SecUserName As String _
                            , ByVal SecPasswordEncrypted As String _
                            , ByVal ParameterTypes() As String _
                            , ByVal Values() As Object _
                            , ByVal DBName As String _
                            , ByVal Version As Integer _
                            , ByVal CallDirectly As Boolean _
                            , ByVal localMasterOverride As Boolean _
                            ) As String()

        Dim ReturnValue(1) As String

        Try
            Dim Reason As String

            Reason = ""

            If Not (localMasterOverride) Then
                If Not (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmLoggingParameter", Reason, False)) Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Invalid Security Access for Setting Alarm Logging Group Parameters" + vbCrLf _
                                    + vbCrLf _
                                    + Reason
                    Return ReturnValue
                End If
            End If

            Return localSetAlarmDB_Parameter_Values(ParameterTypes, Values, DBName, Version, CallDirectly)

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: SecureSetAlarmDB_Parameter_Values: Main Exception: " + ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Setting Alarm Logging Group Parameters"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Routes a batch of parameter changes for one group inline or through the queue.
    ''' </summary>
    Private Shared Function localSetAlarmDB_Parameter_Values(ByVal ParameterTypes() As String _
                           , ByVal Values() As Object _
                           , ByVal DBName As String _
                           , ByVal Version As Integer _
                           , ByVal CallDirectly As Boolean) As String()

        Try
            If (CallDirectly Or OASRuntime.m_Stopped) Then Return localSetAlarmDB_Parameter_ValuesProcess(ParameterTypes, Values, DBName, Version)

            Dim TransactionID As String = Guid.NewGuid.ToString
            ' The slot order is the contract with the code that unpacks this request: 0 parameter
            ' types, 1 values, 2 group name, 3 version.
            Dim VA(3) As Object
            VA(0) = ParameterTypes
            VA(1) = Values
            VA(2) = DBName
            VA(3) = Version

            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSetAlarmDB_Parameter_Values", VA, TransactionID))
            End SyncLock

            Do
                Threading.Thread.Sleep(50)
            Loop While Not (m_AlarmDBConfigResponses.ContainsKey(TransactionID))
            Dim nao As ClassNameAndObject = m_AlarmDBConfigResponses(TransactionID)
            m_AlarmDBConfigResponses.Remove(TransactionID)
            ' The reply's Value is returned as is, so the queued path yields whatever the queue
            ' consumer stored for this TransactionID.
            Return nao.Value

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localSetAlarmDB_Parameter_Values: Main Exception: " + ex.Message)
            ' This method keeps no ReturnValue variable, so each exit returns its own array; here
            ' it is a literal two-element error.
            Return New String() {"Error", "Error setting Alarm Logging Group parameter values"}
        End Try

    End Function
    ''' <summary>
    ''' Applies several parameters to one group and reports a single outcome. Partial failures still
    ''' leave the parameters that succeeded in effect.
    ''' </summary>
    Private Shared Function localSetAlarmDB_Parameter_ValuesProcess _
                                    (ByVal ParameterTypes() As String _
                                    , ByVal Values() As Object _
                                    , ByVal DBName As String _
                                    , ByVal Version As Integer _
                                     ) As String()

        Dim ReturnValue(1) As String
        Try
            Dim DB As ClassAlarmDB
            Dim OK As Boolean = True
            Dim i As Integer
            Dim HasChanged As Boolean
            ' A lookup that throws is reported as a missing group, just like a Nothing result
            ' below.
            Try
                DB = AlarmDBs.GetDB(DBName)
            Catch ex As Exception
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Alarm Logging Parameters, Alarm Logging Group does not exist"
                Return ReturnValue
            End Try

            If (DB Is Nothing) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot Set Alarm Logging Parameters, Alarm Logging Group does not exist"
                Return ReturnValue
            End If

            ' The loop length comes from Values, and ParameterTypes is indexed in step with it.
            ' Example: three values and two types apply items 0 and 1. Item 2 then throws
            ' IndexOutOfRangeException, which is caught and sets OK to False, so the reply is an
            ' Error while the first two changes remain.
            For i = 0 To Values.GetLength(0) - 1
                Try
                    ' Each parameter is set inside its own Try, so one failure does not stop the
                    ' rest. A True return marks the group as changed.
                    If (SetAlarmDB_Parameter_Value(ParameterTypes(i), Values(i), DB, Version)) Then
                        HasChanged = True
                    End If
                Catch ex As Exception
                    OK = False
                End Try
            Next

            ' ChangeDBName is called once, after all parameters, with the name used for lookup and
            ' the group's current Name, since one of the parameters may have altered that Name.
            If (HasChanged) Then
                AlarmDBs.ChangeDBName(DBName, DB.Name)
            End If

            ' OK only reflects exceptions from individual parameters; a False return from
            ' SetAlarmDB_Parameter_Value still counts as success.
            If (OK) Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
            Else
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Could not set one or more of the Alarm Logging Parameters"
            End If

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localSetAlarmDB_Parameter_Values: Main Exception: " + ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error setting Alarm Logging Group parameter values"
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Checks the SetAlarmLoggingParameter right with no override option, then defers to
    ''' localSetAlarmDB_Parameter_Value.
    ''' </summary>
    Friend Shared Function SecureSetAlarmDB_Parameter_Value _
                        (ByVal SecUserName As String _
                        , ByVal SecPasswordEncrypted As String _
                        , ByVal ParameterType As String _
                        , ByVal Value As Object _
                        , ByVal DBName As String _
                        , ByVal Version As Integer _
                        , ByVal CallDirectly As Boolean _
                        ) As String()

        Dim ReturnValue(1) As String

        Try
            Dim Reason As String

            Reason = ""

            If Not (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmLoggingParameter", Reason, False)) Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Invalid Security Access for Setting Alarm Logging Group Parameter" + vbCrLf _
                                + vbCrLf _
                                + Reason
                Return ReturnValue
            End If

            Return localSetAlarmDB_Parameter_Value(ParameterType, Value, DBName, Version, CallDirectly)

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: SecureSetAlarmDB_Parameter_Value: Main Exception: " + ex.Message)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error Setting Alarm Logging Group Parameter"
        End Try

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Routes a single parameter change inline or through the queue. It packs the same four slots,
    ''' in the same order, as the batch version.
    ''' </summary>
    Private Shared Function localSetAlarmDB_Parameter_Value(ByVal ParameterType As String _
                           , ByVal Value As Object _
                           , ByVal DBName As String _
                           , ByVal Version As Integer _
                           , ByVal CallDirectly As Boolean) As String()

        Try
            If (CallDirectly Or OASRuntime.m_Stopped) Then Return localSetAlarmDB_Parameter_ValueProcess(ParameterType, Value, DBName, Version)

            Dim TransactionID As String = Guid.NewGuid.ToString
            Dim VA(3) As Object
            VA(0) = ParameterType
            VA(1) = Value
            VA(2) = DBName
            VA(3) = Version

            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localSetAlarmDB_Parameter_Value", VA, TransactionID))
            End SyncLock

            ' Polls every 50 ms until the reply for this TransactionID has been stored.
            Do
                Threading.Thread.Sleep(50)
            Loop While Not (m_AlarmDBConfigResponses.ContainsKey(TransactionID))
            Dim nao As ClassNameAndObject = m_AlarmDBConfigResponses(TransactionID)
            m_AlarmDBConfigResponses.Remove(TransactionID)
            Return nao.Value

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localSetAlarmDB_Parameter_Value: Main Exception: " + ex.Message)
            Return New String() {"Error", "Error setting Alarm Logging Group parameter value"}
        End Try

    End Function
    ''' <summary>
    ''' Replies "Success" whenever SetAlarmDB_Parameter_Value returns without throwing, whether or
    ''' not it reported a change. The change flag only decides whether ChangeDBName is called with
    ''' the old and current names.
    ''' </summary>
    Private Shared Function localSetAlarmDB_Parameter_ValueProcess(ByVal ParameterType As String, ByVal Value As Object, ByVal DBName As String, ByVal Version As Integer) As String()
        Try
            Dim DB As ClassAlarmDB
            Try
                DB = AlarmDBs.GetDB(DBName)
            Catch ex As Exception
                ' Unlike the batch version, this failure is logged, with both the parameter type
                ' and the group name.
                If (OASLogs.m_LogErrors) Then OASLogs.LogError("SetAlarmDB_Parameter_Value: Alarm Logging Group does not exist ParameterType: " + ParameterType + " DBName: " + DBName)
                Return New String() {"Error", "Cannot Set Alarm Logging Parameter, Alarm Logging Group does not exist"}
            End Try

            If (SetAlarmDB_Parameter_Value(ParameterType, Value, DB, Version)) Then
                AlarmDBs.ChangeDBName(DBName, DB.Name)
            End If
            Return New String() {"Success"}

        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ModuleCommon: localSetAlarmDB_Parameter_Value: Main Exception: " + ex.Message)
            Return New String() {"Error", "Error setting Alarm Logging Group parameter value"}
        End Try

    End Function

End Class
