' Runs the background write cycle and the teardown of a database logging connection.
' StartProcessValuesMaster starts ProcessValuesMaster on a task and uses WriteIsPending so a new
' start is skipped while one is pending. ProcessValuesMaster either reopens the connection or,
' when no open is needed, calls ProcessValues. Each m_SystemError flag marks a system error that
' has been logged as raised; clearing code resets the flag and logs the same code with the raise
' argument False, so a raised error is cleared once. KillDBConn and ClearSystemErrorsForOpen walk
' these flags, and GetAllBufferedFileNames lists the store-and-forward buffer files for a group.
Option Explicit On
Option Strict On

Imports System.Threading
Imports System.Collections.Concurrent

Partial Friend Class ClassDBConn

#Region "Local SystemErrors"

    'SetParameters

    'OpenConnection

    'When the Parameters have changed

    'WriteValues

#End Region

    ''' <summary>
    ''' Clears the transactions in the queue
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ClearValues()
        ' Any exception while clearing is swallowed, so callers never see a failure here.
        Try
            ' Locking m_DataQueue makes the clear exclusive with any other code that locks the
            ' same queue object.
            SyncLock m_DataQueue
                ClearDataAndUpdateQueues()
                ' Reset inside the same lock, so the flag and the emptied queues change together.
                m_AtLeastOnceRecordContainsUpdate = False
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' A queue with all of the values that we want to insert into the database
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub StartProcessValuesMaster()
        ' WriteIsPending is set before the task exists and is reset either by the continuation or
        ' by the Catch below. A start during closing is refused without setting it.
        If WriteIsPending Then Exit Sub
        If FlagForClosing Then Exit Sub
        WriteIsPending = True
        Try
            ' The task is built unstarted so the continuation can be attached before it runs.
            Dim myTask As Task = New Task(Sub() ProcessValuesMaster())

            'This is a continuation task that will be called when the original task completes
            myTask.ContinueWith(
                Sub(tt)
                    ' ProcessValuesMaster catches its own exceptions, so its failures usually
                    ' still end as RanToCompletion. A completed run clears the Write - 002 error
                    ' if a previous run had raised it.
                    If tt.Status = TaskStatus.RanToCompletion Then
                        If m_SystemErrorWrite2 Then
                            m_SystemErrorWrite2 = False
                            FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: ProcessValuesMasterComplete: Logging Group: " & m_Name & " ServerName: " & m_ServerName & " Database: " & m_DatabaseName & " TableName: " & m_TableName, False, False, "")
                        End If
                    Else
                        ' Reached for Faulted and also for Canceled, which has no exception to
                        ' report.
                        Dim exceptionString As String
                        'Be sure to use the InnerException property of AggregateException
                        If tt.Status = TaskStatus.Faulted Then
                            ' The task wraps the thrown exception in an AggregateException;
                            ' InnerException holds the original one.
                            exceptionString = tt.Exception.InnerException.Message
                        Else
                            ' Covers the Canceled status, where no exception is attached.
                            exceptionString = "Unknown Exception"
                        End If
                        ' Logs Write - 002 as raised; setting the flag below lets the next
                        ' completed run log the matching clear.
                        FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: ProcessValuesMasterComplete: Logging Group: " & m_Name & " ServerName: " & m_ServerName & " Database: " & m_DatabaseName & " TableName: " & m_TableName & " Exception: " & exceptionString, False, False, "", New StackFrame(0, True))
                        m_SystemErrorWrite2 = True
                    End If
                    'Code to handle cleanup
                    WriteIsPending = False
                End Sub)
            ' Started only after the continuation is attached; the continuation clears
            ' WriteIsPending when the task ends.
            myTask.Start()
        Catch ex As Exception
            ' If creating or starting the task throws, the continuation never runs, so the flag is
            ' reset here; otherwise every later start would exit early.
            WriteIsPending = False
        End Try
    End Sub

    ''' <summary>
    ''' Stores the data in the Queue to the appropriate table(s)
    ''' </summary>
    ''' <remarks>This is called from StartProcessingValuese from an async thread that has been marked as busy after checking
    ''' </remarks>
    Friend Sub ProcessValuesMaster()
        ' All exceptions are logged as Process - 001 instead of escaping to the task.
        Try
            'Since we have a reasonable amount of things to do here I am going to check to allow the thread to be cancelled here.
            If FlagForClosing Then Exit Sub
            ' At most one of the three branches opens the connection. Any open skips ProcessValues
            ' for this cycle, so queued data waits for the next call.
            Dim DidAPreviousOpen As Boolean = False
            ' SetToOpenAgain is a one-shot request, cleared before OpenConnection so a failing
            ' open does not repeat from this flag.
            If SetToOpenAgain Then
                SetToOpenAgain = False
                DidAPreviousOpen = True
                OpenConnection()
            ElseIf NeedsOpenConnectionFromSetParameters Then 'This will catch this on the next write.
                NeedsOpenConnectionFromSetParameters = False 'This will catch this on the next write.
                DidAPreviousOpen = True
                OpenConnection()
            ElseIf ConnectionState <> ConnectionStateTypes.Pending AndAlso (ConnectionState <> ConnectionStateTypes.Open Or NeedsOpenConnectionFromNewParameters) Then
                DidAPreviousOpen = True
                OpenConnection()
            End If


            ' Only reached when the connection was already usable at the start of the cycle.
            If Not DidAPreviousOpen Then
                'This is here for DAR Write mode
                Call ProcessValues(False, Nothing, False, False, "", False, "", Nothing, False, False, False)
            End If

            ' A cycle without exception clears Process - 001 if the previous cycle had raised it.
            If m_SystemErrorProcess1 Then
                m_SystemErrorProcess1 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Process - 001", 1, "ClassDBConn: ProcessValuesMaster: Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Raises Process - 001 with the message and a stack frame.
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", SetName, "Process - 001", 1, "ClassDBConn: ProcessValuesMaster: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            ' Marks the error as raised so the next successful cycle logs the clear.
            m_SystemErrorProcess1 = True

            'Table errors can come and go with each condition the connection is usually fine for the databases. 
            'We do not send STR state, but client sees Device Errors in SCADA Note: the tag errors remain from the OPC connection.
            m_NeedsClearTableSystemErrors = True
        End Try
    End Sub


    ''' <summary>
    ''' Returns the path unchanged when the file exists, otherwise an empty string, including when
    ''' the check throws.
    ''' </summary>
    Private Function CheckForFileName(ByVal localFileName As String) As String
        Try
            If IO.File.Exists(localFileName) = True Then
                Return localFileName
            Else
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' m_CheckBufferedState gates the scan: it is cleared first and set again only when more than
    ''' one file is found, so a group with zero or one file is not rescanned until the flag is set
    ''' elsewhere.
    ''' </summary>
    Private Sub GetAllBufferedFileNames(ByVal localGroupName As String)
        If Not m_CheckBufferedState Then Exit Sub
        m_CheckBufferedState = False
        Dim pathOC As String = FENREVELStoreAndForward.StoreDataLogBufferPathToUse
        ' Matches names such as "DataLog_Line1_DataLog0001.dlb" for group "Line1" in the buffer
        ' folder.
        Dim fileMask As String = "DataLog_" & localGroupName & "_DataLog*.dlb"
        ' The list is emptied before the scan; if the directory read throws, it stays empty and
        ' the error is swallowed.
        BufferredFileNames.Clear()
        Try
            Dim di As IO.DirectoryInfo
            di = New IO.DirectoryInfo(pathOC)
            Dim fi() As IO.FileInfo = di.GetFiles(fileMask)
            Dim lookClass As Boolean = False
            Dim stopWatch As Stopwatch = Nothing
            ' Timing runs only when transaction logging for DataLog is on, for all groups (empty
            ' group name) or for this connection's m_Name, and at least one file was found.
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                    If fi.Length > 0 Then
                        lookClass = True
                        stopWatch = New Stopwatch()
                        stopWatch.Start()
                    End If
                End If
            End If
            Dim fileName As String
            For Each f As IO.FileInfo In fi
                fileName = f.FullName
                BufferredFileNames.Add(fileName)
            Next f
            ' With two or more files the list is sorted with the default string comparer and a
            ' rescan is requested; one file needs no sort.
            If BufferredFileNames.Count > 1 Then
                m_CheckBufferedState = True
                BufferredFileNames.Sort()
            End If
            ' lookClass guarantees stopWatch was created, so Stop cannot hit Nothing.
            If lookClass Then
                stopWatch.Stop()
                ' Example entry: "Time to complete: 12 ms : Number of files: 3".
                FENREVELLogs.LogCustomString(SetName, "ClassDBConn:GetAllBufferedFileNames: Time to complete: " & stopWatch.ElapsedMilliseconds.ToString & " ms : Number of files: " & BufferredFileNames.Count.ToString)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes this connection from the buffering list and clears its system errors
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub KillDBConn()
        ' Every exception is swallowed, so a failure part way leaves the remaining flags
        ' uncleared.
        Try
            ' Without a name there is no key to remove and no name to log under, so nothing is
            ' done.
            If SetName = "" Then Exit Sub
            ' The lock guards the shared buffering dictionary while the key is checked and
            ' removed.
            SyncLock ModuleCommon.m_OPCSystemsDatabase.ListOfDConnsBuffering
                'NOTE: Even though we are locking in this function we can not enumerate the ListOfDConnsBuffering because we may change it in this function
                If ModuleCommon.m_OPCSystemsDatabase.ListOfDConnsBuffering.ContainsKey(SetName) Then
                    ModuleCommon.m_OPCSystemsDatabase.ListOfDConnsBuffering.Remove(SetName)
                End If
            End SyncLock
            'Clear all System Errors'
            ClearSystemErrorsForOpen(True)
            ' Together with the call above it, the open and table errors are cleared with the
            ' "Removed" reason before the parameter and write errors below.
            ClearSystemErrorsForTable(True)
            ' Each block follows one pattern: reset the flag, then log the same code and number
            ' with the raise argument False and reason "ClassDBConn: Removed".
            If m_SystemErrorSetParameters1 Then
                m_SystemErrorSetParameters1 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "SetParameters - 001", 1, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorSetParameters2 Then
                m_SystemErrorSetParameters2 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "SetParameters - 002", 2, "ClassDBConn: Removed", False, False, "")
            End If

            ' Write errors 2, 3 and 6 to 13 are cleared here; the code number passed to the log
            ' matches the digits in its name.
            If m_SystemErrorWrite2 Then
                m_SystemErrorWrite2 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite3 Then
                m_SystemErrorWrite3 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 003", 3, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite6 Then
                m_SystemErrorWrite6 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite7 Then
                m_SystemErrorWrite7 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 007", 7, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite8 Then
                m_SystemErrorWrite8 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 008", 8, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite9 Then
                m_SystemErrorWrite9 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 009", 9, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite10 Then
                m_SystemErrorWrite10 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 010", 10, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite11 Then
                m_SystemErrorWrite11 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 011", 11, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite12 Then
                m_SystemErrorWrite12 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 012", 12, "ClassDBConn: Removed", False, False, "")
            End If

            If m_SystemErrorWrite13 Then
                m_SystemErrorWrite13 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "Write - 013", 13, "ClassDBConn: Removed", False, False, "")
            End If

        Catch ex As Exception


        End Try
    End Sub

