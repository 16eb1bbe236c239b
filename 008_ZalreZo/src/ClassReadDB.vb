' Builds one read request for trend data from a positional object array, either a time-window
' request or a free-form query, and then starts it. The constructor validates the array length and
' copies each slot into fields by fixed index. It then derives cleaned and fully qualified forms
' of the database and table names for the selected provider, and applies provider-specific
' rewrites. Finally it calls InitResultsArray and starts either ReadFromCSVFiles or StartDBConn.
' Callers follow progress through DataReady and ResultData, and use OkToDelete to know when the
' object may be discarded.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Partial Friend Class ClassReadDB

    ''' <summary>
    ''' One connection field per client library (MySQL, SQL Server, Oracle); m_DBProvider decides
    ''' which one the read path uses.
    ''' </summary>
    Private m_mySQLConn As MySqlConnection
    Private m_sqlCn As SqlConnection
    Private m_OracleConn As OracleConnection

    Private m_Name As String


    Private m_ChartInstanceGUID As String

#Region "Database Fields"
    Private m_DateTimeFieldName As String = "DateAndTime"
    Private m_IncludeTimeField As Boolean = False
    Private m_TimeFieldName As String = "Time"
    Private m_UseMilliSecondFieldName As Boolean = True
    Private m_MilliSecondFieldName As String = "ms"
    Private m_UseMicroSecondFieldName As Boolean = False
    Private m_MicroSecondFieldName As String = "us"
    Private m_UseNanoSecondFieldName As Boolean = False
    Private m_NanoSecondFieldName As String = "ns"
    ''' <summary>
    ''' Taken only from the length of m_DBFieldNamesArray; the types, tag paths and stat-process
    ''' arrays are assigned as given, without their lengths being compared.
    ''' </summary>
    Private m_NumberOfFields As Integer
    ''' <summary>
    ''' These arrays start empty rather than Nothing, so a constructor that returns early still
    ''' leaves zero-length arrays.
    ''' </summary>
    Private m_DBFieldNamesArray() As String = {}
    Private m_DBFieldTypesArray() As ClassOASProperties.DataTypeDBTypes = {}
    Private m_FullTagPaths() As String = {}
    Private m_TypeOfStatProcess() As TypeOfStatProcessTypes = {}

#End Region

#Region "Read from CSV File"
    Private m_ReadFromCSV As Boolean = False
    Private m_PathForCSVFileName As String = ""
    Private m_CSVFileName As String
    Private m_AppendYearToCSVFileName As Boolean
    Private m_AppendMonthToCSVFileName As Boolean
    Private m_AppendDayToCSVFileName As Boolean
    Private m_AppendDateToCSVFileName As Boolean
    Private m_AppendHourToCSVFileName As Boolean
    Private m_AppendMinuteToCSVFileName As Boolean
    Private m_CSVSepartorCharacter As String = ","
    Private m_CSVFileNameExtension As String = ".csv"
    ''' <summary>
    ''' The date and time formats keep these defaults unless a time-window request array is longer
    ''' than 66 or 67 items.
    ''' </summary>
    Private m_Date_Format As String = "yyyy-MM-dd"
    Private m_Time_Format As String = "HH:mm:ss.fff"

#End Region

#Region "Read from Database"
    Private m_ReadFromDB As Boolean = False
    Private m_DBProvider As DBProviderTypes
    Private m_DBServerName As String = "(local)"
    Private m_PortNumber As Integer = 0
    Private m_DatabaseName As String
    Private m_DatabaseNameClean As String
    Private m_DatabaseNameComplete As String
    Private m_OracleUseTNSNamesFile As Boolean
    Private m_OracleTNSNamesFolder As String
    Private m_TableName As String
    Private m_TableNameClean As String
    Private m_TableNameComplete As String
    ''' <summary>
    ''' Reset to "dbo" in the constructor and replaced only when a SQL Server table name carries a
    ''' schema prefix.
    ''' </summary>
    Private m_TableCleanSchema As String = "dbo"
    Private m_TableCleanShortName As String
    Private m_TableNameCompleteFinal As String
    Private m_MySQLSSLMode As ClassOASProperties.MySQLSSLModes = ClassOASProperties.MySQLSSLModes.Preferred
    Private m_UseWinNTAuthentication As Boolean = True
    Private m_TrustServerCertificate As Boolean = True
    Private m_DBUserName As String
    Private m_DBPassword As String

