Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>
    ''' A value turned for a write: the oBIX kind and val to send, or, when <see cref="Val"/> is
    ''' Nothing, the write result and reason it failed with, or the range still to be read.
    ''' </summary>
    Friend NotInheritable Class ObixWriteValue

        ''' <summary>The kind of the value object to send.</summary>
        Public Property Kind As ObixKind

        ''' <summary>The val to send; Nothing when the conversion failed.</summary>
        Public Property Val As String

        ''' <summary>The write result of a failed conversion (see <see cref="ObixWriteResults"/>).</summary>
        Public Property Result As Integer = ObixWriteResults.Failure

        ''' <summary>Why the conversion failed.</summary>
        Public Property Reason As String = ""

        ''' <summary>The range to read before the value can be turned; Nothing when none is needed.</summary>
        Public Property NeedsRange As Uri

        Friend Shared Function Ready(kind As ObixKind, val As String) As ObixWriteValue
            Return New ObixWriteValue With {.Kind = kind, .Val = val, .Result = ObixWriteResults.Accepted}
        End Function

        ''' <summary>A conversion that failed with <see cref="ObixWriteResults.Failure"/>.</summary>
        Friend Shared Function Failed(reason As String) As ObixWriteValue
            Return New ObixWriteValue With {.Reason = reason}
        End Function

        Friend Shared Function Failed(result As Integer, reason As String) As ObixWriteValue
            Return New ObixWriteValue With {.Result = result, .Reason = reason}
        End Function

        Friend Shared Function RangeNeeded(uri As Uri) As ObixWriteValue
            Return New ObixWriteValue With {.Reason = "its range " & uri.AbsoluteUri & " is not read yet", .NeedsRange = uri}
        End Function

    End Class

End Namespace
