' Checks caller rights and routes logged-data batches to per-destination send-thread objects for
' data-logging groups. OneClickDatabase and SecureCSVImportDBsWithFields require both the
' add-group and set-parameter rights before handing work to their local workers.
' localSyncRefreshLogData registers or resets a ClassDataLogSendThread in
' m_colDataLogThreadInstanceGUIDs under the node GUID joined to the group name.
' SafeInvokeLogDataEvent looks that entry up by element 3 of each batch, then queues the batch,
' spills the queue to disk, hands the batch to the thread, or drops the entry. RemoveLogBroadcasts
' clears an entry from both shared collections, and CSV imports can be run on another worker
' through m_DBConfigQueue.
Option Explicit On
Imports System.Timers
Imports System.Threading
Imports ZalreZo.OASDataLog
Imports ZalreZo.ModuleCommon
Imports ZalreZo.OASLogs
Imports System.IO
Imports System.Text.Json
Imports System.Runtime.InteropServices.JavaScript
Imports System.Collections.Concurrent
Imports MongoDB.Bson.IO
Imports MongoDB.Driver
Imports Microsoft.Azure.Devices
Imports Microsoft.VisualBasic.CallType
Imports System.Security.Cryptography
Partial Friend Class OASDataLog

    ''' <summary>
    ''' Returns a two-element array, with "Error" in element 0 and a message in element 1 on
    ''' refusal; otherwise it returns whatever localOneClickDatabase returns. The rights are checked
    ''' in order and the first failure returns at once, so the second right is only checked once the
    ''' first passes.
    ''' </summary>
    Friend Shared Function OneClickDatabase(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ParameterTypes() As String, ByVal ParameterValues() As Object, ByVal Version As Integer, ByVal CallDirectly As Boolean) As String()
        Dim returnValue(1) As String
        Try
            Dim locError As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataLoggingGroup", locError, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access for Adding Data Logging Group" & vbCrLf & vbCrLf & locError
                Return returnValue
            End If
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", locError, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & locError
                Return returnValue
            End If

            Return localOneClickDatabase(SecUserName, SecPasswordEncrypted, ParameterTypes, ParameterValues, Version, CallDirectly)
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: OneClickDatabase: Main Exception: " & ex.Message)
            returnValue(0) = "Error"
            returnValue(1) = "Error Adding and Updating Data Logging Groups"
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Each collection is locked separately, one after the other, never nested. A GUID missing from
    ''' either collection is ignored there. CountOfRemoveLogBroadcasts only counts GUIDs that were
    ''' found in colLogHostData.
    ''' </summary>
    Friend Shared Sub RemoveLogBroadcasts(ByVal GUIDToRemove As String, ByVal RefreshConnections As Boolean)
        Try
            SyncLock colLogHostData
                If colLogHostData.ContainsKey(GUIDToRemove) Then
                    CountOfRemoveLogBroadcasts += 1
                    colLogHostData.Remove(GUIDToRemove)
                End If
            End SyncLock
            SyncLock m_colDataLogThreadInstanceGUIDs
                If m_colDataLogThreadInstanceGUIDs.ContainsKey(GUIDToRemove) Then
                    m_colDataLogThreadInstanceGUIDs.Remove(GUIDToRemove)
                End If
            End SyncLock
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: RemoveLogBroadcasts: Main Exception: " & ex.Message)
        End Try
    End Sub

    Friend Shared Function BroadcastLogData(ByVal logData As Object()) As Integer
        'This routine is called from the OPC Master.  It will return zero if successful (data delivered), 
        '1 delivery acceptance and keep retrying, 
        '2 delivery error (broken connection) and stop retrying
        Dim retVal As Integer
        ' Besides the codes listed above, the result can be -1 when an exception occurs while
        ' routing.
        retVal = SafeInvokeLogDataEvent(logData)
        Return retVal
    End Function

    Private Shared Function SafeInvokeLogDataEvent(ByVal logData As Object()) As Integer
        'This routine raises and event to subscribers.  It is thread-safe for all
        'subscribers regardless if the subscriber is Aware of threading issues.
        Try
            Dim NetworkGUID As String
            Dim result As Integer = 0
            ' The local limit of 10 only decides the default result; the queue limit checked
            ' further down is the separate MaximumDataLoggingRecords.
            Dim locMaximumDataLoggingRecords As Integer = 10
            Dim queueData As New List(Of Object)
            CountOfSafeInvokeLogDataEvent += 1
            ' The element count sets the default result, and it stands when no registered entry
            ' changes it. For example, a 12-element batch for an unregistered GUID returns 0, and
            ' a 5-element batch returns 1. A batch with fewer than four elements fails on
            ' logData(3) and returns -1 from the outer Catch.
            If logData.GetLength(0) < locMaximumDataLoggingRecords Then result = 1
            NetworkGUID = CStr(logData(3))
            ' All routing happens under this lock, so registration in localSyncRefreshLogData and
            ' removal in RemoveLogBroadcasts wait until a batch has been placed.
            SyncLock m_colDataLogThreadInstanceGUIDs
                If m_colDataLogThreadInstanceGUIDs.ContainsKey(NetworkGUID) Then
                    Dim TempClassDataLogSendThread As ClassDataLogSendThread = Nothing
                    If m_colDataLogThreadInstanceGUIDs.ContainsKey(NetworkGUID) Then
                        TempClassDataLogSendThread = m_colDataLogThreadInstanceGUIDs(NetworkGUID)
                    End If
                    If TempClassDataLogSendThread IsNot Nothing Then
                        Try
                            ' localSyncRefreshLogData sets SyncConnection to True, which sends
                            ' batches into the queue. Without that flag, the batch goes straight
                            ' to the thread object.
                            If TempClassDataLogSendThread.SyncConnection Then
                                SyncLock TempClassDataLogSendThread.queueSyncMessages
                                    ' Dropping only happens when disk buffering is off. If the
                                    ' limit were 500 and 501 batches were already queued, this
                                    ' batch is discarded and the entry is removed, so later
                                    ' batches for this GUID are ignored until a refresh registers
                                    ' it again.
                                    If TempClassDataLogSendThread.queueSyncMessages.Count > MaximumDataLoggingRecords And Not (OASStoreAndForward.StoreDataLogBufferToDisk) Then
                                        'Threshold exceeded... Disconnect or throttle
                                        Try
                                            m_colDataLogThreadInstanceGUIDs.Remove(NetworkGUID)
                                        Catch ex As Exception

                                        End Try
                                    Else
                                        TempClassDataLogSendThread.queueSyncMessages.Enqueue(logData)
                                    End If
                                    ' With disk buffering on, the whole queue is written to a file
                                    ' and cleared once it holds more than 60 batches, so the drop
                                    ' branch above cannot apply.
                                    If OASStoreAndForward.StoreDataLogBufferToDisk And TempClassDataLogSendThread.queueSyncMessages.Count > 60 Then
                                        Dim bf As System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                                        Dim fs As FileStream = Nothing
                                        Dim strTimeStamp As String = DateTime.UtcNow.ToString("yyyyMMddHHmmss")
                                        ' The file name is the GUID plus the UTC time to the
                                        ' second. If that name already exists, _1, _2 and so on
                                        ' are appended until a free name is found.
                                        Dim strFileName As String = NetworkGUID & strTimeStamp & ".dlb"
                                        Try
                                            ' The path is joined to the file name by plain
                                            ' concatenation, so it must end with its directory
                                            ' separator.
                                            Dim StoreDataLogBufferPathToUse As String = OASStoreAndForward.StoreDataLogBufferPathToUse
                                            Dim FileIndex As Integer = 0
                                            While File.Exists(StoreDataLogBufferPathToUse & strFileName)
                                                FileIndex += 1
                                                strFileName = NetworkGUID & strTimeStamp & "_" & FileIndex & ".dlb"
                                            End While
                                            fs = New FileStream(StoreDataLogBufferPathToUse & strFileName, FileMode.Create)
                                            bf = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                                            bf.Binder = TypeOnlyBinder.Default
                                            Dim SubParameterType As Integer = 1
                                            ' Each file holds the Integer 1 followed by one Object
                                            ' array that contains the queued batches in queue
                                            ' order.
                                            bf.Serialize(fs, SubParameterType)
                                            ' The queue is copied into the array first and only
                                            ' cleared after the file has been written and closed.
                                            ' A failed write therefore leaves every batch in
                                            ' memory.
                                            Dim QueueToDisk(TempClassDataLogSendThread.queueSyncMessages.Count - 1) As Object
                                            TempClassDataLogSendThread.queueSyncMessages.CopyTo(QueueToDisk, 0)

                                            bf.Serialize(fs, QueueToDisk)
                                            fs.Close()
                                            TempClassDataLogSendThread.queueSyncMessages.Clear()
                                            ' The file name is recorded against the GUID so that
                                            ' the buffered data can be found again by
                                            ' DataLogBufferListForDisk.
                                            OASStoreAndForward.DataLogBufferListForDisk.AddDataQueue(NetworkGUID, strFileName)
                                        Catch ex As Exception
                                            If m_LogErrors Then LogError("ClassOPCSystems: SafeInvokeLogDataEvent: StoreDataQueueToDisk for filename: " & strFileName & "Exception")

                                            Try
                                                If fs IsNot Nothing Then
                                                    fs.Close()
                                                End If
                                            Catch ex2 As Exception
                                            End Try
                                            ' The queue is kept for the next try, so the partial file is removed.
                                            Try
                                                ' fs is Nothing when the FileStream constructor
                                                ' itself failed, and in that case there is no file
                                                ' to delete.
                                                If fs IsNot Nothing Then File.Delete(OASStoreAndForward.StoreDataLogBufferPathToUse & strFileName)
                                            Catch ex2 As Exception
                                            End Try
                                        End Try
                                    End If
                                End SyncLock

                                ' The queue path always reports 1, including when the batch was
                                ' dropped or spilled to disk.
                                result = 1
                            Else
                                ' A failed thread returns 2 and is unregistered. An idle thread,
                                ' marked by Done, is given this batch. A thread still busy leaves
                                ' the default result from the element count unchanged.
                                If TempClassDataLogSendThread.Failed Then
                                    result = 2
                                    Try
                                        m_colDataLogThreadInstanceGUIDs.Remove(NetworkGUID)
                                    Catch ex As Exception

                                    End Try
                                ElseIf TempClassDataLogSendThread.Done Then
                                    ' Done is cleared before Execute, so later batches see the
                                    ' thread as busy until Done is set True again, for example by
                                    ' localSyncRefreshLogData.
                                    TempClassDataLogSendThread.Done = False
                                    TempClassDataLogSendThread.dataLogData = logData
                                    TempClassDataLogSendThread.Execute()
                                    result = 1
                                End If
                            End If
                        Catch ex As Exception
                            ' Any exception while handling this entry reports -1 and removes the
                            ' entry, so later batches for the GUID are ignored until it is
                            ' registered again.
                            result = -1
                            Try
                                m_colDataLogThreadInstanceGUIDs.Remove(NetworkGUID)
                            Catch ex2 As Exception

                            End Try
                        End Try
                    End If
                End If
            End SyncLock
            Return result
        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SafeInvokeLogDataEvent: Main Exception")
            Return -1
        End Try
    End Function

    Friend Shared Sub SecureSyncRefreshLogData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal NetworkNode_OPCSystemsInstanceGUID As String, ByVal LoggingGroup As String, ByVal LoggingType As Integer, ByVal LoggingRate As Double, ByVal Tags() As String)
        localSyncRefreshLogData(SecUserName, SecPasswordEncrypted, NetworkNode_OPCSystemsInstanceGUID, LoggingGroup, LoggingType, LoggingRate, Tags)
    End Sub

    Private Shared Sub localSyncRefreshLogData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal NetworkNode_OPCSystemsInstanceGUID As String, ByVal LoggingGroup As String, ByVal LoggingType As Integer, ByVal LoggingRate As Double, ByVal Tags() As String)
        Try
            Dim myTags As ClassClientTagDataSource()
            Dim IsReachabilityTes As Boolean
            ' CheckReadTags returns the tags the user may read. Nothing means refusal, and the
            ' method then exits without logging or registering anything.
            Tags = OASSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, Tags, myTags, "", True, False, IsReachabilityTes)
            If Tags Is Nothing Then Return
            ' Until the runtime's start delay has elapsed, refresh requests are ignored entirely.
            If OASRuntime.StartDelayCount < OASRuntime.StartDelayTarget Then Exit Sub
            SyncLock m_colDataLogThreadInstanceGUIDs
                Dim TempClassDataLogSendThread As ClassDataLogSendThread = Nothing
                ' The key is the node GUID concatenated with the group name.
                ' SafeInvokeLogDataEvent finds the entry only when element 3 of a batch equals
                ' this key.
                If m_colDataLogThreadInstanceGUIDs.ContainsKey(NetworkNode_OPCSystemsInstanceGUID & LoggingGroup) Then
                    TempClassDataLogSendThread = m_colDataLogThreadInstanceGUIDs(NetworkNode_OPCSystemsInstanceGUID & LoggingGroup)
                End If
                If TempClassDataLogSendThread Is Nothing Then
                    TempClassDataLogSendThread = New ClassDataLogSendThread
                    m_colDataLogThreadInstanceGUIDs.Add(NetworkNode_OPCSystemsInstanceGUID & LoggingGroup, TempClassDataLogSendThread)
                Else
                    ' An existing thread object is reused and marked idle rather than replaced, so
                    ' any queued batches stay attached to it.
                    TempClassDataLogSendThread.Done = True
                End If
                ' Both new and reused objects are switched to the queue path used in
                ' SafeInvokeLogDataEvent.
                If TempClassDataLogSendThread IsNot Nothing Then TempClassDataLogSendThread.SyncConnection = True
            End SyncLock
            ' RefreshLog runs after the lock is released, so broadcasts are not held up while it
            ' works.
            RefreshLog(NetworkNode_OPCSystemsInstanceGUID, LoggingGroup, LoggingType, LoggingRate, Tags)

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: localSyncRefreshLogData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The same two rights as OneClickDatabase are required, and the same two-element array shape
    ''' is returned. The credentials are not passed on to the import itself.
    ''' </summary>
    Friend Shared Function SecureCSVImportDBsWithFields(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String,
                                                     ByVal DBValues As Object(), ByVal CallDirectly As Boolean,
     locCSV_DB_With_Fields As BrilaRel.CSV_DB_With_Fields, ByVal UseProtobuf As Boolean) As String()
        Dim returnValue(1) As String
        Try
            Dim locError As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataLoggingGroup", locError, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access for Adding Logging Groups" & vbCrLf & vbCrLf & locError
                Return returnValue
            End If
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", locError, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access for Setting Data Logging Parameters" & vbCrLf & vbCrLf & locError
                Return returnValue
            End If
            Return localCSVImportDBsWithFields(DBValues, CallDirectly, locCSV_DB_With_Fields, UseProtobuf)

        Catch ex As Exception
            If m_LogErrors Then LogError("ModuleCommon: SecureCSVImportDBsWithFields: Main Exception: " & ex.Message)
            returnValue(0) = "Error"
            returnValue(1) = "Error Adding Logging Groups"
            Return returnValue
        End Try

    End Function

    Private Shared Function localCSVImportDBsWithFields(ByVal DBValues As Object(), ByVal CallDirectly As Boolean,
     locCSV_DB_With_Fields As BrilaRel.CSV_DB_With_Fields, ByVal UseProtobuf As Boolean) As String()

        ' The import runs inline on the caller's thread when CallDirectly is set or when
        ' OASRuntime.m_Stopped is set.
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localCSVImportDBsWithFieldsProcess(DBValues, locCSV_DB_With_Fields, UseProtobuf)

        Else
            ' The new GUID pairs this request with its reply in m_DBConfigResponses.
            Dim returnGUID As String = Guid.NewGuid.ToString
            Dim Values(2) As Object
            Values(0) = DBValues
            Values(1) = locCSV_DB_With_Fields
            Values(2) = UseProtobuf
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportDBsWithFields", Values, returnGUID))
            End SyncLock
            ' The calling thread blocks, checking every 50 ms, until a reply under returnGUID
            ' appears. There is no time limit on the wait.
            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(returnGUID)
            Dim myObject As ClassNameAndObject = m_DBConfigResponses(returnGUID)
            ' The reply is removed once read, so each GUID is used only once and replies do not
            ' pile up.
            m_DBConfigResponses.Remove(returnGUID)
            Return CType(myObject.Value, String())
        End If
    End Function

End Class
