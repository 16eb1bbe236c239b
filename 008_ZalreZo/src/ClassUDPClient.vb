' 22.3
Public Class ClassUDPClient
    Inherits Object

    Friend IPAddressString As String
    Friend IPAddress As System.Net.IPAddress
    Friend PortNumber As Integer

    Sub New(localIPAddress As String, localPortNumber As Integer)
        IPAddressString = localIPAddress
        ' Parse throws on a malformed or Nothing string, so a bad address fails construction
        ' instead of being stored.
        IPAddress = System.Net.IPAddress.Parse(IPAddressString)
        PortNumber = localPortNumber
    End Sub

End Class
