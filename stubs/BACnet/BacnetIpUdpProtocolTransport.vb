' Stands in for the BACnet/IP UDP transport of the System.IO.BACnet library: one UDP socket,
' the BVLC header (Annex J) on everything sent, and the BVLC functions a client and a foreign
' device use (unicast, broadcast, forwarded NPDU, register foreign device, distribute broadcast).

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace System.IO.BACnet

    Public Class BacnetIpUdpProtocolTransport
        Implements IDisposable

        Friend Const BvlcType As Byte = &H81
        Friend Const BvlcResult As Byte = &H0
        Friend Const BvlcForwardedNpdu As Byte = &H4
        Friend Const BvlcRegisterForeignDevice As Byte = &H5
        Friend Const BvlcDistributeBroadcast As Byte = &H9
        Friend Const BvlcOriginalUnicast As Byte = &HA
        Friend Const BvlcOriginalBroadcast As Byte = &HB
        Friend Const DefaultPort As Integer = &HBAC0

        Private ReadOnly m_Port As Integer
        Private ReadOnly m_Exclusive As Boolean
        Private ReadOnly m_DontFragment As Boolean
        Private ReadOnly m_LocalIp As String
        Private m_Socket As Socket
        Private m_Stop As CancellationTokenSource

        ''' <summary>Raised for every NPDU received: buffer, offset, length and the sender's BACnet address.</summary>
        Friend Event MessageReceived(buffer As Byte(), offset As Integer, length As Integer, source As BacnetAddress)

        Public ReadOnly Property MaxPayload As Integer
        Public ReadOnly Property MaxAdpuLength As BacnetMaxAdpu

        ''' <summary>The foreign-device BBMD broadcasts go through, once registered; Nothing before.</summary>
        Friend Property ForeignBbmd As IPEndPoint

        Public Sub New(port As Integer, Optional useExclusivePort As Boolean = False, Optional dontFragment As Boolean = False,
                       Optional maxPayload As Integer = 1472, Optional localEndpointIp As String = "",
                       Optional maxApdu As BacnetMaxAdpu = BacnetMaxAdpu.MAX_APDU1476)
            m_Port = port
            m_Exclusive = useExclusivePort
            m_DontFragment = dontFragment
            m_LocalIp = If(localEndpointIp, "")
            Me.MaxPayload = maxPayload
            MaxAdpuLength = maxApdu
        End Sub

        Public ReadOnly Property LocalEndPoint As IPEndPoint
            Get
                Return If(m_Socket Is Nothing, Nothing, DirectCast(m_Socket.LocalEndPoint, IPEndPoint))
            End Get
        End Property

        ''' <summary>The port broadcasts are sent to: the configured one, else the standard 47808.</summary>
        Friend ReadOnly Property BroadcastPort As Integer
            Get
                Return If(m_Port = 0, DefaultPort, m_Port)
            End Get
        End Property

        Public Sub Start()
            Dim local As IPAddress = If(m_LocalIp.Length = 0, IPAddress.Any, IPAddress.Parse(m_LocalIp))
            Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Try
                If Not m_Exclusive Then s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                s.EnableBroadcast = True
                s.DontFragment = m_DontFragment
                s.Bind(New IPEndPoint(local, m_Port))
            Catch
                s.Dispose()
                Throw
            End Try
            m_Socket = s
            m_Stop = New CancellationTokenSource()
            Dim t As New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "BACnet/IP receive"}
            t.Start(m_Stop.Token)
        End Sub

        Private Sub ReceiveLoop(state As Object)
            Dim token = DirectCast(state, CancellationToken)
            Dim sock = m_Socket
            Dim buffer(65535) As Byte
            While Not token.IsCancellationRequested
                Dim remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Dim n As Integer
                Try
                    n = sock.ReceiveFrom(buffer, remote)
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
                    Continue While
                Catch
                    Exit While
                End Try
                Try
                    OnDatagram(buffer, n, DirectCast(remote, IPEndPoint))
                Catch
                    ' a malformed datagram is dropped
                End Try
            End While
        End Sub

        Private Sub OnDatagram(b As Byte(), n As Integer, remote As IPEndPoint)
            If n < 4 OrElse b(0) <> BvlcType Then Return
            Dim length As Integer = (CInt(b(2)) << 8) Or b(3)
            If length <> n Then Return
            Select Case b(1)
                Case BvlcOriginalUnicast, BvlcOriginalBroadcast, BvlcDistributeBroadcast
                    RaiseEvent MessageReceived(b, 4, n - 4, BacnetAddress.FromEndPoint(remote))
                Case BvlcForwardedNpdu
                    If n < 10 Then Return
                    Dim origin(5) As Byte
                    Array.Copy(b, 4, origin, 0, 6)
                    RaiseEvent MessageReceived(b, 10, n - 10, New BacnetAddress(BacnetAddressTypes.IP, 0, origin))
                Case Else
                    ' BVLC-Result and BBMD table functions carry no NPDU
            End Select
        End Sub

        Private Shared Function Frame(functionCode As Byte, npdu As Byte()) As Byte()
            Dim b(npdu.Length + 3) As Byte
            b(0) = BvlcType
            b(1) = functionCode
            b(2) = CByte(b.Length >> 8)
            b(3) = CByte(b.Length And &HFF)
            Array.Copy(npdu, 0, b, 4, npdu.Length)
            Return b
        End Function

        Friend Sub SendUnicast(npdu As Byte(), destination As BacnetAddress)
            SendRaw(Frame(BvlcOriginalUnicast, npdu), destination.ToEndPoint())
        End Sub

        ''' <summary>A local broadcast, and through the BBMD too when registered as a foreign device.</summary>
        Friend Sub SendBroadcast(npdu As Byte())
            Dim bbmd = ForeignBbmd
            If bbmd IsNot Nothing Then
                SendRaw(Frame(BvlcDistributeBroadcast, npdu), bbmd)
            Else
                SendRaw(Frame(BvlcOriginalBroadcast, npdu), New IPEndPoint(BroadcastAddress(), BroadcastPort))
            End If
        End Sub

        ''' <summary>The directed broadcast of the bound interface's subnet; 255.255.255.255 when bound to all.</summary>
        Private Function BroadcastAddress() As IPAddress
            Dim local As IPAddress = Nothing
            If Not IPAddress.TryParse(m_LocalIp, local) Then Return IPAddress.Broadcast
            For Each nic In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                For Each ua In nic.GetIPProperties().UnicastAddresses
                    If ua.Address.Equals(local) AndAlso ua.IPv4Mask IsNot Nothing Then
                        Dim ip = local.GetAddressBytes()
                        Dim mask = ua.IPv4Mask.GetAddressBytes()
                        For i As Integer = 0 To 3
                            ip(i) = ip(i) Or Not mask(i)
                        Next
                        Return New IPAddress(ip)
                    End If
                Next
            Next
            Return IPAddress.Broadcast
        End Function

        Friend Sub SendDistributeBroadcast(npdu As Byte(), bbmd As IPEndPoint)
            SendRaw(Frame(BvlcDistributeBroadcast, npdu), bbmd)
        End Sub

        Friend Sub SendRegisterForeignDevice(bbmd As IPEndPoint, ttlSeconds As Short)
            SendRaw(New Byte() {BvlcType, BvlcRegisterForeignDevice, 0, 6, CByte((ttlSeconds >> 8) And &HFF), CByte(ttlSeconds And &HFF)}, bbmd)
        End Sub

        Private Sub SendRaw(datagram As Byte(), ep As IPEndPoint)
            Dim s = m_Socket
            If s Is Nothing Then Throw New ObjectDisposedException(NameOf(BacnetIpUdpProtocolTransport), "the BACnet/IP transport is not started")
            s.SendTo(datagram, ep)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If m_Stop IsNot Nothing Then m_Stop.Cancel()
            Catch
            End Try
            Dim s = m_Socket
            m_Socket = Nothing
            If s IsNot Nothing Then s.Dispose()
        End Sub
    End Class

End Namespace
