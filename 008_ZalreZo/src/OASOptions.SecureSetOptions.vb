Partial Friend Class OASOptions

    ''' <summary>
    ''' Sets the named options for a user with the SetOptions right: one status a name, in order,
    ''' as SetOptions gives them, or {"Error", message} when the user may not set options.
    ''' Version and FromConfigApp tell the callers' forms apart; the names and values are the same.
    ''' </summary>
    Friend Shared Function SecureSetOptions(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal OptionNames() As String, ByVal Values() As Object, ByVal Version As Integer, ByVal FromConfigApp As Boolean) As String()
        Dim ErrorString As String = ""
        If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetOptions", ErrorString, True) = False Then
            Return New String() {"Error", "Invalid Security Access for Setting Options" & vbCrLf & vbCrLf & ErrorString}
        End If
        Return SetOptions(New Object() {0, OptionNames, Values})
    End Function

End Class
