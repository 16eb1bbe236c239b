Option Explicit On
Option Strict On
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Namespace oBIXServer

  '===============================================================================================================
  '===============================================================================================================
  '
  '    CLASS: ObixServerAuth
  '
  ' The oBIX server's HTTP Basic authentication.  Each request's Authorization header is
  ' parsed here and the credentials are checked with the engine.  A successful check is
  ' cached for 30 seconds, keyed by a keyed hash of the credentials under a random key
  ' of the instance, so repeated requests need not go to the engine.
  '
  ' PUBLIC methods:
  ' Authenticate     - Returns the authenticated user for an Authorization header.
  ' TryParseBasic    - Whether the header is of Basic and names the user.
  ' Challenge        - The WWW-Authenticate challenge of the Basic scheme.
  ' CachedCount      - The number of cache entries, expired ones included.
  ' CacheLifetime    - The lifetime of a cache entry.
  ' MaxCacheEntries  - The ceiling of cache entries.
  '
  '===============================================================================================================
  '===============================================================================================================
  Partial Friend NotInheritable Class ObixServerAuth
    '
    '===============================================================================================================
    '  DECLARATIONS
    '===============================================================================================================
    '
    ' The lifetime of a cache entry; the time an account change may take to apply.
    '
    Friend Const CacheLifetimeSeconds As Integer = 30
    '
    ' The ceiling of cache entries; at the ceiling the expired entries are dropped, and
    ' all of them if that is not enough.
    '
    Friend Const MaxCacheEntries As Integer = 1024
    '
    ' The challenge sent to an unauthorized request; the realm is a fixed name.
    '
    Friend Const Challenge As String = "Basic realm=""oBIX"", charset=""UTF-8"""
    '
    '
    '===============================================================================================================
    '  DECLARATIONS - Private
    '===============================================================================================================
    '
    ' The present time used for cache expiration.
    '
    Private ReadOnly m_Clock As Func(Of DateTime)
    '
    ' The random key under which the credentials are hashed into cache keys.
    '
    Private ReadOnly m_Key As Byte()

    '
    ' The cache of successful authentications.
    '
    Private ReadOnly m_Cache As New Dictionary(Of String, Entry)(StringComparer.Ordinal)
    ''' <summary>
    ''' Guards m_Cache; it is never held while the engine checks credentials.
    ''' </summary>
    Private ReadOnly m_Lock As New Object()
    '
    '===============================================================================================================
    '===================================== START OF METHODS =======================================================
    '===============================================================================================================
    '
    '===============================================================================================================
    '    PUBLIC PROPERTY: Live
    '
    '       Description: Returns the shared authentication instance of the server.
    '===============================================================================================================
    '
    Friend Shared ReadOnly Property Live As ObixServerAuth = New ObixServerAuth()
    '
    '===============================================================================================================
    '    CONSTRUCTOR: ObixServerAuth
    '
    '       Description: Authentication using the given clock for cache expiration.
    '===============================================================================================================
    '
    Friend Sub New()
      ' The server's own instances expire their cache entries by the UTC clock.
      Me.New(Function() DateTime.UtcNow)
    End Sub
    '
    Friend Sub New(clock As Func(Of DateTime))
      '
      '~~~ Keep the clock and make a fresh random key.
      '
      ArgumentNullException.ThrowIfNull(clock, NameOf(clock))
      m_Clock = clock
      ' A fresh 32-byte key per instance means cache keys do not reveal the credentials and do not
      ' match across instances.
      m_Key = RandomNumberGenerator.GetBytes(32)
    End Sub
    '
    '===============================================================================================================
    '    PUBLIC PROPERTY: CachedCount (Read Only)
    '
    '       Description: Returns the number of cache entries, expired ones included.
    '===============================================================================================================
    '
    Friend ReadOnly Property CachedCount As Integer
      Get
        '
        '~~~ This section of the code returns the number of entries held.
        '
        SyncLock m_Lock
          ' Expired entries remain until a lookup finds them or the ceiling is reached.
          Return m_Cache.Count
        End SyncLock
      End Get
    End Property
    '
    '===============================================================================================================
    '    FUNCTION: Authenticate
    '
    '       Description: Returns the authenticated user for an Authorization header's value.
    '                    Without a header the anonymous user is returned where allowed; Nothing is
    '                    returned if the header is not of Basic or the credentials are not accepted.
    '===============================================================================================================
    '
    Friend Function Authenticate(authorization As String, allowAnonymous As Boolean,
                                 engine As ObixServerEngine) As ObixServerUser
      '
      '~~~ No Authorization header: anonymous, where allowed.
      '
      ArgumentNullException.ThrowIfNull(engine, NameOf(engine))
      ' A header of only whitespace counts as no header.
      If String.IsNullOrWhiteSpace(authorization) Then
        Return If(allowAnonymous, ObixServerUser.Anonymous, Nothing)
      End If

      '
      '~~~ Parse the name and password of the request.
      '
      Dim name As String = Nothing
      Dim password As String = Nothing
      Dim Key As String

      If Not TryParseBasic(authorization, name, password) Then Return Nothing
      ' Surrounding spaces are dropped from both parts. An empty name is refused, but an empty
      ' password still goes to the engine.
      name = name.Trim()
      password = password.Trim()
      If (name.Length = 0) Then Return Nothing
      '
      '~~~ The cache key of the credentials.
      '
      Key = KeyOf(name, password)
      ' One clock reading serves both the expiry test and the new entry's expiry.
      Dim NowUtc As DateTime = m_Clock()

      '
      '~~~ An unexpired cache entry answers; an expired one is removed.
      '
      SyncLock m_Lock
        Dim Entry As Entry = Nothing
        If m_Cache.TryGetValue(Key, Entry) Then
          ' Expiry is exclusive: an entry stored at t answers until just before t + 30 s.
          If (Entry.Expires > NowUtc) Then Return Entry.User
          m_Cache.Remove(Key)
        End If
      End SyncLock
      '
      '~~~ Check the credentials with the engine.
      '
      Dim Record As ObixServerUser = New ObixServerUser(name, ObixServerEngine.CryptPasswordOf(name, password),
                                                        ObixServerEngine.LocalPasswordOf(password))
      ' A refusal is never cached, so every rejected attempt reaches the engine. Two concurrent
      ' requests with the same credentials may both check, and the later store wins.
      If Not engine.CheckUser(Record.Name, Record.CryptPassword) Then Return Nothing
      '
      '~~~ Store the record and its expiration.
      '
      SyncLock m_Lock
        If m_Cache.Count >= MaxCacheEntries Then
          '
          '~~~ Drop the expired entries, and all entries if still at the ceiling.
          '
          For Each NameOfAccount As String In m_Cache.Where(Function(e) e.Value.Expires <= NowUtc).Select(Function(e) e.Key).ToList()
            ' Keys are gathered into a list first, because entries cannot be removed while the
            ' query enumerates the dictionary.
            m_Cache.Remove(NameOfAccount)
          Next NameOfAccount

          ' If all 1024 entries are still unexpired, all are dropped, and the cache holds only the
          ' entry stored next.
          If m_Cache.Count >= MaxCacheEntries Then m_Cache.Clear()
        End If
        '
        '~~~ Store the record and expiration.
        '
        m_Cache(Key) = New Entry With {
          .User = Record,
          .Expires = NowUtc.AddSeconds(CacheLifetimeSeconds)
        }
      End SyncLock

      ' The record is returned even if a concurrent request replaced its cache entry.
      Return Record
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: TryParseBasic
    '
    '       Description: Returns whether the Authorization header carries Basic credentials, and
    '                    sets the name and password from them.  False is returned if the header is
    '                    not of Basic, the credentials are not Base64 of UTF-8, or they hold no colon.
    '===============================================================================================================
    '
    Friend Shared Function TryParseBasic(authorization As String,
                                         ByRef name As String, ByRef password As String) As Boolean
      '
      '~~~ Prepare for failure: name and password are Nothing unless parsed.
      '
      name = Nothing
      password = Nothing

      ' On any failure, name and password stay Nothing.
      If (authorization Is Nothing) Then Return False
      '
      '~~~ Trim the header's value.
      '
      Dim value As String = authorization.Trim()

      '
      '~~~ The value must begin with 'Basic' in any case, followed by a space, and
      '    then a single Base64 token.
      '
      If value.Length <= "Basic".Length OrElse
          Not value.StartsWith("Basic", StringComparison.OrdinalIgnoreCase) OrElse
          value.Chars("Basic".Length) <> " "c Then

        ' "Basic" alone, or followed by anything but a space, is refused; the scheme name itself
        ' matches in any case.
        Return False
      End If

      ' Only the first five characters are dropped, so the space and any following spaces go with
      ' the trim.
      Dim credentials As String = value.Substring("Basic".Length).Trim()
      Dim buffer As Byte()
      Dim decoded As String
      Dim p As Integer
      '
      '~~~ Decode the Base64 token, then the UTF-8 text, strictly.
      '
      If credentials.Length = 0 OrElse credentials.Contains(" "c) Then Return False

      Try
        ' Invalid Base64 is reported as no credentials rather than thrown.
        buffer = Convert.FromBase64String(credentials)
      Catch ex As FormatException
        Return False
      End Try

      Try
        ' Invalid UTF-8 is refused rather than replaced, so different malformed byte sequences
        ' cannot decode to the same text.
        decoded = New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False,
                                   throwOnInvalidBytes:=True).GetString(buffer)
      Catch ex As DecoderFallbackException
        Return False
      End Try
      '
      '~~~ Split the name and password at the first colon - return success.
      '
      p = decoded.IndexOf(":"c)
      If p < 0 Then Return False
      ' The split is at the first colon, so a name cannot hold one and a password can: "a:b:c"
      ' gives name "a" and password "b:c".
      name = decoded.Substring(0, p)
      password = decoded.Substring(p + 1)
      Return True
    End Function
    '
    '===============================================================================================================
    '    FUNCTION: KeyOf
    '
    '       Description: The cache key of the credentials: an HMAC-SHA256 under the instance's key of the
    '                    name's length, the name and the password, returned as a hexadecimal string.
    '===============================================================================================================
    '
    Private Function KeyOf(name As String, password As String) As String
      ' The length prefix keeps the boundary unambiguous: ("ab", "c") hashes "2:abc" while ("a",
      ' "bc") hashes "1:abc".
      Dim credentials As Byte() =
              Encoding.UTF8.GetBytes(name.Length.ToString(CultureInfo.InvariantCulture) & ":" & name & password)
      Return Convert.ToHexString(HMACSHA256.HashData(m_Key, credentials))
    End Function
    '
    '===============================================================================================================
    '  CLASS: Entry
    '===============================================================================================================
    '
    Private NotInheritable Class Entry
      '
      '~~~ The user of a cache entry and the time it expires.
      '
      Friend User As ObixServerUser
      Friend Expires As DateTime
    End Class

  End Class

End Namespace
