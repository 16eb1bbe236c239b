Namespace oBIXDriver

    ''' <summary>What a search for the alarm subject came to: the subject, or a warning and whether to
    ''' search again later.</summary>
    Friend NotInheritable Class ObixAlarmSubjectSearch

        ''' <summary>The usable subject; Nothing when none was found.</summary>
        Public Property Subject As ObixAlarmSubject

        ''' <summary>Why no subject is used, for the log.</summary>
        Public Property Warning As String

        ''' <summary>True when the search failed on the connection and is worth repeating.</summary>
        Public Property RetryLater As Boolean

        ''' <summary>How many objects the search read.</summary>
        Public Property ObjectsRead As Integer

    End Class

End Namespace
