' Stands in for NModbus.Utility.ModbusUtility of the NModbus library: the RTU CRC-16 and the ASCII
' LRC that the RTU and ASCII framings carry.
Namespace NModbus.Utility

    Public Module ModbusUtility

        ''' <summary>Modbus CRC-16 (polynomial 0xA001, start 0xFFFF), low byte first as sent.</summary>
        Public Function CalculateCrc(data As Byte()) As Byte()
            Return CalculateCrc(data, 0, data.Length)
        End Function

        Friend Function CalculateCrc(data As Byte(), offset As Integer, count As Integer) As Byte()
            Dim crc As Integer = &HFFFF
            For i = offset To offset + count - 1
                crc = crc Xor data(i)
                For b = 1 To 8
                    If (crc And 1) <> 0 Then
                        crc = (crc >> 1) Xor &HA001
                    Else
                        crc >>= 1
                    End If
                Next
            Next
            Return New Byte() {CByte(crc And &HFF), CByte(crc >> 8)}
        End Function

        ''' <summary>Modbus ASCII LRC: the two's complement of the byte sum.</summary>
        Public Function CalculateLrc(data As Byte()) As Byte
            Dim sum As Integer = 0
            For Each b In data
                sum = (sum + b) And &HFF
            Next
            Return CByte(((sum Xor &HFF) + 1) And &HFF)
        End Function

    End Module

End Namespace
