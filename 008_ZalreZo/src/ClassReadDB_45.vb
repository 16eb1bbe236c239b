' Reads logged history from a database, through a provider-specific connection, or from CSV files,
' and packs it into the flat object array ResultData. The constructor does all the work: it
' unpacks a positional argument array whose layout depends on a version number and on whether a
' start/end window or a query string was sent, writes the header through InitResultsArray, then
' runs ReadFromCSVFiles or StartDBConn, which calls OpenComplete. Each reader either copies every
' record with its own time stamp or folds records into fixed-width time buckets by a per-field
' Avg, Max, Min or LastSample rule. A reader that completes sets DataReady, and Done merely sets
' OkToDelete.
#Region "Imports"

Imports System.ComponentModel
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports MongoDB.Bson
Imports MongoDB.Driver

#End Region

''' <summary>
''' Instances are single-use. No public member starts a read, so the one pass made by the
''' constructor decides what ResultData holds. Most public properties only hand back settings
''' unpacked from the argument array.
''' </summary>
Class ClassReadDB_45
    Inherits ClassEnumerations_45

    Delegate Sub OpenMethod()
    Delegate Sub OpenMethod_2()
    Delegate Sub CreateOpenMethod() 'This Code is not used at this time, it just shows how Delegates can be used


    ''' <summary>
    ''' MongoDB filter produced by ParseForMongoDBQueryClause from the SQL-like command text that
    ''' OpenComplete builds. When parsing yields Nothing and the command has no " WHERE ",
    ''' OpenComplete puts the driver's empty filter here instead, so the whole collection is
    ''' returned.
    ''' </summary>
    Private QueryDefinition As FilterDefinition(Of BsonDocument) = Nothing
    ''' <summary>
    ''' ORDER BY part of the same command as parsed for MongoDB. It is held as text and applied
    ''' through the driver's string-to-SortDefinition conversion, but only when it is not Nothing.
    ''' </summary>
    Private SortDefinition As String

    ''' <summary>
    ''' Set by the constructor when the creating thread runs under fr-CA. OpenComplete then sets the
    ''' thread culture to en-CA before it formats window dates into the command. Nothing in this
    ''' class puts the earlier culture back, so the calling thread keeps en-CA after the read.
    ''' </summary>
    Private m_ForceToenCA As Boolean

    Private m_Name As String
    ''' <summary>
    ''' Copied into ResultData(10) by InitResultsArray. It is not used in the read itself.
    ''' </summary>
    Private m_ChartInstanceGUID As String
    ''' <summary>
    ''' Name of the time stamp column. An empty string and the literal DoNotUse both mean there is
    ''' no time column. In that case OpenComplete leaves out the WHERE window and the ORDER BY,
    ''' builds no time stamps, and forces full-history output, because there is no time axis to put
    ''' buckets on.
    ''' </summary>
    Private m_DateTimeFieldName As String = "DateAndTime"
    ''' <summary>
    ''' Used only by ReadFromCSVFiles. When True, a CSV time stamp is column 0 joined by a space to
    ''' column 1, instead of column 0 alone. The constructor overwrites it from the arguments at
    ''' version 2 and later.
    ''' </summary>
    Private m_IncludeTimeField As Boolean = False
    Private m_TimeFieldName As String = "Time"
    'Milliseconds fields support
    Private m_UseMilliSecondFieldName As Boolean = True
    ''' <summary>
    ''' Sub-second fields hold whole counts that are added to the seconds-level time stamp as ticks,
    ''' where one tick is 100 ns: milliseconds times 10,000, microseconds times 10, nanoseconds
    ''' divided by 100. Each Use flag also adds its column to the SELECT list and to the ORDER BY,
    ''' and makes the column compulsory when rows are checked.
    ''' </summary>
    Private m_MilliSecondFieldName As String = "ms"
    Private m_UseMicroSecondFieldName As Boolean = False
    Private m_MicroSecondFieldName As String = "us"
    Private m_UseNanoSecondFieldName As Boolean = False
    Private m_NanoSecondFieldName As String = "ns"
    ''' <summary>
    ''' Number of data fields, taken from the length of the names array alone. It sizes every
    ''' per-field working array and fixes the stride of the data area in ResultData.
    ''' </summary>
    Private m_NumberOfFields As Integer
    ''' <summary>
    ''' The names, types, tag-path and statistic arrays are parallel: entry i of each describes the
    ''' same field. The other three arrays must therefore be at least as long as this one. Otherwise
    ''' per-field indexing throws, either inside the per-field Try blocks while reading or in
    ''' InitResultsArray for the tag paths.
    ''' </summary>
    Private m_DBFieldNamesArray() As String = {}
    ''' <summary>
    ''' Chooses how each raw value is converted before use: Boolean, Double, Single, Integer, Long,
    ''' Short, SByte, or kept as text. DateTimeData fields are never counted into a bucket, and
    ''' their full-history slots are set to Nothing.
    ''' </summary>
    Private m_DBFieldTypesArray() As ClassOASProperties.DataTypeDBTypes = {}
    ''' <summary>
    ''' Tag path of field i is copied into ResultData(12 + i), straight after the 12 header slots.
    ''' </summary>
    Private m_FullTagPaths() As String = {}
    ''' <summary>
    ''' Per-field bucketing rule, used only when full history is off. String fields ignore it and
    ''' keep their latest text.
    ''' </summary>
    Private m_TypeOfStatProcess() As TypeOfStatProcessTypes_45 = {}
    ''' <summary>
    ''' Avg divides the bucket sum by the number of values read. Max and Min keep the extreme,
    ''' seeded by the first value in the bucket. LastSample keeps the most recent value. For Boolean
    ''' fields, Max gives 1 when any value in the bucket was True, and Min gives 0 once any False
    ''' has been seen.
    ''' </summary>
    Enum TypeOfStatProcessTypes_45
        Avg
        Max
        Min
        LastSample
    End Enum
    ''' <summary>
    ''' Provider-specific connection created by ClassCommon_45.SetProvider in StartDBConn.
    ''' OpenComplete connects it, runs the read and closes it at the end. The casts to concrete
    ''' connection classes in OpenComplete expect SetProvider to have returned the class that
    ''' belongs to m_DBProvider.
    ''' </summary>
    Private localNoSQLDatabaseConnection As ClassNoSQLDatabaseConnection_45
    ''' <summary>
    ''' Provider name, as the enum's text, that the current connection object was created for.
    ''' StartDBConn compares against it to decide whether the existing object can be kept.
    ''' </summary>
    Private m_LastSetProvider As String = ""

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property ChartInstanceGUID() As String
        Get
            Return m_ChartInstanceGUID
        End Get
    End Property
    Public ReadOnly Property DateTimeFieldName() As String
        Get
            Return m_DateTimeFieldName
        End Get
    End Property
    Public ReadOnly Property IncludeTimeField() As Boolean
        Get
            Return m_IncludeTimeField
        End Get
    End Property
    Public ReadOnly Property TimeFieldName() As String
        Get
            Return m_TimeFieldName
        End Get
    End Property
    Public ReadOnly Property UseMilliSecondFieldName() As Boolean
        Get
            Return m_UseMilliSecondFieldName
        End Get
    End Property
    Public ReadOnly Property MilliSecondFieldName() As String
        Get
            Return m_MilliSecondFieldName
        End Get
    End Property
    Public ReadOnly Property UseMicroSecondFieldName() As Boolean
        Get
            Return m_UseMicroSecondFieldName
        End Get
    End Property
    Public ReadOnly Property MicroSecondFieldName() As String
        Get
            Return m_MicroSecondFieldName
        End Get
    End Property
    Public ReadOnly Property UseNanoSecondFieldName() As Boolean
        Get
            Return m_UseNanoSecondFieldName
        End Get
    End Property
    Public ReadOnly Property NanoSecondFieldName() As String
        Get
            Return m_NanoSecondFieldName
        End Get
    End Property

    'Read from CSV properties
    Private m_ReadFromCSV As Boolean = False
    ''' <summary>
    ''' Chooses the source in the constructor: True runs ReadFromCSVFiles, False runs StartDBConn.
    ''' </summary>
    Public ReadOnly Property ReadFromCSV() As Boolean
        Get
            Return m_ReadFromCSV
        End Get
    End Property
    ''' <summary>
    ''' Joined to m_CSVFileName by plain concatenation, with no separator inserted. The folder text
    ''' must therefore already end with a path separator for the file to be found.
    ''' </summary>
    Private m_PathForCSVFileName As String = ""
    Public ReadOnly Property PathForCSVFileName() As String
        Get
            Return m_PathForCSVFileName
        End Get
    End Property
    ''' <summary>
    ''' Base file name. A trailing extension equal to m_CSVFileNameExtension is cut off before date
    ''' parts are appended, so Data.csv and Data produce the same generated names.
    ''' </summary>
    Private m_CSVFileName As String
    Public ReadOnly Property CSVFileName() As String
        Get
            Return m_CSVFileName
        End Get
    End Property
    ''' <summary>
    ''' The six Append flags add date parts to the base name in the fixed order yyyy, MM, dd,
    ''' yyyyMMdd, HH, mm. The finest flag set picks how long one file spans: minute, then hour, then
    ''' day (Day or Date), then month, then year.
    ''' </summary>
    Private m_AppendYearToCSVFileName As Boolean
    Public ReadOnly Property AppendYearToCSVFileName() As Boolean
        Get
            Return m_AppendYearToCSVFileName
        End Get
    End Property
    Private m_AppendMonthToCSVFileName As Boolean
    Public ReadOnly Property AppendMonthToCSVFileName() As Boolean
        Get
            Return m_AppendMonthToCSVFileName
        End Get
    End Property
    Private m_AppendDayToCSVFileName As Boolean
    Public ReadOnly Property AppendDayToCSVFileName() As Boolean
        Get
            Return m_AppendDayToCSVFileName
        End Get
    End Property
    Private m_AppendDateToCSVFileName As Boolean
    Public ReadOnly Property AppendDateToCSVFileName() As Boolean
        Get
            Return m_AppendDateToCSVFileName
        End Get
    End Property
    Private m_AppendHourToCSVFileName As Boolean
    Public ReadOnly Property AppendHourToCSVFileName() As Boolean
        Get
            Return m_AppendHourToCSVFileName
        End Get
    End Property
    Private m_AppendMinuteToCSVFileName As Boolean
    Public ReadOnly Property AppendMinuteToCSVFileName() As Boolean
        Get
            Return m_AppendMinuteToCSVFileName
        End Get
    End Property
    ''' <summary>
    ''' Character that splits header and data lines in the CSV files. The default is a comma.
    ''' </summary>
    Private m_CSVSepartorCharacter As String = ","
    Public ReadOnly Property CSVSepartorCharacter() As String
        Get
            Return m_CSVSepartorCharacter
        End Get
    End Property
    ''' <summary>
    ''' Extension used when generating file names, and cut from the base name if already present.
    ''' The constructor overwrites it from the arguments at version 3 and later.
    ''' </summary>
    Private m_CSVFileNameExtension As String = ".csv"
    Public ReadOnly Property CSVFileNameExtension() As String
        Get
            Return m_CSVFileNameExtension
        End Get
    End Property


    'Read from DB Properties
    Private m_ReadFromDB As Boolean = False
    Public ReadOnly Property ReadFromDB() As Boolean
        Get
            Return m_ReadFromDB
        End Get
    End Property
    ''' <summary>
    ''' Provider in this class's own DBProviderTypes_45 numbering. The constructor shifts incoming
    ''' values above 12 up by one and may later promote InfluxDB to InfluxDBv2. It can therefore
    ''' differ from the raw argument value.
    ''' </summary>
    Private m_DBProvider As DBProviderTypes_45
    Public ReadOnly Property DBProvider() As DBProviderTypes_45
        Get
            Return m_DBProvider
        End Get
    End Property
    ''' <summary>
    ''' StartDBConn replaces the (local) placeholder with localhost before connecting. For Firebase
    ''' and InfluxDBv2 the server name is not the connection target; m_Url is.
    ''' </summary>
    Private m_DBServerName As String = "(local)"
    Public ReadOnly Property DBServerName() As String
        Get
            Return m_DBServerName
        End Get
    End Property
    Private m_DatabaseName As String
    Public ReadOnly Property DatabaseName() As String
        Get
            Return m_DatabaseName
        End Get
    End Property
    ''' <summary>
    ''' Raw table name as configured. OpenComplete uses a cleaned and wrapped copy after FROM, while
    ''' the InfluxDBv2 read cleans it without wrapping.
    ''' </summary>
    Private m_TableName As String
    Public ReadOnly Property TableName() As String
        Get
            Return m_TableName
        End Get
    End Property

    ''' <summary>
    ''' Provider in the logging numbering, used only to pick the rules for cleaning table and column
    ''' names. InfluxDB and InfluxDBv2 both map to InfluxDB. A provider that has no mapping keeps
    ''' the SQLServer default.
    ''' </summary>
    Private m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer
    ''' <summary>
    ''' Table name after CleanDBFieldName with wrapping enabled. It is used after FROM and handed to
    ''' the connection as DBTableComplete.
    ''' </summary>
    Private m_TableNameComplete As String
    Private m_CleanTableName As String
    ''' <summary>
    ''' Server port passed to the connection. It stays 0 unless the arguments are version 5 or
    ''' later.
    ''' </summary>
    Private m_localPort As Integer = 0

    'Non Relational Databases
    Private m_UseWinNTAuthentication As Boolean = True
    Public ReadOnly Property UseWinNTAuthentication() As Boolean
        Get
            Return m_UseWinNTAuthentication
        End Get
    End Property
    ''' <summary>
    ''' Credentials copied into ClassDBConnectionProperties on connect. They come from argument
    ''' slots 31 and 32 whatever the version.
    ''' </summary>
    Private m_DBUserName As String
    Public ReadOnly Property DBUserName() As String
        Get
            Return m_DBUserName
        End Get
    End Property
    Private m_DBPassword As String
    Public ReadOnly Property DBPassword() As String
        Get
            Return m_DBPassword
        End Get
    End Property
    ''' <summary>
    ''' Connection settings that are read only for argument versions 6 to 13; with an older Version
    ''' the initial values here remain. m_Url replaces the server name as the connection target for
    ''' Firebase and InfluxDBv2.
    ''' </summary>
    Private m_Url As String = ""
    Private m_SecretKey As String = ""
    Private m_AmazonRegion As String = "us-east-2"
    Private m_Cluster As String = ""
    Private m_AccessKey As String = ""
    Private m_EnableSSL As Boolean = False
    Private m_SSLCertificate As String = ""
    Private m_SSLKey As String = ""
    Private m_WithTimeZone As Boolean = True
    Private m_LogWithTimeZone As Boolean = False
    Private m_InfluxDBOrg As String = ""
    ''' <summary>
    ''' When this is V2 and the provider is InfluxDB, the constructor switches the provider to
    ''' InfluxDBv2. That provider reads through ReadHistory instead of running a command string.
    ''' </summary>
    Private m_InfluxDBVersion As String = "V1"
    Private m_MongoDBSrv As Boolean = False

    ''' <summary>
    ''' Caller-supplied index, copied unchanged into ResultData(1) by InitResultsArray.
    ''' </summary>
    Private m_MatchingIndex As Integer = -1
    Public ReadOnly Property MatchingIndex() As Integer
        Get
            Return m_MatchingIndex
        End Get
    End Property

    ''' <summary>
    ''' Read window. On the window layout both values come from the arguments. On the query-string
    ''' path the first pass in OpenComplete overwrites them with the first and last record times.
    ''' For InfluxDB they are moved to UTC before being formatted into the command.
    ''' </summary>
    Private m_StartDateTime As DateTime
    Private m_EndDateTime As DateTime
    ''' <summary>
    ''' Query text, filled only on the non-window layout. OpenComplete substitutes the time column
    ''' name into it, then accepts it only if RewriteBetweenWindow can rebuild it as a time window.
    ''' Otherwise the text is cleared and no query is run.
    ''' </summary>
    Private m_QueryString As String
    ''' <summary>
    ''' True on the query-string layout (IsBlobData not 1). It selects the first pass in
    ''' OpenComplete, which derives the window, the bucket width and the bucket count from the rows
    ''' themselves.
    ''' </summary>
    Private m_UseQueryString As Boolean
    ''' <summary>
    ''' Set by the first record of the query-string first pass, so that this record alone fixes
    ''' m_StartDateTime and ResultData(6).
    ''' </summary>
    Private m_FirstRecordRead As Boolean
    ''' <summary>
    ''' Span of the window in seconds. On the query-string path it becomes the last record time
    ''' minus the first, and is written into ResultData(9).
    ''' </summary>
    Private m_TimeFrame As Double
    ''' <summary>
    ''' When True, a field keeps its last value across any gap. When False, the value is dropped to
    ''' Nothing once a bucket time passes the field's last read time plus m_ExpectedSampleRate.
    ''' </summary>
    Private m_EventData As Boolean
    ''' <summary>
    ''' Expected seconds between logged values. It is the staleness limit for non-event data and, on
    ''' the query-string path, the divisor that gives the expected number of buckets.
    ''' </summary>
    Private m_ExpectedSampleRate As Double
    Private m_ExpectedNumberOfSamples As Integer
    ''' <summary>
    ''' Bucket width in seconds, and the highest bucket index that may be written. Every bucket
    ''' write checks that LocalPointIndex is at most m_ProcessNumberOfSamples, so the data area
    ''' holds m_ProcessNumberOfSamples + 1 buckets.
    ''' </summary>
    Private m_ProcessSampleRate As Double
    Private m_ProcessNumberOfSamples As Integer

    ''' <summary>
    ''' Header slots 0 to 11 of ResultData. Tag paths and data start after them.
    ''' </summary>
    Private m_NumberOfHeaderRows As Integer = 12
    ''' <summary>
    ''' Slots reserved per field between the header and the data; InitResultsArray fills the first
    ''' m_NumberOfFields of them with tag paths. With 2 fields, data therefore starts at 12 + 2 × 3
    ''' = 18.
    ''' </summary>
    Private m_NumberOfFieldsPerPoint As Integer = 3
    ''' <summary>
    ''' Flat result buffer. Full history stores each point as m_NumberOfFields + 1 slots: the time
    ''' stamp, then one value per field. Bucketed output stores m_NumberOfFields slots per bucket
    ''' and no time stamps; bucket k stands for start plus k times ResultData(8). With 2 fields,
    ''' full-history point 1 uses slots 21 to 23, and bucket 1 uses slots 20 and 21.
    ''' </summary>
    Private m_ResultData() As Object = {}
    Public ReadOnly Property ResultData() As Object()
        Get
            Return m_ResultData
        End Get
    End Property
    ''' <summary>
    ''' Set True once a reader has finished writing ResultData. This includes the early exits on an
    ''' unreadable window date or a failed connect. An exception that reaches an outermost handler
    ''' leaves it False.
    ''' </summary>
    Private m_DataReady As Boolean = False
    Public ReadOnly Property DataReady() As Boolean
        Get
            Return m_DataReady
        End Get
    End Property
    ''' <summary>
    ''' Written only by Done.
    ''' </summary>
    Private m_OkToDelete As Boolean = False
    Public ReadOnly Property OkToDelete() As Boolean
        Get
            Return m_OkToDelete
        End Get
    End Property


    ''' <summary>
    ''' True copies each record with its own time stamp instead of bucketing. It is forced True when
    ''' there is no time column. In the query-string first pass it also decides whether a bucket
    ''' width is derived or the record count is used as the point count.
    ''' </summary>
    Private m_ReturnFullHistory As Boolean

    ''' <summary>
    ''' Matches a whole query of the form WHERE &lt;column&gt; Between '&lt;start&gt;' And
    ''' '&lt;end&gt;', ignoring case, with the column optionally wrapped in brackets, double quotes
    ''' or backticks. Group 1 is the column and groups 2 and 3 are the two literals. Any other text,
    ''' such as an extra condition, makes the match fail.
    ''' </summary>
    Private Const BetweenWindowPattern As String = "^\s*WHERE\s+[\[""`]?([^\]""`\s]+)[\]""`]?\s+Between\s+'([^']*)'\s+And\s+'([^']*)'\s*$"

    ''' <summary>
    ''' Drops the sub-second part of a stored time for InfluxDB, InfluxDBv2 and Firebase, but only
    ''' when a sub-second field is in use. The ms, us and ns columns that callers add afterwards
    ''' then supply the fraction once, rather than adding to a fraction already present.
    ''' </summary>
    Private Function WholeSecondWhenTimeHasFraction(dt As DateTime) As DateTime
        If m_DBProvider = DBProviderTypes_45.InfluxDB OrElse m_DBProvider = DBProviderTypes_45.InfluxDBv2 OrElse m_DBProvider = DBProviderTypes_45.Firebase Then
            If m_UseMilliSecondFieldName OrElse m_UseMicroSecondFieldName OrElse m_UseNanoSecondFieldName Then
                ' Removes the ticks past the whole second. 10:00:00.250 with a 250 ms field
                ' becomes 10:00:00, then 10:00:00.250 once the caller adds 2,500,000 ticks,
                ' instead of 10:00:00.500.
                Return dt.AddTicks(-(dt.Ticks Mod TimeSpan.TicksPerSecond))
            End If
        End If
        Return dt
    End Function


    ''' <summary>
    ''' Unpacks the positional argument array and performs the whole read. A Nothing array, fewer
    ''' than 39 items, or fewer than 43 items on the window layout makes it return with ResultData
    ''' still empty and DataReady False. Any exception during unpacking goes to the outer handler
    ''' and likewise leaves DataReady False.
    ''' </summary>
    Public Sub New(ArrayOfItems() As Object)
        ' Index 0 is the layout version: each higher version appends further slots, and the older
        ' slots keep their positions.
        Dim Version As Integer
        ' Index 1 selects the layout. 1 means an explicit start/end window with sample settings;
        ' any other value means a query string.
        Dim IsBlobData As Integer
        Try

            If ArrayOfItems Is Nothing Then Exit Sub

            If ArrayOfItems.GetLength(0) < 39 Then Exit Sub
            Version = CInt(ArrayOfItems(0))
            IsBlobData = CInt(ArrayOfItems(1))
            ' The window layout carries more fixed slots than the query-string layout, so it needs
            ' a longer minimum length.
            If IsBlobData = 1 Then
                If ArrayOfItems.GetLength(0) < 43 Then Exit Sub
            End If

            '***************************************************************************************
            'The Culture called "fr-CA" does not work with this plugin so force it to "en-CA"
            If (Thread.CurrentThread.CurrentCulture.Name = "fr-CA") Then
                ' Only the flag is set here. OpenComplete performs the culture switch on the
                ' thread that runs it; the CSV reader does not switch at all.
                m_ForceToenCA = True
            End If

            ' Slots 2 to 33 mean the same in both layouts. The slots after 33 differ by layout and
            ' are read further down.
            m_Name = CStr(ArrayOfItems(2))
            m_ChartInstanceGUID = CStr(ArrayOfItems(3))
            m_DateTimeFieldName = CStr(ArrayOfItems(4))

            ' Each sub-second flag sits next to its column name, in the order ms, us, ns.
            m_UseMilliSecondFieldName = CBool(ArrayOfItems(5))
            m_MilliSecondFieldName = CStr(ArrayOfItems(6))
            m_UseMicroSecondFieldName = CBool(ArrayOfItems(7))
            m_MicroSecondFieldName = CStr(ArrayOfItems(8))
            m_UseNanoSecondFieldName = CBool(ArrayOfItems(9))
            m_NanoSecondFieldName = CStr(ArrayOfItems(10))
            ' CType needs the stored objects to already be arrays of exactly these element types.
            ' A mismatch throws into the outer handler, and the read never starts.
            m_DBFieldNamesArray = CType(ArrayOfItems(11), String())
            m_DBFieldTypesArray = CType(ArrayOfItems(12), ClassOASProperties.DataTypeDBTypes())
            ' The field count comes from the names array alone. The types, tag-path and statistic
            ' arrays are expected to be at least this long.
            m_NumberOfFields = m_DBFieldNamesArray.GetLength(0)
            m_FullTagPaths = CType(ArrayOfItems(13), String())
            m_TypeOfStatProcess = CType(ArrayOfItems(14), TypeOfStatProcessTypes_45())

            'Read from CSV properties
            m_ReadFromCSV = CBool(ArrayOfItems(15))
            ' Folder, base name, date-part flags and separator for the CSV reader. They are read
            ' whatever the source, but used only when m_ReadFromCSV is True.
            m_PathForCSVFileName = CStr(ArrayOfItems(16))
            m_CSVFileName = CStr(ArrayOfItems(17))
            m_AppendYearToCSVFileName = CBool(ArrayOfItems(18))
            m_AppendMonthToCSVFileName = CBool(ArrayOfItems(19))
            m_AppendDayToCSVFileName = CBool(ArrayOfItems(20))
            m_AppendDateToCSVFileName = CBool(ArrayOfItems(21))
            m_AppendHourToCSVFileName = CBool(ArrayOfItems(22))
            m_AppendMinuteToCSVFileName = CBool(ArrayOfItems(23))
            m_CSVSepartorCharacter = CStr(ArrayOfItems(24))

            'Read from Database properties
            m_ReadFromDB = CBool(ArrayOfItems(25))
            ' The raw integer is stored straight into the enum.
            m_DBProvider = CInt(ArrayOfItems(26))
            ' Values above 12 are shifted up by one, so an incoming 13 is stored as 14 and an
            ' incoming 12 stays 12.
            If m_DBProvider > 12 Then m_DBProvider = m_DBProvider + 1
            m_DBServerName = CStr(ArrayOfItems(27))
            m_DatabaseName = CStr(ArrayOfItems(28))
            m_TableName = CStr(ArrayOfItems(29))

            ' Maps the provider to the logging numbering used by the name-cleaning helpers;
            ' providers not listed keep the SQLServer default. The InfluxDB-to-InfluxDBv2
            ' promotion further down comes after this mapping, so InfluxDBv2 still cleans names as
            ' InfluxDB.
            Select Case m_DBProvider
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
                Case DBProviderTypes_45.InfluxDB, DBProviderTypes_45.InfluxDBv2
                    m_DataLogProviderType = DBProviderTypes.InfluxDB
                Case DBProviderTypes_45.Redshift
                    m_DataLogProviderType = DBProviderTypes.Redshift
                Case DBProviderTypes_45.Firebase
                    m_DataLogProviderType = DBProviderTypes.Firebase
            End Select

            ' Cleaned table name with provider wrapping, built once here and used after FROM and
            ' by the connection.
            m_TableNameComplete = OASDataLog.CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            m_CleanTableName = OASDataLog.CleanLoggingGroupName(m_TableName)
            m_UseWinNTAuthentication = CBool(ArrayOfItems(30))
            m_DBUserName = CStr(ArrayOfItems(31))
            m_DBPassword = CStr(ArrayOfItems(32))

            ' Last slot shared by both layouts.
            m_MatchingIndex = CInt(ArrayOfItems(33))

            ' Window layout. Slots 34 and 35 hold the start and end as text, and 36 to 42 the
            ' sample settings. Version-dependent slots follow, with gaps at 46 to 48, 50, 51, 64
            ' and 65 that this class does not read.
            If IsBlobData = 1 Then
                Dim DateProvider As IFormatProvider
                Dim LocalStartDateTime As String
                Dim LocalEndDateTime As String

                ' LCID 1033 is en-US, with user overrides honoured. The two dates are therefore
                ' parsed month-first whatever the thread culture is.
                DateProvider = New CultureInfo(1033, True)
                LocalStartDateTime = CStr(ArrayOfItems(34))
                LocalEndDateTime = CStr(ArrayOfItems(35))

                'date format mm/dd/yyyy hh:mm:ss
                Try
                    m_StartDateTime = Convert.ToDateTime(LocalStartDateTime, DateProvider)
                    m_EndDateTime = Convert.ToDateTime(LocalEndDateTime, DateProvider)

                Catch Ex As Exception
                    ' An unreadable date still produces a valid header-only result.
                    ' InitResultsArray runs with the sample count still at 0, and DataReady is
                    ' set, so ResultData(3) reports zero points.
                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: New: Date Exception: " & Ex.Message)
                    InitResultsArray()
                    m_DataReady = True
                    Exit Sub
                End Try

                ' Sample settings sent by the caller. Here m_ProcessNumberOfSamples sizes the data
                ' area in InitResultsArray and bounds every bucket write that follows.
                m_TimeFrame = CDbl(ArrayOfItems(36))
                m_EventData = CBool(ArrayOfItems(37))
                m_ExpectedSampleRate = CDbl(ArrayOfItems(38))
                m_ExpectedNumberOfSamples = CInt(ArrayOfItems(39))
                m_ProcessSampleRate = CDbl(ArrayOfItems(40))
                m_ProcessNumberOfSamples = CInt(ArrayOfItems(41))
                m_ReturnFullHistory = CBool(ArrayOfItems(42))
                ' Each version check reads only the slots that version introduced; lower versions
                ' keep the defaults. A version 4 caller therefore leaves the port at 0 and the URL
                ' and keys empty.
                If Version >= 2 Then
                    m_IncludeTimeField = CBool(ArrayOfItems(43))
                    m_TimeFieldName = CStr(ArrayOfItems(44))
                End If
                If Version >= 3 Then
                    m_CSVFileNameExtension = CStr(ArrayOfItems(45))
                End If

                ' Slot 49 follows the extension at 45; slots 46 to 48 are not read by this class.
                If Version >= 5 Then
                    m_localPort = CInt(ArrayOfItems(49))
                End If

                If Version >= 6 Then
                    ' URL and secret key; the URL becomes the connection target for Firebase and
                    ' InfluxDBv2.
                    m_Url = CStr(ArrayOfItems(52))
                    m_SecretKey = CStr(ArrayOfItems(53))
                End If

                If Version >= 7 Then
                    ' Region, cluster and access key, passed to the connection as they stand.
                    m_AmazonRegion = CStr(ArrayOfItems(54))
                    m_Cluster = CStr(ArrayOfItems(55))
                    m_AccessKey = CStr(ArrayOfItems(56))
                End If

                If Version >= 8 Then
                    ' Time-zone flag. It also controls, for PostgreSQL, whether read time stamps
                    ' are shifted to local time.
                    m_WithTimeZone = CBool(ArrayOfItems(57))
                End If
                If Version >= 9 Then
                    m_LogWithTimeZone = CBool(ArrayOfItems(58))
                End If
                If Version >= 10 Then
                    m_InfluxDBOrg = CStr(ArrayOfItems(59))
                End If
                If Version >= 11 Then
                    ' Flag passed to the connection as part of its properties.
                    m_MongoDBSrv = CBool(ArrayOfItems(60))
                End If
                If Version >= 12 Then
                    ' SSL switch, certificate and key, passed to the connection.
                    m_EnableSSL = CBool(ArrayOfItems(61))
                    m_SSLCertificate = CStr(ArrayOfItems(62))
                    m_SSLKey = CStr(ArrayOfItems(63))
                End If
                If Version >= 13 Then
                    ' Text compared with V2 below to choose between the two InfluxDB read paths.
                    m_InfluxDBVersion = CStr(ArrayOfItems(66))
                End If

            Else
                ' Query-string layout. It has no start, end, time frame or sample counts, so its
                ' version slots sit four positions lower than the window layout's: time field at
                ' 39 instead of 43, InfluxDB version at 62 instead of 66.
                m_QueryString = CStr(ArrayOfItems(34))
                m_UseQueryString = True


                ' The expected rate still matters on this path: OpenComplete divides the span it
                ' finds in the data by this rate to size the buckets.
                m_EventData = CBool(ArrayOfItems(35))
                m_ExpectedSampleRate = CDbl(ArrayOfItems(36))

                ' Read here, but replaced by the derived bucket width when the first pass finds a
                ' positive time span.
                m_ProcessSampleRate = CDbl(ArrayOfItems(37))

                ' Full-history choice. OpenComplete may still force it True when there is no time
                ' column.
                m_ReturnFullHistory = CBool(ArrayOfItems(38))
                If Version >= 2 Then
                    ' Same version-dependent settings as in the window branch, each four slots
                    ' lower.
                    m_IncludeTimeField = CBool(ArrayOfItems(39))
                    m_TimeFieldName = CStr(ArrayOfItems(40))
                End If
                If Version >= 3 Then
                    m_CSVFileNameExtension = CStr(ArrayOfItems(41))
                End If
                If Version >= 5 Then
                    m_localPort = CInt(ArrayOfItems(45))
                End If
                If Version >= 6 Then
                    m_Url = CStr(ArrayOfItems(48))
                    m_SecretKey = CStr(ArrayOfItems(49))
                End If
                If Version >= 7 Then
                    m_AmazonRegion = CStr(ArrayOfItems(50))
                    m_Cluster = CStr(ArrayOfItems(51))
                    m_AccessKey = CStr(ArrayOfItems(52))
                End If
                If Version >= 8 Then
                    m_WithTimeZone = CBool(ArrayOfItems(53))
                End If
                If Version >= 9 Then
                    m_LogWithTimeZone = CBool(ArrayOfItems(54))
                End If
                If Version >= 10 Then
                    m_InfluxDBOrg = CStr(ArrayOfItems(55))
                End If
                If Version >= 11 Then
                    m_MongoDBSrv = CBool(ArrayOfItems(56))
                End If
                If Version >= 12 Then
                    m_EnableSSL = CBool(ArrayOfItems(57))
                    m_SSLCertificate = CStr(ArrayOfItems(58))
                    m_SSLKey = CStr(ArrayOfItems(59))
                End If
                If Version >= 13 Then
                    m_InfluxDBVersion = CStr(ArrayOfItems(62))
                End If

            End If

            ' The promotion comes after the logging-provider mapping and the table-name cleaning
            ' above. It changes only the read path (URL target, ReadHistory, Between handling),
            ' not how names are cleaned.
            If m_DBProvider = DBProviderTypes_45.InfluxDB Then
                If m_InfluxDBVersion = "V2" Then
                    m_DBProvider = DBProviderTypes_45.InfluxDBv2
                End If
            End If

            ' Writes the header and tag paths before reading. The readers then fill the data area
            ' and overwrite slot 3 with the point count.
            InitResultsArray()

            ' The chosen reader runs synchronously inside the constructor, so construction returns
            ' only after the read has finished.
            If m_ReadFromCSV = True Then
                ReadFromCSVFiles()
            Else

                ' Database read: StartDBConn prepares the connection object and runs OpenComplete.
                Call StartDBConn()

            End If

        Catch Ex As Exception
            ' Exceptions from unpacking, from InitResultsArray, or from a reader that let one
            ' escape end up here. DataReady is not set on this path.
            If OASLogs.m_LogTransactionsReadDB Then
                OASLogs.LogCustomString("ReadDB" & m_Name, "New: Main Exception: ", Ex)
            End If
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: New: Main Exception: " & Ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Creates or keeps the provider connection object, labels it, and runs OpenComplete directly
    ''' on this thread.
    ''' </summary>
    Private Sub StartDBConn()


        Try
            ' The (local) placeholder is rewritten once, in the field that OpenComplete later uses
            ' as the connection target.
            If m_DBServerName = "(local)" Then m_DBServerName = "localhost"

            ' A new object is made unless one already exists for the same provider name.
            ' StartDBConn runs once per instance, from the constructor, and at that point the
            ' field is still Nothing.
            Dim LocalChange As Boolean = True
            If localNoSQLDatabaseConnection IsNot Nothing Then
                If m_LastSetProvider = m_DBProvider.ToString Then
                    LocalChange = False
                End If
            End If
            If LocalChange Then
                ' The previous object, which may be Nothing, is handed to CloseReplacedProvider
                ' before the field is replaced with a new one from SetProvider.
                ClassCommon_45.CloseReplacedProvider(localNoSQLDatabaseConnection, Nothing)
                localNoSQLDatabaseConnection = ClassCommon_45.SetProvider(m_DBProvider.ToString)
                ' Remembers which provider the object now belongs to, for the comparison above.
                m_LastSetProvider = m_DBProvider.ToString
            End If

            ' Name, group type and complete table name are set on the connection before it
            ' connects; what they change lies in the connection class.
            localNoSQLDatabaseConnection.Name = "ReadDB"
            localNoSQLDatabaseConnection.GroupType = "TrendHistory"
            localNoSQLDatabaseConnection.DBTableComplete = m_TableNameComplete

            ' Called directly with Nothing; no asynchronous callback is involved.
            OpenComplete(Nothing)

        Catch Ex As Exception
            ' Errors raised while preparing the connection object are logged here, and DataReady
            ' stays False.
            If OASLogs.m_LogTransactionsReadDB Then
                OASLogs.LogCustomString("ReadDB" & m_Name, "StartDBConn: Main Exception: ", Ex)
            End If
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: StartDBConn: Main Exception: " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the time window the read should cover. On the window layout it is the stored start
    ''' and end. On the query-string path it is recovered from m_QueryString. Its two callers,
    ''' InfluxDBv2 and Firebase, are providers whose rewrite keeps the Between form, so the pattern
    ''' can still match the rewritten text.
    ''' </summary>
    Private Function TryGetReadWindow(ByRef windowStart As DateTime, ByRef windowEnd As DateTime) As Boolean
        If m_UseQueryString = False Then
            windowStart = m_StartDateTime
            windowEnd = m_EndDateTime
            Return True
        End If
        ' With no query text or no time column there is no window to recover.
        If m_QueryString Is Nothing OrElse m_DateTimeFieldName = "" Then Return False
        ' Case-insensitive match against the whole query, so leading WHERE and surrounding spaces
        ' are allowed but nothing else.
        Dim windowMatch As Match = Regex.Match(m_QueryString, BetweenWindowPattern, RegexOptions.IgnoreCase)
        If Not windowMatch.Success Then Return False
        ' The column in the text must be the configured time column, compared ignoring case. A
        ' Between on some other column is not taken as the read window.
        If Not String.Equals(windowMatch.Groups(1).Value, m_DateTimeFieldName, StringComparison.OrdinalIgnoreCase) Then Return False
        ' Both literals must parse with invariant culture. AndAlso stops after a failed start, and
        ' False is returned with whatever the failed TryParse left in the ByRef arguments.
        Return Date.TryParse(windowMatch.Groups(2).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, windowStart) AndAlso
               Date.TryParse(windowMatch.Groups(3).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, windowEnd)
    End Function

    ''' <summary>
    ''' Rebuilds an accepted Between query into the provider's literal syntax and reports whether it
    ''' did. False means the text was not a single Between on the time column, or a date did not
    ''' parse; OpenComplete then discards the query.
    ''' </summary>
    Private Function RewriteBetweenWindow() As Boolean
        If m_QueryString Is Nothing OrElse m_DateTimeFieldName = "" Then Return False

        ' The same pattern and column check as TryGetReadWindow, so both accept exactly the same
        ' query texts.
        Dim windowMatch As Match = Regex.Match(m_QueryString, BetweenWindowPattern, RegexOptions.IgnoreCase)
        If Not windowMatch.Success Then Return False
        If Not String.Equals(windowMatch.Groups(1).Value, m_DateTimeFieldName, StringComparison.OrdinalIgnoreCase) Then Return False

        ' Parse the window with invariant culture so the rewritten literal carries a fixed date format.
        Dim parsedWindowStart, parsedWindowEnd As Date
        ' Both dates must parse; a single failure rejects the whole query rather than leaving half
        ' a window.
        If Not Date.TryParse(windowMatch.Groups(2).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedWindowStart) OrElse
           Not Date.TryParse(windowMatch.Groups(3).Value, CultureInfo.InvariantCulture, DateTimeStyles.None, parsedWindowEnd) Then Return False

        ' Providers other than MongoDB, Cassandra, InfluxDB and Redshift keep the Between form,
        ' rewritten with OASDataLog.SQLDateFormat in invariant culture. InfluxDBv2 and Firebase
        ' take this branch too.
        If m_DBProvider <> DBProviderTypes_45.MongoDB AndAlso m_DBProvider <> DBProviderTypes_45.Cassandra AndAlso m_DBProvider <> DBProviderTypes_45.InfluxDB AndAlso m_DBProvider <> DBProviderTypes_45.Redshift Then
            ' The column is written bare, without brackets or quotes, whatever wrapping the
            ' incoming text used.
            m_QueryString = "WHERE " & m_DateTimeFieldName & " Between '" & parsedWindowStart.ToString(OASDataLog.SQLDateFormat, CultureInfo.InvariantCulture) & "' And '" & parsedWindowEnd.ToString(OASDataLog.SQLDateFormat, CultureInfo.InvariantCulture) & "'"
            Return True
        End If

        ' Redshift gets two inclusive comparisons, with literals formatted by RedshiftTime after
        ' the kind has been cleared to Unspecified.
        If m_DBProvider = DBProviderTypes_45.Redshift Then
            m_QueryString = "WHERE " & m_DateTimeFieldName & " >= '" & ClassRedshiftDatabaseConnection_45.RedshiftTime(Date.SpecifyKind(parsedWindowStart, DateTimeKind.Unspecified)) & "' And " & m_DateTimeFieldName & " <= '" & ClassRedshiftDatabaseConnection_45.RedshiftTime(Date.SpecifyKind(parsedWindowEnd, DateTimeKind.Unspecified)) & "'"
            Return True
        End If

        ' InfluxDB literals are moved to UTC. TryParse yields Unspecified kind when the text has
        ' no offset, and ToUniversalTime treats Unspecified as local time.
        If m_DBProvider = DBProviderTypes_45.InfluxDB Then
            parsedWindowStart = parsedWindowStart.ToUniversalTime()
            parsedWindowEnd = parsedWindowEnd.ToUniversalTime()
        End If

        ' Invariant formatting keeps the literal independent of the en-CA switch made earlier in
        ' OpenComplete.
        Dim fromDate As String = parsedWindowStart.ToString(OASDataLog.SQLDateFormat, CultureInfo.InvariantCulture)
        Dim untilDate As String = parsedWindowEnd.ToString(OASDataLog.SQLDateFormat, CultureInfo.InvariantCulture)
        ' Compared as text, the extended upper literal ranks above both the bare second and that
        ' second with a six-zero fraction, because '~' sorts after the digits and the dot. How the
        ' literal is finally matched is decided by the MongoDB query parsing.
        If m_DBProvider = DBProviderTypes_45.MongoDB Then
            untilDate &= ".000000~"
        End If
        ' Two-comparison form used for MongoDB, Cassandra and InfluxDB; both ends are inclusive.
        m_QueryString = "WHERE " & m_DateTimeFieldName & " >= '" & fromDate & "' And " & m_DateTimeFieldName & " <= '" & untilDate & "'"
        Return True
    End Function


    ''' <summary>
    ''' Connects, builds and runs the read, then turns the rows into ResultData. On the query-string
    ''' path a first pass derives the window and bucket sizing from the rows; the main pass then
    ''' writes full-history points or fills buckets, and padding runs to the window end. Afterwards
    ''' it closes the connection and writes the transaction log, unless the connect step threw.
    ''' </summary>
    Private Sub OpenComplete(ByVal ar As IAsyncResult)
        Dim LocalLogStringBuilder As StringBuilder
        Dim LocalLogString As Boolean = False
        Dim LocalConnectionString As String
        ' Per-field bucket state. LocalTimeStampCorrected counts the values taken into the current
        ' bucket; LocalValueSum holds the running sum or extreme; LocalFirstTime is the time of
        ' the last value read, used as the staleness reference; LocalCurrentValue is the value
        ' written into bucket slots.
        Dim LocalTimeStampCorrected() As Integer = {}
        Dim LocalValueSum() As Double = {}
        Dim LocalFirstTime() As DateTime = {}
        Dim LocalCurrentValue() As Object = {}
        Dim LocalTimeStamp As System.DateTime
        ' Sub-second parts of the current row, turned into ticks and added to LocalTimeStamp to
        ' give LocalRecordTimeStamp.
        Dim LocalTimeStampMS As Integer = 0
        Dim LocalTimeStampUS As Integer = 0
        Dim LocalTimeStampNS As Integer = 0
        ' LocalNextSampleTime is the time of the next bucket to write; LocalProcessNextSampleTime
        ' is the row time at which pending buckets are flushed.
        Dim LocalNextSampleTime As System.DateTime
        Dim LocalProcessNextSampleTime As System.DateTime
        Dim LocalRecordTimeStamp As System.DateTime
        ' Window recovered by TryGetReadWindow for InfluxDBv2.
        Dim LocalWindowStart As System.DateTime
        Dim LocalWindowEnd As System.DateTime

        Try
            ' The culture is changed before any date is formatted, because the window literals
            ' built further down use the thread culture.
            If m_ForceToenCA = True Then
                Thread.CurrentThread.CurrentCulture = New CultureInfo("en-CA")
            End If

            ' Transaction text is collected in a StringBuilder and written as one entry at the end
            ' of the method.
            If OASLogs.m_LogTransactionsReadDB Then
                LocalLogStringBuilder = New StringBuilder
                LocalLogStringBuilder.AppendLine("OpenComplete")
                LocalLogString = True
            End If

            Dim LocalPointIndex As Integer
            Dim LocalFieldIndex As Integer
            Dim LocalCurrentBoolean As Boolean
            Dim LocalCurrentInteger As Integer
            Dim LocalCurrentDoubleFloat As Double
            Dim LocalCurrentSingleFloat As Single
            Dim LocalCurrentString As String
            Dim LocalCurrentLongInteger As Long
            Dim LocalCurrentShortInteger As Short
            Dim LocalCurrentSByteInteger As SByte
            Dim LocalValueRead As Boolean
            Dim LocalDBProcessPointIndex As Integer
            Dim LocalDBResultPointIndex As Integer

            ' Arrays sized to the field count. With zero fields they are empty, and every
            ' per-field loop below does nothing.
            LocalTimeStampCorrected = New Integer(m_NumberOfFields - 1) {}
            LocalValueSum = New Double(m_NumberOfFields - 1) {}
            LocalCurrentValue = New Object(m_NumberOfFields - 1) {}
            LocalFirstTime = New DateTime(m_NumberOfFields - 1) {}

            ' On the window layout both cursors start from the window start. With a start of
            ' 10:00:00 and a 2 s bucket width, they begin at 10:00:00 and 10:00:02. The
            ' query-string path sets them only after its first pass.
            If m_UseQueryString = False Then
                LocalNextSampleTime = m_StartDateTime
                LocalProcessNextSampleTime = m_StartDateTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
            End If

            LocalPointIndex = 0

            ' Staleness references start at the window start. A field with no data therefore turns
            ' to Nothing once a bucket passes start plus the expected rate. On the query-string
            ' path this waits for the first pass to find the real start.
            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                LocalTimeStampCorrected(LocalFieldIndex) = 0
                LocalValueSum(LocalFieldIndex) = 0
                LocalCurrentValue(LocalFieldIndex) = Nothing
                If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") AndAlso m_UseQueryString = False Then LocalFirstTime(LocalFieldIndex) = m_StartDateTime
            Next
            ' Without a time column there is nothing to bucket on, so output falls back to one
            ' point per row.
            If Not (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                m_ReturnFullHistory = True
            End If
            Dim ConnectionString As String
            ' Firebase and InfluxDBv2 connect by URL; the other providers connect by server name.
            If (m_DBProvider = DBProviderTypes_45.Firebase OrElse m_DBProvider = DBProviderTypes_45.InfluxDBv2) Then
                ConnectionString = m_Url
            Else
                ConnectionString = m_DBServerName
            End If
            Try
                ' All configured connection settings go into one ClassDBConnectionProperties. The
                ' literal values in the call are the same for every read this class makes.
                localNoSQLDatabaseConnection.Connect(New ClassDBConnectionProperties(ConnectionString,
                                                                        m_localPort,
                                                                        m_DatabaseName,
                                                                        m_DBUserName,
                                                                        m_DBPassword,
                                                                        "",
                                                                        m_Cluster,
                                                                        m_AccessKey,
                                                                        m_SecretKey,
                                                                        m_AmazonRegion,
                                                                        m_WithTimeZone,
                                                                        m_LogWithTimeZone,
                                                                        30,
                                                                        30,
                                                                        3,
                                                                        60,
                                                                        m_InfluxDBOrg,
                                                                        m_MongoDBSrv,
                                                                        m_EnableSSL,
                                                                        m_SSLCertificate,
                                                                        m_SSLKey,
                                                                        False, True,
                                                                        False,
                                                                        15))

                ' Only a successful open is logged. A connection that is not open does not stop
                ' the method; it goes on to build and run the read.
                If localNoSQLDatabaseConnection.State = ClassEnumerations_45.ConnectionStateTypes_45.Open Then
                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine("ClassReadDB: Name: " & m_Name & " OpenConnection:  Database Connection is Open")
                End If
            Catch Exception1 As Exception
                ' A thrown connect ends the read at once with DataReady set. The caller then finds
                ' the header from InitResultsArray and a point count of 0.
                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: Exception 1: " & Exception1.Message)
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: Exception 1: " & Exception1.Message)
                m_DataReady = True
                Exit Sub
            End Try

            Dim localTableColumn As New TableColumn

            ' The command is built as SQL-like text for every provider. MongoDB parses it back
            ' into a filter and a sort, the InfluxDBv2 branch does not use it, and the rest run it
            ' through ExecuteReader.
            LocalConnectionString = "SELECT "

            Dim localAllDBFieldsToRead As New List(Of TableColumn)
            Dim localAllNamesToRead As New List(Of TableColumn)
            ' Holds the name of the column being checked, so the log messages below can name it.
            Dim currentFieldNameColumn As String = ""

            ' Time columns go first in the list, in the order time, ms, us, ns; the ORDER BY
            ' further down uses the same order.
            If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then

                ' Each column entry carries the cleaned name used in the command and the raw name.
                ' Rows are looked up further down by the raw names. PostgreSQL gets an extra
                ' cleaning flag.
                localAllDBFieldsToRead.Add(StaticTableColumn.AddColumn(OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, ModuleCommon.CleanDBFieldTypes.Complete), m_DateTimeFieldName, ClassOASProperties.DataTypeDBTypes.DateTimeData, Nothing))

                If m_UseMilliSecondFieldName Then
                    ' Sub-second columns are declared as LongInteger for the provider. Their
                    ' values are still converted to Integer when rows are read.
                    localAllDBFieldsToRead.Add(StaticTableColumn.AddColumn(OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, ModuleCommon.CleanDBFieldTypes.Complete), m_MilliSecondFieldName, ClassOASProperties.DataTypeDBTypes.LongInteger, Nothing))
                End If

                If m_UseMicroSecondFieldName Then
                    localAllDBFieldsToRead.Add(StaticTableColumn.AddColumn(OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, ModuleCommon.CleanDBFieldTypes.Complete), m_MicroSecondFieldName, ClassOASProperties.DataTypeDBTypes.LongInteger, Nothing))
                End If

                If m_UseNanoSecondFieldName Then
                    localAllDBFieldsToRead.Add(StaticTableColumn.AddColumn(OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, ModuleCommon.CleanDBFieldTypes.Complete), m_NanoSecondFieldName, ClassOASProperties.DataTypeDBTypes.LongInteger, Nothing))
                End If

            End If

            For Each currentFieldNameColumn In m_DBFieldNamesArray
                ' Every data column is declared as StringData in this list, whatever its
                ' configured type. The typed conversion happens per value, from
                ' m_DBFieldTypesArray.
                localAllNamesToRead.Add(StaticTableColumn.AddColumn(OASDataLog.CleanDBFieldName(currentFieldNameColumn, True, m_DataLogProviderType, False, m_DataLogProviderType = DBProviderTypes.PostgreSQL, ModuleCommon.CleanDBFieldTypes.Complete), currentFieldNameColumn, ClassOASProperties.DataTypeDBTypes.StringData, Nothing))
            Next

            ' AllFieldsToRead is the same list object as localAllDBFieldsToRead, so AddRange
            ' appends the data columns after the time columns in that one list.
            Dim AllFieldsToRead As List(Of TableColumn) = localAllDBFieldsToRead
            AllFieldsToRead.AddRange(localAllNamesToRead)

            ' Joins the cleaned names with ", ", and the trailing separator is cut off next. A
            ' time column and one field Temp give SELECT DateAndTime, Temp.
            For Each currentDBField As TableColumn In AllFieldsToRead
                LocalConnectionString &= currentDBField.Name & ", "
            Next
            'Remove last ","
            LocalConnectionString = LocalConnectionString.Substring(0, LocalConnectionString.Length - 2)

            ' RewroteBetween records that the query string was rebuilt into a time window.
            ' QueryStringAccepted False means a non-blank query was refused and the database is
            ' not read.
            Dim RewroteBetween As Boolean = False
            Dim QueryStringAccepted As Boolean = True

            If m_UseQueryString Then
                ' The placeholder TheDateAndTimeFieldName after WHERE is swapped for the
                ' configured column, so the Between pattern can match it.
                m_QueryString = m_QueryString.Replace("WHERE TheDateAndTimeFieldName", "WHERE " & m_DateTimeFieldName)
                RewroteBetween = RewriteBetweenWindow()
                ' A blank or whitespace-only query is allowed and means no filter. Any other text
                ' that is not a plain time window is logged and cleared, and an empty row list is
                ' used instead of reading.
                If Not RewroteBetween AndAlso Not String.IsNullOrWhiteSpace(m_QueryString) Then
                    QueryStringAccepted = False
                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The query string is not a date and time window")
                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The query string is not a date and time window")
                    m_QueryString = ""
                End If
            End If

            If m_UseQueryString Then
                ' The query text is appended as it stands after the rewrite. A blank query gives
                ' an unfiltered read of the whole table.
                LocalConnectionString &= " FROM " & m_TableNameComplete & " " & m_QueryString
                ' For InfluxDB, every occurrence of the time column name in the command, SELECT
                ' list included, becomes Time, and the connection is told the original name. With
                ' DateAndTime, SELECT DateAndTime, ms ... WHERE DateAndTime >= becomes SELECT
                ' Time, ms ... WHERE Time >=.
                If RewroteBetween AndAlso m_DBProvider = DBProviderTypes_45.InfluxDB Then
                    CType(localNoSQLDatabaseConnection, ClassInfluxDBDatabaseConnection_45).DateTimeFieldName = m_DateTimeFieldName
                    LocalConnectionString = LocalConnectionString.Replace(m_DateTimeFieldName, "Time")
                End If
            Else
                ' InfluxDB windows are compared in UTC. A value already of Utc kind is left alone;
                ' Local and Unspecified values are shifted by the local offset.
                If (m_DBProvider = DBProviderTypes_45.InfluxDB) Then
                    If m_StartDateTime.Kind <> DateTimeKind.Utc Then
                        m_StartDateTime = m_StartDateTime.ToUniversalTime()
                    End If
                    If m_EndDateTime.Kind <> DateTimeKind.Utc Then
                        m_EndDateTime = m_EndDateTime.ToUniversalTime()
                    End If
                End If
                Dim fromDate As String
                Dim untilDate As String
                ' Redshift literals come from RedshiftTime with the kind cleared. The other
                ' providers use OASDataLog.SQLDateFormat with the thread culture, unlike
                ' RewriteBetweenWindow, which formats with invariant culture.
                If m_DBProvider = DBProviderTypes_45.Redshift Then
                    fromDate = ClassRedshiftDatabaseConnection_45.RedshiftTime(Date.SpecifyKind(m_StartDateTime, DateTimeKind.Unspecified))
                    untilDate = ClassRedshiftDatabaseConnection_45.RedshiftTime(Date.SpecifyKind(m_EndDateTime, DateTimeKind.Unspecified))
                Else
                    fromDate = m_StartDateTime.ToString(OASDataLog.SQLDateFormat)
                    untilDate = m_EndDateTime.ToString(OASDataLog.SQLDateFormat)
                End If
                ' Without a time column no WHERE is added, so the whole table is read.
                LocalConnectionString &= " FROM " & m_TableNameComplete
                ' Both ends are inclusive: ... FROM <table> WHERE DateAndTime >= '<start>' And
                ' DateAndTime <= '<end>'.
                If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                    LocalConnectionString &= " WHERE "
                    LocalConnectionString &= m_DateTimeFieldName & " >= '" & fromDate & "'"
                    LocalConnectionString &= " And " & m_DateTimeFieldName & " <= '" & untilDate & "'"
                End If
                ' The same Time substitution as on the query path, applied to the window command.
                If m_DBProvider = DBProviderTypes_45.InfluxDB Then
                    CType(localNoSQLDatabaseConnection, ClassInfluxDBDatabaseConnection_45).DateTimeFieldName = m_DateTimeFieldName
                    LocalConnectionString = LocalConnectionString.Replace(m_DateTimeFieldName, "Time")
                End If
            End If


            ' Cassandra and InfluxDB commands get no ORDER BY, and their rows are processed in the
            ' order the provider returns them. Other providers sort by time and then by each
            ' sub-second column in use; the first/last-record logic and the bucket flushing depend
            ' on that order.
            If (m_DBProvider = DBProviderTypes_45.Cassandra Or m_DBProvider = DBProviderTypes_45.InfluxDB) Then
            Else
                If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                    LocalConnectionString &= " ORDER BY " & m_DateTimeFieldName
                    If m_UseMilliSecondFieldName Then
                        LocalConnectionString &= ", " & m_MilliSecondFieldName
                    End If
                    If m_UseMicroSecondFieldName Then
                        LocalConnectionString &= ", " & m_MicroSecondFieldName
                    End If
                    If m_UseNanoSecondFieldName Then
                        LocalConnectionString &= ", " & m_NanoSecondFieldName
                    End If
                End If
            End If


            If LocalLogString = True Then
                ' The final command is logged before it runs, so the exact text can be compared
                ' against the provider.
                LocalLogStringBuilder.AppendLine("OpenComplete: ReadCmdString: " & LocalConnectionString)
            End If

            ' LocalDBProcessPointIndex counts rows in the first pass. LocalDBResultPointIndex is
            ' the highest point index the full-history buffer can hold; -1 means there is no room
            ' yet, so the first row triggers growth.
            LocalDBProcessPointIndex = 0
            LocalDBResultPointIndex = -1

            Dim results As List(Of Dictionary(Of String, Object)) = Nothing

            Dim currentDataItem As Dictionary(Of String, Object) = Nothing

            Try
                ' A refused query string gives an empty row list. The rest of the method still
                ' runs, on zero rows.
                If Not QueryStringAccepted Then
                    results = New List(Of Dictionary(Of String, Object))()
                Else
                    Select Case m_DBProvider
                        Case DBProviderTypes_45.MongoDB
                            ' ParseForMongoDBQueryClause and ParseForMongoDBOrderByClause read the
                            ' SQL-like command. A Nothing filter is replaced by the empty filter
                            ' only when the command contains no WHERE.
                            QueryDefinition = CType(CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).ParseForMongoDBQueryClause(LocalConnectionString), FilterDefinition(Of BsonDocument))
                            SortDefinition = CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).ParseForMongoDBOrderByClause(LocalConnectionString)
                            If QueryDefinition Is Nothing AndAlso LocalConnectionString.IndexOf(" WHERE ", StringComparison.OrdinalIgnoreCase) < 0 Then QueryDefinition = Builders(Of BsonDocument).Filter.Empty
                            Try
                                ' Find runs on the collection returned by OpenCollection, with the
                                ' parsed sort when there is one. GetTableData turns the documents
                                ' into name-keyed rows, as the other branches return.
                                Dim query As IFindFluent(Of BsonDocument, BsonDocument) = CType(localNoSQLDatabaseConnection, ClassMongoDatabaseConnection_45).OpenCollection().Find(QueryDefinition)
                                If SortDefinition IsNot Nothing Then
                                    query = query.Sort(CType(SortDefinition, SortDefinition(Of BsonDocument)))
                                End If
                                results = localNoSQLDatabaseConnection.GetTableData(query.ToList(), AllFieldsToRead)
                            Catch MongoDBException As Exception
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " Exception: " & MongoDBException.Message)
                                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " MongoDB Exception: " & MongoDBException.Message)
                                results = New List(Of Dictionary(Of String, Object))()
                            End Try
                        Case DBProviderTypes_45.InfluxDBv2
                            ' InfluxDBv2 does not use the command text. It reads the table named
                            ' by the cleaned, unwrapped table name, with a window only when a time
                            ' column exists and TryGetReadWindow succeeds; otherwise both window
                            ' ends are passed as Nothing.
                            Dim HasWindow As Boolean = (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") AndAlso TryGetReadWindow(LocalWindowStart, LocalWindowEnd)
                            Dim clientNow As ClassInfluxDB_V2DatabaseConnection_45 = CType(localNoSQLDatabaseConnection, ClassInfluxDB_V2DatabaseConnection_45)
                            results = clientNow.ReadHistory(OASDataLog.CleanDBFieldName(m_TableName, True, DBProviderTypes.InfluxDB, True, False, ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap), If(HasWindow, New Date?(LocalWindowStart), Nothing), If(HasWindow, New Date?(LocalWindowEnd), Nothing), AllFieldsToRead, If((m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse"), m_DateTimeFieldName, ""))
                        Case DBProviderTypes_45.Firebase
                            Dim windowStartLocal As Date = Nothing
                            Dim windowEndLocal As Date = Nothing
                            ' Firebase rows are then filtered and sorted in memory. A row is kept
                            ' only if its time value exists and is a Date and, when a window is
                            ' known, lies between start and end inclusive. The survivors are
                            ' ordered by ascending time.
                            results = localNoSQLDatabaseConnection.ExecuteReader(LocalConnectionString, AllFieldsToRead)
                            If results IsNot Nothing AndAlso (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                                Dim LocalUseWindow As Boolean = TryGetReadWindow(windowStartLocal, windowEndLocal)
                                results = results.Where(Function(row) row.ContainsKey(m_DateTimeFieldName) AndAlso TypeOf row(m_DateTimeFieldName) Is Date AndAlso (Not LocalUseWindow OrElse (CDate(row(m_DateTimeFieldName)) >= windowStartLocal AndAlso Not CDate(row(m_DateTimeFieldName)) > windowEndLocal))).OrderBy(Function(row) CDate(row(m_DateTimeFieldName))).ToList()
                            End If
                        Case Else
                            ' Remaining providers execute the command text through ExecuteReader
                            ' with the column list.
                            results = localNoSQLDatabaseConnection.ExecuteReader(LocalConnectionString, AllFieldsToRead)
                    End Select
                End If

                ' A provider that returns Nothing is treated as returning no rows.
                If results Is Nothing Then
                    results = New List(Of Dictionary(Of String, Object))()
                End If

                ' Query-string first pass. The window is not known in advance, so the rows are
                ' scanned once for the first and last time stamps before the output is sized.
                If m_UseQueryString = True Then
                    If results.Count > 0 Then
                        currentDataItem = results(0)
                        Dim LocalDeviceListIsOK As Boolean = False
                        ' Looking up a key that is not in the row throws. A missing data column is
                        ' only logged here; the per-field Catch in the main pass later skips it.
                        For LocalFieldIndex = 0 To m_NumberOfFields - 1
                            Try
                                currentFieldNameColumn = m_DBFieldNamesArray(LocalFieldIndex)
                                Dim LocalTestValue As Object = currentDataItem(currentFieldNameColumn)
                            Catch ex As Exception
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Column " & currentFieldNameColumn & " is missing in the table")
                                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Column " & currentFieldNameColumn & " is missing in the table")
                            End Try
                        Next
                        ' A missing time or sub-second column sets LocalDeviceListIsOK, which
                        ' skips this pass because no time stamps can be built.
                        If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                            Try
                                Dim LocalTestValue As Object = currentDataItem(m_DateTimeFieldName)
                            Catch Ex As Exception
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Date and Time Column " & m_DateTimeFieldName & " is missing in the table")
                                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Date and Time Column " & m_DateTimeFieldName & " is missing in the table")
                                LocalDeviceListIsOK = True
                            End Try
                            If m_UseMilliSecondFieldName = True Then
                                Try
                                    Dim LocalTestValue As Object = currentDataItem(m_MilliSecondFieldName)
                                Catch Ex As Exception
                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Millisecond Column " & m_MilliSecondFieldName & " is missing in the table")
                                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Millisecond Column " & m_MilliSecondFieldName & " is missing in the table")
                                    LocalDeviceListIsOK = True
                                End Try
                            End If
                            If m_UseMicroSecondFieldName = True Then
                                Try
                                    Dim LocalTestValue As Object = currentDataItem(m_MicroSecondFieldName)
                                Catch Ex As Exception
                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Microsecond Column " & m_MicroSecondFieldName & " is missing in the table")
                                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Microsecond Column " & m_MicroSecondFieldName & " is missing in the table")
                                    LocalDeviceListIsOK = True
                                End Try
                            End If
                            If m_UseNanoSecondFieldName = True Then
                                Try
                                    Dim LocalTestValue As Object = currentDataItem(m_NanoSecondFieldName)
                                Catch Ex As Exception
                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Nanosecond Column " & m_NanoSecondFieldName & " is missing in the table")
                                    If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Nanosecond Column " & m_NanoSecondFieldName & " is missing in the table")
                                    LocalDeviceListIsOK = True
                                End Try
                            End If
                        End If

                        If LocalDeviceListIsOK = False Then
                            Dim FirstRecord As Boolean = True

                            For Each currentDataItem In results
                                If FirstRecord = True Then
                                    FirstRecord = False
                                End If
                                ' Ends as the row count, which becomes the point count in
                                ' full-history mode.
                                LocalDBProcessPointIndex = LocalDBProcessPointIndex + 1

                                If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                                    ' Time stamps in this pass get no local-time conversion; only
                                    ' the main pass applies it.
                                    LocalTimeStamp = CDate(currentDataItem(m_DateTimeFieldName))
                                    If m_UseMilliSecondFieldName = True Then
                                        LocalTimeStampMS = CInt(currentDataItem(m_MilliSecondFieldName))
                                    Else
                                        LocalTimeStampMS = 0
                                    End If
                                    If m_UseMicroSecondFieldName = True Then
                                        LocalTimeStampUS = CInt(currentDataItem(m_MicroSecondFieldName))
                                    Else
                                        LocalTimeStampUS = 0
                                    End If
                                    If m_UseNanoSecondFieldName = True Then
                                        LocalTimeStampNS = CInt(currentDataItem(m_NanoSecondFieldName))
                                    Else
                                        LocalTimeStampNS = 0
                                    End If
                                    ' With ms 250, us 5 and ns 300, the added ticks are 2,500,000
                                    ' + 50 + 3 = 2,500,053. The ns / 100 term is a floating
                                    ' division that is rounded to whole ticks on conversion.
                                    LocalRecordTimeStamp = WholeSecondWhenTimeHasFraction(LocalTimeStamp).AddTicks(LocalTimeStampMS * 10000 + LocalTimeStampUS * 10 + LocalTimeStampNS / 100)

                                    ' The first row fixes the start. Every row overwrites the end,
                                    ' so after the loop the end is the last row's time, which is
                                    ' the latest only when the rows arrive in time order.
                                    If m_FirstRecordRead = False Then
                                        m_FirstRecordRead = True
                                        m_StartDateTime = LocalRecordTimeStamp
                                        m_ResultData(6) = LocalRecordTimeStamp
                                    End If
                                    m_EndDateTime = LocalRecordTimeStamp
                                    m_ResultData(7) = LocalRecordTimeStamp
                                End If

                            Next

                            If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                                ' Sizing happens only for a positive span. With a single distinct
                                ' time stamp, the stored settings stay and
                                ' m_ProcessNumberOfSamples keeps its value from the arguments.
                                If LocalRecordTimeStamp > m_StartDateTime Then
                                    m_TimeFrame = m_EndDateTime.Subtract(m_StartDateTime).TotalSeconds
                                    m_ResultData(9) = m_TimeFrame
                                    If m_ReturnFullHistory = False Then
                                        ' The expected count is span over expected rate, capped at
                                        ' 3600 unless WEBTrendHistoryReturnAllValues is set; when
                                        ' capped, the bucket width stretches to span / 3600. A
                                        ' 7200 s span at 1 s gives 7200, capped to 3600 buckets of
                                        ' 2 s. At 5 s it gives 1440 buckets of 5 s.
                                        m_ExpectedNumberOfSamples = CInt(m_TimeFrame / m_ExpectedSampleRate)
                                        If m_ExpectedNumberOfSamples > 3600 And ModuleCommon.WEBTrendHistoryReturnAllValues = False Then
                                            m_ExpectedNumberOfSamples = 3600
                                            m_ProcessSampleRate = m_TimeFrame / 3600
                                            m_ProcessNumberOfSamples = 3600
                                        Else
                                            m_ProcessSampleRate = m_ExpectedSampleRate
                                            m_ProcessNumberOfSamples = CInt(m_TimeFrame / m_ProcessSampleRate)
                                        End If
                                        m_ResultData(8) = m_ProcessSampleRate
                                    Else
                                        ' Full history uses the row count as point count and
                                        ' writes 0 as the rate in ResultData(8).
                                        m_ProcessNumberOfSamples = LocalDBProcessPointIndex
                                        m_ResultData(8) = 0
                                    End If
                                    ' The cursors and staleness references restart from the
                                    ' derived start, as the window layout sets them up at the top
                                    ' of the method.
                                    LocalNextSampleTime = m_StartDateTime
                                    If m_ReturnFullHistory = False Then
                                        LocalProcessNextSampleTime = m_StartDateTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                                    End If

                                    For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                        LocalFirstTime(LocalFieldIndex) = m_StartDateTime
                                    Next

                                    ' Presets the full-history capacity to the row count, so the
                                    ' main pass needs no growth.
                                    If LocalDBResultPointIndex < m_ProcessNumberOfSamples Then
                                        LocalDBResultPointIndex = m_ProcessNumberOfSamples
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' Resizes the buffer for the derived sizing, keeping the header and tag paths:
                    ' N + 1 slots per point in full history, N per bucket otherwise. When no
                    ' capacity was preset (-1), the full-history size falls short of one point,
                    ' and the main pass grows it.
                    If m_ReturnFullHistory = True Then
                        ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalDBResultPointIndex + m_NumberOfFields)
                    Else
                        ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalDBResultPointIndex + m_NumberOfFields)
                    End If

                End If

                ' Main pass. The column checks are repeated because on the window layout no first
                ' pass has run.
                If results.Count > 0 Then
                    currentDataItem = results(0)
                    Dim LocalDeviceListIsOK As Boolean = False
                    ' This loop only reads names from the array; missing data columns are caught
                    ' later, by the per-row lookups.
                    For LocalFieldIndex = 0 To m_NumberOfFields - 1
                        Try
                            currentFieldNameColumn = m_DBFieldNamesArray(LocalFieldIndex)
                        Catch ex As Exception
                            If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Column " & currentFieldNameColumn & " is missing in the table")
                            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Column " & currentFieldNameColumn & " is missing in the table")
                        End Try
                    Next
                    If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                        Try
                            Dim LocalTestValue As Object = currentDataItem(m_DateTimeFieldName)
                        Catch Ex As Exception
                            If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Date and Time Column " & m_DateTimeFieldName & " is missing in the table")
                            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Date and Time Column " & m_DateTimeFieldName & " is missing in the table")
                            LocalDeviceListIsOK = True
                        End Try
                        If m_UseMilliSecondFieldName = True Then
                            Try
                                Dim LocalTestValue As Object = currentDataItem(m_MilliSecondFieldName)
                            Catch Ex As Exception
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Millisecond Column " & m_MilliSecondFieldName & " is missing in the table")
                                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Millisecond Column " & m_MilliSecondFieldName & " is missing in the table")
                                LocalDeviceListIsOK = True
                            End Try
                        End If
                        If m_UseMicroSecondFieldName = True Then
                            Try
                                Dim LocalTestValue As Object = currentDataItem(m_MicroSecondFieldName)
                            Catch Ex As Exception
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Microsecond Column " & m_MicroSecondFieldName & " is missing in the table")
                                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Microsecond Column " & m_MicroSecondFieldName & " is missing in the table")
                                LocalDeviceListIsOK = True
                            End Try
                        End If
                        If m_UseNanoSecondFieldName = True Then
                            Try
                                Dim LocalTestValue As Object = currentDataItem(m_NanoSecondFieldName)
                            Catch Ex As Exception
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: " & "m_Name: " & m_Name & " The Nanosecond Column " & m_NanoSecondFieldName & " is missing in the table")
                                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Nanosecond Column " & m_NanoSecondFieldName & " is missing in the table")
                                LocalDeviceListIsOK = True
                            End Try
                        End If
                    End If

                    ' Rows are processed only when every time-related column exists. Otherwise the
                    ' buffer keeps just the header, the tag paths and the padding written below.
                    If LocalDeviceListIsOK = False Then
                        If LocalLogString = True Then
                            LocalLogStringBuilder.AppendLine(" Values Read:")
                        End If
                        For Each currentDataItem In results
                            LocalValueRead = False

                            Try
                                ' The sub-second parts are reset for every row, so a failed
                                ' conversion below leaves 0 instead of the previous row's value.
                                LocalTimeStampMS = 0
                                LocalTimeStampUS = 0
                                LocalTimeStampNS = 0
                                If (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse") Then
                                    LocalTimeStamp = CDate(currentDataItem(m_DateTimeFieldName))
                                    ' When the application does not want UTC stamps, stored times
                                    ' that are not already Local are shifted to local time: for
                                    ' PostgreSQL only when the time-zone flag is set, and for
                                    ' Cassandra and InfluxDB regardless of it. ToLocalTime treats
                                    ' an Unspecified value as UTC.
                                    If ModuleCommon.TimeStampIsUTC = False Then
                                        Select Case (m_DBProvider)
                                            Case DBProviderTypes_45.PostgreSQL
                                                If m_WithTimeZone AndAlso LocalTimeStamp.Kind <> DateTimeKind.Local Then
                                                    LocalTimeStamp = LocalTimeStamp.ToLocalTime
                                                End If
                                            Case DBProviderTypes_45.Cassandra, DBProviderTypes_45.InfluxDB
                                                If LocalTimeStamp.Kind <> DateTimeKind.Local Then
                                                    LocalTimeStamp = LocalTimeStamp.ToLocalTime
                                                End If
                                        End Select
                                    End If
                                    If m_UseMilliSecondFieldName = True Then
                                        Try
                                            ' An unreadable sub-second value counts as 0 rather
                                            ' than dropping the row.
                                            LocalTimeStampMS = Convert.ToInt32(currentDataItem(m_MilliSecondFieldName))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    If m_UseMicroSecondFieldName = True Then
                                        Try
                                            LocalTimeStampUS = Convert.ToInt32(currentDataItem(m_MicroSecondFieldName))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    If m_UseNanoSecondFieldName = True Then
                                        Try
                                            LocalTimeStampNS = Convert.ToInt32(currentDataItem(m_NanoSecondFieldName))
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    LocalRecordTimeStamp = WholeSecondWhenTimeHasFraction(LocalTimeStamp).AddTicks(LocalTimeStampMS * 10000 + LocalTimeStampUS * 10 + LocalTimeStampNS / 100)
                                    ' The logged time carries milliseconds, so the combined
                                    ' sub-second result can be checked per row.
                                    If LocalLogString = True Then
                                        LocalLogStringBuilder.Append(" " & m_DateTimeFieldName & " = ")
                                        LocalLogStringBuilder.AppendLine(LocalRecordTimeStamp.ToString("yyyy-MM-dd HH:mm:ss.fff"))
                                    End If
                                End If
                                ' Full history gives one point per row. When the next point index
                                ' passes the capacity, the buffer grows by
                                ' m_ExpectedNumberOfSamples (or 1000 when that is 0) while the
                                ' capacity is under 500, and doubles after that. With an expected
                                ' count of 100, the capacity goes -1, 99, 199, … 599, 1198.
                                If m_ReturnFullHistory Then
                                    If LocalDBResultPointIndex < LocalPointIndex Then
                                        If LocalDBResultPointIndex < 500 Then
                                            If m_ExpectedNumberOfSamples > 0 Then
                                                LocalDBResultPointIndex = LocalDBResultPointIndex + m_ExpectedNumberOfSamples
                                            Else
                                                LocalDBResultPointIndex = LocalDBResultPointIndex + 1000
                                            End If
                                        Else
                                            LocalDBResultPointIndex = LocalDBResultPointIndex + LocalDBResultPointIndex
                                        End If
                                        ' The resize keeps LocalDBResultPointIndex + 1 points plus
                                        ' N spare slots after the tag area, and Preserve keeps
                                        ' what is already written.
                                        ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * (LocalDBResultPointIndex + 1) + m_NumberOfFields)
                                    End If
                                    ' Point k's time stamp goes at the data start plus (N + 1) ×
                                    ' k; its field values fill the next N slots.
                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex) = LocalRecordTimeStamp

                                Else
                                    'Find the next time we should update.

                                    If LocalRecordTimeStamp >= LocalProcessNextSampleTime Then
                                        ' Bucket flush. When a row reaches the flush time, each
                                        ' pending bucket up to the row's time receives the held
                                        ' values and the sums restart. With start 0 s, width 10 s
                                        ' and a row at 25 s, buckets 0, 1 and 2 are written, the
                                        ' cursor ends at 30 s, and the next flush time becomes 40
                                        ' s.
                                        Do While LocalNextSampleTime < LocalRecordTimeStamp And LocalPointIndex <= m_ProcessNumberOfSamples

                                            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalPointIndex + LocalFieldIndex) = LocalCurrentValue(LocalFieldIndex)
                                                LocalTimeStampCorrected(LocalFieldIndex) = 0
                                                LocalValueSum(LocalFieldIndex) = 0
                                                If m_EventData = False Then
                                                    ' The staleness check runs after the slot is
                                                    ' written. With a value read at 12 s and a 5 s
                                                    ' expected rate, the 20 s bucket still holds the
                                                    ' value and the next bucket gets Nothing, unless
                                                    ' event data is set.
                                                    If LocalNextSampleTime > LocalFirstTime(LocalFieldIndex).AddTicks(m_ExpectedSampleRate * TimeSpan.TicksPerSecond) Then
                                                        LocalCurrentValue(LocalFieldIndex) = Nothing
                                                    End If
                                                End If
                                            Next

                                            LocalNextSampleTime = LocalNextSampleTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                                            LocalPointIndex = LocalPointIndex + 1
                                        Loop
                                        ' The next flush is one bucket beyond the first unwritten
                                        ' bucket. Rows that fall before it add to that bucket.
                                        LocalProcessNextSampleTime = LocalNextSampleTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                                    End If
                                End If
                            Catch Exception1 As Exception
                                ' A row whose time stamp cannot be built is logged, and its field
                                ' values are not taken.
                                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: Exception: " & Exception1.Message)
                                LocalValueRead = True
                            End Try
                            'Process the records
                            If LocalValueRead = False Then
                                ' Each field is read and converted in its own Try, so a bad value
                                ' affects only that field of this row.
                                For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                    Try
                                        LocalValueRead = False
                                        If LocalLogString = True Then
                                            LocalLogStringBuilder.Append(" " & m_DBFieldNamesArray(LocalFieldIndex) & " = ")
                                        End If
                                        ' A Nothing value counts as not read: it is left out of
                                        ' the bucket count, and full history stores Nothing for
                                        ' it.
                                        If currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)) Is Nothing Then
                                            If LocalLogString = True Then LocalLogStringBuilder.AppendLine("null")
                                            LocalValueRead = True
                                            If m_ReturnFullHistory = True Then
                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = Nothing
                                            End If
                                        Else
                                            ' Conversion follows the configured type, not the type
                                            ' the provider returned. A value that does not convert
                                            ' throws into this field's Catch.
                                            Select Case m_DBFieldTypesArray(LocalFieldIndex)
                                                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                    LocalCurrentBoolean = CBool(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentBoolean.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        If LocalCurrentBoolean = True Then
                                                            m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = 1
                                                        Else
                                                            m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = 0
                                                        End If
                                                    Else
                                                        ' Boolean bucketing works on 0 and 1. Avg counts the
                                                        ' Trues; Max latches 1 on any True; Min latches -1
                                                        ' on any False, so later Trues cannot raise it;
                                                        ' LastSample keeps the latest state. The sum
                                                        ' restarts at 0 at each flush.
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                If LocalCurrentBoolean Then
                                                                    LocalValueSum(LocalFieldIndex) += 1
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                If LocalCurrentBoolean = True Then
                                                                    LocalValueSum(LocalFieldIndex) = 1
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                If LocalCurrentBoolean = True Then
                                                                    If LocalValueSum(LocalFieldIndex) >= 0 Then
                                                                        LocalValueSum(LocalFieldIndex) = 1
                                                                    End If
                                                                Else
                                                                    LocalValueSum(LocalFieldIndex) = -1
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                If LocalCurrentBoolean = True Then
                                                                    LocalValueSum(LocalFieldIndex) = 1
                                                                Else
                                                                    LocalValueSum(LocalFieldIndex) = 0
                                                                End If
                                                        End Select
                                                    End If
                                                ' The numeric types share one pattern. Full history
                                                ' stores the converted value. Bucket mode adds it
                                                ' for Avg, compares it for Max or Min with the
                                                ' bucket's first value as seed, and replaces the sum
                                                ' for LastSample.
                                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                    LocalCurrentDoubleFloat = CDbl(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentDoubleFloat.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentDoubleFloat
                                                    Else
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                LocalValueSum(LocalFieldIndex) += LocalCurrentDoubleFloat
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                ' A count of 0 marks the first value in this bucket.
                                                                ' It seeds Max, so a bucket of negative values is
                                                                ' not compared against the reset sum of 0.
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) < LocalCurrentDoubleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                ' The same seeding keeps a bucket of positive values
                                                                ' from reporting the reset sum of 0 as its Min.
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) > LocalCurrentDoubleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                        End Select
                                                    End If
                                                ' Single values are widened to Double in the sum;
                                                ' the rules are those for Double fields.
                                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                    LocalCurrentSingleFloat = CSng(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentSingleFloat.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentSingleFloat
                                                    Else
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                LocalValueSum(LocalFieldIndex) += LocalCurrentSingleFloat
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) < LocalCurrentSingleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) > LocalCurrentSingleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                        End Select
                                                    End If
                                                ' Integer, Long, Short and SByte follow the same
                                                ' pattern; all sums are kept as Double.
                                                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                    LocalCurrentInteger = CInt(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentInteger.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentInteger
                                                    Else
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                LocalValueSum(LocalFieldIndex) += LocalCurrentInteger
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) < LocalCurrentInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) > LocalCurrentInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                        End Select
                                                    End If
                                                ' Text is not aggregated. Bucket mode keeps the
                                                ' latest string as the held value, and the statistic
                                                ' setting is ignored.
                                                Case ClassOASProperties.DataTypeDBTypes.StringData
                                                    LocalCurrentString = CStr(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentString)

                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentString
                                                    Else
                                                        LocalCurrentValue(LocalFieldIndex) = LocalCurrentString
                                                    End If
                                                ' Date and time fields are marked as not read, so
                                                ' they never count in a bucket, and full history
                                                ' stores Nothing for them.
                                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                    LocalValueRead = True
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine("Date and time is not supported in chart")
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = Nothing
                                                    End If
                                                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                    LocalCurrentLongInteger = CLng(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentLongInteger.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentLongInteger
                                                    Else
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                LocalValueSum(LocalFieldIndex) += LocalCurrentLongInteger
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) < LocalCurrentLongInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) > LocalCurrentLongInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                        End Select
                                                    End If
                                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                    LocalCurrentShortInteger = CShort(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentShortInteger.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentShortInteger
                                                    Else
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                LocalValueSum(LocalFieldIndex) += LocalCurrentShortInteger
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) < LocalCurrentShortInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) > LocalCurrentShortInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                        End Select
                                                    End If
                                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                    ' Convert.ToSByte is used here; a value outside the
                                                    ' SByte range throws into the field's Catch.
                                                    LocalCurrentSByteInteger = Convert.ToSByte(currentDataItem(m_DBFieldNamesArray(LocalFieldIndex)))
                                                    If LocalLogString = True Then LocalLogStringBuilder.AppendLine(LocalCurrentSByteInteger.ToString)
                                                    If m_ReturnFullHistory = True Then
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentSByteInteger
                                                    Else
                                                        Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                            Case TypeOfStatProcessTypes_45.Avg
                                                                LocalValueSum(LocalFieldIndex) += LocalCurrentSByteInteger
                                                            Case TypeOfStatProcessTypes_45.Max
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) < LocalCurrentSByteInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.Min
                                                                If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                    LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                Else
                                                                    If LocalValueSum(LocalFieldIndex) > LocalCurrentSByteInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                End If
                                                            Case TypeOfStatProcessTypes_45.LastSample
                                                                LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                        End Select
                                                    End If
                                            End Select
                                        End If
                                        ' A value that was read increases the bucket count and
                                        ' moves the staleness reference to this row's time.
                                        If m_ReturnFullHistory = False Then
                                            If LocalValueRead = False Then
                                                LocalTimeStampCorrected(LocalFieldIndex) += 1
                                                LocalFirstTime(LocalFieldIndex) = LocalRecordTimeStamp   'Corrected time Stamp
                                            End If
                                        End If
                                    Catch Ex As Exception
                                        ' A conversion error leaves this field out of this row
                                        ' only.
                                        LocalValueRead = True
                                    End Try
                                Next
                            End If
                            ' After each row the held values are refreshed from the bucket state.
                            ' Avg divides sum by count; Max, Min and LastSample take the sum as it
                            ' is; Booleans other than Avg become 1 when the sum is positive and 0
                            ' otherwise. True, False, True averages to 2 / 3 ≈ 0.667.
                            If m_ReturnFullHistory = False Then
                                For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                    If LocalTimeStampCorrected(LocalFieldIndex) > 0 Then
                                        ' A string field also has a positive count, but no case
                                        ' here applies to it, so its held text stays as it was set
                                        ' above.
                                        Select Case m_DBFieldTypesArray(LocalFieldIndex)
                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData

                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                    Case TypeOfStatProcessTypes_45.Avg
                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex) / LocalTimeStampCorrected(LocalFieldIndex)
                                                    Case Else
                                                        If LocalValueSum(LocalFieldIndex) > 0 Then
                                                            LocalCurrentValue(LocalFieldIndex) = 1
                                                        Else
                                                            LocalCurrentValue(LocalFieldIndex) = 0
                                                        End If
                                                End Select
                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData, ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.SingleFloatData, ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                    Case TypeOfStatProcessTypes_45.Avg
                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex) / LocalTimeStampCorrected(LocalFieldIndex)
                                                    Case TypeOfStatProcessTypes_45.Max
                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                    Case TypeOfStatProcessTypes_45.Min
                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                End Select
                                        End Select
                                    Else
                                        ' A field with nothing read in this bucket keeps its held
                                        ' value, unless it is non-event data older than one
                                        ' expected interval.
                                        If m_EventData = False Then    'It is displayed as No Data in the List if event is true
                                            If LocalNextSampleTime > LocalFirstTime(LocalFieldIndex).AddTicks(m_ExpectedSampleRate * TimeSpan.TicksPerSecond) Then
                                                LocalCurrentValue(LocalFieldIndex) = Nothing
                                            End If
                                        End If

                                    End If
                                Next

                                ' A row inside the current bucket writes the held values straight
                                ' into that bucket, so the bucket shows its partial result before
                                ' the flush writes it again.
                                If LocalRecordTimeStamp >= LocalNextSampleTime And LocalRecordTimeStamp < LocalProcessNextSampleTime And LocalPointIndex <= m_ProcessNumberOfSamples Then
                                    For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalPointIndex + LocalFieldIndex) = LocalCurrentValue(LocalFieldIndex)
                                    Next
                                End If
                            Else
                                ' In full history each row moves the point index on by one,
                                ' including rows whose time stamp failed.
                                LocalPointIndex = LocalPointIndex + 1
                            End If
                        Next
                    End If
                End If

                ' Pads the buckets between the last row and the window end with the held values,
                ' under the same staleness rule, up to the bucket limit.
                If m_ReturnFullHistory = False Then
                    Do While LocalNextSampleTime <= m_EndDateTime And LocalPointIndex <= m_ProcessNumberOfSamples
                        For LocalFieldIndex = 0 To m_NumberOfFields - 1
                            m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalPointIndex + LocalFieldIndex) = LocalCurrentValue(LocalFieldIndex)
                            If m_EventData = False Then
                                If LocalNextSampleTime > LocalFirstTime(LocalFieldIndex).AddTicks(m_ExpectedSampleRate * TimeSpan.TicksPerSecond) Then
                                    LocalCurrentValue(LocalFieldIndex) = Nothing
                                End If
                            End If
                        Next

                        LocalNextSampleTime = LocalNextSampleTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                        LocalPointIndex = LocalPointIndex + 1
                    Loop
                End If

                ' Slot 3 receives the number of points or buckets produced; in bucket mode that is
                ' one past the last index written.
                m_ResultData(3) = LocalPointIndex

                If LocalLogString = True Then
                    LocalLogStringBuilder.AppendLine("OpenComplete: localProcessNumberOfSamples: " & Convert.ToString(LocalPointIndex))
                End If
            Catch Ex As Exception
                ' Query and processing errors are only logged here; the code below still sets
                ' DataReady, so partial results are returned.
                If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: Exception 2: " & Ex.Message)
            End Try

            ' Trims the full-history buffer to exactly LocalPointIndex points plus N spare slots,
            ' dropping the growth headroom. With 2 fields and 5 points, the upper bound is 12 + 6
            ' + 3 × 5 + 2 = 35.
            If m_ReturnFullHistory Then
                ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + m_NumberOfFields)
            End If
            m_DataReady = True
        Catch Exception1 As Exception
            ' Errors before or after the inner read, such as building the command, are logged
            ' here; DataReady stays False on this path.
            If LocalLogString = True Then LocalLogStringBuilder.AppendLine("OpenComplete: Main Exception: " & Exception1.Message)
        End Try

        ' The connection is closed after processing, outside the main Try, whenever the object
        ' exists.
        If Not localNoSQLDatabaseConnection Is Nothing Then
            localNoSQLDatabaseConnection.CloseConnection()
        End If
        ' The collected transaction text is written as one entry under this read's name.
        If LocalLogString = True Then
            OASLogs.LogCustomString("ReadDB" & m_Name, LocalLogStringBuilder.ToString, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' CSV counterpart of OpenComplete. It lists the files that cover the window, matches header
    ''' columns to the configured fields, and fills ResultData with full-history points or buckets
    ''' using the same layout and staleness rules. Bucket averaging here also depends on
    ''' LocalWriteEvents, and the thread culture is not changed on this path.
    ''' </summary>
    Private Sub ReadFromCSVFiles()
        Try
            Dim LocalFilePath As String

            Dim localCSVFiles() As String = {}
            Dim localCompleteFileName As String
            Dim CurrentDateTime As System.DateTime
            Dim localWords() As String
            Dim localReadText As System.IO.StreamReader = Nothing
            Dim LocalStartReadingFields As Boolean
            Dim LocalTimeStamp As System.DateTime
            Dim LocalTimeStampMS As Integer
            Dim LocalTimeStampUS As Integer
            Dim LocalTimeStampNS As Integer
            Dim LocalRecordTimeStamp As System.DateTime
            ' LocalMatchingFieldIndex(i) is the CSV column of field i. Column 0 is the time stamp,
            ' so 0 also means not matched, and such fields are skipped.
            Dim LocalTimeStampCorrected() As Integer
            Dim LocalValueSum() As Double
            Dim LocalFirstTime() As DateTime
            Dim LocalMatchingFieldIndex() As Integer
            Dim LocalCurrentValue() As Object
            Dim LocalTimeStampMSIndex As Integer = -1
            Dim LocalTimeStampUSIndex As Integer = -1
            Dim LocalTimeStampNSIndex As Integer = -1
            Dim LocalNextSampleTime As System.DateTime
            Dim LocalProcessNextSampleTime As System.DateTime
            Dim LocalCurrentBoolean As Boolean
            Dim LocalCurrentInteger As Integer
            Dim LocalCurrentDoubleFloat As Double
            Dim LocalCurrentSingleFloat As Single
            Dim LocalCurrentString As String
            Dim LocalCurrentLongInteger As Long
            Dim LocalCurrentShortInteger As Short
            Dim LocalCurrentSByteInteger As SByte
            Dim LocalValueRead As Boolean
            Dim LocalFieldValueRead As Boolean
            ' Full-history capacity in points; -1 makes the first data line grow the buffer.
            Dim LocalDBResultPointIndex As Integer = -1
            Dim LocalDBProcessPointIndex As Integer
            ' Turns True once a bucket has been flushed or written. Until then, numeric Avg keeps
            ' the latest value instead of summing, and the held Avg value is that raw value
            ' instead of sum divided by count.
            Dim LocalWriteEvents As Boolean
            Dim LocalPointIndex As Integer
            Dim LocalFieldIndex As Integer
            Dim LocalWordIndex As Integer


            Dim LocalDateProvider As IFormatProvider
            Dim localEndDateTime As DateTime

            ReDim LocalTimeStampCorrected(m_NumberOfFields - 1)
            ReDim LocalValueSum(m_NumberOfFields - 1)
            ReDim LocalCurrentValue(m_NumberOfFields - 1)
            ReDim LocalFirstTime(m_NumberOfFields - 1)
            ReDim LocalMatchingFieldIndex(m_NumberOfFields - 1)


            LocalDBProcessPointIndex = 0


            LocalWriteEvents = False

            ' The cursors and staleness references start at m_StartDateTime, as in OpenComplete on
            ' the window layout.
            LocalNextSampleTime = m_StartDateTime
            If m_ReturnFullHistory = False Then
                LocalProcessNextSampleTime = m_StartDateTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
            End If

            LocalPointIndex = 0


            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                LocalTimeStampCorrected(LocalFieldIndex) = 0
                LocalValueSum(LocalFieldIndex) = 0
                LocalCurrentValue(LocalFieldIndex) = Nothing
                LocalFirstTime(LocalFieldIndex) = m_StartDateTime
            Next


            ' The same en-US provider as the constructor's window parsing, so CSV time stamps are
            ' read month-first whatever the culture.
            LocalDateProvider = New CultureInfo(1033, True)

            ' The end is pushed one file period later, so the listing loop, which steps from the
            ' start, still reaches the file that contains the window end.
            localEndDateTime = m_EndDateTime

            'Determine the file time frame.
            If m_AppendYearToCSVFileName Then
                ' Period rule applied by the nested branches: a minute when Minute is set,
                ' otherwise an hour when Hour is set, otherwise a day when Day or Date is set,
                ' otherwise a month for Month, otherwise a year for Year.
                If m_AppendMonthToCSVFileName Then
                    If m_AppendDayToCSVFileName = True Or m_AppendDateToCSVFileName = True Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 day file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddDays(1)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 month file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMonths(1)
                            End If
                        End If

                    End If
                Else
                    ' Same rule without Month: Day or Date still gives a day, and Year alone gives
                    ' a year.
                    If m_AppendDayToCSVFileName = True Or m_AppendDateToCSVFileName = True Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 day file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddDays(1)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 year file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddYears(1)
                            End If
                        End If
                    End If
                End If
            Else
                ' Same rule without Year; Month alone gives a month.
                If m_AppendMonthToCSVFileName Then
                    If m_AppendDayToCSVFileName = True Or m_AppendDateToCSVFileName = True Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 day file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddDays(1)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 month file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMonths(1)
                            End If
                        End If
                    End If
                Else
                    If m_AppendDayToCSVFileName = True Or m_AppendDateToCSVFileName = True Then
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 day file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddDays(1)
                            End If
                        End If
                    Else
                        If m_AppendHourToCSVFileName Then
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            Else
                                '************************************************************************************************************************************************************
                                '1 hour file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddHours(1)
                            End If
                        Else
                            ' Only Minute remains to check in this branch. Without it the end is
                            ' not moved, and no dated listing happens further down either.
                            If m_AppendMinuteToCSVFileName Then
                                '************************************************************************************************************************************************************
                                '1 min file
                                '************************************************************************************************************************************************************
                                localEndDateTime = localEndDateTime.AddMinutes(1)
                            End If
                        End If
                    End If
                End If
            End If

            Try
                ' Folder and base name are concatenated directly. The extension is cut once if
                ' present, and added back after the date parts.
                LocalFilePath = m_PathForCSVFileName & m_CSVFileName

                If LocalFilePath.EndsWith(m_CSVFileNameExtension) Then
                    LocalFilePath = LocalFilePath.Substring(0, LocalFilePath.Length - m_CSVFileNameExtension.Length)
                End If

                ' Any Append flag switches to a list of dated files; with none set, the single
                ' file named by the base name plus extension is read.
                If m_AppendYearToCSVFileName Or m_AppendMonthToCSVFileName Or m_AppendDayToCSVFileName Or m_AppendDateToCSVFileName Or m_AppendHourToCSVFileName Or m_AppendMinuteToCSVFileName Then
                    ' Names are generated from the window start, in steps of one file period,
                    ' while before the extended end. A daily layout with a window from 10:00 on
                    ' one day to 08:00 the next lists two files: the end moves to 08:00 two days
                    ' on, and the steps at 10:00 on the first and second day both fall before it.
                    CurrentDateTime = m_StartDateTime
                    Do While CurrentDateTime < localEndDateTime
                        ' Grows the list by one; the new name is stored in the new last slot.
                        ReDim Preserve localCSVFiles(localCSVFiles.GetLength(0))
                        localCompleteFileName = LocalFilePath
                        ' Date parts follow the flag order. Year, Month and Day on base Log give
                        ' Log, the four-digit year, the two-digit month and the two-digit day,
                        ' then .csv. Date appends the whole yyyyMMdd block, so combining it with
                        ' Year, Month or Day repeats those digits.
                        If m_AppendYearToCSVFileName Then localCompleteFileName &= CurrentDateTime.ToString("yyyy")
                        If m_AppendMonthToCSVFileName Then localCompleteFileName &= CurrentDateTime.ToString("MM")
                        If m_AppendDayToCSVFileName Then localCompleteFileName &= CurrentDateTime.ToString("dd")
                        If m_AppendDateToCSVFileName Then localCompleteFileName &= CurrentDateTime.ToString("yyyyMMdd")
                        If m_AppendHourToCSVFileName Then localCompleteFileName &= CurrentDateTime.ToString("HH")
                        If m_AppendMinuteToCSVFileName Then localCompleteFileName &= CurrentDateTime.ToString("mm")
                        localCompleteFileName &= m_CSVFileNameExtension
                        localCSVFiles(localCSVFiles.GetLength(0) - 1) = localCompleteFileName
                        ' The step uses the same period rule as the end extension above, which
                        ' keeps the generated names and the moved end in step.
                        If m_AppendYearToCSVFileName Then
                            If m_AppendMonthToCSVFileName Then
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 day file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddDays(1)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 month file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMonths(1)
                                        End If
                                    End If

                                End If
                            Else
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 day file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddDays(1)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 year file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddYears(1)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If m_AppendMonthToCSVFileName Then
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 day file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddDays(1)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 month file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMonths(1)
                                        End If
                                    End If
                                End If
                            Else
                                If m_AppendDateToCSVFileName Or m_AppendDayToCSVFileName Then
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 day file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddDays(1)
                                        End If
                                    End If
                                Else
                                    If m_AppendHourToCSVFileName Then
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            '************************************************************************************************************************************************************
                                            '1 hour file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddHours(1)
                                        End If
                                    Else
                                        If m_AppendMinuteToCSVFileName Then
                                            '************************************************************************************************************************************************************
                                            '1 min file
                                            '************************************************************************************************************************************************************
                                            CurrentDateTime = CurrentDateTime.AddMinutes(1)
                                        Else
                                            ' No period to step by, so the listing stops after one
                                            ' name.
                                            Exit Do
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Loop
                Else
                    ' Single-file case: base name plus extension.
                    ReDim localCSVFiles(0)
                    localCSVFiles(0) = LocalFilePath & m_CSVFileNameExtension
                End If

                ' LocalFoundFirstRecord is not changed in this method, so the check below lets
                ' each listed file be read, in order.
                Dim LocalFoundFirstRecord As Boolean = False
                Try
                    For Each CurrentFile As String In localCSVFiles
                        If LocalFoundFirstRecord = False Then

                            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                LocalMatchingFieldIndex(LocalFieldIndex) = -1
                            Next

                            ' The sub-second column positions are looked up again for each file,
                            ' since each file has its own header line.
                            LocalTimeStampMSIndex = -1
                            LocalTimeStampUSIndex = -1
                            LocalTimeStampNSIndex = -1


                            LocalStartReadingFields = False
                            Try

                                ' A missing or locked file throws here; the Catch below leaves
                                ' LocalStartReadingFields False, so the file is skipped.
                                localReadText = New System.IO.StreamReader(CurrentFile)

                                ' The first line is the header. Its words are compared with the
                                ' configured names exactly, case and spaces included.
                                If localReadText IsNot Nothing Then
                                    '1ST LINE (Header Lines)

                                    localWords = localReadText.ReadLine().Split(m_CSVSepartorCharacter)

                                    ' ReDim resets every field's column to 0 (not matched) for
                                    ' this file.
                                    ReDim LocalMatchingFieldIndex(m_NumberOfFields - 1)

                                    'Match the fields to read and their index in the csv line.
                                    If localWords.GetLength(0) > 0 Then

                                        ' For each field, the first header word after column 0
                                        ' that equals its name gives its column. A word that is
                                        ' not the current field's name may instead be taken as the
                                        ' ms, us or ns column. Any matched field makes the file
                                        ' readable.
                                        For LocalFieldIndex = 0 To m_DBFieldNamesArray.GetLength(0) - 1
                                            For LocalWordIndex = 0 To localWords.GetLength(0) - 1
                                                If m_DBFieldNamesArray(LocalFieldIndex) = localWords(LocalWordIndex) Then     'If the word is found
                                                    If LocalMatchingFieldIndex(LocalFieldIndex) = 0 Then LocalMatchingFieldIndex(LocalFieldIndex) = LocalWordIndex
                                                    LocalStartReadingFields = True
                                                Else
                                                    If m_UseMilliSecondFieldName Then
                                                        If m_MilliSecondFieldName = localWords(LocalWordIndex) Then
                                                            LocalTimeStampMSIndex = LocalWordIndex
                                                        End If
                                                    End If
                                                    If m_UseMicroSecondFieldName Then
                                                        If m_MicroSecondFieldName = localWords(LocalWordIndex) Then
                                                            LocalTimeStampUSIndex = LocalWordIndex
                                                        End If
                                                    End If
                                                    If m_UseNanoSecondFieldName Then
                                                        If m_NanoSecondFieldName = localWords(LocalWordIndex) Then
                                                            LocalTimeStampNSIndex = LocalWordIndex
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Next

                                    End If
                                End If

                            Catch Exception As Exception

                            End Try

                            ' A file whose header matches no configured field is not read past the
                            ' header.
                            If LocalStartReadingFields Then
                                Try

                                    ' Reads data lines until a line splits into fewer than 2
                                    ' words, a time stamp fails to parse, or the file ends. At the
                                    ' end ReadLine returns Nothing, Split throws, and the outer
                                    ' Catch stops the loop.
                                    Do While LocalStartReadingFields = True

                                        localWords = localReadText.ReadLine().Split(m_CSVSepartorCharacter)
                                        If localWords.GetLength(0) < 2 Then LocalStartReadingFields = False
                                        If LocalStartReadingFields Then
                                            LocalValueRead = False
                                            Try
                                                LocalDBProcessPointIndex = LocalDBProcessPointIndex + 1
                                                Try
                                                    ' Column 0 must parse as a date with the en-US
                                                    ' provider. A line that does not ends the reading of
                                                    ' this file, not just of that line.
                                                    LocalTimeStamp = Convert.ToDateTime(localWords(0), LocalDateProvider)
                                                Catch ex As Exception
                                                    Exit Do
                                                End Try
                                                ' With IncludeTimeField, column 0 and column 1 are
                                                ' joined by a space and parsed together, so a file
                                                ' with the date in one column and the time in the
                                                ' next still yields full time stamps.
                                                If m_IncludeTimeField Then
                                                    Try
                                                        LocalTimeStamp = Convert.ToDateTime(localWords(0) & " " & localWords(1), LocalDateProvider)
                                                    Catch ex As Exception
                                                        Exit Do
                                                    End Try
                                                    GoTo GoOK
                                                Else
                                                    Try
                                                        LocalTimeStamp = Convert.ToDateTime(localWords(0), LocalDateProvider)
                                                    Catch ex As Exception
                                                        Exit Do
                                                    End Try
                                                End If
GoOK:
                                                ' Sub-second columns found in the header are
                                                ' converted with CInt; when the header lacks them
                                                ' they count as 0. A non-numeric value throws into
                                                ' the surrounding Catch, and the line's values are
                                                ' skipped.
                                                If m_UseMilliSecondFieldName = True Then
                                                    If LocalTimeStampMSIndex > -1 Then
                                                        LocalTimeStampMS = CInt(localWords(LocalTimeStampMSIndex))
                                                    Else
                                                        LocalTimeStampMS = 0
                                                    End If
                                                Else
                                                    LocalTimeStampMS = 0
                                                End If
                                                If m_UseMicroSecondFieldName = True Then
                                                    If LocalTimeStampUSIndex > -1 Then
                                                        LocalTimeStampUS = CInt(localWords(LocalTimeStampUSIndex))
                                                    Else
                                                        LocalTimeStampUS = 0
                                                    End If
                                                Else
                                                    LocalTimeStampUS = 0
                                                End If
                                                If m_UseNanoSecondFieldName = True Then
                                                    If LocalTimeStampNSIndex > -1 Then
                                                        LocalTimeStampNS = CInt(localWords(LocalTimeStampNSIndex))
                                                    Else
                                                        LocalTimeStampNS = 0
                                                    End If
                                                Else
                                                    LocalTimeStampNS = 0
                                                End If
                                                ' The same tick formula and whole-second handling as
                                                ' on the database path.
                                                LocalRecordTimeStamp = WholeSecondWhenTimeHasFraction(LocalTimeStamp).AddTicks(LocalTimeStampMS * 10000 + LocalTimeStampUS * 10 + LocalTimeStampNS / 100)


                                                'Find the next time we should update.
                                                If m_ReturnFullHistory Then
                                                    ' Full-history growth here is stepped: +100 below
                                                    ' 500 points, +1000 below 5000, then +10000. From -1
                                                    ' the capacity goes 99, 199, … 599, 1599, … 5599,
                                                    ' 15599.
                                                    If LocalDBResultPointIndex < LocalPointIndex Then
                                                        If LocalDBResultPointIndex < 500 Then
                                                            LocalDBResultPointIndex = LocalDBResultPointIndex + 100
                                                        Else
                                                            If LocalDBResultPointIndex < 5000 Then
                                                                LocalDBResultPointIndex = LocalDBResultPointIndex + 1000
                                                            Else
                                                                LocalDBResultPointIndex = LocalDBResultPointIndex + 10000
                                                            End If
                                                        End If
                                                        ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * (LocalDBResultPointIndex + 1) + m_NumberOfFields)
                                                    End If
                                                    ' Time stamp at the data start plus (N + 1) × point
                                                    ' index, as on the database path.
                                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex) = LocalRecordTimeStamp
                                                Else
                                                    ' Bucket flush as in OpenComplete. It also sets
                                                    ' LocalWriteEvents, which switches Avg to true
                                                    ' averaging from the next value on.
                                                    If LocalRecordTimeStamp >= LocalProcessNextSampleTime Then
                                                        Do While LocalNextSampleTime < LocalRecordTimeStamp And LocalPointIndex <= m_ProcessNumberOfSamples
                                                            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalPointIndex + LocalFieldIndex) = LocalCurrentValue(LocalFieldIndex)
                                                                LocalTimeStampCorrected(LocalFieldIndex) = 0
                                                                LocalValueSum(LocalFieldIndex) = 0
                                                                LocalWriteEvents = True
                                                                If m_EventData = False Then
                                                                    If LocalNextSampleTime > LocalFirstTime(LocalFieldIndex).AddTicks(m_ExpectedSampleRate * TimeSpan.TicksPerSecond) Then 'Next data point should be ahead of the Last Received + the expected sample rate.
                                                                        LocalCurrentValue(LocalFieldIndex) = Nothing
                                                                    End If
                                                                End If
                                                            Next
                                                            LocalNextSampleTime = LocalNextSampleTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                                                            LocalPointIndex = LocalPointIndex + 1
                                                        Loop

                                                        LocalProcessNextSampleTime = LocalNextSampleTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                                                    End If
                                                End If

                                            Catch Exception As Exception
                                                ' A failure while placing the line leaves its values
                                                ' out; in full history the point index still moves
                                                ' on.
                                                LocalValueRead = True
                                            End Try

                                            'Process the records
                                            If LocalValueRead = False Then
                                                For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                                    ' Fields whose column stayed 0 are skipped for the
                                                    ' whole file.
                                                    If LocalMatchingFieldIndex(LocalFieldIndex) > 0 Then 'Then continue
                                                        Try
                                                            Dim LocalCurrentDeviceFieldName As String = m_DBFieldNamesArray(LocalFieldIndex)
                                                            LocalFieldValueRead = False
                                                            If LocalCurrentDeviceFieldName <> "" Then
                                                                ' An empty cell is a missing value: it is not
                                                                ' counted in the bucket, and full history stores
                                                                ' Nothing for it.
                                                                If localWords(LocalMatchingFieldIndex(LocalFieldIndex)) = "" Then
                                                                    LocalFieldValueRead = True
                                                                    If m_ReturnFullHistory Then
                                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = Nothing
                                                                    End If
                                                                Else
                                                                    Select Case m_DBFieldTypesArray(LocalFieldIndex)
                                                                        Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                            ' CBool accepts True or False text, or numeric text
                                                                            ' where non-zero is True; other text throws into the
                                                                            ' field's Catch.
                                                                            LocalCurrentBoolean = CBool(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory Then
                                                                                If LocalCurrentBoolean Then
                                                                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = 1
                                                                                Else
                                                                                    m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = 0
                                                                                End If
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    ' Before the first flush, Avg holds only the latest
                                                                                    ' Boolean as 1 or 0. After it, the Trues are summed
                                                                                    ' for averaging.
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        If LocalCurrentBoolean Then
                                                                                            If LocalWriteEvents Then
                                                                                                LocalValueSum(LocalFieldIndex) += 1
                                                                                            Else
                                                                                                LocalValueSum(LocalFieldIndex) = 1
                                                                                            End If
                                                                                        Else
                                                                                            If LocalWriteEvents = False Then
                                                                                                LocalValueSum(LocalFieldIndex) = 0
                                                                                            End If
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalCurrentBoolean = True Then
                                                                                            LocalValueSum(LocalFieldIndex) = 1
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalCurrentBoolean = True Then
                                                                                            If LocalValueSum(LocalFieldIndex) >= 0 Then
                                                                                                LocalValueSum(LocalFieldIndex) = 1
                                                                                            End If
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = -1
                                                                                        End If

                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        If LocalCurrentBoolean = True Then
                                                                                            LocalValueSum(LocalFieldIndex) = 1
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = 0
                                                                                        End If
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                                                            ' CDbl, CSng, CInt and the others parse with the
                                                                            ' thread culture, so decimal marks in the file must
                                                                            ' match it.
                                                                            LocalCurrentDoubleFloat = CDbl(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory = True Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentDoubleFloat
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        ' Same LocalWriteEvents switch as for Booleans: the
                                                                                        ' value replaces the sum before the first flush and
                                                                                        ' is added to it afterwards.
                                                                                        If LocalWriteEvents Then
                                                                                            LocalValueSum(LocalFieldIndex) += LocalCurrentDoubleFloat
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) < LocalCurrentDoubleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) > LocalCurrentDoubleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        LocalValueSum(LocalFieldIndex) = LocalCurrentDoubleFloat
                                                                                End Select

                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                                                            LocalCurrentSingleFloat = CSng(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory = True Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentSingleFloat
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        If LocalWriteEvents Then
                                                                                            LocalValueSum(LocalFieldIndex) += LocalCurrentSingleFloat
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) < LocalCurrentSingleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) > LocalCurrentSingleFloat Then LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        LocalValueSum(LocalFieldIndex) = LocalCurrentSingleFloat
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                                                            LocalCurrentInteger = CInt(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory = True Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentInteger
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        If LocalWriteEvents Then
                                                                                            LocalValueSum(LocalFieldIndex) += LocalCurrentInteger
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) < LocalCurrentInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) > LocalCurrentInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        LocalValueSum(LocalFieldIndex) = LocalCurrentInteger
                                                                                End Select
                                                                            End If
                                                                        ' Text is held as it stands, without aggregation, as
                                                                        ' on the database path.
                                                                        Case ClassOASProperties.DataTypeDBTypes.StringData
                                                                            LocalCurrentString = CStr(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))

                                                                            If m_ReturnFullHistory = True Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentString
                                                                            Else
                                                                                LocalCurrentValue(LocalFieldIndex) = LocalCurrentString
                                                                            End If

                                                                        ' Date and time fields are not counted, and full
                                                                        ' history stores Nothing for them.
                                                                        Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                                                            LocalFieldValueRead = True

                                                                            If m_ReturnFullHistory = True Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = Nothing
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                                                            LocalCurrentLongInteger = CLng(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentLongInteger
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        If LocalWriteEvents Then
                                                                                            LocalValueSum(LocalFieldIndex) += LocalCurrentLongInteger
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) < LocalCurrentLongInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) > LocalCurrentLongInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        LocalValueSum(LocalFieldIndex) = LocalCurrentLongInteger
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                                                            LocalCurrentShortInteger = CShort(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentShortInteger
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        If LocalWriteEvents Then
                                                                                            LocalValueSum(LocalFieldIndex) += LocalCurrentShortInteger
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) < LocalCurrentShortInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) > LocalCurrentShortInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        LocalValueSum(LocalFieldIndex) = LocalCurrentShortInteger
                                                                                End Select
                                                                            End If
                                                                        Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                            LocalCurrentSByteInteger = CSByte(localWords(LocalMatchingFieldIndex(LocalFieldIndex)))
                                                                            If m_ReturnFullHistory = True Then
                                                                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + LocalFieldIndex + 1) = LocalCurrentSByteInteger
                                                                            Else
                                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                                        If LocalWriteEvents Then
                                                                                            LocalValueSum(LocalFieldIndex) += LocalCurrentSByteInteger
                                                                                        Else
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) < LocalCurrentSByteInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                                        If LocalTimeStampCorrected(LocalFieldIndex) = 0 Then
                                                                                            LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                                        Else
                                                                                            If LocalValueSum(LocalFieldIndex) > LocalCurrentSByteInteger Then LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                                        End If
                                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                                        LocalValueSum(LocalFieldIndex) = LocalCurrentSByteInteger
                                                                                End Select
                                                                            End If
                                                                    End Select
                                                                End If

                                                                ' A value that was read increases the bucket count
                                                                ' and moves the staleness reference to this line's
                                                                ' time.
                                                                If m_ReturnFullHistory = False Then
                                                                    If LocalFieldValueRead = False Then
                                                                        LocalTimeStampCorrected(LocalFieldIndex) += 1
                                                                        LocalFirstTime(LocalFieldIndex) = LocalRecordTimeStamp  'Corrected time Stamp
                                                                    End If
                                                                End If
                                                            End If
                                                        Catch Exception As Exception
                                                            LocalFieldValueRead = True
                                                        End Try
                                                    End If
                                                Next
                                            End If

                                            ' Refreshes the held values from the bucket state
                                            ' after each line, with the same rules as OpenComplete
                                            ' apart from the Avg case below.
                                            If m_ReturnFullHistory = False Then
                                                For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                                    If LocalTimeStampCorrected(LocalFieldIndex) > 0 Then
                                                        Select Case m_DBFieldTypesArray(LocalFieldIndex)
                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex) / LocalTimeStampCorrected(LocalFieldIndex)
                                                                    Case Else
                                                                        If LocalValueSum(LocalFieldIndex) > 0 Then
                                                                            LocalCurrentValue(LocalFieldIndex) = 1
                                                                        Else
                                                                            LocalCurrentValue(LocalFieldIndex) = 0
                                                                        End If
                                                                End Select
                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData, ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.SingleFloatData, ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
                                                                Select Case m_TypeOfStatProcess(LocalFieldIndex)
                                                                    Case TypeOfStatProcessTypes_45.Avg
                                                                        ' Before the first flush, the held numeric Avg is
                                                                        ' the raw last value; after it, the sum divided by
                                                                        ' the count.
                                                                        If LocalWriteEvents Then
                                                                            LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex) / LocalTimeStampCorrected(LocalFieldIndex)
                                                                        Else
                                                                            LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                                        End If
                                                                    Case TypeOfStatProcessTypes_45.Max
                                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                                    Case TypeOfStatProcessTypes_45.Min
                                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                                    Case TypeOfStatProcessTypes_45.LastSample
                                                                        LocalCurrentValue(LocalFieldIndex) = LocalValueSum(LocalFieldIndex)
                                                                End Select
                                                        End Select
                                                    Else
                                                        If m_EventData = False Then
                                                            If LocalNextSampleTime > LocalFirstTime(LocalFieldIndex).AddTicks(m_ExpectedSampleRate * TimeSpan.TicksPerSecond) Then
                                                                LocalCurrentValue(LocalFieldIndex) = Nothing
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                ' Writing into the current bucket also sets
                                                ' LocalWriteEvents.
                                                If LocalRecordTimeStamp >= LocalNextSampleTime And LocalRecordTimeStamp < LocalProcessNextSampleTime And LocalPointIndex <= m_ProcessNumberOfSamples Then
                                                    For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                                        m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalPointIndex + LocalFieldIndex) = LocalCurrentValue(LocalFieldIndex)
                                                    Next
                                                    LocalWriteEvents = True
                                                End If
                                            Else
                                                ' Full history moves on one point per data line.
                                                LocalPointIndex = LocalPointIndex + 1
                                            End If
                                        End If
                                    Loop
                                Catch Exception As Exception
                                    ' An error in the line loop, including reaching the end of the
                                    ' file, stops reading this file; later files are still
                                    ' processed.
                                    LocalStartReadingFields = False
                                End Try
                            End If
                            ' The reader is closed after each file, and errors on close are
                            ' ignored.
                            Try
                                If localReadText IsNot Nothing Then

                                    localReadText.Close()
                                End If
                            Catch Exception As Exception
                            End Try
                        End If

                    Next

                    ' Pads the buckets left up to the window end with the held values, resetting
                    ' the sums and applying the staleness rule.
                    If m_ReturnFullHistory = False Then
                        Do While LocalNextSampleTime <= m_EndDateTime And LocalPointIndex <= m_ProcessNumberOfSamples

                            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                                m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * LocalPointIndex + LocalFieldIndex) = LocalCurrentValue(LocalFieldIndex)
                                LocalTimeStampCorrected(LocalFieldIndex) = 0
                                LocalValueSum(LocalFieldIndex) = 0

                                If m_EventData = False Then
                                    If LocalNextSampleTime > LocalFirstTime(LocalFieldIndex).AddTicks(m_ExpectedSampleRate * TimeSpan.TicksPerSecond) Then
                                        LocalCurrentValue(LocalFieldIndex) = Nothing
                                    End If
                                End If
                            Next
                            LocalNextSampleTime = LocalNextSampleTime.AddTicks(m_ProcessSampleRate * TimeSpan.TicksPerSecond)
                            LocalPointIndex = LocalPointIndex + 1
                        Loop
                    End If

                    ' Point count into slot 3 when the file loop completes.
                    m_ResultData(3) = LocalPointIndex

                Catch Ex As Exception

                End Try

                ' Written again outside the inner Try, so the count is set even when the inner
                ' processing stopped on an error.
                m_ResultData(3) = LocalPointIndex

            Catch Exception1 As Exception
                If OASLogs.m_LogTransactionsReadDB Then
                    OASLogs.LogCustomString("ReadDB" & m_Name, "ReadFromCSVFiles: Exception: ", Exception1)
                End If
                If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: ReadFromCSVFiles: Exception: " & Exception1.Message)
            End Try

            ' Trims the full-history buffer to the points actually written plus N spare slots.
            If m_ReturnFullHistory Then
                ReDim Preserve m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + (m_NumberOfFields + 1) * LocalPointIndex + m_NumberOfFields)
            End If
            ' Set after the trim, so a reader of ResultData sees its final size.
            m_DataReady = True

        Catch Exception2 As Exception
            If OASLogs.m_LogTransactionsReadDB Then
                OASLogs.LogCustomString("ReadDB" & m_Name, "ReadFromCSVFiles: Main Exception: ", Exception2)
            End If
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: ReadFromCSVFiles: Main Exception: " & Exception2.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Sizes ResultData for the bucket count known at construction, and fills the 12 header slots
    ''' and the tag paths. The readers resize it later as needed.
    ''' </summary>
    Private Sub InitResultsArray()
        Try

            ' Upper bound is header + 3 per field + N × (buckets + 1) + N spare. With 2 fields and
            ' 10 buckets: 12 + 6 + 22 + 2 = 42, so 43 slots.
            ReDim m_ResultData(m_NumberOfHeaderRows + m_NumberOfFields * m_NumberOfFieldsPerPoint + m_NumberOfFields * (m_ProcessNumberOfSamples + 1) + m_NumberOfFields)
            ' Header layout: 0 holds a fixed 1, 1 the matching index, 2 the constant 3, 3 the
            ' point count (0 until a reader finishes), 4 the field count, 5 a fixed 0, 6 and 7 the
            ' start and end, 8 the bucket width in seconds, 9 the time frame, 10 the chart
            ' instance id, 11 the license code.
            m_ResultData(0) = 1
            m_ResultData(1) = m_MatchingIndex
            m_ResultData(2) = 3 'm_NumberOfHeaderRows' is not including the tag names
            m_ResultData(3) = 0
            m_ResultData(4) = m_NumberOfFields
            m_ResultData(5) = 0
            ' On the query-string path the start, end and time frame are not known yet; the first
            ' pass in OpenComplete fills slots 6, 7 and 9.
            If m_UseQueryString = False Then
                m_ResultData(6) = m_StartDateTime
                m_ResultData(7) = m_EndDateTime
            End If
            m_ResultData(8) = m_ProcessSampleRate
            If m_UseQueryString = False Then
                m_ResultData(9) = m_TimeFrame
            End If
            m_ResultData(10) = m_ChartInstanceGUID

            'Set the license types.
            If OASLicense.LicenseScanned Then
                ' License code: 4 for both licenses when fully licensed, 1 for TrendNET alone and
                ' 3 for WebTrend alone when fully licensed, 2 for any licensed case that is not
                ' fully licensed, and 0 for no license.
                If OASLicense.TrendNET_License = True And OASLicense.WebTrend_License = True Then
                    If OASLicense.FullyLicensed = True Then
                        m_ResultData(11) = 4
                    Else
                        m_ResultData(11) = 2
                    End If
                ElseIf OASLicense.TrendNET_License = True Then
                    If OASLicense.FullyLicensed = True Then
                        m_ResultData(11) = 1
                    Else
                        m_ResultData(11) = 2
                    End If
                ElseIf OASLicense.WebTrend_License = True Then
                    If OASLicense.FullyLicensed = True Then
                        m_ResultData(11) = 3
                    Else
                        m_ResultData(11) = 2
                    End If
                Else
                    m_ResultData(11) = 0
                End If
            Else
                ' Before the license has been scanned, the code reported is 4.
                m_ResultData(11) = 4
            End If

            Dim LocalFieldIndex As Integer
            ' Tag path of field i goes into slot 12 + i.
            For LocalFieldIndex = 0 To m_NumberOfFields - 1
                m_ResultData(m_NumberOfHeaderRows + LocalFieldIndex) = m_FullTagPaths(LocalFieldIndex)
            Next

        Catch Exception1 As Exception
            If OASLogs.m_LogTransactionsReadDB Then
                OASLogs.LogCustomString("ReadDB" & m_Name, "InitResultsArray: Main Exception: ", Exception1)
            End If
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ClassReadDB: InitResultsArray: Main Exception: " & Exception1.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only sets OkToDelete; nothing is closed or released here.
    ''' </summary>
    Public Sub Done()
        m_OkToDelete = True
    End Sub


End Class
