' Holds the recipe's configuration and runtime state fields, and converts the recipe to and from a
' versioned SerializationInfo property bag. GetObjectData always writes version 26 with every key.
' The deserialization constructor reads a key only when the stored version is at least the version
' that introduced it, so older saved recipes leave newer fields at their initializers. Both
' constructors call Init to assign an instance GUID. After reading values, the deserialization
' constructor derives the table-name forms and then runs the ProcessTagValue methods. Errors in
' either direction are caught and logged with codes 15 and 16 instead of being rethrown.
#Region "Imports"
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Threading
Imports ZalreZo.ModuleCommon
Imports Confluent.Kafka
Imports Confluent.Kafka.Admin

#End Region

Partial Public Class ClassRecipe
    Implements ISerializable

#Region "Properties"

    Public NewDataAvialble As Boolean = False
    Public DataToSendQueue As New Queue
    Public m_RecipeTester As ClassRecipeTester
    Public m_LastTesterCheckTime As DateTime
    Public m_NumInternalReadTagsLastTime As Integer

    Private m_DBConnId As String                    'GUId for this DBConn, needed for asynch calls to a Logging Group
    Public RecipeConnBusy As Boolean                'Light Condition Variable to show the Group is currently executing the Read Callback or Write
    Public RecipeConn_RecoverySecs As Integer       'Store the Group Recovery time 
    Public RecipeConn_LastExecutionDateTime As DateTime
    Public RecipeConn_ConnectionState As ConnectionStateTypes = ConnectionStateTypes.Closed
    Friend RecipeConnection As ClassRecipeConn
    Public RecipeConnInstanceGUID As String

    Private m_colTags As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Each array starts empty instead of Nothing, so GetLength(0) in GetObjectData and the ReDim
    ''' Preserve growth loops in the constructor both work on a recipe that has no fields yet.
    ''' </summary>
    Private m_DBFieldsArray As ClassDBField() = New ClassDBField() {}
    Private m_WorkingDBFieldsArray As ClassDBField() = New ClassDBField() {}
    Private m_DBFieldsForTagNames As ClassDBField() = New ClassDBField() {}
    Private m_DBRowsForTagNames As ClassDBField() = New ClassDBField() {}
    Private m_SPInputParametersArray As ClassDBField() = New ClassDBField() {}
    Private m_WorkingSPInputParametersArray As ClassDBField() = New ClassDBField() {}
    Private m_SPInputValues As New Dictionary(Of String, Object)
    Private m_RecipeType As RecipeTypes = RecipeTypes.MultipleRecords
    Private m_RecipeActive As Boolean = False
    Private m_UseTagValueToActivateRecipe As Boolean = False
    Private m_DBServerName As String = "(local)"
    Private m_DataLogProviderType As DBProviderTypes = DBProviderTypes.SQLServer
    ''' <summary>
    ''' Both stay -1 on a recipe made with New(Name). They receive the stored version and provider
    ''' number only when the deserialization constructor reads a version of 1 or more.
    ''' </summary>
    Private m_SavedVersionNumber As Integer = -1
    Private m_SavedProviderNumber As Integer = -1
    ''' <summary>
    ''' The deserialization constructor resets this to dbo. It then replaces it only for a SQL
    ''' Server table name with a dot after the first character.
    ''' </summary>
    Private m_TableCleanSchema As String = "dbo"
    ''' <summary>
    ''' These defaults are the usual listening ports of each database. Stored values replace them
    ''' only when the saved version is new enough: 8 for MongoDB, Cassandra and PostgreSQL, 9 for
    ''' SQL Server, Oracle, mySQL and MariaDB, 10 for InfluxDB and 17 for Redshift.
    ''' </summary>
    Private m_MongoDBPort As Integer = 27017
    Private m_CassandraPort As Integer = 9042
    Private m_PostgreSQLPort As Integer = 5432
    Private m_SQLServerPort As Integer = 1433
    Private m_OraclePort As Integer = 1521
    Private m_OracleUseTNSNamesFile As Boolean = False
    Private m_OracleTNSNamesFolder As String = ""
    Private m_mySQLPort As Integer = 3306
    Private m_MariaDBPort As Integer = 3306
    Private m_InfluxDBPort As Integer = 8086
    Private m_RedshiftPort As Integer = 5439
    Private m_SecretKey As String = ""
    Private m_Url As String = ""
    Private m_AmazonRegion As String = "us-east-2"
    Private m_Cluster As String = ""
    Private m_AccessKey As String = ""
    Private m_EnableSSL As Boolean = False
    Private m_SSLCertificate As String = ""
    Private m_SSLKey As String = ""
    Private m_MySQLSSLMode As ClassOASProperties.MySQLSSLModes = ClassOASProperties.MySQLSSLModes.Preferred
    Private m_MongoDBSrv As Boolean = False
    Private m_UseWinNTAuthentication As Boolean = True
    Private m_TrustServerCertificate As Boolean = True
    ''' <summary>
    ''' ConnectTimeout is read from version 11 and CommandTimeout from version 25; older stored
    ''' recipes keep 15 and 30.
    ''' </summary>
    Private m_ConnectTimeout As Integer = 15
    Private m_CommandTimeout As Integer = 30
    Private m_InfluxDBVersion As ClassOASProperties.VersionTypes = ClassOASProperties.VersionTypes.V1
    Private m_InfluxDBUrl As String = ""
    Private m_InfluxDBBucket As String = ""
    Private m_InfluxDBOrg As String = ""
    Private m_InfluxDBToken As String = ""
    Private m_UseTagValueForDBServerName As Boolean = False
    Private m_UseTagValueForDatabaseName As Boolean = False
    Private m_UseTagValueForTableName As Boolean = False
    ''' <summary>
    ''' The deserialization constructor sets these two together only when no query-string tag is in
    ''' use. Otherwise that constructor leaves them at an empty string and False.
    ''' </summary>
    Private m_QueryStringToUse As String = ""
    Private m_QueryStringReady As Boolean = False
    Private m_TagNameField As String = "TagName"
    Private m_TagValueField As String = "TagValue"
    Private m_ExecutionType As ExecutionTypes = ExecutionTypes.EventDriven
    Private m_ExecutionRate As Double = 60
    Private m_Timeout As Double = 60
    Private m_FloatDeadband As Double = 0.01
    Private m_Executing As Boolean = False
    Private m_WaitingForValues As Boolean = False
    Private m_WaitingForSPValues As Boolean = False
    Private m_WaitingForFinalValues As Boolean = False
    Private m_CompareFinalValues As Boolean = False
    Private m_OPCSystemsRuntimeActive As Boolean = False
    Private m_LastDayExecuted As Integer = 0
    ''' <summary>
    ''' Starts 1000 days before the instance is created rather than at DateTime.MinValue.
    ''' </summary>
    Private m_FirstExecuteTime As DateTime = DateTime.UtcNow.AddDays(-1000)
    Private m_DBConnNeedsRestart As Boolean = False
    Private m_NeedsClientReset As Boolean = False
    Private m_NeedsContinuousTagsSet As Boolean = True
    Private m_PrevNotLicensedAlarm As Boolean = False
    Private m_ValuesWrttenForLogging As New List(Of Object)
    Private m_OpenIndex As Integer = 1
    Public DataChangeRawValues As New Queue
    Private m_OPCSystemsClassRecipe_TagForActivateReci_Added As Boolean = False
    Private m_OPCSystemsClassRecipe_TagForExceuteXXXXX_Added As Boolean = False
    Private m_OPCSystemsClassRecipe_TagForDBServerName_Added As Boolean = False
    Private m_OPCSystemsClassRecipe_TagForDatabaseName_Added As Boolean = False
    Private m_OPCSystemsClassRecipe_TagForTableNameXXX_Added As Boolean = False
    Private m_OPCSystemsClassRecipe_TagForQueryStringX_Added As Boolean = False
    Private m_MissingTagsLogged As New HashSet(Of String)
    Private m_LastMissingTagCheck As DateTime = DateTime.MinValue

    Public Property FloatDeadband As Double
        Get
            Return m_FloatDeadband
        End Get
        Set(value As Double)
            ' Negative deadbands are clamped before storing; for example, setting -0.5 stores 0.
            ' The deserialization constructor writes m_FloatDeadband directly, so a stored value
            ' skips this clamp.
            If value < 0 Then value = 0
            m_FloatDeadband = value
            ' Raised on every set, even when the value does not change.
            PropertyChanged("FloatDeadband")
        End Set
    End Property


    ''' <summary>
    ''' Unlike FloatDeadband, this property and the ones after it store the value with no check and
    ''' raise no PropertyChanged.
    ''' </summary>
    Public Property WriteAlwaysWithNoCheck As Boolean
        Get
            Return m_WriteAlwaysWithNoCheck
        End Get
        Set(value As Boolean)
            m_WriteAlwaysWithNoCheck = value
        End Set
    End Property

    Public Property AllowDeleteWithoutOrderBy As Boolean
        Get
            Return m_AllowDeleteWithoutOrderBy
        End Get
        Set(value As Boolean)
            m_AllowDeleteWithoutOrderBy = value
        End Set
    End Property

    Public Property SkipNullDBValues As Boolean
        Get
            Return m_SkipNullDBValues
        End Get
        Set(value As Boolean)
            m_SkipNullDBValues = value
        End Set
    End Property


    Public Property KeepDBConnectionOpen As Boolean
        Get
            Return m_KeepDBConnectionOpen
        End Get
        Set(value As Boolean)
            m_KeepDBConnectionOpen = value
        End Set
    End Property

    Public Property UseStoredProcedure As Boolean
        Get
            Return m_UseStoredProcedure
        End Get
        Set(value As Boolean)
            m_UseStoredProcedure = value
        End Set
    End Property


