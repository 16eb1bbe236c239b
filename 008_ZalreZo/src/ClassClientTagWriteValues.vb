' Keeps its own copies of a batch of tag names and the values to write to them, so that later
' element changes in the caller's arrays do not reach this object.
Imports System.Collections.Generic


Friend Class ClassClientTagWriteValues

    Friend TagsToWrite() As String
    Friend ValuesToWrite() As Object

    Public Sub New(ByVal NewTagsToWrite() As String, ByVal NewValuesToWrite() As Object)
        TagsToWrite = New String() {}
        ValuesToWrite = New Object() {}

        If NewTagsToWrite Is Nothing Then Exit Sub
        If NewValuesToWrite Is Nothing Then Exit Sub

        ' ReDim to length minus one gives the same size: 3 tags give ReDim (2), indexes 0 to 2,
        ' and an empty source gives ReDim (-1), an empty array.
        ReDim TagsToWrite(NewTagsToWrite.GetLength(0) - 1)
        NewTagsToWrite.CopyTo(TagsToWrite, 0)

        ReDim ValuesToWrite(NewValuesToWrite.GetLength(0) - 1)
        NewValuesToWrite.CopyTo(ValuesToWrite, 0)
    End Sub

End Class
