' Browses a Logix controller for its program names and then for the tags inside one chosen
' program. Results come back either as a BrilaRel.AB_Browse_Result or as a two-element object
' array whose first element is "Success" or "Error". GetPLCPrograms must run first: it probes TCP
' reachability, tries to classify the device through discovery, builds a LogixDevice, downloads
' its database with retries, and caches the programs in logixPrograms. GetTags reads only that
' cache, so calling it before a successful browse returns an empty success result. When
' OEM_FakeABBrowse is set, both methods return fixed test entries without any network traffic.
#Region "Imports"

Imports Google.Protobuf
Imports System.Collections.ObjectModel
Imports System.Threading
Imports System.Security.Cryptography

Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports System.Text.Json
Imports System.Net.Sockets

Imports Automated_Solutions
Imports CIPLibrary
#End Region

Public Class ClassLogixBrowse

#Region "Members"

    ''' <summary>
    ''' Cache of the programs from the last successful download, which GetTags searches by name. It
    ''' is replaced with a new list on success, and cleared at the start of every GetPLCPrograms
    ''' call and by Close.
    ''' </summary>
    Private logixPrograms As New List(Of CIPLibrary.LogixProgram)
    Private m_ConnectionString As String = ""
    ''' <summary>
    ''' The device is owned by this class. CleanupDevice disposes it at the start of each browse, on
    ''' each failed attempt and in Close. After a successful browse it stays assigned until the next
    ''' browse or Close.
    ''' </summary>
    Private m_Device As CIPLibrary.LogixDevice = Nothing
    ''' <summary>
    ''' Set True only when GetPLCPrograms finishes a fake or real browse. It is reset at the start
    ''' of each browse and by Close, and GetTags never changes it.
    ''' </summary>
    Private m_BrowseSucceeded As Boolean = False

    ' Increased timeouts for large PLC programs that can take >1500ms
    Private Const CONNECTION_TIMEOUT As Integer = 1500
    ''' <summary>
    ''' Passed together with CONNECTION_TIMEOUT to every LogixDevice this class constructs, both the
    ''' first instance and those rebuilt between attempts.
    ''' </summary>
    Private Const RESPONSE_TIMEOUT As Integer = 3000   ' Increased for large data tables in Studio 5000 programs
    ''' <summary>
    ''' This is the total number of download attempts, not the retries after the first. With 2, the
    ''' loop runs for retryCount 0 and 1, which is one initial try plus one retry.
    ''' </summary>
    Private Const MAX_RETRIES As Integer = 2
    ''' <summary>
    ''' Used only as the discovery UnicastTimeout in DetectStandaloneDevice. TestConnectivity waits
    ''' on its own literal 500 ms, so changing this constant does not change the TCP probe.
    ''' </summary>
    Private Const DISCOVERY_TIMEOUT As Integer = 500

#End Region

    ''' <summary>
    ''' Only stores the connection string; no network work happens until GetPLCPrograms. The host is
    ''' whatever precedes the first comma, or the whole string if there is no comma.
    ''' </summary>
    Friend Sub New(ConnectionString As String)
        m_ConnectionString = ConnectionString
        m_BrowseSucceeded = False
    End Sub

