' Stands in for NModbus.Data of the NModbus library: the slave data store that holds the coils,
' discrete inputs, holding and input registers a slave serves.
Imports NModbus

Namespace NModbus.Data

    ''' <summary>65536 points of one memory area; reads and writes are atomic per call.</summary>
    Friend Class PointSource(Of T)
        Implements IPointSource(Of T)

        Private ReadOnly m_Points(65535) As T
        Private ReadOnly m_Lock As New Object

        Public Function ReadPoints(startAddress As UShort, numberOfPoints As UShort) As T() Implements IPointSource(Of T).ReadPoints
            Check(startAddress, numberOfPoints)
            Dim result(numberOfPoints - 1) As T
            SyncLock m_Lock
                Array.Copy(m_Points, startAddress, result, 0, numberOfPoints)
            End SyncLock
            Return result
        End Function

        Public Sub WritePoints(startAddress As UShort, points As T()) Implements IPointSource(Of T).WritePoints
            If points Is Nothing Then Throw New ArgumentNullException(NameOf(points))
            Check(startAddress, points.Length)
            SyncLock m_Lock
                Array.Copy(points, 0, m_Points, startAddress, points.Length)
            End SyncLock
        End Sub

        Private Shared Sub Check(startAddress As Integer, count As Integer)
            If startAddress + count > 65536 Then Throw New ArgumentOutOfRangeException(NameOf(startAddress), "The points run past address 65535.")
        End Sub
    End Class

    ''' <summary>The four memory areas of a slave, all zero at the start.</summary>
    Public Class SlaveDataStore
        Implements ISlaveDataStore

        Public ReadOnly Property CoilDiscretes As IPointSource(Of Boolean) = New PointSource(Of Boolean) Implements ISlaveDataStore.CoilDiscretes
        Public ReadOnly Property CoilInputs As IPointSource(Of Boolean) = New PointSource(Of Boolean) Implements ISlaveDataStore.CoilInputs
        Public ReadOnly Property HoldingRegisters As IPointSource(Of UShort) = New PointSource(Of UShort) Implements ISlaveDataStore.HoldingRegisters
        Public ReadOnly Property InputRegisters As IPointSource(Of UShort) = New PointSource(Of UShort) Implements ISlaveDataStore.InputRegisters
    End Class

End Namespace
