' Holds a network node and a remote SCADA host name, plus a list of tag names that starts empty
' and is filled by callers.
Imports System.Collections.Generic

Public Class ClassNetworkNodeWithTags

    Friend NetworkNode As String
    Friend RemoteSCADAHostName As String
    Friend ListOfTags As New List(Of String)

    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostName As String)

        NetworkNode = NewNetworkNode
        RemoteSCADAHostName = NewRemoteSCADAHostName

    End Sub

End Class
