' Serializes the logging configuration of a ClassDB into a SerializationInfo, reacts to property
' changes by raising refresh and resend flags or re-registering event tags, and builds the
' two-column field layout used for data-change CSV logging. GetObjectData writes a version number
' first, then hands each field object the same info to add its own entries, then stores every
' setting under its own key. PropertyChanged dispatches on the property name to the ProcessTag
' helpers. Each helper adds or removes an event tag whose key is a fixed prefix plus m_Name, and
' records the outcome in a matching _Added field. GetObjectData, PropertyChanged and
' SetupCSVDataChangeFields each keep an error flag, so a success message is logged only once, on
' the first clean run after a logged exception.
Imports System.Runtime.Serialization


Partial Public Class ClassDB
    Implements ISerializable


    ''' <summary>
    ''' Writes every setting as a named entry. SerializationInfo looks entries up by name, so the
    ''' order of AddValue calls does not affect reading. AddValue throws if a name is added twice,
    ''' so every key here must be unique, including the keys the field objects add. Any exception is
    ''' caught at the bottom and logged, and the stream then holds only the entries written before
    ''' the failure.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Try
            Dim DBVersionNumber As Integer
            Dim i, J As Integer
            Dim EncryptedPassWord As String

            ' This number is written before anything else, so the reading side can tell which
            ' layout of keys it is dealing with.
            DBVersionNumber = 62 'Change when a breaking serialization change happens

            info.AddValue("DBVersionNumber", DBVersionNumber)

            info.AddValue("DBName", m_Name)

            ' The count is stored before the fields themselves. An empty array gives a count of 0
            ' and the loop below does not run.
            info.AddValue("DBFieldCount", m_DBFieldsArray.GetLength(0))
            For i = 0 To m_DBFieldsArray.GetLength(0) - 1
                ' Each field gets its own index i and an empty prefix, and it writes its own
                ' entries into the same info.
                m_DBFieldsArray(i).GetObjectData(info, context, i, "")
            Next i

            ' Enum values are stored as Integer through J. J is reused for each enum, so its value
            ' only matters right after each assignment.
            J = CInt(m_LoggingType)
            info.AddValue("LoggingType", J)
            info.AddValue("LoggingRate", m_LoggingRate)
            info.AddValue("LoggingActive", m_LoggingActive)
            info.AddValue("UseTagValueToActivateLogging", m_UseTagValueToActivateLogging)
            info.AddValue("TagForActivateLogging", m_TagForActivateLogging)
            info.AddValue("TagForEventDrivenLogging", m_TagForEventDrivenLogging)
            info.AddValue("DateTimeFieldName", m_DateTimeFieldName)
            info.AddValue("MilliSecondFieldName", m_MilliSecondFieldName)
            info.AddValue("CreateOnlyOneRecord", m_CreateOnlyOneRecord)
            info.AddValue("TimeOfDayToLogData", m_TimeOfDayToLogData)
            info.AddValue("SetDateAndTimeToPreviousDay", m_SetDateAndTimeToPreviousDay)
            info.AddValue("RemoveOldData", m_RemoveOldData)
            info.AddValue("RemoveOldDataDays", m_RemoveOldDataDays)
            info.AddValue("LogToCSV", m_LogToCSV)
            info.AddValue("AppendDateToCSVFileName", m_AppendDateToCSVFileName)
            info.AddValue("AppendHourToCSVFileName", m_AppendHourToCSVFileName)
            info.AddValue("AppendMinuteToCSVFileName", m_AppendMinuteToCSVFileName)
            info.AddValue("PathForCSVFileName", m_PathForCSVFileName)
            info.AddValue("UseTagValueToChangePathForCSVFileName", m_UseTagValueToChangePathForCSVFileName)
            info.AddValue("TagForPathForCSVFileName", m_TagForPathForCSVFileName)
            info.AddValue("CSVFileName", m_CSVFileName)
            info.AddValue("UseTagValueToChangeCSVFileName", m_UseTagValueToChangeCSVFileName)
            info.AddValue("TagForCSVFileName", m_TagForCSVFileName)
            info.AddValue("LogToDB", m_LogToDB)
            J = CInt(m_DBProvider)
            info.AddValue("DBProvider", J)
            info.AddValue("DBServerName", m_DBServerName)
            info.AddValue("DatabaseName", m_DatabaseName)
            info.AddValue("TableName", m_TableName)
            info.AddValue("UseWinNTAuthentication", m_UseWinNTAuthentication)
            info.AddValue("DBUserName", m_DBUserName)
            ' Only the encrypted text goes into the stream, under the DBPassword key. The
            ' in-memory m_DBPassword is passed in and left as it was.
            Dim AppSec As New ClassSecEncrypt("ENCRYPTION_PASSPHRASE_PLACEHOLDER")
            EncryptedPassWord = AppSec.EncryptData(m_DBPassword)
            info.AddValue("DBPassword", EncryptedPassWord)
            info.AddValue("UseTagValueForDBServerName", m_UseTagValueForDBServerName)
            info.AddValue("TagForDBServerName", m_TagForDBServerName)
            info.AddValue("UseTagValueForDatabaseName", m_UseTagValueForDatabaseName)
            info.AddValue("TagForDatabaseName", m_TagForDatabaseName)
            info.AddValue("UseTagValueForTableName", m_UseTagValueForTableName)
            info.AddValue("TagForTableName", m_TagForTableName)
            info.AddValue("CSVSeparatorCharacter", m_CSVSeparatorCharacter)
            info.AddValue("UseMilliSecondFieldName", m_UseMilliSecondFieldName)
            info.AddValue("UseMicroSecondFieldName", m_UseMicroSecondFieldName)
            info.AddValue("MicroSecondFieldName", m_MicroSecondFieldName)
            info.AddValue("UseNanoSecondFieldName", m_UseNanoSecondFieldName)
            info.AddValue("NanoSecondFieldName", m_NanoSecondFieldName)
            info.AddValue("UseTagValueForConfirmation", m_UseTagValueForConfirmation)
            info.AddValue("TagForConfirmation", m_TagForConfirmation)
            info.AddValue("UseTagValueForErrors", m_UseTagValueForErrors)
            info.AddValue("TagForErrors", m_TagForErrors)
            info.AddValue("DataChangeTagFieldName", m_DataChangeTagFieldName)
            info.AddValue("DataChangeValueFieldName", m_DataChangeValueFieldName)
            J = CInt(m_DataChangeValueDataType)
            info.AddValue("DataChangeValueDataType", J)
            info.AddValue("DataChangeValueTextLength", m_DataChangeValueTextLength)
            ' The count is written before the loop. With two entries the loop adds DataChangeTag0,
            ' DataChangeAlias0, DataChangeTag1 and DataChangeAlias1.
            info.AddValue("DataChangeTagCount", m_DataChangeTagsWithAlias.GetLength(0))
            ' An exception while walking the tag/alias array is swallowed here. The settings after
            ' the loop are still written and the outer catch is not reached.
            Try
                For i = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                    info.AddValue("DataChangeTag" & i.ToString, m_DataChangeTagsWithAlias(i).TagName)
                    info.AddValue("DataChangeAlias" & i.ToString, m_DataChangeTagsWithAlias(i).AliasName)
                Next i
            Catch
            End Try
            info.AddValue("AppendYearToCSVFileName", m_AppendYearToCSVFileName)
            info.AddValue("AppendMonthToCSVFileName", m_AppendMonthToCSVFileName)
            info.AddValue("AppendDayToCSVFileName", m_AppendDayToCSVFileName)
            info.AddValue("DataChangeDeadband", m_DataChangeDeadband)
            info.AddValue("DisableNewTimeStampCheck", m_DisableNewTimeStampCheck)
            info.AddValue("CreatePrimaryIndexForEventLogging", m_CreatePrimaryIndexForEventLogging)
            info.AddValue("KeepItemsOnScanWhenDisabled", m_KeepItemsOnScanWhenDisabled)
            info.AddValue("UseDateAndTimeField", m_UseDateAndTimeField)
            info.AddValue("UpdateWithQueryString", m_UpdateWithQueryString)
            info.AddValue("InsertIfQueryRecordsDoNotExist", m_InsertIfQueryRecordsDoNotExist)
            info.AddValue("QueryString", m_QueryString)
            info.AddValue("UseTagValueForQueryString", m_UseTagValueForQueryString)
            info.AddValue("TagForQueryString", m_TagForQueryString)
            info.AddValue("CreateAndVerifyTable", m_CreateAndVerifyTable)
            J = CInt(m_EventDrivenDigitalLogType)
            info.AddValue("EventDrivenDigitalLogType", J)
            info.AddValue("DoNotBufferWhenNullsAreNotAllowedInDatabase", m_DoNotBufferWhenNullsAreNotAllowedInDatabase)
            info.AddValue("WriteSingleAfterMultipleWriteFail", m_WriteSingleAfterMultipleWriteFail)
            info.AddValue("MultipleWriteWithTableLock", m_MultipleWriteWithTableLock)
            info.AddValue("BulkCopyBatchSize", m_BulkCopyBatchSize)
            info.AddValue("ConfirmWithSuccessWhenWrittenToBuffer", m_ConfirmWithSuccessWhenWrittenToBuffer)
            info.AddValue("MultipleWriteLimit", m_MultipleWriteLimit)
            info.AddValue("TimeStampOffsetHours", m_TimeStampOffsetHours)
            info.AddValue("MultipleWriteWithFireEvents", m_MultipleWriteWithFireEvents)
            info.AddValue("DisableLoggingInitialValuesOnActive", m_DisableLoggingInitialValuesOnActive)
            info.AddValue("IncludeTimeField", m_IncludeTimeField)
            info.AddValue("TimeFieldName", m_TimeFieldName)
            ' Always writes False, whatever the object's state, so the ParallelProcessing key is
            ' still present in the stream.
            info.AddValue("ParallelProcessing", False) 'Deprecated
            info.AddValue("SnapshotTime", m_SnapshotTime)
            info.AddValue("StoredProcedureLogging", m_StoredProcedureLogging)
            info.AddValue("IncludeCSVHeader", m_IncludeCSVHeader)
            info.AddValue("UseGetAppLock", m_UseGetAppLock)
            info.AddValue("DoNotBufferOnError", m_DoNotBufferOnError)
            info.AddValue("WriteDataImmediately", m_WriteDataImmediately)
            info.AddValue("DoNotBufferOnPrimaryIndexFailure", m_DoNotBufferOnPrimaryIndexFailure)
            info.AddValue("CSVFileNameExtension", m_CSVFileNameExtension)
            info.AddValue("PerformOPCDeviceRead", m_PerformOPCDeviceRead)
            info.AddValue("EnableTransactionIDProcessing", m_EnableTransactionIDProcessing)
            info.AddValue("MongoDBPort", m_MongoDBPort)
            info.AddValue("CassandraPort", m_CassandraPort)
            info.AddValue("PostgreSQLPort", m_PostgreSQLPort)
            info.AddValue("SQLServerPort", m_SQLServerPort)
            info.AddValue("OraclePort", m_OraclePort)
            info.AddValue("mySQLPort", m_mySQLPort)
            info.AddValue("MariaDBPort", m_MariaDBPort)
            info.AddValue("IncrementTimeWhenMultipleTagsPerField", m_IncrementTimeWhenMultipleTagsPerField)
            info.AddValue("DateTimeFieldHighRes", m_DateTimeFieldHighRes)
            info.AddValue("ConvertTimestampsToUTC", m_ConvertTimestampsToUTC)
            info.AddValue("ConvertTimestampsToLocalTime", m_ConvertTimestampsToLocalTime)
            info.AddValue("InfluxDBPort", m_InfluxDBPort)
            info.AddValue("InfluxDBIndexedFields", m_InfluxDBIndexedFields)
            info.AddValue("InfluxDBRetentionTime", m_InfluxDBRetentionTime)
            info.AddValue("ConnectTimeout", m_ConnectTimeout)
            info.AddValue("CSVOverwriteFile", m_CSVOverwriteFile)
            J = CInt(m_InfluxDBVersion)
            info.AddValue("InfluxDBVersion", J)
            info.AddValue("InfluxDBBucket", m_InfluxDBBucket)
            info.AddValue("InfluxDBOrg", m_InfluxDBOrg)
            info.AddValue("InfluxDBUrl", m_InfluxDBUrl)
            info.AddValue("InfluxDBToken", m_InfluxDBToken)
            info.AddValue("OracleUseTNSNamesFile", m_OracleUseTNSNamesFile)
            info.AddValue("OracleTNSNamesFolder", m_OracleTNSNamesFolder)
            info.AddValue("UseTagValueForLoggingRate", m_UseTagValueForLoggingRate)
            info.AddValue("TagForLoggingRate", m_TagForLoggingRate)
            info.AddValue("LogBooleanTrueAs1", m_LogBooleanTrueAs1)
            info.AddValue("RedshiftPort", m_RedshiftPort)
            info.AddValue("Cluster", m_Cluster)
            info.AddValue("AccessKey", m_AccessKey)
            info.AddValue("SecretKey", m_SecretKey)
            info.AddValue("AmazonRegion", m_AmazonRegion)
            info.AddValue("Url", m_Url)
            info.AddValue("RemoveOldCSVFiles", m_RemoveOldCSVFiles)
            info.AddValue("RemoveOldCSVFilesDays", m_RemoveOldCSVFilesDays)
            info.AddValue("WithTimeZone", m_WithTimeZone)
            info.AddValue("LogWithTimeZone", m_LogWithTimeZone)
            info.AddValue("BulkCopyTimeout", m_BulkCopyTimeout)
            info.AddValue("Timeout", m_Timeout)
            info.AddValue("NumberOfRetries", m_NumberOfRetries)
            info.AddValue("ReconnectTime", m_ReconnectTime)
            info.AddValue("RetryWaitTime", m_RetryWaitTime)
            info.AddValue("DisableLoggingNullValues", m_DisableLoggingNullValues)
            info.AddValue("MongoDBSrv", m_MongoDBSrv)
            info.AddValue("EnableSSL", m_EnableSSL)
            info.AddValue("SSLCertificate", m_SSLCertificate)
            info.AddValue("SSLKey", m_SSLKey)
            ' Same enum-to-Integer pattern as LoggingType and DBProvider above.
            J = CInt(m_MySQLSSLMode)
            info.AddValue("MySQLSSLMode", J)
            info.AddValue("TrustServerCertificate", m_TrustServerCertificate)
            info.AddValue("Date_Format", m_Date_Format)
            info.AddValue("Time_Format", m_Time_Format)
            ' m_SystemErrorFile2 is only True after an earlier call failed. The first successful
            ' run after that logs one OK message and clears the flag, so later successes log
            ' nothing.
            If m_SystemErrorFile2 Then
                m_SystemErrorFile2 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "File - 002", 2, "ClassDB: GetObjectData: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' The exception is logged with a stack frame, and the flag is set so the next
            ' successful serialization reports recovery.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "File - 002", 2, "ClassDB: GetObjectData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorFile2 = True
        End Try
    End Sub


    ''' <summary>
    ''' Maps a changed property name to the follow-up work it needs: setting refresh flags, setting
    ''' SendAllParameters, or re-evaluating event-tag registrations. Names not listed in the Select
    ''' do nothing beyond the error-flag bookkeeping at the end. Exceptions are caught and logged
    ''' together with the property name.
    ''' </summary>
    Public Sub PropertyChanged(ByVal propertyName As String)
        Try
            Select Case propertyName
                ' Every event-tag key ends with m_Name, so after a rename each ProcessTag helper
                ' runs again and registers under the new name. RemoveEventTagsOfUnusedClassDBs is
                ' set alongside.
                Case "DBName"
                    RemoveEventTagsOfUnusedClassDBs = True
                    ProcessTagValueToActivateLogging()
                    ProcessTagForLoggingRate()
                    ProcessTagValueToChangePathForCSVFileName()
                    ProcessTagTagValueToChangeCSVFileName()
                    ProcessTagValueForDBServerName()
                    ProcessTagValueForDatabaseName()
                    ProcessTagValueForTableName()
                    SendAllParameters = True

                ' A change to the field list sets the refresh flag and the fields-changed flag,
                ' and asks for all parameters to be sent again.
                Case "DBFields"
                    SetRefreshAllLogDataNeeded()
                    SetFieldsChanged()
                    SendAllParameters = True

                Case "LoggingType"
                    SetRefreshAllLogDataNeeded()

                Case "LoggingRate"
                    SetRefreshAllLogDataNeeded()

                Case "UseTagValueForLoggingRate"
                    ProcessTagForLoggingRate()

                Case "TagForLoggingRate"
                    ProcessTagForLoggingRate()

                Case "LoggingActive"
                    ' The branch depends on m_LoggingActiveActual, not on the LoggingActive
                    ' setting itself. When it is False, a refresh is requested only if items are
                    ' to stay on scan while disabled.
                    If m_LoggingActiveActual = False Then
                        ' With LoggingType None or ContinuousNarrow, no refresh is requested in
                        ' either branch. For example, ContinuousNarrow with
                        ' KeepItemsOnScanWhenDisabled True still skips the refresh.
                        If m_KeepItemsOnScanWhenDisabled = True AndAlso m_LoggingType <> LoggingTypeTypes.None And m_LoggingType <> LoggingTypeTypes.ContinuousNarrow Then
                            ' The full-refresh flag is set before the general refresh flag, the
                            ' same order as in the other branch.
                            SetRefreshAllLogDataFullRefreshNeeded()
                            SetRefreshAllLogDataNeeded()
                        End If
                    Else
                        ' When logging is actually active, any logging type other than None and
                        ' ContinuousNarrow triggers a full refresh, whatever
                        ' KeepItemsOnScanWhenDisabled is set to.
                        If m_LoggingType <> LoggingTypeTypes.None And m_LoggingType <> LoggingTypeTypes.ContinuousNarrow Then
                            SetRefreshAllLogDataFullRefreshNeeded()
                            SetRefreshAllLogDataNeeded()
                        End If
                    End If
                    ' Whatever branch was taken above, a change to LoggingActive always sets both
                    ' DB send flags and SendAllParameters.
                    NeedsSendOfDBsToBeRunning_45 = True
                    NeedsSendOfDBsToBeRunning_Local = True
                    SendAllParameters = True

                Case "AddDataLoggingField"
                    SendAllParameters = True
                    SetFieldsChanged()
                    SetRefreshAllLogDataNeeded()

                Case "TagForEventDrivenLogging"
                    SendAllParameters = True
                    SetRefreshAllLogDataNeeded()

                Case "EventDrivenDigitalLogType"
                    SetRefreshAllLogDataNeeded()

                ' The Use flag and the tag name share one helper, because the helper checks both
                ' values together each time.
                Case "UseTagValueToActivateLogging"
                    ProcessTagValueToActivateLogging()

                Case "TagForActivateLogging"
                    ProcessTagValueToActivateLogging()

                Case "UseTagValueToChangePathForCSVFileName"
                    ProcessTagValueToChangePathForCSVFileName()

                Case "TagForPathForCSVFileName"
                    ProcessTagValueToChangePathForCSVFileName()

                Case "UseTagValueToChangeCSVFileName"
                    ProcessTagTagValueToChangeCSVFileName()

                Case "TagForCSVFileName"
                    ProcessTagTagValueToChangeCSVFileName()

                Case "UseTagValueForDBServerName"
                    ProcessTagValueForDBServerName()

                Case "TagForDBServerName"
                    ProcessTagValueForDBServerName()

                Case "UseTagValueForDatabaseName"
                    ProcessTagValueForDatabaseName()

                Case "TagForDatabaseName"
                    ProcessTagValueForDatabaseName()

                Case "UseTagValueForTableName"
                    ProcessTagValueForTableName()

                Case "TagForTableName"
                    ProcessTagValueForTableName()

                Case "DataChangeTags"
                    SetRefreshAllLogDataNeeded()

                Case "UseTagValueForQueryString"
                    ' A refresh is requested only when the flag is on and a tag is named. Clearing
                    ' either value requests no refresh. For example, setting
                    ' UseTagValueForQueryString to False with a tag still named does nothing here.
                    If m_UseTagValueForQueryString = True And m_TagForQueryString <> "" Then
                        SetRefreshAllLogDataNeeded()
                    End If

                Case "TagForQueryString"
                    If m_UseTagValueForQueryString = True And m_TagForQueryString <> "" Then
                        SetRefreshAllLogDataNeeded()
                    End If


            End Select
            ' Same one-time recovery logging as in GetObjectData, but with its own flag and the
            ' property name in the message.
            If m_SystemErrorSetParameters5 Then
                m_SystemErrorSetParameters5 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 005", 5, "ClassDB: PropertyChanged: Property Name: " & propertyName & " Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "SetParameters - 005", 5, "ClassDB: PropertyChanged: Property Name: " & propertyName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorSetParameters5 = True
        End Try
    End Sub

    ''' <summary>
    ''' Fills slot 0 of m_DataChangeCSVFieldsArray with the tag-name column and slot 1 with the
    ''' value column. The array must already have at least two slots. Otherwise the index error is
    ''' caught and logged, and slot 1 is not set.
    ''' </summary>
    Private Sub SetupCSVDataChangeFields()
        Try
            ' The tag-name column is always StringData with length 255 and takes no configured
            ' type or length.
            m_DataChangeCSVFieldsArray(0) = New ClassDBField(m_DataChangeTagFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.StringData, 255, False)
            ' Each listed case builds the value column with the configured name, the matching type
            ' and m_DataChangeValueTextLength. A type not listed leaves slot 1 as it was.
            Select Case m_DataChangeValueDataType
                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.BooleanData, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.DateTimeData, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.DoubleFloatData, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.IntegerData, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.SingleFloatData, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.StringData
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.StringData, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.NChar
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.NChar, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.Varchar
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.Varchar, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.NVarchar
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.NVarchar, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.LongInteger, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.ShortInteger, m_DataChangeValueTextLength, False)
                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                    m_DataChangeCSVFieldsArray(1) = New ClassDBField(m_DataChangeValueFieldName, Nothing, ClassOASProperties.DataTypeDBTypes.SByteInteger, m_DataChangeValueTextLength, False)
            End Select
            ' Same one-time recovery logging pattern, using the SetParameters - 006 flag.
            If m_SystemErrorSetParameters6 Then
                m_SystemErrorSetParameters6 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 006", 6, "ClassDB: SetupCSVDataChangeFields: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "SetParameters - 006", 6, "ClassDB: SetupCSVDataChangeFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorSetParameters6 = True
        End Try
    End Sub
    ''' <summary>
    ''' Registers the activation tag only when the feature is on and a tag name is given. Otherwise
    ''' it removes the registration under the same key, so turning the flag off or clearing the tag
    ''' both unregister it. For example, m_Name Line1 gives the key
    ''' OPCSystemsClassDB_TagForActivateLoggingX_Line1.
    ''' </summary>
    Private Sub ProcessTagValueToActivateLogging()
        If m_UseTagValueToActivateLogging = True And m_TagForActivateLogging <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassDB_TagForActivateLoggingX_" & m_Name, m_TagForActivateLogging)
            ' The _Added field mirrors whether the last call added or removed the key. It is set
            ' right after each OASEventTags call.
            m_OPCSystemsClassDB_TagForActivateLoggingX_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassDB_TagForActivateLoggingX_" & m_Name)
            m_OPCSystemsClassDB_TagForActivateLoggingX_Added = False
        End If
    End Sub
    ''' <summary>
    ''' Same add-or-remove rule as the activation tag, for the tag that supplies the logging rate,
    ''' with its own key prefix and _Added field.
    ''' </summary>
    Private Sub ProcessTagForLoggingRate()
        If m_UseTagValueForLoggingRate = True And m_TagForLoggingRate <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassDB_TagForLoggingRateXXXXX_" & m_Name, m_TagForLoggingRate)
            m_OPCSystemsClassDB_TagForLoggingRateXXXXX_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassDB_TagForLoggingRateXXXXX_" & m_Name)
            m_OPCSystemsClassDB_TagForLoggingRateXXXXX_Added = False
        End If
    End Sub

    ''' <summary>
    ''' Same add-or-remove rule for the tag that supplies the CSV folder path. Its key prefix is
    ''' distinct from the other helpers, so each one registers separately for the same m_Name.
    ''' </summary>
    Private Sub ProcessTagValueToChangePathForCSVFileName()
        If m_UseTagValueToChangePathForCSVFileName = True And m_TagForPathForCSVFileName <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassDB_TagForPathForCSVFileNa_" & m_Name, m_TagForPathForCSVFileName)
            m_OPCSystemsClassDB_TagForPathForCSVFileNa_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassDB_TagForPathForCSVFileNa_" & m_Name)
            m_OPCSystemsClassDB_TagForPathForCSVFileNa_Added = False
        End If
    End Sub

End Class
