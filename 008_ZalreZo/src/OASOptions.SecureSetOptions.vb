Partial Friend Class OASOptions

    ''' <summary>
    ''' Sets the named options for a user with the SetOptions right and saves them: a name goes to
    ''' SetOptions, or to OASNetwork.SecureSetOPCSystemsObject where SetOptions does not know it.
    ''' Answers {"Success"}, or {"Error", message} naming each option not set, or when the user may
    ''' not set options. Version and FromConfigApp tell the callers' forms apart; the names and
    ''' values are the same.
    ''' </summary>
    Friend Shared Function SecureSetOptions(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal OptionNames() As String, ByVal Values() As Object, ByVal Version As Integer, ByVal FromConfigApp As Boolean) As String()
        Dim ErrorString As String = ""
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", ErrorString, True) = False Then
            Return New String() {"Error", "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & ErrorString}
        End If
        Dim Statuses() As String = SetOptions(New Object() {0, OptionNames, Values})
        If Statuses Is Nothing Then Return Nothing
        Dim Errors As New List(Of String)
        For i As Integer = 0 To Statuses.Length - 1
            If Statuses(i) Is Nothing Then
                Dim Result() As String = OASNetwork.SecureSetOPCSystemsObject(SecUserName, SecPasswordEncrypted, OptionNames(i), Values(i))
                Statuses(i) = If(Result(0) = "Success", Result(0), "Error setting " & OptionNames(i) & ": " & Result(1))
            End If
            If Statuses(i) <> "Success" Then Errors.Add(Statuses(i))
        Next
        localSaveOptions()
        If Errors.Count = 0 Then Return New String() {"Success"}
        Return New String() {"Error", String.Join(vbCrLf, Errors)}
    End Function

End Class
