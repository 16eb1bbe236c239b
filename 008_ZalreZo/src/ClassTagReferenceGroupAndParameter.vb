''' <summary>
''' Groups a tag name with its reference group and parameter strings, all three stored exactly as
''' passed in.
''' </summary>
Public Class ClassTagReferenceGroupAndParameter
    Friend TagName As String
    Friend ReferenceGroup As String
    Friend Parameter As String

    Sub New(ByVal NewTagName As String,
            ByVal NewReferenceGroup As String,
            ByVal NewParameter As String)
        TagName = NewTagName
        ReferenceGroup = NewReferenceGroup
        Parameter = NewParameter
    End Sub
End Class
