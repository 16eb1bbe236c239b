' Stands in for NModbus.Message of the NModbus library: building the request PDUs of function codes
' 1-6, 15 and 16, reading their responses, and answering them from a slave's data store.
Imports System.IO
Imports NModbus

Namespace NModbus.Message

    Friend Module ModbusPdu

        Friend Function Word(data As Byte(), index As Integer) As UShort
            Return CUShort((CInt(data(index)) << 8) Or data(index + 1))
        End Function

        Private Sub PutWord(list As List(Of Byte), value As Integer)
            list.Add(CByte((value >> 8) And &HFF))
            list.Add(CByte(value And &HFF))
        End Sub

        Friend Function Request(functionCode As Byte, address As UShort, value As UShort) As Byte()
            Dim l As New List(Of Byte) From {functionCode}
            PutWord(l, address)
            PutWord(l, value)
            Return l.ToArray()
        End Function

        Friend Function Pack(bits As Boolean()) As Byte()
            Dim bytes((bits.Length + 7) \ 8 - 1) As Byte
            For i = 0 To bits.Length - 1
                If bits(i) Then bytes(i \ 8) = CByte(bytes(i \ 8) Or (1 << (i Mod 8)))
            Next
            Return bytes
        End Function

        Friend Function Unpack(data As Byte(), offset As Integer, count As Integer) As Boolean()
            Dim bits(count - 1) As Boolean
            For i = 0 To count - 1
                bits(i) = (data(offset + i \ 8) And (1 << (i Mod 8))) <> 0
            Next
            Return bits
        End Function

        Friend Function WriteMultiple(functionCode As Byte, startAddress As UShort, count As Integer, payload As Byte()) As Byte()
            Dim l As New List(Of Byte) From {functionCode}
            PutWord(l, startAddress)
            PutWord(l, count)
            l.Add(CByte(payload.Length))
            l.AddRange(payload)
            Return l.ToArray()
        End Function

        Friend Function Registers(values As UShort()) As Byte()
            Dim l As New List(Of Byte)
            For Each v In values
                PutWord(l, v)
            Next
            Return l.ToArray()
        End Function

        ''' <summary>Checks a read response's byte count and returns where its data starts.</summary>
        Friend Sub CheckByteCount(response As Byte(), expected As Integer)
            If response.Length < 2 OrElse response(1) <> expected OrElse response.Length < 2 + expected Then
                Throw New IOException(String.Format("Response byte count {0} does not match the {1} expected.", If(response.Length > 1, response(1), 0), expected))
            End If
        End Sub

        ''' <summary>Answers a request PDU from the data store (what a slave does); exceptions as
        ''' Modbus exception responses: 1 illegal function, 2 illegal address, 3 illegal value.</summary>
        Friend Function Apply(store As ISlaveDataStore, pdu As Byte()) As Byte()
            Dim fc = pdu(0)
            Try
                Select Case fc
                    Case 1, 2
                        Dim start = Word(pdu, 1), count = Word(pdu, 3)
                        If count < 1 OrElse count > 2000 Then Return Failure(fc, 3)
                        Dim bits = If(fc = 1, store.CoilDiscretes, store.CoilInputs).ReadPoints(start, count)
                        Dim packed = Pack(bits)
                        Dim l As New List(Of Byte) From {fc, CByte(packed.Length)}
                        l.AddRange(packed)
                        Return l.ToArray()
                    Case 3, 4
                        Dim start = Word(pdu, 1), count = Word(pdu, 3)
                        If count < 1 OrElse count > 125 Then Return Failure(fc, 3)
                        Dim regs = If(fc = 3, store.HoldingRegisters, store.InputRegisters).ReadPoints(start, count)
                        Dim l As New List(Of Byte) From {fc, CByte(count * 2)}
                        l.AddRange(Registers(regs))
                        Return l.ToArray()
                    Case 5
                        Dim value = Word(pdu, 3)
                        If value <> &HFF00 AndAlso value <> 0 Then Return Failure(fc, 3)
                        store.CoilDiscretes.WritePoints(Word(pdu, 1), {value = &HFF00})
                        Return pdu.Take(5).ToArray()
                    Case 6
                        store.HoldingRegisters.WritePoints(Word(pdu, 1), {Word(pdu, 3)})
                        Return pdu.Take(5).ToArray()
                    Case 15
                        Dim start = Word(pdu, 1), count = Word(pdu, 3)
                        If count < 1 OrElse count > 1968 OrElse pdu(5) <> (count + 7) \ 8 Then Return Failure(fc, 3)
                        store.CoilDiscretes.WritePoints(start, Unpack(pdu, 6, count))
                        Return pdu.Take(5).ToArray()
                    Case 16
                        Dim start = Word(pdu, 1), count = Word(pdu, 3)
                        If count < 1 OrElse count > 123 OrElse pdu(5) <> count * 2 Then Return Failure(fc, 3)
                        Dim regs(count - 1) As UShort
                        For i = 0 To count - 1
                            regs(i) = Word(pdu, 6 + 2 * i)
                        Next
                        store.HoldingRegisters.WritePoints(start, regs)
                        Return pdu.Take(5).ToArray()
                    Case Else
                        ' Function 23 and every other code outside 1-6, 15 and 16 get an
                        ' illegal-function exception response in this stub, unlike NModbus, whose
                        ' slave also serves read/write multiple registers (function 23).
                        Return Failure(fc, 1)
                End Select
            Catch ex As ArgumentOutOfRangeException
                Return Failure(fc, 2)
            Catch ex As IndexOutOfRangeException
                Return Failure(fc, 3)
            End Try
        End Function

        Private Function Failure(fc As Byte, code As Byte) As Byte()
            Return New Byte() {CByte(fc Or &H80), code}
        End Function

    End Module

End Namespace
