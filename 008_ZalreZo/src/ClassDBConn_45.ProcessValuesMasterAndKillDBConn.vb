' Runs the background processing cycle for one logging connection and clears its logged error
' states. StartProcessValuesMaster queues ProcessValuesMaster on a task, and the WriteIsPending
' flag stops a new cycle from starting while one is still pending. Each cycle either opens the
' connection or, if it can take the connection write lock without waiting, calls ProcessValues.
' The m_SystemError flags are shared across these methods: a failure logs an entry and sets its
' flag, and a later success or removal resets the flag and logs a matching entry with the second
' argument False. Helpers mark indexed columns, clear the queued values and rebuild the sorted
' list of buffer files.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Http.Headers
Imports System.Threading
Imports AutomatedSolutions.ASCommStd
Imports Confluent.Kafka
Imports Google.Protobuf
Imports MQTTnet
Imports MTConnect.Observations.Events
Imports MTConnect.Observations.Events.Values
Imports MTConnect.Observations.Samples
Imports OASDriverLib_OASUtilities
Imports OASKafkaService.ClassOASKafkaService.KafkaClusterConfiguration
Imports BrilaRel.OtherData_Types
Imports ZalreZo.ClassOASFileWatcherV3.FileNameData
Imports ZalreZo.ClassStoreAndForwardData
Imports ZalreZo.SharedCode45
Imports NormeTra.UaBase

