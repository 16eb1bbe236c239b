' Runs one delete statement against a MySQL, SQL Server or Oracle database, start to finish inside
' the ClassDBConnDelete constructor, and reports the result through the FENREVELLogs logging
' calls. The constructor marks m_OPCSystemsDatabase as having a delete pending. StartDBDelete then
' builds and opens the provider's connection and hands off to DeleteOpenComplete, which executes
' the statement. Success goes to DeleteComplete, while open or execute failures go to
' DeleteOpenCompleteError or DeleteExecuteError. Each of these end routines drops the connections
' and commands, then resets the pending flag, the pending name and
' ProcessDataLoggingCountSinceDelete on m_OPCSystemsDatabase, so the delete counts as finished
' whether it worked or not. ClassDBDelete only carries the same six settings the constructor
' takes.
Imports MySqlConnector
Imports Microsoft.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client


''' <summary>
''' One instance performs one delete. The constructor is the only public member that runs code, so
''' all work is done before New returns, and the object holds nothing useful afterwards.
''' </summary>
Public Class ClassDBConnDelete

    Public Delegate Sub CreateOpenMethod()
    Public Delegate Function DeleteMethod() As Integer

    ''' <summary>
    ''' Used both as the label on every log entry and as the key compared with
    ''' FENREVELLogs.m_LogTransactionsDataLog_Group to decide whether transaction log lines are
    ''' written.
    ''' </summary>
    Private m_DBName As String
    ''' <summary>
    ''' Only the connection that matches m_Provider is ever created, and the other two stay Nothing;
    ''' this is why every cleanup routine tests each of the three for Nothing before closing it.
    ''' </summary>
    Private m_SQLDbDeleteConnection As SqlConnection
    Private m_DeletemySQLConnection As MySqlConnection
    Private m_OracleDeleteConnection As OracleConnection
    ''' <summary>
    ''' Command objects are created lazily in DeleteOpenComplete and set back to Nothing by the end
    ''' routines, so a finished instance holds no command.
    ''' </summary>
    Private m_SQLDeleteCommand As SqlCommand = Nothing
    Private m_mySQLDeleteCommand As MySqlCommand = Nothing
    Private m_OracleDeleteCommand As OracleCommand = Nothing
    Private m_ConnectionString As String
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    ''' <summary>
    ''' Selects the branch in every method; SQLServer and SQLServerDesktop_MDSE both take the
    ''' SqlClient path.
    ''' </summary>
    Private m_Provider As DBProviderTypes
    Private m_DeleteString As String

    Public Sub New(ByVal Name As String, ByVal ConnectionString As String, ByVal Provider As DBProviderTypes, ByVal DeleteString As String, ByVal OracleUseTNSNamesFile As Boolean, ByVal OracleTNSNamesFolder As String)

        Try

            ' Raised before any work starts. Every end path (DeleteComplete,
            ' DeleteOpenCompleteError, DeleteExecuteError and the connection-creation failure in
            ' StartDBDelete) lowers it again and clears DatabaseDeletePendingName.
            m_OPCSystemsDatabase.DatabaseDeletePending = True

            m_DBName = Name
            m_ConnectionString = ConnectionString
            m_Provider = Provider
            m_DeleteString = DeleteString
            m_OracleUseTNSNamesFile = OracleUseTNSNamesFile
            m_OracleTNSNamesFolder = OracleTNSNamesFolder

            ' Called synchronously, so New blocks until the statement has finished, failed or hit
            ' the 3600-second command timeout set in DeleteOpenComplete.
            StartDBDelete()


        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: New: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    Private Sub StartDBDelete()

        Try

            If FENREVELLogs.m_LogTransactionsDataLog Then
                ' An empty group means transaction lines are logged for every database. For
                ' example, with the group set to "Line1", only an instance whose m_DBName is
                ' "Line1" writes these lines.
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    FENREVELLogs.LogCustomString(m_DBName, "DELETE Command Beginning")
                End If
            End If

            Try

                If m_Provider = DBProviderTypes.mySQL Then

                    ' MySQL always gets a fresh connection object, while the SQL Server and Oracle
                    ' branches reuse an existing one if the field is already set.
                    m_DeletemySQLConnection = New MySqlConnection(m_ConnectionString)

                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then

                    If m_SQLDbDeleteConnection Is Nothing Then

                        m_SQLDbDeleteConnection = New SqlConnection(m_ConnectionString)

                    Else

                        ' The connection is closed before ConnectionString is reassigned, because
                        ' SqlConnection does not allow the string to change while open; any Close
                        ' failure is ignored so the reassignment still runs.
                        Try
                            m_SQLDbDeleteConnection.Close()
                        Catch ex As Exception

                        End Try

                        m_SQLDbDeleteConnection.ConnectionString = m_ConnectionString

                    End If
                ElseIf m_Provider = DBProviderTypes.Oracle Then

                    If m_OracleDeleteConnection Is Nothing Then

                        m_OracleDeleteConnection = New OracleConnection(m_ConnectionString)

                    Else

                        Try
                            m_OracleDeleteConnection.Close()
                        Catch ex As Exception

                        End Try
                        m_OracleDeleteConnection.ConnectionString = m_ConnectionString

                    End If

                    ' TnsAdmin tells the Oracle client which folder holds the tnsnames file, so
                    ' that a net service alias in the connection string can be resolved.
                    If m_OracleUseTNSNamesFile Then
                        m_OracleDeleteConnection.TnsAdmin = m_OracleTNSNamesFolder
                    End If
                End If

            Catch ex As Exception

                ' Reached when building a connection object fails, for example on a malformed
                ' connection string. Every connection that exists is closed and dropped, each in
                ' its own Try so one failure does not skip the rest.
                Try
                    If Not m_SQLDbDeleteConnection Is Nothing Then
                        m_SQLDbDeleteConnection.Close()
                        m_SQLDbDeleteConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try

                Try
                    If Not m_OracleDeleteConnection Is Nothing Then
                        m_OracleDeleteConnection.Close()
                        m_OracleDeleteConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try
                Try
                    If Not m_DeletemySQLConnection Is Nothing Then
                        m_DeletemySQLConnection.Close()
                        m_DeletemySQLConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try

                If FENREVELLogs.m_LogErrors Then
                    FENREVELLogs.LogError("ClassDBConnDelete: WriteDataToFile: Error deleting records, could not open database connection: " & m_DBName & " Exception: " & ex.Message)
                End If
                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        FENREVELLogs.LogCustomString(m_DBName, "Error deleting records, could not open database connection: Exception: " & ex.Message)
                    End If
                End If


                ' The system error entry is written before the shared pending state is reset.
                RemovalFailed("could not open the database connection: " & ex.Message)

                m_OPCSystemsDatabase.ProcessDataLoggingCountSinceDelete = 0
                m_OPCSystemsDatabase.DatabaseDeletePending = False
                m_OPCSystemsDatabase.DatabaseDeletePendingName = ""
                ' Leaves before the open step, which would otherwise call Open on a connection
                ' that was never built.
                Exit Sub

            End Try

            Try

                ' Open is the first point where the server is actually contacted. Success goes
                ' straight into executing the delete, and an open failure is passed by message to
                ' DeleteOpenCompleteError, which does its own cleanup and state reset.
                If m_Provider = DBProviderTypes.mySQL Then

                    Try
                        m_DeletemySQLConnection.Open()
                        ' DeleteOpenComplete runs inside this Try, but it catches its own
                        ' exceptions, so a failing delete is reported through DeleteExecuteError
                        ' rather than the catch below.
                        DeleteOpenComplete()

                    Catch ex As Exception

                        DeleteOpenCompleteError(ex.Message)

                    End Try

                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then

                    Try
                        m_SQLDbDeleteConnection.Open()
                        DeleteOpenComplete()

                    Catch ex As Exception

                        DeleteOpenCompleteError(ex.Message)

                    End Try

                ElseIf m_Provider = DBProviderTypes.Oracle Then


                    Try

                        m_OracleDeleteConnection.Open()
                        DeleteOpenComplete()

                    Catch ex As Exception

                        DeleteOpenCompleteError(ex.Message)

                    End Try

                End If


            Catch ex As Exception

                ' Last-resort cleanup for anything that escapes the open step. It mirrors the
                ' creation-failure block: close and drop each connection, log, record the failure
                ' and reset the shared pending state.
                Try
                    If Not m_SQLDbDeleteConnection Is Nothing Then
                        m_SQLDbDeleteConnection.Close()
                        m_SQLDbDeleteConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try

                Try
                    If Not m_OracleDeleteConnection Is Nothing Then
                        m_OracleDeleteConnection.Close()
                        m_OracleDeleteConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try
                Try
                    If Not m_DeletemySQLConnection Is Nothing Then
                        m_DeletemySQLConnection.Close()
                        m_DeletemySQLConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try

                Try
                    If Not m_SQLDbDeleteConnection Is Nothing Then
                        m_SQLDbDeleteConnection.Close()
                        m_SQLDbDeleteConnection = Nothing

                    End If
                Catch ex2 As Exception


                End Try


                If FENREVELLogs.m_LogErrors Then
                    FENREVELLogs.LogError("ClassDBConnDelete: WriteDataToFile: Error deleting records, could not open database connection: " & m_DBName & " Exception: " & ex.Message)
                End If
                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                        FENREVELLogs.LogCustomString(m_DBName, "Error deleting records, could not open database connection: Exception: " & ex.Message)
                    End If
                End If

                RemovalFailed("could not open the database connection: " & ex.Message)


                m_OPCSystemsDatabase.ProcessDataLoggingCountSinceDelete = 0
                m_OPCSystemsDatabase.DatabaseDeletePending = False
                m_OPCSystemsDatabase.DatabaseDeletePendingName = ""

            End Try

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: StartDBDelete: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Binds a command to the open connection, executes m_DeleteString once, and routes the outcome
    ''' to DeleteComplete or DeleteExecuteError. Exactly one of those routines, or
    ''' DeleteOpenCompleteError from the outer catch, performs the final cleanup.
    ''' </summary>
    Private Sub DeleteOpenComplete()

        Try

            Try

                Try

                    If m_Provider = DBProviderTypes.mySQL Then
                        ' An existing command is reused; in every case it is pointed at the
                        ' connection StartDBDelete just opened.
                        If m_mySQLDeleteCommand Is Nothing Then
                            m_mySQLDeleteCommand = New MySqlCommand
                        End If
                        m_mySQLDeleteCommand.Connection = m_DeletemySQLConnection

                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        If m_SQLDeleteCommand Is Nothing Then
                            m_SQLDeleteCommand = New SqlCommand
                        End If
                        m_SQLDeleteCommand.Connection = m_SQLDbDeleteConnection

                    ElseIf m_Provider = DBProviderTypes.Oracle Then

                        If m_OracleDeleteCommand Is Nothing Then
                            m_OracleDeleteCommand = New OracleCommand
                        End If
                        m_OracleDeleteCommand.Connection = m_OracleDeleteConnection
                    End If

                Catch ex As Exception

                End Try

                ' Execution is attempted only when a command object exists for the current
                ' provider. This protects against the setup block above having swallowed an
                ' exception before the command was created.
                If ((m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) And Not m_SQLDeleteCommand Is Nothing) Or
                    (m_Provider = DBProviderTypes.mySQL And Not m_mySQLDeleteCommand Is Nothing) Or
                    (m_Provider = DBProviderTypes.Oracle And Not m_OracleDeleteCommand Is Nothing) Then

                    Try

                        If m_Provider = DBProviderTypes.mySQL Then

                            m_mySQLDeleteCommand.CommandText = m_DeleteString
                            ' CommandTimeout is in seconds, so the delete may run for up to one
                            ' hour. Past that, the provider throws, and the catch below treats it
                            ' like any other execute error.
                            m_mySQLDeleteCommand.CommandTimeout = 3600

                            Try

                                ' The affected-row count is discarded, and success means only that
                                ' no exception was thrown; a delete that matches zero rows is
                                ' reported as OK.
                                m_mySQLDeleteCommand.ExecuteNonQuery()
                                DeleteComplete()

                            Catch ex As Exception

                                ' Unlike most error logging in this class, this call is not gated
                                ' by m_LogErrors, so execute failures always reach the error log.
                                FENREVELLogs.LogError("ClassDBConnDelete: DeleteComplete: Error Deleting Records From Database: Logging Group: " & m_DBName & " m_Database: " & m_DBName & " Exception: " & ex.Message)
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                        FENREVELLogs.LogCustomString(m_DBName, "********   DELETE Command Completed with Error, Exception: " & ex.Message)
                                    End If
                                End If

                                DeleteExecuteError(ex.Message)

                            End Try

                        ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then

                            ' Same sequence as the MySQL branch: set the statement text and
                            ' one-hour timeout, execute, then route to DeleteComplete or
                            ' DeleteExecuteError.
                            m_SQLDeleteCommand.CommandText = m_DeleteString
                            m_SQLDeleteCommand.CommandTimeout = 3600

                            Try

                                m_SQLDeleteCommand.ExecuteNonQuery()
                                DeleteComplete()

                            Catch ex As Exception

                                FENREVELLogs.LogError("ClassDBConnDelete: DeleteComplete: Error Deleting Records From Database: Logging Group: " & m_DBName & " m_Database: " & m_DBName & " Exception: " & ex.Message)
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                        FENREVELLogs.LogCustomString(m_DBName, "********   DELETE Command Completed with Error, Exception: " & ex.Message)
                                    End If
                                End If

                                DeleteExecuteError(ex.Message)

                            End Try

                        ElseIf m_Provider = DBProviderTypes.Oracle Then


                            ' Same sequence again for Oracle, using the OracleCommand bound above.
                            m_OracleDeleteCommand.CommandText = m_DeleteString
                            m_OracleDeleteCommand.CommandTimeout = 3600

                            Try

                                m_OracleDeleteCommand.ExecuteNonQuery()
                                DeleteComplete()


                            Catch ex As Exception

                                FENREVELLogs.LogError("ClassDBConnDelete: DeleteComplete: Error Deleting Records From Database: Logging Group: " & m_DBName & " m_Database: " & m_DBName & " Exception: " & ex.Message)
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                        FENREVELLogs.LogCustomString(m_DBName, "********   DELETE Command Completed with Error, Exception: " & ex.Message)
                                    End If
                                End If

                                DeleteExecuteError(ex.Message)

                            End Try


                        End If


                    Catch ex As Exception

                        ' Catches failures while preparing the command, such as assigning
                        ' CommandText or CommandTimeout, and handles them as execute errors so the
                        ' same cleanup runs.
                        If FENREVELLogs.m_LogErrors Then
                            FENREVELLogs.LogError("ClassDBConnDelete: DeleteOpenComplete: Error deleting records: " & m_DBName & " Exception: " & ex.Message)
                        End If
                        If FENREVELLogs.m_LogTransactionsDataLog Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                                FENREVELLogs.LogCustomString(m_DBName, "Error deleting records: Exception: " & ex.Message)
                            End If
                        End If

                        DeleteExecuteError(ex.Message)

                    End Try

                End If

            Catch ex As Exception

                ' Anything escaping the execute block is treated as an open failure;
                ' DeleteOpenCompleteError closes the connections and resets the shared state.
                DeleteOpenCompleteError(ex.Message)

            End Try


        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: DeleteOpenComplete: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Handles a failed Open. It drops the provider's command, closes each connection, logs the
    ''' message to the error and transaction logs, records the failure, then clears the pending
    ''' state on m_OPCSystemsDatabase.
    ''' </summary>
    Private Sub DeleteOpenCompleteError(ByVal ErrorMessage As String)

        Try

            Try
                If m_Provider = DBProviderTypes.mySQL Then
                    m_mySQLDeleteCommand = Nothing

                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    m_SQLDeleteCommand = Nothing

                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    m_OracleDeleteCommand = Nothing

                End If
            Catch ex As Exception


            End Try

            ' The field is set to Nothing only after Close succeeds, because the assignment sits
            ' inside the same Try; if Close throws, the reference is kept.
            If Not m_SQLDbDeleteConnection Is Nothing Then
                Try
                    m_SQLDbDeleteConnection.Close()
                    m_SQLDbDeleteConnection = Nothing

                Catch ex As Exception


                End Try
            End If

            If Not m_OracleDeleteConnection Is Nothing Then
                Try
                    m_OracleDeleteConnection.Close()
                    m_OracleDeleteConnection = Nothing

                Catch ex As Exception


                End Try
            End If

            If Not m_DeletemySQLConnection Is Nothing Then
                Try
                    m_DeletemySQLConnection.Close()
                    m_DeletemySQLConnection = Nothing

                Catch ex As Exception


                End Try
            End If

            If Not m_SQLDbDeleteConnection Is Nothing Then
                Try
                    m_SQLDbDeleteConnection.Close()
                    m_SQLDbDeleteConnection = Nothing

                Catch ex As Exception


                End Try
            End If

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: DeleteOpenComplete: Error Opening Database for deleting records: Logging Group: " & m_DBName & " Exception: " & ErrorMessage)
            End If
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    FENREVELLogs.LogCustomString(m_DBName, "********   DELETE Command Could not be Completed, Error Opening Database Connection, Exception: " & ErrorMessage)
                End If
            End If

            ' The message is prefixed so the system error entry says the connection could not be
            ' opened, whereas DeleteExecuteError passes the provider's message unchanged.
            RemovalFailed("could not open the database connection: " & ErrorMessage)

            ' The logging count is reset here even though nothing was deleted, so any logic that
            ' watches ProcessDataLoggingCountSinceDelete restarts its count after a failed attempt
            ' as well.
            m_OPCSystemsDatabase.ProcessDataLoggingCountSinceDelete = 0
            m_OPCSystemsDatabase.DatabaseDeletePending = False
            m_OPCSystemsDatabase.DatabaseDeletePendingName = ""

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: DeleteOpenComplete: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Writes the failure entry under the same "Remove Old Data - 001" key that DeleteComplete uses
    ''' for success. The two calls differ only in the second argument (True here, False there) and
    ''' in the message text.
    ''' </summary>
    Private Sub RemovalFailed(ByVal ErrorMessage As String)

        FENREVELLogs.LogSystemError(0, True, "DataLog", m_DBName, "Remove Old Data - 001", 1, "ClassDBConnDelete: Removing old rows failed: " & ErrorMessage, False, False, "")

    End Sub

    ''' <summary>
    ''' Handles a failed delete statement. All three command fields are cleared regardless of
    ''' provider, and each connection field is set to Nothing even when its Close throws, because
    ''' the assignment sits outside the inner Try.
    ''' </summary>
    Private Sub DeleteExecuteError(ByVal ErrorMessage As String)

        Try

            m_mySQLDeleteCommand = Nothing
            m_SQLDeleteCommand = Nothing
            m_OracleDeleteCommand = Nothing

            If Not m_SQLDbDeleteConnection Is Nothing Then

                Try

                    m_SQLDbDeleteConnection.Close()

                Catch ex As Exception


                End Try

                m_SQLDbDeleteConnection = Nothing

            End If

            If Not m_OracleDeleteConnection Is Nothing Then

                Try

                    m_OracleDeleteConnection.Close()

                Catch ex As Exception


                End Try

                m_OracleDeleteConnection = Nothing

            End If

            If Not m_DeletemySQLConnection Is Nothing Then

                Try

                    m_DeletemySQLConnection.Close()

                Catch ex As Exception


                End Try

                m_DeletemySQLConnection = Nothing

            End If

            ' The provider's exception message is recorded as is, with no prefix.
            RemovalFailed(ErrorMessage)

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: DeleteExecuteError: Main Exception: " & ex.Message)
            End If

        End Try

        ' These resets sit outside the Try, so the pending flag is lowered even if the cleanup
        ' above threw.
        m_OPCSystemsDatabase.ProcessDataLoggingCountSinceDelete = 0
        m_OPCSystemsDatabase.DatabaseDeletePending = False
        m_OPCSystemsDatabase.DatabaseDeletePendingName = ""

    End Sub


    ''' <summary>
    ''' Success path. The OK entry is written first, before any cleanup that might throw, then the
    ''' command and connections are released and the pending state is reset.
    ''' </summary>
    Private Sub DeleteComplete()

        FENREVELLogs.LogSystemError(0, False, "DataLog", m_DBName, "Remove Old Data - 001", 1, "ClassDBConnDelete: Removing old rows: OK", False, False, "")

        Try
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_DBName Then
                    FENREVELLogs.LogCustomString(m_DBName, "DELETE Command Completed Successfully")
                End If
            End If

            ' Only the current provider's command is cleared, since the other two were never
            ' created in this instance.
            Try
                If m_Provider = DBProviderTypes.mySQL Then
                    m_mySQLDeleteCommand = Nothing
                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    m_SQLDeleteCommand = Nothing

                ElseIf m_Provider = DBProviderTypes.Oracle Then
                    m_OracleDeleteCommand = Nothing

                End If
            Catch ex As Exception

            End Try

            If Not m_SQLDbDeleteConnection Is Nothing Then

                Try

                    m_SQLDbDeleteConnection.Close()
                    m_SQLDbDeleteConnection = Nothing

                Catch ex As Exception


                End Try

            End If

            If Not m_OracleDeleteConnection Is Nothing Then

                Try

                    m_OracleDeleteConnection.Close()
                    m_OracleDeleteConnection = Nothing

                Catch ex As Exception


                End Try

            End If

            If Not m_DeletemySQLConnection Is Nothing Then

                Try

                    m_DeletemySQLConnection.Close()
                    m_DeletemySQLConnection = Nothing

                Catch ex As Exception


                End Try

            End If

            ' Here the reset sits inside the Try, after the connection cleanup; that cleanup
            ' catches its own Close errors, so the reset still runs if a Close fails.
            m_OPCSystemsDatabase.ProcessDataLoggingCountSinceDelete = 0
            m_OPCSystemsDatabase.DatabaseDeletePending = False
            m_OPCSystemsDatabase.DatabaseDeletePendingName = ""

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ClassDBConnDelete: DeleteComplete: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

End Class

''' <summary>
''' Holds the six settings that ClassDBConnDelete's constructor takes, stored as plain Friend fields
''' with no validation.
''' </summary>
Public Class ClassDBDelete
    Friend ConnectionString As String
    Friend DeleteString As String
    ''' <summary>
    ''' GroupName matches the Name parameter of ClassDBConnDelete, which that class uses as its log
    ''' label and group filter key.
    ''' </summary>
    Friend GroupName As String
    Friend Provider As DBProviderTypes
    Friend OracleUseTNSNamesFile As Boolean
    Friend OracleTNSNamesFolder As String

    ''' <summary>
    ''' The parameter order here (connection, delete statement, group, provider) differs from
    ''' ClassDBConnDelete's (name, connection, provider, delete statement), so values passed between
    ''' the two must be matched by meaning, not position.
    ''' </summary>
    Public Sub New(ByVal connString As String, ByVal delString As String, ByVal grpName As String, dbProvider As DBProviderTypes, ByVal newOracleUseTNSNamesFile As Boolean, ByVal newOracleTNSNamesFolder As String)
        ConnectionString = connString
        DeleteString = delString
        GroupName = grpName
        Provider = dbProvider
        OracleUseTNSNamesFile = newOracleUseTNSNamesFile
        OracleTNSNamesFolder = newOracleTNSNamesFolder
    End Sub
End Class
