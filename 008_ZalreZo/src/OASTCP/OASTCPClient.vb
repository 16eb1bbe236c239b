Imports ProtoBuf

Namespace OASTCP
Friend Class OASTCPClient
  Implements IOPCWCF

#Region "Fields & Properties"
  Friend client As System.Net.Sockets.TcpClient = Nothing

  Const defaultport As Integer = 58727
  Const defaulthost As String = "localhost"
  Const commtimeout = 2 * 60 * 1000
  Const receivecommtimeout = 10 * 60 * 1000
#End Region

#Region "Create & Destroy"

#End Region

#Region "Methods"
  Dim m_UseProtobuf As Boolean = False
  Dim m_FENREVELVersion As Int16
  Dim m_ClientHandshake As Int32 = 0
  Dim m_Handshake As Int32 = 0
  Dim m_HandshakeOffset As Int16 = 0

  Dim m_tempRnd As New Random

  Dim m_msgStartCount As Int64 = 0
  Dim m_msgCompleteCount As Int64 = 0

  Dim m_activeA As String = ""
  Dim m_activeB As String = ""
  Dim m_ABSent As Boolean = False
  Dim m_BaseInstanceID As String = ""

  Public Sub Connect(ByVal hostname As String, ByVal port As Integer)
    Dim ip As System.Net.IPAddress = Nothing

    Try
      For Each ipaddress As System.Net.IPAddress In Net.Dns.GetHostAddresses(hostname)
        If ipaddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
          ip = ipaddress
          Exit For
        End If
      Next
    Catch ex As Exception
    End Try

    If ip Is Nothing Then
      Throw New ApplicationException("Could not resolve hostname to IP: " & hostname)
    Else
      Connect(New System.Net.IPEndPoint(ip, port))
    End If
    m_msgCompleteCount = m_msgStartCount
  End Sub

  Public Sub Connect(ByVal remoteHost As System.Net.IPEndPoint)
    Try
      Close()
      client = New System.Net.Sockets.TcpClient
      With client
        .ReceiveTimeout = receivecommtimeout
        .SendTimeout = commtimeout
      End With
      client.Connect(remoteHost)
    Catch ex As Exception
      Throw
    End Try
    m_msgCompleteCount = m_msgStartCount
  End Sub

  Public Sub Close()
    If Not client Is Nothing Then
      Try
        client.Close()
      Catch ex As Exception
      End Try
    End If
    m_msgCompleteCount = m_msgStartCount
  End Sub

  Protected Function SendData(ByVal sdata As Byte(), ByVal startHeader As Integer, ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean) As Byte()
    Dim x As Long = System.Threading.Interlocked.Increment(m_msgStartCount) - 1 : Do While x > m_msgCompleteCount : System.Threading.Thread.Sleep(100) : Loop

    If CheckAB(A, B, IsLDC) = False Then m_msgCompleteCount += 1 : Throw New ApplicationException("Network Error")

    Try
      Dim nstream As Net.Sockets.NetworkStream = client.GetStream

      Dim data As Byte() = CreateDataMessage(sdata, startHeader)

      If data.Length > 1024000 Then
        client.SendTimeout = receivecommtimeout
      Else
        client.SendTimeout = commtimeout
      End If
      nstream.Write(data, 0, data.Length)

      'Receive the information
      client.ReceiveBufferSize = 1024
      Dim bytesToRead(client.ReceiveBufferSize - 1) As Byte
      Dim bytesRead As Integer = 0

      'Make sure to grab the message length.
      Dim output As New List(Of Byte)  'Strings are immutable. List allows us to reuse the same byte array - less garbage collection, faster
      Dim messageLenReceived As Integer = 0
      Dim messageLenExpected As Double = 0

      'Read can return anything from 0 to numBytesToRead.
      bytesRead = ReadHeader(nstream, bytesToRead)

      While bytesRead > 0
        Dim copyStart As Integer = 0
        If messageLenReceived = 0 Then
          messageLenExpected = BitConverter.ToDouble(bytesToRead, 0)
          If messageLenExpected = 0 Then
            m_msgCompleteCount += 1 : Return Nothing
          Else
            copyStart = 8
            If messageLenExpected = 1 Then  'We must be using the new version of the protocol
              Dim s_headerlen As Int32 = BitConverter.ToInt32(bytesToRead, 8)
              Dim s_headerdata(s_headerlen - 1) As Byte
              For i As Int32 = 0 To s_headerlen - 1
                s_headerdata(i) = bytesToRead(12 + i)
              Next
              Dim msg As Server_Send = Serializer.Deserialize(Of Server_Send)(New IO.MemoryStream(s_headerdata))

              'Version Info
              Dim oldversion As Int16 = m_FENREVELVersion
              Dim newversion As Int16 = msg.FENREVELVersion

              m_FENREVELVersion = msg.FENREVELVersion

              'Handshake
              Dim serverhandshake As Int32 = msg.Handshake
              If m_HandshakeOffset = 0 Then  'This is when we should compute our correct offset.
                m_HandshakeOffset = msg.Offset - 4811
              End If

              'We now have a correct handshake offset. Compute our expected handshake.
              m_Handshake = serverhandshake + m_HandshakeOffset - m_ClientHandshake

              messageLenExpected = msg.Length
              m_UseProtobuf = True


              copyStart = 12 + s_headerlen
            Else
              'We are not using the new version of the protocol
              m_FENREVELVersion = 0
              m_UseProtobuf = False
            End If
          End If
        End If

        Dim realLen As Integer = bytesRead - copyStart
        Dim realBuffer As Byte() = New Byte(realLen - 1) {}
        Array.Copy(bytesToRead, copyStart, realBuffer, 0, realLen)
        output.AddRange(realBuffer)

        messageLenReceived += realBuffer.Length

        If nstream.DataAvailable OrElse messageLenReceived < messageLenExpected Then
          client.ReceiveBufferSize = messageLenExpected
          bytesToRead = New Byte(client.ReceiveBufferSize - 1) {}
          bytesRead = nstream.Read(bytesToRead, 0, bytesToRead.Length)
        Else
          Exit While
        End If
      End While
      If CheckAB(A, B, IsLDC) = False Then
        Throw New ApplicationException("Network Error")
      End If
      m_msgCompleteCount += 1

      Return output.ToArray

    Catch ex As Exception
      m_msgCompleteCount += 1
      Throw ex
    End Try
  End Function
  Protected Function SendDataWithProgress(ByVal sdata As Byte(), ByVal startHeader As Integer, ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean, ByVal progressCallback As Action(Of Integer, Integer)) As Byte()
    Dim x As Long = System.Threading.Interlocked.Increment(m_msgStartCount) - 1 : Do While x > m_msgCompleteCount : System.Threading.Thread.Sleep(100) : Loop
    If CheckAB(A, B, IsLDC) = False Then m_msgCompleteCount += 1 : Throw New ApplicationException("Network Error")

    Try
      Dim nstream As Net.Sockets.NetworkStream = client.GetStream
      Dim data As Byte() = CreateDataMessage(sdata, startHeader)

      ' Write data in chunks with progress reporting
      Dim bufferSize As Integer = 65536 ' 64KB chunks
      Dim totalBytesSent As Integer = 0
      Dim totalBytesToSend As Integer = data.Length

      ' Adjust send buffer size for large operations
      client.SendBufferSize = Math.Min(bufferSize, totalBytesToSend)

      ' Send data in chunks with progress reporting
      While totalBytesSent < totalBytesToSend
        Dim bytesRemaining As Integer = totalBytesToSend - totalBytesSent
        Dim bytesToSend As Integer = Math.Min(bufferSize, bytesRemaining)

        nstream.Write(data, totalBytesSent, bytesToSend)
        totalBytesSent += bytesToSend

        ' Report progress if callback is provided
        If progressCallback IsNot Nothing Then
          progressCallback(totalBytesSent, totalBytesToSend)
        End If
      End While

      'Receive the information
      client.ReceiveBufferSize = 1024
      Dim bytesToRead(client.ReceiveBufferSize - 1) As Byte
      Dim bytesRead As Integer = 0

      'Make sure to grab the message length.
      Dim output As New List(Of Byte)  'Strings are immutable. List allows us to reuse the same byte array - less garbage collection, faster
      Dim messageLenReceived As Integer = 0
      Dim messageLenExpected As Double = 0

      'Read can return anything from 0 to numBytesToRead.
      bytesRead = ReadHeader(nstream, bytesToRead)

      While bytesRead > 0
        Dim copyStart As Integer = 0
        If messageLenReceived = 0 Then
          messageLenExpected = BitConverter.ToDouble(bytesToRead, 0)
          If messageLenExpected = 0 Then
            m_msgCompleteCount += 1 : Return Nothing
          Else
            copyStart = 8
            If messageLenExpected = 1 Then  'We must be using the new version of the protocol
              Dim s_headerlen As Int32 = BitConverter.ToInt32(bytesToRead, 8)
              Dim s_headerdata(s_headerlen - 1) As Byte
              For i As Int32 = 0 To s_headerlen - 1
                s_headerdata(i) = bytesToRead(12 + i)
              Next
              Dim msg As Server_Send = Serializer.Deserialize(Of Server_Send)(New IO.MemoryStream(s_headerdata))

              'Version Info
              Dim oldversion As Int16 = m_FENREVELVersion
              Dim newversion As Int16 = msg.FENREVELVersion

              m_FENREVELVersion = msg.FENREVELVersion

              'Handshake
              Dim serverhandshake As Int32 = msg.Handshake
              If m_HandshakeOffset = 0 Then  'This is when we should compute our correct offset.
                m_HandshakeOffset = msg.Offset - 4811
              End If

              'We now have a correct handshake offset. Compute our expected handshake.
              m_Handshake = serverhandshake + m_HandshakeOffset - m_ClientHandshake

              messageLenExpected = msg.Length
              m_UseProtobuf = True


              copyStart = 12 + s_headerlen
            Else
              'We are not using the new version of the protocol
              m_FENREVELVersion = 0
              m_UseProtobuf = False
            End If
          End If
        End If

        Dim realLen As Integer = bytesRead - copyStart
        Dim realBuffer As Byte() = New Byte(realLen - 1) {}
        Array.Copy(bytesToRead, copyStart, realBuffer, 0, realLen)
        output.AddRange(realBuffer)

        messageLenReceived += realBuffer.Length

        If nstream.DataAvailable OrElse messageLenReceived < messageLenExpected Then
          client.ReceiveBufferSize = messageLenExpected
          bytesToRead = New Byte(client.ReceiveBufferSize - 1) {}
          bytesRead = nstream.Read(bytesToRead, 0, bytesToRead.Length)
        Else
          Exit While
        End If
      End While
      If CheckAB(A, B, IsLDC) = False Then
        Throw New ApplicationException("Network Error")
      End If
      m_msgCompleteCount += 1
      Return output.ToArray

    Catch ex As Exception
      m_msgCompleteCount += 1
      Throw ex
    End Try
  End Function

  Protected Function CheckAB(ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean) As Boolean
    If m_FENREVELVersion >= 311 Then
      'Good to go. Continue with the standard.
      Dim ComputeAB As Boolean = False
      If IsLDC = False Then
        If m_ABSent = False Then
          ComputeAB = True
        ElseIf A <> m_activeA Then
          ComputeAB = True
        ElseIf B <> m_activeB Then
          ComputeAB = True
        End If
      End If

      If ComputeAB Then
        'Send A and B
        Try
          If IsLDC = False Then
            Dim sdata(0) As Byte : sdata(0) = 10
            Dim nstream As Net.Sockets.NetworkStream = client.GetStream
            Dim data As Byte() = CreateDataMessage(sdata, 1)
            If data.Length > 1024000 Then
              client.SendTimeout = receivecommtimeout
            Else
              client.SendTimeout = commtimeout
            End If
            client.SendBufferSize = data.Length
            nstream.Write(data, 0, data.Length)

            'Receive the information
            client.ReceiveBufferSize = 1024
            Dim bytesToRead(client.ReceiveBufferSize - 1) As Byte
            Dim bytesRead As Integer = 0

            'Make sure to grab the message length.
            Dim output As New List(Of Byte)  'Strings are immutable. List allows us to reuse the same byte array - less garbage collection, faster
            Dim messageLenReceived As Integer = 0
            Dim messageLenExpected As Double = 0

            bytesRead = nstream.Read(bytesToRead, 0, bytesToRead.Length)

            While bytesRead > 0
              Dim copyStart As Integer = 0
              If messageLenReceived = 0 Then
                messageLenExpected = BitConverter.ToDouble(bytesToRead, 0)
                If messageLenExpected = 0 Then
                  Return False
                Else
                  copyStart = 8
                  If messageLenExpected = 1 Then  'We must be using the new version of the protocol
                    Dim s_headerlen As Int32 = BitConverter.ToInt32(bytesToRead, 8)
                    Dim s_headerdata(s_headerlen - 1) As Byte
                    For i As Int32 = 0 To s_headerlen - 1
                      s_headerdata(i) = bytesToRead(12 + i)
                    Next
                    Dim msg As Server_Send = Serializer.Deserialize(Of Server_Send)(New IO.MemoryStream(s_headerdata))

                    'Version Info
                    m_FENREVELVersion = msg.FENREVELVersion

                    'Handshake
                    Dim serverhandshake As Int32 = msg.Handshake
                    If m_HandshakeOffset = 0 Then  'This is when we should compute our correct offset.
                      m_HandshakeOffset = msg.Offset - 4811
                    End If

                    'We now have a correct handshake offset. Compute our expected handshake.
                    m_Handshake = serverhandshake + m_HandshakeOffset - m_ClientHandshake

                    messageLenExpected = msg.Length
                    m_UseProtobuf = True

                    copyStart = 12 + s_headerlen
                  Else
                    'We are not using the new version of the protocol
                    m_FENREVELVersion = 0
                    m_UseProtobuf = False
                  End If
                End If
              End If

              Dim realLen As Integer = bytesRead - copyStart
              Dim realBuffer As Byte() = New Byte(realLen - 1) {}
              Array.Copy(bytesToRead, copyStart, realBuffer, 0, realLen)
              output.AddRange(realBuffer)

              messageLenReceived += realBuffer.Length

              If nstream.DataAvailable OrElse messageLenReceived < messageLenExpected Then
                client.ReceiveBufferSize = messageLenExpected
                bytesToRead = New Byte(client.ReceiveBufferSize - 1) {}
                bytesRead = nstream.Read(bytesToRead, 0, bytesToRead.Length)
              Else
                Exit While
              End If
            End While

            '[0] = sessionID, [1]=baseinstanceID
            Dim sessioninfo() As String = Serializer.Deserialize(Of String())(New IO.MemoryStream(output.ToArray))
            Dim sessionID As String = sessioninfo(0)
            m_BaseInstanceID = sessioninfo(1)

            'Now that we have the session ID, send A and B
            Dim sAB As String = ABFunctions.ComputeABAsString(A, B)
            Dim sha1AB As Byte() = ABFunctions.ComputeAB(sessionID, sAB)

            'Now send AB to the server.
            bytesToRead = New Byte(client.ReceiveBufferSize - 1) {}
            bytesRead = 0
            output = New List(Of Byte)  'Strings are immutable. List allows us to reuse the same byte array - less garbage collection, faster
            messageLenReceived = 0
            messageLenExpected = 0

            Dim sdataAB(35) As Byte
            sha1AB.CopyTo(sdataAB, 4)

            sdataAB(0) = 1
            sdataAB(1) = 1
            sdataAB(2) = 1
            sdataAB(3) = 1

            Dim dataAB As Byte() = CreateDataMessage(sdataAB, 1)

            If dataAB.Length > 1024000 Then
              client.SendTimeout = receivecommtimeout
            Else
              client.SendTimeout = commtimeout
            End If
            client.SendBufferSize = dataAB.Length


            nstream.Write(dataAB, 0, dataAB.Length)

            'Receive the information
            client.ReceiveBufferSize = 1024
            bytesToRead = New Byte(client.ReceiveBufferSize - 1) {}
            bytesRead = 0

            'Make sure to grab the message length.
            output = New List(Of Byte)  'Strings are immutable. List allows us to reuse the same byte array - less garbage collection, faster
            messageLenReceived = 0
            messageLenExpected = 0

            bytesRead = nstream.Read(bytesToRead, 0, bytesToRead.Length)

            While bytesRead > 0
              Dim copyStart As Integer = 0
              If messageLenReceived = 0 Then
                messageLenExpected = BitConverter.ToDouble(bytesToRead, 0)
                If messageLenExpected = 0 Then
                  Return False
                Else
                  copyStart = 8
                  If messageLenExpected = 1 Then  'We must be using the new version of the protocol
                    Dim s_headerlen As Int32 = BitConverter.ToInt32(bytesToRead, 8)
                    Dim s_headerdata(s_headerlen - 1) As Byte
                    For i As Int32 = 0 To s_headerlen - 1
                      s_headerdata(i) = bytesToRead(12 + i)
                    Next
                    Dim msg As Server_Send = Serializer.Deserialize(Of Server_Send)(New IO.MemoryStream(s_headerdata))

                    'Version Info
                    m_FENREVELVersion = msg.FENREVELVersion

                    'Handshake
                    Dim serverhandshake As Int32 = msg.Handshake
                    If m_HandshakeOffset = 0 Then  'This is when we should compute our correct offset.
                      m_HandshakeOffset = msg.Offset - 4811
                    End If

                    'We now have a correct handshake offset. Compute our expected handshake.
                    m_Handshake = serverhandshake + m_HandshakeOffset - m_ClientHandshake

                    messageLenExpected = msg.Length
                    m_UseProtobuf = True

                    copyStart = 12 + s_headerlen
                  Else
                    'We are not using the new version of the protocol
                    m_FENREVELVersion = 0
                    m_UseProtobuf = False
                  End If
                End If
              End If

              Dim realLen As Integer = bytesRead - copyStart
              Dim realBuffer As Byte() = New Byte(realLen - 1) {}
              Array.Copy(bytesToRead, copyStart, realBuffer, 0, realLen)
              output.AddRange(realBuffer)

              messageLenReceived += realBuffer.Length

              If nstream.DataAvailable OrElse messageLenReceived < messageLenExpected Then
                client.ReceiveBufferSize = messageLenExpected
                bytesToRead = New Byte(client.ReceiveBufferSize - 1) {}
                bytesRead = nstream.Read(bytesToRead, 0, bytesToRead.Length)
              Else
                Exit While
              End If
            End While

            'Now check that the 4 bytes were set to 1,1,1,1
            Dim readback As Byte() = output.ToArray
            Dim abAccepted As Boolean = False
            If readback.Length = 4 Then
              If readback(0) = 1 AndAlso readback(1) = 1 AndAlso readback(2) = 1 AndAlso readback(3) = 1 Then
                'Good
                m_activeA = A
                m_activeB = B
                m_ABSent = True
                abAccepted = True
              End If
            End If
            If abAccepted = False Then Return False
          End If  'End of is ldc Check
        Catch ex As Exception
          Return False
        End Try
      End If  'compute A and B

      'If we get here, our A and B check is all good.
    End If

    'If compute A and B fails, then don't send our message. Throw the exception that A and B is not valid with the responder.
    Return True

  End Function

  Private Function CreateDataMessage(ByVal data As Byte(), ByVal startHeader As Integer) As Byte()
    Dim headerlen As Integer = 8
    If startHeader > 0 Then
      m_ClientHandshake = m_tempRnd.Next(1073736821)
      If m_ClientHandshake = 0 Then m_ClientHandshake = 1
      Dim ms As New IO.MemoryStream
      Dim msg As New Client_Send
      msg.Version = 1 'FENREVEL Version
      msg.ClientHandshake = m_ClientHandshake

      If m_Handshake = 0 Then
        msg.Handshake = 0
      Else
        msg.Handshake = m_Handshake + 2184
      End If

      msg.Length = data.Length
      Serializer.Serialize(Of Client_Send)(ms, msg)
      Dim header As Byte() = ms.ToArray
      headerlen = header.Length + 12  '12 bytes for the new double

      Dim output(data.Length + headerlen - 1) As Byte
      Array.Copy(BitConverter.GetBytes(CDbl(startHeader)), output, 8)  'Double = 1
      Array.Copy(BitConverter.GetBytes(header.Length), 0, output, 8, 4)  'Post double length
      Array.Copy(header, 0, output, 12, header.Length)
      Array.Copy(data, 0, output, headerlen, data.Length)

      Return output
    Else
      Dim output(data.Length + headerlen - 1) As Byte
      Array.Copy(BitConverter.GetBytes(CDbl(data.Length)), output, 8)  'This is the header
      Array.Copy(data, 0, output, headerlen, data.Length)

      Return output
    End If
  End Function

  Private Function ReadHeader(ByVal nstream As Net.Sockets.NetworkStream, ByRef buffer As Byte()) As Integer
    Dim have As Integer = nstream.Read(buffer, 0, buffer.Length)
    If have <= 0 Then Return have
    have = ReadUpTo(nstream, buffer, have, 8)
    If have >= 8 AndAlso BitConverter.ToDouble(buffer, 0) = 1 Then
      have = ReadUpTo(nstream, buffer, have, 12)
      If have >= 12 Then have = ReadUpTo(nstream, buffer, have, 12 + BitConverter.ToInt32(buffer, 8))
    End If
    Return have
  End Function

  Private Function ReadUpTo(ByVal nstream As Net.Sockets.NetworkStream, ByRef buffer As Byte(), ByVal have As Integer, ByVal need As Integer) As Integer
    If buffer.Length < need Then Array.Resize(buffer, need)
    Do While have < need
      Dim n As Integer = nstream.Read(buffer, have, need - have)
      If n <= 0 Then Exit Do
      have += n
    Loop
    Return have
  End Function
