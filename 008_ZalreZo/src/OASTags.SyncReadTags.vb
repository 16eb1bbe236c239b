Partial Class OASTags

    ''' <summary>
    ''' Reads the current value of each named tag (a tag's full path; a trailing ".Value" is
    ''' allowed). Returns {"Success", Values() As Object, Errors() As Integer, TimeStamps() As
    ''' DateTime}, each parallel to TagNames: error 0 means a good read, 1 a bad quality, 2 a tag
    ''' that does not exist, 3 a tag the user may not read. A caller inside the engine passes
    ''' localMasterOverride; any other caller needs the GetTagParameter right, or gets
    ''' {"Error", message}. AlwaysCheckSource reads the tag's current value, which is what is held
    ''' here for every tag.
    ''' </summary>
    Friend Shared Function SyncReadTags(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagNames() As String, ByVal AlwaysCheckSource As Boolean, ByVal localMasterOverride As Boolean) As Object()
        Try
            If TagNames Is Nothing Then TagNames = {}
            Dim Allowed As New HashSet(Of String)(TagNames)
            If Not localMasterOverride Then
                Dim ErrorString As String = ""
                If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                    Return New Object() {"Error", "Invalid Security Access for Getting Tag Parameters" & vbNewLine & vbNewLine & ErrorString}
                End If
                Dim OneOrMoreIsBad As Boolean
                Allowed = New HashSet(Of String)(OASSecurity.Securities.CheckReadTags(SecUserName, SecPasswordEncrypted, TagNames, Nothing, "", True, False, OneOrMoreIsBad))
            End If

            Dim Values(TagNames.Length - 1) As Object
            Dim Errors(TagNames.Length - 1) As Integer
            Dim TimeStamps(TagNames.Length - 1) As DateTime
            For i As Integer = 0 To TagNames.Length - 1
                Dim Name As String = TagNames(i)
                Dim Tag As ClassTag = Nothing
                SyncLock m_Tags
                    If Name IsNot Nothing AndAlso m_Tags.ContainsKey(Name) Then
                        Tag = CType(m_Tags(Name), ClassTag)
                    ElseIf Name IsNot Nothing AndAlso Name.EndsWith(".Value") AndAlso m_Tags.ContainsKey(Name.Substring(0, Name.Length - 6)) Then
                        Tag = CType(m_Tags(Name.Substring(0, Name.Length - 6)), ClassTag)
                    End If
                End SyncLock
                If Tag Is Nothing OrElse Tag.Value Is Nothing Then
                    Errors(i) = 2
                ElseIf Not Allowed.Contains(Name) Then
                    Errors(i) = 3
                Else
                    Values(i) = Tag.Value.Value
                    TimeStamps(i) = Tag.Value.TimeStamp
                    Errors(i) = If(Tag.Value.Quality, 0, 1)
                End If
            Next
            Return New Object() {"Success", Values, Errors, TimeStamps}
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SyncReadTags: Main Exception: " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class
