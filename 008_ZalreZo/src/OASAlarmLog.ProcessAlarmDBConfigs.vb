' Drains a shared queue of named alarm-configuration requests in one pass and runs each one
' through a handler chosen by its Name. For most requests the handler's result is wrapped with the
' request's Name and Id and added to m_AlarmDBConfigResponses under that Id. The history-sync
' requests instead run their OASAlarms handler and add nothing. The queue is copied and cleared
' under a lock on itself, and the copied items are then handled outside the lock, one at a time,
' in the order they were copied. A shared step marker records how far the current pass has got,
' and a shared error flag links failures in one pass to a single recovery log entry in a later
' pass; a separate method forwards a secured refresh request to its local counterpart.
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization.Formatters.Binary
Imports MongoDB.Driver
Imports Newtonsoft.Json
Imports OASCrypto
Imports OASDBTools
Imports OASDriverTools
Imports OASEngineBase
Imports BrilaRel

Partial Class OASAlarmLog

    ''' <summary>
    ''' Shared across all calls and set only by ProcessAlarmDBConfigs. It becomes True after any
    ''' pass with a failed request or a main exception. It goes back to False on the first later
    ''' pass that handles a non-empty batch without failure. It keeps its value between calls, which
    ''' is how a later pass knows that an earlier one failed.
    ''' </summary>
    Shared m_SystemErrorProcessAlarmDBConfigs As Boolean

    ''' <summary>
    ''' Progress marker for ProcessAlarmDBConfigs, and Friend, so other code in the assembly can
    ''' read it. It is 1 on entry, 2 once the snapshot is taken, a per-request number while each
    ''' item is handled, and 37 at the end. Some request names share a number and two set none, so a
    ''' value does not always identify one request.
    ''' </summary>
    Friend Shared m_LastProcessAlarmCountStep1005Step As Integer

    ''' <summary>
    ''' Takes every request queued so far, handles each one by its Name, and stores answers by
    ''' request Id. A failure in one request is logged and does not stop the others, but it leaves
    ''' the error flag set for this pass.
    ''' </summary>
    Friend Shared Sub ProcessAlarmDBConfigs()
        Try
            Dim AlarmDBConfigQueueCount As Integer
            ' Starts as an empty array so the variable is never Nothing. It is resized to the
            ' queue count under the lock below.
            Dim AlarmDBConfigItems() As ClassNameAndObject = Array.Empty(Of ClassNameAndObject)
            Dim localAlarmDBConfigItem As ClassNameAndObject
            Dim ItemFailed As Boolean = False
            ' Set before the lock is taken. If the queue is empty, the Exit Sub below leaves
            ' before the final assignment of 37, so the marker stays at 1 after such a pass.
            m_LastProcessAlarmCountStep1005Step = 1

            ' The lock is on the queue object itself, so code that adds requests must lock that
            ' same object for the count, copy and clear to act on one consistent set.
            SyncLock m_AlarmDBConfigQueue
                AlarmDBConfigQueueCount = m_AlarmDBConfigQueue.Count
                ' Leaving here also skips the error-flag logic at the end. The recovery message
                ' can therefore only be logged by a pass that has at least one request.
                If AlarmDBConfigQueueCount < 1 Then Exit Sub

                ' VB arrays take an upper bound, so a count of 3 gives ReDim (2). That is indices
                ' 0 to 2, exactly enough room for the copy.
                ReDim AlarmDBConfigItems(AlarmDBConfigQueueCount - 1)
                ' If CopyTo throws, the Clear below is skipped and the outer catch logs the error.
                ' The queued requests then stay for the next pass.
                m_AlarmDBConfigQueue.CopyTo(AlarmDBConfigItems, 0)
                ' Emptying the queue while still holding the lock means this pass works only on
                ' the snapshot copied above. Anything queued afterwards waits for the next call.
                ' The queue is not replaced, so it stays the one object producers lock on.
                m_AlarmDBConfigQueue.Clear()
            End SyncLock
            m_LastProcessAlarmCountStep1005Step = 2
            ' Each item has its own Try. If item 1 of 3 throws, it is logged and marks the pass as
            ' failed, and items 2 and 3 still run.
            For lvi = 0 To AlarmDBConfigQueueCount - 1
                localAlarmDBConfigItem = AlarmDBConfigItems(lvi)
                Try

                ' A Name that matches no Case falls through silently. No handler runs, no answer
                ' is added and the pass is not marked as failed.
                Select Case localAlarmDBConfigItem.Name
                    Case "localGetAlarmDBNames"
                        m_LastProcessAlarmCountStep1005Step = 3
                        ' This handler takes no arguments, so the request's Value is ignored for
                        ' this name.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localGetAlarmDBNamesProcess, localAlarmDBConfigItem.Id)

                        ' Dictionary.Add throws on an Id that already has an answer. The exception
                        ' is logged and that request gets no answer, while the rest of this snapshot
                        ' still runs. Each request Id must be unique until its answer is taken out.
                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localGetAlarmDB_Parameter_Values"
                        m_LastProcessAlarmCountStep1005Step = 4
                        ' Value must be an Object array with at least four elements, or indexing
                        ' throws and this request gets no answer.
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        ' The four elements are passed in order as Objects, and any conversion to
                        ' the handler's parameter types happens at the call. A failed conversion
                        ' is caught per item like any other error.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localGetAlarmDB_Parameter_ValuesProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localGetAlarmDB_Parameter_Value"
                        m_LastProcessAlarmCountStep1005Step = 5
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        ' Only the first two elements of Value are used, and any extra ones are
                        ' ignored.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localGetAlarmDB_Parameter_ValueProcess(localParams(0), localParams(1)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "SyncHistoryAlarmData"
                        ' These history-sync requests only call into OASAlarms, as do the later
                        ' Sync and HistoryAlarmData cases. None of them adds to
                        ' m_AlarmDBConfigResponses, so they never get an answer entry by Id here.
                        m_LastProcessAlarmCountStep1005Step = 8
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        OASAlarms.SyncHistoryAlarmDataProcess(localParams(0), localParams(1), localParams(2), localParams(3), False)

                    Case "localSaveAlarmDBConfiguration"
                        m_LastProcessAlarmCountStep1005Step = 9
                        ' The handler runs before Add. A request whose Id is already in the
                        ' responses still has its save carried out, even though Add then throws
                        ' and no answer is stored.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localSaveAlarmDBConfigurationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localLoadAlarmDBConfiguration"
                        m_LastProcessAlarmCountStep1005Step = 10
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localLoadAlarmDBConfigurationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localAddAlarmDB"
                        m_LastProcessAlarmCountStep1005Step = 11
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localAddAlarmDBProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localRemoveAlarmDB"
                        m_LastProcessAlarmCountStep1005Step = 12
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localRemoveAlarmDBProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localRemoveAlarmDBs"
                        m_LastProcessAlarmCountStep1005Step = 13
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localRemoveAlarmDBsProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localSetAlarmDB_Parameter_Values"
                        m_LastProcessAlarmCountStep1005Step = 14
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localSetAlarmDB_Parameter_ValuesProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localSetAlarmDB_Parameter_Value"
                        m_LastProcessAlarmCountStep1005Step = 15
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localSetAlarmDB_Parameter_ValueProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    ' This case sets no step number. While it runs, the marker keeps the value
                    ' from the previous item, or 2 if this is the first item.
                    Case "localGetAlarmLogProperties"
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localGetAlarmLogPropertiesProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localCSVImportAlarmDBs"
                        m_LastProcessAlarmCountStep1005Step = 16
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localCSVImportAlarmDBsProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localGetCSVAlarmDBStrings"
                        m_LastProcessAlarmCountStep1005Step = 17
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, localGetCSVAlarmDBStringsProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localSyncHistoryAlarmDataWithStrings"
                        m_LastProcessAlarmCountStep1005Step = 18
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        ' Value must hold at least six elements, and the constant False is passed
                        ' as the seventh argument.
                        OASAlarms.localSyncHistoryAlarmDataWithStringsProcess(localParams(0), localParams(1), localParams(2), localParams(3), localParams(4), localParams(5), False)

                    Case "localSyncHistoryAlarmDataWithStringsAndUser"
                        m_LastProcessAlarmCountStep1005Step = 19
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        ' Unlike the case above, all seven arguments come from Value, so Value
                        ' needs at least seven elements.
                        OASAlarms.localSyncHistoryAlarmDataWithStringsAndUserProcess(localParams(0), localParams(1), localParams(2), localParams(3), localParams(4), localParams(5), localParams(6))

                    Case "localSyncHistoryAlarmDataWithStringsAndUserAndFilter"
                        m_LastProcessAlarmCountStep1005Step = 20
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        ' Needs at least nineteen elements, indices 0 to 18, which are passed to
                        ' the handler in order.
                        OASAlarms.localSyncHistoryAlarmDataWithStringsAndUserAndFilterProcess(
                            localParams(0), localParams(1), localParams(2), localParams(3), localParams(4), localParams(5), localParams(6), localParams(7), localParams(8),
                            localParams(9), localParams(10), localParams(11), localParams(12), localParams(13), localParams(14), localParams(15), localParams(16), localParams(17), localParams(18))

                    Case "HistoryAlarmDataWithCustomFields"
                        m_LastProcessAlarmCountStep1005Step = 21
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        ' Takes six elements from Value plus a constant False as the last
                        ' argument, the same shape as the strings case at step 18.
                        OASAlarms.HistoryAlarmDataWithCustomFieldsProcess(localParams(0), localParams(1), localParams(2), localParams(3), localParams(4), localParams(5), False)

                    Case "localSaveAlarmNotificationConfiguration"
                        m_LastProcessAlarmCountStep1005Step = 22
                        ' From here on the handlers belong to OASAlarmNotification, but their
                        ' answers go into the same m_AlarmDBConfigResponses by Id.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localSaveAlarmNotificationConfigurationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localLoadAlarmNotificationConfiguration"
                        m_LastProcessAlarmCountStep1005Step = 23
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localLoadAlarmNotificationConfigurationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localAddAlarmNotification"
                        m_LastProcessAlarmCountStep1005Step = 24
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localAddAlarmNotificationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localTestEMailAlarmNotification"
                        m_LastProcessAlarmCountStep1005Step = 25
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localTestEMailAlarmNotificationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localTestSMSAlarmNotification"
                        m_LastProcessAlarmCountStep1005Step = 26
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localTestSMSAlarmNotificationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localTestVoiceAlarmNotification"
                        m_LastProcessAlarmCountStep1005Step = 27
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localTestVoiceAlarmNotificationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localTestWebhookAlarmNotification"
                        ' Sets no step number, so the marker still shows the previous item's
                        ' value, for example 27 when this follows a voice test.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localTestWebhookAlarmNotificationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localRemoveAlarmNotification"
                        m_LastProcessAlarmCountStep1005Step = 28
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localRemoveAlarmNotificationProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localRemoveAlarmNotifications"
                        m_LastProcessAlarmCountStep1005Step = 29
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localRemoveAlarmNotificationsProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localGetAlarmNotificationNames"
                        m_LastProcessAlarmCountStep1005Step = 30
                        ' Called with no arguments, so the request's Value is not used.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localGetAlarmNotificationNamesProcess, localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localSetAlarmNotification_Parameter_Values"
                        m_LastProcessAlarmCountStep1005Step = 31
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localSetAlarmNotification_Parameter_ValuesProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localSetAlarmNotification_Parameter_Value"
                        m_LastProcessAlarmCountStep1005Step = 32
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localSetAlarmNotification_Parameter_ValueProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localGetAlarmNotification_Parameter_Value"
                        m_LastProcessAlarmCountStep1005Step = 33
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localGetAlarmNotification_Parameter_ValueProcess(localParams(0), localParams(1)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localGetAlarmNotification_Parameter_Values"
                        m_LastProcessAlarmCountStep1005Step = 34
                        Dim localParams() As Object = localAlarmDBConfigItem.Value
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localGetAlarmNotification_Parameter_ValuesProcess(localParams(0), localParams(1), localParams(2), localParams(3)), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)
                    Case "localCSVImportAlarmNotifications"
                        m_LastProcessAlarmCountStep1005Step = 35
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localCSVImportAlarmNotificationsProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localGetCSVAlarmNotificationStrings"
                        m_LastProcessAlarmCountStep1005Step = 36
                        ' Ignores Value and calls the handler with no arguments.
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localGetCSVAlarmNotificationStringsProcess(), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localGetCSVAlarmNotificationEndpointsStrings"
                        ' Reuses 36 from the case above, so the marker cannot tell these two
                        ' requests apart.
                        m_LastProcessAlarmCountStep1005Step = 36
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localGetCSVAlarmNotificationEndpointsStringsProcess(), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                    Case "localCSVImportAlarmNotificationEndpoints"
                        ' Reuses 35 from the localCSVImportAlarmNotifications case.
                        m_LastProcessAlarmCountStep1005Step = 35
                        Dim tempClassNameAndObject As New ClassNameAndObject(localAlarmDBConfigItem.Name, OASAlarmNotification.localCSVImportAlarmNotificationEndpointsProcess(localAlarmDBConfigItem.Value), localAlarmDBConfigItem.Id)

                        m_AlarmDBConfigResponses.Add(localAlarmDBConfigItem.Id, tempClassNameAndObject)

                End Select
                Catch itemEx As Exception
                    ' Logs the exception message with a stack frame from this method, then the
                    ' loop goes on to the next item.
                    OASLogs.LogSystemErrorWithStack(0, True, "Service", "AlarmConfig", "ProcessAlarmsDBConfigs", 1, "ProcessAlarmsDBConfigs Item Exception: " + itemEx.Message, False, False, "", New StackFrame(0, True))
                    ItemFailed = True
                End Try
            Next

            ' The flag is set by a failed request in this pass or by the catch below. The first
            ' later pass that gets through its whole batch logs a single "OK" entry, so a failure
            ' is followed by exactly one recovery message rather than one per pass.
            If ItemFailed Then
                ' Each failed item was already logged in the loop, so nothing more is logged here.
                m_SystemErrorProcessAlarmDBConfigs = True
            ElseIf m_SystemErrorProcessAlarmDBConfigs Then
                m_SystemErrorProcessAlarmDBConfigs = False
                OASLogs.LogSystemError(0, False, "Service", "AlarmConfig", "ProcessAlarmsDBConfigs", 1, "ProcessAlarmsDBConfigs Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' Reached only by errors outside the per-item Try, such as during the snapshot. Items
            ' already handled in this pass keep their answers.
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "AlarmConfig", "ProcessAlarmsDBConfigs", 1, "ProcessAlarmsDBConfigs Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))

            m_SystemErrorProcessAlarmDBConfigs = True
        End Try
        ' Runs after a normal finish and after the outer catch, but not after the early Exit Sub
        ' on an empty queue.
        m_LastProcessAlarmCountStep1005Step = 37
    End Sub

    ''' <summary>
    ''' Passes every argument unchanged to localSyncRefreshAlarmLogDataWithUser and adds no checks
    ''' or handling of its own. Its behaviour and any exceptions it raises are therefore those of
    ''' that method.
    ''' </summary>
    Friend Shared Sub SecureSyncRefreshAlarmLogDataWithUser(ByVal SecUserName As String,
                                                                  ByVal SecPasswordEncrypted As String,
                                                                  ByVal NetworkNode_OPCSystemsInstanceGUID As String,
                                                                  ByVal LoggingGroup As String,
                                                                  ByVal Version As Integer, UseProtobuf As Boolean, localMasterOverride As Boolean)

        localSyncRefreshAlarmLogDataWithUser(SecUserName, SecPasswordEncrypted, NetworkNode_OPCSystemsInstanceGUID, LoggingGroup, Version, UseProtobuf, localMasterOverride)

    End Sub


End Class
