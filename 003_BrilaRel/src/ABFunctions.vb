Imports System.Security.Cryptography
Imports System.Text
''' <summary>
''' The credential form of the binary API. ComputeABAsString binds a user name (or a session
''' seed) to an encrypted password (or to a value this function gave) as 16 hex characters; the
''' engine stores passwords in this form and looks users up by it. ComputeAB gives the same value
''' as the 32 UTF-16 bytes of the A,B handshake packet, which the server reads back with
''' Encoding.Unicode and compares with ComputeABAsString(seed, stored value).
''' </summary>
Friend Module ABFunctions
    Friend Function ComputeABAsString(A As String, B As String) As String
        Dim hash As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes(If(A, "") & ChrW(0) & If(B, "")))
        Return Convert.ToHexString(hash, 0, 8)
    End Function

    Friend Function ComputeAB(A As String, B As String) As Byte()
        Return Encoding.Unicode.GetBytes(ComputeABAsString(A, B))
    End Function
End Module
