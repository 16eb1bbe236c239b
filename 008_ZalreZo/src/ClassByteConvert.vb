' Converts object arrays and integers to bytes and back, choosing the format on each call. ToByte
' and FromByte read the current WCFOperationContext, and when its Items hold "PCL" with the text
' True they use SharpSerializer. Otherwise, or when no context can be read, they use
' BinaryFormatter. On that path, serializing reuses one MemoryStream and one formatter per thread,
' while each deserialization builds a fresh formatter with TypeOnlyBinder.Default. The reading
' side's flag decides how bytes are parsed, so writer and reader must agree. Failures return
' Nothing, except in ByteToInt.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading

Public Class ClassByteConvert

    ''' <summary>
    ''' Per-thread instances let concurrent calls serialize without locking. The initial capacity of
    ''' 65536 only avoids early regrowth.
    ''' </summary>
    Private Shared ReadOnly _bfStream As New ThreadLocal(Of MemoryStream)(Function() New MemoryStream(65536))
    Private Shared ReadOnly _bfFormatter As New ThreadLocal(Of System.Runtime.Serialization.Formatters.Binary.BinaryFormatter)(Function() New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter())

    Private Shared Function SerializeBinaryPooled(ValuesArray As Object()) As Byte()
        Dim ms = _bfStream.Value
        ' Resetting both Position and length discards the previous call's bytes, so ToArray copies
        ' only this call's output.
        ms.Position = 0
        ms.SetLength(0)
        _bfFormatter.Value.Serialize(ms, ValuesArray)
        Return ms.ToArray()
    End Function

    ' Binary Formatter
    Public Shared Function IntToByte(Int32 As Int32) As Byte()
        ' Boxes the integer and serializes it on its own, with no binder set. ByteToInt is the
        ' matching reader.
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            Dim ms As New IO.MemoryStream
            Dim value As Object = Int32
            bf.Serialize(ms, value)
            Dim byteArray() As Byte = ms.ToArray
            Return byteArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function ByteToInt(data() As Byte) As Int32
        Try
            Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bf.Binder = TypeOnlyBinder.Default
            Dim ms As New IO.MemoryStream(data)
            ms.Position = 0
            ' DirectCast needs the stream to hold a boxed Integer, and anything else throws.
            ' Unlike the other methods, this Catch rethrows instead of returning Nothing.
            Return DirectCast(bf.Deserialize(ms), Integer)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ' Binary Formatter
    Public Shared Function ToByte(ValuesArray() As Object) As Byte()
        If ValuesArray Is Nothing Then Return Nothing
        Try
            Dim context As WCFOperationContext = Nothing
            ' Reading the context is guarded separately, so a failure there falls through to the
            ' BinaryFormatter path rather than returning Nothing.
            Try
                context = WCFOperationContext.Current
            Catch

            End Try

            If context IsNot Nothing Then
                If context.Items.ContainsKey("PCL") Then
                    ' The flag is compared as text, so either a stored Boolean True or the string
                    ' "True" matches, since CStr(True) yields "True".
                    If CStr(context.Items("PCL")) = CStr(True) Then
                        Return PCLSerialize(ValuesArray)
                    End If
                End If
            End If

            Return SerializeBinaryPooled(ValuesArray)

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function FromByte(data() As Byte) As Object()
        If data Is Nothing Then Return Nothing
        Try
            Dim context As WCFOperationContext = Nothing
            ' When the context is missing or reading it throws, the bytes are treated as
            ' BinaryFormatter output.
            Try
                context = WCFOperationContext.Current
                If context Is Nothing Then
                    Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    bf.Binder = TypeOnlyBinder.Default
                    Dim ms As New IO.MemoryStream(data)
                    ms.Position = 0
                    Return CObj(bf.Deserialize(ms))
                End If
            Catch
                Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                bf.Binder = TypeOnlyBinder.Default
                Dim ms As New IO.MemoryStream(data)
                ms.Position = 0
                Return CObj(bf.Deserialize(ms))
            End Try

            If context Is Nothing Then
                Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                bf.Binder = TypeOnlyBinder.Default
                Dim ms As New IO.MemoryStream(data)
                ms.Position = 0
                Return CObj(bf.Deserialize(ms))
            End If

            If context.Items.ContainsKey("PCL") Then
                If CStr(context.Items("PCL")) = CStr(True) Then
                    ' Only bytes produced by PCLSerialize can be read here, so the writer must
                    ' have had the same flag set.
                    Return PCLDeserialize(data)
                End If
            End If

            Dim bfDefault As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            bfDefault.Binder = TypeOnlyBinder.Default
            Dim msDefault As New IO.MemoryStream(data)
            msDefault.Position = 0
            Return CObj(bfDefault.Deserialize(msDefault))

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Portable Class Library Serializer
    Private Shared Function PCLSerialize(ValuesArray() As Object) As Byte()
        Try
            Dim sharedserializer As New Polenter.Serialization.SharpSerializer(True)
            Dim ms As New IO.MemoryStream
            sharedserializer.Serialize(ValuesArray, ms)
            Return ms.ToArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Private Shared Function PCLDeserialize(data() As Byte) As Object()
        Try
            Dim sharedserializer As New Polenter.Serialization.SharpSerializer(True)
            Dim ms As New IO.MemoryStream(data)
            ms.Position = 0
            Return CObj(sharedserializer.Deserialize(ms))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' It is marked Serializable so it can pass through BinaryFormatter, and Instance supplies one
    ''' shared object.
    ''' </summary>
    <Serializable()>
    Friend NotInheritable Class SerializationMarker
        Public Shared ReadOnly Instance As New SerializationMarker()
    End Class

End Class
