''' <summary>
''' Bundles a value with the security user name and the already-encrypted password to apply it
''' under, plus a flag for protobuf use; all four are stored as passed.
''' </summary>
Public Class ClassSetObjectWithUser
    Friend SecUserName As String
    Friend SecPasswordEncrypted As String
    Friend Value As Object
    Friend UseProtoBuf As Boolean

    Public Sub New(ByVal localSecUserName As String, ByVal localSecPasswordEncrypted As String, ByVal localValue As Object, ByVal localUseProtobuf As Boolean)
        SecUserName = localSecUserName
        SecPasswordEncrypted = localSecPasswordEncrypted
        Value = localValue
        UseProtoBuf = localUseProtobuf

    End Sub
End Class
