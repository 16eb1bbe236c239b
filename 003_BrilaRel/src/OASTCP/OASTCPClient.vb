Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates

Namespace OASTCP
''' <summary>
''' Client used for OASTCP to connect to a OASTCP server.
''' 
''' 8/29/2016
''' </summary>
Friend Class OASTCPClient
    Implements IOPCWCF
    Private client As TcpClient = Nothing
    Private m_stream As Stream = Nothing

    Private m_secure As Boolean = False
    Private m_serverName As String = ""
    'Set to a valid cert to use a different cert than default for client auth.
    Private m_clientCert As X509Certificate2 = Nothing

    Private Const defaultport As Integer = 58727
    Private Const defaulthost As String = "localhost"
    Private Const commtimeout As Integer = 120000 '2 minutes, in milliseconds
    Private Const receivecommtimeout As Integer = commtimeout * 5 'give a little extra for the receieve.

    Private m_UseProtobuf As Boolean = False
    Private m_FENREVELVersion As Short
    Private m_ClientHandshake As Integer = 0
    Private m_Handshake As Integer = 0
    Private m_HandshakeOffset As Short = 0
    Private m_tempRnd As New Random
    Private m_msgStartCount As Long = 0
    Private m_msgCompleteCount As Long = 0
    Private m_activeA As String = ""
    Private m_activeB As String = ""
    Private m_ABSent As Boolean = False
    Private m_BaseInstanceID As String = ""

    ''' <summary>
    '''   The opt-in flag for the secure binary protocol. When true, every
    '''   outgoing connection that was not already requested as secure is
    '''   forced through TLS on the secure binary ports (58732 primary,
    '''   58733 backup) instead of the plaintext ports (58727 / 58737).
    '''   The flag defaults to False.
    ''' </summary>
    Friend Shared UseSecureBinary As Boolean = False
    Friend Shared SecureBinaryPort As Integer = 58732
    Friend Shared SecureBinaryBackupPort As Integer = 58733
    Friend Shared PlaintextPrimaryPort As Integer = defaultport
    Friend Shared PlaintextBackupPort As Integer = 58737

    ''' <summary>
    '''   SHA-1 thumbprint (hex) of the local X509 certificate used for
    '''   client authentication. When set, no client cert was given and
    '''   UseSecureBinary is true, the client looks it up in the certificate
    '''   stores by this thumbprint and attaches it as the client cert.
    ''' </summary>
    Friend Shared ClientCertThumbprint As String = ""

    Public Sub New()
        'Nothing to do
    End Sub

    ''' <summary>
    ''' Connects to an hostname server at a specified port.
    ''' </summary>
    ''' <param name="hostname"></param>
    ''' <param name="port"></param>
    ''' <param name="secure"></param>
    ''' <remarks></remarks>
    Friend Sub Connect(hostname As String, port As Integer, secure As Boolean)
        m_secure = secure
        m_serverName = hostname
        Connect(hostname, port)
    End Sub

    ''' <summary>
    ''' Connects to an hostname server at a specified port using a specified client cert.
    ''' This only applies if secure=true
    ''' </summary>
    ''' <param name="hostname"></param>
    ''' <param name="port"></param>
    ''' <param name="secure"></param>
    ''' <param name="clientCert"></param>
    ''' <remarks></remarks>
    Friend Sub Connect(hostname As String, port As Integer, secure As Boolean, clientCert As X509Certificate2)
        m_clientCert = clientCert
        m_secure = secure
        m_serverName = hostname
        Connect(hostname, port)
    End Sub

    ''' <summary>
    ''' Connects to an hostname server at a specified port.
    ''' </summary>
    ''' <param name="hostname"></param>
    ''' <param name="port"></param>
    ''' <remarks></remarks>
    Friend Sub Connect(hostname As String, port As Integer)
        ' If the operator enabled the secure binary path, override whatever
        ' port the caller asked for and force the corresponding secure binary
        ' port (58732 primary or 58733 backup).
        If UseSecureBinary AndAlso Not m_secure Then
            port = If(port = PlaintextBackupPort, SecureBinaryBackupPort, SecureBinaryPort)
            m_secure = True
            m_serverName = hostname
            If m_clientCert Is Nothing Then m_clientCert = ResolveConfiguredClientCert()
        End If

        Dim address As IPAddress = Nothing
        Try
            Dim ips As IPAddress() = Dns.GetHostAddresses(hostname)
            For Each ip In ips
                If ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then 'Dont join the workplace yet...
                    address = ip
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        If address Is Nothing Then Throw New ApplicationException("Could not resolve hostname to IP: " & hostname)

        Dim remoteEndPoint As New IPEndPoint(address, port)
        Connect(remoteEndPoint)
        'When I connect make sure to clear the start and complete count
        m_msgCompleteCount = m_msgStartCount
    End Sub

    ''' <summary>
    ''' Connects to a remote server.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub Connect(remoteHost As IPEndPoint)
        Try
            Me.Close() 'just in case something is still open on this client. 
            client = New TcpClient()
            With client
                .ReceiveTimeout = receivecommtimeout
                .SendTimeout = commtimeout
            End With

            client.Connect(remoteHost)
            If m_secure Then
                Dim sslStream As New SslStream(client.GetStream, False, AddressOf ValidateServerCert)
                Dim serverName As String = If(m_serverName <> "", m_serverName, remoteHost.Address.ToString)
                'Present the client cert when one was provided (mutual TLS).
                If m_clientCert IsNot Nothing Then
                    Dim certs As New X509CertificateCollection()
                    certs.Add(m_clientCert)
                    sslStream.AuthenticateAsClient(serverName, certs, SslProtocols.None, False)
                Else
                    sslStream.AuthenticateAsClient(serverName)
                End If
                m_stream = sslStream
            Else
                m_stream = client.GetStream
            End If
        Catch ex As Exception
            Throw
        End Try

        'When I connect make sure to clear the start and complete count
        m_msgCompleteCount = m_msgStartCount
    End Sub

    ''' <summary>
    '''   Accepts the server certificate when it passes normal validation,
    '''   or when its SHA-1 thumbprint matches the per-host
    '''   trust-on-first-use pin held by NodeTrustStore. See
    '''   NodeTrustStore for the residual TOFU caveat.
    ''' </summary>
    Private Function ValidateServerCert(sender As Object, cert As X509Certificate, chain As X509Chain, errors As SslPolicyErrors) As Boolean
        Return NodeTrustStore.IsTrusted(m_serverName, cert, errors)
    End Function

    ''' <summary>
    '''   Resolves ClientCertThumbprint to a local X509Certificate2 by
    '''   walking both LocalMachine and CurrentUser stores. The user store
    '''   is tried first so a development cert can override a stale machine
    '''   cert. Returns Nothing if no thumbprint is configured or the cert
    '''   is not installed.
    ''' </summary>
    Private Shared Function ResolveConfiguredClientCert() As X509Certificate2
        Dim thumb As String = (If(ClientCertThumbprint, "")).Trim().Replace(" ", "").ToUpperInvariant()
        If thumb = "" Then Return Nothing
        For Each loc As StoreLocation In {StoreLocation.CurrentUser, StoreLocation.LocalMachine}
            Try
                Dim store As New X509Store(StoreName.My, loc)
                store.Open(OpenFlags.ReadOnly)
                Try
                    For Each c In store.Certificates
                        If String.Equals(c.Thumbprint, thumb, StringComparison.OrdinalIgnoreCase) Then
                            Return c
                        End If
                    Next
                Finally
                    store.Close()
                End Try
            Catch
                ' Store unavailable for this user; fall through to the
                ' next location.
            End Try
        Next
        Return Nothing
    End Function

    Private Function StreamHasData() As Boolean
        If m_secure Then Return False
        Dim ns As NetworkStream = TryCast(m_stream, NetworkStream)
        Return (ns IsNot Nothing AndAlso ns.DataAvailable) 'Returns false if stream is null or nothing is in it.
    End Function

    Private Shared Function ReadAtLeast(stream As Stream, ByRef bytes() As Byte, bytesRead As Integer, needed As Integer) As Integer
        If bytes.Length < needed Then ReDim Preserve bytes(needed - 1)
        Do While bytesRead < needed
            Dim n As Integer = stream.Read(bytes, bytesRead, needed - bytesRead)
            If n <= 0 Then Throw New IOException("Connection closed before the message header was complete.")
            bytesRead += n
        Loop
        Return bytesRead
    End Function

    Friend Sub Close()
        If m_stream IsNot Nothing Then
            Try
                m_stream.Dispose()
            Catch
            End Try
            m_stream = Nothing
        End If

        If client IsNot Nothing Then
            Try
                client.Close()
            Catch ex As Exception
                'Nothing to do here
            End Try
        End If
        'When I close make sure to clear the start and complete count
        m_msgCompleteCount = m_msgStartCount
    End Sub

    ''' <summary>
    ''' Call to enter a request into the database.
    ''' </summary>
    ''' <param name="sdata">Server Data to get. This must be a O;AS structure. Contains the Byte array of the ServerData.</param>
    ''' <remarks></remarks>
    Protected Function SendData(sdata() As Byte, startHeader As Integer, A As String, B As String, IsLDC As Boolean) As Byte()
        Dim myCount As Long = Interlocked.Increment(m_msgStartCount) - 1
        Do Until myCount <= m_msgCompleteCount
            Thread.Sleep(100)
        Loop

        'First we have to hand shake. 
        If Not CheckAB(A, B, IsLDC) Then
            'If we failed the handshake then we need to clear all stored info
            m_msgCompleteCount += 1
            Throw New ApplicationException("Network Error")
        End If
        Try
            Dim stream As Stream = m_stream
            Dim bytesToSend() As Byte = Me.CreateDataMessage(sdata, startHeader)
            'Allocate enough bytes to cover our message.
            client.SendBufferSize = bytesToSend.Length

            stream.Write(bytesToSend, 0, bytesToSend.Length)

            client.ReceiveBufferSize = 1024
            Dim bytes(client.ReceiveBufferSize - 1) As Byte
            Dim bytesRead As Integer = 0
            Dim ReceivedData As New List(Of Byte)
            Dim Datareceived As Integer = 0
            Dim msglen As Double = 0
            Dim headerRead As Boolean = False

            bytesRead = stream.Read(bytes, 0, bytes.Length)

            Do While bytesRead > 0
                Dim datasize As Integer = 0
                If Not headerRead Then
                    headerRead = True
                    bytesRead = ReadAtLeast(stream, bytes, bytesRead, 8)
                    msglen = BitConverter.ToDouble(bytes, 0)
                    'If value is zero the complete process should stop.
                    If msglen = 0 Then m_msgCompleteCount += 1 : Return Nothing
                    datasize = 8
                    If msglen = 1 Then
                        'Read the Int32 size of my object from bytes 8 through the next 4 bytes
                        bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12)
                        Dim objectsize As Integer = BitConverter.ToInt32(bytes, 8)
                        bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12 + objectsize)
                        'Now read the object based on that length from byte 12 to the end of the object length.
                        Dim servData(objectsize - 1) As Byte
                        For loopCntr As Integer = 0 To objectsize - 1
                            servData(loopCntr) = bytes(12 + loopCntr)
                        Next

                        Dim thedata As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(servData))
                        Dim oldVersion As Short = m_FENREVELVersion

                        m_FENREVELVersion = thedata.OASVersion

                        Dim serverHandshake As Integer = thedata.Handshake

                        If m_HandshakeOffset = 0 Then m_HandshakeOffset = CShort(thedata.Offset - 4811) 'Store the offset

                        m_Handshake = serverHandshake + m_HandshakeOffset - m_ClientHandshake 'Subtract out my local handshake

                        'calculate Length without my alloted handshake.
                        msglen = thedata.Length

                        m_UseProtobuf = True
                        datasize = objectsize + 12
                    Else
                        m_FENREVELVersion = 0
                        m_UseProtobuf = False
                    End If
                End If
                Dim newDatalen As Integer = bytesRead - datasize
                Dim newData(newDatalen - 1) As Byte
                Array.Copy(bytes, datasize, newData, 0, newDatalen)

                ReceivedData.AddRange(newData)
                Datareceived += newData.Length
                'If we have read all the data quit the loop
                If Me.StreamHasData = False AndAlso Datareceived >= msglen Then Exit Do
                client.ReceiveBufferSize = msglen
                ReDim bytes(client.ReceiveBufferSize - 1)
                bytesRead = stream.Read(bytes, 0, bytes.Length)
            Loop

            If Not CheckAB(A, B, IsLDC) Then
                Throw New ApplicationException("Network Error")
            Else
                m_msgCompleteCount += 1
                Return ReceivedData.ToArray
            End If
        Catch ex As Exception
            'In any other case fail everything
            m_msgCompleteCount += 1
            Throw ex
        End Try
    End Function

    Protected Function SendDataWithProgress(sdata() As Byte, startHeader As Integer, A As String, B As String, IsLDC As Boolean, progressCallback As Action(Of Integer, Integer)) As Byte()
        Dim myCount As Long = Interlocked.Increment(m_msgStartCount) - 1
        Do Until myCount <= m_msgCompleteCount
            Thread.Sleep(100)
        Loop

        'First we have to hand shake.
        If Not CheckAB(A, B, IsLDC) Then
            'If we failed the handshake then we need to clear all stored info
            m_msgCompleteCount += 1
            Throw New ApplicationException("Network Error")
        End If
        Try
            Dim stream As Stream = m_stream
            Dim bytesToSend() As Byte = Me.CreateDataMessage(sdata, startHeader)
            'Allocate enough bytes to cover our message.

            'Chunked write for large payloads so we can report progress.
            Dim chunkSize As Integer = 65536
            Dim sent As Integer = 0
            Dim totalLen As Integer = bytesToSend.Length
            client.SendBufferSize = Math.Min(chunkSize, totalLen)
            While sent < totalLen
                Dim remaining As Integer = totalLen - sent
                Dim toSend As Integer = Math.Min(chunkSize, remaining)
                stream.Write(bytesToSend, sent, toSend)
                sent += toSend
                If progressCallback IsNot Nothing Then progressCallback.Invoke(sent, totalLen)
            End While

            client.ReceiveBufferSize = 1024
            Dim bytes(client.ReceiveBufferSize - 1) As Byte
            Dim bytesRead As Integer = 0
            Dim ReceivedData As New List(Of Byte)
            Dim Datareceived As Integer = 0
            Dim msglen As Double = 0
            Dim headerRead As Boolean = False

            bytesRead = stream.Read(bytes, 0, bytes.Length)

            Do While bytesRead > 0
                Dim datasize As Integer = 0
                If Not headerRead Then
                    headerRead = True
                    bytesRead = ReadAtLeast(stream, bytes, bytesRead, 8)
                    msglen = BitConverter.ToDouble(bytes, 0)
                    'If value is zero the complete process should stop.
                    If msglen = 0 Then m_msgCompleteCount += 1 : Return Nothing
                    datasize = 8
                    If msglen = 1 Then
                        'Read the Int32 size of my object from bytes 8 through the next 4 bytes
                        bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12)
                        Dim objectsize As Integer = BitConverter.ToInt32(bytes, 8)
                        bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12 + objectsize)
                        'Now read the object based on that length from byte 12 to the end of the object length.
                        Dim servData(objectsize - 1) As Byte
                        For loopCntr As Integer = 0 To objectsize - 1
                            servData(loopCntr) = bytes(12 + loopCntr)
                        Next

                        Dim thedata As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(servData))
                        Dim oldVersion As Short = m_FENREVELVersion

                        m_FENREVELVersion = thedata.OASVersion

                        Dim serverHandshake As Integer = thedata.Handshake

                        If m_HandshakeOffset = 0 Then m_HandshakeOffset = CShort(thedata.Offset - 4811) 'Store the offset

                        m_Handshake = serverHandshake + m_HandshakeOffset - m_ClientHandshake 'Subtract out my local handshake

                        'calculate Length without my alloted handshake.
                        msglen = thedata.Length

                        m_UseProtobuf = True
                        datasize = objectsize + 12
                    Else
                        m_FENREVELVersion = 0
                        m_UseProtobuf = False
                    End If
                End If
                Dim newDatalen As Integer = bytesRead - datasize
                Dim newData(newDatalen - 1) As Byte
                Array.Copy(bytes, datasize, newData, 0, newDatalen)

                ReceivedData.AddRange(newData)
                Datareceived += newData.Length
                'If we have read all the data quit the loop
                If Me.StreamHasData = False AndAlso Datareceived >= msglen Then Exit Do
                client.ReceiveBufferSize = msglen
                ReDim bytes(client.ReceiveBufferSize - 1)
                bytesRead = stream.Read(bytes, 0, bytes.Length)
            Loop

            If Not CheckAB(A, B, IsLDC) Then
                Throw New ApplicationException("Network Error")
            Else
                m_msgCompleteCount += 1
                Return ReceivedData.ToArray
            End If
        Catch ex As Exception
            'In any other case fail everything
            m_msgCompleteCount += 1
            Throw ex
        End Try
    End Function

    Protected Function CheckAB(A As String, B As String, IsLDC As Boolean) As Boolean
        If m_FENREVELVersion >= 311 Then
            Dim resend As Boolean = False
            'If LDC then never send A B command.
            If IsLDC = False Then
                If m_ABSent = False Then
                    resend = True
                ElseIf A <> m_activeA Then
                    resend = True
                ElseIf B <> m_activeB Then
                    resend = True
                End If
            End If

            If resend Then
                Try
                    If IsLDC = False Then
                        'Send Main Functions A, B Command
                        Dim TheRequest(0) As Byte
                        TheRequest(0) = 10
                        Dim stream As Stream = m_stream
                        Dim bytesToSend() As Byte = Me.CreateDataMessage(TheRequest, 1)
                        'Allocate enough bytes to cover our message.
                        client.SendBufferSize = bytesToSend.Length

                        stream.Write(bytesToSend, 0, bytesToSend.Length)

                        client.ReceiveBufferSize = 1024
                        Dim bytes(client.ReceiveBufferSize - 1) As Byte
                        Dim bytesRead As Integer = 0
                        Dim ReceivedData As New List(Of Byte)
                        Dim Datareceived As Integer = 0
                        Dim msglen As Double = 0
                        Dim headerRead As Boolean = False

                        bytesRead = stream.Read(bytes, 0, bytes.Length)

                        Do While bytesRead > 0
                            Dim datasize As Integer = 0
                            If Not headerRead Then
                                headerRead = True
                                bytesRead = ReadAtLeast(stream, bytes, bytesRead, 8)
                                msglen = BitConverter.ToDouble(bytes, 0)
                                'If value is zero the complete process should stop.
                                If msglen = 0 Then Return False
                                datasize = 8
                                If msglen = 1 Then
                                    'Read the Int32 size of my object from bytes 8 through the next 4 bytes
                                    bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12)
                                    Dim objectsize As Integer = BitConverter.ToInt32(bytes, 8)
                                    bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12 + objectsize)
                                    'Now read the object based on that length from byte 12 to the end of the object length.
                                    Dim servData(objectsize - 1) As Byte
                                    For loopCntr As Integer = 0 To objectsize - 1
                                        servData(loopCntr) = bytes(12 + loopCntr)
                                    Next

                                    Dim thedata As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(servData))
                                    m_FENREVELVersion = thedata.OASVersion

                                    Dim serverHandshake As Integer = thedata.Handshake

                                    If m_HandshakeOffset = 0 Then m_HandshakeOffset = CShort(thedata.Offset - 4811) 'Store the offset

                                    m_Handshake = serverHandshake + m_HandshakeOffset - m_ClientHandshake 'Subtract out my local handshake

                                    'calculate Length without my alloted handshake.
                                    msglen = thedata.Length
                                    m_UseProtobuf = True
                                    datasize = objectsize + 12
                                Else
                                    m_FENREVELVersion = 0
                                    m_UseProtobuf = False
                                End If
                            End If
                            Dim newDatalen As Integer = bytesRead - datasize
                            Dim newData(newDatalen - 1) As Byte
                            Array.Copy(bytes, datasize, newData, 0, newDatalen)

                            ReceivedData.AddRange(newData)
                            Datareceived += newData.Length
                            'If we have read all the data quit the loop
                            If Me.StreamHasData = False AndAlso Datareceived >= msglen Then Exit Do
                            client.ReceiveBufferSize = msglen
                            ReDim bytes(client.ReceiveBufferSize - 1)
                            bytesRead = stream.Read(bytes, 0, bytes.Length)
                        Loop

                        'Deserialize Received Data, Its a string array of instanceID and AssemblykeyID/Value array.
                        Dim TheReceivedData() As String = ProtoBuf.Serializer.Deserialize(Of String())(New MemoryStream(ReceivedData.ToArray))
                        Dim BaseInstanceid As String = TheReceivedData(0)
                        m_BaseInstanceID = TheReceivedData(1)
                        'Now create the A B value based on kist data and received Data.
                        Dim ABStr As String = BrilaRel.ABFunctions.ComputeABAsString(A, B)
                        Dim bytesABStr() As Byte = BrilaRel.ABFunctions.ComputeAB(BaseInstanceid, ABStr)

                        ' Reinitialize Stream data so I can send the final O;A;B;V
                        ReDim bytes(client.ReceiveBufferSize - 1)
                        bytesRead = 0
                        ReceivedData = New List(Of Byte)
                        Datareceived = 0
                        msglen = 0


                        'Send the AB Value and the Length.
                        Dim ThePacket(35) As Byte
                        bytesABStr.CopyTo(ThePacket, 4)

                        'First 4 bytes of packet represent the version. In this case 1.1.1.1
                        ThePacket(0) = 1
                        ThePacket(1) = 1
                        ThePacket(2) = 1
                        ThePacket(3) = 1

                        Dim bytesToSend2() As Byte = Me.CreateDataMessage(ThePacket, 1)
                        'Allocate enough bytes to cover our message.
                        client.SendBufferSize = bytesToSend2.Length

                        stream.Write(bytesToSend2, 0, bytesToSend2.Length)

                        client.ReceiveBufferSize = 1024
                        ReDim bytes(client.ReceiveBufferSize - 1)
                        bytesRead = 0
                        ReceivedData = New List(Of Byte)
                        Datareceived = 0
                        msglen = 0
                        headerRead = False

                        bytesRead = stream.Read(bytes, 0, bytes.Length)

                        Do While bytesRead > 0
                            Dim datasize As Integer = 0
                            If Not headerRead Then
                                headerRead = True
                                bytesRead = ReadAtLeast(stream, bytes, bytesRead, 8)
                                msglen = BitConverter.ToDouble(bytes, 0)
                                'If value is zero the complete process should stop.
                                If msglen = 0 Then Return False
                                datasize = 8
                                If msglen = 1 Then
                                    'Read the Int32 size of my object from bytes 8 through the next 4 bytes
                                    bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12)
                                    Dim objectsize As Integer = BitConverter.ToInt32(bytes, 8)
                                    bytesRead = ReadAtLeast(stream, bytes, bytesRead, 12 + objectsize)
                                    'Now read the object based on that length from byte 12 to the end of the object length.
                                    Dim servData(objectsize - 1) As Byte
                                    For loopCntr As Integer = 0 To objectsize - 1
                                        servData(loopCntr) = bytes(12 + loopCntr)
                                    Next

                                    Dim thedata As Server_Send = ProtoBuf.Serializer.Deserialize(Of Server_Send)(New MemoryStream(servData))
                                    m_FENREVELVersion = thedata.OASVersion

                                    Dim serverHandshake As Integer = thedata.Handshake

                                    If m_HandshakeOffset = 0 Then m_HandshakeOffset = CShort(thedata.Offset - 4811) 'Store the offset

                                    m_Handshake = serverHandshake + m_HandshakeOffset - m_ClientHandshake 'Subtract out my local handshake

                                    'calculate Length without my alloted handshake.
                                    msglen = thedata.Length
                                    m_UseProtobuf = True
                                    datasize = objectsize + 12
                                Else
                                    m_FENREVELVersion = 0
                                    m_UseProtobuf = False
                                End If
                            End If
                            Dim newDatalen As Integer = bytesRead - datasize
                            Dim newData(newDatalen - 1) As Byte
                            Array.Copy(bytes, datasize, newData, 0, newDatalen)

                            ReceivedData.AddRange(newData)
                            Datareceived += newData.Length
                            'If we have read all the data quit the loop
                            If Me.StreamHasData = False AndAlso Datareceived >= msglen Then Exit Do
                            client.ReceiveBufferSize = msglen
                            ReDim bytes(client.ReceiveBufferSize - 1)
                            bytesRead = stream.Read(bytes, 0, bytes.Length)
                        Loop

                        'Successful A,B Command should return byte array {1, 1, 1, 1}
                        Dim ResultCode() As Byte = ReceivedData.ToArray
                        If ResultCode.Length = 4 AndAlso ResultCode(0) = 1 AndAlso ResultCode(1) = 1 AndAlso ResultCode(2) = 1 AndAlso ResultCode(3) = 1 Then
                            m_activeA = A
                            m_activeB = B
                            m_ABSent = True
                        End If
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If
        End If

        Return True
    End Function
    ''' <summary>
    ''' Creates the proper data to send across the wire.
    ''' </summary>
    ''' <param name="data">Data to send</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CreateDataMessage(data() As Byte, startHeader As Integer) As Byte()
        Dim NewDataBegin As Integer = 8

        If startHeader > 0 Then
            'Create a new Iteration of the client handshake
            m_ClientHandshake = m_tempRnd.Next(1073736821)
            If m_ClientHandshake = 0 Then m_ClientHandshake = 1


            'Create the clients send data
            Dim tempstream As New MemoryStream
            Dim TheData As New Client_Send
            TheData.Version = 1
            TheData.ClientHandshake = m_ClientHandshake
            If m_Handshake = 0 Then
                TheData.Handshake = 0
            Else
                TheData.Handshake = m_Handshake + 2184 'Adding common number of my choice12345678
            End If
            TheData.Length = data.Length
            'Convert the object into a byte stream
            ProtoBuf.Serializer.Serialize(tempstream, TheData)
            Dim tempBytes() As Byte = tempstream.ToArray
            NewDataBegin = tempBytes.Length + 12

            'Allocate enough to add in the size of the temp buffer
            Dim newArray((data.Length + NewDataBegin) - 1) As Byte
            'Move the length
            Array.Copy(BitConverter.GetBytes(CDbl(startHeader)), newArray, 8)

            'Add the number of bytes for int32
            Array.Copy(BitConverter.GetBytes(tempBytes.Length), 0, newArray, 8, 4)

            'Copy the serialized protobuff data over.
            Array.Copy(tempBytes, 0, newArray, 12, tempBytes.Length)

            'Copy the data to send over
            Array.Copy(data, 0, newArray, NewDataBegin, data.Length)
            Return newArray
        Else
            'Allocate enough to add in the size of the temp buffer
            Dim newArray((data.Length + NewDataBegin) - 1) As Byte
            'Move the length
            Array.Copy(BitConverter.GetBytes(CDbl(data.Length)), newArray, 8)

            'Copy the data to send over
            Array.Copy(data, 0, newArray, NewDataBegin, data.Length)
            Return newArray
        End If
    End Function

