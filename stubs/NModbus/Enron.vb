' Stands in for NModbus.Extensions.Enron.EnronModbus of the NModbus library: 32-bit registers
' read and written as pairs of 16-bit registers, high word first.
Imports System.Runtime.CompilerServices
Imports NModbus

Namespace NModbus.Extensions.Enron

    Public Module EnronModbus

        <Extension>
        Public Function ReadHoldingRegisters32(master As IModbusMaster, slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UInteger()
            ' NModbus rejects a count outside 1 to 62 here; this stub leaves that to the master's
            ' 1-to-125 register check, and above 32767 CUShort overflows instead.
            Return Join(master.ReadHoldingRegisters(slaveAddress, startAddress, CUShort(numberOfPoints * 2)))
        End Function

        <Extension>
        Public Function ReadInputRegisters32(master As IModbusMaster, slaveAddress As Byte, startAddress As UShort, numberOfPoints As UShort) As UInteger()
            Return Join(master.ReadInputRegisters(slaveAddress, startAddress, CUShort(numberOfPoints * 2)))
        End Function

        <Extension>
        Public Sub WriteSingleRegister32(master As IModbusMaster, slaveAddress As Byte, registerAddress As UShort, value As UInteger)
            master.WriteMultipleRegisters(slaveAddress, registerAddress, Split({value}))
        End Sub

        <Extension>
        Public Sub WriteMultipleRegisters32(master As IModbusMaster, slaveAddress As Byte, startAddress As UShort, data As UInteger())
            master.WriteMultipleRegisters(slaveAddress, startAddress, Split(data))
        End Sub

        Private Function Join(words As UShort()) As UInteger()
            Dim result(words.Length \ 2 - 1) As UInteger
            For i = 0 To result.Length - 1
                result(i) = (CUInt(words(2 * i)) << 16) Or words(2 * i + 1)
            Next
            Return result
        End Function

        Private Function Split(values As UInteger()) As UShort()
            Dim words(values.Length * 2 - 1) As UShort
            For i = 0 To values.Length - 1
                words(2 * i) = CUShort(values(i) >> 16)
                words(2 * i + 1) = CUShort(values(i) And &HFFFFUI)
            Next
            Return words
        End Function

    End Module

End Namespace
