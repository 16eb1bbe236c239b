' Copies a positional object array of logging-group settings into this class's Set* properties,
' with Option Strict Off letting each Object entry convert late-bound to the property's type. The
' version number at index 0 decides which of entries 31 to 44 are read, while the array length
' decides which of entries 45 to 71 are read. m_ParametersAreSet is cleared during the copy and
' set again, together with two NeedsOpenConnection flags, only after every entry has been read.
' Two error flags make a single OK message get logged after an earlier failed call.
Option Strict Off
Option Explicit On

Imports System.Text.Json
Imports System.Net.Sockets
Imports Microsoft.Data.SqlClient
Imports Npgsql
Imports MitaTroLibrary

Imports MongoDB.Bson
Imports MongoDB.Driver
Imports MongoDB.Bson.Serialization
Imports MongoDB.Bson.IO
Imports InfluxDB.Client
Imports InfluxDB.Client.Core
Imports MQTTnet.Internal
Imports InfluxDB.Client.Api.Domain
Imports System.Transactions

Imports ADODB.ConnectionClass
Imports MySqlConnector
Imports System.Security.Cryptography
Imports ZalreZo.ClassEnumerations_45
Imports MitaTroLibrary.ClassOASProperties

Partial Class ClassDBConn_45
    Inherits ClassEnumerations_45

    Friend Sub SetParameters(ByVal objectArray() As Object)

        Try

            ' A Nothing array returns at once, with nothing logged and every setting left as it
            ' was.
            If objectArray Is Nothing Then Exit Sub

            ' Arrays under 31 entries are ignored without logging. Indexes 45 to 71 are read
            ' only when the array holds them, so a shorter, older array leaves those settings
            ' at their previous values.
            If objectArray.GetLength(0) < 31 Then Exit Sub

            ' Old values are kept before anything is overwritten, so the retention check further
            ' down can compare them with the new values.
            Dim wasRunningAlready As Boolean = m_ParametersAreSet
            Dim wasRemoveOldData As Boolean = SetRemoveOldData
            Dim wasRemoveOldDataDays As Integer = SetRemoveOldDataDays

            ' The flag stays False for the whole copy, and it also stays False if an entry throws,
            ' because the inner Catch exits before the flag is set again.
            m_ParametersAreSet = False

            Try
                SetVersionNumber = objectArray(0) 'VersionNumber
                SetName = objectArray(1) 'Name

                GroupNameForInfluxDBV2 = CleanLoggingGroup(SetName)

                SetLoggingType = objectArray(2) 'SetLoggingType

                SetDBProvider = objectArray(3) 'SetDBProvider
                ' Stored provider numbers above 12 are moved up by one, so 13 becomes 14, and 0 to
                ' 12 pass through unchanged.
                If SetDBProvider > 12 Then SetDBProvider += 1

                SetDBServerName = objectArray(4) 'SetDBServerName
                SetDatabaseName = objectArray(5) 'SetDatabaseName
                SetTableName = objectArray(6) 'SetTableName
                SetWinNTAuthtentication = objectArray(7) 'SetWinNTAuthtentication
                SetDBUserName = objectArray(8) 'SetDBUserName
                SetDBPassword = objectArray(9) 'SetDBPassword

                SetUseDateAndTimeField = objectArray(10) 'UseDateAndTimeField
                SetDateAndTimeField = objectArray(11) 'DateAndTimeField
                SetUseMilliSecondFieldName = objectArray(12) 'UseMiliSecondFieldName
                SetMilliSecondFieldName = objectArray(13) 'MiliSecondFieldName
                SetUseMicroSecondFieldName = objectArray(14) 'UseMicroSecondFieldName
                SetMicroSecondFieldName = objectArray(15) 'MicroSecondFieldName
                SetUseNanoSecondFieldName = objectArray(16) 'UseNanoSecondFieldName
                SetNanoSecondFieldName = objectArray(17) 'NanoSecondFieldName

                Dim fieldlist() As Object
                ' Index 18 must hold an array of five-entry arrays: name, item ID strings, data
                ' type, optional length and link flag. If it is Nothing, GetLength throws and the
                ' inner Catch logs the error. An empty list gives ReDim SetFields(-1), which is a
                ' zero-length array.
                fieldlist = objectArray(18)
                Dim fieldlistLen As Integer
                fieldlistLen = fieldlist.GetLength(0)
                ReDim SetFields(fieldlistLen - 1)
                Dim MongoDBConnection As New ClassMongoDatabaseConnection_45
                Dim ctr As Integer
                For ctr = 0 To fieldlistLen - 1
                    Dim myField() As Object
                    myField = fieldlist(ctr)
                    Dim myFieldName As String
                    myFieldName = myField(0)
                    Dim myFieldOPCItemIDs() As String
                    myFieldOPCItemIDs = myField(1)
                    Dim myFieldDataType As DataTypeDBTypes
                    myFieldDataType = myField(2)
                    Dim myFieldOptionalLength As Integer
                    myFieldOptionalLength = myField(3)
                    Dim myFieldLinkFlag As Boolean
                    myFieldLinkFlag = myField(4)
                    SetFields(ctr) = New ClassDBField_45(myFieldName, myFieldOPCItemIDs, myFieldDataType, myFieldOptionalLength, myFieldLinkFlag)
                Next

                SetRemoveOldData = objectArray(19) 'RemoveOldData
                SetRemoveOldDataDays = objectArray(20) 'RemoveOldDataDays

                ' Cleanup is requested only when parameters were already set before this call,
                ' removal is on now, and it was either off before or its day count changed. For
                ' example, changing from 30 to 60 days requests it, but the first call never does.
                If wasRunningAlready Then
                    If SetRemoveOldData Then
                        If wasRemoveOldData = False OrElse wasRemoveOldDataDays <> SetRemoveOldDataDays Then
                            m_RemoveOldDataRequested = True
                        End If
                    End If
                End If

                SetCreateOnlyOneRecord = objectArray(21) 'CreateOnlyOneRecord
                SetUpdateFirst = objectArray(22) 'UpdateFirst
                SetUsePrimaryIndex = objectArray(23) 'UsePrimaryIndex
                SetCreateAndVerifyTable = objectArray(24) 'CreateAndVerifyTable
                SetDoNotBufferWhenNullsAreNotAllowedInDatabase = objectArray(25) 'DoNotBufferWhenNullsAreNotAllowedInDatabase
                SetWriteSingleAfterMultipleWriteFail = objectArray(26) 'WriteSingleAfterMultipleWriteFail
                SetMultipleWriteWithTableLock = objectArray(27) 'MultipleWriteWithTableLock
                SetBulkCopyBatchSize = objectArray(28) 'BulkCopyBatchSize
                SetUserName = objectArray(29)
                SetPassword = objectArray(30)

                ' Each version threshold adds entries: version 1 stops at index 30, and version 11
                ' reads up to 44. If the version number is higher than the array length allows,
                ' for example version 2 with only 31 entries, reading index 31 throws, the inner
                ' Catch logs it, and the call ends.
                If SetVersionNumber >= 2 Then SetMultipleWriteLimit = objectArray(31)

                If SetVersionNumber >= 3 Then
                    SetTimeStampOffsetHours = objectArray(32)
                End If

                If SetVersionNumber >= 4 Then
                    SetMultipleWriteWithFireEvents = objectArray(33)
                End If

                If SetVersionNumber >= 6 Then SetStoredProcedureLogging = objectArray(35)
                If SetVersionNumber >= 7 Then
                    SetUseGetAppLock = objectArray(36)
                End If

                If SetVersionNumber >= 8 Then
                    SetDoNotBufferOnError = objectArray(37)
                    SetWriteDataImmediately = objectArray(38)
                    SetDoNotBufferOnPrimaryIndexFailure = objectArray(39)
                End If

                If SetVersionNumber >= 9 Then
                    SetEnableTransactionIDProcessing = objectArray(40)
                End If

                If SetVersionNumber >= 11 Then
                    SetPortNumber = objectArray(44)
                End If

                ' The test is length greater than the index, so an array of exactly 46 entries
                ' still supplies index 45.
                If objectArray.GetLength(0) > 45 Then SetDateTimeFieldHighRes = objectArray(45)

                If objectArray.GetLength(0) > 46 Then SetInfluxDBIndexedFields = objectArray(46)
                If objectArray.GetLength(0) > 47 Then SetInfluxDBRetentionTime = objectArray(47)
                If objectArray.GetLength(0) > 48 Then SetConnectTimeout = objectArray(48)

                Dim myInfluxDBVersion As String
                ' When the array has 49 entries or fewer, the version string stays Nothing,
                ' matches neither case below, and leaves the Influx version and provider
                ' unchanged.
                If objectArray.GetLength(0) > 49 Then myInfluxDBVersion = objectArray(49)
                ' Only a provider equal to InfluxDB is re-examined. A "V2" string turns it into
                ' InfluxDBv2, and a provider that is already InfluxDBv2 is left as it is.
                If SetDBProvider.Equals(ClassEnumerations_45.DBProviderTypes_45.InfluxDB) Then
                    Select Case myInfluxDBVersion
                        Case "V1"
                            SetInfluxDBVersion = ClassOASProperties.VersionTypes.V1
                            SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.InfluxDB
                        Case "V2"
                            SetInfluxDBVersion = ClassOASProperties.VersionTypes.V2
                            SetDBProvider = ClassEnumerations_45.DBProviderTypes_45.InfluxDBv2
                    End Select
                End If
                If objectArray.GetLength(0) > 50 Then SetInfluxDBBucket = objectArray(50)
                If objectArray.GetLength(0) > 51 Then SetInfluxDBOrg = objectArray(51)
                If objectArray.GetLength(0) > 52 Then SetInfluxDBUrl = objectArray(52)
                If objectArray.GetLength(0) > 53 Then SetInfluxDBToken = objectArray(53)

                If objectArray.GetLength(0) > 56 Then SetCluster = objectArray(56)
                If objectArray.GetLength(0) > 57 Then SetAccessKey = objectArray(57)
                If objectArray.GetLength(0) > 58 Then SetSecretKey = objectArray(58)
                If objectArray.GetLength(0) > 59 Then SetAmazonRegion = objectArray(59)
                If objectArray.GetLength(0) > 60 Then SetUrl = objectArray(60)

                If objectArray.GetLength(0) > 61 Then SetWithTimeZone = objectArray(61)
                If objectArray.GetLength(0) > 62 Then SetLogWithTimeZone = objectArray(62)

                If objectArray.GetLength(0) > 63 Then SetBulkCopyTimeout = objectArray(63)
                If objectArray.GetLength(0) > 64 Then SetTimeout = objectArray(64)
                If objectArray.GetLength(0) > 65 Then SetNumberOfRetries = objectArray(65)
                If objectArray.GetLength(0) > 66 Then SetReconnectTime = objectArray(66)

                '******************************************
                '**************  62 IS USED
                '******************************************

                If objectArray.GetLength(0) > 68 Then SetMongoDBSrv = objectArray(68)
                If objectArray.GetLength(0) > 69 Then SetEnableSSL = objectArray(69)
                If objectArray.GetLength(0) > 70 Then SetSSLCertificate = objectArray(70)
                If objectArray.GetLength(0) > 71 Then SetSSLKey = objectArray(71)

                ' Provider name, server and database are joined with no separators. The user name
                ' and password are added only when Windows authentication is off, so a change to
                ' any of these parts gives a different string.
                If SetWinNTAuthtentication Then
                    m_SetConnString = SetDBProvider.ToString & SetDBServerName & SetDatabaseName
                Else
                    m_SetConnString = SetDBProvider.ToString & SetDBServerName & SetDatabaseName & SetDBUserName & SetDBPassword
                End If

                ' This is set only once every entry has been read, so the flag means a complete,
                ' consistent set of parameters.
                m_ParametersAreSet = True
                NeedsOpenConnectionFromNewParameters = True 'Set true to OpenConnection with new parameters

                ' The transaction log entry is written only when that logging is enabled and its
                ' group filter is either empty or equal to this group's name.
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = SetName Then OASLogs.LogCustomString(SetName, "ClassDBConn:SetParameters", Nothing)
                End If

                NeedsOpenConnectionFromSetParameters = True

                ' The flag was set by an earlier failed call, so the OK message is logged once, on
                ' the first successful call after a failure.
                If m_SystemErrorSetParameters1 = True Then
                    m_SystemErrorSetParameters1 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "SetParameters - 001", 1, "ClassDBConn: SetParameters: OK", False, False, "")
                End If

            Catch ex As Exception
                ' The inner Catch logs with a stack frame and sets the flag, so that a later
                ' success reports recovery. Exit Sub skips the outer OK check, leaving the
                ' settings partly updated and m_ParametersAreSet False.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "SetParameters - 001", 1, "ClassDBConn: SetParameters: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorSetParameters1 = True
                Exit Sub
            End Try

            ' This works like the inner flag, but for errors raised outside the inner block, and
            ' it logs a "Main OK" message after such a failure.
            If m_SystemErrorSetParameters2 = True Then
                m_SystemErrorSetParameters2 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "SetParameters - 002", 2, "ClassDBConn: SetParameters: Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Anything raised outside the inner Try ends up here. It is logged under code 002, and
            ' the flag is set so that the next successful call logs the recovery.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "SetParameters - 002", 2, "ClassDBConn: SetParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorSetParameters2 = True
        End Try

    End Sub

End Class
