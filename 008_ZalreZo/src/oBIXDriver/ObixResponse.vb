Namespace oBIXDriver

    ' Everything known about one request/response exchange.  * A successful
    ' response carries the decoded document; a failed one says why - and
    ' still carries the status code and the uri for error reporting.
    Friend NotInheritable Class ObixResponse

        ' Public Properties *****************************************************

        ' Why no document could be obtained.
        Public Property Failure As ObixFailure

        ' The decoded document.
        Public Property Document As oBIXCore.ObixDocument

        ' The HTTP status code.
        Public Property StatusCode As Integer

        ' The uri that was read.
        Public Property Uri As Uri

        ' How many attempts were made.
        Public Property Attempts As Integer

        ' How many bytes came in over the wire.
        Public Property BytesIn As Long

        ' The reason of a failure.
        Public Property Message As String = ""

        ' True when no connection was ever made.
        Public Property NeverConnected As Boolean

        ' Public Read-only Properties *******************************************

        ' True when the exchange succeeded.
        Public ReadOnly Property Succeeded As Boolean
            Get
                ' Success rests on Failure alone. StatusCode, Document and Message are not
                ' consulted, so they must be set consistently by whoever fills the response.
                Return Failure = ObixFailure.None
            End Get
        End Property

    End Class

End Namespace
