Imports System.Net.Sockets

''' <summary>
''' Manages a single MCP client TCP connection
''' Handles framed message receive/send operations
''' </summary>
Friend Class MCPClientConnection

    ' ============================================================================================
    ' Private variables
    ' ============================================================================================
    Private ReadOnly _tcpClient As TcpClient
    Private ReadOnly _clientId As String
    Private _isConnected As Boolean = True

    ' Authentication state
    Private _cachedApiKey As String
    Private _cachedSession As MCPAuthenticatedSession

    ' Optional MCP-over-TLS secure stream
    Private _secureStream As System.IO.Stream = Nothing

    ' ============================================================================================
    ' Constructor
    ' ============================================================================================
    Friend Sub New(tcpClient As TcpClient, clientId As String)
        _tcpClient = tcpClient
        _clientId = clientId

        ' Configure for TCP_NODELAY (disable Nagle's algorithm)
        If _tcpClient IsNot Nothing Then
            _tcpClient.NoDelay = True
            _tcpClient.ReceiveTimeout = 30000  ' 30 seconds
            _tcpClient.SendTimeout = 30000     ' 30 seconds
        End If
    End Sub

    ' ============================================================================================
    ' Properties
    ' ============================================================================================
    Friend ReadOnly Property ClientId As String
        Get
            Return _clientId
        End Get
    End Property

    Friend ReadOnly Property IsConnected As Boolean
        Get
            If _tcpClient Is Nothing Then Return _isConnected
            Return _isConnected AndAlso _tcpClient.Connected
        End Get
    End Property

    Friend Function GetStream() As NetworkStream
        If _tcpClient Is Nothing Then Return Nothing
        Return _tcpClient.GetStream()
    End Function

    ' ============================================================================================
    ' Secure transport (MCP-over-TLS)
    ' When set, all framed I/O goes through the attached secure stream instead of the raw
    ' NetworkStream.
    ' ============================================================================================
    Friend Sub AttachSecureStream(secureStream As System.IO.Stream)
        _secureStream = secureStream
    End Sub

    Friend ReadOnly Property IsSecure As Boolean
        Get
            Return _secureStream IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns the secure stream when TLS is active, otherwise the raw NetworkStream.
    ''' All callers that perform framed I/O should use this instead of GetStream directly.
    ''' </summary>
    Friend ReadOnly Property Stream As System.IO.Stream
        Get
            If _secureStream IsNot Nothing Then Return _secureStream
            If _tcpClient Is Nothing Then Return Nothing
            Return _tcpClient.GetStream()
        End Get
    End Property

    Friend ReadOnly Property DataAvailable As Boolean
        Get
            Try
                If _tcpClient Is Nothing Then Return False
                Return _tcpClient.GetStream().DataAvailable
            Catch
                Return False
            End Try
        End Get
    End Property

    Friend Sub Disconnect()
        _isConnected = False
        _cachedApiKey = Nothing
        _cachedSession = Nothing
        Try
            _tcpClient?.Close()
        Catch
            ' Ignore close errors
        End Try
    End Sub

    Friend ReadOnly Property RemoteEndPoint As String
        Get
            Try
                Return _tcpClient?.Client?.RemoteEndPoint?.ToString()
            Catch
                Return "Unknown"
            End Try
        End Get
    End Property

    ' ============================================================================================
    ' Authentication Management
    ' ============================================================================================

    ''' <summary>
    ''' Set the API key for this client (called by authenticate tool)
    ''' </summary>
    Friend Sub SetApiKey(apiKey As String)
        _cachedApiKey = apiKey
        _cachedSession = Nothing ' Clear cached session to force re-validation
    End Sub

    ''' <summary>
    ''' The API key the client has provided
    ''' </summary>
    Friend ReadOnly Property CachedApiKey As String
        Get
            Return _cachedApiKey
        End Get
    End Property

    ''' <summary>
    ''' Check if client has an API key (authentication check)
    ''' </summary>
    Friend ReadOnly Property IsAuthenticated As Boolean
        Get
            Return Not String.IsNullOrEmpty(_cachedApiKey)
        End Get
    End Property

    ''' <summary>
    ''' Get authenticated session for this client, validating API key if necessary
    ''' Returns the cached session if valid, or re-validates the cached API key
    ''' </summary>
    Friend Function GetAuthenticatedSession() As MCPAuthenticatedSession
        ' No API key cached
        If String.IsNullOrEmpty(_cachedApiKey) Then
            Return Nothing
        End If

        ' Return cached session if we already have one
        If _cachedSession IsNot Nothing Then
            Return _cachedSession
        End If

        ' Validate the cached API key and create session
        _cachedSession = MCPHttpTransportHandler.AuthenticateRequest(_cachedApiKey)

        ' Store the client ID in the session (after authentication, so this persists)
        If _cachedSession IsNot Nothing Then
            _cachedSession.ClientId = _clientId
        End If

        Return _cachedSession
    End Function

    ''' <summary>
    ''' Invalidate cached session (e.g., when security settings change)
    ''' </summary>
    Friend Sub InvalidateCachedSession()
        _cachedSession = Nothing
    End Sub

End Class
