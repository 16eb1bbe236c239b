Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.Json
Imports AutomatedSolutions.Licensing.OAS_License_Lib
Imports ProtoBuf

Namespace OASLicenseHub.Client
''' <summary>
''' Protobuf message envelope for TCP requests to LicenseHub
''' </summary>
<ProtoContract>
Public Class TcpMessageEnvelope
    <ProtoMember(1)> Public Property Type As String
    <ProtoMember(2)> Public Property PayloadJson As String = String.Empty
    <ProtoMember(3)> Public Property AuthToken As String
End Class

''' <summary>
''' TCP client for OAS License Hub service with anonymous authentication
''' Communicates using protobuf binary serialization with JSON payload inside
''' </summary>
Public Class LicenseHubClient
    Private ReadOnly _authToken As String
    Private ReadOnly _hostname As String
    Private ReadOnly _port As Integer
    Private ReadOnly _tempRnd As Random = New Random()

    ' Timeout values
    Private Const CommTimeout As Integer = 120000      ' 2 minutes for send operations
    Private Const ReceiveCommTimeout As Integer = 600000 ' 10 minutes for receive operations

    ' Certificate pinning fields
    ' When first connection is established, the server certificate thumbprint is stored
    ' in this client instance. All subsequent connections validate that the same certificate
    ' is presented. If a different certificate is detected, the connection is rejected.
    Private _pinnedCertificateThumbprint As String
    Private _certificatePinned As Boolean = False

    ' Connection synchronization lock
    ' Held for the whole request in SendMessageWithRetry (connection, certificate pinning,
    ' send and receive) and in ClearPinnedCertificate.
    Private ReadOnly _connectionLock As New Object()

    ' JSON serialization options
    Private Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .WriteIndented = True
    }

    ''' <summary>
    ''' Creates LicenseHubClient with OAS license content for anonymous authentication
    ''' </summary>
    ''' <param name="licenseRegContent">OAS license content to present to the server</param>
    Public Sub New(licenseRegContent As String, hostname As String, port As Integer)
        If String.IsNullOrWhiteSpace(licenseRegContent) Then
            Throw New ArgumentException("licenseReg content cannot be empty", NameOf(licenseRegContent))
        End If

        _authToken = licenseRegContent.Trim() ' Trim whitespace
        _hostname = hostname
        _port = port
    End Sub

    ''' <summary>
    ''' Validates server certificate for TOFU (Trust On First Use) pinning
    ''' </summary>
    Private Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        ' First connection - accept and pin the certificate
        If Not _certificatePinned OrElse String.IsNullOrEmpty(_pinnedCertificateThumbprint) Then
            Return True
        End If

        ' Validate certificate against pinned thumbprint
        If certificate IsNot Nothing Then
            Return String.Equals(certificate.GetCertHashString(), _pinnedCertificateThumbprint, StringComparison.OrdinalIgnoreCase)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Clears the pinned certificate thumbprint, disabling TOFU validation on subsequent connections.
    ''' The next connection will re-pin whatever certificate the server presents.
    ''' Thread-safe: protected by the internal connection lock.
    ''' </summary>
    Public Sub ClearPinnedCertificate()
        SyncLock _connectionLock
            _pinnedCertificateThumbprint = Nothing
            _certificatePinned = False
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gets the currently pinned certificate thumbprint (for diagnostic/logging purposes).
    ''' Returns Nothing if no certificate is pinned yet.
    ''' </summary>
    Public ReadOnly Property PinnedCertificateThumbprint As String
        Get
            Return _pinnedCertificateThumbprint
        End Get
    End Property

    ''' <summary>
    ''' Gets whether a certificate has been pinned via TOFU
    ''' </summary>
    Public ReadOnly Property IsCertificatePinned As Boolean
        Get
            Return _certificatePinned
        End Get
    End Property

    ''' <summary>
    ''' Requests Licenses based on current tags and drivers
    ''' Server extracts nodeGuid and company from licenseReg content
    ''' </summary>
    ''' <param name="nodeId">Node identifier</param>
    ''' <param name="requestedTags">Number of tags</param>
    ''' <param name="requestedDrivers">Array of driver names needed</param>
    Public Function RequestLicense(nodeId As String, requestedTags As Integer, requestedDrivers As String(), Optional nodeName As String = Nothing, Optional nodeGroup As String = Nothing) As LicenseResponse
        Dim request As New LicenseRequest With {
          .NodeId = nodeId,
          .RequestedTags = requestedTags,
          .RequestedDrivers = If(requestedDrivers IsNot Nothing, New List(Of String)(requestedDrivers), New List(Of String)),
          .NodeName = nodeName,
          .NodeGroup = nodeGroup
        }

        Dim payloadJson As String = JsonSerializer.Serialize(request, JsonOptions)
        Dim responseJson As String = SendMessage("LICENSE_REQUEST", payloadJson)
        Return JsonSerializer.Deserialize(Of LicenseResponse)(responseJson, JsonOptions)
    End Function

    ''' <summary>
    ''' Updates an existing Licenses with complete current state
    ''' Server extracts nodeGuid and company from licenseReg content
    ''' </summary>
    ''' <param name="nodeId">Node identifier</param>
    ''' <param name="newTags">Total number of tags</param>
    ''' <param name="newDrivers">Array of all driver names in use</param>
    Public Function UpdateLicense(nodeId As String, newTags As Integer, newDrivers As String(), Optional nodeName As String = Nothing, Optional nodeGroup As String = Nothing) As LicenseResponse
        Dim request As New LicenseRequest With {
          .NodeId = nodeId,
          .RequestedTags = newTags,
          .RequestedDrivers = If(newDrivers IsNot Nothing, New List(Of String)(newDrivers), New List(Of String)),
          .NodeName = nodeName,
          .NodeGroup = nodeGroup
        }

        Dim payloadJson As String = JsonSerializer.Serialize(request, JsonOptions)
        Dim responseJson As String = SendMessage("UPDATE_REQUEST", payloadJson)
        Return JsonSerializer.Deserialize(Of LicenseResponse)(responseJson, JsonOptions)
    End Function

    ''' <summary>
    ''' Sends heartbeat to maintain Licenses
    ''' Server extracts nodeGuid and company from licenseReg content
    ''' </summary>
    ''' <param name="nodeId">Node identifier</param>
    ''' <param name="currentTags">Current tag count</param>
    ''' <param name="currentDrivers">Array of currently used drivers</param>
    Public Function SendHeartbeat(nodeId As String, currentTags As Integer, Optional currentDrivers As String() = Nothing) As HeartbeatResponse
        Dim request As New HeartbeatRequest With {
          .NodeId = nodeId,
          .Timestamp = DateTime.UtcNow,
          .CurrentTags = currentTags,
          .CurrentDrivers = If(currentDrivers IsNot Nothing, New List(Of String)(currentDrivers), New List(Of String))
        }

        Dim payloadJson As String = JsonSerializer.Serialize(request, JsonOptions)
        Dim responseJson As String = SendMessage("HEARTBEAT", payloadJson)
        Return JsonSerializer.Deserialize(Of HeartbeatResponse)(responseJson, JsonOptions)
    End Function

    ''' <summary>
    ''' Releases all Licenses for this node
    ''' Server extracts nodeGuid and company from licenseReg content
    ''' </summary>
    Public Function ReleaseAll(nodeId As String) As Boolean
        Dim request As New ReleaseRequest With {
            .NodeId = nodeId,
          .ReleaseAll = True
        }

        Dim payloadJson As String = JsonSerializer.Serialize(request, JsonOptions)
        Dim responseJson As String = SendMessage("RELEASE", payloadJson)
        Dim response As ReleaseResponse = JsonSerializer.Deserialize(Of ReleaseResponse)(responseJson, JsonOptions)
        Return response?.Success
    End Function

    ''' <summary>
    ''' Releases specific tags and/or drivers from Licenses
    ''' Server extracts nodeGuid and company from licenseReg content
    ''' </summary>
    ''' <param name="nodeId">Node identifier</param>
    ''' <param name="tagsToRelease">Number of tags to release (optional)</param>
    ''' <param name="driversToRelease">Array of drivers to release (optional)</param>
    Public Function ReleasePartial(nodeId As String, tagsToRelease As Integer?, driversToRelease As String()) As Boolean

        Dim request As New ReleaseRequest With {
          .NodeId = nodeId,
          .ReleaseAll = False,
          .TagsToRelease = tagsToRelease,
          .DriversToRelease = If(driversToRelease IsNot Nothing, New List(Of String)(driversToRelease), Nothing)
        }

        Dim payloadJson As String = JsonSerializer.Serialize(request, JsonOptions)
        Dim responseJson As String = SendMessage("RELEASE", payloadJson)
        Dim response As ReleaseResponse = JsonSerializer.Deserialize(Of ReleaseResponse)(responseJson, JsonOptions)
        Return response?.Success
    End Function

    ''' <summary>
    ''' Gets current License Hub status including all active and pending Licenses
    ''' </summary>
    Public Function GetStatus() As LicenseHubStatus
        Dim responseJson As String = SendMessage("STATUS", "{}")
        Return JsonSerializer.Deserialize(Of LicenseHubStatus)(responseJson, JsonOptions)
    End Function

    ''' <summary>
    ''' Sends a request and receives a response using TCP with protobuf + JSON
    ''' Opens a new connection for each message, closing it after completion
    ''' </summary>
    Private Function SendMessage(messageType As String, payloadJson As String) As String
        Return SendMessageWithRetry(messageType, payloadJson, True)
    End Function

    ''' <summary>
    ''' Sends a request and receives a response using TCP with protobuf + JSON
    ''' Opens a new connection for each message, closing it after completion
    ''' Includes retry logic for authentication failures due to certificate changes
    ''' </summary>
    Private Function SendMessageWithRetry(messageType As String, payloadJson As String, allowRetry As Boolean) As String
        Dim responseJson As String
        Dim client As TcpClient = Nothing
        Dim sslStream As SslStream = Nothing

        SyncLock _connectionLock
            Try
                client = New TcpClient() With {
                    .ReceiveTimeout = ReceiveCommTimeout,
                    .SendTimeout = CommTimeout
                }

                client.Connect(_hostname, _port)

                ' Wrap stream in SSL/TLS
                sslStream = New SslStream(client.GetStream(), False, AddressOf ValidateServerCertificate, Nothing)

                ' Authenticate as client - certificate validation is done by the callback
                sslStream.AuthenticateAsClient(_hostname, Nothing, SslProtocols.Tls12 Or SslProtocols.Tls13, False)

                ' Certificate validation is handled by the ValidateServerCertificate callback

                ' Pin the server certificate on first connection (TOFU - Trust On First Use)
                If Not _certificatePinned AndAlso sslStream.RemoteCertificate IsNot Nothing Then
                    _pinnedCertificateThumbprint = sslStream.RemoteCertificate.GetCertHashString()
                    _certificatePinned = True
                End If

                ' Create message envelope with protobuf structure
                Dim request As New TcpMessageEnvelope() With {
                    .Type = messageType,
                    .PayloadJson = payloadJson,
                    .AuthToken = _authToken
                }

                ' Serialize to protobuf bytes
                Dim requestBytes As Byte()
                Using stream As New MemoryStream()
                    Serializer.Serialize(stream, request)
                    requestBytes = stream.ToArray()
                End Using

                ' Send using the SendData function which handles the protocol
                Dim responseBytes() As Byte = SendData(client, sslStream, requestBytes)

                ' Deserialize response using protobuf
                Dim response As TcpMessageEnvelope
                If responseBytes Is Nothing OrElse responseBytes.Length = 0 Then
                    Throw New InvalidOperationException("Empty response from server")
                End If

                Using stream As New MemoryStream(responseBytes)
                    response = Serializer.Deserialize(Of TcpMessageEnvelope)(stream)
                End Using

                ' Check for authentication failure
                If response?.Type = "AUTH_ERROR" Then
                    Throw New UnauthorizedAccessException("Authentication failed - invalid licenseReg")
                End If

                ' Extract JSON payload
                responseJson = If(response?.PayloadJson, String.Empty)

                ' Success! Connection will be closed in Finally block

            Catch ex As AuthenticationException When allowRetry
                ' Certificate changed - clear pinned cert and retry once
                _pinnedCertificateThumbprint = Nothing
                _certificatePinned = False
                responseJson = SendMessageWithRetry(messageType, payloadJson, False) ' Retry once with new connection
                Return responseJson
            Finally
            ' Ensure connection is closed on success, authentication error, or unexpected error
            Try
                If sslStream IsNot Nothing Then
                    sslStream.Close()
                End If
                client?.Close()
            Catch
                ' Suppress any exceptions during cleanup
            End Try
            End Try
        End SyncLock

        Return responseJson
    End Function

    Private Function SendData(client As TcpClient, stream As Stream, sdata As Byte()) As Byte()
        Dim tmpHandshake As Integer = _tempRnd.Next(1073736821)
        If tmpHandshake = 0 Then tmpHandshake = 1
        Dim SparkplugBClientSend As New BrilaRel.Client_Send With {.Version = 1, .ClientHandshake = tmpHandshake, .Handshake = 0, .Length = sdata.Length}
        Dim tmpSendBytes() As Byte
        Using tmpStream = New MemoryStream
            ProtoBuf.Serializer.Serialize(tmpStream, SparkplugBClientSend)
            tmpSendBytes = tmpStream.ToArray
        End Using
        Dim tmpHeaderLen As Integer = tmpSendBytes.Length + 12

        Dim buffer() As Byte = New Byte(sdata.Length + tmpHeaderLen - 1) {}
        Array.Copy(BitConverter.GetBytes(CDbl(1)), buffer, 8)
        Array.Copy(BitConverter.GetBytes(tmpSendBytes.Length), 0, buffer, 8, 4)
        Array.Copy(tmpSendBytes, 0, buffer, 12, tmpSendBytes.Length)
        Array.Copy(sdata, 0, buffer, tmpHeaderLen, sdata.Length)

        stream.Write(buffer, 0, buffer.Length)

        stream.Flush()

        Dim incomingDataArray() As Byte
        Dim completeDataList As List(Of Byte) = New List(Of Byte)
        Dim totalReadLen As Integer = 0
        Dim totalDataLen As Double = 0
        Dim tmpServerSend As BrilaRel.Server_Send
        Dim bytesRead As Integer
        client.ReceiveBufferSize = 1024

        ' Read response
        Dim recBuffer(1023) As Byte

        bytesRead = stream.Read(recBuffer, 0, recBuffer.Length)

        While (bytesRead > 0)
            Dim subBufferStart As Integer = 0

            If totalReadLen = 0 Then
                totalDataLen = BitConverter.ToDouble(recBuffer, 0)
                If totalDataLen = 0 Then
                    Return Array.Empty(Of Byte)
                End If

                subBufferStart = 8

                If totalDataLen = 1 Then
                    Dim tmpMDNSRegLen As Integer = BitConverter.ToInt32(recBuffer, 8)

                    Dim tmpServerSendBytes() As Byte = New Byte(tmpMDNSRegLen - 1) {}

                    For i = 0 To tmpMDNSRegLen - 1
                        tmpServerSendBytes(i) = recBuffer(12 + i)
                    Next

                    Using tmpStream = New MemoryStream(tmpServerSendBytes)
                        tmpServerSend = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Server_Send)(tmpStream)
                    End Using
                    totalDataLen = tmpServerSend.Length

                    subBufferStart = 12 + tmpMDNSRegLen
                End If

            End If
            Dim subBufferLen As Integer = bytesRead - subBufferStart


            If subBufferLen > 0 Then
                Dim completeSubBuffer() As Byte = New Byte(subBufferLen - 1) {}
                Array.Copy(recBuffer, subBufferStart, completeSubBuffer, 0, subBufferLen)
                completeDataList.AddRange(completeSubBuffer)
                totalReadLen += completeSubBuffer.Length

            End If
            If totalReadLen >= totalDataLen Then
                Exit While
            End If
            client.ReceiveBufferSize = totalDataLen
            recBuffer = New Byte(client.ReceiveBufferSize - 1) {}
            bytesRead = stream.Read(recBuffer, 0, recBuffer.Length)
        End While


        incomingDataArray = completeDataList.ToArray

        Return incomingDataArray
    End Function

End Class
End Namespace
