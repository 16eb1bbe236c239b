''' <summary>
''' Pairs a topic id with a string value, both stored as given.
''' </summary>
Public Class ClassTopicToPublish
    Friend TopicId As String
    Friend Value As String

    Sub New(ByVal NewTopicId As String, ByVal NewValue As String)
        TopicId = NewTopicId
        Value = NewValue
    End Sub
End Class
