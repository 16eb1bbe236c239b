' Imports recipe definitions from CSV along with a database field list for each recipe, and
' fetches recipe CSV strings; each entry point sits behind a permission check. Each public entry
' point checks two named permissions through OASUsers.ValidUserID. It then runs the work on the
' calling thread, or, while the runtime is running and the caller did not ask for a direct call,
' puts the arguments and a new GUID on the shared m_RecipeConfigQueue and waits for the response
' keyed by that GUID. Results come back as two-element string arrays whose first entry is "Error"
' on failure. The field import first runs the plain recipe import, then rebuilds DBFields for each
' named recipe from that recipe's own CSV block.
Imports System.Collections.Concurrent

Partial Friend Class OASRecipes

#Region "InternalMethods"

    ''' <summary>
    ''' Requires both the AddRecipe and SetRecipeParameter rights. The first failing check returns
    ''' the error pair with the validator's message appended, and nothing is imported. Any
    ''' exception, including one raised while waiting on the queue, is logged when m_LogErrors is
    ''' set and turned into a generic error pair rather than thrown.
    ''' </summary>
    Friend Shared Function SecureCSVImportRecipesWithFields(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBValues() As Object, ByVal CallDirectly As Boolean, ByVal locCSV_DB_With_Fields As BrilaRel.CSV_DB_With_Fields, ByVal UseProtobuf As Boolean) As String()

        ' Index 0 carries the status ("Error" on failure) and index 1 the message.
        Dim ReturnValues(1) As String
        Dim SecMess As String

        Try

            SecMess = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddRecipe", SecMess, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Adding Recipe" & vbCrLf & vbCrLf & SecMess
                Return ReturnValues
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetRecipeParameter", SecMess, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Setting Recipe Parameters" & vbCrLf & vbCrLf & SecMess
                Return ReturnValues
            End If

            Return localCSVImportRecipesWithFields(DBValues, CallDirectly, locCSV_DB_With_Fields, UseProtobuf)
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureCSVImportRecipesWithFields: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error performing CSV Import for Recipes"
        End Try

        Return ReturnValues

    End Function

    ''' <summary>
    ''' Chooses where the import runs: inline when CallDirectly is set or OASRuntime.m_Stopped is
    ''' true, otherwise on whatever drains m_RecipeConfigQueue. The operation name string tells the
    ''' queued entry apart, and the payload carries DBValues, the protobuf container and UseProtobuf
    ''' in that order; CallDirectly is not forwarded. This method has no Try, so failures while
    ''' queueing or waiting surface in the secure wrapper.
    ''' </summary>
    Private Shared Function localCSVImportRecipesWithFields(ByVal DBValues() As Object, ByVal CallDirectly As Boolean, ByVal locCSV_DB_With_Fields As BrilaRel.CSV_DB_With_Fields, ByVal UseProtobuf As Boolean) As String()

        If CallDirectly = True Or OASRuntime.m_Stopped = True Then
            Return localCSVImportRecipesWithFieldsProcess(DBValues, locCSV_DB_With_Fields, UseProtobuf)
        Else
            Dim newGuid As String
            ' A fresh GUID per call pairs this request with its own response when several callers
            ' are waiting at once.
            newGuid = System.Guid.NewGuid.ToString
            Dim linkVariables As ClassNameAndObject
            linkVariables = New ClassNameAndObject("localCSVImportRecipesWithFields", {DBValues, locCSV_DB_With_Fields, UseProtobuf}, newGuid)
            ' The enqueue locks the queue object itself, so any other code that locks the same
            ' object is serialised against it.
            SyncLock (m_RecipeConfigQueue)
                m_RecipeConfigQueue.Enqueue(linkVariables)
            End SyncLock
            ' Blocks the caller, polling every 50 ms, until the queue consumer posts a response
            ' under this GUID. There is no timeout, so this waits as long as the queue is not
            ' drained.
            ' Removing the entry keeps responses from accumulating and lets each GUID be read
            ' once.
            Dim response As ClassNameAndObject = TakeRecipeConfigResponse(newGuid)
            ' The consumer's result travels in Value and is returned as the string array.
            Return response.Value
        End If

    End Function

    ''' <summary>
    ''' Does the actual import. The recipe CSV strings are first handed to
    ''' localCSVImportRecipesProcess, and its result is what gets returned; the field step that
    ''' follows never changes that result unless an exception escapes to the outer Catch. Field data
    ''' comes either from locCSV_DB_With_Fields.CSVDBFields (UseProtobuf) or from DBValues, laid out
    ''' as DBValues(0) = recipe CSV strings followed by name / CSV-array pairs.
    ''' </summary>
    Private Shared Function localCSVImportRecipesWithFieldsProcess(ByVal DBValues() As Object, ByVal locCSV_DB_With_Fields As BrilaRel.CSV_DB_With_Fields, ByVal UseProtobuf As Boolean) As String()

        Dim ReturnValues(1) As String

        Try

            Dim ImportStrings() As String
            ' In the protobuf path DBValues is never read, and in the other path
            ' locCSV_DB_With_Fields is never read.
            If UseProtobuf = True Then
                ImportStrings = locCSV_DB_With_Fields.CSVDBStrings
            Else
                ImportStrings = DBValues(0)
            End If

            ReturnValues = localCSVImportRecipesProcess(ImportStrings)

            Dim locRecipe As ClassRecipe
            Dim locRecipeName As String
            Dim locCSVStrings() As String

            Dim NumDBFields As Integer = 0
            Dim DumIntr1 As Integer, DumIntr2 As Integer, DumIntr3 As Integer
            Dim locString As String

            Dim TagFieldPosn As Integer, FieldNamePosn As Integer, DataTypePosn As Integer, TextLengthPosn As Integer
            Dim NumFields As Integer
            Dim Delimiter As String, TagName As String
            Dim arr() As String
            ' DBFieldArray is reused for every row and cleared at the start of each one; DBFields
            ' is recreated for each recipe and maps cleaned field names to ClassDBField entries.
            Dim DBFieldArray As New List(Of Object)
            Dim DBFields As Dictionary(Of String, Object)
            Dim numFieldValues As Integer, tmpValue As String, TagValue As String, FoundDoubleQuote As Boolean
            Dim NumQuotes As Integer, SkipSecondQuote As Boolean
            Dim locDataType As ClassOASProperties.DataTypeDBTypes, locDataLength As Integer

            Dim LocDBProvider As DBProviderTypes

            If UseProtobuf = True Then
                ' A missing CSVDBFields array leaves NumDBFields at 0, so only the recipe import
                ' runs.
                If locCSV_DB_With_Fields.CSVDBFields Is Nothing = False Then
                    NumDBFields = locCSV_DB_With_Fields.CSVDBFields.Length
                End If
            Else
                ' Each recipe takes two slots after DBValues(0); for example, a length of 5 gives
                ' (5 - 1) / 2 = 2 recipes, read from indexes 1,2 and 3,4.
                NumDBFields = ((DBValues.GetLength(0) - 1) / 2)
            End If

            If NumDBFields > 0 Then

                For FieldCount As Integer = 0 To NumDBFields - 1

                    If UseProtobuf = True Then
                        locRecipeName = locCSV_DB_With_Fields.CSVDBFields(FieldCount).DBName
                        locCSVStrings = locCSV_DB_With_Fields.CSVDBFields(FieldCount).CSVStrings
                    Else
                        ' Slot 2n+1 holds the recipe name and slot 2n+2 holds its CSV string
                        ' array, matching the pair count above.
                        locRecipeName = DBValues((FieldCount * 2) + 1)
                        locCSVStrings = DBValues((FieldCount * 2) + 2)
                    End If

                    Try
                        ' A lookup that throws is treated like an unknown recipe: that block is
                        ' skipped and the loop moves on to the next recipe.
                        locRecipe = Recipes.GetRecipe(locRecipeName)
                    Catch ex As Exception
                        locRecipe = Nothing
                    End Try

                    If locRecipe Is Nothing = False Then

                        ' An exception while handling one recipe's block is swallowed, so later
                        ' recipes are still processed and the returned result is unaffected.
                        Try

                            ' Any provider value not listed in the Select falls back to SQLServer;
                            ' the result is used only when field names are cleaned below.
                            LocDBProvider = DBProviderTypes.SQLServer

                            Select Case locRecipe.DBProvider
                                Case DBProviderTypes.SQLServerDesktop_MDSE
                                    LocDBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                                Case DBProviderTypes.SQLServer
                                    LocDBProvider = DBProviderTypes.SQLServer
                                Case DBProviderTypes.MSAccess
                                    LocDBProvider = DBProviderTypes.MSAccess
                                Case DBProviderTypes.Oracle
                                    LocDBProvider = DBProviderTypes.Oracle
                                Case DBProviderTypes.ODBC
                                    LocDBProvider = DBProviderTypes.ODBC
                                Case DBProviderTypes.mySQL
                                    LocDBProvider = DBProviderTypes.mySQL
                                Case DBProviderTypes.MongoDB
                                    LocDBProvider = DBProviderTypes.MongoDB
                                Case DBProviderTypes.Cassandra
                                    LocDBProvider = DBProviderTypes.Cassandra
                                Case DBProviderTypes.PostgreSQL
                                    LocDBProvider = DBProviderTypes.PostgreSQL
                                Case DBProviderTypes.MariaDB
                                    LocDBProvider = DBProviderTypes.MariaDB
                                Case DBProviderTypes.SQLite
                                    LocDBProvider = DBProviderTypes.SQLite
                                Case DBProviderTypes.InfluxDB
                                    LocDBProvider = DBProviderTypes.InfluxDB
                                Case DBProviderTypes.Redshift
                                    LocDBProvider = DBProviderTypes.Redshift
                                Case DBProviderTypes.Firebase
                                    LocDBProvider = DBProviderTypes.Firebase
                            End Select

                            'Determine fields to be used in CSV strings
                            locString = locCSVStrings(0)
                            ' The first string of each block is the header row. The delimiter is
                            ' the single character right after the first "Tag" in it, defaulting
                            ' to a comma; for example, "Tag;Field Name;Data Type" gives ";". If
                            ' "Tag" ends the header, the comma stays.
                            Delimiter = ","
                            TagFieldPosn = locString.IndexOf("Tag")
                            If TagFieldPosn >= 0 Then
                                If locString.Length > (TagFieldPosn + 3) Then Delimiter = locString.Substring(TagFieldPosn + 3, 1)
                            End If
                            arr = locString.Split(Delimiter)
                            ' Column positions are reset for each recipe and stay -1 when the
                            ' header lacks that exact, case-sensitive title. NumFields counts how
                            ' many of the four titles were found, and later decides when a
                            ' trailing delimiter yields an empty last value.
                            TagFieldPosn = -1
                            FieldNamePosn = -1
                            DataTypePosn = -1
                            TextLengthPosn = -1
                            NumFields = 0
                            DBFields = New Dictionary(Of String, Object)
                            DumIntr1 = 0
                            ' Positions count split pieces from 0, so a header "Tag,Data Type"
                            ' gives TagFieldPosn 0 and DataTypePosn 1.
                            For Each locString In arr
                                Select Case locString
                                    Case "Tag"
                                        TagFieldPosn = DumIntr1
                                        NumFields += 1
                                    Case "Field Name"
                                        FieldNamePosn = DumIntr1
                                        NumFields += 1
                                    Case "Data Type"
                                        DataTypePosn = DumIntr1
                                        NumFields += 1
                                    Case "Text Length"
                                        TextLengthPosn = DumIntr1
                                        NumFields += 1
                                End Select
                                DumIntr1 += 1
                            Next

                            ' Without a Tag column the whole block is ignored and the recipe's
                            ' existing DBFields stay as they are.
                            If TagFieldPosn > -1 Then

                                ' Rows are parsed character by character rather than with Split,
                                ' so that quoted values may contain the delimiter and doubled
                                ' quotes. With a comma, `"A,B",Name` yields "A,B" and "Name": the
                                ' opening quote sends the scan into the inner loop, which stops on
                                ' a quote that is followed by the delimiter once an even number of
                                ' quotes has been seen.
                                For DumIntr1 = 1 To locCSVStrings.GetLength(0) - 1
                                    locString = locCSVStrings(DumIntr1)
                                    DBFieldArray.Clear()
                                    numFieldValues = locString.Length
                                    tmpValue = ""
                                    If numFieldValues > 0 Then
                                        FoundDoubleQuote = False
                                        ' An indexing error leaves the row with the values
                                        ' collected before it; the row is then judged by the Tag
                                        ' check below.
                                        Try
                                            For DumIntr2 = 0 To numFieldValues - 1
                                                ' A value ends at each delimiter. A quote as the
                                                ' very first character is handled here too, so a
                                                ' leading quoted value is scanned like one that
                                                ' follows a delimiter.
                                                If CStr(locString(DumIntr2)) = Delimiter Or (DumIntr2 = 0 And locString(DumIntr2) = """"c) Then
                                                    'End of one value and start of another
                                                    If DumIntr2 > 0 And FoundDoubleQuote = False Then DBFieldArray.Add(tmpValue.Trim)
                                                    FoundDoubleQuote = False
                                                    tmpValue = ""
                                                    ' The quoted-value scan starts only when at least
                                                    ' two more characters follow the current position.
                                                    If (DumIntr2 + 2) < numFieldValues Then
                                                        'Skip next value depending on whether a double quote is found
                                                        If (DumIntr2 > 0 And locString(DumIntr2 + 1) = """"c) Or DumIntr2 = 0 Then
                                                            If DumIntr2 = 0 Then
                                                                DumIntr2 += 1
                                                            Else
                                                                ' Moves past both the delimiter and the opening
                                                                ' quote; at the start of the row only the quote
                                                                ' needs skipping.
                                                                DumIntr2 += 2
                                                            End If
                                                            NumQuotes = 1
                                                            SkipSecondQuote = False
                                                            For DumIntr3 = DumIntr2 To numFieldValues - 1
                                                                If locString(DumIntr3) = """"c Then
                                                                    'Several possible cases
                                                                    '1). No quotes within this data field
                                                                    '2). Quotes on each end of data field
                                                                    '3). Quotes around string with delimiters within string
                                                                    '4). Quotes within a text string that represent inch or seconds indicator
                                                                    NumQuotes += 1
                                                                    ' A quote in the last position closes the value and
                                                                    ' ends the row. It is stored directly because no
                                                                    ' delimiter follows to store it.
                                                                    If DumIntr3 = (numFieldValues - 1) Then
                                                                        DBFieldArray.Add(tmpValue.Trim)
                                                                        tmpValue = ""
                                                                        DumIntr2 = DumIntr3
                                                                        Exit For
                                                                    ElseIf locString(DumIntr3 + 1) = Delimiter And NumQuotes Mod 2 = 0 Then
                                                                        'This is the closing quotation mark
                                                                        DumIntr2 = DumIntr3
                                                                        ' DumIntr2 now points at the closing quote, so the
                                                                        ' outer loop resumes at the delimiter after it, and
                                                                        ' that delimiter stores tmpValue.
                                                                        Exit For
                                                                    End If
                                                                End If
                                                                If SkipSecondQuote = True Then
                                                                    SkipSecondQuote = False
                                                                Else
                                                                    tmpValue &= locString(DumIntr3)
                                                                    Try
                                                                        ' A doubled quote inside a value keeps one quote:
                                                                        ' the first is appended and SkipSecondQuote drops
                                                                        ' the next, so 12"" wide becomes 12" wide.
                                                                        If locString(DumIntr3) = """"c And locString(DumIntr3 + 1) = """"c Then
                                                                            'This is two inch indicators in a row.  The 2nd one is always skipped
                                                                            SkipSecondQuote = True
                                                                        End If
                                                                    Catch ex As Exception
                                                                        ' VB's And evaluates both sides, so the look-ahead
                                                                        ' throws on the last character; the flag set here is
                                                                        ' never read because that was the final pass of the
                                                                        ' scan.
                                                                        SkipSecondQuote = True
                                                                    End Try
                                                                End If
                                                            Next
                                                            If DumIntr3 = (numFieldValues - 1) Then DumIntr2 = DumIntr3
                                                        End If
                                                    ElseIf DumIntr2 = numFieldValues - 1 AndAlso tmpValue.Length = 0 AndAlso DBFieldArray.Count = NumFields - 1 Then
                                                        ' Near the end of the row, a trailing delimiter
                                                        ' produces an empty last value only when exactly one
                                                        ' column is still missing. With NumFields 3, "A,B,"
                                                        ' gives "A", "B" and "".
                                                        If locString(DumIntr2) = Delimiter Then
                                                            DBFieldArray.Add(tmpValue.Trim)
                                                            tmpValue = ""
                                                        End If
                                                    End If
                                                ElseIf DumIntr2 > 0 And DumIntr2 < (numFieldValues - 1) Then
                                                    ' Inside the row, a quote touching a delimiter is
                                                    ' dropped as the edge of a quoted value; other
                                                    ' quotes, such as an inch mark, are kept.
                                                    If (locString(DumIntr2 - 1) = Delimiter Or locString(DumIntr2 + 1) = Delimiter) And locString(DumIntr2) = """"c Then
                                                        'No need to add quote if it is around the entire field which will be stripped off in previous if block
                                                    Else
                                                        tmpValue &= locString(DumIntr2)
                                                    End If
                                                Else
                                                    ' The first and last characters are kept unless they
                                                    ' are quotes.
                                                    If locString(DumIntr2) <> """"c Then
                                                        tmpValue &= locString(DumIntr2)
                                                    End If
                                                End If
                                            Next
                                            ' The final value has no delimiter after it, so it is
                                            ' stored here; an empty final value is not added.
                                            If tmpValue.Length > 0 Then DBFieldArray.Add(tmpValue.Trim) : tmpValue = ""
                                        Catch ex As Exception
                                        End Try
                                    End If
                                    ' A row with no value at the Tag position, including an empty
                                    ' line, is skipped and the remaining rows are still read.
                                    If DBFieldArray.Count <= TagFieldPosn Then Continue For
                                    TagValue = DBFieldArray(TagFieldPosn)
                                    TagName = ""
                                    ' A Field Name column that is absent, short in this row or
                                    ' empty falls back to the Tag value as the name. Either way
                                    ' the name goes through CleanDBFieldName with this recipe's
                                    ' provider, so two rows whose names clean to the same text
                                    ' collide below.
                                    If FieldNamePosn > -1 AndAlso FieldNamePosn < DBFieldArray.Count Then
                                        TagName = DBFieldArray(FieldNamePosn)
                                    End If
                                    If TagName = "" Then
                                        TagName = OASDataLog.CleanDBFieldName(TagValue, True, LocDBProvider, False, False, CleanDBFieldTypes.CleanAsWrapped)
                                    Else
                                        TagName = OASDataLog.CleanDBFieldName(TagName, True, LocDBProvider, False, False, CleanDBFieldTypes.CleanAsWrapped)
                                    End If
                                    ' Text Length defaults to 100 when the column is missing or
                                    ' non-numeric, or when this row is too short, because indexing
                                    ' past the row also lands in the Catch.
                                    If TextLengthPosn > -1 Then
                                        Try
                                            locDataLength = Convert.ToInt32(DBFieldArray(TextLengthPosn))
                                        Catch ex As Exception
                                            locDataLength = 100
                                        End Try
                                    Else
                                        locDataLength = 100
                                    End If
                                    ' The type name is matched case-insensitively; anything
                                    ' unrecognised, or a missing Data Type value, becomes
                                    ' DoubleFloatData. CHAR maps to StringData, while NCHAR has
                                    ' its own type.
                                    If DataTypePosn > -1 AndAlso DataTypePosn < DBFieldArray.Count Then
                                        Select Case CStr(DBFieldArray(DataTypePosn)).ToUpper
                                            Case "BOOLEAN" : locDataType = ClassOASProperties.DataTypeDBTypes.BooleanData
                                            Case "DOUBLE" : locDataType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                            Case "SINGLE" : locDataType = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                            Case "INTEGER" : locDataType = ClassOASProperties.DataTypeDBTypes.IntegerData
                                            Case "STRING" : locDataType = ClassOASProperties.DataTypeDBTypes.StringData
                                            Case "CHAR" : locDataType = ClassOASProperties.DataTypeDBTypes.StringData
                                            Case "NCHAR" : locDataType = ClassOASProperties.DataTypeDBTypes.NChar
                                            Case "VARCHAR" : locDataType = ClassOASProperties.DataTypeDBTypes.Varchar
                                            Case "NVARCHAR" : locDataType = ClassOASProperties.DataTypeDBTypes.NVarchar
                                            Case "DATE/TIME" : locDataType = ClassOASProperties.DataTypeDBTypes.DateTimeData
                                            Case "LONG" : locDataType = ClassOASProperties.DataTypeDBTypes.LongInteger
                                            Case "SHORT" : locDataType = ClassOASProperties.DataTypeDBTypes.ShortInteger
                                            Case "SBYTE" : locDataType = ClassOASProperties.DataTypeDBTypes.SByteInteger
                                            Case Else : locDataType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        End Select
                                    Else
                                        locDataType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                    End If
                                    ' Rows with an empty Tag value add nothing, and for a repeated
                                    ' cleaned name only the first row counts. The Tag value is
                                    ' split on the literal ";x;" with empty entries kept, so
                                    ' "T1;x;T2" passes {"T1","T2"} to ClassDBField.
                                    If TagValue <> "" Then
                                        If DBFields.ContainsKey(TagName) = False Then
                                            Dim tmpValues() As String = {";x;"}
                                            Dim tmpArray() As String = TagValue.Split(tmpValues, StringSplitOptions.None)
                                            DBFields.Add(TagName, New ClassDBField(TagName, tmpArray, locDataType, locDataLength, False))
                                        End If
                                    End If
                                Next

                                ' The new array replaces the recipe's whole field list, in the
                                ' dictionary's enumeration order; when no row produced a field,
                                ' the recipe keeps its previous list.
                                If DBFields.Count > 0 Then
                                    Dim numFields2 As Integer = DBFields.Count
                                    Dim DBFieldArray2(numFields2 - 1) As ClassDBField
                                    If numFields2 > 0 Then
                                        DBFields.Values.CopyTo(DBFieldArray2, 0)
                                    End If
                                    locRecipe.DBFields = DBFieldArray2
                                End If

                            End If

                        Catch ex As Exception

                        End Try

                    End If

                Next

            End If

        Catch ex As Exception
            ' Only failures outside the per-recipe blocks reach here, for example when DBValues(0)
            ' is not a string array. The import result is then replaced by this error pair.
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localCSVImportRecipesWithFields: Main Exception: " & ex.Message)
            ReturnValues = {"Error", "Main Exception Error: " & ex.Message}
        End Try

        Return ReturnValues

    End Function

#End Region

#Region "CSV Tag Values"

    ''' <summary>
    ''' Builds the recipe CSV header as literal column titles joined by the shared CSVDelimiter,
    ''' with "Last Column" as the final title. The titles are used exactly as written, including
    ''' "Tag For For DB Server Name", so anything that matches columns by title must use these exact
    ''' strings.
    ''' </summary>
    Friend Shared Function CSVRecipeHeaderString() As String

        Return "Recipe Name" & CSVDelimiter &
                "Recipe Active" & CSVDelimiter &
                "Use Tag Value To Activate Recipe" & CSVDelimiter &
                "Tag For Activate Recipe" & CSVDelimiter &
                "Recipe Type" & CSVDelimiter &
                "Tag For Execute" & CSVDelimiter &
                "Execution Type" & CSVDelimiter &
                "Execution Rate" & CSVDelimiter &
                "Time Of Day To Execute" & CSVDelimiter &
                "Use Tag Value For Confirmation" & CSVDelimiter &
                "Tag For Confirmation" & CSVDelimiter &
                "Use Tag Value For Errors" & CSVDelimiter &
                "Tag For Errors" & CSVDelimiter &
                "Timeout" & CSVDelimiter &
                "Deadband" & CSVDelimiter &
                "Write Always With No Check" & CSVDelimiter &
                "Skip Null DB Values" & CSVDelimiter &
                "Keep DB Connection Open" & CSVDelimiter &
                "Use Stored Procedure" & CSVDelimiter &
                "Tag Name Field" & CSVDelimiter &
                "Tag Value Field" & CSVDelimiter &
                "DB Provider" & CSVDelimiter &
                "DB Server Name" & CSVDelimiter &
                "Use Tag Value For DB Server Name" & CSVDelimiter &
                "Tag For For DB Server Name" & CSVDelimiter &
                "Url" & CSVDelimiter &
                "MongoDB Srv" & CSVDelimiter &
                "Amazon Region" & CSVDelimiter &
                "Cluster" & CSVDelimiter &
                "Access Key" & CSVDelimiter &
                "Secret Key" & CSVDelimiter &
                "Enable SSL" & CSVDelimiter &
                "SSL Certificate" & CSVDelimiter &
                "SSL Key" & CSVDelimiter &
                "MySQL SSL Mode" & CSVDelimiter &
                "MongoDB Port" & CSVDelimiter &
                "Cassandra Port" & CSVDelimiter &
                "PostgreSQL Port" & CSVDelimiter &
                "SQL Server Port" & CSVDelimiter &
                "Oracle Port" & CSVDelimiter &
                "mySQL Port" & CSVDelimiter &
                "MariaDB Port" & CSVDelimiter &
                "InfluxDB Port" & CSVDelimiter &
                "Redshift Port" & CSVDelimiter &
                "Oracle Use TNS Names File" & CSVDelimiter &
                "Oracle TNS Names Folder" & CSVDelimiter &
                "Database Name" & CSVDelimiter &
                "Use Tag Value For Database Name" & CSVDelimiter &
                "Tag For Database Name" & CSVDelimiter &
                "Table Name" & CSVDelimiter &
                "Use Tag Value For Table Name" & CSVDelimiter &
                "Tag For Table Name" & CSVDelimiter &
                "Use WinNT Authentication" & CSVDelimiter &
                "DB User Name" & CSVDelimiter &
                "DB Password" & CSVDelimiter &
                "Trust Server Certificate" & CSVDelimiter &
                "Connect Timeout" & CSVDelimiter &
                "Command Timeout" & CSVDelimiter &
                "InfluxDB Version" & CSVDelimiter &
                "InfluxDB Url" & CSVDelimiter &
                "InfluxDB Bucket" & CSVDelimiter &
                "InfluxDB Org" & CSVDelimiter &
                "InfluxDB Token" & CSVDelimiter &
                "Query String" & CSVDelimiter &
                "Use Tag Value For Query String" & CSVDelimiter &
                "Tag For Query String" & CSVDelimiter &
                "Allow Delete Without Order By" & CSVDelimiter &
                "OEM Code" & CSVDelimiter &
                "Last Column"

    End Function

    ''' <summary>
    ''' Requires both the GetRecipeNames and GetRecipeParameter rights before returning recipe CSV
    ''' strings; the same SecMess variable receives the validator's message for both checks.
    ''' Exceptions become a logged, generic error pair.
    ''' </summary>
    Friend Shared Function SecureGetCSVRecipeStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CallDirectly As Boolean) As String()

        Dim ReturnValues(1) As String
        Dim SecMess As String

        Try

            SecMess = ""
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeNames", SecMess, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Obtaining Recipe Names" & vbCrLf & vbCrLf & SecMess
                Return ReturnValues
            End If
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetRecipeParameter", SecMess, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Obtaining Recipe Parameters" & vbCrLf & vbCrLf & SecMess
                Return ReturnValues
            End If

            Return localGetCSVRecipeStrings(CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: SecureGetCSVRecipeStrings: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Obtaining Recipe Names"
        End Try

        Return ReturnValues

    End Function

    ''' <summary>
    ''' Uses the same inline-or-queued dispatch as the import. Unlike the import dispatcher, it
    ''' catches its own exceptions and returns an error pair whose text speaks of an export.
    ''' </summary>
    Private Shared Function localGetCSVRecipeStrings(ByVal CallDirectly As Boolean) As String()

        Dim ReturnValues(1) As String

        Try

            If CallDirectly = True Or OASRuntime.m_Stopped = True Then
                Return localGetCSVRecipeStringsProcess()
            Else
                Dim newGuid As String
                newGuid = System.Guid.NewGuid.ToString
                Dim linkVariables As ClassNameAndObject
                ' The payload is Nothing because the work takes no arguments; only the operation
                ' name and the GUID identify the request.
                linkVariables = New ClassNameAndObject("localGetCSVRecipeStrings", Nothing, newGuid)
                SyncLock (m_RecipeConfigQueue)
                    m_RecipeConfigQueue.Enqueue(linkVariables)
                End SyncLock
                ' Waits for the consumer's response under this GUID, as the import path does, and
                ' returns its Value as the string array.
                Dim response As ClassNameAndObject = TakeRecipeConfigResponse(newGuid)
                Return response.Value
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors = True Then OASLogs.LogError("ModuleCommon: localGetCSVRecipeStrings: Main Exception: " & ex.Message)
            Return {"Error", "Errors performing CSV Export of Recipes"}
        End Try

    End Function

#End Region


End Class
