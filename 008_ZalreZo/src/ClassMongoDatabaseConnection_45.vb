Imports BrilaRel
Imports Google.Protobuf
Imports MongoDB.Driver
Imports System.Text.Json.Nodes
Imports Microsoft.Azure.Devices.Client
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Bson
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Text

Public Class ClassMongoDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45

    'This is a special class specifically for MongoDB                     
    Public mongoClientConnection As IMongoDatabase
    Public mongoClientSettings As MongoClientSettings
    ''' <summary>
    ''' Client built by Connect, either straight from the parsed URL or from settings that carry the
    ''' certificate pinning callback; mongoClientConnection is obtained from it.
    ''' </summary>
    Public mongoClient As MongoClient
    ''' <summary>
    ''' Last collection handle opened. ExecuteReader, OpenCollection, GetTable, RowCount,
    ''' DeleteDocsUsingSQLCmd and UpdateDocsUsingSQLCmd all overwrite it; ColumnsInIndex reads its
    ''' indexes and ColumnsInTable only checks it for Nothing, so what those two see depends on the
    ''' call made before them.
    ''' </summary>
    Friend DBTable As IMongoCollection(Of BsonDocument)
    ''' <summary>
    ''' Accepts the server certificate only when the pinned certificate shows up in one of two
    ''' places: as the leaf itself, or inside a chain that is built and validated here with the
    ''' pinned certificate and the presented chain as extra stores. Every comparison is by thumbprint,
    ''' ignoring case. Any exception returns False, so a certificate that cannot be read rejects the
    ''' connection instead of throwing into the driver.
    ''' </summary>
    Private Shared Function DbTrustMatches(ByVal presented As X509Certificate, ByVal chain As X509Chain, ByVal pinned As X509Certificate2, ByVal errors As SslPolicyErrors) As Boolean
        Try
            ' A missing certificate on either side leaves nothing to compare, so the handshake is
            ' refused at once.
            If presented Is Nothing OrElse pinned Is Nothing Then Return False
            ' Wrapping the presented certificate as X509Certificate2 exposes Thumbprint and gives
            ' X509Chain.Build the end-entity certificate it starts from.
            Dim cand As New X509Certificate2(presented)

            ' Leaf cert equals pinned (typical when chain isn't complete)
            If String.Equals(cand.Thumbprint, pinned.Thumbprint, StringComparison.OrdinalIgnoreCase) Then Return True
            ' Any other certificate must also be issued for the host name connected to.
            If (errors And SslPolicyErrors.RemoteCertificateNameMismatch) <> SslPolicyErrors.None Then Return False

            ' The presented chain is offered as extra certificates to the chain built below
            Dim presentedCerts As New X509Certificate2Collection()
            ' The driver may pass no chain; then the extra store below holds only the pinned
            ' certificate, and Build has to link the leaf to it directly.
            If chain IsNot Nothing Then
                For Each ce As X509ChainElement In chain.ChainElements
                    presentedCerts.Add(ce.Certificate)
                Next
            End If

            ' Build our own chain with the pinned CA root as the only anchor
            Using ch As New X509Chain()
                ' Revocation is not checked and an unknown root is allowed. This is because the
                ' built chain only has to link the leaf up to the pinned certificate. A chain that
                ' Build rejects is refused; otherwise the elements it produced are scanned.
                ch.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck
                ch.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority
                ' Putting the pinned certificate in ExtraStore lets Build use it as an issuer even
                ' when it is not installed in any system store.
                ch.ChainPolicy.ExtraStore.Add(pinned)
                ch.ChainPolicy.ExtraStore.AddRange(presentedCerts)
                If Not ch.Build(cand) Then Return False
                ' The pinned thumbprint may sit at any position in the built chain, so a pinned
                ' intermediate certificate matches just as a pinned root does.
                For Each ce As X509ChainElement In ch.ChainElements
                    If String.Equals(ce.Certificate.Thumbprint, pinned.Thumbprint, StringComparison.OrdinalIgnoreCase) Then Return True
                Next
            End Using

            ' Neither place held the pinned thumbprint.
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns one value written in JSON syntax into a BsonValue by parsing it as the only field of a
    ''' wrapper document, so BsonDocument.Parse picks the BSON type: 42 gives BsonInt32, 3.5 gives
    ''' BsonDouble, true gives BsonBoolean and a double-quoted "abc" gives BsonString. Text that
    ''' Parse cannot read makes it throw, and the caller's Try handles it.
    ''' </summary>
    Private Shared Function ParseSingleJsonValue(ByVal jsonValue As String) As BsonValue
        Dim doc As BsonDocument = BsonDocument.Parse("{v:" & jsonValue & "}")
        ' The wrapper must still hold exactly one element named v; input such as 1, x:2 parses to
        ' {v:1, x:2} with two elements and is refused here instead of storing a stray field.
        If doc.ElementCount <> 1 OrElse doc.GetElement(0).Name <> "v" Then
            Throw New FormatException("Invalid field value: " & jsonValue)
        End If
        Return doc(0)
    End Function


    ''' <summary>
    ''' Builds the connection URL, creates the client and proves it with a ping. State becomes Open
    ''' only when every step succeeded; any exception is caught below, sets ErrorOpeningDB and
    ''' records the DatabaseConnection1 error key.
    ''' </summary>
    Public Overrides Sub Connect(ByVal dbConnProps As ClassDBConnectionProperties)
        Try

            ' DBName is set before anything can fail so the log lines in the Catch block name the
            ' database.
            DBName = dbConnProps.Database
            'Set connection string
            Dim urlPrefix As String = "mongodb"
            ' With Port 27017 this gives :27017. The SRV branch below blanks it because a
            ' mongodb+srv URL carries no port; hosts and ports then come from DNS records.
            Dim portStr As String = ":" & dbConnProps.Port.ToString
            Dim userString As String = ""

            Dim mongoUrlStr As String
            Dim mongoDbUrl As MongoDB.Driver.MongoUrl = Nothing

            If dbConnProps.MongoDBSrv Then
                urlPrefix += "+srv"
                portStr = ""
            End If

            ' UserId and Password are escaped before going into the URL, so characters that the
            ' URL syntax reserves, such as '@', ':' or '/', stay part of the credentials.
            If Not String.IsNullOrEmpty(dbConnProps.UserId) Then

                ' Example: UserId a@b and Password p:w become a%40b:p%3Aw@, so the URL parser
                ' still sees a single @ before the host. A Nothing password gives an empty one,
                ' and an empty UserId adds no credentials at all.
                userString = Uri.EscapeDataString(dbConnProps.UserId) & ":" & Uri.EscapeDataString(If(dbConnProps.Password, "")) & "@"
            End If

            Dim trustedCertPath As String = ""
            ' No database name goes into the path; the database is chosen by GetDatabase(DBName)
            ' once the client exists. retryWrites lets the driver retry a write once after a
            ' network error, and w=majority makes writes wait for a majority of replica set
            ' members.
            Dim queryParams As String = "/?retryWrites=true&w=majority"

            If dbConnProps.EnableSSL Then
                ' An empty path from DbTrustStore means no pinned certificate is configured for
                ' this host, which both checks below rely on.
                trustedCertPath = DbTrustStore.TrustedCertPath(dbConnProps.Host)
                queryParams += "&tls=true"
                ' tlsInsecure, which turns off the driver's own certificate checks, is added only
                ' when the properties trust the server certificate and no pinned file exists; with
                ' a pinned file the callback decides instead.
                If dbConnProps.TrustServerCertificate AndAlso trustedCertPath = "" Then
                    queryParams += "&tlsInsecure=true"
                End If
            End If

            mongoUrlStr = urlPrefix + "://" + userString & dbConnProps.Host & portStr & queryParams

            ' MongoUrl parses and checks the text here, so a malformed host or option fails before
            ' any client is created and Connect ends in ErrorOpeningDB.
            mongoDbUrl = New MongoDB.Driver.MongoUrl(mongoUrlStr)

            ' Pinned branch: settings start from the parsed URL so every option in it is kept,
            ' then TLS is forced on and insecure TLS off, leaving DbTrustMatches as the test
            ' applied to each server certificate.
            If dbConnProps.EnableSSL AndAlso trustedCertPath <> "" Then
                ' CreateFromPem reads the certificate from the PEM text of the trusted file; a
                ' missing or unreadable file throws and Connect ends in ErrorOpeningDB.
                Dim pinned As X509Certificate2 = X509Certificate2.CreateFromPem(File.ReadAllText(trustedCertPath))
                Dim s = MongoDB.Driver.MongoClientSettings.FromUrl(mongoDbUrl)
                s.UseTls = True
                s.AllowInsecureTls = False
                ' The lambda captures pinned, so the same certificate object is compared on every
                ' handshake this client makes, including reconnects later on.
                s.SslSettings = New SslSettings() With {
                    .ServerCertificateValidationCallback =
                        Function(sender, cert, chain, errors) DbTrustMatches(cert, chain, pinned, errors)
                }
                mongoClient = New MongoDB.Driver.MongoClient(s)
            Else
                mongoClient = New MongoDB.Driver.MongoClient(mongoDbUrl)
            End If

            ' GetDatabase only creates a handle without contacting the server; the ping forces a
            ' round trip, so an unreachable host, a refused certificate or bad credentials fail
            ' here and not in a later read.
            mongoClientConnection = mongoClient.GetDatabase(DBName)
            mongoClientConnection.RunCommand(Of BsonDocument)(New BsonDocument("ping", 1))

            State = ClassEnumerations_45.ConnectionStateTypes_45.Open

            ' The error key for this operation exists only after a failed attempt, so the OK line
            ' is written once, on the first successful connect after a failure, and not on every
            ' connect.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock

        Catch ex As Exception
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
            ' The exception text goes to the custom log only when alarm logging is on, or when
            ' data logging is on for all groups or for the ClassNoSQLDatabaseConnection group.
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            ' The system error is written on every failure, while the key below is added only
            ' once, so repeated failures keep logging but recovery is reported a single time.
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the base-class DBConnection when one is set. An exception from Dispose is
    ''' swallowed, and Finally sets State to Closed whether or not disposal worked.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If Not Me.DBConnection Is Nothing Then
                Me.DBConnection.Dispose()
            End If
        Catch ex As Exception
        Finally
            State = ClassEnumerations_45.ConnectionStateTypes_45.Closed
        End Try
    End Sub



    ''' <summary>
    ''' Returns True without running SQLCmd, so setup statements written for SQL stores pass here as
    ''' no-ops.
    ''' </summary>
    Public Overrides Function ExecuteStmt(ByVal SQLCmd As String) As Boolean
        'This is not needed for MongoDB  - The ExecuteStmt is used mainly to 
        'create tables, indices, stored procedures when the DB is created
        Try
            Return True
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads documents from the DBTableComplete collection and maps them to rows with GetTableData,
    ''' while ParseTableName supplies Limit from the command text. Limit 0 means no limit; a parsed
    ''' limit of 10 becomes Find({}).Limit(10). After an exception nothing is returned explicitly,
    ''' so the caller gets Nothing.
    ''' </summary>
    Public Overrides Function ExecuteReader(ByVal SQLCmd As String, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))

        Try
            DBTable = Me.mongoClientConnection.GetCollection(Of BsonDocument)(Me.DBTableComplete)
            Dim TableName As String = Nothing
            Dim Limit As Integer = 0
            ParseTableName(SQLCmd, TableName, Limit)

            If Limit.Equals(0) Then
                ' The filter is the empty document in both branches, so every document qualifies
                ' and only the limit narrows the result.
                Return Me.GetTableData(DBTable.Find("{}").ToList, Columns)
            Else
                Return Me.GetTableData(DBTable.Find("{}").Limit(Limit).ToList, Columns)
            End If
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
        End Try
    End Function

    Public Overrides Function ExecuteStoredProc(ByVal Record As List(Of TableColumn)) As Boolean
    End Function

    ''' <summary>
    ''' Refreshes DBTable to the DBTableComplete collection and returns that handle, which is the
    ''' type IsColumnInTable expects as its Table argument.
    ''' </summary>
    Public Function OpenCollection() As IMongoCollection(Of BsonDocument)
        DBTable = Me.mongoClientConnection.GetCollection(Of BsonDocument)(Me.DBTableComplete)
        Return DBTable
    End Function



    ''' <summary>
    ''' Points DBTable at the TableName collection and refreshes DBTableRecordCount. RowCount is
    ''' called with DBTableComplete and reassigns DBTable itself, so the handle left in DBTable on
    ''' return is the DBTableComplete collection.
    ''' </summary>
    Public Overrides Sub GetTable(ByVal TableName As String, Optional ByVal Limit As Integer = 1)
        Try

            'Get the Collection

            DBTable = Me.mongoClientConnection.GetCollection(Of BsonDocument)(TableName)

            DBTableRecordCount = RowCount(DBTableComplete)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "GetTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "GetTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "GetTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "GetTable", True)
                End If
            End SyncLock

        End Try
    End Sub
    ''' <summary>
    ''' Converts documents into row dictionaries keyed by column name, each value being the
    ''' BsonValue from the document rather than a .NET primitive. A field missing from a document
    ''' makes row.Item throw, which is swallowed, so document {a:1} with columns a and b gives {a:
    ''' 1, b: Nothing}. Listing the same column twice makes Dictionary.Add throw, and with no Try
    ''' here that exception goes to the caller.
    ''' </summary>
    Public Overrides Function GetTableData(ByVal TableData As Object, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        'Retrieve a complete table and save it into a collectionofmessagereceived object
        'This can be a very large object - so save only what you need

        Dim itemValue As Dictionary(Of String, Object) = Nothing
        Dim ColumnValue As Object = Nothing

        'Loop through all rows in the table data
        Dim ReturnTable As New List(Of Dictionary(Of String, Object))

        ' TableData must be a List(Of BsonDocument); another type fails this conversion, an empty
        ' list gives an empty result and Nothing makes the For Each throw.
        Dim l1 As List(Of BsonDocument) = TableData

        For Each row In l1
            'Clear the entire row with each column
            itemValue = New Dictionary(Of String, Object)
            'Loop through all columns - for BSON documents the columns are the elemets of the BSON string

            For Each tblColumn As TableColumn In Columns
                Try
                    ' Reset before each lookup so a failed lookup cannot carry the previous
                    ' column's value into this one.
                    ColumnValue = Nothing
                    ColumnValue = row.Item(tblColumn.Name)
                Catch ex As Exception

                End Try
                'Try parse the value for mongoDB connections
                itemValue.Add(tblColumn.Name, ColumnValue)
            Next
            'Add the column to the collection
            ReturnTable.Add(itemValue)
        Next
        Return ReturnTable
    End Function

    Public Overrides Sub CreateTable(ByVal TableName As String, ByVal Columns As List(Of TableColumn))
        'This is already done - when the collection was opened it gets created
        'No need to do anything here
    End Sub
    ''' <summary>
    ''' Lists every collection name in the database on each call and compares lower-cased, so
    ''' Readings matches readings.
    ''' </summary>
    Public Overrides Function TableExists(ByVal TableName As String) As Boolean

        For Each doc As BsonDocument In mongoClientConnection.ListCollections.ToList
            If doc.Item("name").ToString.ToLower.Equals(TableName.ToLower) Then
                Return True
            End If
        Next

        Return False
    End Function


    Public Overrides Sub AddColumns(ByVal Columns As List(Of TableColumn))
        'No columns to add to MongoDB - the record defines the columns
    End Sub

    ''' <summary>
    ''' Scans the index descriptions of DBTable and returns the key fields of the index named
    ''' IndexName, or Nothing when DBTable is Nothing. The code expects key before name in each
    ''' description: the key list is built first and Found marks that a name check is due. Field
    ''' names come from BsonElement text such as ts=1 with =1 removed, so {ts:1, tag:1} gives ts and
    ''' tag, while a descending key stays as ts=-1.
    ''' </summary>
    Public Overrides Function ColumnsInIndex(ByVal IndexName As String) As List(Of String)

        Dim Found As Boolean
        Dim ColCollection As List(Of String) = Nothing
        Try
            Found = False
            If DBTable Is Nothing Then
                Return Nothing
            End If
            ' Indexes.List returns a cursor; each MoveNext fetches the next batch from the server
            ' and Current holds that batch's documents.
            Dim idxCursor As IAsyncCursor(Of BsonDocument) = DBTable.Indexes.List
            While idxCursor.MoveNext
                Dim batch As IEnumerable(Of BsonDocument) = idxCursor.Current

                'Check if the index exists
                Dim b1 As BsonDocument = Nothing
                For Each b1 In batch
                    Dim BsonNames As IEnumerable(Of String) = b1.Names
                    Dim bsonVal As BsonValue = Nothing
                    Dim s As String = Nothing
                    Dim be As BsonElement = Nothing
                    For Each s In BsonNames
                        bsonVal = b1.GetValue(s)
                        'Check for the keys
                        If s.Equals("key") Then
                            ColCollection = New List(Of String)
                            For Each be In CType(bsonVal, BsonDocument).Elements
                                ColCollection.Add(be.ToString.Replace("=1", ""))
                            Next
                            Found = True
                        End If
                        ' A matching name returns at once; a different name clears Found so the
                        ' next description must supply its own key first.
                        If Found And s.Equals("name") Then
                            If bsonVal.ToString.Equals(IndexName) Then
                                Return ColCollection
                            Else
                                Found = False
                            End If
                        End If
                    Next
                Next
            End While

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ColumnsInIndex", True)
                End If
            End SyncLock

        End Try
        ' Reached when no name matched or after an exception: the value is the last key list
        ' built, or Nothing if no description with a key was scanned.
        Return ColCollection
    End Function

    ''' <summary>
    ''' Infers the column list from the field names of one document in DBTableComplete, _id
    ''' included, since a collection has no fixed schema. The DBTable check only asks whether some
    ''' collection was opened before. An empty collection gives an empty list; after an exception
    ''' the function ends without a Return, so Nothing comes back.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        'Retreives all the columns from the DBTableName
        'Table columns must not be case sensitive - neither are the corresponding
        'columns in the data messages (usually JSon) from Devices
        Dim ColCollection As List(Of TableColumn) = New List(Of TableColumn)
        Try

            If DBTable Is Nothing Then
                Return ColCollection
            End If
            ' Limit(1) reads only the first document the server returns, so fields present only in
            ' other documents are not listed.
            Dim tempCollection_IAsyncCursor As List(Of BsonDocument) = mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).Find("{}").Limit(1).ToList
            If tempCollection_IAsyncCursor Is Nothing Or tempCollection_IAsyncCursor.Count.Equals(0) Then
                Return ColCollection
            End If
            Dim be As BsonElement = Nothing
            Dim TC As TableColumn = Nothing

            For Each be In tempCollection_IAsyncCursor(0).Elements
                TC = New TableColumn
                TC.Name = be.Name
                ColCollection.Add(TC)
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return ColCollection

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ColumnsInTable", True)
                End If
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Runs a SQL DELETE against a collection and returns how many documents were removed. Example:
    ''' DELETE TOP (5) FROM [Readings] WHERE Tag = 'A' loses its brackets, TOP (5) is cut out and
    ''' gives Limit 5, the table part becomes Readings, and the text from WHERE goes to
    ''' ParseForMongoDBQueryClause, which builds Eq(Tag, A).
    ''' </summary>
    Public Function DeleteDocsUsingSQLCmd(ByVal DeleteCmd As String) As Integer

        Try


            Dim cmdTable As String
            Dim Limit As Integer = 0
            Dim pos As Integer
            Dim ext As String

            ' Without a WHERE clause this empty filter stays, so DELETE FROM Readings matches
            ' every document.
            Dim bsonStr As FilterDefinition(Of BsonDocument) = "{}"

            DeleteCmd = DeleteCmd.Replace("[", "").Replace("]", "")
            pos = DeleteCmd.IndexOf("TOP ")
            If pos > 0 Then
                ' ext starts right after TOP and is cut at the next space, so the count must be
                ' followed by a space; (5) and 5 both work because the parentheses are removed
                ' before Convert.ToInt32, and a non-numeric count throws and is logged.
                ext = DeleteCmd.Substring(pos + 4)
                pos = ext.IndexOf(" ")
                ext = ext.Substring(0, pos)
                DeleteCmd = DeleteCmd.Replace(" TOP " & ext, "")
                Limit = Convert.ToInt32(ext.Replace("(", "").Replace(")", ""))
            End If

            ' TOP, FROM and WHERE are found by case-sensitive searches, so the statement must
            ' spell them in upper case.
            cmdTable = DeleteCmd.Substring(DeleteCmd.IndexOf("FROM ") + 5)

            'find records to delete
            If cmdTable.IndexOf(" WHERE") > -1 Then
                cmdTable = cmdTable.Substring(0, cmdTable.IndexOf(" WHERE"))
                ' The filter text passed on starts at WHERE, which ParseForMongoDBQueryClause
                ' looks for and strips itself.
                bsonStr = ParseForMongoDBQueryClause(DeleteCmd.Substring(DeleteCmd.IndexOf("WHERE ")))
            End If
            DBTable = mongoClientConnection.GetCollection(Of BsonDocument)(cmdTable)

            If Limit > 0 Then 'we have a limit of records to be deleted
                ' Count documents in collection
                DeleteDocsUsingSQLCmd = Convert.ToInt32(DBTable.CountDocuments("{}"))
                'There are 3 ways of doing this:
                'By given the number of records to be deleted, create a Cursor and cycle through the list to delete
                '...This is a good way only when all the records are read - and the cursor is closed
                'By going through the collection with a cursor and deleting each record meeting the criteria until the # of deleted have been reached.
                '...Tis is useful if not all the records are read
                'By using FindOneAndDelete until the # of deleted have been reached.
                '...This will work, but it is 3 round trips to the server.
                'Currently, we have selected the third option, but want to convert to the first as the database grows    

                For pos = 1 To Limit
                    ' Each pass removes at most one matching document with its own round trip;
                    ' when nothing matches, FindOneAndDelete returns Nothing and the pass changes
                    ' nothing, so Limit 5 with 3 matches deletes 3.
                    mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).FindOneAndDelete(bsonStr)
                Next
                ' The result is the count before minus the count after: 100 documents before and
                ' 97 after gives 3.
                DeleteDocsUsingSQLCmd = DeleteDocsUsingSQLCmd - DBTable.CountDocuments("{}")
            Else 'Delete them all
                DeleteDocsUsingSQLCmd = mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).DeleteMany(bsonStr).DeletedCount
            End If

            ' Here the data-log group is compared with the text of DBTable.Database, not with the
            ' class name used elsewhere.
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = DBTable.Database.ToString)) Then
                OASLogs.LogCustomString(DBTable.Database.ToString, DeleteDocsUsingSQLCmd.ToString & " documents deleted.")
                OASLogs.LogCustomString(DBTable.Database.ToString, "DELETE Command Completed Successfully")
            End If

            ' The key is DeleteManyRecords, the same one DeleteManyRecords uses, so a success in
            ' either method clears an error recorded by the other.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock

        Catch ex As Exception
            ' After an exception the function returns what was last assigned to its name: 0 if the
            ' failure came before any count, or the starting document count if it came inside the
            ' limited loop.
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords", True)
                End If
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Runs a SQL UPDATE with comma-separated SET assignments and a WHERE on one integer field,
    ''' applying UpdateOne to the DBTableComplete collection. Example: UPDATE T SET Count=5 WHERE
    ''' (Id = '7') sets Count to Int32 5 on the first document whose Id is Int32 7. An optional
    ''' nested SELECT with MAX or MIN adds a match on a date field taken from the largest or
    ''' smallest document. Returns ModifiedCount, 0 when nothing matched or the values were already
    ''' equal, and 0 after an exception.
    ''' </summary>
    Public Function UpdateDocsUsingSQLCmd(ByVal UpdateCmd As String) As Integer

        Try

            'Syntax:
            'UPDATE [DBTableName] SET Field1=value1, field2=value2, etc WHERE [FieldName]=['value']
            Dim tableName As String
            Dim str As String
            Dim fieldName As String = ""
            Dim itmValue As String
            Dim updFilter As UpdateDefinition(Of BsonDocument) = Nothing
            Dim updListFilter As New List(Of UpdateDefinition(Of BsonDocument))
            Dim updResult As UpdateResult = Nothing
            Dim pos As Integer
            Dim pos1 As Integer

            Dim docFilter As FilterDefinition(Of BsonDocument)
            Dim docFilterList As New List(Of FilterDefinition(Of BsonDocument))
            Dim docSort As SortDefinition(Of BsonDocument) = Nothing
            Dim sortField As FieldDefinition(Of BsonDocument)

            ' F-OPCX000229
            UpdateCmd = UpdateCmd.Replace("[", "").Replace("]", "")
            'Also change all key words to Upper case
            UpdateCmd = UpdateCmd.Replace("Select", "SELECT").Replace("select", "SELECT")
            ' The keyword casing swaps are plain substring replacements over the whole command, so
            ' every later IndexOf can search for upper-case keywords only.
            UpdateCmd = UpdateCmd.Replace("From", "FROM").Replace("from", "FROM")
            UpdateCmd = UpdateCmd.Replace("Where", "WHERE").Replace("where", "WHERE")
            UpdateCmd = UpdateCmd.Replace("Min", "MIN").Replace("min", "MIN")
            UpdateCmd = UpdateCmd.Replace("Max", "MAX").Replace("max", "MAX")
            UpdateCmd = UpdateCmd.Replace("And", "AND").Replace("and", "AND")
            UpdateCmd = UpdateCmd.Replace("Update", "UPDATE").Replace("update", "UPDATE")
            UpdateCmd = UpdateCmd.Replace("Set", "SET").Replace("set", "SET")

            'check for select statement
            pos = UpdateCmd.IndexOf("SELECT ")
            ' A SELECT at position 0 does not count; only a SELECT after the UPDATE part switches
            ' on the nested-select branch.
            If pos > 0 Then
                Dim selVal As String = ""
                Dim Direction As String
                'We have a select statement to find DateTime value
                tableName = UpdateCmd.Substring(UpdateCmd.IndexOf("FROM ", pos) + 5)
                ' The inner table name lies between the FROM after SELECT and the next WHERE,
                ' trimmed.
                tableName = tableName.Substring(0, tableName.IndexOf("WHERE ")).Trim
                pos1 = UpdateCmd.IndexOf("WHERE ", pos)
                pos1 = UpdateCmd.IndexOf("(", pos1) + 1
                ' The length stops one character short of the closing parenthesis, dropping the
                ' closing quote: from (Id = '7') str becomes Id = '7, fieldName becomes Id (the -1
                ' also drops the space before =) and itmValue becomes 7.
                str = UpdateCmd.Substring(pos1, UpdateCmd.IndexOf(")", pos1) - pos1 - 1)
                fieldName = str.Substring(0, str.IndexOf("=") - 1).Trim
                itmValue = str.Substring(str.IndexOf("=") + 1).Replace("'", "").Trim

                ' MAX sorts descending and MIN ascending on the column inside the parentheses, so
                ' Limit(1) below yields the document with the largest or smallest value of that
                ' column.
                pos1 = UpdateCmd.IndexOf("MAX", pos)
                If pos1 > 0 Then
                    Direction = "MAX"
                    selVal = UpdateCmd.Substring(UpdateCmd.IndexOf("(", pos1) + 1)
                    selVal = selVal.Substring(0, selVal.IndexOf(")")).Trim
                    sortField = selVal
                    docSort = MongoDB.Driver.Builders(Of BsonDocument).Sort.Descending(sortField)
                Else
                    pos1 = UpdateCmd.IndexOf("MIN", pos)
                    If pos1 > 0 Then
                        Direction = "MIN"
                        selVal = UpdateCmd.Substring(UpdateCmd.IndexOf("(", pos1) + 1)
                        selVal = selVal.Substring(0, selVal.IndexOf(")")).Trim
                        sortField = selVal
                        docSort = MongoDB.Driver.Builders(Of BsonDocument).Sort.Ascending(sortField)
                    End If
                End If

                ' In this lookup the value is compared as a string, whereas the outer WHERE below
                ' compares an Int32.
                docFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonValue)(fieldName, itmValue)

                Me.DBTable = Me.mongoClientConnection.GetCollection(Of BsonDocument)(tableName)
                ' The lookup reads DBTableComplete; a result with no document makes queryRes(0)
                ' throw, which ends the update through the Catch.
                Dim queryRes As List(Of BsonDocument) = Me.mongoClientConnection.GetCollection(Of BsonDocument)(Me.DBTableComplete).Find(docFilter).Sort(docSort).Limit(1).ToList()

                Dim dt As DateTime = queryRes(0).GetValue(selVal, "")

                ' Swapping AND for And and then searching for And finds the first AND in the
                ' command; the field after it, up to =, is matched against the date just read, so
                ' ... WHERE (Id = '7') AND Ts = (SELECT MAX(Ts) ...) gives Ts.
                pos1 = UpdateCmd.Replace("AND", "And").IndexOf("And") + 3
                fieldName = UpdateCmd.Substring(pos1, UpdateCmd.IndexOf("=", pos1) - pos1).Trim

                ' This date match and the outer WHERE match are combined with And below, so the
                ' update reaches only the document holding that exact date.
                docFilterList.Add(MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonDateTime)(fieldName, New BsonDateTime(dt)))
            End If

            'Parse the WHERE clause
            tableName = UpdateCmd.Substring(UpdateCmd.IndexOf("UPDATE ") + 7)
            ' The table name sits between UPDATE and SET; for UPDATE T SET Count=5 it is T.
            tableName = tableName.Substring(0, tableName.IndexOf(" SET")).Trim
            str = UpdateCmd.Substring(UpdateCmd.IndexOf("SET ") + 4)
            ' Assignments are split on commas, so a value that itself contains a comma arrives as
            ' two pieces.
            Dim updList() As String = str.Substring(0, str.IndexOf(" WHERE")).Split(",")
            ' The outer WHERE is the first WHERE in the command; only the text up to its first
            ' closing parenthesis is kept, with the opening one removed.
            str = UpdateCmd.Substring(UpdateCmd.IndexOf("WHERE ") + 6)
            pos = str.IndexOf(")")
            If pos >= 0 Then
                str = str.Substring(0, str.IndexOf(")")).Replace("(", "").Trim
            End If
            ' The field name ends one character before =, so the clause needs a space before =: Id
            ' = 7 gives Id.
            fieldName = str.Substring(0, str.IndexOf("=") - 1).Trim
            str = str.Substring(str.IndexOf("=") + 1).Replace("'", "").Trim
            ' The WHERE value must convert to Int32; anything else throws and the update does not
            ' run.
            docFilterList.Add(MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonValue)(fieldName, Convert.ToInt32(str)))

            DBTable = Me.mongoClientConnection.GetCollection(Of BsonDocument)(tableName)

            'Parse Update List clause
            For Each updValue As String In updList
                'Save each update value into a list
                If updValue.IndexOf("=") > 0 Then
                    ' Only pieces with a field name before = get here; the name is the trimmed
                    ' text before =, and quotes are stripped from the value.
                    fieldName = updValue.Substring(0, updValue.IndexOf("=")).Trim
                    updValue = updValue.Substring(updValue.IndexOf("=") + 1).Replace("'", "").Trim
                    'Update String field
                    'Try Parse the value as a Date (check if it has spaces with White Space)
                    If updValue.IndexOf(" ") > 0 Then
                        ' A value containing a space is taken as a date and stored as a BSON date,
                        ' the form DeleteManyRecords compares.
                        updListFilter.Add(MongoDB.Driver.Builders(Of BsonDocument).Update.Set(Of BsonDateTime)(fieldName, New BsonDateTime(Convert.ToDateTime(updValue))))
                    Else
                        ' Every other value must convert to Int32, so text or decimal values throw
                        ' and nothing is updated.
                        updListFilter.Add(MongoDB.Driver.Builders(Of BsonDocument).Update.Set(Of BsonValue)(fieldName, Convert.ToInt32(updValue)))
                    End If
                End If
            Next

            ' All assignments go into one combined update, applied to the first document that
            ' matches every collected filter at once.
            updFilter = MongoDB.Driver.Builders(Of BsonDocument).Update.Combine(updListFilter)
            docFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(docFilterList)
            updResult = Me.mongoClientConnection.GetCollection(Of BsonDocument)(Me.DBTableComplete).UpdateOne(docFilter, updFilter)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "UpdateDocsUsingSQLCmd") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "UpdateDocsUsingSQLCmd")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            ' ModifiedCount is a Long and is converted to the Integer result.
            Return updResult.ModifiedCount

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "UpdateDocsUsingSQLCmd") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "UpdateDocsUsingSQLCmd", True)
                End If
            End SyncLock
        End Try
    End Function


    ''' <summary>
    ''' Turns the WHERE clause of a SQL statement into MongoDB JSON filter text rather than a driver
    ''' filter. Example: SELECT * FROM T WHERE a &gt; 5 ORDER BY a keeps a &gt; 5, splits it into a,
    ''' &gt; and 5, and builds {a : { $gt:5 } }. A later condition on the same field merges into the
    ''' same braces, so a &gt; 5 and a &lt; 9 gives {a : { $gt:5, $lt:9 } }; the and token itself
    ''' adds nothing. Returns Nothing without a WHERE, when a parenthesised token repeats, or after
    ''' an exception.
    ''' </summary>
    Public Function ParseForMongoDBQueryClause2(ByVal QueryString As String) As String
        Try
            Dim BsonQueryStr = "{"
            Dim fieldName As String = ""
            Dim fieldValue As String = ""
            Dim prevFieldName As String = ""
            Dim equation As String = ""
            Dim pos As Integer
            Dim pos1 As Integer
            Dim nextFieldVal As BsonValue = Nothing

            Dim dictFields As New Dictionary(Of String, String)
            Dim lstFields As String
            Dim ctrlChar As Char = Chr(6)

            'Get the where clause (only one MongoDB Collection at a time
            pos = QueryString.ToLower.IndexOf(" where ")
            ' The search above needs spaces on both sides of where, and the order by cut below
            ' needs a leading space too.
            If pos < 0 Then
                Return Nothing 'No query = not supported
            Else
                QueryString = QueryString.Substring(pos + 7)
            End If

            'Cut off the order by clause
            pos = QueryString.ToLower.IndexOf(" order by ")
            If pos > 0 Then
                QueryString = QueryString.Substring(0, pos)
            End If
            QueryString = QueryString.Replace("[", "").Replace("]", "")

            'Replace all whitespaces in values to avoid splits

            pos = QueryString.IndexOf("'")
            ' Each quoted value has its spaces swapped for ctrlChar so the Split on spaces keeps
            ' it as one token; the loop ends when no further quote follows.
            While pos > 0
                pos1 = QueryString.IndexOf("'", pos + 1)
                fieldValue = QueryString.Substring(pos, pos1 - pos)
                fieldName = fieldValue.Replace(" ", ctrlChar)
                QueryString = QueryString.Replace(fieldValue, fieldName)
                pos = QueryString.IndexOf("'", pos1 + 1)
            End While

            Dim lstStr() As String = QueryString.Split(" ")

            For pos = 0 To lstStr.GetLength(0) - 1
                'Replace every ctrlChar with a white space
                If Not fieldName.Equals("") Then
                    ' fieldName and fieldValue still hold the last quoted value from the loop
                    ' above, which is swapped back into each token before its quotes are stripped.
                    lstStr(pos) = lstStr(pos).Replace(fieldName, fieldValue).Replace("'", "")
                End If

                ' Tokens opening with ( are recorded by their text, and the same text appearing
                ' twice makes the whole parse return Nothing.
                If lstStr(pos).StartsWith("(") Then
                    lstFields = lstStr(pos).Replace("(", "")
                    If dictFields.ContainsKey(lstFields) Then
                        Return Nothing
                    Else
                        dictFields.Add(lstFields, "")
                    End If
                End If
            Next

            ' The loop stops one token before the end, since each operator takes its value from
            ' the token after it.
            For pos = 0 To lstStr.GetLength(0) - 2
                Select Case lstStr(pos)
                    Case Else
                        ' The neighbours of each token are read as a possible field and value; the
                        ' value is tried as a date first, then as a number, else it stays a
                        ' BsonString, so abc stays text and a token that Date.Parse rejects but
                        ' Double.Parse accepts, such as 5, becomes a BsonDouble.
                        If pos > 0 And pos < lstStr.GetLength(0) - 1 Then 'Modifed because the last parameter was dropped
                            prevFieldName = lstStr(pos - 1).Replace("(", "")
                            fieldName = lstStr(pos + 1).Replace(")", "")
                            nextFieldVal = fieldName.Replace(ctrlChar, " ")
                            Try
                                nextFieldVal = New BsonDateTime(Date.Parse(fieldName.Replace(ctrlChar, " ")))
                            Catch ex As Exception
                                Try
                                    nextFieldVal = Double.Parse(fieldName)
                                Catch ex1 As Exception
                                End Try
                            End Try

                        End If
                End Select

                Dim checkForCurrentVal As Boolean = False
                ' SQL operators and their MongoDB names both map to the lower-case operator name;
                ' any other token only serves as a neighbour for the reading above.
                Select Case lstStr(pos).ToLower
                    Case "="
                        lstStr(pos) = "eq"
                    Case "eq"
                        lstStr(pos) = "eq"
                    Case "!="
                        lstStr(pos) = "ne"
                    Case "ne"
                        lstStr(pos) = "ne"
                    Case ">"
                        lstStr(pos) = "gt"
                    Case "gt"
                        lstStr(pos) = "gt"
                    Case ">="
                        lstStr(pos) = "gte"
                    Case "gte"
                        lstStr(pos) = "gte"
                    Case "<"
                        lstStr(pos) = "lt"
                    Case "lt"
                        lstStr(pos) = "lt"
                    Case "<="
                        lstStr(pos) = "lte"
                    Case "lte"
                        lstStr(pos) = "lte"
                    Case "in"
                        lstStr(pos) = "in"
                    Case "or"
                        lstStr(pos) = "or"
                    Case Else
                        checkForCurrentVal = True
                End Select

                If Not checkForCurrentVal Then
                    ' When the previous operator was on the same field, the trailing ' }, ' is cut
                    ' off so this operator joins the same braces.
                    If prevFieldName = equation Then
                        BsonQueryStr = BsonQueryStr.Substring(0, BsonQueryStr.Length - 4)
                        BsonQueryStr = BsonQueryStr & ", $" & lstStr(pos) & ":"
                    Else
                        BsonQueryStr = BsonQueryStr & prevFieldName & " : { $" & lstStr(pos) & ":"
                    End If

                    ' For in, a value token such as (x,y has already lost its ) and becomes
                    ' ["x","y"].
                    If lstStr(pos) = "in" Then
                        BsonQueryStr = BsonQueryStr & nextFieldVal.ToString.Replace(",", """,""").Replace("(", "[""") & """] }, "
                    Else
                        ' Numbers, booleans and binary values are written bare, dates as
                        ' ISODate(...), and everything else in double quotes.
                        Select Case nextFieldVal.GetType
                            Case GetType(BsonDouble)
                                BsonQueryStr = BsonQueryStr & nextFieldVal.ToString & " }, "
                            Case GetType(BsonBinaryData)
                                BsonQueryStr = BsonQueryStr & nextFieldVal.ToString & " }, "
                            Case GetType(BsonBoolean)
                                BsonQueryStr = BsonQueryStr & nextFieldVal.ToString & " }, "
                            Case GetType(BsonDecimal128)
                                BsonQueryStr = BsonQueryStr & nextFieldVal.ToString & " }, "
                            Case GetType(BsonInt32)
                                BsonQueryStr = BsonQueryStr & nextFieldVal.ToString & " }, "
                            Case GetType(BsonInt64)
                                BsonQueryStr = BsonQueryStr & nextFieldVal.ToString & " }, "
                            Case GetType(BsonDateTime)
                                BsonQueryStr = BsonQueryStr & "ISODate(""" & nextFieldVal.ToString & """) }, "
                            Case Else
                                BsonQueryStr = BsonQueryStr & """" & nextFieldVal.ToString & """ }, "
                        End Select
                    End If
                    equation = prevFieldName

                End If
            Next
            ' Removes the last ', ' and closes the outer brace.
            BsonQueryStr = BsonQueryStr.Substring(0, BsonQueryStr.Length - 2)
            BsonQueryStr = BsonQueryStr & " }"

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return BsonQueryStr
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause", True)
                End If
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Builds a driver FilterDefinition from the WHERE clause of a SQL statement, tokenising it the
    ''' same way as ParseForMongoDBQueryClause2. Comparisons are joined strictly left to right
    ''' without precedence: a = 1 and b &gt; 2 or c &lt; 3 becomes Or(And(a = 1, b &gt; 2), c &lt;
    ''' 3). The return type is Object, and callers hold the result as a FilterDefinition. Returns
    ''' Nothing without a WHERE, when a parenthesised token repeats, or after an exception.
    ''' </summary>
    Public Function ParseForMongoDBQueryClause(ByVal QueryString As String)
        'Given a relationalDB SQL Where clause, create a MongoDB Filter string
        Try
            Dim DocFilter As FilterDefinition(Of BsonDocument) = Nothing
            Dim selectData As FilterDefinition(Of BsonDocument) = Nothing
            Dim fieldName As String = ""
            Dim fieldValue As String = ""
            Dim prevFieldName As String = ""
            Dim pos As Integer
            Dim pos1 As Integer
            Dim nextFieldVal As BsonValue = Nothing
            Dim AND_Relation As Boolean = False
            Dim OR_Relation As Boolean = False

            Dim dictFields As New Dictionary(Of String, String)
            Dim lstFields As String
            Dim ctrlChar As Char = Chr(6)

            'Get the where clause (only one MongoDB Collection at a time
            pos = QueryString.ToLower.IndexOf("where ")
            ' where and order by are found here without a leading space, so text that begins with
            ' WHERE, as DeleteDocsUsingSQLCmd passes it, still counts.
            If pos < 0 Then
                Return Nothing 'No query = not supported
            Else
                QueryString = QueryString.Substring(pos + 6)
            End If

            'Cut off the order by clause
            pos = QueryString.ToLower.IndexOf("order by ")
            If pos > 0 Then
                QueryString = QueryString.Substring(0, pos)
            End If
            QueryString = QueryString.Replace("[", "").Replace("]", "")

            'Replace all whitespaces in values to avoid splits

            pos = QueryString.IndexOf("'")
            While pos > 0
                pos1 = QueryString.IndexOf("'", pos + 1)
                fieldValue = QueryString.Substring(pos, pos1 - pos)
                fieldName = fieldValue.Replace(" ", ctrlChar)
                QueryString = QueryString.Replace(fieldValue, fieldName)
                pos = QueryString.IndexOf("'", pos1 + 1)
            End While

            Dim lstStr() As String = QueryString.Split(" ")

            For pos = 0 To lstStr.GetLength(0) - 1
                'Replace every ctrlChar with a white space
                If Not fieldName.Equals("") Then
                    lstStr(pos) = lstStr(pos).Replace(fieldName, fieldValue).Replace("'", "")
                End If

                If lstStr(pos).StartsWith("(") Then
                    lstFields = lstStr(pos).Replace("(", "")
                    If dictFields.ContainsKey(lstFields) Then
                        Return Nothing
                    Else
                        dictFields.Add(lstFields, "")
                    End If
                End If
            Next

            For pos = 0 To lstStr.GetLength(0) - 2
                Select Case lstStr(pos)
                    Case Else
                        ' Same value reading as in ParseForMongoDBQueryClause2: date first, then
                        ' number, else string.
                        If pos > 0 And pos < lstStr.GetLength(0) - 1 Then 'Modifed because the last parameter was dropped
                            prevFieldName = lstStr(pos - 1).Replace("(", "")
                            fieldName = lstStr(pos + 1).Replace(")", "")
                            nextFieldVal = fieldName.Replace(ctrlChar, " ")
                            Try
                                nextFieldVal = New BsonDateTime(Date.Parse(fieldName.Replace(ctrlChar, " ")))
                            Catch ex As Exception
                                Try
                                    nextFieldVal = Double.Parse(fieldName)
                                Catch ex1 As Exception
                                End Try
                            End Try
                        End If
                End Select

                ' Operators get the upper-case names BsonDocFilter expects, and and, And or AND
                ' all end up as AND, likewise for OR.
                Select Case lstStr(pos)
                    Case "="
                        lstStr(pos) = "EQ"
                    Case "!="
                        lstStr(pos) = "NE"
                    Case ">"
                        lstStr(pos) = "GT"
                    Case ">="
                        lstStr(pos) = "GTE"
                    Case "<"
                        lstStr(pos) = "LT"
                    Case "<="
                        lstStr(pos) = "LTE"
                    Case "And"
                        lstStr(pos) = "AND"
                    Case "and"
                        lstStr(pos) = "AND"
                    Case "Or"
                        lstStr(pos) = "OR"
                    Case "or"
                        lstStr(pos) = "OR"
                End Select

                ' An AND or OR flag left by the previous keyword combines the new comparison with
                ' the filter built so far and is then cleared; without a flag the new comparison
                ' replaces the filter.
                Select Case lstStr(pos)
                    Case "EQ"
                        If AND_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            AND_Relation = False
                        ElseIf OR_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Or(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            OR_Relation = False
                        Else
                            DocFilter = BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal)
                        End If
                    Case "NE"
                        If AND_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            AND_Relation = False
                        ElseIf OR_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Or(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            OR_Relation = False
                        Else
                            DocFilter = BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal)
                        End If
                    Case "GT"
                        If AND_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            AND_Relation = False
                        ElseIf OR_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Or(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            OR_Relation = False
                        Else
                            DocFilter = BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal)
                        End If
                    Case "GTE"
                        If AND_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            AND_Relation = False
                        ElseIf OR_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Or(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            OR_Relation = False
                        Else
                            DocFilter = BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal)
                        End If
                    Case "LT"
                        If AND_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            AND_Relation = False
                        ElseIf OR_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Or(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            OR_Relation = False
                        Else
                            DocFilter = BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal)
                        End If
                    Case "LTE"
                        If AND_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.And(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            AND_Relation = False
                        ElseIf OR_Relation Then
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Or(selectData, BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal))
                            OR_Relation = False
                        Else
                            DocFilter = BsonDocFilter(lstStr(pos), prevFieldName, nextFieldVal)
                        End If
                    Case "AND"
                        AND_Relation = True
                    Case "OR"
                        OR_Relation = True
                End Select

                ' selectData trails DocFilter by one token, so the next combination starts from
                ' everything built so far.
                selectData = DocFilter
            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return DocFilter
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBQueryClause", True)
                End If
            End SyncLock

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns an ORDER BY list into JSON sort text with every field ascending: ORDER BY a,b gives
    ''' {a:1,b:1}, and spaces after the commas stay inside the text. Returns Nothing without ORDER
    ''' BY and also after an exception.
    ''' </summary>
    Public Function ParseForMongoDBOrderByClause(ByVal QueryString As String) As String
        'Given a relationalDB SQL Order By clause, create a MongoDB Filter string
        Try
            Dim BsonQueryStr = "{"
            Dim pos As Integer

            QueryString = QueryString.Replace("[", "").Replace("]", "")
            'Cut off order by
            pos = QueryString.ToLower.IndexOf("order by ")
            If pos < 0 Then
                Return Nothing
            Else
                QueryString = QueryString.Substring(pos + 9)
            End If

            Dim tmpLst() As String = QueryString.Split(",")
            For pos = 0 To tmpLst.GetLength(0) - 1
                BsonQueryStr = BsonQueryStr & tmpLst(pos) & ":1,"
            Next

            ' Drops the final comma before closing the brace.
            BsonQueryStr = BsonQueryStr.Substring(0, BsonQueryStr.Length - 1) & "}"

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBOrderByClause") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBOrderByClause")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return BsonQueryStr

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBOrderByClause") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "ParseForMongoDBOrderByClause", True)
                End If
            End SyncLock

        End Try

    End Function

    ''' <summary>
    ''' Builds one comparison filter, choosing the generic type from the runtime type of FieldVal,
    ''' so BsonDouble 5 is compared as a BsonDouble. An evaluator other than the six names, or a
    ''' value type not listed such as BsonNull, leaves the result Nothing; a Nothing FieldVal throws
    ''' on GetType, is logged, and also gives Nothing. evaluator and FieldName are ByRef but only
    ''' read.
    ''' </summary>
    Public Function BsonDocFilter(ByRef evaluator As String, ByRef FieldName As String, ByVal FieldVal As Object) As FilterDefinition(Of BsonDocument)
        Try
            Dim DocFilter As FilterDefinition(Of BsonDocument) = Nothing
            Select Case evaluator
                Case "EQ"
                    Select Case FieldVal.GetType
                        Case GetType(BsonDouble)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonDouble)(FieldName, CType(FieldVal, BsonDouble))
                        Case GetType(BsonString)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonString)(FieldName, CType(FieldVal, BsonString))
                        Case GetType(BsonBinaryData)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonBinaryData)(FieldName, CType(FieldVal, BsonBinaryData))
                        Case GetType(BsonBoolean)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonBoolean)(FieldName, CType(FieldVal, BsonBoolean))
                        Case GetType(BsonDateTime)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonDateTime)(FieldName, CType(FieldVal, BsonDateTime))
                        Case GetType(BsonDecimal128)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonDecimal128)(FieldName, CType(FieldVal, BsonDecimal128))
                        Case GetType(BsonInt32)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonInt32)(FieldName, CType(FieldVal, BsonInt32))
                        Case GetType(BsonInt64)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonInt64)(FieldName, CType(FieldVal, BsonInt64))
                        Case GetType(BsonTimestamp)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Eq(Of BsonTimestamp)(FieldName, CType(FieldVal, BsonTimestamp))
                    End Select
                Case "NE"
                    Select Case FieldVal.GetType
                        Case GetType(BsonDouble)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonDouble)(FieldName, CType(FieldVal, BsonDouble))
                        Case GetType(BsonString)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonString)(FieldName, CType(FieldVal, BsonString))
                        Case GetType(BsonBinaryData)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonBinaryData)(FieldName, CType(FieldVal, BsonBinaryData))
                        Case GetType(BsonBoolean)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonBoolean)(FieldName, CType(FieldVal, BsonBoolean))
                        Case GetType(BsonDateTime)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonDateTime)(FieldName, CType(FieldVal, BsonDateTime))
                        Case GetType(BsonDecimal128)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonDecimal128)(FieldName, CType(FieldVal, BsonDecimal128))
                        Case GetType(BsonInt32)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonInt32)(FieldName, CType(FieldVal, BsonInt32))
                        Case GetType(BsonInt64)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonInt64)(FieldName, CType(FieldVal, BsonInt64))
                        Case GetType(BsonTimestamp)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Ne(Of BsonTimestamp)(FieldName, CType(FieldVal, BsonTimestamp))
                    End Select
                Case "GT"
                    Select Case FieldVal.GetType

                        Case GetType(BsonDouble)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonDouble)(FieldName, CType(FieldVal, BsonDouble))
                        Case GetType(BsonString)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonString)(FieldName, CType(FieldVal, BsonString))
                        Case GetType(BsonBinaryData)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonBinaryData)(FieldName, CType(FieldVal, BsonBinaryData))
                        Case GetType(BsonBoolean)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonBoolean)(FieldName, CType(FieldVal, BsonBoolean))
                        Case GetType(BsonDateTime)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonDateTime)(FieldName, CType(FieldVal, BsonDateTime))
                        Case GetType(BsonDecimal128)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonDecimal128)(FieldName, CType(FieldVal, BsonDecimal128))
                        Case GetType(BsonInt32)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonInt32)(FieldName, CType(FieldVal, BsonInt32))
                        Case GetType(BsonInt64)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonInt64)(FieldName, CType(FieldVal, BsonInt64))
                        Case GetType(BsonTimestamp)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gt(Of BsonTimestamp)(FieldName, CType(FieldVal, BsonTimestamp))
                    End Select

                Case "GTE"
                    Select Case FieldVal.GetType
                        Case GetType(BsonDouble)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonDouble)(FieldName, CType(FieldVal, BsonDouble))
                        Case GetType(BsonString)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonString)(FieldName, CType(FieldVal, BsonString))
                        Case GetType(BsonBinaryData)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonBinaryData)(FieldName, CType(FieldVal, BsonBinaryData))
                        Case GetType(BsonBoolean)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonBoolean)(FieldName, CType(FieldVal, BsonBoolean))
                        Case GetType(BsonDateTime)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonDateTime)(FieldName, CType(FieldVal, BsonDateTime))
                        Case GetType(BsonDecimal128)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonDecimal128)(FieldName, CType(FieldVal, BsonDecimal128))
                        Case GetType(BsonInt32)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonInt32)(FieldName, CType(FieldVal, BsonInt32))
                        Case GetType(BsonInt64)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonInt64)(FieldName, CType(FieldVal, BsonInt64))
                        Case GetType(BsonTimestamp)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Gte(Of BsonTimestamp)(FieldName, CType(FieldVal, BsonTimestamp))
                    End Select
                Case "LT"
                    Select Case FieldVal.GetType

                        Case GetType(BsonDouble)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonDouble)(FieldName, CType(FieldVal, BsonDouble))
                        Case GetType(BsonString)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonString)(FieldName, CType(FieldVal, BsonString))
                        Case GetType(BsonBinaryData)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonBinaryData)(FieldName, CType(FieldVal, BsonBinaryData))
                        Case GetType(BsonBoolean)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonBoolean)(FieldName, CType(FieldVal, BsonBoolean))
                        Case GetType(BsonDateTime)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonDateTime)(FieldName, CType(FieldVal, BsonDateTime))
                        Case GetType(BsonDecimal128)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonDecimal128)(FieldName, CType(FieldVal, BsonDecimal128))
                        Case GetType(BsonInt32)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonInt32)(FieldName, CType(FieldVal, BsonInt32))
                        Case GetType(BsonInt64)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonInt64)(FieldName, CType(FieldVal, BsonInt64))
                        Case GetType(BsonTimestamp)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lt(Of BsonTimestamp)(FieldName, CType(FieldVal, BsonTimestamp))
                    End Select

                Case "LTE"
                    Select Case FieldVal.GetType
                        Case GetType(BsonDouble)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonDouble)(FieldName, CType(FieldVal, BsonDouble))
                        Case GetType(BsonString)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonString)(FieldName, CType(FieldVal, BsonString))
                        Case GetType(BsonBinaryData)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonBinaryData)(FieldName, CType(FieldVal, BsonBinaryData))
                        Case GetType(BsonBoolean)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonBoolean)(FieldName, CType(FieldVal, BsonBoolean))
                        Case GetType(BsonDateTime)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonDateTime)(FieldName, CType(FieldVal, BsonDateTime))
                        Case GetType(BsonDecimal128)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonDecimal128)(FieldName, CType(FieldVal, BsonDecimal128))
                        Case GetType(BsonInt32)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonInt32)(FieldName, CType(FieldVal, BsonInt32))
                        Case GetType(BsonInt64)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonInt64)(FieldName, CType(FieldVal, BsonInt64))
                        Case GetType(BsonTimestamp)
                            DocFilter = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonTimestamp)(FieldName, CType(FieldVal, BsonTimestamp))
                    End Select
            End Select
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "BsonDocFilter") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "BsonDocFilter")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return DocFilter
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If

            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "BsonDocFilter") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "BsonDocFilter", True)
                End If
            End SyncLock

            Return Nothing
        End Try
    End Function

