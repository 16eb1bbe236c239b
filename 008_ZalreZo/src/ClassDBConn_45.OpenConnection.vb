' Opens or reuses the database connection that one data-logging group writes through. It compares
' the Set values against the m_ copies stored on the last open, and returns early when nothing
' relevant has changed. Otherwise it stores the new settings, rebuilds the field-name and
' timestamp tables, and joins a connection object kept in DatabaseConnectionsHastable_45 under the
' connection number, where any instance using that number shares it. Each instance registers its
' GUID in that object's DBConnNames, and the object's state (Closed, Pending, Open, NotIntialized)
' decides whether this call connects, completes the open or backs off. Failures stamp
' m_LastTimeOpenedDBWithError, which blocks new attempts for 60 seconds, and m_InOpenConnection
' stops the method from being entered again while it runs.
Imports BrilaRel
Imports System.Security.Authentication
Imports System.Text.RegularExpressions

Partial Class ClassDBConn_45
    Inherits ClassEnumerations_45

#Region "Implementation"

    ''' <summary>
    ''' Does nothing unless parameters are set, the object is not closing and no call is already
    ''' inside. Every early Exit Sub below clears m_InOpenConnection first. The final statement
    ''' clears it after the main Try. Any new exit path must also clear it, or later calls are
    ''' ignored.
    ''' </summary>
    Private Sub OpenConnection()
        If m_ParametersAreSet = True And Not (FlagForClosing = True) And Not m_InOpenConnection = True Then
            Dim PrimaryIndexFields() As String
            ' The guard is raised before the Try, so an exception anywhere in the body still
            ' reaches the reset after the Catch.
            m_Closed = False
            m_InOpenConnection = True

            Try

                Dim NeedsNewConnection As Boolean
                Dim Field As ClassDBField_45
                Dim NewField As ClassDBField_45
                Dim LastTimeCheckNumber As Integer
                Dim PrivateConnectionString As String
                Dim CatConnectionString As String
                Dim SetConnection As Boolean

                PrivateConnectionString = ""
                CatConnectionString = ""
                ' The Set property itself is rewritten to localhost, so the stored m_ServerName
                ' and later comparisons see localhost rather than (local).
                If Me.SetDBServerName = "(local)" Then
                    Me.SetDBServerName = "localhost"
                End If
                ' Key order and separators must match the fallback string built from stored values
                ' further down, because both strings are compared with plain equality. Example:
                ' server localhost, port 5432, database logs gives
                ' Host=localhost;Port=5432;Database=logs;UserId=...;Password=...
                PrivateConnectionString = "Host=" & Me.SetDBServerName & ";Port=" & Me.SetPortNumber.ToString & ";Database=" & Me.SetDatabaseName & ";UserId=" & Me.SetDBUserName & ";Password=" & Me.SetDBPassword

                ' An existing provider object is kept when its provider name matches the one last
                ' set. If there is no object yet, or the provider changed, the old object and the
                ' shared table go to CloseReplacedProvider, and SetProvider builds a new object
                ' from the provider name.
                SetConnection = True
                If Not Me.localNoSQLDatabaseConnection Is Nothing Then
                    If Me.m_LastSetProvider = Me.SetDBProvider.ToString Then
                        SetConnection = False
                    End If
                End If
                If SetConnection = True Then
                    ClassCommon_45.CloseReplacedProvider(Me.localNoSQLDatabaseConnection, DatabaseConnectionsHastable_45)
                    Me.localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(Me.SetDBProvider.ToString)
                    Me.m_LastSetProvider = Me.SetDBProvider.ToString
                End If
                ' Name and group type are applied again on every call, including when the existing
                ' object is reused.
                Me.localNoSQLDatabaseConnection.Name = Me.SetName
                Me.localNoSQLDatabaseConnection.GroupType = "DataLog"

                ' Stored before the back-off checks, so it updates even when the call exits early
                ' below.
                Me.m_CreateAndVerifyTable = Me.SetCreateAndVerifyTable
                ' Back-off after creating a database. A stamp within the last 60 seconds ends the
                ' call with ErrorOpeningDB, and a Pending state is left unchanged. A stamp more
                ' than one second in the future, as after the clock is set back, is reset to a day
                ' ago and the call proceeds. Example: a stamp 20 s ago passes the first test,
                ' fails the second and exits; a stamp 90 s ago fails the first test and the call
                ' continues.
                If m_LastTimeCreatingDB > System.DateTime.UtcNow.AddSeconds(-60) Then
                    If m_LastTimeCreatingDB > System.DateTime.UtcNow.AddSeconds(1) Then
                        Me.m_LastTimeCreatingDB = System.DateTime.UtcNow.AddDays(-1)
                    Else
                        If Not Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                            Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                        End If
                        m_InOpenConnection = False
                        Exit Sub
                    End If
                End If

                ' Same back-off, keyed on the last failed open. The failure paths further down set
                ' this stamp, so each failure blocks reopening for about 60 seconds.
                If m_LastTimeOpenedDBWithError > System.DateTime.UtcNow.AddSeconds(-60) Then
                    If m_LastTimeOpenedDBWithError > System.DateTime.UtcNow.AddSeconds(1) Then
                        Me.m_LastTimeOpenedDBWithError = System.DateTime.UtcNow.AddDays(-1)
                    Else
                        If Not Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                            Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                        End If
                        m_InOpenConnection = False
                        Exit Sub
                    End If
                End If

                Me.m_LoggingType = Me.SetLoggingType

                NeedsNewConnection = False
                ' PrivateConnectionString holds the string built from the current settings. A
                ' stored connection string that differs from it marks the group for removal
                ' from the shared connection below.
                If Not m_ConnectionString = "" Then
                    If Not PrivateConnectionString = m_ConnectionString Then
                        NeedsNewConnection = True
                    End If
                End If
                ' Runs under the table lock. This instance's GUID is dropped from the shared
                ' object's DBConnNames. Once no names remain, the table entry itself is removed,
                ' so the registration step further down adds a new entry for this number.
                ' localNoSQLDatabaseConnection is also repointed at the shared object.
                If NeedsNewConnection = True Then
                    SyncLock DatabaseConnectionsHastable_45
                        If DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then
                            Me.localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(Me.m_DBConnectionNumber)
                            If localNoSQLDatabaseConnection.DBConnNames.ContainsKey(Me.m_InstanceGUID) Then
                                localNoSQLDatabaseConnection.DBConnNames.Remove(Me.m_InstanceGUID)
                            End If
                            If Me.localNoSQLDatabaseConnection.DBConnNames.Count < 1 Then
                                Try
                                    DatabaseConnectionsHastable_45.Remove(Me.m_DBConnectionNumber)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    End SyncLock
                End If
                ' These values are stored before the unchanged-settings test and are not part of
                ' it, so changing only them takes effect without a reconnect.
                m_DBName = Me.SetName
                Me.m_UsePrimaryIndex = Me.SetUsePrimaryIndex
                Me.m_UseGetAppLock = Me.SetUseGetAppLock
                Me.m_RemoveOldData = Me.SetRemoveOldData
                Me.m_RemoveOldDataDays = Me.SetRemoveOldDataDays
                Me.m_CreateOnlyOneRecord = Me.SetCreateOnlyOneRecord
                Me.m_UpdateFirst = Me.SetUpdateFirst
                Me.m_DoNotBufferWhenNullsAreNotAllowedInDatabase = Me.SetDoNotBufferWhenNullsAreNotAllowedInDatabase
                Me.m_DoNotBufferOnError = Me.SetDoNotBufferOnError
                Me.m_WriteDataImmediately = Me.SetWriteDataImmediately
                Me.m_DoNotBufferOnPrimaryIndexFailure = Me.SetDoNotBufferOnPrimaryIndexFailure

                ' Log lines in this method are written only when transaction logging is on and the
                ' configured group is either empty or equal to this group's name.
                If Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                    If FENREVELLogs.m_LogTransactionsDataLog = True Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                            FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Waiting for Connection Pending")
                        End If
                    End If
                End If

                ' Reuse test. The state must be Open or Pending, and every connection-relevant Set
                ' value must equal its stored copy. While Pending, the comparison with the last
                ' completed open's string, user name and password is skipped. And does not
                ' short-circuit, so every operand is evaluated. Values stored later but absent
                ' here, such as m_DateTimeFieldHighRes, m_MultipleWriteLimit or
                ' m_TimeStampOffsetHours, do not force a reopen.
                If ((Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Open Or Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending) _
                    And (PrivateConnectionString = m_ConnectionString) And (Me.SetDBUserName = Me.m_DBUserName) And (Me.SetDBPassword = Me.m_DBPassword) _
                    And (Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Or ((PrivateConnectionString = m_OpenConnectionString) And (Me.SetUserName = Me.m_OpenUserName) _
                    And (Me.SetPassword = Me.m_OpenPassword))) _
                    And (Me.m_Provider = Me.SetDBProvider) And (Me.m_ServerName = Me.SetDBServerName) And (Me.m_Database = Me.SetDatabaseName) _
                    And (Me.m_TableName = Me.SetTableName) And (Me.m_localPort = Me.SetPortNumber) And (Me.m_UseDateAndTimeField = Me.SetUseDateAndTimeField) _
                    And (Me.m_DateTimeFieldName = Me.SetDateAndTimeField) And (Me.m_EnableTransactionIDProcessing = Me.SetEnableTransactionIDProcessing) _
                    And (Me.m_InfluxDBIndexedFieldsAsString = Me.SetInfluxDBIndexedFields) And (Me.m_InfluxDBRetentionTime = Me.SetInfluxDBRetentionTime) _
                    And (Me.m_InfluxDBVersion = Me.SetInfluxDBVersion) And (Me.m_InfluxDBBucket = Me.SetInfluxDBBucket) And (Me.m_InfluxDBOrg = Me.SetInfluxDBOrg) _
                    And (Me.m_InfluxDBUrl = Me.SetInfluxDBUrl) And (Me.m_InfluxDBToken = Me.SetInfluxDBToken) And (m_Cluster = SetCluster) And (m_AccessKey = SetAccessKey) _
                    And (m_SecretKey = SetSecretKey) And (m_AmazonRegion = SetAmazonRegion) And (m_Url = SetUrl) _
                    And (Me.m_UseMilliSecondFieldName = Me.SetUseMilliSecondFieldName) And (Me.m_MilliSecondFieldName = Me.SetMilliSecondFieldName) _
                    And (Me.m_UseMicroSecondFieldName = Me.SetUseMicroSecondFieldName) And (Me.m_MicroSecondFieldName = Me.SetMicroSecondFieldName) _
                    And (Me.m_UseNanoSecondFieldName = Me.SetUseNanoSecondFieldName) And (Me.m_NanoSecondFieldName = Me.SetNanoSecondFieldName) _
                    And (Me.m_MultipleWriteWithTableLock = Me.SetMultipleWriteWithTableLock) And (Me.m_MultipleWriteWithFireEvents = Me.SetMultipleWriteWithFireEvents) _
                    And (Me.m_BulkCopyBatchSize = Me.SetBulkCopyBatchSize) And (Me.m_BulkCopyTimeout = Me.SetBulkCopyTimeout) And (Me.m_Timeout = Me.SetTimeout) _
                    And (Me.m_NumberOfRetries = Me.SetNumberOfRetries) And (Me.m_ReconnectTime = Me.SetReconnectTime) _
                    And (Me.m_DBConnectionNumber = Me.SetDBConnectionNumber) And (Me.m_EnableSSL = Me.SetEnableSSL) _
                    And (Me.m_SSLCertificate = Me.SetSSLCertificate) And (Me.m_SSLKey = Me.SetSSLKey) _
                    And Me.m_MongoDBSrv = Me.SetMongoDBSrv) Then

                    NeedsNewConnection = False
                    ' Fields must match pairwise by position on DBFieldName and DataType; a
                    ' different count or any mismatch forces a reopen. Example: stored
                    ' [Temp:Float, Pres:Float] against new [Temp:Float, Pres:Int] stops at index 1
                    ' and reconnects.
                    If Me.SetFields.GetLength(0) = Me.m_Fields.GetLength(0) Then
                        Dim i As Integer
                        i = 0
                        For Each Field In Me.m_Fields
                            NewField = Me.SetFields(i)
                            If Not Field.DBFieldName = NewField.DBFieldName Or Not Field.DataType = NewField.DataType Then
                                NeedsNewConnection = True
                                Exit For
                            End If
                            i = i + 1
                        Next
                    Else
                        NeedsNewConnection = True
                    End If
                    ' Nothing relevant changed, so the call returns without touching the
                    ' connection. NeedsOpenConnectionFromNewParameters is cleared only when the
                    ' state is already Open; while Pending it keeps its value.
                    If NeedsNewConnection = False Then
                        If FENREVELLogs.m_LogTransactionsDataLog = True Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Connection Already Open: ConnectionState: " & Me.m_ConnectionState.ToString)
                            End If
                        End If
                        If Me.m_ConnectionState = ConnectionStateTypes_45.Open Then
                            Me.NeedsOpenConnectionFromNewParameters = False
                        End If
                        m_InOpenConnection = False
                        Exit Sub
                    End If
                End If

                ' Settings changed while an attempt is still Pending. Instead of starting a second
                ' attempt, SetToOpenAgain is raised and the call returns.
                If Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                    If FENREVELLogs.m_LogTransactionsDataLog = True Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                            FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Waiting for Connection Pending and calling to reopen")
                        End If
                    End If
                    Me.SetToOpenAgain = True
                    m_InOpenConnection = False
                    Exit Sub

                End If

                ' From here the new settings are committed. The stored copies below become the
                ' baseline for the reuse test on the next call.
                Me.m_CatConnectionString = CatConnectionString
                Me.m_ConnectionString = PrivateConnectionString

                Me.m_Provider = Me.SetDBProvider

                ' Maps the _45 provider enum onto DBProviderTypes for CleanDBFieldName. A provider
                ' with no Case here, such as InfluxDBv2 or Firebase, leaves m_DataLogProviderType
                ' at its previous value.
                Select Case Me.m_Provider
                    Case Is = DBProviderTypes_45.MSMQ
                        m_DataLogProviderType = DBProviderTypes.MSMQ
                    Case Is = DBProviderTypes_45.SQLServerDesktop_MDSE
                        m_DataLogProviderType = DBProviderTypes.SQLServerDesktop_MDSE
                    Case Is = DBProviderTypes_45.SQLServer
                        m_DataLogProviderType = DBProviderTypes.SQLServer
                    Case Is = DBProviderTypes_45.MSAccess
                        m_DataLogProviderType = DBProviderTypes.MSAccess
                    Case Is = DBProviderTypes_45.Oracle
                        m_DataLogProviderType = DBProviderTypes.Oracle
                    Case Is = DBProviderTypes_45.ODBC
                        m_DataLogProviderType = DBProviderTypes.ODBC
                    Case Is = DBProviderTypes_45.mySQL
                        m_DataLogProviderType = DBProviderTypes.mySQL
                    Case Is = DBProviderTypes_45.MongoDB
                        m_DataLogProviderType = DBProviderTypes.MongoDB
                    Case Is = DBProviderTypes_45.Cassandra
                        m_DataLogProviderType = DBProviderTypes.Cassandra
                    Case Is = DBProviderTypes_45.PostgreSQL
                        m_DataLogProviderType = DBProviderTypes.PostgreSQL
                    Case Is = DBProviderTypes_45.MariaDB
                        m_DataLogProviderType = DBProviderTypes.MariaDB
                    Case Is = DBProviderTypes_45.SQLite
                        m_DataLogProviderType = DBProviderTypes.SQLite
                    Case Is = DBProviderTypes_45.InfluxDB
                        m_DataLogProviderType = DBProviderTypes.InfluxDB
                End Select

                Me.m_ServerName = Me.SetDBServerName
                Me.m_Database = Me.SetDatabaseName
                Me.m_TableName = Me.SetTableName
                ' The cleaned complete table name is also pushed into the connection object. It is
                ' set again if a new shared object is created below.
                Me.m_TableNameComplete = FENREVELDataLog.CleanDBFieldName(Me.m_TableName, True, Me.m_DataLogProviderType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
                Me.localNoSQLDatabaseConnection.DBTableComplete = Me.m_TableNameComplete
                Me.m_localPort = Me.SetPortNumber
                Me.m_DBUserName = Me.SetDBUserName
                Me.m_DBPassword = Me.SetDBPassword
                Me.m_UseDateAndTimeField = Me.SetUseDateAndTimeField
                Me.m_DateTimeFieldName = Me.SetDateAndTimeField
                Me.m_DateTimeFieldHighRes = Me.SetDateTimeFieldHighRes
                Me.m_UseMilliSecondFieldName = Me.SetUseMilliSecondFieldName
                Me.m_MilliSecondFieldName = Me.SetMilliSecondFieldName
                Me.m_UseMicroSecondFieldName = Me.SetUseMicroSecondFieldName
                Me.m_MicroSecondFieldName = Me.SetMicroSecondFieldName
                Me.m_UseNanoSecondFieldName = Me.SetUseNanoSecondFieldName
                Me.m_NanoSecondFieldName = Me.SetNanoSecondFieldName
                Me.m_WriteSingleAfterMultipleWriteFail = Me.SetWriteSingleAfterMultipleWriteFail
                Me.m_StoredProcedureLogging = Me.SetStoredProcedureLogging
                Me.m_MultipleWriteWithTableLock = Me.SetMultipleWriteWithTableLock
                Me.m_MultipleWriteWithFireEvents = Me.SetMultipleWriteWithFireEvents
                Me.m_BulkCopyBatchSize = Me.SetBulkCopyBatchSize
                Me.m_BulkCopyTimeout = Me.SetBulkCopyTimeout
                Me.m_Timeout = Me.SetTimeout
                Me.m_NumberOfRetries = Me.SetNumberOfRetries
                Me.m_ReconnectTime = Me.SetReconnectTime
                Me.m_MultipleWriteLimit = Me.SetMultipleWriteLimit
                Me.m_TimeStampOffsetHours = Me.SetTimeStampOffsetHours
                Me.m_DBConnectionNumber = Me.SetDBConnectionNumber
                Me.m_EnableTransactionIDProcessing = Me.SetEnableTransactionIDProcessing
                Me.m_InfluxDBIndexedFieldsAsString = Me.SetInfluxDBIndexedFields
                Me.m_InfluxDBRetentionTime = Me.SetInfluxDBRetentionTime
                Me.m_InfluxDBVersion = Me.SetInfluxDBVersion
                Me.m_InfluxDBBucket = Me.SetInfluxDBBucket
                Me.m_InfluxDBOrg = Me.SetInfluxDBOrg
                Me.m_InfluxDBUrl = Me.SetInfluxDBUrl
                Me.m_InfluxDBToken = Me.SetInfluxDBToken
                Me.m_Cluster = Me.SetCluster
                Me.m_AccessKey = Me.SetAccessKey
                Me.m_SecretKey = Me.SetSecretKey
                Me.m_AmazonRegion = Me.SetAmazonRegion
                Me.m_Url = Me.SetUrl
                Me.m_WithTimeZone = Me.SetWithTimeZone
                Me.m_LogWithTimeZone = Me.SetLogWithTimeZone
                Me.m_MongoDBSrv = Me.SetMongoDBSrv
                Me.m_EnableSSL = Me.SetEnableSSL
                Me.m_SSLCertificate = Me.SetSSLCertificate
                Me.m_SSLKey = Me.SetSSLKey

                PrimaryIndexFields = System.Array.Empty(Of String)()

                ' The comma-separated indexed-field list is split and each part trimmed at both
                ' ends. Example: "host, region ,sensor" gives host, region and sensor. An empty
                ' string leaves the array empty, so ReDim to upper bound -1 makes
                ' m_InfluxDBIndexedFields zero-length and CopyTo is skipped.
                If Not m_InfluxDBIndexedFieldsAsString = "" Then
                    PrimaryIndexFields = m_InfluxDBIndexedFieldsAsString.Split(",")
                    For Cntr = 0 To PrimaryIndexFields.GetLength(0) - 1
                        PrimaryIndexFields(Cntr) = PrimaryIndexFields(Cntr).TrimEnd
                        PrimaryIndexFields(Cntr) = PrimaryIndexFields(Cntr).TrimStart
                    Next
                End If
                ReDim m_InfluxDBIndexedFields(PrimaryIndexFields.GetLength(0) - 1)
                If PrimaryIndexFields.GetLength(0) > 0 Then
                    PrimaryIndexFields.CopyTo(m_InfluxDBIndexedFields, 0)
                End If

                ' m_Fields is resized to the length of SetFields and filled from it. ReDim to -1
                ' gives an empty array when SetFields is empty.
                ReDim m_Fields(Me.SetFields.GetLength(0) - 1)
                Me.SetFields.CopyTo(m_Fields, 0)

                ' m_CompleteFieldNames maps each raw column name to its cleaned form and is
                ' rebuilt on every open. Timestamp columns are added first, then data fields.
                ' Empty names are skipped, and the first entry for a repeated name wins. The flag
                ' just before the clean type is True only for PostgreSQL.
                m_CompleteFieldNames.Clear()

                If Not Me.m_DateTimeFieldName = "" Then
                    If Not m_CompleteFieldNames.ContainsKey(Me.m_DateTimeFieldName) Then
                        m_CompleteFieldNames.Add(Me.m_DateTimeFieldName, FENREVELDataLog.CleanDBFieldName(Me.m_DateTimeFieldName, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
                    End If
                End If
                If Not Me.m_MilliSecondFieldName = "" Then
                    If Not m_CompleteFieldNames.ContainsKey(Me.m_MilliSecondFieldName) Then
                        m_CompleteFieldNames.Add(Me.m_MilliSecondFieldName, FENREVELDataLog.CleanDBFieldName(Me.m_MilliSecondFieldName, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
                    End If
                End If
                If Not Me.m_MicroSecondFieldName = "" Then
                    If Not m_CompleteFieldNames.ContainsKey(Me.m_MicroSecondFieldName) Then
                        m_CompleteFieldNames.Add(Me.m_MicroSecondFieldName, FENREVELDataLog.CleanDBFieldName(Me.m_MicroSecondFieldName, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
                    End If
                End If
                If Not Me.m_NanoSecondFieldName = "" Then
                    If Not m_CompleteFieldNames.ContainsKey(Me.m_NanoSecondFieldName) Then
                        m_CompleteFieldNames.Add(Me.m_NanoSecondFieldName, FENREVELDataLog.CleanDBFieldName(Me.m_NanoSecondFieldName, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
                    End If
                End If
                For Each Field In Me.m_Fields
                    If Not Field.DBFieldName = "" Then
                        If Not m_CompleteFieldNames.ContainsKey(Field.DBFieldName) Then
                            m_CompleteFieldNames.Add(Field.DBFieldName, FENREVELDataLog.CleanDBFieldName(Field.DBFieldName, True, m_DataLogProviderType, False, (m_DataLogProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
                        End If
                    End If
                Next

                ' Holds one last-logged time pair per field, indexed like m_Fields. Each is seeded
                ' to one day before now, in UTC when TimeStampIsUTC and in local time otherwise,
                ' so any timestamp taken from now on is later than the seed.
                ReDim m_LastLoggedDateTime(Me.m_Fields.GetLength(0) - 1)
                ReDim m_PrevLastLoggedDateTime(Me.m_Fields.GetLength(0) - 1)
                For LastTimeCheckNumber = 0 To Me.m_LastLoggedDateTime.GetLength(0) - 1
                    If TimeStampIsUTC Then
                        Me.m_LastLoggedDateTime(LastTimeCheckNumber) = System.DateTime.UtcNow.AddDays(-1)
                        Me.m_PrevLastLoggedDateTime(LastTimeCheckNumber) = System.DateTime.UtcNow.AddDays(-1)
                    Else
                        Me.m_LastLoggedDateTime(LastTimeCheckNumber) = System.DateTime.Now.AddDays(-1)
                        Me.m_PrevLastLoggedDateTime(LastTimeCheckNumber) = System.DateTime.Now.AddDays(-1)
                    End If
                Next

                Me.m_UserName = Me.SetUserName
                Me.m_Password = Me.SetPassword

                ' Fallback built from the stored values in the same key order as
                ' PrivateConnectionString, so the equality checks on the next call still line up.
                If String.IsNullOrEmpty(m_ConnectionString) Then
                    m_ConnectionString = "Host=" & m_ServerName & ";Port=" & m_localPort.ToString & ";Database=" & m_Database & ";UserId=" & m_DBUserName & ";Password=" & m_DBPassword
                End If
                ' If the shared object for this number is Pending under another instance's GUID,
                ' this instance does not join that attempt: it records ErrorOpeningDB in both
                ' states and returns. A Pending state owned by this same GUID falls through.
                SyncLock DatabaseConnectionsHastable_45
                    If DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then
                        Me.localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(Me.m_DBConnectionNumber)
                        If Me.localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then
                            If Not Me.m_InstanceGUID = Me.localNoSQLDatabaseConnection.DBConnPendingName Then
                                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Waiting for other logging group to open common connection")
                                    End If
                                End If
                                Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                                Me.m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                                m_InOpenConnection = False
                                Exit Sub
                            End If
                        End If
                    End If
                End SyncLock

                ' From here this instance is Pending itself, so a later call with changed settings
                ' takes the SetToOpenAgain path instead of reconnecting.
                Me.NeedsOpenConnectionFromNewParameters = False
                Me.m_ConnectionState = ConnectionStateTypes_45.Pending

                ' This GUID is entered in DBConnNames with False, marking it as not yet open. If
                ' the shared object is Open but no registered instance is flagged True, its state
                ' is set to Closed under this GUID, and the step below reconnects it. Example: {A:
                ' False, B: True} stays Open; {A: False} alone becomes Closed.
                SyncLock DatabaseConnectionsHastable_45
                    If DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then
                        Me.localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(Me.m_DBConnectionNumber)
                        If localNoSQLDatabaseConnection.DBConnNames.ContainsKey(Me.m_InstanceGUID) Then
                            localNoSQLDatabaseConnection.DBConnNames(Me.m_InstanceGUID) = False
                        Else
                            localNoSQLDatabaseConnection.DBConnNames.Add(Me.m_InstanceGUID, False)
                        End If
                        If Me.localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                            Dim AllClosed As Boolean

                            AllClosed = True
                            For Each KPOpen In localNoSQLDatabaseConnection.DBConnNames.Values
                                If CBool(KPOpen) = True Then
                                    AllClosed = False
                                    Exit For
                                End If
                            Next
                            If AllClosed = True Then
                                Try
                                    Me.localNoSQLDatabaseConnection.SetState(ClassEnumerations_45.ConnectionStateTypes_45.Closed, Me.m_InstanceGUID)
                                Catch ex As Exception
                                End Try
                            End If
                        End If
                    Else
                        ' No shared object exists for this number yet. The provider object is
                        ' reused or rebuilt as at the start of the method, configured and
                        ' published in the table. The containment check and the Add happen under
                        ' one lock, so another caller holding the same lock cannot add the key in
                        ' between.
                        SetConnection = True
                        If Not Me.localNoSQLDatabaseConnection Is Nothing Then
                            If Me.m_LastSetProvider = Me.m_Provider.ToString Then
                                SetConnection = False
                            End If
                        End If
                        If SetConnection = True Then
                            ClassCommon_45.CloseReplacedProvider(Me.localNoSQLDatabaseConnection, DatabaseConnectionsHastable_45)
                            Me.localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(Me.m_Provider.ToString)
                            Me.m_LastSetProvider = Me.m_Provider.ToString
                        End If
                        Me.localNoSQLDatabaseConnection.Name = Me.SetName
                        Me.localNoSQLDatabaseConnection.GroupType = "DataLog"
                        Me.localNoSQLDatabaseConnection.DBTableComplete = Me.m_TableNameComplete
                        ' Only the InfluxDB object receives the retention time. CType throws
                        ' InvalidCastException, caught by the outer handler, if the object is of
                        ' another type.
                        If Me.m_Provider.Equals(DBProviderTypes_45.InfluxDB) = True Then
                            CType(Me.localNoSQLDatabaseConnection, ClassInfluxDBDatabaseConnection_45).influxDBRetentionTime = Me.m_InfluxDBRetentionTime
                        End If
                        ' Keyed by connection number, so every instance configured with this
                        ' number shares this object from now on.
                        DatabaseConnectionsHastable_45.Add(Me.m_DBConnectionNumber, Me.localNoSQLDatabaseConnection)
                    End If
                End SyncLock
                ' InfluxDBv2 and Firebase take their endpoint from the URL settings, which are
                ' written back into the Set properties, and InfluxDBv2 also uses the token as
                ' access key. These writes come after m_ServerName and m_Database were stored, so
                ' the next reuse test compares the stored values with the overwritten ones.
                If Me.SetDBProvider.Equals(DBProviderTypes_45.InfluxDBv2) Then
                    Me.SetDBServerName = Me.m_InfluxDBUrl
                    Me.SetDatabaseName = Me.m_InfluxDBBucket
                    Me.m_AccessKey = Me.m_InfluxDBToken
                End If
                If Me.SetDBProvider.Equals(DBProviderTypes_45.Firebase) Then
                    Me.SetDBServerName = Me.m_Url
                End If

                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Before Connect")
                    End If
                End If
                ' First connect attempt on the shared object, using SetPortNumber. A state other
                ' than Open afterwards marks this instance ErrorOpeningDB and raises
                ' SetToOpenAgain. Processing still continues so the shared state is examined
                ' below.
                Me.localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(Me.SetDBServerName, Me.SetPortNumber, Me.SetDatabaseName, Me.SetDBUserName, Me.SetDBPassword, Me.m_InfluxDBRetentionTime, Me.m_Cluster, Me.m_AccessKey, Me.m_SecretKey, Me.m_AmazonRegion, Me.m_WithTimeZone, Me.m_LogWithTimeZone, Me.m_BulkCopyTimeout, Me.m_Timeout, Me.m_NumberOfRetries, Me.m_ReconnectTime, Me.m_InfluxDBOrg, Me.m_MongoDBSrv, Me.m_EnableSSL, Me.m_SSLCertificate, Me.m_SSLKey, True, True, False, 15))
                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: After Connect")
                    End If
                End If
                If Me.localNoSQLDatabaseConnection.State <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                    Me.m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                    Me.SetToOpenAgain = True
                End If

                Dim CallConnection As Boolean
                CallConnection = False
                ' ConnectionWriteLock is taken before the table lock; other code holding both
                ' should take them in this order to avoid deadlock. A NotIntialized object gets
                ' one more Connect, using m_localPort. After that, Closed is claimed as Pending
                ' under this GUID and Open completes through OpenComplete. Any other state stamps
                ' an error, which starts the 60-second back-off, and returns.
                SyncLock ConnectionWriteLock()
                    SyncLock DatabaseConnectionsHastable_45
                        If DatabaseConnectionsHastable_45.ContainsKey(Me.m_DBConnectionNumber) Then
                            Me.localNoSQLDatabaseConnection = DatabaseConnectionsHastable_45(Me.m_DBConnectionNumber)
                            If Me.localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.NotIntialized Then
                                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Not Intialized - Calling Connect")
                                    End If
                                End If
                                Me.localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(Me.SetDBServerName, Me.m_localPort, Me.SetDatabaseName, Me.SetDBUserName, Me.SetDBPassword, Me.m_InfluxDBRetentionTime, Me.m_Cluster, Me.m_AccessKey, Me.m_SecretKey, Me.m_AmazonRegion, Me.m_WithTimeZone, Me.m_LogWithTimeZone, Me.m_BulkCopyTimeout, Me.m_Timeout, Me.m_NumberOfRetries, Me.m_ReconnectTime, Me.m_InfluxDBOrg, Me.m_MongoDBSrv, Me.m_EnableSSL, Me.m_SSLCertificate, Me.m_SSLKey, True, True, False, 15))
                                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: After Not Intialized Connect")
                                    End If
                                End If
                                If Me.localNoSQLDatabaseConnection.State <> ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                                    Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                                    Me.m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                                    Me.SetToOpenAgain = True
                                End If
                            End If
                            ' Example: a Connect that leaves the object Closed is claimed here.
                            ' One that leaves it NotIntialized after the retry falls to the error
                            ' branch.
                            If Me.localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.Closed Then
                                Me.localNoSQLDatabaseConnection.SetState(ClassEnumerations_45.ConnectionStateTypes_45.Pending, Me.m_InstanceGUID)
                                CallConnection = True
                            ElseIf Me.localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                                ' OpenComplete runs while both locks are still held.
                                Me.OpenComplete()
                            Else
                                Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                                Me.m_LastTimeOpenedDBWithError = System.DateTime.UtcNow
                                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Common Database Connection is not Open")
                                    End If
                                End If
                                m_InOpenConnection = False
                                Exit Sub
                            End If
                        End If
                    End SyncLock
                End SyncLock
                ' Entered only by the instance that claimed a Closed shared object as Pending. The
                ' Try logs the attempt. If an earlier pass left m_SystemErrorOpenConnection3 set,
                ' it writes the 003 entry once, passing False where the failure passes True, and
                ' clears the flag.
                If CallConnection = True Then
                    Try
                        If FENREVELLogs.m_LogTransactionsDataLog = True Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: Trying to open connection through async call")
                            End If
                        End If

                        If Me.m_SystemErrorOpenConnection3 Then
                            Me.m_SystemErrorOpenConnection3 = False
                            FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "OpenConnection - 003", 3, "ClassDBConn: OpenConnection: Opening Database: Logging Group: " & Me.m_DBName & " ServerName: " & Me.SetDBServerName & " m_Database: " & Me.SetDatabaseName & " TableName: " & Me.SetTableName)
                        End If

                    Catch ex As Exception
                        ' The error tag receives 2 only when tag errors are enabled, a tag name is
                        ' set and success is not confirmed on buffer write.
                        If Me.m_UseTagValueForErrors And Not Me.m_TagForErrors = "" And Not Me.m_ConfirmWithSuccessWhenWrittenToBuffer Then
                            FENREVELWriteTagValues.AddWriteValue(Me.m_TagForErrors, 2)
                            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                    FENREVELLogs.LogCustomString(Me.m_DBName, "****** Error Tag set to 2", ex)
                                End If
                            End If
                        End If
                        If FENREVELLogs.m_LogTransactionsDataLog = True Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.SetName Then
                                FENREVELLogs.LogCustomString(Me.SetName, "ClassDBConn:OpenConnection: Error Opening Database: Logging Group: " & Me.m_DBName & " ServerName: " & Me.SetDBServerName & " m_Database: " & Me.SetDatabaseName & " TableName: " & Me.SetTableName, ex)
                            End If
                        End If
                        ' The failure is logged with its stack and flagged for the one-time 003
                        ' entry on a later pass. The shared object goes back to Closed under this
                        ' GUID, and every registered name is set to False, so the next open on
                        ' this object enters through the Closed branch. Errors while resetting the
                        ' names are ignored.
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "OpenConnection - 003", 3, "ClassDBConn: OpenConnection: Error Opening Database: Logging Group: " & Me.m_DBName & " ServerName: " & Me.SetDBServerName & " m_Database: " & Me.SetDatabaseName & " TableName: " & Me.SetTableName, , , , New System.Diagnostics.StackFrame(0, True))
                        Me.m_SystemErrorOpenConnection3 = True
                        Me.m_NeedsClearDBSystemErrors = True
                        Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                        Me.m_LastTimeOpenedDBWithError = System.DateTime.UtcNow
                        Me.localNoSQLDatabaseConnection.SetState(ClassEnumerations_45.ConnectionStateTypes_45.Closed, Me.m_InstanceGUID)
                        Try
                            For Each dr In Me.localNoSQLDatabaseConnection.DBConnNames
                                Me.localNoSQLDatabaseConnection.DBConnNames(dr.Key) = False
                            Next
                        Catch ex1 As Exception

                        End Try

                    End Try
                End If

                ' The final state is logged whether the call connected, completed or failed.
                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: ConnectionState: " & Me.m_ConnectionState.ToString)
                    End If
                End If

                ' Same one-shot pattern for 004. A main exception on an earlier pass sets the
                ' flag, and the first pass that gets here without one writes the entry with False
                ' and clears the flag.
                If Me.m_SystemErrorOpenConnection4 Then
                    Me.m_SystemErrorOpenConnection4 = False
                    FENREVELLogs.LogSystemError(0, False, "DataLog", Me.SetName, "OpenConnection - 004", 4, "ClassDBConn: OpenConnection: Main OK")
                End If

            Catch ex2 As Exception
                If FENREVELLogs.m_LogTransactionsDataLog = True Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                        FENREVELLogs.LogCustomString(Me.m_DBName, "ClassDBConn:OpenConnection: ", ex2)
                    End If
                End If
                ' Any exception in the body ends here. Both states become ErrorOpeningDB, and the
                ' stamp starts the 60-second back-off checked near the top.
                Me.m_ConnectionState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                Me.m_LastCompleteState = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
                Me.m_LastTimeOpenedDBWithError = System.DateTime.UtcNow
                FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "OpenConnection - 004", 4, "ClassDBConn: OpenConnection: Main Exception: " & ex2.Message, , , , New System.Diagnostics.StackFrame(0, True))
                Me.m_SystemErrorOpenConnection4 = True
                Me.m_NeedsClearDBSystemErrors = True
            End Try

            ' Reached on the normal path and after the outer catch, releasing the re-entry guard.
            m_InOpenConnection = False
        End If
    End Sub

#End Region


End Class
