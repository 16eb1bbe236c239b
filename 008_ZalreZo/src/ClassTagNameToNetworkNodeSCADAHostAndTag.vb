''' <summary>
''' Splits a full tag path into network node, remote SCADA host and short tag name by passing those
''' fields to a helper. Valid is set only when the helper returns a non-empty combined name. IsLocal
''' is set when the node equals "localhost", and IsRemoteSCADAHost when a host name was found.
''' </summary>
Public Class ClassTagNameToNetworkNodeSCADAHostAndTag

    Friend FullTagPath As String
    Friend NetworkNode As String
    Friend RemoteSCADAHostName As String
    Friend ShortTagName As String        ' Tag
    Friend IsRemoteSCADAHost As Boolean = False
    Friend IsLocal As Boolean = False
    Friend NetworkNodeAndRemoteSCADAHostName As String  ' NetworkNode.RemoteSCADAHostName
    Friend Valid As Boolean = False

    Public Sub New(ByVal FullTagName As String)
        FullTagPath = FullTagName

        NetworkNodeAndRemoteSCADAHostName = ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(FullTagPath, NetworkNode, RemoteSCADAHostName, ShortTagName)

        If NetworkNodeAndRemoteSCADAHostName = "" Then Exit Sub
        Valid = True
        If NetworkNode = "localhost" Then
            IsLocal = True
        End If

        If RemoteSCADAHostName = "" Then Exit Sub
        IsRemoteSCADAHost = True

    End Sub
End Class