#End Region

#Region "Constructor"

    '====================================================================================================
    ' Function:    Constructor() Constructor of the class instance 
    ' Purpose:     Store the Recipe name and generate the instance GUID
    ' Parameters: 
    '-----------------------------------------------------------------------------------------------------
    ' Modification history: 3/1/10
    '====================================================================================================
    Public Sub New(Name As String)

        ' Only the name and the GUID from Init are set here; every other setting keeps its field
        ' initializer.
        m_Name = Name
        Init()

    End Sub


    ''' <summary>
    ''' Rebuilds a recipe from the keys written by GetObjectData. Init runs first, so the instance
    ''' gets a fresh GUID, which is not among the stored keys.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        Try

            Init()

            ' Recipe version number
            Dim lVersionNumber As Integer = info.GetInt32("RecipeVersionNumber")

            ' Version 1 holds the core block: name, DB fields, recipe type, activation and execute
            ' tags, provider, server, database, table, credentials and the tag-override settings.
            ' A stream below version 1 leaves all of these at their defaults.
            If lVersionNumber >= 1 Then
                ' Recipe properties
                m_Name = info.GetString("RecipeName")
                Dim lCount As Integer
                Dim lDBField As ClassDBField

                m_DBFieldsArray = New ClassDBField() {}
                Dim lendIndex As Integer = info.GetInt32("DBFieldCount") - 1
                ' ReDim Preserve grows the array by one on each pass, and the new field goes into
                ' the last slot. For example, with DBFieldCount 3 the length goes 1, 2, 3 and the
                ' fields land at indexes 0, 1, 2. A count of 0 gives lendIndex -1, so the body
                ' never runs.
                For lCount = 0 To lendIndex
                    ' Each field reads its own keys by its index lCount and an empty prefix,
                    ' matching what GetObjectData writes for m_DBFieldsArray.
                    lDBField = New ClassDBField(info, context, lCount, "")
                    ReDim Preserve m_DBFieldsArray(m_DBFieldsArray.GetLength(0))
                    m_DBFieldsArray(m_DBFieldsArray.GetLength(0) - 1) = lDBField
                Next

                Dim lRecipeTypeInt As Integer = info.GetInt32("RecipeType")
                ' The stored integer is assigned straight to the enum; the same pattern is used
                ' for provider, execution type, MySQL SSL mode and InfluxDB version.
                m_RecipeType = lRecipeTypeInt
                m_RecipeActive = info.GetBoolean("RecipeActive")
                m_UseTagValueToActivateRecipe = info.GetBoolean("UseTagValueToActivateRecipe")
                m_TagForActivateRecipe = info.GetString("TagForActivateRecipe")
                m_TagForExecute = info.GetString("TagForExecute")

                Dim lDBProviderInt As Integer = info.GetInt32("DBProvider")
                m_DBProvider = lDBProviderInt
                m_SavedVersionNumber = lVersionNumber
                m_SavedProviderNumber = lDBProviderInt


                ' Copies the provider into m_DataLogProviderType for each listed provider; any
                ' other value leaves the SQLServer default. This must run before CleanDBFieldName
                ' below, which receives m_DataLogProviderType.
                Select Case m_DBProvider
                    Case DBProviderTypes.SQLServerDesktop_MDSE
                        m_DataLogProviderType = DBProviderTypes.SQLServerDesktop_MDSE
                    Case DBProviderTypes.SQLServer
                        m_DataLogProviderType = DBProviderTypes.SQLServer
                    Case DBProviderTypes.MSAccess
                        m_DataLogProviderType = DBProviderTypes.MSAccess
                    Case DBProviderTypes.Oracle
                        m_DataLogProviderType = DBProviderTypes.Oracle
                    Case DBProviderTypes.ODBC
                        m_DataLogProviderType = DBProviderTypes.ODBC
                    Case DBProviderTypes.mySQL
                        m_DataLogProviderType = DBProviderTypes.mySQL
                    Case DBProviderTypes.MongoDB
                        m_DataLogProviderType = DBProviderTypes.MongoDB
                    Case DBProviderTypes.Cassandra
                        m_DataLogProviderType = DBProviderTypes.Cassandra
                    Case DBProviderTypes.PostgreSQL
                        m_DataLogProviderType = DBProviderTypes.PostgreSQL
                    Case DBProviderTypes.MariaDB
                        m_DataLogProviderType = DBProviderTypes.MariaDB
                    Case DBProviderTypes.SQLite
                        m_DataLogProviderType = DBProviderTypes.SQLite
                    Case DBProviderTypes.InfluxDB
                        m_DataLogProviderType = DBProviderTypes.InfluxDB
                    Case DBProviderTypes.Redshift
                        m_DataLogProviderType = DBProviderTypes.Redshift
                    Case DBProviderTypes.Firebase
                        m_DataLogProviderType = DBProviderTypes.Firebase
                End Select

                m_DBServerName = info.GetString("DBServerName")
                m_DatabaseName = info.GetString("DatabaseName")
                m_TableName = info.GetString("TableName")

                ' Oracle table names are kept exactly as stored. Other providers get the complete
                ' form from CleanDBFieldName, using the provider type chosen just above.
                If (m_DBProvider = DBProviderTypes.Oracle) Then
                    m_TableNameComplete = m_TableName
                Else
                    m_TableNameComplete = CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, CleanDBFieldTypes.Complete)
                End If

                m_TableNameClean = CleanLoggingGroupName(m_TableName)
                ' Defaults assume no schema: schema dbo and a short name equal to the clean name.
                m_TableCleanSchema = "dbo"
                m_TableCleanShortName = m_TableNameClean

                'For SQL Server send the schema for the ClssDBconnection only if the string not empty and different of dbo
                If (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) AndAlso (m_TableNameClean.Contains(".")) Then
                    Dim ipos As Integer = m_TableNameClean.IndexOf(".")
                    If ipos > 0 Then
                        m_TableCleanSchema = m_TableNameClean.Remove(ipos)
                        m_TableCleanShortName = m_TableNameClean.Remove(0, ipos + 1)
                    End If
                End If

                ' Providers other than SQL Server keep the complete name unchanged as the final
                ' name.
                m_TableNameCompleteFinal = m_TableNameComplete
                ' for SQL Server change the last dot by ]
                If m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    ' Every dot is replaced. If the complete name were [sales.Orders], both the
                    ' complete and final names would become [sales].[Orders].
                    m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                    m_TableNameCompleteFinal = m_TableNameComplete
                End If


                m_UseWinNTAuthentication = info.GetBoolean("UseWinNTAuthentication")
                m_DBUserName = info.GetString("DBUserName")

                ' From version 6, the stored password is decrypted with a ClassSecEncrypt built
                ' from the same key string that GetObjectData encrypts with. Older versions keep
                ' the stored value as read.
                If lVersionNumber >= 6 Then
                    ' The password is encrypted so we need to decrypt it here
                    Dim lSecEncrypt As New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
                    Dim lEncrypted = info.GetString("DBPassword")
                    m_DBPassword = lSecEncrypt.DecryptData(lEncrypted)
                Else
                    m_DBPassword = info.GetString("DBPassword")
                End If

                m_UseTagValueForDBServerName = info.GetBoolean("UseTagValueForDBServerName")
                m_TagForDBServerName = info.GetString("TagForDBServerName")

                m_UseTagValueForDatabaseName = info.GetBoolean("UseTagValueForDatabaseName")
                m_TagForDatabaseName = info.GetString("TagForDatabaseName")

                m_UseTagValueForTableName = info.GetBoolean("UseTagValueForTableName")
                m_TagForTableName = info.GetString("TagForTableName")

            End If

            ' Version 2 adds the query string, the tag name and value column names, the execution
            ' type, rate and time of day, the confirmation tag and the timeout.
            If lVersionNumber >= 2 Then
                m_QueryString = info.GetString("QueryString")
                m_UseTagValueForQueryString = info.GetBoolean("UseTagValueForQueryString")
                m_TagForQueryString = info.GetString("TagForQueryString")

                m_TagNameField = info.GetString("TagNameField")
                m_TagValueField = info.GetString("TagValueField")

                Dim lExecutionType As Integer = info.GetInt32("ExecutionType")
                m_ExecutionType = lExecutionType
                m_ExecutionRate = info.GetDouble("ExecutionRate")
                ' Read with GetValue as a TimeSpan, matching the TimeSpan value that GetObjectData
                ' adds under this key.
                m_TimeOfDayToExecute = info.GetValue("TimeOfDayToExecute", GetType(TimeSpan))
                m_UseTagValueForConfirmation = info.GetBoolean("UseTagValueForConfirmation")
                m_TagForConfirmation = info.GetString("TagForConfirmation")
                m_Timeout = info.GetDouble("Timeout")
            End If

            If lVersionNumber >= 3 Then
                m_OEMCode = info.GetString("OEMCode")
                m_UseTagValueForErrors = info.GetBoolean("UseTagValueForErrors")
                m_TagForErrors = info.GetString("TagForErrors")
            End If

            ' Written to the field directly, so a negative stored deadband is not clamped and no
            ' FloatDeadband change is raised.
            If lVersionNumber >= 4 Then m_FloatDeadband = info.GetDouble("FloatDeadband")

            If lVersionNumber >= 5 Then m_WriteAlwaysWithNoCheck = info.GetBoolean("WriteAlwaysWithNoCheck")

            ' Unlike the other versioned keys, KeepDBConnectionOpen is set to False for versions
            ' below 7 instead of keeping its current value.
            If lVersionNumber >= 7 Then
                m_KeepDBConnectionOpen = info.GetBoolean("KeepDBConnectionOpen")
            Else
                m_KeepDBConnectionOpen = False
            End If

            If lVersionNumber >= 8 Then
                m_MongoDBPort = info.GetInt32("MongoDBPort")
                m_CassandraPort = info.GetInt32("CassandraPort")
                m_PostgreSQLPort = info.GetInt32("PostgreSQLPort")
            End If

            If lVersionNumber >= 9 Then
                m_SQLServerPort = info.GetInt32("SQLServerPort")
                m_OraclePort = info.GetInt32("OraclePort")
                m_mySQLPort = info.GetInt32("mySQLPort")
                m_MariaDBPort = info.GetInt32("MariaDBPort")
            End If

            ' Version 10, V10 , V 1.0
            If lVersionNumber >= 10 Then
                m_InfluxDBPort = info.GetInt32("InfluxDBPort")
            End If

            If lVersionNumber >= 11 Then
                m_ConnectTimeout = info.GetInt32("ConnectTimeout")
            End If

            If lVersionNumber >= 12 Then
                m_UseStoredProcedure = info.GetBoolean("UseStoredProcedure")
            End If

            ' Stored-procedure parameters use the same one-at-a-time growth as the DB fields.
            ' Their keys are read with the SPInputParameter prefix, which GetObjectData also uses,
            ' so they stay apart from the DB field keys that share the same indexes.
            If lVersionNumber >= 13 Then
                Dim lCount As Integer
                Dim lDBField As ClassDBField

                m_SPInputParametersArray = New ClassDBField() {}
                Dim lendIndex As Integer = info.GetInt32("SPFieldCount") - 1
                For lCount = 0 To lendIndex
                    lDBField = New ClassDBField(info, context, lCount, "SPInputParameter")
                    ReDim Preserve m_SPInputParametersArray(m_SPInputParametersArray.GetLength(0))
                    m_SPInputParametersArray(m_SPInputParametersArray.GetLength(0) - 1) = lDBField
                Next
            End If

            If lVersionNumber >= 14 Then
                m_OracleUseTNSNamesFile = info.GetBoolean("OracleUseTNSNamesFile")
                m_OracleTNSNamesFolder = info.GetString("OracleTNSNamesFolder")
            End If

            If lVersionNumber >= 15 Then
                m_Url = info.GetString("Url")
                m_SecretKey = info.GetString("SecretKey")
            End If

            If lVersionNumber >= 16 Then
                m_AmazonRegion = info.GetString("AmazonRegion")
                m_Cluster = info.GetString("Cluster")
                m_AccessKey = info.GetString("AccessKey")
            End If

            If lVersionNumber >= 17 Then
                m_RedshiftPort = info.GetInt32("RedshiftPort")
            End If

            If lVersionNumber >= 18 Then m_SkipNullDBValues = info.GetBoolean("SkipNullDBValues")

            If lVersionNumber >= 20 Then m_AllowDeleteWithoutOrderBy = info.GetBoolean("AllowDeleteWithoutOrderBy")

            If lVersionNumber >= 21 Then m_MongoDBSrv = info.GetBoolean("MongoDBSrv")

            If lVersionNumber >= 22 Then
                m_EnableSSL = info.GetBoolean("EnableSSL")
                m_SSLCertificate = info.GetString("SSLCertificate")
                m_SSLKey = info.GetString("SSLKey")
            End If

            If lVersionNumber >= 23 Then
                ' Stored as an integer and assigned back to the MySQLSSLModes enum.
                Dim lMySQLSSLMode As Integer = info.GetInt32("MySQLSSLMode")
                m_MySQLSSLMode = lMySQLSSLMode
            End If

            If lVersionNumber >= 24 Then
                m_TrustServerCertificate = info.GetBoolean("TrustServerCertificate")
            End If

            If lVersionNumber >= 25 Then
                m_CommandTimeout = info.GetInt32("CommandTimeout")
            End If

            If lVersionNumber >= 26 Then
                Dim lVersion As Integer = info.GetInt32("InfluxDBVersion")
                m_InfluxDBVersion = lVersion
                m_InfluxDBUrl = info.GetString("InfluxDBUrl")
                m_InfluxDBBucket = info.GetString("InfluxDBBucket")
                m_InfluxDBOrg = info.GetString("InfluxDBOrg")
                m_InfluxDBToken = info.GetString("InfluxDBToken")
            End If

            ' With no query-string tag in use, or a blank tag name, the stored query is used
            ' directly and marked ready; for example, UseTagValueForQueryString False with any tag
            ' name gives ready True. Both sides of Or are evaluated, and otherwise readiness is
            ' left False here.
            If m_UseTagValueForQueryString = False Or m_TagForQueryString = "" Then
                m_QueryStringToUse = m_QueryString
                m_QueryStringReady = True
            End If

            ' The tag-processing calls run only after every stored value, including each Use flag
            ' and tag name, has been read.
            ProcessTagValueToActivateRecipe()
            ProcessTagValueForExecute()
            ProcessTagValueForDBServerName()
            ProcessTagValueForDatabaseName()
            ProcessTagValueForTableName()
            ProcessTagValueForQueryString()

            ' m_RecipeActive was assigned directly above without a notification, so one
            ' RecipeActive change is raised here after loading.
            PropertyChanged("RecipeActive")

            ' m_SystemError15 marks an earlier constructor failure. The first success afterwards
            ' logs Main OK once and clears the flag, so later successes log nothing.
            If m_SystemError15 Then
                m_SystemError15 = False
                LogSystemError(0, False, "Recipe", m_Name, "Constructor", 15, "Main OK", False, False, "")
            End If


        Catch ex As Exception
            ' Reading stops at the failing key. Fields read so far keep their values, later ones
            ' keep defaults, and the error is logged with code 15 rather than thrown to the
            ' caller.
            m_SystemError15 = True
            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Constructor", 15, "Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))

        End Try

    End Sub

    ''' <summary>
    ''' Needed for the seriablization of the object
    ''' </summary>
    ''' <param name="info"></param>
    ''' <param name="context"></param>
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        ' Writes version 26 and every key that any version introduced, so reading it back takes
        ' every version branch of the deserialization constructor. Key names and value types here
        ' must match what that constructor reads.
        Try
            ' Recipe version number
            Dim lVersionNumber As Integer = 26
            ' A new key needs both an AddValue here and a matching If lVersionNumber >= block in
            ' the deserialization constructor, with this number raised to that version.
            info.AddValue("RecipeVersionNumber", lVersionNumber)

            ' Recipe properties
            info.AddValue("RecipeName", m_Name)

            ' Create the DB Fields array and set it 
            Dim lCount As Integer

            ' The count is written before the fields so the reader knows how many indexed fields
            ' to rebuild; an empty array writes 0 and no field keys.
            info.AddValue("DBFieldCount", m_DBFieldsArray.GetLength(0))

            For lCount = 0 To m_DBFieldsArray.GetLength(0) - 1
                ' Each field writes its keys under its index and an empty prefix, the same way the
                ' constructor reads them back.
                m_DBFieldsArray(lCount).GetObjectData(info, context, lCount, "")
            Next

            Dim lRecipeTypeInt As Integer = m_RecipeType
            info.AddValue("RecipeType", lRecipeTypeInt)
            info.AddValue("RecipeActive", m_RecipeActive)
            info.AddValue("UseTagValueToActivateRecipe", m_UseTagValueToActivateRecipe)
            info.AddValue("TagForActivateRecipe", m_TagForActivateRecipe)
            info.AddValue("TagForExecute", m_TagForExecute)

            Dim lDBProviderInt As Integer = m_DBProvider
            info.AddValue("DBProvider", lDBProviderInt)
            info.AddValue("DBServerName", m_DBServerName)
            info.AddValue("DatabaseName", m_DatabaseName)
            info.AddValue("TableName", m_TableName)

            info.AddValue("UseWinNTAuthentication", m_UseWinNTAuthentication)
            info.AddValue("DBUserName", m_DBUserName)
            ' The password is always stored encrypted. The constructor decrypts it for versions 6
            ' and above, which includes the 26 written here.
            Dim lSecEncrypt As New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
            Dim lEncrypted As String = lSecEncrypt.EncryptData(m_DBPassword)
            info.AddValue("DBPassword", lEncrypted)

            info.AddValue("UseTagValueForDBServerName", m_UseTagValueForDBServerName)
            info.AddValue("TagForDBServerName", m_TagForDBServerName)

            info.AddValue("UseTagValueForDatabaseName", m_UseTagValueForDatabaseName)
            info.AddValue("TagForDatabaseName", m_TagForDatabaseName)

            info.AddValue("UseTagValueForTableName", m_UseTagValueForTableName)
            info.AddValue("TagForTableName", m_TagForTableName)

            info.AddValue("QueryString", m_QueryString)
            info.AddValue("UseTagValueForQueryString", m_UseTagValueForQueryString)
            info.AddValue("TagForQueryString", m_TagForQueryString)

            info.AddValue("TagNameField", m_TagNameField)
            info.AddValue("TagValueField", m_TagValueField)

            Dim lExecutionTypeInt As Integer = m_ExecutionType
            info.AddValue("ExecutionType", lExecutionTypeInt)
            info.AddValue("ExecutionRate", m_ExecutionRate)
            info.AddValue("TimeOfDayToExecute", m_TimeOfDayToExecute)
            info.AddValue("UseTagValueForConfirmation", m_UseTagValueForConfirmation)
            info.AddValue("TagForConfirmation", m_TagForConfirmation)
            info.AddValue("Timeout", m_Timeout)

            info.AddValue("OEMCode", m_OEMCode)
            info.AddValue("UseTagValueForErrors", m_UseTagValueForErrors)
            info.AddValue("TagForErrors", m_TagForErrors)

            info.AddValue("FloatDeadband", m_FloatDeadband)
            info.AddValue("WriteAlwaysWithNoCheck", m_WriteAlwaysWithNoCheck)
            info.AddValue("KeepDBConnectionOpen", m_KeepDBConnectionOpen)

            info.AddValue("MongoDBPort", m_MongoDBPort)
            info.AddValue("CassandraPort", m_CassandraPort)
            info.AddValue("PostgreSQLPort", m_PostgreSQLPort)

            info.AddValue("SQLServerPort", m_SQLServerPort)
            info.AddValue("OraclePort", m_OraclePort)
            info.AddValue("mySQLPort", m_mySQLPort)
            info.AddValue("MariaDBPort", m_MariaDBPort)


            info.AddValue("InfluxDBPort", m_InfluxDBPort)

            info.AddValue("ConnectTimeout", m_ConnectTimeout)
            info.AddValue("UseStoredProcedure", m_UseStoredProcedure)

            ' The parameter count and the SPInputParameter prefix pair with the version 13 block
            ' of the constructor.
            info.AddValue("SPFieldCount", m_SPInputParametersArray.GetLength(0))

            For lCount = 0 To m_SPInputParametersArray.GetLength(0) - 1
                m_SPInputParametersArray(lCount).GetObjectData(info, context, lCount, "SPInputParameter")
            Next

            info.AddValue("OracleUseTNSNamesFile", m_OracleUseTNSNamesFile)
            info.AddValue("OracleTNSNamesFolder", m_OracleTNSNamesFolder)

            info.AddValue("Url", m_Url)
            info.AddValue("SecretKey", m_SecretKey)

            info.AddValue("AmazonRegion", m_AmazonRegion)
            info.AddValue("Cluster", m_Cluster)
            info.AddValue("AccessKey", m_AccessKey)

            info.AddValue("RedshiftPort", m_RedshiftPort)

            info.AddValue("SkipNullDBValues", m_SkipNullDBValues)
            info.AddValue("AllowDeleteWithoutOrderBy", m_AllowDeleteWithoutOrderBy)

            info.AddValue("MongoDBSrv", m_MongoDBSrv)

            info.AddValue("EnableSSL", m_EnableSSL)
            info.AddValue("SSLCertificate", m_SSLCertificate)
            info.AddValue("SSLKey", m_SSLKey)

            Dim lMySQLSSLMode As Integer = m_MySQLSSLMode
            info.AddValue("MySQLSSLMode", lMySQLSSLMode)

            info.AddValue("TrustServerCertificate", m_TrustServerCertificate)

            info.AddValue("CommandTimeout", m_CommandTimeout)

            Dim lVersion As Integer = m_InfluxDBVersion
            info.AddValue("InfluxDBVersion", lVersion)
            info.AddValue("InfluxDBUrl", m_InfluxDBUrl)
            info.AddValue("InfluxDBBucket", m_InfluxDBBucket)
            info.AddValue("InfluxDBOrg", m_InfluxDBOrg)
            info.AddValue("InfluxDBToken", m_InfluxDBToken)

            ' Same once-only recovery logging as the constructor, using flag and code 16.
            If m_SystemError16 Then
                m_SystemError16 = False
                LogSystemError(0, False, "Recipe", m_Name, "GetObjectData", 16, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' The exception is logged with code 16 and not rethrown, so info keeps only the keys
            ' added before the failure.
            m_SystemError16 = True
            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "GetObjectData", 16, "Main Exception: " + ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub

    ''' <summary>
    ''' Called by both constructors before anything else is set.
    ''' </summary>
    Private Sub Init()

        ' Generate the Recipe Initial GUID
        If RecipeConnInstanceGUID = "" Then
            ' A GUID is assigned only when none is set. VB treats Nothing as equal to an empty
            ' string, so an unset field gets one, and a repeated call keeps the existing GUID.
            RecipeConnInstanceGUID = Guid.NewGuid.ToString
        End If


    End Sub

#End Region

End Class
