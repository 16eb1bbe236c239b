' Sends queued byte messages by UDP to one fixed address and port. SendNewMessage stores the
' newest payload and rate in a ClassUDPTransmitMessage and records which local adapter address to
' bind. A 30 ms timer runs TransmitMessage, which fetches the next message based on the last
' transmit time, encrypts it when UDPCrypto is enabled and starts an asynchronous send.
' m_WaitingForSendComplete keeps at most one send outstanding: it is set before BeginSend and
' cleared by SendCallback or by the error paths. The UdpClient is created on first use, rebuilt
' when the adapter address changes and rebuilt after any send failure.
Imports BrateRa
Imports System.Net.Sockets
Imports System.Net
Imports Google.Protobuf
Imports VB = Microsoft.VisualBasic
Imports System.Threading

Public Class ClassUDPSender

    Private m_SystemError_01 As Boolean = False
    ''' <summary>
    ''' Each flag latches one error kind. A failure is logged once when it starts and a success or
    ''' OK once when it clears, rather than on every tick.
    ''' </summary>
    Private m_SystemError_Transmit_01 As Boolean = False
    Private m_SystemError_Transmit_02 As Boolean = False
    Private m_SystemError_Transmit_03 As Boolean = False
    Private m_SystemError_Transmit_04 As Boolean = False

    Private udpSender As UdpClient
    Private endAddress As IPAddress
    Private endPoint As IPEndPoint

    Private m_LastNetworkAdapterIPAddress As String = ""
    ''' <summary>
    ''' Written by SendNewMessage; an empty string means send from the default interface.
    ''' m_LastNetworkAdapterIPAddress holds the address the current udpSender was made for.
    ''' </summary>
    Friend NetworkAdapterIPAddress As String = ""
    Private m_WaitingForSendComplete As Boolean = False

    Private m_UDPTransmitMessage As ClassUDPTransmitMessage

    ''' <summary>
    ''' Passed to GetMessageToTransmit for pacing. It starts a year back, so the first check sees a
    ''' long elapsed time.
    ''' </summary>
    Private m_LastTransmitTime As DateTime = DateTime.UtcNow.AddYears(-1)
    ''' <summary>
    ''' Fires every 30 ms from construction; m_InTransmitMessage turns away overlapping callbacks.
    ''' </summary>
    Private TransmitTimer As New System.Threading.Timer(AddressOf TransmitMessage, Nothing, 30, 30)
    Private m_InTransmitMessage As Boolean = False
    Private m_IPAddress As String
    Private m_PortNumber As Integer

    ''' <summary>
    ''' Parses the destination once into endPoint. Any exception, such as an address that does not
    ''' parse, is logged with a stack frame instead of being thrown.
    ''' </summary>
    Public Sub New(ByVal localIPAddress As String, ByVal localPortNumber As Integer)
        Try
            m_IPAddress = localIPAddress
            m_PortNumber = localPortNumber

            endAddress = IPAddress.Parse(localIPAddress)
            endPoint = New IPEndPoint(endAddress, localPortNumber)

            m_UDPTransmitMessage = New ClassUDPTransmitMessage

            LogSystemError(0, False, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Constructor", 1, "Success", False, False, "")

        Catch ex As Exception

            LogSystemErrorWithStack(0, True, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Constructor", 1, "UDP Sender constructor Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))

        End Try

    End Sub

    ''' <summary>
    ''' One pass: skip if a send is still outstanding; otherwise fetch the next message, encrypt it,
    ''' make sure a matching UdpClient exists and start the send.
    ''' </summary>
    Private Sub TransmitMessage(ByVal state As Object)

        If Not m_InTransmitMessage Then
            'Prevent reentrant
            m_InTransmitMessage = True

            Try

                'See if we have a message to sent
                If Not m_WaitingForSendComplete Then

                    'Ask for the next message to send
                    'Only get the next tag value change if the minimum time has passed
                    Dim data() As Byte = m_UDPTransmitMessage.GetMessageToTransmit(m_LastTransmitTime)

                    If data IsNot Nothing Then
                        'Encrypt if enabled
                        If UDPCrypto.IsEnabled Then
                            ' Encryption is applied here for each transmission, not when the
                            ' message is queued.
                            data = UDPCrypto.Encrypt(data)

                        End If
                    End If

                    'See if we have a message to send
                    If data IsNot Nothing Then

                        Try

                            ' Set before BeginSend, so later ticks skip until SendCallback clears
                            ' it.
                            m_WaitingForSendComplete = True

                            Dim needNewSender As Boolean = False
                            If udpSender Is Nothing Then
                                needNewSender = True
                            Else
                                ' A changed adapter address forces a new client, because a socket
                                ' keeps the local address it was bound to.
                                If m_LastNetworkAdapterIPAddress <> Me.NetworkAdapterIPAddress Then
                                    needNewSender = True
                                End If
                            End If

                            'Get the udpSender object, first time in or change on binding to a network adapater
                            If needNewSender = True Then
                                udpSender?.Close()
                                If Me.NetworkAdapterIPAddress <> "" Then
                                    'Its a bind to a network adapater
                                    Dim tempEndPoint As New IPEndPoint(IPAddress.Parse(Me.NetworkAdapterIPAddress), m_PortNumber)
                                    udpSender = New UdpClient
                                    ' Binds to the adapter address, using the destination port
                                    ' number as the local port, so datagrams leave through that
                                    ' adapter.
                                    udpSender.Client.Bind(tempEndPoint)

                                Else
                                    udpSender = New UdpClient
                                End If

                                m_LastNetworkAdapterIPAddress = Me.NetworkAdapterIPAddress

                            End If

                            Try
                                udpSender.BeginSend(data, data.Length, endPoint, AddressOf SendCallback, Nothing)

                                If m_SystemError_Transmit_03 Then
                                    m_SystemError_Transmit_03 = False
                                    LogSystemError(0, False, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Transmit - 3", 3, "Success", False, False, "")
                                End If

                            Catch ex As Exception
                                'Reopen the udpSender object
                                Try

                                    ' Errors while recreating the client are ignored, but one
                                    ' not bound to the chosen adapter records no adapter, so the
                                    ' next send makes and binds it again instead of sending from
                                    ' the default interface. Otherwise the next send fails again
                                    ' and repeats this path until it succeeds.
                                    udpSender?.Close()
                                    If Me.NetworkAdapterIPAddress <> "" Then
                                        'Its a bind to a network adapater
                                        Dim tempEndPoint As New IPEndPoint(IPAddress.Parse(Me.NetworkAdapterIPAddress), m_PortNumber)
                                        udpSender = New UdpClient
                                        udpSender.Client.Bind(tempEndPoint)

                                    Else
                                        udpSender = New UdpClient
                                    End If
                                    m_LastNetworkAdapterIPAddress = Me.NetworkAdapterIPAddress

                                Catch ex2 As Exception
                                    m_LastNetworkAdapterIPAddress = ""
                                End Try

                                If Not m_SystemError_Transmit_03 Then
                                    m_SystemError_Transmit_03 = True
                                    LogSystemErrorWithStack(0, True, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Transmit - 3", 3, "BeginSend Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                                End If

                                ' BeginSend threw, so no callback will come; clearing the flag
                                ' here lets the next tick try again.
                                m_WaitingForSendComplete = False

                            End Try

                            ' Stamped when the send starts; SendCallback stamps it again when the
                            ' send completes.
                            m_LastTransmitTime = DateTime.UtcNow

                            If m_SystemError_Transmit_01 Then
                                m_SystemError_Transmit_01 = False
                                LogSystemError(0, False, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Transmit - 1", 1, "Success", False, False, "")
                            End If

                        Catch ex As Exception
                            'Reopen the udpSender object
                            Try

                                udpSender?.Close()
                                If Me.NetworkAdapterIPAddress <> "" Then
                                    'Its a bind to a network adapater
                                    Dim tempEndPoint As New IPEndPoint(IPAddress.Parse(Me.NetworkAdapterIPAddress), m_PortNumber)
                                    udpSender = New UdpClient
                                    udpSender.Client.Bind(tempEndPoint)

                                Else
                                    udpSender = New UdpClient
                                End If
                                m_LastNetworkAdapterIPAddress = Me.NetworkAdapterIPAddress

                            Catch ex2 As Exception
                                m_LastNetworkAdapterIPAddress = ""
                            End Try

                            If Not m_SystemError_Transmit_01 Then
                                m_SystemError_Transmit_01 = True
                                LogSystemErrorWithStack(0, True, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Transmit - 1", 1, "Transmit Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            End If

                            ' An outer failure, such as a bind error while creating the client,
                            ' also clears the wait so the next tick retries.
                            m_WaitingForSendComplete = False
                        End Try

                    End If

                End If

                ' A pass that finishes without an unhandled error clears the Transmit - 2 state
                ' and logs OK once.
                If m_SystemError_Transmit_02 Then
                    m_SystemError_Transmit_02 = False
                    LogSystemError(0, False, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Transmit - 2", 2, "OK", False, False, "")
                End If

            Catch ex As Exception
                If Not m_SystemError_Transmit_02 Then
                    m_SystemError_Transmit_02 = True
                    LogSystemErrorWithStack(0, True, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "Transmit - 2", 2, "Transmit Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                End If
            End Try

            'Prevent reentrant
            m_InTransmitMessage = False

        End If

    End Sub

    ''' <summary>
    ''' Completes the asynchronous send. Whatever the outcome, the time is stamped and the wait flag
    ''' cleared at the end, so TransmitMessage can fetch the next message.
    ''' </summary>
    Private Sub SendCallback(ByVal ar As IAsyncResult)

        Try
            udpSender.EndSend(ar)

            If m_SystemError_Transmit_04 Then
                m_SystemError_Transmit_04 = False
                LogSystemError(0, False, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "SendCallback", 1, "OK", False, False, "")
            End If

        Catch ex As Exception
            'Reopen the udpSender object
            Try

                ' On failure the client is rebuilt as in TransmitMessage. A failed rebuild clears
                ' the remembered adapter, so the next send builds the client again.
                udpSender?.Close()
                If Me.NetworkAdapterIPAddress <> "" Then
                    'Its a bind to a network adapater
                    Dim tempEndPoint As New IPEndPoint(IPAddress.Parse(Me.NetworkAdapterIPAddress), m_PortNumber)
                    udpSender = New UdpClient
                    udpSender.Client.Bind(tempEndPoint)
                Else
                    udpSender = New UdpClient
                End If
                m_LastNetworkAdapterIPAddress = Me.NetworkAdapterIPAddress

            Catch ex2 As Exception
                m_LastNetworkAdapterIPAddress = ""
            End Try

            If Not m_SystemError_Transmit_04 Then
                m_SystemError_Transmit_04 = True
                LogSystemErrorWithStack(0, True, "UDP Broadcast", m_IPAddress & ":" & m_PortNumber.ToString, "SendCallback", 1, "SendCallback Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            End If

        End Try

        m_LastTransmitTime = DateTime.UtcNow

        m_WaitingForSendComplete = False

    End Sub

    ''' <summary>
    ''' Only records the adapter address and queues the payload with its rate. The actual send
    ''' happens on the next timer pass that finds no outstanding send.
    ''' </summary>
    Friend Sub SendNewMessage(ByVal MessageToSend As Byte(), ByVal BroadcastRate As Double, ByVal theNetworkAdapterIPAddress As String)

        'Should we bind to a network adapater?
        Me.NetworkAdapterIPAddress = theNetworkAdapterIPAddress

        m_UDPTransmitMessage.SendNewMessage(MessageToSend, BroadcastRate)

    End Sub

End Class
