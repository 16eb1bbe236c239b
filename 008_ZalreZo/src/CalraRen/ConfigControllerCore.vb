' Serves tag CSV export and import, the CSV header, system status, node version checks, the
' network node list, host resource figures, and status lists for drivers, data logging, alarm
' logging, data routes, alarm and event OPC servers, alarm notifications and recipes. The CSV and
' system status methods pick a path from networknode and ldc. When both are blank they call the
' local OASTags or ModuleCommon_Status routines. Otherwise they name the same command to
' GetLDCData with a leading integer and an argument array. Backend replies are arrays whose first
' element is "Success" or not, with error text in the second element, and "Invalid Security
' Access" there becomes an unauthorized result or exception. Each status list gives every item its
' own Try, so one item that fails to resolve keeps its default status and the rest of the list is
' still built.
Imports System.Text
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
    Partial Public Class ConfigControllerCore
        ''' <summary>
        ''' Returns the first element of the header reply. On the local path the null-conditional
        ''' index gives Nothing when OASTags returns no array. A missing remote reply raises
        ''' RESTNetworkException instead.
        ''' </summary>
        Private Shared Function CSVHeaderString(Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional includeGroups As Boolean = False) As String
            ' The call stays local only when both networknode and ldc are blank; setting either
            ' one forwards it.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                Dim ret() As Object = OASTags.CSVHeaderString(includeGroups)
                Return DirectCast(ret?(0), String)
            Else
                ' The remote argument array is {3, True} when group columns are wanted and {1}
                ' otherwise, passed to GetLDCData as they stand.
                Dim args() As Object
                If includeGroups Then
                    args = {3, True}
                Else
                    args = {1}
                End If
                Dim ret() As Object = GetLDCData("CSVHeaderString", args, networknode, ldc)
                If ret Is Nothing Then Throw New RESTNetworkException
                Return DirectCast(ret(0), String)
            End If
        End Function
        ''' <summary>
        ''' Builds CSV text whose first line is the header, optionally narrowed to the requested
        ''' columns, followed by each data row from the backend. Every line ends with a newline.
        ''' </summary>
        Public Shared Function ExportCSVTags(session As WebRESTSession, Optional ref As String = "", Optional columns As String = "", Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional groups As Boolean = False, Optional remoteCred As String = Nothing) As String
            Dim columnList() As String = Nothing
            ' Requested columns are split on commas and trimmed, and blank entries are dropped, so
            ' " Name, ,Value " becomes {"Name","Value"}. With no columns given, columnList stays
            ' Nothing and is passed on as such.
            If Not (String.IsNullOrWhiteSpace(columns)) Then
                columnList = columns.Split(","c)
                Dim newList As New List(Of String)
                For Each item In columnList
                    If item.Trim <> "" Then
                        newList.Add(item.Trim)
                    End If
                Next
                columnList = newList.ToArray
            End If

            ' Filter header columns to only those explicitly requested, but
            ' always preserve $group columns so they can be used for folder routing.
            Dim headerString As String = CSVHeaderString(networknode, ldc, groups)
            ' Narrowing runs only when both a header and a column request exist. Output keeps the
            ' header's order, not the request's: header "Name,Value,Desc" with columns "Desc,Name"
            ' gives "Name,Desc".
            If Not (String.IsNullOrWhiteSpace(headerString)) AndAlso Not (String.IsNullOrWhiteSpace(columns)) Then
                Dim filtered As New List(Of String)
                For Each col In headerString.Split(","c)
                    ' A column with a positive group level from ParseGroupColumnLevel is kept even
                    ' when it was not requested.
                    If OASTags.ParseGroupColumnLevel(col) > 0 Then
                        filtered.Add(col)
                    Else
                        For Each req In columnList
                            ' The match is exact and case-sensitive against the untrimmed header
                            ' text, so a header column with surrounding spaces would not match a
                            ' trimmed request.
                            If req = col Then filtered.Add(col) : Exit For
                        Next
                    End If
                Next
                headerString = String.Join(",", filtered.ToArray)
            End If

            Dim ret() As String
            ' The remote call sends an empty user name and uses remoteCred when it is given,
            ' otherwise the session's encrypted password. Both paths pass the same ref, columnList
            ' and groups values.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ret = OASTags.SecureGetCSVTagStringsByGroup(session.Username, session.CryptPassword, ref, columnList, True, groups)
            Else
                ret = GetLDCData("SecureGetCSVTagStringsByGroup", {3, "", If(remoteCred, session.CryptPassword), ref, columnList, groups}, networknode, ldc)
            End If
            ' A null or empty reply is reported as a network failure, not as an empty export.
            If ret Is Nothing OrElse ret.Length < 1 Then Throw New RESTNetworkException

            ' On success, element 0 is the status marker. The loop skips every element equal to
            ' "Success" and writes the others as rows beneath the header.
            If ret(0) = "Success" Then
                Dim res As New StringBuilder
                res.AppendLine(headerString)
                For x As Integer = 0 To ret.Length - 1
                    If ret(x) <> "Success" Then
                        res.AppendLine(ret(x))
                    End If
                Next
                Return res.ToString
            Else
                ' On failure, a security message becomes UnauthorizedAccessException. "no Tags to
                ' Export" is not an error: it returns the header plus a newline, or an empty
                ' string when there is no header. Any other text is raised as an
                ' ApplicationException.
                If ret(1).Contains("Invalid Security Access") Then Throw New UnauthorizedAccessException
                If ret(1).Contains("no Tags to Export") Then
                    Return If(String.IsNullOrWhiteSpace(headerString), "", headerString & Environment.NewLine)
                Else
                    Throw New ApplicationException(ret(1))
                End If
            End If
        End Function
        ''' <summary>
        ''' Reads the uploaded CSV as text, splits it into lines and sends them to the local or
        ''' remote import. It returns a Response object with status "OK" or "ERROR" and the backend
        ''' messages.
        ''' </summary>
        Public Shared Function ImportCSVTags(session As WebRESTSession, tags As IO.Stream, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As IActionResult
            '"SecureCSVImport" '<wcf action="POST secure" path="/ImportCSVTags" cmd="SecureCSVImportTags" parameters="Force all defined information to be imported. ### only tags that are in both the database and CSV will be updated, others will be flagged as Tags Being Deleted. $$ new tags will be added ### The CSV file for import can be generated based on the present system configuration of tags" contenttype="text/csv" form="file" value="tagcsv" />
            Dim tagsStr As IO.StreamReader = New IO.StreamReader(tags)
            Dim tagsdata As String = tagsStr.ReadToEnd
            ' Closing the StreamReader also closes the stream passed in, so callers must not read
            ' tags afterwards.
            tagsStr.Close()
            ' CRLF is listed before the single characters so a Windows line break counts as one
            ' separator. RemoveEmptyEntries discards blank lines, so they never reach the import.
            Dim lines() As String = tagsdata.Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

            Dim ret() As String
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ret = OASTags.SecureCSVImport(session.Username, session.CryptPassword, lines)
            Else
                ' The remote path sends an empty user name, a leading 1, and remoteCred or the
                ' session password.
                ret = GetLDCData("SecureCSVImport", {1, "", If(remoteCred, session.CryptPassword), lines}, networknode, ldc)
            End If
            ' At least two elements are required, so a reply holding only the status element is
            ' treated as a network failure.
            If ret Is Nothing OrElse ret.Length < 2 Then Throw New RESTNetworkException

            Dim retMsgs As New List(Of String)
            ' Status follows element 0, and on success the messages are elements 1 onward; for
            ' example {"Success","Added 3","Updated 2"} gives status "OK" with two messages.
            Dim res As New Response With {.status = If(ret(0) = "Success", "OK", "ERROR"), .messages = retMsgs}
            If ret(0) = "Success" Then
                If ret.Length > 1 Then
                    For x As Integer = 1 To ret.Length - 1
                        retMsgs.Add(ret(x))
                    Next
                    res.messages = retMsgs
                End If
            Else
                ' Unlike export, a security failure here returns a 401 result instead of throwing.
                If ret(1).Contains("Invalid Security Access") Then Return New UnauthorizedResult
                res.status = "ERROR"
                ' On failure only the second element is reported, and any further elements are
                ' dropped.
                res.messages = New List(Of String)({ret(1)})
            End If
            Return New ObjectResult(res)
        End Function
        ''' <summary>
        ''' Returns the header without group columns. A blank header comes back as Nothing, not as
        ''' an empty string.
        ''' </summary>
        Public Shared Function GetCSVTagHeader(Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String
            '<wcf action="GET" path="/GetCSVTagheader" cmd="GetCSVTagheader" explanation="Get the header for a export/import of tags in a standard OAS format. If using a $#$ value for a group navigation, you can add any value between the $ and # but the standard format is $1#$2#$3" contenttype="text/csv" value="CSVHeaderString" />
            Dim res As String = CSVHeaderString(networknode, ldc)
            If String.IsNullOrWhiteSpace(res) Then Return Nothing
            Return res
        End Function
        ''' <summary>
        ''' Returns the status lines joined into one string, each followed by a newline. The remote
        ''' path always uses the session password and has no remoteCred override.
        ''' </summary>
        Public Shared Function GetSystemStatus(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String

            Dim ret() As String
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The local call passes the fixed arguments 1 and 1 to SecureGetSystemStatus.
                ret = ModuleCommon_Status.SecureGetSystemStatus(session.Username, session.CryptPassword, 1, 1)
            Else
                ' The remote reply is expected as {status, payload}, where the payload holds the
                ' status lines.
                Dim lcdRet() As Object = GetLDCData("SecureGetOPCSystemsObject", {1, "", session.CryptPassword, "GetSystemStatus"}, networknode, ldc)
                If lcdRet Is Nothing OrElse lcdRet.Length < 2 Then Throw New RESTNetworkException
                ' A failed remote reply raises UnauthorizedAccessException for the security
                ' message. Otherwise it raises an ApplicationException carrying the error text, or
                ' an empty message when element 1 is not a string.
                If CStr(lcdRet(0)) <> "Success" Then
                    Dim errStr As String = TryCast(lcdRet(1), String)
                    If Not (errStr Is Nothing) AndAlso errStr.Contains("Invalid Security Access") Then Throw New UnauthorizedAccessException
                    Throw New ApplicationException(If(errStr, ""))
                End If
                ' The payload may arrive as String() or Object(). Object elements are converted
                ' with ToString and Nothing becomes "". Any other type leaves ret as Nothing,
                ' which the next check reports as a network failure.
                ret = TryCast(lcdRet(1), String())
                If ret Is Nothing Then
                    Dim objRet As Object() = TryCast(lcdRet(1), Object())
                    If Not (objRet Is Nothing) Then ret = objRet.Select(Function(o) If(o Is Nothing, "", o.ToString)).ToArray
                End If
            End If

            If ret Is Nothing OrElse ret.Length < 1 Then Throw New RESTNetworkException
            ' Only the first line is checked for the security message; other text is returned as
            ' ordinary status lines.
            If ret(0).Contains("Invalid Security Access") Then Throw New UnauthorizedAccessException
            Dim retString As New StringBuilder
            For Each item In ret
                retString.AppendLine(item)
            Next
            Return retString.ToString
        End Function
        ''' <summary>
        ''' Reports whether a node answers and its OASVersion, where reachable means a version of at
        ''' least 1. A blank node gives 400 Bad Request.
        ''' </summary>
        Public Shared Function GetNodeVersion(node As String) As IActionResult
            '<wcf action="GET" path="/NodeVersion/{node}" cmd="GetNodeVersion" contenttype="text/plain" form="query" value="GetNodeVersion" />
            If String.IsNullOrWhiteSpace(node) Then
                Return New BadRequestObjectResult(New With {.status = "Error", .message = "node is required"})
            Else
                Try
                    Dim wcf As BrilaRel.IOPCWCF = GetWCFZalreZo(node.Trim, "", True)
                    If wcf Is Nothing Then
                        ' A missing channel and any exception both give reachable False with
                        ' version 0, so callers cannot tell the two apart.
                        Return New OkObjectResult(New With {.reachable = False, .version = 0})
                    Else
                        Return New OkObjectResult(New With {.reachable = (wcf.OASVersion >= 1), .version = wcf.OASVersion})
                    End If
                Catch ex As Exception
                    Return New OkObjectResult(New With {.reachable = False, .version = 0})
                End Try

            End If
        End Function
        ''' <summary>
        ''' Without a session or user name this returns 200 with an empty node list. Any exception
        ''' is swallowed, so the list may be partial.
        ''' </summary>
        Public Shared Function GetNetworkNodes(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/NetworkNodes" cmd="GetNetworkNodes" explanation="Get a list of Network Nodes" contenttype="text/xml" form="xml" value="strings" />
            Dim results As New List(Of String)
            Try
                If Not session Is Nothing AndAlso session.Username <> "" Then
                    ' Try to get the host list
                    Dim dbRet() As String = OASNetwork.SecureReturnHosts(session.Username, session.CryptPassword)
                    ' Element 0 of the host reply is the status marker, so host names start at
                    ' index 1. Blank names are skipped, but duplicates are kept.
                    If dbRet IsNot Nothing AndAlso dbRet.Length > 0 AndAlso dbRet(0) = "Success" Then
                        For x As Integer = 1 To dbRet.Length - 1
                            If Not String.IsNullOrWhiteSpace(dbRet(x)) Then results.Add(dbRet(x))
                        Next
                    End If

                    ' Fallback to the browsed network nodes
                    If results.Count = 0 AndAlso OASNetwork.BrowseNetworkNodes IsNot Nothing Then
                        ' Browsed nodes are used only when the configured host list produced no
                        ' names.
                        For Each node In OASNetwork.BrowseNetworkNodes
                            If Not String.IsNullOrWhiteSpace(node) Then results.Add(node)
                        Next
                    End If
                End If
            Catch ex As Exception
            End Try
            Return New OkObjectResult(New With {.nodes = results})
        End Function
        Public Shared Function GetDriverStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/DriverStatus" cmd="GetDriverStatus" explanation="Get a list of the status of all the drivers   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="driverstatus" />
            Dim results = GetDriverStatusList(session)
            ' A Nothing list from GetDriverStatusList means no signed-in session, so the result is
            ' 401.
            If results Is Nothing Then Return New UnauthorizedResult
            Return New OkObjectResult(results)
        End Function
        ''' <summary>
        ''' Returns Nothing when there is no session or user name. Otherwise it lists each driver
        ''' with its type, runtime UI status and buffered entry count.
        ''' </summary>
        Public Shared Function GetDriverStatusList(session As WebRESTSession) As List(Of Object)
            If session Is Nothing OrElse session.Username = "" Then Return Nothing
            Dim results As New List(Of Object)
            Try
                ' ToList copies the driver values before the loop starts. If that copy or any
                ' later step throws, the outer Catch returns whatever entries were gathered so
                ' far.
                For Each item In DriverInterfaceManager.Instance.m_DriverInterfaces.Values.ToList
                    Dim status As String = "na"
                    Try
                        Dim rt = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(item.Name)
                        ' The status stays "na" when no runtime exists for the driver name or the
                        ' lookup throws.
                        If Not rt Is Nothing Then status = rt.GetUIStatus()
                    Catch
                    End Try
                    ' Report the count of data buffered for this driver
                    Dim bufferedCount As Integer = DriverBufferedCount(item.Name)
                    results.Add(New With {.name = item.Name, .type = item.DriverTypeAsString, .status = status, .bufferedCount = bufferedCount})
                Next
            Catch
            End Try
            Return results
        End Function

        ''' <summary>
        ''' Counts buffered entries for a driver while holding a SyncLock on
        ''' DataBufferFileNamesHashtable itself. It returns 0 when the name is absent, the value is
        ''' not a List(Of Object), or anything throws.
        ''' </summary>
        Private Shared Function DriverBufferedCount(name As String) As Integer
            Try
                SyncLock DataBufferFileNamesHashtable
                    If DataBufferFileNamesHashtable.ContainsKey(name) Then
                        Dim rawList As List(Of Object) = TryCast(DataBufferFileNamesHashtable(name), List(Of Object))
                        If Not rawList Is Nothing Then Return rawList.Count
                    End If
                End SyncLock
            Catch
            End Try
            Return 0
        End Function

        Public Shared Function GetDataLoggingStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/DataLoggingStatus" cmd="GetDataLoggingStatus" explanation="Get a list of the status of the Data Logging   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="datastatus" />
            Dim results = GetDataLoggingStatusList(session)
            ' As with drivers, a Nothing list means no user session.
            If results Is Nothing Then Return New UnauthorizedResult
            Return New OkObjectResult(results)
        End Function
        ''' <summary>
        ''' Returns Nothing without a session. Otherwise each entry holds a database name, its UI
        ''' status ("na" when unresolved) and its GetSFStatus result, or Nothing when unresolved.
        ''' </summary>
        Public Shared Function GetDataLoggingStatusList(session As WebRESTSession) As List(Of Object)
            If session Is Nothing OrElse session.Username = "" Then Return Nothing
            Dim results As New List(Of Object)
            Try
                Dim names() As String = OASDataLog.DBs.GetDBNames
                If Not (names Is Nothing) Then
                    For Each name In names
                        Dim status As String = "na"
                        Dim sfstatus As Object = Nothing
                        Try
                            Dim dbRef As ClassDB = OASDataLog.DBs.GetDB(name)
                            If Not (dbRef Is Nothing) Then
                                status = dbRef.GetUIStatus
                                sfstatus = dbRef.GetSFStatus
                            End If
                        Catch
                        End Try
                        results.Add(New With {.name = name, .status = status, .sf = sfstatus})
                    Next
                End If
            Catch
            End Try
            Return results
        End Function
        ''' <summary>
        ''' Lists each alarm logging database with its UI status, or "na" when it cannot be
        ''' resolved. session must not be Nothing here, because Username is read without a null
        ''' check.
        ''' </summary>
        Public Shared Function GetAlarmLoggingStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/AlarmLoggingStatus" cmd="GetAlarmLoggingStatus" explanation="Get a list of the status of the Alarm Logging   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="alarmstatus" />
            If session.Username = "" Then Return New UnauthorizedResult
            Dim results As New List(Of Object)
            Try
                Dim names() As String = OASAlarmLog.AlarmDBs.GetDBNames
                If Not (names Is Nothing) Then
                    For Each name In names
                        Dim status As String = "na"
                        Try
                            Dim dbRef As ClassAlarmDB = OASAlarmLog.AlarmDBs.GetDB(name)
                            If Not (dbRef Is Nothing) Then
                                status = dbRef.GetUIStatus
                            End If
                        Catch
                        End Try
                        results.Add(New With {.name = name, .status = status})
                    Next
                End If
            Catch
            End Try
            Return New OkObjectResult(results)
        End Function
        ''' <summary>
        ''' Lists each data route with its UI status, defaulting to "na". Like alarm logging, it
        ''' needs a non-null session.
        ''' </summary>
        Public Shared Function GetDataRouteStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/DRStatus" cmd="GetDataRouteStatus" explanation="Get a list of the status of the Data Route   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="drstatus" />
            If session.Username = "" Then Return New UnauthorizedResult
            Dim results As New List(Of Object)
            Try
                Dim names() As String = OASDataRoute.DataRoutes.GetDataRouteNames
                If Not (names Is Nothing) Then
                    For Each name In names
                        Dim status As String = "na"
                        Try
                            Dim drRef As ClassDataRoute = OASDataRoute.DataRoutes.GetDataRoute(name)
                            If Not (drRef Is Nothing) Then
                                status = drRef.GetUIStatus
                            End If
                        Catch
                        End Try
                        results.Add(New With {.name = name, .status = status})
                    Next
                End If
            Catch
            End Try
            Return New OkObjectResult(results)
        End Function
        ''' <summary>
        ''' Collects disk space for each volume plus rounded system and process counters into one
        ''' object.
        ''' </summary>
        Public Shared Function GetSystemInfo(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/SystemInfo" cmd="GetSystemInfo" explanation="Get a list of system information" contenttype="text/xml" form="xml" value="systeminfo" />
            If session.Username = "" Then Return New UnauthorizedResult
            Dim volumes As New List(Of Object)
            Try
                For Each vol In GetVolumeNames()
                    Dim freeBytes As Long = 0
                    Dim totalBytes As Long = 0
                    ' A volume is listed only when TryGetDisk succeeds and the total is positive,
                    ' which keeps the division below from dividing by zero.
                    If TryGetDisk(vol, freeBytes, totalBytes) AndAlso totalBytes > 0 Then
                        ' VB's / operator gives a floating result, so 123456789 free of 500000000
                        ' total gives 24.69, rounded to 24.7.
                        volumes.Add(New With {.volume = vol, .freeBytes = freeBytes, .totalBytes = totalBytes, .freePercent = Math.Round(freeBytes / totalBytes * 100, 1)})
                    End If
                Next
            Catch
            End Try
            ' Percentages are rounded to one decimal, and megabytes and seconds to whole numbers.
            ' Counts are passed through as they are.
            Return New OkObjectResult(New With {
                .cpuPercent = Math.Round(CpuPercent, 1),
                .memoryUsedPercent = Math.Round(MemoryUsedPercent, 1),
                .memoryUsedMB = Math.Round(MemoryUsedMB, 0),
                .memoryTotalMB = Math.Round(MemoryTotalMB, 0),
                .memoryAvailableMB = Math.Round(MemoryAvailableMB, 0),
                .systemUptimeSeconds = Math.Round(SystemUptimeSeconds, 0),
                .processCount = ModuleSystemCounters.ProcessCount,
                .process = New With {
                    .cpuPercent = Math.Round(ProcessCpuPercent, 1),
                    .workingSetMB = Math.Round(WorkingSetMB, 0),
                    .threadCount = ThreadCount,
                    .handleCount = HandleCount,
                    .uptimeSeconds = Math.Round(UptimeSeconds, 0)
                },
                .disks = volumes
            })
        End Function
        ''' <summary>
        ''' Lists alarm and event OPC server names from SecureGetOPCSystemsObject with a status of
        ''' "error", "connected" or "inactive".
        ''' </summary>
        Public Shared Function GetAEOPCStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/AEOPCStatus" cmd="GetAEOPCStatus" explanation="Get a list of the status of the Alarm Event OPC Servers   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="aeopcstatus" />
            If session.Username = "" Then Return New UnauthorizedResult
            Dim results As New List(Of Object)
            Try
                ' Query the server names through SecureGetOPCSystemsObject
                Dim ret() As Object = SecureGetOPCSystemsObject(session.Username, session.CryptPassword, "GetOPCAEServerNames", 1)
                If ret IsNot Nothing AndAlso ret.Length >= 2 AndAlso CStr(ret(0)) = "Success" Then
                    ' DirectCast throws if the payload is not a String(), and the outer Catch then
                    ' returns an empty list.
                    Dim names() As String = DirectCast(ret(1), String())
                    If Not (names Is Nothing) Then
                        For Each name In names
                            Dim status As String = "inactive"
                            Try
                                ' An active system error takes precedence over the connection
                                ' state.
                                If HasActiveSystemError("OPCUAAlarmsAndEvents", name) Then
                                    status = "error"
                                Else
                                    ' AEOPCServers is looked up by the upper-cased name; a missing
                                    ' or disconnected server leaves the status at "inactive".
                                    Dim key As String = name.ToUpper()
                                    If AEOPCServers.ContainsKey(key) Then
                                        Dim aeopcServer As ClassAEOPCServer = TryCast(AEOPCServers(key), ClassAEOPCServer)
                                        If Not (aeopcServer Is Nothing) AndAlso aeopcServer.IsConnected Then
                                            status = "connected"
                                        End If
                                    End If
                                End If
                            Catch
                            End Try
                            results.Add(New With {.name = name, .status = status})
                        Next
                    End If
                End If
            Catch
            End Try
            Return New OkObjectResult(results)
        End Function
        ''' <summary>
        ''' Lists each alarm notification with its UI status, defaulting to "na". It needs a
        ''' non-null session.
        ''' </summary>
        Public Shared Function GetAlarmNotificationStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/AlarmNotificationStatus" cmd="GetAlarmNotificationStatus" explanation="Get a list of the status of the Alarm Notifications   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="alarmstatus" />
            If session.Username = "" Then Return New UnauthorizedResult
            Dim results As New List(Of Object)
            Try
                Dim names() As String = OASAlarmNotification.AlarmNotifications.GetNotificationNames
                If Not (names Is Nothing) Then
                    For Each name In names
                        Dim status As String = "na"
                        Try
                            Dim anRef As ClassAlarmNotification = OASAlarmNotification.AlarmNotifications.GetNotification(name)
                            If Not (anRef Is Nothing) Then
                                status = anRef.GetUIStatus
                            End If
                        Catch
                        End Try
                        results.Add(New With {.name = name, .status = status})
                    Next
                End If
            Catch
            End Try
            Return New OkObjectResult(results)
        End Function
        ''' <summary>
        ''' Lists each recipe with its UI status, defaulting to "na". A failure to read the names
        ''' gives an empty list rather than an error.
        ''' </summary>
        Public Shared Function GetRecipeStatus(session As WebRESTSession) As IActionResult
            '<wcf action="GET" path="/RecipeStatus" cmd="GetRecipeStatus" explanation="Get a list of the status of the Recipes   ### Status can be started, Stopped, Running, Waiting" contenttype="text/xml" form="xml" value="alarmstatus" />
            If session.Username = "" Then Return New UnauthorizedResult
            Dim results As New List(Of Object)
            Try
                Dim names() As String = OASRecipes.Recipes.GetRecipeNames
                If Not (names Is Nothing) Then
                    For Each name In names
                        Dim status As String = "na"
                        Try
                            Dim recRef As ClassRecipe = OASRecipes.Recipes.GetRecipe(name)
                            If Not (recRef Is Nothing) Then
                                status = recRef.GetUIStatus
                            End If
                        Catch
                        End Try
                        results.Add(New With {.name = name, .status = status})
                    Next
                End If
            Catch
            End Try
            Return New OkObjectResult(results)
        End Function
    End Class
End Namespace
