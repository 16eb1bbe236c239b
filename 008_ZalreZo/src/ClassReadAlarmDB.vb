' Reads alarm history rows from a database into one flat object array that a caller polls and then
' collects. The constructor unpacks a positional settings array into either a start/end date range
' with optional filters or a caller-supplied query fragment. It then derives cleaned database and
' table names, writes a six-entry header through InitResultsArray, and calls StartDBConn.
' StartDBConn builds a provider-specific connection string and opens the connection on a
' background task. That task's continuation runs OpenComplete, which builds the SELECT, appends
' every field of every row to m_ResultArrayList, patches the record count into header slot 3 and
' copies the list into m_ResultData. DataReady is set True at the end of OpenComplete and in the
' handled connection and parsing failure paths, so callers wait for it before reading ResultData,
' and then call Done to raise OkToDelete.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.CodeDom
Imports System.Threading
Imports System.Threading.Thread
Imports System.Globalization
Imports MySql.Data.MySqlClient
Imports Microsoft.Data.SqlClient
Imports Oracle.ManagedDataAccess.Client


''' <summary>
''' Each instance does one read, started from its own constructor, and nothing in the class starts
''' another one. State written by the constructor is read later by OpenComplete on a thread-pool
''' thread, so every setting must be in place before StartDBConn is called.
''' </summary>
Friend Class ClassReadAlarmDB

    ''' <summary>
    ''' Only one of these three connections is created, chosen by m_DBProvider in StartDBConn.
    ''' OpenComplete then runs its command on that same connection, which must already be open when
    ''' the continuation fires.
    ''' </summary>
    Private m_mySQLConn As MySqlConnection
    ''' <summary>
    ''' Typed with the full Microsoft.Data.SqlClient name because both SqlClient namespaces are
    ''' imported and both declare SqlConnection; the connection string for it is still produced by
    ''' the System.Data.SqlClient builder.
    ''' </summary>
    Private m_sqlCn As Microsoft.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' The only connection that CloseConnection closes, disposes and clears.
    ''' </summary>
    Private m_OracleConn As OracleConnection
    Private m_mySQLCmd As MySqlCommand
    Private m_sqlCmd As Microsoft.Data.SqlClient.SqlCommand
    Private m_OracleCmd As OracleCommand

    Private m_ConnectionString As String
    Private m_Name As String
    Private m_AlarmInstanceGUID As String
    ''' <summary>
    ''' When True, the constructor stops right after parsing settings and sets DataReady True
    ''' without calling InitResultsArray, so ResultData stays the empty array with no header and no
    ''' database is contacted.
    ''' </summary>
    Private m_ReadFromCSV As Boolean = False
    Private m_PathForCSVFileName As String = ""
    Private m_CSVFileName As String
    Private m_ReadFromDB As Boolean = False
    ''' <summary>
    ''' Loaded from a CInt of settings item 8. It selects the connection string format, the
    ''' identifier quoting (brackets, backticks or double quotes), the date literal syntax in the
    ''' WHERE clause and which reader loop copies the rows.
    ''' </summary>
    Private m_DBProvider As DBProviderTypes
    ''' <summary>
    ''' Replaced by settings item 9. StartDBConn maps "(local)" to "localhost" for MySQL and plain
    ''' SQL Server, and "localhost" to "(local)" for the SQLServerDesktop_MDSE kind, so either
    ''' spelling reaches each provider in the form it is built with.
    ''' </summary>
    Private m_DBServerName As String = "(local)"
    ''' <summary>
    ''' Zero means no explicit port: MySQL then gets no port= entry, and the SQL Server kinds add a
    ''' ",port" suffix only when the value is neither 0 nor 1433.
    ''' </summary>
    Private m_PortNumber As Integer = 0
    Private m_DatabaseName As String
    ''' <summary>
    ''' Produced by CleanDBFieldName in CleanWithoutWrap mode, while m_DatabaseNameComplete comes
    ''' from the same call in Complete mode. Both start from m_DatabaseName after any lowercasing or
    ''' Oracle substitution.
    ''' </summary>
    Private m_DatabaseNameClean As String
    Private m_DatabaseNameComplete As String
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    ''' <summary>
    ''' Raw table name from settings item 11. The cleaned, complete and final forms below are all
    ''' derived from it in the constructor.
    ''' </summary>
    Private m_TableName As String
    Private m_TableNameClean As String
    Private m_TableNameComplete As String
    ''' <summary>
    ''' Stays "dbo" unless the provider is one of the SQL Server kinds and the cleaned table name
    ''' has a dot after its first character. The constructor resets it to "dbo" before it tests the
    ''' name.
    ''' </summary>
    Private m_TableCleanSchema As String = "dbo"
    Private m_TableCleanShortName As String
    ''' <summary>
    ''' The exact text placed after FROM in every query OpenComplete builds. It equals
    ''' m_TableNameComplete after the SQL Server bracket split.
    ''' </summary>
    Private m_TableNameCompleteFinal As String
    ''' <summary>
    ''' Stays Preferred whenever the settings array is too short to carry the SSL item (index 40 in
    ''' date mode, 30 in query mode).
    ''' </summary>
    Private m_MySQLSSLMode As ClassFENREVELProperties.MySQLSSLModes = ClassFENREVELProperties.MySQLSSLModes.Preferred
    ''' <summary>
    ''' When True, both SQL Server kinds use integrated security, and m_DBUserName and m_DBPassword
    ''' are not put into their connection strings.
    ''' </summary>
    Private m_UseWinNTAuthentication As Boolean = True
    ''' <summary>
    ''' Defaults to True and can only be changed by the optional trailing settings item (index 41 in
    ''' date mode, 31 in query mode). When True, the SQL Server builders set TrustServerCertificate.
    ''' </summary>
    Private m_TrustServerCertificate As Boolean = True
    Private m_DBUserName As String
    Private m_DBPassword As String
    ''' <summary>
    ''' The start and end times are filled only in date-range mode, parsed with the enUSFormat
    ''' culture. OpenComplete formats them back into provider-specific literals for a Between
    ''' clause.
    ''' </summary>
    Private m_StartDateTime As DateTime
    Private m_EndDateTime As DateTime
    ''' <summary>
    ''' Used only when m_UseQueryString is True. It holds a clause appended after "FROM table", with
    ''' its bracket quoting already converted for MySQL and Oracle in the constructor and further
    ''' rewritten per provider in OpenComplete.
    ''' </summary>
    Private m_QueryString As String
    Private m_UseQueryString As Boolean
    ''' <summary>
    ''' Read from settings item 27 only in date-range mode with a version of 2 or more. When False,
    ''' the filter fields below keep their defaults and OpenComplete adds no filter clauses.
    ''' </summary>
    Private m_UseFilters As Boolean
    Private m_FilterAlarmGroups As String()
    ''' <summary>
    ''' The minimum and maximum priority are both inclusive: OpenComplete emits Priority &gt;= min
    ''' AND Priority &lt;= max whenever filters are on.
    ''' </summary>
    Private m_FilterMinPriority As Integer
    Private m_FilterMaxPriority As Integer
    Private m_FilterAlarmTypes As String()
    ''' <summary>
    ''' These four flags are combined in OpenComplete into at most one Active clause and at most one
    ''' Acked clause. When all four or none are set, neither clause is emitted.
    ''' </summary>
    Private m_FilterIncludeActive As Boolean
    Private m_FilterIncludeActiveAcked As Boolean
    Private m_FilterIncludeNotActive As Boolean
    Private m_FilterIncludeNotActiveAcked As Boolean
    ''' <summary>
    ''' Integer.MaxValue leaves the row cap effectively unreachable. Settings item 32 (date mode) or
    ''' 22 (query mode) can lower it, and the reader stops after one row beyond it and appends a
    ''' marker record.
    ''' </summary>
    Private m_MaxNumberOfRecords As Integer = Integer.MaxValue
    ''' <summary>
    ''' Hour offset whose negation is passed to AddHoursToDate for every non-null AlarmDateTime,
    ''' ClearedDateTime and AckedDateTime read from the database.
    ''' </summary>
    Private m_TimeOffset As Integer = 0

    ''' <summary>
    ''' Number of leading header entries written by InitResultsArray ahead of the record fields.
    ''' </summary>
    Private m_NumberOfHeaderRows As Integer = 6
    ''' <summary>
    ''' Per-record field count, matching what the reader loops append per row. It is 13 for version
    ''' 0 (AlarmID through AckedDateTime), 14 for versions 1 to 4 (adds AckedUser), 18 for version 5
    ''' (adds Units, AlarmLimit, Document, Comment) and 20 for 6 and above (adds two False flags).
    ''' </summary>
    Private m_NumberOfAlarmFields As Integer = 13

    'Results
    Private m_ResultData() As Object = {}
    ''' <summary>
    ''' Growing list of header entries followed by the record fields in order. It is only turned
    ''' into the m_ResultData array once reading ends; index 3 must exist by then because
    ''' OpenComplete overwrites it with the record count.
    ''' </summary>
    Private m_ResultArrayList As New List(Of Object)
    ''' <summary>
    ''' Copied from settings item 15 and returned unchanged in header slot 1, so the caller can pair
    ''' a result with its request; -1 is kept if the constructor returns before reading it.
    ''' </summary>
    Private m_MatchingIndex As Integer = -1

    ''' <summary>
    ''' Raised only by Done, giving the owner a way to see that the caller has finished with this
    ''' instance.
    ''' </summary>
    Private m_OkToDelete As Boolean = False
    ''' <summary>
    ''' Polled by the caller, and written both on the constructing thread and on the task
    ''' continuation thread. Once True, m_ResultData holds either the full result or only the
    ''' header.
    ''' </summary>
    Private m_DataReady As Boolean = False

    ''' <summary>
    ''' Chooses the SELECT column list, the header format code in slot 0, the number of fields read
    ''' per row and the layout of the cap marker record. It is read from item 18 in date mode or
    ''' item 17 in query mode.
    ''' </summary>
    Private m_VersionNumber As Integer = 0
    ''' <summary>
    ''' Set when the constructing thread's culture is fr-CA. OpenComplete then switches its own
    ''' thread to en-CA before formatting any date into SQL text.
    ''' </summary>
    Private m_ForceToenCA As Boolean

    ''' <summary>
    ''' True once the result array can be read; until then ResultData may be the empty array or a
    ''' header without records.
    ''' </summary>
    Public ReadOnly Property DataReady() As Boolean
        Get
            DataReady = m_DataReady
        End Get
    End Property

    ''' <summary>
    ''' Reports whether Done has been called.
    ''' </summary>
    Public ReadOnly Property OkToDelete() As Boolean
        Get
            Return m_OkToDelete
        End Get
    End Property

    ''' <summary>
    ''' Returns the array instance itself rather than a copy. Before completion it can be the empty
    ''' initial array or the header-only array from InitResultsArray.
    ''' </summary>
    Public ReadOnly Property ResultData() As Object()
        Get
            ResultData = m_ResultData
        End Get
    End Property

    ''' <summary>
    ''' Unpacks a positional settings array: 0 version, 1 date-select type, 2 name, 3 alarm instance
    ''' GUID, 4 to 6 CSV settings, 7 read-from-DB flag, 8 provider, 9 server, 10 database, 11 table,
    ''' 12 to 14 authentication and 15 matching index. The rest depends on item 1: type 1 means a
    ''' date range with optional filters, and any other value means a query fragment. Every item is
    ''' cast with CInt, CStr, CBool or CType, so a wrong type throws into the outer handler.
    ''' </summary>
    Public Sub New(ArrayOfItems() As Object)

        Try
            ' A null or too-short array returns silently, leaving DataReady False and ResultData
            ' empty, and no error is logged.
            If ArrayOfItems Is Nothing Then Return
            If ArrayOfItems.GetLength(0) < 18 Then Return

            Dim VersionNum As Integer = CInt(ArrayOfItems(0))
            Dim DateSelectType As Integer = CInt(ArrayOfItems(1))
            ' Date-range mode also needs item 18, the version, so it requires at least 19 entries;
            ' query mode reads its version from item 17 and manages with 18.
            If DateSelectType = 1 AndAlso ArrayOfItems.GetLength(0) < 19 Then Return

            ' Captures the culture of the constructing thread here, because OpenComplete runs
            ' later on a thread-pool thread whose culture may differ.
            Select Case Threading.Thread.CurrentThread.CurrentCulture.Name
                Case "fr-CA"
                    m_ForceToenCA = True
            End Select

            ' Fields 2 to 10 are copied as given. The provider arrives as an Integer through CInt
            ' and is assigned to the enum field.
            m_Name = CStr(ArrayOfItems(2))
            m_AlarmInstanceGUID = CStr(ArrayOfItems(3))
            m_ReadFromCSV = CBool(ArrayOfItems(4))
            m_PathForCSVFileName = CStr(ArrayOfItems(5))
            m_CSVFileName = CStr(ArrayOfItems(6))
            m_ReadFromDB = CBool(ArrayOfItems(7))
            m_DBProvider = CInt(ArrayOfItems(8))
            m_DBServerName = CStr(ArrayOfItems(9))
            m_DatabaseName = CStr(ArrayOfItems(10))

            ' MySQL database names are lowercased, so a configured "AlarmDB" is used as "alarmdb"
            ' both in the connection string and in the cleaned names below.
            If m_DBProvider = DBProviderTypes.mySQL Then
                m_DatabaseName = m_DatabaseName.ToLower
            ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                ' For Oracle servers whose name ends in "amazonaws.com", in any letter case, the
                ' configured database name is replaced by the literal "DATABASE" before any later
                ' use.
                If m_DBServerName.ToLower.EndsWith("amazonaws.com") Then  'Special case for AWS RDS 
                    m_DatabaseName = "DATABASE"
                End If
            End If

            ' Maps each listed provider to itself. A provider value not listed falls back to
            ' SQLServer, but only for the CleanDBFieldName calls and the Oracle table-name test
            ' below.
            Dim FENREVELProvider As DBProviderTypes = DBProviderTypes.SQLServer
            Select Case m_DBProvider
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    FENREVELProvider = DBProviderTypes.SQLServerDesktop_MDSE
                Case DBProviderTypes.SQLServer
                    FENREVELProvider = DBProviderTypes.SQLServer
                Case DBProviderTypes.MSAccess
                    FENREVELProvider = DBProviderTypes.MSAccess
                Case DBProviderTypes.Oracle
                    FENREVELProvider = DBProviderTypes.Oracle
                Case DBProviderTypes.ODBC
                    FENREVELProvider = DBProviderTypes.ODBC
                Case DBProviderTypes.mySQL
                    FENREVELProvider = DBProviderTypes.mySQL
                Case DBProviderTypes.MongoDB
                    FENREVELProvider = DBProviderTypes.MongoDB
                Case DBProviderTypes.Cassandra
                    FENREVELProvider = DBProviderTypes.Cassandra
                Case DBProviderTypes.PostgreSQL
                    FENREVELProvider = DBProviderTypes.PostgreSQL
                Case DBProviderTypes.MariaDB
                    FENREVELProvider = DBProviderTypes.MariaDB
                Case DBProviderTypes.SQLite
                    FENREVELProvider = DBProviderTypes.SQLite
                Case DBProviderTypes.InfluxDB
                    FENREVELProvider = DBProviderTypes.InfluxDB
            End Select

            ' Both cleaned database-name forms are computed from the possibly lowercased or
            ' substituted m_DatabaseName, so they follow the provider adjustments above.
            m_DatabaseNameClean = FENREVELDataLog.CleanDBFieldName(m_DatabaseName, True, FENREVELProvider, True, False, CleanDBFieldTypes.CleanWithoutWrap)
            m_DatabaseNameComplete = FENREVELDataLog.CleanDBFieldName(m_DatabaseName, True, FENREVELProvider, True, False, CleanDBFieldTypes.Complete)

            m_TableName = CStr(ArrayOfItems(11))
            ' The cleaned table name seeds the schema and short-name split. Its dot test decides
            ' whether a schema prefix is present.
            m_TableNameClean = FENREVELDataLog.CleanDBFieldName(m_TableName, True, FENREVELProvider, True, False, CleanDBFieldTypes.CleanWithoutWrap)
            m_TableCleanSchema = "dbo"
            m_TableCleanShortName = m_TableNameClean
            ' Splits at the first dot for the SQL Server kinds only: "dbo.Alarms" gives schema
            ' "dbo" and short name "Alarms". A leading dot, such as ".Alarms", fails the dot > 0
            ' test and keeps the defaults.
            If (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) AndAlso m_TableNameClean.Contains(".") Then
                Dim dot As Integer = m_TableNameClean.IndexOf(".")
                If dot > 0 Then
                    m_TableCleanSchema = m_TableNameClean.Remove(dot)
                    m_TableCleanShortName = m_TableNameClean.Remove(0, dot + 1)
                End If
            End If

            ' Oracle keeps the table name exactly as configured. Every other provider gets the
            ' Complete form from CleanDBFieldName.
            If FENREVELProvider = DBProviderTypes.Oracle Then
                m_TableNameComplete = m_TableName
            Else
                m_TableNameComplete = FENREVELDataLog.CleanDBFieldName(m_TableName, True, FENREVELProvider, True, False, CleanDBFieldTypes.Complete)
            End If

            m_TableNameCompleteFinal = m_TableNameComplete
            If m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                ' Turns every dot into "].[", so a name written as [dbo.Alarms] becomes
                ' [dbo].[Alarms]. With two dots, each one is split the same way.
                m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                m_TableNameCompleteFinal = m_TableNameComplete
            End If

            ' Authentication settings follow. The user name and password are used by StartDBConn
            ' and are embedded in plain form into the built connection string.
            m_UseWinNTAuthentication = CBool(ArrayOfItems(12))
            m_DBUserName = CStr(ArrayOfItems(13))
            m_DBPassword = CStr(ArrayOfItems(14))

            ' Stored now so the header built by InitResultsArray, including the one built on the
            ' date-parse failure path below, carries the caller's index.
            m_MatchingIndex = CInt(ArrayOfItems(15))

            ' Date-range mode: items 16 and 17 are start and end time strings, item 18 is the
            ' version, items 19 to 27 are filters and items 31 to 41 are optional extras.
            If DateSelectType = 1 Then
                ' The culture is built from a fixed identifier with user overrides allowed, so
                ' parsing does not depend on the culture of the current thread.
                Dim enUSFormat As IFormatProvider = New CultureInfo(&H409, True)
                Dim startTime As String = CStr(ArrayOfItems(16))
                Dim endTime As String = CStr(ArrayOfItems(17))
                ' If either time fails to parse, the failure is logged and only a header is
                ' produced, and no connection is attempted. Because m_VersionNumber is not yet
                ' read, header slot 0 gets format code 1 in that case.
                Try
                    m_StartDateTime = Convert.ToDateTime(startTime, enUSFormat)
                    m_EndDateTime = Convert.ToDateTime(endTime, enUSFormat)
                Catch ex As Exception
                    If m_LogErrors Then LogError("ClassReadAlarmDB: Constructor: m_Name: " & m_Name & " Exception: " & ex.Message)
                    InitResultsArray()
                    m_DataReady = True
                    Exit Sub
                End Try

                ' Filters exist only for version 2 or later. Item 27, the on/off switch, is read
                ' first, so an array shorter than 28 entries with a version of 2 or more throws
                ' into the outer handler with DataReady still False.
                m_VersionNumber = CInt(ArrayOfItems(18))
                If m_VersionNumber >= 2 Then
                    m_UseFilters = CBool(ArrayOfItems(27))
                    If m_UseFilters Then
                        ' Group and type filters must arrive as String arrays. A Nothing or empty
                        ' array adds no clause for that filter in OpenComplete.
                        m_FilterAlarmGroups = CType(ArrayOfItems(19), String())
                        m_FilterMinPriority = CInt(ArrayOfItems(20))
                        m_FilterMaxPriority = CInt(ArrayOfItems(21))
                        m_FilterAlarmTypes = CType(ArrayOfItems(22), String())
                        m_FilterIncludeActive = CBool(ArrayOfItems(23))
                        m_FilterIncludeActiveAcked = CBool(ArrayOfItems(24))
                        m_FilterIncludeNotActive = CBool(ArrayOfItems(25))
                        m_FilterIncludeNotActiveAcked = CBool(ArrayOfItems(26))
                    End If
                End If


                ' Each optional trailing item is read only if the array reaches it. For example, a
                ' 33-entry array sets the port (item 31) and the row cap (item 32) but keeps the
                ' time offset at 0.
                If ArrayOfItems.GetLength(0) > 31 Then m_PortNumber = CInt(ArrayOfItems(31))
                If ArrayOfItems.GetLength(0) > 32 Then m_MaxNumberOfRecords = CInt(ArrayOfItems(32))
                If ArrayOfItems.GetLength(0) > 33 Then m_TimeOffset = CInt(ArrayOfItems(33))

                ' The two Oracle TNS items are read together, only when both exist; an array of
                ' exactly 35 entries sets neither.
                If ArrayOfItems.GetLength(0) > 35 Then
                    m_OracleUseTNSNamesFile = CBool(ArrayOfItems(34))
                    m_OracleTNSNamesFolder = CStr(ArrayOfItems(35))
                End If

                ' The SSL mode comes through CInt and is assigned to the enum field. Item 41
                ' overrides the TrustServerCertificate default.
                If ArrayOfItems.GetLength(0) > 40 Then m_MySQLSSLMode = CInt(ArrayOfItems(40))
                If ArrayOfItems.GetLength(0) > 41 Then m_TrustServerCertificate = CBool(ArrayOfItems(41))

            Else

                ' Query mode: item 16 is a clause appended after "FROM table" and written with
                ' bracket quoting. MySQL gets backticks and Oracle double quotes, so
                ' "[AlarmDateTime]" becomes `AlarmDateTime` or "AlarmDateTime" respectively.
                m_QueryString = CStr(ArrayOfItems(16))
                If m_QueryString <> "" Then
                    If m_DBProvider = DBProviderTypes.mySQL Then
                        m_QueryString = m_QueryString.Replace("[", "`").Replace("]", "`")
                    End If
                    If m_DBProvider = DBProviderTypes.Oracle Then
                        m_QueryString = m_QueryString.Replace("[", """").Replace("]", """")
                    End If
                End If

                ' In query mode the version sits at item 17, one place earlier than in date mode,
                ' and there are no filter items.
                m_VersionNumber = CInt(ArrayOfItems(17))

                ' The same optional extras as in date mode, each at an index ten lower: port 21,
                ' row cap 22, time offset 23, TNS 24 and 25, SSL 30, trust certificate 31.
                If ArrayOfItems.GetLength(0) > 21 Then m_PortNumber = CInt(ArrayOfItems(21))
                If ArrayOfItems.GetLength(0) > 22 Then m_MaxNumberOfRecords = CInt(ArrayOfItems(22))
                If ArrayOfItems.GetLength(0) > 23 Then m_TimeOffset = CInt(ArrayOfItems(23))

                If ArrayOfItems.GetLength(0) > 25 Then
                    m_OracleUseTNSNamesFile = CBool(ArrayOfItems(24))
                    m_OracleTNSNamesFolder = CStr(ArrayOfItems(25))
                End If

                If ArrayOfItems.GetLength(0) > 30 Then m_MySQLSSLMode = CInt(ArrayOfItems(30))
                If ArrayOfItems.GetLength(0) > 31 Then m_TrustServerCertificate = CBool(ArrayOfItems(31))

                ' Set last in this branch, so it is True only when the array holds a query-mode
                ' layout. Filters and the date range stay unused.
                m_UseQueryString = True
            End If


            ' Derives the per-record field count from the version: 6 or more gives 20, 5 gives 18,
            ' 1 to 4 gives 14, and 0 or a negative value keeps the default 13.
            If m_VersionNumber > 0 Then
                If m_VersionNumber >= 6 Then
                    m_NumberOfAlarmFields = 20
                ElseIf m_VersionNumber >= 5 Then
                    m_NumberOfAlarmFields = 18
                Else
                    m_NumberOfAlarmFields = 14
                End If
            End If

            ' CSV reading stops here. Whatever m_ReadFromDB says, no header is built and no
            ' database is contacted.
            If m_ReadFromCSV Then
                m_DataReady = True
                Exit Sub
            End If

            ' InitResultsArray must run before StartDBConn, because the open continuation appends
            ' row fields after the header entries and writes the record count into list index 3.
            InitResultsArray()
            StartDBConn()

        Catch ex As Exception
            ' Any cast or index failure above lands here. DataReady is not set on this path, and
            ' any header already built stays in place.
            If m_LogErrors Then LogError("ClassReadAlarmDB: New: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds a provider-specific connection string from the settings, then opens the connection on
    ''' a background task. On success the task continues into OpenComplete; on failure it sets
    ''' DataReady True with only the header in place.
    ''' </summary>
    Private Sub StartDBConn()
        Try

            Dim ConnectionString As String
            Select Case m_DBProvider
                Case DBProviderTypes.mySQL
                    ' The MySQL string quotes each value in single quotes and doubles any quote
                    ' inside the user name or password, so a user a'b becomes user id='a''b'. The
                    ' database name is appended as already lowercased by the constructor.
                    If m_DBServerName = "(local)" Then m_DBServerName = "localhost"
                    ConnectionString = "server='" & m_DBServerName & "';"
                    If m_DBUserName <> "" Then ConnectionString += " user id='" & m_DBUserName.Replace("'", "''") & "';"
                    If m_DBPassword <> "" Then ConnectionString += " password='" & m_DBPassword.Replace("'", "''") & "';"
                    If m_PortNumber <> 0 Then ConnectionString += " port=" & m_PortNumber.ToString & ";"
                    ConnectionString += " database='" & m_DatabaseName & "';"
                    ' Pooling is turned off, so opening this connection creates a new physical
                    ' session rather than reusing a pooled one.
                    ConnectionString += " pooling=false;"

                    ' Maps the three SSL modes to SslMode keywords. Any other enum value adds no
                    ' SslMode entry and leaves the connector's own default.
                    Select Case m_MySQLSSLMode
                        Case ClassFENREVELProperties.MySQLSSLModes.None
                            ConnectionString += " SslMode=Disabled;"
                        Case ClassFENREVELProperties.MySQLSSLModes.Preferred
                            ConnectionString += " SslMode=Preferred;"
                        Case ClassFENREVELProperties.MySQLSSLModes.Required
                            ConnectionString += " SslMode=Required;"
                    End Select

                Case DBProviderTypes.MSAccess
                    Dim ProviderString As String = "Microsoft.Jet.OLEDB.4.0"
                    ' The provider is chosen by file extension: a name ending in ".accdb", in any
                    ' case, gets the ACE provider string, and any other name gets the Jet one. The
                    ' database name is used as the file path.
                    If m_DatabaseName.ToUpper.EndsWith(".ACCDB") Then ProviderString = "Microsoft.ACE.OLEDB.12.0"
                    ConnectionString = "Provider=" & ProviderString & ";" & "Data Source=" & m_DatabaseName

                Case DBProviderTypes.ODBC
                    ' For ODBC the database name is taken as a DSN through the MSDASQL provider.
                    ConnectionString = "Provider=MSDASQL; " & "DSN=" & m_DatabaseName

                Case DBProviderTypes.Oracle

                    ' If the Oracle database setting already contains descriptor or keyword text,
                    ' such as "(DESCRIPTION" or "DATA SOURCE=", it is used as the whole connection
                    ' string. m_DBUserName and m_DBPassword are not added in this branch.
                    If m_DatabaseName.ToUpper.Contains("(SERVICE_NAME") _
                        Or m_DatabaseName.ToUpper.Contains("PORT=") _
                        Or m_DatabaseName.ToUpper.Contains("ADDRESS_LIST") _
                        Or m_DatabaseName.ToUpper.Contains("PROTOCOL=") _
                        Or m_DatabaseName.ToUpper.Contains("(DESCRIPTION") _
                        Or m_DatabaseName.ToUpper.Contains("DATA SOURCE=") Then
                        ConnectionString = m_DatabaseName
                    ElseIf m_DatabaseName.ToUpper.Contains(":") Then
                        ' We are using the new format where the server name actually contains the entire connection.
                        Dim builder = New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder()
                        ' A name with a colon (host:port/service style) becomes the DataSource
                        ' directly, with the stored credentials and a 120-second connection
                        ' timeout.
                        builder.DataSource = m_DatabaseName
                        builder.UserID = m_DBUserName
                        builder.Password = m_DBPassword
                        builder.ConnectionTimeout = 120
                        ConnectionString = builder.ConnectionString
                    Else
                        ' In the fallback, an empty server becomes "localhost", and the "//"
                        ' prefix is dropped for localhost or for a server that already starts with
                        ' "//". The DataSource itself comes from OracleDataSource with the server,
                        ' port and database.
                        Dim slashes = "//"
                        If m_DBServerName = "" Then m_DBServerName = "localhost"
                        If m_DBServerName.ToLower = "localhost" Or m_DBServerName.StartsWith("//") Then slashes = ""
                        Dim builder = New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder()
                        builder.DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(slashes, m_DBServerName, m_PortNumber, m_DatabaseName)
                        ' If() turns a Nothing user name or password into an empty string before
                        ' it is assigned to the builder.
                        builder.UserID = If(m_DBUserName, "")
                        builder.Password = If(m_DBPassword, "")
                        ConnectionString = builder.ConnectionString
                    End If

                Case DBProviderTypes.SQLServerDesktop_MDSE

                    ' The SQLServerDesktop_MDSE kind reverses the MySQL and plain SQL Server
                    ' mapping and turns "localhost" into "(local)".
                    If m_DBServerName = "localhost" Then m_DBServerName = "(local)"
                    Dim builder = New System.Data.SqlClient.SqlConnectionStringBuilder()
                    ' Adds a port suffix only for non-default ports: server "db01" with port 1500
                    ' becomes DataSource "db01,1500", while port 0 or 1433 leaves "db01".
                    If m_PortNumber <> 0 AndAlso m_PortNumber <> 1433 Then
                        builder.DataSource = m_DBServerName & "," & m_PortNumber.ToString
                    Else
                        builder.DataSource = m_DBServerName
                    End If
                    builder.InitialCatalog = m_DatabaseName
                    ' Integrated security and explicit credentials exclude each other here; the
                    ' user name and password are set only when m_UseWinNTAuthentication is False.
                    If m_UseWinNTAuthentication Then
                        builder.IntegratedSecurity = True
                    Else
                        builder.IntegratedSecurity = False
                        builder.UserID = m_DBUserName
                        builder.Password = m_DBPassword
                    End If
                    If m_TrustServerCertificate Then builder.TrustServerCertificate = True
                    ' A 30-second connect timeout applies to opening only. Query execution gets
                    ' its own 600-second CommandTimeout in OpenComplete.
                    builder.ConnectTimeout = 30
                    ConnectionString = builder.ConnectionString

                Case DBProviderTypes.SQLServer
                    ' Plain SQL Server maps "(local)" to "localhost". Apart from that, this block
                    ' matches the desktop case above.
                    If m_DBServerName = "(local)" Then m_DBServerName = "localhost"
                    Dim builder = New System.Data.SqlClient.SqlConnectionStringBuilder()
                    If m_PortNumber <> 0 AndAlso m_PortNumber <> 1433 Then
                        builder.DataSource = m_DBServerName & "," & m_PortNumber.ToString
                    Else
                        builder.DataSource = m_DBServerName
                    End If
                    builder.InitialCatalog = m_DatabaseName
                    If m_UseWinNTAuthentication Then
                        builder.IntegratedSecurity = True
                    Else
                        builder.IntegratedSecurity = False
                        builder.UserID = m_DBUserName
                        builder.Password = m_DBPassword
                    End If
                    If m_TrustServerCertificate Then builder.TrustServerCertificate = True
                    builder.ConnectTimeout = 30
                    ConnectionString = builder.ConnectionString

                Case Else
                    ' Providers not listed get an empty string. The opening block below has no
                    ' branch for them, so no connection is made.
                    ConnectionString = ""
            End Select

            Try
                If m_DBProvider = DBProviderTypes.mySQL Then
                    ' A new MySQL connection is created for every call, unlike the SQL Server and
                    ' Oracle branches, which reuse an existing object.
                    Me.m_mySQLConn = New MySqlConnection
                    m_mySQLConn.ConnectionString = ConnectionString

                    ' The task is created unstarted so its continuation is attached before Start.
                    ' This way, the success and failure handling below always runs after Open,
                    ' however fast Open returns.
                    Dim t As Task = New Task(Sub()
                                                 Me.m_mySQLConn.Open()
                                             End Sub)
                    ' The continuation runs OpenComplete on a thread-pool thread only when Open
                    ' completed normally, so every query and read happens off the constructing
                    ' thread.
                    t.ContinueWith(Sub(tt)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           OpenComplete()
                                       Else
                                           Dim ExceptionMessage As String
                                           ' A faulted task wraps the Open exception in an
                                           ' AggregateException, so the inner exception's message
                                           ' is logged. A cancelled task logs "Unknown Exception".
                                           If tt.Status = TaskStatus.Faulted Then
                                               ExceptionMessage = tt.Exception.InnerException.Message
                                           Else
                                               ExceptionMessage = "Unknown Exception"
                                           End If
                                           ' A failed open still sets DataReady True, leaving
                                           ' ResultData as the header-only array with a record
                                           ' count of 0.
                                           m_DataReady = True
                                           If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: m_Name: " & m_Name & " Exception: " & ExceptionMessage)
                                       End If
                                   End Sub)
                    t.Start()


                ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' Reuses a connection object if one already exists, then replaces its
                    ' connection string before opening.
                    If m_sqlCn Is Nothing Then m_sqlCn = New Microsoft.Data.SqlClient.SqlConnection
                    m_sqlCn.ConnectionString = ConnectionString
                    Dim t As Task = New Task(Sub()
                                                 Me.m_sqlCn.Open()
                                             End Sub)
                    t.ContinueWith(Sub(tt)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           OpenComplete()
                                       Else
                                           Dim ExceptionMessage As String
                                           If tt.Status = TaskStatus.Faulted Then
                                               ExceptionMessage = tt.Exception.InnerException.Message
                                           Else
                                               ExceptionMessage = "Unknown Exception"
                                           End If
                                           m_DataReady = True
                                           If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: m_Name: " & m_Name & " Exception: " & ExceptionMessage)
                                       End If
                                   End Sub)
                    t.Start()


                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                    If m_OracleConn Is Nothing Then m_OracleConn = New OracleConnection
                    ' The TNS folder is applied only when the flag is set, and before the
                    ' connection string is assigned, so names in the data source can resolve
                    ' against that folder.
                    If m_OracleUseTNSNamesFile Then m_OracleConn.TnsAdmin = m_OracleTNSNamesFolder
                    m_OracleConn.ConnectionString = ConnectionString

                    Dim t As Task = New Task(Sub()
                                                 Me.m_OracleConn.Open()
                                             End Sub)
                    t.ContinueWith(Sub(tt)
                                       If tt.Status = TaskStatus.RanToCompletion Then
                                           OpenComplete()
                                       Else
                                           Dim ExceptionMessage As String
                                           If tt.Status = TaskStatus.Faulted Then
                                               ExceptionMessage = tt.Exception.InnerException.Message
                                           Else
                                               ExceptionMessage = "Unknown Exception"
                                           End If
                                           m_DataReady = True
                                           If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: m_Name: " & m_Name & " Exception: " & ExceptionMessage)
                                       End If
                                   End Sub)
                    t.Start()

                End If

            Catch ex As Exception
                ' Errors raised while creating the connection or starting the task end the read
                ' with only the header, and DataReady True.
                If m_LogErrors Then LogError("ClassReadAlarmDB: StartDBConn: m_Name: " & m_Name & " Exception: " & ex.Message)
                m_DataReady = True
                Exit Sub
            End Try

        Catch ex As Exception
            ' Failures from the connection-string code reach this outer handler, which only logs
            ' and leaves DataReady False.
            If m_LogErrors Then LogError("ClassReadAlarmDB: StartDBConn: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Makes a filter value fit inside a single-quoted SQL literal. Nothing becomes "". Every
    ''' provider doubles single quotes, and MySQL first doubles backslashes: O'Neil\x becomes
    ''' O''Neil\\x for MySQL and O''Neil\x elsewhere.
    ''' </summary>
    Private Function EscapeSQLValue(Value As String) As String
        If Value Is Nothing Then Return ""
        Dim escaped As String = Value
        If m_DBProvider = DBProviderTypes.mySQL Then escaped = escaped.Replace("\", "\\")
        Return escaped.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Runs as the continuation after a successful open. It builds the SELECT from the column list,
    ''' the table name and either the date range with filters or the query fragment, executes it,
    ''' flattens each row into m_ResultArrayList, stores the row total in header slot 3 and rebuilds
    ''' m_ResultData. DataReady is set True at the end even when the query step fails.
    ''' </summary>
    Private Sub OpenComplete()
        Try

            ' Changes the culture of this pool thread only, and before any date is formatted, so
            ' date literals are formatted under en-CA rather than fr-CA.
            If m_ForceToenCA Then CurrentThread.CurrentCulture = New CultureInfo("en-CA")

            ' Counts rows copied, plus one for the cap marker when it is added. The final value is
            ' written into header slot 3.
            Dim TotalNumberOfRecords As Integer = 0

            Dim ActiveResult As ULong
            Dim BooleanValue As Boolean
            Dim CommandString As String

            Dim mySQLReader As MySqlDataReader = Nothing
            Dim sqlReader As Microsoft.Data.SqlClient.SqlDataReader = Nothing
            Dim OracleReader As OracleDataReader = Nothing
            Dim FieldName As String = "ExecuteReader Error"

            ' MySQL and Oracle get unquoted column names, and every other provider gets bracketed
            ' names. With version 5 or more, four extra columns are added; Oracle's last column is
            ' AlarmComment where the others use Comment.
            If m_DBProvider = DBProviderTypes.Oracle Or m_DBProvider = DBProviderTypes.mySQL Then
                If m_VersionNumber >= 5 Then
                    If m_DBProvider = DBProviderTypes.Oracle Then
                        CommandString = "SELECT AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser, Units, AlarmLimit, Document, AlarmComment"
                    Else
                        CommandString = "SELECT AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser, Units, AlarmLimit, Document, Comment"
                    End If
                Else
                    ' Versions 0 to 4 all select AckedUser, but the reader loops read it only when
                    ' the version is above 0.
                    CommandString = "SELECT AlarmID, AlarmType, AlarmGroup, Priority, AlarmText, Active, Acked, TimeDelay, AlarmValue, ClearedValue, AlarmDateTime, ClearedDateTime, AckedDateTime, AckedUser"
                End If
            Else
                If m_VersionNumber >= 5 Then
                    CommandString = "SELECT [AlarmID], [AlarmType], [AlarmGroup], [Priority], [AlarmText], [Active], [Acked], [TimeDelay], [AlarmValue], [ClearedValue], [AlarmDateTime], [ClearedDateTime], [AckedDateTime], [AckedUser], [Units], [AlarmLimit], [Document], [Comment]"
                Else
                    CommandString = "SELECT [AlarmID], [AlarmType], [AlarmGroup], [Priority], [AlarmText], [Active], [Acked], [TimeDelay], [AlarmValue], [ClearedValue], [AlarmDateTime], [ClearedDateTime], [AckedDateTime], [AckedUser]"
                End If
            End If

            ' Replaces the placeholder "WHERE TheDateAndTimeFieldName" in a caller's fragment with
            ' the real column, so "WHERE TheDateAndTimeFieldName > x" becomes "WHERE AlarmDateTime
            ' > x".
            If m_UseQueryString Then
                m_QueryString = m_QueryString.Replace("WHERE TheDateAndTimeFieldName", "WHERE AlarmDateTime")
            End If

            ' Each provider branch has the same shape: FROM table, then either the fragment or a
            ' Between range with optional filters, then ORDER BY AlarmDateTime. Only the quoting
            ' and the date literal syntax differ.
            Select Case m_DBProvider
                Case DBProviderTypes.mySQL
                    If m_UseQueryString Then
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
                    Else
                        ' Date-range mode wraps both bounds, formatted with SQLDateFormat, in
                        ' single quotes. Between includes both ends, so rows stamped exactly at
                        ' the start or end time are returned.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " WHERE AlarmDateTime Between '" & m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat) & "' And '" & m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat) & "'"
                        If m_UseFilters Then
                            If Not m_FilterAlarmGroups Is Nothing Then
                                If m_FilterAlarmGroups.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    ' The variable named first is False before the first item and
                                    ' True after it, so " OR " goes only between items: groups
                                    ' {"A","B"} produce " AND (AlarmGroup = 'A' OR AlarmGroup =
                                    ' 'B')".
                                    Dim first As Boolean = False
                                    For Each alarmgroup In m_FilterAlarmGroups
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmGroup = '" & EscapeSQLValue(alarmgroup) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If Not m_FilterAlarmTypes Is Nothing Then
                                If m_FilterAlarmTypes.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmtype In m_FilterAlarmTypes
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmType = '" & EscapeSQLValue(alarmtype) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            ' Emits Active = 1 when only active kinds are requested, and Active =
                            ' 0 when only not-active kinds are. For example, IncludeActive alone
                            ' gives Active = 1, while IncludeActive with IncludeNotActive gives no
                            ' Active clause.
                            If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 1"
                            ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 0"
                            End If
                            ' Emits Acked = 1 when only the acked kinds are requested, and Acked =
                            ' 0 when only unacked kinds are. IncludeActive alone therefore yields
                            ' " AND Active = 1 AND Acked = 0", and setting all four flags yields
                            ' no Active or Acked clause.
                            If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 1"
                            ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 0"
                            End If
                            ' The priority range is always appended when filters are on. With min
                            ' 0 and max 0 it keeps only priority-0 rows.
                            CommandString &= " AND (Priority >= " & m_FilterMinPriority.ToString & " AND Priority <= " & m_FilterMaxPriority.ToString & ")"
                        End If
                    End If
                    ' Rows come back in ascending AlarmDateTime order, so the cap marker, when
                    ' added, follows the earliest rows.
                    CommandString &= " ORDER BY AlarmDateTime"

                Case DBProviderTypes.MSAccess
                    If m_UseQueryString Then
                        ' In query mode every single quote in the fragment becomes #, the date
                        ' delimiter used in the Between clause below, so '…' date literals become
                        ' #…#.
                        m_QueryString = m_QueryString.Replace("'", "#")
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
                    Else
                        Dim firstDate As String
                        Dim secondDate As String
                        ' HistoryDateFormat replaces SQLDateFormat for the bounds when
                        ' EnableHistoryDateFormat is on. The same choice is made for ODBC and both
                        ' SQL Server kinds.
                        If EnableHistoryDateFormat Then
                            firstDate = m_StartDateTime.ToString(HistoryDateFormat)
                            secondDate = m_EndDateTime.ToString(HistoryDateFormat)
                        Else
                            firstDate = m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                            secondDate = m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                        End If
                        ' Date bounds are wrapped in # rather than quotes, while filter values
                        ' elsewhere in the clause still use single quotes.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " WHERE [AlarmDateTime] Between #" & firstDate & "# And #" & secondDate & "#"
                        If m_UseFilters Then
                            If Not m_FilterAlarmGroups Is Nothing Then
                                If m_FilterAlarmGroups.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmgroup In m_FilterAlarmGroups
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmGroup = '" & EscapeSQLValue(alarmgroup) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If Not m_FilterAlarmTypes Is Nothing Then
                                If m_FilterAlarmTypes.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmtype In m_FilterAlarmTypes
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmType = '" & EscapeSQLValue(alarmtype) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 1"
                            ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 0"
                            End If
                            If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 1"
                            ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 0"
                            End If
                            CommandString &= " AND (Priority >= " & m_FilterMinPriority.ToString & " AND Priority <= " & m_FilterMaxPriority.ToString & ")"
                        End If
                    End If

                    CommandString &= " ORDER BY [AlarmDateTime]"

                Case DBProviderTypes.ODBC
                    If m_UseQueryString Then
                        ' ODBC handles the fragment exactly as the MSAccess case does, turning
                        ' quotes into # and using bracketed column names.
                        m_QueryString = m_QueryString.Replace("'", "#")
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
                    Else


                        Dim firstDate As String
                        Dim secondDate As String
                        If EnableHistoryDateFormat Then
                            firstDate = m_StartDateTime.ToString(HistoryDateFormat)
                            secondDate = m_EndDateTime.ToString(HistoryDateFormat)
                        Else
                            firstDate = m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                            secondDate = m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                        End If
                        ' Same # delimited Between as MSAccess, using the same history-format
                        ' choice for the bounds.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " WHERE [AlarmDateTime] Between #" & firstDate & "# And #" & secondDate & "#"
                        If m_UseFilters Then
                            If Not m_FilterAlarmGroups Is Nothing Then
                                If m_FilterAlarmGroups.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmgroup In m_FilterAlarmGroups
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmGroup = '" & EscapeSQLValue(alarmgroup) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If Not m_FilterAlarmTypes Is Nothing Then
                                If m_FilterAlarmTypes.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmtype In m_FilterAlarmTypes
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmType = '" & EscapeSQLValue(alarmtype) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 1"
                            ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 0"
                            End If
                            If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 1"
                            ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 0"
                            End If
                            CommandString &= " AND (Priority >= " & m_FilterMinPriority.ToString & " AND Priority <= " & m_FilterMaxPriority.ToString & ")"
                        End If
                    End If
                    CommandString &= " ORDER BY [AlarmDateTime]"

                Case DBProviderTypes.Oracle
                    If m_UseQueryString Then
                        ' Rewrites the fragment's Between clause with three textual replacements
                        ' applied in order, to wrap the bounds in TO_DATE calls using the
                        ' MM-DD-YYYY HH24:MI:SS mask.
                        m_QueryString = m_QueryString.Replace("Between", "Between TO_DATE('")
                        m_QueryString = m_QueryString.Replace("' And '", "','MM-DD-YYYY HH24:MI:SS') AND TO_DATE('")
                        m_QueryString = m_QueryString.Replace("'", "','MM-DD-YYYY HH24:MI:SS')")
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
                    Else
                        ' Both bounds are formatted as MM-dd-yyyy HH:mm:ss on the .NET side, which
                        ' lines up field by field with the MM-DD-YYYY HH24:MI:SS mask passed to
                        ' TO_DATE.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " WHERE AlarmDateTime Between TO_DATE('" & m_StartDateTime.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS') AND TO_DATE('" & m_EndDateTime.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
                        If m_UseFilters Then
                            If Not m_FilterAlarmGroups Is Nothing Then
                                If m_FilterAlarmGroups.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmgroup In m_FilterAlarmGroups
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmGroup = '" & EscapeSQLValue(alarmgroup) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If Not m_FilterAlarmTypes Is Nothing Then
                                If m_FilterAlarmTypes.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmtype In m_FilterAlarmTypes
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmType = '" & EscapeSQLValue(alarmtype) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 1"
                            ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 0"
                            End If
                            If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 1"
                            ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 0"
                            End If
                            CommandString &= " AND (Priority >= " & m_FilterMinPriority.ToString & " AND Priority <= " & m_FilterMaxPriority.ToString & ")"
                        End If
                    End If
                    CommandString &= " ORDER BY AlarmDateTime"

                Case DBProviderTypes.SQLServer
                    If m_UseQueryString Then
                        ' SQL Server kinds take the fragment without any rewriting, since it is
                        ' already written with bracket quoting.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
                    Else
                        Dim firstDate As String
                        Dim secondDate As String
                        If EnableHistoryDateFormat Then
                            firstDate = m_StartDateTime.ToString(HistoryDateFormat)
                            secondDate = m_EndDateTime.ToString(HistoryDateFormat)
                        Else
                            firstDate = m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                            secondDate = m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                        End If
                        ' Bounds are single-quoted strings formatted with HistoryDateFormat or
                        ' SQLDateFormat, so the server parses them as date text.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " WHERE [AlarmDateTime] Between '" & firstDate & "' And '" & secondDate & "'"
                        If m_UseFilters Then
                            If Not m_FilterAlarmGroups Is Nothing Then
                                If m_FilterAlarmGroups.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmgroup In m_FilterAlarmGroups
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmGroup = '" & EscapeSQLValue(alarmgroup) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If Not m_FilterAlarmTypes Is Nothing Then
                                If m_FilterAlarmTypes.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmtype In m_FilterAlarmTypes
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmType = '" & EscapeSQLValue(alarmtype) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 1"
                            ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 0"
                            End If
                            If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 1"
                            ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 0"
                            End If
                            CommandString &= " AND (Priority >= " & m_FilterMinPriority.ToString & " AND Priority <= " & m_FilterMaxPriority.ToString & ")"
                        End If
                    End If
                    CommandString &= " ORDER BY [AlarmDateTime]"

                Case DBProviderTypes.SQLServerDesktop_MDSE
                    If m_UseQueryString Then
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
                    Else
                        Dim firstDate As String
                        Dim secondDate As String
                        If EnableHistoryDateFormat Then
                            firstDate = m_StartDateTime.ToString(HistoryDateFormat)
                            secondDate = m_EndDateTime.ToString(HistoryDateFormat)
                        Else
                            firstDate = m_StartDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                            secondDate = m_EndDateTime.ToString(FENREVELDataLog.SQLDateFormat)
                        End If
                        ' The SQLServerDesktop_MDSE kind builds the same WHERE clause as plain SQL
                        ' Server.
                        CommandString &= " FROM " & m_TableNameCompleteFinal & " WHERE [AlarmDateTime] Between '" & firstDate & "' And '" & secondDate & "'"
                        If m_UseFilters Then
                            If Not m_FilterAlarmGroups Is Nothing Then
                                If m_FilterAlarmGroups.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmgroup In m_FilterAlarmGroups
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmGroup = '" & EscapeSQLValue(alarmgroup) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If Not m_FilterAlarmTypes Is Nothing Then
                                If m_FilterAlarmTypes.GetLength(0) > 0 Then
                                    CommandString &= " AND ("
                                    Dim first As Boolean = False
                                    For Each alarmtype In m_FilterAlarmTypes
                                        If first Then CommandString &= " OR "
                                        first = True
                                        CommandString &= "AlarmType = '" & EscapeSQLValue(alarmtype) & "'"
                                    Next
                                    CommandString &= ")"
                                End If
                            End If
                            If (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And Not (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 1"
                            ElseIf Not (m_FilterIncludeActive Or m_FilterIncludeActiveAcked) And (m_FilterIncludeNotActive Or m_FilterIncludeNotActiveAcked) Then
                                CommandString &= " AND Active = 0"
                            End If
                            If (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And Not (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 1"
                            ElseIf Not (m_FilterIncludeActiveAcked Or m_FilterIncludeNotActiveAcked) And (m_FilterIncludeActive Or m_FilterIncludeNotActive) Then
                                CommandString &= " AND Acked = 0"
                            End If
                            CommandString &= " AND (Priority >= " & m_FilterMinPriority.ToString & " AND Priority <= " & m_FilterMaxPriority.ToString & ")"
                        End If
                    End If
                    CommandString &= " ORDER BY [AlarmDateTime]"

            End Select

            Try
                If m_DBProvider = DBProviderTypes.mySQL Then
                    ' Only these three providers execute the command. MySQL keeps the connector's
                    ' default command timeout, while SQL Server and Oracle allow 600 seconds.
                    Dim mySqlCmd As MySqlCommand = New MySqlCommand(CommandString, m_mySQLConn)
                    mySQLReader = mySqlCmd.ExecuteReader
                ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    Dim sqlCmd As Microsoft.Data.SqlClient.SqlCommand = New Microsoft.Data.SqlClient.SqlCommand(CommandString, m_sqlCn)
                    sqlCmd.CommandTimeout = 600
                    sqlReader = sqlCmd.ExecuteReader
                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                    Dim oraCmd As OracleCommand = New OracleCommand(CommandString, m_OracleConn)
                    oraCmd.CommandTimeout = 600
                    OracleReader = oraCmd.ExecuteReader
                End If

                ' Every row appends its fields in a fixed order (AlarmID through AckedDateTime,
                ' then the version-gated extras), so the flat array can be sliced into records of
                ' m_NumberOfAlarmFields each.
                If m_DBProvider = DBProviderTypes.mySQL Then
                    If Not mySQLReader Is Nothing Then
                        Do While mySQLReader.Read

                            Try

                                ' FieldName records which column is being read, so a conversion
                                ' failure in the per-row or outer handler can be logged with the
                                ' column that caused it.
                                FieldName = "AlarmID"
                                ' Database NULL becomes Nothing, which keeps the slot so later
                                ' fields of the row stay at their positions.
                                If mySQLReader("AlarmID") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("AlarmID"))
                                End If

                                FieldName = "AlarmType"
                                If mySQLReader("AlarmType") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("AlarmType"))
                                End If

                                FieldName = "AlarmGroup"
                                If mySQLReader("AlarmGroup") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("AlarmGroup"))
                                End If

                                FieldName = "Priority"
                                If mySQLReader("Priority") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("Priority"))
                                End If

                                FieldName = "AlarmText"
                                If mySQLReader("AlarmText") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("AlarmText"))
                                End If

                                FieldName = "Active"
                                If mySQLReader("Active") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    ' Active is read as a ULong, and only a value equal to 1
                                    ' becomes True; 0 and any other value become False.
                                    ActiveResult = mySQLReader("Active")
                                    If (ActiveResult.Equals(ULong.Parse("1"))) Then BooleanValue = True Else BooleanValue = False
                                    m_ResultArrayList.Add(BooleanValue)
                                End If

                                FieldName = "Acked"
                                If mySQLReader("Acked") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    ActiveResult = mySQLReader("Acked")
                                    If (ActiveResult.Equals(ULong.Parse("1"))) Then BooleanValue = True Else BooleanValue = False
                                    m_ResultArrayList.Add(BooleanValue)
                                End If

                                FieldName = "TimeDelay"
                                If mySQLReader("TimeDelay") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("TimeDelay"))
                                End If

                                FieldName = "AlarmValue"
                                If mySQLReader("AlarmValue") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("AlarmValue"))
                                End If

                                FieldName = "ClearedValue"
                                If mySQLReader("ClearedValue") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(mySQLReader("ClearedValue"))
                                End If

                                FieldName = "AlarmDateTime"
                                If mySQLReader("AlarmDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    ' Each timestamp is passed with minus m_TimeOffset to
                                    ' AddHoursToDate, so with an offset of 3 the helper receives
                                    ' -3. The same adjustment is applied to the cleared and acked
                                    ' times below.
                                    UTCTime = mySQLReader("AlarmDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "ClearedDateTime"
                                If mySQLReader("ClearedDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = mySQLReader("ClearedDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "AckedDateTime"
                                If mySQLReader("AckedDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = mySQLReader("AckedDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "AckedUser"
                                ' AckedUser and everything after it are read only for versions
                                ' above 0, so version-0 records stop at AckedDateTime with 13
                                ' fields.
                                If m_VersionNumber > 0 Then
                                    If mySQLReader("AckedUser") Is DBNull.Value Then
                                        m_ResultArrayList.Add(Nothing)
                                    Else
                                        m_ResultArrayList.Add(mySQLReader("AckedUser"))
                                    End If
                                    If m_VersionNumber >= 5 Then
                                        FieldName = "Units"
                                        If mySQLReader("Units") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        Else
                                            m_ResultArrayList.Add(mySQLReader("Units"))
                                        End If

                                        FieldName = "AlarmLimit"
                                        If mySQLReader("AlarmLimit") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        Else
                                            m_ResultArrayList.Add(mySQLReader("AlarmLimit"))
                                        End If

                                        FieldName = "Document"
                                        If mySQLReader("Document") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        Else
                                            m_ResultArrayList.Add(mySQLReader("Document"))
                                        End If

                                        ' MySQL reads the extra text column as Comment, matching
                                        ' the MySQL column list built above.
                                        FieldName = "Comment"
                                        If mySQLReader("Comment") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        Else
                                            m_ResultArrayList.Add(mySQLReader("Comment"))
                                        End If

                                    End If
                                    ' Version 6 appends two False values after the version-5
                                    ' fields, giving the 20 fields per record set in the
                                    ' constructor.
                                    If m_VersionNumber >= 6 Then
                                        m_ResultArrayList.Add(False) 'AlarmAcknowledge
                                        m_ResultArrayList.Add(False) 'AlarmReset
                                    End If
                                End If

                                ' The cap check runs after a row is stored. With
                                ' m_MaxNumberOfRecords = 100, rows 1 to 101 are copied, then the
                                ' marker is appended, and the total becomes 102.
                                TotalNumberOfRecords += 1
                                If TotalNumberOfRecords > m_MaxNumberOfRecords Then
                                    ' The marker is a synthetic record with the same field count
                                    ' and order as a real one for this version, so consumers can
                                    ' read it as a normal record. Its id is "MaxRecordsExceeded",
                                    ' its type and group are "System" and it is active and
                                    ' unacked.
                                    m_ResultArrayList.Add("MaxRecordsExceeded")
                                    m_ResultArrayList.Add("System")
                                    m_ResultArrayList.Add("System")
                                    m_ResultArrayList.Add(0) 'Priority
                                    FieldName = "AlarmText"
                                    m_ResultArrayList.Add("Number of Records in database exceeded Maximum Web Alarm Records of " & m_MaxNumberOfRecords.ToString & ".  Limit is set under Configure-Options-History.") 'Alarm Text
                                    m_ResultArrayList.Add(True) 'Active
                                    m_ResultArrayList.Add(False) 'Acked
                                    m_ResultArrayList.Add(0) 'TimeDelay
                                    m_ResultArrayList.Add(m_MaxNumberOfRecords) 'AlarmValue
                                    m_ResultArrayList.Add(Nothing) 'ClearedValue
                                    ' The marker's timestamp follows the TimeStampIsUTC setting
                                    ' and is not shifted by m_TimeOffset, unlike the timestamps
                                    ' read from the database.
                                    If TimeStampIsUTC Then
                                        m_ResultArrayList.Add(DateTime.UtcNow) 'AlarmDateTime
                                    Else
                                        m_ResultArrayList.Add(DateTime.Now) 'AlarmDateTime
                                    End If
                                    m_ResultArrayList.Add(Nothing) 'ClearedDateTime
                                    m_ResultArrayList.Add(Nothing) 'AckedDateTime
                                    If m_VersionNumber > 0 Then
                                        m_ResultArrayList.Add(Nothing) 'AckedUser
                                        If m_VersionNumber >= 5 Then
                                            m_ResultArrayList.Add("") 'Units
                                            m_ResultArrayList.Add(0) 'AlarmLimit
                                            m_ResultArrayList.Add("") 'Document
                                            m_ResultArrayList.Add("") 'Comment
                                        End If
                                        If m_VersionNumber >= 6 Then
                                            m_ResultArrayList.Add(False) 'AlarmAcknowledge
                                            m_ResultArrayList.Add(False) 'AlarmReset
                                        End If
                                    End If
                                    TotalNumberOfRecords += 1
                                    ' Leaves the read loop, so rows after the marker are never
                                    ' fetched.
                                    Exit Do
                                End If

                            Catch ex As Exception
                                ' A failure inside one row is logged with its column name and
                                ' reading continues with the next row. Fields already appended for
                                ' that row stay in the list.
                                If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: Exception 02: " & ex.Message & " ErrorFieldName: " & FieldName)
                            End Try

                        Loop
                        ' The reader is closed here only if the loop ends without an exception. A
                        ' failure outside a row goes to the outer handler instead.
                        If Not mySQLReader Is Nothing Then mySQLReader.Close()
                    End If
                ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' This loop serves both SQL Server kinds. Active, Acked and all other typed
                    ' columns are appended as the provider returns them, without the ULong or CDbl
                    ' conversion the other two providers use.
                    If Not sqlReader Is Nothing Then
                        Do While sqlReader.Read

                            Try

                                FieldName = "AlarmID"
                                If sqlReader("AlarmID") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = sqlReader("AlarmID")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(sqlReader("AlarmID"))
                                End If

                                FieldName = "AlarmType"
                                If sqlReader("AlarmType") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = sqlReader("AlarmType")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(sqlReader("AlarmType"))
                                End If

                                FieldName = "AlarmGroup"
                                If sqlReader("AlarmGroup") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = sqlReader("AlarmGroup")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(sqlReader("AlarmGroup"))
                                End If

                                FieldName = "Priority"
                                If sqlReader("Priority") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(sqlReader("Priority"))
                                End If

                                FieldName = "AlarmText"
                                If sqlReader("AlarmText") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = sqlReader("AlarmText")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(sqlReader("AlarmText"))
                                End If

                                FieldName = "Active"
                                If sqlReader("Active") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    If CDbl(sqlReader("Active")) > 0 Then m_ResultArrayList.Add(True) Else m_ResultArrayList.Add(False)
                                Else
                                    m_ResultArrayList.Add(sqlReader("Active"))
                                End If

                                FieldName = "Acked"
                                If sqlReader("Acked") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    If CDbl(sqlReader("Acked")) > 0 Then m_ResultArrayList.Add(True) Else m_ResultArrayList.Add(False)
                                Else
                                    m_ResultArrayList.Add(sqlReader("Acked"))
                                End If


                                FieldName = "TimeDelay"
                                If sqlReader("TimeDelay") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(sqlReader("TimeDelay"))
                                End If

                                FieldName = "AlarmValue"
                                If sqlReader("AlarmValue") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(sqlReader("AlarmValue"))
                                End If

                                FieldName = "ClearedValue"
                                If sqlReader("ClearedValue") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(sqlReader("ClearedValue"))
                                End If

                                FieldName = "AlarmDateTime"
                                If sqlReader("AlarmDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = sqlReader("AlarmDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "ClearedDateTime"
                                If sqlReader("ClearedDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = sqlReader("ClearedDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "AckedDateTime"
                                If sqlReader("AckedDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = sqlReader("AckedDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "AckedUser"
                                If m_VersionNumber > 0 Then
                                    If sqlReader("AckedUser") Is DBNull.Value Then
                                        m_ResultArrayList.Add(Nothing)
                                    ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                        Dim sr As String = sqlReader("AckedUser")
                                        m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                    Else
                                        m_ResultArrayList.Add(sqlReader("AckedUser"))
                                    End If
                                    If m_VersionNumber >= 5 Then
                                        FieldName = "Units"
                                        If sqlReader("Units") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                            Dim sr As String = sqlReader("Units")
                                            m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                        Else
                                            m_ResultArrayList.Add(sqlReader("Units"))
                                        End If

                                        FieldName = "AlarmLimit"
                                        If sqlReader("AlarmLimit") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        Else
                                            m_ResultArrayList.Add(sqlReader("AlarmLimit"))
                                        End If

                                        FieldName = "Document"
                                        If sqlReader("Document") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                            Dim sr As String = sqlReader("Document")
                                            m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                        Else
                                            m_ResultArrayList.Add(sqlReader("Document"))
                                        End If

                                        ' The comment column is read under the name used in the
                                        ' column list for this provider: AlarmComment for Oracle,
                                        ' Comment otherwise.
                                        If m_DBProvider = DBProviderTypes.Oracle Then
                                            FieldName = "AlarmComment"
                                            If sqlReader("AlarmComment") Is DBNull.Value Then
                                                m_ResultArrayList.Add(Nothing)
                                            ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                                Dim sr As String
                                                sr = sqlReader("AlarmComment")
                                                m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                            Else
                                                m_ResultArrayList.Add(sqlReader("AlarmComment"))
                                            End If
                                        Else
                                            FieldName = "Comment"
                                            If sqlReader("Comment") Is DBNull.Value Then
                                                m_ResultArrayList.Add(Nothing)
                                            ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                                Dim sr As String
                                                sr = sqlReader("Comment")
                                                m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                            Else
                                                m_ResultArrayList.Add(sqlReader("Comment"))
                                            End If
                                        End If


                                    End If
                                    ' As in the MySQL loop, version 6 adds the two False values
                                    ' after the version-5 fields.
                                    If m_VersionNumber >= 6 Then
                                        m_ResultArrayList.Add(False) 'AlarmAcknowledge
                                        m_ResultArrayList.Add(False) 'AlarmReset
                                    End If
                                End If

                                ' Same cap handling as the MySQL loop: the row that first exceeds
                                ' the cap is kept, the marker follows, and reading stops.
                                TotalNumberOfRecords += 1
                                If TotalNumberOfRecords > m_MaxNumberOfRecords Then
                                    m_ResultArrayList.Add("MaxRecordsExceeded")
                                    m_ResultArrayList.Add("System")
                                    m_ResultArrayList.Add("System")
                                    m_ResultArrayList.Add(0) 'Priority
                                    FieldName = "AlarmText"
                                    m_ResultArrayList.Add("Number of Records in database exceeded Maximum Web Alarm Records of " & m_MaxNumberOfRecords.ToString & ".  Limit is set under Configure-Options-History.") 'Alarm Text
                                    m_ResultArrayList.Add(True) 'Active
                                    m_ResultArrayList.Add(False) 'Acked
                                    m_ResultArrayList.Add(0) 'TimeDelay
                                    m_ResultArrayList.Add(m_MaxNumberOfRecords) 'AlarmValue
                                    m_ResultArrayList.Add(Nothing) 'ClearedValue
                                    If TimeStampIsUTC Then
                                        m_ResultArrayList.Add(DateTime.UtcNow) 'AlarmDateTime
                                    Else
                                        m_ResultArrayList.Add(DateTime.Now) 'AlarmDateTime
                                    End If
                                    m_ResultArrayList.Add(Nothing) 'ClearedDateTime
                                    m_ResultArrayList.Add(Nothing) 'AckedDateTime
                                    If m_VersionNumber > 0 Then
                                        m_ResultArrayList.Add(Nothing) 'AckedUser
                                        If m_VersionNumber >= 5 Then
                                            m_ResultArrayList.Add("") 'Units
                                            m_ResultArrayList.Add(0) 'AlarmLimit
                                            m_ResultArrayList.Add("") 'Document
                                            m_ResultArrayList.Add("") 'Comment
                                        End If
                                        If m_VersionNumber >= 6 Then
                                            m_ResultArrayList.Add(False) 'AlarmAcknowledge
                                            m_ResultArrayList.Add(False) 'AlarmReset
                                        End If
                                    End If
                                    TotalNumberOfRecords += 1
                                    Exit Do
                                End If

                            Catch ex As Exception
                                If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: Exception 03: " & ex.Message & " ErrorFieldName: " & FieldName)
                            End Try


                        Loop
                        If Not sqlReader Is Nothing Then sqlReader.Close()
                    End If
                ElseIf m_DBProvider = DBProviderTypes.Oracle Then

                    ' Oracle text columns are trimmed of trailing spaces before they are stored,
                    ' so a padded value "A1   " is returned as "A1". Numeric and date columns are
                    ' stored as read.
                    If Not OracleReader Is Nothing Then

                        Do While OracleReader.Read

                            Try

                                FieldName = "AlarmID"
                                If OracleReader("AlarmID") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = OracleReader("AlarmID")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(OracleReader("AlarmID"))
                                End If

                                FieldName = "AlarmType"
                                If OracleReader("AlarmType") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = OracleReader("AlarmType")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(OracleReader("AlarmType"))
                                End If

                                FieldName = "AlarmGroup"
                                If OracleReader("AlarmGroup") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = OracleReader("AlarmGroup")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(OracleReader("AlarmGroup"))
                                End If

                                FieldName = "Priority"
                                If OracleReader("Priority") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(OracleReader("Priority"))
                                End If

                                FieldName = "AlarmText"
                                If OracleReader("AlarmText") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    Dim sr As String
                                    sr = OracleReader("AlarmText")
                                    m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                Else
                                    m_ResultArrayList.Add(OracleReader("AlarmText"))
                                End If

                                FieldName = "Active"
                                If OracleReader("Active") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    ' Active and Acked become True for any value above 0 after a
                                    ' CDbl conversion, so 1 and 2 both give True and 0 gives
                                    ' False.
                                    If CDbl(OracleReader("Active")) > 0 Then m_ResultArrayList.Add(True) Else m_ResultArrayList.Add(False)
                                Else
                                    m_ResultArrayList.Add(OracleReader("Active"))
                                End If

                                FieldName = "Acked"
                                If OracleReader("Acked") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                    If CDbl(OracleReader("Acked")) > 0 Then m_ResultArrayList.Add(True) Else m_ResultArrayList.Add(False)
                                Else
                                    m_ResultArrayList.Add(OracleReader("Acked"))
                                End If

                                FieldName = "TimeDelay"
                                If OracleReader("TimeDelay") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(OracleReader("TimeDelay"))
                                End If

                                FieldName = "AlarmValue"
                                If OracleReader("AlarmValue") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(OracleReader("AlarmValue"))
                                End If

                                FieldName = "ClearedValue"
                                If OracleReader("ClearedValue") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    m_ResultArrayList.Add(OracleReader("ClearedValue"))
                                End If

                                FieldName = "AlarmDateTime"
                                If OracleReader("AlarmDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = OracleReader("AlarmDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "ClearedDateTime"
                                If OracleReader("ClearedDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = OracleReader("ClearedDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "AckedDateTime"
                                If OracleReader("AckedDateTime") Is DBNull.Value Then
                                    m_ResultArrayList.Add(Nothing)
                                Else
                                    Dim UTCTime As DateTime
                                    UTCTime = OracleReader("AckedDateTime")
                                    UTCTime = AddHoursToDate(UTCTime, 0 - m_TimeOffset)
                                    m_ResultArrayList.Add(UTCTime)
                                End If

                                FieldName = "AckedUser"
                                If m_VersionNumber > 0 Then
                                    If OracleReader("AckedUser") Is DBNull.Value Then
                                        m_ResultArrayList.Add(Nothing)
                                    ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                        Dim sr As String = OracleReader("AckedUser")
                                        m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                    Else
                                        m_ResultArrayList.Add(OracleReader("AckedUser"))
                                    End If
                                    If m_VersionNumber >= 5 Then
                                        FieldName = "Units"
                                        If OracleReader("Units") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                            Dim sr As String = OracleReader("Units")
                                            m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                        Else
                                            m_ResultArrayList.Add(OracleReader("Units"))
                                        End If

                                        FieldName = "AlarmLimit"
                                        If OracleReader("AlarmLimit") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        Else
                                            m_ResultArrayList.Add(OracleReader("AlarmLimit"))
                                        End If

                                        FieldName = "Document"
                                        If OracleReader("Document") Is DBNull.Value Then
                                            m_ResultArrayList.Add(Nothing)
                                        ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                            Dim sr As String = OracleReader("Document")
                                            m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                        Else
                                            m_ResultArrayList.Add(OracleReader("Document"))
                                        End If

                                        If m_DBProvider = DBProviderTypes.Oracle Then
                                            ' Oracle's comment column is selected as AlarmComment,
                                            ' so it is read under that name here.
                                            FieldName = "AlarmComment"
                                            If OracleReader("AlarmComment") Is DBNull.Value Then
                                                m_ResultArrayList.Add(Nothing)
                                            ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                                Dim sr As String
                                                sr = OracleReader("AlarmComment")
                                                m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                            Else
                                                m_ResultArrayList.Add(OracleReader("AlarmComment"))
                                            End If
                                        Else
                                            FieldName = "Comment"
                                            If OracleReader("Comment") Is DBNull.Value Then
                                                m_ResultArrayList.Add(Nothing)
                                            ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                                                Dim sr As String
                                                sr = OracleReader("Comment")
                                                m_ResultArrayList.Add(sr.TrimEnd(" "c))
                                            Else
                                                m_ResultArrayList.Add(OracleReader("Comment"))
                                            End If
                                        End If

                                    End If
                                    If m_VersionNumber >= 6 Then
                                        m_ResultArrayList.Add(False) 'AlarmAcknowledge
                                        m_ResultArrayList.Add(False) 'AlarmReset
                                    End If
                                End If

                                ' Same cap and marker logic as the other reader loops, with the
                                ' marker laid out for the current version.
                                TotalNumberOfRecords += 1
                                If TotalNumberOfRecords > m_MaxNumberOfRecords Then
                                    m_ResultArrayList.Add("MaxRecordsExceeded")
                                    m_ResultArrayList.Add("System")
                                    m_ResultArrayList.Add("System")
                                    m_ResultArrayList.Add(0) 'Priority
                                    FieldName = "AlarmText"
                                    m_ResultArrayList.Add("Number of Records in database exceeded Maximum Web Alarm Records of " & m_MaxNumberOfRecords.ToString & ".  Limit is set under Configure-Options-History.") 'Alarm Text
                                    m_ResultArrayList.Add(True) 'Active
                                    m_ResultArrayList.Add(False) 'Acked
                                    m_ResultArrayList.Add(0) 'TimeDelay
                                    m_ResultArrayList.Add(m_MaxNumberOfRecords) 'AlarmValue
                                    m_ResultArrayList.Add(Nothing) 'ClearedValue
                                    If TimeStampIsUTC Then
                                        m_ResultArrayList.Add(DateTime.UtcNow) 'AlarmDateTime
                                    Else
                                        m_ResultArrayList.Add(DateTime.Now) 'AlarmDateTime
                                    End If
                                    m_ResultArrayList.Add(Nothing) 'ClearedDateTime
                                    m_ResultArrayList.Add(Nothing) 'AckedDateTime
                                    If m_VersionNumber > 0 Then
                                        m_ResultArrayList.Add(Nothing) 'AckedUser
                                        If m_VersionNumber >= 5 Then
                                            m_ResultArrayList.Add("") 'Units
                                            m_ResultArrayList.Add(0) 'AlarmLimit
                                            m_ResultArrayList.Add("") 'Document
                                            m_ResultArrayList.Add("") 'Comment
                                        End If
                                        If m_VersionNumber >= 6 Then
                                            m_ResultArrayList.Add(False) 'AlarmAcknowledge
                                            m_ResultArrayList.Add(False) 'AlarmReset
                                        End If
                                    End If
                                    TotalNumberOfRecords += 1
                                    Exit Do
                                End If

                            Catch ex As Exception
                                ' Logs per-row Oracle failures and moves on to the next row. The
                                ' message text matches the SQL Server loop's.
                                If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: Exception 03: " & ex.Message & " ErrorFieldName: " & FieldName)
                            End Try

                        Loop
                        If Not OracleReader Is Nothing Then OracleReader.Close()
                    End If

                End If

                ' Overwrites the header's record-count slot, which InitResultsArray set to 0, with
                ' the final total, including the marker if one was added.
                m_ResultArrayList.Item(3) = TotalNumberOfRecords
                ' Rebuilds the result array at the list's exact size: for version 6 with two rows,
                ' 6 header entries plus 2 × 20 fields gives 46 elements.
                ReDim m_ResultData(m_ResultArrayList.Count - 1)
                m_ResultArrayList.CopyTo(m_ResultData, 0)

            Catch ex As Exception
                ' An error while executing the command or outside the row handling lands here. The
                ' header-only array from InitResultsArray remains the result, with a count of 0.
                If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: Exception 04: " & ex.Message & " Error Field: " & FieldName & " CommandString: " & CommandString)
            End Try

            ' DataReady is set only after m_ResultData has been replaced, so a caller that sees
            ' True reads the finished array.
            m_DataReady = True

        Catch ex As Exception
            ' Only failures outside the inner block, such as those while building the command
            ' text, reach this handler, and DataReady keeps its previous value.
            If m_LogErrors Then LogError("ClassReadAlarmDB: OpenComplete: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the six header entries into m_ResultData and copies them into m_ResultArrayList, so
    ''' record fields appended later start at index 6. Calling it twice would add a second header to
    ''' the list.
    ''' </summary>
    Private Sub InitResultsArray()
        Try
            ReDim m_ResultData(m_NumberOfHeaderRows - 1)
            ' Header slot 0 holds a format code from the version: 6 or more gives 6, 5 gives 5, 1
            ' to 4 gives 2, and 0 or less gives 1.
            If m_VersionNumber >= 6 Then
                m_ResultData(0) = 6
            ElseIf m_VersionNumber >= 5 Then
                m_ResultData(0) = 5
            ElseIf m_VersionNumber > 0 Then
                m_ResultData(0) = 2
            Else
                m_ResultData(0) = 1
            End If
            m_ResultData(1) = m_MatchingIndex
            ' The constant 3 is written as the existing comment lists; slot 3 starts at 0 and is
            ' replaced by OpenComplete with the record count.
            m_ResultData(2) = 3 '(ResultData+CreateCSV+ReadFromDB)
            m_ResultData(3) = 0
            m_ResultData(4) = m_AlarmInstanceGUID

            ' Slot 5 encodes the licence state. With both licences it is 4 when fully licensed and
            ' 2 otherwise. With AlarmNET alone it is 1 or 2, with WebAlarm alone it is 3 or 2, and
            ' with neither it is 0.
            If AlarmNET_License And WebAlarm_License Then
                If FullyLicensed Then
                    m_ResultData(5) = 4
                Else
                    m_ResultData(5) = 2
                End If
            ElseIf AlarmNET_License Then
                If FullyLicensed Then
                    m_ResultData(5) = 1
                Else
                    m_ResultData(5) = 2
                End If
            ElseIf WebAlarm_License Then
                If FullyLicensed Then
                    m_ResultData(5) = 3
                Else
                    m_ResultData(5) = 2
                End If
            Else
                m_ResultData(5) = 0
            End If


            ' Copies the header into the list so OpenComplete can append after it and later
            ' rebuild m_ResultData from the complete list.
            Dim Field As Object
            For Each Field In m_ResultData
                m_ResultArrayList.Add(Field)
            Next

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassReadAlarmDB: InitResultsArray: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Called by the owner once it has taken ResultData; it only raises the OkToDelete flag.
    ''' </summary>
    Public Sub Done()
        m_OkToDelete = True
    End Sub

    ''' <summary>
    ''' Closes, disposes and clears only the Oracle connection. Any exception from closing is
    ''' swallowed so the call always returns normally.
    ''' </summary>
    Friend Sub CloseConnection()
        Try
            If m_OracleConn IsNot Nothing Then
                m_OracleConn.Close()
                m_OracleConn.Dispose()
                m_OracleConn = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Delegate Sub CreateOpenMethod()
    Public Delegate Sub OpenMethod()

    Public Delegate Sub OpenMethod_2()

End Class
