Imports System.Net
Imports System.Net.Sockets
Imports NModbus
Imports NModbus.IO
Imports Xunit

' The engine's Modbus slave (ModbusFactory.CreateSlaveNetwork on a TcpListener) and its masters
' (CreateMaster, CreateRtuMaster over TcpClientAdapter) on loopback.
Public Class ModbusLoopbackTests

    Private Shared Function StartSlave(ByRef network As IModbusSlaveNetwork, ByRef port As Integer) As IModbusSlave
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim factory As New ModbusFactory()
        Dim slave = factory.CreateSlave(7, New NModbus.Data.SlaveDataStore)
        network = factory.CreateSlaveNetwork(listener)
        network.AddSlave(slave)
        network.ListenAsync()
        Return slave
    End Function

    <Fact>
    Public Sub TcpMasterReadsAndWritesHoldingRegistersOfTheSlave()
        Dim network As IModbusSlaveNetwork = Nothing, port As Integer
        Dim slave = StartSlave(network, port)
        Try
            slave.DataStore.HoldingRegisters.WritePoints(100, {11US, 22US, 33US})
            Using client As New TcpClient("127.0.0.1", port)
                Dim master = New ModbusFactory().CreateMaster(client)
                master.Transport.ReadTimeout = 2000
                Assert.Equal(New UShort() {11, 22, 33}, master.ReadHoldingRegisters(7, 100, 3))

                master.WriteMultipleRegisters(7, 200, {1US, 65535US})
                master.WriteSingleRegister(7, 202, 4660US)
                Assert.Equal(New UShort() {1, 65535, 4660}, slave.DataStore.HoldingRegisters.ReadPoints(200, 3))

                ' An address past the end comes back as exception 2 (illegal data address).
                Dim ex = Assert.Throws(Of SlaveException)(Sub() master.ReadHoldingRegisters(7, 65535, 2))
                Assert.Equal(CByte(2), ex.SlaveExceptionCode)
            End Using
        Finally
            network.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub RtuFramingOverTcpReachesTheSlaveThroughAGateway()
        ' The slave network speaks Modbus TCP; a one-connection gateway turns the RTU frames of the
        ' master (TcpClientAdapter, as the engine's RTU-over-TCP) into MBAP and back, checking the CRC.
        Dim network As IModbusSlaveNetwork = Nothing, port As Integer
        Dim slave = StartSlave(network, port)
        Dim gatewayListener As New TcpListener(IPAddress.Loopback, 0)
        gatewayListener.Start()
        Dim gatewayPort = CType(gatewayListener.LocalEndpoint, IPEndPoint).Port
        Dim gateway = Threading.Tasks.Task.Run(
            Sub()
                Using rtuSide = gatewayListener.AcceptTcpClient(), tcpSide As New TcpClient("127.0.0.1", port)
                    Dim rs = rtuSide.GetStream(), ts = tcpSide.GetStream()
                    Dim request(7) As Byte ' unit, fc 3, address, count, CRC
                    rs.ReadExactly(request, 0, 8)
                    Dim crc = NModbus.Utility.ModbusUtility.CalculateCrc(request.Take(6).ToArray())
                    Assert.Equal(crc, request.Skip(6).ToArray())
                    ts.Write({0, 1, 0, 0, 0, 6}.Select(Function(b) CByte(b)).Concat(request.Take(6)).ToArray())
                    Dim header(6) As Byte
                    ts.ReadExactly(header, 0, 7)
                    Dim pdu(header(5) - 2) As Byte
                    ts.ReadExactly(pdu, 0, pdu.Length)
                    Dim frame = {header(6)}.Concat(pdu).ToArray()
                    rs.Write(frame.Concat(NModbus.Utility.ModbusUtility.CalculateCrc(frame)).ToArray())
                End Using
            End Sub)
        Try
            slave.DataStore.HoldingRegisters.WritePoints(5, {500US, 501US})
            Using client As New TcpClient("127.0.0.1", gatewayPort)
                Dim master = New ModbusFactory().CreateRtuMaster(New TcpClientAdapter(client))
                master.Transport.ReadTimeout = 2000
                master.Transport.Retries = 0
                Assert.Equal(New UShort() {500, 501}, master.ReadHoldingRegisters(7, 5, 2))
            End Using
            gateway.Wait(5000)
        Finally
            gatewayListener.Stop()
            network.Dispose()
        End Try
    End Sub

End Class
