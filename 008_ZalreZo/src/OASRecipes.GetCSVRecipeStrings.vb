' Exports the recipe configuration as delimited text. It produces one row of settings per recipe,
' and in the "with fields" variant also a per-recipe table mapping tags to database fields,
' returned either as a nested object array or as a BrilaRel.CSV_DB_With_Fields_Export. The secure
' entry point checks two user permissions, then either runs the export inline or enqueues a named
' request with a GUID id on m_RecipeConfigQueue and blocks until ProcessRecipeConfigs has stored
' the result in m_RecipeConfigResponses under that id. ProcessRecipeConfigs drains the queue in
' one batch, dispatches each request by name to its Process function, and stores either the result
' or the thrown exception; TakeRecipeConfigResponse picks the reply up and rethrows a stored
' exception. String results report their outcome in element 0 as "Success" or "Error" followed by
' a message, while protobuf results use ErrorString instead.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Class OASRecipes

    ''' <summary>
    ''' Builds the recipe export rows. The array is "Success" followed by one row per non-null
    ''' recipe in key order, or a two-element {"Error", message} when there are none or anything
    ''' throws. Each row joins the recipe's settings with CSVDelimiter in a fixed column order and
    ''' ends with the literal "Last Column". That order is the export format, so inserting a column
    ''' shifts every later one.
    ''' </summary>
    Private Shared Function localGetCSVRecipeStringsProcess() As String()
        Try
            Dim CSVStrings() As String
            Dim NewStrings As List(Of String)
            Dim NewString As String
            Dim RecipeCount As Integer
            Dim Recipe As ClassRecipe
            Dim SortedList As SortedList
            Dim i As Integer

            NewStrings = New List(Of String)
            ' The status marker takes index 0, so recipe rows start at index 1; the RecipeCount
            ' check below discards this marker when no rows follow it.
            NewStrings.Add("Success")

            RecipeCount = 0
            ' Copies the recipes into a non-generic SortedList while holding the lock on the
            ' collection, so the long formatting loop runs without the lock and rows come out
            ' ordered by key. SortedList.Add throws on a duplicate or Nothing key, which would end
            ' in the Catch below.
            SortedList = New SortedList
            SyncLock Recipes.GetRecipes
                For Each item In Recipes.GetRecipes
                    SortedList.Add(item.Key, item.Value)
                Next
            End SyncLock
            For i = 0 To SortedList.Count - 1
                Recipe = SortedList.GetByIndex(i)
                ' Nothing entries are skipped and not counted, so a collection holding only
                ' Nothing values yields the "no Recipes" error.
                If Recipe IsNot Nothing Then
                    NewString = ""
                    ' Text fields pass through FullConvertForExcel, booleans are written as "1" or
                    ' "0", and numbers such as Timeout, ConnectTimeout and CommandTimeout are
                    ' appended with plain ToString.
                    NewString &= FullConvertForExcel(Recipe.Name) & CSVDelimiter
                    If Recipe.RecipeActive Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    If Recipe.UseTagValueToActivateRecipe Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForActivateRecipe) & CSVDelimiter
                    ' There is no Case Else here, so an unlisted RecipeType leaves the cell empty,
                    ' while the delimiter appended after the Select keeps the column count
                    ' unchanged; ExecutionType and MySQLSSLMode below behave the same way.
                    Select Case Recipe.RecipeType
                        Case RecipeTypes.MultipleRecords
                            NewString &= "Narrow Table"
                        Case RecipeTypes.Queued
                            NewString &= "Queued Wide Table"
                        Case RecipeTypes.SingleRecord
                            NewString &= "Wide Table"
                        Case RecipeTypes.OEM
                            NewString &= "OEM"
                        Case RecipeTypes.QueuedMultipleRecord
                            NewString &= "Queued Narrow Table"
                    End Select
                    NewString &= CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.TagForExecute) & CSVDelimiter
                    Select Case Recipe.ExecutionType
                        Case ClassRecipe.ExecutionTypes.Continuous
                            NewString &= "Continuous"
                        Case ClassRecipe.ExecutionTypes.EventDriven
                            NewString &= "EventDriven"
                        Case ClassRecipe.ExecutionTypes.SpecificTimeOfDay
                            NewString &= "SpecificTimeOfDay"
                    End Select
                    NewString &= CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.ExecutionRate.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.TimeOfDayToExecute.ToString) & CSVDelimiter
                    If Recipe.UseTagValueForConfirmation Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForConfirmation) & CSVDelimiter
                    If Recipe.UseTagValueForErrors Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForErrors) & CSVDelimiter
                    NewString &= Recipe.Timeout.ToString & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.FloatDeadband.ToString) & CSVDelimiter
                    If Recipe.WriteAlwaysWithNoCheck Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    If Recipe.SkipNullDBValues Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    If Recipe.KeepDBConnectionOpen Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    If Recipe.UseStoredProcedure Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagNameField) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.TagValueField) & CSVDelimiter
                    ' Unlike the other selects, each Case here appends its own delimiter, and any
                    ' unlisted provider is written as "SQLServer", so this column is never empty.
                    Select Case Recipe.DBProvider
                        Case DBProviderTypes.SQLServerDesktop_MDSE
                            NewString &= "SQLServerDesktop_MDSE" & CSVDelimiter
                        Case DBProviderTypes.SQLServer
                            NewString &= "SQLServer" & CSVDelimiter
                        Case DBProviderTypes.MSAccess
                            NewString &= "MSAccess" & CSVDelimiter
                        Case DBProviderTypes.Oracle
                            NewString &= "Oracle" & CSVDelimiter
                        Case DBProviderTypes.ODBC
                            NewString &= "ODBC" & CSVDelimiter
                        Case DBProviderTypes.mySQL
                            NewString &= "mySQL" & CSVDelimiter
                        Case DBProviderTypes.MongoDB
                            NewString &= "MongoDB" & CSVDelimiter
                        Case DBProviderTypes.Cassandra
                            NewString &= "Cassandra" & CSVDelimiter
                        Case DBProviderTypes.PostgreSQL
                            NewString &= "PostgreSQL" & CSVDelimiter
                        Case DBProviderTypes.MariaDB
                            NewString &= "MariaDB" & CSVDelimiter
                        Case DBProviderTypes.SQLite
                            NewString &= "SQLite" & CSVDelimiter
                        Case DBProviderTypes.InfluxDB
                            NewString &= "InfluxDB" & CSVDelimiter
                        Case DBProviderTypes.Redshift
                            NewString &= "Redshift" & CSVDelimiter
                        Case DBProviderTypes.Firebase
                            NewString &= "Firebase" & CSVDelimiter
                        Case Else
                            NewString &= "SQLServer" & CSVDelimiter
                    End Select
                    NewString &= FullConvertForExcel(Recipe.DBServerName) & CSVDelimiter
                    If Recipe.UseTagValueForDBServerName Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForDBServerName) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.Url) & CSVDelimiter
                    If Recipe.MongoDBSrv Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.AmazonRegion) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.Cluster) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.AccessKey) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.SecretKey) & CSVDelimiter
                    If Recipe.EnableSSL Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.SSLCertificate) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.SSLKey) & CSVDelimiter
                    Select Case Recipe.MySQLSSLMode
                        Case ClassOASProperties.MySQLSSLModes.None
                            NewString &= "None"
                        Case ClassOASProperties.MySQLSSLModes.Preferred
                            NewString &= "Preferred"
                        Case ClassOASProperties.MySQLSSLModes.Required
                            NewString &= "Required"
                    End Select
                    NewString &= CSVDelimiter
                    ' The port columns are written for every recipe whatever its DBProvider,
                    ' always in this fixed order.
                    NewString &= FullConvertForExcel(Recipe.MongoDBPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.CassandraPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.PostgreSQLPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.SQLServerPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.OraclePort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.mySQLPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.MariaDBPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.InfluxDBPort.ToString) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.RedshiftPort.ToString) & CSVDelimiter
                    If Recipe.OracleUseTNSNamesFile Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.OracleTNSNamesFolder) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.DatabaseName) & CSVDelimiter
                    If Recipe.UseTagValueForDatabaseName Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForDatabaseName) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.TableName) & CSVDelimiter
                    If Recipe.UseTagValueForTableName Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForTableName) & CSVDelimiter
                    If Recipe.UseWinNTAuthentication Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.DBUserName) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.DBPassword) & CSVDelimiter
                    If Recipe.TrustServerCertificate Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= Recipe.ConnectTimeout.ToString & CSVDelimiter
                    NewString &= Recipe.CommandTimeout.ToString & CSVDelimiter
                    NewString &= Recipe.InfluxDBVersion.ToString & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.InfluxDBUrl) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.InfluxDBBucket) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.InfluxDBOrg) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.InfluxDBToken) & CSVDelimiter
                    NewString &= FullConvertForExcel(Recipe.QueryString) & CSVDelimiter
                    If Recipe.UseTagValueForQueryString Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.TagForQueryString) & CSVDelimiter
                    If Recipe.AllowDeleteWithoutOrderBy Then
                        NewString &= "1" & CSVDelimiter
                    Else
                        NewString &= "0" & CSVDelimiter
                    End If
                    NewString &= FullConvertForExcel(Recipe.OEMCode) & CSVDelimiter
                    ' A fixed final cell closes every row, so the row keeps the same trailing
                    ' column even when the last real value is empty.
                    NewString &= "Last Column"
                    NewStrings.Add(NewString)
                    RecipeCount += 1
                End If
            Next
            ' With two non-null recipes, NewStrings is {"Success", row1, row2} and is returned as
            ' a three-element array; with none, only "Success" is present and the error pair
            ' replaces it.
            If RecipeCount > 0 Then
                CSVStrings = NewStrings.ToArray
            Else
                ' ReDim with upper bound 1 gives two elements, at indices 0 and 1.
                ReDim CSVStrings(1)
                CSVStrings(0) = "Error"
                CSVStrings(1) = "There are no Recipes to Export"
            End If
            Return CSVStrings
        Catch ex As Exception
            ' Any exception during the copy or the formatting is logged when error logging is on
            ' and reported as an error pair, and no partial rows are returned.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetCSVRecipeStrings: Main Exception: " & ex.Message)
            Dim CSVStrings(1) As String
            CSVStrings(0) = "Error"
            CSVStrings(1) = "Errors performing CSV Export of Recipes"
            Return CSVStrings
        End Try
    End Function

    ''' <summary>
    ''' Entry point for the export with field tables. The user must pass both the "GetRecipeNames"
    ''' and the "GetRecipeParameter" checks, and the first failure is the one reported. The result
    ''' type follows UseProtobuf: a CSV_DB_With_Fields_Export with ErrorString set on failure,
    ''' otherwise a string array {"Error", message}.
    ''' </summary>
    Friend Shared Function SecureGetCSVRecipeStringsWithFields(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        Try
            ' Reason is appended to the message after two line breaks, so whatever text
            ' ValidUserID leaves in it reaches the caller.
            Dim Reason As String = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeNames", Reason, False) = False Then
                If UseProtobuf Then
                    Dim protoReturn As New BrilaRel.CSV_DB_With_Fields_Export
                    protoReturn.ErrorString = "Invalid Security Access for Obtaining Recipe Group Names" & vbCrLf & vbCrLf & Reason
                    Return protoReturn
                Else
                    Dim CSVStrings(1) As String
                    CSVStrings(0) = "Error"
                    CSVStrings(1) = "Invalid Security Access for Obtaining Recipe Group Names" & vbCrLf & vbCrLf & Reason
                    Return CSVStrings
                End If
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", Reason, False) = False Then
                If UseProtobuf Then
                    Dim protoReturn As New BrilaRel.CSV_DB_With_Fields_Export
                    protoReturn.ErrorString = "Invalid Security Access for Obtaining Recipe Parameters" & vbCrLf & vbCrLf & Reason
                    Return protoReturn
                Else
                    Dim CSVStrings(1) As String
                    CSVStrings(0) = "Error"
                    CSVStrings(1) = "Invalid Security Access for Obtaining Recipe Parameters" & vbCrLf & vbCrLf & Reason
                    Return CSVStrings
                End If
            End If
            ' A queued request that threw is rethrown by TakeRecipeConfigResponse and lands in the
            ' Catch below, so the caller gets the same generic error result as for an inline
            ' failure.
            Return localGetCSVRecipeStringsWithFields(CallDirectly, UseProtobuf)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetCSVRecipeStringsWithFields: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Dim protoReturn As New BrilaRel.CSV_DB_With_Fields_Export
                protoReturn.ErrorString = "Error performing CSV Export for Recipes"
                Return protoReturn
            Else
                Dim CSVStrings(1) As String
                CSVStrings(0) = "Error"
                CSVStrings(1) = "Error performing CSV Export for Recipes"
                Return CSVStrings
            End If
        End Try
    End Function

    ''' <summary>
    ''' Chooses where the export runs. With CallDirectly set, or when OASRuntime.m_Stopped is set,
    ''' it runs inline on the calling thread. Otherwise it is handed to ProcessRecipeConfigs through
    ''' the queue, and this thread waits for the reply.
    ''' </summary>
    Private Shared Function localGetCSVRecipeStringsWithFields(ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean) As Object
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localGetCSVRecipeStringsWithFieldsProcess(UseProtobuf)
        End If

        ' The GUID keys the reply in m_RecipeConfigResponses, so concurrent callers each get their
        ' own result.
        Dim id As String = Guid.NewGuid.ToString
        SyncLock m_RecipeConfigQueue
            ' The request name must match a Case in ProcessRecipeConfigs, and Value carries
            ' UseProtobuf as the argument for that Case.
            m_RecipeConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVRecipeStringsWithFields", UseProtobuf, id))
        End SyncLock
        ' Blocks without a timeout and returns only after ProcessRecipeConfigs has handled the
        ' batch containing this id.
        Dim returnObject As ClassNameAndObject = TakeRecipeConfigResponse(id)

        Return returnObject.Value

    End Function


    ''' <summary>
    ''' Assembles the full export. For protobuf, CSVDBStrings holds the recipe rows and CSVDBFields
    ''' holds one entry per non-null recipe with its Name and field table. Otherwise the result is a
    ''' flat object array of "Success", the recipe-row array, then a name and its field-table array
    ''' per recipe, e.g. {"Success", rows, "R1", tableR1, "R2", tableR2}.
    ''' </summary>
    Private Shared Function localGetCSVRecipeStringsWithFieldsProcess(ByVal UseProtobuf As Boolean) As Object
        Dim returnList As New List(Of Object)
        Dim returnValue As New BrilaRel.CSV_DB_With_Fields_Export
        Dim returnFields As New List(Of BrilaRel.CSV_DB_Fields)

        If UseProtobuf Then
            ' The recipe rows carry their own status in element 0, separate from
            ' returnValue.Success, which is set below.
            returnValue.CSVDBStrings = localGetCSVRecipeStringsProcess()
        Else
            returnList.Add("Success")
            returnList.Add(localGetCSVRecipeStringsProcess())
        End If

        ' A second snapshot of the recipes, taken under the same lock, drives the field tables in
        ' key order.
        Dim SortedList As New SortedList
        SyncLock Recipes.GetRecipes
            For Each item In Recipes.GetRecipes
                SortedList.Add(item.Key, item.Value)
            Next
        End SyncLock
        If SortedList.Count > 0 Then
            For i = 0 To SortedList.Count - 1
                Dim rec As ClassRecipe = SortedList.GetByIndex(i)
                If rec IsNot Nothing Then
                    Dim newField As New BrilaRel.CSV_DB_Fields
                    If UseProtobuf Then
                        newField.DBName = rec.Name
                    Else
                        returnList.Add(rec.Name)
                    End If
                    Dim dbFields As ClassDBField() = rec.DBFields
                    ' When DBFields is Nothing, the table stays as two Nothing elements, and the
                    ' recipe still gets a name entry and a table entry.
                    Dim newStrings(1) As String

                    If dbFields IsNot Nothing Then
                        Dim fieldLen As Integer = dbFields.Count
                        ' Resized to fieldLen + 1 elements: the header goes at index 0 and field k
                        ' at index k + 1, so 3 fields give 4 strings.
                        ReDim newStrings(fieldLen)
                        newStrings(0) = "Tag,Field Name,Data Type,Text Length"
                        For k = 0 To fieldLen - 1
                            Dim tagName As String = ""
                            ' Several tags of one field are joined with ";x;", so tags T1 and T2
                            ' become "T1;x;T2", while a single tag is written unchanged.
                            For j = 0 To dbFields(k).Tags.GetLength(0) - 1
                                If j > 0 Then
                                    tagName &= ";x;"
                                End If
                                tagName &= dbFields(k).Tags(j)
                            Next
                            Dim dataType As String
                            ' An unlisted DataType leaves dataType as Nothing, which &
                            ' concatenates as an empty string, so that cell is blank.
                            Select Case dbFields(k).DataType
                                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                                    dataType = "Boolean"
                                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                    dataType = "Double"
                                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                    dataType = "Single"
                                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                                    dataType = "Integer"
                                Case ClassOASProperties.DataTypeDBTypes.StringData
                                    dataType = "String"
                                Case ClassOASProperties.DataTypeDBTypes.NChar
                                    dataType = "NChar"
                                Case ClassOASProperties.DataTypeDBTypes.Varchar
                                    dataType = "Varchar"
                                Case ClassOASProperties.DataTypeDBTypes.NVarchar
                                    dataType = "NVarchar"
                                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                                    dataType = "Date/Time"
                                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                                    dataType = "Long"
                                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                                    dataType = "Short"
                                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                                    dataType = "SByte"
                            End Select
                            ' The joined tags and the field name pass through FullConvertForExcel,
                            ' while the data type name and TextLength are written raw.
                            newStrings(k + 1) = FullConvertForExcel(tagName) & CSVDelimiter & FullConvertForExcel(dbFields(k).DBFieldName) & CSVDelimiter & dataType & CSVDelimiter & dbFields(k).TextLength.ToString
                        Next
                    End If
                    If UseProtobuf Then
                        newField.CSVStrings = newStrings
                        returnFields.Add(newField)
                    Else
                        returnList.Add(newStrings)
                    End If
                End If
            Next
        End If
        If UseProtobuf Then
            returnValue.CSVDBFields = returnFields.ToArray
            returnValue.Success = True
            Return returnValue
        Else
            ' The nested arrays stay single elements of this array, so a caller must read it by
            ' position.
            Return returnList.ToArray
        End If

    End Function

    ''' <summary>
    ''' Runs one batch of queued recipe-configuration requests. The whole queue is drained under its
    ''' lock, the lock is released, and the requests are then handled one at a time in dequeue
    ''' order. A long request therefore delays the later ones in the batch but never blocks
    ''' enqueuing.
    ''' </summary>
    Private Shared Sub ProcessRecipeConfigs()
        Dim qlen As Integer
        Dim tasks() As ClassNameAndObject = System.Array.Empty(Of ClassNameAndObject)

        SyncLock (m_RecipeConfigQueue)
            Dim queued As New List(Of ClassNameAndObject)
            Dim queuedItem As Object = Nothing
            While m_RecipeConfigQueue.TryDequeue(queuedItem)
                queued.Add(DirectCast(queuedItem, ClassNameAndObject))
            End While
            qlen = queued.Count
            ' Exit Sub inside SyncLock still releases the lock, so an empty queue simply returns.
            If qlen < 1 Then Exit Sub
            tasks = queued.ToArray
        End SyncLock

        For i = 0 To qlen - 1
            Dim task As ClassNameAndObject = tasks(i)
            Dim newConfig As ClassNameAndObject = Nothing
            Try

            ' Every name enqueued elsewhere needs a Case here. An unlisted name leaves newConfig
            ' as Nothing, so no reply is stored and its waiter in TakeRecipeConfigResponse keeps
            ' polling without end.
            Select Case task.Name
                Case "localSaveRecipeConfiguration"
                    newConfig = New ClassNameAndObject(task.Name, localSaveRecipeConfigurationProcess(CStr(task.Value)), task.Id)
                Case "localLoadRecipeConfiguration"
                    newConfig = New ClassNameAndObject(task.Name, localLoadRecipeConfigurationProcess(CStr(task.Value)), task.Id)
                Case "localAddRecipe"
                    newConfig = New ClassNameAndObject(task.Name, localAddRecipeProcess(CStr(task.Value)), task.Id)
                Case "localRemoveRecipe"
                    newConfig = New ClassNameAndObject(task.Name, localRemoveRecipeProcess(CStr(task.Value)), task.Id)
                Case "localRemoveRecipes"
                    newConfig = New ClassNameAndObject(task.Name, localRemoveRecipesProcess(task.Value), task.Id)
                Case "localGetRecipeNames"
                    newConfig = New ClassNameAndObject(task.Name, localGetRecipeNamesProcess, task.Id)
                Case "localSetRecipe_Parameter_Values"
                    ' For requests with several arguments, Value is an Object array whose
                    ' positions map in order to the Process function's parameters.
                    Dim parms() As Object = task.Value
                    newConfig = New ClassNameAndObject(task.Name, localSetRecipe_Parameter_ValuesProcess(parms(0), parms(1), parms(2), parms(3)), task.Id)
                Case "localSetRecipe_Parameter_Value"
                    Dim parms() As Object = task.Value
                    newConfig = New ClassNameAndObject(task.Name, localSetRecipe_Parameter_ValueProcess(parms(0), parms(1), parms(2), parms(3)), task.Id)
                Case "localGetRecipe_Parameter_Value"
                    Dim parms() As Object = task.Value
                    newConfig = New ClassNameAndObject(task.Name, localGetRecipe_Parameter_ValueProcess(parms(0), parms(1)), task.Id)
                Case "localGetRecipe_Parameter_Values"
                    Dim parms() As Object = task.Value
                    newConfig = New ClassNameAndObject(task.Name, localGetRecipe_Parameter_ValuesProcess(parms(0), parms(1), parms(2), parms(3)), task.Id)
                Case "localGetCSVRecipeStringsWithFields"
                    newConfig = New ClassNameAndObject(task.Name, localGetCSVRecipeStringsWithFieldsProcess(task.Value), task.Id)
                Case "localCSVImportRecipes"
                    newConfig = New ClassNameAndObject(task.Name, localCSVImportRecipesProcess(task.Value), task.Id)
                Case "localCSVImportRecipesWithFields"
                    Dim parms() As Object = task.Value
                    newConfig = New ClassNameAndObject(task.Name, localCSVImportRecipesWithFieldsProcess(parms(0), parms(1), parms(2)), task.Id)
                Case "localGetCSVRecipeStrings"
                    newConfig = New ClassNameAndObject(task.Name, localGetCSVRecipeStringsProcess(), task.Id)
            End Select
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessRecipeConfigs: " & task.Name & ": Exception: " & ex.Message)
                ' The exception object itself is stored as the reply value, and
                ' TakeRecipeConfigResponse recognises it by type, so a failed request still
                ' releases its waiter.
                newConfig = New ClassNameAndObject(task.Name, ex, task.Id)
            End Try
            ' The waiters take their replies out under this lock (TakeRecipeConfigResponse).
            If newConfig IsNot Nothing Then
                SyncLock m_RecipeConfigResponses
                    ' Dictionary Add throws on a repeated key; the GUID ids keep each key
                    ' distinct.
                    m_RecipeConfigResponses.Add(task.Id, newConfig)
                End SyncLock
            End If

        Next
    End Sub

    ''' <summary>
    ''' Polls every 50 ms, with no upper bound, until ProcessRecipeConfigs has stored the reply to
    ''' request id, and takes it out of m_RecipeConfigResponses under the lock it is stored under.
    ''' A request whose processing threw is thrown again here.
    ''' </summary>
    Private Shared Function TakeRecipeConfigResponse(ByVal id As String) As ClassNameAndObject
        Dim response As Object = Nothing
        Do
            ' Sleeping before the first check means every queued request waits at least 50 ms.
            Thread.Sleep(50)
            SyncLock m_RecipeConfigResponses
                ' response stays Nothing until the reply appears, and only non-Nothing replies are
                ' ever stored, so the loop condition means the request is not yet answered.
                If m_RecipeConfigResponses.TryGetValue(id, response) Then m_RecipeConfigResponses.Remove(id)
            End SyncLock
        Loop While response Is Nothing
        Dim reply As ClassNameAndObject = CType(response, ClassNameAndObject)
        ' Throwing the stored exception object again resets its stack trace to this method.
        If TypeOf reply.Value Is Exception Then Throw DirectCast(reply.Value, Exception)
        Return reply
    End Function
End Class
