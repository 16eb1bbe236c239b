''' <summary>
''' Represents an authenticated MCP client session.
''' Security option checks are delegated to OASSecurity.Securities.CheckIfEnabled()
''' using this session's encrypted password.
''' </summary>
Friend Class MCPAuthenticatedSession

    Friend Property ClientId As String           ' Tracking ID for the client
    Friend Property Username As String           ' Username
    Friend Property EncryptedPassword As String  ' For validation
    Friend Property SecurityGroup As String      ' User's group permissions

    Friend Property AuthenticatedAt As Date
    Friend Property LastActivity As Date

    ''' <summary>
    ''' Check if the user's group has a specific security option enabled
    ''' Delegates to OASSecurity.Securities.CheckIfEnabled()
    ''' </summary>
    Friend Function CheckSecurityOption(securityOption As String) As Boolean
        Dim allowedSwitches As String = ""
        Return OASSecurity.Securities.CheckIfEnabled(Username, EncryptedPassword, securityOption, allowedSwitches, True)
    End Function

End Class
