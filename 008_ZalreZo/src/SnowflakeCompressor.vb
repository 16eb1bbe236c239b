''' <summary>
''' Stateless codec helpers; the ContentEncoding set by Compress is the value Decompress
''' expects.
''' </summary>
Friend NotInheritable Class SnowflakeCompressor

    ' Zstd default level: a reasonable speed/ratio balance.
    Private Const ZstdLevel As Integer = 3

    Private Sub New()
    End Sub

    ' Returns Payload compressed per Mode. ContentEncoding is set to the
    ' header value ("gzip"/"zstd") or cleared for no compression.
    Friend Shared Function Compress(ByVal Payload As Byte(),
                                    ByVal Mode As ClassFENREVELProperties.SnowflakeCompressionTypes,
                                    ByRef ContentEncoding As String) As Byte()
        ' Cleared first so null, empty and uncompressed payloads never carry an encoding.
        ContentEncoding = ""
        If Payload Is Nothing OrElse Payload.Length = 0 Then Return Payload
        Select Case Mode
            Case ClassFENREVELProperties.SnowflakeCompressionTypes.Gzip
                ContentEncoding = "gzip"
                Return GzipBytes(Payload)
            Case ClassFENREVELProperties.SnowflakeCompressionTypes.Zstd
                ContentEncoding = "zstd"
                Return ZstdBytes(Payload)
            Case Else
                Return Payload
        End Select
    End Function

    Private Shared Function GzipBytes(ByVal Payload As Byte()) As Byte()
        Using Ms As New System.IO.MemoryStream()
            ' leaveOpen keeps Ms readable after Gz is disposed. Disposing Gz writes the gzip
            ' trailer, so ToArray must run after the inner Using.
            Using Gz As New System.IO.Compression.GZipStream(Ms, System.IO.Compression.CompressionLevel.Optimal, leaveOpen:=True)
                Gz.Write(Payload, 0, Payload.Length)
            End Using
            Return Ms.ToArray()
        End Using
    End Function

    Private Shared Function ZstdBytes(ByVal Payload As Byte()) As Byte()
        Using Comp As New ZstdSharp.Compressor(ZstdLevel)
            ' ToArray copies the wrapped output into a new array before the compressor is
            ' disposed.
            Return Comp.Wrap(Payload).ToArray()
        End Using
    End Function

    ' Primes the compression path for the active Mode. Exercises the same
    ' non-trivial Compress path so the first pipe send does not pay lazy
    ' codec dispatch/JIT cost. No-op when compression is Off.
    Friend Shared Sub Warmup(ByVal Mode As ClassFENREVELProperties.SnowflakeCompressionTypes)
        Try
            If Mode = ClassFENREVELProperties.SnowflakeCompressionTypes.None Then Return
            Dim Sample As Byte() = System.Text.Encoding.UTF8.GetBytes(
                "{""id"":""warmup"",""value"":0,""quality"":true,""timestamp"":""1970-01-01T00:00:00.000Z""}" & vbLf)
            Dim DummyEncoding As String = ""
            ' The compressed result is discarded; only the code path is exercised.
            Compress(Sample, Mode, DummyEncoding)
        Catch
            ' Warmup is best-effort; failures must never surface.
        End Try
    End Sub

    ' Decompresses Payload per its Content-Encoding (gzip/zstd). Unknown
    ' or empty encodings return the payload unchanged.
    Friend Shared Function Decompress(ByVal Payload As Byte(), ByVal ContentEncoding As String) As Byte()
        If Payload Is Nothing OrElse Payload.Length = 0 Then Return Payload
        ' Matching is case-insensitive but not trimmed, so " gzip" returns the payload
        ' unchanged.
        Select Case (If(ContentEncoding, "")).ToLowerInvariant()
            Case "gzip"
                Using InMs As New System.IO.MemoryStream(Payload)
                    Using Gz As New System.IO.Compression.GZipStream(InMs, System.IO.Compression.CompressionMode.Decompress)
                        Using OutMs As New System.IO.MemoryStream()
                            Gz.CopyTo(OutMs)
                            Return OutMs.ToArray()
                        End Using
                    End Using
                End Using
            Case "zstd"
                Using Dec As New ZstdSharp.Decompressor()
                    ' Integer.MaxValue is the upper bound passed for the decompressed size in
                    ' bytes.
                    Return Dec.Unwrap(Payload, Integer.MaxValue).ToArray()
                End Using
            Case Else
                Return Payload
        End Select
    End Function

End Class