#Region "Interface Methods"
    Friend Function SecureOPCSystems(Value() As Byte) As Byte() Implements IOPCWCF.SecureOPCSystems
        Return SendData(Value, 0, "", "", False)
    End Function

    Friend Function SecureBrilaRel(Value() As Byte, A As String, B As String, IsLDC As Boolean) As Byte() Implements IOPCWCF.SecureBrilaRel
        Return SendData(Value, 1, A, B, IsLDC)
    End Function

    ''' <summary>
    ''' Secure BrilaRel with upload progress reporting for large payloads.
    ''' </summary>
    Friend Function SecureBrilaRelWithProgress(Value() As Byte, A As String, B As String, IsLDC As Boolean, progressCallback As Action(Of Integer, Integer)) As Byte() Implements IOPCWCF.SecureBrilaRelWithProgress
        Return SendDataWithProgress(Value, 1, A, B, IsLDC, progressCallback)
    End Function

    Friend Function UseProtobuf() As Boolean Implements IOPCWCF.UseProtobuf
        Return m_UseProtobuf
    End Function

    Friend Function OASVersion() As Short Implements IOPCWCF.OASVersion
        Return m_FENREVELVersion
    End Function

    ''' <summary>
    ''' Returns the BaseInstanceID that the Server sends over on the Main Functions A,B Handshake portion
    ''' of the connection.
    ''' </summary>
    ''' <returns></returns>
    Friend Function BaseInstanceID() As String Implements IOPCWCF.BaseInstanceID
        Return m_BaseInstanceID
    End Function
#End Region
End Class
End Namespace
