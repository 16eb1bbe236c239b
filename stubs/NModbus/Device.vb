' Stands in for NModbus.Device of the NModbus library: the master that sends function codes 1-6,
' 15 and 16, the slave, and the slave networks that answer requests over TCP or a serial stream.
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports NModbus
Imports NModbus.IO
Imports NModbus.Message

Namespace NModbus.Device

    ''' <summary>A master over any framing (TCP, RTU or ASCII).</summary>
    Friend Class ModbusMaster
        Implements IModbusSerialMaster

        Private ReadOnly m_Transport As ModbusTransport
        Private ReadOnly m_Lock As New Object

        Friend Sub New(transport As ModbusTransport)
            m_Transport = transport
        End Sub

        Public ReadOnly Property Transport As IModbusTransport Implements IModbusMaster.Transport
            Get
                Return m_Transport
            End Get
        End Property

        Private Function Exchange(slaveAddress As Byte, pdu As Byte()) As Byte()
            SyncLock m_Lock
                Return m_Transport.UnicastMessage(slaveAddress, pdu)
            End SyncLock
        End Function

        Private Function ReadBits(fc As Byte, slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As Boolean()
            If numberOfPoints < 1 OrElse numberOfPoints > 2000 Then Throw New ArgumentException("numberOfPoints must be 1 to 2000.")
            Dim response = Exchange(slaveAddress, Request(fc, startAddress, numberOfPoints))
            CheckByteCount(response, (numberOfPoints + 7) \ 8)
            Return Unpack(response, 2, numberOfPoints)
        End Function

        Private Function ReadWords(fc As Byte, slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UShort()
            If numberOfPoints < 1 OrElse numberOfPoints > 125 Then Throw New ArgumentException("numberOfPoints must be 1 to 125.")
            Dim response = Exchange(slaveAddress, Request(fc, startAddress, numberOfPoints))
            CheckByteCount(response, numberOfPoints * 2)
            Dim result(numberOfPoints - 1) As UShort
            For i = 0 To numberOfPoints - 1
                result(i) = Word(response, 2 + 2 * i)
            Next
            Return result
        End Function

        Public Function ReadCoils(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As Boolean() Implements IModbusMaster.ReadCoils
            Return ReadBits(1, slaveAddress, startAddress, numberOfPoints)
        End Function

        Public Function ReadInputs(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As Boolean() Implements IModbusMaster.ReadInputs
            Return ReadBits(2, slaveAddress, startAddress, numberOfPoints)
        End Function

        Public Function ReadHoldingRegisters(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UShort() Implements IModbusMaster.ReadHoldingRegisters
            Return ReadWords(3, slaveAddress, startAddress, numberOfPoints)
        End Function

        Public Function ReadInputRegisters(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UShort() Implements IModbusMaster.ReadInputRegisters
            Return ReadWords(4, slaveAddress, startAddress, numberOfPoints)
        End Function

        Private Sub WriteAndCheckEcho(slaveAddress As Byte, pdu As Byte())
            Dim response = Exchange(slaveAddress, pdu)
            For i = 0 To 4
                If response.Length < 5 OrElse response(i) <> pdu(i) Then Throw New IOException("The slave's reply does not confirm the write.")
            Next
        End Sub

        Public Sub WriteSingleCoil(slaveAddress As Byte, coilAddress As UShort, value As Boolean) Implements IModbusMaster.WriteSingleCoil
            WriteAndCheckEcho(slaveAddress, Request(5, coilAddress, If(value, &HFF00US, 0US)))
        End Sub

        Public Sub WriteSingleRegister(slaveAddress As Byte, registerAddress As UShort, value As UShort) Implements IModbusMaster.WriteSingleRegister
            WriteAndCheckEcho(slaveAddress, Request(6, registerAddress, value))
        End Sub

        Public Sub WriteMultipleCoils(slaveAddress As Byte, startAddress As UShort, data As Boolean()) Implements IModbusMaster.WriteMultipleCoils
            If data Is Nothing OrElse data.Length < 1 OrElse data.Length > 1968 Then Throw New ArgumentException("data must hold 1 to 1968 coils.")
            WriteAndCheckEcho(slaveAddress, WriteMultiple(15, startAddress, data.Length, Pack(data)))
        End Sub

        Public Sub WriteMultipleRegisters(slaveAddress As Byte, startAddress As UShort, data As UShort()) Implements IModbusMaster.WriteMultipleRegisters
            If data Is Nothing OrElse data.Length < 1 OrElse data.Length > 123 Then Throw New ArgumentException("data must hold 1 to 123 registers.")
            WriteAndCheckEcho(slaveAddress, WriteMultiple(16, startAddress, data.Length, Registers(data)))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Transport.Dispose()
        End Sub
    End Class

    Friend Class ModbusSlave
        Implements IModbusSlave

        Friend Sub New(unitId As Byte, dataStore As ISlaveDataStore)
            Me.UnitId = unitId
            Me.DataStore = If(dataStore, New Data.SlaveDataStore())
        End Sub

        Public ReadOnly Property UnitId As Byte Implements IModbusSlave.UnitId
        Public ReadOnly Property DataStore As ISlaveDataStore Implements IModbusSlave.DataStore
    End Class

    ''' <summary>What both slave networks share: the slaves by unit id and the answer to one request.</summary>
    Friend MustInherit Class ModbusSlaveNetwork
        Implements IModbusSlaveNetwork

        Private ReadOnly m_Slaves As New Concurrent.ConcurrentDictionary(Of Byte, IModbusSlave)
        Protected Disposed As Boolean

        Public Sub AddSlave(slave As IModbusSlave) Implements IModbusSlaveNetwork.AddSlave
            m_Slaves(slave.UnitId) = slave
        End Sub

        ''' <summary>Reads one request from the transport and answers it; False when the stream ended.
        ''' Unit 0 is a broadcast: every slave applies it and none answers.</summary>
        Protected Function ServeOne(transport As ModbusTransport) As Boolean
            Dim unit As Byte
            Dim pdu = transport.Receive(unit, False)
            If pdu Is Nothing Then Return False
            If unit = 0 Then
                For Each s In m_Slaves.Values
                    Apply(s.DataStore, pdu)
                Next
                Return True
            End If
            Dim slave As IModbusSlave = Nothing
            If m_Slaves.TryGetValue(unit, slave) Then transport.Send(unit, Apply(slave.DataStore, pdu))
            Return True
        End Function

        Public MustOverride Function ListenAsync(Optional cancellationToken As CancellationToken = Nothing) As Task Implements IModbusSlaveNetwork.ListenAsync

        Public MustOverride Sub Dispose() Implements IDisposable.Dispose
    End Class

    ''' <summary>A Modbus TCP slave network: accepts connections and answers each one's requests.</summary>
    Friend Class ModbusTcpSlaveNetwork
        Inherits ModbusSlaveNetwork

        Private ReadOnly m_Listener As TcpListener
        Private ReadOnly m_Clients As New Concurrent.ConcurrentDictionary(Of TcpClient, Byte)

        Friend Sub New(listener As TcpListener)
            m_Listener = listener
        End Sub

        Public Overrides Async Function ListenAsync(Optional cancellationToken As CancellationToken = Nothing) As Task
            If Not m_Listener.Server.IsBound Then m_Listener.Start()
            Using cancellationToken.Register(Sub() Dispose())
                Do
                    Dim client As TcpClient
                    Try
                        client = Await m_Listener.AcceptTcpClientAsync(cancellationToken)
                    Catch ex As Exception When Disposed OrElse cancellationToken.IsCancellationRequested
                        Exit Do
                    End Try
                    m_Clients(client) = 0
                    Dim unused = Task.Run(Sub() Serve(client))
                Loop
            End Using
        End Function

        Private Sub Serve(client As TcpClient)
            Try
                Dim transport As New ModbusIpTransport(New TcpClientAdapter(client)) With {.IsSlave = True}
                Do While Not Disposed AndAlso ServeOne(transport)
                Loop
            Catch
                ' A broken or garbled connection is dropped; the master reconnects.
            Finally
                Dim b As Byte
                m_Clients.TryRemove(client, b)
                client.Dispose()
            End Try
        End Sub

        Public Overrides Sub Dispose()
            Disposed = True
            Try
                m_Listener.Stop()
            Catch
            End Try
            For Each c In m_Clients.Keys
                c.Dispose()
            Next
        End Sub
    End Class

    ''' <summary>A slave network on one serial line (RTU or ASCII framing).</summary>
    Friend Class ModbusSerialSlaveNetwork
        Inherits ModbusSlaveNetwork

        Private ReadOnly m_Transport As ModbusTransport

        Friend Sub New(transport As ModbusTransport)
            m_Transport = transport
        End Sub

        Public Overrides Function ListenAsync(Optional cancellationToken As CancellationToken = Nothing) As Task
            Return Task.Factory.StartNew(Sub() Listen(cancellationToken), cancellationToken, TaskCreationOptions.LongRunning, TaskScheduler.Default)
        End Function

        Private Sub Listen(cancellationToken As CancellationToken)
            Do While Not Disposed AndAlso Not cancellationToken.IsCancellationRequested
                Try
                    If Not ServeOne(m_Transport) Then Exit Do
                Catch ex As TimeoutException
                    ' No request within the read timeout: keep listening.
                Catch ex As InvalidDataException
                    ' A garbled frame is dropped, as a serial slave does.
                    m_Transport.DiscardInput()
                Catch ex As Exception When Disposed OrElse cancellationToken.IsCancellationRequested
                    Exit Do
                End Try
            Loop
        End Sub

        Public Overrides Sub Dispose()
            Disposed = True
            m_Transport.Dispose()
        End Sub
    End Class

End Namespace
