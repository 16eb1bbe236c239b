' Builds the positional object array that carries one data-log configuration's connection, table
' and write settings, together with the field-layout rows that go with it. GetDBConnParameters
' fills 74 slots in a fixed order, picks values by provider and logging type, and hands the field
' layout to one of three conversion helpers that each turn ClassDBField objects into five-element
' rows. The send flags SendAllParameters and m_DBConnParametersSent are switched before the array
' is built and switched back if the layout cannot be produced, so the next call rebuilds
' everything. Each method pairs an m_SystemError flag with its logging, so a failure is logged
' with a stack trace and the next success logs a matching OK entry. Two small helpers total the
' pending write counts and run a deferred refresh of all log data.
#Region "Imports"
Imports System.Collections.Concurrent
Imports AutomatedSolutions.ASCommStd
Imports Newtonsoft.Json
Imports ZalreZo.ClassDBRuntime
Imports ZalreZo.ClassOASProperties
Imports ZalreZo.OASLogs

#End Region

Partial Public Class ClassDBRuntime

#Region "Internal Variables"

#Region "High Res Logging"

#End Region

#Region "Non High Res Logging"
#End Region

#Region "Data Change Narrow Variables"
#End Region


#Region "Writing"
#End Region



#Region "InfluxDB"
#End Region

#Region "Redshift"
#End Region

#Region "SSL Security"
#End Region

#Region "MSSQL Security"
#End Region

#Region "Network Security"

#End Region








#End Region

    ''' <summary>
    ''' Returns the filled array, or Nothing in three cases: there is no table name on a provider
    ''' other than Redshift, the field layout cannot be produced, or an exception occurs while
    ''' filling slots. Each value is identified only by its index, so inserting or reordering a slot
    ''' shifts the meaning of every later index for whatever reads the array.
    ''' </summary>
    Friend Function GetDBConnParameters() As Object

        Try
            ' Redshift may have an empty table name. For every other provider the method returns
            ' before touching the send flags, so an empty name leaves them as they were and a
            ' later call tries again.
            If (Me.m_TableName = "" And (Me.m_DBProvider <> DBProviderTypes.Redshift)) Then Return Nothing

            SendAllParameters = False
            m_DBConnParametersSent = True

            ' An upper bound of 73 gives 74 elements, indices 0 through 73, and every one of them
            ' is assigned below.
            Dim DBConnParameters(73) As Object
            DBConnParameters(0) = 12
            DBConnParameters(1) = Me.m_Name
            DBConnParameters(2) = CInt(Me.m_LoggingType)
            DBConnParameters(3) = CInt(Me.m_DBProvider)

            ' The override applies to every provider except MSMQ, which always keeps its own
            ' configured server name.
            If ModuleCommon.OverrideDataLogServerNames And Me.m_DBProvider <> DBProviderTypes.MSMQ Then
                DBConnParameters(4) = ModuleCommon.DataLogServerName         'When overriding a DataLog server name we always pass an IP address.  So it doesn't matter whether TCP/IP or Named Pipe has been selected. So set the DB server name field to the ip address
            Else
                DBConnParameters(4) = Me.m_DBServerName
            End If


            ' Cassandra receives lowercased names; for example, database "PlantLog" and table
            ' "Values" are sent as "plantlog" and "values". Other providers get the names exactly
            ' as configured.
            If Me.m_DBProvider = DBProviderTypes.Cassandra Then
                DBConnParameters(5) = Me.m_DatabaseName.ToLower
                DBConnParameters(6) = Me.m_TableName.ToLower
            Else
                DBConnParameters(5) = Me.m_DatabaseName
                DBConnParameters(6) = Me.m_TableName
            End If



            ' Slots 7 to 9 always carry the configured credentials. Slots 29 and 30 repeat them
            ' for every provider except the SQL Server types.
            DBConnParameters(7) = Me.m_UseWinNTAuthentication
            DBConnParameters(8) = Me.m_DBUserName
            DBConnParameters(9) = Me.m_DBPassword

            ' For Merlin logging the date/time field is forced on with the fixed column name
            ' "evtDate", whatever m_UseDateAndTimeField and m_DateTimeFieldName hold. That column
            ' is not among the seven fields set up by SetupMerlinFields.
            If Me.m_LoggingType = LoggingTypeTypes.Merlin Then
                DBConnParameters(10) = True
                DBConnParameters(11) = "evtDate"
            Else
                DBConnParameters(10) = Me.m_UseDateAndTimeField
                DBConnParameters(11) = Me.m_DateTimeFieldName
            End If


