Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    '------------------------------------------------------------------
    ' A write, prepared for the wire: a Uri, whether it is an op, and the body to send; or a
    ' non-zero Result and the Reason it could not be prepared.
    Friend NotInheritable Class ObixWriteAction
        ''' <summary>
        ''' Result is left at 0, which SendAsync takes as ready to send.
        ''' </summary>
        Friend Shared Function Ready(uri As Uri, isOp As Boolean, body As ObixObject, Optional sent As ObixWriteValue = Nothing) As ObixWriteAction
            Return New ObixWriteAction() With {.Uri = uri, .IsOp = isOp, .Body = body, .Sent = sent}
        End Function

        ''' <summary>
        ''' SendAsync sends only actions whose Result is 0, so a failure is given a non-zero result.
        ''' </summary>
        Friend Shared Function Failed(result As Integer, reason As String) As ObixWriteAction
            Return New ObixWriteAction() With {.Result = result, .Reason = reason}
        End Function
        Public Property Result As Integer
        Public Property Reason As String = ""
        Public Property Uri As Uri
        Public Property IsOp As Boolean
        Public Property Body As ObixObject
        Public Property Sent As ObixWriteValue

    End Class

End Namespace
