' Drains a shared queue of data-route configuration requests, dispatches each one by its name to a
' matching processing routine, and stores the result under the request's Id in a response
' collection. A timer callback drives the cycle. It uses a lock-guarded flag so that runs cannot
' overlap. It then processes the queued requests, lets DataRoutes process its own configs, and,
' when data routing should be running, its values. Each request is handled in its own Try block,
' so one failing request is logged and the rest still run.
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports ZalreZo.OASConstants.ItemNumList
Imports ZalreZo.OASDataRoutesSharedDeclarations
Imports ZalreZo.OASDb
Imports ZalreZo.OASGeneral
Imports ZalreZo.OASLogs
Imports ZalreZo.OASProcessValue
Imports ZalreZo.OASProcessValueConfig
Imports ZalreZo.OASProcessValueProperty
Imports ZalreZo.OASPropertyBags
Imports ZalreZo.OASSettings
Imports ZalreZo.OASVariables
Imports ZalreZo.OASConstants
Imports ZalreZo.OASConstants.ValueQuality
Imports ZalreZo.OASDataRoutes
Imports ZalreZo.OASProperties
Imports ZalreZo.OPCServer.OASOPCServerMain

Partial Friend Class OASDataRoute

#Region "DataRoute Config Management"
    Private Shared Sub ProcessDataRouteConfigs()
        Dim Item As ClassNameAndObject
        Dim Count As Integer
        Dim Items(-1) As ClassNameAndObject

        ' Takes a snapshot of the pending requests and empties the queue (the one object the
        ' callers lock on), so the handlers below run outside the lock.
        SyncLock m_DataRouteConfigQueue
            Count = m_DataRouteConfigQueue.Count

            ' With nothing queued the method leaves here, and Exit Sub inside SyncLock still
            ' releases the lock.
            If Count < 1 Then Exit Sub

            ' Sizing the array to Count makes CopyTo fill it exactly; for example, three queued
            ' requests land in Items(0) to Items(2).
            ReDim Items(Count - 1)
            m_DataRouteConfigQueue.CopyTo(Items, 0)

            ' Clearing inside the same lock as the copy means no request can be added between the
            ' snapshot and the clear and then be dropped.
            m_DataRouteConfigQueue.Clear()
        End SyncLock

        For Cnt = 0 To Count - 1

            ' The Try sits inside the loop, so an exception stops only the current request and the
            ' loop continues with the next one.
            Try
                Item = Items(Cnt)

                ' Names must match exactly, including the "local" prefixes. A name that matches no
                ' case adds no response for its Id.
                Select Case Item.Name
                    Case "SaveDataRoute"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localSaveDataRouteConfigurationProcess(Item.Value), Item.Id)
                        ' Every response reuses the request's Name and Id, which pairs each result
                        ' with the request that produced it.
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "LoadDataRoute"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localLoadDataRouteConfigurationProcess(Item.Value), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "SetDataRoute_Parameter_Values"

                        ' For this case Value must be an Object array of at least five elements,
                        ' passed to the handler by position. A missing element throws and is
                        ' logged by the Catch.
                        Dim ItemValues() As Object = Item.Value
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localSetDataRoute_Parameter_ValuesProcess(ItemValues(0), ItemValues(1), ItemValues(2), ItemValues(3), ItemValues(4)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localSetDataRoute_Parameter_Value"

                        Dim ItemValues() As Object = Item.Value
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localSetDataRoute_Parameter_ValueProcess(ItemValues(0), ItemValues(1), ItemValues(2), ItemValues(3)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "SetDataRoute_Parameter_Value"

                        Dim ItemValues() As Object = Item.Value
                        ' The third element is converted with CType to ClassDataRoute. If it is
                        ' not one, the conversion throws and no response is added for this Id.
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, SetDataRoute_Parameter_ValueProcess(ItemValues(0), ItemValues(1), CType(ItemValues(2), ClassDataRoute), ItemValues(3)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localGetDataRouteProperties"

                        Dim ItemValues() As Object = Item.Value
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localGetDataRoutePropertiesProcess(ItemValues(0), ItemValues(1), ItemValues(2), ItemValues(3)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localCSVImportDataRoutes"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localCSVImportDataRoutesProcess(Item.Value), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localGetCSVDataRouteStrings"

                        ' This handler takes no arguments, so any Value on the request is ignored.
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localGetCSVDataRouteStringsProcess(), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localGetCSVDataRouteStringsWithFields"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localGetCSVDataRouteStringsWithFieldsProcess(Item.Value), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localCSVImportDataRoutesWithFields"

                        Dim ItemValues() As Object = Item.Value
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localCSVImportDataRoutesWithFieldsProcess(ItemValues(0), ItemValues(1), ItemValues(2)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    '------------------------------------------------------------------------------------------------------------

                    Case "localAddDataRoute"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localAddDataRouteProcess(Item.Value), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localRemoveDataRoute"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localRemoveDataRouteProcess(Item.Value), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localRemoveDataRoutes"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localRemoveDataRoutesProcess(Item.Value), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localGetDataRouteNames"

                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localGetDataRouteNamesProcess(), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localGetDataRoute_Parameter_Value"

                        Dim ItemValues() As Object = Item.Value
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localGetDataRoute_Parameter_ValueProcess(ItemValues(0), ItemValues(1)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                    Case "localGetDataRoute_Parameter_Values"

                        Dim ItemValues() As Object = Item.Value
                        Dim ReturnItem As New ClassNameAndObject(Item.Name, localGetDataRoute_Parameter_ValuesProcess(ItemValues(0), ItemValues(1), ItemValues(2), ItemValues(3)), Item.Id)
                        m_DataRouteConfigResponses.Add(Item.Id, ReturnItem)

                End Select

                ' The flag records that an earlier request failed. The first request that succeeds
                ' afterwards logs a single "OK" entry and clears the flag, so a recovery is
                ' reported once and not on every request.
                If m_SystemErrorDataRouteConfig01 Then
                    m_SystemErrorDataRouteConfig01 = False
                    LogSystemError(0, False, "DataRoute", Item.Name, "ProcessDataRouteConfigs - 001", 1, "ProcessDataRouteConfigs OK", False, False, "")
                End If

            Catch ex As Exception
                ' The error is logged with the request name and the current stack frame. Setting
                ' the flag then arms the one-time "OK" log for the next success.
                LogSystemErrorWithStack(0, True, "DataRoute", Item.Name, "ProcessDataRouteConfigs - 001", 1, "ProcessDataRouteConfigs Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorDataRouteConfig01 = True
            End Try
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Guards the check-and-set of m_InProcessDataRouteConfigs so that concurrent timer callbacks
    ''' cannot both start a run.
    ''' </summary>
    Private Shared ReadOnly m_InProcessDataRouteConfigsLock As New Object

    ''' <summary>
    ''' The callback ignores its state argument. Each call runs at most one full cycle.
    ''' </summary>
    Private Shared Sub ProcessDataRouteConfigsForTimer(state As Object)
        SyncLock m_InProcessDataRouteConfigsLock
            ' The check and the set happen together under the lock. A tick that arrives while the
            ' master process is stopped, or while a previous run is still in progress, returns
            ' without doing anything.
            If OASProcess.m_ProcessValuesMasterShouldBeRunning = False OrElse m_InProcessDataRouteConfigs Then Exit Sub

            m_InProcessDataRouteConfigs = True
        End SyncLock

        ' Queued requests are handled first, so changes they make are in place before DataRoutes
        ' processes its configs and then its values.
        ProcessDataRouteConfigs()
        DataRoutes.ProcessConfigs()

        If m_ProcessDataRouteShouldBeRunning Then DataRoutes.ProcessValues(False)

        ' Clearing the flag lets the next timer tick start a new run.
        m_InProcessDataRouteConfigs = False
    End Sub

End Class
