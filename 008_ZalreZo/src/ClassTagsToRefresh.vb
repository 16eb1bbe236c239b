''' <summary>
''' Carries a copy of the tag names to refresh, a full-refresh flag and the requesting instance
''' GUID. SourceTags must not be Nothing, since its length is read directly.
''' </summary>
Public Class ClassTagsToRefresh
    Friend TagsToRefresh() As String
    Friend FullRefresh As Boolean
    Friend InstanceGUID As String

    Public Sub New(ByVal SourceTags() As String, ByVal CallFullRefresh As Boolean, ByVal localInstanceGUID As String)
        ReDim TagsToRefresh(SourceTags.GetLength(0) - 1)
        SourceTags.CopyTo(TagsToRefresh, 0)
        FullRefresh = CallFullRefresh
        InstanceGUID = localInstanceGUID

    End Sub
End Class