#End Region


    Private m_StartDateTime As Date
    Private m_EndDateTime As Date
    Private m_QueryString As String
    Private m_UseQueryString As Boolean
    Private m_FirstRecordRead As Boolean
    Private m_TimeFrame As Double
    Private m_EventData As Boolean
    Private m_ExpectedSampleRate As Double
    Private m_ExpectedNumberOfSamples As Integer
    Private m_ProcessSampleRate As Double
    Private m_ProcessNumberOfSamples As Integer
    Private m_NumberOfHeaderRows As Integer = 12
    Private m_NumberOfFieldsPerPoint As Integer = 3
    Private m_ResultData() As Object = {}
    ''' <summary>
    ''' Starts at -1 and is overwritten from slot 33 of every array that passes the length checks.
    ''' </summary>
    Private m_MatchingIndex As Integer = -1
    ''' <summary>
    ''' Becomes True in the constructor only when the start or end date fails to parse.
    ''' </summary>
    Private m_DataReady As Boolean = False
    Private m_OkToDelete As Boolean = False
    Private m_ReturnFullHistory As Boolean
    Private m_ForceToenCA As Boolean


    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property DataReady() As Boolean
        Get
            Return m_DataReady
        End Get
    End Property

    ''' <summary>
    ''' Nothing in the constructor sets this, so it stays False after construction.
    ''' </summary>
    Public ReadOnly Property OkToDelete() As Boolean
        Get
            Return m_OkToDelete
        End Get
    End Property

    ''' <summary>
    ''' Returns the field's array reference, so later writes to m_ResultData elements are visible to
    ''' a caller holding it.
    ''' </summary>
    Public ReadOnly Property ResultData() As Object()
        Get
            Return m_ResultData
        End Get
    End Property

    ''' <summary>
    ''' Slot 0 is the query version, slot 1 the read type, and slot 2 the name. Read type 1 means a
    ''' start/end time window; any other value means a stored query string.
    ''' </summary>
    Public Sub New(ByVal ArrayOfItems() As Object)

        Try

            ' Both early returns leave every field at its default and DataReady False, and start
            ' no read.
            If ArrayOfItems Is Nothing Then
                'Do Nothing
                Return
            ElseIf ArrayOfItems.GetLength(0) < 39 Then
                'Do Nothing
                Return
            Else

                ' QueryVersion only gates the optional time-field slots (version 2+) and the CSV
                ' extension slot (version 3+).
                Dim QueryVersion As Integer = CInt(ArrayOfItems(0))
                Dim ReadTypeVersion As Integer = CInt(ArrayOfItems(1))

                ' A time-window request reads fixed slots up to index 42, so it needs 43 items.
                ' The query branch reads up to 38, which the 39-item minimum above already covers.
                If ReadTypeVersion = 1 Then
                    If ArrayOfItems.GetLength(0) < 43 Then
                        'Do nothing
                        Return
                    End If
                End If

                ' Prepare en-CA Culture
                If Thread.CurrentThread.CurrentCulture.Name = "fr-CA" Then
                    ' Only set here; the culture of the thread is not changed by the constructor.
                    m_ForceToenCA = True
                End If

                m_Name = CStr(ArrayOfItems(2))

                If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & m_Name, "New")

                m_ChartInstanceGUID = CStr(ArrayOfItems(3))

                m_DateTimeFieldName = CStr(ArrayOfItems(4))
                m_UseMilliSecondFieldName = CBool(ArrayOfItems(5))
                m_MilliSecondFieldName = CStr(ArrayOfItems(6))
                m_UseMicroSecondFieldName = CBool(ArrayOfItems(7))
                m_MicroSecondFieldName = CStr(ArrayOfItems(8))
                m_UseNanoSecondFieldName = CBool(ArrayOfItems(9))
                m_NanoSecondFieldName = CStr(ArrayOfItems(10))
                ' The direct casts throw if the slot holds a different array type; the outer Catch
                ' then logs the error and ends construction.
                m_DBFieldNamesArray = CType(ArrayOfItems(11), String())
                m_DBFieldTypesArray = CType(ArrayOfItems(12), ClassOASProperties.DataTypeDBTypes())
                m_NumberOfFields = m_DBFieldNamesArray.GetLength(0)
                m_FullTagPaths = CType(ArrayOfItems(13), String())
                m_TypeOfStatProcess = CType(ArrayOfItems(14), TypeOfStatProcessTypes())
                m_ReadFromCSV = CBool(ArrayOfItems(15))
                m_PathForCSVFileName = CStr(ArrayOfItems(16))
                m_CSVFileName = CStr(ArrayOfItems(17))
                m_AppendYearToCSVFileName = CBool(ArrayOfItems(18))
                m_AppendMonthToCSVFileName = CBool(ArrayOfItems(19))
                m_AppendDayToCSVFileName = CBool(ArrayOfItems(20))
                m_AppendDateToCSVFileName = CBool(ArrayOfItems(21))
                m_AppendHourToCSVFileName = CBool(ArrayOfItems(22))
                m_AppendMinuteToCSVFileName = CBool(ArrayOfItems(23))
                m_CSVSepartorCharacter = CStr(ArrayOfItems(24))
                m_ReadFromDB = CBool(ArrayOfItems(25))
                m_DBProvider = CType(CInt(ArrayOfItems(26)), DBProviderTypes)
                m_DBServerName = CStr(ArrayOfItems(27))

                m_DatabaseName = CStr(ArrayOfItems(28))

                ' Lowercasing happens before the cleaning calls below, so both the clean and
                ' complete database names are built from the lowercased MySQL name.
                If m_DBProvider = DBProviderTypes.mySQL Then
                    m_DatabaseName = m_DatabaseName.ToLower
                ElseIf m_DBProvider = DBProviderTypes.Oracle Then
                    'Detect if Amazon RDS Oracle
                    If m_DBServerName.ToLower.EndsWith("amazonaws.com") Then
                        'Change the service name/SID to DATABASE as per AWS documentation
                        m_DatabaseName = "DATABASE"
                    End If
                End If

                ' Starts as SQLServer, and every listed provider is copied unchanged, so only a
                ' provider value missing from this Select is cleaned as SQL Server.
                Dim rDatabaseType As DBProviderTypes = DBProviderTypes.SQLServer

                Select Case m_DBProvider
                    Case DBProviderTypes.SQLServerDesktop_MDSE
                        rDatabaseType = DBProviderTypes.SQLServerDesktop_MDSE
                    Case DBProviderTypes.SQLServer
                        rDatabaseType = DBProviderTypes.SQLServer
                    Case DBProviderTypes.MSAccess
                        rDatabaseType = DBProviderTypes.MSAccess
                    Case DBProviderTypes.Oracle
                        rDatabaseType = DBProviderTypes.Oracle
                    Case DBProviderTypes.ODBC
                        rDatabaseType = DBProviderTypes.ODBC
                    Case DBProviderTypes.mySQL
                        rDatabaseType = DBProviderTypes.mySQL
                    Case DBProviderTypes.MongoDB
                        rDatabaseType = DBProviderTypes.MongoDB
                    Case DBProviderTypes.Cassandra
                        rDatabaseType = DBProviderTypes.Cassandra
                    Case DBProviderTypes.PostgreSQL
                        rDatabaseType = DBProviderTypes.PostgreSQL
                    Case DBProviderTypes.MariaDB
                        rDatabaseType = DBProviderTypes.MariaDB
                    Case DBProviderTypes.SQLite
                        rDatabaseType = DBProviderTypes.SQLite
                    Case DBProviderTypes.InfluxDB
                        rDatabaseType = DBProviderTypes.InfluxDB
                    Case DBProviderTypes.Redshift
                        rDatabaseType = DBProviderTypes.Redshift
                    Case DBProviderTypes.Firebase
                        rDatabaseType = DBProviderTypes.Firebase
                End Select

                ' The clean and complete names come from the same call and differ only in the
                ' final CleanDBFieldTypes argument.
                m_DatabaseNameClean = OASDataLog.CleanDBFieldName(m_DatabaseName, True, rDatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap)

                m_DatabaseNameComplete = OASDataLog.CleanDBFieldName(m_DatabaseName, True, rDatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)

                m_TableName = CStr(ArrayOfItems(29))
                m_TableNameClean = OASDataLog.CleanDBFieldName(m_TableName, True, rDatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap)
                ' The schema and short name are set again here so that only this request's table
                ' name decides them.
                m_TableCleanSchema = "dbo"
                m_TableCleanShortName = m_TableNameClean

                ' Splits at the first dot only. For example, "sales.readings" gives schema "sales"
                ' and short name "readings". A dot at index 0 leaves "dbo" and the whole name,
                ' because um must be above 0.
                If (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) AndAlso m_TableNameClean.Contains(".") Then
                    Dim um As Integer = m_TableNameClean.IndexOf(".")
                    If um > 0 Then
                        m_TableCleanSchema = m_TableNameClean.Remove(um)
                        m_TableCleanShortName = m_TableNameClean.Remove(0, um + 1)
                    End If
                End If

                ' Oracle keeps the raw table name as given, without cleaning.
                If rDatabaseType = DBProviderTypes.Oracle Then
                    m_TableNameComplete = m_TableName
                Else
                    m_TableNameComplete = OASDataLog.CleanDBFieldName(m_TableName, True, rDatabaseType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
                End If

                m_TableNameCompleteFinal = m_TableNameComplete

                If m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' Every dot becomes "].[", so a bracket-wrapped dotted name gets each part
                    ' bracketed on its own, and the final name picks up the same change.
                    m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                    m_TableNameCompleteFinal = m_TableNameComplete
                End If

                m_UseWinNTAuthentication = CBool(ArrayOfItems(30))
                m_DBUserName = CStr(ArrayOfItems(31))
                m_DBPassword = CStr(ArrayOfItems(32))
                ' Going through CStr first lets the slot hold either a number or a numeric string.
                m_MatchingIndex = CInt(CStr(ArrayOfItems(33)))

                If ReadTypeVersion = 1 Then
                    ' Uses LCID 1033 (en-US), so the start and end strings are parsed in month/day
                    ' order whatever the culture of the thread.
                    Dim provider As IFormatProvider = New CultureInfo(1033, True)
                    Dim tStart As String = CStr(ArrayOfItems(34))
                    Dim tEnd As String = CStr(ArrayOfItems(35))

                    ' On a bad date the results array is initialised and DataReady set True before
                    ' returning. No read starts, so callers see a finished request holding only
                    ' the initial results.
                    Try
                        m_StartDateTime = Convert.ToDateTime(tStart, provider)
                        m_EndDateTime = Convert.ToDateTime(tEnd, provider)
                    Catch ex As Exception
                        If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: New: Date Exception: " & ex.Message)
                        InitResultsArray()
                        m_DataReady = True
                        Return
                    End Try
                    m_TimeFrame = CDbl(ArrayOfItems(36))
                    ' Any nonzero value counts as event data.
                    m_EventData = CDbl(ArrayOfItems(37)) <> 0

                    m_ExpectedSampleRate = CDbl(ArrayOfItems(38))
                    ' Converting through CDbl accepts fractional values; CInt then rounds to the
                    ' nearest integer, with halves going to the even one.
                    m_ExpectedNumberOfSamples = CInt(CDbl(ArrayOfItems(39)))
                    m_ProcessSampleRate = CDbl(ArrayOfItems(40))
                    m_ProcessNumberOfSamples = CInt(CDbl(ArrayOfItems(41)))
                    m_ReturnFullHistory = CInt(ArrayOfItems(42)) <> 0
                    ' Slots 43 and 44 are read here even though the length check above only
                    ' guarantees 43 items.
                    If QueryVersion >= 2 Then
                        m_IncludeTimeField = CBool(ArrayOfItems(43))
                        m_TimeFieldName = CStr(ArrayOfItems(44))
                    End If
                    If QueryVersion >= 3 Then
                        m_CSVFileNameExtension = CStr(ArrayOfItems(45))
                    End If

                    ' Each optional slot is read only when the array extends past that index;
                    ' slots 46-48 and 52-63 are not read in this branch.
                    If ArrayOfItems.GetLength(0) > 49 Then
                        'Port Number
                        m_PortNumber = CInt(ArrayOfItems(49))
                    End If
                    If ArrayOfItems.GetLength(0) > 51 Then
                        m_OracleUseTNSNamesFile = CBool(ArrayOfItems(50))
                        m_OracleTNSNamesFolder = CStr(ArrayOfItems(51))
                    End If

                    If ArrayOfItems.GetLength(0) > 64 Then
                        m_MySQLSSLMode = CType(CInt(ArrayOfItems(64)), ClassOASProperties.MySQLSSLModes)
                    End If

                    If ArrayOfItems.GetLength(0) > 65 Then
                        m_TrustServerCertificate = CBool(ArrayOfItems(65))
                    End If

                    If ArrayOfItems.GetLength(0) > 66 Then
                        m_Date_Format = CStr(ArrayOfItems(66))
                    End If

                    If ArrayOfItems.GetLength(0) > 67 Then
                        m_Time_Format = CStr(ArrayOfItems(67))
                    End If

                Else
                    ' Square-bracket identifiers are rewritten per provider. For MySQL, "SELECT
                    ' [Value] FROM [T]" becomes "SELECT `Value` FROM `T`"; for Oracle the brackets
                    ' become double quotes. Other providers get the string unchanged.
                    m_QueryString = CStr(ArrayOfItems(34))

                    If m_QueryString <> "" Then
                        If m_DBProvider = DBProviderTypes.mySQL Then
                            m_QueryString = m_QueryString.Replace("[", "`").Replace("]", "`")
                        End If

                        If m_DBProvider = DBProviderTypes.Oracle Then
                            m_QueryString = m_QueryString.Replace("[", """").Replace("]", """")
                        End If

                    End If

                    ' Set even when the query string is empty.
                    m_UseQueryString = True
                    m_EventData = CBool(ArrayOfItems(35))
                    m_ExpectedSampleRate = CDbl(ArrayOfItems(36))
                    m_ProcessSampleRate = CDbl(ArrayOfItems(37))
                    ' This branch never sets the expected or process sample counts, so they stay
                    ' 0.
                    m_ReturnFullHistory = CDbl(ArrayOfItems(38)) <> 0

                    ' Compared with the time-window branch, each optional slot here is four lower
                    ' (39/40, 41, 45, 46/47, 60, 61), and there are no date or time format slots.
                    If QueryVersion >= 2 Then
                        m_IncludeTimeField = CBool(ArrayOfItems(39))
                        m_TimeFieldName = CStr(ArrayOfItems(40))
                    End If

                    If QueryVersion >= 3 Then
                        'Supports adding extension to filename directly
                        m_CSVFileNameExtension = CStr(ArrayOfItems(41))
                    Else
                        'Do nothing, continue to use the dropdown box
                    End If

                    If ArrayOfItems.GetLength(0) > 45 Then
                        'Port Number
                        m_PortNumber = CInt(ArrayOfItems(45))
                    End If

                    If ArrayOfItems.GetLength(0) > 47 Then
                        m_OracleUseTNSNamesFile = CBool(ArrayOfItems(46))
                        m_OracleTNSNamesFolder = CStr(ArrayOfItems(47))
                    End If

                    If ArrayOfItems.GetLength(0) > 60 Then
                        m_MySQLSSLMode = CType(CInt(ArrayOfItems(60)), ClassOASProperties.MySQLSSLModes)
                    End If

                    If ArrayOfItems.GetLength(0) > 61 Then
                        m_TrustServerCertificate = CBool(ArrayOfItems(61))
                    End If

                End If

                ' Uses the non-short-circuit And with the WEBTrendHistoryReturnAllValues setting.
                ' When both are true, sampling is cleared so every event value is returned.
                If m_EventData And WEBTrendHistoryReturnAllValues Then
                    'Force to Return All Values
                    m_ReturnFullHistory = True
                    m_ExpectedSampleRate = 0
                    m_ExpectedNumberOfSamples = 0
                    m_ProcessSampleRate = 0
                    m_ProcessNumberOfSamples = 0
                End If

                ' The results array is initialised before either reader starts, so ResultData is
                ' already set up when reading begins.
                InitResultsArray()

                ' CSV takes priority: when m_ReadFromCSV is True the database is not opened, and
                ' m_ReadFromDB is not consulted here.
                If m_ReadFromCSV Then
                    ReadFromCSVFiles()
                Else
                    StartDBConn()
                End If

            End If
        Catch ex As Exception
            ' Any failure, including an invalid cast or a slot index beyond the array, is logged
            ' and swallowed. The object then keeps whatever fields were already set, and DataReady
            ' stays as it was.
            If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & m_Name, "New: Main Exception: " & ex.Message)
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: New: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
