Namespace oBIXCore

    ''' <summary>
    ''' Thrown by a codec when a document can't be read as oBIX: it is not well-formed, has a DTD,
    ''' nests too deep, is in no oBIX namespace, names no oBIX kind or is over the size limit.
    ''' </summary>
    ''' <remarks>Callers answer by <see cref="Category"/>: the server with an Err object or a 413,
    ''' the WebSocket sessions with a close code.</remarks>
    Public NotInheritable Class ObixFormatException
        Inherits Exception

        Public Sub New(category As ObixFormatError, message As String)
            MyBase.New(message)
            Me.Category = category
        End Sub

        ''' <summary>What is wrong with the document.</summary>
        Public ReadOnly Property Category As ObixFormatError

    End Class

End Namespace
