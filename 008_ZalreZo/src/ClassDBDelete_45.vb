''' <summary>
''' Holds the settings for one delete request against a database: connection string, delete
''' statement, group name, database name, provider kind, a MongoDB SRV flag, and the SSL certificate
''' and key. The constructor copies all nine arguments into the Friend fields without checking them,
''' and the nested enum lists the provider kinds the Provider field can take.
''' </summary>
Public Class ClassDBDelete_45

    Friend ConnectionString As String
    Friend DeleteString As String
    Friend GroupName As String
    Friend DbName As String
    Friend Provider As ClassDBDelete_45.DBProviderTypes_45
    Friend MongoDBSrv As Boolean

    ''' <summary>
    ''' These initial values never last past construction, because the constructor always overwrites
    ''' all three SSL fields with its arguments.
    ''' </summary>
    Friend EnableSSL As Boolean = False
    Friend SSLCertificate As String = ""
    Friend SSLKey As String = ""

    Public Sub New(connString As String, delString As String, grpName As String, dbString As String, dbProvider As ClassDBDelete_45.DBProviderTypes_45, NewMongoDBSrv As Boolean, NewEnableSSL As Boolean, NewSSLCertificate As String, NewSSLKey As String)

        ConnectionString = connString
        DeleteString = delString
        GroupName = grpName
        Provider = dbProvider
        DbName = dbString
        MongoDBSrv = NewMongoDBSrv
        EnableSSL = NewEnableSSL
        SSLCertificate = NewSSLCertificate
        SSLKey = NewSSLKey

    End Sub

    ''' <summary>
    ''' Every member has an explicit integer value, so adding a member never renumbers the members
    ''' after it.
    ''' </summary>
    Public Enum DBProviderTypes_45 As Integer
        SQLServerDesktop_MDSE = 0
        SQLServer = 1
        MSAccess = 2
        Oracle = 3
        ODBC = 4
        mySQL = 5
        MSMQ = 6
        MongoDB = 7
        Cassandra = 8
        PostgreSQL = 9
        MariaDB = 10
        SQLite = 11
        InfluxDB = 12
        InfluxDBv2 = 13
        Redshift = 14
        Firebase = 15
    End Enum

End Class
