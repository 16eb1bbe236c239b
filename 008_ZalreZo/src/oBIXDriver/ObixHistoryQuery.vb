' Holds history query output: raw records with a quality flag and reason, rollup records with
' count and optional statistics, list-based result containers with completion, skip and failure
' data, and tail URIs with an optional end.
Namespace oBIXDriver

    Friend NotInheritable Class ObixHistoryRecord

        Property Timestamp As DateTimeOffset
        Property Value As Object
        Property Good As Boolean
        ''' <summary>
        ''' Starts as an empty string, so Reason is not Nothing unless set so.
        ''' </summary>
        Property Reason As String = ""

    End Class

    Friend NotInheritable Class ObixRollupRecord

        Property Start As DateTimeOffset
        Property [End] As DateTimeOffset
        Property Count As Int64
        Property Min As Double?
        Property Max As Double?
        Property Avg As Double?
        Property Sum As Double?

    End Class

    Friend NotInheritable Class ObixHistoryQueryResult

        ''' <summary>
        ''' Created with the result and read-only, so callers fill this list rather than replacing
        ''' it.
        ''' </summary>
        ReadOnly Property Records As New List(Of ObixHistoryRecord)
        Property Complete As Boolean
        Property Skipped As Integer
        Property Failure As String

    End Class

    Friend NotInheritable Class ObixHistoryRollupResult

        ReadOnly Property Records As New List(Of ObixRollupRecord)
        Property Complete As Boolean
        Property Skipped As Integer
        Property Failure As String

    End Class

    Friend NotInheritable Class ObixHistoryTailOps

        Property Failure As String
        Property QueryUri As Uri
        Property FeedUri As Uri
        Property [End] As DateTimeOffset?

    End Class

End Namespace