#End Region

#Region "IOPCWCF Implementation"

  Public Function SecureWelreZo(ByVal Value() As Byte) As Byte() Implements IOPCWCF.SecureWelreZo
    Return SendData(Value, 0, "", "", False)
  End Function

  Public Function SecureBrilaRel(ByVal Value() As Byte, ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean) As Byte() Implements IOPCWCF.SecureBrilaRel
    Return SendData(Value, 1, A, B, IsLDC)
  End Function

  Public Function SecureBrilaRelWithProgress(ByVal Value() As Byte, ByVal A As String, ByVal B As String, ByVal IsLDC As Boolean, ByVal progressCallback As Action(Of Integer, Integer)) As Byte() Implements IOPCWCF.SecureBrilaRelWithProgress
    Return SendDataWithProgress(Value, 1, A, B, IsLDC, progressCallback)
  End Function

  Friend Function UseProtobuf() As Boolean Implements IOPCWCF.UseProtobuf
    Return m_UseProtobuf
  End Function

  Friend Function FENREVELVersion() As Int16 Implements IOPCWCF.FENREVELVersion
    Return m_FENREVELVersion
  End Function

  Friend Function BaseInstanceID() As String Implements IOPCWCF.BaseInstanceID
    Return m_BaseInstanceID
  End Function

#End Region

End Class

End Namespace
