Namespace oBIXDriver

    ''' <summary>
    ''' Outcome of a single oBIX extraction attempt.
    ''' </summary>
    Friend NotInheritable Class ObixValue

        ''' <summary>Extracted value.</summary>
        Public Property Value As Object

        ''' <summary>True when the extraction succeeded.</summary>
        Public Property Good As Boolean

        ''' <summary>Human-readable rationale whenever the attempt is not good; empty otherwise.</summary>
        Public Property Reason As String = ""

        ''' <summary>True when the attempt failed because of a mismatch.</summary>
        Public Property Discarded As Boolean

        ''' <summary>
        ''' When not Nothing, the range that must be read before the value
        ''' can be extracted.
        ''' </summary>
        Public Property NeedsRange As Uri

        ''' <summary>
        ''' Reason stays empty and Discarded stays False.
        ''' </summary>
        Friend Shared Function Ok(value As Object) As ObixValue
            Return New ObixValue() With {.Value = value, .Good = True}
        End Function

        ''' <summary>
        ''' Good and Discarded stay False and Value is Nothing. This separates a plain failure from
        ''' a mismatch.
        ''' </summary>
        Friend Shared Function Bad(reason As String) As ObixValue
            Return New ObixValue() With {.Reason = reason}
        End Function

        ''' <summary>
        ''' Good stays False. Discarded is what tells this case apart from Bad.
        ''' </summary>
        Friend Shared Function Mismatch(reason As String) As ObixValue
            Return New ObixValue() With {.Reason = reason, .Discarded = True}
        End Function

        ''' <summary>
        ''' uri must not be Nothing, because AbsoluteUri is read to build Reason. Good stays False
        ''' while NeedsRange holds the URI to read.
        ''' </summary>
        Friend Shared Function RangeNeeded(uri As Uri) As ObixValue
            Return New ObixValue() With {.Reason = "its range " & uri.AbsoluteUri & " is not read yet",
                                         .NeedsRange = uri}
        End Function

    End Class

End Namespace
