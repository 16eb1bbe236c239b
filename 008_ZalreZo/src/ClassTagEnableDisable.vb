''' <summary>
''' Pairs an Enable flag with a tag to add or remove.
''' </summary>
Public Class ClassTagEnableDisable
    Friend Enable As Boolean
    Friend TagToAddGroupParam As ClassTagReferenceGroupAndParameter
    Friend TagToRemove As String

    Sub New()
    End Sub
End Class
