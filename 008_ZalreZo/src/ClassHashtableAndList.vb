''' <summary>
''' Keeps properties in insertion order as parallel name and value lists, with IndexHashtable
''' mapping each name to its list position; adding an existing name only overwrites its value, so
''' names stay unique and in first-seen order.
''' </summary>
Public Class ClassHashtableAndList
    Friend IndexHashtable As New Dictionary(Of String, Object)
    Friend ListOfPropertyNames As New List(Of Object)
    Friend ListOfPropertyValues As New List(Of Object)

    Friend Sub AddPropertyAndValue(ByVal PropertyName As String, ByVal PropertyValue As Object)
        If IndexHashtable.ContainsKey(PropertyName) = True Then
            Dim nIndex As Integer = CInt(IndexHashtable(PropertyName))
            ListOfPropertyValues(nIndex) = PropertyValue
        Else
            IndexHashtable.Add(PropertyName, ListOfPropertyNames.Count)
            ListOfPropertyNames.Add(PropertyName)
            ListOfPropertyValues.Add(PropertyValue)
        End If
    End Sub

End Class
