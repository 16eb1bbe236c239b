' Carries the samples for a history append as immutable timestamp–value pairs fixed at
' construction, and the append's outcome as settable failure text, counts and optional new bounds.
Namespace oBIXDriver

    Friend NotInheritable Class ObixHistoryAppendItem

        Friend Sub New(ByVal timestamp As DateTimeOffset, ByVal value As Object)

            _Timestamp = timestamp
            _Value = value

        End Sub

        Public ReadOnly Property Timestamp As DateTimeOffset

        Public ReadOnly Property Value As Object

    End Class

    Friend NotInheritable Class ObixHistoryAppendResult

        Property Failure As String
        Property Sent As Integer
        Property Added As Int64
        ''' <summary>
        ''' These are nullable, so a missing count, start or end stays distinct from zero or a
        ''' default date.
        ''' </summary>
        Property NewCount As Int64?
        Property NewStart As DateTimeOffset?
        Property NewEnd As DateTimeOffset?

    End Class

End Namespace