#Region "Overrides"
    ''' <summary>
    ''' Reports whether the first document of the given collection has a field named columnName.
    ''' Table must be an IMongoCollection(Of BsonDocument), such as OpenCollection returns; any
    ''' other type fails the CType, is logged and gives False. An empty collection gives False, and
    ''' the name check is case-sensitive, so Ts does not match ts.
    ''' </summary>
    Public Overrides Function IsColumnInTable(ByVal Table As Object, ByVal columnName As String) As Boolean
        Try
            Dim TableCollection As IMongoCollection(Of BsonDocument) = CType(Table, IMongoCollection(Of BsonDocument))

            Dim TableFilter As FilterDefinition(Of BsonDocument) = FilterDefinition(Of BsonDocument).Empty
            Dim tableOptions As New FindOptions()
            ' A batch size of 1 keeps the first fetch to a single document, the only one
            ' inspected.
            tableOptions.BatchSize = 1
            tableOptions.NoCursorTimeout = False
            Dim colRes As IAsyncCursor(Of BsonDocument) = TableCollection.Find(TableFilter, tableOptions).ToCursor()

            Dim hasDoc As Boolean = colRes.MoveNext()


            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            ' Current is the first batch and First takes its first document; hasDoc is tested
            ' first because Current holds nothing usable before a successful MoveNext.
            Return hasDoc AndAlso colRes.Current.First().Contains(columnName)

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "IsColumnInTable", True)
                End If
            End SyncLock
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Drops IndexName from the DBTableComplete collection only if the listing shows an index with
    ''' that exact name, so asking to drop an absent index does nothing.
    ''' </summary>
    Public Overrides Sub DropIndex(ByVal IndexName As String)
        'drops the index from the collection
        Try
            Dim ix As List(Of BsonDocument) = mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).Indexes.List.ToList
            Dim indexExists As Boolean = False

            For Each ix1 As BsonDocument In ix
                If ix1.GetElement("name").Value.ToString.Equals(IndexName) Then
                    indexExists = True
                End If
            Next

            If Not indexExists Then
                ' The early return also skips the OK logging below, so a recorded DropIndex error
                ' stays until a real drop succeeds.
                Return
            End If

            mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).Indexes.DropOne(IndexName)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DropIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DropIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DropIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DropIndex", True)
                End If
            End SyncLock
        End Try
    End Sub


    ''' <summary>
    ''' Creates an index on DBTableComplete from Keys, JSON index text such as {Ts:1, Tag:1}, under
    ''' IndexName, unique when Unique is True.
    ''' </summary>
    Public Overrides Sub CreateIndex(ByVal IndexName As String, ByVal Unique As Boolean, ByVal Keys As String)
        Dim ixOptions As New CreateIndexOptions() With {.Name = IndexName, .Unique = Unique}
        'Save the new record
        Try
            mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).Indexes.CreateOne(Keys, ixOptions)


            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateIndex") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "CreateIndex")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "CreateIndex") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "CreateIndex", True)
                End If
            End SyncLock

        End Try
    End Sub

    ''' <summary>
    ''' Deletes the first document matching Query, a JSON filter such as {Id:7}, and returns 0 or 1;
    ''' after an exception the result is 0.
    ''' </summary>
    Public Overrides Function DeleteRecord(ByVal Query As String) As Integer
        'Purges a record from the DBase with the given Query.
        Try
            Dim delCol As New BsonDocument
            Dim delRes As DeleteResult = Nothing

            ' Parsing the query here makes malformed JSON throw before any delete is sent to the
            ' server.
            delCol.AddRange(BsonDocument.Parse(Query))
            delRes = mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).DeleteOne(Query)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DeleteRecord")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock

            Return delRes.DeletedCount

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteRecord", True)
                End If
            End SyncLock

        End Try
    End Function

    ''' <summary>
    ''' Deletes every document in DBTableComplete whose Field holds a BSON date at or before
    ''' DateTime, the form InsertRecord stores for DateTimeData. MongoDB compares values within the
    ''' same BSON type, so documents holding that field as text are not matched. After an exception
    ''' the result is 0.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(ByVal Field As String, ByVal DateTime As DateTime) As Integer

        'Delete all Records from Field <= DateTime
        Try
            Dim delRes As DeleteResult = Nothing
            'Create the delete command
            Dim DocFilter As FilterDefinition(Of BsonDocument) = MongoDB.Driver.Builders(Of BsonDocument).Filter.Lte(Of BsonDateTime)(Field, New BsonDateTime(DateTime))

            delRes = mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).DeleteMany(DocFilter)
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock

            Return delRes.DeletedCount

        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DeleteManyRecords", True)
                End If
            End SyncLock

        End Try
    End Function

    ''' <summary>
    ''' Builds one document from the columns and inserts it. DateTimeData is stored as a BSON date,
    ''' which the date filters of DeleteManyRecords and UpdateDocsUsingSQLCmd compare, and a Nothing
    ''' value there becomes DateTime.MinValue. Booleans are stored as the strings "True" or "False". Text types with a
    ''' Nothing value throw, and nothing is inserted. After an exception the result is False.
    ''' </summary>
    Public Overrides Function InsertRecord(ByVal Record As List(Of TableColumn)) As Boolean
        Try
            'Insert a record
            Dim RecCol As New BsonDocument

            ' Fields are added in list order; a repeated column name makes BsonDocument.Add throw,
            ' so nothing is inserted.
            For Each rec In Record
                Select Case rec.Type
                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                        RecCol.Add(rec.Name, New BsonDateTime(Convert.ToDateTime(rec.Value)))
                    Case ClassOASProperties.DataTypeDBTypes.StringData
                        RecCol.Add(rec.Name, New BsonString(rec.Value.ToString))
                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                        RecCol.Add(rec.Name, New BsonString(rec.Value.ToString))
                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                        RecCol.Add(rec.Name, New BsonString(rec.Value.ToString))
                    Case ClassOASProperties.DataTypeDBTypes.NChar
                        RecCol.Add(rec.Name, New BsonString(rec.Value.ToString))
                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                        If Not rec.Value Is Nothing Then
                            RecCol.Add(rec.Name, New BsonString(rec.Value.ToString))
                        End If
                    ' Other types are turned into text and parsed as one JSON value, so an Integer
                    ' 42 becomes BsonInt32 42; a Nothing value leaves the field out, as for
                    ' booleans.
                    Case Else
                        If Not rec.Value Is Nothing Then
                            RecCol.Add(rec.Name, ParseSingleJsonValue(rec.Value.ToString))
                        End If
                End Select
            Next

            'Save the new record
            mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).InsertOne(RecCol)


            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertRecord")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertRecord") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertRecord", True)
                End If
            End SyncLock
        End Try
    End Function

    ''' <summary>
    ''' Inserts one document per entry of Values, pairing values with Columns by position, and sends
    ''' all of them in a single InsertMany call. DateTime columns become BSON dates; other values go
    ''' through ConvertValueToString, lose its last two characters and are parsed with
    ''' ParseSingleJsonValue. A row longer than Columns throws, and the method returns False with
    ''' the message kept in Last_InsertManyRecords_Error.
    ''' </summary>
    Public Overrides Function InsertManyRecords(ByVal Columns As List(Of TableColumn), ByVal Values As List(Of List(Of Object))) As Boolean
        'Save a list of Many Records
        'Do not overwrite - just add the records
        Try
            Dim recLst As New List(Of BsonDocument)
            Dim pos As Integer

            For Each RecordValue In Values
                Dim RecCol As New BsonDocument
                pos = 0

                For Each ItemValue In RecordValue
                    ' A Nothing value still advances pos, so the following values stay under their
                    ' own columns while this field is left out of the document.
                    If ItemValue Is Nothing Then
                        pos = pos + 1
                    Else
                        Dim ValueStr As New StringBuilder
                        ValueStr.Append(ConvertValueToString(Columns(pos).Type, ItemValue))
                        ' Remove the trailing comma and whitespace
                        ValueStr.Remove(ValueStr.Length - 2, 2)
                        ' The DateTime test comes first, so a date column never goes through the
                        ' JSON parse.
                        RecCol.Add(Columns(pos).Name, If(Columns(pos).Type = ClassOASProperties.DataTypeDBTypes.DateTimeData, New BsonDateTime(Convert.ToDateTime(ItemValue)), ParseSingleJsonValue(ValueStr.ToString)))
                        pos = pos + 1
                    End If
                Next

                'Save the new record
                recLst.Add(RecCol)
            Next
            mongoClientConnection.GetCollection(Of BsonDocument)(DBTableComplete).InsertMany(recLst)

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords")
                    OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If (OASLogs.m_LogTransactionsAlarmLog = True) OrElse (OASLogs.m_LogTransactionsDataLog = True AndAlso (OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message)
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords", True)
                End If
            End SyncLock
            ' The message is kept for callers, since the Boolean result alone cannot tell why the
            ' batch failed.
            Last_InsertManyRecords_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Points DBTable at TableName and counts all of its documents on the server.
    ''' </summary>
    Public Overrides Function RowCount(ByVal TableName As String) As Integer
        'Connect to collection

        DBTable = Me.mongoClientConnection.GetCollection(Of BsonDocument)(TableName)

        ' CountDocuments returns a Long converted to Integer; a count above Integer.MaxValue
        ' throws OverflowException, and with no Try here it goes to the caller.
        Return DBTable.CountDocuments("{}")

    End Function

    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassOASProperties.DataTypeDBTypes, String)
        ' The map is built once and cached in DBtypeProvider; a map already present is returned
        ' unchanged.
        If Me.DBtypeProvider Is Nothing Then
            Me.DBtypeProvider = New Dictionary(Of ClassOASProperties.DataTypeDBTypes, String)
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.DoubleFloatData) = "double"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.BooleanData) = "boolean"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.IntegerData) = "int"
            ' StringData, NChar, NVarchar and Varchar all map to text, so the reverse lookup in
            ' GetDBFieldName cannot tell them apart.
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.StringData) = "text"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.DateTimeData) = "timestamp"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.SingleFloatData) = "float"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.LongInteger) = "bigint"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.SByteInteger) = "tinyint"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.NChar) = "text"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.NVarchar) = "text"
            Me.DBtypeProvider.Item(ClassOASProperties.DataTypeDBTypes.Varchar) = "text"
        End If
        Return Me.DBtypeProvider
    End Function

    Public Overrides Function GetDBFieldType(ByVal DBFieldType As ClassOASProperties.DataTypeDBTypes) As String
        ' A type missing from the map throws KeyNotFoundException.
        Return (Me.GetDotNetToDBField()(DBFieldType))
    End Function

    Public Overrides Function GetDBFieldName(ByVal DBFieldName As String) As ClassOASProperties.DataTypeDBTypes
        ' Returns the key of the first entry whose name equals DBFieldName exactly; for text that
        ' is whichever of the four text types the dictionary enumerates first, and an unknown name
        ' makes First throw InvalidOperationException.
        Return (Me.GetDotNetToDBField().First(Function(x) x.Value.Equals(DBFieldName)).Key)
    End Function
#End Region


End Class
