' Stands in for NModbus.ModbusFactory and NModbus.FactoryExtensions of the NModbus library: they
' build masters, slaves and slave networks on a TcpClient, TcpListener or stream.
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports NModbus.Device
Imports NModbus.IO

Namespace NModbus

    Public Class ModbusFactory

        ''' <summary>A Modbus TCP master on a connected client.</summary>
        Public Function CreateMaster(client As TcpClient) As IModbusMaster
            Return New ModbusMaster(New ModbusIpTransport(New TcpClientAdapter(client)))
        End Function

        Public Function CreateSlave(unitId As Byte, Optional dataStore As ISlaveDataStore = Nothing) As IModbusSlave
            Return New ModbusSlave(unitId, dataStore)
        End Function

        ''' <summary>A Modbus TCP slave network on the listener; ListenAsync starts serving.</summary>
        Public Function CreateSlaveNetwork(tcpListener As TcpListener) As IModbusSlaveNetwork
            Return New ModbusTcpSlaveNetwork(tcpListener)
        End Function

    End Class

    Public Module FactoryExtensions

        ''' <summary>A master with RTU framing on the stream (serial port or TcpClientAdapter).</summary>
        <Extension>
        Public Function CreateRtuMaster(factory As ModbusFactory, streamResource As IStreamResource) As IModbusSerialMaster
            Return New ModbusMaster(New ModbusRtuTransport(streamResource))
        End Function

        ''' <summary>A master with ASCII framing on the stream.</summary>
        <Extension>
        Public Function CreateAsciiMaster(factory As ModbusFactory, streamResource As IStreamResource) As IModbusSerialMaster
            Return New ModbusMaster(New ModbusAsciiTransport(streamResource))
        End Function

        Friend Function CreateRtuSlaveNetwork(streamResource As IStreamResource) As IModbusSlaveNetwork
            Return New ModbusSerialSlaveNetwork(New ModbusRtuTransport(streamResource))
        End Function

        Friend Function CreateAsciiSlaveNetwork(streamResource As IStreamResource) As IModbusSlaveNetwork
            Return New ModbusSerialSlaveNetwork(New ModbusAsciiTransport(streamResource))
        End Function

    End Module

End Namespace
