' Maps between the system data-source subtypes and the parameter source types, returns the shared
' parameter string arrays, and resolves dotted tag paths. GetParameterNames takes the lock on the
' shared m_Tags dictionary only to find the tag, then asks that tag for its names outside the
' lock. GetReferenceTagAndParameter splits a dotted path so that the last segment is the
' parameter, the one before it is the short tag, and everything before that is the reference
' group. Both lookup routines catch every exception, log it when logging is on, and hand back
' empty results.
Imports System.Text
Imports AutomatedSolutions.ASCommStd
Imports Newtonsoft.Json.Linq
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.Text.Json.Serialization
Imports DataUtilities

Partial Class OASTags

    ''' <summary>
    ''' Translates each listed system subtype into its matching Sys* parameter source, one case per
    ''' value. Any value without a case falls through to SysCPUPercent, so an unknown subtype reads
    ''' back as CPU percent rather than raising an error. A new subtype must be added here and in
    ''' ParameterSourceToSystemSubType, or a round trip through both will end up at CPU percent.
    ''' </summary>
    Friend Shared Function SystemSubTypeToParameterSource(ByVal subType As ClassFENREVELProperties.DataSourcesSystem) As ClassParameter.ParameterSourceType
        Select Case subType
            Case ClassFENREVELProperties.DataSourcesSystem.CPU_x_Percent
                Return ClassParameter.ParameterSourceType.SysCPUPercent
            Case ClassFENREVELProperties.DataSourcesSystem.WorkingSet_x_MB
                Return ClassParameter.ParameterSourceType.SysWorkingSetMB
            Case ClassFENREVELProperties.DataSourcesSystem.PrivateBytes_x_MB
                Return ClassParameter.ParameterSourceType.SysPrivateBytesMB
            Case ClassFENREVELProperties.DataSourcesSystem.ManagedHeap_x_MB
                Return ClassParameter.ParameterSourceType.SysManagedHeapMB
            Case ClassFENREVELProperties.DataSourcesSystem.Thread_x_Count
                Return ClassParameter.ParameterSourceType.SysThreadCount
            Case ClassFENREVELProperties.DataSourcesSystem.Handle_x_Count
                Return ClassParameter.ParameterSourceType.SysHandleCount
            Case ClassFENREVELProperties.DataSourcesSystem.GC_x_Gen0
                Return ClassParameter.ParameterSourceType.SysGCGen0
            Case ClassFENREVELProperties.DataSourcesSystem.GC_x_Gen1
                Return ClassParameter.ParameterSourceType.SysGCGen1
            Case ClassFENREVELProperties.DataSourcesSystem.GC_x_Gen2
                Return ClassParameter.ParameterSourceType.SysGCGen2
            Case ClassFENREVELProperties.DataSourcesSystem.Uptime_x_Seconds
                Return ClassParameter.ParameterSourceType.SysUptimeSeconds
            Case ClassFENREVELProperties.DataSourcesSystem.Disk_x_Free_x_Percent
                Return ClassParameter.ParameterSourceType.SysDiskFreePercent
            Case ClassFENREVELProperties.DataSourcesSystem.Disk_x_Free_x_Bytes
                Return ClassParameter.ParameterSourceType.SysDiskFreeBytes
            Case ClassFENREVELProperties.DataSourcesSystem.Disk_x_Total_x_Bytes
                Return ClassParameter.ParameterSourceType.SysDiskTotalBytes
            Case ClassFENREVELProperties.DataSourcesSystem.Disk_x_Used_x_Percent
                Return ClassParameter.ParameterSourceType.SysDiskUsedPercent
            Case ClassFENREVELProperties.DataSourcesSystem.Process_x_CPU_x_Percent
                Return ClassParameter.ParameterSourceType.SysProcessCPUPercent
            Case ClassFENREVELProperties.DataSourcesSystem.Memory_x_Used_x_Percent
                Return ClassParameter.ParameterSourceType.SysMemoryUsedPercent
            Case ClassFENREVELProperties.DataSourcesSystem.Memory_x_Used_x_MB
                Return ClassParameter.ParameterSourceType.SysMemoryUsedMB
            Case ClassFENREVELProperties.DataSourcesSystem.Memory_x_Total_x_MB
                Return ClassParameter.ParameterSourceType.SysMemoryTotalMB
            Case ClassFENREVELProperties.DataSourcesSystem.Memory_x_Available_x_MB
                Return ClassParameter.ParameterSourceType.SysMemoryAvailableMB
            ' System_x_Uptime_x_Seconds and Uptime_x_Seconds are separate members with separate
            ' targets (SysSystemUptimeSeconds vs SysUptimeSeconds), so keep the two apart when
            ' editing.
            Case ClassFENREVELProperties.DataSourcesSystem.System_x_Uptime_x_Seconds
                Return ClassParameter.ParameterSourceType.SysSystemUptimeSeconds
            Case ClassFENREVELProperties.DataSourcesSystem.Process_x_Count
                Return ClassParameter.ParameterSourceType.SysProcessCount
            Case ClassFENREVELProperties.DataSourcesSystem.Network_x_Received_x_Kbps
                Return ClassParameter.ParameterSourceType.SysNetworkReceivedKbps
            Case ClassFENREVELProperties.DataSourcesSystem.Network_x_Sent_x_Kbps
                Return ClassParameter.ParameterSourceType.SysNetworkSentKbps
            Case ClassFENREVELProperties.DataSourcesSystem.Network_x_Errors_x_Per_x_Sec
                Return ClassParameter.ParameterSourceType.SysNetworkErrorsPerSec
            Case ClassFENREVELProperties.DataSourcesSystem.Network_x_Available
                Return ClassParameter.ParameterSourceType.SysNetworkAvailable
            Case Else
                Return ClassParameter.ParameterSourceType.SysCPUPercent
        End Select
    End Function

    ''' <summary>
    ''' Reverse of SystemSubTypeToParameterSource for the same set of values. Any source without a
    ''' case, including every non-system source type, returns CPU_x_Percent. For example, passing a
    ''' non-system source and mapping the result back gives SysCPUPercent, not the value that went
    ''' in.
    ''' </summary>
    Friend Shared Function ParameterSourceToSystemSubType(ByVal src As ClassParameter.ParameterSourceType) As ClassFENREVELProperties.DataSourcesSystem
        Select Case src
            Case ClassParameter.ParameterSourceType.SysCPUPercent
                Return ClassFENREVELProperties.DataSourcesSystem.CPU_x_Percent
            Case ClassParameter.ParameterSourceType.SysWorkingSetMB
                Return ClassFENREVELProperties.DataSourcesSystem.WorkingSet_x_MB
            Case ClassParameter.ParameterSourceType.SysPrivateBytesMB
                Return ClassFENREVELProperties.DataSourcesSystem.PrivateBytes_x_MB
            Case ClassParameter.ParameterSourceType.SysManagedHeapMB
                Return ClassFENREVELProperties.DataSourcesSystem.ManagedHeap_x_MB
            Case ClassParameter.ParameterSourceType.SysThreadCount
                Return ClassFENREVELProperties.DataSourcesSystem.Thread_x_Count
            Case ClassParameter.ParameterSourceType.SysHandleCount
                Return ClassFENREVELProperties.DataSourcesSystem.Handle_x_Count
            Case ClassParameter.ParameterSourceType.SysGCGen0
                Return ClassFENREVELProperties.DataSourcesSystem.GC_x_Gen0
            Case ClassParameter.ParameterSourceType.SysGCGen1
                Return ClassFENREVELProperties.DataSourcesSystem.GC_x_Gen1
            Case ClassParameter.ParameterSourceType.SysGCGen2
                Return ClassFENREVELProperties.DataSourcesSystem.GC_x_Gen2
            Case ClassParameter.ParameterSourceType.SysUptimeSeconds
                Return ClassFENREVELProperties.DataSourcesSystem.Uptime_x_Seconds
            Case ClassParameter.ParameterSourceType.SysDiskFreePercent
                Return ClassFENREVELProperties.DataSourcesSystem.Disk_x_Free_x_Percent
            Case ClassParameter.ParameterSourceType.SysDiskFreeBytes
                Return ClassFENREVELProperties.DataSourcesSystem.Disk_x_Free_x_Bytes
            Case ClassParameter.ParameterSourceType.SysDiskTotalBytes
                Return ClassFENREVELProperties.DataSourcesSystem.Disk_x_Total_x_Bytes
            Case ClassParameter.ParameterSourceType.SysDiskUsedPercent
                Return ClassFENREVELProperties.DataSourcesSystem.Disk_x_Used_x_Percent
            Case ClassParameter.ParameterSourceType.SysProcessCPUPercent
                Return ClassFENREVELProperties.DataSourcesSystem.Process_x_CPU_x_Percent
            Case ClassParameter.ParameterSourceType.SysMemoryUsedPercent
                Return ClassFENREVELProperties.DataSourcesSystem.Memory_x_Used_x_Percent
            Case ClassParameter.ParameterSourceType.SysMemoryUsedMB
                Return ClassFENREVELProperties.DataSourcesSystem.Memory_x_Used_x_MB
            Case ClassParameter.ParameterSourceType.SysMemoryTotalMB
                Return ClassFENREVELProperties.DataSourcesSystem.Memory_x_Total_x_MB
            Case ClassParameter.ParameterSourceType.SysMemoryAvailableMB
                Return ClassFENREVELProperties.DataSourcesSystem.Memory_x_Available_x_MB
            Case ClassParameter.ParameterSourceType.SysSystemUptimeSeconds
                Return ClassFENREVELProperties.DataSourcesSystem.System_x_Uptime_x_Seconds
            Case ClassParameter.ParameterSourceType.SysProcessCount
                Return ClassFENREVELProperties.DataSourcesSystem.Process_x_Count
            Case ClassParameter.ParameterSourceType.SysNetworkReceivedKbps
                Return ClassFENREVELProperties.DataSourcesSystem.Network_x_Received_x_Kbps
            Case ClassParameter.ParameterSourceType.SysNetworkSentKbps
                Return ClassFENREVELProperties.DataSourcesSystem.Network_x_Sent_x_Kbps
            Case ClassParameter.ParameterSourceType.SysNetworkErrorsPerSec
                Return ClassFENREVELProperties.DataSourcesSystem.Network_x_Errors_x_Per_x_Sec
            Case ClassParameter.ParameterSourceType.SysNetworkAvailable
                Return ClassFENREVELProperties.DataSourcesSystem.Network_x_Available
            Case Else
                Return ClassFENREVELProperties.DataSourcesSystem.CPU_x_Percent
        End Select
    End Function

    ''' <summary>
    ''' Returns the shared ParametersForLiveData array itself, not a copy, so callers that change an
    ''' element change it for everyone.
    ''' </summary>
    Friend Shared Function GetTag_Parameter_Strings() As String()
        Return ParametersForLiveData
    End Function

    ''' <summary>
    ''' Returns the field as it stands, with no Nothing check. ParameterTypesArrayForTests is the
    ''' variant that calls SetParameterStrings first when the field is still Nothing.
    ''' </summary>
    Friend Shared Function GetTag_ParameterType_Strings() As String()
        Return ParameterTypesArray
    End Function
    Friend Shared Function ParameterTypesArrayForTests() As String()

        ' Fills the shared arrays on first use, so a test can call this without the normal setup
        ' having run.
        If ParameterTypesArray Is Nothing Then
            SetParameterStrings()
        End If

        Return ParameterTypesArray

    End Function

    ''' <summary>
    ''' Gets the Parameter Names for the Selected Tag
    ''' Used when a Tag UnsolicitedData packet is received
    ''' </summary>
    ''' <param name="FullTagPath"></param>
    ''' <returns></returns>
    Friend Shared Function GetParameterNames(ByVal FullTagPath As String) As String()

        ' Any failure, including a Nothing key passed to ContainsKey, is caught below and turns
        ' into an empty array, so callers never see an exception.
        Try

            ' One empty array serves as the result for every "nothing found" path, so callers can
            ' test Length instead of checking for Nothing.
            Dim ReturnArray() As String = {}

            ' Updated to use the Cache which is dictionary base
            Dim ThisTagClass As ClassTag

            'Tag Exists?
            SyncLock m_Tags
                ' The lock covers only the existence check and the fetch. That way the
                ' ContainsKey/indexer pair cannot be split by another thread changing m_Tags
                ' between the two calls.
                If m_Tags.ContainsKey(FullTagPath) Then
                    ThisTagClass = m_Tags(FullTagPath)
                Else
                    ' Returning from inside SyncLock still releases the lock, and an unknown tag
                    ' path simply yields no names.
                    Return ReturnArray

                End If
            End SyncLock

            ' Runs outside the lock, so the tag object can be used here after another thread has
            ' removed it from m_Tags.
            Dim ThisNames() As String = ThisTagClass.GetParameterNames

            If ThisNames Is Nothing Then
                Return ReturnArray
            End If

            ' A non-empty result is the tag's own array, passed through without copying. An empty
            ' one is swapped for the shared empty array.
            If ThisNames.GetLength(0) > 0 Then
                Return ThisNames
            End If

            Return ReturnArray
        Catch ex As Exception
            ' Logging depends on the m_LogErrors flag, but the empty result is returned either
            ' way.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("Tags: GetParameterNames: Main Exception: " & ex.Message)
            Return {}
        End Try

    End Function
    '
    'Calculate ReferenceTag Details and Parameter (if applicable from FullTagPath)
    Friend Shared Sub GetReferenceTagAndParameter(ByVal [FullTagPath] As String, ByRef [FullTagName] As String, ByRef [ReferenceGroup] As String, ByRef [ShortTag] As String, ByRef [Parameter] As String)

        ' Worked example: "A.B.C.D" gives FullTagName "A.B.C", ReferenceGroup "A.B", ShortTag "C"
        ' and Parameter "D". With two parts, "T.P" gives FullTagName "T", ReferenceGroup "",
        ' ShortTag "T" and Parameter "P".
        Try

            Dim sbCalculatedFullTagName As New StringBuilder
            Dim sbCalculatedReferenceGroup As New StringBuilder

            ' StringSplitOptions.None keeps empty segments, so "A..B" has three parts with an
            ' empty middle one. A trailing dot, as in "T.", gives an empty Parameter.
            Dim FullTagNameArray As String() = FullTagPath.Split(".", StringSplitOptions.None)

            'If we have fewer than 2 values in the array, then any further calculations are HMI values
            If FullTagNameArray.GetLength(0) < 2 Then
                ' A path without a dot passes through unchanged as both full name and short tag,
                ' with no group and no parameter.
                FullTagName = FullTagPath
                ReferenceGroup = ""
                ShortTag = FullTagPath
                Parameter = ""
                Exit Sub
            End If

            ' The loop writes ShortTag and Parameter directly through ByRef. FullTagName and
            ' ReferenceGroup are built in StringBuilders and assigned only after the loop
            ' finishes.
            Dim SectionToProcess As Integer
            Dim TotalItemsToProcess As Integer = FullTagNameArray.GetLength(0)
            'Build the Parts we Need
            For SectionToProcess = 0 To TotalItemsToProcess - 1
                ' The last segment is always the parameter and never becomes part of FullTagName,
                ' so FullTagName is the path minus its final ".segment".
                If SectionToProcess = TotalItemsToProcess - 1 Then
                    Parameter = FullTagNameArray(SectionToProcess)
                Else
                    'Calculated Short Tag
                    If SectionToProcess = TotalItemsToProcess - 2 Then ShortTag = FullTagNameArray(SectionToProcess)
                    'Build Name
                    If SectionToProcess > 0 Then
                        ' A separator goes before every segment except the first. The reference
                        ' group gets one only while its own segments continue (index below
                        ' count-2), so it never ends with a dot.
                        sbCalculatedFullTagName.Append(".")
                        If SectionToProcess < TotalItemsToProcess - 2 Then sbCalculatedReferenceGroup.Append(".")
                    End If
                    sbCalculatedFullTagName.Append(FullTagNameArray(SectionToProcess))
                    ' The reference group stops before the short tag. With three parts "G.T.P",
                    ' only index 0 qualifies, giving ReferenceGroup "G".
                    If SectionToProcess < TotalItemsToProcess - 2 Then
                        sbCalculatedReferenceGroup.Append(FullTagNameArray(SectionToProcess))
                    End If
                End If
            Next

            'Final Values Set
            [FullTagName] = sbCalculatedFullTagName.ToString
            [ReferenceGroup] = sbCalculatedReferenceGroup.ToString

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleOPCSystems: GetReferenceTagAndParameter: Main Exception: " & ex.Message)

            ' On failure, for example a Nothing FullTagPath, all four outputs are blanked. This
            ' overwrites any ShortTag or Parameter the loop had already set.
            FullTagName = ""
            ReferenceGroup = ""
            ShortTag = ""
            Parameter = ""

        End Try

    End Sub

End Class
