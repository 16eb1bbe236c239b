Imports Confluent.SchemaRegistry

''' <summary>
''' The Kafka channel's link to a Confluent Schema Registry (one URL or a comma-separated list):
''' test the connection, register a subject's AVRO schema and fetch a schema by its ID, over
''' Confluent's CachedSchemaRegistryClient. Credentials come from the username and API key, or
''' else from a "user:password@" part of the URL, which is never shown or sent in the URL.
''' </summary>
Public Class KafkaSchemaRegistryClient
    Implements IDisposable

    Private ReadOnly m_Client As CachedSchemaRegistryClient
    Private ReadOnly m_EndpointSummary As String

    Public Sub New(ByVal Url As String, ByVal Username As String, ByVal ApiKey As String)
        If String.IsNullOrWhiteSpace(Url) Then Throw New ArgumentException("The Schema Registry URL is blank.", NameOf(Url))
        Dim Config As New SchemaRegistryConfig With {.Url = StripCredentials(Url)}
        If Not String.IsNullOrWhiteSpace(Username) Then
            Config.BasicAuthUserInfo = $"{Username}:{ApiKey}"
        Else
            Dim EmbeddedUser As String = Nothing
            Dim EmbeddedPassword As String = Nothing
            If TryGetEmbeddedCredentials(Url, EmbeddedUser, EmbeddedPassword) Then Config.BasicAuthUserInfo = $"{EmbeddedUser}:{EmbeddedPassword}"
        End If
        m_Client = New CachedSchemaRegistryClient(Config)
        m_EndpointSummary = RedactCredentials(Url)
    End Sub

    ''' <summary>The registry URL(s) with any credentials masked, for messages.</summary>
    Public ReadOnly Property EndpointSummary As String
        Get
            Return m_EndpointSummary
        End Get
    End Property

    ''' <summary>(True, "") when the registry answers a subject listing, else (False, the reason).</summary>
    Public Async Function TestConnectionAsync() As Task(Of ValueTuple(Of Boolean, String))
        Try
            Await m_Client.GetAllSubjectsAsync().ConfigureAwait(False)
            Return (True, "")
        Catch ex As Exception
            Return (False, Describe(ex))
        End Try
    End Function

    ''' <summary>Registers (or finds) the AVRO schema under the subject: (schema ID, "") or (0, the registry's reason).</summary>
    Public Async Function RegisterSchemaAsync(ByVal Subject As String, ByVal SchemaJson As String) As Task(Of ValueTuple(Of Integer, String))
        Try
            Dim Id As Integer = Await m_Client.RegisterSchemaAsync(Subject, New Confluent.SchemaRegistry.Schema(SchemaJson, SchemaType.Avro)).ConfigureAwait(False)
            Return (Id, "")
        Catch ex As Exception
            Return (0, Describe(ex))
        End Try
    End Function

    ''' <summary>The schema text registered under the ID: (text, "") or ("", the reason).</summary>
    Public Async Function GetSchemaAsync(ByVal SchemaId As Integer) As Task(Of ValueTuple(Of String, String))
        Try
            Dim Found As Confluent.SchemaRegistry.Schema = Await m_Client.GetSchemaAsync(SchemaId).ConfigureAwait(False)
            Return (If(Found?.SchemaString, ""), If(Found Is Nothing, "The registry returned no schema.", ""))
        Catch ex As Exception
            Return ("", Describe(ex))
        End Try
    End Function

    Private Shared Function Describe(ByVal ex As Exception) As String
        Dim Inner As Exception = ex
        Do While TypeOf Inner Is AggregateException AndAlso Inner.InnerException IsNot Nothing
            Inner = Inner.InnerException
        Loop
        If TypeOf Inner Is SchemaRegistryException Then
            Dim Registry As SchemaRegistryException = CType(Inner, SchemaRegistryException)
            Return $"{Registry.Message} (HTTP {CInt(Registry.Status)}, error code {Registry.ErrorCode})"
        End If
        Return Inner.Message
    End Function

#Region "URL credentials"

    Private Shared Function Urls(ByVal Url As String) As String()
        Return If(Url, "").Split(","c, StringSplitOptions.RemoveEmptyEntries Or StringSplitOptions.TrimEntries)
    End Function

    ''' <summary>
    ''' Splits "scheme://user:password@host:port/path" into the part before the user info, the
    ''' user info and the rest; False when the URL has no user info.
    ''' </summary>
    Private Shared Function SplitUserInfo(ByVal Url As String, ByRef Head As String, ByRef UserInfo As String, ByRef Rest As String) As Boolean
        Dim SchemeEnd As Integer = Url.IndexOf("://", StringComparison.Ordinal)
        Dim AuthorityStart As Integer = If(SchemeEnd < 0, 0, SchemeEnd + 3)
        Dim AuthorityEnd As Integer = Url.IndexOf("/"c, AuthorityStart)
        If AuthorityEnd < 0 Then AuthorityEnd = Url.Length
        If AuthorityEnd <= AuthorityStart Then Return False
        Dim At As Integer = Url.LastIndexOf("@"c, AuthorityEnd - 1, AuthorityEnd - AuthorityStart)
        If At < 0 Then Return False
        Head = Url.Substring(0, AuthorityStart)
        UserInfo = Url.Substring(AuthorityStart, At - AuthorityStart)
        Rest = Url.Substring(At + 1)
        Return True
    End Function

    ''' <summary>Rewrites each URL of the list with its user info replaced by Replacement ("" drops it).</summary>
    Private Shared Function ReplaceUserInfo(ByVal Url As String, ByVal Replacement As String) As String
        Dim Parts As New List(Of String)
        For Each One As String In Urls(Url)
            Dim Head As String = Nothing, UserInfo As String = Nothing, Rest As String = Nothing
            If SplitUserInfo(One, Head, UserInfo, Rest) Then
                Parts.Add(Head & If(Replacement = "", "", Replacement & "@") & Rest)
            Else
                Parts.Add(One)
            End If
        Next
        Return String.Join(",", Parts)
    End Function

    ''' <summary>The URL(s) without "user:password@" parts.</summary>
    Public Shared Function StripCredentials(ByVal Url As String) As String
        Return ReplaceUserInfo(Url, "")
    End Function

    ''' <summary>The URL(s) with credentials shown as "***".</summary>
    Public Shared Function RedactCredentials(ByVal Url As String) As String
        Return ReplaceUserInfo(Url, "***")
    End Function

    ''' <summary>The first "user:password@" found in the URL list, unescaped.</summary>
    Public Shared Function TryGetEmbeddedCredentials(ByVal Url As String, ByRef Username As String, ByRef Password As String) As Boolean
        For Each One As String In Urls(Url)
            Dim Head As String = Nothing, UserInfo As String = Nothing, Rest As String = Nothing
            If SplitUserInfo(One, Head, UserInfo, Rest) Then
                Dim Colon As Integer = UserInfo.IndexOf(":"c)
                Username = Uri.UnescapeDataString(If(Colon < 0, UserInfo, UserInfo.Substring(0, Colon)))
                Password = If(Colon < 0, "", Uri.UnescapeDataString(UserInfo.Substring(Colon + 1)))
                Return True
            End If
        Next
        Return False
    End Function

#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Client.Dispose()
    End Sub

End Class
