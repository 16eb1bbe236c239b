' Looks up a recipe by name and returns one of its settings, picked by a parameter name, packed
' into a two-element status/value array. The recipe lookup and the property read each have their
' own handler, so a failure can be reported as a missing recipe, an unknown parameter or a read
' failure. Enum-typed settings come back as their text names, and the two field collections come
' back as a flat header-plus-columns array. Every path, including a trailing catch-all, returns
' the array instead of throwing, so callers must check element 0 before using element 1.
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports PccU.Cryptography.Padding
Imports System.Security.Cryptography.Pkcs
Imports System.IO.Ports
Imports System.Math
Imports System.Threading
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports SparkplugBLibrary.SparkplugB
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.ComponentModel.TypeConverter
Imports ToolboxVB
Imports Microsoft.Win32
Imports System.Windows.Documents
Imports RJCP.IO.Ports
Imports Newtonsoft.Json.Linq
Imports ProtoBuf

Partial Friend Class OASRecipes

    ''' <summary>
    ''' Returns o where o(0) is "Success" or "Error". On success o(1) holds the value, which may
    ''' itself be Nothing; on error it holds a message.
    ''' </summary>
    Private Shared Function localGetRecipe_Parameter_ValueProcess(ParameterType As String, RecipeName As String) As Object()
        ' New Object(1) allocates indices 0 and 1, so the result always has exactly two slots.
        Dim o() As Object = New Object(1) {}

        Try

            'Get the recipe object
            Dim R As ClassRecipe
            ' Any exception from GetRecipe is reported as a nonexistent recipe. If GetRecipe
            ' returns Nothing without throwing, the first R member access below throws instead and
            ' falls to the parameter-level handler at 243.
            Try
                R = Recipes.GetRecipe(RecipeName)
            Catch ex As Exception
                ' Logging is conditional on OASLogs.m_LogErrors, but the error array is returned
                ' either way.
                If OASLogs.m_LogErrors Then OASLogs.LogError($"GetRecipe_Parameter_Value: Recipe does not exist ParameterType: {ParameterType} RecipeName: {RecipeName} Exception: {ex.Message}")
                o(0) = "Error"
                o(1) = "Cannot Obtain Recipe Parameter, Recipe does not exist"
                Return o
            End Try

            ' Starts as Nothing, so an enum case that matches none of its Case lines (including
            ' MySQLSSLMode, which has no Case Else) still reports "Success" with a Nothing value.
            Dim Value As Object = Nothing
            Try
                ' Matching is exact and case-sensitive on the string. Any name not listed reaches
                ' Case Else and returns an error without logging.
                Select Case ParameterType
                    Case "Name"
                        Value = R.Name
                    Case "DBFields"
                        ' With n = DBFields.GetLength(0), the upper bound 3n+1 gives 3n+2 slots:
                        ' two header slots, then three columns of n. For n = 2 there are 8 slots:
                        ' names at 2–3, tags at 4–5, data types at 6–7. For n = 0 only the header
                        ' [2, 0] remains. If DBFields is Nothing, GetLength throws and is handled
                        ' at 243.
                        Dim List(R.DBFields.GetLength(0) * 3 - 1 + 2) As Object
                        ' Slot 0 is the constant 2 and slot 1 the row count n, so a reader can
                        ' locate each column at offsets 2, n+2 and 2n+2.
                        List(0) = 2
                        List(1) = R.DBFields.GetLength(0)
                        Dim i As Integer = 0
                        ' i is the row index. Each field writes one entry into each of the three
                        ' column blocks, so the blocks stay aligned by row.
                        For Each dbf As ClassDBField In R.DBFields
                            List(i + 2) = dbf.DBFieldName
                            List(i + R.DBFields.GetLength(0) + 2) = dbf.Tags
                            List(i + R.DBFields.GetLength(0) * 2 + 2) = dbf.DataType
                            i += 1
                        Next
                        Value = List
                    Case "SPInputParameters"
                        ' Same column layout as DBFields, built from SPInputParameters. Callers
                        ' can decode both with one routine.
                        Dim List(R.SPInputParameters.GetLength(0) * 3 - 1 + 2) As Object
                        List(0) = 2
                        List(1) = R.SPInputParameters.GetLength(0)
                        Dim i As Integer = 0
                        For Each dbf As ClassDBField In R.SPInputParameters
                            List(i + 2) = dbf.DBFieldName
                            List(i + R.SPInputParameters.GetLength(0) + 2) = dbf.Tags
                            List(i + R.SPInputParameters.GetLength(0) * 2 + 2) = dbf.DataType
                            i += 1
                        Next
                        Value = List
                    Case "RecipeType"
                        ' Enum values are returned as text names. QueuedMultipleRecord maps to the
                        ' plural "QueuedMultipleRecords", so callers must compare against that
                        ' spelling.
                        Select Case R.RecipeType
                            Case RecipeTypes.MultipleRecords : Value = "MultipleRecords"
                            Case RecipeTypes.Queued : Value = "Queued"
                            Case RecipeTypes.SingleRecord : Value = "SingleRecord"
                            Case RecipeTypes.OEM : Value = "OEM"
                            Case RecipeTypes.QueuedMultipleRecord : Value = "QueuedMultipleRecords"
                            ' An unlisted enum value yields Nothing, which is still returned with
                            ' "Success" rather than as an error.
                            Case Else : Value = Nothing
                        End Select
                    Case "RecipeActive"
                        Value = R.RecipeActive
                    Case "UseTagValueToActivateRecipe"
                        Value = R.UseTagValueToActivateRecipe
                    Case "TagForActivateRecipe"
                        Value = R.TagForActivateRecipe
                    Case "TagForExecute"
                        Value = R.TagForExecute
                    Case "DBProvider"
                        ' Each known provider maps to a string identical to its member name. A
                        ' provider value outside this list gives Nothing with "Success".
                        Select Case R.DBProvider
                            Case DBProviderTypes.MSAccess : Value = "MSAccess"
                            Case DBProviderTypes.ODBC : Value = "ODBC"
                            Case DBProviderTypes.SQLServerDesktop_MDSE : Value = "SQLServerDesktop_MDSE"
                            Case DBProviderTypes.SQLServer : Value = "SQLServer"
                            Case DBProviderTypes.Oracle : Value = "Oracle"
                            Case DBProviderTypes.mySQL : Value = "mySQL"
                            Case DBProviderTypes.MongoDB : Value = "MongoDB"
                            Case DBProviderTypes.Cassandra : Value = "Cassandra"
                            Case DBProviderTypes.PostgreSQL : Value = "PostgreSQL"
                            Case DBProviderTypes.MariaDB : Value = "MariaDB"
                            Case DBProviderTypes.SQLite : Value = "SQLite"
                            Case DBProviderTypes.InfluxDB : Value = "InfluxDB"
                            Case DBProviderTypes.Redshift : Value = "Redshift"
                            Case DBProviderTypes.Firebase : Value = "Firebase"
                            Case Else : Value = Nothing
                        End Select
                    Case "DBServerName"
                        Value = R.DBServerName
                    Case "DatabaseName"
                        Value = R.DatabaseName
                    Case "TableName"
                        Value = R.TableName
                    Case "UseWinNTAuthentication"
                        Value = R.UseWinNTAuthentication
                    Case "TrustServerCertificate"
                        Value = R.TrustServerCertificate
                    Case "MySQLSSLMode"
                        ' Only None, Preferred and Required are mapped. Any other mode leaves
                        ' Value at its initial Nothing.
                        Select Case R.MySQLSSLMode
                            Case ClassOASProperties.MySQLSSLModes.None : Value = "None"
                            Case ClassOASProperties.MySQLSSLModes.Preferred : Value = "Preferred"
                            Case ClassOASProperties.MySQLSSLModes.Required : Value = "Required"
                        End Select
                    Case "ConnectTimeout"
                        Value = R.ConnectTimeout
                    Case "CommandTimeout"
                        Value = R.CommandTimeout
                    Case "InfluxDBVersion"
                        ' Returned via ToString, so callers get text rather than the underlying
                        ' version value.
                        Value = R.InfluxDBVersion.ToString
                    Case "InfluxDBUrl"
                        Value = R.InfluxDBUrl
                    Case "InfluxDBBucket"
                        Value = R.InfluxDBBucket
                    Case "InfluxDBOrg"
                        Value = R.InfluxDBOrg
                    Case "InfluxDBToken"
                        Value = R.InfluxDBToken
                    Case "DBUserName"
                        Value = R.DBUserName
                    Case "DBPassword"
                        Value = R.DBPassword
                    Case "UseTagValueForDBServerName"
                        Value = R.UseTagValueForDBServerName
                    Case "TagForDBServerName"
                        Value = R.TagForDBServerName
                    Case "UseTagValueForDatabaseName"
                        Value = R.UseTagValueForDatabaseName
                    Case "TagForDatabaseName"
                        Value = R.TagForDatabaseName
                    Case "UseTagValueForTableName"
                        Value = R.UseTagValueForTableName
                    Case "TagForTableName"
                        Value = R.TagForTableName
                    Case "QueryString"
                        Value = R.QueryString
                    Case "UseTagValueForQueryString"
                        Value = R.UseTagValueForQueryString
                    Case "TagForQueryString"
                        Value = R.TagForQueryString
                    Case "TagNameField"
                        Value = R.TagNameField
                    Case "TagValueField"
                        Value = R.TagValueField
                    Case "ExecutionType"
                        ' Execution types are converted to text names the same way as RecipeType.
                        ' An unmapped value returns Nothing.
                        Select Case R.ExecutionType
                            Case ClassRecipe.ExecutionTypes.Continuous : Value = "Continuous"
                            Case ClassRecipe.ExecutionTypes.EventDriven : Value = "EventDriven"
                            Case ClassRecipe.ExecutionTypes.SpecificTimeOfDay : Value = "SpecificTimeOfDay"
                            Case Else : Value = Nothing
                        End Select
                    Case "ExecutionRate"
                        Value = R.ExecutionRate
                    Case "TimeOfDayToExecute"
                        ' Returned with whatever type TimeOfDayToExecute has on ClassRecipe. No
                        ' conversion is done here, unlike the enum-backed settings.
                        Value = R.TimeOfDayToExecute
                    Case "UseTagValueForConfirmation"
                        Value = R.UseTagValueForConfirmation
                    Case "TagForConfirmation"
                        Value = R.TagForConfirmation
                    Case "Timeout"
                        Value = R.Timeout
                    Case "OEMCode"
                        Value = R.OEMCode
                    Case "UseTagValueForErrors"
                        Value = R.UseTagValueForErrors
                    Case "TagForErrors"
                        Value = R.TagForErrors
                    Case "FloatDeadband"
                        Value = R.FloatDeadband
                    Case "WriteAlwaysWithNoCheck"
                        Value = R.WriteAlwaysWithNoCheck
                    Case "AllowDeleteWithoutOrderBy"
                        Value = R.AllowDeleteWithoutOrderBy
                    Case "SkipNullDBValues"
                        Value = R.SkipNullDBValues
                    Case "KeepDBConnectionOpen"
                        Value = R.KeepDBConnectionOpen
                    Case "MongoDBPort"
                        Value = R.MongoDBPort
                    Case "CassandraPort"
                        Value = R.CassandraPort
                    Case "PostgreSQLPort"
                        Value = R.PostgreSQLPort
                    Case "SQLServerPort"
                        Value = R.SQLServerPort
                    Case "OraclePort"
                        Value = R.OraclePort
                    Case "OracleUseTNSNamesFile"
                        Value = R.OracleUseTNSNamesFile
                    Case "OracleTNSNamesFolder"
                        Value = R.OracleTNSNamesFolder
                    Case "mySQLPort"
                        Value = R.mySQLPort
                    Case "MariaDBPort"
                        Value = R.MariaDBPort
                    Case "InfluxDBPort"
                        Value = R.InfluxDBPort
                    Case "RedshiftPort"
                        Value = R.RedshiftPort
                    Case "UseStoredProcedure"
                        Value = R.UseStoredProcedure
                    Case "Url"
                        Value = R.Url
                    Case "SecretKey"
                        Value = R.SecretKey
                    Case "AmazonRegion"
                        Value = R.AmazonRegion
                    Case "Cluster"
                        Value = R.Cluster
                    Case "AccessKey"
                        Value = R.AccessKey
                    Case "EnableSSL"
                        Value = R.EnableSSL
                    Case "SSLCertificate"
                        Value = R.SSLCertificate
                    Case "SSLKey"
                        Value = R.SSLKey
                    Case "MongoDBSrv"
                        Value = R.MongoDBSrv
                    ' Returning from inside the Select skips the success assignment at 249, so an
                    ' unknown name never reaches it.
                    Case Else
                        o(0) = "Error"
                        o(1) = "Cannot Obtain Recipe Parameter, Parameter does not exist"
                        Return o
                End Select
            Catch ex As Exception
                ' Catches any failure while reading the chosen property, including a Nothing
                ' recipe or a Nothing field collection. The exception text is appended to the
                ' message after a line break.
                If OASLogs.m_LogErrors Then OASLogs.LogError($"GetRecipe_Parameter_Value: ParameterType: {ParameterType} RecipeName: {RecipeName} Exception: {ex.Message}")
                o(0) = "Error"
                o(1) = $"Cannot Obtain Recipe Parameter{vbCrLf}Exception: {ex.Message}"
                Return o
            End Try

            ' Reached only when the recipe was found and a listed parameter was read without an
            ' exception.
            o(0) = "Success"
            o(1) = Value
            Return o

        Catch ex As Exception
            ' Last-resort handler for anything escaping the inner handlers. Its message is generic
            ' and does not include the recipe or parameter name.
            If OASLogs.m_LogErrors Then OASLogs.LogError($"ModuleCommon: localGetRecipe_Parameter_Value: Main Exception: {ex.Message}")
            o(0) = "Error"
            o(1) = "Error obtaining recipe parameter value"
            Return o
        End Try

    End Function

End Class
