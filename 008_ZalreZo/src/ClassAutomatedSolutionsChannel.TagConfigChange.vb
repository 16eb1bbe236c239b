Option Explicit On
Option Strict On

Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Partial Public Class ClassAutomatedSolutionsChannel
    Implements IDriverChannel

#Region "Class Variables"

#End Region

#Region "Channel Interface Sub"

    Friend Sub TagConfigChange(ByVal DevicesForTagsKeys As String(), ByVal DevicesForTagsValues As ClassDriverInterfaceTagAndDelegate())

        ' MyLogString exists only when logging is on. Every use of it is guarded by this flag.
        Dim LogTransactions As Boolean = False
        Dim MyLogString As System.Text.StringBuilder

        If OASLogs.m_LogTransactionsABandSiemens Then

            LogTransactions = True
            MyLogString = New System.Text.StringBuilder
            MyLogString.AppendLine("TagConfigChange:")

        End If

        Try

            'Check if the channel was shut down, if yes then re-enable it.
            If m_HasBeenShutdown Then

                m_HasBeenShutdown = False

                'Resume polling and apply setting changes on the next read.
                If PollingList.Count = 0 AndAlso m_DriverInterfaceParameterHaveBeenSetOnce Then

                    m_DriverInterfaceParameterHasChanged = True

                End If

            End If

            'All tags are passed to this function through DevicesForTagsKeys and DevicesForTagsValues. Both arrays are of the same length with each item
            'representing 1 tag.

            'Clear the polling list and set a flag for updating the list the next time the polling thread cycles.

            SyncLock PollingList

                ' The list is cleared and rebuilt inside one lock on PollingList. Code locking the
                ' same object sees either the old list or the finished new one, never a partial
                ' one.
                PollingList.Clear()

                'Go through the tag list and add each tag to the polling list

                For x = 0 To DevicesForTagsKeys.GetLength(0) - 1

                    'FullTagPath is the fully resolved database item path. It is unique for each item in the database.
                    Dim FullTagKey As String = DevicesForTagsKeys(x)

                    Dim DriverInterfaceTagAndDelegate As ClassDriverInterfaceTagAndDelegate = DevicesForTagsValues(x)

                    Dim currentDictionary As Dictionary(Of String, Object) 'Addresses for one device in the polling list
                    Dim currentList As List(Of Object) 'Update delegates for one address
                    Dim UpdateDelegate As ClassDriverInterfaceABLogixRuntimeAddressUpdate

                    ' Tags from any other data source are skipped without logging.
                    Select Case DriverInterfaceTagAndDelegate.DataSource
                        Case ClassParameter.ParameterSourceType.ABLogix, ClassParameter.ParameterSourceType.ABClassic, ClassParameter.ParameterSourceType.Siemens

                            Dim PointerItem As String = CStr(DriverInterfaceTagAndDelegate.DriverInterfaceData(2))
                            ' The controller address is parsed as a number and keyed by CStr of
                            ' that Double. So "5" and "5.0" both land under key "5" and share one
                            ' group.
                            Dim IPAddress As Double = CDbl(DriverInterfaceTagAndDelegate.DriverInterfaceData(3))

                            Dim Blocksize As Integer = 0
                            Dim Length As Integer = 1
                            Dim DataType As ClassOASProperties.DataTypeTypes

                            ' The DriverInterfaceData layout differs by source. Siemens has block
                            ' size at 4, length at 5 and data type at 6. AB has length at 4 and
                            ' data type at 5, and its block size stays 0.
                            If DriverInterfaceTagAndDelegate.DataSource = ClassParameter.ParameterSourceType.Siemens Then
                                Blocksize = CInt(DriverInterfaceTagAndDelegate.DriverInterfaceData(4))
                                Length = CInt(DriverInterfaceTagAndDelegate.DriverInterfaceData(5))
                                DataType = CType(CInt(DriverInterfaceTagAndDelegate.DriverInterfaceData(6)), ClassOASProperties.DataTypeTypes)
                            Else
                                Length = CInt(DriverInterfaceTagAndDelegate.DriverInterfaceData(4))
                                DataType = CType(CInt(DriverInterfaceTagAndDelegate.DriverInterfaceData(5)), ClassOASProperties.DataTypeTypes)
                            End If


                            ' PollingList maps address to a dictionary of pointer items. Each
                            ' pointer item holds a list of update objects. Tags with the same
                            ' address and pointer share one list entry.
                            If PollingList.ContainsKey(CStr(IPAddress)) Then

                                currentDictionary = CType(PollingList(CStr(IPAddress)), Dictionary(Of String, Object))
                            Else

                                currentDictionary = New Dictionary(Of String, Object)
                                PollingList.Add(CStr(IPAddress), currentDictionary)

                            End If

                            If currentDictionary.ContainsKey(PointerItem) Then

                                currentList = CType(currentDictionary(PointerItem), List(Of Object))

                            Else

                                currentList = New List(Of Object)
                                currentDictionary.Add(PointerItem, currentList)

                            End If

                            UpdateDelegate = New ClassDriverInterfaceABLogixRuntimeAddressUpdate(DriverInterfaceTagAndDelegate.DriverInterface, PointerItem,
                               CInt(DriverInterfaceTagAndDelegate.DriverInterfaceData(1)), Blocksize, Length, DriverInterfaceTagAndDelegate.FullTagPath, CInt(DataType))
                            UpdateDelegate.UpdateDelegate = DriverInterfaceTagAndDelegate.DelegateForValueUpdate
                            currentList.Add(UpdateDelegate)

                            If LogTransactions Then

                                MyLogString.Append(" FullTagPath: " & DriverInterfaceTagAndDelegate.FullTagPath & " Address: " & PointerItem)

                            End If

                            ' The key is the tag path joined directly to the address, and this
                            ' method never removes entries. A pair therefore gets its initial bad
                            ' quality only the first time it is seen. It gets none when it
                            ' reappears after a later config change.
                            If Not m_TagsAndAddressesThatHaveBeenAddedBefore.ContainsKey(DriverInterfaceTagAndDelegate.FullTagPath & PointerItem) Then

                                m_TagsAndAddressesThatHaveBeenAddedBefore.Add(DriverInterfaceTagAndDelegate.FullTagPath & PointerItem, PointerItem)

                                'This is a new address so we need to post an initial bad quality value for it.
                                UpdateDelegate.UpdateValue(Nothing, Date.Now, False)

                                If LogTransactions Then

                                    MyLogString.AppendLine(" Setting Tag to bad quality on initial change.")

                                End If

                            Else

                                If LogTransactions Then

                                    MyLogString.AppendLine("")

                                End If

                            End If

                    End Select
                Next

            End SyncLock

            ' Set only when the whole rebuild succeeded, and even when no tag matched. If an
            ' exception hits mid-loop, the partly rebuilt list stays and this flag is not set.
            m_TagsHaveChanged = True

            'ETAB System error handler - make sure we reset the error condition.
            If m_SystemErrorABConfig02 Then
                    m_SystemErrorABConfig02 = False
                    'Clear any existing error conditions in the system.
                    OASLogs.LogSystemError(0, False, "DriverInterface", m_Name, "Configuration - 002", CByte(2), "Channel: TagConfigChange: OK",
                                                 False, False, "")
                    If ModuleCommon.IncludeOPCErrorsInAlarms Then
                        Dim Alarm As ClassAlarmToProcess
                        ' The alarm time follows the service's UTC setting.
                        If ModuleCommon.TimeStampIsUTC Then
                            Alarm = New ClassAlarmToProcess(m_Name + "_Configuration-002", "OPC", "Communications", 0, m_Name + " Channel: TagConfigChange: OK", False, 0, Date.UtcNow, 0, False, True)
                        Else
                            Alarm = New ClassAlarmToProcess(m_Name + "_Configuration-002", "OPC", "Communications", 0, m_Name + " Channel: TagConfigChange: OK", False, 0, Date.Now, 0, False, True)
                        End If

                        'Actually send the alarm to Alarm Manager

                        SyncLock OASAlarms.AlarmsToProcessQueue

                            OASAlarms.AlarmsToProcessQueue.Enqueue(Alarm)

                        End SyncLock

                    End If

                End If
        Catch ex As Exception

            ' The error is edge-triggered. Repeated failures log and alarm once, until a
            ' successful rebuild clears it.
            If Not m_SystemErrorABConfig02 Then

                m_SystemErrorABConfig02 = True

                'ETAB System error handler - if there is a system error condition within the driver that disables the driver partially or fully then post it here.
                'This needs to be done for each type of error. Include an error code for each error potential condition.
                OASLogs.LogSystemErrorWithStack(0, True, "DriverInterface", m_Name, "Configuration - 002", CByte(2), "Channel: TagConfigChange: Exception: " & ex.Message,
                                             False, False, "", New StackFrame(0, True))
                If ModuleCommon.IncludeOPCErrorsInAlarms Then
                    Dim Alarm As ClassAlarmToProcess
                    If ModuleCommon.TimeStampIsUTC Then
                        Alarm = New ClassAlarmToProcess(m_Name + "_Configuration-002", "OPC", "Communications", 0, m_Name + " Channel: TagConfigChange: Exception: " & ex.Message, True, 0, Date.UtcNow, 0, False, True)
                    Else
                        Alarm = New ClassAlarmToProcess(m_Name + "_Configuration-002", "OPC", "Communications", 0, m_Name + " Channel: TagConfigChange: Exception: " & ex.Message, True, 0, Date.Now, 0, False, True)
                    End If

                    'Actually send the alarm to Alarm Manager

                    SyncLock OASAlarms.AlarmsToProcessQueue

                        OASAlarms.AlarmsToProcessQueue.Enqueue(Alarm)

                    End SyncLock

                End If
            End If
            ' The log is still written after an exception, because that happens after the Try
            ' block.
            If LogTransactions Then

                MyLogString.AppendLine(" *** TagConfigChange: Exception: " & ex.Message)

            End If

        End Try

        If LogTransactions Then

            OASLogs.LogCustomString("Driver-" & m_Name, MyLogString.ToString)

        End If

    End Sub

#End Region

End Class
