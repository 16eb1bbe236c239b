' Defines an oBIX codec for one encoding and media type. It decodes text or a stream into an
' ObixDocument, with optional read limits, and encodes an ObixObject for a given version into text
' or a stream.
Imports System.IO

Namespace oBIXCore

    Public Interface IObixCodec
        ReadOnly Property Encoding As ObixEncoding
        ReadOnly Property MediaType As String
        Function Decode(text As String, Optional limits As ObixReadLimits = Nothing) As ObixDocument
        Function Decode(body As Stream, Optional limits As ObixReadLimits = Nothing) As ObixDocument
        Function Encode(root As ObixObject, version As ObixVersion) As String
        Sub Encode(root As ObixObject, version As ObixVersion, body As Stream)
    End Interface

End Namespace
