' Tracks the tags of one group that are reported bad and derives the group's Quality from that
' set, which is False while any tag is listed. Only reports that change the set publish a GroupNQ
' snapshot into OASTags.m_NewGroupNQs, replacing any earlier entry for the same group name.
Imports BrilaRel

Friend Class ClassGroupQ
    Friend Quality As Boolean = True
    Private BadTags As New HashSet(Of String)
    ''' <summary>
    ''' Shared, so one lock serializes updates across every instance.
    ''' </summary>
    Private Shared ReadOnly HashSetLock As New Object()

    Friend Sub UpdateQuality(TagQuality As Boolean,
                             TagName As String,
                             GroupName As String)
        'Update BadTags
        Dim UpdateGroupNQ As Boolean = False
        SyncLock HashSetLock
            If TagQuality Then
                ' A good report for a tag not listed as bad changes nothing; returning here also
                ' releases the lock.
                If Not BadTags.Contains(TagName) Then Return
                BadTags.Remove(TagName)
                If BadTags.Count < 1 Then
                    Quality = True
                End If
                UpdateGroupNQ = True
            Else
                If BadTags.Contains(TagName) Then Return
                BadTags.Add(TagName)
                Quality = False
                UpdateGroupNQ = True
            End If

        'Update NewGroupNQ
        If UpdateGroupNQ Then
            Dim NewNQ As New GroupNQ With {.FullName = GroupName,
                                           .Quality = Quality,
                                           .NumberOfBadTags = BadTags.Count}
            SyncLock OASTags.m_NewGroupNQs
                If OASTags.m_NewGroupNQs.ContainsKey(GroupName) Then
                    OASTags.m_NewGroupNQs(GroupName) = NewNQ
                Else
                    OASTags.m_NewGroupNQs.Add(GroupName, NewNQ)
                End If
            End SyncLock
        End If
        End SyncLock
    End Sub

    Friend Function NumberOfBadTags() As Integer
        Return BadTags.Count
    End Function
End Class
