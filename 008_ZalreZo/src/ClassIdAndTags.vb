''' <summary>
''' Holds an ID together with a dictionary of tags and a UTC timestamp set at creation.
''' </summary>
Friend Class ClassIdAndTags
    Friend Id As String
    Friend LastTime As DateTime = DateTime.UtcNow
    Friend TagList As New Dictionary(Of String, Object)
    Friend Sub New(ByVal newID As String)
        Id = newID
    End Sub
End Class
