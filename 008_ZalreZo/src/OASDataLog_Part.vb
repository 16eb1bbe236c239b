' Builds one or more data logging groups in a single call from a list of named settings.
' localOneClickDatabaseProcess starts from built-in defaults and overwrites them from parallel
' name and value arrays. For Version 2 or later it also validates the settings and replaces any
' supplied tag lists with the tags of a tag group, read on this node or from a remote network
' node. It then spreads the tags over as many ClassDB groups as the per-group tag limit needs,
' copies every setting onto each group and registers it through DBs.AddDB. The caller gets a
' string array whose first element is "Success" or "Error"; on error the second element holds the
' message.
Imports System.IO
Imports ZalreZo.OASLogs
Imports ZalreZo.ClassOASProperties

Partial Class OASDataLog

    ''' <summary>
    ''' Settings arrive as two parallel arrays: ParamterTypes(i) names a setting and
    ''' ParameterValues(i) holds its value, so ParameterValues must be at least as long as
    ''' ParamterTypes. Version picks how TimeOfDayToLogData is read, and whether validation, tag
    ''' discovery and the duplicate-name check run. SecUserName and SecPasswordEncrypted are used
    ''' only to read the tag list, locally or on a remote node.
    ''' </summary>
    Private Shared Function localOneClickDatabaseProcess(SecUserName As String, SecPasswordEncrypted As String, ParamterTypes() As String, ParameterValues() As Object, Version As Integer) As String()
        ' Two slots are filled on every error path: "Error" and a message. The success path
        ' shrinks the array to the single element "Success", so callers can tell the outcome from
        ' element 0 or from the length.
        Dim ReturnValue(1) As String

        ' The outer handler catches anything not handled per group. Examples are a CBool, CDbl,
        ' CInt or CType conversion failing on a value of the wrong type while settings are read,
        ' or a failure while tags are fetched. All of these return the one generic message.
        Try
            ' Holds the current setting name while the loop below dispatches on it.
            Dim PropertyName As String
            'Logging Group Parameter Default Settings
            Dim LogGroupName As String = "Data Logging Group"
            ' Filled from the "TagGroup" setting. For Version 2 or later it is split into host,
            ' Live Data Cloud node name and tag group before tags are fetched.
            Dim NodeName As String = ""
            ' The tag arrays start empty rather than Nothing. A Version 1 call that passes no tags
            ' then gets zero tags and zero groups, instead of an exception when TagNames.GetLength
            ' is read further down.
            Dim TagNames() As String = Array.Empty(Of String)()
            Dim RawTagNames() As String = Array.Empty(Of String)()
            Dim DataTypes() As String = Array.Empty(Of String)()
            ' LoggingType is kept as a string until each group is built. It also decides, before
            ' any group is built, whether everything goes into one narrow group or is split.
            Dim LoggingType As String = "Continuous"
            Dim LoggingRate As Double = 1.0
            Dim UseTagValueForLoggingRate As Boolean = False
            Dim TagForLoggingRate As String = ""
            ' Seconds, like LoggingRate. Version 2 or later rejects values below 0.0000001.
            Dim SnapshotTime As Double = 60
            Dim LoggingActive As Boolean = True
            Dim UseTagValueToActivateLogging As Boolean = False
            Dim TagForActivateLogging As String = ""
            Dim TagForEventDrivenLogging As String = ""
            Dim EventDrivenDigitalLogType As String = "FalseToTrue"
            Dim DateTimeFieldName As String = "DateAndTime"
            Dim DateTimeFieldHighRes As Boolean = False
            Dim WithTimeZone As Boolean = True
            Dim LogWithTimeZone As Boolean = False
            Dim ConvertTimestampsToUTC As Boolean = False
            Dim ConvertTimestampsToLocalTime As Boolean = False
            Dim Date_Format As String = "yyyy-MM-dd"
            Dim Time_Format As String = "HH:mm:ss.fff"
            Dim IncludeTimeField As Boolean = True
            Dim TimeFieldName As String = "Time"
            Dim UseMilliSecondFieldName As Boolean = False
            Dim MilliSecondFieldName As String = "ms"
            Dim UseMicroSecondFieldName As Boolean = False
            Dim MicroSecondFieldName As String = "us"
            Dim UseNanoSecondFieldName As Boolean = False
            Dim NanoSecondFieldName As String = "ns"
            Dim DataChangeTagFieldName As String = "TagName"
            Dim DataChangeValueFieldName As String = "TagValue"
            Dim DataChangeValueDataType As String = "Double"
            Dim DataChangeValueTextLength As Integer = 100
            Dim DataChangeDeadband As Double = 0.0
            Dim IncrementTimeWhenMultipleTagsPerField As Double = 0.001
            Dim DisableNewTimeStampCheck As Boolean = False
            Dim CreatePrimaryIndexForEventLogging As Boolean = False
            Dim KeepItemsOnScanWhenDisabled As Boolean = False
            Dim PerformOPCDeviceRead As Boolean = False
            Dim DisableLoggingInitialValuesOnActive As Boolean = False
            Dim DisableLoggingNullValues As Boolean = False
            Dim CreateOnlyOneRecord As Boolean = False
            ' Has no initializer, so it stays a zero TimeSpan (midnight) unless a
            ' TimeOfDayToLogData setting is supplied.
            Dim TimeOfDayToLogData As TimeSpan
            Dim SetDateAndTimeToPreviousDay As Boolean = False
            Dim RemoveOldData As Boolean = False
            Dim RemoveOldDataDays As Integer = 90
            Dim RemoveOldCSVFiles As Boolean = False
            Dim RemoveOldCSVFilesDays As Integer = 90
            Dim LogToCSV As Boolean = False
            Dim AppendYearToCSVFileName As Boolean = False
            Dim AppendMonthToCSVFileName As Boolean = False
            Dim AppendDayToCSVFileName As Boolean = False
            Dim AppendDateToCSVFileName As Boolean = True
            Dim AppendHourToCSVFileName As Boolean = False
            Dim AppendMinuteToCSVFileName As Boolean = False
            Dim IncludeCSVHeader As Boolean = True
            Dim PathForCSVFileName As String = ""
            ' The default CSV folder depends on which OS flag is set. If neither flag is set, it
            ' stays empty.
            If OASSystem.WinOS Then
                PathForCSVFileName = "C:\"
            ElseIf OASSystem.LinuxOS Then
                PathForCSVFileName = "/home/"
            End If
            Dim UseTagValueToChangePathForCSVFileName As Boolean = False
            Dim TagForPathForCSVFileName As String = ""
            Dim CSVFileName As String = ""
            Dim UseTagValueToChangeCSVFileName As Boolean = False
            Dim TagForCSVFilename As String = ""
            Dim CSVFileNameExtension As String = ".csv"
            Dim LogToDB As Boolean = False
            Dim CSVOverwriteFile As Boolean = False
            Dim LogBooleanTrueAs1 As Boolean = False
            Dim DBProvider As String = "SQLServer"
            Dim DBServerName As String = "localhost"
            Dim DatabaseName As String = ""
            Dim TableName As String = ""
            Dim UseWinNTAuthentication As Boolean = True
            Dim TrustServerCertificate As Boolean = True
            ' The string default "None" maps to MySQLSSLModes.None below. An unrecognised string
            ' falls back to Preferred instead.
            Dim MySQLSSLMode As String = "None"
            Dim DBUserName As String = ""
            Dim DBPassword As String = ""
            Dim UseTagValueForDBServerName As Boolean = False
            Dim TagForDBServerName As String = ""
            Dim UseTagValueForDatabaseName As Boolean = False
            Dim TagForDatabaseName As String = ""
            Dim UseTagValueForTableName As Boolean = False
            Dim StoredProcedureLogging As Boolean = False
            Dim TagForTableName As String = ""
            Dim CSVSeparatorCharacter As String = ","
            Dim UseTagValueForConfirmation As Boolean = False
            Dim TagForConfirmation As String = ""
            Dim UseTagValueForErrors As Boolean = False
            Dim TagForErrors As String = ""
            Dim ConfirmWithSuccessWhenWrittenToBuffer As Boolean = False
            Dim DoNotBufferOnError As Boolean = False
            Dim WriteDataImmediately As Boolean = False
            Dim DoNotBufferOnPrimaryIndexFailure As Boolean = False
            Dim UseDateAndTimeField As Boolean = True
            Dim UpdateWithQueryString As Boolean = False
            Dim InsertIfQueryRecordsDoNotExist As Boolean = True
            Dim QueryString As String = ""
            Dim UseTagValueForQueryString As Boolean = False
            Dim TagForQueryString As String = ""
            Dim CreateAndVerifyTable As Boolean = True
            Dim DoNotBufferWhenNullsAreNotAllowedInDatabase As Boolean = False
            Dim WriteSingleAfterMultipleWriteFail As Boolean = True
            Dim MultipleWriteWithTableLock As Boolean = False
            Dim UseGetAppLock As Boolean = False
            Dim MultipleWriteWithFireEvents As Boolean = False
            Dim BulkCopyBatchSize As Integer = 0
            Dim BulkCopyTimeout As Integer = 30
            Dim Timeout As Integer = 30
            Dim NumberOfRetries As Integer = 0
            Dim ReconnectTime As Integer = 60
            Dim RetryWaitTime As Double = 1.0
            Dim MultipleWriteLimit As Integer = 10
            Dim TimeStampOffsetHours As Integer = 0
            ' The most tag fields a wide group can hold. With the default 500, a group of 1250
            ' tags becomes three logging groups. Narrow logging types ignore it.
            Dim NumberOfTagsPerGroup As Integer = 500
            Dim MongoDBPort As Integer = 27017
            Dim CassandraPort As Integer = 9042
            Dim PostgreSQLPort As Integer = 5432
            Dim SQLServerPort As Integer = 1433
            Dim OraclePort As Integer = 1521
            Dim OracleUseTNSNamesFile As Boolean = False
            Dim OracleTNSNamesFolder As String = ""
            Dim mySQLPort As Integer = 3306
            Dim MariaDBPort As Integer = 3306
            Dim InfluxDBPort As Integer = 8086
            Dim InfluxDBIndexedFields As String = "DateAndTime"
            Dim InfluxDBRetentionTime As String = "7d"
            Dim InfluxDBVersion As String = "V1"
            Dim InfluxDBBucket As String = ""
            Dim InfluxDBOrg As String = ""
            Dim InfluxDBUrl As String = ""
            Dim InfluxDBToken As String = ""
            Dim Cluster As String = ""
            Dim AccessKey As String = ""
            Dim SecretKey As String = ""
            Dim RedshiftPort As Integer = 5439
            Dim AmazonRegion As String = "us-east-2"
            Dim Url As String = ""
            Dim EnableSSL As Boolean = False
            Dim SSLCertificate As String = ""
            Dim SSLKey As String = ""
            Dim MongoDBSrv As Boolean = False

            'Builds Data Logging Group
            For i = 0 To ParamterTypes.GetLength(0) - 1
                ' Each entry is matched by exact, case-sensitive name. Names not listed fall
                ' through the Select with no effect. If a name appears twice, the later value wins
                ' because it is assigned last.
                PropertyName = ParamterTypes(i)
                Select Case PropertyName
                    Case "BaseGroupName", "DBBaseGroupName"
                        ' A value equal to the empty string is skipped, so the default "Data
                        ' Logging Group" stays in place. In VB string comparison this also covers
                        ' Nothing.
                        If CStr(ParameterValues(i)) = "" Then Continue For
                        LogGroupName = CStr(ParameterValues(i))
                    Case "TagNames"
                        ' The value must really be a String array. Any other object type makes
                        ' CType throw, which ends in the outer handler's generic error. The same
                        ' applies to RawTagNames and DataTypes.
                        TagNames = CType(ParameterValues(i), String())
                    Case "TagGroup"
                        NodeName = CStr(ParameterValues(i))
                    Case "RawTagNames"
                        RawTagNames = CType(ParameterValues(i), String())
                    Case "DataTypes"
                        DataTypes = CType(ParameterValues(i), String())
                    Case "LoggingType"
                        LoggingType = CStr(ParameterValues(i))
                    Case "LoggingRate"
                        LoggingRate = CDbl(ParameterValues(i))
                    Case "UseTagValueForLoggingRate"
                        UseTagValueForLoggingRate = CBool(ParameterValues(i))
                    Case "TagForLoggingRate"
                        TagForLoggingRate = CStr(ParameterValues(i))
                    Case "SnapshotTime"
                        SnapshotTime = CDbl(ParameterValues(i))
                    Case "LoggingActive"
                        LoggingActive = CBool(ParameterValues(i))
                    Case "UseTagValueToActivateLogging"
                        UseTagValueToActivateLogging = CBool(ParameterValues(i))
                    Case "TagForActivateLogging"
                        TagForActivateLogging = CStr(ParameterValues(i))
                    Case "TagForEventDrivenLogging"
                        TagForEventDrivenLogging = CStr(ParameterValues(i))
                    Case "EventDrivenDigitalLogType"
                        EventDrivenDigitalLogType = CStr(ParameterValues(i))
                    Case "DateTimeFieldName"
                        DateTimeFieldName = CStr(ParameterValues(i))
                    Case "DateTimeFieldHighRes"
                        DateTimeFieldHighRes = CBool(ParameterValues(i))
                    Case "WithTimeZone"
                        WithTimeZone = CBool(ParameterValues(i))
                    Case "LogWithTimeZone"
                        LogWithTimeZone = CBool(ParameterValues(i))
                    Case "ConvertTimestampsToUTC"
                        ConvertTimestampsToUTC = CBool(ParameterValues(i))
                    Case "ConvertTimestampsToLocalTime"
                        ConvertTimestampsToLocalTime = CBool(ParameterValues(i))
                    Case "Date_Format"
                        Date_Format = CStr(ParameterValues(i))
                    Case "Time_Format"
                        Time_Format = CStr(ParameterValues(i))
                    Case "IncludeTimeField"
                        IncludeTimeField = CBool(ParameterValues(i))
                    Case "TimeFieldName"
                        TimeFieldName = CStr(ParameterValues(i))
                    Case "UseMilliSecondFieldName"
                        UseMilliSecondFieldName = CBool(ParameterValues(i))
                    Case "MilliSecondFieldName"
                        MilliSecondFieldName = CStr(ParameterValues(i))
                    Case "UseMicroSecondFieldName"
                        UseMicroSecondFieldName = CBool(ParameterValues(i))
                    Case "MicroSecondFieldName"
                        MicroSecondFieldName = CStr(ParameterValues(i))
                    Case "UseNanoSecondFieldName"
                        UseNanoSecondFieldName = CBool(ParameterValues(i))
                    Case "NanoSecondFieldName"
                        NanoSecondFieldName = CStr(ParameterValues(i))
                    Case "DataChangeTagFieldName"
                        DataChangeTagFieldName = CStr(ParameterValues(i))
                    Case "DataChangeValueFieldName"
                        DataChangeValueFieldName = CStr(ParameterValues(i))
                    Case "DataChangeValueDataType"
                        DataChangeValueDataType = CStr(ParameterValues(i))
                    Case "DataChangeValueTextLength"
                        DataChangeValueTextLength = CInt(ParameterValues(i))
                    Case "DataChangeDeadband"
                        DataChangeDeadband = CDbl(ParameterValues(i))
                    Case "IncrementTimeWhenMultipleTagsPerField"
                        IncrementTimeWhenMultipleTagsPerField = CDbl(ParameterValues(i))
                    Case "DisableNewTimeStampCheck"
                        DisableNewTimeStampCheck = CBool(ParameterValues(i))
                    Case "CreatePrimaryIndexForEventLogging"
                        CreatePrimaryIndexForEventLogging = CBool(ParameterValues(i))
                    Case "KeepItemsOnScanWhenDisabled"
                        KeepItemsOnScanWhenDisabled = CBool(ParameterValues(i))
                    Case "PerformOPCDeviceRead"
                        PerformOPCDeviceRead = CBool(ParameterValues(i))
                    Case "DisableLoggingInitialValuesOnActive"
                        DisableLoggingInitialValuesOnActive = CBool(ParameterValues(i))
                    Case "DisableLoggingNullValues"
                        DisableLoggingNullValues = CBool(ParameterValues(i))
                    Case "CreateOnlyOneRecord"
                        CreateOnlyOneRecord = CBool(ParameterValues(i))
                    Case "TimeOfDayToLogData"
                        If Version >= 2 Then
                            ' From Version 2 on the value is a date and only its time of day is
                            ' kept. Before that the value must already be a TimeSpan. Passing the
                            ' wrong shape for the version throws into the outer handler.
                            TimeOfDayToLogData = CDate(ParameterValues(i)).TimeOfDay
                        Else
                            TimeOfDayToLogData = CType(ParameterValues(i), TimeSpan)
                        End If
                    Case "SetDateAndTimeToPreviousDay"
                        SetDateAndTimeToPreviousDay = CBool(ParameterValues(i))
                    Case "RemoveOldData"
                        RemoveOldData = CBool(ParameterValues(i))
                    Case "RemoveOldDataDays"
                        RemoveOldDataDays = CInt(ParameterValues(i))
                    Case "RemoveOldCSVFiles"
                        RemoveOldCSVFiles = CBool(ParameterValues(i))
                    Case "RemoveOldCSVFilesDays"
                        RemoveOldCSVFilesDays = CInt(ParameterValues(i))
                    Case "LogToCSV"
                        LogToCSV = CBool(ParameterValues(i))
                    Case "AppendYearToCSVFileName"
                        AppendYearToCSVFileName = CBool(ParameterValues(i))
                    Case "AppendMonthToCSVFileName"
                        AppendMonthToCSVFileName = CBool(ParameterValues(i))
                    Case "AppendDayToCSVFileName"
                        AppendDayToCSVFileName = CBool(ParameterValues(i))
                    Case "AppendDateToCSVFileName"
                        AppendDateToCSVFileName = CBool(ParameterValues(i))
                    Case "AppendHourToCSVFileName"
                        AppendHourToCSVFileName = CBool(ParameterValues(i))
                    Case "AppendMinuteToCSVFileName"
                        AppendMinuteToCSVFileName = CBool(ParameterValues(i))
                    Case "IncludeCSVHeader"
                        IncludeCSVHeader = CBool(ParameterValues(i))
                    Case "PathForCSVFileName"
                        PathForCSVFileName = CStr(ParameterValues(i))
                    Case "UseTagValueToChangePathForCSVFileName"
                        UseTagValueToChangePathForCSVFileName = CBool(ParameterValues(i))
                    Case "TagForPathForCSVFileName"
                        TagForPathForCSVFileName = CStr(ParameterValues(i))
                    Case "CSVFileName"
                        CSVFileName = CStr(ParameterValues(i))
                    Case "UseTagValueToChangeCSVFileName"
                        UseTagValueToChangeCSVFileName = CBool(ParameterValues(i))
                    Case "TagForCSVFileName"
                        TagForCSVFilename = CStr(ParameterValues(i))
                    Case "CSVFileNameExtension"
                        CSVFileNameExtension = CStr(ParameterValues(i))
                    Case "CSVOverwriteFile"
                        CSVOverwriteFile = CBool(ParameterValues(i))
                    Case "LogBooleanTrueAs1"
                        LogBooleanTrueAs1 = CBool(ParameterValues(i))
                    Case "LogToDB"
                        LogToDB = CBool(ParameterValues(i))
                    Case "DBProvider"
                        DBProvider = CStr(ParameterValues(i))
                    Case "MySQLSSLMode"
                        MySQLSSLMode = CStr(ParameterValues(i))
                    Case "DBServerName"
                        DBServerName = CStr(ParameterValues(i))
                    Case "DatabaseName"
                        DatabaseName = CStr(ParameterValues(i))
                    Case "TableName"
                        TableName = CStr(ParameterValues(i))
                    Case "UseWinNTAuthentication"
                        UseWinNTAuthentication = CBool(ParameterValues(i))
                    Case "TrustServerCertificate"
                        TrustServerCertificate = CBool(ParameterValues(i))
                    Case "DBUserName"
                        DBUserName = CStr(ParameterValues(i))
                    Case "DBPassword"
                        DBPassword = CStr(ParameterValues(i))
                    Case "UseTagValueForDBServerName"
                        UseTagValueForDBServerName = CBool(ParameterValues(i))
                    Case "TagForDBServerName"
                        TagForDBServerName = CStr(ParameterValues(i))
                    Case "UseTagValueForDatabaseName"
                        UseTagValueForDatabaseName = CBool(ParameterValues(i))
                    Case "TagForDatabaseName"
                        TagForDatabaseName = CStr(ParameterValues(i))
                    Case "UseTagValueForTableName"
                        UseTagValueForTableName = CBool(ParameterValues(i))
                    Case "StoredProcedureLogging"
                        StoredProcedureLogging = CBool(ParameterValues(i))
                    Case "TagForTableName"
                        TagForTableName = CStr(ParameterValues(i))
                    Case "CSVSeparatorCharacter"
                        CSVSeparatorCharacter = CStr(ParameterValues(i))
                    Case "UseTagValueForConfirmation"
                        UseTagValueForConfirmation = CBool(ParameterValues(i))
                    Case "TagForConfirmation"
                        TagForConfirmation = CStr(ParameterValues(i))
                    Case "UseTagValueForErrors"
                        UseTagValueForErrors = CBool(ParameterValues(i))
                    Case "TagForErrors"
                        TagForErrors = CStr(ParameterValues(i))
                    Case "ConfirmWithSuccessWhenWrittenToBuffer"
                        ConfirmWithSuccessWhenWrittenToBuffer = CBool(ParameterValues(i))
                    Case "DoNotBufferOnError"
                        DoNotBufferOnError = CBool(ParameterValues(i))
                    Case "WriteDataImmediately"
                        WriteDataImmediately = CBool(ParameterValues(i))
                    Case "DoNotBufferOnPrimaryIndexFailure"
                        DoNotBufferOnPrimaryIndexFailure = CBool(ParameterValues(i))
                    Case "UseDateAndTimeField"
                        UseDateAndTimeField = CBool(ParameterValues(i))
                    Case "UpdateWithQueryString"
                        UpdateWithQueryString = CBool(ParameterValues(i))
                    Case "InsertIfQueryRecordsDoNotExist"
                        InsertIfQueryRecordsDoNotExist = CBool(ParameterValues(i))
                    Case "QueryString"
                        QueryString = CStr(ParameterValues(i))
                    Case "UseTagValueForQueryString"
                        UseTagValueForQueryString = CBool(ParameterValues(i))
                    Case "TagForQueryString"
                        TagForQueryString = CStr(ParameterValues(i))
                    Case "CreateAndVerifyTable"
                        CreateAndVerifyTable = CBool(ParameterValues(i))
                    Case "DoNotBufferWhenNullsAreNotAllowedInDatabase"
                        DoNotBufferWhenNullsAreNotAllowedInDatabase = CBool(ParameterValues(i))
                    Case "WriteSingleAfterMultipleWriteFail"
                        WriteSingleAfterMultipleWriteFail = CBool(ParameterValues(i))
                    Case "MultipleWriteWithTableLock"
                        MultipleWriteWithTableLock = CBool(ParameterValues(i))
                    Case "UseGetAppLock"
                        UseGetAppLock = CBool(ParameterValues(i))
                    Case "MultipleWriteWithFireEvents"
                        MultipleWriteWithFireEvents = CBool(ParameterValues(i))
                    Case "BulkCopyBatchSize"
                        BulkCopyBatchSize = CInt(ParameterValues(i))
                    Case "BulkCopyTimeout"
                        BulkCopyTimeout = CInt(ParameterValues(i))
                    Case "Timeout"
                        Timeout = CInt(ParameterValues(i))
                    Case "NumberOfRetries"
                        NumberOfRetries = CInt(ParameterValues(i))
                    Case "ReconnectTime"
                        ReconnectTime = CInt(ParameterValues(i))
                    Case "RetryWaitTime"
                        RetryWaitTime = CDbl(ParameterValues(i))
                    Case "MultipleWriteLimit"
                        MultipleWriteLimit = CInt(ParameterValues(i))
                    Case "TimeStampOffsetHours"
                        TimeStampOffsetHours = CInt(ParameterValues(i))
                    Case "NumberOfTagsPerGroup"
                        NumberOfTagsPerGroup = CInt(ParameterValues(i))
                    Case "MongoDBPort"
                        MongoDBPort = CInt(ParameterValues(i))
                    Case "CassandraPort"
                        CassandraPort = CInt(ParameterValues(i))
                    Case "PostgreSQLPort"
                        PostgreSQLPort = CInt(ParameterValues(i))
                    Case "SQLServerPort"
                        SQLServerPort = CInt(ParameterValues(i))
                    Case "OraclePort"
                        OraclePort = CInt(ParameterValues(i))
                    Case "OracleUseTNSNamesFile"
                        OracleUseTNSNamesFile = CBool(ParameterValues(i))
                    Case "OracleTNSNamesFolder"
                        OracleTNSNamesFolder = CStr(ParameterValues(i))
                    Case "mySQLPort"
                        mySQLPort = CInt(ParameterValues(i))
                    Case "MariaDBPort"
                        MariaDBPort = CInt(ParameterValues(i))
                    Case "InfluxDBPort"
                        InfluxDBPort = CInt(ParameterValues(i))
                    Case "InfluxDBIndexedFields"
                        InfluxDBIndexedFields = CStr(ParameterValues(i))
                    Case "InfluxDBRetentionTime"
                        InfluxDBRetentionTime = CStr(ParameterValues(i))
                    Case "InfluxDBVersion"
                        InfluxDBVersion = CStr(ParameterValues(i))
                    Case "InfluxDBBucket"
                        InfluxDBBucket = CStr(ParameterValues(i))
                    Case "InfluxDBOrg"
                        InfluxDBOrg = CStr(ParameterValues(i))
                    Case "InfluxDBUrl"
                        InfluxDBUrl = CStr(ParameterValues(i))
                    Case "InfluxDBToken"
                        InfluxDBToken = CStr(ParameterValues(i))
                    Case "Cluster"
                        Cluster = CStr(ParameterValues(i))
                    Case "AccessKey"
                        AccessKey = CStr(ParameterValues(i))
                    Case "SecretKey"
                        SecretKey = CStr(ParameterValues(i))
                    Case "RedshiftPort"
                        RedshiftPort = CInt(ParameterValues(i))
                    Case "AmazonRegion"
                        AmazonRegion = CStr(ParameterValues(i))
                    Case "Url"
                        Url = CStr(ParameterValues(i))
                    Case "MongoDBSrv"
                        MongoDBSrv = CBool(ParameterValues(i))
                    Case "EnableSSL"
                        EnableSSL = CBool(ParameterValues(i))
                    Case "SSLCertificate"
                        SSLCertificate = CStr(ParameterValues(i))
                    Case "SSLKey"
                        SSLKey = CStr(ParameterValues(i))
                End Select
            Next
            'Set the Database Provider
            Dim DBProviderValue As DBProviderTypes = DBProviderTypes.SQLServer
            ' Both the plain and the "_x_" spellings are accepted for the SQL Server and Access
            ' providers. An unrecognised provider string leaves the value at SQLServer without any
            ' error.
            Select Case DBProvider
                Case "SQLServerDesktop_MDSE", "SQL_x_Server_x_MDSE"
                    DBProviderValue = DBProviderTypes.SQLServerDesktop_MDSE
                Case "SQLServer", "SQL_x_Server"
                    DBProviderValue = DBProviderTypes.SQLServer
                Case "MSAccess", "MS_x_Access"
                    DBProviderValue = DBProviderTypes.MSAccess
                Case "Oracle"
                    DBProviderValue = DBProviderTypes.Oracle
                Case "ODBC"
                    DBProviderValue = DBProviderTypes.ODBC
                Case "mySQL"
                    DBProviderValue = DBProviderTypes.mySQL
                Case "MSMQ"
                    DBProviderValue = DBProviderTypes.MSMQ
                Case "MongoDB"
                    DBProviderValue = DBProviderTypes.MongoDB
                Case "Cassandra"
                    DBProviderValue = DBProviderTypes.Cassandra
                Case "PostgreSQL"
                    DBProviderValue = DBProviderTypes.PostgreSQL
                Case "MariaDB"
                    DBProviderValue = DBProviderTypes.MariaDB
                Case "SQLite"
                    DBProviderValue = DBProviderTypes.SQLite
                Case "InfluxDB"
                    DBProviderValue = DBProviderTypes.InfluxDB
                Case "Redshift"
                    DBProviderValue = DBProviderTypes.Redshift
                Case "Firebase"
                    DBProviderValue = DBProviderTypes.Firebase
            End Select

            'Set MySQL SSL Mode
            Dim MySQLSSLModeValue As MySQLSSLModes = MySQLSSLModes.Preferred
            ' Only the three exact strings are mapped. Any other value leaves the mode at
            ' Preferred.
            Select Case MySQLSSLMode
                Case "None"
                    MySQLSSLModeValue = MySQLSSLModes.None
                Case "Preferred"
                    MySQLSSLModeValue = MySQLSSLModes.Preferred
                Case "Required"
                    MySQLSSLModeValue = MySQLSSLModes.Required
            End Select

            ' Everything up to the matching End If runs only for Version 2 or later: validation,
            ' cleaning of field names, and replacement of the tag arrays with the tags of the
            ' named tag group. A Version 1 caller gets none of these checks, and its TagNames,
            ' RawTagNames and DataTypes are used exactly as passed.
            If Version >= 2 Then

                'Check for Errors
                If UseTagValueToActivateLogging = True AndAlso TagForActivateLogging = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Tag for Activate Logging is not specified" & vbNewLine & "Either disable Activate Logging with Tag or specify a Tag"
                    Return ReturnValue
                End If
                ' The limit is 0.0000001 seconds. That exact value passes, while 0, any negative
                ' rate or 0.00000005 is rejected before any group is created.
                If LoggingRate < 0.0000001 Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Logging Rate is Too Fast" & vbNewLine & "Fastest Logging Rate is 100 Nanoseconds, (0.0000001 Seconds)"
                    Return ReturnValue
                End If
                If SnapshotTime < 0.0000001 Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Snapshot time is Too Short" & vbNewLine & "Fastest Snapshot Time is 100 Nanoseconds, (0.0000001 Seconds)"
                    Return ReturnValue
                End If
                If UseTagValueForConfirmation = True AndAlso TagForConfirmation = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Tag for Confirmation is not specified" & vbNewLine & "Either disable Confirmation or specify a Tag"
                    Return ReturnValue
                End If
                If UseTagValueForErrors = True AndAlso TagForErrors = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Tag for Errors is not specified" & vbNewLine & "Either disable Error Feedback or specify a Tag"
                    Return ReturnValue
                End If
                ' Only these exact strings require an event tag. The "EventDriven" and
                ' "EventDrivenNarrow" spellings accepted below are checked here too.
                If (LoggingType = "Event Driven" Or LoggingType = "Event Driven Narrow" Or LoggingType = "EventDriven" Or LoggingType = "EventDrivenNarrow" Or LoggingType = "Snapshot") AndAlso TagForEventDrivenLogging = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Event Driven Logging Needs Tag Name Specified"
                    Return ReturnValue
                End If

                'Set Limits on Certain Logging Group Paramters
                If RemoveOldDataDays < 1 Then RemoveOldDataDays = 1
                If RemoveOldCSVFilesDays < 1 Then RemoveOldCSVFilesDays = 1
                ' The field names are passed through CleanDBFieldName before the emptiness tests
                ' below. The tests therefore judge the cleaned name, and a name that cleans down
                ' to nothing is reported as missing. TimeFieldName is cleaned but not checked for
                ' emptiness.
                DateTimeFieldName = CleanDBFieldName(DateTimeFieldName, False)
                TimeFieldName = CleanDBFieldName(TimeFieldName, False)
                ' The non-short-circuit And is harmless here because both operands are plain
                ' comparisons. The same pattern repeats for the millisecond, microsecond and
                ' nanosecond fields.
                If UseDateAndTimeField = True And DateTimeFieldName = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Date and Time Field Name must be specified"
                    Return ReturnValue
                End If
                MilliSecondFieldName = CleanDBFieldName(MilliSecondFieldName, False)
                If UseMilliSecondFieldName = True And MilliSecondFieldName = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Millisecond Field Name must be specified"
                    Return ReturnValue
                End If
                MicroSecondFieldName = CleanDBFieldName(MicroSecondFieldName, False)
                If UseMicroSecondFieldName = True And MicroSecondFieldName = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Microsecond Field Name must be specified"
                    Return ReturnValue
                End If
                NanoSecondFieldName = CleanDBFieldName(NanoSecondFieldName, False)
                If UseNanoSecondFieldName = True And NanoSecondFieldName = "" Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Nanosecond Field Name must be specified"
                    Return ReturnValue
                End If

                ' Database checks apply only when logging to a database. With LogToDB False,
                ' server, database, table and query-string settings are not looked at, even if
                ' they are incomplete.
                If LogToDB = True Then
                    ' Only the providers named here need a server name or a server tag. Other
                    ' provider strings, such as "MSAccess", "Oracle" or "ODBC", skip the server
                    ' checks but still go through the database and table checks after this block.
                    If DBProvider = "SQLServerDesktop_MDSE" Or DBProvider = "SQL_x_Server_x_MDSE" Or DBProvider = "SQLServer" Or DBProvider = "SQL_x_Server" _
                        Or DBProvider = "mySQL" Or DBProvider = "MSMQ" Or DBProvider = "MongoDB" Or DBProvider = "Cassandra" Or DBProvider = "PostgreSQL" _
                        Or DBProvider = "MariaDB" Or DBProvider = "InfluxDB" Or DBProvider = "Redshift" Or DBProvider = "Firebase" Or DBProvider = "SQLite" _
                        Then
                        'Check For Errors
                        If DBServerName = "" And UseTagValueForDBServerName = False Then
                            ReturnValue(0) = "Error"
                            ' For MSMQ the server is reported as a machine name. The test itself
                            ' is the same for every listed provider.
                            If DBProvider = "MSMQ" Then
                                ReturnValue(1) = "Machine Name Must be Specified"
                            Else
                                ReturnValue(1) = "Server Name Must be Specified"
                            End If
                            Return ReturnValue
                        End If
                        If UseTagValueForDBServerName = True And TagForDBServerName = "" Then
                            ReturnValue(0) = "Error"
                            ReturnValue(1) = "Tag for Server Name is not specified" & vbNewLine & "Either disable Use Tag for Server Name or specify a Tag"
                            Return ReturnValue
                        End If
                    End If

                    ' Every provider needs either a database name or a tag that supplies one. For
                    ' MSMQ the message calls it a queue.
                    If DatabaseName = "" And UseTagValueForDatabaseName = False Then
                        ReturnValue(0) = "Error"
                        If DBProvider = "MSMQ" Then
                            ReturnValue(1) = "Queue Name Must be Specified"
                        Else
                            ReturnValue(1) = "Database Must be Specified"
                        End If
                        Return ReturnValue
                    End If
                    If UseTagValueForDatabaseName = True And TagForDatabaseName = "" Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Tag for Database is not specified" & vbNewLine & "Either disable Use Tag for Database or specify a Tag"
                        Return ReturnValue
                    End If

                    ' A missing table name is rejected only for MSMQ. For the other providers an
                    ' empty TableName passes here unless a table-name tag is switched on.
                    If TableName = "" And DBProvider = "MSMQ" AndAlso UseTagValueForTableName = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Table Name Must be Specified"
                        Return ReturnValue
                    End If

                    If UseTagValueForTableName = True And TagForTableName = "" Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Tag for Tablename is not specified" & vbNewLine & "Either disable Use Tag for Tablename or specify a Tag"
                        Return ReturnValue
                    End If

                    ' The query-string tag is checked only when updating through a query string.
                    ' Otherwise UseTagValueForQueryString is not validated.
                    If UpdateWithQueryString = True Then
                        If UseTagValueForQueryString = True And TagForQueryString = "" Then
                            ReturnValue(0) = "Error"
                            ReturnValue(1) = "Tag for Query String is not specified" & vbNewLine & "Either disable Use Tag for Query String or specify a Tag"
                            Return ReturnValue
                        End If
                    End If
                End If

                'Check for Errors
                If LogToCSV = True Then
                    If UseTagValueToChangePathForCSVFileName = True And TagForPathForCSVFileName = "" Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "Tag for CSV Logging Path is not specified" & vbNewLine & "Either disable Use Tag for CSV Logging Path or specify a Tag"
                        Return ReturnValue
                    End If
                    If CSVFileName = "" And UseTagValueToChangeCSVFileName = False Then
                        ReturnValue(0) = "Error"
                        ReturnValue(1) = "CSV Logging File Name is not specified"
                        Return ReturnValue
                    End If
                    If UseTagValueToChangeCSVFileName = True Then
                        ' TagForCSVFileName and TagForCSVFilename are the same variable, because
                        ' VB identifiers are case-insensitive. This test therefore sees the value
                        ' read from the "TagForCSVFileName" setting.
                        If TagForCSVFileName = "" Then
                            ReturnValue(0) = "Error"
                            ReturnValue(1) = "Tag for CSV Logging Filename is not specified" & vbNewLine & "Either disable Use Tag for CSV Logging Filename or specify a Tag"
                            Return ReturnValue
                        End If
                    End If
                End If


                'Create Tags and RawTags for Remote Network Node
                Dim RemoteSCADANodeName As String = ""
                ' These three outputs describe where the tag group lives. An empty host or
                ' "localhost" with no node name means this node. A node name means a Live Data
                ' Cloud node reached through the host.
                Dim RemoteSCADAHost As String = ""
                Dim RemoteSCADATagGroup As String = ""

                ' Fills RemoteSCADAHost, RemoteSCADANodeName and RemoteSCADATagGroup from
                ' NodeName, which is the TagGroup setting. Everything below reads only these three
                ' values, never NodeName itself.
                GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(NodeName, RemoteSCADAHost, RemoteSCADANodeName, RemoteSCADATagGroup)

                ' The three lists grow in step: a tag is added to all three or to none. Index k in
                ' each therefore describes the same tag when they become the new TagNames,
                ' RawTagNames and DataTypes.
                Dim NewTagNames As New List(Of String)
                Dim NewRawTagNames As New List(Of String)
                Dim NewDataTypes As New List(Of String)

                'Get List of Tags By Group Name
                Dim TagNameArray() As String
                'Get Tags From Network Node, if it is not this Network Node
                If (RemoteSCADAHost = "localhost" Or RemoteSCADAHost = "") And RemoteSCADANodeName = "" Then
                    'Get Tags From this Network Node
                    TagNameArray = OASTags.SecureGetTagNamesAndDataTypesByGroup(SecUserName, SecPasswordEncrypted, RemoteSCADATagGroup, False)
                Else
                    'Get Tags From Remote Network Node
                    If RemoteSCADAHost = "" Then RemoteSCADAHost = "localhost"
                    ' Reached when a node name is set, or when the host is anything other than an
                    ' empty string or the exact lowercase "localhost". An empty host is replaced
                    ' with "localhost", so a Live Data Cloud node can be reached through the local
                    ' network node.
                    Dim NetworkNodeWcf As BrilaRel.IOPCWCF = OASNetwork.GetWCFZalreZo(RemoteSCADAHost, RemoteSCADANodeName, False)

                    ' Nothing means no client could be obtained for that host. The message names
                    ' the Live Data Cloud node only when one was requested.
                    If NetworkNodeWcf Is Nothing Then
                        ReturnValue(0) = "Error"
                        If RemoteSCADANodeName = "" Then
                            ReturnValue(1) = "Network Node " & RemoteSCADAHost & " is not reachable."
                        Else
                            ReturnValue(1) = "Live Data Cloud Node " & RemoteSCADANodeName & " through Network Node " & RemoteSCADAHost & " is not reachable."
                        End If
                        Return ReturnValue
                    End If

                    ' Nodes that support protobuf get a binary request. The else branch below
                    ' sends the older object-array request through SecureOPCSystems instead.
                    If NetworkNodeWcf.UseProtobuf() Then

                        ' The inner payload carries the tag group name plus, depending on the
                        ' node's version and on routing, the credentials or a value derived from
                        ' them.
                        Dim StringDataStream As New MemoryStream
                        Dim StringData As New BrilaRel.Ver_User_Pass_String
                        StringData.Version = 1
                        ' Before 311 the credentials travel inside the payload. From 311 on, a
                        ' request through a Live Data Cloud node carries an empty user name
                        ' and the ComputeABAsString value. A direct request from 311 on sets
                        ' neither field and passes the credentials only in the
                        ' SecureBrilaRel call.
                        If NetworkNodeWcf.OASVersion() < 311 Then
                            StringData.UserName = SecUserName
                            StringData.EncryptedPassword = SecPasswordEncrypted
                        ElseIf RemoteSCADANodeName <> "" Then
                            StringData.UserName = ""
                            StringData.EncryptedPassword = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                        End If
                        ' The only real argument of the request is the tag group name, stripped of
                        ' any host and node parts.
                        StringData.StringValue = RemoteSCADATagGroup
                        ' The payload is serialized on its own first. Its bytes then become
                        ' DataAsBytes of the outer OASPacket.
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.Ver_User_Pass_String)(StringDataStream, StringData)
                        Dim StringDataByteArray As Byte() = StringDataStream.ToArray

                        'OASPacket Wrapper
                        Dim OASPackedStream As New MemoryStream
                        ' Routing through a Live Data Cloud node needs packet Version 2, with
                        ' LDCMode 1 and the node name as LDCHost. A direct request uses Version 1
                        ' and leaves those fields unset.
                        Dim OASPacket As New BrilaRel.OASPacket
                        If RemoteSCADANodeName <> "" Then
                            OASPacket.Version = 2
                            OASPacket.LDCMode = 1
                            OASPacket.LDCHost = RemoteSCADANodeName
                        Else
                            OASPacket.Version = 1
                        End If
                        ' The command number and payload travel together. The node interprets
                        ' DataAsBytes according to CommandNumber.
                        OASPacket.CommandNumber = 68
                        OASPacket.DataAsBytes = StringDataByteArray
                        ProtoBuf.Serializer.Serialize(Of BrilaRel.OASPacket)(OASPackedStream, OASPacket)
                        Dim OASPacketByteArray As Byte() = OASPackedStream.ToArray

                        Dim ExecutePacket() As Byte
                        ' The last argument is True exactly when the request is routed through a
                        ' Live Data Cloud node, matching the packet's LDC fields.
                        ExecutePacket = NetworkNodeWcf.SecureBrilaRel(OASPacketByteArray, SecUserName, SecPasswordEncrypted, RemoteSCADANodeName <> "")
                        ' From 311 on the reply is packed and must be unpacked before it can be
                        ' deserialized. Older nodes return the serialized String array directly.
                        Dim InvalidSecurity As Boolean = False
                        If NetworkNodeWcf.OASVersion() >= 311 Then
                            Dim InstanceName As String = ""
                            ' The unpack needs the matching instance name. Routed requests use the
                            ' same ComputeABAsString value sent in the payload, while direct
                            ' requests use the node's BaseInstanceID.
                            If RemoteSCADANodeName <> "" Then
                                InstanceName = BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted)
                            Else
                                InstanceName = NetworkNodeWcf.BaseInstanceID()
                            End If
                            Try
                                ExecutePacket = BrilaRel.ABFunctions.ConfigUnPack(BrilaRel.ABFunctions.ComputeABAsString(SecUserName, SecPasswordEncrypted), InstanceName, ExecutePacket)
                            Catch ex As Exception
                                ' A failed unpack produces the same two-element error shape a node
                                ' would return. The deserialize step is skipped, and the
                                ' not-"Success" branch further down returns "Invalid security
                                ' access." as the message.
                                ReDim TagNameArray(1)
                                TagNameArray(0) = "Error"
                                TagNameArray(1) = "Invalid security access."
                                InvalidSecurity = True
                            End Try
                        End If
                        If Not InvalidSecurity Then
                            ' The unpacked or raw reply is read as a String array in the
                            ' "Success", name, type, name, type layout handled below.
                            TagNameArray = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ExecutePacket))
                        End If
                    Else
                        If RemoteSCADANodeName <> "" Then
                            'Execute through Network Node by calling SecureOPCSystems with Execute through LSCADA Host command
                            'Command Number 2
                            'LDC Mode(1)
                            'LDC Host Name
                            'Empty Host Name
                            'Method to Execute Command Number 1 - SecureGetTagNamesAndDataTypesByGroup
                            'SecureGetTagNamesAndDataTypesByGroup Parameter Version 1
                            'SecureGetTagNamesAndDataTypesByGroup Parameter SecUserName
                            'SecureGetTagNamesAndDataTypesByGroup Parameter SecPasswordEncrypted
                            'SecureGetTagNamesAndDataTypesByGroup Parameter RemoteSCADATagGroup
                            TagNameArray = CType(ClassByteConvert.FromByte(NetworkNodeWcf.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {2, 1, RemoteSCADANodeName, "", "SecureGetTagNamesAndDataTypesByGroup", New Object() {1, SecUserName, SecPasswordEncrypted, RemoteSCADATagGroup}}))), String())
                        Else
                            'Execute through Network Node by calling SecureOPCSystems
                            'Command Number 1
                            'Method to Execute Command Number 1 - SecureGetTagNamesAndDataTypesByGroup
                            'SecureGetTagNamesAndDataTypesByGroup Parameter Version 1
                            'SecureGetTagNamesAndDataTypesByGroup Parameter SecUserName
                            'SecureGetTagNamesAndDataTypesByGroup Parameter SecPasswordEncrypted
                            'SecureGetTagNamesAndDataTypesByGroup Parameter RemoteSCADATagGroup
                            TagNameArray = CType(ClassByteConvert.FromByte(NetworkNodeWcf.SecureOPCSystems(ClassByteConvert.ToByte(New Object() {1, "SecureGetTagNamesAndDataTypesByGroup", New Object() {1, SecUserName, SecPasswordEncrypted, RemoteSCADATagGroup}}))), String())
                        End If
                    End If

                End If
                ' A Nothing reply from either the local call or a remote node ends the call. The
                ' message names the host, which is empty for a local lookup.
                If TagNameArray Is Nothing Then
                    ReturnValue(0) = "Error"
                    ReturnValue(1) = "Network Node: " & RemoteSCADAHost & " was not able to return SecureGetTagNamesAndDataTypesByGroup"
                    Return ReturnValue
                End If

                ' The reply's element 0 is a status. On "Success", the elements that follow come
                ' in pairs: the tag name at odd indexes and its data type at the next even index.
                If TagNameArray(0) = "Success" Then
                    'Check if LocalHost or Network Node Name
                    Dim NetworkNodeEqualsLocalHostBln As Boolean = False
                    Dim NetworkNodeEqualsRemoteSCADANodeBln As Boolean = False
                    Dim RemoteSCADANodePrefix As String
                    Dim RemoteSCADANodeServerPrefix As String
                    'Get Local Flag
                    If RemoteSCADAHost = "" Or RemoteSCADAHost.ToUpper = "LOCALHOST" Or RemoteSCADAHost = "127.0.0.1" Then
                        NetworkNodeEqualsLocalHostBln = True
                    Else
                        ' Only set for a non-local host, and only read in the non-local branches
                        ' below.
                        RemoteSCADANodeServerPrefix = "\\" & RemoteSCADAHost & "\"
                    End If

                    'Get Remote SCADA Flag
                    If RemoteSCADANodeName <> "" Then
                        NetworkNodeEqualsRemoteSCADANodeBln = True
                        ' Tags on a Live Data Cloud node are addressed under RemoteSCADAHosting
                        ' and the node name. For example, node "Site2" turns "Pump1" into
                        ' "RemoteSCADAHosting.Site2.Pump1".
                        RemoteSCADANodePrefix = "RemoteSCADAHosting" & "." & RemoteSCADANodeName & "."
                    End If

                    'Populate Arrays
                    Dim NumberOfTagDataTypes As Integer = CInt((TagNameArray.GetLength(0) - 1) / 2)
                    For j = 0 To NumberOfTagDataTypes - 1
                        Dim AddTag As Boolean = False
                        ' Source tag types are mapped to the type names that field creation
                        ' understands. Unsigned types move to a wider signed type: UShortInteger
                        ' becomes IntegerData, and UIntegerNumber becomes LongInteger. Byte types
                        ' become ShortInteger. TextString and JSON both become StringData. Any
                        ' type not listed leaves AddTag False, so that tag is left out of all
                        ' three lists.
                        Select Case TagNameArray(j * 2 + 2)
                            Case "DoubleFloat"
                                NewDataTypes.Add("DoubleFloatData")
                                AddTag = True
                            Case "SingleFloat"
                                NewDataTypes.Add("SingleFloatData")
                                AddTag = True
                            Case "SByteInteger"
                                NewDataTypes.Add("ShortInteger")
                                AddTag = True
                            Case "ByteInteger"
                                NewDataTypes.Add("ShortInteger")
                                AddTag = True
                            Case "ShortInteger"
                                NewDataTypes.Add("ShortInteger")
                                AddTag = True
                            Case "UShortInteger"
                                NewDataTypes.Add("IntegerData")
                                AddTag = True
                            Case "IntegerNumber"
                                NewDataTypes.Add("IntegerData")
                                AddTag = True
                            Case "UIntegerNumber"
                                NewDataTypes.Add("LongInteger")
                                AddTag = True
                            Case "LongInteger"
                                NewDataTypes.Add("LongInteger")
                                AddTag = True
                            Case "ULongInteger"
                                NewDataTypes.Add("LongInteger")
                                AddTag = True
                            Case "LogicalDiscrete"
                                NewDataTypes.Add("BooleanData")
                                AddTag = True
                            Case "TextString", "JSON"
                                NewDataTypes.Add("StringData")
                                AddTag = True
                        End Select

                        ' Four naming cases. With a local host and no node name the name is
                        ' unchanged. Otherwise the node prefix and/or the host prefix are added.
                        ' For example, host "Server1", node "Site2" and tag "Pump1" give
                        ' "\\Server1\RemoteSCADAHosting.Site2.Pump1".
                        If AddTag = True Then
                            If NetworkNodeEqualsLocalHostBln = True Then
                                If NetworkNodeEqualsRemoteSCADANodeBln = True Then
                                    NewTagNames.Add(RemoteSCADANodePrefix & TagNameArray(j * 2 + 1))
                                Else
                                    NewTagNames.Add(TagNameArray(j * 2 + 1))
                                End If
                            Else
                                If NetworkNodeEqualsRemoteSCADANodeBln = True Then
                                    NewTagNames.Add(RemoteSCADANodeServerPrefix & RemoteSCADANodePrefix & TagNameArray(j * 2 + 1))
                                Else
                                    NewTagNames.Add(RemoteSCADANodeServerPrefix & TagNameArray(j * 2 + 1))
                                End If
                            End If
                            ' The raw name keeps only the tag's own name, with no prefixes. It
                            ' later becomes the database field name in wide groups and the alias
                            ' in narrow groups.
                            NewRawTagNames.Add(TagNameArray(j * 2 + 1))
                        End If
                    Next
                Else
                    ReturnValue(0) = "Error"
                    ' Any status other than "Success" is passed back together with the node's own
                    ' message in element 1.
                    ReturnValue(1) = "Network Node: " & RemoteSCADAHost & " returned error with GetTagNamesByGroup" & vbNewLine & TagNameArray(1)
                    Return ReturnValue
                End If

                ' The fetched tags replace whatever TagNames, RawTagNames and DataTypes the caller
                ' passed. Under Version 2 or later those settings therefore have no lasting
                ' effect.
                TagNames = NewTagNames.ToArray()
                RawTagNames = NewRawTagNames.ToArray()
                DataTypes = NewDataTypes.ToArray()
            End If

            ' RawTagNames and DataTypes are indexed with the same indexes as TagNames below. For
            ' Version 1 callers they must be at least as long, or the affected group fails inside
            ' its own handler.
            Dim NumberOfTags As Integer = TagNames.GetLength(0)

            If LogToDB = True Then
                ' Database logging with the "MS Access" or "MSAccess" provider string caps each
                ' group at 250 tags. The group count below then grows to match.
                If DBProvider = "MS Access" Or DBProvider = "MSAccess" Then
                    If NumberOfTagsPerGroup > 250 Then NumberOfTagsPerGroup = 250
                End If
            End If
            ' The floor of 1 keeps the group count division below finite. A setting of 0 or a
            ' negative value means one tag per group.
            If NumberOfTagsPerGroup < 1 Then NumberOfTagsPerGroup = 1

            Dim NumberOfLoggingGroups As Integer
            ' All narrow and plain DataChange types put every tag into a single group of tag and
            ' value rows, so the per-group limit does not apply to them.
            If LoggingType = "DataChange" Or LoggingType = "DataChangeNarrow" Or LoggingType = "ContinuousNarrow" Or LoggingType = "EventDrivenNarrow" _
                Or LoggingType = "Data Change Narrow" Or LoggingType = "Continuous Narrow" Or LoggingType = "Event Driven Narrow" Then
                NumberOfLoggingGroups = 1
            Else
                ' CInt rounds half to even, so the correction step turns the result into a
                ' ceiling. For 1250 tags at 500 per group, 2.5 rounds to 2, and 2 × 500 < 1250
                ' gives 3 groups. For 1750 tags, 3.5 rounds to 4, which already covers them. Zero
                ' tags give zero groups, and the call then succeeds without creating anything.
                NumberOfLoggingGroups = CInt(NumberOfTags / NumberOfTagsPerGroup)
                If NumberOfLoggingGroups * NumberOfTagsPerGroup < NumberOfTags Then
                    NumberOfLoggingGroups = NumberOfLoggingGroups + 1
                End If
            End If

            If Version >= 2 Then

                ' Only for Version 2 or later. New group names are checked against the names
                ' returned by localGetDBNames before anything is added, so a conflict leaves no
                ' partial set of groups behind.
                Dim LogGroupNames As String() = localGetDBNames(True)
                For LogGroupNameCount As Integer = 0 To LogGroupNames.Length - 1
                    Dim LogGroupNameToCheck As String = LogGroupNames(LogGroupNameCount)
                    If NumberOfLoggingGroups = 1 Then
                        If LogGroupName = LogGroupNameToCheck Then
                            ReturnValue(0) = "Error"
                            ReturnValue(1) = LogGroupNameToCheck & " already exists." & vbNewLine & "Change Base Group Name or delete existing logging group."
                            Return ReturnValue
                        End If
                    Else
                        ' With several groups, any existing name that merely starts with the base
                        ' name blocks the call. Base "Line" is refused if "Line_0003" or "Line A"
                        ' already exists, because the new groups would be named "Line_0000"
                        ' onward.
                        If LogGroupNameToCheck.StartsWith(LogGroupName) Then
                            ReturnValue(0) = "Error"
                            ReturnValue(1) = LogGroupNameToCheck & " already exists." & vbNewLine & "Change Base Group Name or delete existing logging groups."
                            Return ReturnValue
                        End If
                    End If
                Next
                ' Each of several groups gets its own suffixed file and table name. A single
                ' tag-supplied file or table name would send all groups to the same target, so
                ' those tag options are turned off.
                If NumberOfLoggingGroups > 1 Then
                    UseTagValueToChangeCSVFileName = False
                    UseTagValueForTableName = False
                End If
            End If

            Dim ErrorMessage As String = ""
            ' CurrentTagIndex carries across loop iterations. Each wide group takes the next block
            ' of tags starting here; narrow groups never move it.
            Dim CurrentTagIndex As Integer = 0

            ' Groups are built and added one at a time. A failure in one group is recorded and the
            ' loop continues, so the call can end with some groups added and an error returned for
            ' the rest.
            For GroupCount As Integer = 0 To NumberOfLoggingGroups - 1

                'Create Logging Group Name
                Dim NewGroupName As String
                If NumberOfLoggingGroups = 1 Then
                    NewGroupName = LogGroupName
                Else
                    ' Groups are numbered from zero with four digits. A base name "Line" with
                    ' three groups gives "Line_0000", "Line_0001" and "Line_0002".
                    NewGroupName = LogGroupName & "_" & GroupCount.ToString("0000")
                End If
                ' Each group gets a fresh ClassDB and its own handler. A conversion or index
                ' failure while it is filled is reported under that group's name instead of
                ' aborting the whole call.
                Dim db As New ClassDB(NewGroupName)
                Try
                    'Logging Group Parameters
                    Dim LoggingTypeValue As LoggingTypeTypes
                    ' Both the compact and the spaced spellings are accepted. A string that
                    ' matches none of them leaves LoggingTypeValue at the enum's default value.
                    Select Case LoggingType
                        Case "Continuous"
                            LoggingTypeValue = LoggingTypeTypes.Continuous
                        Case "EventDriven", "Event Driven"
                            LoggingTypeValue = LoggingTypeTypes.EventDriven
                        Case "Snapshot"
                            LoggingTypeValue = LoggingTypeTypes.Snapshot
                        Case "SpecificTimeOfDay", "Specific Time of Day"
                            LoggingTypeValue = LoggingTypeTypes.SpecificTimeOfDay
                        Case "DataChangeRow", "Data Change Row", "Data Change Wide"
                            LoggingTypeValue = LoggingTypeTypes.DataChangeRow
                        Case "DataChange", "DataChangeNarrow", "Data Change Narrow"
                            LoggingTypeValue = LoggingTypeTypes.DataChangeNarrow
                        Case "ContinuousNarrow", "Continuous Narrow"
                            LoggingTypeValue = LoggingTypeTypes.ContinuousNarrow
                        Case "EventDrivenNarrow", "Event Driven Narrow"
                            LoggingTypeValue = LoggingTypeTypes.EventDrivenNarrow
                    End Select
                    db.LoggingType = LoggingTypeValue

                    ' This list of narrow types must match the one used when the group count was
                    ' computed. Otherwise a single group would take the wide branch and hold only
                    ' the first NumberOfTagsPerGroup tags, or several groups would each log every
                    ' tag.
                    If LoggingType = "DataChange" Or LoggingType = "ContinuousNarrow" Or LoggingType = "EventDrivenNarrow" Or LoggingType = "DataChangeNarrow" _
                        Or LoggingType = "Continuous Narrow" Or LoggingType = "Event Driven Narrow" Or LoggingType = "Data Change Narrow" Then
                        ' Pairs go in the order value path, then alias. For example, TagNames
                        ' {"Ramp", "Sine"} with raw names {"Ramp", "Sine"} give {"Ramp.Value",
                        ' "Ramp", "Sine.Value", "Sine"}. With zero tags the upper bound is -1,
                        ' which gives an empty array.
                        Dim TagArray(NumberOfTags * 2 - 1) As String

                        For TagCount As Integer = 0 To NumberOfTags - 1
                            TagArray(TagCount * 2) = TagNames(TagCount) & ".Value"
                            TagArray(TagCount * 2 + 1) = RawTagNames(TagCount)
                        Next
                        db.DataChangeTagsWithAlias = TagArray
                    Else
                        'Figure out how many fields will be added to this group
                        Dim NumberOfFieldsInGroup As Integer
                        ' The last group takes whatever remains. With 1250 tags and 500 per group,
                        ' groups 0 and 1 get 500 fields each and group 2 gets 1250 - 1000 = 250.
                        If NumberOfTagsPerGroup > NumberOfTags - CurrentTagIndex Then
                            NumberOfFieldsInGroup = NumberOfTags - CurrentTagIndex
                        Else
                            NumberOfFieldsInGroup = NumberOfTagsPerGroup
                        End If
                        'Create the Fields
                        Dim Fields As New List(Of ClassDBField)
                        Dim TagFieldType As ClassOASProperties.DataTypeDBTypes
                        Dim TagCount As Integer
                        For TagCount = 0 To NumberOfFieldsInGroup - 1
                            Dim TagArray(0) As String
                            ' Besides the names produced by tag discovery, this also accepts
                            ' "SByteInteger", "Char", "NChar", "Varchar" and "NVarchar", which
                            ' only a Version 1 caller can supply. Anything unrecognised becomes a
                            ' double field.
                            Select Case DataTypes(CurrentTagIndex + TagCount)
                                Case "DoubleFloatData"
                                    TagFieldType = DataTypeDBTypes.DoubleFloatData
                                Case "SingleFloatData"
                                    TagFieldType = DataTypeDBTypes.SingleFloatData
                                Case "SByteInteger"
                                    TagFieldType = DataTypeDBTypes.SByteInteger
                                Case "ShortInteger"
                                    TagFieldType = DataTypeDBTypes.ShortInteger
                                Case "IntegerData"
                                    TagFieldType = DataTypeDBTypes.IntegerData
                                Case "LongInteger"
                                    TagFieldType = DataTypeDBTypes.LongInteger
                                Case "BooleanData"
                                    TagFieldType = DataTypeDBTypes.BooleanData
                                Case "StringData", "Char"
                                    TagFieldType = DataTypeDBTypes.StringData
                                Case "NChar"
                                    TagFieldType = DataTypeDBTypes.NChar
                                Case "Varchar"
                                    TagFieldType = DataTypeDBTypes.Varchar
                                Case "NVarchar"
                                    TagFieldType = DataTypeDBTypes.NVarchar
                                Case Else
                                    TagFieldType = DataTypeDBTypes.DoubleFloatData
                            End Select
                            ' Each field logs the tag's Value. Its column name is the cleaned raw
                            ' name, so prefixed remote tags still get short column names.
                            TagArray(0) = TagNames(CurrentTagIndex + TagCount) & ".Value"
                            Fields.Add(New ClassDBField(CleanDBFieldName(RawTagNames(CurrentTagIndex + TagCount), False), TagArray, TagFieldType, 100, False))
                        Next
                        db.DBFields = Fields.ToArray
                        ' TagCount is declared outside the For, so after the loop it equals
                        ' NumberOfFieldsInGroup. Adding it moves CurrentTagIndex to the first tag
                        ' of the next group.
                        CurrentTagIndex = CurrentTagIndex + TagCount


                    End If
                    ' Apart from the name, fields, CSV file name and table name, every group
                    ' receives identical settings from the values gathered above.
                    db.LoggingRate = LoggingRate
                    db.UseTagValueForLoggingRate = UseTagValueForLoggingRate
                    db.TagForLoggingRate = TagForLoggingRate
                    db.SnapshotTime = SnapshotTime
                    db.UseTagValueToActivateLogging = UseTagValueToActivateLogging
                    db.TagForActivateLogging = TagForActivateLogging
                    db.TagForEventDrivenLogging = TagForEventDrivenLogging
                    Dim EventDrivenDigitalLogTypeValue As EventDrivenDigitalLogTypes
                    ' Only the three exact strings are mapped. Anything else leaves the enum at
                    ' its default value.
                    Select Case EventDrivenDigitalLogType
                        Case "FalseToTrue"
                            EventDrivenDigitalLogTypeValue = EventDrivenDigitalLogTypes.FalseToTrue
                        Case "TrueToFalse"
                            EventDrivenDigitalLogTypeValue = EventDrivenDigitalLogTypes.TrueToFalse
                        Case "Both"
                            EventDrivenDigitalLogTypeValue = EventDrivenDigitalLogTypes.Both
                    End Select
                    db.EventDrivenDigitalLogType = EventDrivenDigitalLogTypeValue
                    db.DateTimeFieldName = DateTimeFieldName
                    db.DateTimeFieldHighRes = DateTimeFieldHighRes
                    db.WithTimeZone = WithTimeZone
                    db.LogWithTimeZone = LogWithTimeZone
                    db.Date_Format = Date_Format
                    db.Time_Format = Time_Format
                    db.IncludeTimeField = IncludeTimeField
                    db.TimeFieldName = TimeFieldName
                    db.UseMilliSecondFieldName = UseMilliSecondFieldName
                    db.MilliSecondFieldName = MilliSecondFieldName
                    db.UseMicroSecondFieldName = UseMicroSecondFieldName
                    db.MicroSecondFieldName = MicroSecondFieldName
                    db.UseNanoSecondFieldName = UseNanoSecondFieldName
                    db.NanoSecondFieldName = NanoSecondFieldName
                    db.DataChangeTagFieldName = DataChangeTagFieldName
                    db.DataChangeValueFieldName = DataChangeValueFieldName
                    ' Value types for narrow logging are mapped from display names. Unsigned types
                    ' go to the next wider signed type: "Unsigned Short" becomes IntegerData, and
                    ' "Unsigned Integer" and "Unsigned Long" become LongInteger. "Byte" becomes
                    ' ShortInteger. Unknown names fall back to DoubleFloatData.
                    Select Case DataChangeValueDataType
                        Case "Double"
                            db.DataChangeValueDataType = DataTypeDBTypes.DoubleFloatData
                        Case "Boolean"
                            db.DataChangeValueDataType = DataTypeDBTypes.BooleanData
                        Case "Integer"
                            db.DataChangeValueDataType = DataTypeDBTypes.IntegerData
                        Case "String", "Char"
                            db.DataChangeValueDataType = DataTypeDBTypes.StringData
                        Case "NChar"
                            db.DataChangeValueDataType = DataTypeDBTypes.NChar
                        Case "Varchar"
                            db.DataChangeValueDataType = DataTypeDBTypes.Varchar
                        Case "NVarchar"
                            db.DataChangeValueDataType = DataTypeDBTypes.NVarchar
                        Case "Date/Time"
                            db.DataChangeValueDataType = DataTypeDBTypes.DateTimeData
                        Case "Single"
                            db.DataChangeValueDataType = DataTypeDBTypes.SingleFloatData
                        Case "Long"
                            db.DataChangeValueDataType = DataTypeDBTypes.LongInteger
                        Case "Short"
                            db.DataChangeValueDataType = DataTypeDBTypes.ShortInteger
                        Case "SByte"
                            db.DataChangeValueDataType = DataTypeDBTypes.SByteInteger
                        Case "Unsigned Long"
                            db.DataChangeValueDataType = DataTypeDBTypes.LongInteger
                        Case "Unsigned Integer"
                            db.DataChangeValueDataType = DataTypeDBTypes.LongInteger
                        Case "Unsigned Short"
                            db.DataChangeValueDataType = DataTypeDBTypes.IntegerData
                        Case "Byte"
                            db.DataChangeValueDataType = DataTypeDBTypes.ShortInteger
                        Case Else
                            db.DataChangeValueDataType = DataTypeDBTypes.DoubleFloatData
                    End Select
                    db.DataChangeValueTextLength = DataChangeValueTextLength
                    db.DataChangeDeadband = DataChangeDeadband
                    db.IncrementTimeWhenMultipleTagsPerField = IncrementTimeWhenMultipleTagsPerField
                    db.DisableNewTimeStampCheck = DisableNewTimeStampCheck
                    db.CreatePrimaryIndexForEventLogging = CreatePrimaryIndexForEventLogging
                    db.KeepItemsOnScanWhenDisabled = KeepItemsOnScanWhenDisabled
                    db.PerformOPCDeviceRead = PerformOPCDeviceRead
                    db.DisableLoggingInitialValuesOnActive = DisableLoggingInitialValuesOnActive
                    db.DisableLoggingNullValues = DisableLoggingNullValues
                    db.CreateOnlyOneRecord = CreateOnlyOneRecord
                    db.TimeOfDayToLogData = TimeOfDayToLogData
                    db.SetDateAndTimeToPreviousDay = SetDateAndTimeToPreviousDay
                    db.RemoveOldData = RemoveOldData
                    db.RemoveOldDataDays = RemoveOldDataDays
                    db.RemoveOldCSVFiles = RemoveOldCSVFiles
                    db.RemoveOldCSVFilesDays = RemoveOldCSVFilesDays
                    db.LogToCSV = LogToCSV
                    db.AppendYearToCSVFileName = AppendYearToCSVFileName
                    db.AppendMonthToCSVFileName = AppendMonthToCSVFileName
                    db.AppendDayToCSVFileName = AppendDayToCSVFileName
                    db.AppendDateToCSVFileName = AppendDateToCSVFileName
                    db.AppendHourToCSVFileName = AppendHourToCSVFileName
                    db.AppendMinuteToCSVFileName = AppendMinuteToCSVFileName
                    db.IncludeCSVHeader = IncludeCSVHeader
                    db.PathForCSVFileName = PathForCSVFileName
                    db.UseTagValueToChangePathForCSVFileName = UseTagValueToChangePathForCSVFileName
                    db.TagForPathForCSVFileName = TagForPathForCSVFileName
                    ' When there are several groups, each writes its own CSV file by appending the
                    ' same four-digit suffix as the group name, so "Log" becomes "Log_0001" for
                    ' the second group.
                    If NumberOfLoggingGroups = 1 Then
                        db.CSVFileName = CSVFileName
                    Else
                        db.CSVFileName = CSVFileName & "_" & GroupCount.ToString("0000")
                    End If
                    db.UseTagValueToChangeCSVFileName = UseTagValueToChangeCSVFileName
                    db.TagForCSVFileName = TagForCSVFilename
                    db.CSVFileNameExtension = CSVFileNameExtension
                    db.LogToDB = LogToDB
                    db.CSVOverwriteFile = CSVOverwriteFile
                    db.LogBooleanTrueAs1 = LogBooleanTrueAs1
                    db.DBProvider = DBProviderValue
                    db.DBServerName = DBServerName
                    db.DatabaseName = DatabaseName
                    ' Each of several groups also gets its own table, with the same suffix. An
                    ' empty TableName therefore becomes "_0000", "_0001" and so on.
                    If NumberOfLoggingGroups = 1 Then
                        db.TableName = TableName
                    Else
                        db.TableName = TableName & "_" & GroupCount.ToString("0000")
                    End If
                    db.UseWinNTAuthentication = UseWinNTAuthentication
                    db.TrustServerCertificate = TrustServerCertificate
                    db.MySQLSSLMode = MySQLSSLModeValue
                    db.DBUserName = DBUserName
                    db.DBPassword = DBPassword
                    db.UseTagValueForDBServerName = UseTagValueForDBServerName
                    db.TagForDBServerName = TagForDBServerName
                    db.UseTagValueForDatabaseName = UseTagValueForDatabaseName
                    db.TagForDatabaseName = TagForDatabaseName
                    db.UseTagValueForTableName = UseTagValueForTableName
                    db.StoredProcedureLogging = StoredProcedureLogging
                    db.TagForTableName = TagForTableName
                    db.CSVSeparatorCharacter = CSVSeparatorCharacter
                    db.UseTagValueForConfirmation = UseTagValueForConfirmation
                    db.TagForConfirmation = TagForConfirmation
                    db.UseTagValueForErrors = UseTagValueForErrors
                    db.TagForErrors = TagForErrors
                    db.ConfirmWithSuccessWhenWrittenToBuffer = ConfirmWithSuccessWhenWrittenToBuffer
                    db.DoNotBufferOnError = DoNotBufferOnError
                    db.WriteDataImmediately = WriteDataImmediately
                    db.DoNotBufferOnPrimaryIndexFailure = DoNotBufferOnPrimaryIndexFailure
                    db.UseDateAndTimeField = UseDateAndTimeField
                    db.UpdateWithQueryString = UpdateWithQueryString
                    db.InsertIfQueryRecordsDoNotExist = InsertIfQueryRecordsDoNotExist
                    db.QueryString = QueryString
                    db.UseTagValueForQueryString = UseTagValueForQueryString
                    db.TagForQueryString = TagForQueryString
                    db.CreateAndVerifyTable = CreateAndVerifyTable
                    db.DoNotBufferWhenNullsAreNotAllowedInDatabase = DoNotBufferWhenNullsAreNotAllowedInDatabase
                    db.WriteSingleAfterMultipleWriteFail = WriteSingleAfterMultipleWriteFail
                    db.MultipleWriteWithTableLock = MultipleWriteWithTableLock
                    db.UseGetAppLock = UseGetAppLock
                    db.MultipleWriteWithFireEvents = MultipleWriteWithFireEvents
                    db.BulkCopyBatchSize = BulkCopyBatchSize
                    db.BulkCopyTimeout = BulkCopyTimeout
                    db.Timeout = Timeout
                    db.NumberOfRetries = NumberOfRetries
                    db.ReconnectTime = ReconnectTime
                    db.RetryWaitTime = RetryWaitTime
                    db.MultipleWriteLimit = MultipleWriteLimit
                    db.TimeStampOffsetHours = TimeStampOffsetHours
                    db.MongoDBPort = MongoDBPort
                    db.CassandraPort = CassandraPort
                    db.PostgreSQLPort = PostgreSQLPort
                    db.SQLServerPort = SQLServerPort
                    db.OraclePort = OraclePort
                    db.mySQLPort = mySQLPort
                    db.MariaDBPort = MariaDBPort
                    db.InfluxDBPort = InfluxDBPort
                    db.InfluxDBIndexedFields = InfluxDBIndexedFields
                    db.InfluxDBRetentionTime = InfluxDBRetentionTime
                    db.LoggingActive = LoggingActive
                    db.ConvertTimestampsToUTC = ConvertTimestampsToUTC
                    db.ConvertTimestampsToLocalTime = ConvertTimestampsToLocalTime
                    db.OracleUseTNSNamesFile = OracleUseTNSNamesFile
                    db.OracleTNSNamesFolder = OracleTNSNamesFolder
                    Dim InfluxDBVersionValue As VersionTypes
                    ' Only "V1" and "V2" are mapped. Any other string leaves the version at the
                    ' enum's default value.
                    Select Case InfluxDBVersion
                        Case "V1"
                            InfluxDBVersionValue = VersionTypes.V1
                        Case "V2"
                            InfluxDBVersionValue = VersionTypes.V2
                    End Select
                    db.InfluxDBVersion = InfluxDBVersionValue
                    db.InfluxDBBucket = InfluxDBBucket
                    db.InfluxDBOrg = InfluxDBOrg
                    db.InfluxDBUrl = InfluxDBUrl
                    db.InfluxDBToken = InfluxDBToken
                    db.Cluster = Cluster
                    db.AccessKey = AccessKey
                    db.SecretKey = SecretKey
                    db.RedshiftPort = RedshiftPort
                    db.AmazonRegion = AmazonRegion
                    db.Url = Url
                    db.MongoDBSrv = MongoDBSrv
                    db.EnableSSL = EnableSSL
                    db.SSLCertificate = SSLCertificate
                    db.SSLKey = SSLKey
                    ' A False result from AddDB is recorded and the loop moves on to the next
                    ' group. Groups added earlier in this call stay registered.
                    If DBs.AddDB(db) = False Then ErrorMessage = ErrorMessage & "Error Adding Logging Group " & NewGroupName & vbNewLine
                Catch
                    ' A failure while filling this group, such as DataTypes or RawTagNames being
                    ' shorter than TagNames for a Version 1 caller, is recorded under the group's
                    ' name. The loop then continues with the next group.
                    ErrorMessage = ErrorMessage & "Error Updating Paramter In Logging Group " & NewGroupName & vbNewLine
                End Try
            Next

            ' Success only when no group reported a problem. Otherwise the collected lines, one
            ' per failed group, go back as the message.
            If ErrorMessage = "" Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
            Else
                ReDim ReturnValue(1)
                ReturnValue(0) = "Error"
                ReturnValue(1) = ErrorMessage
                ' The same combined message is written to the error log only when m_LogErrors is
                ' True.
                If m_LogErrors = True Then LogError("localOneClickDatabaseProcess: " & ErrorMessage)
            End If
            Return ReturnValue
        Catch ex As Exception
            ' Only the exception message is logged. The caller receives a fixed text that does not
            ' reveal which step failed.
            If m_LogErrors = True Then LogError("ModuleCommon: localOneClickDatabase: Main Exception: " & ex.Message)
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error updating data logging groups"
            Return ReturnValue
        End Try
    End Function

End Class
