''' <summary>
''' Packs data into a length-prefixed GZip format and unpacks it again. Each packer compresses its
''' payload and returns an array: the first four bytes hold the uncompressed length, written by
''' BitConverter in the machine's byte order, and the GZip bytes follow. ToBinary first serializes
''' an object array with BinaryFormatter, while ToBinaryFromByte compresses raw bytes as they are.
''' FromBinary reverses ToBinary only, because it always deserializes the decompressed bytes. Each
''' method returns Nothing on null input or on any exception.
''' </summary>
Public Class ClassAppCommandTranslator

#Region "Binary Byte Convert"
    Public Shared Function ToBinaryFromByte(ByVal localByteArray() As Byte) As Byte()
        If localByteArray Is Nothing Then Return Nothing
        Try
            Dim msCompressed As New System.IO.MemoryStream
            ' The True argument keeps msCompressed open after sw.Close. That Close must happen
            ' first so GZip flushes its final block before the stream is read back.
            Dim sw As New System.IO.Compression.GZipStream(msCompressed, System.IO.Compression.CompressionMode.Compress, True)
            sw.Write(localByteArray, 0, localByteArray.Length)
            sw.Close()
            msCompressed.Position = 0
            Dim result As New System.IO.MemoryStream
            Dim compressedBytes(CInt(msCompressed.Length) - 1) As Byte
            msCompressed.Read(compressedBytes, 0, compressedBytes.Length)
            ' Example: 1000 input bytes that compress to 120 give a 124-byte array, with 1000
            ' stored in bytes 0 to 3 and the GZip data starting at index 4.
            Dim ArrayCompressed(compressedBytes.Length + 3) As Byte
            System.Buffer.BlockCopy(compressedBytes, 0, ArrayCompressed, 4, compressedBytes.Length)
            System.Buffer.BlockCopy(System.BitConverter.GetBytes(localByteArray.Length), 0, ArrayCompressed, 0, 4)
            Return ArrayCompressed
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function ToBinary(ByVal ValuesArray() As Object) As Byte()
        If ValuesArray Is Nothing Then Return Nothing
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Binder = TypeOnlyBinder.Default
            Dim ms As New System.IO.MemoryStream
            bf.Serialize(ms, ValuesArray)
            Dim ByteArray() As Byte = ms.ToArray
            Dim msCompressed As New System.IO.MemoryStream
            Dim sw As New System.IO.Compression.GZipStream(msCompressed, System.IO.Compression.CompressionMode.Compress, True)
            sw.Write(ByteArray, 0, ByteArray.Length)
            sw.Close()
            msCompressed.Position = 0
            Dim result As New System.IO.MemoryStream
            Dim compressedBytes(CInt(msCompressed.Length) - 1) As Byte
            msCompressed.Read(compressedBytes, 0, compressedBytes.Length)
            Dim ArrayCompressed(compressedBytes.Length + 3) As Byte
            System.Buffer.BlockCopy(compressedBytes, 0, ArrayCompressed, 4, compressedBytes.Length)
            ' The prefix records the serialized byte count, not the number of objects passed in,
            ' because FromBinary sizes its buffer from it.
            System.Buffer.BlockCopy(System.BitConverter.GetBytes(ByteArray.Length), 0, ArrayCompressed, 0, 4)
            Return ArrayCompressed
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function FromBinary(ByVal data() As Byte) As Object()
        If data Is Nothing Then Return Nothing
        Try
            Dim ms As New System.IO.MemoryStream
            Dim LenghtByteArray As Integer = System.BitConverter.ToInt32(data, 0)
            ms.Write(data, 4, data.Length - 4)
            Dim ByteArray(LenghtByteArray - 1) As Byte
            ms.Position = 0
            Dim sr As New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)
            Dim totalRead As Integer = 0
            ' GZipStream.Read may return fewer bytes than asked for, so reading loops until the
            ' buffer is full or the stream ends and Read returns 0.
            Do While totalRead < ByteArray.Length
                Dim readCount As Integer = sr.Read(ByteArray, totalRead, ByteArray.Length - totalRead)
                If readCount = 0 Then Exit Do
                totalRead += readCount
            Loop
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Binder = TypeOnlyBinder.Default
            Dim msDecompressed As New System.IO.MemoryStream(ByteArray)
            msDecompressed.Position = 0
            ' The Object result is converted to Object() on return, inside the Try, so data that
            ' does not hold an array yields Nothing.
            Return bf.Deserialize(msDecompressed)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region


End Class
