' Builds a provider-specific connection string from the instance's server, port, credential,
' database and SSL fields, optionally logs it with the password masked, and then opens the
' connection on a background task. The method returns before the open finishes. A continuation
' then either calls OpenComplete on success or logs the failure and sets m_DataReady. Several
' branches rewrite m_DBServerName in place, so the normalized name stays on the instance for later
' calls. Access and ODBC strings are built and logged, but no branch below opens a connection for
' them.
Imports System.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports ZalreZo.ClassOASProperties
Imports Oracle.ManagedDataAccess.Client


Partial Friend Class ClassReadDB

    Private Sub StartDBConn()

        Try
            Dim ConnectionString As String

            ' Each case assigns ConnectionString; providers not listed get an empty string from
            ' Case Else.
            Select Case m_DBProvider
                Case DBProviderTypes.mySQL
                    ' MySQL needs a host name, so "(local)" is rewritten to localhost, and the
                    ' field itself is changed, not just the string.
                    If m_DBServerName = "(local)" Then
                        m_DBServerName = "localhost"
                    End If
                    ConnectionString = "server='" & m_DBServerName & "';"
                    ' Credentials are quoted with inner single quotes doubled, so a password a'b
                    ' is written as 'a''b'; an empty value leaves its key out entirely.
                    If m_DBUserName <> "" Then ConnectionString &= " user id='" & m_DBUserName.Replace("'", "''") & "';"
                    If m_DBPassword <> "" Then ConnectionString &= " password='" & m_DBPassword.Replace("'", "''") & "';"
                    ' A port equal to Nothing, the type's default, is omitted so the driver's
                    ' default port applies.
                    If m_PortNumber <> Nothing Then ConnectionString &= " port=" & m_PortNumber.ToString & ";"
                    ConnectionString &= " database='" & m_DatabaseName & "';"
                    ' With pooling off, each Open gets its own physical connection rather than one
                    ' taken from a pool.
                    ConnectionString &= " pooling=false;"
                    ' Only these three modes add an SslMode key; any other value adds nothing and
                    ' the driver default applies.
                    Select Case m_MySQLSSLMode
                        Case ClassFENREVELProperties.MySQLSSLModes.None
                            ConnectionString &= " SslMode=Disabled;"
                        Case ClassFENREVELProperties.MySQLSSLModes.Preferred
                            ConnectionString &= " SslMode=Preferred;"
                        Case ClassFENREVELProperties.MySQLSSLModes.Required
                            ConnectionString &= " SslMode=Required;"
                    End Select

                Case DBProviderTypes.MSAccess
                    Dim ProviderString As String = "Microsoft.Jet.OLEDB.4.0"
                    ' The extension check ignores case; a .accdb file selects the ACE provider,
                    ' and any other name, such as a .mdb file, keeps Jet.
                    If m_DatabaseName.ToUpper().EndsWith(".ACCDB") Then ProviderString = "Microsoft.ACE.OLEDB.12.0"
                    ConnectionString = "Provider=" & ProviderString & ";Data Source=" & m_DatabaseName
                Case DBProviderTypes.ODBC
                    ' Here m_DatabaseName is used as the DSN name.
                    ConnectionString = "Provider=MSDASQL; DSN=" & m_DatabaseName
                Case DBProviderTypes.Oracle
                    ' A name containing any of these keywords, in any case, is treated as a
                    ' complete descriptor or connection string and passed through verbatim, with
                    ' no user or password fields added.
                    If m_DatabaseName.ToUpper().Contains("(SERVICE_NAME") Or m_DatabaseName.ToUpper().Contains("PORT=") Or m_DatabaseName.ToUpper().Contains("ADDRESS_LIST") Or m_DatabaseName.ToUpper().Contains("PROTOCOL=") Or m_DatabaseName.ToUpper().Contains("(DESCRIPTION") Or m_DatabaseName.ToUpper().Contains("DATA SOURCE=") Then
                        ConnectionString = m_DatabaseName
                    Else
                        ' A name with a colon, such as host:1521/ORCL, becomes the data source as
                        ' is, with a 120-second connect timeout.
                        If m_DatabaseName.ToUpper().Contains(":") Then
                            Dim ocn As New OracleConnectionStringBuilder
                            ocn.DataSource = m_DatabaseName
                            ocn.UserID = m_DBUserName
                            ocn.Password = m_DBPassword
                            ocn.ConnectionTimeout = 120
                            ConnectionString = ocn.ConnectionString
                        Else
                            ' Otherwise the data source is composed from server, port and name.
                            ' "//" is passed as the prefix unless the server is localhost or
                            ' already starts with "//": server dbhost gets "//", while //dbhost
                            ' gets "".
                            Dim SlashType As String = "//"
                            ' An empty server defaults to localhost, and this default is written
                            ' back to the field.
                            If m_DBServerName = "" Then m_DBServerName = "localhost"
                            If m_DBServerName.ToLower = "localhost" Or m_DBServerName.StartsWith("//") Then SlashType = ""
                            Dim ocn As New OracleConnectionStringBuilder
                            ocn.DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(SlashType, m_DBServerName, m_PortNumber, m_DatabaseName)
                            ' If() turns Nothing credentials into empty strings before they reach
                            ' the builder.
                            ocn.UserID = If(m_DBUserName, "")
                            ocn.Password = If(m_DBPassword, "")
                            ConnectionString = ocn.ConnectionString
                        End If
                    End If
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    ' This desktop case maps localhost to "(local)", the opposite of the SQL
                    ' Server case below, and also writes the result back to the field.
                    If m_DBServerName = "localhost" Then m_DBServerName = "(local)"
                    Dim sqllconnectionstringbuilder As New SqlConnectionStringBuilder
                    ' The port is appended after a comma only when it is set and not 1433: server
                    ' db1 with port 1500 gives "db1,1500", while 1433 or no port gives just "db1".
                    If m_PortNumber <> Nothing AndAlso m_PortNumber <> 1433 Then
                        sqllconnectionstringbuilder.DataSource = m_DBServerName & "," & m_PortNumber.ToString
                    Else
                        sqllconnectionstringbuilder.DataSource = m_DBServerName
                    End If
                    sqllconnectionstringbuilder.InitialCatalog = m_DatabaseName
                    ' With Windows authentication, the stored user name and password are not put
                    ' into the string.
                    If m_UseWinNTAuthentication = True Then
                        sqllconnectionstringbuilder.IntegratedSecurity = True
                    Else
                        sqllconnectionstringbuilder.IntegratedSecurity = False
                        sqllconnectionstringbuilder.UserID = m_DBUserName
                        sqllconnectionstringbuilder.Password = m_DBPassword
                    End If
                    ' The flag can only turn certificate trust on; when it is off, the builder's
                    ' default is left in place.
                    If m_TrustServerCertificate Then
                        sqllconnectionstringbuilder.TrustServerCertificate = True
                    End If
                    sqllconnectionstringbuilder.ConnectTimeout = 30
                    ConnectionString = sqllconnectionstringbuilder.ConnectionString
                Case DBProviderTypes.SQLServer
                    ' Apart from this server-name mapping, the construction matches the desktop
                    ' case above.
                    If m_DBServerName = "(local)" Then m_DBServerName = "localhost"
                    Dim sqllconnectionstringbuilder As New SqlConnectionStringBuilder
                    If m_PortNumber <> Nothing AndAlso m_PortNumber <> 1433 Then
                        sqllconnectionstringbuilder.DataSource = m_DBServerName & "," & m_PortNumber.ToString
                    Else
                        sqllconnectionstringbuilder.DataSource = m_DBServerName
                    End If
                    sqllconnectionstringbuilder.InitialCatalog = m_DatabaseName
                    If m_UseWinNTAuthentication = True Then
                        sqllconnectionstringbuilder.IntegratedSecurity = True
                    Else
                        sqllconnectionstringbuilder.IntegratedSecurity = False
                        sqllconnectionstringbuilder.UserID = m_DBUserName
                        sqllconnectionstringbuilder.Password = m_DBPassword
                    End If
                    If m_TrustServerCertificate Then
                        sqllconnectionstringbuilder.TrustServerCertificate = True
                    End If
                    sqllconnectionstringbuilder.ConnectTimeout = 30
                    ConnectionString = sqllconnectionstringbuilder.ConnectionString
                Case Else
                    ConnectionString = ""
            End Select
            If FENREVELLogs.m_LogTransactionsReadDB Then
                Dim LogConnectionString As String = ConnectionString
                ' The escaped form is replaced first because the MySQL string holds the password
                ' with quotes doubled; the raw form covers strings from the builders. For a'b, the
                ' raw text does not occur inside a''b, so both replacements are needed.
                If m_DBPassword <> "" Then LogConnectionString = LogConnectionString.Replace(m_DBPassword.Replace("'", "''"), "********").Replace(m_DBPassword, "********")
                FENREVELLogs.LogCustomString("ReadDB" & m_Name, "StartDBConn: ConnectionString: " & LogConnectionString)
            End If
            Try
                If m_DBProvider = DBProviderTypes.mySQL Then
                    ' A new MySQL connection object is created on every call, while the SQL Server
                    ' and Oracle branches reuse an existing one.
                    m_mySQLConn = New MySqlConnection()
                    m_mySQLConn.ConnectionString = ConnectionString

                    ' Open runs on a thread-pool task. The continuation is attached before Start,
                    ' so it runs once the open ends in any state, and StartDBConn returns without
                    ' waiting.
                    Dim t As New Task(Sub() m_mySQLConn.Open())
                    t.ContinueWith(Sub(tt As Task)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           ' Do something after the connection is open.
                                           OpenComplete()
                                       Else
                                           Dim ExMsg As String
                                           ' A faulted task wraps the error in an
                                           ' AggregateException, so the inner exception carries
                                           ' the driver's message; a cancelled task has no
                                           ' exception and gets fixed text.
                                           If tt.Status = TaskStatus.Faulted Then
                                               ExMsg = tt.Exception.InnerException.Message
                                           Else
                                               ExMsg = "Unknown Exception"
                                           End If
                                           If FENREVELLogs.m_LogTransactionsReadDB Then FENREVELLogs.LogCustomString("ReadDB" & m_Name, "OpenComplete: Exception 1: " & ExMsg)
                                           If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReadDB: OpenComplete: Exception 1: " & ExMsg)
                                           ' Setting m_DataReady on failure marks the read as
                                           ' finished even though no data arrived, so anything
                                           ' polling it is not left waiting.
                                           m_DataReady = True
                                       End If
                                   End Sub)
                    t.Start()
                ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' An existing connection object is kept, and only its connection string is
                    ' replaced.
                    If m_sqlCn Is Nothing Then m_sqlCn = New Microsoft.Data.SqlClient.SqlConnection
                    m_sqlCn.ConnectionString = ConnectionString

                    ' This uses the same open-then-continue pattern as the MySQL branch;
                    ' OpenComplete runs on a pool thread, not on the caller's thread.
                    Dim t As New Task(Sub() m_sqlCn.Open())
                    t.ContinueWith(Sub(tt As Task)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           ' Do something after the connection is open.
                                           OpenComplete()
                                       Else
                                           Dim ExMsg As String
                                           If tt.Status = TaskStatus.Faulted Then
                                               ExMsg = tt.Exception.InnerException.Message
                                           Else
                                               ExMsg = "Unknown Exception"
                                           End If
                                           If FENREVELLogs.m_LogTransactionsReadDB Then FENREVELLogs.LogCustomString("ReadDB" & m_Name, "OpenComplete: Exception 1: " & ExMsg)
                                           If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReadDB: OpenComplete: Exception 1: " & ExMsg)
                                           m_DataReady = True
                                       End If
                                   End Sub)
                    t.Start()
                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                    If m_OracleConn Is Nothing Then m_OracleConn = New OracleConnection
                    ' TnsAdmin is set only when the tnsnames option is on, and before the
                    ' connection string, so a TNS alias in the data source can be looked up in
                    ' that folder at Open.
                    If m_OracleUseTNSNamesFile Then m_OracleConn.TnsAdmin = m_OracleTNSNamesFolder
                    m_OracleConn.ConnectionString = ConnectionString

                    ' This uses the same background open and continuation as the other two
                    ' providers.
                    Dim t As New Task(Sub() m_OracleConn.Open())
                    t.ContinueWith(Sub(tt As Task)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           ' Do something after the connection is open.
                                           OpenComplete()
                                       Else
                                           Dim ExMsg As String
                                           If tt.Status = TaskStatus.Faulted Then
                                               ExMsg = tt.Exception.InnerException.Message
                                           Else
                                               ExMsg = "Unknown Exception"
                                           End If
                                           If FENREVELLogs.m_LogTransactionsReadDB Then FENREVELLogs.LogCustomString("ReadDB" & m_Name, "OpenComplete: Exception 1: " & ExMsg)
                                           If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReadDB: OpenComplete: Exception 1: " & ExMsg)
                                           m_DataReady = True
                                       End If
                                   End Sub)
                    t.Start()

                End If

            Catch ex As Exception
                ' Errors from creating the connection or assigning the connection string end the
                ' call here. Only errors raised while building the string reach
                ' the outer handler.
                If FENREVELLogs.m_LogTransactionsReadDB Then FENREVELLogs.LogCustomString("ReadDB" & m_Name, "StartDBConn: Exception: " & ex.Message)
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReadDB: StartDBConn: Exception: " & ex.Message)
                ' As in the continuations, a failure is signalled through m_DataReady before the
                ' method leaves.
                m_DataReady = True
                Exit Sub
            End Try
        Catch ex As Exception
            ' This handler only logs; it does not set m_DataReady.
            If FENREVELLogs.m_LogTransactionsReadDB Then FENREVELLogs.LogCustomString("ReadDB" & m_Name, "StartDBConn: Main Exception: " & ex.Message)
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ClassReadDB: StartDBConn: Main Exception: " & ex.Message)
        End Try


    End Sub

End Class
