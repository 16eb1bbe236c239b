' Wraps database writes in SQL Server or MySQL transactions, spills queued alarm records to disk
' files when store-and-forward buffering is on, and drives the reconnect-or-process cycle. Begin,
' commit and rollback all end in ClearWriteTransaction, which disposes the transactions and
' detaches them from every write command. m_DataQueue is shared state: WriteBufferContents
' snapshots and swaps it under a lock, PutBackAtFront restores records that failed, and
' ClearValues discards them. A successful file write sets m_CheckBufferedState so
' GetAllBufferedFileNames rescans, and failures set error flags that ClearSystemErrorsForTable
' later reports as cleared.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.IO
Imports System.Linq
Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient

Partial Class ClassAlarmDBConn

    Delegate Sub CreateOpenMethod()
    Delegate Sub OpenMethod()
    Delegate Sub OpenMethod_2()

    ' Creates the OAS_AlarmID nonclustered index on AlarmID if it does not exist yet.
    ' Failures are only logged.
    Private Sub EnsureAlarmIDIndex()
        Try
            ' Quotes are doubled only for the N'...' literal inside OBJECT_ID, so a name
            ' containing O'x becomes O''x there, while the CREATE part uses the name unchanged as
            ' an identifier.
            Dim TableNameForScript As String = m_TableNameCompleteFinal.Replace("'", "''")
            Using CreateIndexCommand As New SqlCommand("IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE object_id = OBJECT_ID(N'" & TableNameForScript & "') AND name = N'OAS_AlarmID') CREATE NONCLUSTERED INDEX OAS_AlarmID ON " & m_TableNameCompleteFinal & " (AlarmID)", m_sqlConnection)
                ' Allows up to 600 seconds, since building the index on a large existing table can
                ' take a long time.
                CreateIndexCommand.CommandTimeout = 600
                CreateIndexCommand.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            OASLogs.LogSystemError(0, True, "AlarmLog", m_Name, "AlarmIDIndex", 7, "ClassAlarmDBConn: Could not create the AlarmID index used by Log One Record Per Alarm on " & m_TableNameCompleteFinal & ": " & ex.Message, False, False, "")
        End Try
    End Sub

    ' Starts a transaction for the current provider and attaches it to the write command.
    Private Sub BeginWriteTransaction()
        Try
            ' Both SQL Server providers share the SqlClient path. Other providers get no
            ' transaction, so their commands run without one and a later commit has nothing to
            ' commit.
            If m_Provider = DBProviderTypes.SQLServer Or m_Provider = DBProviderTypes.SQLServerDesktop_MDSE Then
                m_sqlTransaction = m_sqlConnection.BeginTransaction
                m_sqlcmd.Transaction = m_sqlTransaction
            ElseIf m_Provider = DBProviderTypes.mySQL Then
                m_mySQLTransaction = m_mySQLConn.BeginTransaction
                m_mySQLCmd.Transaction = m_mySQLTransaction
            End If
        Catch ex As Exception
            ' Resetting here keeps no command attached to a half-created transaction, so writes go
            ' ahead without one.
            ClearWriteTransaction()
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when there is no transaction or every commit succeeds, and False after counting
    ''' a write error. Finally always clears, so a failed commit leaves nothing for a later
    ''' rollback.
    ''' </summary>
    Private Function CommitWriteTransaction() As Boolean
        Try
            If m_sqlTransaction IsNot Nothing Then
                m_sqlTransaction.Commit()
            End If
            If m_mySQLTransaction IsNot Nothing Then
                m_mySQLTransaction.Commit()
            End If
            Return True
        Catch ex As Exception
            OASAlarmLog.AlarmLogWriteErrors.Add(1)
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBConn: CommitWriteTransaction: " & m_Name & " Exception: " & ex.Message)
            End If
            Return False
        Finally
            ClearWriteTransaction()
        End Try
    End Function

    ''' <summary>
    ''' Rollback errors are swallowed so that the clear below still runs.
    ''' </summary>
    Private Sub RollbackWriteTransaction()
        Try
            If m_sqlTransaction IsNot Nothing Then
                m_sqlTransaction.Rollback()
            End If
            If m_mySQLTransaction IsNot Nothing Then
                m_mySQLTransaction.Rollback()
            End If
        Catch ex As Exception
        End Try
        ClearWriteTransaction()
    End Sub

    ' Disposes the current transactions and detaches them from the commands.
    Private Sub ClearWriteTransaction()
        ' Dispose errors are ignored so that the fields and command links below are still reset.
        Try
            If m_sqlTransaction IsNot Nothing Then
                m_sqlTransaction.Dispose()
            End If
            If m_mySQLTransaction IsNot Nothing Then
                m_mySQLTransaction.Dispose()
            End If
        Catch ex As Exception

        End Try
        m_sqlTransaction = Nothing
        m_mySQLTransaction = Nothing
        If m_sqlcmd IsNot Nothing Then
            m_sqlcmd.Transaction = Nothing
        End If
        If m_mySQLCmd IsNot Nothing Then
            m_mySQLCmd.Transaction = Nothing
        End If
        ' The one-record update commands are detached as well, so no command keeps a reference to
        ' a disposed transaction.
        If m_sqlOneRecordUpdateCommand IsNot Nothing Then
            m_sqlOneRecordUpdateCommand.Transaction = Nothing
        End If
        If m_mySQLOneRecordUpdateCommand IsNot Nothing Then
            m_mySQLOneRecordUpdateCommand.Transaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Puts records that could not be written back at the front of the queue, ahead of those
    ''' enqueued since they were taken.
    ''' </summary>
    Private Sub PutBackAtFront(records As IEnumerable(Of Object))
        SyncLock m_DataQueue
            ' Concat puts the returned records first: returned [A,B] and queued [C] become
            ' [A,B,C]. The queue is replaced by a new instance rather than changed in place.
            m_DataQueue = New ConcurrentQueue(Of Object)(records.Concat(m_DataQueue))
        End SyncLock
    End Sub

    Private Sub WriteBufferContents()
        Try
            ' When disk buffering is off, the queue is left untouched for the normal write path.
            If OASStoreAndForward.StoreDataLogBufferToDisk Then
                Dim ValuesToSave() As Object = Array.Empty(Of Object)
                SyncLock m_DataQueue
                    If m_DataQueue.Count > 0 Then
                        ' This stamp is always UTC, whatever TimeStampIsUTC says.
                        m_ProcessValuesLastWriteTime = DateTime.UtcNow
                        ReDim ValuesToSave(m_DataQueue.Count - 1)
                        m_DataQueue.CopyTo(ValuesToSave, 0)
                        ' The snapshot and swap happen under one lock. If the file below cannot
                        ' be written, these values are put back at the front of the queue. Later
                        ' enqueues go to the new queue.
                        m_DataQueue = New ConcurrentQueue(Of Object)
                    End If
                End SyncLock
                ' An empty queue leaves the Array.Empty snapshot, so nothing is written.
                If ValuesToSave.GetLength(0) > 0 Then
                    Dim BufferingTimeStamp As DateTime
                    ' Buffering times follow the same UTC or local choice as the logged
                    ' timestamps.
                    If TimeStampIsUTC Then
                        BufferingTimeStamp = DateTime.UtcNow
                    Else
                        BufferingTimeStamp = DateTime.Now
                    End If
                    ' Only the first buffered write logs the start and records the initial buffer
                    ' time, until something else clears the flag.
                    If Not m_OPCSystemsDatabase.AlarmBufferingIsActive Then
                        OASLogs.LogSystemErrorWithStack(0, True, "Alarm Buffering", "AlarmLog", "State", 1, "Alarm Buffering is started", False, False, "", New StackFrame(0, True))
                        m_OPCSystemsDatabase.InitialAlarmBufferTime = BufferingTimeStamp
                        m_OPCSystemsDatabase.AlarmBufferingIsActive = True
                    End If
                    If SystemWarningAlarmBufferToDisk Then
                        OASLogs.LogSystemError(0, False, "Alarm Buffering", "AlarmLog", "Warning", 1, "Data Buffering To Disk is now enabled", False, False, "")
                        SystemWarningAlarmBufferToDisk = False
                    End If
                    m_OPCSystemsDatabase.LastAlarmBufferTime = BufferingTimeStamp
                    ' Registers this connection as buffering under its name, and the ContainsKey
                    ' check keeps names from repeating.
                    SyncLock m_OPCSystemsDatabase.ListOfAConnsBuffering
                        If Not m_OPCSystemsDatabase.ListOfAConnsBuffering.ContainsKey(m_Name) Then
                            m_OPCSystemsDatabase.ListOfAConnsBuffering.Add(m_Name, True)
                        End If
                    End SyncLock
                    ' The name matches the pattern used by GetAllBufferedFileNames. The
                    ' yyyyMMddHHmmss stamp makes sorting by name match sorting by time.
                    Dim FileNo As String = "AlarmLog_" & m_Name & "_AlarmLog" & DateTime.UtcNow.ToString("yyyyMMddHHmmss") & ".alb"
                    Try
                        ' The path is joined by plain concatenation, so
                        ' StoreDataLogBufferPathToUse must end with a directory separator.
                        File.WriteAllBytes(OASStoreAndForward.StoreDataLogBufferPathToUse & FileNo, ClassByteConvert.ToByte(ValuesToSave))
                        ' Tells GetAllBufferedFileNames to rescan the buffer directory on its next
                        ' call.
                        m_CheckBufferedState = True
                    Catch ex As Exception
                        OASLogs.LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Buffer - 002", 2, "ClassAlarmDBConn: WriteBufferContents: StoreDataQueueToDisk for filename: " & FileNo & "Exception", False, False, "", New StackFrame(0, True))
                        m_SystemErrorBuffer2 = True
                        m_NeedsClearTableSystemErrors = True
                        PutBackAtFront(ValuesToSave)
                    End Try
                End If
            End If
            ' After an earlier main exception, the next pass that reaches this point logs the
            ' recovery once and clears the flag.
            If m_SystemErrorBuffer4 Then
                m_SystemErrorBuffer4 = False
                OASLogs.LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 004", 4, "ClassAlarmDBConn: WriteBufferContents: Main OK", False, False, "")
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "AlarmLog", SetName, "Buffer - 004", 4, "ClassAlarmDBConn: WriteBufferContents: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorBuffer4 = True
            m_NeedsClearTableSystemErrors = True
        End Try
    End Sub

    ''' <summary>
    ''' Drops every pending record by swapping in an empty queue. Nothing is written to disk.
    ''' </summary>
    Friend Sub ClearValues()
        Try
            SyncLock m_DataQueue
                m_DataQueue = New ConcurrentQueue(Of Object)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Calls OpenConnection at most once per call and runs ProcessValues only when no open was
    ''' attempted, so a reconnect pass skips processing until the next call.
    ''' </summary>
    Friend Sub ProcessValuesMaster()
        Try
            Dim OpenConnectionCalled As Boolean = False
            If SetToOpenAgain Then
                SetToOpenAgain = False
                OpenConnectionCalled = True
                OpenConnection()
            ElseIf NeedsOpenConnectionFromSetParameters Then
                NeedsOpenConnectionFromSetParameters = False
                OpenConnectionCalled = True
                OpenConnection()
            ElseIf ConnectionState <> ConnectionStateTypes.Pending AndAlso (ConnectionState <> ConnectionStateTypes.Open Or NeedsOpenConnectionFromNewParameters) Then
                OpenConnectionCalled = True
                OpenConnection()
            End If
            If Not OpenConnectionCalled Then
                ProcessValues(False)
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ClassAlarmDBConn: ProcessValuesMaster: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds BufferredFileNames only while m_CheckBufferedState is set, clearing the flag first.
    ''' </summary>
    Private Sub GetAllBufferedFileNames(ByVal localGroupName As String)
        If m_CheckBufferedState Then
            m_CheckBufferedState = False
            Dim LogFilePath As String = OASStoreAndForward.StoreDataLogBufferPathToUse
            Dim SearchPattern As String = "AlarmLog_" & localGroupName & "_AlarmLog*.alb"
            BufferredFileNames.Clear()
            Try
                Dim dir As New DirectoryInfo(LogFilePath)
                Dim fileInfo() As FileInfo = dir.GetFiles(SearchPattern)
                ' A Nothing group name leaves the list empty even after the search.
                If localGroupName Is Nothing Then Exit Sub
                Dim name As String
                For Each aFileInfo As FileInfo In fileInfo
                    name = aFileInfo.FullName
                    BufferredFileNames.Add(name)
                Next
                ' With more than one file the flag stays set so later calls rescan. Sorting by
                ' full path puts files in time order, because they share a directory and prefix.
                If BufferredFileNames.Count > 1 Then
                    m_CheckBufferedState = True
                    BufferredFileNames.Sort()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clears the pending flag and logs a cleared state for each buffer error flag that was set.
    ''' The message depends on whether the table was removed or written successfully.
    ''' </summary>
    Private Sub ClearSystemErrorsForTable(ByVal Removed As Boolean)
        m_NeedsClearTableSystemErrors = False
        Dim DisplayMessage As String
        If Removed Then
            DisplayMessage = "ClassAlarmDBConn: Removed"
        Else
            DisplayMessage = "ClassAlarmDBConn: Table " & SetTableName & " Success"
        End If
        If m_SystemErrorBuffer2 Then
            m_SystemErrorBuffer2 = False
            OASLogs.LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 002", 2, DisplayMessage, False, False, "")
        End If
        If m_SystemErrorBuffer4 Then
            m_SystemErrorBuffer4 = False
            OASLogs.LogSystemError(0, False, "AlarmLog", SetName, "Buffer - 004", 4, DisplayMessage, False, False, "")
        End If

    End Sub

End Class
