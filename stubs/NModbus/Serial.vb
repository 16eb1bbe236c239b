' Stands in for NModbus.Serial of the NModbus library: a SerialPort as a Modbus stream and the
' factory methods that build RTU/ASCII masters and slave networks on a serial port.
Imports System.IO.Ports
Imports System.Runtime.CompilerServices
Imports NModbus
Imports NModbus.IO

Namespace NModbus.Serial

    ''' <summary>An open SerialPort as a Modbus stream.</summary>
    Public Class SerialPortAdapter
        Implements IStreamResource

        Private ReadOnly m_Port As SerialPort

        Public Sub New(serialPort As SerialPort)
            If serialPort Is Nothing Then Throw New ArgumentNullException(NameOf(serialPort))
            m_Port = serialPort
        End Sub

        Public Property ReadTimeout As Integer Implements IStreamResource.ReadTimeout
            Get
                Return m_Port.ReadTimeout
            End Get
            Set(value As Integer)
                ' Zero or less becomes SerialPort.InfiniteTimeout in this stub, for ReadTimeout
                ' and WriteTimeout alike, where NModbus hands the value to the port unchanged.
                m_Port.ReadTimeout = If(value <= 0, SerialPort.InfiniteTimeout, value)
            End Set
        End Property

        Public Property WriteTimeout As Integer Implements IStreamResource.WriteTimeout
            Get
                Return m_Port.WriteTimeout
            End Get
            Set(value As Integer)
                m_Port.WriteTimeout = If(value <= 0, SerialPort.InfiniteTimeout, value)
            End Set
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer Implements IStreamResource.Read
            Return m_Port.Read(buffer, offset, count)
        End Function

        Public Sub Write(buffer As Byte(), offset As Integer, count As Integer) Implements IStreamResource.Write
            m_Port.Write(buffer, offset, count)
        End Sub

        Public Sub DiscardInBuffer() Implements IStreamResource.DiscardInBuffer
            m_Port.DiscardInBuffer()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            m_Port.Dispose()
        End Sub
    End Class

    Public Module SerialFactoryExtensions

        <Extension>
        Public Function CreateRtuMaster(factory As ModbusFactory, serialPort As SerialPort) As IModbusSerialMaster
            Return factory.CreateRtuMaster(New SerialPortAdapter(serialPort))
        End Function

        <Extension>
        Public Function CreateAsciiMaster(factory As ModbusFactory, serialPort As SerialPort) As IModbusSerialMaster
            Return factory.CreateAsciiMaster(New SerialPortAdapter(serialPort))
        End Function

        ''' <summary>An RTU slave network on the port; ListenAsync serves it.</summary>
        <Extension>
        Public Function CreateRtuSlaveNetwork(factory As ModbusFactory, serialPort As SerialPort) As IModbusSlaveNetwork
            ' The factory argument goes unused here and in CreateAsciiSlaveNetwork, while NModbus
            ' builds the slave network through that factory.
            Return FactoryExtensions.CreateRtuSlaveNetwork(New SerialPortAdapter(serialPort))
        End Function

        <Extension>
        Public Function CreateAsciiSlaveNetwork(factory As ModbusFactory, serialPort As SerialPort) As IModbusSlaveNetwork
            Return FactoryExtensions.CreateAsciiSlaveNetwork(New SerialPortAdapter(serialPort))
        End Function

    End Module

End Namespace
