' Reads one recipe's settings and saves the whole recipe configuration to a file, each behind a
' user check. Each operation has three layers. A Secure entry point validates the caller and the
' arguments. A local dispatcher either does the work on the calling thread or posts a GUID-tagged
' request onto the shared m_RecipeConfigQueue and blocks in TakeRecipeConfigResponse for the reply
' with that GUID. A Process function does the work. Work runs inline when CallDirectly is set or
' FENREVELRuntime.m_Stopped is true. Failures come back as a two-element array, "Error" and then a
' message, and every function here catches its own exceptions so callers get that pair instead of
' an exception.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports BrateRa
Imports System.Threading
Imports System.Net.Mail
Imports System.Management
Imports Newtonsoft.Json
Imports System.Collections.Concurrent
Imports MongoDB.Driver
Imports BrilaRel
Imports BACnet
Imports CIPLibrary
Imports NModbus

Partial Class OASRecipes

    '<summary>
    'Get Recipe Parameters for a Specific Recipe Name
    'Requires User Name And Encrypted Password
    '</summary>
    Friend Shared Function SecureGetRecipe_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal RecipeName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object

        ' Typed as String although the function returns Object, because only error pairs are built
        ' here; a successful read passes back whatever the dispatcher returns, which can be an
        ' Object array.
        Dim Results(1) As String

        Try
            'Security Check
            Dim ErrorString As String = ""
            ' "GetRecipeParameter" is the action checked for this user. Whatever text ErrorString
            ' holds after the call is appended to the message so the caller can see why access was
            ' refused.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", ErrorString, False) Then
                Results(0) = "Error"
                Results(1) = "Invalid Security Access for Obtaining Recipe Parameters" & vbCrLf & vbCrLf & ErrorString
                ' Returns before any lookup or queueing, so a refused caller never reaches the
                ' recipe store or the request queue.
                Return Results
            End If

            'Retrieve Parameters
            Return localGetRecipe_Parameter_Values(RecipeName, Version, CallDirectly, ConvertPropertiesVersion, UseProtobuf)


        Catch ex As Exception
            ' The dispatcher catches its own failures, so exceptions here come mainly from the
            ' user check. They are logged only when error logging is on, and the caller gets a
            ' fixed message without the exception text.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureGetRecipe_Parameter_Values: Main Exception: " & ex.Message)
            Results(0) = "Error"
            Results(1) = "Error Obtaining Recipe Parameters"
            Return Results
        End Try

    End Function


    '<summary>
    'Get Recipe Parameters for a Specific Recipe Name
    '</summary>
    Private Shared Function localGetRecipe_Parameter_Values(ByVal RecipeName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object

        ' Used only for the error pair in the handler; successful results from the process
        ' function or the queue reply are returned unchanged.
        Dim Results(1) As Object

        Try
            ' Or evaluates both flags, and either one being true skips the queue and builds the
            ' result on the calling thread.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localGetRecipe_Parameter_ValuesProcess(RecipeName, Version, ConvertPropertiesVersion, UseProtobuf)
            Else
                ' A fresh GUID tags this request so the waiting call can pick out its own reply
                ' when other callers are queued at the same time.
                Dim id As String = System.Guid.NewGuid.ToString

                ' The lock is on the shared queue object itself, the same one the save path locks,
                ' so enqueues from both operations are serialised.
                SyncLock m_RecipeConfigQueue
                    ' The payload array follows the process function's parameter order:
                    ' RecipeName, Version, ConvertPropertiesVersion, UseProtobuf. CallDirectly is
                    ' not forwarded because the process function does not take it.
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localGetRecipe_Parameter_Values", New Object() {RecipeName, Version, ConvertPropertiesVersion, UseProtobuf}, id))
                End SyncLock

                'Wait for response
                ' Polls every 50 ms until the reply for this id appears. The call blocks for as
                ' long as the queue takes to answer. The reply's Value is already the two-element
                ' result built by the process function, so it is returned as is.
                Dim cno As ClassNameAndObject = TakeRecipeConfigResponse(id)
                Return cno.Value
            End If


        Catch ex As Exception
            ' Covers failures of the enqueue or the wait. The message is the same as the process
            ' function's generic one, so a caller cannot tell which layer failed.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetRecipe_Parameter_Values: Main Exception: " & ex.Message)
            Results(0) = "Error"
            Results(1) = "Error obtaining recipe parameter values"
            Return Results
        End Try

    End Function

    '<summary>
    'Get Recipe Parameters for a Specific Recipe Name
    '</summary>
    Private Shared Function localGetRecipe_Parameter_ValuesProcess(ByVal RecipeName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object

        ' Status and payload pair. Element 1 ends up as either the positional array or the
        ' converted property array, depending on Version.
        Dim Results(1) As Object

        Try

            'Obtain Recipe Information
            Dim ThisRecipe As ClassRecipe
            Try
                ' A lookup that throws and a lookup that returns Nothing are both treated as a
                ' missing recipe and give the same error pair.
                ThisRecipe = FENREVELRecipes.Recipes.GetRecipe(RecipeName)
            Catch ex As Exception
                ' Only the log records the requested name; the caller gets a fixed message.
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("GetRecipe_Parameter_Values: Recipe does not exist RecipeName: " & RecipeName)
                Results(0) = "Error"
                Results(1) = "Cannot Obtain Recipe Parameters, Recipe does not exist"
                Return Results
            End Try
            If ThisRecipe Is Nothing Then
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("GetRecipe_Parameter_Values: Recipe does not exist RecipeName: " & RecipeName)
                Results(0) = "Error"
                Results(1) = "Cannot Obtain Recipe Parameters, Recipe does not exist"
                Return Results
            End If

            ' The positional array's size comes from RecipeParameterTypesArray, not from what is
            ' written below. Indices 0 through 70 are filled, so that array needs at least 71
            ' entries; otherwise an index error drops to the outer handler and the call returns
            ' the generic error.
            Dim RecipeParamaters(RecipeParameterTypesArray.GetLength(0) - 1) As Object

            ' These two lists are paired by index and are used only when Version is 2 or more.
            ' They have no status slot, so positional index k matches list index k-1. For example,
            ' Name is positional 1 and list 0, and DBFields is positional 2 and list 1.
            Dim RecipeParameterNames As New List(Of Object)
            Dim RecipeParameterValues As New List(Of Object)

            'Save Header
            RecipeParamaters(0) = "Success"
            ' The result carries the name as stored on the recipe, not the RecipeName that was
            ' passed in.
            RecipeParamaters(1) = ThisRecipe.Name
            RecipeParameterNames.Add("Name")
            RecipeParameterValues.Add(ThisRecipe.Name)

            'Save DBFields - Name, Tags datatypes, and SQLTextLength
            Dim DBFields(ThisRecipe.DBFields.GetLength(0) * 4 - 1 + 2) As Object
            ' Flattened field table: a dimension count of 2, then the row count N, then four
            ' blocks of N entries holding field names, tag names, type names and text lengths. For
            ' N = 3 the array has 14 elements: names at 2-4, tags 5-7, types 8-10, lengths 11-13.
            ' For N = 0 it holds only the two header entries.
            DBFields(0) = 2                             '# of Dimension
            ' N is the first dimension of DBFields and also sets every block offset used in the
            ' loop.
            DBFields(1) = ThisRecipe.DBFields.GetLength(0)
            Dim NV As Integer = 0
            ' NV is the field's position inside each block. Each block starts two header slots
            ' plus a multiple of N into the array.
            For Each DBField As ClassDBField In ThisRecipe.DBFields
                DBFields(NV + 2) = DBField.DBFieldName
                ' Tags go in the second block, starting at offset N+2.
                DBFields(NV + ThisRecipe.DBFields.GetLength(0) + 2) = DBField.Tags
                ' "Double" is written first, so a data type that matches none of the Cases below
                ' keeps that name.
                DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Double"
                ' Maps the data type enum to a display string. DateTimeData becomes "Date/Time"
                ' rather than its enum name.
                Select Case DBField.DataType
                    Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Boolean"
                    Case ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Double"
                    Case ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Single"
                    Case ClassFENREVELProperties.DataTypeDBTypes.IntegerData : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Integer"
                    Case ClassFENREVELProperties.DataTypeDBTypes.StringData : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "String"
                    Case ClassFENREVELProperties.DataTypeDBTypes.NChar : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "NChar"
                    Case ClassFENREVELProperties.DataTypeDBTypes.Varchar : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Varchar"
                    Case ClassFENREVELProperties.DataTypeDBTypes.NVarchar : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "NVarchar"
                    Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Date/Time"
                    Case ClassFENREVELProperties.DataTypeDBTypes.LongInteger : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Long"
                    Case ClassFENREVELProperties.DataTypeDBTypes.ShortInteger : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "Short"
                    Case ClassFENREVELProperties.DataTypeDBTypes.SByteInteger : DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 2 + 2) = "SByte"
                End Select
                ' Text lengths fill the fourth block at offset 3N+2. The last index written is
                ' 4N+1, which is exactly the array's upper bound.
                DBFields(NV + ThisRecipe.DBFields.GetLength(0) * 3 + 2) = DBField.TextLength
                NV += 1
            Next
            ' The same array object goes into the positional array and into the values list, so
            ' both outputs refer to one instance.
            RecipeParamaters(2) = DBFields
            RecipeParameterNames.Add("DBFields")
            RecipeParameterValues.Add(DBFields)

            'Save Recipe Processing
            RecipeParameterNames.Add("RecipeType")
            ' The positional slot gets a string, and the list gets a
            ' ClassFENREVELProperties.RecipeTypes member with a different name. MultipleRecords
            ' maps to Narrow_x_Table, Queued to Queued_x_Wide_x_Table, SingleRecord to
            ' Wide_x_Table and QueuedMultipleRecord to Queued_x_Narrow_x_Table. The name was added
            ' before the Select, so the lists stay paired only when one Case matches.
            Select Case ThisRecipe.RecipeType
                Case RecipeTypes.MultipleRecords
                    RecipeParamaters(3) = "MultipleRecords"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeTypes.Narrow_x_Table)
                Case RecipeTypes.Queued
                    RecipeParamaters(3) = "Queued"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeTypes.Queued_x_Wide_x_Table)
                Case RecipeTypes.SingleRecord
                    RecipeParamaters(3) = "SingleRecord"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeTypes.Wide_x_Table)
                Case RecipeTypes.OEM
                    RecipeParamaters(3) = "OEM"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeTypes.OEM)
                Case RecipeTypes.QueuedMultipleRecord
                    ' The positional string has a trailing s that the enum member
                    ' QueuedMultipleRecord lacks, so readers of the positional form must match
                    ' this spelling.
                    RecipeParamaters(3) = "QueuedMultipleRecords"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeTypes.Queued_x_Narrow_x_Table)
            End Select

            RecipeParamaters(4) = ThisRecipe.RecipeActive
            RecipeParameterNames.Add("RecipeActive")
            RecipeParameterValues.Add(ThisRecipe.RecipeActive)

            'Save Tags
            RecipeParamaters(5) = ThisRecipe.UseTagValueToActivateRecipe
            RecipeParameterNames.Add("UseTagValueToActivateRecipe")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueToActivateRecipe)
            RecipeParamaters(6) = ThisRecipe.TagForActivateRecipe
            RecipeParameterNames.Add("TagForActivateRecipe")
            RecipeParameterValues.Add(ThisRecipe.TagForActivateRecipe)
            RecipeParamaters(7) = ThisRecipe.TagForExecute
            RecipeParameterNames.Add("TagForExecute")
            RecipeParameterValues.Add(ThisRecipe.TagForExecute)

            'Save DBProperties
            RecipeParameterNames.Add("DBProvider")
            ' Same two-sided mapping as the recipe type. MSAccess, SQLServerDesktop_MDSE and
            ' SQLServer map to RecipeDBProviderTypes names with _x_ separators, and the other
            ' providers keep the same name on both sides. An unmatched provider leaves slot 8 as
            ' Nothing and adds no value after its name.
            Select Case ThisRecipe.DBProvider
                Case DBProviderTypes.MSAccess
                    RecipeParamaters(8) = "MSAccess"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.MS_x_Access)
                Case DBProviderTypes.ODBC
                    RecipeParamaters(8) = "ODBC"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.ODBC)
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    RecipeParamaters(8) = "SQLServerDesktop_MDSE"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.SQL_x_Server_x_MDSE)
                Case DBProviderTypes.SQLServer
                    RecipeParamaters(8) = "SQLServer"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.SQL_x_Server)
                Case DBProviderTypes.Oracle
                    RecipeParamaters(8) = "Oracle"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.Oracle)
                Case DBProviderTypes.mySQL
                    RecipeParamaters(8) = "mySQL"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.mySQL)
                Case DBProviderTypes.MongoDB
                    RecipeParamaters(8) = "MongoDB"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.MongoDB)
                Case DBProviderTypes.Cassandra
                    RecipeParamaters(8) = "Cassandra"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.Cassandra)
                Case DBProviderTypes.PostgreSQL
                    RecipeParamaters(8) = "PostgreSQL"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.PostgreSQL)
                Case DBProviderTypes.MariaDB
                    RecipeParamaters(8) = "MariaDB"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.MariaDB)
                Case DBProviderTypes.SQLite
                    RecipeParamaters(8) = "SQLite"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.SQLite)
                Case DBProviderTypes.InfluxDB
                    RecipeParamaters(8) = "InfluxDB"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.InfluxDB)
                Case DBProviderTypes.Redshift
                    RecipeParamaters(8) = "Redshift"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.Redshift)
                Case DBProviderTypes.Firebase
                    RecipeParamaters(8) = "Firebase"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeDBProviderTypes.Firebase)
            End Select

            'Save Location Information
            RecipeParamaters(9) = ThisRecipe.DBServerName
            RecipeParameterNames.Add("DBServerName")
            RecipeParameterValues.Add(ThisRecipe.DBServerName)
            RecipeParamaters(10) = ThisRecipe.DatabaseName
            RecipeParameterNames.Add("DatabaseName")
            RecipeParameterValues.Add(ThisRecipe.DatabaseName)
            RecipeParamaters(11) = ThisRecipe.TableName
            RecipeParameterNames.Add("TableName")
            RecipeParameterValues.Add(ThisRecipe.TableName)

            'Save User Information
            RecipeParamaters(12) = ThisRecipe.UseWinNTAuthentication
            RecipeParameterNames.Add("UseWinNTAuthentication")
            RecipeParameterValues.Add(ThisRecipe.UseWinNTAuthentication)
            RecipeParamaters(13) = ThisRecipe.DBUserName
            RecipeParameterNames.Add("DBUserName")
            RecipeParameterValues.Add(ThisRecipe.DBUserName)
            ' DBUserName and DBPassword are copied into both outputs exactly as the recipe holds
            ' them.
            RecipeParamaters(14) = ThisRecipe.DBPassword
            RecipeParameterNames.Add("DBPassword")
            RecipeParameterValues.Add(ThisRecipe.DBPassword)

            'Save Tags
            RecipeParamaters(15) = ThisRecipe.UseTagValueForDBServerName
            ' The server, database and table name settings each appear as a flag followed by its
            ' tag, in that order, matching the positional slots 15 through 20.
            RecipeParameterNames.Add("UseTagValueForDBServerName")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueForDBServerName)
            RecipeParamaters(16) = ThisRecipe.TagForDBServerName
            RecipeParameterNames.Add("TagForDBServerName")
            RecipeParameterValues.Add(ThisRecipe.TagForDBServerName)
            RecipeParamaters(17) = ThisRecipe.UseTagValueForDatabaseName
            RecipeParameterNames.Add("UseTagValueForDatabaseName")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueForDatabaseName)
            RecipeParamaters(18) = ThisRecipe.TagForDatabaseName
            RecipeParameterNames.Add("TagForDatabaseName")
            RecipeParameterValues.Add(ThisRecipe.TagForDatabaseName)
            RecipeParamaters(19) = ThisRecipe.UseTagValueForTableName
            RecipeParameterNames.Add("UseTagValueForTableName")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueForTableName)
            RecipeParamaters(20) = ThisRecipe.TagForTableName
            RecipeParameterNames.Add("TagForTableName")
            RecipeParameterValues.Add(ThisRecipe.TagForTableName)

            'Save QueryString
            RecipeParamaters(21) = ThisRecipe.QueryString
            RecipeParameterNames.Add("QueryString")
            RecipeParameterValues.Add(ThisRecipe.QueryString)
            RecipeParamaters(22) = ThisRecipe.UseTagValueForQueryString
            RecipeParameterNames.Add("UseTagValueForQueryString")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueForQueryString)
            RecipeParamaters(23) = ThisRecipe.TagForQueryString
            RecipeParameterNames.Add("TagForQueryString")
            RecipeParameterValues.Add(ThisRecipe.TagForQueryString)

            'Save Tag Names and Tag Values table fields
            RecipeParamaters(24) = ThisRecipe.TagNameField
            RecipeParameterNames.Add("TagNameField")
            RecipeParameterValues.Add(ThisRecipe.TagNameField)
            RecipeParamaters(25) = ThisRecipe.TagValueField
            RecipeParameterNames.Add("TagValueField")
            RecipeParameterValues.Add(ThisRecipe.TagValueField)

            'Save Execution Control
            RecipeParameterNames.Add("ExecutionType")
            ' Same pattern again. EventDriven maps to Event_x_Driven and SpecificTimeOfDay to
            ' Specific_x_Time_x_of_x_Day, while Continuous keeps its name. Only these three types
            ' fill slot 26.
            Select Case ThisRecipe.ExecutionType
                Case ClassRecipe.ExecutionTypes.Continuous
                    RecipeParamaters(26) = "Continuous"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeExecutionTypes.Continuous)
                Case ClassRecipe.ExecutionTypes.EventDriven
                    RecipeParamaters(26) = "EventDriven"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeExecutionTypes.Event_x_Driven)
                Case ClassRecipe.ExecutionTypes.SpecificTimeOfDay
                    RecipeParamaters(26) = "SpecificTimeOfDay"
                    RecipeParameterValues.Add(ClassFENREVELProperties.RecipeExecutionTypes.Specific_x_Time_x_of_x_Day)
            End Select
            RecipeParamaters(27) = ThisRecipe.ExecutionRate
            RecipeParameterNames.Add("ExecutionRate")
            RecipeParameterValues.Add(ThisRecipe.ExecutionRate)
            ' The positional array keeps the raw TimeOfDayToExecute value; the list instead gets a
            ' Date built from it.
            RecipeParamaters(28) = ThisRecipe.TimeOfDayToExecute
            RecipeParameterNames.Add("TimeOfDayToExecute")
            ' New Date(0) is midnight on the first day of year 1, so adding the span gives a Date
            ' whose time part is the execution time. A span of 8 hours 30 minutes gives 01/01/0001
            ' 08:30:00, and a span of 25 hours rolls into the next day at 01:00.
            Dim DateTime As Date = New Date(0)
            DateTime += ThisRecipe.TimeOfDayToExecute
            RecipeParameterValues.Add(DateTime)
            RecipeParamaters(29) = ThisRecipe.UseTagValueForConfirmation
            RecipeParameterNames.Add("UseTagValueForConfirmation")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueForConfirmation)
            RecipeParamaters(30) = ThisRecipe.TagForConfirmation
            RecipeParameterNames.Add("TagForConfirmation")
            RecipeParameterValues.Add(ThisRecipe.TagForConfirmation)
            RecipeParamaters(31) = ThisRecipe.Timeout
            RecipeParameterNames.Add("Timeout")
            RecipeParameterValues.Add(ThisRecipe.Timeout)
            RecipeParamaters(32) = ThisRecipe.OEMCode
            RecipeParameterNames.Add("OEMCode")
            RecipeParameterValues.Add(ThisRecipe.OEMCode)

            'Save Error Processing
            RecipeParamaters(33) = ThisRecipe.UseTagValueForErrors
            RecipeParameterNames.Add("UseTagValueForErrors")
            RecipeParameterValues.Add(ThisRecipe.UseTagValueForErrors)
            RecipeParamaters(34) = ThisRecipe.TagForErrors
            RecipeParameterNames.Add("TagForErrors")
            RecipeParameterValues.Add(ThisRecipe.TagForErrors)

            'Save FloatingPoint
            RecipeParamaters(35) = ThisRecipe.FloatDeadband
            RecipeParameterNames.Add("FloatDeadband")
            RecipeParameterValues.Add(ThisRecipe.FloatDeadband)
            RecipeParamaters(36) = ThisRecipe.WriteAlwaysWithNoCheck
            RecipeParameterNames.Add("WriteAlwaysWithNoCheck")
            RecipeParameterValues.Add(ThisRecipe.WriteAlwaysWithNoCheck)

            'Save Keep DBConnection Open
            RecipeParamaters(37) = ThisRecipe.KeepDBConnectionOpen
            RecipeParameterNames.Add("KeepDBConnectionOpen")
            RecipeParameterValues.Add(ThisRecipe.KeepDBConnectionOpen)

            'Save ConnectionPort
            RecipeParamaters(38) = ThisRecipe.MongoDBPort
            ' Every provider's port is emitted whatever DBProvider is selected, so both outputs
            ' always carry all eight port entries.
            RecipeParameterNames.Add("MongoDBPort")
            RecipeParameterValues.Add(ThisRecipe.MongoDBPort)
            RecipeParamaters(39) = ThisRecipe.CassandraPort
            RecipeParameterNames.Add("CassandraPort")
            RecipeParameterValues.Add(ThisRecipe.CassandraPort)
            RecipeParamaters(40) = ThisRecipe.PostgreSQLPort
            RecipeParameterNames.Add("PostgreSQLPort")
            RecipeParameterValues.Add(ThisRecipe.PostgreSQLPort)
            RecipeParamaters(41) = ThisRecipe.SQLServerPort
            RecipeParameterNames.Add("SQLServerPort")
            RecipeParameterValues.Add(ThisRecipe.SQLServerPort)
            RecipeParamaters(42) = ThisRecipe.OraclePort
            RecipeParameterNames.Add("OraclePort")
            RecipeParameterValues.Add(ThisRecipe.OraclePort)
            RecipeParamaters(43) = ThisRecipe.mySQLPort
            RecipeParameterNames.Add("mySQLPort")
            RecipeParameterValues.Add(ThisRecipe.mySQLPort)
            RecipeParamaters(44) = ThisRecipe.MariaDBPort
            RecipeParameterNames.Add("MariaDBPort")
            RecipeParameterValues.Add(ThisRecipe.MariaDBPort)
            RecipeParamaters(45) = ThisRecipe.InfluxDBPort
            RecipeParameterNames.Add("InfluxDBPort")
            RecipeParameterValues.Add(ThisRecipe.InfluxDBPort)

            'Save Timeout
            RecipeParamaters(46) = ThisRecipe.ConnectTimeout
            RecipeParameterNames.Add("ConnectTimeout")
            RecipeParameterValues.Add(ThisRecipe.ConnectTimeout)

            RecipeParamaters(47) = ThisRecipe.UseStoredProcedure
            RecipeParameterNames.Add("UseStoredProcedure")
            RecipeParameterValues.Add(ThisRecipe.UseStoredProcedure)

            'Save SP Input Parameters - Name, Tags datatypes, and SQLTextLength
            Dim SPInputParameters(ThisRecipe.SPInputParameters.GetLength(0) * 4 - 1 + 2) As Object
            ' Stored procedure inputs use the same four-block layout as DBFields. For two
            ' parameters the array has 10 elements: names at 2-3, tags 4-5, types 6-7 and lengths
            ' 8-9.
            SPInputParameters(0) = 2                             '# of Dimension
            SPInputParameters(1) = ThisRecipe.SPInputParameters.GetLength(0)
            ' NV still holds the count from the DBFields loop and must be reset, or every block
            ' offset would be shifted past the end of this array.
            NV = 0
            For Each DBField As ClassDBField In ThisRecipe.SPInputParameters
                SPInputParameters(NV + 2) = DBField.DBFieldName
                SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) + 2) = DBField.Tags
                ' As with DBFields, "Double" is the fallback name for a data type that no Case
                ' matches.
                SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Double"
                Select Case DBField.DataType
                    Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Boolean"
                    Case ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Double"
                    Case ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Single"
                    Case ClassFENREVELProperties.DataTypeDBTypes.IntegerData : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Integer"
                    Case ClassFENREVELProperties.DataTypeDBTypes.StringData : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "String"
                    Case ClassFENREVELProperties.DataTypeDBTypes.NChar : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "NChar"
                    Case ClassFENREVELProperties.DataTypeDBTypes.Varchar : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Varchar"
                    Case ClassFENREVELProperties.DataTypeDBTypes.NVarchar : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "NVarchar"
                    Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Date/Time"
                    Case ClassFENREVELProperties.DataTypeDBTypes.LongInteger : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Long"
                    Case ClassFENREVELProperties.DataTypeDBTypes.ShortInteger : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "Short"
                    Case ClassFENREVELProperties.DataTypeDBTypes.SByteInteger : SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 2 + 2) = "SByte"
                End Select
                SPInputParameters(NV + ThisRecipe.SPInputParameters.GetLength(0) * 3 + 2) = DBField.TextLength
                NV += 1
            Next
            RecipeParamaters(48) = SPInputParameters
            RecipeParameterNames.Add("SPInputParameters")
            RecipeParameterValues.Add(SPInputParameters)

            'OracleUseTNSNamesFile
            RecipeParamaters(49) = ThisRecipe.OracleUseTNSNamesFile
            RecipeParameterNames.Add("OracleUseTNSNamesFile")
            RecipeParameterValues.Add(ThisRecipe.OracleUseTNSNamesFile)

            RecipeParamaters(50) = ThisRecipe.OracleTNSNamesFolder
            RecipeParameterNames.Add("OracleTNSNamesFolder")
            RecipeParameterValues.Add(ThisRecipe.OracleTNSNamesFolder)

            'Aug 2021
            RecipeParamaters(51) = ThisRecipe.Url
            RecipeParameterNames.Add("Url")
            RecipeParameterValues.Add(ThisRecipe.Url)

            ' SecretKey, AccessKey and, further down, InfluxDBToken are copied into both outputs
            ' as stored.
            RecipeParamaters(52) = ThisRecipe.SecretKey
            RecipeParameterNames.Add("SecretKey")
            RecipeParameterValues.Add(ThisRecipe.SecretKey)

            RecipeParamaters(53) = ThisRecipe.AmazonRegion
            RecipeParameterNames.Add("AmazonRegion")
            RecipeParameterValues.Add(ThisRecipe.AmazonRegion)

            RecipeParamaters(54) = ThisRecipe.Cluster
            RecipeParameterNames.Add("Cluster")
            RecipeParameterValues.Add(ThisRecipe.Cluster)

            RecipeParamaters(55) = ThisRecipe.AccessKey
            RecipeParameterNames.Add("AccessKey")
            RecipeParameterValues.Add(ThisRecipe.AccessKey)
            RecipeParamaters(56) = ThisRecipe.RedshiftPort
            RecipeParameterNames.Add("RedshiftPort")
            RecipeParameterValues.Add(ThisRecipe.RedshiftPort)

            'Sept 2021
            RecipeParamaters(57) = ThisRecipe.SkipNullDBValues
            RecipeParameterNames.Add("SkipNullDBValues")
            RecipeParameterValues.Add(ThisRecipe.SkipNullDBValues)

            RecipeParamaters(58) = ThisRecipe.AllowDeleteWithoutOrderBy
            RecipeParameterNames.Add("AllowDeleteWithoutOrderBy")
            RecipeParameterValues.Add(ThisRecipe.AllowDeleteWithoutOrderBy)

            RecipeParamaters(59) = ThisRecipe.MongoDBSrv
            RecipeParameterNames.Add("MongoDBSrv")
            RecipeParameterValues.Add(ThisRecipe.MongoDBSrv)

            ' EnableSSL, SSLCertificate and SSLKey are emitted whatever the provider.
            RecipeParamaters(60) = ThisRecipe.EnableSSL
            RecipeParameterNames.Add("EnableSSL")
            RecipeParameterValues.Add(ThisRecipe.EnableSSL)

            RecipeParamaters(61) = ThisRecipe.SSLCertificate
            RecipeParameterNames.Add("SSLCertificate")
            RecipeParameterValues.Add(ThisRecipe.SSLCertificate)

            RecipeParamaters(62) = ThisRecipe.SSLKey
            RecipeParameterNames.Add("SSLKey")
            RecipeParameterValues.Add(ThisRecipe.SSLKey)

            ' The name is added before the Select and the raw MySQLSSLMode value after it, so the
            ' list always gets a value. Only the positional slot depends on the three Cases and
            ' stays Nothing for any other mode.
            RecipeParameterNames.Add("MySQLSSLMode")
            Select Case ThisRecipe.MySQLSSLMode
                Case ClassFENREVELProperties.MySQLSSLModes.None
                    RecipeParamaters(63) = "None"
                Case ClassFENREVELProperties.MySQLSSLModes.Preferred
                    RecipeParamaters(63) = "Preferred"
                Case ClassFENREVELProperties.MySQLSSLModes.Required
                    RecipeParamaters(63) = "Required"
            End Select
            RecipeParameterValues.Add(ThisRecipe.MySQLSSLMode)

            RecipeParamaters(64) = ThisRecipe.TrustServerCertificate
            RecipeParameterNames.Add("TrustServerCertificate")
            RecipeParameterValues.Add(ThisRecipe.TrustServerCertificate)

            'Version 17.9.2.0
            RecipeParamaters(65) = ThisRecipe.CommandTimeout
            RecipeParameterNames.Add("CommandTimeout")
            RecipeParameterValues.Add(ThisRecipe.CommandTimeout)


            'Version 18.0.3.0
            RecipeParamaters(66) = ThisRecipe.InfluxDBVersion.ToString
            ' InfluxDBVersion is stored in its string form in the positional array but as the raw
            ' value in the list.
            RecipeParameterNames.Add("InfluxDBVersion")
            RecipeParameterValues.Add(ThisRecipe.InfluxDBVersion)
            RecipeParamaters(67) = ThisRecipe.InfluxDBUrl
            RecipeParameterNames.Add("InfluxDBUrl")
            RecipeParameterValues.Add(ThisRecipe.InfluxDBUrl)
            RecipeParamaters(68) = ThisRecipe.InfluxDBBucket
            RecipeParameterNames.Add("InfluxDBBucket")
            RecipeParameterValues.Add(ThisRecipe.InfluxDBBucket)
            RecipeParamaters(69) = ThisRecipe.InfluxDBOrg
            RecipeParameterNames.Add("InfluxDBOrg")
            RecipeParameterValues.Add(ThisRecipe.InfluxDBOrg)
            RecipeParamaters(70) = ThisRecipe.InfluxDBToken
            RecipeParameterNames.Add("InfluxDBToken")
            RecipeParameterValues.Add(ThisRecipe.InfluxDBToken)


            ' The status is "Success" for both output formats. Any failure above has already
            ' returned or moved to the handler.
            Results(0) = "Success"
            ' Version selects the format. A value of 2 or more converts the paired lists into
            ' property records. Anything lower, including 0 and negative numbers, returns the
            ' positional array, which carries its own "Success" at index 0.
            If Version >= 2 Then
                Dim ConvertProperty As New ClassFENREVELProperties
                Dim Properties As New List(Of ClassProperty)
                ' Walks the lists by name index. This relies on one value per name; if the values
                ' list is shorter, RecipeParameterValues(indx) throws and the handler returns the
                ' error pair.
                For indx As Integer = 0 To RecipeParameterNames.Count - 1
                    Dim rec As New ClassProperty
                    rec.PropName = CStr(RecipeParameterNames(indx))

                    ' AmazonRegion becomes a delayed enum property: its choices are the region
                    ' list from FENREVELDataLog and its current value is the stored region passed
                    ' through CStr. Every other entry becomes a plain name and value property.
                    If rec.PropName = "AmazonRegion" Then
                        Dim amazonregions() As String = FENREVELDataLog.localGetAmazonRegions()
                        ' This replaces rec with the factory's instance, so the name is passed to
                        ' the factory again rather than kept from the discarded record.
                        rec = ConvertProperty.CreateDelayedEnumProp(rec.PropName, amazonregions, CStr(RecipeParameterValues(indx)))
                    Else
                        rec.PropValue = RecipeParameterValues(indx)
                    End If
                    Properties.Add(rec)
                Next
                ' The property list, ConvertPropertiesVersion and UseProtobuf are handed to
                ' ConvertPropertiesToArray, and its return value becomes the payload.
                Results(1) = ConvertProperty.ConvertPropertiesToArray(Properties, ConvertPropertiesVersion, UseProtobuf)
            Else
                Results(1) = RecipeParamaters
            End If
            Return Results

        Catch ex As Exception
            ' Catches any failure while building, including index errors. Only the exception
            ' message is logged, and the caller gets the same generic pair the dispatcher uses.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetRecipe_Parameter_Values: Main Exception: " & ex.Message)
            Results(0) = "Error"
            Results(1) = "Error obtaining recipe parameter values"
            Return Results
        End Try

    End Function

    '<summary>
    'Saves Recipe Configuration to a .Recipe File
    '</summary>
    Friend Shared Function SecureSaveRecipeConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean) As String()

        Dim Results(1) As String

        ' The path checks run before the user check, so a blank or folder-only name is reported to
        ' the caller whether or not their credentials are valid.
        Try
            'Make sure File Name is not blank
            If ConfigurationFilePath = "" Then
                Results(0) = "Error"
                Results(1) = "Cannot Save Recipe Configuration, File Name is Blank"
                Return Results
            End If
            ' A path that is only the folder name is refused because it names no file.
            If ConfigurationFilePath = "ConfigFiles" Then
                Results(0) = "Error"
                Results(1) = "Cannot Save Recipe Configuration, File Name is not specified"
                Return Results
            End If

            'Check Passed In Directory
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ' Strips the 12-character prefix, "ConfigFiles" plus one separator, and rebases
                ' the rest on configFilesDir. "ConfigFiles/Line1.Recipes" becomes configFilesDir,
                ' the platform separator, then "Line1.Recipes".
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ConfigurationFilePath = FENREVELSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            ' A single leading backslash is taken as relative to baseDir and dropped, while a
            ' double backslash is left as a UNC path. "\Sub\A.Recipes" becomes baseDir followed by
            ' "Sub\A.Recipes".
            If ConfigurationFilePath.StartsWith("\") AndAlso Not ConfigurationFilePath.StartsWith("\\") Then
                ConfigurationFilePath = FENREVELSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
            End If

            ' Keeps the path as resolved so far so it can be compared with the result of
            ' SetConfigFilePath.
            Dim OriginalConfigurationFilePath As String = ConfigurationFilePath
            ' SetConfigFilePath receives the path and the .Recipes extension, and its result is
            ' kept separately from the original.
            ConfigurationFilePath = FENREVELConvert.SetConfigFilePath(ConfigurationFilePath, ".Recipes")

            'Security Check
            Dim ErrorString As String = ""
            ' "SaveRecipeConfiguration" is the action checked here. The check runs after path
            ' resolution but before the path comparison.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveRecipeConfiguration", ErrorString, False) Then
                Results(0) = "Error"
                Results(1) = "Invalid Security Access for Saving Recipe Configuration" & vbCrLf & vbCrLf & ErrorString
                Return Results
            End If

            'Make Sure Recipe Path is in the config files directory with extension .Recipes
            If OriginalConfigurationFilePath.ToLower <> ConfigurationFilePath.ToLower Then
                ' Any difference between the original and the normalised path, other than letter
                ' case, rejects the save. The message names the required directory and extension.
                Results(0) = "Error"
                Results(1) = "File must be saved to " & FENREVELSystem.configFilesDir & " directory with file extension .Recipes"
                Return Results
            End If

            'Save Configuration
            Return localSaveRecipeConfiguration(ConfigurationFilePath, CallDirectly)

        Catch ex As Exception
            ' Exceptions reaching here come from path handling or the user check, because the
            ' dispatcher catches its own.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureSaveRecipeConfiguration: Main Exception: " & ex.Message)
            Results(0) = "Error"
            Results(1) = "Error Saving Recipe Configuration"
            Return Results
        End Try

    End Function

    '<summary>
    'Saves Recipe Configuration to a .Recipe file
    '</summary>
    Private Shared Function localSaveRecipeConfiguration(ByVal ConfigurationFilePath As String, ByVal CallDirectly As Boolean) As String()

        Dim Results(1) As String

        Try
            ' Same dispatch rule as the parameter read: Or evaluates both flags, and either one
            ' runs the save on this thread.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localSaveRecipeConfigurationProcess(ConfigurationFilePath)
            Else
                Dim id As String = System.Guid.NewGuid.ToString

                SyncLock m_RecipeConfigQueue
                    ' The payload is only the resolved path, under the request name
                    ' "localSaveRecipeConfiguration", tagged with the new GUID.
                    m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localSaveRecipeConfiguration", ConfigurationFilePath, id))
                End SyncLock

                'Wait for response
                ' Polls every 50 ms until the reply for this id is present.
                Dim cno As ClassNameAndObject = TakeRecipeConfigResponse(id)
                ' The reply Value is cast to a String array. If it holds anything else, the cast
                ' throws and the handler below returns the error pair.
                Return CType(cno.Value, String())
            End If


        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSaveRecipeConfiguration: Main Exception: " & ex.Message)
            ' Builds the error pair inline and logs only the exception message.
            Return New String() {"Error", "Error saving recipe configuration"}
        End Try

    End Function

End Class
