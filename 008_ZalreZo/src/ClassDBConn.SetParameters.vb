' Loads a connection's settings from a positional object array, validates nothing beyond its
' length, and then normalizes the server name for the chosen database provider. It builds a
' connection key string from the settings and flags the connection for reopening. Indexes 0 to 30
' are read unconditionally. Later indexes are read only when the embedded version number or the
' array length allows. Two nested Try blocks each keep an error flag, so a failure is logged once
' and the next successful call logs a matching OK message.
Option Strict On
Option Explicit On

Partial Friend Class ClassDBConn

    ''' <summary>
    ''' Index 18 holds a nested array of field descriptors, each itself an object array of name,
    ''' alias names, database type, length and index flag. Version checks use &gt;=, so a higher
    ''' version reads every lower version's items as well.
    ''' </summary>
    Friend Sub SetParameters(ByVal objectArray() As Object)
        Try

            ' A null array or one shorter than 31 elements returns silently, leaving all settings,
            ' flags and error state as they were.
            If objectArray Is Nothing Then Exit Sub
            If objectArray.GetLength(0) < 31 Then Exit Sub

            ' The previous values are captured before anything is overwritten, because the purge
            ' decision below compares old and new settings.
            Dim PreviousParametersAreSet As Boolean = m_ParametersAreSet
            Dim PreviousRemoveOldData As Boolean = SetRemoveOldData
            Dim PreviousRemoveOldDataDays As Integer = SetRemoveOldDataDays
            ' Cleared for the whole update, so if any conversion throws, the parameters stay
            ' marked as not set even though earlier properties already hold new values.
            m_ParametersAreSet = False

            Try

                SetVersionNumber = CType(objectArray(0), Integer)
                SetName = CType(objectArray(1), String)
                SetLoggingType = CType(objectArray(2), LoggingTypeTypes)
                SetDBProvider = CType(objectArray(3), DBProviderTypes)
                SetDBServerName = CType(objectArray(4), String)
                SetDatabaseName = CType(objectArray(5), String)
                ' For MySQL the database name is lowercased before the provider switch, so
                ' "PlantData" is stored as "plantdata".
                If SetDBProvider = DBProviderTypes.mySQL Then
                    SetDatabaseName = SetDatabaseName.ToLower
                End If
                SetTableName = CType(objectArray(6), String)
                SetWinNTAuthtentication = CType(objectArray(7), Boolean)
                SetDBUserName = CType(objectArray(8), String)
                SetDBPassword = CType(objectArray(9), String)
                SetUseDateAndTimeField = CType(objectArray(10), Boolean)
                SetDateAndTimeField = CType(objectArray(11), String)
                SetUseMilliSecondFieldName = CType(objectArray(12), Boolean)
                SetMilliSecondFieldName = CType(objectArray(13), String)
                SetUseMicroSecondFieldName = CType(objectArray(14), Boolean)
                SetMicroSecondFieldName = CType(objectArray(15), String)
                SetUseNanoSecondFieldName = CType(objectArray(16), Boolean)
                SetNanoSecondFieldName = CType(objectArray(17), String)

                'update field element with new values
                Dim ArrayOfFields() As Object = CType(objectArray(18), Object())
                ' SetFields is reallocated to exactly this count; an empty descriptor array gives
                ' ReDim SetFields(-1), a zero-length array.
                Dim FieldCount As Integer = ArrayOfFields.GetLength(0)
                ReDim SetFields(FieldCount - 1)

                For Position As Integer = 0 To (FieldCount - 1)
                    ' Each descriptor must carry at least five elements in this order, or the
                    ' conversion throws and the inner Catch handles it.
                    Dim ArrayOfOneField() As Object = CType(ArrayOfFields(Position), Object())
                    Dim FieldName As String = CType(ArrayOfOneField(0), String)
                    Dim AliasNames() As String = CType(ArrayOfOneField(1), String())
                    Dim DBDataType As ClassOASProperties.DataTypeDBTypes = CType(ArrayOfOneField(2), ClassOASProperties.DataTypeDBTypes)
                    Dim Length As Integer = CType(ArrayOfOneField(3), Integer)
                    Dim Index As Boolean = CType(ArrayOfOneField(4), Boolean)
                    SetFields(Position) = New ClassDBField(FieldName, AliasNames, DBDataType, Length, Index)
                Next

                SetRemoveOldData = CType(objectArray(19), Boolean)
                SetRemoveOldDataDays = CType(objectArray(20), Integer)
                ' A purge is only requested when parameters are re-applied, never on the first
                ' call. Example: previously on with 30 days, now on with 7 days, gives a request.
                ' Previously on with 30 and now on with 30 gives none. Turning removal off never
                ' requests one.
                If PreviousParametersAreSet Then
                    If SetRemoveOldData AndAlso (Not PreviousRemoveOldData OrElse PreviousRemoveOldDataDays <> SetRemoveOldDataDays) Then
                        m_RemoveOldDataRequested = True
                    End If
                End If
                SetCreateOnlyOneRecord = CType(objectArray(21), Boolean)
                SetUpdateFirst = CType(objectArray(22), Boolean)
                SetUsePrimaryIndex = CType(objectArray(23), Boolean)
                SetCreateAndVerifyTable = CType(objectArray(24), Boolean)
                SetDoNotBufferWhenNullsAreNotAllowedInDatabase = CType(objectArray(25), Boolean)
                SetWriteSingleAfterMultipleWriteFail = CType(objectArray(26), Boolean)
                SetMultipleWriteWithTableLock = CType(objectArray(27), Boolean)
                SetBulkCopyBatchSize = CType(objectArray(28), Integer)
                SetUserName = CType(objectArray(29), String)
                SetPassword = CType(objectArray(30), String)
                ' A version below 2 leaves these later settings at whatever values they already
                ' held.
                If SetVersionNumber >= 2 Then
                    SetMultipleWriteLimit = CType(objectArray(31), Integer)
                End If
                If SetVersionNumber >= 3 Then

                    'set database time stamp offset hours
                    SetTimeStampOffsetHours = CType(objectArray(32), Integer)

                End If

                If SetVersionNumber >= 4 Then
                    SetMultipleWriteWithFireEvents = CType(objectArray(33), Boolean)
                End If

                If SetVersionNumber >= 5 Then

                End If

                If SetVersionNumber >= 6 Then
                    SetStoredProcedureLogging = CType(objectArray(35), Boolean)
                End If
                If SetVersionNumber >= 7 Then

                    'set use get app lock
                    SetUseGetAppLock = CType(objectArray(36), Boolean)

                End If

                If SetVersionNumber >= 8 Then

                    SetDoNotBufferOnError = CType(objectArray(37), Boolean)
                    SetWriteDataImmediately = CType(objectArray(38), Boolean)
                    SetDoNotBufferOnPrimaryIndexFailure = CType(objectArray(39), Boolean)

                End If

                If SetVersionNumber >= 9 Then
                    SetEnableTransactionIDProcessing = CType(objectArray(40), Boolean)
                End If

                If SetVersionNumber >= 11 Then
                    SetPortNumber = CType(objectArray(44), Integer)
                End If

                ' These indexes are read only when the array holds them, so a shorter array
                ' leaves these settings at their previous values.
                If objectArray.GetLength(0) > 45 Then SetDateTimeFieldHighRes = CType(objectArray(45), Boolean)

                'connect timeout
                If objectArray.GetLength(0) > 48 Then SetConnectTimeout = CType(objectArray(48), Integer)

                ' Each test checks that the array length exceeds the index, so index N is read
                ' only when it exists.
                If objectArray.GetLength(0) > 54 Then SetOracleUseTNSNamesFile = CType(objectArray(54), Boolean)
                If objectArray.GetLength(0) > 55 Then SetOracleTNSNamesFolder = CType(objectArray(55), String)

                If objectArray.GetLength(0) > 61 Then SetWithTimeZone = CType(objectArray(61), Boolean)
                If objectArray.GetLength(0) > 62 Then SetLogWithTimeZone = CType(objectArray(62), Boolean)
                If objectArray.GetLength(0) > 63 Then SetBulkCopyTimeout = CType(objectArray(63), Integer)
                If objectArray.GetLength(0) > 64 Then SetTimeout = CType(objectArray(64), Integer)
                If objectArray.GetLength(0) > 65 Then SetNumberOfRetries = CType(objectArray(65), Integer)
                If objectArray.GetLength(0) > 66 Then SetReconnectTime = CType(objectArray(66), Integer)
                If objectArray.GetLength(0) > 67 Then SetRetryWaitTime = CType(objectArray(67), Double)

                If objectArray.GetLength(0) > 72 Then SetMySQLSSLMode = CType(objectArray(72), ClassOASProperties.MySQLSSLModes)
                If objectArray.GetLength(0) > 73 Then SetTrustServerCertificate = CType(objectArray(73), Boolean)


                ' Server names are swapped between "(local)" and "localhost" depending on the
                ' provider. MySQL and SQLServer get "localhost", while the desktop SQL Server kind
                ' gets "(local)".
                Select Case SetDBProvider

                    Case DBProviderTypes.mySQL
                        If SetDBServerName = "(local)" Then SetDBServerName = "localhost"

                    Case DBProviderTypes.MSAccess
                        If Not SetDatabaseName.ToUpper.EndsWith(".ACCDB") Then
                        End If

                    Case DBProviderTypes.Oracle
                        Try
                            ' A database name containing any connect-descriptor fragment is
                            ' treated as a complete descriptor, so a blank server is left blank.
                            ' Otherwise a blank server defaults to "localhost". The local Try
                            ' swallows errors such as a null database name, leaving the server
                            ' unchanged.
                            Dim UseTNS As Boolean = (SetDatabaseName.ToUpper.Contains("(SERVICE_NAME") _
                                    Or SetDatabaseName.ToUpper.Contains("PORT=") _
                                    Or SetDatabaseName.ToUpper.Contains("ADDRESS_LIST") _
                                    Or SetDatabaseName.ToUpper.Contains("PROTOCOL=") _
                                    Or SetDatabaseName.ToUpper.Contains("(DESCRIPTION") _
                                    Or SetDatabaseName.ToUpper.Contains("DATA SOURCE="))
                            If Not UseTNS AndAlso SetDBServerName = "" Then
                                SetDBServerName = "localhost"
                            End If
                        Catch
                        End Try

                    Case DBProviderTypes.SQLServerDesktop_MDSE
                        If SetDBServerName = "localhost" Then SetDBServerName = "(local)"

                    Case DBProviderTypes.SQLServer
                        If SetDBServerName = "(local)" Then SetDBServerName = "localhost"

                    Case DBProviderTypes.MSMQ

                End Select

                'set the conn string

                If SetDBProvider <> DBProviderTypes.MSMQ Then
                    ' The key is a plain concatenation of provider name, server and database. User
                    ' name and password are appended except under Windows authentication for the
                    ' two SQL Server kinds. For MSMQ the previous key is kept.
                    If SetWinNTAuthtentication And (SetDBProvider = DBProviderTypes.SQLServer _
                            Or SetDBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then
                        m_SetConnString = SetDBProvider.ToString & SetDBServerName & SetDatabaseName
                    Else
                        m_SetConnString = SetDBProvider.ToString & SetDBServerName & SetDatabaseName & SetDBUserName & SetDBPassword
                    End If

                End If

                ' Reached only after every read succeeded, so this flag marks a complete parameter
                ' set. It is paired with the flags that ask the connection to reopen with the new
                ' values.
                m_ParametersAreSet = True
                NeedsOpenConnectionFromNewParameters = True

                ' The custom log entry is written only when transaction logging is on and its
                ' group filter is blank or equals this connection's name.
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = SetName Then
                        OASLogs.LogCustomString(SetName, "ClassDBConn:SetParameters")
                    End If
                End If

                NeedsOpenConnectionFromSetParameters = True

                ' The flag was set by an earlier failure; clearing it here logs a single OK
                ' message on the first success afterwards.
                If m_SystemErrorSetParameters1 Then
                    m_SystemErrorSetParameters1 = False
                    OASLogs.LogSystemError(0, False, "DataLog", SetName, "SetParameters - 001", 1, "ClassDBConn: SetParameters: OK", False, False, "")
                End If

            Catch ex As Exception
                ' Exiting here skips the outer recovery message, and m_ParametersAreSet stays
                ' False for the caller to observe.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "SetParameters - 001", 1, "ClassDBConn: SetParameters: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorSetParameters1 = True
                Exit Sub
            End Try

            ' Second flag pair for the outer block, handled the same way as the inner one.
            If m_SystemErrorSetParameters2 Then
                m_SystemErrorSetParameters2 = False
                OASLogs.LogSystemError(0, False, "DataLog", SetName, "SetParameters - 002", 2, "ClassDBConn: SetParameters: Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Catches failures outside the inner block, such as reading the previous settings
            ' before the update begins.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "SetParameters - 002", 2, "ClassDBConn: SetParameters: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorSetParameters2 = True
        End Try
    End Sub

End Class
