' Serializes an object array with BinaryFormatter and reads it back, with no compression, pooling
' or per-call choice of format. TypeOnlyBinder.Default is set on both sides. Null input or any
' exception yields Nothing.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class ClassByteConvertOldVersion

    ' Binary Formatter
    Public Shared Function ToByte(ValuesArray() As Object) As Byte()
        If ValuesArray Is Nothing Then Return Nothing
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Binder = TypeOnlyBinder.Default
            Dim ms As New IO.MemoryStream
            bf.Serialize(ms, ValuesArray)
            Dim byteArray() As Byte = ms.ToArray
            Return byteArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function FromByte(data() As Byte) As Object()
        If data Is Nothing Then Return Nothing
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Binder = TypeOnlyBinder.Default
            Dim ms As New IO.MemoryStream(data)
            ms.Position = 0
            ' Data that deserializes to something other than an array fails the conversion inside
            ' the Try and yields Nothing.
            Return CObj(bf.Deserialize(ms))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
