' Groups a network node and a remote SCADA host with optional user credentials. It also holds two
' lists, one of tags and one of values, which start empty and are filled by callers.
Imports System.Collections.Generic

Public Class ClassNetworkNodeWithTagsAndValues

    Friend NetworkNode As String
    Friend RemoteSCADAHostName As String
    ''' <summary>
    ''' When this is False, User and EncryptedPassword are still stored as given; the password
    ''' arrives already encrypted and is kept unchanged.
    ''' </summary>
    Friend UseUserAndPassword As Boolean
    Friend User As String
    Friend EncryptedPassword As String
    Friend ListOfTags As New List(Of String)
    Friend ListOfValues As New List(Of Object)

    Public Sub New(ByVal NewNetworkNode As String, ByVal NewRemoteSCADAHostName As String, ByVal NewUseUserAndPassword As Boolean, ByVal NewUser As String, ByVal NewEncryptedPassword As String)

        NetworkNode = NewNetworkNode
        RemoteSCADAHostName = NewRemoteSCADAHostName
        UseUserAndPassword = NewUseUserAndPassword
        User = NewUser
        EncryptedPassword = NewEncryptedPassword

    End Sub

End Class
