Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Lightweight pre-connection tool.
''' Uses EtherNet/IP List Identity (cmd 0x0063) to verify PLC reachability
''' and read the Identity Object (0x01) — no active session required.
'''
''' This is the same mechanism UDT macros use for initial module identification.
''' </summary>
Public NotInheritable Class PlcConnectionProbe

    ''' <summary>
    ''' This is the standard EtherNet/IP encapsulation port.
    ''' </summary>
    Private Const ENIP_PORT As Integer = 44818
    Private Const CMD_LIST_IDENTITY As UInt16 = &H63

    ''' <summary>
    ''' The class has only shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The defaults mean "no answer". IsAlive becomes True only after an Identity item has been
    ''' parsed.
    ''' </summary>
    Public Class ProbeResult
        Public Property IsAlive As Boolean = False
        Public Property Family As ControlLogixFamily = ControlLogixFamily.Unknown
        Public Property ProductName As String = String.Empty
        Public Property Revision As String = String.Empty
        Public Property Serial As UInt32 = 0

        Public Overrides Function ToString() As String
            If Not IsAlive Then Return "No response"
            Return $"{ProductName} rev {Revision} — {Family}"
        End Function
    End Class

    ''' <summary>
    ''' Sends ListIdentity to the device and returns identity info.
    ''' Works without any active CIP session.
    ''' </summary>
    Public Shared Async Function ProbeAsync(ipAddress As String,
                                              Optional timeoutMs As Integer = 2000) _
                                              As Task(Of ProbeResult)
        Dim result As New ProbeResult()

        Try
            Using udp As New UdpClient()
                ' The send wait is capped at one second even when a longer overall timeout is
                ' given.
                udp.Client.SendTimeout = Math.Min(timeoutMs, 1000)
                udp.Client.ReceiveTimeout = timeoutMs

                ' List Identity request — minimal 24-byte ENIP header
                Dim req(23) As Byte
                ' The other header bytes stay zero, including length and session, because
                ' ListIdentity needs no session. BitConverter writes host byte order, which
                ' matches the little-endian header on little-endian hosts.
                BitConverter.GetBytes(CMD_LIST_IDENTITY).CopyTo(req, 0) ' cmd=0x0063

                ' A malformed address throws here, and the outer Catch turns that into a not-alive
                ' result.
                Dim ep As New IPEndPoint(System.Net.IPAddress.Parse(ipAddress), ENIP_PORT)

                Using cts As New Threading.CancellationTokenSource(timeoutMs)
                    Try
                        Await udp.SendAsync(req, req.Length, ep).ConfigureAwait(False)

                        Dim receiveTask = udp.ReceiveAsync()
                        ' The delay races the receive, so a silent device costs at most timeoutMs
                        ' after the send.
                        Dim delayTask = Task.Delay(timeoutMs, cts.Token)
                        Dim completed = Await Task.WhenAny(receiveTask, delayTask).ConfigureAwait(False)
                        ' If the delay finishes first, the result is returned with its defaults.
                        If completed IsNot receiveTask Then Return result

                        ' Only the first reply datagram is parsed.
                        ParseIdentityResponse(receiveTask.Result.Buffer, result)
                    Catch ex As OperationCanceledException
                        ' Timeout — not alive
                    Catch ex As SocketException
                        ' Network error — not alive
                    End Try
                End Using
            End Using
        Catch ex As Exception
            ' Unexpected — return empty result
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Synchronous wrapper for use in initialization code.
    ''' </summary>
    Public Shared Function Probe(ipAddress As String,
                                  Optional timeoutMs As Integer = 2000) As ProbeResult
        Try
            ' Every await in ProbeAsync uses ConfigureAwait(False), so blocking here does not wait
            ' on the caller's own context.
            Return ProbeAsync(ipAddress, timeoutMs).GetAwaiter().GetResult()
        Catch
            ' Any failure gives the same answer as a device that did not reply.
            Return New ProbeResult()
        End Try
    End Function

    ''' <summary>
    ''' Fills result in place. Every early return leaves it at its defaults, with IsAlive False.
    ''' </summary>
    Private Shared Sub ParseIdentityResponse(response As Byte(), result As ProbeResult)
        ' ListIdentity response structure:
        ' ENIP header: cmd(2) + len(2) + session(4) + status(4) + sender_ctx(8) + options(4) = 24B
        ' Item count (2B), then per item:
        '   item type (2B): 0x000C = Identity Object
        '   item len  (2B)
        '   encap ver (2B)
        '   socket addr (16B)
        '   vendor id (2B), device type (2B), product code (2B)
        '   revision major (1B), revision minor (1B)
        '   status (2B), serial number (4B)
        '   product name len (1B), product name (N bytes)
        '   state (1B)
        ' Minimum total: 24 + 2 + 2 + 2 + 24 + 14 + 1 = 69 + name
        If response Is Nothing OrElse response.Length < 75 Then Return

        Dim cmd = BitConverter.ToUInt16(response, 0)
        Dim status = BitConverter.ToUInt32(response, 8)
        If cmd <> CMD_LIST_IDENTITY OrElse status <> 0 Then Return
        If response.Length < 53 Then Return

        ' Item starts at offset 26
        Dim itemType = BitConverter.ToUInt16(response, 26)
        ' Any other item type leaves the result unset.
        If itemType <> &HC Then Return

        Dim vendorId = BitConverter.ToUInt16(response, 48)
        Dim revMajor = response(54)
        Dim revMinor = response(55)
        Dim serial = BitConverter.ToUInt32(response, 58)
        Dim nameLen = response(62)

        Dim productName As String = String.Empty
        ' The name is read only when all nameLen bytes are in the buffer. Otherwise it stays empty
        ' and the family resolves to Unknown.
        If nameLen > 0 AndAlso response.Length >= 63 + nameLen Then
            productName = Encoding.ASCII.GetString(response, 63, nameLen).Trim()
        End If

        result.IsAlive = True
        result.Serial = serial
        ' The minor part is padded to two digits, so major 20 and minor 5 give "20.05".
        result.Revision = $"{revMajor}.{revMinor:D2}"
        result.ProductName = productName
        result.Family = MapProductNameToFamily(productName, vendorId)
    End Sub

    ''' <summary>
    ''' Map Allen-Bradley product name string to ControlLogixFamily.
    ''' Based on Rockwell ListIdentity product name conventions.
    ''' </summary>
    Public Shared Function MapProductNameToFamily(productName As String,
                                                   Optional productCode As UInt16 = 0) _
                                                   As ControlLogixFamily
        ' A null, empty or blank name gives Unknown.
        If String.IsNullOrWhiteSpace(productName) Then Return ControlLogixFamily.Unknown

        Dim s = productName.Trim()

        '' ControlLogix 1756-L? series
        '' L1/L2 = L1-10 through L2-35 era (CompactLogix too, same name space)
        '' We differentiate L2x by firmware revision — handled separately in skipXfCount logic
        '' using DetectedFamily enum set by this method.
        ''
        '' 1756-L5x  ControlLogix 5500 series (ControlLogix Classic)
        '' 1756-L6x  ControlLogix 5560 (2006, 4MB)
        '' 1756-L7x  ControlLogix 5570 (2011+, 8-16MB)
        '' 1756-L8x  ControlLogix 5580 (2014+, up to 72MB — sister impl supercedes this with L8x vs L8xER)

        If s.StartsWith("1756-L", StringComparison.OrdinalIgnoreCase) Then
            ' For example, "1756-L73" gives suffix "73", generation character '7' and the 5570
            ' series.
            Dim suffix = s.Substring(6) '' part after "1756-L"
            ' A bare "1756-L" has no suffix; '0' falls through to Unknown.
            Dim genChar = If(suffix.Length > 0, suffix(0), "0"c)
            Select Case genChar
                Case "5"c : Return ControlLogixFamily.ControlLogix_5500_Series
                Case "6"c : Return ControlLogixFamily.ControlLogix_5560_Series
                Case "7"c : Return ControlLogixFamily.ControlLogix_5570_Series
                Case "8"c : Return ControlLogixFamily.ControlLogix_5580_Series
                Case Else : Return ControlLogixFamily.Unknown
            End Select
        End If

        '' CompactLogix 1769-L? series — same family char logic but different part numbers
        '' L1-10 / L2-35 era = CompactLogix_L1x_L2x era, identified by firmware revision
        '' L3x era identified by firmware revision
        '' We cannot distinguish L1/L2/L3 by product name alone — revision lookup needed.
        '' Assign CompactLogix_Legacy as a placeholder; caller upgrades based on revMajor.
        If s.StartsWith("1769-L", StringComparison.OrdinalIgnoreCase) Then
            '' Return the old catch-all; DetectedFamily setter will override
            '' after firmware revision check in CreateTagMappingInternal
            Return ControlLogixFamily.CompactLogix_Legacy
        End If

        '' GuardLogix — treat as same family as mid-gen ControlLogix
        If s.StartsWith("5069-L", StringComparison.OrdinalIgnoreCase) Then
            ' Mapping to the 5570 series means ConnectionSizeParam adds no old ForwardOpen option.
            Return ControlLogixFamily.ControlLogix_5570_Series
        End If

        '' ControlLogix 5094-L? (5580 series — different Rockwell part number)
        If s.StartsWith("5094-L", StringComparison.OrdinalIgnoreCase) Then
            Return ControlLogixFamily.ControlLogix_5580_Series
        End If

        '' Micro800 — special case, always connects directly over Ethernet
        If s.StartsWith("2080-", StringComparison.OrdinalIgnoreCase) OrElse
           s.StartsWith("2085-", StringComparison.OrdinalIgnoreCase) Then
            ' Only the family is set here. Leaving the path out of the tag string depends on
            ' ProcessorType, not on this value.
            Return ControlLogixFamily.Micro800
        End If

        ' Unrecognised names stay Unknown, which still gets the old ForwardOpen option in
        ' ConnectionSizeParam.
        Return ControlLogixFamily.Unknown
    End Function

End Class
