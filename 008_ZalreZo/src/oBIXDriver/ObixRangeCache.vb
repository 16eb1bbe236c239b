Imports ZalreZo.oBIXCore

Namespace oBIXDriver

    ''' <summary>
    ''' Cache of known oBIX ranges keyed by the absolute range URI.
    ''' </summary>
    Friend NotInheritable Class ObixRangeCache

        ''' <summary>All known ranges keyed by the absolute range URI.</summary>
        Private ReadOnly _ranges As New System.Collections.Concurrent.ConcurrentDictionary(Of String, ObixObject)(StringComparer.Ordinal)

        ''' <summary>
        ''' TryGet can return True with range Nothing for a URI that AddMissing recorded, so callers
        ''' must check range as well.
        ''' </summary>
        Friend Function TryGet(uri As Uri, ByRef range As ObixObject) As Boolean
            ArgumentNullException.ThrowIfNull(uri, NameOf(uri))
            Return _ranges.TryGetValue(uri.AbsoluteUri, range)
        End Function

        Friend Sub Add(uri As Uri, range As ObixObject)
            ArgumentNullException.ThrowIfNull(uri, NameOf(uri))
            ' The indexer overwrites, so a later Add replaces a missing marker or an older range.
            _ranges(uri.AbsoluteUri) = range
        End Sub

        ''' <summary>Remembers that a range URI is not resolvable for the moment.</summary>
        Friend Sub AddMissing(uri As Uri)
            ' Nothing marks a range as known to be missing, which differs from a URI that was
            ' never looked up.
            Add(uri, Nothing)
        End Sub

    End Class

End Namespace
