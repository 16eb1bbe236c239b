''' <summary>
''' Holds a SQL Server connection, its lifecycle state and a Boolean flag per connection name.
''' SetState keeps the pending name only for PendingConnection, while SetDBConnNameState inserts or
''' updates a flag and logs once on recovery after a failure.
''' </summary>
Public Class ClassSQLDatabaseConnection_45

    ''' <summary>
    ''' Set after a failed flag update, so the next successful update logs one recovery message and
    ''' clears it.
    ''' </summary>
    Private m_SystemErrorServiceDatabaseConnection1 As Boolean

    Friend SQLCn As New Microsoft.Data.SqlClient.SqlConnection

    Friend State As ConnectionStates_45 = ConnectionStates_45.NotIntialized
    Friend DBConnNames As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    Friend DBConnPendingName As String

    Friend Sub SetState(ByVal DesiredState As ConnectionStates_45, ByVal DBConnName As String)
        State = DesiredState

        If State = ConnectionStates_45.PendingConnection Then
            ' Only a pending state keeps a name; any other state resets it to an empty string.
            DBConnPendingName = DBConnName
        Else
            DBConnPendingName = ""
        End If

    End Sub

    Friend Sub SetDBConnNameState(ByVal DBConnName As String, ByVal Value As Boolean)
        Try
            ' Checking first lets a repeated name overwrite its flag instead of Add throwing on a
            ' duplicate key.
            If DBConnNames.ContainsKey(DBConnName) Then
                DBConnNames(DBConnName) = Value
            Else
                DBConnNames.Add(DBConnName, Value)
            End If
            If m_SystemErrorServiceDatabaseConnection1 Then
                m_SystemErrorServiceDatabaseConnection1 = False
                OASLogs.LogSystemError(0, False, "DBConnection", DBConnName, "Connection - 001", 1, "ClassSQLDatabaseConnection: SetDBConnNameState: Main OK", False, False, "")
            End If

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DBConnection", DBConnName, "Connection - 001", 1, "ClassSQLDatabaseConnection: SetDBConnNameState: " & DBConnName & " Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))

            m_SystemErrorServiceDatabaseConnection1 = True
        End Try
    End Sub

    Public Enum ConnectionStates_45
        NotIntialized = 0
        PendingConnection = 1
        Open = 2
        Closed = 3
    End Enum

End Class
