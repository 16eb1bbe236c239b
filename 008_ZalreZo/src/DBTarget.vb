' Holds the settings for one database connection target as plain properties. A new instance
' defaults to SQLite, with an empty server, database and credentials, port 0, both flags off and a
' 15-second timeout.
Option Explicit On

Friend Class DBTarget
    Public Property Provider As DBProviderTypes = DBProviderTypes.SQLite
    Public Property Server As String = ""      ' server\instance or host
    Public Property Database As String = ""    ' DB name or SQLite file path
    Public Property Port As Integer = 0
    Public Property User As String = ""
    Public Property Pwd As String = ""
    Public Property UseWinAuth As Boolean = False
    Public Property TrustCert As Boolean = False
    Public Property TimeoutSec As Integer = 15
End Class
