' Builds a provider-specific connection string from the Set… settings, copies those settings into
' the m_ fields and opens a MySQL, SQL Server or Oracle connection for one logging group.
' OpenConnection is throttled by two timestamps, each allowing at most one attempt per 60 seconds,
' and it returns early when nothing has changed. Otherwise it marks the state Pending, closes any
' earlier connection and opens the new one. On success OpenComplete prepares the table, fields and
' stored procedure and promotes Pending to Open. On failure the error time is stamped and CreateDB
' is called. CloseConnection flushes values through ProcessValues, closes every connection, marks
' the state Closed and queues a "logging stopped" alarm if one was raised.
Imports System.Data.SqlClient
Imports Microsoft.Data.SqlClient

Partial Friend Class ClassAlarmDBConn

    ''' <summary>
    ''' Compares the requested settings with those already applied and opens a new connection only
    ''' when they differ. Connection strings are built for MSAccess and ODBC too, but a connection
    ''' is opened only in the mySQL, SQL Server and Oracle branches.
    ''' </summary>
    Private Sub OpenConnection()

        ' The connection state is left untouched here, so whatever state the caller last saw stays
        ' in place until the parameters are complete.
        If m_ParametersAreSet = False Then Exit Sub 'no need to open connection until parameters are completla

        Try

            ' Gives at most one attempt per 60 seconds after a create. If m_LastTimeCreatingDB is
            ' T, a call at T+30 returns here and a call at T+61 goes on.
            If m_LastTimeCreatingDB > DateTime.UtcNow.AddSeconds(-60) Then
                'Already created DB earlier other than during openconnection so don't try again to open until 60 seconds have expired since last create DB
                If m_LastTimeCreatingDB > DateTime.UtcNow.AddSeconds(1) Then '1 second in future to be safe
                    ' A stamp more than 1 second in the future cannot be a real recent create, for
                    ' example after the clock moved back. Moving it a day into the past opens the
                    ' gate.
                    m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)
                Else
                    ' Pending is kept so that an open already in progress is not reported as
                    ' failed.
                    If Not m_ConnectionState = ConnectionStateTypes.Pending Then
                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                    End If
                    Exit Sub
                End If
            End If

            ' Same 60-second throttle, counted from the last failed open. A failure at T blocks
            ' calls until T+60.
            If m_LastTimeOpenedDBWithError > DateTime.UtcNow.AddSeconds(-60) Then
                If m_LastTimeOpenedDBWithError > DateTime.UtcNow.AddSeconds(1) Then
                    ' Moving a future stamp a year into the past clears the block on this call.
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow.AddYears(-1)
                Else
                    If Not m_ConnectionState = ConnectionStateTypes.Pending Then
                        m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                    End If
                    Exit Sub
                End If
            End If

            ' These settings are copied before the no-change check, so changing them takes effect
            ' without reopening the connection.
            m_Name = SetName
            m_RemoveOldData = SetRemoveOldData
            m_RemoveOldDataDays = SetRemoveOldDataDays
            m_LogOneRecordPerAlarm = SetLogOnlyOneRecordPerAlarm

            m_MongoDBSrv = SetMongoDBSrv
            m_EnableSSL = SetEnableSSL
            m_SSLCertificate = SetSSLCertificate
            m_SSLKey = SetSSLKey

            Dim OpenConnectionString As String = ""

            Select Case SetDBProvider

                Case DBProviderTypes.mySQL

                    ' This assignment rewrites SetDBServerName itself, so m_ServerName and the
                    ' later comparison both see "localhost" rather than "(local)".
                    If SetDBServerName = "(local)" Then SetDBServerName = "localhost"
                    OpenConnectionString = "server='" & SetDBServerName & "';"

                    If SetDBUserName <> "" Then
                        ' A quote inside the value is doubled so it stays inside the quoted field.
                        ' For example, a user named O'Neil becomes user id='O''Neil'.
                        OpenConnectionString &= " user id='" & SetDBUserName.Replace("'", "''") & "';"
                    End If

                    If Not SetDBPassword = "" Then
                        OpenConnectionString &= " password='" & SetDBPassword.Replace("'", "''") & "';"
                    End If

                    ' A port of 0 leaves the key out, so the client library's default port is
                    ' used.
                    If SetPortNumber <> 0 Then
                        OpenConnectionString &= " port=" & SetPortNumber.ToString & ";"
                    End If

                    OpenConnectionString &= " database='" & SetDatabaseName & "';"
                    ' With pooling turned off, Close ends the session rather than returning it to
                    ' a pool. Each reopen therefore starts a fresh session.
                    OpenConnectionString &= " pooling=false;"

                    ' Any SSL mode not listed here adds no SslMode key, so the client default
                    ' applies.
                    Select Case SetMySQLSSLMode
                        Case ClassFENREVELProperties.MySQLSSLModes.None

                            OpenConnectionString &= " SslMode=Disabled;"

                        Case ClassFENREVELProperties.MySQLSSLModes.Preferred
                            OpenConnectionString = OpenConnectionString & " SslMode=Preferred;"

                        Case ClassFENREVELProperties.MySQLSSLModes.Required

                            'encryption without certificate validation

                            OpenConnectionString = OpenConnectionString & " SslMode=Required;"

                    End Select

                Case DBProviderTypes.MSAccess

                    Dim AccessProvider As String = "Microsoft.Jet.OLEDB.4.0"
                    ' The file extension picks the OLE DB provider. "alarms.accdb" uses ACE 12.0,
                    ' while "alarms.mdb" or any other name uses Jet 4.0.
                    If SetDatabaseName.ToUpper.EndsWith(".ACCDB") Then AccessProvider = "Microsoft.ACE.OLEDB.12.0"

                    ' If either the user or the password is non-empty, both keys are written, even
                    ' when one of them is blank.
                    If SetDBUserName <> "" Or SetDBPassword <> "" Then
                        OpenConnectionString = "Provider=" & AccessProvider & ";Data Source=" & SetDatabaseName & ";User ID=" & SetDBUserName & ";Password=" & SetDBPassword & ";"
                    Else
                        OpenConnectionString = "Provider=" & AccessProvider & ";Data Source=" & SetDatabaseName
                    End If

                Case DBProviderTypes.ODBC

                    ' For ODBC the database name setting is used as the DSN.
                    OpenConnectionString = "Provider=MSDASQL; DSN=" & SetDatabaseName

                Case DBProviderTypes.Oracle

                    ' When the name contains any of these fragments, it is treated as a complete
                    ' connection string and used as is. The open branch further down repeats this
                    ' same test, so the two must stay in step.
                    If SetDatabaseName.ToUpper.Contains("(SERVICE_NAME") Or
                        SetDatabaseName.ToUpper.Contains("PORT=") Or
                        SetDatabaseName.ToUpper.Contains("ADDRESS_LIST") Or
                        SetDatabaseName.ToUpper.Contains("PROTOCOL=") Or
                        SetDatabaseName.ToUpper.Contains("(DESCRIPTION") Or
                        SetDatabaseName.ToUpper.Contains("DATA SOURCE=") Then
                        'if the connection string already is detailed do not make one up
                        OpenConnectionString = SetDatabaseName
                    Else
                        ' A name with a colon, such as host:port/service, is passed whole as the
                        ' data source, with the user, the password and a 120-second connection
                        ' timeout.
                        If SetDatabaseName.ToUpper.Contains(":") Then

                            Dim OracleConnectionStringBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                                .DataSource = SetDatabaseName,
                                .UserID = SetDBUserName,
                                .Password = SetDBPassword,
                                .ConnectionTimeout = 120
                            }

                            OpenConnectionString = OracleConnectionStringBuilder.ConnectionString

                        Else

                            Dim SlashOracle As String = "//"
                            ' An empty server name becomes "localhost", and like the other
                            ' normalizations this is written back into the setting.
                            If SetDBServerName = "" Then SetDBServerName = "localhost"
                            If SetDBServerName.ToLower = "localhost" Or SetDBServerName.StartsWith("//") Then SlashOracle = ""

                            ' Example: server "db1", port 1521, name "ORCL" gives Data
                            ' Source=//db1:1521/ORCL. For localhost, or a server already starting
                            ' with "//", the slashes are left off. Port 0 leaves the port out.
                            Dim OracleConnectionStringBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                                .UserID = If(SetDBUserName, ""),
                                .Password = If(SetDBPassword, ""),
                                .DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(SlashOracle, SetDBServerName, SetPortNumber, SetDatabaseName)
                            }
                            OpenConnectionString = OracleConnectionStringBuilder.ConnectionString

                        End If
                    End If

                Case DBProviderTypes.SQLServerDesktop_MDSE

                    ' The desktop edition uses the opposite mapping from the SQLServer branch:
                    ' "localhost" becomes "(local)".
                    If SetDBServerName = "localhost" Then SetDBServerName = "(local)"

                    Dim SQLBuilder As New SqlClient.SqlConnectionStringBuilder()

                    ' Port 0 or 1433 gives a data source of just the server name. Port 1500 on
                    ' server "db1" gives "db1,1500".
                    If SetPortNumber <> 0 AndAlso SetPortNumber <> 1433 Then
                        SQLBuilder.DataSource = SetDBServerName & "," & SetPortNumber.ToString
                    Else
                        SQLBuilder.DataSource = SetDBServerName
                    End If

                    SQLBuilder.InitialCatalog = SetDatabaseName
                    ' With Windows authentication on, no user ID or password is placed in the
                    ' string.
                    If SetWinNTAuthtentication Then
                        SQLBuilder.IntegratedSecurity = True
                    Else
                        SQLBuilder.IntegratedSecurity = False
                        SQLBuilder.UserID = SetDBUserName
                        SQLBuilder.Password = SetDBPassword
                    End If

                    ' Encryption is always set to Mandatory. TrustServerCertificate is added only
                    ' when no certificate path is found and SetTrustServerCertificate is True.
                    SQLBuilder.Encrypt = SqlConnectionEncryptOption.Mandatory

                    ' An empty result means no certificate is registered for this server name.
                    ' Because the lookup uses the normalized name, "(local)" and "localhost" are
                    ' looked up as different keys.
                    Dim SetSQLServerCertificate As String = DbTrustStore.TrustedCertPath(SetDBServerName)
                    If SetSQLServerCertificate = "" Then
                        'not using a certificate
                        If SetTrustServerCertificate = True Then
                            SQLBuilder.TrustServerCertificate = True
                        End If
                    End If
                    SQLBuilder.ConnectTimeout = SetConnectTimemout

                    'For SQLServer, DBTrustStore has a method to get the certificate(or null) for a given server.
                    'We can append this piece to the default connection string as well for enhanced security
                    'if using a certificate
                    OpenConnectionString = SQLBuilder.ConnectionString
                    ' The certificate path is appended after the builder's output, so it appears
                    ' as the last key. For example: …;ServerCertificate=C:\certs\db1.cer.
                    If SetSQLServerCertificate <> "" Then
                        OpenConnectionString &= ";ServerCertificate=" & SetSQLServerCertificate
                    End If

                Case DBProviderTypes.SQLServer

                    ' Same steps as the desktop branch, except that "(local)" is turned into
                    ' "localhost".
                    If SetDBServerName = "(local)" Then SetDBServerName = "localhost"

                    Dim SQLBuilder As New SqlClient.SqlConnectionStringBuilder()

                    If SetPortNumber <> 0 AndAlso SetPortNumber <> 1433 Then
                        SQLBuilder.DataSource = SetDBServerName & "," & SetPortNumber.ToString
                    Else
                        SQLBuilder.DataSource = SetDBServerName
                    End If

                    SQLBuilder.InitialCatalog = SetDatabaseName
                    If SetWinNTAuthtentication Then
                        SQLBuilder.IntegratedSecurity = True
                    Else
                        SQLBuilder.IntegratedSecurity = False
                        SQLBuilder.UserID = SetDBUserName
                        SQLBuilder.Password = SetDBPassword
                    End If

                    SQLBuilder.Encrypt = SqlConnectionEncryptOption.Mandatory

                    Dim SetSQLServerCertificate As String = DbTrustStore.TrustedCertPath(SetDBServerName)
                    If SetSQLServerCertificate = "" Then
                        'not using a certificate
                        If SetTrustServerCertificate = True Then
                            SQLBuilder.TrustServerCertificate = True
                        End If
                    End If
                    SQLBuilder.ConnectTimeout = SetConnectTimemout

                    'For SQLServer, DBTrustStore has a method to get the certificate(or null) for a given server.
                    'We can append this piece to the default connection string as well for enhanced security
                    'if using a certificate
                    OpenConnectionString = SQLBuilder.ConnectionString
                    If SetSQLServerCertificate <> "" Then
                        OpenConnectionString &= ";ServerCertificate=" & SetSQLServerCertificate
                    End If

            End Select

            'check if values have changed from rhe set parameters and values currently used to open connection. If no change them exit
            If (m_ConnectionState = ConnectionStateTypes.Open Or m_ConnectionState = ConnectionStateTypes.Pending) _
                And OpenConnectionString = m_OpenConnectionString _
                And SetDBUserName = m_DBUserName _
                And SetDBPassword = m_DBPassword _
                And SetUserName = m_OpenUserName _
                And SetPassword = m_OpenPassword _
                And m_Provider = SetDBProvider _
                And m_ServerName = SetDBServerName _
                And m_DatabaseName = SetDatabaseName _
                And m_OracleUseTNSNamesFile = SetOracleUseTNSNamesFile _
                And m_OracleTNSNamesFolder = SetOracleTNSNamesFolder _
                And m_TableName = SetTableName _
                And m_DateTimeFieldHighRes = SetDateTimeFieldHighRes _
                And m_PortNumber = SetPortNumber _
                Then

                ' Reached when the state is Open or Pending and every compared setting matches the
                ' applied one. m_OpenConnectionString, m_OpenUserName and m_OpenPassword are
                ' copied only in OpenComplete after a successful open, so after a failed open this
                ' check finds a change and the connection is tried again.
                If FENREVELLogs.m_LogTransactionsAlarmLog = True Then
                    FENREVELLogs.LogTransaction(m_Name & " ClassAlarmDBConn: OpenConnection: No Change Needed Logging Group: " & m_Name)
                End If

                ' While the state is still Pending the flag is left set, so the open that is in
                ' progress can still be followed up.
                If m_ConnectionState = ConnectionStateTypes.Open Then
                    NeedsOpenConnectionFromNewParameters = False
                End If
                Exit Sub
            End If

            ' Settings changed while an open was still Pending. OpenComplete sees NeedsReOpen,
            ' sets SetToOpenAgain and drops the state to Closed, so the new settings are applied
            ' on a later call.
            If m_ConnectionState = ConnectionStateTypes.Pending Then
                'in process of opening DB when connectoioon break due to settings changing. Try Opening again when faiures stop
                NeedsReOpen = True
                Exit Sub
            End If

            ' From here on, the new settings are committed to the m_ fields before the connection
            ' is attempted.
            m_ConnectionString = OpenConnectionString

            m_Provider = SetDBProvider

            m_ServerName = SetDBServerName
            m_DatabaseName = SetDatabaseName

            ' Each listed provider maps to itself. Any other value keeps the SQLServer default,
            ' which then controls how CleanDBFieldName quotes names.
            Dim DatabaseType As DBProviderTypes = DBProviderTypes.SQLServer
            Select Case m_Provider
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    DatabaseType = DBProviderTypes.SQLServerDesktop_MDSE
                Case DBProviderTypes.SQLServer
                    DatabaseType = DBProviderTypes.SQLServer
                Case DBProviderTypes.MSAccess
                    DatabaseType = DBProviderTypes.MSAccess
                Case DBProviderTypes.Oracle
                    DatabaseType = DBProviderTypes.Oracle
                Case DBProviderTypes.ODBC
                    DatabaseType = DBProviderTypes.ODBC
                Case DBProviderTypes.mySQL
                    DatabaseType = DBProviderTypes.mySQL
                Case DBProviderTypes.MongoDB
                    DatabaseType = DBProviderTypes.MongoDB
                Case DBProviderTypes.Cassandra
                    DatabaseType = DBProviderTypes.Cassandra
                Case DBProviderTypes.PostgreSQL
                    DatabaseType = DBProviderTypes.PostgreSQL
                Case DBProviderTypes.MariaDB
                    DatabaseType = DBProviderTypes.MariaDB
                Case DBProviderTypes.SQLite
                    DatabaseType = DBProviderTypes.SQLite
                Case DBProviderTypes.InfluxDB
                    DatabaseType = DBProviderTypes.InfluxDB
            End Select

            ' Two forms are stored: the clean name without wrapping and the complete name. Both
            ' are derived from the same raw database name.
            m_DatabaseNameClean = FENREVELDataLog.CleanDBFieldName(m_DatabaseName, True, DatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap)
            m_DatabaseNameComplete = FENREVELDataLog.CleanDBFieldName(m_DatabaseName, True, DatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)

            m_OracleUseTNSNamesFile = SetOracleUseTNSNamesFile
            m_OracleTNSNamesFolder = SetOracleTNSNamesFolder

            m_TableName = SetTableName

            m_TableNameClean = FENREVELDataLog.CleanDBFieldName(m_TableName, True, DatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap)
            ' Without a dot the schema stays "dbo" and the short name is the whole cleaned name.
            m_TableCleanSchema = "dbo"
            m_TableCleanShortName = m_TableNameClean
            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                If m_TableNameClean.Contains(".") Then
                    Dim i As Integer = m_TableNameClean.IndexOf(".")
                    ' A dot at position 0 does not split the name. For "sales.alarms" the schema
                    ' is "sales" and the short name is "alarms", while ".alarms" keeps "dbo" and
                    ' the whole name.
                    If i > 0 Then
                        m_TableCleanSchema = m_TableNameClean.Remove(i)
                        m_TableCleanShortName = m_TableNameClean.Remove(0, i + 1)
                    End If
                End If
            End If

            ' For Oracle the complete table name is the raw setting, with no cleaning.
            If m_Provider = DBProviderTypes.Oracle Then
                m_TableNameComplete = m_TableName
            Else
                m_TableNameComplete = FENREVELDataLog.CleanDBFieldName(m_TableName, True, DatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            End If

            m_TableNameCompleteFinal = m_TableNameComplete
            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                ' Every dot becomes "].[", so a wrapped name such as [sales.alarms] turns into
                ' [sales].[alarms].
                m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                m_TableNameCompleteFinal = m_TableNameComplete
            End If

            m_PortNumber = SetPortNumber

            m_UserName = SetUserName
            m_Password = SetPassword
            m_DBUserName = SetDBUserName
            m_DBPassword = SetDBPassword

            m_DateTimeFieldHighRes = SetDateTimeFieldHighRes

            ' m_LastDayRemoved goes back to 0 whenever a new set of settings is applied.
            m_LastDayRemoved = 0

            'If connected to the server succesful and DB and table has been created then no need to try openeing again unless parameters have changed
            NeedsOpenConnectionFromNewParameters = False

            ' OpenComplete promotes only a Pending state to Open, so this must be set before any
            ' open attempt.
            m_ConnectionState = ConnectionStateTypes.Pending

            ' The earlier connections are closed whichever provider is chosen, so switching
            ' providers does not leave an old session open. Close errors are ignored.
            If m_mySQLConn IsNot Nothing Then
                Try
                    If Not m_mySQLConn Is Nothing Then m_mySQLConn.Close()
                Catch ex As Exception
                End Try
            End If

            Try
                If Not m_sqlConnection Is Nothing Then m_sqlConnection.Close()
            Catch ex As Exception
            End Try

            Try
                If Not m_OraConn Is Nothing Then m_OraConn.Close()
            Catch ex As Exception
            End Try

            ' Only mySQL, SQL Server and Oracle are opened here. For any other provider the state
            ' stays Pending.
            If m_Provider = DBProviderTypes.mySQL Then

                'mySQL
                If m_mySQLConn Is Nothing Then
                    Try
                        ' The MySQL connection object is created once and then reused; later opens
                        ' only swap its connection string. If it cannot be constructed, the method
                        ' returns without trying to open.
                        m_mySQLConn = New MySql.Data.MySqlClient.MySqlConnection

                    Catch ex As Exception
                        Exit Sub
                    End Try
                End If

                ' A new connection string is assigned each time, so the reused object connects
                ' with the current settings.
                m_mySQLConn.ConnectionString = OpenConnectionString

                Try
                    m_mySQLConn.Open()

                    OpenComplete()


                Catch ex As Exception

                    If FENREVELLogs.m_LogErrors = True Then
                        FENREVELLogs.LogError("ClassAlarmDBConn: Logging Group: " & m_Name & " OpenConnection: Error Opening Database: ServerName: " & SetDBServerName & " DBName: " & m_DatabaseName & " TableName: " & SetTableName & " Exception: " & ex.Message)
                    End If

                    ' The create stamp is moved a day back so it does not block, and the error
                    ' stamp starts the 60-second wait before the next open.
                    m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                    ' After CreateDB returns, this branch sets ErrorOpeningDB and restamps the
                    ' error time, so the 60-second wait counts from after CreateDB.
                    CreateDB()
                    m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                End Try

            ElseIf m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Or m_Provider = DBProviderTypes.SQLServer Then

                'Microsoft SQLServer

                m_sqlConnection.ConnectionString = OpenConnectionString

                ' If the open succeeds, OpenComplete continues the setup on the same connection.
                Try
                    m_sqlConnection.Open()
                    OpenComplete()

                Catch ex As Exception

                    m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1) 'stop from creating a DBbase more than once per minute
                    ' Only the error stamp sets the 60-second retry wait. The state is not changed
                    ' in this catch.
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                    If FENREVELLogs.m_LogErrors = True Then
                        Dim ErrorMsg As String = ex.Message

                        Try 'in case more availablke with inner exceptions
                            ' Only an AggregateException inner exception is expanded. With two
                            ' inner errors the log shows the main message, an "Inner Exceptions:"
                            ' line, and then each inner message on its own line.
                            If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(AggregateException) Then
                                Dim aggException As AggregateException = ex.InnerException
                                If aggException.InnerExceptions.Count > 0 Then
                                    ErrorMsg &= vbNewLine & "Inner Exceptions:" & vbNewLine
                                    For Each e As Exception In aggException.InnerExceptions
                                        ErrorMsg &= e.Message & vbNewLine
                                    Next
                                End If
                            End If
                        Catch
                        End Try

                        FENREVELLogs.LogError("ClassAlarmDBConn: Logging Group: " & m_Name & " OpenConnection: Error Opening Database: ServerName: " & SetDBServerName & " DBName: " & m_DatabaseName & " TableName: " & SetTableName & " Exception: " & ErrorMsg)

                    End If

                    ' CreateDB is called after the error has been logged, using the m_ fields
                    ' already set above.
                    CreateDB()

                End Try

            ElseIf m_Provider = DBProviderTypes.Oracle Then

                ' The Oracle connection string is rebuilt here from the same settings, using the
                ' same three-way choice as the connection string section above.
                Try

                    'since using connectionstring above check for custom connection string
                    If SetDatabaseName.ToUpper.Contains("(SERVICE_NAME") Or
                        SetDatabaseName.ToUpper.Contains("PORT=") Or
                        SetDatabaseName.ToUpper.Contains("ADDRESS_LIST") Or
                        SetDatabaseName.ToUpper.Contains("PROTOCOL=") Or
                        SetDatabaseName.ToUpper.Contains("(DESCRIPTION") Or
                        SetDatabaseName.ToUpper.Contains("DATA SOURCE=") Then

                        'if the connection string already is detailed do not make one up
                        OpenConnectionString = SetDatabaseName

                    Else

                        If SetDatabaseName.ToUpper.Contains(":") Then

                            Dim OracleConnectionStringBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                                .DataSource = SetDatabaseName,
                                .UserID = SetDBUserName,
                                .Password = SetDBPassword,
                                .ConnectionTimeout = 120
                            }

                            OpenConnectionString = OracleConnectionStringBuilder.ConnectionString

                        Else

                            Dim SlashOracle As String = "//"
                            If SetDBServerName = "" Then SetDBServerName = "localhost"
                            If SetDBServerName.ToLower = "localhost" Or SetDBServerName.StartsWith("//") Then SlashOracle = ""

                            Dim OracleConnectionStringBuilder As New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                                .UserID = If(SetDBUserName, ""),
                                .Password = If(SetDBPassword, ""),
                                .DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(SlashOracle, SetDBServerName, SetPortNumber, SetDatabaseName)
                            }
                            OpenConnectionString = OracleConnectionStringBuilder.ConnectionString

                        End If

                    End If

                    ' A new Oracle connection object is created on every attempt, unlike the
                    ' reused MySQL object.
                    m_OraConn = New Oracle.ManagedDataAccess.Client.OracleConnection

                    ' TnsAdmin is set only when a TNS names file is in use. It is set before the
                    ' connection string so that aliases resolve from that folder.
                    If SetOracleUseTNSNamesFile = True Then

                        m_OraConn.TnsAdmin = SetOracleTNSNamesFolder

                    End If

                    m_OraConn.ConnectionString = OpenConnectionString

                    Try
                        ' Success goes straight on to OpenComplete, and a failure is handled by
                        ' the inner catch below.
                        m_OraConn.Open()
                        OpenComplete()

                    Catch ex As Exception
                        'if you get an error with the calling assembly being 4.0 then change TABLES
                        'in the connection list to ALL_TABLES

                        m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)
                        m_LastTimeOpenedDBWithError = DateTime.UtcNow

                        If FENREVELLogs.m_LogErrors = True Then
                            Dim ErrorMsg As String = ex.Message

                            Try 'in case more availablke with inner exceptions
                                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(AggregateException) Then
                                    Dim aggException As AggregateException = ex.InnerException
                                    If aggException.InnerExceptions.Count > 0 Then
                                        ErrorMsg &= vbNewLine & "Inner Exceptions:" & vbNewLine

                                        For Each e As Exception In aggException.InnerExceptions
                                            ErrorMsg &= e.Message & vbNewLine
                                        Next
                                    End If
                                End If
                            Catch
                            End Try

                            FENREVELLogs.LogError("ClassAlarmDBConn: Logging Group: " & m_Name & " OpenConnection: Error Opening Database: ServerName: " & SetDBServerName & " DBName: " & m_DatabaseName & " TableName: " & SetTableName & " Exception: " & ErrorMsg)
                        End If

                        CreateDB()

                    End Try

                Catch ex As Exception

                    If FENREVELLogs.m_LogErrors = True Then
                        FENREVELLogs.LogError("ClassAlarmDBConn: Logging Group: " & m_Name & " OpenConnection: Error Opening Database: ServerName: " & SetDBServerName & " DBName: " & m_DatabaseName & " TableName: " & SetTableName & " Exception: " & ex.Message)
                    End If

                    ' This outer catch covers failures while building or configuring the Oracle
                    ' connection. It records the error and closes whatever was created.
                    m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                    Try
                        If Not m_OraConn Is Nothing Then m_OraConn.Close()
                    Catch ex1 As Exception
                    End Try

                End Try

            End If

        Catch ex As Exception

            ' Any error not caught by the provider branches ends here. It sets the error state and
            ' starts the 60-second retry wait.
            m_ConnectionState = ConnectionStateTypes.ErrorOpeningDB
            m_LastTimeOpenedDBWithError = DateTime.UtcNow

            If FENREVELLogs.m_LogErrors = True Then
                FENREVELLogs.LogError("ClassAlarmDBConn: OpenConnection: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Flushes values, closes all three possible connections, resets the states to Closed and
    ''' queues an alarm if one is active.
    ''' </summary>
    Friend Sub CloseConnection(localStoppingRuntime As Boolean)

        Try

            ' When the runtime is stopping, values are processed once with True before anything is
            ' closed, whether or not a connection is open.
            If localStoppingRuntime = True Then
                ProcessValues(localStoppingRuntime)
            End If

            If Not m_mySQLConn Is Nothing Then
                ' For a normal close, values are flushed with False once for each open connection,
                ' before that connection is closed. Errors during the flush are ignored so the
                ' close still happens.
                If Not (m_mySQLConn.State And ConnectionState.Closed) Then
                    Try
                        If (m_mySQLConn.State And ConnectionState.Open) <> 0 Then
                            If localStoppingRuntime = False Then
                                ProcessValues(False)
                            End If

                        End If
                    Catch ex As Exception
                    End Try
                End If

                Try
                    If Not m_mySQLConn Is Nothing Then m_mySQLConn.Close()
                Catch ex As Exception
                End Try
            End If

            If Not m_sqlConnection Is Nothing Then
                If Not (m_sqlConnection.State And ConnectionState.Closed) Then
                    Try
                        If (m_sqlConnection.State And ConnectionState.Open) <> 0 Then
                            If localStoppingRuntime = False Then
                                ProcessValues(False)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                End If

                Try
                    If Not m_sqlConnection Is Nothing Then m_sqlConnection.Close()
                Catch ex As Exception
                End Try
            End If

            Try
                If Not m_OraConn Is Nothing Then m_OraConn.Close()
            Catch ex As Exception
            End Try

            If FENREVELLogs.m_LogTransactionsAlarmLog = True Then
                FENREVELLogs.LogTransaction(m_Name & " ClassAlarmDBConn: CloseConnection: Logging Group: " & m_Name)
            End If

            ' Both the current and the last complete state become Closed, so the next
            ' OpenConnection does not take the no-change exit.
            m_ConnectionState = ConnectionStateTypes.Closed
            m_LastCompleteState = ConnectionStateTypes.Closed

            ' If an alarm is active, a record is queued to clear it. The record uses the
            ' "<name>_AlarmLogDB" tag and a "DB Alarm Logging Stopped" message.
            If m_LastAlarmState = True Then
                'add ato queue here so that can turn off again aftersystem shut down
                Dim AlarmToProcess As ClassAlarmToProcess
                ' The timestamp uses UTC or local time according to ModuleCommon.TimeStampIsUTC.
                If ModuleCommon.TimeStampIsUTC Then
                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Stopped", False, 0, DateTime.UtcNow, 0, False, False)
                Else
                    AlarmToProcess = New ClassAlarmToProcess(m_Name & "_AlarmLogDB", "System", "System", 0, m_Name & " DB Alarm Logging Stopped", False, 0, DateTime.Now, 0, False, False)
                End If
                ' The alarm queue is shared, so it is locked while the record is added.
                SyncLock FENREVELAlarms.AlarmsToProcessQueue
                    FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AlarmToProcess)
                End SyncLock
                ' Clearing the flag means a second close does not queue the same record again.
                m_LastAlarmState = False
            End If

            ' ClearValues runs last, after the flush and the queued alarm.
            ClearValues()

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors = True Then
                FENREVELLogs.LogError("ClassAlarmDBConn: CloseConnection: Main Exception: " & ex.Message)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs right after a successful open for any of the three providers. It prepares the table,
    ''' fields and stored procedure, and promotes the state from Pending to Open.
    ''' </summary>
    Private Sub OpenComplete()

        'After connection to database is opened or re=opened after error so that variables are set etc but open DB is not repeated

        Try

            If FENREVELLogs.m_LogTransactionsAlarmLog = True Then
                FENREVELLogs.LogTransaction(m_Name & " ClassAlarmDBConn: OpenComplete: Logging Group: " & m_Name)
            End If

            ' Settings changed during the open. The setup is skipped, SetToOpenAgain is raised and
            ' a Pending state becomes Closed, so a later OpenConnection builds everything again.
            If NeedsReOpen = True Then
                NeedsReOpen = False
                SetToOpenAgain = True
                If m_ConnectionState = ConnectionStateTypes.Pending Then m_ConnectionState = ConnectionStateTypes.Closed 'Force a repoen 
                Exit Sub
            End If

            If m_Provider = DBProviderTypes.mySQL Then

                'mySQL

                m_mySQLUpdateCommand = Nothing
                ' The cached update commands are dropped, so none carried over from before is
                ' reused on the new session.
                m_mySQLOneRecordUpdateCommand = Nothing

                'try to prevent disconnection from changes in MySQL and MariaDB for timeout and connection
                'prevent disconnect every 6-8 Hours
                Dim SetConnection As New MySql.Data.MySqlClient.MySqlCommand
                SetConnection.Connection = m_mySQLConn
                SetConnection.CommandType = CommandType.Text
                ' Sets the wait and interactive timeouts for this session only, to a large value,
                ' so an idle logging connection is not dropped by the server.
                SetConnection.CommandText = "SET session wait_timeout=31536000;"
                SetConnection.ExecuteNonQuery()
                SetConnection.CommandText = "SET session interactive_timeout=31536000;"
                SetConnection.ExecuteNonQuery()

            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then

                'sql server
                m_sqlUpdateCommand = Nothing
                ' The SQL Server cached commands are dropped for the same reason as the MySQL
                ' ones.
                m_sqlOneRecordUpdateCommand = Nothing

            End If

            Try
                ' CreateTableAndFields and CreateStoredProc may move the state away from Pending.
                ' The state becomes Open only if it is still Pending after both have run.
                CreateTableAndFields()
                If m_ConnectionState = ConnectionStateTypes.Pending Then CreateStoredProc()
                If m_ConnectionState = ConnectionStateTypes.Pending Then
                    m_ConnectionState = ConnectionStateTypes.Open
                    m_LastCompleteState = ConnectionStateTypes.Open
                    ' These recorded values are what the no-change check in OpenConnection
                    ' compares against on later calls.
                    m_OpenConnectionString = m_ConnectionString
                    m_OpenUserName = m_UserName
                    m_OpenPassword = m_Password
                End If

            Catch ex As Exception

                ' A failure during setup is treated like a failed open: both stamps are set as in
                ' OpenConnection, the error is logged and CreateDB is called.
                m_LastTimeCreatingDB = DateTime.UtcNow.AddDays(-1)
                m_LastTimeOpenedDBWithError = DateTime.UtcNow

                If FENREVELLogs.m_LogErrors = True Then
                    FENREVELLogs.LogError("ClassAlarmDBConn: Logging Group: " & m_Name & " OpenComplete: Error Opening Database: ServerName: " & m_ServerName & " DBName: " & m_DatabaseName & " TableName: " & m_TableName & " Exception: " & ex.Message)
                End If

                CreateDB()

            End Try

        Catch ex As Exception

            If FENREVELLogs.m_LogErrors = True Then
                FENREVELLogs.LogError("ClassAlarmDBConn: OpenComplete: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

End Class
