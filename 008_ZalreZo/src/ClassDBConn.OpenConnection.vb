' Opens or reopens the database connection of one logging group from its Set* properties, and
' reports the outcome through m_ConnectionState rather than a return value. A call passes a
' re-entry guard and two reconnect back-off checks, then builds a provider-specific connection
' string or MSMQ queue path. It returns early when the connection is already Open or Pending with
' identical settings and fields. Otherwise it commits the Set* values into the m_* working fields,
' derives cleaned database, table and field names, and resets the last-logged times. SQLServer,
' SQLServerDesktop_MDSE and Oracle groups share one connection object per m_DBConnectionNumber in
' m_OPCSystemsDatabase.DatabaseConnectionsHastable, which tracks each instance GUID in DBConnNames
' and is looked up under a SyncLock on that table; mySQL uses a private MySqlConnection and MSMQ
' opens nothing. Success and failure of an actual Open are handed to OpenComplete and
' OpenCompleteError.
Imports MySqlConnector
Imports System.Data.SqlClient
Imports ZalreZo.OASLogs
Imports BrilaRel.OASProtocolBuffer
Imports ZalreZo.ClassOASProperties
Imports System.Data.Common
Imports System.Data.OleDb
Imports ZalreZo.ClassOASDriverProperties

Partial Friend Class ClassDBConn
    ''' <summary>
    ''' Does nothing at all unless m_ParametersAreSet is True and FlagForClosing is False, so the
    ''' parameters must be set before the first call has any effect. The result is left in shared
    ''' fields: m_ConnectionState carries the outcome, NeedsReOpen or
    ''' NeedsOpenConnectionFromNewParameters may change, and stored error times feed the back-off
    ''' checks of the next call.
    ''' </summary>
    Private Sub OpenConnection()
        If m_ParametersAreSet = True Then
            If FlagForClosing = False Then
                ' Re-entry guard: a call that arrives while another is still inside returns
                ' without doing anything. Every exit path further down, including the outer Catch,
                ' sets m_InOpenConnection back to False before leaving, so any new early exit
                ' added to this method must do the same or the method will never run again.
                If m_InOpenConnection = True Then
                    Exit Sub
                End If
                ' m_Closed is cleared before the back-off checks, so even a call that the back-off
                ' then refuses no longer counts as closed.
                m_Closed = False
                'set this to true so that you don't have simultaneous calls to this method
                m_InOpenConnection = True

                ' Outer Try: any exception not handled by an inner block lands in the final Catch,
                ' which records ErrorOpeningDB and the error time so that the back-off also
                ' applies to the next call.
                Try

                    Dim i As Integer


                    'do not try to open the connection for a while after an error
                    If m_LastTimeCreatingDB > DateTime.UtcNow.AddSeconds(-m_ReconnectTime) Then
                        ' A stored time more than one second in the future would block every
                        ' attempt until the clock caught up, so it is moved one year back and this
                        ' call continues to the next check instead of returning.
                        If m_LastTimeCreatingDB > DateTime.UtcNow.AddSeconds(1) Then
                            'if the last time is too far in the future (beyond a second - due to UTC conversion)
                            'set it back to one year ago
                            m_LastTimeCreatingDB = DateTime.UtcNow.AddYears(-1)
                        Else
                            ' A connection already Pending keeps that state, so an open in
                            ' progress is not reported as failed just because this call was
                            ' refused.
                            If m_ConnectionState <> ConnectionStateTypes.Pending Then
                                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                            End If
                            m_InOpenConnection = False
                            Exit Sub
                        End If
                    End If


                    'do not try to open the connection for a while after an error
                    If m_LastTimeOpenedDBWithError > DateTime.UtcNow.AddSeconds(-m_ReconnectTime) Then
                        If m_LastTimeOpenedDBWithError > DateTime.UtcNow.AddSeconds(1) Then
                            'if the last time is too far in the future (beyond a second - due to UTC conversion)
                            'set it back to one year ago
                            m_LastTimeOpenedDBWithError = DateTime.UtcNow.AddYears(-1)
                        Else
                            If m_ConnectionState <> ConnectionStateTypes.Pending Then
                                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                            End If
                            m_InOpenConnection = False
                            Exit Sub
                        End If
                    End If

                    ' Both candidates start empty on every call and are compared later with the
                    ' stored m_ConnectionString and m_MSMQ_QueueName; MSMQ sets only the queue
                    ' name, the other handled providers set only the connection string, and
                    ' providers not handled in the Select leave both empty.
                    Dim TempConnectionString As String = ""
                    Dim TempMSMQQueueName As String = ""


                    ' Transaction logging pattern used throughout: it logs only when
                    ' m_LogTransactionsDataLog is on, and only for the configured group, where an
                    ' empty group name means every group is logged.
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = SetName Then
                            OASLogs.LogCustomString(SetName, "ClassDBConn:OpenConnection")
                        End If
                    End If


                    'Set up the connection string
                    Select Case SetDBProvider
                        ' For mySQL, (local) is rewritten to localhost and the database name is
                        ' lowercased in the Set* property itself, so the later comparison with
                        ' m_DatabaseName sees the same lowercased text on every call.
                        Case DBProviderTypes.mySQL
                            If SetDBServerName = "(local)" Then SetDBServerName = "localhost"
                            SetDatabaseName = SetDatabaseName.ToLower
                            TempConnectionString = "server='" & SetDBServerName & "';"
                            ' Values are wrapped in single quotes, so quotes inside the user id
                            ' and password are doubled: a password a'b is written as
                            ' password='a''b'. An empty user id or password adds no key at all.
                            If SetDBUserName <> "" Then TempConnectionString &= " user id='" & SetDBUserName.Replace("'", "''") & "';"
                            If SetDBPassword <> "" Then TempConnectionString &= " password='" & SetDBPassword.Replace("'", "''") & "';"
                            ' Port 0 means no port key is written, leaving the driver's default
                            ' port.
                            If SetPortNumber <> 0 Then TempConnectionString &= " port=" & SetPortNumber.ToString & ";"
                            TempConnectionString &= " database='" & SetDatabaseName & "';"
                            ' With pooling off, each Close of m_mySQLConn ends its server session
                            ' instead of returning it to a pool; for this provider every
                            ' ClassDBConn owns its own m_mySQLConn.
                            TempConnectionString &= " pooling=false;" 'this is already set to false by default, but just in case we change the default
                            ' The three SSL modes map one to one onto the SslMode keyword; a value
                            ' outside them adds no SslMode key, and the driver default applies.
                            Select Case SetMySQLSSLMode
                                Case ClassOASProperties.MySQLSSLModes.None
                                    TempConnectionString &= " SslMode=Disabled;"
                                Case ClassOASProperties.MySQLSSLModes.Preferred
                                    TempConnectionString &= " SslMode=Preferred;"
                                Case ClassOASProperties.MySQLSSLModes.Required
                                    TempConnectionString &= " SslMode=Required;"
                            End Select
                        Case DBProviderTypes.ODBC 'Added ODBC 8/1/08
                            ' For ODBC the database name is used as the DSN; no server, user or
                            ' password is added to the string.
                            TempConnectionString = "Provider=MSDASQL; DSN=" & SetDatabaseName
                        Case DBProviderTypes.Oracle 'Added Oracle 15/04/2014
                            Try

                                ' If the database name already carries a full descriptor or
                                ' connection string, recognised case-insensitively by any of these
                                ' markers, it becomes the whole connection string unchanged, so
                                ' user id and password must then be inside it; a name starting
                                ' with (DESCRIPTION=(ADDRESS_LIST= is passed through as it is.
                                If SetDatabaseName.ToUpper.Contains("(SERVICE_NAME") Or
                                    SetDatabaseName.ToUpper.Contains("PORT=") Or
                                    SetDatabaseName.ToUpper.Contains("ADDRESS_LIST") Or
                                    SetDatabaseName.ToUpper.Contains("PROTOCOL=") Or
                                    SetDatabaseName.ToUpper.Contains("(DESCRIPTION") Or
                                    SetDatabaseName.ToUpper.Contains("DATA SOURCE=") Then

                                    TempConnectionString = SetDatabaseName
                                ElseIf SetDatabaseName.ToUpper.Contains(":") Then  'Added 12/11/2017
                                    Dim NewBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder
                                    NewBuilder.DataSource = SetDatabaseName
                                    NewBuilder.UserID = SetDBUserName
                                    NewBuilder.Password = SetDBPassword
                                    NewBuilder.ConnectionTimeout = 120
                                    TempConnectionString = NewBuilder.ConnectionString
                                Else
                                    ' Otherwise the data source is composed from server, port and
                                    ' database name through
                                    ' ClassOracleDatabaseConnection_45.OracleDataSource. The //
                                    ' prefix is dropped for localhost and when the server name
                                    ' already starts with //, so it is never doubled; an empty
                                    ' server name becomes localhost and therefore also gets no
                                    ' prefix.
                                    Dim DoubleSlash As String = "//"
                                    If SetDBServerName = "" Then SetDBServerName = "localhost"
                                    If SetDBServerName.ToLower = "localhost" Or SetDBServerName.StartsWith("//") Then DoubleSlash = ""
                                    Dim OracleBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder
                                    ' If(..., "") turns a Nothing user name or password into an
                                    ' empty string before it reaches the builder.
                                    OracleBuilder.UserID = If(SetDBUserName, "")
                                    OracleBuilder.Password = If(SetDBPassword, "")
                                    OracleBuilder.DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(DoubleSlash, SetDBServerName, SetPortNumber, SetDatabaseName)
                                    TempConnectionString = OracleBuilder.ConnectionString
                                End If
                                ' Recovery logging pattern, repeated with counters 2, 3 and 4:
                                ' after a failure sets m_SystemErrorOpenConnection1, the next
                                ' successful pass writes one system error entry whose second
                                ' argument is False, where the failure entry passed True, and then
                                ' clears the flag, so the recovery entry appears only once per
                                ' failure.
                                If m_SystemErrorOpenConnection1 = True Then
                                    m_SystemErrorOpenConnection1 = False
                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 001", 1, "Opening Database: Connection String OK: Logging Group: " & SetName & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName, False, False, "")
                                End If
                            Catch ex As Exception
                                OASLogs.LogError(ex, "Error Opening Database: Logging Group: " & SetName)
                                Dim ErrorMessage As String = "Error Opening Database: Logging Group: " & SetName & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 001", 1, ErrorMessage, False, False, "", New StackFrame(0, True))
                                m_SystemErrorOpenConnection1 = True
                                m_NeedsClearDBSystemErrors = True
                                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                                m_LastTimeOpenedDBWithError = DateTime.UtcNow
                                m_InOpenConnection = False
                                Exit Sub
                            End Try
                        Case DBProviderTypes.SQLServerDesktop_MDSE
                            ' This branch and the SQLServer branch build the same string and
                            ' differ only in the local alias: here localhost becomes (local),
                            ' while SQLServer turns (local) into localhost.
                            If SetDBServerName = "localhost" Then SetDBServerName = "(local)" 'If you try to connect to MS SQL Server (tm) on the local computer, it doesn't work in the new version
                            Dim cs_builder As New SqlConnectionStringBuilder
                            ' Port 0 and the standard port 1433 leave the data source as the bare
                            ' server name; any other port is appended after a comma, so server db1
                            ' with port 1500 gives db1,1500.
                            If SetPortNumber <> 0 AndAlso SetPortNumber <> 1433 Then
                                cs_builder.DataSource = SetDBServerName & "," & SetPortNumber.ToString
                            Else
                                cs_builder.DataSource = SetDBServerName
                            End If

                            cs_builder.InitialCatalog = SetDatabaseName

                            ' With Windows authentication no user id or password is written;
                            ' otherwise IntegratedSecurity is set to False explicitly and the Set*
                            ' credentials are used.
                            If SetWinNTAuthtentication = True Then
                                cs_builder.IntegratedSecurity = True
                            Else
                                cs_builder.IntegratedSecurity = False 'used to be not necessary as this is the default, but may be necessary to disable integrated security in the installed environment
                                cs_builder.UserID = SetDBUserName
                                cs_builder.Password = SetDBPassword
                            End If

                            ' Encryption is mandatory for both SQL providers. A certificate path
                            ' from DbTrustStore.TrustedCertPath for this server takes precedence:
                            ' only when it returns an empty string may SetTrustServerCertificate
                            ' turn on TrustServerCertificate, and a non-empty path is appended as
                            ' a ServerCertificate key to the text the builder produced.
                            cs_builder.Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Mandatory
                            Dim CertificatePath As String = DbTrustStore.TrustedCertPath(SetDBServerName)
                            If CertificatePath = "" Then
                                If SetTrustServerCertificate = True Then cs_builder.TrustServerCertificate = True 'was set to always 5/30/25
                            End If

                            ' The connect timeout comes straight from SetConnectTimeout;
                            ' m_ConnectTimeout is updated only after the no-change check.
                            cs_builder.ConnectTimeout = SetConnectTimeout
                            TempConnectionString = cs_builder.ConnectionString
                            If CertificatePath <> "" Then
                                TempConnectionString &= ";ServerCertificate=" & CertificatePath
                            End If

                        Case DBProviderTypes.SQLServer
                            ' Mirrors the SQLServerDesktop_MDSE branch, except that the local
                            ' alias is mapped the other way.
                            If SetDBServerName = "(local)" Then SetDBServerName = "localhost" 'caused error messages when using server local to put the computer name
                            Dim cs_builder As New SqlConnectionStringBuilder
                            If SetPortNumber <> 0 AndAlso SetPortNumber <> 1433 Then
                                cs_builder.DataSource = SetDBServerName & "," & SetPortNumber.ToString
                            Else
                                cs_builder.DataSource = SetDBServerName
                            End If

                            cs_builder.InitialCatalog = SetDatabaseName

                            If SetWinNTAuthtentication = True Then
                                cs_builder.IntegratedSecurity = True
                            Else
                                cs_builder.IntegratedSecurity = False 'used to be not necessary as this is the default, but may be necessary to disable integrated security in the installed environment
                                cs_builder.UserID = SetDBUserName
                                cs_builder.Password = SetDBPassword
                            End If

                            cs_builder.Encrypt = Microsoft.Data.SqlClient.SqlConnectionEncryptOption.Mandatory
                            Dim CertificatePath As String = DbTrustStore.TrustedCertPath(SetDBServerName)
                            If CertificatePath = "" Then
                                If SetTrustServerCertificate = True Then cs_builder.TrustServerCertificate = True 'was set to always 5/30/25
                            End If

                            cs_builder.ConnectTimeout = SetConnectTimeout
                            TempConnectionString = cs_builder.ConnectionString
                            ' As in the other SQL branch, the certificate key is added after the
                            ' builder output, so it is always the last key in the string.
                            If CertificatePath <> "" Then
                                TempConnectionString &= ";ServerCertificate=" & CertificatePath
                            End If

                        Case DBProviderTypes.MSMQ
                            ' The queue path is server\name, with a dot standing for the local
                            ' machine; an empty database name also selects the local form, giving
                            ' just .\ on its own. For server PC2 and database q1 the path is
                            ' PC2\q1.
                            If SetDBServerName.ToUpper = "LOCALHOST" Or SetDatabaseName = "" Then
                                TempMSMQQueueName = ".\" & SetDatabaseName
                            Else
                                TempMSMQQueueName = SetDBServerName & "\" & SetDatabaseName
                            End If
                    End Select


                    ' MSMQ has no table to create or check, so table creation and verification are
                    ' forced off regardless of SetCreateAndVerifyTable.
                    If SetDBProvider = DBProviderTypes.MSMQ Then
                        m_CreateAndVerifyTable = False
                    Else
                        m_CreateAndVerifyTable = SetCreateAndVerifyTable
                    End If

                    m_LoggingType = SetLoggingType

                    ' Command objects are created only for SQLServer, SQLServerDesktop_MDSE and
                    ' Oracle, and only once, so an existing command keeps its old CommandTimeout.
                    ' The timeout used here is m_Timeout from an earlier call, since SetTimeout is
                    ' copied into it only further down. The bulk lock and release commands are
                    ' dropped on every call for the SQL providers.
                    If SetDBProvider <> DBProviderTypes.MSMQ AndAlso SetDBProvider <> DBProviderTypes.mySQL AndAlso SetDBProvider <> DBProviderTypes.ODBC Then
                        If SetDBProvider = DBProviderTypes.SQLServer Or SetDBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                            m_SQLBulkLockCmd = Nothing
                            m_SQLBulkReleaseCmd = Nothing
                            If m_SQLcmd Is Nothing Then
                                m_SQLcmd = New Microsoft.Data.SqlClient.SqlCommand
                                m_SQLcmd.CommandTimeout = m_Timeout
                            End If
                        ElseIf SetDBProvider = DBProviderTypes.Oracle Then 'Added Oracle Statement 04/15/2014
                            If m_OracleCmd Is Nothing Then
                                m_OracleCmd = New Oracle.ManagedDataAccess.Client.OracleCommand
                                m_OracleCmd.CommandTimeout = m_Timeout
                            End If
                        End If
                    End If

                    ' A change is recognised only once an earlier call has stored a connection
                    ' string; on the first call m_ConnectionString is empty, and no shared
                    ' connection is released.
                    Dim DBConnectionStringHasChanged As Boolean = False
                    If m_ConnectionString <> "" AndAlso TempConnectionString <> m_ConnectionString Then
                        DBConnectionStringHasChanged = True
                    End If

                    ' Leaving the old shared connection: m_Provider and m_DBConnectionNumber still
                    ' describe the previous settings here. This instance's GUID is removed from
                    ' DBConnNames; if no other instance remains, the connection is closed when
                    ' Open or PendingConnection and the entry is removed from the table, so the
                    ' creation step further down can add a new one. Errors from closing or
                    ' removing are ignored.
                    If DBConnectionStringHasChanged = True Then
                        SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                            ' Only the entry under the previous connection number is touched, and
                            ' its cast to ClassSQLDatabaseConnection or
                            ' ClassOracleDatabaseConnection follows the previous provider, not the
                            ' new one.
                            If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                    Dim ConnectionClass As ClassSQLDatabaseConnection = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                    If ConnectionClass.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                        ConnectionClass.DBConnNames.Remove(m_InstanceGUID)
                                    End If
                                    If ConnectionClass.DBConnNames.Count < 1 Then
                                        If ConnectionClass.State = ConnectionStates.Open Or ConnectionClass.State = ConnectionStates.PendingConnection Then
                                            Try
                                                If ConnectionClass.SQLCn IsNot Nothing Then
                                                    ConnectionClass.SQLCn.Close()
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Try
                                            m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                ElseIf m_Provider = DBProviderTypes.Oracle Then 'Added Oracle Statement 04/15/2014
                                    Dim ConnectionClass As ClassOracleDatabaseConnection = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                    If ConnectionClass.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                        ConnectionClass.DBConnNames.Remove(m_InstanceGUID)
                                    End If
                                    If ConnectionClass.DBConnNames.Count < 1 Then
                                        If ConnectionClass.State = ConnectionStates.Open Or ConnectionClass.State = ConnectionStates.PendingConnection Then
                                            Try
                                                If ConnectionClass.OracleCn IsNot Nothing Then
                                                    ConnectionClass.OracleCn.Close()
                                                End If
                                            Catch ex As Exception

                                            End Try
                                        End If
                                        Try
                                            m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If
                        End SyncLock
                    End If

                    ' m_Name is taken over early so that transaction log lines from here on carry
                    ' the new group name.
                    m_Name = SetName

                    ' These behaviour settings are copied before the no-change check and are not
                    ' part of its comparison, so a change to them takes effect immediately without
                    ' reopening the connection.
                    m_UsePrimaryIndex = SetUsePrimaryIndex
                    m_UseGetAppLock = SetUseGetAppLock
                    m_RemoveOldData = SetRemoveOldData
                    m_RemoveOldDataDays = SetRemoveOldDataDays
                    m_CreateOnlyOneRecord = SetCreateOnlyOneRecord
                    m_UpdateFirst = SetUpdateFirst
                    m_DoNotBufferWhenNullsAreNotAllowedInDatabase = SetDoNotBufferWhenNullsAreNotAllowedInDatabase
                    m_DoNotBufferOnError = SetDoNotBufferOnError
                    m_WriteDataImmediately = SetWriteDataImmediately
                    m_DoNotBufferOnPrimaryIndexFailure = SetDoNotBufferOnPrimaryIndexFailure

                    ' Logged before the comparison, so a call that finds an open in progress
                    ' leaves a trace whether or not it returns early.
                    If m_ConnectionState = ConnectionStateTypes.Pending Then
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Waiting for Connection Pending")
                            End If
                        End If
                    End If

                    Dim DBFieldsHaveChanged As Boolean
                    ' The reopen is skipped only if the state is Open or Pending and every listed
                    ' setting equals the stored one; the non-short-circuit And operators evaluate
                    ' every comparison. m_OpenConnectionString, m_OpenUserName and m_OpenPassword
                    ' are compared only when the state is Open. Changing only SetTableName, for
                    ' example, makes the test False and leads to a full reopen.
                    If (m_ConnectionState = ConnectionStateTypes.Open Or m_ConnectionState = ConnectionStateTypes.Pending) _
                        And TempConnectionString = m_ConnectionString And TempMSMQQueueName = m_MSMQ_QueueName _
                        And SetDBUserName = m_DBUserName _
                        And SetDBPassword = m_DBPassword _
                        And (m_ConnectionState = ConnectionStateTypes.Pending Or (
                            TempConnectionString = m_OpenConnectionString _
                            And SetUserName = m_OpenUserName _
                            And SetPassword = m_OpenPassword)) _
                        And m_Provider = SetDBProvider _
                        And m_ServerName = SetDBServerName _
                        And m_DatabaseName = SetDatabaseName _
                        And m_OracleUseTNSNamesFile = SetOracleUseTNSNamesFile _
                        And m_OracleTNSNamesFolder = SetOracleTNSNamesFolder _
                        And m_TableName = SetTableName _
                        And m_PortNumber = SetPortNumber _
                        And m_UseDateAndTimeField = SetUseDateAndTimeField _
                        And m_DateTimeFieldName = SetDateAndTimeField _
                        And m_DateTimeFieldHighRes = SetDateTimeFieldHighRes _
                        And m_WithTimeZone = SetWithTimeZone _
                        And m_LogWithTimeZone = SetLogWithTimeZone _
                        And m_EnableTransactionIDProcessing = SetEnableTransactionIDProcessing _
                        And m_UseMilliSecondFieldName = SetUseMilliSecondFieldName _
                        And m_MilliSecondFieldName = SetMilliSecondFieldName _
                        And m_UseMicroSecondFieldName = SetUseMicroSecondFieldName _
                        And m_MicroSecondFieldName = SetMicroSecondFieldName _
                        And m_UseNanoSecondFieldName = SetUseNanoSecondFieldName _
                        And m_NanoSecondFieldName = SetNanoSecondFieldName _
                        And m_MultipleWriteWithTableLock = SetMultipleWriteWithTableLock _
                        And m_MultipleWriteWithFireEvents = SetMultipleWriteWithFireEvents _
                        And m_BulkCopyBatchSize = SetBulkCopyBatchSize _
                        And m_BulkCopyTimeout = SetBulkCopyTimeout _
                        And m_Timeout = SetTimeout _
                        And m_DBConnectionNumber = SetDBConnectionNumber Then
                        DBFieldsHaveChanged = False
                        ' Fields are compared position by position on name and data type only,
                        ' after the counts match; the same fields in another order, or one field
                        ' more or fewer, count as a change.
                        If SetFields.GetLength(0) = m_Fields.GetLength(0) Then
                            i = 0
                            For Each dbfield In m_Fields
                                Dim setpropertiesfield As ClassDBField = SetFields(i)
                                If dbfield.DBFieldName <> setpropertiesfield.DBFieldName Or dbfield.DataType <> setpropertiesfield.DataType Then
                                    DBFieldsHaveChanged = True
                                    Exit For
                                End If
                                i = i + 1
                            Next
                        Else
                            DBFieldsHaveChanged = True
                        End If
                        ' NeedsOpenConnectionFromNewParameters is cleared only if the connection
                        ' is really Open; a Pending connection leaves the flag as it is.
                        If DBFieldsHaveChanged = False Then
                            'Its already open so if that's what you want, fine!
                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Connection Already Open: ConnectionState: " & m_ConnectionState.ToString)
                                End If
                            End If
                            If m_ConnectionState = ConnectionStateTypes.Open Then
                                NeedsOpenConnectionFromNewParameters = False
                            End If
                            m_InOpenConnection = False
                            Exit Sub
                        End If
                    End If

                    ' The settings differ but an open is still in progress, so nothing is replaced
                    ' now: NeedsReOpen is raised and the call returns, leaving the stored settings
                    ' untouched for a later call.
                    If m_ConnectionState = ConnectionStateTypes.Pending Then
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Waiting for Connection Pending and calling to reopen")
                            End If
                        End If
                        NeedsReOpen = True
                        m_InOpenConnection = False
                        Exit Sub
                    End If

                    ' From here the new settings are committed into the m_* fields, and they stay
                    ' in place even if the open that follows fails.
                    m_ConnectionString = TempConnectionString
                    m_MSMQ_QueueName = TempMSMQQueueName

                    m_Provider = SetDBProvider

                    ' Column size limits depend on the provider; providers not listed keep
                    ' whatever limits were set before.
                    Select Case m_Provider
                        Case DBProviderTypes.mySQL
                            m_MaxCharSize = 255
                            m_MaxVarcharSize = 65535
                            ' Lowercased again, matching the lowercasing done while building the
                            ' mySQL string.
                            SetDatabaseName = SetDatabaseName.ToLower
                        Case DBProviderTypes.Oracle
                            m_MaxCharSize = 2000
                            m_MaxVarcharSize = 4000
                        Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                            m_MaxCharSize = 4000
                            m_MaxVarcharSize = 8000
                    End Select
                    m_DatabaseName = SetDatabaseName
                    ' m_DataLogProviderType copies m_Provider for each listed provider; a value
                    ' not listed leaves the previous type, which the name cleaning that follows
                    ' depends on.
                    Select Case m_Provider
                        Case DBProviderTypes.MSMQ
                            m_DataLogProviderType = DBProviderTypes.MSMQ
                        Case DBProviderTypes.SQLServerDesktop_MDSE
                            m_DataLogProviderType = DBProviderTypes.SQLServerDesktop_MDSE
                        Case DBProviderTypes.SQLServer
                            m_DataLogProviderType = DBProviderTypes.SQLServer
                        Case DBProviderTypes.MSAccess
                            m_DataLogProviderType = DBProviderTypes.MSAccess
                        Case DBProviderTypes.Oracle
                            m_DataLogProviderType = DBProviderTypes.Oracle
                        Case DBProviderTypes.ODBC
                            m_DataLogProviderType = DBProviderTypes.ODBC
                        Case DBProviderTypes.mySQL
                            m_DataLogProviderType = DBProviderTypes.mySQL
                        Case DBProviderTypes.MongoDB
                            m_DataLogProviderType = DBProviderTypes.MongoDB
                        Case DBProviderTypes.Cassandra
                            m_DataLogProviderType = DBProviderTypes.Cassandra
                        Case DBProviderTypes.PostgreSQL
                            m_DataLogProviderType = DBProviderTypes.PostgreSQL
                        Case DBProviderTypes.MariaDB
                            m_DataLogProviderType = DBProviderTypes.MariaDB
                        Case DBProviderTypes.SQLite
                            m_DataLogProviderType = DBProviderTypes.SQLite
                        Case DBProviderTypes.InfluxDB
                            m_DataLogProviderType = DBProviderTypes.InfluxDB
                    End Select

                    ' Two forms of the database name are kept, one cleaned without wrapping and
                    ' one complete, both derived by OASDataLog.CleanDBFieldName for the current
                    ' provider type.
                    m_DatabaseNameClean = OASDataLog.CleanDBFieldName(m_DatabaseName, True, m_DataLogProviderType, True, False, CleanDBFieldTypes.CleanWithoutWrap)
                    m_DatabaseNameComplete = OASDataLog.CleanDBFieldName(m_DatabaseName, True, m_DataLogProviderType, True, False, CleanDBFieldTypes.Complete)
                    m_OracleUseTNSNamesFile = SetOracleUseTNSNamesFile
                    m_OracleTNSNamesFolder = SetOracleTNSNamesFolder
                    m_ServerName = SetDBServerName

                    m_TableName = SetTableName
                    'SQL Server (tm) tables can have a schema, like myschemaname.mytablename (default for SQL Server (tm) Schema is dbo)
                    m_TableNameClean = OASDataLog.CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, CleanDBFieldTypes.CleanWithoutWrap)

                    ' For the SQL providers the cleaned name is split at the first dot only, and
                    ' only when that dot is not the first character: sales.log gives schema sales
                    ' and short name log, a.b.c gives a and b.c, and .log keeps dbo and .log.
                    ' Other providers always keep dbo and the whole cleaned name.
                    m_TableCleanSchema = "dbo"
                    m_TableCleanShortName = m_TableNameClean
                    'SQL Server (tm) tables can have a schema, like myschemaname.mytablename (default for SQL Server (tm) Schema is dbo)
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        If m_TableNameClean.Contains(".") Then
                            Dim SchemaDot As Integer = m_TableNameClean.IndexOf(".")
                            If SchemaDot > 0 Then
                                m_TableCleanSchema = m_TableNameClean.Remove(SchemaDot)
                                m_TableCleanShortName = m_TableNameClean.Remove(0, SchemaDot + 1)
                            End If
                        End If
                    End If

                    ' Oracle bypasses CleanDBFieldName for the complete table name altogether,
                    ' while m_TableNameClean was still cleaned.
                    If m_Provider = DBProviderTypes.Oracle Then 'Casing should never be changed by uppercasing the first character for oracle.
                        m_TableNameComplete = m_TableName
                    Else
                        m_TableNameComplete = OASDataLog.CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, CleanDBFieldTypes.Complete)
                    End If
                    m_TableNameCompleteFinal = m_TableNameComplete
                    'SQL Server (tm) tables can have a schema, like myschemaname.mytablename (default for SQL Server (tm) Schema is dbo)
                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                        ' Every dot in the complete name becomes ].[ so that schema and table are
                        ' delimited as separate bracketed parts, and m_TableNameCompleteFinal
                        ' takes the converted value.
                        m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                        m_TableNameCompleteFinal = m_TableNameComplete
                    End If
                    ' Port, credentials and time field settings are copied only now, after the
                    ' no-change check has compared them with their previous values.
                    m_PortNumber = SetPortNumber
                    m_DBUserName = SetDBUserName
                    m_DBPassword = SetDBPassword
                    m_UseDateAndTimeField = SetUseDateAndTimeField


                    m_DateTimeFieldName = SetDateAndTimeField
                    m_DateTimeFieldHighRes = SetDateTimeFieldHighRes
                    m_WithTimeZone = SetWithTimeZone
                    m_LogWithTimeZone = SetLogWithTimeZone
                    m_UseMilliSecondFieldName = SetUseMilliSecondFieldName
                    m_MilliSecondFieldName = SetMilliSecondFieldName
                    m_UseMicroSecondFieldName = SetUseMicroSecondFieldName
                    m_MicroSecondFieldName = SetMicroSecondFieldName
                    m_UseNanoSecondFieldName = SetUseNanoSecondFieldName
                    m_NanoSecondFieldName = SetNanoSecondFieldName
                    m_WriteSingleAfterMultipleWriteFail = SetWriteSingleAfterMultipleWriteFail
                    m_StoredProcedureLogging = SetStoredProcedureLogging
                    m_MultipleWriteWithTableLock = SetMultipleWriteWithTableLock
                    m_MultipleWriteWithFireEvents = SetMultipleWriteWithFireEvents
                    m_BulkCopyBatchSize = SetBulkCopyBatchSize
                    m_BulkCopyTimeout = SetBulkCopyTimeout

                    ' Timing values copied here are read by the back-off checks and command
                    ' creation at the start of the next call, not by this one.
                    m_Timeout = SetTimeout
                    m_NumberOfRetries = SetNumberOfRetries
                    m_ReconnectTime = SetReconnectTime
                    m_RetryWaitTime = SetRetryWaitTime
                    m_ConnectTimeout = SetConnectTimeout
                    m_MultipleWriteLimit = SetMultipleWriteLimit
                    m_TimeStampOffsetHours = SetTimeStampOffsetHours

                    m_DBConnectionNumber = SetDBConnectionNumber
                    m_EnableTransactionIDProcessing = SetEnableTransactionIDProcessing
                    ' m_Fields becomes a new array of the same length with the elements copied in,
                    ' so storing different elements into the SetFields array later does not alter
                    ' m_Fields. An empty SetFields yields an empty array, since an upper bound of
                    ' -1 means no elements.
                    m_Fields = New ClassDBField(SetFields.GetLength(0) - 1) {}
                    SetFields.CopyTo(m_Fields, 0)
                    ' The map from each field name to its complete cleaned form is rebuilt from
                    ' scratch: the date-time, millisecond, microsecond and nanosecond names first,
                    ' then the data fields. Empty names are skipped, and the first occurrence of a
                    ' name wins, so a data field named like the date-time field reuses that entry.
                    ' Only for PostgreSQL is the fifth argument True.
                    m_CompleteFieldNames.Clear()
                    If m_DateTimeFieldName <> "" AndAlso m_CompleteFieldNames.ContainsKey(m_DateTimeFieldName) = False Then m_CompleteFieldNames.Add(m_DateTimeFieldName, OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.Complete))
                    If m_MilliSecondFieldName <> "" AndAlso m_CompleteFieldNames.ContainsKey(m_MilliSecondFieldName) = False Then m_CompleteFieldNames.Add(m_MilliSecondFieldName, OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.Complete))
                    If m_MicroSecondFieldName <> "" AndAlso m_CompleteFieldNames.ContainsKey(m_MicroSecondFieldName) = False Then m_CompleteFieldNames.Add(m_MicroSecondFieldName, OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.Complete))
                    If m_NanoSecondFieldName <> "" AndAlso m_CompleteFieldNames.ContainsKey(m_NanoSecondFieldName) = False Then m_CompleteFieldNames.Add(m_NanoSecondFieldName, OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.Complete))
                    For Each DBField In m_Fields
                        If DBField.DBFieldName <> "" AndAlso m_CompleteFieldNames.ContainsKey(DBField.DBFieldName) = False Then m_CompleteFieldNames.Add(DBField.DBFieldName, OASDataLog.CleanDBFieldName(DBField.DBFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, CleanDBFieldTypes.Complete))
                    Next

                    'added to fix first write after open and before old last logged becomes inaccurate
                    ReDim m_LastLoggedDateTime(m_Fields.GetLength(0) - 1)
                    ReDim m_PrevLastLoggedDateTime(m_Fields.GetLength(0) - 1)
                    ' Each field's last and previous logged times start one day before the current
                    ' time, in UTC or local time according to TimeStampIsUTC. With three fields
                    ' both arrays get indices 0 to 2; with no fields they are empty and the loop
                    ' does not run.
                    For i = 0 To m_LastLoggedDateTime.GetLength(0) - 1
                        If TimeStampIsUTC Then
                            m_LastLoggedDateTime(i) = DateTime.UtcNow.AddDays(-1)
                            m_PrevLastLoggedDateTime(i) = DateTime.UtcNow.AddDays(-1)
                        Else
                            m_LastLoggedDateTime(i) = DateTime.Now.AddDays(-1)
                            m_PrevLastLoggedDateTime(i) = DateTime.Now.AddDays(-1)
                        End If
                    Next

                    ' m_UserName and m_Password become m_OpenUserName and m_OpenPassword once an
                    ' open finishes, as the MSMQ path shows, and the no-change check compares
                    ' against those.
                    m_UserName = SetUserName
                    m_Password = SetPassword

                    ' Before claiming the shared connection: if another instance, identified by
                    ' DBConnPendingName, is opening it right now, this call gives up with
                    ' ErrorOpeningDB. It does not stamp m_LastTimeOpenedDBWithError, so the
                    ' back-off does not delay the retry, and since the state is no longer Open or
                    ' Pending, the retry runs the whole path again.
                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                Dim ConnectionClass As ClassSQLDatabaseConnection = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                If ConnectionClass.State = ConnectionStates.PendingConnection Then
                                    If m_InstanceGUID <> ConnectionClass.DBConnPendingName Then
                                        'wait for other logging group to finish opening common connection.
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Waiting for other logging group to open common connection")
                                            End If
                                        End If
                                        'wait for other logging group to finish opening common connection.
                                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                        m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                                        m_InOpenConnection = False
                                        Exit Sub
                                    End If
                                End If
                            ElseIf m_Provider = DBProviderTypes.Oracle Then 'Added Oracle Statement 04/15/2014
                                ' Same waiting rule for the Oracle shared connection.
                                Dim ConnectionClass As ClassOracleDatabaseConnection = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                If ConnectionClass.State = ConnectionStates.PendingConnection Then
                                    If m_InstanceGUID <> ConnectionClass.DBConnPendingName Then
                                        'wait for other logging group to finish opening common connection.
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Waiting for other logging group to open common connection")
                                            End If
                                        End If
                                        'wait for other logging group to finish opening common connection.
                                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                        m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                                        m_InOpenConnection = False
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End If
                    End SyncLock

                    ' The new parameters count as taken over from this point, whatever the outcome
                    ' of the open that follows.
                    NeedsOpenConnectionFromNewParameters = False

                    ' Pending marks the open in progress; a later call with different settings
                    ' that still finds it Pending only raises NeedsReOpen.
                    m_ConnectionState = ConnectionStateTypes.Pending

                    ' Any private MySQL connection left from earlier settings is closed whatever
                    ' the new provider is, so switching from mySQL to another provider does not
                    ' keep its session open.
                    If m_mySQLConn IsNot Nothing Then
                        Try
                            m_mySQLConn.Close()
                        Catch ex As Exception

                        End Try
                    End If

                    ' This instance registers in DBConnNames with False, meaning it is not using
                    ' the shared connection. If the entry is Open and no registered instance has
                    ' True, it is marked Closed and closed, so the open step applies the new
                    ' connection string; if any instance still has True, the connection stays open
                    ' and is joined as it is.
                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                Dim ConnectionClass As ClassSQLDatabaseConnection = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                If ConnectionClass.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                    ConnectionClass.DBConnNames(m_InstanceGUID) = False
                                Else
                                    ConnectionClass.DBConnNames.Add(m_InstanceGUID, False)
                                End If
                                If ConnectionClass.State = ConnectionStates.Open Then
                                    Dim CloseConnection As Boolean = True
                                    For Each isconnectionused As Object In ConnectionClass.DBConnNames.Values
                                        If CBool(isconnectionused) = True Then
                                            CloseConnection = False
                                            Exit For
                                        End If
                                    Next

                                    If CloseConnection Then
                                        ' SetState comes before Close so the entry already reads
                                        ' Closed when the open step checks it, even if Close
                                        ' throws and the error is ignored.
                                        Try
                                            ConnectionClass.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                            ConnectionClass.SQLCn.Close()
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                Dim ConnectionClass As ClassOracleDatabaseConnection = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                If ConnectionClass.DBConnNames.ContainsKey(m_InstanceGUID) Then
                                    ConnectionClass.DBConnNames(m_InstanceGUID) = False
                                Else
                                    ConnectionClass.DBConnNames.Add(m_InstanceGUID, False)
                                End If
                                ' Same closing rule for the Oracle shared connection.
                                If ConnectionClass.State = ConnectionStates.Open Then
                                    Dim CloseConnection As Boolean = True
                                    For Each isconnectionused As Object In ConnectionClass.DBConnNames.Values
                                        If CBool(isconnectionused) = True Then
                                            CloseConnection = False
                                            Exit For
                                        End If
                                    Next
                                    If CloseConnection Then
                                        Try
                                            ConnectionClass.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                            ConnectionClass.OracleCn.Close()
                                        Catch ex As Exception

                                        End Try
                                    End If
                                End If
                            End If

                        ElseIf m_Provider <> DBProviderTypes.mySQL AndAlso m_Provider <> DBProviderTypes.MSMQ Then

                            ' No entry yet for this connection number: a new, unopened shared
                            ' connection object is added for the SQL or Oracle providers. mySQL
                            ' and MSMQ never use the table, and for other providers nothing is
                            ' added.
                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                Dim ConnectionClass As New ClassSQLDatabaseConnection
                                m_OPCSystemsDatabase.DatabaseConnectionsHastable.Add(m_DBConnectionNumber, ConnectionClass)
                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                Dim ConnectionClass As New ClassOracleDatabaseConnection
                                m_OPCSystemsDatabase.DatabaseConnectionsHastable.Add(m_DBConnectionNumber, ConnectionClass)
                            End If
                        End If
                    End SyncLock

                    ' mySQL path: the private connection is disposed and replaced by a new
                    ' MySqlConnection on every reopen, then opened synchronously with the new
                    ' string.
                    If m_Provider = DBProviderTypes.mySQL Then
                        If m_mySQLConn IsNot Nothing Then
                            Try
                                m_mySQLConn.Close()
                                m_mySQLConn.Dispose()
                            Catch ex As Exception

                            End Try
                        End If
                        Try
                            ' If even creating the connection object throws, the exception is only
                            ' written to the transaction log and the call returns; no error time
                            ' is stamped, so the back-off does not apply to the next call.
                            m_mySQLConn = New MySqlConnector.MySqlConnection 'Click once error on open connection caused because "Framework 1.1 was not found
                        Catch Ex As Exception
                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Exception: " & Ex.Message)
                                End If
                            End If
                            m_InOpenConnection = False
                            Exit Sub
                        End Try
                        m_mySQLConn.ConnectionString = TempConnectionString

                        ' Exceptions from Open and from OpenComplete go through the inner Catch to
                        ' OpenCompleteError with the message and a stack frame; the outer Catch
                        ' sees only exceptions raised outside that, such as from OpenCompleteError
                        ' itself or the logging.
                        Try
                            Try
                                m_mySQLConn.Open()
                                OpenComplete()
                            Catch ex As Exception
                                OpenCompleteError(ex.Message, New StackFrame(0, True))
                            End Try

                            ' Recovery entry for counter 2; it is written whenever the inner block
                            ' returned normally, including after OpenCompleteError handled a
                            ' failed open.
                            If m_SystemErrorOpenConnection2 = True Then
                                m_SystemErrorOpenConnection2 = False
                                OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 002", 2, "ClassDBConn: OpenConnection: Opening Database: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName, False, False, "")
                            End If
                        Catch ex As Exception
                            ' When an error tag is configured and success is not confirmed at
                            ' buffer time, the value 2 is written to that tag.
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And Not m_ConfirmWithSuccessWhenWrittenToBuffer Then
                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 2)
                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = SetName Then
                                        OASLogs.LogCustomString(SetName, "****** Error Tag set to 2")
                                    End If
                                End If
                            End If
                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = SetName Then
                                    OASLogs.LogCustomString(SetName, "ClassDBConn: OpenConnection: Error Opening Database: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName)
                                End If
                            End If

                            ' The failure is logged under counter 2, and
                            ' m_SystemErrorOpenConnection2 is set so that the next normal pass
                            ' logs its recovery entry; m_NeedsClearDBSystemErrors is raised as
                            ' well.
                            Dim ErrorMessage As String = "ClassDBConn: OpenConnection: Error Opening Database: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName
                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 002", 2, ErrorMessage, False, False, "", New StackFrame(0, True))
                            m_SystemErrorOpenConnection2 = True
                            m_NeedsClearDBSystemErrors = True

                            m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                            ' The error time arms the back-off for the next call.
                            m_LastTimeOpenedDBWithError = DateTime.UtcNow
                            Try
                                If m_mySQLConn IsNot Nothing Then
                                    m_mySQLConn.Close()
                                End If
                            Catch ex1 As Exception
                            End Try

                            ' Exit Try leaves the mySQL block and continues with the final state
                            ' logging and the counter 4 handling.
                            Exit Try
                        End Try


                    Else
                        ' Shared-connection path for the SQL providers and Oracle, also reached by
                        ' MSMQ and ODBC. Under the lock a Closed entry gets the new connection
                        ' string and is claimed by setting PendingConnection with this instance's
                        ' GUID, which makes other instances wait; an Open entry is joined through
                        ' OpenComplete; any other state fails with an error time. Without an entry
                        ' nothing is claimed and no open is attempted.
                        Dim SQLConnClass As ClassSQLDatabaseConnection = Nothing
                        Dim OracleConnClass As ClassOracleDatabaseConnection = Nothing
                        Dim OpenConnectionNow As Boolean = False
                        SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                            If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) = True Then
                                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                    SQLConnClass = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                    If SQLConnClass.State = ConnectionState.Closed Then
                                        SQLConnClass.SQLCn.ConnectionString = TempConnectionString
                                        SQLConnClass.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                    End If
                                    If SQLConnClass.State = ConnectionStates.Closed Then
                                        SQLConnClass.SetState(ConnectionStates.PendingConnection, m_InstanceGUID)
                                        OpenConnectionNow = True
                                    ElseIf SQLConnClass.State = ConnectionStates.Open Then
                                        OpenComplete()
                                    Else
                                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Common Database Connection is not Open")
                                            End If
                                        End If
                                        m_InOpenConnection = False
                                        Exit Sub
                                    End If
                                ElseIf m_Provider = DBProviderTypes.Oracle Then 'Added Oracle Statement 04/15/2014
                                    OracleConnClass = m_OPCSystemsDatabase.DatabaseConnectionsHastable(m_DBConnectionNumber)
                                    If OracleConnClass.State = ConnectionState.Closed Then
                                        ' The TNS names folder is applied only when the TNS names
                                        ' file is in use, and before the connection string is
                                        ' assigned.
                                        If m_OracleUseTNSNamesFile Then OracleConnClass.OracleCn.TnsAdmin = m_OracleTNSNamesFolder
                                        OracleConnClass.OracleCn.ConnectionString = TempConnectionString
                                        OracleConnClass.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                    End If
                                    If OracleConnClass.State = ConnectionStates.Closed Then
                                        OracleConnClass.SetState(ConnectionStates.PendingConnection, m_InstanceGUID)
                                        OpenConnectionNow = True
                                    ElseIf OracleConnClass.State = ConnectionStates.Open Then
                                        OpenComplete()
                                    Else
                                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Common Database Connection is not Open")
                                            End If
                                        End If
                                        m_InOpenConnection = False
                                        Exit Sub
                                    End If
                                End If
                            End If
                        End SyncLock

                        ' MSMQ opens nothing: the group is marked Open at once, and the current
                        ' connection string and credentials are recorded as the open ones, which
                        ' lets later calls with unchanged settings pass the no-change check.
                        If m_Provider = DBProviderTypes.MSMQ Then
                            m_ConnectionState = ConnectionStateTypes.Open
                            m_LastCompleteState = ConnectionStateTypes.Open
                            m_OpenConnectionString = m_ConnectionString
                            m_OpenUserName = m_UserName
                            m_OpenPassword = m_Password
                            m_InOpenConnection = False
                            Exit Sub
                        End If

                        ' Only the instance that claimed the shared connection opens it, and it
                        ' does so synchronously, handing the outcome to OpenComplete or
                        ' OpenCompleteError.
                        If OpenConnectionNow Then
                            Try
                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: Trying to open connection through async call")
                                    End If
                                End If
                                If m_Provider <> DBProviderTypes.ODBC Then  'Added IF ODBC Statement 04/15/2014
                                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                        Try
                                            SQLConnClass.SQLCn.Open()
                                            OpenComplete()
                                        Catch ex As Exception
                                            OpenCompleteError(ex.Message, New StackFrame(0, True))
                                        End Try
                                    ElseIf m_Provider = DBProviderTypes.Oracle Then 'Added Oracle Statement 04/15/2014
                                        Try
                                            OracleConnClass.OracleCn.Open()
                                            OpenComplete()
                                        Catch Ex As Exception
                                            OpenCompleteError(Ex.Message, New StackFrame(0, True))
                                        End Try
                                    End If
                                End If
                                ' Recovery entry for counter 3 after a normal pass.
                                If m_SystemErrorOpenConnection3 = True Then
                                    m_SystemErrorOpenConnection3 = False
                                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 003", 3, "ClassDBConn: OpenConnection: Opening Database: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName, False, False, "")
                                End If
                            Catch ex As Exception
                                ' Failure here releases the claim: the shared entry goes back to
                                ' Closed, and this instance is marked as not using it through
                                ' SetDBConnNameState, so another instance or a later call can
                                ' claim and open it again. The failure is logged under counter 3,
                                ' and the error time arms the back-off.
                                If m_UseTagValueForErrors = True And m_TagForErrors <> "" And Not m_ConfirmWithSuccessWhenWrittenToBuffer Then
                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 2)
                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to 2")
                                        End If
                                    End If
                                End If
                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        OASLogs.LogCustomString(SetName, "ClassDBConn:OpenConnection: Error Opening Database: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName)
                                    End If
                                End If
                                Dim ErrorMessage As String = "ClassDBConn: OpenConnection: Error Opening Database: Logging Group: " & m_Name & " ServerName: " & SetDBServerName & " Database: " & SetDatabaseName & " TableName: " & SetTableName
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 003", 3, ErrorMessage, False, False, "", New StackFrame(0, True))
                                m_SystemErrorOpenConnection3 = True
                                m_NeedsClearDBSystemErrors = True
                                m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                                m_LastTimeOpenedDBWithError = DateTime.UtcNow
                                'there was an error opening the connection
                                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                    SQLConnClass.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                    SQLConnClass.SetDBConnNameState(m_InstanceGUID, False)
                                    Try
                                        If SQLConnClass.SQLCn IsNot Nothing Then
                                            SQLConnClass.SQLCn.Close()
                                        End If
                                    Catch ex2 As Exception
                                    End Try
                                ElseIf m_Provider = DBProviderTypes.Oracle Then 'Added Oracle Statement 04/15/2014
                                    OracleConnClass.SetState(ConnectionStates.Closed, m_InstanceGUID)
                                    OracleConnClass.SetDBConnNameState(m_InstanceGUID, False)
                                    Try
                                        If OracleConnClass.OracleCn IsNot Nothing Then
                                            OracleConnClass.OracleCn.Close()
                                        End If
                                    Catch ex2 As Exception
                                    End Try
                                End If
                                ' Exit Try continues with the final state logging.
                                Exit Try
                            End Try
                        End If
                    End If

                    ' Logs the state this call ended with, which OpenComplete or OpenCompleteError
                    ' may have set.
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:OpenConnection: ConnectionState: " & m_ConnectionState.ToString)
                        End If
                    End If

                    ' Counter 4 belongs to the outer Catch: a call that gets through without an
                    ' unexpected exception logs the recovery entry once.
                    If m_SystemErrorOpenConnection4 = True Then
                        m_SystemErrorOpenConnection4 = False
                        OASLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 004", 4, "ClassDBConn: OpenConnection: Main OK", False, False, "")
                    End If
                Catch ex As Exception
                    ' Unexpected exceptions anywhere in the method end here: both state fields
                    ' become ErrorOpeningDB, and the error time arms the back-off; execution then
                    ' falls through to clear m_InOpenConnection.
                    m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                    m_LastCompleteState = ConnectionStateTypes.ErrorOpeningDB
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow
                    Dim ErrorMessage As String = "ClassDBConn: OpenConnection: Main Exception: " & ex.Message
                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "OpenConnection - 004", 4, ErrorMessage, False, False, "", New StackFrame(0, True))
                    m_SystemErrorOpenConnection4 = True
                    m_NeedsClearDBSystemErrors = True
                    OASLogs.LogError(ex, "")
                End Try

                'set this to false so that it can be opened again
                m_InOpenConnection = False
            End If
        End If
    End Sub 'OpenConnection

End Class
