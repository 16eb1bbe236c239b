' Rebuilds a ClassDB logging configuration from serialized data in its deserialization
' constructor. It reads a stored format number first, then pulls named values from the
' SerializationInfo in blocks gated by that number. Data written with a lower number loads only
' the keys it has and takes defaults for the rest. Field definitions and data-change tags are
' rebuilt as arrays sized from stored counts, and the database password is decrypted for newer
' data. Once every setting is in place, tag-driven settings are processed, change flags are set
' and all parameters are marked for sending; any exception is logged and recorded in a flag rather
' than thrown.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Ports
Imports System.Linq
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports MongoDB
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports AutomatedSolutions
Imports System.Security.Cryptography

Partial Class ClassDB

#Region "Properties to XML interfaces to other classes"

#End Region

#Region "Serialize and Deserialize"

    ''' <summary>
    ''' Deserialization constructor with the standard ISerializable signature. Each value is fetched
    ''' by key name, and every key read depends on the stored format number. A missing key throws
    ''' and is handled by the outer Catch, which ends the load at that point.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        Try
            ' Init runs before anything is read, so every member starts with a default. Members
            ' whose version block does not apply and has no Else branch keep that default, for
            ' example m_PerformOPCDeviceRead when the stored number is below 31.
            Init()
            ' Every later block compares against this number. For example, data stored with 20
            ' reads all blocks up to ">= 20", takes the Else defaults for 21, 22, 25 and later,
            ' and leaves the no-Else blocks (23, 31 and above) at their Init values.
            Dim iDBVersionNumber As Integer = info.GetInt32("DBVersionNumber")
            ' A stored number below 1 skips the whole core block, leaving name, fields, logging
            ' and connection settings at their Init values.
            If iDBVersionNumber >= 1 Then
                m_Name = info.GetString("DBName")
                m_DBFieldsArray = {} 'Create Array
                Dim iNumberOfFields As Integer = info.GetInt32("DBFieldCount")
                ' ReDim without Preserve sizes the array to exactly the stored count. A count of 0
                ' gives ReDim(-1), an empty array, and the loop below does not run. A negative
                ' count below zero throws into the outer Catch.
                ReDim m_DBFieldsArray(iNumberOfFields - 1)
                Dim aDBField As ClassDBField
                For iIndex = 0 To CInt(iNumberOfFields - 1)
                    ' Each element is built from the same info and context together with its
                    ' position iIndex, so element order in m_DBFieldsArray follows the stored
                    ' index order.
                    aDBField = New ClassDBField(info, context, iIndex, "")
                    m_DBFieldsArray(iIndex) = aDBField
                Next
                ' The integer is read into a local first and then assigned to the member, relying
                ' on implicit conversion to the member's type; m_DBProvider and the data-change
                ' type below are handled the same way.
                Dim iTemp As Integer = info.GetInt32("LoggingType")
                m_LoggingType = iTemp
                m_LoggingRate = info.GetDouble("LoggingRate")
                m_LoggingActive = info.GetBoolean("LoggingActive")
                m_UseTagValueToActivateLogging = CBool(info.GetBoolean("UseTagValueToActivateLogging"))
                m_TagForActivateLogging = info.GetString("TagForActivateLogging")
                m_TagForEventDrivenLogging = info.GetString("TagForEventDrivenLogging")
                m_DateTimeFieldName = info.GetString("DateTimeFieldName")
                m_MilliSecondFieldName = info.GetString("MilliSecondFieldName")
                m_CreateOnlyOneRecord = info.GetBoolean("CreateOnlyOneRecord")
                ' GetValue returns an Object of the requested TimeSpan type, which is converted
                ' implicitly on assignment.
                m_TimeOfDayToLogData = info.GetValue("TimeOfDayToLogData", GetType(TimeSpan))
                m_SetDateAndTimeToPreviousDay = info.GetBoolean("SetDateAndTimeToPreviousDay")
                m_RemoveOldData = info.GetBoolean("RemoveOldData")
                m_RemoveOldDataDays = info.GetInt32("RemoveOldDataDays")
                m_LogToCSV = info.GetBoolean("LogToCSV")
                m_AppendDateToCSVFileName = info.GetBoolean("AppendDateToCSVFileName")
                m_AppendHourToCSVFileName = info.GetBoolean("AppendHourToCSVFileName")
                m_AppendMinuteToCSVFileName = info.GetBoolean("AppendMinuteToCSVFileName")
                m_PathForCSVFileName = info.GetString("PathForCSVFileName")
                m_UseTagValueToChangePathForCSVFileName = info.GetBoolean("UseTagValueToChangePathForCSVFileName")
                m_TagForPathForCSVFileName = info.GetString("TagForPathForCSVFileName")
                m_CSVFileName = info.GetString("CSVFileName")
                m_UseTagValueToChangeCSVFileName = info.GetBoolean("UseTagValueToChangeCSVFileName")
                m_TagForCSVFileName = info.GetString("TagForCSVFileName")
                m_LogToDB = info.GetBoolean("LogToDB")
                iTemp = info.GetInt32("DBProvider")
                m_DBProvider = iTemp
                m_DBServerName = info.GetString("DBServerName")
                ' The server name is written to the custom log only when transaction data logging
                ' is on and its group filter is either empty or equal to this object's name.
                If OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then OASLogs.LogCustomString(m_Name, "ClassDB: New from file load: m_DBServerName: " & m_DBServerName)
                m_DatabaseName = info.GetString("DatabaseName")
                m_TableName = info.GetString("TableName")
                m_UseWinNTAuthentication = info.GetBoolean("UseWinNTAuthentication")
                m_DBUserName = info.GetString("DBUserName")
                ' From format 13 onward the stored password text is passed through DecryptData.
                ' Older data holds the password as plain stored text and is assigned directly.
                If iDBVersionNumber >= 13 Then
                    Dim encryption As New ClassSecEncrypt("ENCRYPTION_PASSPHRASE_PLACEHOLDER")
                    Dim StoredPassword As String = info.GetString("DBPassword")
                    m_DBPassword = encryption.DecryptData(StoredPassword)
                Else
                    m_DBPassword = info.GetString("DBPassword")
                End If
                m_UseTagValueForDBServerName = info.GetBoolean("UseTagValueForDBServerName")
                m_TagForDBServerName = info.GetString("TagForDBServerName")
                m_UseTagValueForDatabaseName = info.GetBoolean("UseTagValueForDatabaseName")
                m_TagForDatabaseName = info.GetString("TagForDatabaseName")
                m_UseTagValueForTableName = info.GetBoolean("UseTagValueForTableName")
                m_TagForTableName = info.GetString("TagForTableName")
            End If
            If iDBVersionNumber >= 2 Then m_CSVSeparatorCharacter = info.GetString("CSVSeparatorCharacter")
            If iDBVersionNumber >= 3 Then
                m_UseMilliSecondFieldName = info.GetBoolean("UseMilliSecondFieldName")
                m_UseMicroSecondFieldName = info.GetBoolean("UseMicroSecondFieldName")
                m_MicroSecondFieldName = info.GetString("MicroSecondFieldName")
                m_UseNanoSecondFieldName = info.GetBoolean("UseNanoSecondFieldName")
                m_NanoSecondFieldName = info.GetString("NanoSecondFieldName")
            End If
            If iDBVersionNumber >= 4 Then
                m_UseTagValueForConfirmation = info.GetBoolean("UseTagValueForConfirmation")
                m_TagForConfirmation = info.GetString("TagForConfirmation")
                m_UseTagValueForErrors = info.GetBoolean("UseTagValueForErrors")
                m_TagForErrors = info.GetString("TagForErrors")
            End If
            If iDBVersionNumber >= 5 Then
                m_DataChangeTagFieldName = info.GetString("DataChangeTagFieldName")
                m_DataChangeValueFieldName = info.GetString("DataChangeValueFieldName")
                Dim iTemp As Integer = info.GetInt32("DataChangeValueDataType")
                m_DataChangeValueDataType = iTemp
                m_DataChangeValueTextLength = info.GetInt32("DataChangeValueTextLength")
            End If
            If iDBVersionNumber >= 8 Then
                ' The initial empty assignment is replaced at once by the ReDim below. The count
                ' itself is read outside the inner Try, so a missing count still goes to the outer
                ' Catch.
                m_DataChangeTagsWithAlias = {} 'Create Array
                Dim iNumberOfTags As Integer = info.GetInt32("DataChangeTagCount")
                ReDim m_DataChangeTagsWithAlias(iNumberOfTags - 1)
                ' Any failure while reading a tag or alias pair discards the whole list (set to an
                ' empty array) but lets loading continue with the remaining settings.
                Try
                    Dim sTempTagName As String
                    Dim sTempAlias As String
                    For iIndex = 0 To CInt(iNumberOfTags - 1)
                        ' Keys are built by appending the index, giving "DataChangeTag0" and
                        ' "DataChangeAlias0", then "DataChangeTag1" and so on, up to count minus
                        ' one.
                        sTempTagName = info.GetString("DataChangeTag" & iIndex.ToString)
                        sTempAlias = info.GetString("DataChangeAlias" & iIndex.ToString)
                        m_DataChangeTagsWithAlias(iIndex) = New ClassTagNamesWithAlias(sTempTagName, sTempAlias)
                    Next
                Catch ex As Exception
                    m_DataChangeTagsWithAlias = {}
                End Try
            ElseIf iDBVersionNumber >= 5 Then
                m_DataChangeTagsWithAlias = {} 'Create Array
                Dim iNumberOfTags As Integer = info.GetInt32("DataChangeTagCount")
                ReDim m_DataChangeTagsWithAlias(iNumberOfTags - 1)
                Dim sTempTagName As String
                For iIndex = 0 To CInt(iNumberOfTags - 1)
                    sTempTagName = info.GetString("DataChangeTag" & iIndex.ToString)
                    m_DataChangeTagsWithAlias(iIndex) = New ClassTagNamesWithAlias(sTempTagName, sTempTagName)
                Next
            End If
            If iDBVersionNumber >= 6 Then
                m_AppendYearToCSVFileName = info.GetBoolean("AppendYearToCSVFileName")
                m_AppendMonthToCSVFileName = info.GetBoolean("AppendMonthToCSVFileName")
                m_AppendDayToCSVFileName = info.GetBoolean("AppendDayToCSVFileName")
            End If
            If iDBVersionNumber >= 7 Then m_DataChangeDeadband = info.GetDouble("DataChangeDeadband")
            If iDBVersionNumber >= 9 Then m_DisableNewTimeStampCheck = info.GetBoolean("DisableNewTimeStampCheck")
            If iDBVersionNumber >= 10 Then m_CreatePrimaryIndexForEventLogging = info.GetBoolean("CreatePrimaryIndexForEventLogging")
            If iDBVersionNumber >= 11 Then m_KeepItemsOnScanWhenDisabled = info.GetBoolean("KeepItemsOnScanWhenDisabled")
            If iDBVersionNumber >= 12 Then
                m_UseDateAndTimeField = info.GetBoolean("UseDateAndTimeField")
                m_UpdateWithQueryString = info.GetBoolean("UpdateWithQueryString")
                m_InsertIfQueryRecordsDoNotExist = info.GetBoolean("InsertIfQueryRecordsDoNotExist")
                m_QueryString = info.GetString("QueryString")
                m_UseTagValueForQueryString = info.GetBoolean("UseTagValueForQueryString")
                m_TagForQueryString = info.GetString("TagForQueryString")
            End If
            ' From here on most blocks supply an explicit Else default, so older data gets a fixed
            ' value instead of whatever Init left. For example, table creation and verification
            ' defaults to True.
            If iDBVersionNumber >= 14 Then
                m_CreateAndVerifyTable = info.GetBoolean("CreateAndVerifyTable")
            Else
                m_CreateAndVerifyTable = True
            End If
            If iDBVersionNumber >= 15 Then
                Dim iTemp = info.GetInt32("EventDrivenDigitalLogType")
                m_EventDrivenDigitalLogType = iTemp
            Else
                m_EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.FalseToTrue
            End If
            If iDBVersionNumber >= 16 Then
                m_DoNotBufferWhenNullsAreNotAllowedInDatabase = info.GetBoolean("DoNotBufferWhenNullsAreNotAllowedInDatabase")
            Else
                m_DoNotBufferWhenNullsAreNotAllowedInDatabase = False
            End If
            If iDBVersionNumber >= 17 Then
                m_WriteSingleAfterMultipleWriteFail = info.GetBoolean("WriteSingleAfterMultipleWriteFail")
                m_MultipleWriteWithTableLock = info.GetBoolean("MultipleWriteWithTableLock")
                m_BulkCopyBatchSize = info.GetInt32("BulkCopyBatchSize")
            Else
                m_WriteSingleAfterMultipleWriteFail = True
                m_MultipleWriteWithTableLock = False
                ' Nothing assigned to an Integer gives 0.
                m_BulkCopyBatchSize = Nothing
            End If
            If iDBVersionNumber >= 18 Then
                m_ConfirmWithSuccessWhenWrittenToBuffer = info.GetBoolean("ConfirmWithSuccessWhenWrittenToBuffer")
            Else
                m_ConfirmWithSuccessWhenWrittenToBuffer = False
            End If
            If iDBVersionNumber >= 19 Then
                m_MultipleWriteLimit = info.GetInt32("MultipleWriteLimit")
            Else
                ' Data older than format 19 gets a multiple-write limit of 10.
                m_MultipleWriteLimit = 10
            End If
            If iDBVersionNumber >= 20 Then
                m_TimeStampOffsetHours = info.GetInt32("TimeStampOffsetHours")
            Else
                m_TimeStampOffsetHours = 0
            End If
            If iDBVersionNumber >= 21 Then
                m_MultipleWriteWithFireEvents = info.GetBoolean("MultipleWriteWithFireEvents")
            Else
                m_MultipleWriteWithFireEvents = False
            End If
            If iDBVersionNumber >= 22 Then
                m_DisableLoggingInitialValuesOnActive = info.GetBoolean("DisableLoggingInitialValuesOnActive")
            Else
                m_DisableLoggingInitialValuesOnActive = False
            End If
            If iDBVersionNumber >= 23 Then
                m_IncludeTimeField = info.GetBoolean("IncludeTimeField")
                m_TimeFieldName = info.GetString("TimeFieldName")
            End If
            If iDBVersionNumber >= 25 Then
                m_SnapshotTime = info.GetDouble("SnapshotTime")
            Else
                ' Data older than format 25 gets a snapshot time of 60.
                m_SnapshotTime = 60
            End If
            If iDBVersionNumber >= 26 Then
                m_StoredProcedureLogging = info.GetBoolean("StoredProcedureLogging")
            Else
                m_StoredProcedureLogging = False
            End If
            If iDBVersionNumber >= 27 Then
                m_IncludeCSVHeader = info.GetBoolean("IncludeCSVHeader")
            Else
                m_IncludeCSVHeader = True
            End If
            If iDBVersionNumber >= 28 Then
                m_UseGetAppLock = info.GetBoolean("UseGetAppLock")
            Else
                m_UseGetAppLock = False
            End If
            If iDBVersionNumber >= 29 Then
                m_DoNotBufferOnError = info.GetBoolean("DoNotBufferOnError")
                m_DoNotBufferOnPrimaryIndexFailure = info.GetBoolean("DoNotBufferOnPrimaryIndexFailure")
            Else
                m_DoNotBufferOnError = False
                m_DoNotBufferOnPrimaryIndexFailure = False
            End If
            If iDBVersionNumber >= 30 Then
                m_CSVFileNameExtension = info.GetString("CSVFileNameExtension")
            Else
                ' Data older than format 30 gets the ".csv" extension.
                m_CSVFileNameExtension = ".csv"
            End If
            If iDBVersionNumber >= 31 Then
                m_PerformOPCDeviceRead = info.GetBoolean("PerformOPCDeviceRead")
            End If
            If iDBVersionNumber >= 32 Then
                m_EnableTransactionIDProcessing = info.GetBoolean("EnableTransactionIDProcessing")
            End If
            If iDBVersionNumber >= 33 Then
                m_MongoDBPort = info.GetInt32("MongoDBPort")
                m_CassandraPort = info.GetInt32("CassandraPort")
                m_PostgreSQLPort = info.GetInt32("PostgreSQLPort")
            End If
            If iDBVersionNumber >= 34 Then
                m_SQLServerPort = info.GetInt32("SQLServerPort")
                m_OraclePort = info.GetInt32("OraclePort")
                m_mySQLPort = info.GetInt32("mySQLPort")
                m_MariaDBPort = info.GetInt32("MariaDBPort")
            End If
            If iDBVersionNumber >= 35 Then
                m_IncrementTimeWhenMultipleTagsPerField = info.GetDouble("IncrementTimeWhenMultipleTagsPerField")
            End If
            If iDBVersionNumber >= 36 Then
                m_DateTimeFieldHighRes = info.GetBoolean("DateTimeFieldHighRes")
            End If
            If iDBVersionNumber >= 37 Then
                m_ConvertTimestampsToUTC = info.GetBoolean("ConvertTimestampsToUTC")
                m_ConvertTimestampsToLocalTime = info.GetBoolean("ConvertTimestampsToLocalTime")
            End If
            If iDBVersionNumber >= 38 Then
                m_InfluxDBPort = info.GetInt32("InfluxDBPort")
            End If
            If iDBVersionNumber >= 39 Then
                m_InfluxDBIndexedFields = info.GetString("InfluxDBIndexedFields")
            End If
            If iDBVersionNumber >= 40 Then
                m_InfluxDBRetentionTime = info.GetString("InfluxDBRetentionTime")
            End If
            If iDBVersionNumber >= 41 Then
                m_ConnectTimeout = info.GetInt32("ConnectTimeout")
            End If
            If iDBVersionNumber >= 42 Then
                m_CSVOverwriteFile = info.GetBoolean("CSVOverwriteFile")
            End If
            If iDBVersionNumber >= 43 Then
                Dim iTemp = info.GetInt32("InfluxDBVersion")
                m_InfluxDBVersion = iTemp
                m_InfluxDBBucket = info.GetString("InfluxDBBucket")
                m_InfluxDBOrg = info.GetString("InfluxDBOrg")
                m_InfluxDBUrl = info.GetString("InfluxDBUrl")
                m_InfluxDBToken = info.GetString("InfluxDBToken")
            End If
            If iDBVersionNumber >= 44 Then
                m_OracleUseTNSNamesFile = info.GetBoolean("OracleUseTNSNamesFile")
                m_OracleTNSNamesFolder = info.GetString("OracleTNSNamesFolder")
            End If
            If iDBVersionNumber >= 45 Then
                m_UseTagValueForLoggingRate = info.GetBoolean("UseTagValueForLoggingRate")
                m_TagForLoggingRate = info.GetString("TagForLoggingRate")
            End If
            If iDBVersionNumber >= 46 Then
                m_LogBooleanTrueAs1 = info.GetBoolean("LogBooleanTrueAs1")
            End If
            If iDBVersionNumber >= 47 Then
                m_RedshiftPort = info.GetInt32("RedshiftPort")
                m_Cluster = info.GetString("Cluster")
                m_AccessKey = info.GetString("AccessKey")
                m_SecretKey = info.GetString("SecretKey")
            End If
            If iDBVersionNumber >= 48 Then
                m_AmazonRegion = info.GetString("AmazonRegion")
            End If
            If iDBVersionNumber >= 49 Then
                m_Url = info.GetString("Url")
            End If
            If iDBVersionNumber >= 50 Then
                m_RemoveOldCSVFiles = info.GetBoolean("RemoveOldCSVFiles")
                m_RemoveOldCSVFilesDays = info.GetInt32("RemoveOldCSVFilesDays")
            End If
            If iDBVersionNumber >= 51 Then
                m_WithTimeZone = info.GetBoolean("WithTimeZone")
            End If
            If iDBVersionNumber >= 52 Then
                m_LogWithTimeZone = info.GetBoolean("LogWithTimeZone")
            End If
            If iDBVersionNumber >= 53 Then
                m_BulkCopyTimeout = info.GetInt32("BulkCopyTimeout")
                m_Timeout = info.GetInt32("Timeout")
                ' For data stored with a format from 53 through 59, a retry count of exactly 3 is
                ' changed to 0. For example, format 55 holding 3 loads as 0, while format 60
                ' holding 3 stays 3, and format 55 holding 2 stays 2.
                m_NumberOfRetries = info.GetInt32("NumberOfRetries")
                ' V3.530 
                If iDBVersionNumber < 60 AndAlso m_NumberOfRetries = 3 Then m_NumberOfRetries = 0
                m_ReconnectTime = info.GetInt32("ReconnectTime")
            End If
            If iDBVersionNumber >= 54 Then
                m_RetryWaitTime = info.GetDouble("RetryWaitTime")
            End If
            If iDBVersionNumber >= 55 Then
                m_DisableLoggingNullValues = info.GetBoolean("DisableLoggingNullValues")
            End If
            If iDBVersionNumber >= 56 Then
                m_MongoDBSrv = info.GetBoolean("MongoDBSrv")
            End If
            If iDBVersionNumber >= 57 Then
                m_EnableSSL = info.GetBoolean("EnableSSL")
                m_SSLCertificate = info.GetString("SSLCertificate")
                m_SSLKey = info.GetString("SSLKey")
            End If
            If iDBVersionNumber >= 58 Then
                m_MySQLSSLMode = info.GetInt32("MySQLSSLMode")
            End If
            ' SerializationInfo looks up values by name, so reading this format 62 key before the
            ' format 61 block does not change the result.
            If iDBVersionNumber >= 62 Then
                m_TrustServerCertificate = info.GetBoolean("TrustServerCertificate")
            End If
            ' Before format 61 only the time format is derived, and the date format keeps its Init
            ' value. The millisecond flag used here was itself loaded only from format 3 onward;
            ' otherwise it holds its Init value.
            If iDBVersionNumber >= 61 Then
                m_Date_Format = info.GetString("Date_Format")
                m_Time_Format = info.GetString("Time_Format")
            Else
                ' With milliseconds enabled the format becomes "HH:mm:ss.fff", for example
                ' 14:05:09.123; without, "HH:mm:ss".
                If m_UseMilliSecondFieldName Then
                    m_Time_Format = "HH:mm:ss.fff"
                Else
                    m_Time_Format = "HH:mm:ss"
                End If
            End If
            ' V3.530 If default unchanged then set appropriately
            If OASSystem.LinuxOS Then
                ' Only an exact match of the other platform's default path is swapped. On Linux,
                ' "C:\" becomes "/home/", while a path such as "C:\Data\" is left as loaded.
                If m_PathForCSVFileName = "C:\" Then m_PathForCSVFileName = "/home/"
            ElseIf OASSystem.WinOS Then
                If m_PathForCSVFileName = "/home/" Then m_PathForCSVFileName = "C:\"
            End If
            ' These calls run only after every stored setting has been assigned, so they act on
            ' the loaded values rather than the Init defaults. They are skipped entirely if any
            ' read above threw.
            SetupCSVDataChangeFields()
            ProcessTagValueToActivateLogging()
            ProcessTagForLoggingRate()
            ProcessTagValueToChangePathForCSVFileName()
            ProcessTagTagValueToChangeCSVFileName()
            ProcessTagValueForDBServerName()
            ProcessTagValueForDatabaseName()
            ProcessTagValueForTableName()
            SetDataChangeTagsWithAliasChanged()
            SetFieldsChanged()
            ' Or evaluates both sides. If tag activation is off, or it is on but no tag is named,
            ' the actual logging state copies the stored LoggingActive. For example, UseTag True
            ' with tag "" still copies the stored value; UseTag True with a named tag leaves the
            ' actual state unchanged here.
            If Not m_UseTagValueToActivateLogging Or m_TagForActivateLogging = "" Then m_LoggingActiveActual = m_LoggingActive
            ' Queues a LoggingActive change notification, and SendAllParameters then marks the
            ' full parameter set for sending.
            PropertyChanged("LoggingActive") 'Mark to send
            SendAllParameters = True
            ' When the flag recording an earlier failure is set, it is cleared and an OK entry is
            ' logged. That entry uses the same "File - 001" code as the exception entry in the
            ' Catch below, so the two pair up.
            If m_SystemErrorFile1 = True Then
                m_SystemErrorFile1 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "File - 001", 1, "ClassDB: New: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Any exception ends the load at the failing read. Members read before it keep their
            ' loaded values, later ones keep their Init values, and the processing and
            ' notification steps above do not run; setting the flag lets the next successful load
            ' log the OK entry.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "File - 001", 1, "ClassDB: New: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorFile1 = True
        End Try

    End Sub

#End Region

End Class
