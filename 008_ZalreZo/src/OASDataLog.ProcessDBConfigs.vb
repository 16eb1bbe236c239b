Imports System.Collections.Concurrent
Imports OASDriver
Imports BrilaRel

Partial Friend Class OASDataLog

    ''' <summary>
    ''' Set when any queued request throws and cleared by the next request that completes, whatever
    ''' its type, so errors and recoveries pair up in the log.
    ''' </summary>
    Private Shared m_SystemErrorDataLog01 As Boolean

    'Database Configuration Work Queues 

    ''' <summary>
    ''' Drains a snapshot of the config queue and runs each request by its Name. Results go into
    ''' m_DBConfigResponses under the request Id, except for the trend calls that send their data
    ''' out instead of returning it.
    ''' </summary>
    Private Shared Sub ProcessDBConfigs()

        Dim TempNameValuePair As ClassNameAndObject
        ' Captured under the lock. Only these items are processed in this call; anything queued
        ' after the copy waits for the next call.
        Dim QueueCount As Integer
        ' Starts empty and is sized under the lock once the count is known.
        Dim ProcessQueue() As ClassNameAndObject = {}

        'Process The Queue
        SyncLock m_DBConfigQueue

            'Check if any queue has any events on it, if not then return
            QueueCount = m_DBConfigQueue.Count
            ' An empty queue returns before it is emptied below.
            If QueueCount < 1 Then Exit Sub

            'Make enough space in the array to store the elements
            ReDim ProcessQueue(QueueCount - 1)

            'write all events to the array
            m_DBConfigQueue.CopyTo(ProcessQueue, 0)

            'The queue is emptied, not replaced, so it stays the one object the callers lock on to add to it.
            'Items added while this Subroutine is running are processed by the next call
            m_DBConfigQueue.Clear()

        End SyncLock

        'Process Each Item in the queue
        For i = 0 To QueueCount - 1

            ' Each item has its own Try, so one failing request is logged and the rest of the
            ' snapshot still runs.
            Try

                'Collect the object from the queue
                TempNameValuePair = ProcessQueue(i)

                'Determine what function is being called and execute
                Select Case TempNameValuePair.Name

                    ' Value is converted with CStr, so it must be a string or something
                    ' convertible to one.
                    Case "SaveDB"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localSaveDBConfigurationProcess(CStr(TempNameValuePair.Value)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "LoadDB"

                        'Make the function call
                        Dim eds As New ClassNameAndObject(TempNameValuePair.Name, localLoadDBConfigurationProcess(CStr(TempNameValuePair.Value)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, eds)

                    Case "SetDB_Parameter_Values"

                        ' Value must be an Object array with at least five elements. A shorter
                        ' array raises an index exception, which the Catch logs, and no response
                        ' is stored for this Id.
                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localSetDB_Parameter_ValuesProcess(Values(0), Values(1), Values(2), Values(3), Values(4)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    ' Names are matched exactly. This case and "SetDB_Parameter_Value" below call
                    ' different methods with the same four-argument shape.
                    Case "localSetDB_Parameter_Value"

                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localSetDB_Parameter_ValueProcess(Values(0), Values(1), Values(2), Values(3)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localAddDataLoggingField"

                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim fields As New ClassNameAndObject(TempNameValuePair.Name, localAddDataLoggingFieldProcess(Values(0), Values(1), Values(2), Values(3), Values(4)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, fields)

                    Case "localAddDataLoggingFields"

                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim fields As New ClassNameAndObject(TempNameValuePair.Name, localAddDataLoggingFieldsProcess(Values(0), Values(1), Values(2), Values(3), Values(4)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, fields)

                    Case "localAddDataLoggingTagAlias"

                        ' Needs three elements.
                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim fields As New ClassNameAndObject(TempNameValuePair.Name, localAddDataLoggingTagAliasProcess(Values(0), Values(1), Values(2)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, fields)

                    Case "localAddDataLoggingTagAliases"

                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localAddDataLoggingTagAliasesProcess(Values(0), Values(1), Values(2)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "SetDB_Parameter_Value"

                        ' The third element must be a ClassDB, or CType throws and the request is
                        ' logged as failed.
                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, SetDB_Parameter_ValueProcess(Values(0), Values(1), CType(Values(2), ClassDB), Values(3)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localGetDataLogProperties"

                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localGetDataLogPropertiesProcess(Values(0), Values(1), Values(2), Values(3)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localCSVImportDBs"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localCSVImportDBsProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localGetCSVDBStrings"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localGetCSVDBStringsProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localGetCSVDBStringsWithFields"

                        ' Only the first two elements are read.
                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localGetCSVDBStringsWithFieldsProcess(Values(0), Values(1)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localCSVImportDBsWithFields"

                        Dim Values As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localCSVImportDBsWithFieldsProcess(Values(0), Values(1), Values(2)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                        'Data Trends Config Work Queues 

                    Case "RequestHistoryWithJustTagNames"

                        ' Needs ten elements; the first three are converted with CStr. The Id is
                        ' not used, and nothing is added to the response dictionary for this Name.
                        Dim TempObj As Object() = TempNameValuePair.Value

                        'Make the function call
                        OASTrends.RequestHistoryWithJustTagNamesProcess(CStr(TempObj(0)), CStr(TempObj(1)), CStr(TempObj(2)), TempObj(3), TempObj(4), TempObj(5), TempObj(6), TempObj(7), TempObj(8), TempObj(9))

                        'There is no need to return any values here as the data is being "Sent" not returned

                    Case "GetHistoryTagNames_FromTagPath"

                        ' Only the first two elements are read; any extra ones are ignored.
                        Dim TempObj As Object() = TempNameValuePair.Value

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, OASTrends.GetHistoryTagNames_FromTagPathProcess(TempObj(0), TempObj(1)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localAddDB"
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localAddDBProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localRemoveDB"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localRemoveDBProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localRemoveDBs"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localRemoveDBsProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    ' Value is ignored; only Name and Id matter for this request.
                    Case "localGetDBNames"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localGetDBNamesProcess(), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localOneClickDatabase"

                        ' Needs five elements.
                        Dim TempObj As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localOneClickDatabaseProcess(TempObj(0), TempObj(1), TempObj(2), TempObj(3), TempObj(4)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localGetDB_Parameter_Value"

                        ' Needs two elements.
                        Dim TempObjects As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim fields As New ClassNameAndObject(TempNameValuePair.Name, localGetDB_Parameter_ValueProcess(TempObjects(0), TempObjects(1)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, fields)

                    Case "localGetDB_Parameter_Values"

                        'Collect the GetDBPV Vars
                        Dim TempObj As Object() = TempNameValuePair.Value
                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, localGetDB_Parameter_ValuesProcess(TempObj(0), TempObj(1), TempObj(2), TempObj(3)), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localGetHistoryTagNames"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, OASTrends.localGetHistoryTagNamesProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localGetHistoryTagNamesFromTagName"

                        'Make the function call
                        Dim bob As New ClassNameAndObject(TempNameValuePair.Name, OASTrends.localGetHistoryTagNamesFromTagNameProcess(TempNameValuePair.Value), TempNameValuePair.Id)

                        'Done processing, add the Id and response to response dictionary
                        m_DBConfigResponses.Add(TempNameValuePair.Id, bob)

                    Case "localSyncHistoryChartDataWithStrings"

                        ' Needs twelve elements. Like the other sending calls, it leaves no entry
                        ' under the Id.
                        Dim TempObj As Object() = TempNameValuePair.Value
                        'Make the function call
                        OASTrends.localSyncHistoryChartDataWithStringsProcess(TempObj(0), TempObj(1), TempObj(2), TempObj(3), TempObj(4), TempObj(5), TempObj(6), TempObj(7), TempObj(8), TempObj(9), TempObj(10), TempObj(11))

                        'There is no need to return any values here as the data is being "Sent" not returned

                    Case "localSyncHistoryChartDataReturnAllData"

                        Dim TempObj As Object() = TempNameValuePair.Value
                        'Make the function call
                        OASTrends.localSyncHistoryChartDataReturnAllDataProcess(TempObj(0), TempObj(1), TempObj(2), TempObj(3), TempObj(4), TempObj(5), TempObj(6), TempObj(7), TempObj(8), TempObj(9), TempObj(10), TempObj(11))

                        'There is no need to return any values here as the data is being "Sent" not returned

                    Case "GetDataLoggingData"

                        ' Needs six elements and stores no response.
                        Dim TempObj As Object() = TempNameValuePair.Value
                        'Make the function call
                        OASTrends.localGetDataLoggingData(TempObj(0), TempObj(1), TempObj(2), TempObj(3), TempObj(4), TempObj(5))

                    Case "HistoryChartDataWithCustomFields"

                        ' Needs three elements and stores no response.
                        Dim TempObj As Object() = TempNameValuePair.Value
                        'Make the function call
                        OASTrends.HistoryChartDataWithCustomFieldsProcess(TempObj(0), TempObj(1), TempObj(2))

                End Select

                ' The recovery message is logged once, on the first item after a failure that
                ' finishes without an exception. A Name that matches no Case also counts, since it
                ' falls through the Select silently and stores nothing.
                If m_SystemErrorDataLog01 = True Then
                    m_SystemErrorDataLog01 = False
                    OASLogs.LogSystemError(0, False, "DataLog", TempNameValuePair.Name, "ProcessDBConfigs - 001", 1, "ProcessDBConfigs OK", False, False, "")
                End If

            Catch ex As Exception
                ' The failure is logged with the request Name and stack frame, and the flag is set
                ' so the next success logs a recovery.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", TempNameValuePair.Name, "ProcessDBConfigs - 001", 1, "ProcessDBConfigs Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorDataLog01 = True
            End Try

        Next

    End Sub

End Class
