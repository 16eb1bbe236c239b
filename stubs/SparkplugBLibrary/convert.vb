' Stands in for the convert class of SparkplugBLibrary, the Sparkplug B helper library (its protobuf message classes
' are part 002's Com.Cirruslink.Sparkplug.Protobuf). Sparkplug B carries Int8, Int16 and Int32 in the unsigned 32-bit
' int_value field and Int64 in the unsigned 64-bit long_value field as two's complement bit patterns: a signed value
' goes in sign-extended to the field's width, and comes out as the low bits of the field, taken as signed.
Namespace SparkplugBLibrary

    Public Class convert

        Public Function sbyte_to_uint32(ByVal input As SByte) As UInt32
            Return BitConverter.ToUInt32(BitConverter.GetBytes(CInt(input)), 0)
        End Function

        Public Function int16_to_uint32(ByVal input As Int16) As UInt32
            Return BitConverter.ToUInt32(BitConverter.GetBytes(CInt(input)), 0)
        End Function

        Public Function int32_to_uint32(ByVal input As Int32) As UInt32
            Return BitConverter.ToUInt32(BitConverter.GetBytes(input), 0)
        End Function

        Public Function int64_to_uint64(ByVal input As Int64) As UInt64
            Return BitConverter.ToUInt64(BitConverter.GetBytes(input), 0)
        End Function

        Public Function uint32_to_sbyte(ByVal input As UInt32) As SByte
            Return CSByte((CInt(BitConverter.GetBytes(input)(0)) Xor &H80) - &H80)
        End Function

        Public Function uint64_to_sbyte(ByVal input As UInt64) As SByte
            Return uint32_to_sbyte(CUInt(input And &HFFFFFFFFUL))
        End Function

        Public Function uint32_to_int16(ByVal input As UInt32) As Int16
            Return BitConverter.ToInt16(BitConverter.GetBytes(input), 0)
        End Function

        Public Function uint64_to_int16(ByVal input As UInt64) As Int16
            Return BitConverter.ToInt16(BitConverter.GetBytes(input), 0)
        End Function

        Public Function uint32_to_int32(ByVal input As UInt32) As Int32
            Return BitConverter.ToInt32(BitConverter.GetBytes(input), 0)
        End Function

        Public Function uint64_to_int32(ByVal input As UInt64) As Int32
            Return BitConverter.ToInt32(BitConverter.GetBytes(input), 0)
        End Function

        ''' <summary>A 32-bit field holds a value that fits in 32 bits: its bit pattern is widened with its sign.</summary>
        Public Function uint32_to_int64(ByVal input As UInt32) As Int64
            Return CLng(uint32_to_int32(input))
        End Function

        Public Function uint64_to_int64(ByVal input As UInt64) As Int64
            Return BitConverter.ToInt64(BitConverter.GetBytes(input), 0)
        End Function

    End Class

End Namespace
