''' <summary>
''' Holds a user's session token, user name, encrypted password, last-access time and validity flag.
''' The first constructor rebuilds a token from values it is given as they are. The second creates a
''' new GUID token, encrypts the supplied password, and sets validity by checking the name and
''' encrypted password against the user store. Both constructors write to the transaction log when
''' the token is invalid and REST API transaction logging is on.
''' </summary>
Public Class ClassUserToken
    Friend Token As String
    Friend UserName As String
    Friend EncrPassword As String
    ''' <summary>
    ''' The second constructor never assigns this, so it keeps the UTC time at which the object was
    ''' created.
    ''' </summary>
    Friend LastTimeAccessed As Date = Date.UtcNow
    Friend IsValid As Boolean
    Public Sub New(NewUserName As String, NewPassword As String, NewToken As String,
                   LastAccess As Date, Valid As Boolean, Source As String)
        UserName = NewUserName
        EncrPassword = NewPassword
        Token = NewToken
        LastTimeAccessed = LastAccess
        IsValid = Valid
        If IsValid = False AndAlso FENREVELLogs.m_LogTransactionsRESTAPI Then FENREVELLogs.LogTransaction("ClassUserToken Constructor: Valid is set as false.  Source: " & Source)
    End Sub
    Public Sub New(NewUserName As String, NewPassword As String, Source As String)
        Try
            Token = Guid.NewGuid().ToString()
            ' A Nothing name becomes an empty string, so the blank-name log check below can see
            ' it.
            UserName = If(NewUserName Is Nothing, "", NewUserName)
            Dim ES = New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
            Dim E = ES.EncryptData(NewPassword)
            EncrPassword = E
            IsValid = FENREVELSecurity.Securities.CheckIfValidUser(UserName, EncrPassword)
            If IsValid = False AndAlso FENREVELLogs.m_LogTransactionsRESTAPI Then
                Dim Message = "ClassUserToken Constructor: CheckIfValidUser failed. Source: " & Source
                If UserName = "" Then Message &= vbCrLf & "UserName is blank"
                If NewPassword = "" Then Message &= vbCrLf & "Password is blank"
                If EncrPassword = "" Then Message &= vbCrLf & "Encrypted Password is blank"
                FENREVELLogs.LogTransaction(Message)
            End If
        Catch ex As Exception
            ' If an exception is thrown before the validity check, IsValid stays at its default of
            ' False; the error is only logged, not rethrown.
            If FENREVELLogs.m_LogTransactionsRESTAPI Then FENREVELLogs.LogTransaction("ClassUserToken Constructor Exception: " & ex.Message)
        End Try
    End Sub
End Class
