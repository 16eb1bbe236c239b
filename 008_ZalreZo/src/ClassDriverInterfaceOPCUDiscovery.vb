' Queries OPC UA hosts for servers and endpoints through the NormeTra client discovery API.
' Results come back either as a BrilaRel.Strings_Result or as an Object array tagged "Success" or
' "Error". GetServerNames and GetEndPoints share one lazily created Discovery object, and each
' keeps a failure flag so that the first success after a failure is logged once. DiscoverServers
' instead scans a fixed port list, probing each port with IsPortOpen before any discovery call,
' and uses fresh Discovery objects under time limits to collect one row per distinct endpoint.
' ClassNameAndParent builds a dot-separated name by walking up a chain of parent objects.
Imports System
Imports System.Collections.Generic
Imports System.Threading
Imports NormeTra.UaBase
Imports NormeTra.UaClient
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports System.Net.Sockets


Public Class ClassDriverInterfaceOPCUDiscovery

    ''' <summary>
    ''' Set when GetServerNames fails, then cleared with a recovery message logged on its next
    ''' success; m_Error02 does the same for GetEndPoints.
    ''' </summary>
    Dim m_Error01 As Boolean = False
    Dim m_Error02 As Boolean = False

    ''' <summary>
    ''' Created on first use by GetServerNames or GetEndPoints and then reused by both;
    ''' DiscoverServers never touches it.
    ''' </summary>
    Dim m_discovery As NormeTra.UaClient.Discovery

    ''' <summary>
    ''' Holds the host of the most recent GetServerNames call after any localhost substitution; it
    ''' is set before the discovery call, so it changes even when that call fails.
    ''' </summary>
    Dim m_LastHostName As String

    ''' <summary>
    ''' Tried in this order by DiscoverServers, and every entry is probed; with 27 ports that each
    ''' allow 400 ms, probing alone can take up to about 10.8 seconds when no port answers.
    ''' </summary>
    Private Shared ReadOnly s_CommonOPCUAPorts As Integer() = {4840, 4841, 4842, 4843, 4855, 48010, 48020, 48030, 48031, 48032, 48033, 48034, 48035, 48036, 48037, 48038, 48039, 48040, 48050, 49320, 49321, 51210, 51211, 51212, 53530, 62541, 58728}

    ''' <summary>
    ''' Asks the discovery endpoint on port 4840 of the host for registered applications and returns
    ''' the discovery URLs of entries typed Server or ClientAndServer, dropping client-only entries.
    ''' Every URL of a kept entry is added, so a server advertising two URLs contributes two
    ''' strings.
    ''' </summary>
    Friend Function GetServerNames(ByVal HostName As String, ByVal UseProtobuf As Boolean) As Object
        Try


            Dim theMachineName As String = ""
            Try
                theMachineName = Environment.MachineName
                ' A blank host, or "localhost" in any letter case with surrounding spaces, is
                ' replaced by this machine's name; if the machine name cannot be read, the host
                ' stays as given.
                If theMachineName <> "" AndAlso (String.IsNullOrWhiteSpace(HostName) OrElse String.Equals(HostName.Trim(), "localhost", StringComparison.OrdinalIgnoreCase)) Then
                    HostName = theMachineName
                End If
            Catch ex As Exception

            End Try

            m_LastHostName = HostName

            Dim theOutList As New List(Of String)

            If m_discovery Is Nothing Then
                m_discovery = New NormeTra.UaClient.Discovery(OASOPCUA.opcua_application)
            End If

            ' Only port 4840 is queried here; DiscoverServers is the path that tries other ports.
            Dim DiscoveryURL As String = "opc.tcp://" & HostName & ":4840"

            Dim theReturnList As List(Of NormeTra.UaBase.ApplicationDescription) = m_discovery.FindServers(DiscoveryURL)

            For Each Pair In theReturnList


                If Pair.ApplicationType = NormeTra.UaBase.ApplicationType.ClientAndServer Or Pair.ApplicationType = NormeTra.UaBase.ApplicationType.Server Then

                    For Each Url In Pair.DiscoveryUrls
                        theOutList.Add(Url)
                    Next
                End If

            Next

            ' Logs a recovery message only on the first success after a failure recorded in the
            ' Catch below.
            If m_Error01 = True Then
                m_Error01 = False

                LogSystemError(SystemErrorLogTypes.Warning, False, "OPCUA", "Discovery", "Find Servers", 1, "Discovery success to " & HostName, False, False, "")


            End If

            ' OPCUA_Error11 is a flag shared through OASOPCUA; a successful discovery call here
            ' clears it and logs once.
            If OASOPCUA.OPCUA_Error11 = True Then
                OASOPCUA.OPCUA_Error11 = False

                LogSystemError(SystemErrorLogTypes.Warning, False, "OPCUA", "Server", "Security", 1, "Discovery call made successfully.", False, False, "")


            End If

            ' Both return shapes carry the same URL array: a Strings_Result with Success set, or
            ' an Object array tagged "Success".
            If UseProtobuf = True Then
                Dim OutClass As New BrilaRel.Strings_Result
                OutClass.theStrings = theOutList.ToArray

                OutClass.Success = True
                Return OutClass
            Else
                Return New Object() {"Success", theOutList.ToArray}
            End If

        Catch ex As Exception
            ' Arms the recovery message for the next successful call.
            m_Error01 = True


            LogSystemErrorWithStack(SystemErrorLogTypes.Warning, True, "OPCUA", "Discovery", "Find Servers", 1, "Discovery error to " & HostName & ".  Verify the OPC UA Local Discovery Server Service is installed and started in the Service Control Manager." & vbCrLf & "Exception: " & ex.Message, False, False, "", New StackFrame(0, True))


            If UseProtobuf = True Then
                Return New BrilaRel.Strings_Result() With {.ErrorString = "Discovery error to " & HostName & " " & vbCrLf & "Exception: " & ex.Message}
            End If

            Return New Object() {"Error", "Discovery error to " & HostName & " " & vbCrLf & "Exception: " & ex.Message}

        End Try


    End Function

    ''' <summary>
    ''' Returns the ToString text of each endpoint the server at ServerURL reports, in the order
    ''' received, using the shared Discovery object.
    ''' </summary>
    Friend Function GetEndPoints(ByVal ServerURL As String, ByVal UseProtobuf As Boolean) As Object


        ' VB string equality treats Nothing as equal to "", so a null URL also takes this early
        ' exit, before any discovery object is created.
        If ServerURL = "" Then

            If UseProtobuf = True Then
                Return New BrilaRel.Strings_Result() With {.ErrorString = "The Server URL was not specified"}
            End If

            Return New Object() {"Error", "The Server URL was not specified"}

        End If


        ' theStep is written into the error log to show how far the routine got: 0 means failure
        ' before the GetEndpoints call, 7 means GetEndpoints threw, 8 means building the list
        ' failed, and 9 means only logging and returning remained.
        Dim theStep As Integer = 0


        Try


            If m_discovery Is Nothing Then
                m_discovery = New NormeTra.UaClient.Discovery(OASOPCUA.opcua_application)
            End If

            theStep = 7
            Dim DiscoveryEP As List(Of NormeTra.UaBase.EndpointDescription) = m_discovery.GetEndpoints(ServerURL)

            theStep = 8
            Dim theReturnList As New List(Of String)

            For Each CheckText In DiscoveryEP

                theReturnList.Add(CheckText.ToString)

            Next

            theStep = 9

            If m_Error02 = True Then
                m_Error02 = False

                LogSystemError(SystemErrorLogTypes.Warning, False, "OPCUA", "Discovery", "Get Endpoints", 1, "Get EndPoints success to " & ServerURL, False, False, "")


            End If


            If UseProtobuf = True Then
                Dim OutClass As New BrilaRel.Strings_Result
                OutClass.theStrings = theReturnList.ToArray

                OutClass.Success = True
                Return OutClass
            Else
                Return New Object() {"Success", theReturnList.ToArray}
            End If

        Catch ex As Exception
            m_Error02 = True


            Dim AllExceptionMessages As String = ex.Message

            ' Failures while gathering messages are ignored, so logging still proceeds with at
            ' least ex.Message.
            Try
                ' The type test is exact, so only an inner exception whose type is
                ' AggregateException itself is expanded. For example, two inner failures add an
                ' "Inner Exceptions:" header and then two message lines.
                If ex.InnerException IsNot Nothing AndAlso ex.InnerException.GetType Is GetType(AggregateException) Then
                    Dim inner_AggregateException As AggregateException = DirectCast(ex.InnerException, AggregateException)

                    If inner_AggregateException.InnerExceptions.Count > 0 Then
                        AllExceptionMessages &= vbCrLf & _
                                                "Inner Exceptions:" & vbCrLf

                        For Each nextException As Exception In inner_AggregateException.InnerExceptions
                            AllExceptionMessages &= nextException.Message & vbCrLf

                        Next

                    End If

                End If
            Catch outerEx As Exception

            End Try


            LogSystemErrorWithStack(SystemErrorLogTypes.Warning, True, "OPCUA", "Discovery", "Get Endpoints", 1, "Cannot obtain EndPoints from " & ServerURL & _
                                                                                                                  vbCrLf & " Routine Step: " & theStep.ToString & _
                                                                                                                  " Exception: " & AllExceptionMessages, False, False, "", New StackFrame(0, True))


            If UseProtobuf = True Then
                Return New BrilaRel.Strings_Result() With {.ErrorString = "Cannot obtain EndPoints from " & ServerURL & " " & vbCrLf & "Exception: " & AllExceptionMessages}
            End If


            Return New Object() {"Error", "Cannot obtain EndPoints from " & ServerURL & " " & vbCrLf & "Exception: " & AllExceptionMessages}

        End Try


    End Function

    ''' <summary>
    ''' Discovers OPC UA servers on a given host and returns detailed info for each endpoint,
    ''' including server name, endpoint URL, security mode, and security policy.
    ''' </summary>
    ''' <param name="HostName">The hostname or IP address to scan. Defaults to "localhost" if empty.</param>
    ''' <returns>An Object array: {"Success", List of String()} where each String() contains
    ''' [ServerName, EndpointUrl, SecurityMode, SecurityPolicy, EndpointToString] or {"Error", message}.</returns>
    ''' <remarks>Probes common OPC UA ports with a fast socket check before attempting a
    ''' discovery call with a timeout, ensuring fast results even with many hosts offline.</remarks>
    Friend Function DiscoverServers(ByVal HostName As String) As Object

        Try
            If String.IsNullOrWhiteSpace(HostName) Then HostName = "localhost"
            ' Trimming comes after the blank check, so the host used in every URL below has no
            ' surrounding spaces.
            HostName = HostName.Trim()

            Dim theResult As New List(Of String())
            ' seenKeys drops repeated endpoint rows across all ports, while distinctUrls ensures
            ' each discovery URL is queried for endpoints only once, even if several ports or
            ' applications advertise it. Both ignore letter case.
            Dim seenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim distinctUrls As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each port As Integer In s_CommonOPCUAPorts
                ' Fast socket check — only attempt OPC UA discovery if the port is responding
                If Not IsPortOpen(HostName, port, 400) Then
                    Continue For
                End If

                Dim candidateEndpoint As String = "opc.tcp://" & HostName & ":" & port.ToString()

                Try
                    ' Use a separate discovery object with a timeout so a black-hole
                    ' port cannot stall the entire scan.
                    Dim serverDiscovery As New NormeTra.UaClient.Discovery(OASOPCUA.opcua_application)
                    Dim returnList As List(Of NormeTra.UaBase.ApplicationDescription) = Nothing

                    ' The lambda fills returnList on a worker thread, which is read only after
                    ' Wait reports completion within 2500 ms. If FindServers throws, Wait raises
                    ' an AggregateException that the Catch closing this port's Try absorbs, so the
                    ' scan moves on to the next port.
                    If Not Task.Run(Sub() returnList = serverDiscovery.FindServers(candidateEndpoint)).Wait(2500) Then
                        ' FindServers timed out on this endpoint URL
                        Continue For
                    End If

                    If returnList Is Nothing Then
                        ' Call returned null without throwing
                        Continue For
                    End If

                    ' The server name comes from the application description; reading it is
                    ' guarded, so a bad entry leaves the name empty instead of abandoning the
                    ' port.
                    For Each appDesc In returnList
                        Dim serverName As String = ""
                        Try
                            If appDesc.ApplicationName IsNot Nothing Then
                                serverName = appDesc.ApplicationName.Text
                            End If
                        Catch
                        End Try

                        For Each discoveryUrl In appDesc.DiscoveryUrls

                            ' HashSet.Add returns False for a URL already seen, so blank and
                            ' repeated URLs are skipped without another endpoint query.
                            If Not String.IsNullOrWhiteSpace(discoveryUrl) AndAlso distinctUrls.Add(discoveryUrl) Then

                                Try
                                    Dim endpointDiscovery As New NormeTra.UaClient.Discovery(OASOPCUA.opcua_application)
                                    Dim epList As List(Of NormeTra.UaBase.EndpointDescription) = Nothing

                                    ' Same timed pattern with a 3000 ms limit; Continue For here
                                    ' moves to the next discovery URL rather than the next port,
                                    ' and a throwing GetEndpoints is absorbed by the Catch just
                                    ' below.
                                    If Not Task.Run(Sub() epList = endpointDiscovery.GetEndpoints(discoveryUrl)).Wait(3000) Then
                                        ' GetEndpoints timed out for this URL
                                        Continue For
                                    End If

                                    If epList Is Nothing Then
                                        ' GetEndpoints returned null
                                        Continue For
                                    End If

                                    For Each epDesc In epList
                                        Dim securityMode As String = epDesc.SecurityMode.ToString()

                                        Dim securityPolicy As String = "None"
                                        ' The policy name is the text after the last '#', so a URI
                                        ' ending in "#Basic256Sha256" gives "Basic256Sha256". A
                                        ' URI without '#' is kept whole, and an empty one reports
                                        ' "None".
                                        If Not String.IsNullOrEmpty(epDesc.SecurityPolicyUri) Then
                                            Dim policyIdx As Integer = epDesc.SecurityPolicyUri.LastIndexOf("#"c)
                                            securityPolicy = If(policyIdx >= 0,
                                                                epDesc.SecurityPolicyUri.Substring(policyIdx + 1),
                                                                epDesc.SecurityPolicyUri)
                                        End If

                                        Dim resolvedServerName As String = serverName
                                        Try
                                            ' Falls back to the name the endpoint itself reports
                                            ' only when the application description gave none.
                                            If String.IsNullOrEmpty(resolvedServerName) AndAlso epDesc.Server IsNot Nothing AndAlso
                                           epDesc.Server.ApplicationName IsNot Nothing Then
                                                resolvedServerName = epDesc.Server.ApplicationName.Text
                                            End If
                                        Catch
                                        End Try

                                        Dim resolvedUrl As String = If(epDesc.EndpointUrl, "")

                                        Dim epToStr As String = ""
                                        Try
                                            epToStr = epDesc.ToString()
                                        Catch
                                        End Try

                                        ' Rows are unique by URL, mode and policy; of two
                                        ' endpoints differing only in server name or ToString
                                        ' text, the first one found is kept.
                                        Dim dedupKey As String = resolvedUrl & "|" & securityMode & "|" & securityPolicy

                                        If seenKeys.Add(dedupKey) Then
                                            theResult.Add({If(resolvedServerName, ""), resolvedUrl, securityMode, securityPolicy, If(epToStr, "")})
                                        End If
                                    Next
                                Catch
                                End Try

                            End If
                        Next
                    Next
                Catch
                    ' Port is closed or discovery not available on this port
                End Try
            Next

            ' An empty list still reports Success when no port answered; Error is returned only if
            ' something outside the per-port handling throws.
            Return New Object() {"Success", theResult}

        Catch ex As Exception
            Return New Object() {"Error", "Discovery error to " & HostName & vbCrLf & "Exception: " & ex.Message}
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when the TCP connect completes within timeoutMs and EndConnect confirms
    ''' it; a refusal, a timeout or any error from BeginConnect gives False. The client is closed in
    ''' Finally on every path, including after a success.
    ''' </summary>
    Private Shared Function IsPortOpen(host As String, port As Integer, timeoutMs As Integer) As Boolean
        Dim tcpClient As System.Net.Sockets.TcpClient = Nothing
        Try
            tcpClient = New System.Net.Sockets.TcpClient()
            Dim result = tcpClient.BeginConnect(host, port, Nothing, Nothing)
            If result.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(timeoutMs)) Then
                Try
                    ' A refused connection still signals the wait handle, so EndConnect is what
                    ' tells success from failure.
                    tcpClient.EndConnect(result)
                    Return True
                Catch
                    Return False
                End Try
            End If
            Return False
        Catch
            Return False
        Finally
            Try
                If tcpClient IsNot Nothing Then tcpClient.Close()
            Catch
            End Try
        End Try
    End Function

End Class

''' <summary>
''' A node in a chain of named objects, each holding a reference to its parent; a node without a
''' parent acts as the root.
''' </summary>
Class ClassNameAndParent

    Dim m_parent As ClassNameAndParent
    Dim m_Name As String = ""

    Friend Sub New(ByVal NewName As String, ByRef NewParent As ClassNameAndParent)
        m_Name = NewName
        m_parent = NewParent
    End Sub

    ''' <summary>
    ''' Builds the dotted path from the root down by recursion: with root "A", child "B" and
    ''' grandchild "C", the grandchild returns "A.B.C". When the parent's path is empty, as under a
    ''' root named "", the node's own name is returned without a leading dot, so the child returns
    ''' "B".
    ''' </summary>
    Friend Function GetParentName() As String
        If m_parent Is Nothing Then
            Return m_Name
        End If

        Dim ReturnValue As String = m_parent.GetParentName

        If ReturnValue <> "" Then
            Return ReturnValue & "." & m_Name
        End If

        Return m_Name

    End Function

End Class
