' Holds the shared state of the alarm subsystem: alarm data arrays, keyed alarm collections, and
' concurrent queues for acks, deletes, comments, latch resets and history results. All members are
' Shared, so every caller in the process sees one copy. Two thread-pool timers begin calling their
' callbacks once this class's shared fields are initialized. The one method shown here drops an
' alarm thread instance GUID from its dictionary under a lock and counts each call in a shared
' counter.
Imports System.Collections.Concurrent
Imports System.IO

Partial Friend Class OASAlarms

    Friend Shared m_FullAlarmData() As Object
    Friend Shared m_FullAlarmDataWithUser() As Object
    Friend Shared m_FullAlarmDataWithUnits() As Object
    Friend Shared m_FullAlarmDataWithLimitDocumentAndComment() As Object
    Friend Shared m_NewAlarmData() As Object
    Friend Shared m_NewAlarmDataWithUser() As Object
    Friend Shared m_NewAlarmDataWithUnits() As Object
    Friend Shared m_NewAlarmDataWithLimitDocumentAndComment() As Object
    ''' <summary>
    ''' A plain Dictionary is not safe for concurrent writers, so any code that touches these
    ''' collections from timer threads needs a SyncLock on one agreed object, as
    ''' RemoveAlarmBroadcasts does for its dictionary.
    ''' </summary>
    Friend Shared colAlarms As New Dictionary(Of String, Object)
    Friend Shared colAlarmsNotYetProcessed As New Dictionary(Of String, Object)
    Friend Shared colNewAlarms As New Dictionary(Of String, Object)
    Private Const MaxQueuedAlarmsPerClient As Long = 500000
    Private Const AlarmClientIdleMinutes As Integer = 5
    Private Shared m_ProcessAlarmsLastDateTime As Date
    ''' <summary>
    ''' A ConcurrentQueue lets producers enqueue and a timer thread dequeue without an explicit
    ''' lock, so each queue is a handoff between threads.
    ''' </summary>
    Private Shared colAlarmAcksQueue As New ConcurrentQueue(Of Object)
    Private Shared colAlarmIDsToAck As New Dictionary(Of String, Object)
    Private Shared colAlarmToDeleteQueue As New ConcurrentQueue(Of Object)
    Private Shared colAlarmCommentsQueue As New ConcurrentQueue(Of Object)
    Private Shared GetAllAlarmsRequests As New Dictionary(Of String, Object)
    Private Shared GetAllAlarmsResponses As New Dictionary(Of String, Object)
    Private Shared GetAllAlarmsRequests_Proto As New Dictionary(Of String, Object)
    Private Shared GetAllAlarmsResponses_Proto As New Dictionary(Of String, Object)
    Private Shared m_LastAlarmHistoryRefreshOrStillPendingUTC As Date
    Private Shared m_NumberOfAlarmHeaders As Integer = 5
    Private Shared m_NumberOfAlarmFields As Integer = 13
    Private Shared m_NumberOfAlarmFieldsWithUser As Integer = 14
    Private Shared m_NumberOfAlarmFieldsWithUnits As Integer = 15
    Private Shared m_NumberOfAlarmFieldsWithLimitDocumentAndComment As Integer = 21
    Private Shared m_AlarmMatchingIndex As Integer = 0
    Private Shared m_FullAlarmDataNeedsRebuild As Boolean = True

    Friend Shared m_AckAlarmsWithUserToRemoteServicesQueue As New ConcurrentQueue(Of Object)

    Friend Shared m_LatchResetsToRemoteServicesQueue As New ConcurrentQueue(Of Object)

    Private Shared m_LatchResetsFromRemoteServicesQueue As New ConcurrentQueue(Of Object)

    ''' <summary>
    ''' The first callback fires 1000 ms after creation and then every 100 ms; Threading.Timer runs
    ''' callbacks on pool threads and does not wait for one to finish, so calls can overlap. Both
    ''' timers are held in shared fields, which keeps them from being collected.
    ''' </summary>
    Private Shared ProcessAlarmsTimer As New Threading.Timer(AddressOf ProcessAlarmsMaster, Nothing, 1000, 100)
    Private Shared ProcessAlarmAcksTimer As New Threading.Timer(AddressOf ProcessAlarmAcksToRemoteServices, Nothing, 1000, 100)
    Friend Shared m_InProcessAlarmsMaster As Boolean = False
    Private Shared m_InProcessAlarmAcksToRemoteServices As Boolean = False

    Friend Shared CountOfSafeInvokeAlarmDataEvent As Long = 0
    Friend Shared CountOfRemoveAlarmBroadcasts As Long = 0

    Friend Shared m_LastProcessAlarmCountStep131Step As Integer = 0
    Friend Shared m_LastProcessAlarmBroadcastsStep As Integer = 0

    Friend Shared m_LastBroadcastAlarmDataStep As Integer = 0
    Friend Shared m_ProcessAlarmsMasterShouldBeRunning As Boolean = False
    Friend Shared m_ProcessAlarmsShouldBeRunning As Boolean = False
    Friend Shared m_LastProcessAlarmsCount As Integer = -1
    Friend Shared m_ProcessAlarmsCount As Integer = 0
    Friend Shared m_LastProcessAlarmCountStep As Integer = 0


    Friend Shared m_ClearAlarmsWithSpecificTypeList As New Dictionary(Of String, Object)
    Private Shared m_AlarmHistoryIsPending As Boolean = False
    Private Shared m_HistoryAlarmResultsQueue As New ConcurrentQueue(Of Object)
    Friend Shared ProcessAlarmLogStartupDelayCount As Integer = 0
    Private Shared ProcessAlarmsCount As Integer = 0
    Private Shared ProcessAlarmsCountTarget As Integer = 1
    Friend Shared m_colAlarmThreadInstanceGUIDs As New Dictionary(Of String, Object) 'holds the unique GUID for the Alarm thread instance
    Friend Shared AlarmsToProcessQueue As New ConcurrentQueue(Of Object)
    Private Shared AlarmGroupsToAckQueue As New ConcurrentQueue(Of Object)
    Private Shared AlarmIDsToAckQueue As New ConcurrentQueue(Of Object)
    Private Shared AlarmIDsToUnAckQueue As New ConcurrentQueue(Of Object)
    Private Shared AlarmIDsToAckNotKeepQueue As New ConcurrentQueue(Of Object)
    Private Shared AlarmIDsToRemoveAckQueue As New ConcurrentQueue(Of Object)
    Private Shared AlarmIDsToKeepAcked As New Dictionary(Of String, Object)
    Friend Shared EnableRetainAlarmsFile As Boolean = False
    ''' <summary>
    ''' On Windows, where DirectorySeparatorChar is a backslash, this evaluates to
    ''' "\RetainValues\OAS.RealTimeAlarms".
    ''' </summary>
    Friend Shared RetainAlarmsFilePath As String = "\RetainValues" & Path.DirectorySeparatorChar & "OAS.RealTimeAlarms" 'used to retain alarms on disk (so if the service gets restarted the alarms do not get reset.
    Friend Shared RetainAlarmsFrequency As Integer = 0
    Friend Shared m_RetainAlarmsFrequencyLastTime As Date = OASTime.dt1970 'Used to determine how often we should save the alarms to disk. 

    ''' <summary>
    ''' Only AlarmInstanceGUIDToRemove is used. The counter is raised before the lock, so it counts
    ''' attempts, including calls whose key is absent.
    ''' </summary>
    Friend Shared Sub RemoveAlarmBroadcasts(NetworkNode_GUIDToRemove As String, AlarmInstanceGUIDToRemove As String)
        Try
            CountOfRemoveAlarmBroadcasts += 1
            ' The lock is taken on the dictionary itself, so other code that reads or writes
            ' m_colAlarmThreadInstanceGUIDs must lock the same object.
            SyncLock m_colAlarmThreadInstanceGUIDs
                Try
                    ' Removing a key that is not present returns False and changes nothing. A
                    ' Nothing key throws ArgumentNullException, which the inner Catch swallows, so
                    ' that case never reaches the error log.
                    m_colAlarmThreadInstanceGUIDs.Remove(AlarmInstanceGUIDToRemove)
                Catch ex As Exception
                End Try
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: RemoveAlarmBroadcasts: Main Exception: " & ex.Message)
            End If
        End Try
    End Sub
End Class
