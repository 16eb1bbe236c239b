' Reacts to incoming values of two control tags on a parameter: one switches driver interface
' communication on or off, and the other triggers a reset of quality statistics. Both paths act
' only when their feature is enabled with a non-empty tag name and the incoming tag quality is
' good. The enable-comm path records each state change in the shared
' DriverInterfaceTagsToAdd_Hashtable, keyed by the full parameter path and updated under a lock,
' as a pending add or remove request. Exceptions are caught and logged only when error logging is
' on.
Imports System.Runtime.Serialization
Imports System.Text

Partial Friend Class ClassParameter
    Implements ISerializable


#Region "Enable Communication by Tag"

    Friend Sub UpdateDriverInterfaceEnableComm(Value As Object, TimeStamp As DateTime, TagQuality As Boolean)
        If Not m_ParameterDriverInterfaceTag Is Nothing Then
            If m_ParameterDriverInterfaceTag.m_EnableComm AndAlso m_ParameterDriverInterfaceTag.m_EnableCommTag <> "" Then
                Try
                    If TagQuality Then
                        'Update Enable Communication based on Tag
                        Dim TraceEnableDriverInterface As Boolean = False
                        ' The builder stays Nothing unless Modbus transaction logging is on, which
                        ' is why every append below is guarded by TraceEnableDriverInterface.
                        Dim sbTraceEnableDriverInterface As StringBuilder
                        If OASLogs.m_LogTransactionsModbus Then
                            sbTraceEnableDriverInterface = New StringBuilder()
                            TraceEnableDriverInterface = True
                        End If
                        ' This string is both the hashtable key and the tag to remove; for
                        ' example, path "Pump1" with parameter type "Value" gives "Pump1.Value".
                        Dim EnableCommTagFull As String = FullTagPath & "." & m_ParameterType
                        If TraceEnableDriverInterface Then
                            sbTraceEnableDriverInterface.AppendLine("UpdateDriverInterfaceEnableComm:")
                            sbTraceEnableDriverInterface.Append("Tag: ")
                            sbTraceEnableDriverInterface.AppendLine(EnableCommTagFull)
                        End If
                        ' The old state is captured before conversion so that a change can be
                        ' detected. If CBool throws, for example on a non-numeric string, the
                        ' empty Catch leaves EnableDriverInterfaceComm unchanged, and nothing is
                        ' queued.
                        Dim PreviousState As Boolean = EnableDriverInterfaceComm
                        Try
                            EnableDriverInterfaceComm = CBool(Value)
                            If TraceEnableDriverInterface Then
                                sbTraceEnableDriverInterface.Append("EnableDriverInterfaceComm: ")
                                sbTraceEnableDriverInterface.AppendLine(EnableDriverInterfaceComm.ToString)
                                sbTraceEnableDriverInterface.Append("PreviousState: ")
                                sbTraceEnableDriverInterface.AppendLine(PreviousState.ToString)
                                sbTraceEnableDriverInterface.Append("NeedToKeepOnScanDriverInterface: ")
                                sbTraceEnableDriverInterface.AppendLine(NeedToKeepOnScanDriverInterface().ToString)
                            End If
                        Catch ex As Exception

                        End Try
                        ' Only a real transition touches the table, so repeated true or repeated
                        ' false values leave it alone.
                        If PreviousState <> EnableDriverInterfaceComm Then
                            SyncLock DriverInterfaceTagsToAdd_Hashtable
                                Dim EnableTag As ClassTagEnableDisable
                                ' An existing entry for the same key is reused, so the latest
                                ' request overwrites the earlier one instead of adding a duplicate
                                ' key, which Hashtable.Add would reject.
                                If DriverInterfaceTagsToAdd_Hashtable.ContainsKey(EnableCommTagFull) Then
                                    EnableTag = DriverInterfaceTagsToAdd_Hashtable(EnableCommTagFull)
                                Else
                                    EnableTag = New ClassTagEnableDisable()
                                    DriverInterfaceTagsToAdd_Hashtable.Add(EnableCommTagFull, EnableTag)
                                End If
                                If EnableDriverInterfaceComm Then
                                    'add tag
                                    EnableTag.TagToAddGroupParam = New ClassTagReferenceGroupAndParameter(m_ParentTag.Name, m_ParentTag.ReferencePath, m_ParameterType)
                                Else
                                    'remove tag
                                    EnableTag.TagToRemove = EnableCommTagFull
                                End If
                                ' Enable tells which request applies, add or remove, because a
                                ' reused entry may still hold the other field from an earlier
                                ' change.
                                EnableTag.Enable = EnableDriverInterfaceComm
                                If TraceEnableDriverInterface Then
                                    sbTraceEnableDriverInterface.AppendLine("Enable: " & EnableDriverInterfaceComm.ToString)
                                End If
                            End SyncLock
                        End If
                        ' Once tracing is on, Length is always above zero, because the header
                        ' lines are appended first.
                        If TraceEnableDriverInterface AndAlso sbTraceEnableDriverInterface.Length > 0 Then
                            OASLogs.LogCustom("EnableComm-Tags", sbTraceEnableDriverInterface.ToString)
                        End If
                    End If
                Catch ex As Exception
                    If OASLogs.m_LogErrors Then
                        OASLogs.LogError("ClassParameter: UpdateDriverInterfaceEnableComm: Main Exception: " & ex.Message)
                    End If
                End Try
            End If
        End If
    End Sub
#End Region

#Region "Quality Stats Reset By Tag"
    Friend Sub UpdateQualityStatsReset(Value As Object, TimeStamp As DateTime, TagQuality As Boolean)
        If m_QualityStatsResetByTag AndAlso m_QualityStatsResetTag <> "" Then
            Try
                If TagQuality Then
                    ' Only true triggers a reset and false is ignored, so every good-quality true
                    ' value resets the statistics again, not just a change from false to true.
                    If CBool(Value) Then
                        ResetQualityStats()
                    End If
                End If
            Catch ex As Exception
                ' A value that CBool cannot convert, or an exception from ResetQualityStats, lands
                ' here and is logged only when error logging is enabled.
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("ClassParameter: UpdateCommReset: Main Exception: " & ex.Message)
                End If
            End Try
        End If
    End Sub
#End Region

End Class