Partial Friend Class ClassDBConn_45
    Inherits ClassEnumerations_45

    ''' <summary>
    ''' Sets Indexed on every column, not only the matches, so an earlier True is cleared when the
    ''' settings change. For example, with indexed fields {"Site"} and a narrow tag column
    ''' "TagName", the columns Site, TagName and Value become True, True and False.
    ''' </summary>
    Private Sub SetColumnIndexes(columnList As List(Of TableColumn))
        ' Works on a copy of m_InfluxDBIndexedFields for the Contains checks in the loop.
        Dim localIndexedColumns As New List(Of String)(m_InfluxDBIndexedFields)
        Dim realColumnName As String = NarrowTagColumnName()
        For Each tableData In columnList
            ' A Nothing result from NarrowTagColumnName means only the configured indexed fields
            ' count.
            If localIndexedColumns.Contains(tableData.Name) OrElse (realColumnName IsNot Nothing AndAlso tableData.Name = realColumnName) Then
                tableData.Indexed = True
            Else
                tableData.Indexed = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the complete column name of the first field, but only for the three narrow logging
    ''' types. It returns Nothing when the type is not narrow, when there are no fields, or when the
    ''' first field's DBFieldName has no entry in m_CompleteFieldNames.
    ''' </summary>
    Private Function NarrowTagColumnName() As String
        If Not (m_LoggingType = LoggingTypeTypes_45.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes_45.DataChangeNarrow Or m_LoggingType = LoggingTypeTypes_45.EventDrivenNarrow) Then
            Return Nothing
        End If
        If m_Fields Is Nothing OrElse m_Fields.Length = 0 Then
            Return Nothing
        End If
        Dim name As Object = Nothing
        ' The dictionary value comes back as Object, so CStr converts it for the caller.
        If m_CompleteFieldNames.TryGetValue(m_Fields(0).DBFieldName, name) Then
            Return CStr(name)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Externally called function to clear the value storage. This gets called from Tag Group function.
    ''' </summary>
    Friend Sub ClearValues()
        Try
            ' m_UpdateQueue and the update flag are reset under the same lock as m_DataQueue, so
            ' the three stay consistent with each other. Any exception here is swallowed.
            SyncLock m_DataQueue
                m_DataQueue.Clear()
                m_UpdateQueue.Clear()
                m_AtLeastOnceRecordContainsUpdate = False
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns without work if a cycle is still pending or the connection is closing. Otherwise it
    ''' starts ProcessValuesMaster on a new task and does not wait for it.
    ''' </summary>
    Friend Sub StartProcessValuesMaster()
        If WriteIsPending Then
            Exit Sub
        End If
        If FlagForClosing Then
            Exit Sub
        End If
        ' Set before the task exists. It is reset only in the continuation, or in the Catch if
        ' building or starting the task throws. Without those resets, no later cycle would start.
        WriteIsPending = True
        Try
            Dim aTask As New Task(Sub() ProcessValuesMaster())
            ' On success, a raised Write - 002 flag is reset and logged again with the second
            ' argument False. On a fault or cancellation, when m_LogErrors is set, the inner
            ' exception message or "Exception Unknown" is logged and the flag is raised. This lets
            ' a later success log the matching entry.
            aTask.ContinueWith(Sub(tt As Task)
                                   If tt.Status = TaskStatus.RanToCompletion Then
                                       If m_SystemErrorWrite2 Then
                                           m_SystemErrorWrite2 = False
                                           LogSystemError(0, False, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: ProcessValuesMaster: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete, False, False, "")
                                       End If
                                   Else
                                       If m_LogErrors = True Then
                                           If tt.Status = TaskStatus.Faulted Then
                                               LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: ProcessValuesMaster: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete & " Exception: " & tt.Exception.InnerException.Message, False, False, "", New StackFrame(0, True))
                                           Else
                                               LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: ProcessValuesMaster: Logging Group: " & m_DBName & " ServerName: " & m_ServerName & " m_Database: " & m_Database & " TableName: " & m_TableNameComplete & " Exception Unknown", False, False, "", New StackFrame(0, True))
                                           End If
                                           m_SystemErrorWrite2 = True
                                       End If
                                   End If
                                   WriteIsPending = False
                               End Sub)
            aTask.Start()
        Catch ex As Exception
            WriteIsPending = False
        End Try
    End Sub

    ''' <summary>
    ''' One pass either opens the connection or processes values, never both. The checks run in
    ''' order: SetToOpenAgain, then NeedsOpenConnectionFromSetParameters, then the connection state.
    ''' </summary>
    Friend Sub ProcessValuesMaster()
        Try
            If FlagForClosing Then
                Exit Sub
            End If
            Dim openConnAtStart As Boolean = False
            ' The first two open requests are one-shot flags, cleared here before OpenConnection
            ' runs.
            If SetToOpenAgain Then
                SetToOpenAgain = False
                openConnAtStart = True
                OpenConnection()
            Else
                If NeedsOpenConnectionFromSetParameters Then
                    NeedsOpenConnectionFromSetParameters = False
                    openConnAtStart = True
                    OpenConnection()
                Else
                    ' AndAlso binds tighter than Or, so this reads as (not Pending and not Open)
                    ' Or NeedsOpenConnectionFromNewParameters. That last flag is not cleared in
                    ' this method.
                    If ConnectionState <> ConnectionStateTypes_45.Pending AndAlso ConnectionState <> ConnectionStateTypes_45.Open Or NeedsOpenConnectionFromNewParameters Then
                        openConnAtStart = True
                        OpenConnection()
                    End If
                End If
            End If
            If openConnAtStart = False Then
                ' TryEnter does not block. If another holder owns the write lock, this cycle skips
                ' ProcessValues.
                Dim connTest As Object = ConnectionWriteLock()
                Dim gotLock As Boolean = False
                Try

                    Monitor.TryEnter(connTest, gotLock)
                    If gotLock Then
                        ProcessValues(False, Nothing, False, False, "", False, "", Nothing, False, False, False)
                    End If
                Finally
                    ' Monitor.Exit runs only when the lock was actually taken, since exiting an
                    ' unheld monitor throws.
                    If gotLock Then
                        Monitor.Exit(connTest)
                    End If
                End Try
            End If

            ' Reaching here without an exception clears a previously logged Process - 001 error.
            If m_SystemErrorProcess1 Then
                m_SystemErrorProcess1 = False
                LogSystemError(0, False, "DataLog", SetName, "Process - 001", 1, "ClassDBConn: ProcessValuesMaster: Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Exceptions are caught here rather than faulting the task. This raises the Process -
            ' 001 flag and asks for the table system errors to be cleared.
            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Process - 001", 1, "ClassDBConn: ProcessValuesMaster: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess1 = True
            m_NeedsClearTableSystemErrors = True
        End Try

    End Sub

    ''' <summary>
    ''' Returns the path unchanged if the file exists. It returns an empty string when the file is
    ''' missing or when the check throws.
    ''' </summary>
    Private Function CheckForFileName(localFileName As String) As String
        Try

            If IO.File.Exists(localFileName) Then
                Return localFileName
            End If
        Catch ex As Exception
            Return ""
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Runs only while m_CheckBufferedState is set, and clears that flag first. For group "G1", it
    ''' lists files matching "DataLog_G1_DataLog*.dlb" in the buffer path.
    ''' </summary>
    Private Sub GetAllBufferedFileNames(localGroupName As String)
        If m_CheckBufferedState Then
            m_CheckBufferedState = False
            Dim bufferPath As String = StoreDataLogBufferPathToUse
            Dim fileFilter As String = "DataLog_" & localGroupName & "_DataLog*.dlb"


            ' The list is emptied before the scan. If the directory read throws, the list is left
            ' empty or partial and the check flag stays False.
            BufferredFileNames.Clear()
            Dim FullFileName As String
            Try
                Dim di As New DirectoryInfo(bufferPath)
                For Each aFile As FileInfo In di.GetFiles(fileFilter)
                    FullFileName = aFile.FullName
                    BufferredFileNames.Add(FullFileName)
                Next
                ' With two or more files, the flag is set again so the next call rescans. The list
                ' is sorted with the default string comparer. With zero or one file, no further
                ' scan happens until something sets the flag again.
                If BufferredFileNames.Count > 1 Then
                    m_CheckBufferedState = True
                    BufferredFileNames.Sort()
                End If

            Catch ex As Exception
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Removes this connection's entry from ListOfDConnsBuffering_45 under that dictionary's lock,
    ''' and skips the removal when m_DBName is Nothing. It then logs a "Removed" entry for every
    ''' open, create, table, set-parameters and write error flag that is still raised, and resets
    ''' each one.
    ''' </summary>
    Friend Sub KillDBConn()
        SyncLock ListOfDConnsBuffering_45
            If m_DBName IsNot Nothing Then
                If ListOfDConnsBuffering_45.ContainsKey(m_DBName) Then
                    ListOfDConnsBuffering_45.Remove(m_DBName)
                End If
            End If
        End SyncLock

        ' Passing True makes both helpers use the "Removed" message instead of an opened message.
        ClearSystemErrorsForOpen(True)
        ClearSystemErrorsForTable(True)

        If m_SystemErrorSetParameters1 Then
            m_SystemErrorSetParameters1 = False
            LogSystemError(0, False, "DataLog", SetName, "SetParameters - 001", 1, "ClassDBConn: Removed", False, False, "")
        End If

        If m_SystemErrorSetParameters2 Then
            m_SystemErrorSetParameters2 = False
            LogSystemError(0, False, "DataLog", SetName, "SetParameters - 002", 2, "ClassDBConn: Removed", False, False, "")
        End If

        If m_SystemErrorWrite2 Then
            m_SystemErrorWrite2 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 002", 2, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite3 Then
            m_SystemErrorWrite3 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 003", 3, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite6 Then
            m_SystemErrorWrite6 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 006", 6, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite7 Then
            m_SystemErrorWrite7 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 007", 7, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite8 Then
            m_SystemErrorWrite8 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 008", 8, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite9 Then
            m_SystemErrorWrite9 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 009", 9, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite10 Then
            m_SystemErrorWrite10 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 010", 10, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite11 Then
            m_SystemErrorWrite11 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 011", 11, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite12 Then
            m_SystemErrorWrite12 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 012", 12, "ClassDBConn: Removed", False, False, "")
        End If
        If m_SystemErrorWrite13 Then
            m_SystemErrorWrite13 = False
            LogSystemError(0, False, "DataLog", SetName, "Write - 013", 13, "ClassDBConn: Removed", False, False, "")
        End If

    End Sub

    ''' <summary>
    ''' Resets m_NeedsClearDBSystemErrors. It then resets each raised open, close and create flag
    ''' and logs it with its own code and number. The message is "ClassDBConn: Removed" when Removed
    ''' is True; otherwise it names SetDatabaseName as opened.
    ''' </summary>
    Friend Sub ClearSystemErrorsForOpen(Removed As Boolean)
        m_NeedsClearDBSystemErrors = False
        Dim errStr As String
        If Removed Then
            errStr = "ClassDBConn: Removed"
        Else
            errStr = "ClassDBConn: Database " & SetDatabaseName & " Opened"
        End If
        If m_SystemErrorOpenConnection1 Then
            m_SystemErrorOpenConnection1 = False
            LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 001", 1, errStr, False, False, "")
        End If

        If m_SystemErrorOpenConnection2 Then
            m_SystemErrorOpenConnection2 = False
            LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 002", 2, errStr, False, False, "")
        End If

        If m_SystemErrorOpenConnection3 Then
            m_SystemErrorOpenConnection3 = False
            LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 003", 3, errStr, False, False, "")
        End If

        If m_SystemErrorOpenConnection4 Then
            m_SystemErrorOpenConnection4 = False
            LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 004", 4, errStr, False, False, "")
        End If

        If m_SystemErrorCloseConnection1 Then
            m_SystemErrorCloseConnection1 = False
            LogSystemError(0, False, "DataLog", SetName, "CloseConnection - 001", 1, errStr, False, False, "")
        End If

        If m_SystemErrorOpenConnection5 Then
            m_SystemErrorOpenConnection5 = False
            LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 005", 5, errStr, False, False, "")
        End If

        If m_SystemErrorOpenConnection6 Then
            m_SystemErrorOpenConnection6 = False
            LogSystemError(0, False, "DataLog", SetName, "OpenConnection - 006", 6, errStr, False, False, "")
        End If

        If m_SystemErrorCreate2 Then
            m_SystemErrorCreate2 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 002", 2, errStr, False, False, "")
        End If

        If m_SystemErrorCreate3 Then
            m_SystemErrorCreate3 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 003", 3, errStr, False, False, "")
        End If

        If m_SystemErrorCreate4 Then
            m_SystemErrorCreate4 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 004", 4, errStr, False, False, "")
        End If

        If m_SystemErrorCreate5 Then
            m_SystemErrorCreate5 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 005", 5, errStr, False, False, "")
        End If

        If m_SystemErrorCreate6 Then
            m_SystemErrorCreate6 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 006", 6, errStr, False, False, "")
        End If

        If m_SystemErrorCreate7 Then
            m_SystemErrorCreate7 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 007", 7, errStr, False, False, "")
        End If

        If m_SystemErrorCreate8 Then
            m_SystemErrorCreate8 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 008", 8, errStr, False, False, "")
        End If

        If m_SystemErrorCreate9 Then
            m_SystemErrorCreate9 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 009", 9, errStr, False, False, "")
        End If

        If m_SystemErrorCreate10 Then
            m_SystemErrorCreate10 = False
            LogSystemError(0, False, "DataLog", SetName, "CreateDB - 010", 10, errStr, False, False, "")
        End If
    End Sub

End Class
