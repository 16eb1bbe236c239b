' Builds the two command messages this recipe class places on DataToSendQueue. StartDBConn turns
' the provider settings into a connection string and packs it, with every other connection
' setting, into an "OpenConnection" message. ReadValues packs either stored-procedure parameters
' or a generated SELECT statement into a "ReadValues" message. Each method enqueues a command name
' and then one object array while holding the queue lock, and sets the three pending-data flags
' after releasing it. StartDBConn sets m_NeedsClientReset, and the next ReadValues consumes it.
' Both methods catch all exceptions, raise a numbered system error, and log one recovery message
' when a later call succeeds.
Imports System.Data.SqlClient

Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable

#Region "Private Members"

#End Region

    ''' <summary>
    ''' Opens nothing itself; it only queues a description of the connection. Rewrites made here to
    ''' m_DBServerName and m_DatabaseName (localhost and (local) swaps, the empty-server default,
    ''' the Oracle host-suffix override) are stored in the fields and are also the values sent in
    ''' the message.
    ''' </summary>
    Private Sub StartDBConn()
        Try

            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "StartDBConn")
            ' Setting m_NeedsClientReset guarantees that the next ReadValues call sets
            ' m_NeedsContinuousTagsSet and then clears the reset flag, whatever the execution
            ' type.
            m_NeedsClientReset = True
            m_NeedsContinuousTagsSet = True

            ' Set before the string is built; nothing in this method moves the state past Pending.
            RecipeConn_ConnectionState = ConnectionStateTypes.Pending
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "StartDBConn: Connection set to Pending.")
            ' Integrated authentication on Linux with either SQL Server provider is only reported:
            ' the flag is set and logged, but the method still builds and queues the connection.
            ' The Else branch logs "Log In correctly specified" once, on the first later call that
            ' passes, and clears the flag.
            If LinuxOS And m_UseWinNTAuthentication And (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                m_SystemErrorLinux01 = True
                LogSystemErrorWithStack(0, True, "Recipe", Me.m_Name, "Linux", 1, "Windows Authentication cannot be used on Linux", False, False, "", New StackFrame(0, True))
                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "Windows Authentication cannot be used on Linux.")
            Else
                If m_SystemErrorLinux01 Then
                    m_SystemErrorLinux01 = False
                    LogSystemError(0, False, "Recipe", Me.m_Name, "Linux", 1, "Log In correctly specified.", False, False, "")
                End If
            End If

            ' Stays empty for providers without a case below, such as Cassandra, MongoDB or
            ' PostgreSQL; their message then carries only the separate fields (ports, URL, keys,
            ' InfluxDB settings).
            Dim connStr As String = ""
            Select Case Me.m_DBProvider
                Case DBProviderTypes.mySQL
                    ' The swap here goes from "(local)" to "localhost", the reverse of the
                    ' SQLServerDesktop_MDSE case, and it is stored back in the field.
                    If Me.m_DBServerName = "(local)" Then
                        Me.m_DBServerName = "localhost"
                    End If

                    connStr = "server='" & Me.m_DBServerName & "';"

                    ' User and password are wrapped in single quotes, so embedded quotes are
                    ' doubled: ab'c becomes user id='ab''c'.
                    If Me.m_DBUserName <> "" Then
                        connStr = connStr & " user id='" & Me.m_DBUserName.Replace("'", "''") & "';"
                    End If
                    If Me.m_DBPassword <> "" Then
                        connStr = connStr & " password='" & Me.m_DBPassword.Replace("'", "''") & "';"
                    End If
                    ' For a numeric field, comparing with Nothing means comparing with 0, so the
                    ' port key is written only when a nonzero port is set.
                    If Me.m_mySQLPort <> Nothing Then
                        connStr = connStr & " port=" & Me.m_mySQLPort.ToString & ";"
                    End If
                    ' The database name is lowercased both here and in valuesToSend(4) for this
                    ' provider, so the two values agree.
                    connStr = connStr & " database='" & Me.m_DatabaseName.ToLower() & "';"
                    connStr = connStr & " pooling=false;"
                    ' Only these three modes add an SslMode key; any other value leaves the key
                    ' out.
                    Select Case m_MySQLSSLMode
                        Case ClassOASProperties.MySQLSSLModes.None
                            connStr &= " SslMode=Disabled;"
                        Case ClassOASProperties.MySQLSSLModes.Preferred
                            connStr &= " SslMode=Preferred;"
                        Case ClassOASProperties.MySQLSSLModes.Required
                            connStr &= " SslMode=Required;"
                    End Select
                Case DBProviderTypes.MSAccess
                    ' The file extension picks the OLE DB provider: a name ending in .accdb, in
                    ' any case, uses ACE 12.0, and every other name uses Jet 4.0.
                    Dim DBProviderString As String = "Microsoft.Jet.OLEDB.4.0"
                    If (Me.m_DatabaseName.ToUpper.EndsWith(".ACCDB")) Then
                        DBProviderString = "Microsoft.ACE.OLEDB.12.0"
                    End If

                    ' Credentials are written when either the user or the password is set. Unlike
                    ' the mySQL case, the values are inserted without quotes.
                    If Me.m_DBUserName <> "" Or Me.m_DBPassword <> "" Then
                        connStr = "Provider=" & DBProviderString & ";Data Source=" & Me.m_DatabaseName & ";User ID=" & Me.m_DBUserName & ";Password=" & Me.m_DBPassword & ";Mode=Share Deny None;Jet OLEDB:Database Locking Mode=1"
                    Else
                        connStr = "Provider=" & DBProviderString & ";Data Source=" & Me.m_DatabaseName & ";Mode=Share Deny None;Jet OLEDB:Database Locking Mode=1"
                    End If

                Case DBProviderTypes.ODBC

                    ' The database name is used as the DSN name.
                    connStr = "Provider=MSDASQL; DSN=" & Me.m_DatabaseName

                Case DBProviderTypes.Oracle

                    ' For a server name ending in this host suffix, the database name is forced to
                    ' "DATABASE" and stored in the field. Every later branch and the message then
                    ' use that value.
                    If Me.m_DBServerName.ToLower.EndsWith("amazonaws.com") Then
                        'Amazon Oracle RDS
                        m_DatabaseName = "DATABASE"
                    End If

                    ' Three shapes are handled. Text containing descriptor keywords such as
                    ' (DESCRIPTION or DATA SOURCE= is used verbatim as the whole connection
                    ' string. Text containing a colon, such as host:port/service, becomes the
                    ' builder's DataSource with a 120-second timeout. Anything else is combined
                    ' with the server and port.
                    If Me.m_DatabaseName.ToUpper.Contains("(SERVICE_NAME") Or Me.m_DatabaseName.ToUpper.Contains("PORT=") Or Me.m_DatabaseName.ToUpper.Contains("ADDRESS_LIST") Or Me.m_DatabaseName.ToUpper.Contains("PROTOCOL=") Or Me.m_DatabaseName.ToUpper.Contains("(DESCRIPTION") Or Me.m_DatabaseName.ToUpper.Contains("DATA SOURCE=") Then
                        ' Value looks like the whole connection string
                        connStr = Me.m_DatabaseName
                    ElseIf (Me.m_DatabaseName.ToUpper.Contains(":")) Then
                        Dim builder = New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                            .DataSource = m_DatabaseName,
                            .UserID = m_DBUserName,
                            .Password = m_DBPassword,
                            .ConnectionTimeout = 120
                        }
                        connStr = builder.ConnectionString
                    Else
                        ' The "//" prefix is dropped when the server is localhost, in any case, or
                        ' already starts with "//". An empty server name is first replaced by
                        ' localhost, and that change persists in the field.
                        Dim DBDoubleBackSlashes As String = "//"
                        ' if servername = localhost or server name starts with // then do not add //
                        If Me.m_DBServerName = "" Then Me.m_DBServerName = "localhost"
                        If Me.m_DBServerName.ToLower = "localhost" Or Me.m_DBServerName.StartsWith("//") Then
                            DBDoubleBackSlashes = ""
                        End If
                        ' If(x, "") hands the builder empty strings instead of Nothing for missing
                        ' credentials.
                        Dim builder = New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder With {
                            .DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(DBDoubleBackSlashes, Me.m_DBServerName, Me.m_OraclePort, Me.m_DatabaseName),
                            .UserID = If(Me.m_DBUserName, ""),
                            .Password = If(Me.m_DBPassword, "")
                        }
                        connStr = builder.ConnectionString
                    End If

                ' The reverse of the SQLServer case: "localhost" is rewritten to "(local)".
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    If Me.m_DBServerName = "localhost" Then
                        Me.m_DBServerName = "(local)"
                    End If

                    Dim SqlConnectionStringBuilder = New SqlConnectionStringBuilder

                    ' The port is appended after a comma only when it is nonzero and not 1433.
                    ' Server db1 with port 1450 gives "db1,1450"; port 1433 or 0 gives "db1".
                    If Me.m_SQLServerPort <> Nothing AndAlso Me.m_SQLServerPort <> 1433 Then
                        SqlConnectionStringBuilder.DataSource = Me.m_DBServerName & "," & Me.m_SQLServerPort.ToString
                    Else
                        SqlConnectionStringBuilder.DataSource = Me.m_DBServerName
                    End If

                    'Microsoft SQLServer
                    SqlConnectionStringBuilder.InitialCatalog = Me.m_DatabaseName
                    ' With integrated security the stored user name and password are not written
                    ' to the string.
                    If m_UseWinNTAuthentication Then
                        SqlConnectionStringBuilder.IntegratedSecurity = True
                    Else
                        SqlConnectionStringBuilder.IntegratedSecurity = False
                        SqlConnectionStringBuilder.UserID = Me.m_DBUserName
                        SqlConnectionStringBuilder.Password = Me.m_DBPassword
                    End If
                    ' When the option is off, the builder default is left in place rather than set
                    ' explicitly.
                    If m_TrustServerCertificate Then SqlConnectionStringBuilder.TrustServerCertificate = True
                    SqlConnectionStringBuilder.ConnectTimeout = m_ConnectTimeout
                    connStr = SqlConnectionStringBuilder.ConnectionString

                ' Same construction as the desktop case, except that "(local)" is rewritten to
                ' "localhost".
                Case DBProviderTypes.SQLServer
                    If Me.m_DBServerName = "(local)" Then
                        Me.m_DBServerName = "localhost"
                    End If

                    Dim SqlConnectionStringBuilder = New SqlConnectionStringBuilder

                    If Me.m_SQLServerPort <> Nothing AndAlso Me.m_SQLServerPort <> 1433 Then
                        SqlConnectionStringBuilder.DataSource = Me.m_DBServerName & "," & Me.m_SQLServerPort.ToString
                    Else
                        SqlConnectionStringBuilder.DataSource = Me.m_DBServerName
                    End If

                    'Microsoft SQLServer
                    SqlConnectionStringBuilder.InitialCatalog = Me.m_DatabaseName
                    If m_UseWinNTAuthentication Then
                        SqlConnectionStringBuilder.IntegratedSecurity = True
                    Else
                        SqlConnectionStringBuilder.IntegratedSecurity = False
                        SqlConnectionStringBuilder.UserID = Me.m_DBUserName
                        SqlConnectionStringBuilder.Password = Me.m_DBPassword
                    End If
                    If m_TrustServerCertificate Then SqlConnectionStringBuilder.TrustServerCertificate = True
                    SqlConnectionStringBuilder.ConnectTimeout = m_ConnectTimeout
                    connStr = SqlConnectionStringBuilder.ConnectionString
            End Select

            ' Masks the password in the logged string. The quote-doubled form is replaced first
            ' because the mySQL string holds it that way: for password a'b, "a''b" becomes "****"
            ' before the raw "a'b" is tried. With an empty password the string is logged
            ' unchanged.
            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "StartDBConn: ConnectionString: " & If(Me.m_DBPassword <> "", connStr.Replace(Me.m_DBPassword.Replace("'", "''"), "****").Replace(Me.m_DBPassword, "****"), connStr))

            ' The command name and its value array are enqueued under one lock, so another writer
            ' cannot slip an entry between the pair.
            SyncLock Me.DataToSendQueue
                Me.DataToSendQueue.Enqueue("OpenConnection")
                ' 43 slots, indexes 0 to 42. Indexes 17 to 20 are not assigned and stay Nothing.
                ' The array is read by position, so no index may shift.
                Dim valuesToSend(42) As Object
                valuesToSend(0) = Me.m_Name
                valuesToSend(1) = connStr
                valuesToSend(2) = CInt(Me.m_DBProvider)
                valuesToSend(3) = Me.m_DBServerName
                ' Cassandra gets both its database and table names lowercased, mySQL only its
                ' database name, and all other providers send both names as stored.
                If Me.m_DBProvider = DBProviderTypes.Cassandra Then
                    valuesToSend(4) = Me.m_DatabaseName.ToLower
                    valuesToSend(5) = Me.m_TableNameCompleteFinal.ToLower
                Else
                    If Me.m_DBProvider = DBProviderTypes.mySQL Then
                        valuesToSend(4) = Me.m_DatabaseName.ToLower
                    Else
                        ' Repeats the host-suffix override, so the database name sent matches the
                        ' one in the connection string.
                        If Me.m_DBProvider = DBProviderTypes.Oracle Then
                            If Me.m_DBServerName.ToLower.EndsWith("amazonaws.com") Then
                                'Amazon Oracle RDS
                                m_DatabaseName = "DATABASE"
                            End If
                        End If
                        valuesToSend(4) = Me.m_DatabaseName
                    End If
                    valuesToSend(5) = Me.m_TableNameCompleteFinal
                End If

                ' Merges the working fields, in order and duplicates included, with the tag-name
                ' fields whose names are not already present, compared case-insensitively. Working
                ' {Temp, Press} plus tag fields {TEMP, Level} gives Temp, Press, Level.
                Dim dbFld As ClassDBField
                Dim combinedColl As New List(Of Object)
                Dim collNames As New Dictionary(Of String, Object)
                For Each dbFld In Me.m_WorkingDBFieldsArray
                    If Not collNames.ContainsKey(dbFld.DBFieldName.ToUpper) Then
                        collNames.Add(dbFld.DBFieldName.ToUpper, dbFld.DBFieldName)
                    End If
                Next
                combinedColl.AddRange(Me.m_WorkingDBFieldsArray)
                For Each dbFld In Me.m_DBFieldsForTagNames
                    If Not collNames.ContainsKey(dbFld.DBFieldName.ToUpper) Then
                        collNames.Add(dbFld.DBFieldName.ToUpper, dbFld.DBFieldName)
                        combinedColl.Add(dbFld)
                    End If
                Next

                ' Three parallel arrays: entry i of the names, types and text lengths always
                ' describes the same field of combinedColl.
                Dim tmpDBFieldsArray(combinedColl.Count - 1) As String
                Dim tmpDBTypesArray(combinedColl.Count - 1) As Integer
                Dim tmpDBLengthArray(combinedColl.Count - 1) As Integer
                Dim i As Integer
                For i = 0 To combinedColl.Count - 1
                    dbFld = combinedColl(i)
                    tmpDBFieldsArray(i) = dbFld.DBFieldName
                    tmpDBTypesArray(i) = CInt(dbFld.DataType)
                    tmpDBLengthArray(i) = dbFld.TextLength
                Next
                valuesToSend(6) = tmpDBFieldsArray
                valuesToSend(7) = tmpDBTypesArray
                valuesToSend(8) = Me.m_DBUserName
                valuesToSend(9) = Me.m_DBPassword
                valuesToSend(10) = Me.m_KeepDBConnectionOpen

                ' The open counter wraps instead of overflowing: at Integer.MaxValue it becomes 1,
                ' otherwise 5 becomes 6. A value of 0 is therefore never sent after the first
                ' call.
                If Me.m_OpenIndex >= Integer.MaxValue Then
                    Me.m_OpenIndex = 1
                Else
                    Me.m_OpenIndex += 1
                End If
                valuesToSend(11) = Me.m_OpenIndex

                ' All three of these ports are always sent. Index 15 below carries the port for
                ' the active provider.
                valuesToSend(12) = Me.m_MongoDBPort
                valuesToSend(13) = Me.m_CassandraPort
                valuesToSend(14) = Me.m_PostgreSQLPort
                Dim PortToUse As Integer = 0
                ' Providers not listed here, such as MSAccess, ODBC, SQLite and Firebase, send
                ' port 0.
                Select Case Me.m_DBProvider
                    Case DBProviderTypes.Cassandra
                        PortToUse = Me.m_CassandraPort
                    Case DBProviderTypes.MongoDB
                        PortToUse = Me.m_MongoDBPort
                    Case DBProviderTypes.mySQL
                        PortToUse = Me.m_mySQLPort
                    Case DBProviderTypes.Oracle
                        PortToUse = Me.m_OraclePort
                    Case DBProviderTypes.PostgreSQL
                        PortToUse = Me.m_PostgreSQLPort
                    Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                        PortToUse = Me.m_SQLServerPort
                    Case DBProviderTypes.MariaDB
                        PortToUse = Me.m_MariaDBPort
                    Case DBProviderTypes.InfluxDB
                        PortToUse = Me.m_InfluxDBPort
                    Case DBProviderTypes.Redshift
                        PortToUse = Me.m_RedshiftPort
                    Case Else
                        'Shut down warning when compiling
                End Select
                valuesToSend(15) = PortToUse
                valuesToSend(16) = Me.m_UseStoredProcedure
                ' The text lengths travel at index 21, apart from the names and types at indexes 6
                ' and 7, but they are in the same order.
                valuesToSend(21) = tmpDBLengthArray
                valuesToSend(22) = Me.m_OracleUseTNSNamesFile
                valuesToSend(23) = Me.m_OracleTNSNamesFolder
                valuesToSend(24) = Me.m_Url
                valuesToSend(25) = Me.m_SecretKey
                valuesToSend(26) = Me.m_AmazonRegion
                valuesToSend(27) = Me.m_Cluster
                valuesToSend(28) = Me.m_AccessKey
                valuesToSend(29) = Me.m_SkipNullDBValues
                valuesToSend(30) = Me.m_MongoDBSrv
                valuesToSend(31) = Me.m_EnableSSL
                valuesToSend(32) = Me.m_SSLCertificate
                valuesToSend(33) = Me.m_SSLKey
                valuesToSend(34) = Me.m_UseWinNTAuthentication
                valuesToSend(35) = Me.m_TrustServerCertificate
                valuesToSend(36) = Me.m_ConnectTimeout
                valuesToSend(37) = Me.m_CommandTimeout
                'Influx Specific
                valuesToSend(38) = Me.m_InfluxDBVersion.ToString
                valuesToSend(39) = Me.m_InfluxDBUrl
                valuesToSend(40) = Me.m_InfluxDBBucket
                valuesToSend(41) = Me.m_InfluxDBOrg
                valuesToSend(42) = Me.m_InfluxDBToken
                Me.DataToSendQueue.Enqueue(valuesToSend)

            End SyncLock
            ' The flags are set only after the lock is released, so the complete pair is already
            ' queued when any flag reads True.
            Me.NewDataAvialble = True
            NewRecipeDataToSend_45 = True
            NewRecipeDataToSend_Local = True

            ' Error 53 is logged once on failure, and its recovery is logged once here, on the
            ' first later call that succeeds.
            If m_SystemError53 Then
                m_SystemError53 = False
                LogSystemError(0, False, "Recipe", m_Name, "StartDBConn", 53, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' On failure the pending-data flags are not set by this call.
            m_SystemError53 = True
            LogSystemErrorWithStack(0, True, "Recipe", Me.m_Name, "StartDBConn", 53, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Builds the read request for the current recipe type and queues it; the statement is executed
    ''' elsewhere. Field ReadIndex values assigned here give each field's position in the selected
    ''' column list. A Queued type with an unsupported setup stops before anything is queued.
    ''' </summary>
    Private Sub ReadValues()
        Dim dbFld As ClassDBField
        Dim dbFldType As ClassOASProperties.DataTypeDBTypes
        Try

            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "ReadValues")
            ' VB binds Not after "=" and And before Or, so this reads (not Continuous and not
            ' keep-open) or reset needed. The first call after StartDBConn therefore always takes
            ' this branch.
            If Not Me.m_ExecutionType = ExecutionTypes.Continuous And Not m_KeepDBConnectionOpen Or Me.m_NeedsClientReset Then
                m_NeedsContinuousTagsSet = True
                m_NeedsClientReset = False
            End If

            Dim strReadCmd As String = ""
            Dim colTableFieldsAndTypes As New List(Of TableColumn)
            Dim first As Boolean = True

            ' The tag collection is emptied before every read and is rebuilt from this read's
            ' results.
            SyncLock Me.m_colTags
                Me.m_colTags.Clear()
            End SyncLock

            ' A bound of -1 gives zero-length arrays, so the non-procedure path sends empty arrays
            ' rather than Nothing at indexes 6 to 9.
            Dim WorkingDBFieldsArray(-1) As String
            Dim WorkingDBTypesArray(-1) As Integer
            Dim WorkingValuesArray(-1) As Object
            Dim WorkingDBLengthArray(-1) As Integer
            ' Stored procedures skip SQL generation: the parameter names, types, lengths and
            ' values are sent as four parallel arrays, and strReadCmd stays empty.
            If Me.m_UseStoredProcedure Then

                ReDim WorkingDBFieldsArray(Me.m_WorkingSPInputParametersArray.GetLength(0) - 1)
                ReDim WorkingDBTypesArray(Me.m_WorkingSPInputParametersArray.GetLength(0) - 1)
                ReDim WorkingValuesArray(Me.m_WorkingSPInputParametersArray.GetLength(0) - 1)
                ReDim WorkingDBLengthArray(Me.m_WorkingSPInputParametersArray.GetLength(0) - 1)
                ' The lock keeps the input values from changing while they are copied. Each
                ' parameter takes its value from the entry keyed by its first tag name. A
                ' parameter with no tags or no stored value is sent as Nothing.
                SyncLock Me.m_SPInputValues
                    For i As Integer = 0 To Me.m_WorkingSPInputParametersArray.GetLength(0) - 1
                        dbFld = Me.m_WorkingSPInputParametersArray(i)
                        WorkingDBFieldsArray(i) = dbFld.DBFieldName
                        WorkingDBTypesArray(i) = CInt(dbFld.DataType)
                        WorkingDBLengthArray(i) = dbFld.TextLength
                        Dim TagName As String = ""
                        If dbFld.Tags.GetLength(0) > 0 Then
                            TagName = dbFld.Tags(0)
                        End If
                        If TagName <> "" Then
                            If Me.m_SPInputValues.ContainsKey(TagName) Then
                                WorkingValuesArray(i) = Me.m_SPInputValues(TagName)
                            End If
                        End If
                    Next
                End SyncLock
            Else
                ' A query that starts with SELECT, in any case, replaces all generated SQL and
                ' skips the row limit added below.
                If Me.m_QueryStringToUse IsNot Nothing AndAlso Me.m_QueryStringToUse.ToUpper.StartsWith("SELECT") Then
                    strReadCmd = Me.m_QueryStringToUse
                Else
                    Dim bolLimit1Needed As Boolean = False
                    If m_SystemError54 Then
                        m_SystemError54 = False
                        LogSystemError(0, False, "Recipe", m_Name, "Read Values", 54, "Name: " & Me.m_Name & " Starting Read.", False, False, "")
                    End If

                    strReadCmd = "SELECT "
                    ' Each of the three OEM codes selects every column from the table. An OEM code
                    ' not listed leaves the command as just "SELECT ".
                    Select Case Me.m_RecipeType
                        Case RecipeTypes.OEM
                            If Me.m_OEMCode = "VisionarySchedule" Then
                                strReadCmd &= "*"
                                strReadCmd &= " FROM " & Me.m_TableNameComplete
                                strReadCmd &= " WHERE ReadyForDownload = 1 ORDER BY ExecuteOrder"
                            End If
                            If Me.m_OEMCode = "VisionaryMasterControlParameters" Then
                                strReadCmd &= "*"
                                strReadCmd &= " FROM " & Me.m_TableNameComplete
                                strReadCmd &= " ORDER BY StreamNumber"
                            End If
                            If Me.m_OEMCode = "VisionaryPIDSettings" Then
                                strReadCmd &= "*"
                                strReadCmd &= " FROM " & Me.m_TableNameComplete
                                strReadCmd &= " ORDER BY StreamNumber"
                            End If
                        Case RecipeTypes.MultipleRecords, RecipeTypes.QueuedMultipleRecord
                            ' Multiple-record recipes read name/value row pairs. The name column
                            ' is typed as string and the value column as double, and both cleaned
                            ' names go into the column list and the SELECT.
                            colTableFieldsAndTypes.Add(New TableColumn(OASDataLog.CleanDBFieldName(Me.m_TagNameField, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete), Me.m_TagNameField, ClassOASProperties.DataTypeDBTypes.StringData, False, Nothing))
                            colTableFieldsAndTypes.Add(New TableColumn(OASDataLog.CleanDBFieldName(Me.m_TagValueField, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete), Me.m_TagValueField, ClassOASProperties.DataTypeDBTypes.DoubleFloatData, False, Nothing))
                            strReadCmd &= OASDataLog.CleanDBFieldName(Me.m_TagNameField, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete) & ", " & OASDataLog.CleanDBFieldName(Me.m_TagValueField, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete)
                            strReadCmd &= " FROM " & Me.m_TableNameCompleteFinal
                        Case Else
                            Dim tmpSQLFields As String = ""
                            Dim bolGroupFunctionUsed As Boolean = False
                            Dim DBFieldList As New Dictionary(Of String, Object)
                            Dim i As Integer
                            ' Each working field becomes one cleaned column name in the list, in
                            ' array order.
                            For i = 0 To Me.m_WorkingDBFieldsArray.GetLength(0) - 1
                                dbFld = Me.m_WorkingDBFieldsArray(i)
                                ' Maps the field type onto the same enum value. A type not listed
                                ' keeps the value left by the previous field, or the enum default
                                ' on the first field.
                                Select Case dbFld.DataType
                                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.BooleanData
                                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.DateTimeData
                                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.IntegerData
                                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.LongInteger
                                    Case ClassOASProperties.DataTypeDBTypes.NChar
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.NChar
                                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.NVarchar
                                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.SByteInteger
                                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.ShortInteger
                                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                    Case ClassOASProperties.DataTypeDBTypes.StringData
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.StringData
                                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                                        dbFldType = ClassOASProperties.DataTypeDBTypes.Varchar
                                End Select
                                Dim tmpStr As String = OASDataLog.CleanDBFieldName(dbFld.DBFieldName, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete)
                                colTableFieldsAndTypes.Add(New TableColumn(OASDataLog.CleanDBFieldName(dbFld.DBFieldName, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete), dbFld.DBFieldName, dbFldType, False, Nothing))
                                ' ReadIndex records the column position used to match results back
                                ' to this field. The value and quality are cleared so that stale
                                ' results do not survive a failed read.
                                dbFld.ReadIndex = i
                                dbFld.ReadValue = Nothing
                                dbFld.ReadValueQuality = False
                                If first Then
                                    first = False
                                Else
                                    tmpSQLFields &= ", "
                                End If
                                ' Any aggregate such as AVG( or COUNT( marks the query as grouped.
                                ' A grouped query is not given TOP 1, LIMIT 1 or ROWNUM below.
                                If Not bolGroupFunctionUsed Then
                                    If dbFld.DBFieldName.ToUpper.StartsWith("AVG(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("MIN(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("MAX(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("SUM(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("COUNT(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("STDEV(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("STDEVP(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("VAR(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("VARP(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("COUNT_BIG(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("GROUPING(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("GROUPING_ID(") Or _
                                        dbFld.DBFieldName.ToUpper.StartsWith("CHECKSUM_AGG(") Then
                                        bolGroupFunctionUsed = True
                                    End If
                                End If
                                ' Keys are uppercase cleaned names mapped to their column index.
                                ' When the same name repeats, the first position is kept.
                                If Not DBFieldList.ContainsKey(tmpStr.ToUpper) Then
                                    DBFieldList.Add(tmpStr.ToUpper, i)
                                End If
                                tmpSQLFields &= tmpStr
                            Next
                            ' After the For loop, i equals the working-field count, so tag-name
                            ' fields not already selected get the next positions. With 3 working
                            ' fields, the first new tag field gets ReadIndex 3 and the next gets
                            ' 4. Lookup uses the raw uppercase name, and new fields are appended
                            ' uncleaned.
                            For Each dbFld In Me.m_DBFieldsForTagNames
                                If DBFieldList.ContainsKey(dbFld.DBFieldName.ToUpper) Then
                                    dbFld.ReadIndex = DBFieldList(dbFld.DBFieldName.ToUpper)
                                Else
                                    dbFld.ReadIndex = i
                                    If Not DBFieldList.ContainsKey(dbFld.DBFieldName.ToUpper) Then
                                        DBFieldList.Add(dbFld.DBFieldName.ToUpper, i)
                                    End If
                                    If first Then
                                        first = False
                                    Else
                                        tmpSQLFields &= ", "
                                    End If
                                    tmpSQLFields &= dbFld.DBFieldName
                                    i += 1
                                End If
                                dbFld.ReadValue = Nothing
                                dbFld.ReadValueQuality = False
                                ' Any tag-name field, matched or not, turns off the single-row
                                ' limit, since several rows may be needed.
                                bolGroupFunctionUsed = True
                            Next
                            ' Tag-name rows likewise turn off the single-row limit.
                            If Me.m_DBRowsForTagNames.Length > 0 Then
                                bolGroupFunctionUsed = True
                            End If
                            ' TOP 1 has to sit directly after "SELECT ", so it is added here for
                            ' Access and both SQL Server providers. The other providers get their
                            ' limit at the end.
                            If Not bolGroupFunctionUsed Then
                                bolLimit1Needed = True
                                Select Case Me.m_DBProvider
                                    Case DBProviderTypes.MSAccess, DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
                                        strReadCmd &= "TOP 1 "
                                End Select
                            End If
                            strReadCmd &= tmpSQLFields
                            strReadCmd &= " FROM " & Me.m_TableNameCompleteFinal
                    End Select
                    ' Here the query text does not start with SELECT, so it is appended as a
                    ' suffix, such as a WHERE or ORDER BY clause. Nothing compares equal to "" in
                    ' VB, so a missing query adds nothing.
                    If Me.m_QueryStringToUse <> "" Then
                        If Me.m_QueryStringToUse.ToUpper.StartsWith("SELECT") Then
                            strReadCmd = Me.m_QueryStringToUse
                        Else
                            strReadCmd &= " " & Me.m_QueryStringToUse
                        End If

                    End If
                    ' LIMIT 1 is appended only when the text lacks " LIMIT ", so a limit written
                    ' in the suffix is kept.
                    If bolLimit1Needed Then
                        Select Case Me.m_DBProvider
                            Case DBProviderTypes.mySQL, DBProviderTypes.MongoDB, DBProviderTypes.Cassandra, DBProviderTypes.PostgreSQL, DBProviderTypes.MariaDB, DBProviderTypes.SQLite, DBProviderTypes.InfluxDB, DBProviderTypes.Redshift, DBProviderTypes.Firebase
                                If Not strReadCmd.ToUpper.Contains(" LIMIT ") Then
                                    strReadCmd &= " LIMIT 1"
                                End If
                            ' ROWNUM is spliced in just after the first WHERE. "SELECT A FROM T
                            ' WHERE B=2" becomes "SELECT A FROM T WHERE ROWNUM = 1 AND B=2"; with
                            ' no WHERE, " WHERE ROWNUM = 1" is appended.
                            Case DBProviderTypes.Oracle
                                If Not strReadCmd.ToUpper.Contains(" ROWNUM") Then
                                    If strReadCmd.ToUpper.Contains("WHERE") Then
                                        strReadCmd = strReadCmd.Insert(strReadCmd.IndexOf("WHERE", StringComparison.OrdinalIgnoreCase) + 5, " ROWNUM = 1 AND")
                                    Else
                                        strReadCmd &= " WHERE ROWNUM = 1"
                                    End If
                                End If
                        End Select
                    End If

                End If

                ' Queued types are checked only on this non-procedure path. On failure,
                ' SetFailure(1) runs and the method returns without queuing anything or setting
                ' any flag.
                If Me.m_RecipeType = RecipeTypes.Queued Or Me.m_RecipeType = RecipeTypes.QueuedMultipleRecord Then
                    If Me.m_DBProvider = DBProviderTypes.Firebase Then
                        m_SystemError69 = True
                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Read Values", 69, "Firebase does not support Queued type.", False, False, "", New StackFrame(0, True))
                        SetFailure(1)
                        Exit Sub
                    End If
                    ' The check is a plain substring test on the final command. An ORDER BY
                    ' anywhere in the text, including in the suffix, satisfies it.
                    If Not Me.AllowDeleteWithoutOrderBy AndAlso Not strReadCmd.ToUpper.Contains("ORDER BY") Then
                        m_SystemError69 = True
                        LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Read Values", 69, "Query statement does not contain ORDER BY and Allow Delete Without ORDER BY property is False." & vbCrLf &
                                                         "Queued type requires ORDER BY to sort in order or enable the property Allow Delete Without ORDER BY.", False, False, "", New StackFrame(0, True))
                        SetFailure(1)
                        Exit Sub
                    End If
                End If
                ' A query that passes clears error 69 and logs its recovery once.
                If m_SystemError69 Then
                    m_SystemError69 = False
                    LogSystemError(0, False, "Recipe", m_Name, "Read Values", 69, "Query statement is valid.", False, False, "")
                End If
                ' Keeps the user query for a later delete step. It is cleared whenever no query is
                ' set, so an old value never lingers.
                If Me.m_QueryStringToUse <> "" Then
                    Me.m_QueryStringForDelete = Me.m_QueryStringToUse
                Else
                    Me.m_QueryStringForDelete = ""
                End If
            End If
            ' The command text is logged only for these providers, and stored procedures log just
            ' a marker line.
            If m_LogRecipes AndAlso (Me.m_DBProvider = DBProviderTypes.SQLServer Or Me.m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Or Me.m_DBProvider = DBProviderTypes.mySQL Or Me.m_DBProvider = DBProviderTypes.Oracle Or Me.m_DBProvider = DBProviderTypes.ODBC) Then
                If Me.m_UseStoredProcedure Then
                    LogCustom("Recipe-" & m_Name, "Executing Stored Procedure")
                Else
                    LogCustom("Recipe-" & m_Name, "ReadValues: ReadCmdString: " & strReadCmd)
                End If
            End If

            ' Same pairing as in StartDBConn: the command name and then a 10-slot array, indexes 0
            ' to 9, enqueued under one lock.
            SyncLock Me.DataToSendQueue
                Me.DataToSendQueue.Enqueue("ReadValues")
                Dim valuesToSend(9) As Object
                valuesToSend(0) = Me.m_Name
                valuesToSend(1) = strReadCmd
                ' Sends True only for OEM recipes. The OEM code at index 3 is sent regardless.
                valuesToSend(2) = Me.m_RecipeType = RecipeTypes.OEM
                valuesToSend(3) = Me.m_OEMCode
                valuesToSend(4) = Me.m_TableNameCompleteFinal
                ' For MSAccess, index 5 stays Nothing instead of holding the column list.
                If Me.m_DBProvider <> DBProviderTypes.MSAccess Then
                    valuesToSend(5) = colTableFieldsAndTypes
                End If
                ' These four arrays are filled only on the stored-procedure path; otherwise they
                ' are empty.
                valuesToSend(6) = WorkingDBFieldsArray
                valuesToSend(7) = WorkingDBTypesArray
                valuesToSend(8) = WorkingValuesArray
                valuesToSend(9) = WorkingDBLengthArray
                Me.DataToSendQueue.Enqueue(valuesToSend)

            End SyncLock
            ' The flags are set after the lock is released, so the pair is complete before any
            ' flag is True.
            Me.NewDataAvialble = True
            NewRecipeDataToSend_45 = True
            NewRecipeDataToSend_Local = True

            ' Error 55 follows the same once-on-failure, once-on-recovery logging as error 53.
            If m_SystemError55 Then
                m_SystemError55 = False
                LogSystemError(0, False, "Recipe", m_Name, "Read Values", 55, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            m_SystemError55 = True
            LogSystemErrorWithStack(0, True, "Recipe", Me.m_Name, "Read Values", 55, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

End Class
