''' <summary>
''' This class only reads past a stored block of this tag type so the data after it stays aligned.
''' No value is kept.
''' </summary>
Friend Class ClassParameterOPTOTag

    'constructor for data loaded from current data structure
    Public Sub New(ByVal ValuesArray() As Object, ByRef IndexWithinArray As Int32)
        Dim AdditionalBytes As Int32 = -1
        Dim StartingIndex As Int32
        Try
            StartingIndex = IndexWithinArray
            Dim VersionNumber As Int32
            VersionNumber = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            ' Once the count is read, the final jump sets the position whatever the item steps
            ' below do.
            AdditionalBytes = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1

            'placeholder items stored here
            IndexWithinArray += 1       'not used
            IndexWithinArray += 1       'not used
            Dim UnusedValue As Int32
            UnusedValue = ValuesArray(IndexWithinArray)
            IndexWithinArray += 1
            IndexWithinArray += 1       'not used
            IndexWithinArray += 1       'not used
            IndexWithinArray += 1       'not used
            IndexWithinArray += 1       'not used
            IndexWithinArray += 1       'not used

            ' Version 2 and later blocks hold two more items, 10 after the count instead of 8.
            If VersionNumber >= 2 Then
                IndexWithinArray += 1       'not used
                IndexWithinArray += 1       'not used
            End If
        Catch Ex As Exception
            If m_LogErrors Then LogError("ClassParameterOPTOTag: New from file: Main Exception: " & Ex.Message)
        End Try
        If AdditionalBytes > -1 Then IndexWithinArray = StartingIndex + AdditionalBytes
    End Sub
End Class