#Region "System Error Handling"

    ''' <summary>
    ''' Removed selects the reason text: True gives "ClassDBConn: Removed", False names the database
    ''' from SetDatabaseName as opened.
    ''' </summary>
    Friend Sub ClearSystemErrorsForOpen(ByVal Removed As Boolean)
        Try
            'The System Errors concerning the settings here are handled in ASMSsql
            m_NeedsClearDBSystemErrors = False 'From OpenConnection
            Dim reason As String
            If Removed Then
                reason = "ClassDBConn: Removed"
            Else
                reason = "ClassDBConn: Database " & SetDatabaseName & " Opened"
            End If

            'OpenConnection
            If m_SystemErrorOpenConnection1 Then
                m_SystemErrorOpenConnection1 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 001", 1, reason, False, False, "")
            End If
            If m_SystemErrorOpenConnection2 Then
                m_SystemErrorOpenConnection2 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 002", 2, reason, False, False, "")
            End If
            If m_SystemErrorOpenConnection3 Then
                m_SystemErrorOpenConnection3 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 003", 3, reason, False, False, "")
            End If
            If m_SystemErrorOpenConnection4 Then
                m_SystemErrorOpenConnection4 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 004", 4, reason, False, False, "")
            End If
            'Close connection
            If m_SystemErrorCloseConnection1 Then
                m_SystemErrorCloseConnection1 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CloseConnection - 001", 1, reason, False, False, "")
            End If
            ' OpenConnection - 005 and 006 are logged after CloseConnection - 001; the order only
            ' affects the order of the log entries.
            If m_SystemErrorOpenConnection5 Then
                m_SystemErrorOpenConnection5 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 005", 5, reason, False, False, "")
            End If
            If m_SystemErrorOpenConnection6 Then
                m_SystemErrorOpenConnection6 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 006", 6, reason, False, False, "")
            End If

            'CreateDB
            'Database *** Created
            If m_SystemErrorCreate2 Then
                ' Database creation errors are cleared on the same open or removal as the
                ' connection errors.
                m_SystemErrorCreate2 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 002", 2, reason, False, False, "")
            End If
            'Database *** Created
            If m_SystemErrorCreate3 Then
                m_SystemErrorCreate3 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 003", 3, reason, False, False, "")
            End If
            'Error 01
            If m_SystemErrorCreate4 Then
                m_SystemErrorCreate4 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 004", 4, reason, False, False, "")
            End If

            'Unhandled Exceptions
            If m_SystemErrorCreate5 Then
                m_SystemErrorCreate5 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 005", 5, reason, False, False, "")
            End If
            'Error 02 - Exception
            If m_SystemErrorCreate6 Then
                m_SystemErrorCreate6 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 006", 6, reason, False, False, "")
            End If

            'CreateTable
            'User Log Created
            If m_SystemErrorCreate7 Then
                ' The table creation flags 7 to 10 are logged under the "CreateDB" code with
                ' numbers 7 to 10.
                m_SystemErrorCreate7 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 007", 7, reason, False, False, "")
            End If
            'Table Created
            If m_SystemErrorCreate8 Then
                m_SystemErrorCreate8 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 008", 8, reason, False, False, "")
            End If
            'Column Added
            If m_SystemErrorCreate9 Then
                m_SystemErrorCreate9 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 009", 9, reason, False, False, "")
            End If
            'Unhandled Exceptions
            If m_SystemErrorCreate10 Then
                ' Last flag cleared; exceptions from any log call are swallowed and skip the flags
                ' after it.
                m_SystemErrorCreate10 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", SetName, "CreateDB - 010", 10, reason, False, False, "")
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
