' Holds a recipe's database-connection settings: provider, server, credentials, per-provider
' ports, table and query text, and the tags that can supply or receive those values. Each setter
' stores into the class's shared m_ fields and raises PropertyChanged, some only when the value
' actually changed. DBProvider and TableName both rebuild the derived table-name fields, so those
' fields reflect whichever of the two was set last. Three Friend functions read the same fields to
' report configuration review rows, tag references by direction, and the distinct tags bound to
' the recipe's DB fields. Each of the three swallows exceptions and returns whatever it had
' gathered.
Imports System.IO
Imports System.Runtime.Serialization

Partial Public Class ClassRecipe
    Implements ISerializable

    ''' <summary>
    ''' Returns review rows as string arrays. Each row added in this method is {severity, message,
    ''' property name}, with severity "error" or "warning". The generic checks come from
    ''' ConfigValidators.ValidateRecipeProps. The query-string tag checks below are appended to that
    ''' list.
    ''' </summary>
    Friend Function GetConfigReviewIssues() As List(Of String())
        ' The validator pulls property values through this lookup by key name rather than
        ' receiving the fields directly. Every value comes back as a string, so the validator
        ' needs no knowledge of the field types. A key that is not listed falls to Case Else and
        ' yields "", the same as an unset string property.
        Dim llResults As List(Of String()) = ConfigValidators.ValidateRecipeProps(Function(k As String)
                                                                                      Select Case k
                                                                                          Case "DatabaseName" : Return m_DatabaseName
                                                                                          Case "TableName" : Return m_TableName
                                                                                          Case "QueryString" : Return m_QueryString
                                                                                          ' Booleans are rendered as the literal strings
                                                                                          ' "True" and "False". The validator therefore
                                                                                          ' compares text, not Boolean values.
                                                                                          Case "UseTagValueForQueryString" : Return If(m_UseTagValueForQueryString, "True", "False")
                                                                                          Case "UseStoredProcedure" : Return If(m_UseStoredProcedure, "True", "False")
                                                                                          ' The provider enum is passed by its member name
                                                                                          ' from ToString, for example "SQLServer", not by its
                                                                                          ' numeric value.
                                                                                          Case "DBProvider" : Return m_DBProvider.ToString()
                                                                                          Case "DBServerName" : Return m_DBServerName
                                                                                          Case "UseWinNTAuthentication" : Return If(m_UseWinNTAuthentication, "True", "False")
                                                                                          Case "DBUserName" : Return m_DBUserName
                                                                                          Case "Cluster" : Return m_Cluster
                                                                                          Case "AccessKey" : Return m_AccessKey
                                                                                          Case "SecretKey" : Return m_SecretKey
                                                                                          Case "Url" : Return m_Url
                                                                                          Case "OracleUseTNSNamesFile" : Return If(m_OracleUseTNSNamesFile, "True", "False")
                                                                                          Case "OracleTNSNamesFolder" : Return m_OracleTNSNamesFolder
                                                                                          Case "SQLServerPort" : Return m_SQLServerPort.ToString()
                                                                                          Case "OraclePort" : Return m_OraclePort.ToString()
                                                                                          Case "mySQLPort" : Return m_mySQLPort.ToString()
                                                                                          Case "MariaDBPort" : Return m_MariaDBPort.ToString()
                                                                                          Case "PostgreSQLPort" : Return m_PostgreSQLPort.ToString()
                                                                                          Case "CassandraPort" : Return m_CassandraPort.ToString()
                                                                                          Case "MongoDBPort" : Return m_MongoDBPort.ToString()
                                                                                          Case "InfluxDBPort" : Return m_InfluxDBPort.ToString()
                                                                                          Case "InfluxDBVersion" : Return m_InfluxDBVersion.ToString()
                                                                                          Case "InfluxDBUrl" : Return m_InfluxDBUrl
                                                                                          Case "InfluxDBBucket" : Return m_InfluxDBBucket
                                                                                          Case "InfluxDBOrg" : Return m_InfluxDBOrg
                                                                                          ' Only the token's presence is exposed: an empty
                                                                                          ' token gives "" and any other token gives "***".
                                                                                          ' The validator can tell whether a token was entered
                                                                                          ' without ever seeing it.
                                                                                          Case "InfluxDBToken" : Return If(m_InfluxDBToken = "", "", "***")
                                                                                          ' Keys the validator asks for that are not matched
                                                                                          ' above, such as DBPassword, read as empty here.
                                                                                          Case Else : Return ""
                                                                                      End Select
                                                                                  End Function)

        ' A failure in the tag lookup or the checks is ignored. The rows already produced by the
        ' validator are still returned.
        Try
            ' The tag checks run only when the query is actually taken from a tag and a tag path
            ' is set. A missing tag (Nothing) adds no row at all.
            If m_UseTagValueForQueryString AndAlso Not String.IsNullOrEmpty(m_TagForQueryString) Then
                Dim tag As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(m_TagForQueryString, False, True)
                If tag IsNot Nothing Then
                    ' A non-text tag cannot carry SQL text, so this is reported as an "error". The
                    ' message includes the tag's actual data type name.
                    If tag.DataType <> ClassParameter.DataTypeTypes.TextString Then
                        llResults.Add({"error", $"The query-string tag ""{m_TagForQueryString}"" is a {tag.DataType.ToString}, but it must be a String tag to hold a SQL query.", "TagForQueryString"})
                    End If
                    If tag.ParameterSource = ClassParameter.ParameterSourceType.Value Then
                        ' ParameterSourceType.Value = 0 = "User entered value" — a query string from a static tag is a smell.
                        llResults.Add({"warning", $"The query-string tag ""{m_TagForQueryString}"" has no data source (its value is entered manually). A Calculation usually builds the query from a device value — e.g. ""Where Field_Name = "" & [TagName.Value].", "TagForQueryString"})
                    End If
                End If
            End If
        Catch

        End Try

        ' The list returned here is the one the validator created, with the tag rows appended to
        ' it.
        Return llResults

    End Function


    ' Tags the recipe reads ("in") or writes ("out"); stored-procedure input tags are listed "in".
    Friend Function GetConfigTagReferences() As List(Of String())
        ' Each row is {"in" or "out", role description, tag path}. The same tag path can appear in
        ' several rows if it fills several roles.
        Dim llResults As New List(Of String())
        Try
            ' This helper adds a row only when its enabling flag is on and the tag path is not
            ' blank. A tag path left over from a disabled option is therefore not reported.
            Dim addRead = Sub(flag As Boolean, tag As String, what As String)
                              If flag AndAlso Not String.IsNullOrWhiteSpace(tag) Then llResults.Add({"in", what, tag})
                          End Sub
            Dim addWrite = Sub(flag As Boolean, tag As String, what As String)
                               If flag AndAlso Not String.IsNullOrWhiteSpace(tag) Then llResults.Add({"out", what, tag})
                           End Sub

            addRead(m_UseTagValueToActivateRecipe, m_TagForActivateRecipe, "activate")
            ' The execute tag has no separate enable flag, so its condition is simply that the
            ' path is non-blank.
            addRead(Not String.IsNullOrWhiteSpace(m_TagForExecute), m_TagForExecute, "execute")
            addRead(m_UseTagValueForDBServerName, m_TagForDBServerName, "DB server name")
            addRead(m_UseTagValueForDatabaseName, m_TagForDatabaseName, "database name")
            addRead(m_UseTagValueForTableName, m_TagForTableName, "table name")
            addRead(m_UseTagValueForQueryString, m_TagForQueryString, "query string")
            ' The confirmation and error tags are written by the recipe, so they are listed as
            ' "out".
            addWrite(m_UseTagValueForConfirmation, m_TagForConfirmation, "confirmation")
            addWrite(m_UseTagValueForErrors, m_TagForErrors, "errors")

            ' Stored-procedure input tags count only while UseStoredProcedure is on. Nothing
            ' entries, and fields with no Tags array, are skipped.
            If m_UseStoredProcedure AndAlso m_SPInputParametersArray IsNot Nothing Then
                For Each p As ClassDBField In m_SPInputParametersArray
                    If p IsNot Nothing AndAlso p.Tags IsNot Nothing Then
                        For Each t As String In p.Tags
                            If Not String.IsNullOrWhiteSpace(t) Then llResults.Add({"in", "stored-procedure input", t})
                        Next
                    End If
                Next
            End If
        Catch
        End Try
        ' If an exception occurs partway, the rows added before it are still returned.
        Return llResults
    End Function

    ''' <summary>
    ''' Collects the tag paths bound to the entries of m_DBFieldsArray, in order of first appearance
    ''' and without duplicates. For example, fields with tags {"A","B"} and {"B",""} give {"A","B"}.
    ''' A Nothing array, Nothing fields and Nothing tag lists all yield an empty result rather than
    ''' an error.
    ''' </summary>
    Friend Function GetReferencedTags() As String()
        Dim llFound As New List(Of String)
        Try
            If m_DBFieldsArray IsNot Nothing Then
                For Each ldbFiled As ClassDBField In m_DBFieldsArray
                    If ldbFiled Is Nothing Then Continue For
                    Dim t As String() = ldbFiled.Tags
                    If t Is Nothing Then Continue For
                    For Each tagPath As String In t
                        ' Duplicates are removed with a linear Contains on the list, so the cost
                        ' grows with the square of the number of distinct tags. The comparison is
                        ' case-sensitive, so "A" and "a" are both kept.
                        If Not String.IsNullOrEmpty(tagPath) AndAlso Not llFound.Contains(tagPath) Then llFound.Add(tagPath)
                    Next
                Next
            End If
        Catch
        End Try
        ' Always returns an array, empty when no tags were found or when an exception occurred
        ' before any were added.
        Return llFound.ToArray()
    End Function


#Region "Constructor"
#End Region 'Constructor

#Region "Properties"

    ''' <summary>
    ''' A non-blank value here makes GetConfigTagReferences list this tag as an "execute" input,
    ''' with no separate enable flag.
    ''' </summary>
    Public Property TagForExecute As String
        Get
            Return m_TagForExecute
        End Get
        Set(Value As String)
            m_TagForExecute = Value
            PropertyChanged("TagForExecute")
        End Set
    End Property

    ''' <summary>
    ''' Setting the provider also sets m_DataLogProviderType, which the table-name cleaning below
    ''' reads. It then recomputes every derived table-name field from m_TableName. The order
    ''' matters: the provider must be stored before the names are cleaned.
    ''' </summary>
    Public Property DBProvider As DBProviderTypes
        Get
            Return m_DBProvider
        End Get
        Set(Value As DBProviderTypes)
            m_DBProvider = Value
            ' Each listed provider maps to the same value. A provider not listed here leaves
            ' m_DataLogProviderType at its previous value, and the cleaning then uses that older
            ' type.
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
            ' Oracle keeps the table name exactly as entered. Every other provider gets the name
            ' produced by CleanDBFieldName for the current data-log provider type.
            If m_DBProvider = DBProviderTypes.Oracle Then
                m_TableNameComplete = m_TableName
            Else
                m_TableNameComplete = OASDataLog.CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            End If
            m_TableNameClean = OASDataLog.CleanLoggingGroupName(m_TableName)

            ' The schema defaults to "dbo", and the short name defaults to the whole cleaned name.
            ' These defaults hold unless a SQL Server name with a schema prefix overrides them
            ' below.
            m_TableCleanSchema = "dbo"
            m_TableCleanShortName = m_TableNameClean

            ' For the SQL Server providers only, a cleaned name such as "sales.Orders" is split at
            ' its first dot into schema "sales" and short name "Orders". Any further dots stay in
            ' the short name.
            If (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) AndAlso m_TableNameClean.Contains(".") Then
                Dim lIndex As Integer = m_TableNameClean.IndexOf(".")
                ' A dot at index 0, as in ".Orders", is not treated as a schema separator. The
                ' defaults "dbo" and ".Orders" are kept.
                If lIndex > 0 Then
                    m_TableCleanSchema = m_TableNameClean.Remove(lIndex)
                    m_TableCleanShortName = m_TableNameClean.Remove(0, lIndex + 1)
                End If
            End If

            ' For non-SQL-Server providers, the final name equals the complete name unchanged.
            m_TableNameCompleteFinal = m_TableNameComplete
            If m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                ' Only the inner dots are rewritten. The outer brackets are not added here, so any
                ' code using this field must wrap it in "[" and "]" to form a valid identifier.
                m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                m_TableNameCompleteFinal = m_TableNameComplete
                ' generates "dbo].[Logging"
            End If

            PropertyChanged("DBProvider")
        End Set
    End Property

    Public Property DBServerName As String
        Get
            Return m_DBServerName
        End Get
        Set(Value As String)
            m_DBServerName = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    ''' <summary>
    ''' This setter, and the similar connection setters below it, report the change under the name
    ''' "DBServerName" rather than under their own property name.
    ''' </summary>
    Public Property Url As String
        Get
            Return m_Url
        End Get
        Set(Value As String)
            m_Url = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property SecretKey As String
        Get
            Return m_SecretKey
        End Get
        Set(Value As String)
            m_SecretKey = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property EnableSSL As Boolean
        Get
            Return m_EnableSSL
        End Get
        Set(Value As Boolean)
            m_EnableSSL = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property SSLCertificate As String
        Get
            Return m_SSLCertificate
        End Get
        Set(Value As String)
            m_SSLCertificate = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property SSLKey As String
        Get
            Return m_SSLKey
        End Get
        Set(Value As String)
            m_SSLKey = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property AmazonRegion As String
        Get
            Return m_AmazonRegion
        End Get
        Set(Value As String)
            m_AmazonRegion = Value
            PropertyChanged("DBServerName")
        End Set
    End Property


    Public Property MongoDBSrv As Boolean
        Get
            Return m_MongoDBSrv
        End Get
        Set(Value As Boolean)
            m_MongoDBSrv = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property Cluster As String
        Get
            Return m_Cluster
        End Get
        Set(Value As String)
            m_Cluster = Value
            PropertyChanged("DBServerName")
        End Set
    End Property

    Public Property AccessKey As String
        Get
            Return m_AccessKey
        End Get
        Set(Value As String)
            m_AccessKey = Value
            PropertyChanged("DBServerName")
        End Set
    End Property


    Public Property DatabaseName As String
        Get
            Return m_DatabaseName
        End Get
        Set(Value As String)
            m_DatabaseName = Value
            PropertyChanged("DatabaseName")
        End Set
    End Property

    ''' <summary>
    ''' This setter repeats the derivation done in the DBProvider setter but reuses the existing
    ''' m_DataLogProviderType. Setting the provider again afterwards recomputes every derived name.
    ''' </summary>
    Public Property TableName As String
        Get
            Return m_TableName
        End Get
        Set(Value As String)
            m_TableName = Value
            ' The Oracle exemption depends on the provider already set. If the table name is set
            ' first, the wrong branch can apply until DBProvider is assigned.
            If m_DBProvider = DBProviderTypes.Oracle Then
                m_TableNameComplete = m_TableName
            Else
                m_TableNameComplete = OASDataLog.CleanDBFieldName(m_TableName, True, m_DataLogProviderType, True, False, ModuleCommon.CleanDBFieldTypes.Complete)
            End If
            m_TableNameClean = OASDataLog.CleanLoggingGroupName(m_TableName)

            m_TableCleanSchema = "dbo"
            m_TableCleanShortName = m_TableNameClean

            If (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) AndAlso m_TableNameClean.Contains(".") Then
                Dim lIndex As Integer = m_TableNameClean.IndexOf(".")
                If lIndex > 0 Then
                    m_TableCleanSchema = m_TableNameClean.Remove(lIndex)
                    m_TableCleanShortName = m_TableNameClean.Remove(0, lIndex + 1)
                End If
            End If
            m_TableNameCompleteFinal = m_TableNameComplete
            If m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                m_TableNameComplete = m_TableNameComplete.Replace(".", "].[")
                m_TableNameCompleteFinal = m_TableNameComplete
            End If
            PropertyChanged("TableName")
        End Set
    End Property

    ''' <summary>
    ''' Port setters raise a notification only when the value differs from the stored one, and they
    ''' report it under the name "TableName". Assigning the same port again is silent.
    ''' </summary>
    Public Property MongoDBPort As Integer
        Get
            Return m_MongoDBPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_MongoDBPort <> Value Then llUpdateConnectionString = True
            m_MongoDBPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property


    Public Property CassandraPort As Integer
        Get
            Return m_CassandraPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_CassandraPort <> Value Then llUpdateConnectionString = True
            m_CassandraPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    Public Property PostgreSQLPort As Integer
        Get
            Return m_PostgreSQLPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_PostgreSQLPort <> Value Then llUpdateConnectionString = True
            m_PostgreSQLPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property


    Public Property SQLServerPort As Integer
        Get
            Return m_SQLServerPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_SQLServerPort <> Value Then llUpdateConnectionString = True
            m_SQLServerPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property


    Public Property OraclePort As Integer
        Get
            Return m_OraclePort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_OraclePort <> Value Then llUpdateConnectionString = True
            m_OraclePort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    ''' <summary>
    ''' Toggling the TNS-names option notifies under "TableName", but only when the flag actually
    ''' changes.
    ''' </summary>
    Public Property OracleUseTNSNamesFile As Boolean
        Get
            Return m_OracleUseTNSNamesFile
        End Get
        Set(Value As Boolean)
            Dim llUpdateConnectionString As Boolean = False
            If m_OracleUseTNSNamesFile <> Value Then llUpdateConnectionString = True
            m_OracleUseTNSNamesFile = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    ''' <summary>
    ''' The stored folder is normalised so that it names a directory, not the file itself. For
    ''' example, "C:\ora\admin\" and "C:\ora\admin\tnsnames.ora" both become "C:\ora\admin".
    ''' </summary>
    Public Property OracleTNSNamesFolder As String
        Get
            Return m_OracleTNSNamesFolder
        End Get
        Set(Value As String)
            ' Remove trailing "\"
            If Value.EndsWith(Path.DirectorySeparatorChar) Then
                ' Only one trailing separator is removed, so "C:\ora\\" keeps one backslash.
                Value = Value.Remove(Value.Length - 1, 1)
            End If
            ' The file-name match is case-insensitive because it tests the lowercased value. The
            ' removal of 13 characters takes off the separator plus "tnsnames.ora" (1 + 12
            ' characters).
            If Value.ToLower.EndsWith(Path.DirectorySeparatorChar & "tnsnames.ora") Then
                Value = Value.Remove(Value.Length - 13)
            End If

            ' The change test runs after normalisation. Re-entering the same folder with a
            ' trailing separator or the file name therefore raises no notification.
            Dim llUpdateConnectionString As Boolean = False
            If m_OracleTNSNamesFolder <> Value Then llUpdateConnectionString = True
            m_OracleTNSNamesFolder = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    Public Property mySQLPort As Integer
        Get
            Return m_mySQLPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_mySQLPort <> Value Then llUpdateConnectionString = True
            m_mySQLPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    Public Property MariaDBPort As Integer
        Get
            Return m_MariaDBPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_MariaDBPort <> Value Then llUpdateConnectionString = True
            m_MariaDBPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property


    Public Property InfluxDBPort As Integer
        Get
            Return m_InfluxDBPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_InfluxDBPort <> Value Then llUpdateConnectionString = True
            m_InfluxDBPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    Public Property RedshiftPort As Integer
        Get
            Return m_RedshiftPort
        End Get
        Set(Value As Integer)
            Dim llUpdateConnectionString As Boolean = False
            If m_RedshiftPort <> Value Then llUpdateConnectionString = True
            m_RedshiftPort = Value
            If llUpdateConnectionString Then PropertyChanged("TableName")
        End Set
    End Property

    Public Property UseWinNTAuthentication As Boolean
        Get
            Return m_UseWinNTAuthentication
        End Get
        Set(Value As Boolean)
            m_UseWinNTAuthentication = Value
            PropertyChanged("UseWinNTAuthentication")
        End Set
    End Property

    Public Property TrustServerCertificate As Boolean
        Get
            Return m_TrustServerCertificate
        End Get
        Set(Value As Boolean)
            m_TrustServerCertificate = Value
            PropertyChanged("TrustServerCertificate")
        End Set
    End Property


    ''' <summary>
    ''' The SSL mode is always stored. A notification is raised only when the value changed and the
    ''' current provider is mySQL; under any other provider the change is silent.
    ''' </summary>
    Public Property MySQLSSLMode As ClassOASProperties.MySQLSSLModes
        Get
            Return m_MySQLSSLMode
        End Get
        Set(Value As ClassOASProperties.MySQLSSLModes)
            Dim llUpdateConnectionString As Boolean = False
            If m_MySQLSSLMode <> Value Then llUpdateConnectionString = True
            m_MySQLSSLMode = Value
            If llUpdateConnectionString AndAlso m_DBProvider = DBProviderTypes.mySQL Then PropertyChanged("MySQLSSLMode")
        End Set
    End Property

    ''' <summary>
    ''' The connect and command timeouts report their changes under "UseWinNTAuthentication".
    ''' </summary>
    Public Property ConnectTimeout As Integer
        Get
            Return m_ConnectTimeout
        End Get
        Set(Value As Integer)
            m_ConnectTimeout = Value
            PropertyChanged("UseWinNTAuthentication")
        End Set
    End Property

    Public Property CommandTimeout As Integer
        Get
            Return m_CommandTimeout
        End Get
        Set(Value As Integer)
            m_CommandTimeout = Value
            ' Values below 2, including 0 and negative numbers, are raised to 2. A command timeout
            ' therefore never reaches 0.
            If m_CommandTimeout < 2 Then m_CommandTimeout = 2
            PropertyChanged("UseWinNTAuthentication")
        End Set
    End Property

    ''' <summary>
    ''' The InfluxDB settings store and notify only on an actual change. Assigning the current value
    ''' is silent.
    ''' </summary>
    Public Property InfluxDBVersion As ClassOASProperties.VersionTypes
        Get
            Return m_InfluxDBVersion
        End Get
        Set(value As ClassOASProperties.VersionTypes)
            If m_InfluxDBVersion <> value Then
                m_InfluxDBVersion = value
                PropertyChanged("InfluxDBVersion")
            End If
        End Set
    End Property

    Public Property InfluxDBUrl As String
        Get
            Return m_InfluxDBUrl
        End Get
        Set(value As String)
            If m_InfluxDBUrl <> value Then
                m_InfluxDBUrl = value
                PropertyChanged("InfluxDBUrl")
            End If
        End Set
    End Property

    Public Property InfluxDBBucket As String
        Get
            Return m_InfluxDBBucket
        End Get
        Set(value As String)
            If m_InfluxDBBucket <> value Then
                m_InfluxDBBucket = value
                PropertyChanged("InfluxDBBucket")
            End If
        End Set
    End Property

    Public Property InfluxDBOrg As String
        Get
            Return m_InfluxDBOrg
        End Get
        Set(value As String)
            If m_InfluxDBOrg <> value Then
                m_InfluxDBOrg = value
                PropertyChanged("InfluxDBOrg")
            End If
        End Set
    End Property

    Public Property InfluxDBToken As String
        Get
            Return m_InfluxDBToken
        End Get
        Set(value As String)
            ' The token is stored in plain form. Only GetConfigReviewIssues masks it, as "***".
            If m_InfluxDBToken <> value Then
                m_InfluxDBToken = value
                PropertyChanged("InfluxDBToken")
            End If
        End Set
    End Property

    Public Property DBUserName As String
        Get
            Return m_DBUserName
        End Get
        Set(Value As String)
            m_DBUserName = Value
            PropertyChanged("DBUserName")
        End Set
    End Property

    Public Property DBPassword As String
        Get
            Return m_DBPassword
        End Get
        Set(Value As String)
            m_DBPassword = Value
            PropertyChanged("DBPassword")
        End Set
    End Property

    ''' <summary>
    ''' The UseTagValueFor flags and their TagFor paths work in pairs. GetConfigTagReferences
    ''' reports a tag path only while its flag is on.
    ''' </summary>
    Public Property UseTagValueForDBServerName As Boolean
        Get
            Return m_UseTagValueForDBServerName
        End Get
        Set(Value As Boolean)
            m_UseTagValueForDBServerName = Value
            PropertyChanged("UseTagValueForDBServerName")
        End Set
    End Property

    Public Property TagForDBServerName As String
        Get
            Return m_TagForDBServerName
        End Get
        Set(Value As String)
            m_TagForDBServerName = Value
            PropertyChanged("TagForDBServerName")
        End Set
    End Property

    Public Property UseTagValueForDatabaseName As Boolean
        Get
            Return m_UseTagValueForDatabaseName
        End Get
        Set(Value As Boolean)
            m_UseTagValueForDatabaseName = Value
            PropertyChanged("UseTagValueForDatabaseName")
        End Set
    End Property

    Public Property TagForDatabaseName As String
        Get
            Return m_TagForDatabaseName
        End Get
        Set(Value As String)
            m_TagForDatabaseName = Value
            PropertyChanged("TagForDatabaseName")
        End Set
    End Property

    Public Property UseTagValueForTableName As Boolean
        Get
            Return m_UseTagValueForTableName
        End Get
        Set(Value As Boolean)
            m_UseTagValueForTableName = Value
            PropertyChanged("UseTagValueForTableName")
        End Set
    End Property

    Public Property TagForTableName As String
        Get
            Return m_TagForTableName
        End Get
        Set(Value As String)
            m_TagForTableName = Value
            PropertyChanged("TagForTableName")
        End Set
    End Property


    ''' <summary>
    ''' The effective query, m_QueryStringToUse, follows the typed text only when no tag supplies
    ''' it. That happens when the tag option is off or the tag path is empty.
    ''' </summary>
    Public Property QueryString As String
        Get
            Return m_QueryString
        End Get
        Set(Value As String)
            m_QueryString = Value
            ' This uses Or, not OrElse, so both sides are evaluated. With the tag option on and a
            ' tag path set, neither m_QueryStringToUse nor m_QueryStringReady is changed here.
            If Not m_UseTagValueForQueryString Or m_TagForQueryString = "" Then
                m_QueryStringToUse = Value
                m_QueryStringReady = True
            End If
            PropertyChanged("QueryString")
        End Set
    End Property


    ''' <summary>
    ''' Turning the tag option off falls back to the typed query and marks it ready. Turning it on
    ''' leaves the current effective query as it is.
    ''' </summary>
    Public Property UseTagValueForQueryString As Boolean
        Get
            Return m_UseTagValueForQueryString
        End Get
        Set(Value As Boolean)
            m_UseTagValueForQueryString = Value
            ' The fallback reads m_QueryString as it stands. If QueryString is assigned later, its
            ' own setter keeps the two in step.
            If Not m_UseTagValueForQueryString Then
                m_QueryStringToUse = m_QueryString
                m_QueryStringReady = True
            End If
            PropertyChanged("UseTagValueForQueryString")
        End Set
    End Property

    ''' <summary>
    ''' Clearing the tag path with "" has the same effect as turning the tag option off: the typed
    ''' query becomes the effective one.
    ''' </summary>
    Public Property TagForQueryString As String
        Get
            Return m_TagForQueryString
        End Get
        Set(Value As String)
            m_TagForQueryString = Value
            ' A non-empty path leaves the effective query unchanged. Assigning Nothing also
            ' matches here, because in VB an = comparison treats Nothing as equal to "".
            If m_TagForQueryString = "" Then
                m_QueryStringToUse = m_QueryString
                m_QueryStringReady = True
            End If
            PropertyChanged("TagForQueryString")
        End Set
    End Property

    Public Property TagNameField As String
        Get
            Return m_TagNameField
        End Get
        Set(Value As String)
            m_TagNameField = Value
            PropertyChanged("TagNameField")
        End Set
    End Property

    Public Property TagValueField As String
        Get
            Return m_TagValueField
        End Get
        Set(Value As String)
            m_TagValueField = Value
            PropertyChanged("TagValueField")
        End Set
    End Property

    Public Property ExecutionType As ExecutionTypes
        Get
            Return m_ExecutionType
        End Get
        Set(value As ExecutionTypes)
            m_ExecutionType = value
            PropertyChanged("ExecutionType")
        End Set
    End Property

    ''' <summary>
    ''' The execution rate has a floor of 0.1, so a zero or negative rate is stored as 0.1.
    ''' </summary>
    Public Property ExecutionRate As Double
        Get
            Return m_ExecutionRate
        End Get
        Set(value As Double)
            If value < 0.1 Then value = 0.1
            m_ExecutionRate = value
            PropertyChanged("ExecutionRate")
        End Set
    End Property

    Public Property TimeOfDayToExecute As TimeSpan
        Get
            Return m_TimeOfDayToExecute
        End Get
        Set(value As TimeSpan)
            m_TimeOfDayToExecute = value
            PropertyChanged("TimeOfDayToExecute")
        End Set
    End Property


    Public Property UseTagValueForConfirmation As Boolean
        Get
            Return m_UseTagValueForConfirmation
        End Get
        Set(Value As Boolean)
            m_UseTagValueForConfirmation = Value
            PropertyChanged("UseTagValueForConfirmation")
        End Set
    End Property

    Public Property TagForConfirmation As String
        Get
            Return m_TagForConfirmation
        End Get
        Set(Value As String)
            m_TagForConfirmation = Value
            PropertyChanged("TagForConfirmation")
        End Set
    End Property

    Public Property UseTagValueForErrors As Boolean
        Get
            Return m_UseTagValueForErrors
        End Get
        Set(Value As Boolean)
            m_UseTagValueForErrors = Value
            PropertyChanged("UseTagValueForErrors")
        End Set
    End Property

    Public Property TagForErrors As String
        Get
            Return m_TagForErrors
        End Get
        Set(Value As String)
            m_TagForErrors = Value
            PropertyChanged("TagForErrors")
        End Set
    End Property


    ''' <summary>
    ''' The recipe timeout has a floor of 2. For example, 0.5 is stored as 2, while 2.5 is kept as
    ''' it is.
    ''' </summary>
    Public Property Timeout As Double
        Get
            Return m_Timeout
        End Get
        Set(Value As Double)
            If Value < 2 Then Value = 2
            m_Timeout = Value
            PropertyChanged("Timeout")
        End Set
    End Property

#End Region 'Properties

End Class
