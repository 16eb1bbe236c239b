' Stands in for the BER (ASN.1 basic encoding rules) layer of the Lextm.SharpSnmpLib library:
' tag-length-value writing and reading, as every SNMP message and value uses it.
Imports System.IO

Namespace Lextm.SharpSnmpLib

    Friend Module Ber

        ''' <summary>One TLV: the tag byte, the definite length, the content.</summary>
        Friend Function Tlv(tag As Byte, content As Byte()) As Byte()
            Dim result As New List(Of Byte)(content.Length + 6) From {tag}
            Dim n = content.Length
            If n < &H80 Then
                result.Add(CByte(n))
            Else
                Dim lenBytes As New List(Of Byte)
                Do While n > 0
                    lenBytes.Insert(0, CByte(n And &HFF))
                    n >>= 8
                Loop
                result.Add(CByte(&H80 Or lenBytes.Count))
                result.AddRange(lenBytes)
            End If
            result.AddRange(content)
            Return result.ToArray()
        End Function

        ''' <summary>A constructed TLV (SEQUENCE or PDU) of the parts in order.</summary>
        Friend Function Constructed(tag As Byte, ParamArray parts As Byte()()) As Byte()
            Return Tlv(tag, parts.SelectMany(Function(p) p).ToArray())
        End Function

        ''' <summary>Two's complement, shortest form, of a signed value.</summary>
        Friend Function SignedContent(value As Long) As Byte()
            Dim bytes As New List(Of Byte)
            Do
                bytes.Insert(0, CByte(value And &HFF))
                value >>= 8
            Loop Until (value = 0 AndAlso (bytes(0) And &H80) = 0) OrElse (value = -1 AndAlso (bytes(0) And &H80) <> 0)
            Return bytes.ToArray()
        End Function

        ''' <summary>Shortest form of an unsigned value, with a leading 0 when the top bit is set.</summary>
        Friend Function UnsignedContent(value As ULong) As Byte()
            Dim bytes As New List(Of Byte)
            Do
                bytes.Insert(0, CByte(value And &HFFUL))
                value >>= 8
            Loop Until value = 0
            If (bytes(0) And &H80) <> 0 Then bytes.Insert(0, 0)
            Return bytes.ToArray()
        End Function

        Friend Function IntegerTlv(value As Integer) As Byte()
            Return Tlv(SnmpType.Integer32, SignedContent(value))
        End Function

        Friend Function ToSigned(content As Byte()) As Long
            If content.Length = 0 OrElse content.Length > 8 Then Throw New InvalidDataException("Bad INTEGER length.")
            Dim v As Long = If((content(0) And &H80) <> 0, -1L, 0L)
            For Each b In content
                v = (v << 8) Or b
            Next
            Return v
        End Function

        Friend Function ToUnsigned(content As Byte(), maxBytes As Integer) As ULong
            Dim start = 0
            Do While start < content.Length - 1 AndAlso content(start) = 0
                start += 1
            Loop
            If content.Length = 0 OrElse content.Length - start > maxBytes Then Throw New InvalidDataException("Bad unsigned value length.")
            Dim v As ULong = 0
            For i = start To content.Length - 1
                v = (v << 8) Or content(i)
            Next
            Return v
        End Function

    End Module

    ''' <summary>Reads TLVs from a byte array, one after the other.</summary>
    Friend Class BerReader
        Private ReadOnly m_Data As Byte()
        Private m_Pos As Integer
        Private ReadOnly m_End As Integer

        Friend Sub New(data As Byte(), Optional start As Integer = 0, Optional length As Integer = -1)
            m_Data = data
            m_Pos = start
            m_End = If(length < 0, data.Length, start + length)
        End Sub

        Friend ReadOnly Property AtEnd As Boolean
            Get
                Return m_Pos >= m_End
            End Get
        End Property

        ''' <summary>Position of the next TLV in the underlying array.</summary>
        Friend ReadOnly Property Position As Integer
            Get
                Return m_Pos
            End Get
        End Property

        ''' <summary>Reads the next TLV; contentStart tells where its content sits in the array.</summary>
        Friend Function Read(ByRef tag As Byte, Optional ByRef contentStart As Integer = 0) As Byte()
            If m_Pos + 2 > m_End Then Throw New InvalidDataException("Truncated BER data.")
            tag = m_Data(m_Pos)
            Dim first = m_Data(m_Pos + 1)
            m_Pos += 2
            Dim length As Integer
            If first < &H80 Then
                length = first
            Else
                Dim n = first And &H7F
                If n = 0 OrElse n > 4 OrElse m_Pos + n > m_End Then Throw New InvalidDataException("Bad BER length.")
                For i = 1 To n
                    length = (length << 8) Or m_Data(m_Pos)
                    m_Pos += 1
                Next
            End If
            If length < 0 OrElse m_Pos + length > m_End Then Throw New InvalidDataException("BER length runs past the data.")
            contentStart = m_Pos
            Dim content(length - 1) As Byte
            Array.Copy(m_Data, m_Pos, content, 0, length)
            m_Pos += length
            Return content
        End Function

        ''' <summary>Reads the next TLV and checks its tag.</summary>
        Friend Function Expect(tag As Byte) As Byte()
            Dim t As Byte
            Dim content = Read(t)
            If t <> tag Then Throw New InvalidDataException(String.Format("Expected BER tag 0x{0:X2}, found 0x{1:X2}.", tag, t))
            Return content
        End Function

        Friend Function ReadInteger() As Integer
            Return CInt(ToSigned(Expect(SnmpType.Integer32)))
        End Function
    End Class

End Namespace