#Region "Properties"

    Public ReadOnly Property BrowseSucceeded As Boolean
        Get
            Return m_BrowseSucceeded
        End Get
    End Property

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' The return type is undeclared, so it is Object: an AB_Browse_Result when UseProtobuf,
    ''' otherwise {"Success", AB_Browse_Tag()} or {"Error", message}. The previous device and
    ''' programs are discarded before anything else, so a failed call leaves nothing cached for
    ''' GetTags.
    ''' </summary>
    Public Function GetPLCPrograms(UseProtobuf As Boolean)

        Dim abTagList As New List(Of BrilaRel.AB_Browse_Tag)
        ' Indices 0 and 1. Used only for the array-shaped success return at the end.
        Dim tempResult(1) As Object

        m_BrowseSucceeded = False
        CleanupDevice()
        logixPrograms.Clear()

        Try
            ' Three fixed program names are returned. Both branches fill the list identically;
            ' UseProtobuf only decides the shape of the return value.
            If OEM_FakeABBrowse Then

                If UseProtobuf Then

                    Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                    abBrowseTag.ProgramAndTag = "TestProgram - 1"
                    abTagList.Add(abBrowseTag)

                    Dim abBrowseTag2 As New BrilaRel.AB_Browse_Tag
                    abBrowseTag2.ProgramAndTag = "TestProgram - 2"
                    abTagList.Add(abBrowseTag2)

                    Dim abBrowseTag3 As New BrilaRel.AB_Browse_Tag
                    abBrowseTag3.ProgramAndTag = "TestProgram - 3"
                    abTagList.Add(abBrowseTag3)
                Else
                    Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                    abBrowseTag.ProgramAndTag = "TestProgram - 1"
                    abTagList.Add(abBrowseTag)

                    Dim abBrowseTag2 As New BrilaRel.AB_Browse_Tag
                    abBrowseTag2.ProgramAndTag = "TestProgram - 2"
                    abTagList.Add(abBrowseTag2)

                    Dim abBrowseTag3 As New BrilaRel.AB_Browse_Tag
                    abBrowseTag3.ProgramAndTag = "TestProgram - 3"
                    abTagList.Add(abBrowseTag3)
                End If

                m_BrowseSucceeded = True
            Else
                ' Pre-check connectivity before creating LogixDevice
                ' This prevents the underlying CIP library from crashing the service
                ' when PLC is unreachable, instead of failing silently
                Dim connectivityOK As Boolean = False
                Dim connectivityError As String = ""
                Try
                    ' An exception from the probe becomes an error message. An unreachable PLC
                    ' then produces an error result before the LogixDevice constructor is ever
                    ' reached.
                    connectivityOK = TestConnectivity(m_ConnectionString, connectivityError)
                Catch connEx As Exception
                    connectivityError = $"Connectivity test exception: {connEx.Message}"
                End Try

                If Not connectivityOK Then
                    ' For example, "A,1" with a timed-out probe gives "Unable to reach PLC at A -
                    ' Connection timed out".
                    Dim errorMsg As String = $"Unable to reach PLC at {ExtractIPAddress(m_ConnectionString)}"
                    If Not String.IsNullOrEmpty(connectivityError) Then
                        errorMsg &= $" - {connectivityError}"
                    End If
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction($"LogixBrowse: Connectivity test failed: {errorMsg}")
                    End If
                    GetPLCPrograms = CreateErrorResult(errorMsg, UseProtobuf)
                    Exit Function
                End If

                ' Pre-detect standalone device (1769-L24ER) before LogixDevice creation
                Dim isStandalone As Boolean = False
                Try
                    ' A False result, or any exception, keeps the normal device path. The flag is
                    ' passed to every LogixDevice built in this call, including instances rebuilt
                    ' for retries.
                    isStandalone = DetectStandaloneDevice(m_ConnectionString)
                Catch detectEx As Exception
                    ' If detection fails, fall back to trying normal connection
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction($"LogixBrowse: DetectStandaloneDevice exception (continuing): {detectEx.Message}")
                    End If
                End Try

                If OASLogs.m_LogTransactionsABandSiemens Then
                    Dim debugMsg As New System.Text.StringBuilder()
                    debugMsg.AppendLine("LogixBrowse.GetPLCPrograms:")
                    debugMsg.AppendLine($"  Connection String: {m_ConnectionString}")
                    debugMsg.AppendLine($"  IsStandalone: {isStandalone}")
                    OASLogs.LogTransaction(debugMsg.ToString())
                End If

                ' Wrap LogixDevice constructor in Try-Catch
                Try
                    ' A constructor failure here ends the call with an error result immediately.
                    ' The retry loop below only covers failures of DownloadDatabase or
                    ' LoadTemplates.
                    m_Device = New LogixDevice(m_ConnectionString, CONNECTION_TIMEOUT, RESPONSE_TIMEOUT, isStandalone)
                Catch constructorEx As Exception
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction($"LogixBrowse: LogixDevice constructor failed: {constructorEx.Message}")
                    End If
                    GetPLCPrograms = CreateErrorResult($"Failed to create device connection: {constructorEx.Message}", UseProtobuf)
                    Exit Function
                End Try

                ' Retry logic to handle stale connections after PLC reconnection
                Dim retryCount As Integer = 0
                Dim connectionSuccess As Boolean = False
                Dim lastError As String = ""

                ' Each failed attempt disposes the device and builds a new one. If that rebuild
                ' throws, m_Device stays Nothing, the next attempt's call fails, and that
                ' exception's message becomes lastError. After the final failed attempt, the
                ' rebuilt device remains assigned until the next CleanupDevice.
                While retryCount < MAX_RETRIES
                    Try
                        If OASLogs.m_LogTransactionsABandSiemens Then
                            OASLogs.LogTransaction($"LogixBrowse: Attempting DownloadDatabase, try {retryCount}")
                        End If

                        ' An attempt counts as successful only when both calls finish; templates
                        ' are loaded after the database.
                        m_Device.DownloadDatabase()
                        m_Device.LoadTemplates()
                        connectionSuccess = True
                        Exit While

                    Catch connEx As Exception
                        lastError = connEx.Message
                        If OASLogs.m_LogTransactionsABandSiemens Then
                            OASLogs.LogTransaction($"LogixBrowse: DownloadDatabase failed (try {retryCount}): {connEx.Message}")
                        End If

                        ' Brief delay before retry to allow PLC state to stabilize
                        Thread.Sleep(50)

                        ' Clean up stale device instance and create fresh one for retry
                        CleanupDevice()
                        Try
                            m_Device = New LogixDevice(m_ConnectionString, CONNECTION_TIMEOUT, RESPONSE_TIMEOUT, isStandalone)
                        Catch createEx As Exception
                            lastError = createEx.Message
                            If OASLogs.m_LogTransactionsABandSiemens Then
                                OASLogs.LogTransaction($"LogixBrowse: Failed to recreate device: {createEx.Message}")
                            End If
                        End Try
                    End Try

                    retryCount += 1
                End While

                If connectionSuccess Then
                    ' Building a new List copies the Programs elements, so the cache is a separate
                    ' list object from the device's collection.
                    logixPrograms = New List(Of CIPLibrary.LogixProgram)(m_Device.Programs)
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction($"LogixBrowse: Success - found {logixPrograms.Count} programs")
                    End If

                    ' Only program names go into the result; each entry sets ProgramAndTag and
                    ' leaves LogixType and Tag unset.
                    For Each prog In logixPrograms
                        If UseProtobuf Then
                            Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                            abBrowseTag.ProgramAndTag = prog.Name
                            abTagList.Add(abBrowseTag)
                        Else
                            Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                            abBrowseTag.ProgramAndTag = prog.Name
                            abTagList.Add(abBrowseTag)
                        End If
                    Next

                    m_BrowseSucceeded = True
                Else
                    ' All retries failed - return error result
                    If OASLogs.m_LogTransactionsABandSiemens Then
                        OASLogs.LogTransaction($"LogixBrowse: All retries failed: {lastError}")
                    End If
                    ' m_BrowseSucceeded stays False and logixPrograms stays empty, so a later
                    ' GetTags returns no tags.
                    Return CreateErrorResult(lastError, UseProtobuf)
                End If

            End If

        Catch ex As Exception
            If OASLogs.m_LogTransactionsABandSiemens Then
                OASLogs.LogTransaction($"LogixBrowse: Outer exception: {ex.Message}")
            End If
            ' Catches anything not handled above, such as a failure while reading Programs or
            ' building the name list.
            Return CreateErrorResult(ex.Message, UseProtobuf)
        End Try

        ' Reached only from the fake path or a successful download; every error path has already
        ' returned.
        If UseProtobuf Then
            Return New BrilaRel.AB_Browse_Result With {.ABTags = abTagList.ToArray, .Success = True}
        Else
            tempResult(0) = "Success"
            tempResult(1) = abTagList.ToArray
            Return tempResult
        End If

    End Function

    ''' <summary>
    ''' Tests basic TCP connectivity to the PLC before attempting CIP communication.
    ''' Prevents the underlying CIP library from failing when PLC is unreachable.
    ''' </summary>
    ''' <param name="connectionString">PLC connection string</param>
    ''' <param name="errorMessage">Output: error description if connection fails</param>
    ''' <returns>True if TCP connection to port 44818 succeeds</returns>
    Private Function TestConnectivity(connectionString As String, ByRef errorMessage As String) As Boolean
        ' Probes only the host part of the connection string; the text after the comma plays no
        ' part.
        Dim ipAddress = ExtractIPAddress(connectionString)
        If String.IsNullOrEmpty(ipAddress) Then
            errorMessage = "Empty IP address"
            Return False
        End If

        Dim tcpClient As TcpClient = Nothing
        Try
            tcpClient = New TcpClient()
            ' Port 44818 is the registered EtherNet/IP TCP port for CIP explicit messaging.
            ' Connecting asynchronously lets the wait below bound how long the probe takes.
            Dim result = tcpClient.BeginConnect(ipAddress, 44818, Nothing, Nothing)

            ' Wait for connection with 500ms timeout (matches DISCOVERY_TIMEOUT)
            If Not result.AsyncWaitHandle.WaitOne(TimeSpan.FromMilliseconds(500)) Then
                errorMessage = "Connection timed out"
                Return False
            End If

            Try
                ' EndConnect raises the refusal or network error when the connect attempt finished
                ' within the wait but did not succeed.
                tcpClient.EndConnect(result)
                errorMessage = ""
                Return True
            Catch connectEx As Exception
                errorMessage = $"EndConnect failed: {connectEx.Message}"
                Return False
            End Try

        Catch ex As Exception
            errorMessage = ex.Message
            Return False
        Finally
            ' The Finally block runs on every return path, so the probe socket is closed each
            ' time. Errors during close are ignored so they cannot replace the result already
            ' chosen.
            If tcpClient IsNot Nothing Then
                Try
                    If tcpClient.Connected Then tcpClient.GetStream()?.Close()
                    tcpClient.Close()
                    tcpClient.Dispose()
                Catch
                End Try
            End If
        End Try
    End Function

    ''' <summary>
    ''' For example, "A, 1" gives "A", while "A" is returned unchanged. A null or empty string gives
    ''' "". Trimming happens only when the string contains a comma.
    ''' </summary>
    Private Function ExtractIPAddress(connectionString As String) As String
        If String.IsNullOrEmpty(connectionString) Then Return ""
        Dim ipAddress = connectionString
        If connectionString.Contains(",") Then
            ipAddress = connectionString.Split(","c)(0).Trim()
        End If
        Return ipAddress
    End Function

    ''' <summary>
    ''' Performs fast CIP discovery to detect product name before LogixDevice creation.
    ''' Returns True if the device is a standalone CompactLogix (1769-L24ER) that lacks
    ''' device properties like FirmwareVersion and MaxIOConnections.
    ''' Uses 500ms timeout to quickly detect non-responsive devices (e.g., 5069-series).
    ''' </summary>
    ''' <param name="connectionString">PLC connection string (IP address or IP,slot format)</param>
    ''' <returns>True if device is standalone CompactLogix requiring reduced property set</returns>
    Private Function DetectStandaloneDevice(connectionString As String) As Boolean
        Try
            Dim ipAddress = ExtractIPAddress(connectionString)
            If String.IsNullOrEmpty(ipAddress) Then Return False

            ' Use PLCDiscovery with 500ms timeout - fast enough for LAN devices,
            ' prevents 21+ second hangs on non-responsive devices like 5069-series
            Dim discovery As New PLCDiscovery() With {
                .UnicastTimeout = DISCOVERY_TIMEOUT
            }
            ' A Nothing device or an empty ProductName falls through to False. Otherwise
            ' PLCHelpers.IsStandaloneDevice makes the decision.
            Dim device As PLCDevice = discovery.ScanSingleIP(ipAddress)

            If device IsNot Nothing AndAlso Not String.IsNullOrEmpty(device.ProductName) Then
                Return PLCHelpers.IsStandaloneDevice(device)
            End If
        Catch
            ' Discovery failed - continue with default behavior (non-standalone)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Takes the first cached program whose Name equals SelectedProgram, then filters that
    ''' program's expanded tags. The return has the same two shapes as GetPLCPrograms. Nothing here
    ''' changes the cached state.
    ''' </summary>
    Public Function GetTags(SelectedProgram As String, UseProtobuf As Boolean)

        Dim abTagList As New List(Of BrilaRel.AB_Browse_Tag)
        Dim tempResult(1) As Object
        Dim tagsFromPlc As ReadOnlyCollection(Of CIPLibrary.LogixTag) = Nothing

        Try

            ' Returns ten fake tags numbered 0 to 9: indices 0–4 are BOOL and 5–9 are STRING. For
            ' example, program "P" gives ProgramAndTag "P Tag - 7", LogixType STRING and Tag "Tag
            ' - 7".
            If OEM_FakeABBrowse Then
                If UseProtobuf Then
                    For i As Integer = 0 To 9
                        Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                        abBrowseTag.ProgramAndTag = SelectedProgram & " Tag - " & i.ToString()
                        If i > 4 Then
                            abBrowseTag.LogixType = "STRING"
                        Else
                            abBrowseTag.LogixType = "BOOL"
                        End If
                        abBrowseTag.Tag = "Tag - " & i.ToString()
                        abTagList.Add(abBrowseTag)
                    Next
                Else
                    For i As Integer = 0 To 9
                        ' The array is only staging; the resulting entries match the protobuf
                        ' branch field for field.
                        Dim tempTagArray(2) As Object
                        tempTagArray(0) = SelectedProgram & " Tag - " & i.ToString()
                        If i > 4 Then
                            tempTagArray(1) = "STRING"
                        Else
                            tempTagArray(1) = "BOOL"
                        End If

                        tempTagArray(2) = "Tag - " & i.ToString()

                        Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                        abBrowseTag.ProgramAndTag = CStr(tempTagArray(0))
                        abBrowseTag.LogixType = CStr(tempTagArray(1))
                        abBrowseTag.Tag = CStr(tempTagArray(2))
                        abTagList.Add(abBrowseTag)
                    Next

                End If
            Else

                For Each prog In logixPrograms
                    If prog.Name = SelectedProgram Then
                        ' If no program name matches, tagsFromPlc stays Nothing and the result is
                        ' a success with an empty tag list.
                        tagsFromPlc = prog.GetExpandedTagsAsLogixTags(True)
                        Exit For
                    End If
                Next

                If Not tagsFromPlc Is Nothing Then
                    ' "Controller Tags" is treated as controller scope, so tag names are used
                    ' bare. For any other program, the protobuf branch prefixes "Program:" and the
                    ' array branch does not. For example, program "Main" with tag "Speed" gives
                    ' "Program:Main.Speed" versus "Main.Speed".
                    If Not SelectedProgram = "Controller Tags" Then
                        For Each tag In tagsFromPlc
                            ' Keeps tags that are string-family or atomic, whose type is not
                            ' "Unknown", and whose name does not contain "Hidden Field". Or and
                            ' And here evaluate both sides.
                            If (tag.IsStringFamily Or tag.IsAtomic) AndAlso (tag.LogixType <> "Unknown" And Not tag.Name.Contains("Hidden Field")) Then
                                If UseProtobuf Then
                                    Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                                    abBrowseTag.ProgramAndTag = "Program:" & SelectedProgram & "." & tag.Name
                                    abBrowseTag.LogixType = tag.LogixType
                                    abBrowseTag.Tag = tag.Name
                                    abTagList.Add(abBrowseTag)
                                Else
                                    Dim tempTagArray(2) As Object
                                    tempTagArray(0) = SelectedProgram & "." & tag.Name
                                    tempTagArray(1) = tag.LogixType
                                    tempTagArray(2) = tag.Name
                                    Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                                    abBrowseTag.ProgramAndTag = CStr(tempTagArray(0))
                                    abBrowseTag.LogixType = CStr(tempTagArray(1))
                                    abBrowseTag.Tag = CStr(tempTagArray(2))
                                    abTagList.Add(abBrowseTag)
                                End If
                            End If
                        Next
                    Else
                        For Each tag In tagsFromPlc
                            ' Same filter as the program-scope loop; only the naming of
                            ' ProgramAndTag differs.
                            If (tag.IsStringFamily Or tag.IsAtomic) AndAlso (tag.LogixType <> "Unknown" And Not tag.Name.Contains("Hidden Field")) Then
                                If UseProtobuf Then
                                    Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                                    abBrowseTag.ProgramAndTag = tag.Name
                                    abBrowseTag.LogixType = tag.LogixType
                                    abBrowseTag.Tag = tag.Name
                                    abTagList.Add(abBrowseTag)
                                Else
                                    Dim tempTagArray(2) As Object
                                    tempTagArray(0) = tag.Name
                                    tempTagArray(1) = tag.LogixType
                                    tempTagArray(2) = tag.Name
                                    Dim abBrowseTag As New BrilaRel.AB_Browse_Tag
                                    abBrowseTag.ProgramAndTag = CStr(tempTagArray(0))
                                    abBrowseTag.LogixType = CStr(tempTagArray(1))
                                    abBrowseTag.Tag = CStr(tempTagArray(2))
                                    abTagList.Add(abBrowseTag)
                                End If
                            End If
                        Next
                    End If
                End If

            End If

            If UseProtobuf Then
                Return New BrilaRel.AB_Browse_Result With {.ABTags = abTagList.ToArray, .Success = True}
            Else
                tempResult(0) = "Success"
                tempResult(1) = abTagList.ToArray
                Return tempResult
            End If

        Catch ex As Exception
            ' A failure while expanding or filtering tags leaves the program cache and device
            ' untouched, so a retry of GetTags needs no new browse.
            Return CreateErrorResult(ex.Message, UseProtobuf)
        End Try

    End Function

    ''' <summary>
    ''' Dispose errors are swallowed, and the field is cleared in Finally, so callers can always
    ''' build a fresh device afterwards.
    ''' </summary>
    Private Sub CleanupDevice()
        Try
            m_Device?.Dispose()
        Catch
        Finally
            m_Device = Nothing
        End Try
    End Sub

    ' Helper to create consistent error results
    ' Added helper for reduced code duplication in error paths
    Private Function CreateErrorResult(errorMsg As String, useProtobuf As Boolean) As Object
        ' The array shape mirrors the success shape: element 0 holds the status string and element
        ' 1 holds the payload, here the message.
        If useProtobuf Then
            Return New BrilaRel.AB_Browse_Result With {.ErrorString = errorMsg, .Success = False}
        Else
            Return New Object() {"Error", errorMsg}
        End If
    End Function


    ''' <summary>
    ''' Leaves the instance reusable; the next GetPLCPrograms call rebuilds the device and the cache
    ''' from scratch.
    ''' </summary>
    Public Sub Close()
        CleanupDevice()
        logixPrograms.Clear()
        m_BrowseSucceeded = False
    End Sub

#End Region

End Class