#Region "Non High Res Logging"
            DBConnParameters(12) = Me.m_UseMilliSecondFieldName
            DBConnParameters(13) = Me.m_MilliSecondFieldName
            DBConnParameters(14) = Me.m_UseMicroSecondFieldName
            DBConnParameters(15) = Me.m_MicroSecondFieldName
            DBConnParameters(16) = Me.m_UseNanoSecondFieldName
            DBConnParameters(17) = Me.m_NanoSecondFieldName

#End Region

            ' The three narrow types use the two-field tag/value layout, Merlin uses its fixed
            ' field set, and every other logging type uses the configured m_DBFieldsArray.
            Try
                If Me.m_LoggingType = LoggingTypeTypes.DataChangeNarrow Or Me.m_LoggingType = LoggingTypeTypes.ContinuousNarrow Or Me.m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                    DBConnParameters(18) = ConvertedDataChangeDBFieldsArray()
                Else
                    If Me.m_LoggingType = LoggingTypeTypes.Merlin Then
                        DBConnParameters(18) = ConvertedMerlinDBFieldsArray()
                    Else
                        DBConnParameters(18) = ConvertedDBFieldsArray()
                    End If
                End If
                ' The conversion helpers catch their own exceptions and return Nothing instead of
                ' throwing. This check turns that Nothing into an exception so control reaches the
                ' rollback below.
                If DBConnParameters(18) Is Nothing Then Throw New InvalidOperationException("Field layout conversion failed")
            Catch ex As Exception
                ' Reverses the flags set at the start and marks both change flags. As a result the
                ' whole parameter set is treated as changed and unsent, and the call returns
                ' Nothing instead of an array with no field layout.
                SendAllParameters = True
                m_DBConnParametersSent = False
                DBConnParameterHasChanged_45 = True
                DBConnParameterHasChanged_Local = True
                Return Nothing
            End Try

            DBConnParameters(19) = Me.m_RemoveOldData
            DBConnParameters(20) = Me.m_RemoveOldDataDays

            ' Create-only-one-record is placed in slot 22 for narrow and Merlin logging and in
            ' slot 21 for the other types, and the slot not used gets False. Slot 23 is False for
            ' narrow and Merlin, takes the configured value for EventDriven and DataChangeRow, and
            ' is True for the rest.
            If Me.m_LoggingType = LoggingTypeTypes.DataChangeNarrow Or Me.m_LoggingType = LoggingTypeTypes.ContinuousNarrow Or Me.m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Or Me.m_LoggingType = LoggingTypeTypes.Merlin Then
                DBConnParameters(21) = False
                DBConnParameters(22) = Me.m_CreateOnlyOneRecord
                DBConnParameters(23) = False
            Else
                DBConnParameters(21) = Me.m_CreateOnlyOneRecord
                DBConnParameters(22) = False
                If Me.m_LoggingType = LoggingTypeTypes.EventDriven Or Me.m_LoggingType = LoggingTypeTypes.DataChangeRow Then
                    DBConnParameters(23) = Me.m_CreatePrimaryIndexForEventLogging
                Else
                    DBConnParameters(23) = True 'We only use CreatePrimaryIndexForEventLogging for Event Logging.  However needs to be set to something or somewhere somehow
                End If

            End If

            DBConnParameters(24) = Me.m_CreateAndVerifyTable
            DBConnParameters(25) = Me.m_DoNotBufferWhenNullsAreNotAllowedInDatabase
            DBConnParameters(26) = Me.m_WriteSingleAfterMultipleWriteFail
            DBConnParameters(27) = Me.m_MultipleWriteWithTableLock
            DBConnParameters(28) = Me.m_BulkCopyBatchSize

            ' Both SQL Server provider types send empty strings in slots 29 and 30. Every other
            ' provider sends the same user name and password as slots 8 and 9.
            If Me.m_DBProvider = DBProviderTypes.SQLServer Or Me.m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                DBConnParameters(29) = ""
                DBConnParameters(30) = ""
            Else
                DBConnParameters(29) = Me.m_DBUserName
                DBConnParameters(30) = Me.m_DBPassword
            End If


            DBConnParameters(31) = Me.m_MultipleWriteLimit
            DBConnParameters(32) = Me.m_TimeStampOffsetHours
            DBConnParameters(33) = Me.m_MultipleWriteWithFireEvents
            ' Slot 34 is filled with a constant so that it keeps its position and every later
            ' index stays where it is.
            DBConnParameters(34) = False 'Removed 
            DBConnParameters(35) = Me.m_StoredProcedureLogging
            DBConnParameters(36) = Me.m_UseGetAppLock
            DBConnParameters(37) = Me.m_DoNotBufferOnError
            DBConnParameters(38) = Me.m_WriteDataImmediately
            DBConnParameters(39) = Me.m_DoNotBufferOnPrimaryIndexFailure
            DBConnParameters(40) = Me.m_EnableTransactionIDProcessing
            ' Slots 41 to 43 carry the MongoDB, Cassandra and PostgreSQL ports whichever provider
            ' is selected. Slot 44, below, carries only the port of the selected provider.
            DBConnParameters(41) = Me.m_MongoDBPort
            DBConnParameters(42) = Me.m_CassandraPort
            DBConnParameters(43) = Me.m_PostgreSQLPort

            ' Providers not listed in the Select, such as MSMQ, leave Port at 0. For example,
            ' PostgreSQL with m_PostgreSQLPort 5432 puts 5432 in slot 44, while MSMQ puts 0 there.
            Dim Port As Integer = 0
            Select Case Me.m_DBProvider
                Case DBProviderTypes.Cassandra
                    Port = Me.m_CassandraPort

                Case DBProviderTypes.MongoDB
                    Port = Me.m_MongoDBPort

                Case DBProviderTypes.mySQL
                    Port = Me.m_mySQLPort

                Case DBProviderTypes.Oracle
                    Port = Me.m_OraclePort

                Case DBProviderTypes.PostgreSQL
                    Port = Me.m_PostgreSQLPort

                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                    Port = Me.m_SQLServerPort

                Case DBProviderTypes.MariaDB
                    Port = Me.m_MariaDBPort

                Case DBProviderTypes.InfluxDB
                    Port = Me.m_InfluxDBPort

                Case DBProviderTypes.Redshift
                    Port = Me.m_RedshiftPort

            End Select

            DBConnParameters(44) = Port
            DBConnParameters(45) = Me.m_DateTimeFieldHighRes
            DBConnParameters(46) = Me.m_InfluxDBIndexedFields
            DBConnParameters(47) = Me.m_InfluxDBRetentionTime
            DBConnParameters(48) = Me.m_ConnectTimeout
