' Reads one batch of alarm history from a configured database and hands it back as a flat object
' array. The constructor unpacks a positional request array, maps the provider enumeration, gets a
' connection object and, unless CSV reading is requested, calls InitResultsArray and then
' StartDBConn. StartDBConn runs OpenComplete synchronously. OpenComplete connects, builds an
' SQL-style query or a provider-specific read, and can filter and sort rows in memory through
' FilterAndSortHere. It then appends each row's column values after a six-slot header in
' m_ResultArrayList and copies the list into m_ResultData. Callers poll DataReady, read ResultData
' and call Done, which raises OkToDelete.
Option Strict Off

Imports System.Threading
Imports System.Globalization
Imports MongoDB.Bson
Imports MongoDB.Driver

''' <summary>
''' Each instance serves one request: all parsing, querying and result building happen inside the
''' constructor. The properties only expose the state that the constructor left behind.
''' </summary>
Friend Class ClassReadAlarmDB_45
    Inherits ClassEnumerations_45

    Private m_ConnectionString As String
    Private m_Name As String
    Private m_AlarmInstanceGUID As String
    ''' <summary>
    ''' When true, the constructor stops after parsing and marks the data ready without building a
    ''' header or querying anything.
    ''' </summary>
    Private m_ReadFromCSV As Boolean = False
    Private m_PathForCSVFileName As String = ""
    Private m_CSVFileName As String
    Private m_ReadFromDB As Boolean = False
    ''' <summary>
    ''' Starts as the value from the request array and is then adjusted twice in the constructor:
    ''' values above 12 are shifted up by one, and InfluxDB becomes InfluxDBv2 when
    ''' m_InfluxDBVersion is "V2".
    ''' </summary>
    Private m_DBProvider As ClassEnumerations_45.DBProviderTypes_45
    ''' <summary>
    ''' StartDBConn rewrites "(local)" to "localhost" before connecting, so the DBServerName
    ''' property reports the rewritten value afterwards.
    ''' </summary>
    Private m_DBServerName As String = "(local)"
    Private m_MongoDBSrv As Boolean = False
    Private m_EnableSSL As Boolean = False

    ''' <summary>
    ''' These provider-specific settings keep their defaults unless the request array is long enough
    ''' to carry the whole ten-item block read in the constructor.
    ''' </summary>
    Private m_InfluxDBVersion As String = "V1"
    Private m_InfluxDBUrl As String = ""
    Private m_InfluxDBToken As String = ""
    Private m_InfluxDBBucket As String = ""
    Private m_InfluxDBOrg As String = ""
    Private m_Url As String = ""
    Private m_SecretKey As String = ""
    Private m_Cluster As String = ""
    Private m_AccessKey As String = ""
    Private m_AmazonRegion As String = ""
    Private m_SSLCertificate As String = ""
    Private m_SSLKey As String = ""

    Private m_DatabaseName As String 'Name of database
    Private m_TableName As String 'Name of table within database
    ''' <summary>
    ''' The older enumeration, derived from m_DBProvider by the Select Case in the constructor. It
    ''' is used for table-name cleaning and the SQLite UTC conversion. It keeps SQLServer when no
    ''' case matches.
    ''' </summary>
    Private m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer

    ''' <summary>
    ''' Provider-specific cleaned table name. It is used in every FROM clause and handed to the
    ''' connection as DBTableComplete.
    ''' </summary>
    Private m_TableNameComplete As String
    Private m_CleanTableName As String

    ''' <summary>
    ''' Stays 0 unless the request layout version in item 0 is at least 4.
    ''' </summary>
    Private m_localPort As Integer = 0

    Private m_UseWinNTAuthentication As Boolean = True
    Private m_DBUserName As String 'Username - only used when not using Windows NT security
    Private m_DBPassword As String 'Password - only used when not using Windows NT security

    Private m_StartDateTime As DateTime 'DateTime in the past to start reading from
    Private m_EndDateTime As DateTime 'DateTime to end read.  May be in the past or future
    ''' <summary>
    ''' OpenComplete appends this text verbatim after "FROM table". The exact uppercase prefix
    ''' "WHERE TheDateAndTimeFieldName" is first rewritten to the provider's date column name.
    ''' </summary>
    Private m_QueryString As String 'String containing query/where clauses replacing StartDateTime and EndDateTime.  Must begin with "Where"
    Private m_UseQueryString As Boolean

    ''' <summary>
    ''' The filter fields are only filled for date-range requests with request version 2 or later
    ''' and a true flag in item 27; otherwise they keep their defaults.
    ''' </summary>
    Private m_UseFilters As Boolean
    Private m_FilterAlarmGroups() As String
    Private m_FilterMinPriority As Integer
    Private m_FilterMaxPriority As Integer
    Private m_FilterAlarmTypes() As String
    Private m_FilterIncludeActive As Boolean
    Private m_FilterIncludeActiveAcked As Boolean
    Private m_FilterIncludeNotActive As Boolean
    Private m_FilterIncludeNotActiveAcked As Boolean

    ''' <summary>
    ''' Once the row counter passes this value, OpenComplete appends a synthetic
    ''' "MaxRecordsExceeded" record and stops reading.
    ''' </summary>
    Private m_MaxNumberOfRecords As Integer = Int32.MaxValue 'Maximum number of records to read.  Defaults to large number
    ''' <summary>
    ''' When nonzero, OpenComplete subtracts this many hours from the three date columns of every
    ''' row.
    ''' </summary>
    Private m_TimeOffset As Integer = 0 'Offset in hours between UTC and local time of the originating system

    Private m_NumberOfHeaderRows As Integer = 6 'Number of header rows
    ''' <summary>
    ''' Overwritten in the constructor from the request version: 20 for 6 and up, 18 for 5, 14 for 1
    ''' to 4. It keeps 13 for version 0.
    ''' </summary>
    Private m_NumberOfAlarmFields As Integer = 13 'Number of fields expected back from SQLServer
    ''' <summary>
    ''' m_ResultData starts empty, becomes the six-slot header in InitResultsArray, and is finally
    ''' replaced by a copy of m_ResultArrayList. The list collects the header followed by every
    ''' row's values.
    ''' </summary>
    Private m_ResultData() As Object = New Object() {} 'Values to be passed back to the client
    Private m_ResultArrayList As New List(Of Object)
    ''' <summary>
    ''' Echoed back unchanged in header slot 1 of the result.
    ''' </summary>
    Private m_MatchingIndex As Integer = -1

    ''' <summary>
    ''' m_DataReady and m_OkToDelete form a simple handshake with the owner: the first means results
    ''' can be read, the second is raised only by Done.
    ''' </summary>
    Private m_OkToDelete As Boolean = False
    Private m_DataReady As Boolean = False

    ''' <summary>
    ''' Obtained from ClassCommon_45.SetProvider by provider name. It is reused while
    ''' m_LastSetProvider still matches the current provider's name.
    ''' </summary>
    Private localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45 = Nothing 'General database connection
    Private m_LastSetProvider As String = ""
    ''' <summary>
    ''' QueryDefinition and SortDefinition hold the MongoDB query and sort text parsed from
    ''' sExecuteString when a query string is used.
    ''' </summary>
    Private QueryDefinition As String = Nothing
    Private SortDefinition As String
    ''' <summary>
    ''' Request version from item 18 or 17. It controls filter parsing, the selected columns, the
    ''' header version slot and the extra per-row values.
    ''' </summary>
    Private m_VersionNumber As Integer = 0
    ''' <summary>
    ''' Set when the current culture is fr-CA; OpenComplete then switches the thread culture to
    ''' en-CA before formatting dates.
    ''' </summary>
    Private m_ForceToenCA As Boolean

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property AlarmInstanceGUID() As String
        Get
            Return m_AlarmInstanceGUID
        End Get
    End Property

    Public ReadOnly Property ReadFromCSV() As Boolean
        Get
            Return m_ReadFromCSV
        End Get
    End Property

    Public ReadOnly Property PathForCSVFileName() As String
        Get
            Return m_PathForCSVFileName
        End Get
    End Property

    Public ReadOnly Property CSVFileName() As String
        Get
            Return m_CSVFileName
        End Get
    End Property

    Public ReadOnly Property ReadFromDB() As Boolean
        Get
            Return m_ReadFromDB
        End Get
    End Property

    Public ReadOnly Property DBProvider() As ClassEnumerations_45.DBProviderTypes_45
        Get
            Return m_DBProvider
        End Get
    End Property

    Public ReadOnly Property DBServerName() As String
        Get
            Return m_DBServerName
        End Get
    End Property

    Public ReadOnly Property DatabaseName() As String
        Get
            Return m_DatabaseName
        End Get
    End Property

    Public ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    Public ReadOnly Property UseWinNTAuthentication() As Boolean
        Get
            Return m_UseWinNTAuthentication
        End Get
    End Property

    Public ReadOnly Property DBUserName() As String
        Get
            Return m_DBUserName
        End Get
    End Property

    Public ReadOnly Property DBPassword() As String
        Get
            Return m_DBPassword
        End Get
    End Property

    Public ReadOnly Property MatchingIndex() As Integer
        Get
            Return m_MatchingIndex
        End Get
    End Property

    ''' <summary>
    ''' Becomes true after a CSV request, after a failed connection, or after the read finishes. It
    ''' stays false when the constructor exits early or one of its outer catch blocks runs.
    ''' </summary>
    Public ReadOnly Property DataReady() As Boolean
        Get
            Return m_DataReady
        End Get
    End Property

    Public ReadOnly Property OkToDelete() As Boolean
        Get
            Return m_OkToDelete
        End Get
    End Property

    ''' <summary>
    ''' Six header values followed by each row's values in the order of the selected columns.
    ''' </summary>
    Public ReadOnly Property ResultData() As Object()
        Get
            Return m_ResultData
        End Get
    End Property

    ''' <summary>
    ''' The request array is positional. Item 0 is the layout version, item 1 the query type (1
    ''' means a date range, anything else a query string) and items 2 to 15 common settings. Later
    ''' positions depend on the query type. Too-short arrays make the constructor return with
    ''' DataReady still false.
    ''' </summary>
    Public Sub New(ByVal ArrayOfItems() As Object)
        Dim ii As Integer
        Dim iQueryType As Integer

        Try
            If ArrayOfItems Is Nothing Then Exit Sub
            If ArrayOfItems.GetLength(0) < 18 Then Exit Sub
            ' Only the layout-version check for the local port uses ii; the existing comment
            ' records the value seen before.
            ii = CInt(ArrayOfItems(0))  'At last check the version number was 4
            iQueryType = CInt(ArrayOfItems(1))
            If iQueryType = 1 Then
                ' A date-range request reads its version from item 18, so it needs at least 19
                ' items.
                If ArrayOfItems.GetLength(0) < 19 Then Exit Sub
            End If

            'If required, force canadian french to canadian english influence number formatting
            If Thread.CurrentThread.CurrentCulture.Name = "fr-CA" Then
                ' Used in OpenComplete, which switches the thread culture to en-CA so numbers and
                ' dates format the way the query text expects.
                m_ForceToenCA = True
            End If

            ' Items 2 to 15 are converted with CStr, CBool and CInt under Option Strict Off; a
            ' value that cannot convert throws into the outer catch.
            m_Name = CStr(ArrayOfItems(2))
            m_AlarmInstanceGUID = CStr(ArrayOfItems(3))
            m_ReadFromCSV = CBool(ArrayOfItems(4))
            m_PathForCSVFileName = CStr(ArrayOfItems(5))
            m_CSVFileName = CStr(ArrayOfItems(6))
            m_ReadFromDB = CBool(ArrayOfItems(7))
            m_DBProvider = CType(ArrayOfItems(8), DBProviderTypes_45)
            m_DBServerName = CStr(ArrayOfItems(9))
            m_DatabaseName = CStr(ArrayOfItems(10))
            m_TableName = CStr(ArrayOfItems(11))
            m_UseWinNTAuthentication = CBool(ArrayOfItems(12))
            m_DBUserName = CStr(ArrayOfItems(13))
            m_DBPassword = CStr(ArrayOfItems(14))
            m_MatchingIndex = CInt(ArrayOfItems(15))

            ' Any provider value above 12 is moved up by one before the comparisons below, so a
            ' request value of 13 is handled as enumeration value 14.
            If CInt(m_DBProvider) > 12 Then
                m_DBProvider += 1
            End If

            ' The optional ten-item block starts at 42 for date-range requests and at 32
            ' otherwise. It is read only when the array holds at least 52 or 42 items, so a
            ' partial block leaves every default in place.
            Dim iSecretPos As Integer = If(iQueryType = 1, 42, 32)
            If ArrayOfItems.GetLength(0) > iSecretPos + 9 Then
                m_InfluxDBVersion = CStr(ArrayOfItems(iSecretPos))
                m_InfluxDBUrl = CStr(ArrayOfItems(iSecretPos + 1))
                m_InfluxDBToken = CStr(ArrayOfItems(iSecretPos + 2))
                m_InfluxDBBucket = CStr(ArrayOfItems(iSecretPos + 3))
                m_InfluxDBOrg = CStr(ArrayOfItems(iSecretPos + 4))
                m_Url = CStr(ArrayOfItems(iSecretPos + 5))
                m_SecretKey = CStr(ArrayOfItems(iSecretPos + 6))
                m_Cluster = CStr(ArrayOfItems(iSecretPos + 7))
                m_AccessKey = CStr(ArrayOfItems(iSecretPos + 8))
                m_AmazonRegion = CStr(ArrayOfItems(iSecretPos + 9))
            End If
            ' Runs after the block above because the "V2" test depends on m_InfluxDBVersion having
            ' been read from the request.
            If m_DBProvider = DBProviderTypes_45.InfluxDB Then
                If m_InfluxDBVersion = "V2" Then m_DBProvider = DBProviderTypes_45.InfluxDBv2
            End If
            'Translate 4.5.x Enumebers for Database Provider to 4.0.x Enumerations
            Select Case m_DBProvider
                ' InfluxDB and InfluxDBv2 both map to the older InfluxDB value; providers with no
                ' case leave the SQLServer default.
                Case DBProviderTypes_45.InfluxDBv2
                    m_DataLogProviderType = DBProviderTypes.InfluxDB
                Case DBProviderTypes_45.Firebase
                    m_DataLogProviderType = DBProviderTypes.Firebase
                Case DBProviderTypes_45.Redshift
                    m_DataLogProviderType = DBProviderTypes.Redshift
                Case DBProviderTypes_45.MSMQ
                    m_DataLogProviderType = DBProviderTypes.MSMQ
                Case DBProviderTypes_45.SQLServerDesktop_MDSE
                    m_DataLogProviderType = DBProviderTypes.SQLServerDesktop_MDSE
                Case DBProviderTypes_45.SQLServer
                    m_DataLogProviderType = DBProviderTypes.SQLServer
                Case DBProviderTypes_45.MSAccess
                    m_DataLogProviderType = DBProviderTypes.MSAccess
                Case DBProviderTypes_45.Oracle
                    m_DataLogProviderType = DBProviderTypes.Oracle
                Case DBProviderTypes_45.ODBC
                    m_DataLogProviderType = DBProviderTypes.ODBC
                Case DBProviderTypes_45.mySQL
                    m_DataLogProviderType = DBProviderTypes.mySQL
                Case DBProviderTypes_45.MongoDB
                    m_DataLogProviderType = DBProviderTypes.MongoDB
                Case DBProviderTypes_45.Cassandra
                    m_DataLogProviderType = DBProviderTypes.Cassandra
                Case DBProviderTypes_45.PostgreSQL
                    m_DataLogProviderType = DBProviderTypes.PostgreSQL
                Case DBProviderTypes_45.MariaDB
                    m_DataLogProviderType = DBProviderTypes.MariaDB
                Case DBProviderTypes_45.SQLite
                    m_DataLogProviderType = DBProviderTypes.SQLite
                Case DBProviderTypes_45.InfluxDB
                    m_DataLogProviderType = DBProviderTypes.InfluxDB
            End Select

            ' Both names are derived from the unchanged m_TableName. The Complete form must exist
            ' before the connection's DBTableComplete is set below.
            m_TableNameComplete = FENREVELDataLog.CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            m_CleanTableName = FENREVELDataLog.CleanLoggingGroupName(m_TableName)

            ' On a new instance the connection field is still Nothing, so this block always
            ' creates a provider. OpenComplete repeats the check and normally finds the same name,
            ' so it keeps this connection.
            Dim setProv As Boolean = True
            If localNoSQLDatabaseConnection IsNot Nothing Then 'Check for Provider Change by user
                If m_LastSetProvider = m_DBProvider.ToString Then setProv = False 'An active database connection exists and is the same as the last connection, so don't change the connection
            End If
            If setProv Then
                ' Any connection being replaced is handed to CloseReplacedProvider before the new
                ' one is created.
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(m_DBProvider.ToString)
                m_LastSetProvider = m_DBProvider.ToString
            End If

            ' These labels are assigned again in OpenComplete after its own provider check.
            localNoSQLDatabaseConnection.Name = "ReadAlarmDB"
            localNoSQLDatabaseConnection.GroupType = "AlarmHistory"
            localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete

            If iQueryType = 1 Then
                Dim ic As IFormatProvider
                ' Parsing uses culture 1033 (en-US), so request strings follow that month-day
                ' order regardless of the machine culture.
                ic = New CultureInfo(1033, True)
                Dim sStartDateTime As String = CStr(ArrayOfItems(16))
                Dim sEndDateTime As String = CStr(ArrayOfItems(17))
                Try
                    ' A date that cannot parse is logged and ends the constructor with DataReady
                    ' still false and no header built.
                    m_StartDateTime = Convert.ToDateTime(sStartDateTime, ic)
                    m_EndDateTime = Convert.ToDateTime(sEndDateTime, ic)

                    ' Strings without a zone parse as Unspecified, and ToUniversalTime treats
                    ' Unspecified as local. For SQLite the range therefore moves by the machine's
                    ' UTC offset so it can be compared with UTC text.
                    If m_DataLogProviderType = DBProviderTypes.SQLite Then
                        If m_StartDateTime.Kind <> DateTimeKind.Utc Then
                            m_StartDateTime = m_StartDateTime.ToUniversalTime()
                        End If
                        If m_EndDateTime.Kind <> DateTimeKind.Utc Then
                            m_EndDateTime = m_EndDateTime.ToUniversalTime()
                        End If
                    End If
                Catch Ex As Exception
                    If FENREVELLogs.m_LogTransactionsDataLog Then
                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:New:", Ex)
                    End If
                    Exit Sub
                End Try
                ' Filters need version 2 or later and a true item 27. Groups (19) and types (22)
                ' must be String arrays, because DirectCast throws otherwise and the outer catch
                ' ends the constructor.
                m_VersionNumber = CInt(ArrayOfItems(18))
                If m_VersionNumber >= 2 Then
                    m_UseFilters = CBool(ArrayOfItems(27))
                    If m_UseFilters = True Then
                        m_FilterAlarmGroups = DirectCast(ArrayOfItems(19), String())

                        m_FilterMinPriority = CInt(ArrayOfItems(20))
                        m_FilterMaxPriority = CInt(ArrayOfItems(21))
                        m_FilterAlarmTypes = DirectCast(ArrayOfItems(22), String())

                        m_FilterIncludeActive = CBool(ArrayOfItems(23))
                        m_FilterIncludeActiveAcked = CBool(ArrayOfItems(24))
                        m_FilterIncludeNotActive = CBool(ArrayOfItems(25))
                        m_FilterIncludeNotActiveAcked = CBool(ArrayOfItems(26))
                    End If
                End If

                ' The local port sits at item 31 for layout versions 4 and up.
                If ii >= 4 Then m_localPort = CInt(ArrayOfItems(31))

                'New fields shouldl be to the left of these, fields added going forward here need to be paid close attention and copied to the second half of this routine for Read from CSV file option
                If ArrayOfItems.GetLength(0) > 32 Then m_MaxNumberOfRecords = CInt(ArrayOfItems(32))
                ' Each optional trailing field is read only when the array reaches it: max records
                ' 32, time offset 33, MongoDB SRV 36. The SSL trio at 37 to 39 is read only when
                ' all three are present.
                If ArrayOfItems.GetLength(0) > 33 Then m_TimeOffset = CInt(ArrayOfItems(33))
                If ArrayOfItems.GetLength(0) > 36 Then m_MongoDBSrv = CBool(ArrayOfItems(36))
                If ArrayOfItems.GetLength(0) > 39 Then
                    m_EnableSSL = CBool(ArrayOfItems(37))
                    m_SSLCertificate = CStr(ArrayOfItems(38))
                    m_SSLKey = CStr(ArrayOfItems(39))
                End If
                'Keep the fields in the sequence noted above for consistenct with CSV file option
            Else
                ' The query-string layout keeps the same trailing fields ten positions earlier
                ' than the date-range layout: port 21, max records 22, offset 23, SRV 26, SSL 27
                ' to 29.
                m_QueryString = CStr(ArrayOfItems(16))
                m_VersionNumber = CInt(ArrayOfItems(17))

                If ii >= 4 Then m_localPort = CInt(ArrayOfItems(21))

                'New fields shouldl be to the left of these, fields added going forward here need to be paid close attention and copied to the second half of this routine for Read from CSV file option
                If ArrayOfItems.GetLength(0) > 22 Then m_MaxNumberOfRecords = CInt(ArrayOfItems(22))
                If ArrayOfItems.GetLength(0) > 23 Then m_TimeOffset = CInt(ArrayOfItems(23))
                If ArrayOfItems.GetLength(0) > 26 Then m_MongoDBSrv = CBool(ArrayOfItems(26))
                If ArrayOfItems.GetLength(0) > 29 Then
                    m_EnableSSL = CBool(ArrayOfItems(27))
                    m_SSLCertificate = CStr(ArrayOfItems(28))
                    m_SSLKey = CStr(ArrayOfItems(29))
                End If
                'Keep the fields in the sequence noted above for consistenct with CSV file option
                m_UseQueryString = True
            End If
            ' The field count grows with the request version; version 0 keeps the default of 13.
            If m_VersionNumber > 0 Then
                If m_VersionNumber >= 6 Then
                    m_NumberOfAlarmFields = 20
                ElseIf m_VersionNumber >= 5 Then
                    m_NumberOfAlarmFields = 18
                Else
                    m_NumberOfAlarmFields = 14
                End If
            End If

            ' CSV requests finish here, so ResultData stays the empty initial array and no header
            ' is built.
            If m_ReadFromCSV Then
                m_DataReady = True
                Exit Sub
            End If

            ' The header must be in m_ResultArrayList before StartDBConn. OpenComplete appends
            ' rows after index 5 and overwrites index 3 with the row count.
            InitResultsArray()
            StartDBConn()

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:StartDBConn:", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole read synchronously by calling OpenComplete directly with Nothing for the
    ''' async result.
    ''' </summary>
    Private Sub StartDBConn()

        Try
            ' The rewrite is stored in the field, so the connection and the DBServerName property
            ' both see "localhost".
            If m_DBServerName = "(local)" Then m_DBServerName = "localhost"

            OpenComplete(Nothing)
        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:StartDBConn:", ex)
            End If
        End Try

    End Sub

    Public Delegate Sub OpenMethod()
    Public Delegate Sub OpenMethod_2()
    Public Delegate Sub CreateOpenMethod()

    ''' <summary>
    ''' Connects with provider-specific properties and builds the column list and SQL text. It reads
    ''' through the provider's own path, filters and sorts locally when needed, and flattens the
    ''' rows into m_ResultArrayList. It then writes the row count, copies the list into
    ''' m_ResultData, closes the connection and sets DataReady. Errors are logged rather than
    ''' rethrown.
    ''' </summary>
    Private Sub OpenComplete(ByVal ar As IAsyncResult)
        Dim sExecuteString As String
        Dim iRow As Integer
        Dim sNoRecordsReturned As String

        Try
            ' The culture change applies to the calling thread for the rest of its work, not just
            ' this method.
            If m_ForceToenCA Then Thread.CurrentThread.CurrentCulture = New CultureInfo("en-CA")
            iRow = 0 'Init row counter
            Dim results As List(Of Dictionary(Of String, Object)) = Nothing
            Dim row As Dictionary(Of String, Object) = Nothing

            ' Because the constructor stored the same provider name in m_LastSetProvider, this
            ' check normally keeps the existing connection instead of creating another.
            Dim setProv As Boolean = True
            If localNoSQLDatabaseConnection IsNot Nothing Then 'Check for Provider Change by user
                If m_LastSetProvider = m_DBProvider.ToString Then setProv = False 'An active database connection exists and is the same as the last connection, so don't change the connection
            End If
            If setProv Then
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(m_DBProvider.ToString)
                m_LastSetProvider = m_DBProvider.ToString
            End If

            localNoSQLDatabaseConnection.Name = "ReadAlarmDB"
            localNoSQLDatabaseConnection.GroupType = "AlarmHistory"
            localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete
            Try
                'Create connection to DB specified via parameters
                Select Case m_DBProvider
                    ' InfluxDBv2 passes the URL as the server, the bucket as the database and the
                    ' organisation in its own slot, with the token carried in AccessKeyId.
                    ' Firebase uses the URL plus SecretAccessKey. Redshift adds cluster, keys and
                    ' region. Every other provider gets the plain server, port, database,
                    ' credentials and SRV/SSL settings.
                    Case DBProviderTypes_45.InfluxDBv2
                        Dim lProp As New ClassDBConnectionProperties(m_InfluxDBUrl, 0, m_InfluxDBBucket, "", "", "INF", True, False, 30, 30, 3, 60, m_InfluxDBOrg, False, False, "", "", False)
                        lProp.AccessKeyId = m_InfluxDBToken
                        localNoSQLDatabaseConnection.Connect(lProp)
                    Case DBProviderTypes_45.Firebase
                        Dim lProp As New ClassDBConnectionProperties(m_Url, 0, m_DatabaseName, "", "", "", True, False, 30, 30, 3, 60, "", False, False, "", "", False)
                        lProp.SecretAccessKey = m_SecretKey
                        localNoSQLDatabaseConnection.Connect(lProp)
                    Case DBProviderTypes_45.Redshift
                        Dim lProp As New ClassDBConnectionProperties(m_DBServerName, m_localPort, m_DatabaseName, m_DBUserName, m_DBPassword, "", True, False, 30, 30, 3, 60, "", False, False, "", "", False)
                        lProp.Cluster = m_Cluster
                        lProp.AccessKeyId = m_AccessKey
                        lProp.SecretAccessKey = m_SecretKey
                        lProp.AmazonRegion = m_AmazonRegion
                        localNoSQLDatabaseConnection.Connect(lProp)
                    Case Else
                        localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(m_DBServerName, m_localPort, m_DatabaseName, m_DBUserName, m_DBPassword, "", True, False, 30, 30, 3, 60, "", m_MongoDBSrv, m_EnableSSL, m_SSLCertificate, m_SSLKey, False))
                End Select
            Catch ex As Exception
                ' A failed connect still sets DataReady. ResultData is then the six-slot header
                ' from InitResultsArray with a record count of 0.
                m_DataReady = True
                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:OpenComplete:", ex)
                End If
                Exit Sub
            End Try

            'Assemble SELECT... FROM clause select statement
            sExecuteString = "SELECT "
            ' The argument tells GetAlarmFieldNames whether the provider is PostgreSQL. The loop
            ' keeps each column up to and including "Comment", or "AckedUser" for versions up to
            ' 4. alarmHeaders therefore holds exactly the selected columns and later fixes the
            ' order of each row's values.
            Dim alarmHeaders As New List(Of TableColumn)
            For Each alarmHeader In GetAlarmFieldNames(m_DBProvider = DBProviderTypes_45.PostgreSQL)
                alarmHeaders.Add(alarmHeader)
                sExecuteString &= alarmHeader.Name & ", "
                If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                    If alarmHeader.Name.Equals("comment") Then Exit For ' We don't need audit trail records
                    If m_VersionNumber <= 4 And alarmHeader.Name.Equals("ackeduser") Then Exit For ' We don't need audit trail records
                Else
                    If alarmHeader.Name.Equals("Comment") Then Exit For ' We don't need audit trail records
                    If m_VersionNumber <= 4 And alarmHeader.Name.Equals("AckedUser") Then Exit For ' We don't need audit trail records
                End If

            Next
            ' Removes the trailing ", " left after the last column.
            sExecuteString = sExecuteString.Substring(0, sExecuteString.Length - 2)

            ' Replace is case-sensitive, so only the exact uppercase "WHERE
            ' TheDateAndTimeFieldName" prefix is rewritten.
            If m_UseQueryString Then
                If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                    m_QueryString = m_QueryString.Replace("WHERE TheDateAndTimeFieldName", "WHERE alarmdatetime")
                Else
                    m_QueryString = m_QueryString.Replace("WHERE TheDateAndTimeFieldName", "WHERE AlarmDateTime")
                End If
            End If

            Dim sBeginDate As String = ""
            Dim sEndDate As String = ""

            ' The query-string path adds no ORDER BY; any ordering must come from the supplied
            ' text.
            If m_UseQueryString Then
                sExecuteString &= " FROM " & m_TableNameComplete & " " & m_QueryString
            Else
                ' For SQLite, T and Z are not format specifiers and are copied literally, giving
                ' the shape yyyy-MM-ddTHH:mm:ssZ. Other providers use
                ' FENREVELDataLog.SQLDateFormat under the current thread culture.
                If m_DBProvider = DBProviderTypes_45.SQLite Then
                    sBeginDate = m_StartDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ")
                    sEndDate = m_EndDateTime.ToString("yyyy-MM-ddTHH:mm:ssZ")
                Else
                    sBeginDate = m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                    sEndDate = m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                End If

                sExecuteString &= " FROM " & m_TableNameComplete
                ' PostgreSQL uses lowercase column names throughout. Oracle wraps the bounds in
                ' TO_DATE with a 'YYYY-MM-DD HH24:MI:SS' mask, so SQLDateFormat output must have
                ' that shape. Redshift formats through RedshiftTime with the kind cleared to
                ' Unspecified.
                If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                    sExecuteString &= " WHERE alarmdatetime >= '" & sBeginDate & "'"
                    sExecuteString += " And alarmdatetime <= '" & sEndDate & "'"
                ElseIf m_DBProvider = DBProviderTypes_45.Oracle Then
                    sExecuteString &= " WHERE AlarmDateTime >= TO_DATE('" + sBeginDate + "', 'YYYY-MM-DD HH24:MI:SS')"
                    sExecuteString &= " And AlarmDateTime <= TO_DATE('" + sEndDate + "', 'YYYY-MM-DD HH24:MI:SS')"
                ElseIf m_DBProvider = DBProviderTypes_45.Redshift Then
                    sExecuteString &= " WHERE AlarmDateTime >= '" + ClassRedshiftDatabaseConnection_45.RedshiftTime(DateTime.SpecifyKind(m_StartDateTime, DateTimeKind.Unspecified)) + "'"
                    sExecuteString &= " And AlarmDateTime <= '" + ClassRedshiftDatabaseConnection_45.RedshiftTime(DateTime.SpecifyKind(m_EndDateTime, DateTimeKind.Unspecified)) + "'"
                Else
                    sExecuteString &= " WHERE AlarmDateTime >= '" + sBeginDate + "'"
                    sExecuteString &= " And AlarmDateTime <= '" + sEndDate + "'"
                End If

                ' Each IN list doubles embedded quotes and replaces the last comma with ")". For
                ' example, groups A and B'C produce " AND AlarmGroup IN ('A','B''C')".
                If m_UseFilters = True Then
                    If Not m_FilterAlarmGroups Is Nothing Then
                        If m_FilterAlarmGroups.GetLength(0) > 0 Then
                            If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                                sExecuteString &= " AND alarmgroup IN ("
                            Else
                                sExecuteString &= " AND AlarmGroup IN ("
                            End If
                            For Each sGroup In m_FilterAlarmGroups
                                sExecuteString &= "'" & Replace(sGroup, "'", "''") & "',"
                            Next
                            sExecuteString = sExecuteString.Substring(0, sExecuteString.Length - 1) & ")"
                        End If
                    End If
                    If Not m_FilterAlarmTypes Is Nothing Then
                        If m_FilterAlarmTypes.GetLength(0) > 0 Then
                            If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                                sExecuteString &= " AND alarmtype IN ("
                            Else
                                sExecuteString &= " AND AlarmType IN ("
                            End If
                            For Each sGroup In m_FilterAlarmTypes
                                sExecuteString &= "'" & Replace(sGroup, "'", "''") & "',"
                            Next
                            sExecuteString = sExecuteString.Substring(0, sExecuteString.Length - 1) & ")"
                        End If
                    End If
                    ' An Active clause is added only when one side is chosen. Active-side flags
                    ' with both not-active flags clear give Active = 1, the reverse gives Active =
                    ' 0, and mixed or empty choices add nothing.
                    If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And _
                           Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                        If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                            sExecuteString &= " AND active = 1"
                        Else
                            sExecuteString &= " AND Active = 1"
                        End If
                    ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And _
                           (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                        If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                            sExecuteString &= " AND active = 0"
                        Else
                            sExecuteString &= " AND Active = 0"
                        End If
                    End If
                    ' Same rule for acknowledgement. Only acked flags (ActiveAcked or
                    ' NotActiveAcked) give Acked = 1, only unacked flags (Active or NotActive)
                    ' give Acked = 0. For example, IncludeActive alone yields Active = 1 and Acked
                    ' = 0.
                    If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And _
                          Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                        If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                            sExecuteString &= " AND acked = 1"
                        Else
                            sExecuteString &= " AND Acked = 1"
                        End If
                    ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And _
                          (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                        If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                            sExecuteString &= " AND acked = 0"
                        Else
                            sExecuteString &= " AND Acked = 0"
                        End If
                    End If
                    ' The priority range is always added when filters are on, so a minimum above
                    ' the maximum returns no rows.
                    If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                        sExecuteString &= " AND priority >= " + m_FilterMinPriority.ToString + " AND priority <= " + m_FilterMaxPriority.ToString
                    Else
                        sExecuteString &= " AND Priority >= " + m_FilterMinPriority.ToString + " AND Priority <= " + m_FilterMaxPriority.ToString
                    End If
                End If

                If m_DBProvider = DBProviderTypes_45.PostgreSQL Then
                    sExecuteString &= " ORDER BY alarmdatetime"
                Else
                    sExecuteString &= " ORDER BY AlarmDateTime"
                End If
            End If

            ' The name carried here is reused as the current column's RawName in the time-offset
            ' test below.
            Dim sError As String = "ExecuteReader Error"
            Try
                ' Called with the raw table name before any provider-specific read; its return
                ' value is not used here.
                localNoSQLDatabaseConnection.GetTable(m_TableName, 1)
                ' Set for the read paths that skip server-side filtering, so FilterAndSortHere
                ' applies the window and filters in memory.
                Dim sortHere As Boolean = False
                Select Case m_DBProvider
                    ' With a query string, the SQL text is parsed into MongoDB query and sort
                    ' strings. Otherwise MongoHistoryFilter and an ascending AlarmDateTime sort
                    ' are used. Any failure is logged and leaves results Nothing, which becomes an
                    ' empty list below.
                    Case DBProviderTypes_45.MongoDB
                        Try
                            Dim mcl = DirectCast(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45)
                            If m_UseQueryString Then
                                QueryDefinition = mcl.ParseForMongoDBQueryClause2(sExecuteString)
                                SortDefinition = mcl.ParseForMongoDBOrderByClause(sExecuteString)
                                results = localNoSQLDatabaseConnection.GetTableData(mcl.OpenCollection().Find(QueryDefinition).Sort(SortDefinition).ToList(), alarmHeaders)
                            Else
                                results = localNoSQLDatabaseConnection.GetTableData(mcl.OpenCollection().Find(MongoHistoryFilter).Sort(MongoDB.Driver.Builders(Of BsonDocument).Sort.Ascending("AlarmDateTime")).ToList(), alarmHeaders)
                            End If
                        Catch ex As Exception
                            LogReadError("MongoDB read", ex)
                            results = Nothing
                        End Try
                    ' The date-range path reads every row of the raw-named table and leaves
                    ' windowing, filtering and sorting to FilterAndSortHere.
                    Case DBProviderTypes_45.Cassandra
                        If m_UseQueryString Then
                            results = localNoSQLDatabaseConnection.ExecuteReader(sExecuteString.Replace(" ORDER BY AlarmDateTime", ""), alarmHeaders)
                        Else
                            results = localNoSQLDatabaseConnection.ExecuteReader("SELECT " & String.Join(", ", alarmHeaders.Select(Function(c) c.Name)) & " FROM " & m_TableName, alarmHeaders)
                            sortHere = True
                        End If
                    ' The InfluxDB time window is widened by one minute on each side in UTC, and
                    ' FilterAndSortHere later trims it to the exact bounds. For example, a start
                    ' of 10:00 queries from 09:59.
                    Case DBProviderTypes_45.InfluxDB
                        If m_UseQueryString Then
                            results = localNoSQLDatabaseConnection.ExecuteReader(sExecuteString, alarmHeaders)
                        Else
                            results = localNoSQLDatabaseConnection.ExecuteReader("SELECT " & String.Join(", ", alarmHeaders.Select(Function(c) c.Name)) & " FROM " & m_TableNameComplete & " WHERE time >= '" & HistoryWindowUtc(m_StartDateTime).AddMinutes(-1).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture) & "' AND time <= '" & HistoryWindowUtc(m_EndDateTime).AddMinutes(1).ToString("yyyy-MM-ddTHH:mm:ssZ", CultureInfo.InvariantCulture) & "'", alarmHeaders)
                            sortHere = True
                        End If
                    ' The v2 reader gets the name cleaned without wrapping. Start and end are
                    ' passed only for date ranges and are Nothing for query strings. sortHere is
                    ' assigned the comparison result, so it is true only without a query string.
                    Case DBProviderTypes_45.InfluxDBv2
                        Dim lDb = DirectCast(localNoSQLDatabaseConnection, ClassInfluxDB_V2DatabaseConnection_45)
                        Dim lName = FENREVELDataLog.CleanDBFieldName(m_TableName, True, DBProviderTypes.InfluxDB, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap)
                        results = lDb.ReadHistory(lName, If(Not m_UseQueryString, CType(DateTime.SpecifyKind(HistoryWindowUtc(m_StartDateTime).AddMinutes(-1), DateTimeKind.Utc), Date?), Nothing), If(Not m_UseQueryString, CType(DateTime.SpecifyKind(HistoryWindowUtc(m_EndDateTime).AddMinutes(1), DateTimeKind.Utc), Date?), Nothing), alarmHeaders, "")
                        sortHere = m_UseQueryString = False
                    ' Firebase always reads the whole table; a query string is not applied on this
                    ' path.
                    Case DBProviderTypes_45.Firebase
                        results = localNoSQLDatabaseConnection.ExecuteReader("SELECT * FROM " & m_TableNameComplete, alarmHeaders)
                        sortHere = m_UseQueryString = False
                    Case Else
                        results = localNoSQLDatabaseConnection.ExecuteReader(sExecuteString, alarmHeaders)
                End Select

                ' A Nothing result is logged and replaced with an empty list, so the record count
                ' ends at 0.
                If results Is Nothing Then
                    LogReadError("The read returned nothing: " & sExecuteString, Nothing)
                    results = New List(Of Dictionary(Of String, Object))
                End If

                If sortHere Then
                    results = FilterAndSortHere(results)
                End If
                ' Values are looked up by each header's RawName. A missing key throws inside the
                ' per-column Try and appends Nothing, which keeps later values in their positions.
                For Each row In results
                    Try
                        Dim cl As Integer = 0
                        For Each header In alarmHeaders
                            Try
                                sError = header.RawName
                                ' The offset applies only to exact-case RawName matches for the
                                ' three date columns, and null dates stay null. For example, with
                                ' an offset of 5, 12:00 becomes 07:00.
                                If m_TimeOffset <> 0 And (sError = "AlarmDateTime" Or sError = "ClearedDateTime" Or sError = "AckedDateTime") Then
                                    If row(header.RawName) Is Nothing Then
                                        m_ResultArrayList.Add(row(header.RawName))
                                    Else
                                        Dim dDate As Date = CDate(row(header.RawName))
                                        dDate = ModuleCommon_Utils.AddHoursToDate(dDate, -m_TimeOffset)
                                        m_ResultArrayList.Add(dDate)
                                    End If
                                Else
                                    ' The strings "1" and "0" in Active or Acked become True or
                                    ' False. Any other value, or one CStr cannot convert, is
                                    ' passed through unchanged.
                                    If header.RawName.ToLower = "active" Or header.RawName.ToLower = "acked" Then
                                        'Try to convert SQLite "1" to boolean
                                        Try
                                            If CStr(row(header.RawName)) = "1" Then
                                                m_ResultArrayList.Add(True)
                                            ElseIf CStr(row(header.RawName)) = "0" Then
                                                m_ResultArrayList.Add(False)
                                            Else
                                                m_ResultArrayList.Add(row(header.RawName))
                                            End If
                                        Catch ex As Exception
                                            m_ResultArrayList.Add(row(header.RawName))
                                        End Try
                                    Else
                                        m_ResultArrayList.Add(row(header.RawName))
                                    End If
                                End If
                            Catch ex As Exception
                                m_ResultArrayList.Add(Nothing)
                            End Try
                            cl += 1
                        Next

                        'These two fields are returned as flase
                        If m_VersionNumber >= 6 Then
                            ' Version 6 rows end with two extra False values after the columns,
                            ' matching the trailing pair in the limit record below.
                            m_ResultArrayList.Add(False) 'mout
                            m_ResultArrayList.Add(False) 'fout
                        End If

                        ' The check runs after a row has been appended. With a limit of 100, rows
                        ' 1 to 101 are appended, row 101 triggers the marker, and iRow ends at
                        ' 102.
                        iRow += 1
                        'Have we exceeded the max record count?
                        If iRow > m_MaxNumberOfRecords Then
                            ' The marker record has fixed values in column order: text, group and
                            ' type labels, a message with the limit, and the current time in UTC
                            ' or local form depending on TimeStampIsUTC. Version extras bring it
                            ' to 13, 14, 18 or 20 values, matching m_NumberOfAlarmFields.
                            m_ResultArrayList.Add("MaxRecordsExceeded")
                            m_ResultArrayList.Add("System")
                            m_ResultArrayList.Add("System")
                            m_ResultArrayList.Add(0)
                            sError = "AlarmText"
                            sNoRecordsReturned = "Number of Records in database exceeded Maximum Web Alarm Records of " + m_MaxNumberOfRecords.ToString + ".  Limit is set under Configure-Options-History."
                            m_ResultArrayList.Add(sNoRecordsReturned)
                            m_ResultArrayList.Add(True)
                            m_ResultArrayList.Add(False)
                            m_ResultArrayList.Add(0)
                            m_ResultArrayList.Add(m_MaxNumberOfRecords)
                            m_ResultArrayList.Add(Nothing)
                            If ModuleCommon.TimeStampIsUTC Then
                                m_ResultArrayList.Add(DateTime.UtcNow)
                            Else
                                m_ResultArrayList.Add(DateTime.Now)
                            End If
                            m_ResultArrayList.Add(Nothing)
                            m_ResultArrayList.Add(Nothing)
                            If m_VersionNumber > 0 Then
                                m_ResultArrayList.Add(Nothing)
                                If m_VersionNumber >= 5 Then
                                    m_ResultArrayList.Add("")
                                    m_ResultArrayList.Add(0)
                                    m_ResultArrayList.Add("")
                                    m_ResultArrayList.Add("")
                                End If
                                If m_VersionNumber >= 6 Then
                                    m_ResultArrayList.Add(False) 'mout
                                    m_ResultArrayList.Add(False) 'fout
                                End If
                            End If

                            ' Counts the marker itself, so the header's record count includes it.
                            iRow += 1

                            Exit For
                        End If
                    Catch ex As Exception

                        ' A row-level failure is logged and the loop moves on. Values already
                        ' appended for that row stay in the list.
                        If FENREVELLogs.m_LogTransactionsDataLog Then
                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:OpenComplete:", ex)
                        End If
                    End Try
                Next

                ' Slot 3 was set to 0 by InitResultsArray and now receives the final row count.
                m_ResultArrayList.Item(3) = iRow

                ' The result array is resized to the whole list, replacing the six-slot header
                ' array.
                ReDim m_ResultData(m_ResultArrayList.Count - 1)
                m_ResultArrayList.CopyTo(m_ResultData, 0)
            Catch ex As Exception
                If FENREVELLogs.m_LogTransactionsDataLog Then
                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:OpenComplete:", ex)
                End If
            End Try

            ' The connection is closed and DataReady set even when the read above failed and was
            ' only logged.
            If localNoSQLDatabaseConnection IsNot Nothing Then
                localNoSQLDatabaseConnection.CloseConnection()
            End If
            m_DataReady = True

        Catch ex As Exception

            ' Reached only for failures outside the inner handlers; DataReady then stays false.
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:OpenComplete:", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds one message from the provider, the raw table name, the context and an optional
    ''' exception message. It goes to the error log when m_LogErrors is set, and to the transaction
    ''' log when enabled and the group is empty or "ClassReadAlarmDB".
    ''' </summary>
    Private Sub LogReadError(ByVal what As String, ByVal ex As Exception)
        Dim msg = "ClassReadAlarmDB_45: " & m_DBProvider.ToString & " " & m_TableName & ": " & what
        If ex IsNot Nothing Then msg &= ": " & ex.Message
        If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError(msg)
        If FENREVELLogs.m_LogTransactionsDataLog Then
            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, msg)
        End If
    End Sub

    ''' <summary>
    ''' Tags the value as UTC or Local according to TimeStampIsUTC, then converts it to UTC. UTC
    ''' values pass through unchanged. In a UTC+2 zone with local stamps, 12:00 becomes 10:00.
    ''' </summary>
    Private Shared Function HistoryWindowUtc(ByVal value As DateTime) As DateTime
        Return DateTime.SpecifyKind(value, If(ModuleCommon.TimeStampIsUTC, DateTimeKind.Utc, DateTimeKind.Local)).ToUniversalTime()
    End Function

    Private Function MongoHistoryFilter() As FilterDefinition(Of BsonDocument)
        ' Alarm times may be stored as native dates or as strings.
        ' Query both shapes across the interval boundary.
        Dim builder = MongoDB.Driver.Builders(Of BsonDocument).Filter
        ' Each condition is collected and combined with a single And at the end; with filters off,
        ' only the date condition remains.
        Dim filters As New List(Of FilterDefinition(Of BsonDocument))()

        filters.Add(builder.Or(
            builder.And(
                builder.Gte(Of BsonValue)("AlarmDateTime", New BsonDateTime(HistoryWindowUtc(m_StartDateTime))),
                builder.Lte(Of BsonValue)("AlarmDateTime", New BsonDateTime(HistoryWindowUtc(m_EndDateTime)))
            ),
            builder.And(
                builder.Gte(Of BsonValue)("AlarmDateTime", New BsonString(m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat, CultureInfo.InvariantCulture))),
                builder.Lte(Of BsonValue)("AlarmDateTime", New BsonString(m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat, CultureInfo.InvariantCulture) & "~"))
            )
        ))

        ' Groups and types become In lists. Priority bounds are compared as doubles, which also
        ' match integer-stored priorities because MongoDB compares numeric types by value.
        If m_UseFilters Then
            If Not m_FilterAlarmGroups Is Nothing AndAlso m_FilterAlarmGroups.Length > 0 Then
                filters.Add(builder.In(Of String)("AlarmGroup", m_FilterAlarmGroups))
            End If
            If Not m_FilterAlarmTypes Is Nothing AndAlso m_FilterAlarmTypes.Length > 0 Then
                filters.Add(builder.In(Of String)("AlarmType", m_FilterAlarmTypes))
            End If
            filters.Add(builder.Gte(Of BsonValue)("Priority", New BsonDouble(CDbl(m_FilterMinPriority))))
            filters.Add(builder.Lte(Of BsonValue)("Priority", New BsonDouble(CDbl(m_FilterMaxPriority))))
        End If

        Return builder.And(filters)
    End Function

    ''' <summary>
    ''' Normalises a row's date to UTC. Local DateTimes are converted, while Utc and Unspecified
    ''' ones are kept as they are. DateTimeOffset values use UtcDateTime, and non-empty strings
    ''' parse in the invariant culture as UTC when no zone is given. Anything else returns False so
    ''' the caller skips the row.
    ''' </summary>
    Private Shared Function RowDate(ByVal value As Object, ByRef result As DateTime) As Boolean
        If TypeOf value Is DateTime Then
            result = CType(value, DateTime)
            If result.Kind = DateTimeKind.Local Then
                result = result.ToUniversalTime()
            End If
            Return True
        End If
        If TypeOf value Is DateTimeOffset Then
            result = CType(value, DateTimeOffset).UtcDateTime
            Return True
        End If
        If TypeOf value Is String AndAlso CType(value, String) <> "" Then
            Return DateTime.TryParse(CType(value, String), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, result)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Tries an exact key first, then a case-insensitive scan, because different providers return
    ''' column names in different cases. It returns Nothing when the column is absent.
    ''' </summary>
    Private Shared Function RowValue(ByVal row As Dictionary(Of String, Object), ByVal name As String) As Object
        Dim value As Object = Nothing
        If row.TryGetValue(name, value) Then
            Return value
        End If
        For Each kv In row
            If String.Equals(kv.Key, name, StringComparison.OrdinalIgnoreCase) Then
                Return kv.Value
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Nothing is False and Booleans pass through. Other values are converted to text, so the
    ''' number 1, "1" and any casing of "true" are True.
    ''' </summary>
    Private Shared Function RowBool(ByVal value As Object) As Boolean
        If value Is Nothing Then Return False
        If TypeOf value Is Boolean Then Return CType(value, Boolean)
        Dim t = CType(value, String)
        Return t = "1" OrElse String.Equals(t, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Applies in memory what the SQL path does on the server. It keeps rows inside the inclusive
    ''' UTC window, applies the same group, type, priority, active and acked rules, and rewrites the
    ''' three date columns for display. It then returns the rows sorted by occurrence time.
    ''' </summary>
    Private Function FilterAndSortHere(ByVal rows As List(Of Dictionary(Of String, Object))) As List(Of Dictionary(Of String, Object))
        Dim lowerBound = HistoryWindowUtc(m_StartDateTime)
        Dim upperBound = HistoryWindowUtc(m_EndDateTime)
        Dim kept As New List(Of KeyValuePair(Of DateTime, Dictionary(Of String, Object)))()
        For Each row As Dictionary(Of String, Object) In rows
            Dim occurred As DateTime
            ' Rows whose AlarmDateTime is missing or cannot be read as a date are dropped rather
            ' than kept.
            If Not RowDate(RowValue(row, "AlarmDateTime"), occurred) Then Continue For
            occurred = DateTime.SpecifyKind(occurred, DateTimeKind.Utc)
            If occurred < lowerBound OrElse occurred > upperBound Then Continue For

            If m_UseFilters Then
                If Not m_FilterAlarmGroups Is Nothing AndAlso m_FilterAlarmGroups.Length > 0 Then
                    ' A missing group or type is compared as an empty string, and the match is
                    ' case-sensitive.
                    If Not m_FilterAlarmGroups.Contains(CStr(If(RowValue(row, "AlarmGroup"), ""))) Then Continue For
                End If
                If Not m_FilterAlarmTypes Is Nothing AndAlso m_FilterAlarmTypes.Length > 0 Then
                    If Not m_FilterAlarmTypes.Contains(CStr(If(RowValue(row, "AlarmType"), ""))) Then Continue For
                End If

                Dim priorityValue As Double
                ' A missing priority counts as 0. A priority that cannot be parsed keeps the row
                ' rather than dropping it.
                If Double.TryParse(CStr(If(RowValue(row, "Priority"), "0")), Globalization.NumberStyles.Any, CultureInfo.InvariantCulture, priorityValue) Then
                    If priorityValue < m_FilterMinPriority OrElse priorityValue > m_FilterMaxPriority Then Continue For
                End If

                Dim active As Boolean = RowBool(RowValue(row, "Active"))
                Dim acked As Boolean = RowBool(RowValue(row, "Acked"))
                ' The same one-sided rules as the SQL path. And and AndAlso share precedence and
                ' evaluate left to right, so the flag test is done before the row value is
                ' checked.
                If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) AndAlso Not active Then Continue For
                If Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) AndAlso active Then Continue For
                If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) AndAlso Not acked Then Continue For
                If Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) AndAlso acked Then Continue For
            End If

            ' Date keys are found case-insensitively and replaced in the caller's own
            ' dictionaries. With local stamps in a UTC+2 zone, a stored 10:00 UTC becomes 12:00
            ' local.
            For Each headerName In {"AlarmDateTime", "ClearedDateTime", "AckedDateTime"}
                Dim hn = headerName
                Dim key = row.Keys.FirstOrDefault(Function(k) String.Equals(k, hn, StringComparison.OrdinalIgnoreCase))
                Dim originalDate As DateTime
                If Not key Is Nothing AndAlso RowDate(row(key), originalDate) Then
                    originalDate = DateTime.SpecifyKind(originalDate, DateTimeKind.Utc)
                    row(key) = If(ModuleCommon.TimeStampIsUTC, originalDate, originalDate.ToLocalTime())
                End If
            Next
            kept.Add(New KeyValuePair(Of DateTime, Dictionary(Of String, Object))(occurred, row))
        Next
        ' LINQ ordering is stable, so rows with equal times keep the order in which they were
        ' read.
        Return (From kv In kept Order By kv.Key Select kv.Value).ToList()
    End Function

    ''' <summary>
    ''' Fills the six header slots: version code, matching index, source type, a record count
    ''' placeholder, the GUID and a license code. It then copies them into m_ResultArrayList so rows
    ''' start at index 6.
    ''' </summary>
    Private Sub InitResultsArray()
        Dim sValue As Object

        Try
            ' Request version 6 and 5 are echoed as is, versions 1 to 4 as 2, and 0 as 1.
            ReDim m_ResultData(m_NumberOfHeaderRows - 1)
            If m_VersionNumber >= 6 Then
                m_ResultData(0) = 6 'Version number
            ElseIf m_VersionNumber >= 5 Then
                m_ResultData(0) = 5 'Version number
            ElseIf m_VersionNumber > 0 Then
                m_ResultData(0) = 2 'Version number
            Else
                m_ResultData(0) = 1 'Version number
            End If
            m_ResultData(1) = m_MatchingIndex 'Index to matching entry in Windows ClientWindows array
            m_ResultData(2) = 3 'Source type - 3=SQLServer, 5=CSV File
            m_ResultData(3) = 0 'Number of alarm records
            m_ResultData(4) = m_AlarmInstanceGUID 'GUID of alarm control to receive alarm transfer
            ' License code: both licenses give 4, AlarmNET alone gives 1 and WebAlarm alone gives
            ' 3, each only when fully licensed. Any license without full licensing gives 2, and
            ' none gives 0.
            If FENREVELLicense.AlarmNET_License And FENREVELLicense.WebAlarm_License Then
                If FENREVELLicense.FullyLicensed Then
                    m_ResultData(5) = 4
                Else
                    m_ResultData(5) = 2
                End If
            ElseIf FENREVELLicense.AlarmNET_License Then
                If FENREVELLicense.FullyLicensed Then
                    m_ResultData(5) = 1
                Else
                    m_ResultData(5) = 2
                End If
            ElseIf FENREVELLicense.WebAlarm_License Then
                If FENREVELLicense.FullyLicensed Then
                    m_ResultData(5) = 3
                Else
                    m_ResultData(5) = 2
                End If
            Else
                m_ResultData(5) = 0
            End If

            For Each sValue In m_ResultData
                m_ResultArrayList.Add(sValue)
            Next

        Catch ex As Exception
            If FENREVELLogs.m_LogTransactionsDataLog Then
                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassReadAlarmDB" Then FENREVELLogs.LogCustomString(m_Name, "ClassReadAlarmDB:InitResultsArray:", ex)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Only raises OkToDelete for the owner; it releases nothing itself.
    ''' </summary>
    Public Sub Done()
        m_OkToDelete = True
    End Sub

End Class
