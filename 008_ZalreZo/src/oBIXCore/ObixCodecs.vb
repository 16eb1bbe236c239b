Namespace oBIXCore

    ''' <summary>
    ''' The codec of each oBIX encoding. The codecs hold no state, so one instance of each serves
    ''' every session and request.
    ''' </summary>
    Public Module ObixCodecs

        Private ReadOnly Xml As New ObixXmlCodec()

        Private ReadOnly Json As New ObixJsonCodec()

        ''' <summary>The codec that reads and writes <paramref name="encoding"/>.</summary>
        Public Function [For](encoding As ObixEncoding) As IObixCodec
            Select Case encoding
                Case ObixEncoding.Xml : Return Xml
                Case ObixEncoding.Json : Return Json
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(encoding), encoding, "not an oBIX encoding")
            End Select
        End Function

    End Module

End Namespace
