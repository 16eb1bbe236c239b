Imports System.Net.Http

Namespace CalraRen

    ''' <summary>
    ''' Tests a server connection for the Obix driver.
    ''' </summary>
    Public Class ObixTestConnectionRequest

        ''' <summary>
        ''' Gets or sets the Driver name
        ''' </summary>
        Public Property Driver As String

        ''' <summary>
        ''' Gets or sets whether this test will be used to set failover
        ''' </summary>
        Public Property Failover As Boolean

        ''' <summary>
        ''' Gets or sets the Lobby URL to connect to.
        ''' </summary>
        Public Property LobbyUrl As String

        ''' <summary>
        ''' Gets or sets the Username.
        ''' </summary>
        Public Property UserName As String

        ''' <summary>
        ''' Gets or sets the Password.
        ''' </summary>
        Public Property Password As String

        ''' <summary>
        ''' ignore invalid SSL certificates will allow the connection to continue even if the object cannot authenicate the SSL certificate
        ''' </summary>
        Public Property AllowInvalidCertificate As Boolean

        ''' <summary>
        ''' Server certificate path
        ''' </summary>
        Public Property ServerCertificateFilePath As String

        ''' <summary>
        ''' Timeout in milliseconds to wait for response.
        ''' </summary>
        Public Property Timeout As Nullable(Of Integer)

        ''' <summary>
        ''' Timeout in milliseconds to wait for connection.
        ''' </summary>
        Public Property ConnectionTimeout As Nullable(Of Integer)

    End Class

End Namespace
