' Applies one named setting to a ClassRecipe passed ByRef. Most cases assign the Object value
' straight to the property through late-bound conversion; enum settings also take their integer
' value, and DBFields and SPInputParameters are rebuilt by DBFieldsFromList from a flat array. Any
' conversion or decoding failure is caught and logged rather than thrown, so the caller sees only
' the returned name-changed flag and the property keeps its old value.
Partial Class OASRecipes

    ''' <summary>
    ''' Sets one recipe parameter from the value its getter (localGetRecipe_Parameter_ValueProcess)
    ''' gives for the same name: enum settings by their names, DBFields and SPInputParameters as
    ''' {2, count, names..., tag arrays..., data types...}. Returns True when the recipe's name
    ''' changed, so that the caller renames it in the list. An unknown parameter is logged.
    ''' </summary>
    Private Shared Function SetRecipe_Parameter_Value(ParameterType As String, Value As Object, ByRef R As ClassRecipe, Version As Integer) As Boolean
        ' Only the "Name" case can set this. It is also the value returned after an exception,
        ' whatever was computed before the failure.
        Dim NameChanged As Boolean = False
        Try
            ' Names must match exactly and with the same case; for example "name" falls to Case
            ' Else and is only logged.
            Select Case ParameterType
                Case "Name"
                    ' Compared before the assignment: setting "Mix1" on a recipe already named
                    ' "Mix1" returns False, so the caller does no rename.
                    NameChanged = CStr(Value) <> R.Name
                    R.Name = Value
                Case "RecipeActive"
                    ' The Object is converted to the property's type on assignment. A value that
                    ' cannot convert throws before the setter runs and is logged by the Catch
                    ' below.
                    R.RecipeActive = Value
                Case "UseTagValueToActivateRecipe"
                    R.UseTagValueToActivateRecipe = Value
                Case "TagForActivateRecipe"
                    R.TagForActivateRecipe = Value
                Case "TagForExecute"
                    R.TagForExecute = Value
                Case "DBServerName"
                    R.DBServerName = Value
                Case "DatabaseName"
                    R.DatabaseName = Value
                Case "TableName"
                    R.TableName = Value
                Case "UseWinNTAuthentication"
                    R.UseWinNTAuthentication = Value
                Case "TrustServerCertificate"
                    R.TrustServerCertificate = Value
                Case "ConnectTimeout"
                    R.ConnectTimeout = Value
                Case "CommandTimeout"
                    R.CommandTimeout = Value
                Case "InfluxDBUrl"
                    R.InfluxDBUrl = Value
                Case "InfluxDBBucket"
                    R.InfluxDBBucket = Value
                Case "InfluxDBOrg"
                    R.InfluxDBOrg = Value
                Case "InfluxDBToken"
                    R.InfluxDBToken = Value
                Case "DBUserName"
                    R.DBUserName = Value
                Case "DBPassword"
                    R.DBPassword = Value
                Case "UseTagValueForDBServerName"
                    R.UseTagValueForDBServerName = Value
                Case "TagForDBServerName"
                    R.TagForDBServerName = Value
                Case "UseTagValueForDatabaseName"
                    R.UseTagValueForDatabaseName = Value
                Case "TagForDatabaseName"
                    R.TagForDatabaseName = Value
                Case "UseTagValueForTableName"
                    R.UseTagValueForTableName = Value
                Case "TagForTableName"
                    R.TagForTableName = Value
                Case "QueryString"
                    R.QueryString = Value
                Case "UseTagValueForQueryString"
                    R.UseTagValueForQueryString = Value
                Case "TagForQueryString"
                    R.TagForQueryString = Value
                Case "TagNameField"
                    R.TagNameField = Value
                Case "TagValueField"
                    R.TagValueField = Value
                Case "ExecutionRate"
                    R.ExecutionRate = Value
                Case "TimeOfDayToExecute"
                    R.TimeOfDayToExecute = Value
                Case "UseTagValueForConfirmation"
                    R.UseTagValueForConfirmation = Value
                Case "TagForConfirmation"
                    R.TagForConfirmation = Value
                Case "Timeout"
                    R.Timeout = Value
                Case "OEMCode"
                    R.OEMCode = Value
                Case "UseTagValueForErrors"
                    R.UseTagValueForErrors = Value
                Case "TagForErrors"
                    R.TagForErrors = Value
                Case "FloatDeadband"
                    R.FloatDeadband = Value
                Case "WriteAlwaysWithNoCheck"
                    R.WriteAlwaysWithNoCheck = Value
                Case "AllowDeleteWithoutOrderBy"
                    R.AllowDeleteWithoutOrderBy = Value
                Case "SkipNullDBValues"
                    R.SkipNullDBValues = Value
                Case "KeepDBConnectionOpen"
                    R.KeepDBConnectionOpen = Value
                Case "MongoDBPort"
                    R.MongoDBPort = Value
                Case "CassandraPort"
                    R.CassandraPort = Value
                Case "PostgreSQLPort"
                    R.PostgreSQLPort = Value
                Case "SQLServerPort"
                    R.SQLServerPort = Value
                Case "OraclePort"
                    R.OraclePort = Value
                Case "OracleUseTNSNamesFile"
                    R.OracleUseTNSNamesFile = Value
                Case "OracleTNSNamesFolder"
                    R.OracleTNSNamesFolder = Value
                Case "mySQLPort"
                    R.mySQLPort = Value
                Case "MariaDBPort"
                    R.MariaDBPort = Value
                Case "InfluxDBPort"
                    R.InfluxDBPort = Value
                Case "RedshiftPort"
                    R.RedshiftPort = Value
                Case "UseStoredProcedure"
                    R.UseStoredProcedure = Value
                Case "Url"
                    R.Url = Value
                Case "SecretKey"
                    R.SecretKey = Value
                Case "AmazonRegion"
                    R.AmazonRegion = Value
                Case "Cluster"
                    R.Cluster = Value
                Case "AccessKey"
                    R.AccessKey = Value
                Case "EnableSSL"
                    R.EnableSSL = Value
                Case "SSLCertificate"
                    R.SSLCertificate = Value
                Case "SSLKey"
                    R.SSLKey = Value
                Case "MongoDBSrv"
                    R.MongoDBSrv = Value
                Case "RecipeType"
                    ' Known names map to members; any other value goes through CInt. A boxed 2
                    ' becomes "2", matches no name, and is stored as 2, while a non-numeric
                    ' unknown name throws and is logged.
                    Select Case CStr(Value)
                        Case "MultipleRecords" : R.RecipeType = RecipeTypes.MultipleRecords
                        Case "Queued" : R.RecipeType = RecipeTypes.Queued
                        Case "SingleRecord" : R.RecipeType = RecipeTypes.SingleRecord
                        Case "OEM" : R.RecipeType = RecipeTypes.OEM
                        ' The accepted string "QueuedMultipleRecords" maps to the member spelled
                        ' QueuedMultipleRecord.
                        Case "QueuedMultipleRecords" : R.RecipeType = RecipeTypes.QueuedMultipleRecord
                        Case Else : R.RecipeType = CInt(Value)
                    End Select
                Case "DBProvider"
                    ' The same rule as RecipeType: exact provider names first, and numeric values
                    ' or numeric strings through CInt.
                    Select Case CStr(Value)
                        Case "MSAccess" : R.DBProvider = DBProviderTypes.MSAccess
                        Case "ODBC" : R.DBProvider = DBProviderTypes.ODBC
                        Case "SQLServerDesktop_MDSE" : R.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                        Case "SQLServer" : R.DBProvider = DBProviderTypes.SQLServer
                        Case "Oracle" : R.DBProvider = DBProviderTypes.Oracle
                        Case "mySQL" : R.DBProvider = DBProviderTypes.mySQL
                        Case "MongoDB" : R.DBProvider = DBProviderTypes.MongoDB
                        Case "Cassandra" : R.DBProvider = DBProviderTypes.Cassandra
                        Case "PostgreSQL" : R.DBProvider = DBProviderTypes.PostgreSQL
                        Case "MariaDB" : R.DBProvider = DBProviderTypes.MariaDB
                        Case "SQLite" : R.DBProvider = DBProviderTypes.SQLite
                        Case "InfluxDB" : R.DBProvider = DBProviderTypes.InfluxDB
                        Case "Redshift" : R.DBProvider = DBProviderTypes.Redshift
                        Case "Firebase" : R.DBProvider = DBProviderTypes.Firebase
                        Case Else : R.DBProvider = CInt(Value)
                    End Select
                Case "MySQLSSLMode"
                    Select Case CStr(Value)
                        ' Only the three listed names are matched; any other value is taken as the
                        ' enum's integer.
                        Case "None" : R.MySQLSSLMode = ClassOASProperties.MySQLSSLModes.None
                        Case "Preferred" : R.MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred
                        Case "Required" : R.MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Required
                        Case Else : R.MySQLSSLMode = CInt(Value)
                    End Select
                Case "ExecutionType"
                    Select Case CStr(Value)
                        ' The same name-or-integer rule applies to the execution type.
                        Case "Continuous" : R.ExecutionType = ClassRecipe.ExecutionTypes.Continuous
                        Case "EventDriven" : R.ExecutionType = ClassRecipe.ExecutionTypes.EventDriven
                        Case "SpecificTimeOfDay" : R.ExecutionType = ClassRecipe.ExecutionTypes.SpecificTimeOfDay
                        Case Else : R.ExecutionType = CInt(Value)
                    End Select
                Case "InfluxDBVersion"
                    ' Strings are parsed by member name or numeric text, case-sensitive; other
                    ' types are assigned as is. A name that is not a member makes Enum.Parse
                    ' throw, and the error is logged.
                    R.InfluxDBVersion = If(TypeOf Value Is String, [Enum].Parse(GetType(ClassOASProperties.VersionTypes), CStr(Value)), Value)
                Case "DBFields"
                    ' The value must be an Object array in the layout DBFieldsFromList reads;
                    ' anything else throws in the cast and is logged.
                    R.DBFields = DBFieldsFromList(CType(Value, Object()))
                Case "SPInputParameters"
                    ' Stored procedure inputs use exactly the same flat layout and decoder as
                    ' DBFields.
                    R.SPInputParameters = DBFieldsFromList(CType(Value, Object()))
                Case Else
                    ' No property changes for an unknown name and NameChanged stays False, so the
                    ' caller cannot tell this from a successful set.
                    If OASLogs.m_LogErrors Then OASLogs.LogError("SetRecipe_Parameter_Value: Parameter does not exist: " & ParameterType)
            End Select
        Catch ex As Exception
            ' Swallowed, so one failed parameter does not stop the caller from setting the rest.
            If OASLogs.m_LogErrors Then OASLogs.LogError("SetRecipe_Parameter_Value: " & ParameterType & ": Exception: " & ex.Message)
        End Try
        Return NameChanged
    End Function

    ''' <summary>
    ''' Reads a flat array holding count N at index 1, names at 2 to N+1, tag arrays at N+2 to 2N+1
    ''' and data types at 2N+2 to 3N+1; index 0 is never read. For N=2, field 0 takes List(2),
    ''' List(4) and List(6).
    ''' </summary>
    Private Shared Function DBFieldsFromList(List() As Object) As ClassDBField()
        ' A count of 0 yields an empty array and skips the loop. A list shorter than 3N+2 entries
        ' throws IndexOutOfRange, which reaches the caller's Catch.
        Dim Count As Integer = CInt(List(1))
        Dim Fields(Count - 1) As ClassDBField
        For i As Integer = 0 To Count - 1
            ' Every field gets the same constant last two arguments, 100 and False, since the list
            ' carries no value for them.
            Fields(i) = New ClassDBField(CStr(List(i + 2)), CType(List(i + Count + 2), String()), CType(List(i + Count * 2 + 2), ClassOASProperties.DataTypeDBTypes), 100, False)
        Next
        Return Fields
    End Function

End Class
