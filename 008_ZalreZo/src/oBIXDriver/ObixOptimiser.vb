' Two plain carriers: read settings, defaulting to a 60-second lease and 100 items per request,
' and one read's tags, addressed object, document root, base address and feed reader.
Namespace oBIXDriver
    Friend NotInheritable Class ObixReadSettings
        Public Property LeaseSeconds As Integer = 60
        Public Property MaxItemsPerRequest As Integer = 100
    End Class

    Friend NotInheritable Class ObixReadValue
        Public Property Tags As IReadOnlyList(Of String)
        Public Property Addressed As ZalreZo.oBIXCore.ObixObject
        Public Property DocumentRoot As ZalreZo.oBIXCore.ObixObject
        Public Property BaseUri As Uri
        Public Property Feed As Boolean
        Public Property FeedReader As IObixFeedReader
    End Class
End Namespace
