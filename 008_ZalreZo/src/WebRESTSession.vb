' Keeps a shared, lock-guarded table of user sessions keyed by token, each holding its own tag,
' trend and alarm lists and its open web sockets. Sessions are created or found through Add,
' GetSession and GetWebToken, and each lookup refreshes LastAccess unless told not to. A
' one-minute timer, started by the shared constructor, calls CleanStale to shut down the sockets
' of sessions idle past their timeout and drop them from the table. Where both locks are needed,
' SessionListLock is always taken before a session's webSocketsLock.
Imports ZalreZo.CalraRen

Public Class WebRESTSession

    ''' <summary>
    ''' Keyed by each session's Token as it was when inserted, so Token must not change after a
    ''' session is added.
    ''' </summary>
    Friend Shared SessionList As New Dictionary(Of String, WebRESTSession)
    Friend Shared ReadOnly SessionListLock As New Object

    Private Shared sessionTimer As System.Timers.Timer

    ''' <summary>
    ''' Runs once, on the first use of the class, so the cleanup timer is running before any session
    ''' exists.
    ''' </summary>
    Shared Sub New()
        StartTimer()
    End Sub

    ''' <summary>
    ''' Start the automated system for cleaning stale sessions
    ''' </summary>
    Public Shared Sub StartTimer()
        'Check for existing object
        If (Not sessionTimer Is Nothing) Then Return

        'Define the timer for every 60 seconds
        Dim interval As New TimeSpan(0, 1, 0)
        ' A System.Timers.Timer repeats by default and raises Elapsed on a thread-pool thread,
        ' which is why CleanStale takes SessionListLock itself.
        sessionTimer = New Timers.Timer(interval.TotalMilliseconds)
        AddHandler sessionTimer.Elapsed, AddressOf HandleSessionTimer

        'Start the timer
        sessionTimer.Start()
    End Sub

    ''' <summary>
    ''' Catches every exception so that a failed cleanup pass is only logged and the timer keeps
    ''' firing.
    ''' </summary>
    Private Shared Sub HandleSessionTimer(sender As Object, e As EventArgs)
        Try
            CleanStale()
        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError(ex, "WebRESTSession: HandleSessionTimer: CleanStale failed")
            End If
        End Try
    End Sub

    Public Shared Function Add(credential As Messages.Credential) As WebRESTSession
        Return Add(credential.username, credential.password, WebRESTSessionType.REST)
    End Function

    ''' <summary>
    ''' With a token, returns the existing session under that key, refreshing LastAccess and
    ''' ignoring un, pw and sType; a null entry under the token is dropped and replaced. Without a
    ''' match, builds a new session and files it under the given token, or under its generated Guid
    ''' when the token is Nothing.
    ''' </summary>
    Public Shared Function Add(un As String, pw As String, Optional sType As WebRESTSessionType = WebRESTSessionType.Web, Optional token As String = Nothing) As WebRESTSession
        SyncLock SessionListLock
            If (token IsNot Nothing) Then
                Dim existing As WebRESTSession = Nothing
                If SessionList.TryGetValue(token, existing) Then
                    If (existing IsNot Nothing) Then
                        existing.LastAccess = DateTime.UtcNow
                        Return existing
                    Else
                        SessionList.Remove(token)
                    End If
                End If
            End If

            ' Blank or Nothing credentials become empty strings, so the constructor's Trim calls
            ' never see Nothing.
            If (String.IsNullOrWhiteSpace(un)) Then un = ""
            If (String.IsNullOrWhiteSpace(pw)) Then pw = ""
            Dim session As New WebRESTSession(un, pw, sType)
            If (token IsNot Nothing) Then session.Token = token
            SessionList.Add(session.Token, session)
            Return session
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the removed token, or Nothing when there is no session or its token is blank.
    ''' </summary>
    Public Shared Function Remove(session As WebRESTSession) As String
        If session Is Nothing OrElse String.IsNullOrWhiteSpace(session.Token) Then
            Return Nothing
        End If

        Dim tk As String = session.Token
        Dim wsRemove As New List(Of FENREVELWebSocket)

        SyncLock SessionListLock
            ' Sockets are copied out under both locks in the same order CleanStale uses, then shut
            ' down after the locks are released, so no lock is held while a socket shuts down.
            SyncLock session.webSocketsLock
                For Each sock In session.webSockets.Values
                    If sock IsNot Nothing Then
                        wsRemove.Add(sock)
                    End If
                Next
                session.webSockets.Clear()
            End SyncLock
            SessionList.Remove(tk)
        End SyncLock

        For Each sock In wsRemove
            Try
                sock.ShutDown(True)
            Catch ex As Exception

            End Try
        Next

        Return tk
    End Function

    ''' <summary>
    ''' Finds the socket by value equality with a linear scan and removes only the first matching
    ''' key.
    ''' </summary>
    Friend Sub RemoveWebSocket(ByRef ws As FENREVELWebSocket)
        SyncLock webSocketsLock
            Dim tokenToRemove As String = Nothing
            For Each k In webSockets
                If k.Value.Equals(ws) Then
                    tokenToRemove = k.Key
                    Exit For
                End If
            Next
            If tokenToRemove IsNot Nothing Then
                webSockets.Remove(tokenToRemove)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Dictionary.Add throws if the id is already present; a fresh Guid is used only when no id is
    ''' given.
    ''' </summary>
    Public Function AddTagList(list As Object, Optional id As String = Nothing) As String
        If (id Is Nothing) Then
            Dim g As Guid = Guid.NewGuid()
            id = g.ToString()
        End If
        SyncLock TagListsLock
            TagLists.Add(id, list)
        End SyncLock
        Return id
    End Function

    Public Sub RemoveTagList(id As String)
        SyncLock TagListsLock
            If TagLists.ContainsKey(id) Then
                TagLists.Remove(id)
            End If
        End SyncLock
    End Sub

    Public Function AddTrendList(list As Messages.TrendList) As String
        Dim g As Guid = Guid.NewGuid()
        Dim id As String = g.ToString()
        Return AddTrendList(id, list)
    End Function

    ''' <summary>
    ''' Stamps the list with its key before storing it, so the list carries the same id it is looked
    ''' up by.
    ''' </summary>
    Public Function AddTrendList(id As String, list As Messages.TrendList) As String
        list.id = id
        SyncLock TrendListsLock
            TrendLists.Add(id, list)
        End SyncLock
        Return id
    End Function

    Public Sub RemoveTrendList(id As String)
        SyncLock TrendListsLock
            If TrendLists.ContainsKey(id) Then
                TrendLists.Remove(id)
            End If
        End SyncLock
    End Sub

    Public Function AddAlarmList(list As Object) As String
        Dim g As Guid = Guid.NewGuid()
        Dim id As String = g.ToString()
        Return AddAlarmList(id, list)
    End Function

    Public Function AddAlarmList(id As String, list As Object) As String
        SyncLock AlarmListsLock
            AlarmLists.Add(id, list)
        End SyncLock
        Return id
    End Function

    Public Sub RemoveAlarmList(id As String)
        SyncLock AlarmListsLock
            If AlarmLists.ContainsKey(id) Then
                AlarmLists.Remove(id)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' On a miss with force set, creates an empty-credential session under tk; with force cleared
    ''' it returns s, which is Nothing on a miss. notouch lets a caller read a session without
    ''' extending its lifetime.
    ''' </summary>
    Public Shared Function GetSession(tk As String, Optional sType As WebRESTSessionType = WebRESTSessionType.Web, Optional force As Boolean = True, Optional notouch As Boolean = False) As WebRESTSession
        SyncLock SessionListLock
            Dim s As WebRESTSession
            If SessionList.TryGetValue(tk, s) Then
                If (Not notouch) Then
                    s.LastAccess = DateTime.UtcNow
                End If
                Return s
            Else
                If (force) Then
                    ' Add takes SessionListLock again; SyncLock is reentrant, so this thread does
                    ' not block on itself.
                    s = Add("", "", sType, tk)
                End If
            End If
            Return s
        End SyncLock
    End Function

    Public Shared Function GetWebToken(un As String, pw As String) As String
        SyncLock SessionListLock
            For Each session In SessionList.Values
                ' A caller may present either the plain password or the stored CryptPassword
                ' value. On no match a new Web session is created, even for a user whose
                ' credentials fail validation.
                If (session.Username = un AndAlso session.Password = pw) Or (session.Username = un AndAlso session.CryptPassword = pw) Then
                    Return session.Token
                End If
            Next

            ' if we get here then the user needs add to list. 
            Return Add(un, pw).Token
        End SyncLock
    End Function

    Public Function GetWebTagList(id As String) As Object
        SyncLock TagListsLock
            Dim list As Object = Nothing
            If (TagLists.TryGetValue(id, list)) Then
                Return list
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Function GetTrendList(id As String) As Messages.TrendList
        SyncLock TrendListsLock
            Dim tl As Messages.TrendList = Nothing
            If (TrendLists.TryGetValue(id, tl)) Then
                Return tl
            End If
        End SyncLock
        Return Nothing
    End Function

    Public Function GetAlarmList(id As String) As Messages.AlarmList
        SyncLock AlarmListsLock
            Dim list As Object = Nothing
            ' Alarm lists are stored as Object, so an entry that is not an AlarmList comes back as
            ' Nothing instead of throwing.
            If (AlarmLists.TryGetValue(id, list)) Then Return TryCast(list, ZalreZo.CalraRen.Messages.AlarmList)
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Tokens are gathered first and removed after the scan, because removing from SessionList
    ''' while enumerating its Values would throw.
    ''' </summary>
    Public Shared Sub CleanStale()

        Dim staleTokens As New List(Of String)

        SyncLock SessionListLock
            For Each session In SessionList.Values
                If session.Stale Then
                    Dim imemberadd As List(Of FENREVELWebSocket)
                    SyncLock session.webSocketsLock
                        ' Copies the sockets so that CleanUp runs on a snapshot and can change the
                        ' session's dictionary without breaking this loop.
                        imemberadd = New List(Of FENREVELWebSocket)(session.webSockets.Values)
                    End SyncLock

                    ' The single Try wraps the whole loop, so one failing CleanUp skips the
                    ' remaining sockets of that session, but the session is still removed.
                    Try
                        For Each member In imemberadd
                            member.CleanUp()
                        Next
                    Catch ex As Exception
                    End Try

                    staleTokens.Add(session.Token)
                End If
            Next

            If staleTokens.Count > 0 Then
                For Each tk In staleTokens
                    SessionList.Remove(tk)
                Next
                staleTokens.Clear()
            End If
        End SyncLock
    End Sub

    Friend Token As String
    Friend ClientId As String
    Friend Valid As Boolean = True
    Friend Username As String
    Friend Password As String
    Friend CryptPassword As String
    Friend CryptPWforLocal As String
    Friend SessionType As WebRESTSessionType
    Friend FromConfigApp As Boolean = False
    Friend AppId As String = ""
    Friend TagLists As Dictionary(Of String, Object)
    Friend TrendLists As Dictionary(Of String, Messages.TrendList)
    Friend AlarmLists As Dictionary(Of String, Object)
    Friend LastAccess As DateTime
    Friend webSockets As Dictionary(Of String, FENREVELWebSocket)

    Friend ReadOnly TagListsLock As New Object
    Friend ReadOnly TrendListsLock As New Object
    Friend ReadOnly AlarmListsLock As New Object
    Friend ReadOnly webSocketsLock As New Object

    Sub New(sType As WebRESTSessionType)
        Me.New("", "", sType)
    End Sub

    Sub New(un As String, pw As String, Optional sType As WebRESTSessionType = WebRESTSessionType.Web)
        SessionType = sType
        Username = un.Trim()
        Password = pw.Trim()
        LastAccess = DateTime.UtcNow
        TagLists = New Dictionary(Of String, Object)
        TrendLists = New Dictionary(Of String, Messages.TrendList)
        AlarmLists = New Dictionary(Of String, Object)

        ' Runs before Token is assigned, so credential setup does not depend on the session's key.
        SetUserToken(Username, Password)

        Token = Guid.NewGuid.ToString
        ClientId = Guid.NewGuid.ToString()
        webSockets = New Dictionary(Of String, FENREVELWebSocket)
    End Sub

    ''' <summary>
    ''' CryptPWforLocal keeps the encrypted password, while CryptPassword becomes the
    ''' ComputeABAsString value of the username and that encrypted password, which is then checked
    ''' against the user store.
    ''' </summary>
    Private Sub SetUserToken(un As String, pw As String)
        Dim enc As New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey)
        CryptPassword = enc.EncryptData(pw)
        CryptPWforLocal = CryptPassword
        CryptPassword = BrilaRel.ABFunctions.ComputeABAsString(un, CryptPassword)
        If (FENREVELSecurity.Securities.CheckIfValidUser(un, CryptPassword) = False) Then
            Valid = False
            ' When real credentials fail, the crypt fields are rebuilt from empty strings. The
            ' recursive call has a blank un, so it can never recurse again. Valid stays False and
            ' Username/Password keep their original values.
            If (Not String.IsNullOrWhiteSpace(un) AndAlso Not String.IsNullOrWhiteSpace(pw)) Then
                SetUserToken("", "")
            End If
        End If
    End Sub

    Public ReadOnly Property Stale As Boolean
        Get
            ' A timeout of 0 or less turns expiry off. Example: with a REST timeout of 30, a
            ' session last touched 31 minutes ago is stale (31 > 30), while one touched exactly 30
            ' minutes ago is not.
            Dim minutes As Integer = IIf(SessionType = WebRESTSessionType.REST, RESTAPISessionTimeout, WebHMISessionTimeout)
            If (minutes <= 0) Then Return False
            ' Converts a LastAccess that was set without UTC kind, so the subtraction compares UTC
            ' with UTC.
            If (LastAccess.Kind <> DateTimeKind.Utc) Then
                Return (DateTime.UtcNow - LastAccess.ToUniversalTime()).TotalMinutes > minutes
            End If
            Return (DateTime.UtcNow - LastAccess).TotalMinutes > minutes
        End Get
    End Property

    ''' <summary>
    ''' Each list is cleared under its own lock, one after another, so the three clears are not
    ''' atomic together; web sockets and LastAccess are left untouched.
    ''' </summary>
    Public Sub Empty()
        SyncLock TagListsLock
            TagLists.Clear()
        End SyncLock
        SyncLock AlarmListsLock
            AlarmLists.Clear()
        End SyncLock
        SyncLock TrendListsLock
            TrendLists.Clear()
        End SyncLock
    End Sub

End Class
