''' <summary>
''' Pairs a network node with a remote SCADA hosting name, and stores both strings exactly as they
''' are passed.
''' </summary>
Public Class ClassNetworkNodeAndRemotSCADAName

    Friend NetworkNode As String
    Friend RemoteSCADAHostingName As String

    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostingName As String)
        NetworkNode = NewNetworkNode
        RemoteSCADAHostingName = NewRemoteSCADAHostingName
    End Sub
End Class
