' Describes a socket endpoint by network node, port and priority. It keeps a list of GUIDs that
' starts with the one given to the constructor.
Imports System.Collections.Generic

Friend Class ClassSocketNode
    Friend NetworkNode As String
    Friend PortNumber As Integer
    Friend GUIDs As New List(Of Object)
    Friend Priority As Integer

    Public Sub New(ByVal localNetworkNode As String, ByVal localPortNumber As Integer, ByVal localGUID As String, ByVal localPriority As Integer)
        NetworkNode = localNetworkNode
        PortNumber = localPortNumber
        Priority = localPriority
        GUIDs.Add(localGUID)

    End Sub
End Class
