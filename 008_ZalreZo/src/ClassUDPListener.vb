' Receives UDP datagrams on a local port in two stages. The socket's asynchronous callback only
' trims each datagram and puts it on a ConcurrentQueue. ProcessData, called separately, empties
' that queue, decrypts when UDPCrypto is enabled, feeds each message to ClassUDPReceiveMessage,
' and decodes any complete client data with ClassMessagePack into ModuleCommon.UDPDataValuesQueue.
' InitListener has to bind the socket before anything arrives, and KillListener stops further
' receives and closes the socket.
Imports System.Collections.Concurrent
Imports System.Net.Sockets

Public Class ClassUDPListener

    Private mListener As Socket
    Private mCallBack As CommandReceived
    Private m_Initalized As Boolean = False
    ''' <summary>
    ''' The only data handed from the socket callback thread to the thread running ProcessData,
    ''' hence the concurrent queue.
    ''' </summary>
    Private m_RawDataQueue As New ConcurrentQueue(Of Byte())
    Private m_UDPReceiveMessage As New ClassUDPReceiveMessage
    Private m_PortNumber As Integer
    Private m_Killed As Boolean = False
    Private m_Name As String
    Private m_LastErrorMessage As String = ""

    Public Sub New(localPortNumber As Integer)
        m_PortNumber = localPortNumber
        m_Name = localPortNumber.ToString
    End Sub
    Public Delegate Sub CommandReceived(rawData() As Byte)

    Friend Function IsInitialized() As Boolean
        Return m_Initalized
    End Function
    Friend Sub InitListener()
        ' Returns early once binding has succeeded. A failed bind leaves the flag False, so a
        ' later call retries and reuses the socket already created.
        If m_Initalized = True Then Exit Sub
        Try
            If mCallBack Is Nothing Then mCallBack = AddressOf ReceivedCommand
            If mListener Is Nothing Then mListener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Try
                Dim ep = New System.Net.IPEndPoint(System.Net.IPAddress.Any, m_PortNumber)
                mListener.Bind(ep)
                m_Initalized = True
                StartReceive()
            Catch ExInitListener As Exception
                If m_LogErrors = True Then
                    Dim tmpErrorMsg As String = "ClassUDPListener: InitListener: " & m_Name & " Exception: " & ExInitListener.Message
                    ' Repeats of the same error text are logged only once, so a port that stays
                    ' unavailable across retries does not flood the log.
                    If tmpErrorMsg = m_LastErrorMessage Then
                        '!! do nothing
                    Else
                        m_LastErrorMessage = tmpErrorMsg
                        LogError(tmpErrorMsg)
                    End If


                End If
            End Try
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPListener: InitListener: Main Exception: " & ex.Message)
        End Try

    End Sub
    Private Sub ReceivedCommand(rawDataValues As Byte())
        If rawDataValues IsNot Nothing Then m_RawDataQueue.Enqueue(rawDataValues)
    End Sub
    Private Sub StartReceive()
        Try
            ' Upper bound 60240 gives 60241 bytes. A new buffer is allocated for each receive and
            ' passed as the async state, so a later receive never overwrites bytes already queued.
            Dim buffer(60240) As Byte
            ' After KillListener sets this flag, no further receive is started, which ends the
            ' receive chain.
            If m_Killed = True Then Exit Sub
            mListener.BeginReceive(buffer, 0, buffer.Length, SocketFlags.None, AddressOf DataReceived, buffer)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPListener: StartReceive: Main Exception: " & ex.Message)
        End Try
    End Sub
    Private Sub DataReceived(ByVal ar As IAsyncResult)
        Try
            ' Recovers the exact buffer that StartReceive handed to BeginReceive for this receive.
            Dim buffer() As Byte = DirectCast(ar.AsyncState, Byte())
            If buffer IsNot Nothing Then
                ' Only the bytes of the datagram are queued.
                ReDim Preserve buffer(mListener.EndReceive(ar) - 1)

                ' Runs ReceivedCommand, which queues the trimmed array; for example, a 120-byte
                ' datagram makes EndReceive return 120 and leaves a 120-element array.
                If mCallBack IsNot Nothing Then mCallBack.Invoke(buffer)

                '! Setup to receive again
                StartReceive()
            End If
        Catch Ex As Exception
            ' An exception here skips the StartReceive call above, so the next receive is started
            ' only after a successful EndReceive and callback.
            If m_LogErrors = True Then LogError("ClassUDPListener: DataReceived: Main Exception: " & Ex.Message)
        End Try
    End Sub

    Friend Sub ProcessData()
        Try
            ' The time is taken when processing starts, not when the socket delivered the bytes,
            ' and it becomes LastUDPReceiveTime only if a decode succeeds.
            Dim ReceivedDateTime As Date = Date.UtcNow
            Dim TmpListing As New List(Of Byte())
            Dim bytesReceived As Byte()
            ' Empties the queue into a local list first, so datagrams that arrive during
            ' processing wait for the next call.
            While m_RawDataQueue.TryDequeue(bytesReceived)
                TmpListing.Add(bytesReceived)
            End While
            If TmpListing.Count = 0 Then Exit Sub

            '! process all data and rebuild the messages
            Dim rawData As Byte()
            For Each rawData In TmpListing.ToArray
                Dim messageBytes As Byte() = rawData
                If UDPCrypto.IsEnabled() Then
                    Dim decryptedBytes As Byte() = UDPCrypto.TryDecrypt(rawData)
                    ' A datagram that TryDecrypt rejects is skipped and never reaches the message
                    ' assembler.
                    If decryptedBytes Is Nothing Then Continue For
                    messageBytes = decryptedBytes
                End If
                ' ClassUDPReceiveMessage takes each datagram as one receive buffer of 60241 bytes,
                ' the message and its zero filler.
                ReDim Preserve messageBytes(60240)
                ' The 120-byte example above is padded back to 60241 bytes here, with zeros after
                ' byte 120.
                m_UDPReceiveMessage.AddBytes(messageBytes)
            Next

            '! convert the data array into the object values and add to main value structure
            Dim dataValues() As Byte = m_UDPReceiveMessage.GetClientData()
            If dataValues IsNot Nothing Then
                If dataValues.GetLength(0) > 0 Then
                    Try
                        Dim colDataValues() As Object = ClassMessagePack.FromBinary(dataValues)
                        ModuleCommon.UDPDataValuesQueue.Enqueue(colDataValues)
                        '! Update the last receive time
                        ModuleCommon.LastUDPReceiveTime = ReceivedDateTime
                    Catch Ex As Exception
                        If m_LogErrors = True Then LogError("ClassUDPListener: ProcessData: ClassAppCommandTranslator: " & Ex.Message)
                    End Try

                End If
            End If

        Catch Ex As Exception
            If m_LogErrors = True Then LogError("ClassUDPListener: ProcessData: Main Exception: " & Ex.Message)
        End Try
    End Sub

    Friend Sub KillListener()
        ' Set before the socket is closed, so a receive completing during shutdown does not start
        ' another.
        m_Killed = True
        Try
            If mListener IsNot Nothing Then
                mListener.Shutdown(SocketShutdown.Both)
                mListener.Disconnect(False)

            End If
        Catch Ex As Exception

        Finally
            ' Runs in Finally, so the socket is closed even when Shutdown or Disconnect throws,
            ' and those errors are ignored.
            If mListener IsNot Nothing Then mListener.Close()
        End Try
    End Sub

End Class