#Region "InfluxDB"

            ' The InfluxDB version is sent as its text form rather than as a number.
            DBConnParameters(49) = Me.m_InfluxDBVersion.ToString
            DBConnParameters(50) = Me.m_InfluxDBBucket
            DBConnParameters(51) = Me.m_InfluxDBOrg
            DBConnParameters(52) = Me.m_InfluxDBUrl
            DBConnParameters(53) = Me.m_InfluxDBToken

#End Region


            DBConnParameters(54) = Me.m_OracleUseTNSNamesFile
            DBConnParameters(55) = Me.m_OracleTNSNamesFolder


#Region "Redshift"
            DBConnParameters(56) = Me.m_Cluster
            DBConnParameters(57) = Me.m_AccessKey
            DBConnParameters(58) = Me.m_SecretKey
            DBConnParameters(59) = Me.m_AmazonRegion
            DBConnParameters(60) = Me.m_Url
#End Region

            ' Both time-zone options take effect only for PostgreSQL, because the Boolean And
            ' requires the provider check as well. For example, m_WithTimeZone = True with mySQL
            ' gives False in slot 61.
            DBConnParameters(61) = Me.m_WithTimeZone And Me.m_DBProvider = DBProviderTypes.PostgreSQL
            DBConnParameters(62) = Me.m_LogWithTimeZone And Me.m_DBProvider = DBProviderTypes.PostgreSQL
            DBConnParameters(63) = Me.m_BulkCopyTimeout
            DBConnParameters(64) = Me.m_Timeout
            DBConnParameters(65) = Me.m_NumberOfRetries
            DBConnParameters(66) = Me.m_ReconnectTime
            DBConnParameters(67) = Me.m_RetryWaitTime
            DBConnParameters(68) = Me.m_MongoDBSrv
            DBConnParameters(69) = Me.m_EnableSSL
            DBConnParameters(70) = Me.m_SSLCertificate
            DBConnParameters(71) = Me.m_SSLKey
            ' The MySQL SSL mode is sent as an Integer through CInt, the same way as logging type
            ' and provider in slots 2 and 3.
            DBConnParameters(72) = CInt(Me.m_MySQLSSLMode)
            DBConnParameters(73) = Me.m_TrustServerCertificate

            ' Takes a fresh snapshot of whether logging to the database is active, each time a
            ' complete array is about to be returned.
            m_PreviousDBConnActive = Me.m_LogToDB And Me.m_LoggingActive

            ' The OK entry is written only when the previous call failed, so a recovery is logged
            ' once and not on every successful call.
            If m_SystemErrorSetParameters3 Then
                m_SystemErrorSetParameters3 = False
                LogSystemError(0, False, "DataLog", Me.m_Name, "SetParameters - 003", 3, "ClassDBRuntime: GetDBConnParameters: Main OK", False, False, "")
            End If
            Return DBConnParameters
        Catch ex As Exception
            ' Any exception while filling the slots is logged with a stack frame, arms the OK
            ' entry for the next success, and returns Nothing.
            LogSystemErrorWithStack(0, True, "DataLog", Me.m_Name, "SetParameters - 003", 3, "ClassDBRuntime: GetDBConnParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorSetParameters3 = True
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds the two-field layout for narrow logging. Field 0 is the tag-name column as a string
    ''' of length 255. Field 1 is the value column, whose database type mirrors
    ''' m_DataChangeValueDataType one for one and which uses m_DataChangeValueTextLength. If the
    ''' data type matches none of the cases, field 1 stays Nothing, reading its name throws, and the
    ''' method logs the error and returns Nothing.
    ''' </summary>
    Private Function ConvertedDataChangeDBFieldsArray() As Object
        Try
            Dim LocalDBFieldsArray(1) As ClassDBField
            LocalDBFieldsArray(0) = New ClassDBField(Me.m_DataChangeTagFieldName, Nothing, DataTypeDBTypes.StringData, 255, False)
            Select Case Me.m_DataChangeValueDataType
                Case DataTypeTypes.BooleanData
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.BooleanData, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.DateTimeData
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.DateTimeData, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.DoubleFloatData
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.DoubleFloatData, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.IntegerData
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.IntegerData, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.SingleFloatData
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.SingleFloatData, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.StringData
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.StringData, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.NChar
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.NChar, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.Varchar
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.Varchar, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.NVarchar
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.NVarchar, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.LongInteger
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.LongInteger, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.ShortInteger
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.ShortInteger, Me.m_DataChangeValueTextLength, False)
                Case DataTypeTypes.SByteInteger
                    LocalDBFieldsArray(1) = New ClassDBField(Me.m_DataChangeValueFieldName, Nothing, DataTypeDBTypes.SByteInteger, Me.m_DataChangeValueTextLength, False)
            End Select
            Dim DBFieldsArraySize As Integer = LocalDBFieldsArray.GetLength(0)
            ' Each returned row has five elements: field name, converted tag names, data type as
            ' an Integer, text length and the InsertOnly flag. In this method the result always
            ' has two rows.
            Dim ReturnedItems(DBFieldsArraySize - 1) As Object
            Dim DBFieldLoop As Integer
            Dim DBField As ClassDBField
            For DBFieldLoop = 0 To DBFieldsArraySize - 1
                DBField = LocalDBFieldsArray(DBFieldLoop)
                ReturnedItems(DBFieldLoop) = New Object() {DBField.DBFieldName, DBField.GetConvertedTagnamesArray, CInt(DBField.DataType), DBField.TextLength, DBField.InsertOnly}
            Next

            If m_SystemErrorProcess2 Then
                m_SystemErrorProcess2 = False
                LogSystemError(0, False, "DataLog", Me.m_Name, "Process - 002", 2, "ClassDBRuntime: ConvertedDataChangeDBFieldsArray: Main OK", False, False, "")
            End If

            Return ReturnedItems

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", Me.m_Name, "Process - 002", 2, "ClassDBRuntime: ConvertedDataChangeDBFieldsArray: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess2 = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Fills indices 0 to 6 of m_MerlinDBFieldsArray with the fixed Merlin columns, their types and
    ''' their lengths. It does not allocate the array, so the array must already hold at least seven
    ''' elements; otherwise the index error is caught and logged, and the fields set before the
    ''' failure remain.
    ''' </summary>
    Private Sub SetupMerlinFields()
        Try
            m_MerlinDBFieldsArray(0) = New ClassDBField("typID", Nothing, DataTypeDBTypes.StringData, 50, False)
            m_MerlinDBFieldsArray(1) = New ClassDBField("evtRValue", Nothing, DataTypeDBTypes.DoubleFloatData, 100, False)
            m_MerlinDBFieldsArray(2) = New ClassDBField("tevAddedBy", Nothing, DataTypeDBTypes.StringData, 150, False)
            m_MerlinDBFieldsArray(3) = New ClassDBField("tevAddedDate", Nothing, DataTypeDBTypes.DateTimeData, 100, False)
            m_MerlinDBFieldsArray(4) = New ClassDBField("evtFail", Nothing, DataTypeDBTypes.BooleanData, 100, False)
            m_MerlinDBFieldsArray(5) = New ClassDBField("tevSourceFail", Nothing, DataTypeDBTypes.BooleanData, 100, False)
            m_MerlinDBFieldsArray(6) = New ClassDBField("tevSourceFailCode", Nothing, DataTypeDBTypes.ShortInteger, 100, False)

            If m_SystemErrorMerlin4 Then
                m_SystemErrorMerlin4 = False
                LogSystemError(0, False, "DataLog", Me.m_Name, "Merlin - 004", 4, "ClassDBRuntime: SetupMerlinFields: Main OK", False, False, "")
            End If
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", Me.m_Name, "Merlin - 004", 4, "ClassDBRuntime: SetupMerlinFields: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorMerlin4 = True
        End Try

    End Sub

    ''' <summary>
    ''' Copies m_MerlinDBFieldsArray into a local array, then converts each field into a
    ''' five-element row. An empty array gives an empty result rather than Nothing, so
    ''' GetDBConnParameters accepts it. A Nothing array, or any Nothing element, raises an exception
    ''' that is logged and turned into a Nothing result.
    ''' </summary>
    Private Function ConvertedMerlinDBFieldsArray() As Object
        Try
            Dim LocalDBFieldsArray(m_MerlinDBFieldsArray.GetLength(0) - 1) As ClassDBField
            If m_MerlinDBFieldsArray.GetLength(0) > 0 Then
                m_MerlinDBFieldsArray.CopyTo(LocalDBFieldsArray, 0)
            End If
            Dim DBFieldsArraySize As Integer = LocalDBFieldsArray.GetLength(0)
            Dim ReturnedItems(DBFieldsArraySize - 1) As Object
            If DBFieldsArraySize > 0 Then
                Dim DBFieldLoop As Integer
                Dim DBField As ClassDBField
                For DBFieldLoop = 0 To DBFieldsArraySize - 1
                    DBField = LocalDBFieldsArray(DBFieldLoop)
                    ReturnedItems(DBFieldLoop) = New Object() {DBField.DBFieldName, DBField.GetConvertedTagnamesArray, CInt(DBField.DataType), DBField.TextLength, DBField.InsertOnly}
                Next
            End If
            If m_SystemErrorProcess3 Then
                m_SystemErrorProcess3 = False
                LogSystemError(0, False, "DataLog", Me.m_Name, "Process - 003", 3, "ClassDBRuntime: ConvertedMerlinDBFieldsArray: Main OK", False, False, "")
            End If
            Return ReturnedItems

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", Me.m_Name, "Process - 003", 3, "ClassDBRuntime: ConvertedMerlinDBFieldsArray: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess3 = True
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as the Merlin conversion, but reads the configured m_DBFieldsArray.
    ''' Working from a local copy means that later changes to which field objects the member array
    ''' holds do not change the loop partway through.
    ''' </summary>
    Private Function ConvertedDBFieldsArray() As Object
        Try
            Dim LocalDBFieldsArray(Me.m_DBFieldsArray.GetLength(0) - 1) As ClassDBField
            If Me.m_DBFieldsArray.GetLength(0) > 0 Then
                Me.m_DBFieldsArray.CopyTo(LocalDBFieldsArray, 0)
            End If
            Dim DBFieldsArraySize As Integer = LocalDBFieldsArray.GetLength(0)
            Dim ReturnedItems(DBFieldsArraySize - 1) As Object
            If DBFieldsArraySize > 0 Then
                Dim DBFieldLoop As Integer
                Dim DBField As ClassDBField
                For DBFieldLoop = 0 To DBFieldsArraySize - 1
                    DBField = LocalDBFieldsArray(DBFieldLoop)
                    ReturnedItems(DBFieldLoop) = New Object() {DBField.DBFieldName, DBField.GetConvertedTagnamesArray, CInt(DBField.DataType), DBField.TextLength, DBField.InsertOnly}
                Next
            End If
            If m_SystemErrorProcess4 Then
                m_SystemErrorProcess4 = False
                LogSystemError(0, False, "DataLog", m_Name, "Process - 004", 4, "ClassDBRuntime: ConvertedDBFieldsArray: Main OK", False, False, "")
            End If
            Return ReturnedItems

        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 004", 4, "ClassDBRuntime: ConvertedDBFieldsArray: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess4 = True
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Adds four pending counts: queued data changes, rows waiting to be written, queued write
    ''' values and continuous values. For example, 3 + 10 + 0 + 2 gives 15.
    ''' </summary>
    Friend Function GetDataChangeQueueCount() As Integer
        Return m_DataChangeQueue.Count + m_DataToWriteRowCount + Me.WriteValuesQueue.Count + m_NumberOfContinuousValues
    End Function

    ''' <summary>
    ''' Runs a refresh only when one has been requested, passing the current full-refresh flag. The
    ''' request flag is cleared before the call, so a new request raised while the refresh is
    ''' running stays set for the next check. The full-refresh flag is cleared after the call.
    ''' </summary>
    Friend Sub CheckForRefreshAllLogDataNeeded()
        If Me.RefreshAllLogDataNeeded Then
            Me.RefreshAllLogDataNeeded = False
            RefreshAllLogData(RefreshAllLogDataFullRefreshNeeded)
            Me.RefreshAllLogDataFullRefreshNeeded = False
        End If
    End Sub
End Class
