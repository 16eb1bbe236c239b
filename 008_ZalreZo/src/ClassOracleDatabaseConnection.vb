' Holds one Oracle connection with its state and a map from connection names to boolean flags.
' SetState records the pending connection name only while the state is PendingConnection.
' SetDBConnNameState inserts or updates a name's flag and reports failures to the system error
' log. After a failure, the next successful call logs one recovery entry.
Imports Oracle.ManagedDataAccess.Client
Public Class ClassOracleDatabaseConnection
    ''' <summary>
    ''' Set after an exception in SetDBConnNameState, so the next successful call logs a single OK
    ''' entry and clears it.
    ''' </summary>
    Private m_SystemErrorServiceDatabaseConnection1 As Boolean
    Friend OracleCn As New OracleConnection
    Friend State As ConnectionStates = ConnectionStates.NotIntialized
    Friend DBConnNames As New Dictionary(Of String, Object)
    Friend DBConnPendingName As String
    Friend Sub SetState(DesiredState As ConnectionStates, DBConnName As String)
        State = DesiredState
        ' Any other state clears the pending name, so it holds a value only while a connection is
        ' pending.
        If State = ConnectionStates.PendingConnection Then
            DBConnPendingName = DBConnName
        Else
            DBConnPendingName = ""
        End If
    End Sub
    Friend Sub SetDBConnNameState(DBConnName As String, Value As Boolean)
        Try
            If DBConnNames.ContainsKey(DBConnName) = True Then
                DBConnNames(DBConnName) = Value
            Else
                DBConnNames.Add(DBConnName, Value)
            End If
            If m_SystemErrorServiceDatabaseConnection1 = True Then
                m_SystemErrorServiceDatabaseConnection1 = False
                OASLogs.LogSystemError(0, False, "DBConnection", DBConnName, "Connection - 001", 1, "ClassOracleDatabaseConnection: SetDBConnNameState: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DBConnection", DBConnName, "Connection - 001", 1, "ClassOracleDatabaseConnection: SetDBConnNameState: " & DBConnName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorServiceDatabaseConnection1 = True
        End Try
    End Sub
End Class
