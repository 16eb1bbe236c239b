' Stands in for NModbus.IO of the NModbus library: the byte stream a master or slave talks over
' (IStreamResource, TcpClientAdapter) and the Modbus TCP (MBAP), RTU and ASCII framings on it.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports NModbus
Imports NModbus.Utility

Namespace NModbus.IO

    ''' <summary>A byte stream (TCP socket or serial port) with timeouts in milliseconds.</summary>
    Public Interface IStreamResource
        Inherits IDisposable
        Property ReadTimeout As Integer
        Property WriteTimeout As Integer
        Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        Sub DiscardInBuffer()
    End Interface

    ''' <summary>Carries Modbus frames (of any framing) over a connected TcpClient.</summary>
    Public Class TcpClientAdapter
        Implements IStreamResource

        Private ReadOnly m_Client As TcpClient

        Public Sub New(tcpClient As TcpClient)
            If tcpClient Is Nothing Then Throw New ArgumentNullException(NameOf(tcpClient))
            m_Client = tcpClient
        End Sub

        Public Property ReadTimeout As Integer Implements IStreamResource.ReadTimeout
            Get
                Return m_Client.GetStream().ReadTimeout
            End Get
            Set(value As Integer)
                m_Client.GetStream().ReadTimeout = If(value <= 0, Threading.Timeout.Infinite, value)
            End Set
        End Property

        Public Property WriteTimeout As Integer Implements IStreamResource.WriteTimeout
            Get
                Return m_Client.GetStream().WriteTimeout
            End Get
            Set(value As Integer)
                m_Client.GetStream().WriteTimeout = If(value <= 0, Threading.Timeout.Infinite, value)
            End Set
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IStreamResource.Read
            Return m_Client.GetStream().Read(buffer, offset, count)
        End Function

        Public Sub Write(buffer As Byte(), offset As Integer, count As Integer) Implements IStreamResource.Write
            m_Client.GetStream().Write(buffer, offset, count)
        End Sub

        Public Sub DiscardInBuffer() Implements IStreamResource.DiscardInBuffer
            Dim s = m_Client.GetStream()
            Dim junk(255) As Byte
            Do While s.DataAvailable
                Dim n = s.Read(junk, 0, junk.Length)
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Client.Dispose()
        End Sub
    End Class

    ''' <summary>One framing over a stream: used by a master (request out, response in) and by a
    ''' slave network (request in, response out).</summary>
    Friend MustInherit Class ModbusTransport
        Implements IModbusTransport, IDisposable

        Protected ReadOnly Stream As IStreamResource

        Protected Sub New(stream As IStreamResource)
            If stream Is Nothing Then Throw New ArgumentNullException(NameOf(stream))
            Me.Stream = stream
        End Sub

        Public Property Retries As Integer = 3 Implements IModbusTransport.Retries
        Public Property WaitToRetryMilliseconds As Integer = 250 Implements IModbusTransport.WaitToRetryMilliseconds

        Public Property ReadTimeout As Integer Implements IModbusTransport.ReadTimeout
            Get
                Return Stream.ReadTimeout
            End Get
            Set(value As Integer)
                Stream.ReadTimeout = value
            End Set
        End Property

        Public Property WriteTimeout As Integer Implements IModbusTransport.WriteTimeout
            Get
                Return Stream.WriteTimeout
            End Get
            Set(value As Integer)
                Stream.WriteTimeout = value
            End Set
        End Property

        ''' <summary>Frames and sends a PDU for a unit (a request or a response).</summary>
        Friend MustOverride Sub Send(unit As Byte, pdu As Byte())

        ''' <summary>Reads one frame; returns its PDU and unit, or Nothing when the peer closed the
        ''' stream before a frame began. isResponse tells how RTU knows the frame's length.</summary>
        Friend MustOverride Function Receive(ByRef unit As Byte, isResponse As Boolean) As Byte()

        ''' <summary>Sends a request and returns the response PDU; a broken, late or garbled
        ''' answer is retried Retries times, an exception response raises SlaveException.</summary>
        Friend Function UnicastMessage(unit As Byte, pdu As Byte()) As Byte()
            Dim attempt = 0
            Do
                Try
                    Send(unit, pdu)
                    Do
                        Dim answerUnit As Byte
                        Dim answer = Receive(answerUnit, True)
                        If answer Is Nothing Then Throw New IOException("The connection was closed by the slave.")
                        ' A frame for another unit or an older request is skipped; the reply may follow.
                        If answerUnit <> unit OrElse Not IsCurrent() Then Continue Do
                        If answer(0) = (pdu(0) Or &H80) Then Throw New SlaveException(unit, pdu(0), If(answer.Length > 1, answer(1), CByte(0)))
                        If answer(0) <> pdu(0) Then Throw New IOException(String.Format("Received function code {0} in reply to {1}.", answer(0), pdu(0)))
                        Return answer
                    Loop
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is TimeoutException OrElse TypeOf ex Is InvalidDataException
                    attempt += 1
                    If attempt > Retries Then Throw
                    If WaitToRetryMilliseconds > 0 Then Threading.Thread.Sleep(WaitToRetryMilliseconds)
                    DiscardInput()
                End Try
            Loop
        End Function

        ''' <summary>Drops what waits unread, after a garbled frame.</summary>
        Friend Sub DiscardInput()
            Try
                Stream.DiscardInBuffer()
            Catch
            End Try
        End Sub

        ''' <summary>False for a TCP reply whose transaction id is not the last request's.</summary>
        Protected Overridable Function IsCurrent() As Boolean
            Return True
        End Function

        Protected Function ReadExactly(count As Integer, Optional allowEnd As Boolean = False) As Byte()
            Dim buffer(count - 1) As Byte
            Dim got = 0
            Do While got < count
                Dim n = Stream.Read(buffer, got, count - got)
                If n <= 0 Then
                    If got = 0 AndAlso allowEnd Then Return Nothing
                    Throw New IOException("The stream ended inside a Modbus frame.")
                End If
                got += n
            Loop
            Return buffer
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Stream.Dispose()
        End Sub
    End Class

    ''' <summary>Modbus TCP: MBAP header (transaction id, protocol 0, length, unit) before the PDU.</summary>
    Friend Class ModbusIpTransport
        Inherits ModbusTransport

        Private m_TransactionId As UShort
        Private m_LastReceivedId As UShort

        Friend Sub New(stream As IStreamResource)
            MyBase.New(stream)
        End Sub

        ''' <summary>A master sends the next transaction id; a slave echoes the request's.</summary>
        Friend IsSlave As Boolean

        Friend Overrides Sub Send(unit As Byte, pdu As Byte())
            Dim id As UShort
            If IsSlave Then
                id = m_LastReceivedId
            Else
                m_TransactionId = CUShort((m_TransactionId + 1) And &HFFFF)
                id = m_TransactionId
            End If
            Dim frame(6 + pdu.Length) As Byte
            frame(0) = CByte(id >> 8) : frame(1) = CByte(id And &HFF)
            frame(4) = CByte((pdu.Length + 1) >> 8) : frame(5) = CByte((pdu.Length + 1) And &HFF)
            frame(6) = unit
            Array.Copy(pdu, 0, frame, 7, pdu.Length)
            Stream.Write(frame, 0, frame.Length)
        End Sub

        Friend Overrides Function Receive(ByRef unit As Byte, isResponse As Boolean) As Byte()
            Dim header = ReadExactly(7, True)
            If header Is Nothing Then Return Nothing
            Dim length = (CInt(header(4)) << 8) Or header(5)
            If header(2) <> 0 OrElse header(3) <> 0 OrElse length < 2 OrElse length > 254 Then Throw New IOException("Not a Modbus TCP frame.")
            m_LastReceivedId = CUShort((CInt(header(0)) << 8) Or header(1))
            unit = header(6)
            Return ReadExactly(length - 1)
        End Function

        Protected Overrides Function IsCurrent() As Boolean
            Return m_LastReceivedId = m_TransactionId
        End Function
    End Class

    ''' <summary>Modbus RTU: unit, PDU, CRC-16 (low byte first); the length comes from the function code.</summary>
    Friend Class ModbusRtuTransport
        Inherits ModbusTransport

        Friend Sub New(stream As IStreamResource)
            MyBase.New(stream)
        End Sub

        Friend Overrides Sub Send(unit As Byte, pdu As Byte())
            Dim frame As New List(Of Byte) From {unit}
            frame.AddRange(pdu)
            frame.AddRange(CalculateCrc(frame.ToArray()))
            Stream.Write(frame.ToArray(), 0, frame.Count)
        End Sub

        Friend Overrides Function Receive(ByRef unit As Byte, isResponse As Boolean) As Byte()
            Dim head = ReadExactly(2, True)
            If head Is Nothing Then Return Nothing
            Dim fc = head(1)
            Dim rest As Byte()
            If (fc And &H80) <> 0 Then
                rest = ReadExactly(1 + 2)
            ElseIf isResponse AndAlso fc >= 1 AndAlso fc <= 4 Then
                Dim count = ReadExactly(1)
                rest = count.Concat(ReadExactly(count(0) + 2)).ToArray()
            ElseIf fc >= 1 AndAlso fc <= 6 OrElse isResponse AndAlso (fc = 15 OrElse fc = 16) Then
                rest = ReadExactly(4 + 2)
            ElseIf fc = 15 OrElse fc = 16 Then
                Dim fixedPart = ReadExactly(5)
                rest = fixedPart.Concat(ReadExactly(fixedPart(4) + 2)).ToArray()
            Else
                ' An unknown function's length can't be known: drop the rest and let the slave
                ' answer "illegal function".
                Stream.DiscardInBuffer()
                unit = head(0)
                Return New Byte() {fc}
            End If
            Dim frame = head.Concat(rest).ToArray()
            Dim crc = CalculateCrc(frame, 0, frame.Length - 2)
            If crc(0) <> frame(frame.Length - 2) OrElse crc(1) <> frame(frame.Length - 1) Then Throw New InvalidDataException("Modbus RTU frame with a wrong CRC.")
            unit = head(0)
            Return frame.Skip(1).Take(frame.Length - 3).ToArray()
        End Function
    End Class

    ''' <summary>Modbus ASCII: ':' then unit, PDU and LRC as hex digits, then CR LF.</summary>
    Friend Class ModbusAsciiTransport
        Inherits ModbusTransport

        Friend Sub New(stream As IStreamResource)
            MyBase.New(stream)
        End Sub

        Friend Overrides Sub Send(unit As Byte, pdu As Byte())
            Dim body As New List(Of Byte) From {unit}
            body.AddRange(pdu)
            body.Add(CalculateLrc(body.ToArray()))
            Dim text = ":" & Convert.ToHexString(body.ToArray()) & vbCrLf
            Dim bytes = Encoding.ASCII.GetBytes(text)
            Stream.Write(bytes, 0, bytes.Length)
        End Sub

        Friend Overrides Function Receive(ByRef unit As Byte, isResponse As Boolean) As Byte()
            Dim one As Byte()
            Do
                one = ReadExactly(1, True)
                If one Is Nothing Then Return Nothing
            Loop Until one(0) = AscW(":"c)
            Dim text As New StringBuilder
            Do
                one = ReadExactly(1)
                If one(0) = 10 Then Exit Do
                If one(0) <> 13 Then text.Append(ChrW(one(0)))
            Loop
            Dim body As Byte()
            Try
                body = Convert.FromHexString(text.ToString())
            Catch ex As FormatException
                Throw New InvalidDataException("Modbus ASCII frame with bad hex digits.")
            End Try
            If body.Length < 3 OrElse CalculateLrc(body.Take(body.Length - 1).ToArray()) <> body(body.Length - 1) Then Throw New InvalidDataException("Modbus ASCII frame with a wrong LRC.")
            unit = body(0)
            Return body.Skip(1).Take(body.Length - 2).ToArray()
        End Function
    End Class

End Namespace
