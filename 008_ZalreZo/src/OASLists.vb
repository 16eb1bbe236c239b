Option Explicit On

Partial Friend Class OASLists

#Region "GLOBAL INSTANTIATIONS"

    ''' <summary>
    ''' Adding a name already present is ignored; matching is case-sensitive.
    ''' </summary>
    Friend Shared AddClientItemsList As New HashSet(Of String)

    Friend Shared SyncReadTagsValueList As New HashSet(Of String)

    Friend Shared SyncReadTagsValueHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsHighHighHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsHighHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsLowHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsLowLowHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsDigitalHashtable As New Dictionary(Of String, Object)

    Friend Shared SyncReadTagsROCHashtable As New Dictionary(Of String, Object)

    Friend Shared Function RESTNamesToCSVNamesForTests() As Dictionary(Of String, Object)

        ' SetupLists runs only while the map is empty, so a filled map is never rebuilt.
        If ModuleCommon.RESTNames_To_CSVNames.Count = 0 Then
            Call SetupLists()
        End If

        ' Callers get the shared instance, so a test that changes it changes it for all users.
        Return ModuleCommon.RESTNames_To_CSVNames

    End Function

#End Region

End Class
