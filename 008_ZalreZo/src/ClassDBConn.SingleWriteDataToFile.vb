#Region "Imports"
Imports System.Data.SqlTypes
Imports Microsoft.Data.SqlClient
Imports System.Text
Imports System.IO
Imports MySqlConnector
Imports System.Globalization
Imports System.ComponentModel.DataAnnotations
Imports Oracle.ManagedDataAccess.Client
Imports Oracle.ManagedDataAccess.Types
Imports System.Security.Cryptography
Imports System.Xml.Serialization
#End Region 'Imports

Partial Class ClassDBConn

#Region "Write Values To Datalog"

#Region "SingleWrite Entry Point"


    'Writes the data logging group to file or DB
    'This method is used for datalogging via user click.  Or when a NON-Async write method is called.
    Private Function SingleWriteDataToFile(ByVal valuesArray() As Object, ByVal FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer, ByVal UseUniqueDateTime As Boolean, ByVal updateArray() As ClassUpdateQuery, ByVal AtLeastOneRecordHasUpdateQuery As Boolean, ByVal localHigestTransactionID As Integer) As Boolean

        Dim DateAndTime As DateTime
        Dim DateAndTimeWithMilliSeconds As DateTime
        Dim DateAndTimeToLog As DateTime

        Dim MilliSeconds As Int64
        Dim MicroSeconds As Int64
        Dim NanoSeconds As Int64

        Dim TotalRecordsToWrite As Integer
        Dim TotalFieldsInRecord As Integer

        Dim RowAffected As Integer
        Dim MSMQValues As List(Of Object) = Nothing

        'Transaction ID
        localHigestTransactionID = localHigestTransactionID + 1

        Try

            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,Entry to Single Write")
                End If
            End If

            'Check to se if flagged for closing - likely that there is no database connection
            If FlagForClosing = True Then
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                        OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Record Aborted - Flagged for Closing")
                    End If
                End If
                Return False
            End If

            m_WriteExecutionCount += 1

            'Avoid causing a tag value overload on the system - only allow one tag value to be written during a collection interval for a group
            Dim Process_SingleTagForErrorsValueUsed As Boolean = False

            'Index that keeps track of the current command array index
            Dim cmdArrayIndex As Integer = 0

            'Record Index
            Dim RecordIndex As Integer = 0

            Dim SQLSyntax As String = ""

            Dim ErrorMessage As String
            Dim KeyViolationFound As Boolean = False

            'First field index used by the update method
            Dim UpdateFieldStartIndex As Integer = 0

            Dim FieldNameIndex As Integer

            'Process Transaction ID
            If m_EnableTransactionIDProcessing = True Then
                cmdArrayIndex += 1
            End If

            If m_UseDateAndTimeField = True Then cmdArrayIndex += 1
            If m_UseMilliSecondFieldName = True Then cmdArrayIndex += 1
            If m_UseMicroSecondFieldName = True Then cmdArrayIndex += 1
            If m_UseNanoSecondFieldName = True Then cmdArrayIndex += 1

            Dim ErrorFound As Boolean = False

            Try

                Dim TotalGroupRecordsToWrite As Integer = CInt(valuesArray(0))
                Dim TotalRowLength As Integer = CInt(valuesArray(1))
                Dim ColumnCount As Integer = CInt(valuesArray(2))
                TotalRecordsToWrite = CInt(valuesArray(3))
                TotalFieldsInRecord = CInt(valuesArray(4))

                If ColumnCount <> 1 Then
                    ErrorFound = True
                End If

                'The last valid index
                If TotalRecordsToWrite < 1 Then
                    ErrorFound = True
                End If

                'Validate that the array length matches the expected array size
                'The length of each record is the number of fields+1 (this is time, field1value, field2 value, etc
                If TotalFieldsInRecord <> m_Fields.GetLength(0) Then
                    ErrorFound = True
                End If

                If ErrorFound = True Then
                    TotalRecordsToWrite = 0
                End If

                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBConn:SingleWriteDataToFile Number of Values " & TotalRecordsToWrite.ToString)
                    End If
                End If

                If m_SystemErrorWrite13 = True Then
                    m_SystemErrorWrite13 = False
                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 013", 13, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                End If

            Catch ex As Exception
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 013", 13, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 01: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorWrite13 = True
                ErrorFound = True
                TotalRecordsToWrite = 0
            End Try

            Dim LogTransactionsStringBuilder As New StringBuilder

            'Loop through the array and write the individual records that are needed to be logged
            Try

                For RecordIndex = 0 To TotalRecordsToWrite - 1

                    If RecordIndex > FailureRowIndex Then
                        If m_Provider = DBProviderTypes.mySQL And m_mySQLCmd Is Nothing Then
                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 9)

                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 9")
                                    End If
                                End If

                            End If
                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - command is not setup")
                                End If
                            End If
                            Return False

                        ElseIf (m_Provider = DBProviderTypes.Oracle And m_OracleCmd Is Nothing) Or ((m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE) And m_SQLcmd Is Nothing) Then

                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 9)
                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 9")
                                    End If
                                End If
                            End If

                            If OASLogs.m_LogTransactionsDataLog = True Then
                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - command is not setup")
                                End If
                            End If
                            Return False

                        End If


                        ErrorFound = False
                        Try

                            If ErrorFound = False Then

                                'Get the date and time for the record
                                'This is a bit clunky - but a row of values is return via the callback function
                                DateAndTime = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 0))

                                If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                    'determine the fractional (Nano) seconds
                                    NanoSeconds = DateAndTime.Ticks Mod 10
                                    'determine the microseconds
                                    MicroSeconds = ((DateAndTime.Ticks Mod 10000) - NanoSeconds) / 10
                                    'determine the milliseconds
                                    MilliSeconds = DateAndTime.Millisecond
                                    'Adjust nanoseconds to nanoseconds within the millisecond
                                    NanoSeconds = NanoSeconds * 100
                                    'convert the date and time object to milliseconds
                                    DateAndTimeWithMilliSeconds = DateAndTime.AddMilliseconds(-MilliSeconds)
                                Else
                                    DateAndTimeWithMilliSeconds = DateAndTime
                                End If

                                DateAndTimeToLog = DateAndTimeWithMilliSeconds

                                '****************** Process DateAndTime for Unique Entry ***********************
                                If UseUniqueDateTime = True Then

                                    Dim uniqueFound As Boolean = False

                                    Try
                                        For FieldNameIndex = 0 To m_LastLoggedDateTime.GetLength(0) - 1
                                            If m_LastLoggedDateTime(FieldNameIndex) <> DateAndTime Then
                                                uniqueFound = True
                                                Exit For
                                            End If
                                        Next

                                        If m_SystemErrorWrite14 = True Then
                                            m_SystemErrorWrite14 = False
                                            OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 014", 14, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                        End If

                                    Catch ex As Exception
                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 014", 14, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 22: " & ex.Message, False, False, "", New StackFrame(0, True))
                                        m_SystemErrorWrite14 = True
                                        m_NeedsClearTableSystemErrors = True
                                        ErrorFound = True
                                    End Try

                                    If uniqueFound = False Then
                                        'Not unique - abort this one
                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                OASLogs.LogCustomString(m_Name, "No Unique Date And Time Found valuesDateTime_MS: " & DateAndTime.ToString(SQLDateFormat & ".fff"))
                                            End If
                                        End If
                                        ErrorFound = True
                                    End If
                                End If
                            End If

                            If m_SystemErrorWrite15 = True Then
                                m_SystemErrorWrite15 = False
                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 015", 15, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                            End If

                        Catch ex As Exception
                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 015", 15, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 04: " & ex.Message, False, False, "", New StackFrame(0, True))
                            m_SystemErrorWrite15 = True
                            m_NeedsClearTableSystemErrors = True
                            ErrorFound = True
                        End Try


                        'Process upate queue
                        Dim CurrentStep As Integer = 0
                        Try
                            CurrentStep = 1

                            If ErrorFound = False Then
                                CurrentStep = 2
                                Dim UsingUpdateMethod As Boolean = False
                                Dim UpdateFirst As Boolean = False
                                CurrentStep = 3

                                'Determine if the update method is used - update to be attempted first
                                If m_UpdateFirst = True Or (AtLeastOneRecordHasUpdateQuery = True And m_StoredProcedureLogging = False) Then
                                    If m_UpdateFirst = True Then
                                        UsingUpdateMethod = True
                                    ElseIf AtLeastOneRecordHasUpdateQuery = True AndAlso updateArray IsNot Nothing AndAlso updateArray.GetLength(0) > RecordIndex Then
                                        If updateArray(RecordIndex).UseUpdate = True And updateArray(RecordIndex).QueryString <> "?????" And updateArray(RecordIndex).QueryString <> "" Then
                                            UsingUpdateMethod = True
                                            UpdateFirst = True
                                        End If
                                    End If
                                End If

                                If UsingUpdateMethod = True Then
                                    CurrentStep = 4
                                    Try

                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                If UpdateFirst = True Then

                                                    If (updateArray(RecordIndex).QueryString <> "") Then
                                                        OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Calling To Update Existing Record: QueryString: " & updateArray(RecordIndex).QueryString)
                                                    Else
                                                        OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Calling To Update Existing Record: QueryString is blank")
                                                    End If

                                                Else
                                                    OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Calling To Update Existing Record: updateArray is not used")
                                                End If

                                            End If
                                        End If

                                        If UpdateFirst = True Then
                                            If AtLeastOneRecordHasUpdateQuery = True And updateArray(RecordIndex).UseUpdate = True Then
                                                UpdateFieldStartIndex = 0
                                            Else
                                                UpdateFieldStartIndex = 1
                                            End If
                                        Else
                                            UpdateFieldStartIndex = 1
                                        End If

                                        Try

                                            ' **************** Configure the update command ****************
                                            If m_Provider = DBProviderTypes.mySQL Then
                                                If m_mySQLUpdateCommand Is Nothing Then
                                                    m_mySQLUpdateCommand = New MySqlCommand
                                                    m_mySQLUpdateCommand.Connection = m_mySQLConn
                                                End If
                                            ElseIf m_Provider = DBProviderTypes.ODBC Then
                                                'No command to configure
                                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                If m_SQLUpdateCommand Is Nothing Then
                                                    m_SQLUpdateCommand = New SqlCommand

                                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                                            Dim tempCnObject As ClassSQLDatabaseConnection
                                                            tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                            m_SQLUpdateCommand.Connection = tempCnObject.SQLCn
                                                        End If
                                                    End SyncLock

                                                End If

                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                If m_OracleUpdateCommand Is Nothing Then
                                                    m_OracleUpdateCommand = New OracleCommand

                                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                                            Dim tempCnObject As ClassOracleDatabaseConnection
                                                            tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                            m_OracleUpdateCommand.Connection = tempCnObject.OracleCn
                                                        End If
                                                    End SyncLock

                                                End If
                                            Else
                                                'Not configured
                                            End If

                                            If m_OracleUpdateCommand IsNot Nothing And m_Provider = DBProviderTypes.Oracle Or (m_mySQLUpdateCommand IsNot Nothing And m_Provider = DBProviderTypes.mySQL) Or (m_SQLUpdateCommand IsNot Nothing And (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Then

                                                Dim DidNotExecuteUpdate As Boolean = False

                                                Try

                                                    'Create the update syntax
                                                    Dim UpdateHasAtLeastOneRequst As Boolean = False
                                                    Select Case m_Provider

                                                        Case DBProviderTypes.mySQL

                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "

                                                            Dim AddCommaBeforeNextValue As Boolean = False

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                SQLSyntax = SQLSyntax & "DBTransactionID = " & localHigestTransactionID.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True
                                                            End If

                                                            If m_UseDateAndTimeField = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                    SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = '" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "'"
                                                                Else
                                                                    SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = '" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff") & "'"
                                                                End If

                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMilliSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If


                                                            Try

                                                                For FieldNameIndex = UpdateFieldStartIndex To TotalFieldsInRecord - 1
                                                                    If m_Fields(FieldNameIndex).InsertOnly = False Then

                                                                        If AddCommaBeforeNextValue = True Then SQLSyntax = SQLSyntax & ", "

                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then

                                                                            Select Case m_Fields(FieldNameIndex).DataType
                                                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData

                                                                                    If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "1"
                                                                                    Else
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "0"
                                                                                    End If

                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                        End If
                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                        End If
                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                                    Dim FieldValue As String
                                                                                    FieldValue = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                                                    Dim FieldValue As String
                                                                                    FieldValue = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & Replace(Replace(FieldValue, "\", "\\"), "'", "''") & "'"
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                                    Try
                                                                                        Dim FieldValue As DateTime
                                                                                        FieldValue = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & FieldValue.ToString(SQLDateFormat & ".fff") & "'"
                                                                                        UpdateHasAtLeastOneRequst = True
                                                                                    Catch ex As Exception

                                                                                    End Try

                                                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger

                                                                                    Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger

                                                                                    Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger

                                                                                    Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case Else

                                                                            End Select

                                                                        Else
                                                                            'Value is written as null
                                                                            SQLSyntax = SQLSyntax & ColumnName & " = null"
                                                                        End If

                                                                        'Store the date and time of the last updated column
                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                                        AddCommaBeforeNextValue = True

                                                                    End If

                                                                Next

                                                                If m_SystemErrorWrite16 = True Then
                                                                    m_SystemErrorWrite16 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 016", 16, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                End If

                                                            Catch ex As Exception
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 016", 16, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 09: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite16 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ErrorFound = True
                                                            End Try

                                                            'Add the where clause
                                                            If UpdateFirst = True Then
                                                                'Add on where for update query
                                                                If updateArray(RecordIndex).UseUpdate = True Then
                                                                    SQLSyntax = SQLSyntax & " " & updateArray(RecordIndex).QueryString
                                                                Else
                                                                    Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                    SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                                End If
                                                            Else
                                                                'Add on where for update query
                                                                Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                            End If

                                                        Case DBProviderTypes.MSAccess

                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "

                                                            Dim AddCommaBeforeNextValue As Boolean = False

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                SQLSyntax = SQLSyntax & "DBTransactionID = " & localHigestTransactionID.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True
                                                            End If

                                                            If m_UseDateAndTimeField = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = " & "#" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "#"
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMilliSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            Try

                                                                For FieldNameIndex = UpdateFieldStartIndex To TotalFieldsInRecord - 1
                                                                    If m_Fields(FieldNameIndex).InsertOnly = False Then

                                                                        If AddCommaBeforeNextValue = True Then SQLSyntax = SQLSyntax & ", "

                                                                        UpdateHasAtLeastOneRequst = True

                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then

                                                                            Select Case m_Fields(FieldNameIndex).DataType
                                                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData

                                                                                    If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "1"
                                                                                    Else
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "0"
                                                                                    End If

                                                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue

                                                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue

                                                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData

                                                                                    Dim FieldValue As String
                                                                                    FieldValue = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue

                                                                                Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar

                                                                                    Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & Replace(FieldValue, "'", "''") & "'"

                                                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData

                                                                                    Try
                                                                                        Dim FieldValue As DateTime
                                                                                        FieldValue = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        Dim DateValue As String = FieldValue.ToString(SQLDateFormat)
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "#" & DateValue & "#"
                                                                                    Catch ex As Exception

                                                                                    End Try

                                                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger

                                                                                    Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString

                                                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger

                                                                                    Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString

                                                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger

                                                                                    Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString

                                                                                Case Else

                                                                            End Select

                                                                        Else
                                                                            'Value is written as null
                                                                            SQLSyntax = SQLSyntax & ColumnName & " = null"
                                                                        End If

                                                                        'Store the date and time of the last updated column
                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                                        AddCommaBeforeNextValue = True

                                                                    End If

                                                                Next

                                                                If m_SystemErrorWrite17 = True Then
                                                                    m_SystemErrorWrite17 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 017", 17, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                End If

                                                            Catch ex As Exception
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 017", 17, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 10: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite17 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ErrorFound = True
                                                            End Try

                                                            'Add the where clause
                                                            If UpdateFirst = True Then
                                                                'Add on where for update query
                                                                If updateArray(RecordIndex).UseUpdate = True Then
                                                                    SQLSyntax = SQLSyntax & " " & updateArray(RecordIndex).QueryString
                                                                Else
                                                                    Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                    SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                                End If
                                                            Else
                                                                'Add on where for update query
                                                                Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                            End If

                                                        Case DBProviderTypes.ODBC

                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "

                                                            Dim AddCommaBeforeNextValue As Boolean = False

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                SQLSyntax = SQLSyntax & "DBTransactionID = " & localHigestTransactionID.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True
                                                            End If

                                                            If m_UseDateAndTimeField = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                    SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = " & "#" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "#"
                                                                Else
                                                                    SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = " & "#" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff") & "#"
                                                                End If

                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMilliSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            Try

                                                                For FieldNameIndex = UpdateFieldStartIndex To TotalFieldsInRecord - 1
                                                                    If m_Fields(FieldNameIndex).InsertOnly = False Then

                                                                        If AddCommaBeforeNextValue = True Then SQLSyntax = SQLSyntax & ", "

                                                                        UpdateHasAtLeastOneRequst = True

                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then

                                                                            Select Case m_Fields(FieldNameIndex).DataType
                                                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData

                                                                                    If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "1"
                                                                                    Else
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "0"
                                                                                    End If

                                                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue

                                                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue

                                                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData

                                                                                    Dim FieldValue As String
                                                                                    FieldValue = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue

                                                                                Case ClassOASProperties.DataTypeDBTypes.StringData,
                                                                                 ClassOASProperties.DataTypeDBTypes.NChar,
                                                                                 ClassOASProperties.DataTypeDBTypes.Varchar,
                                                                                 ClassOASProperties.DataTypeDBTypes.NVarchar

                                                                                    Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & Replace(FieldValue, "'", "''") & "'"

                                                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData

                                                                                    Try
                                                                                        Dim FieldValue As DateTime
                                                                                        FieldValue = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        Dim DateValue As String = FieldValue.ToString(SQLDateFormat)
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "#" & DateValue & "#"
                                                                                    Catch ex As Exception

                                                                                    End Try

                                                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger

                                                                                    Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString

                                                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger

                                                                                    Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString

                                                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger

                                                                                    Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString

                                                                                Case Else

                                                                            End Select

                                                                        Else
                                                                            'Value is written as null
                                                                            SQLSyntax = SQLSyntax & ColumnName & " = null"
                                                                        End If

                                                                        'Store the date and time of the last updated column
                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                                        AddCommaBeforeNextValue = True

                                                                    End If

                                                                Next

                                                                If m_SystemErrorWrite18 = True Then
                                                                    m_SystemErrorWrite18 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 018", 18, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                End If

                                                            Catch ex As Exception
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 018", 18, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 11: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite18 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ErrorFound = True
                                                            End Try

                                                            'Add the where clause
                                                            If UpdateFirst = True Then
                                                                'Add on where for update query
                                                                If updateArray(RecordIndex).UseUpdate = True Then
                                                                    SQLSyntax = SQLSyntax & " " & updateArray(RecordIndex).QueryString
                                                                Else
                                                                    Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                    SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                                End If
                                                            Else
                                                                'Add on where for update query
                                                                Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                            End If

                                                        Case DBProviderTypes.Oracle
                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "

                                                            Dim AddCommaBeforeNextValue As Boolean = False

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                SQLSyntax = SQLSyntax & "DBTransactionID = " & localHigestTransactionID.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True
                                                            End If

                                                            If m_UseDateAndTimeField = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = " & "TO_DATE(" & "'" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString("MM-dd-yyyy HH:mm:ss") & "'" & "," & "'MM-DD-YYYY HH24:MI:SS'" & ")"

                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMilliSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            Try

                                                                For FieldNameIndex = UpdateFieldStartIndex To TotalFieldsInRecord - 1
                                                                    If m_Fields(FieldNameIndex).InsertOnly = False Then

                                                                        If AddCommaBeforeNextValue = True Then SQLSyntax = SQLSyntax & ", "

                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then

                                                                            Select Case m_Fields(FieldNameIndex).DataType
                                                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                                    If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "1"
                                                                                    Else
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "0"
                                                                                    End If

                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData

                                                                                    Dim FieldValue As String
                                                                                    FieldValue = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar

                                                                                    Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & Replace(FieldValue, "'", "''") & "'"
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData

                                                                                    Try
                                                                                        Dim FieldValue As DateTime
                                                                                        FieldValue = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "TO_DATE(" & "'" & FieldValue.ToString("MM-dd-yyyy HH:mm:ss") & "'" & "," & "'MM-DD-YYYY HH24:MI:SS'" & ")"
                                                                                        UpdateHasAtLeastOneRequst = True
                                                                                    Catch ex As Exception

                                                                                    End Try

                                                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger

                                                                                    Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger

                                                                                    Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger

                                                                                    Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case Else

                                                                            End Select

                                                                        Else
                                                                            'Value is written as null
                                                                            SQLSyntax = SQLSyntax & ColumnName & " = null"
                                                                            UpdateHasAtLeastOneRequst = True
                                                                        End If

                                                                        'Store the date and time of the last updated column
                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                                        AddCommaBeforeNextValue = True

                                                                    End If

                                                                Next

                                                                If m_SystemErrorWrite19 = True Then
                                                                    m_SystemErrorWrite19 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 019", 19, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                End If

                                                            Catch ex As Exception
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 019", 19, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 12: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite19 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ErrorFound = True
                                                            End Try

                                                            'Add the where clause
                                                            If UpdateFirst = True Then
                                                                'Add on where for update query
                                                                If updateArray(RecordIndex).UseUpdate = True Then
                                                                    SQLSyntax = SQLSyntax & " " & updateArray(RecordIndex).QueryString
                                                                Else
                                                                    Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                    SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                                End If
                                                            Else
                                                                'Add on where for update query
                                                                Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                            End If

                                                        Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "

                                                            Dim AddCommaBeforeNextValue As Boolean = False

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                SQLSyntax = SQLSyntax & "DBTransactionID = " & localHigestTransactionID.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseDateAndTimeField = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                    SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = " & "'" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "'"

                                                                Else
                                                                    SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = " & "'" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff") & "'"

                                                                End If


                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMilliSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then

                                                                If AddCommaBeforeNextValue = True Then SQLSyntax &= ", "

                                                                SQLSyntax = SQLSyntax & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString
                                                                AddCommaBeforeNextValue = True
                                                                UpdateHasAtLeastOneRequst = True

                                                            End If

                                                            Try

                                                                For FieldNameIndex = UpdateFieldStartIndex To TotalFieldsInRecord - 1
                                                                    If m_Fields(FieldNameIndex).InsertOnly = False Then

                                                                        If AddCommaBeforeNextValue = True Then SQLSyntax = SQLSyntax & ", "

                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then

                                                                            Select Case m_Fields(FieldNameIndex).DataType
                                                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData

                                                                                    If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "1"
                                                                                    Else
                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "0"
                                                                                    End If

                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData

                                                                                    Dim fieldValue As String = "NULL"
                                                                                    Try
                                                                                        Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                        If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                            If OEM_SetNaNToZero = True Then
                                                                                                'write it to zero
                                                                                                fieldValue = "0"
                                                                                            End If
                                                                                        Else
                                                                                            fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                        End If

                                                                                    Catch ex As Exception

                                                                                    End Try
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData

                                                                                    Dim FieldValue As String
                                                                                    FieldValue = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar,
                                                                         ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar

                                                                                    Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & Replace(FieldValue, "'", "''") & "'"
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData

                                                                                    Try

                                                                                        Dim FieldValue As DateTime
                                                                                        FieldValue = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))

                                                                                        Dim cleanString As String
                                                                                        If m_DateTimeFieldHighRes = True Then
                                                                                            cleanString = FieldValue.ToString(SQLDateFormat & ".fffffff")
                                                                                        Else
                                                                                            cleanString = FieldValue.ToString(SQLDateFormat & ".fff")
                                                                                        End If

                                                                                        SQLSyntax = SQLSyntax & ColumnName & " = " & "'" & cleanString & "'"
                                                                                        UpdateHasAtLeastOneRequst = True

                                                                                    Catch ex As Exception

                                                                                    End Try

                                                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger

                                                                                    Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger

                                                                                    Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger

                                                                                    Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString
                                                                                    UpdateHasAtLeastOneRequst = True

                                                                                Case Else

                                                                            End Select

                                                                        Else
                                                                            'Value is written as null
                                                                            SQLSyntax = SQLSyntax & ColumnName & " = null"
                                                                            UpdateHasAtLeastOneRequst = True
                                                                        End If

                                                                        'Store the date and time of the last updated column
                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                                        AddCommaBeforeNextValue = True

                                                                    End If

                                                                Next

                                                                If m_SystemErrorWrite20 = True Then
                                                                    m_SystemErrorWrite20 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 020", 20, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                End If

                                                            Catch ex As Exception
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 020", 20, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 13: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite20 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ErrorFound = True
                                                            End Try

                                                            'Add the where clause
                                                            If UpdateFirst = True Then
                                                                'Add on where for update query
                                                                If updateArray(RecordIndex).UseUpdate = True Then
                                                                    SQLSyntax = SQLSyntax & " " & updateArray(RecordIndex).QueryString
                                                                Else
                                                                    Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                    SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                                End If
                                                            Else
                                                                'Add on where for update query
                                                                Dim indexDateField As ClassDBField = CType(m_CompleteFieldNames(m_Fields(0).DBFieldName), ClassDBField)
                                                                SQLSyntax = SQLSyntax & " WHERE " & indexDateField.DBFieldName & " = '" & EscapeUpdateKeyValue(CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + 1))) & "'"
                                                            End If

                                                    End Select

                                                    'Execute the query
                                                    Dim InsertNewRecord As Boolean = False

                                                    If UpdateHasAtLeastOneRequst = True Then

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Before Update Record: UpdateString: " & SQLSyntax)
                                                            End If
                                                        End If

                                                        Try
                                                            If m_Provider = DBProviderTypes.mySQL Then
                                                                m_mySQLUpdateCommand.CommandText = SQLSyntax
                                                                If m_mySQLUpdateCommand.ExecuteNonQuery < 1 Then
                                                                    If UpdateFirst = True Then
                                                                        If updateArray(RecordIndex).UseUpdate = True Then
                                                                            If updateArray(RecordIndex).InsertIfRecordDoesNotExist = True Then
                                                                                InsertNewRecord = True
                                                                            End If
                                                                        Else
                                                                            InsertNewRecord = True
                                                                        End If
                                                                    Else
                                                                        InsertNewRecord = True
                                                                    End If
                                                                Else
                                                                    LastSuccessRowIndexOnFailure = RecordIndex
                                                                End If
                                                            Else
                                                                If m_Provider = DBProviderTypes.ODBC Then
                                                                    'Update functionality is not available
                                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                    m_SQLUpdateCommand.CommandText = SQLSyntax
                                                                    m_SQLUpdateCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord
                                                                    RowAffected = m_SQLUpdateCommand.ExecuteNonQuery
                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                    m_OracleUpdateCommand.CommandText = SQLSyntax
                                                                    m_OracleUpdateCommand.UpdatedRowSource = UpdateRowSource.FirstReturnedRecord
                                                                    RowAffected = m_OracleUpdateCommand.ExecuteNonQuery
                                                                End If

                                                                If RowAffected < 1 Then
                                                                    If UpdateFirst = True Then
                                                                        If updateArray(RecordIndex).UseUpdate = True Then
                                                                            If updateArray(RecordIndex).InsertIfRecordDoesNotExist = True Then
                                                                                InsertNewRecord = True
                                                                                If OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                                    OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Update Record not found, have to Insert New Record: UpdateString: " & SQLSyntax)
                                                                                End If
                                                                            End If
                                                                        Else
                                                                            InsertNewRecord = True
                                                                            If OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                                OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Update Record not found, have to Insert New Record: UpdateString: " & SQLSyntax)
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        InsertNewRecord = True
                                                                        If OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                            OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Update Record not found, have to Insert New Record: UpdateString: " & SQLSyntax)
                                                                        End If
                                                                    End If
                                                                Else
                                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                            OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Successful Update Record: UpdateString: " & SQLSyntax)
                                                                        End If
                                                                    End If
                                                                    LastSuccessRowIndexOnFailure = RecordIndex
                                                                End If
                                                            End If

                                                            If m_SystemErrorWrite8 = True Then
                                                                m_SystemErrorWrite8 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 008", 8, "ClassDBConn: MultipleWriteDataToFile: " & m_Name & " OK", False, False, "")
                                                            End If

                                                            If m_SystemErrorWrite9 = True Then
                                                                m_SystemErrorWrite9 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 009", 9, "ClassDBConn: MultipleWriteDataToFile: WriteToServer Try: " & m_Name & " OK", False, False, "")
                                                            End If

                                                            If m_SystemErrorWrite21 = True Then
                                                                m_SystemErrorWrite21 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 021", 21, "ClassDBConn: SingleWriteDataToFile: Writing values in Update Method: " & m_Name & " OK UpdateString: " & SQLSyntax, False, False, "")
                                                            End If

                                                        Catch ex As Exception
                                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 021", 21, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_Name & " Exception: " & ex.Message & " UpdateString: " & SQLSyntax, False, False, "", New StackFrame(0, True))
                                                            m_SystemErrorWrite21 = True
                                                            m_NeedsClearTableSystemErrors = True

                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                    OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_Name & " Exception: " & ex.Message & " UpdateString: " & SQLSyntax)
                                                                End If
                                                            End If

                                                            If m_DoNotBufferOnError = True Then
                                                                LastSuccessRowIndexOnFailure = RecordIndex
                                                            End If

                                                            ErrorMessage = ex.Message
                                                            ErrorMessage = ErrorMessage.ToUpper
                                                            KeyViolationFound = False

                                                            If m_Provider = DBProviderTypes.Oracle AndAlso ErrorMessage.Contains("ORA-00001") Then
                                                                KeyViolationFound = True
                                                            End If

                                                            If m_DoNotBufferWhenNullsAreNotAllowedInDatabase = True And ErrorMessage.Contains("NULL") Or ErrorMessage.Contains("PRIMARY KEY") Or ErrorMessage.Contains("UNIQUE KEY") Or ErrorMessage.Contains("DUPLICATE") Or ErrorMessage.Contains("FAILED TO CONVERT PARAMETER") Or ErrorMessage.Contains("INVALID CHARACTER") Or ErrorMessage.Contains("THE SUPPLIED VALUE IS NOT A VALID INSTANCE") Or ErrorMessage.Contains("OVERFLOW ERROR") Or ErrorMessage.Contains("INVALID COLUMN NAME") Or ErrorMessage.Contains("STREAM IS INCORRECT") Then
                                                                KeyViolationFound = True
                                                            End If

                                                            If KeyViolationFound = True Then
                                                                If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then
                                                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 17)
                                                                End If

                                                                If m_DoNotBufferWhenNullsAreNotAllowedInDatabase = True And ErrorMessage.Contains("NULL") Or ErrorMessage.Contains("STREAM IS INCORRECT") Or m_DoNotBufferOnPrimaryIndexFailure = True And (ErrorMessage.Contains("PRIMARY KEY") Or ErrorMessage.Contains("UNIQUE KEY")) Or m_DoNotBufferOnPrimaryIndexFailure = True And ErrorMessage.Contains("DUPLICATE") Then
                                                                    LastSuccessRowIndexOnFailure = RecordIndex
                                                                ElseIf UpdateFirst = True Then
                                                                    If updateArray(RecordIndex).UseUpdate = True Then
                                                                        If updateArray(RecordIndex).InsertIfRecordDoesNotExist = True Then
                                                                            InsertNewRecord = True
                                                                        Else
                                                                            LastSuccessRowIndexOnFailure = RecordIndex
                                                                        End If
                                                                    Else
                                                                        InsertNewRecord = True
                                                                    End If
                                                                Else
                                                                    InsertNewRecord = True
                                                                End If

                                                            ElseIf UpdateFirst = True Then
                                                                If updateArray(RecordIndex).UseUpdate = True Then
                                                                    If updateArray(RecordIndex).InsertIfRecordDoesNotExist = True Then
                                                                        InsertNewRecord = True
                                                                    Else
                                                                        m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                                                        m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                                        'Make sure that the connection object is closed and removed
                                                                        SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable

                                                                            If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then

                                                                                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                    Dim tempCnObject As ClassSQLDatabaseConnection
                                                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                                                    Try
                                                                                        If tempCnObject.SQLCn IsNot Nothing Then
                                                                                            tempCnObject.SQLCn.Close()
                                                                                        End If
                                                                                    Catch ex1 As Exception

                                                                                    End Try

                                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                    Dim tempCnObject As ClassOracleDatabaseConnection
                                                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                                                    Try
                                                                                        If tempCnObject.OracleCn IsNot Nothing Then
                                                                                            tempCnObject.OracleCn.Close()
                                                                                        End If
                                                                                    Catch ex1 As Exception

                                                                                    End Try
                                                                                End If

                                                                                m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                                                            End If

                                                                        End SyncLock

                                                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                                    OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                                                End If
                                                                            End If

                                                                        End If

                                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                                                                OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - failed both stored procedure and update method")
                                                                            End If
                                                                        End If
                                                                        Return False
                                                                    End If
                                                                Else
                                                                    InsertNewRecord = True
                                                                End If
                                                            Else
                                                                InsertNewRecord = True
                                                            End If

                                                        End Try

                                                    End If

                                                    If InsertNewRecord = True Then

                                                        'Call insert method
                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Call to Insert Record")
                                                            End If
                                                        End If

                                                        Try
                                                            'Insert the values in the database command object
                                                            Dim ParameterIndex As Integer
                                                            If m_UseDateAndTimeField = True Then
                                                                If m_Provider = DBProviderTypes.MSAccess Then
                                                                    'No command to pass values to.
                                                                ElseIf m_Provider = DBProviderTypes.mySQL Then
                                                                    m_mySQLCmd.Parameters(0).Value = CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                                ElseIf m_Provider = DBProviderTypes.ODBC Then
                                                                    'No command to pass values to.
                                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                    m_SQLcmd.Parameters(0).SqlValue = CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then

                                                                    'This method takes the millisecond out of the date and time, and adds it in as microseconds
                                                                    If m_UseMilliSecondFieldName = True Then
                                                                        m_OracleCmd.Parameters(0).Value = CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                                    Else
                                                                        Dim aCurrentTime As OracleTimeStamp
                                                                        aCurrentTime = CType(CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours)), OracleTimeStamp)
                                                                        m_OracleCmd.Parameters(0).Value = aCurrentTime
                                                                        Dim aMilliSeconds As Integer = CInt(aCurrentTime.Millisecond)
                                                                    End If

                                                                End If

                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                        LogTransactionsStringBuilder.Append(AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat))
                                                                    End If
                                                                End If

                                                                'Increment the parameter count - just increment it by 1, regardless of the number of milliseconds present in the date and time object
                                                                ParameterIndex = 1
                                                            Else
                                                                ParameterIndex = 0
                                                            End If

                                                            If m_UseMilliSecondFieldName = True Then

                                                                If m_Provider = DBProviderTypes.mySQL Then
                                                                    m_mySQLCmd.Parameters(ParameterIndex).Value = MilliSeconds
                                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                    m_SQLcmd.Parameters(ParameterIndex).SqlValue = MilliSeconds
                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                    m_OracleCmd.Parameters(ParameterIndex).Value = MilliSeconds
                                                                End If

                                                                ParameterIndex += 1

                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                        LogTransactionsStringBuilder.Append(CSVDelimiter & MilliSeconds.ToString)
                                                                    End If
                                                                End If

                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then
                                                                If m_Provider = DBProviderTypes.mySQL Then
                                                                    m_mySQLCmd.Parameters(ParameterIndex).Value = MicroSeconds
                                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                    m_SQLcmd.Parameters(ParameterIndex).SqlValue = MicroSeconds
                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                    m_OracleCmd.Parameters(ParameterIndex).Value = MicroSeconds
                                                                End If

                                                                ParameterIndex += 1

                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                        LogTransactionsStringBuilder.Append(CSVDelimiter & MicroSeconds.ToString)
                                                                    End If
                                                                End If

                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then
                                                                If m_Provider = DBProviderTypes.mySQL Then
                                                                    m_mySQLCmd.Parameters(ParameterIndex).Value = NanoSeconds
                                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                    m_SQLcmd.Parameters(ParameterIndex).SqlValue = NanoSeconds
                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                    m_OracleCmd.Parameters(ParameterIndex).Value = NanoSeconds
                                                                End If

                                                                ParameterIndex += 1

                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                        LogTransactionsStringBuilder.Append(CSVDelimiter & NanoSeconds.ToString)
                                                                    End If
                                                                End If

                                                            End If

                                                            Try

                                                                For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                                    'set the previous dateandtime field
                                                                    m_PrevLastLoggedDateTime(FieldNameIndex) = m_LastLoggedDateTime(FieldNameIndex)
                                                                    If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) Is Nothing Then
                                                                        'Value is bad quality - so write it as bad quality
                                                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                            If Process_SingleTagForErrorsValueUsed = False Then
                                                                                Process_SingleTagForErrorsValueUsed = True
                                                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 16)

                                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 16")
                                                                                    End If
                                                                                End If

                                                                            End If
                                                                        End If

                                                                        If m_Provider = DBProviderTypes.mySQL Then
                                                                            m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                                        ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                            m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = DBNull.Value
                                                                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                            m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                                        End If

                                                                        If OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                            LogTransactionsStringBuilder.Append(",NULL")
                                                                        End If

                                                                    Else

                                                                        Select Case m_Fields(FieldNameIndex).DataType

                                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData

                                                                                Dim DoubleValue As Double = 0

                                                                                Dim UseThisValue As Boolean = False
                                                                                Try
                                                                                    DoubleValue = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    If Double.IsNaN(DoubleValue) = True Or Double.IsInfinity(DoubleValue) = True Then
                                                                                        If OEM_SetNaNToZero = True Then
                                                                                            'write it to zero
                                                                                            DoubleValue = 0
                                                                                            UseThisValue = True
                                                                                        End If
                                                                                    Else
                                                                                        UseThisValue = True
                                                                                    End If
                                                                                Catch ex As Exception

                                                                                End Try

                                                                                If UseThisValue = True Then
                                                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                                                        m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DoubleValue
                                                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                        m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = DoubleValue
                                                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                        m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DoubleValue
                                                                                    End If
                                                                                Else
                                                                                    'Value is NaN or infinity, and is not to be saved, so write it as a null value
                                                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                                                        m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                        m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = DBNull.Value
                                                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                        m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                                                    End If
                                                                                End If

                                                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData

                                                                                Dim SingleValue As Single = 0

                                                                                Dim UseThisValue As Boolean = False
                                                                                Try
                                                                                    SingleValue = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                    If Single.IsNaN(SingleValue) = True Or Single.IsInfinity(SingleValue) = True Then
                                                                                        If OEM_SetNaNToZero = True Then
                                                                                            'write it to zero
                                                                                            SingleValue = 0
                                                                                            UseThisValue = True
                                                                                        End If
                                                                                    Else
                                                                                        UseThisValue = True
                                                                                    End If
                                                                                Catch ex As Exception

                                                                                End Try

                                                                                If UseThisValue = True Then
                                                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                                                        m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = SingleValue
                                                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                        m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = SingleValue
                                                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                        m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = SingleValue
                                                                                    End If
                                                                                Else
                                                                                    'Value is NaN or infinity, and is not to be saved, so write it as a null value
                                                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                                                        m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                        m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = DBNull.Value
                                                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                        m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                                                    End If
                                                                                End If

                                                                            Case Else

                                                                                If m_Provider = DBProviderTypes.mySQL Then
                                                                                    m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)
                                                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                    m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)
                                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                    m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)
                                                                                End If

                                                                        End Select

                                                                        'Store the date and time of the last updated column
                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                                LogTransactionsStringBuilder.Append(CSVDelimiter & valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1).ToString)
                                                                            End If
                                                                        End If

                                                                    End If
                                                                Next

                                                                If m_SystemErrorWrite22 = True Then
                                                                    m_SystemErrorWrite22 = False
                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 022", 22, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                End If

                                                            Catch ex As Exception
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 022", 22, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 14: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite22 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                                ErrorFound = True
                                                            End Try

                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                    OASLogs.LogCustomString(m_Name, "Values: " & LogTransactionsStringBuilder.ToString)
                                                                End If
                                                            End If

                                                            'Execute the query
                                                            If m_Provider = DBProviderTypes.mySQL Then
                                                                m_mySQLCmd.ExecuteNonQuery()
                                                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                m_SQLcmd.ExecuteNonQuery()
                                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                m_OracleCmd.ExecuteNonQuery()
                                                            End If

                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                    If m_UseMilliSecondFieldName = True Then
                                                                        OASLogs.LogCustomString(m_Name, "Record Logged Successfully: DateAndTime: " & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "." & MilliSeconds.ToString)
                                                                    Else
                                                                        OASLogs.LogCustomString(m_Name, "Record Logged Successfully: DateAndTime: " & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff"))
                                                                    End If
                                                                End If
                                                            End If

                                                            LastSuccessRowIndexOnFailure = RecordIndex

                                                            If m_SystemErrorWrite8 = True Then
                                                                m_SystemErrorWrite8 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 008", 8, "ClassDBConn: MultipleWriteDataToFile: " & m_Name & " OK", False, False, "")
                                                            End If

                                                            If m_SystemErrorWrite9 = True Then
                                                                m_SystemErrorWrite9 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 009", 9, "ClassDBConn: MultipleWriteDataToFile: WriteToServer Try: " & m_Name & " OK", False, False, "")
                                                            End If

                                                            If m_SystemErrorWrite23 = True Then
                                                                m_SystemErrorWrite23 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 023", 23, "ClassDBConn: SingleWriteDataToFile: Writing values: " & m_Name & " OK", False, False, "")
                                                            End If

                                                        Catch ex As Exception
                                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 023", 23, "ClassDBConn: SingleWriteDataToFile: Error writing values: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                            m_SystemErrorWrite23 = True
                                                            m_NeedsClearTableSystemErrors = True
                                                            DidNotExecuteUpdate = True

                                                            'This is also an error and can cause issues - 1 tag is set to true for the entire group writing - otherwise - too many tag changes
                                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                If Process_SingleTagForErrorsValueUsed = False Then
                                                                    Process_SingleTagForErrorsValueUsed = True
                                                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                                        End If
                                                                    End If

                                                                End If
                                                            End If

                                                        End Try
                                                    End If

                                                    If m_SystemErrorWrite24 = True Then
                                                        m_SystemErrorWrite24 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 024", 24, "ClassDBConn: SingleWriteDataToFile: Writing values in Update Method: " & m_Name & " OK UpdateString: " & SQLSyntax, False, False, "")
                                                    End If

                                                Catch ex As Exception
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 024", 24, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_Name & " Exception: " & ex.Message & " UpdateString: " & SQLSyntax, False, False, "", New StackFrame(0, True))
                                                    m_SystemErrorWrite24 = True
                                                    m_NeedsClearTableSystemErrors = True

                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                            OASLogs.LogCustomString(m_Name, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_Name & " Exception: " & ex.Message & " UpdateString: " & SQLSyntax)
                                                        End If
                                                    End If

                                                    DidNotExecuteUpdate = True

                                                End Try

                                                If DidNotExecuteUpdate = True Then

                                                    If m_DoNotBufferOnError = True Then
                                                        LastSuccessRowIndexOnFailure = RecordIndex
                                                    End If

                                                    m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                                    m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                                    m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                    'Make sure that the connection object is closed and removed
                                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable

                                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then

                                                            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                Dim tempCnObject As ClassSQLDatabaseConnection
                                                                tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                                Try
                                                                    If tempCnObject.SQLCn IsNot Nothing Then
                                                                        tempCnObject.SQLCn.Close()
                                                                    End If
                                                                Catch ex As Exception

                                                                End Try

                                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                Dim tempCnObject As ClassOracleDatabaseConnection
                                                                tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                                Try
                                                                    If tempCnObject.OracleCn IsNot Nothing Then
                                                                        tempCnObject.OracleCn.Close()
                                                                    End If
                                                                Catch ex As Exception

                                                                End Try
                                                            End If

                                                            m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                                        End If

                                                    End SyncLock

                                                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                            End If
                                                        End If

                                                    End If

                                                    'Break out of the update method, to stop processing any other updates
                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                                            OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - failed both stored procedure and update method")
                                                        End If
                                                    End If
                                                    Return False
                                                End If
                                            End If

                                            If m_SystemErrorWrite25 = True Then
                                                m_SystemErrorWrite25 = False
                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 025", 25, "ClassDBConn: SingleWriteDataToFile: Writing values: " & m_Name & " OK", False, False, "")
                                            End If

                                        Catch ex As Exception
                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 025", 25, "ClassDBConn: SingleWriteDataToFile: Error writing values: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                            m_SystemErrorWrite25 = True
                                            m_NeedsClearTableSystemErrors = True

                                            If m_DoNotBufferOnError = True Then
                                                LastSuccessRowIndexOnFailure = RecordIndex
                                            End If

                                            m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                            m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                            m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                            'Make sure that the connection object is closed and removed
                                            SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable

                                                If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then

                                                    If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                        Dim tempCnObject As ClassSQLDatabaseConnection
                                                        tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                        Try
                                                            If tempCnObject.SQLCn IsNot Nothing Then
                                                                tempCnObject.SQLCn.Close()
                                                            End If
                                                        Catch ex1 As Exception

                                                        End Try

                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                        Dim tempCnObject As ClassOracleDatabaseConnection
                                                        tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                        Try
                                                            If tempCnObject.OracleCn IsNot Nothing Then
                                                                tempCnObject.OracleCn.Close()
                                                            End If
                                                        Catch ex1 As Exception

                                                        End Try
                                                    End If

                                                    m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                                End If

                                            End SyncLock

                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                    End If
                                                End If

                                            End If

                                            'Break out of the update method, to stop processing any other updates
                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - failed both stored procedure and update method")
                                                End If
                                            End If
                                            Return False
                                        End Try

                                        If m_SystemErrorWrite26 = True Then
                                            m_SystemErrorWrite26 = False
                                            OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 026", 26, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                        End If

                                    Catch ex As Exception
                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 026", 26, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 07: " & ex.Message, False, False, "", New StackFrame(0, True))
                                        m_SystemErrorWrite26 = True
                                        m_NeedsClearTableSystemErrors = True
                                        ErrorFound = True
                                    End Try
                                    CurrentStep = 6

                                Else
                                    CurrentStep = 7
                                    Try
                                        Dim PerformInsert As Boolean = False
                                        If AtLeastOneRecordHasUpdateQuery = False Or m_StoredProcedureLogging = True Or UpdateFirst = False Then
                                            PerformInsert = True
                                        ElseIf updateArray(RecordIndex).UseUpdate = False Or updateArray(RecordIndex).InsertIfRecordDoesNotExist = True Then
                                            PerformInsert = True
                                        End If

                                        If PerformInsert = True Then
                                            Try
                                                If OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ Then
                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        LogTransactionsStringBuilder = New StringBuilder
                                                    End If
                                                End If

                                                If m_Provider = DBProviderTypes.MSMQ Then
                                                    MSMQValues = New List(Of Object)
                                                End If

                                                Dim ParameterIndex As Integer
                                                If m_UseDateAndTimeField = True Then
                                                    If m_Provider = DBProviderTypes.MSAccess Then
                                                        'No command to pass values to.
                                                    ElseIf m_Provider = DBProviderTypes.mySQL Then
                                                        m_mySQLCmd.Parameters(0).Value = CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                    ElseIf m_Provider = DBProviderTypes.ODBC Then
                                                        'No command to pass values to.
                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                        m_SQLcmd.Parameters(0).SqlValue = CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                        If m_UseMilliSecondFieldName = True Then
                                                            m_OracleCmd.Parameters(0).Value = CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                        Else
                                                            Dim aCurrentTime As OracleTimeStamp
                                                            aCurrentTime = CType(CDate(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours)), OracleTimeStamp)
                                                            m_OracleCmd.Parameters(0).Value = aCurrentTime
                                                            Dim aMilliSeconds As Integer = DateAndTimeWithMilliSeconds.Millisecond
                                                        End If
                                                    ElseIf m_Provider = DBProviderTypes.MSMQ Then
                                                        MSMQValues.Add(ModuleCommon_Utils.AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours))
                                                    End If

                                                    If OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ Then
                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                            LogTransactionsStringBuilder.Append(AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff"))
                                                        End If
                                                    End If

                                                    ParameterIndex = 1
                                                Else
                                                    ParameterIndex = 0
                                                End If

                                                If m_UseMilliSecondFieldName = True Then
                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                        m_mySQLCmd.Parameters(ParameterIndex).Value = MilliSeconds
                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                        m_SQLcmd.Parameters(ParameterIndex).SqlValue = MilliSeconds
                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                        m_OracleCmd.Parameters(ParameterIndex).Value = MilliSeconds
                                                    ElseIf m_Provider = DBProviderTypes.MSMQ Then
                                                        MSMQValues.Add(MilliSeconds)
                                                    End If

                                                    ParameterIndex += 1

                                                    If OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ Then
                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                            LogTransactionsStringBuilder.Append(CSVDelimiter & MilliSeconds.ToString)
                                                        End If
                                                    End If
                                                End If

                                                If m_UseMicroSecondFieldName = True Then
                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                        m_mySQLCmd.Parameters(ParameterIndex).Value = MicroSeconds
                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                        m_SQLcmd.Parameters(ParameterIndex).SqlValue = MicroSeconds
                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                        m_OracleCmd.Parameters(ParameterIndex).Value = MicroSeconds
                                                    ElseIf m_Provider = DBProviderTypes.MSMQ Then
                                                        MSMQValues.Add(MicroSeconds)
                                                    End If

                                                    ParameterIndex += 1

                                                    If OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ Then
                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                            LogTransactionsStringBuilder.Append(CSVDelimiter & MicroSeconds.ToString)
                                                        End If
                                                    End If
                                                End If

                                                If m_UseNanoSecondFieldName = True Then
                                                    If m_Provider = DBProviderTypes.mySQL Then
                                                        m_mySQLCmd.Parameters(ParameterIndex).Value = NanoSeconds
                                                    ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                        m_SQLcmd.Parameters(ParameterIndex).SqlValue = NanoSeconds
                                                    ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                        m_OracleCmd.Parameters(ParameterIndex).Value = NanoSeconds
                                                    ElseIf m_Provider = DBProviderTypes.MSMQ Then
                                                        MSMQValues.Add(NanoSeconds)
                                                    End If

                                                    ParameterIndex += 1

                                                    If OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ Then
                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                            LogTransactionsStringBuilder.Append(CSVDelimiter & NanoSeconds.ToString)
                                                        End If
                                                    End If
                                                End If

                                                Try
                                                    For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                        'set the previous dateandtime field
                                                        m_PrevLastLoggedDateTime(FieldNameIndex) = m_LastLoggedDateTime(FieldNameIndex)
                                                        If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) Is Nothing Then
                                                            'Value is bad quality - so write it as bad quality
                                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                If Process_SingleTagForErrorsValueUsed = False Then
                                                                    Process_SingleTagForErrorsValueUsed = True
                                                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 16)

                                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                            OASLogs.LogCustomString(m_Name, "****** Error Tag set to 16")
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If

                                                            If m_Provider = DBProviderTypes.mySQL Then
                                                                m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = DBNull.Value
                                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = DBNull.Value
                                                            ElseIf m_Provider = DBProviderTypes.MSMQ Then
                                                                MSMQValues.Add(DBNull.Value)
                                                            End If

                                                            If (OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ) AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                LogTransactionsStringBuilder.Append(",NULL")
                                                            End If
                                                        Else
                                                            If m_Provider = DBProviderTypes.mySQL Then
                                                                m_mySQLCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)
                                                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                m_SQLcmd.Parameters(cmdArrayIndex + FieldNameIndex).SqlValue = valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)
                                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                m_OracleCmd.Parameters(cmdArrayIndex + FieldNameIndex).Value = valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)
                                                            ElseIf m_Provider = DBProviderTypes.MSMQ Then
                                                                MSMQValues.Add(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                            End If

                                                            'Store the date and time of the last updated column
                                                            m_LastLoggedDateTime(FieldNameIndex) = DateAndTime

                                                            If OASLogs.m_LogTransactionsDataLog = True Or m_Provider = DBProviderTypes.MSMQ Then
                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                    LogTransactionsStringBuilder.Append(CSVDelimiter & valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1).ToString)
                                                                End If
                                                            End If
                                                        End If
                                                    Next

                                                    If m_SystemErrorWrite27 = True Then
                                                        m_SystemErrorWrite27 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 027", 27, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                    End If

                                                Catch ex As Exception
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 027", 27, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 15: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                    m_SystemErrorWrite27 = True
                                                    m_NeedsClearTableSystemErrors = True
                                                    ErrorFound = True
                                                End Try

                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        OASLogs.LogCustomString(m_Name, "Values: " & LogTransactionsStringBuilder.ToString)
                                                    End If
                                                End If

                                                'Execute the query
                                                If m_Provider = DBProviderTypes.mySQL Then
                                                    m_mySQLCmd.ExecuteNonQuery()
                                                ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                    Dim KeepTrying As Boolean = True
                                                    Dim RetryCount As Integer = 0
                                                    While KeepTrying
                                                        If RetryCount >= m_NumberOfRetries Then
                                                            m_SQLcmd.ExecuteNonQuery()
                                                            Exit While
                                                        End If
                                                        Try
                                                            m_SQLcmd.ExecuteNonQuery()
                                                            Exit While
                                                        Catch ex As Exception

                                                        End Try
                                                        Threading.Thread.Sleep(CInt(m_RetryWaitTime * 1000))
                                                        RetryCount += 1
                                                    End While
                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                    m_OracleCmd.ExecuteNonQuery()
                                                End If

                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        If m_UseMilliSecondFieldName = True Then
                                                            OASLogs.LogCustomString(m_Name, "Record Logged Successfully: DateAndTime: " & DateAndTimeWithMilliSeconds.ToString(SQLDateFormat) & "." & MilliSeconds.ToString)
                                                        Else
                                                            OASLogs.LogCustomString(m_Name, "Record Logged Successfully: DateAndTime: " & DateAndTimeWithMilliSeconds.ToString(SQLDateFormat & ".fff"))
                                                        End If
                                                    End If
                                                End If

                                                LastSuccessRowIndexOnFailure = RecordIndex

                                                If m_SystemErrorWrite8 = True Then
                                                    m_SystemErrorWrite8 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 008", 8, "ClassDBConn: MultipleWriteDataToFile: " & m_Name & " OK", False, False, "")
                                                End If

                                                If m_SystemErrorWrite9 = True Then
                                                    m_SystemErrorWrite9 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 009", 9, "ClassDBConn: MultipleWriteDataToFile: WriteToServer Try: " & m_Name & " OK", False, False, "")
                                                End If

                                                If m_SystemErrorWrite28 = True Then
                                                    m_SystemErrorWrite28 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 028", 28, "ClassDBConn: SingleWriteDataToFile: First Write Try: " & m_Name & " OK", False, False, "")
                                                End If

                                                If m_SystemErrorWrite29 = True Then
                                                    m_SystemErrorWrite29 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 029", 29, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                End If

                                                If m_SystemErrorWrite30 = True Then
                                                    m_SystemErrorWrite30 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 030", 30, "ClassDBConn: SingleWriteDataToFile: OK", False, False, "")
                                                End If

                                                If m_SystemErrorWrite31 = True Then
                                                    m_SystemErrorWrite31 = False
                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 031", 31, "ClassDBConn: SingleWriteDataToFile: Success writing values", False, False, "")
                                                End If

                                            Catch ex As Exception
                                                If m_DoNotBufferOnError = True Then
                                                    LastSuccessRowIndexOnFailure = RecordIndex
                                                End If

                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 028", 28, "ClassDBConn: SingleWriteDataToFile: Error In First Write Try: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                m_SystemErrorWrite28 = True
                                                m_NeedsClearTableSystemErrors = True

                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        If m_UseMilliSecondFieldName = True Then
                                                            OASLogs.LogCustomString(m_Name, "****** Record Write Failed: DateAndTime: " & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "." & MilliSeconds.ToString & " Exception: " & ex.Message)
                                                        Else
                                                            OASLogs.LogCustomString(m_Name, "****** Record Write Failed: DateAndTime: " & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff") & " Exception: " & ex.Message)
                                                        End If
                                                    End If
                                                End If

                                                'Restore the last logged date and time of each field
                                                Try
                                                    For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                        m_LastLoggedDateTime(FieldNameIndex) = m_PrevLastLoggedDateTime(FieldNameIndex)
                                                    Next
                                                Catch ex1 As Exception
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 029", 29, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 16: " & ex1.Message, False, False, "", New StackFrame(0, True))
                                                    m_SystemErrorWrite29 = True
                                                    m_NeedsClearTableSystemErrors = True
                                                    ErrorFound = True
                                                End Try

                                                ErrorMessage = ex.Message
                                                ErrorMessage = ErrorMessage.ToUpper
                                                KeyViolationFound = False

                                                If m_StoredProcedureLogging = False Then
                                                    If m_Provider = DBProviderTypes.Oracle AndAlso ErrorMessage.Contains("ORA-00001") Then
                                                        KeyViolationFound = True
                                                    End If
                                                    If ErrorMessage.Contains("PRIMARY KEY") Or ErrorMessage.Contains("UNIQUE KEY") Then
                                                        KeyViolationFound = True
                                                    ElseIf ErrorMessage.Contains("DUPLICATE") Then
                                                        KeyViolationFound = True
                                                    End If
                                                End If

                                                If KeyViolationFound = True AndAlso (m_UseTagValueForErrors = True And m_TagForErrors <> "") Then
                                                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 17)
                                                End If

                                                If KeyViolationFound = False Then
                                                    Try
                                                        If Not ErrorMessage.Contains("CONNECTION MUST BE OPEN FOR THIS OPERATION") Then
                                                            Dim ValuesToBeWritten As String = "ClassDBConn: SingleWriteDataToFile: Values To Be Written: " & vbCrLf

                                                            If m_EnableTransactionIDProcessing = True Then
                                                                ValuesToBeWritten = ValuesToBeWritten & "DBTransactionID: " & localHigestTransactionID.ToString & vbCrLf
                                                            End If

                                                            If m_UseDateAndTimeField = True Then
                                                                ValuesToBeWritten = ValuesToBeWritten & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & ": "
                                                                If m_UseMilliSecondFieldName = True Then
                                                                    ValuesToBeWritten = ValuesToBeWritten & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat) & vbCrLf
                                                                    ValuesToBeWritten = ValuesToBeWritten & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & ": "
                                                                    ValuesToBeWritten = ValuesToBeWritten & MilliSeconds.ToString & vbCrLf
                                                                Else
                                                                    ValuesToBeWritten = ValuesToBeWritten & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff") & vbCrLf
                                                                End If
                                                            End If

                                                            If m_UseMicroSecondFieldName = True Then
                                                                ValuesToBeWritten = ValuesToBeWritten & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & ": "
                                                                ValuesToBeWritten = ValuesToBeWritten & MicroSeconds.ToString & vbCrLf
                                                            End If

                                                            If m_UseNanoSecondFieldName = True Then
                                                                ValuesToBeWritten = ValuesToBeWritten & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & ": "
                                                                ValuesToBeWritten = ValuesToBeWritten & NanoSeconds.ToString & vbCrLf
                                                            End If

                                                            Try
                                                                For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                                    ValuesToBeWritten = ValuesToBeWritten & CType(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName), ClassDBField).DBFieldName & ": "
                                                                    If valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) Is Nothing Then
                                                                        ValuesToBeWritten &= "Bad Quality" & vbCrLf
                                                                    Else
                                                                        ValuesToBeWritten = ValuesToBeWritten & valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1).ToString & vbCrLf
                                                                    End If
                                                                Next
                                                            Catch ex2 As Exception
                                                                ErrorFound = True
                                                            End Try

                                                            If ErrorMessage.Contains("ORA-01653") Then
                                                                m_DisableAllDetailWrites = True
                                                            ElseIf m_DisableAllDetailWrites = False AndAlso Not ErrorMessage.Contains("CONNECTION MUST BE OPEN FOR THIS OPERATION") Then
                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 030", 30, ValuesToBeWritten, False, False, "", New StackFrame(0, True))
                                                                m_SystemErrorWrite30 = True
                                                                m_NeedsClearTableSystemErrors = True
                                                            End If
                                                        End If
                                                    Catch ex1 As Exception

                                                    End Try

                                                    If m_DoNotBufferWhenNullsAreNotAllowedInDatabase = True And ErrorMessage.Contains("NULL") Or ErrorMessage.Contains("OVERFLOW") Or ErrorMessage.Contains("FAILED TO CONVERT PARAMETER") Or ErrorMessage.Contains("INVALID CHARACTER") Or ErrorMessage.Contains("THE SUPPLIED VALUE IS NOT A VALID INSTANCE") Or ErrorMessage.Contains("OVERFLOW ERROR") Or ErrorMessage.Contains("STREAM IS INCORRECT") Or m_DoNotBufferOnPrimaryIndexFailure = True And (ErrorMessage.Contains("PRIMARY KEY") Or ErrorMessage.Contains("UNIQUE KEY")) Then
                                                        LastSuccessRowIndexOnFailure = RecordIndex
                                                    Else
                                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 031", 31, "ClassDBConn: SingleWriteDataToFile: Error writing values", False, False, "", New StackFrame(0, True))
                                                        m_SystemErrorWrite31 = True
                                                        m_NeedsClearTableSystemErrors = True

                                                        m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                                        m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                        'Make sure that the connection object is closed and removed
                                                        SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable

                                                            If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then

                                                                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                    Dim tempCnObject As ClassSQLDatabaseConnection
                                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                                    Try
                                                                        If tempCnObject.SQLCn IsNot Nothing Then
                                                                            tempCnObject.SQLCn.Close()
                                                                        End If
                                                                    Catch ex1 As Exception

                                                                    End Try

                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                    Dim tempCnObject As ClassOracleDatabaseConnection
                                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                                    Try
                                                                        If tempCnObject.OracleCn IsNot Nothing Then
                                                                            tempCnObject.OracleCn.Close()
                                                                        End If
                                                                    Catch ex1 As Exception

                                                                    End Try
                                                                End If

                                                                m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                                            End If

                                                        End SyncLock

                                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                    OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                                End If
                                                            End If
                                                        End If

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                                                OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - failed both stored procedure and update method")
                                                            End If
                                                        End If
                                                        Return False
                                                    End If

                                                Else

                                                    'Record already exists - update it instead
                                                    If m_UseDateAndTimeField = True Then
                                                        Try
                                                            If m_Provider = DBProviderTypes.mySQL Then
                                                                If m_mySQLUpdateCommand Is Nothing Then
                                                                    m_mySQLUpdateCommand = New MySqlCommand
                                                                    m_mySQLUpdateCommand.Connection = m_mySQLConn
                                                                End If
                                                            ElseIf m_Provider = DBProviderTypes.ODBC Then
                                                                'No command to configure
                                                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                If m_SQLUpdateCommand Is Nothing Then
                                                                    m_SQLUpdateCommand = New SqlCommand
                                                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                                                            Dim tempCnObject As ClassSQLDatabaseConnection
                                                                            tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                                            m_SQLUpdateCommand.Connection = tempCnObject.SQLCn
                                                                        End If
                                                                    End SyncLock
                                                                End If
                                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                If m_OracleUpdateCommand Is Nothing Then
                                                                    m_OracleUpdateCommand = New OracleCommand
                                                                    SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                                                        If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                                                            Dim tempCnObject As ClassOracleDatabaseConnection
                                                                            tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                                            m_OracleUpdateCommand.Connection = tempCnObject.OracleCn
                                                                        End If
                                                                    End SyncLock
                                                                End If
                                                            Else
                                                                'Not configured
                                                            End If

                                                            If m_OracleUpdateCommand IsNot Nothing And m_Provider = DBProviderTypes.Oracle Or (m_mySQLUpdateCommand IsNot Nothing And m_Provider = DBProviderTypes.mySQL) Or (m_SQLUpdateCommand IsNot Nothing And (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Or m_SQLUpdateCommand IsNot Nothing Then
                                                                Try
                                                                    Dim UpdateHasAtLeastOneRequst As Boolean = False
                                                                    Select Case m_Provider
                                                                        Case DBProviderTypes.mySQL
                                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "
                                                                            Try
                                                                                For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                                                    If (m_LastLoggedDateTime(FieldNameIndex) <> DateAndTime And UseUniqueDateTime = True) AndAlso valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then
                                                                                        If UpdateHasAtLeastOneRequst = True Then SQLSyntax &= ", "

                                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                                        Select Case m_Fields(FieldNameIndex).DataType
                                                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                                                If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = 1"
                                                                                                Else
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = 0"
                                                                                                End If
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                                                                Dim fieldValue As String = "NULL"
                                                                                                Try
                                                                                                    Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                                        If OEM_SetNaNToZero = True Then
                                                                                                            fieldValue = "0"
                                                                                                        End If
                                                                                                    Else
                                                                                                        fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                                    End If
                                                                                                Catch ex4 As Exception

                                                                                                End Try
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                                                                Dim fieldValue As String = "NULL"
                                                                                                Try
                                                                                                    Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                                        If OEM_SetNaNToZero = True Then
                                                                                                            fieldValue = "0"
                                                                                                        End If
                                                                                                    Else
                                                                                                        fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                                    End If
                                                                                                Catch ex4 As Exception

                                                                                                End Try
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                                                Dim FieldValue As String = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                                                                Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = '" & Replace(Replace(FieldValue, "\", "\\"), "'", "''") & "'"
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                                                Try
                                                                                                    Dim FieldValue As DateTime = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = '" & FieldValue.ToString(SQLDateFormat & ".fff") & "'"
                                                                                                    UpdateHasAtLeastOneRequst = True
                                                                                                Catch ex4 As Exception

                                                                                                End Try

                                                                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                                                Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                                                                Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                                                Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True
                                                                                        End Select

                                                                                        'Store the date and time of the last updated column
                                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime
                                                                                    End If
                                                                                Next

                                                                                If m_SystemErrorWrite32 = True Then
                                                                                    m_SystemErrorWrite32 = False
                                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 032", 32, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                                End If

                                                                            Catch ex3 As Exception
                                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 032", 32, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 18: " & ex3.Message, False, False, "", New StackFrame(0, True))
                                                                                m_SystemErrorWrite32 = True
                                                                                m_NeedsClearTableSystemErrors = True
                                                                                ErrorFound = True
                                                                            End Try

                                                                            If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = '" & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "'"
                                                                                If m_UseMilliSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString("0")
                                                                                End If
                                                                                If m_UseMicroSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString("0")
                                                                                End If
                                                                                If m_UseNanoSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString("0")
                                                                                End If
                                                                            Else
                                                                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = '" & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff") & "'"
                                                                            End If

                                                                        Case DBProviderTypes.Oracle
                                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "
                                                                            Try
                                                                                For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                                                    If (m_LastLoggedDateTime(FieldNameIndex) <> DateAndTime And UseUniqueDateTime = True) AndAlso valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then
                                                                                        If UpdateHasAtLeastOneRequst = True Then SQLSyntax &= ", "

                                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                                        Select Case m_Fields(FieldNameIndex).DataType
                                                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                                                If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = 1"
                                                                                                Else
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = 0"
                                                                                                End If
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                                                                Dim fieldValue As String = "NULL"
                                                                                                Try
                                                                                                    Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                                        If OEM_SetNaNToZero = True Then
                                                                                                            fieldValue = "0"
                                                                                                        End If
                                                                                                    Else
                                                                                                        fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                                    End If
                                                                                                Catch ex4 As Exception

                                                                                                End Try
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                                                                Dim fieldValue As String = "NULL"
                                                                                                Try
                                                                                                    Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                                        If OEM_SetNaNToZero = True Then
                                                                                                            fieldValue = "0"
                                                                                                        End If
                                                                                                    Else
                                                                                                        fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                                    End If
                                                                                                Catch ex4 As Exception

                                                                                                End Try
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                                                Dim FieldValue As String = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                                                                Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = '" & Replace(FieldValue, "'", "''") & "'"
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                                                Try
                                                                                                    Dim FieldValue As DateTime = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = TO_DATE('" & FieldValue.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                                                                                                    UpdateHasAtLeastOneRequst = True
                                                                                                Catch ex4 As Exception

                                                                                                End Try

                                                                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                                                Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                                                                Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                                                Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True
                                                                                        End Select

                                                                                        'Store the date and time of the last updated column
                                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime
                                                                                    End If
                                                                                Next

                                                                                If m_SystemErrorWrite35 = True Then
                                                                                    m_SystemErrorWrite35 = False
                                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 035", 35, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                                End If

                                                                            Catch ex3 As Exception
                                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 035", 35, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 20: " & ex3.Message, False, False, "", New StackFrame(0, True))
                                                                                m_SystemErrorWrite35 = True
                                                                                m_NeedsClearTableSystemErrors = True
                                                                                ErrorFound = True
                                                                            End Try

                                                                            If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = TO_DATE('" & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                                                                                If m_UseMilliSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString("0")
                                                                                End If
                                                                                If m_UseMicroSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString("0")
                                                                                End If
                                                                                If m_UseNanoSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString("0")
                                                                                End If
                                                                            Else
                                                                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = TO_DATE('" & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                                                                            End If

                                                                        Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                                                                            SQLSyntax = "UPDATE " & m_TableNameCompleteFinal & " SET "
                                                                            Try
                                                                                For FieldNameIndex = 0 To TotalFieldsInRecord - 1
                                                                                    If (m_LastLoggedDateTime(FieldNameIndex) <> DateAndTime And UseUniqueDateTime = True) AndAlso valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1) IsNot Nothing Then
                                                                                        If UpdateHasAtLeastOneRequst = True Then SQLSyntax &= ", "

                                                                                        Dim ColumnName As String = CStr(m_CompleteFieldNames(m_Fields(FieldNameIndex).DBFieldName))

                                                                                        Select Case m_Fields(FieldNameIndex).DataType
                                                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                                                If CBool(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)) = True Then
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = 1"
                                                                                                Else
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = 0"
                                                                                                End If
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                                                                Dim fieldValue As String = "NULL"
                                                                                                Try
                                                                                                    Dim tempDouble As Double = CDbl(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    If Double.IsNaN(tempDouble) = True Or Double.IsInfinity(tempDouble) = True Then
                                                                                                        If OEM_SetNaNToZero = True Then
                                                                                                            fieldValue = "0"
                                                                                                        End If
                                                                                                    Else
                                                                                                        fieldValue = tempDouble.ToString(CultureInfo.InvariantCulture)
                                                                                                    End If
                                                                                                Catch ex4 As Exception

                                                                                                End Try
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                                                                Dim fieldValue As String = "NULL"
                                                                                                Try
                                                                                                    Dim tempSingle As Single = CSng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    If Single.IsNaN(tempSingle) = True Or Single.IsInfinity(tempSingle) = True Then
                                                                                                        If OEM_SetNaNToZero = True Then
                                                                                                            fieldValue = "0"
                                                                                                        End If
                                                                                                    Else
                                                                                                        fieldValue = tempSingle.ToString(CultureInfo.InvariantCulture)
                                                                                                    End If
                                                                                                Catch ex4 As Exception

                                                                                                End Try
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & fieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                                                Dim FieldValue As String = CInt(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1)).ToString
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & FieldValue
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                                                                Dim FieldValue As String = CStr(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = '" & Replace(FieldValue, "'", "''") & "'"
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                                                Try
                                                                                                    Dim FieldValue As DateTime = CDate(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                    Dim cleanString As String
                                                                                                    If m_DateTimeFieldHighRes = True Then
                                                                                                        cleanString = FieldValue.ToString(SQLDateFormat & ".fffffff")
                                                                                                    Else
                                                                                                        cleanString = FieldValue.ToString(SQLDateFormat & ".fff")
                                                                                                    End If
                                                                                                    SQLSyntax = SQLSyntax & ColumnName & " = '" & cleanString & "'"
                                                                                                    UpdateHasAtLeastOneRequst = True
                                                                                                Catch ex4 As Exception

                                                                                                End Try

                                                                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                                                Dim LongValue As Int64 = CLng(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & LongValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                                                                Dim ShortValue As Int16 = CShort(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & ShortValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True

                                                                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                                                Dim SByteValue As SByte = CSByte(valuesArray(m_NumberOfWriteHeaderRows + (RecordIndex * (TotalFieldsInRecord + 1)) + FieldNameIndex + 1))
                                                                                                SQLSyntax = SQLSyntax & ColumnName & " = " & SByteValue.ToString
                                                                                                UpdateHasAtLeastOneRequst = True
                                                                                        End Select

                                                                                        'Store the date and time of the last updated column
                                                                                        m_LastLoggedDateTime(FieldNameIndex) = DateAndTime
                                                                                    End If
                                                                                Next

                                                                                If m_SystemErrorWrite36 = True Then
                                                                                    m_SystemErrorWrite36 = False
                                                                                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 036", 36, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                                                                End If

                                                                            Catch ex3 As Exception
                                                                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 036", 36, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 21: " & ex3.Message, False, False, "", New StackFrame(0, True))
                                                                                m_SystemErrorWrite36 = True
                                                                                m_NeedsClearTableSystemErrors = True
                                                                                ErrorFound = True
                                                                            End Try

                                                                            If m_UseMilliSecondFieldName = True Or m_UseMicroSecondFieldName = True Or m_UseNanoSecondFieldName = True Then
                                                                                Dim aDateString As String = AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat)
                                                                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = '" & aDateString & "'"
                                                                                If m_UseMilliSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_MilliSecondFieldName)) & " = " & MilliSeconds.ToString("0")
                                                                                End If
                                                                                If m_UseMicroSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_MicroSecondFieldName)) & " = " & MicroSeconds.ToString("0")
                                                                                End If
                                                                                If m_UseNanoSecondFieldName = True Then
                                                                                    SQLSyntax = SQLSyntax & " AND " & CStr(m_CompleteFieldNames(m_NanoSecondFieldName)) & " = " & NanoSeconds.ToString("0")
                                                                                End If
                                                                            Else
                                                                                Dim aDateString As String = AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff")
                                                                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " = '" & aDateString & "'"
                                                                            End If

                                                                    End Select

                                                                    If UpdateHasAtLeastOneRequst = True Then
                                                                        If m_Provider = DBProviderTypes.mySQL Then
                                                                            m_mySQLUpdateCommand.CommandText = SQLSyntax
                                                                            m_mySQLUpdateCommand.ExecuteNonQuery()
                                                                        ElseIf m_Provider = DBProviderTypes.ODBC Then
                                                                            'Update functionality is not available
                                                                        ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                            m_SQLUpdateCommand.CommandText = SQLSyntax
                                                                            m_SQLUpdateCommand.ExecuteNonQuery()
                                                                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                            m_OracleUpdateCommand.CommandText = SQLSyntax
                                                                            m_OracleUpdateCommand.ExecuteNonQuery()
                                                                        End If
                                                                        LastSuccessRowIndexOnFailure = RecordIndex
                                                                    End If

                                                                    If m_SystemErrorWrite37 = True Then
                                                                        m_SystemErrorWrite37 = False
                                                                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 037", 37, "ClassDBConn: SingleWriteDataToFile: Writing values in Update Method: " & m_Name & " OK UpdateString: " & SQLSyntax, False, False, "")
                                                                    End If

                                                                Catch ex2 As Exception
                                                                    If m_DoNotBufferOnError = True Then
                                                                        LastSuccessRowIndexOnFailure = RecordIndex
                                                                    End If

                                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 037", 37, "ClassDBConn: SingleWriteDataToFile: Error writing values in Update Method: " & m_Name & " Exception: " & ex2.Message & " UpdateString: " & SQLSyntax, False, False, "", New StackFrame(0, True))
                                                                    m_SystemErrorWrite37 = True
                                                                    m_NeedsClearTableSystemErrors = True

                                                                    If ex2.Message.ToUpper.Contains("INCORRECT SYNTAX NEAR") Then
                                                                        LastSuccessRowIndexOnFailure = RecordIndex
                                                                    Else
                                                                        m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                                                        m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                                                        m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                                        'Make sure that the connection object is closed and removed
                                                                        SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable

                                                                            If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then

                                                                                If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                                                    Dim tempCnObject As ClassSQLDatabaseConnection
                                                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                                                    Try
                                                                                        If tempCnObject.SQLCn IsNot Nothing Then
                                                                                            tempCnObject.SQLCn.Close()
                                                                                        End If
                                                                                    Catch ex5 As Exception

                                                                                    End Try

                                                                                ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                                                    Dim tempCnObject As ClassOracleDatabaseConnection
                                                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                                                    Try
                                                                                        If tempCnObject.OracleCn IsNot Nothing Then
                                                                                            tempCnObject.OracleCn.Close()
                                                                                        End If
                                                                                    Catch ex5 As Exception

                                                                                    End Try
                                                                                End If

                                                                                m_OPCSystemsDatabase.DatabaseConnectionsHastable.Remove(m_DBConnectionNumber)
                                                                            End If

                                                                        End SyncLock

                                                                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                            OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                                    OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                                                End If
                                                                            End If
                                                                        End If

                                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                                                                OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - failed both stored procedure and update method")
                                                                            End If
                                                                        End If
                                                                        Return False
                                                                    End If
                                                                End Try
                                                            End If

                                                            If m_SystemErrorWrite38 = True Then
                                                                m_SystemErrorWrite38 = False
                                                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 038", 38, "ClassDBConn: SingleWriteDataToFile: Writing values: " & m_Name & " OK", False, False, "")
                                                            End If

                                                        Catch ex1 As Exception
                                                            If m_DoNotBufferOnError = True Then
                                                                LastSuccessRowIndexOnFailure = RecordIndex
                                                            End If

                                                            If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 11)

                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                                        OASLogs.LogCustomString(m_Name, "****** Error Tag set to 11")
                                                                    End If
                                                                End If
                                                            End If

                                                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 038", 38, "ClassDBConn: SingleWriteDataToFile: Error writing values: " & m_Name & " Exception: " & ex1.Message, False, False, "", New StackFrame(0, True))
                                                            m_SystemErrorWrite38 = True
                                                            m_NeedsClearTableSystemErrors = True

                                                            m_ConnectionState = ConnectionStateTypes.ErrorWritingValues
                                                            m_LastCompleteState = ConnectionStateTypes.ErrorWritingValues
                                                            m_LastTimeOpenedDBWithError = DateTime.UtcNow

                                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                                                                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - failed both stored procedure and update method")
                                                                End If
                                                            End If
                                                            Return False
                                                        End Try
                                                    End If
                                                End If

                                            End Try
                                        End If

                                        If m_SystemErrorWrite39 = True Then
                                            m_SystemErrorWrite39 = False
                                            OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 039", 39, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                                        End If

                                    Catch ex As Exception
                                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 039", 39, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 08: " & ex.Message, False, False, "", New StackFrame(0, True))
                                        m_SystemErrorWrite39 = True
                                        m_NeedsClearTableSystemErrors = True
                                        ErrorFound = True
                                    End Try
                                    CurrentStep = 8
                                End If
                                CurrentStep = 9
                            End If
                            CurrentStep = 10

                            If m_SystemErrorWrite40 = True Then
                                m_SystemErrorWrite40 = False
                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 040", 40, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                            End If

                        Catch ex As Exception
                            If CurrentStep = 3 Then
                                Dim ErrorString As String = "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Error Step: " & CurrentStep.ToString & vbCrLf
                                If updateArray Is Nothing Then
                                    ErrorString &= "updateArray is nothing" & vbCrLf
                                Else
                                    ErrorString = ErrorString & "updateArray length: " & updateArray.GetLength(0).ToString & vbCrLf
                                End If
                                ErrorString = ErrorString & "RowIndex: " & RecordIndex.ToString & vbCrLf
                                ErrorString = ErrorString & " Exception 05: " & ex.Message
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 040", 40, ErrorString, False, False, "", New StackFrame(0, True))
                            Else
                                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 040", 40, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Error Step: " & CurrentStep.ToString & " Exception 05: " & ex.Message, False, False, "", New StackFrame(0, True))
                            End If
                            m_SystemErrorWrite40 = True
                            m_NeedsClearTableSystemErrors = True
                            ErrorFound = True
                        End Try

                        'Remove all previous records when only one record is kept
                        Try
                            If m_CreateOnlyOneRecord = True And m_UseDateAndTimeField = True And m_StoredProcedureLogging = False Then
                                Try
                                    If m_ConnectionState = ConnectionStateTypes.Open Then
                                        If m_Provider = DBProviderTypes.mySQL Then
                                            If m_mySQLUpdateCommand Is Nothing Then
                                                m_mySQLUpdateCommand = New MySqlCommand
                                                m_mySQLUpdateCommand.Connection = m_mySQLConn
                                            End If
                                        ElseIf m_Provider = DBProviderTypes.ODBC Then
                                            'No command to configure
                                        ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                            If m_SQLUpdateCommand Is Nothing Then
                                                m_SQLUpdateCommand = New SqlCommand
                                                SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                                    If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                                        Dim tempCnObject As ClassSQLDatabaseConnection
                                                        tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassSQLDatabaseConnection)
                                                        m_SQLUpdateCommand.Connection = tempCnObject.SQLCn
                                                    End If
                                                End SyncLock
                                            End If
                                        ElseIf m_Provider = DBProviderTypes.Oracle AndAlso m_OracleUpdateCommand Is Nothing Then
                                            m_OracleUpdateCommand = New OracleCommand
                                            SyncLock m_OPCSystemsDatabase.DatabaseConnectionsHastable
                                                If m_OPCSystemsDatabase.DatabaseConnectionsHastable.ContainsKey(m_DBConnectionNumber) Then
                                                    Dim tempCnObject As ClassOracleDatabaseConnection
                                                    tempCnObject = CType(m_OPCSystemsDatabase.DatabaseConnectionsHastable.Item(m_DBConnectionNumber), ClassOracleDatabaseConnection)
                                                    m_OracleUpdateCommand.Connection = tempCnObject.OracleCn
                                                End If
                                            End SyncLock
                                        End If
                                    End If

                                    If m_OracleUpdateCommand IsNot Nothing And m_Provider = DBProviderTypes.Oracle Or (m_mySQLUpdateCommand IsNot Nothing And m_Provider = DBProviderTypes.mySQL) Or (m_SQLUpdateCommand IsNot Nothing And (m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE)) Or m_SQLUpdateCommand IsNot Nothing Then
                                        Try
                                            Select Case m_Provider
                                                Case DBProviderTypes.mySQL
                                                    SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                                                    SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < '" & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "'"

                                                Case DBProviderTypes.MSAccess
                                                    SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                                                    SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < #" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "#"

                                                Case DBProviderTypes.ODBC
                                                    SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                                                    SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < #" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "#"

                                                Case DBProviderTypes.Oracle
                                                    SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                                                    SQLSyntax = SQLSyntax & " WHERE " & m_DateTimeFieldName & " < TO_DATE('" & AddHoursToDate(DateAndTimeWithMilliSeconds, m_TimeStampOffsetHours).ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"

                                                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                                                    SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                                                    SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < '" & AddHoursToDate(DateAndTimeToLog, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "'"

                                            End Select

                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                    OASLogs.LogCustomString(m_Name, "Syntax for removing old records: " & SQLSyntax)
                                                End If
                                            End If

                                            If m_Provider = DBProviderTypes.mySQL Then
                                                m_mySQLUpdateCommand.CommandText = SQLSyntax
                                                m_mySQLUpdateCommand.ExecuteNonQuery()
                                            ElseIf m_Provider = DBProviderTypes.ODBC Then
                                                'No command to execute
                                            ElseIf m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                                                m_SQLUpdateCommand.CommandText = SQLSyntax
                                                m_SQLUpdateCommand.ExecuteNonQuery()
                                            ElseIf m_Provider = DBProviderTypes.Oracle Then
                                                m_OracleUpdateCommand.CommandText = SQLSyntax
                                                m_OracleUpdateCommand.ExecuteNonQuery()
                                            End If

                                        Catch ex As Exception

                                        End Try
                                    End If

                                    If m_SystemErrorWrite41 = True Then
                                        m_SystemErrorWrite41 = False
                                        OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 041", 41, "ClassDBConn: SingleWriteDataToFile: Removing all records for Log Only One Record: OK", False, False, "")
                                    End If

                                Catch ex As Exception
                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 041", 41, "ClassDBConn: SingleWriteDataToFile: Error removing all records for Log Only One Record: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                    m_SystemErrorWrite41 = True
                                    m_NeedsClearTableSystemErrors = True
                                End Try
                            End If

                            If m_SystemErrorWrite42 = True Then
                                m_SystemErrorWrite42 = False
                                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 042", 42, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                            End If

                        Catch ex As Exception
                            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 042", 42, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 06: " & ex.Message, False, False, "", New StackFrame(0, True))
                            m_SystemErrorWrite42 = True
                            m_NeedsClearTableSystemErrors = True
                            ErrorFound = True
                        End Try

                    End If
                    '****************** Write next record *********************************
                Next

                If m_SystemErrorWrite43 = True Then
                    m_SystemErrorWrite43 = False
                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 043", 43, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                End If

            Catch ex As Exception
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 043", 43, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 02: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorWrite43 = True
                m_NeedsClearTableSystemErrors = True
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                        OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - Exception 02: " & ex.Message)
                    End If
                End If
                Return False

            End Try

            'Confirm the database connection does exist
            Try

                If m_ConnectionState <> ConnectionStateTypes.Open Then

                    If m_UseTagValueForErrors = True And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                        OASWriteTagValues.AddWriteValue(m_TagForErrors, 12)
                        If OASLogs.m_LogTransactionsDataLog = True Then
                            If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                OASLogs.LogCustomString(m_Name, "****** Error Tag set to 12")
                            End If
                        End If
                    End If
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                            OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - connection is not open")
                        End If
                    End If
                    Return False

                End If

                'Remove all old records - schedule the removal
                Dim RemoveOldDataAllowed As Boolean = False
                If m_RemoveOldData = True And m_UseDateAndTimeField = True And m_StoredProcedureLogging = False Then
                    If TimeStampIsUTC = True Then
                        If m_LastDayRemoved <> DateTime.UtcNow.Day Then
                            RemoveOldDataAllowed = True
                        End If
                    Else
                        If m_LastDayRemoved <> DateTime.Now.Day Then
                            RemoveOldDataAllowed = True
                        End If
                    End If

                End If

                'See if set for scheduled remove old data
                If m_RemoveOldData = True And (RemoveOldDataAllowed = True Or (m_RemoveOldDataRequested = True And m_StoredProcedureLogging = False)) Then

                    'Process remove old data
                    If m_RemoveOldData = True _
                And m_UseDateAndTimeField = True _
                        And m_ConnectionState = ConnectionStateTypes.Open Then

                        If TimeStampIsUTC = True Then
                            m_LastDayRemoved = DateTime.UtcNow.Day
                        Else
                            m_LastDayRemoved = DateTime.Now.Day
                        End If


                        If m_Provider = DBProviderTypes.mySQL Then
                            SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                SQLSyntax = SQLSyntax & " WHERE " & m_DateTimeFieldName & " < '" & DateTime.UtcNow.AddDays(-m_RemoveOldDataDays).ToString("yyyy-MM-dd") & "'"
                            Else
                                SQLSyntax = SQLSyntax & " WHERE " & m_DateTimeFieldName & " < '" & DateTime.Now.AddDays(-m_RemoveOldDataDays).ToString("yyyy-MM-dd") & "'"
                            End If

                        ElseIf m_Provider = DBProviderTypes.MSAccess Then
                            SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                Dim dateString As String = DateTime.UtcNow.AddDays(-m_RemoveOldDataDays).ToString(SQLShortDateFormat)
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < #" & dateString & "#"
                            Else
                                Dim dateString As String = DateTime.Now.AddDays(-m_RemoveOldDataDays).ToString(SQLShortDateFormat)
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < #" & dateString & "#"
                            End If

                        ElseIf m_Provider = DBProviderTypes.ODBC Then
                            SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                Dim dateString As String = DateTime.UtcNow.AddDays(-m_RemoveOldDataDays).ToString(SQLShortDateFormat)
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < #" & dateString & "#"
                            Else
                                Dim dateString As String = DateTime.Now.AddDays(-m_RemoveOldDataDays).ToString(SQLShortDateFormat)
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < #" & dateString & "#"
                            End If

                        ElseIf m_Provider = DBProviderTypes.Oracle Then
                            'Oracle version

                            SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < TO_DATE('" & DateTime.UtcNow.AddDays(-m_RemoveOldDataDays).Date.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                            Else
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < TO_DATE('" & DateTime.Now.AddDays(-m_RemoveOldDataDays).Date.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                            End If


                        ElseIf m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Or m_Provider = DBProviderTypes.SQLServer Then
                            SQLSyntax = "DELETE FROM " & m_TableNameCompleteFinal
                            If TimeStampIsUTC = True Then
                                Dim aShortDateString As String = DateTime.UtcNow.AddDays(-m_RemoveOldDataDays).ToString(SQLShortDateFormat)
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < " & "'" & aShortDateString & "'"
                            Else
                                Dim aShortDateString As String = DateTime.Now.AddDays(-m_RemoveOldDataDays).ToString(SQLShortDateFormat)
                                SQLSyntax = SQLSyntax & " WHERE " & CStr(m_CompleteFieldNames(m_DateTimeFieldName)) & " < " & "'" & aShortDateString & "'"
                            End If

                        Else

                        End If

                        m_OPCSystemsDatabase.DatebaseDeleteQueue.Enqueue(New ClassDBDelete(m_ConnectionString, SQLSyntax, m_Name, m_Provider, m_OracleUseTNSNamesFile, m_OracleTNSNamesFolder))
                        m_RemoveOldDataRequested = False
                    End If

                End If

                If m_UseTagValueForConfirmation = True And m_TagForConfirmation <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    OASWriteTagValues.AddWriteValue(m_TagForConfirmation, True)
                    If OASLogs.m_LogTransactionsDataLog = True Then
                        If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                            OASLogs.LogCustomString(m_Name, "ClassDBConn:SingleWriteDataToFile: Confirmation Tag set to True")
                        End If
                    End If
                End If

                'Alarm back to normal since everything is working
                If m_LastAlarmState = True Then

                    Dim aAlarmToProcess As ClassAlarmToProcess

                    If TimeStampIsUTC = True Then
                        aAlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Started", False, 0, DateTime.UtcNow, 0, False, False)
                    Else
                        aAlarmToProcess = New ClassAlarmToProcess(m_Name & "_DataLogDB", "System", "DataLog", 0, m_Name & " DB Logging Started", False, 0, DateTime.Now, 0, False, False)
                    End If

                    SyncLock AlarmsToProcessQueue

                        AlarmsToProcessQueue.Enqueue(aAlarmToProcess)

                    End SyncLock

                    m_LastAlarmState = False

                End If

                If m_SystemErrorWrite44 = True Then
                    m_SystemErrorWrite44 = False
                    OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 044", 44, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " OK", False, False, "")
                End If

            Catch ex As Exception
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 044", 44, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Exception 03: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorWrite44 = True
                m_NeedsClearTableSystemErrors = True
                If OASLogs.m_LogTransactionsDataLog = True Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                        OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - Exception 03: " & ex.Message)
                    End If
                End If
                Return False

            End Try

            If m_SystemErrorWrite45 = True Then
                m_SystemErrorWrite45 = False
                OASLogs.LogSystemError(0, False, "DataLog", Me.SetName, "Write - 045", 45, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Main OK", False, False, "")
            End If

            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,Successful")
                End If
            End If

            Return True

        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", Me.SetName, "Write - 045", 45, "ClassDBConn: SingleWriteDataToFile: Logging Group: " & m_Name & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorWrite45 = True
            m_NeedsClearTableSystemErrors = True
            If OASLogs.m_LogTransactionsDataLog = True Then
                If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "Data-Logging-Connections" Then
                    OASLogs.LogCustomString("Data-Logging-Connections", "," & m_DBConnectionNumber & "," & m_Name & "," & "Single Record Write,*** Error - Main Exception: " & ex.Message)
                End If
            End If
            Return False
        End Try

    End Function

    'Escapes a value used inside a quoted literal of the update where clause
    Private Function EscapeUpdateKeyValue(ByVal value As String) As String
        If m_Provider = DBProviderTypes.mySQL Then
            value = Replace(value, "\", "\\")
        End If
        Return Replace(value, "'", "''")
    End Function


#End Region 'SingleWrite Entry Point


#End Region 'Write Values To Datalog

End Class
