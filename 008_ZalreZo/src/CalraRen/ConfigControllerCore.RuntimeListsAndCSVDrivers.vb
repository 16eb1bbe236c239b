' Backs the configuration REST endpoints with shared static helpers. They report the last-used
' configuration file for a given type, start and stop the runtime, and fetch lists: remote hosting
' nodes, tag names, trend names and tag parameter names. They also export and import driver
' interfaces as CSV text. Most methods call the local OAS modules when both networknode and ldc
' are blank, and otherwise forward a named call through GetLDCData. Replies are arrays whose first
' element is "Success" on success, or whose second element carries the error text. That text is
' turned into an ObjectResult, an UnauthorizedResult or a thrown exception.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports ToolboxVB

Namespace CalraRen
Partial Public Class ConfigControllerCore

    ''' <summary>
    ''' Reads a static last-used path from the module that matches the type; no remote routing
    ''' happens here. An unrecognised type yields an empty file and path rather than an error. For
    ''' example, "Alarm Log" normalises to "alarmlog" and returns the alarm database file path.
    ''' </summary>
    Public Shared Function GetLastConfigFile(configtype As String) As IActionResult
        Dim filePath As String = ""

        ' Normalize the input so both "alarm log" and "alarmlog" work.
        Select Case (If(configtype, "")).ToLower.Replace(" ", "")
            ' The "drivers" type shares the tag configuration path.
            Case "tags", "tag", "drivers"
                filePath = OASTags.m_LastUsedTagConfigurationFilePath
            Case "datalog", "datalogging"
                filePath = OASDataLog.m_LastUsedDBConfigurationFilePath
            Case "alarmlog", "alarmlogging"
                filePath = OASAlarmLog.m_LastUsedAlarmDBConfigurationFilePath
            Case "alarmnotification"
                filePath = OASAlarmNotification.m_LastUsedAlarmNotificationConfigurationFilePath
            Case "recipe", "recipes"
                filePath = OASRecipes.m_LastUsedRecipeConfigurationFilePath
            Case "dataroute"
                filePath = OASDataRoute.m_LastUsedDataRouteConfigurationFilePath
            Case "report", "reports"
                filePath = OASReports.m_LastUsedReportConfigurationFilePath
            Case "aeopcservers", "alarmandeventopcservers"
                filePath = OASAEOPC.m_LastUsedAEOPCServersConfigurationFilePath
            Case "udpbroadcast"
                filePath = OASUDPBroadcast.m_LastUsedUDPBroadcastConfigurationFilePath
            Case "udpreceive"
                filePath = OASUDPReceive.m_LastUsedUDPReceiveConfigurationFilePath
            Case "ldc"
                filePath = OASLDC.m_LastUsedRemoteSCADAHostServersConfigurationFilePath
            Case Else
                filePath = ""
        End Select

        ' Include just the filename so that the app interface can make for a better user experience.
        Dim lastFileName As String = ""
        ' If GetFileName throws on the stored path, the full path is reported as the file name so
        ' the caller still gets something to show.
        If Not String.IsNullOrEmpty(filePath) Then
            Try
                lastFileName = System.IO.Path.GetFileName(filePath)
            Catch ex As Exception
                lastFileName = filePath
            End Try
        End If

        ' The anonymous object serialises with the lower-case property names file and path.
        Return New ObjectResult(New With {
            .file = lastFileName,
            .path = If(filePath, "")
        })

    End Function

    ''' <summary>
    ''' Locally, the session user must pass ValidUserID for "StartRuntime" before the runtime is
    ''' asked to start. Remotely, no local check is made, and the remote node's reply decides
    ''' access. A reply whose first element is "Success" gives status OK with "RUNTIME STARTED".
    ''' </summary>
    Public Shared Function StartRuntime(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim data() As String
        Dim retObj() As Object = Nothing
        ' Naming either a network node or an LDC sends the request remote; only when both are
        ' blank does the local runtime act.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            Dim usr As String = ""
            If OASUsers.ValidUserID(session.Username, session.CryptPassword, "StartRuntime", usr, False) = False Then Return New UnauthorizedResult
            data = OASRuntime.localStartRuntime()
        Else
            ' The remote secured set call receives the session's encrypted password and the
            ' "StartRuntime" name; access is decided there.
            data = GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "StartRuntime", ""}, networknode, ldc)
        End If
        ' A missing reply from either path is reported as a network failure, not as an error
        ' response.
        If data Is Nothing Then Throw New RESTNetworkException
        ReDim retObj(data.GetLength(0) - 1)
        For i As Integer = 0 To data.GetLength(0) - 1
            retObj(i) = data(i)
        Next
        Dim retResponse As Messages.Response = New Messages.Response()
        retResponse.status = "OK"
        retResponse.messages = New List(Of String) From {
                "RUNTIME STARTED"
            }
        ' On failure the message is element 1. Any message containing "Invalid Security Access"
        ' becomes a 401; other messages become status ERROR with that message alone.
        If CStr(retObj(0)) <> "Success" Then
            Dim msg As String = CStr(retObj(1))
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            retResponse.status = "ERROR"
            retResponse.messages = New List(Of String) From {
                    msg
                }
        End If
        Return New ObjectResult(retResponse)
    End Function

    ''' <summary>
    ''' Mirrors StartRuntime step for step, with "StopRuntime" as the checked and forwarded name and
    ''' "RUNTIME STOPPED" as the success message.
    ''' </summary>
    Public Shared Function StopRuntime(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim data() As String
        Dim retObj() As Object = Nothing
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            Dim usr As String = ""
            If OASUsers.ValidUserID(session.Username, session.CryptPassword, "StopRuntime", usr, False) = False Then Return New UnauthorizedResult
            data = OASRuntime.localStopRuntime()
        Else
            data = GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "StopRuntime", ""}, networknode, ldc)
        End If
        If data Is Nothing Then Throw New RESTNetworkException
        ReDim retObj(data.GetLength(0) - 1)
        For i As Integer = 0 To data.GetLength(0) - 1
            retObj(i) = data(i)
        Next
        Dim retResponse As Messages.Response = New Messages.Response()
        retResponse.status = "OK"
        retResponse.messages = New List(Of String) From {
                "RUNTIME STOPPED"
            }
        If CStr(retObj(0)) <> "Success" Then
            Dim msg As String = CStr(retObj(1))
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            retResponse.status = "ERROR"
            retResponse.messages = New List(Of String) From {
                    msg
                }
        End If
        Return New ObjectResult(retResponse)
    End Function

    ''' <summary>
    ''' Only the "ldc" type is handled, and any other type throws. Routing here looks only at
    ''' networknode: the ldc argument is not used, and the remote call passes an empty LDC.
    ''' </summary>
    Public Shared Function GetList(session As WebRESTSession, configtype As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        Dim retObj() As String = {}
        Dim data() As Object = Nothing
        Select Case configtype.ToLower
            Case "ldc"
                If String.IsNullOrWhiteSpace(networknode) Then
                    data = OASNetwork.SecureGetOPCSystemsObject(session.Username, session.CryptPassword, "RemoteSCADAHostingNodesConnected", 1)
                Else
                    data = GetLDCData("SecureGetOPCSystemsObject", {1, "", session.CryptPassword, "RemoteSCADAHostingNodesConnected"}, networknode, "")
                End If
            Case Else
                Throw New ApplicationException("Configuration type unknown")
        End Select
        If data Is Nothing Then
            Throw New ApplicationException("List could not be accessed")
        Else
            If CStr(data(0)) = "Success" Then
                ' On success, element 1 is taken as the whole string array of connected hosting
                ' nodes.
                retObj = data(1)
            Else
                Throw New ApplicationException(DirectCast(data(1), String))
            End If
        End If
        Return retObj
    End Function

    ''' <summary>
    ''' The reply is "Success" followed by one tag name per element, and the names are copied from
    ''' index 1 onward. For example, {"Success","A","B"} has length 3, so ReDim gives upper bound 1
    ''' and the result is {"A","B"}.
    ''' </summary>
    Public Shared Function GetTagNames(session As WebRESTSession, Optional ref As String = Nothing, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        Dim retObj() As String = {}
        Dim data() As Object = Nothing
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            data = OASTags.SecureGetTagNames(session.Username, session.CryptPassword, ref, False, False, False)
        Else
            data = GetLDCData("SecureGetTagNames", {1, "", session.CryptPassword, ref}, networknode, ldc)
        End If
        If data Is Nothing Then
            Throw New ApplicationException("Tag names could not be accessed")
        Else
            If CStr(data(0)) = "Success" Then
                ReDim retObj(data.GetLength(0) - 2)
                For i As Integer = 0 To retObj.Length - 1
                    retObj(i) = CStr(data(i + 1))
                Next
            Else
                Throw New ApplicationException(DirectCast(data(1), String))
            End If
        End If
        Return retObj
    End Function

    ''' <summary>
    ''' Uses the same reply layout and copy as GetTagNames, but through the trend-point tag name
    ''' calls.
    ''' </summary>
    Public Shared Function GetTrendNames(session As WebRESTSession, Optional ref As String = Nothing, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        Dim retObj() As String = {}
        Dim data() As Object = Nothing
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            data = OASTags.SecureGetTrendPointTagNames(session.Username, session.CryptPassword, ref, False, True, False, False)
        Else
            data = GetLDCData("SecureGetTrendPointTagNames", {1, "", session.CryptPassword, ref}, networknode, ldc)
        End If
        If data Is Nothing Then
            Throw New ApplicationException("Trend names could not be accessed")
        Else
            If CStr(data(0)) = "Success" Then
                ReDim retObj(data.GetLength(0) - 2)
                For i As Integer = 0 To retObj.Length - 1
                    retObj(i) = CStr(data(i + 1))
                Next
            Else
                Throw New ApplicationException(DirectCast(data(1), String))
            End If
        End If
        Return retObj
    End Function

    ''' <summary>
    ''' Needs no session or credentials. The reply array is returned as is, with no "Success" check
    ''' and nothing stripped from its front.
    ''' </summary>
    Public Shared Function GetParameterNames(tag As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        Dim data() As Object = Nothing
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            data = OASTags.GetParameterNames(tag)
        Else
            data = GetLDCData("GetParameterNames", {1, tag}, networknode, ldc)
        End If
        If data Is Nothing Then
            Throw New ApplicationException("Tag parameters could not be accessed")
        End If
        Return data
    End Function

End Class

''' <summary>
''' Moves driver interface definitions to and from CSV text, locally or through a remote node.
''' </summary>
Public Class ConfigCSVDriversControllerCore

    ''' <summary>
    ''' Builds the export as the header line followed by one line per driver interface. For a remote
    ''' node, remoteCred replaces the session password when it is supplied.
    ''' </summary>
    Public Shared Function ExportCSVDrivers(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As String

        Dim headerString As String
        Dim driverlines() As String

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            headerString = OASDrivers.CSVDriverInterfaceHeaderString()
            driverlines = OASDrivers.SecureGetCSVDriverInterfaces(session.Username, session.CryptPassword, True)
        Else
            ' Remotely, the header comes from a separate call, and its first element is used as
            ' the header text.
            Dim str() As Object = GetLDCData("CSVDriverInterfaceHeaderString", {1}, networknode, ldc)
            If str Is Nothing Then Throw New RESTNetworkException
            headerString = str(0)
            ' If(remoteCred, ...) falls back to the session password only when remoteCred is
            ' Nothing, so an empty remoteCred is still sent.
            driverlines = GetLDCData("SecureGetCSVDriverInterfaces", {1, "", If(remoteCred, session.CryptPassword)}, networknode, ldc)
        End If
        If driverlines Is Nothing OrElse driverlines.Length < 1 Then Throw New RESTNetworkException


        Dim exportString As String
        If driverlines(0) = "Success" Then
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine(headerString)
            ' Every line equal to "Success" is skipped, not only the leading status element.
            For Each ln As String In driverlines
                If ln <> "Success" Then sb.AppendLine(ln)
            Next
            exportString = sb.ToString()
        Else
            ' An "Invalid Security Access" message becomes UnauthorizedAccessException; any other
            ' failure text becomes an ApplicationException.
            If driverlines(1).Contains("Invalid Security Access") Then
                Throw New UnauthorizedAccessException
            Else
                Throw New ApplicationException(driverlines(1))
            End If
        End If
        Return exportString

    End Function

    ''' <summary>
    ''' Reads the whole upload as text, splits it into lines and passes them to the import, locally
    ''' or remotely. The reply is turned into a Messages.Response.
    ''' </summary>
    Public Shared Function ImportCSVDrivers(session As WebRESTSession, drivers As System.IO.Stream, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As IActionResult

        'Get CSV text drivers from file
        Dim streamRead As New System.IO.StreamReader(drivers)
        Dim driverLines As String = streamRead.ReadToEnd()
        ' Closing the StreamReader also closes the uploaded stream, so the caller cannot read it
        ' again afterwards.
        streamRead.Close()
        ' Splitting on both CR and LF with RemoveEmptyEntries drops the blank piece between CR and
        ' LF and any empty lines. For example, "h\r\nd1\r\n\r\n" becomes {"h","d1"}.
        Dim strDrivers() As String = driverLines.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

        Dim data() As String
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            data = OASDrivers.SecureCSVImportDriverInterfaces(session.Username, session.CryptPassword, strDrivers, True)
        Else
            data = GetLDCData("SecureCSVImportDriverInterfaces", {1, "", If(remoteCred, session.CryptPassword), strDrivers}, networknode, ldc)
        End If

        ' A reply needs at least a status and one message; anything shorter is treated as a
        ' network failure.
        If data Is Nothing OrElse data.Length < 2 Then Throw New RESTNetworkException
        Dim msgs As New List(Of String)
        Dim retResponse As New CalraRen.Messages.Response() With {
            .status = If(data(0) = "Success", "OK", "ERROR"),
            .messages = msgs
        }
        ' On success, every element after the status becomes a message in the OK response.
        If data(0) = "Success" Then
            If data.Length > 1 Then
                For i As Integer = 1 To data.Length - 1
                    msgs.Add(data(i))
                Next
                retResponse.messages = msgs
            End If
        Else
            ' On failure, an "Invalid Security Access" message becomes a 401. Otherwise only
            ' element 1 is returned, under status ERROR.
            Dim msg As String = CStr(data(1))
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            retResponse.status = "ERROR"
            retResponse.messages = New List(Of String) From {
                    msg
                }
        End If
        Return New ObjectResult(retResponse)

    End Function

    ''' <summary>
    ''' Gives the CSV header line, locally or from a remote node. It returns Nothing when the remote
    ''' reply is empty or the header is blank or whitespace.
    ''' </summary>
    Public Shared Function GetCSVDriverHeader(Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String

        Dim headerString As String

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            headerString = OASDrivers.CSVDriverInterfaceHeaderString()
        Else
            Dim str() As Object = GetLDCData("CSVDriverInterfaceHeaderString", {1}, networknode, ldc)
            If str Is Nothing Then Throw New RESTNetworkException
            headerString = If(str.Length > 0, CStr(str(0)), Nothing)
        End If
        If String.IsNullOrWhiteSpace(headerString) Then Return Nothing
        Return headerString

    End Function

End Class
End Namespace
