' Stands in for the NModbus library's public contracts (namespace NModbus): the master, transport,
' slave, slave network and data store interfaces and SlaveException, as the engine calls them.
Namespace NModbus

    ''' <summary>Timeouts and retries of a master's link.</summary>
    Public Interface IModbusTransport
        Property ReadTimeout As Integer
        Property WriteTimeout As Integer
        Property Retries As Integer
        Property WaitToRetryMilliseconds As Integer
    End Interface

    ''' <summary>A Modbus master: function codes 1-6, 15 and 16.</summary>
    Public Interface IModbusMaster
        Inherits IDisposable
        ReadOnly Property Transport As IModbusTransport
        Function ReadCoils(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As Boolean()
        Function ReadInputs(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As Boolean()
        Function ReadHoldingRegisters(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UShort()
        Function ReadInputRegisters(slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UShort()
        Sub WriteSingleCoil(slaveAddress As Byte, coilAddress As UShort, value As Boolean)
        Sub WriteSingleRegister(slaveAddress As Byte, registerAddress As UShort, value As UShort)
        Sub WriteMultipleCoils(slaveAddress As Byte, startAddress As UShort, data As Boolean())
        Sub WriteMultipleRegisters(slaveAddress As Byte, startAddress As UShort, data As UShort())
    End Interface

    ''' <summary>A master over RTU or ASCII framing.</summary>
    Public Interface IModbusSerialMaster
        Inherits IModbusMaster
    End Interface

    ''' <summary>A block of points (coils, inputs or registers) of a slave.</summary>
    Public Interface IPointSource(Of T)
        Function ReadPoints(startAddress As UShort, numberOfPoints As UShort) As T()
        Sub WritePoints(startAddress As UShort, points As T())
    End Interface

    ''' <summary>The four memory areas a slave serves.</summary>
    Public Interface ISlaveDataStore
        ReadOnly Property CoilDiscretes As IPointSource(Of Boolean)
        ReadOnly Property CoilInputs As IPointSource(Of Boolean)
        ReadOnly Property HoldingRegisters As IPointSource(Of UShort)
        ReadOnly Property InputRegisters As IPointSource(Of UShort)
    End Interface

    ''' <summary>One slave (unit) with its data store.</summary>
    Public Interface IModbusSlave
        ReadOnly Property UnitId As Byte
        ReadOnly Property DataStore As ISlaveDataStore
    End Interface

    ''' <summary>A listener that answers requests for the slaves added to it.</summary>
    Public Interface IModbusSlaveNetwork
        Inherits IDisposable
        Sub AddSlave(slave As IModbusSlave)
        Function ListenAsync(Optional cancellationToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task
    End Interface

    ''' <summary>Thrown by a master when the slave answers with a Modbus exception response.</summary>
    Public Class SlaveException
        Inherits Exception

        Public ReadOnly Property SlaveAddress As Byte
        Public ReadOnly Property FunctionCode As Byte
        Public ReadOnly Property SlaveExceptionCode As Byte

        Public Sub New(slaveAddress As Byte, functionCode As Byte, exceptionCode As Byte)
            MyBase.New(String.Format("Function Code: {0}{1}Exception Code: {2} - {3}", functionCode, Environment.NewLine, exceptionCode, Describe(exceptionCode)))
            Me.SlaveAddress = slaveAddress
            Me.FunctionCode = functionCode
            SlaveExceptionCode = exceptionCode
        End Sub

        Private Shared Function Describe(code As Byte) As String
            Select Case code
                Case 1 : Return "The function code received in the query is not an allowable action for the server (or slave)."
                Case 2 : Return "The data address received in the query is not an allowable address for the server (or slave)."
                Case 3 : Return "A value contained in the query data field is not an allowable value for server (or slave)."
                Case 4 : Return "An unrecoverable error occurred while the server (or slave) was attempting to perform the requested action."
                Case 6 : Return "The server (or slave) is engaged in processing a long-duration program command."
                Case Else : Return "Unknown exception code."
            End Select
        End Function
    End Class

End Namespace
