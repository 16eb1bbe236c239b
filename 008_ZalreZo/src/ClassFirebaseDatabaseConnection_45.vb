' Connects the program's NoSQL connection layer to a Firebase realtime database through
' FirebaseClient: a table is a child path and a row is a child node whose key is built from the
' row's DateAndTime value plus its indexed values. Writes build that key with RowKey and KeyPart,
' and reads turn each key back into a DateAndTime field with KeyTime. Every request runs
' synchronously by waiting on the returned Task. Connect must run first because it creates the
' client every other call uses. Most inserts and deletes target DBTable.TableName, so a call such
' as GetTable must set that name before them. Each public operation tracks its own failure flag in
' the shared m_NoSQLSystemErrors dictionary: the flag is added on failure and removed, with an
' "OK" system log, on the next success.
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports CallaTec
Imports System.Globalization
Imports System.Math
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Firebase.Database
Imports Firebase.Database.Query
Imports System.Threading.Tasks
Imports System.Threading
Partial Class ClassFirebaseDatabaseConnection_45
    Inherits ClassNoSQLDatabaseConnection_45
    ''' <summary>
    ''' Client created by Connect and disposed by CloseConnection. Until Connect runs it is Nothing,
    ''' so any request method that runs earlier fails inside its own Try and logs the error.
    ''' </summary>
    Private DBConnection As FirebaseClient
    Private DBTimeout As New TimeSpan(0, 0, 30)
    ''' <summary>
    ''' Copies the connection settings into the base-class fields, then builds the client for
    ''' DBConnectionProps.Host. On any exception the state becomes ErrorOpeningDB and the
    ''' DatabaseConnection1 failure flag is set. On success a flag left by an earlier failure is
    ''' cleared.
    ''' </summary>
    Public Overrides Sub Connect(ByVal dbConnProps As ClassDBConnectionProperties)
        Try
            DBConnectionProps = dbConnProps
            DBName = dbConnProps.Database
            BulkCopyTimeout = dbConnProps.BulkCopyTimeout
            Timeout = dbConnProps.Timeout
            NumberOfRetries = dbConnProps.NumberOfRetries
            ReconnectTime = dbConnProps.ReconnectTime
            ' The token factory reads the DBConnectionProps field each time the client asks for a
            ' token and returns SecretAccessKey as an already completed Task. If that field is
            ' reassigned later, later requests use the new key.
            DBConnection = New FirebaseClient(DBConnectionProps.Host, New FirebaseOptions() With {
              .AuthTokenAsyncFactory = Function() Task.FromResult(DBConnectionProps.SecretAccessKey)
            })
            ' State is set to Open before the existence check, so it is already Open whichever
            ' branch below runs.
            State = ClassEnumerations_45.ConnectionStateTypes_45.Open
            ' A message is written when the alarm log is on, or when the data log is on and its
            ' group filter is empty or equals this connection's Name. The same guard appears
            ' before every custom log line in this class.
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                FENREVELLogs.LogCustomString(Name, "Connect: Trying connection to engine: DBConnectionString: " & DBConnectionString)
            End If
            ' CheckDBExists in this class returns True for any input, so with this implementation
            ' the Else branch is the one that runs.
            If CheckDBExists(DBConnectionString, DBName) = False Then
                If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                    FENREVELLogs.LogCustomString(Name, "Connect: Database " & DBName & " did not exist")
                End If
            Else
                State = ClassEnumerations_45.ConnectionStateTypes_45.Open
                If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                    FENREVELLogs.LogCustomString(Name, "Connect: Opened database " & DBName)
                End If
            End If
            ' Failure flags use the key GroupType & "_+_" & Name & "_+_" & operation. A present
            ' key means the last attempt of that operation failed. Removing it and logging "OK"
            ' only when it is present gives one recovery message per run of failures. The SyncLock
            ' is needed because m_NoSQLSystemErrors is shared with other connections.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_DatabaseConnection1")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            State = ClassEnumerations_45.ConnectionStateTypes_45.ErrorOpeningDB
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = Name)) Then
                FENREVELLogs.LogCustomString(Name, "Connect: Exception: " & ex.Message)
            End If
            ' The stack-trace system error is logged on every failure. The ContainsKey check below
            ' keeps Add from throwing when the flag is already present after an earlier failure.
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DatabaseConnection1") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Produces a fixed-width key made of a "yyyy-MM-dd HH:mm:ss" timestamp, an underscore, and
    ''' three zero-padded millisecond digits. For example, 13:05:07.042 gives "…13:05:07_042", 23
    ''' characters in all. Because every field is zero-padded, ordinal order of these keys matches
    ''' time order. This is what lets OrderByKey, LimitToFirst and EndAt treat keys as time ranges.
    ''' </summary>
    Private Shared Function RowKey(ByVal dt As DateTime) As String
        Return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "_" &
               dt.ToString("fff", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Appends "_" and the escaped form of each indexed value, in the order given. For example, the
    ''' time key above with the value "Pump 1" becomes "…13:05:07_042_Pump~00201". Rows with the
    ''' same millisecond but different indexed values therefore get different nodes. Rows that match
    ''' on both time and values share a key, and the later write lands on the same node.
    ''' </summary>
    Private Shared Function RowKey(ByVal dt As DateTime,
                                   ByVal indexedValues As IEnumerable(Of String)) As String
        Dim sb As New StringBuilder(RowKey(dt))
        For Each v As String In indexedValues
            sb.Append("_")
            sb.Append(KeyPart(v))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Keeps ASCII letters, digits, '-' and '_', and replaces every other UTF-16 code unit with '~'
    ''' plus four uppercase hex digits. For example, "a.b" becomes "a~002Eb", which keeps '.' and
    ''' other characters Firebase rejects in keys out of the path. '~' is escaped too (as ~007E), so
    ''' every '~' in the output starts an escape. A Nothing value gives an empty string.
    ''' </summary>
    Private Shared Function KeyPart(ByVal value As String) As String
        Dim sb As New StringBuilder()
        For Each ch As Char In If(value, "")
            If (ch >= "a"c AndAlso ch <= "z"c) OrElse
           (ch >= "A"c AndAlso ch <= "Z"c) OrElse
           (ch >= "0"c AndAlso ch <= "9"c) OrElse
           ch = "-"c OrElse ch = "_"c Then
                sb.Append(ch)
            Else
                sb.Append("~"c)
                sb.Append(AscW(ch).ToString("X4"))
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Inverts RowKey for reading. If the first 19 characters are not a "yyyy-MM-dd HH:mm:ss"
    ''' timestamp, or the key is Nothing or shorter than 19 characters, the key string itself is
    ''' returned, so the result is either a Date or a String.
    ''' </summary>
    Private Shared Function KeyTime(ByVal key As String) As Object
        Dim dt As DateTime
        If key Is Nothing OrElse key.Length < 19 OrElse
    Not DateTime.TryParseExact(key.Substring(0, 19),
        "yyyy-MM-dd HH:mm:ss",
        CultureInfo.InvariantCulture,
        DateTimeStyles.None, dt) Then
            Return key
        End If
        ' The millisecond part is the run of characters after position 19 up to the next '_'. For
        ' example, "…13:05:07_042_Pump~00201" yields "042", and 42 ms is added. NumberStyles.None
        ' accepts digits only. If that part is missing or not purely digits, the result keeps
        ' whole-second precision.
        If key.Length > 20 AndAlso key(19) = "_"c Then
            Dim rest As String = key.Substring(20)
            Dim nextUnderscore As Integer = rest.IndexOf("_"c)
            If nextUnderscore >= 0 Then rest = rest.Substring(0, nextUnderscore)
            Dim ms As Integer
            If Integer.TryParse(rest, NumberStyles.None,
                        CultureInfo.InvariantCulture, ms) Then
                dt = dt.AddMilliseconds(ms)
            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Exceptions from Dispose are swallowed, so the state always ends as Closed.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            If DBConnection IsNot Nothing Then
                DBConnection.Dispose()
            End If
        Catch ex As Exception
        End Try
        State = ClassEnumerations_45.ConnectionStateTypes_45.Closed
    End Sub
    ''' <summary>
    ''' Replaces DBTable with a DataTable holding the first Limit nodes of the table in key order;
    ''' the default of 1 gives a single node. With time-based keys these are the oldest rows.
    ''' Setting DBTable.TableName also picks the path that InsertRecord, DeleteRecord and the other
    ''' DBTable-based methods write to.
    ''' </summary>
    Public Overrides Sub GetTable(ByVal TableName As String, Optional ByVal Limit As Integer = 1)
        Try
            If DBTable Is Nothing Then
                DBTable = New DataTable
            End If
            DBTable.TableName = TableName
            Dim dynCollMaster As Task(Of IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject))) = DBConnection.Child(TableName).OrderByKey().LimitToFirst(Limit).OnceAsync(Of SerializableDynamicObject)()

            dynCollMaster.Wait()
            ' ConvertDataToDataTable returns a new DataTable, so the table created above is
            ' discarded and the name must be assigned again on the next line.
            DBTable = ConvertDataToDataTable(dynCollMaster.Result)
            DBTable.TableName = TableName
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_GetTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_GetTable") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_GetTable", True)
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' TableData must be the collection returned by OnceAsync, otherwise the CType cast throws;
    ''' this method has no Try of its own. Each node becomes one dictionary. "DateAndTime" comes
    ''' from the node key via KeyTime, and every stored property follows it. Dictionary.Add would
    ''' throw if a node also held a property named "DateAndTime". The insert methods never store
    ''' one, because they turn that column into the key.
    ''' </summary>
    Public Overrides Function GetTableData(ByVal TableData As Object, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Dim ret As New List(Of Dictionary(Of String, Object))
        Dim dynamicCollection As IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject)) = CType(TableData, IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject)))
        If dynamicCollection.Count < 1 Then
            Return ret
        End If
        For Each record As FirebaseObject(Of SerializableDynamicObject) In dynamicCollection

            Dim rec As New Dictionary(Of String, Object)
            rec.Add("DateAndTime", KeyTime(record.Key))

            For Each kvp In record.Object._dynamicProperties
                rec.Add(kvp.Key, kvp.Value)
            Next

            ret.Add(rec)
        Next

        Return ret
    End Function
    Public Overrides Sub CreateTable(ByVal TableName As String, ByVal Columns As List(Of TableColumn))

    End Sub
    Public Overrides Function TableExists(TableName As String) As Boolean
        Return True
    End Function
    Public Overrides Sub AddColumns(ByVal Columns As List(Of TableColumn))

    End Sub
    ''' <summary>
    ''' Only text that starts with "Drop Table " (case-sensitive) does anything. The rest of the
    ''' text, with that prefix removed, is used as the path to delete; for example, "Drop Table
    ''' Readings" deletes the node "Readings". Any other statement returns True without a request.
    ''' </summary>
    Public Overrides Function ExecuteStmt(ByVal SQLCmd As String) As Boolean
        If SQLCmd.StartsWith("Drop Table ") Then Return DropTable(SQLCmd.Replace("Drop Table ", ""))
        Return True
    End Function

    ''' <summary>
    ''' Deletes the whole node at TableName with one request. This method has no Try, so a failed
    ''' delete surfaces from Wait as an AggregateException to the caller.
    ''' </summary>
    Public Function DropTable(ByVal TableName As String) As Boolean
        Dim dbCursor As Task = DBConnection.Child(TableName).DeleteAsync()
        dbCursor.Wait()
        Return True
    End Function
    Public Overrides Function ExecuteStoredProc(ByVal Record As List(Of TableColumn)) As Boolean

        Return True
    End Function

    ''' <summary>
    ''' Handles only two parts of a SQL-like command, found by splitting on single spaces. The word
    ''' after "from" is the table path, and the word after "limit" is the row limit; keyword case is
    ''' ignored. For example, "SELECT * FROM Readings LIMIT 10" reads the first 10 nodes of
    ''' "Readings" in key order. Other clauses are ignored. On failure the catch ends without a
    ''' Return, so the caller gets Nothing rather than an empty list.
    ''' </summary>
    Public Overrides Function ExecuteReader(ByVal SQLCmd As String, ByVal Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
        Try
            Dim TableName As String = ""
            Dim ret As New List(Of Dictionary(Of String, Object))
            Dim dynamicCollection As Task(Of IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject))) = Nothing

            Dim hasFrom As Boolean = False
            Dim hasLimit As Boolean = False
            Dim limitsize As Integer = 0

            For Each word As String In SQLCmd.Split(" ").ToList()
                If hasFrom = True Then
                    TableName = word
                    hasFrom = False
                End If
                If word.ToLower.Equals("from") Then
                    hasFrom = True
                End If

                ' Once "limit" is seen, hasLimit stays True, so every later word also goes through
                ' CInt and the last one wins. In "… LIMIT 10 ;" the ";" makes CInt throw, and the
                ' command fails in the catch.
                If hasLimit = True Then
                    limitsize = CInt(word)
                End If
                If word.ToLower.Equals("limit") Then
                    hasLimit = True
                End If
            Next
            If hasLimit = True Then
                dynamicCollection = DBConnection.Child(TableName).OrderByKey().LimitToFirst(limitsize).OnceAsync(Of SerializableDynamicObject)()
            Else
                dynamicCollection = DBConnection.Child(TableName).OrderByKey().OnceAsync(Of SerializableDynamicObject)()
            End If

            dynamicCollection.Wait()
            ret = GetTableData(dynamicCollection.Result, Columns)
            DBTableRecordCount = ret.Count

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ExecuteReader")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock

            Return ret
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ExecuteReader") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ExecuteReader", True)
                End If
            End SyncLock
        End Try
    End Function
    Public Overrides Sub DropIndex(ByVal IndexName As String)


    End Sub
    Public Overrides Sub CreateIndex(ByVal IndexName As String, ByVal Unique As Boolean, ByVal Keys As String)


    End Sub
    ''' <summary>
    ''' Query is a child key under DBTable.TableName. The result is the table's row count before the
    ''' delete minus the count after it; each count downloads the whole table. Deleting a key that
    ''' does not exist gives 0. If RowCount fails it returns 0, so a failed count after the delete
    ''' makes the result equal to the count before it.
    ''' </summary>
    Public Overrides Function DeleteRecord(ByVal Query As String) As Integer

        Try
            Dim NumRecordsbefore As Integer = RowCount(DBTable.TableName)
            Dim dbCursor As Task = DBConnection.Child(DBTable.TableName).Child(Query).DeleteAsync()
            ' Wait rethrows a faulted request as an AggregateException, which the catch below
            ' logs.
            dbCursor.Wait()
            If dbCursor.Status.Equals(TaskStatus.RanToCompletion) = False Then
                Last_Execute_Error = dbCursor.Exception.Message
                Return 0
            End If
            Return NumRecordsbefore - RowCount(DBTable.TableName)
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteRecord") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteRecord", True)
                End If
            End SyncLock
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Deletes every node of DBTable.TableName whose key sorts before the cut-off date. The time of
    ''' day in startDate is dropped. For example, 15:30 on day D gives the cut-off "D", so every key
    ''' from earlier days is deleted and all keys from day D stay. A key for the start of day D is
    ''' longer than the cut-off and so sorts after it.
    ''' </summary>
    Friend Sub DeleteRowsBefore(ByVal startDate As DateTime)
        ' cut-off in textual form (e.g. "1970-01-01")
        Dim cutOff As String = startDate.ToString("yyyy-MM-dd",
                                        CultureInfo.InvariantCulture)
        ' EndAt returns keys up to and including cutOff in key order. The ordinal check below then
        ' removes any key equal to cutOff from the set to delete.
        Dim ret As Task(Of IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject))) = DBConnection.Child(DBTable.TableName).OrderByKey().EndAt(cutOff).OnceAsync(Of SerializableDynamicObject)()

        ret.Wait()
        ' All keys are now "yyyy-MM-dd HH:mm:ss_111" → safe to compare lexically
        For Each record As FirebaseObject(Of SerializableDynamicObject) In ret.Result
            If String.CompareOrdinal(record.Key, cutOff) < 0 Then
                ' Nodes are deleted one request at a time, and each request is awaited before the
                ' next. This method has no Try, so an error stops the loop and propagates to the
                ' caller with the earlier deletes already done.
                DBConnection.Child(DBTable.TableName).Child(record.Key).DeleteAsync().Wait()
            End If
        Next
    End Sub
    ''' <summary>
    ''' With a non-default DateTime, deletes all rows from days before that date and returns how
    ''' many rows disappeared, using the count taken at the start. With the default Date, it falls
    ''' through to the single delete request below and returns the same difference. Field is not
    ''' read.
    ''' </summary>
    Public Overrides Function DeleteManyRecords(ByVal Field As String, ByVal DateTime As Date) As Integer

        Try
            Dim Query = ""
            DBTableRecordCount = RowCount(DBTable.TableName)

            If DateTime <> Nothing Then
                DeleteRowsBefore(DateTime)
                Return DBTableRecordCount - RowCount(DBTable.TableName)
            End If

            Dim dbCursor As Task = DBConnection.Child(DBTable.TableName).Child(Query).DeleteAsync()
            dbCursor.Wait()
            If dbCursor.Status.Equals(TaskStatus.RanToCompletion) = False Then
                Last_Execute_Error = dbCursor.Exception.Message
                Return 0
            End If
            Return DBTableRecordCount - RowCount(DBTable.TableName)
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_DeleteManyRecords") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_DeleteManyRecords", True)
                End If
            End SyncLock
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' The "DateAndTime" column becomes the node key and is not stored as a property. Each other
    ''' column is stored as a property, including ones whose value is Nothing. Non-null values of
    ''' indexed columns are also appended to the key in the order of Record. CDate converts the
    ''' timestamp, using the current culture when the value is a string.
    ''' </summary>
    Public Overrides Function InsertRecord(ByVal Record As List(Of TableColumn)) As Boolean
        Try

            Dim sdo As New SerializableDynamicObject()
            Dim recordid As String = ""
            Dim recordidavailable = False
            Dim indexedCols As New List(Of String)
            Dim timestamp As Date
            For Each tablecol As TableColumn In Record
                If tablecol.Name.Equals("DateAndTime") Then
                    timestamp = CDate(tablecol.Value)
                    recordidavailable = True
                Else
                    If tablecol.Indexed AndAlso tablecol.Value IsNot Nothing Then
                        indexedCols.Add(CStr(tablecol.Value))
                    End If
                    sdo.AddProperty(tablecol.Name, tablecol.Value)
                End If
            Next
            If recordidavailable = True Then
                ' Without a DateAndTime column no key is built here, and recordid keeps its
                ' initial value.
                recordid = RowKey(timestamp, indexedCols)
            End If
            Dim jsonData As String = Newtonsoft.Json.JsonConvert.SerializeObject(sdo)
            ' PutAsync writes the serialized JSON at table/key with a 5-second timeout, replacing
            ' whatever node already has that key, so inserting the same key twice keeps only the
            ' last write.
            Dim dbCursor As Task = DBConnection.Child(DBTable.TableName).Child(recordid).PutAsync(jsonData, TimeSpan.FromSeconds(5))
            dbCursor.Wait()
            If dbCursor.Status.Equals(TaskStatus.RanToCompletion) = False Then
                Last_InsertRecord_Error = dbCursor.Exception.Message
                Return False
            End If
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertRecord")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertRecord") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertRecord", True)
                End If
            End SyncLock
            Last_InsertRecord_Error = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Values holds rows whose items line up by index with Columns; a row longer than Columns
    ''' throws in the loop and lands in the catch. Rows are written one request at a time. The first
    ''' failed write returns False and leaves the rows before it stored. A Nothing item is skipped
    ''' completely, so unlike InsertRecord it is neither stored nor added to the key. DateTime.Parse
    ''' reads the timestamp with the current culture.
    ''' </summary>
    Public Overrides Function InsertManyRecords(ByVal Columns As List(Of TableColumn), ByVal Values As List(Of List(Of Object))) As Boolean
        Try
            Dim recordid As String = ""
            For Each row In Values
                Dim sdo As New SerializableDynamicObject()
                If row.Count = 0 Then
                    Continue For
                End If
                Dim recordidavailable As Boolean = False
                Dim indexedColumns As New List(Of String)
                Dim timestamp As Date
                For i As Integer = 0 To row.Count - 1
                    If row(i) Is Nothing Then
                        Continue For
                    End If
                    If Columns(i).Name.Equals("DateAndTime") Then
                        timestamp = DateTime.Parse(CStr(row(i)))
                        recordidavailable = True
                    Else
                        If Columns(i).Indexed Then
                            indexedColumns.Add(CStr(row(i)))
                        End If
                        ' ConvertStringToObject turns each item into the value type of its column
                        ' before it is stored, so numbers and booleans are stored as JSON values
                        ' of that type.
                        sdo.AddProperty(Columns(i).Name, ConvertStringToObject(Columns(i).Type, row(i)))
                    End If
                Next
                If recordidavailable = True Then
                    recordid = RowKey(timestamp, indexedColumns)
                Else
                    ' A row without DateAndTime has no key of its own and produces no write.
                    Continue For
                End If
                Dim jsonData As String = Newtonsoft.Json.JsonConvert.SerializeObject(sdo)
                ' Removes ".0" after a digit when a comma, '}' or ']' follows, so a whole-number
                ' double written as 5.0 is stored as 5. For example, {"a":5.0,"b":2.50} becomes
                ' {"a":5,"b":2.50}.
                jsonData = Regex.Replace(jsonData, "(?<=\d)\.0(?=[,}\]])", "")
                Dim dbCursor As Task = DBConnection.Child(DBTable.TableName).Child(recordid).PutAsync(jsonData, TimeSpan.FromSeconds(5))
                dbCursor.Wait()
                If dbCursor.Status.Equals(TaskStatus.RanToCompletion) = False Then
                    Last_InsertRecord_Error = dbCursor.Exception.Message
                    Return False
                End If

            Next

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_InsertManyRecords")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_InsertManyRecords") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_InsertManyRecords", True)
                End If
            End SyncLock
            Last_InsertManyRecords_Error = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function ColumnsInIndex(ByVal IndexName As String) As List(Of String)
        Return New List(Of String)
    End Function
    ''' <summary>
    ''' Infers the column list from the first node of the table in key order only. DateAndTime
    ''' always comes first as a DateTime column. Every property of that one node follows as a String
    ''' column, using a cleaned field name plus the raw property key. Properties that appear only in
    ''' later nodes are not listed. An empty table name, an empty table or an error all give an
    ''' empty list.
    ''' </summary>
    Public Overrides Function ColumnsInTable() As List(Of TableColumn)
        Dim CInTable = New List(Of TableColumn)
        Try
            If String.IsNullOrEmpty(DBTable.TableName) = True Then
                Return CInTable
            End If

            Dim dynamicCollection As Task(Of IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject))) = DBConnection.Child(DBTable.TableName).OrderByKey().LimitToFirst(1).OnceAsync(Of SerializableDynamicObject)()
            dynamicCollection.Wait()
            If dynamicCollection.Result.Count < 1 Then
                Return CInTable
            End If

            CInTable.Add(New TableColumn("DateAndTime", "DateAndTime", ClassFENREVELProperties.DataTypeDBTypes.DateTimeData, False, Nothing))

            For Each prop In dynamicCollection.Result(0).Object._dynamicProperties
                CInTable.Add(New TableColumn(FENREVELDataLog.CleanDBFieldName(prop.Key, True, DBProviderTypes.Firebase, False, False, ModuleCommon.CleanDBFieldTypes.Complete), prop.Key, ClassFENREVELProperties.DataTypeDBTypes.StringData, False, Nothing))
            Next
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_ColumnsInTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_ColumnsInTable") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_ColumnsInTable", True)
                End If
            End SyncLock
        End Try
        Return CInTable
    End Function
    ''' <summary>
    ''' Returns False for every table and column. The body only clears an earlier IsColumnInTable
    ''' failure flag.
    ''' </summary>
    Public Overrides Function IsColumnInTable(ByVal TableName As Object, ByVal ColumnName As String) As Boolean
        Try
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_IsColumnInTable")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_IsColumnInTable") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_IsColumnInTable", True)
                End If
            End SyncLock
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Counts rows by downloading every node of the table, so the cost grows with the table's size.
    ''' Any error returns 0, the same value as an empty table.
    ''' </summary>
    Public Overrides Function RowCount(ByVal TableName As String) As Integer
        Try
            Dim dynamicCollection As Task(Of IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject))) = DBConnection.Child(TableName).OrderByKey().OnceAsync(Of SerializableDynamicObject)()
            dynamicCollection.Wait()
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_RowCount") = True Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_RowCount")
                    FENREVELLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return dynamicCollection.Result.Count
        Catch ex As Exception
            If (FENREVELLogs.m_LogTransactionsAlarmLog = True) OrElse (FENREVELLogs.m_LogTransactionsDataLog = True And (FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then
                FENREVELLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            End If
            FENREVELLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, 1, Me.GetType.Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_RowCount") = False Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_RowCount", True)
                End If
            End SyncLock
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Builds the provider type map once, on the first call, and reuses it afterwards. Several
    ''' types share a name: NChar, NVarchar, Varchar and StringData all map to "text", and
    ''' ShortInteger and SByteInteger map to "smallint". GetDBFieldType throws for a type that is
    ''' not in the map. GetDBFieldName returns the first entry whose name matches and throws
    ''' InvalidOperationException when none does.
    ''' </summary>
    Public Overrides Function GetDotNetToDBField() As IDictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
        If DBtypeProvider Is Nothing Then
            DBtypeProvider = New Dictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData) = "double precision"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.BooleanData) = "boolean"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.IntegerData) = "integer"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.StringData) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.DateTimeData) = "timestamp with time zone"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData) = "real"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.LongInteger) = "bigint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.ShortInteger) = "smallint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.SByteInteger) = "smallint"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NChar) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.NVarchar) = "text"
            DBtypeProvider(ClassFENREVELProperties.DataTypeDBTypes.Varchar) = "text"
        End If
        Return DBtypeProvider
    End Function
    Public Overrides Function GetDBFieldType(ByVal DBFieldType As ClassFENREVELProperties.DataTypeDBTypes) As String
        Return GetDotNetToDBField().Item(DBFieldType)
    End Function
    Public Overrides Function GetDBFieldName(ByVal DBFieldName As String) As ClassFENREVELProperties.DataTypeDBTypes
        Return GetDotNetToDBField().First(Function(kvp) kvp.Value.Equals(DBFieldName)).Key
    End Function
    Private Function GetDBFieldDataTypeFromString(ByVal DBFieldType As String) As ClassFENREVELProperties.DataTypeDBTypes
        Select Case DBFieldType.ToLower
            Case "single"
                Return ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData
            Case "double"
                Return ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
            Case "int16"
                Return ClassFENREVELProperties.DataTypeDBTypes.ShortInteger
            Case "int32"
                Return ClassFENREVELProperties.DataTypeDBTypes.IntegerData
            Case "integer"
                Return ClassFENREVELProperties.DataTypeDBTypes.IntegerData
            Case "int64"
                Return ClassFENREVELProperties.DataTypeDBTypes.LongInteger
            Case "boolean"
                Return ClassFENREVELProperties.DataTypeDBTypes.BooleanData
            Case "string"
                Return ClassFENREVELProperties.DataTypeDBTypes.StringData
            Case "datetime"
                Return ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
            Case "timestamp with time zone"
                Return ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
            Case "character varying(256)"
                Return ClassFENREVELProperties.DataTypeDBTypes.StringData
        End Select
    End Function
    Private Function CheckDBExists(ByVal connectionStr As String, ByVal dbname As String) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Columns come only from the first node's properties and are all typed String. Values are
    ''' converted to text when they are assigned. A later node with a property that node lacks makes
    ''' row(kvp.Key) throw, which GetTable's catch logs. Node keys are not copied, so unlike
    ''' GetTableData the table has no DateAndTime column. An empty collection gives a table with no
    ''' columns and no rows.
    ''' </summary>
    Private Function ConvertDataToDataTable(dynRecords As IReadOnlyCollection(Of FirebaseObject(Of SerializableDynamicObject))) As DataTable
        Dim dt As New DataTable()
        If dynRecords.Count < 1 Then
            Return dt
        End If
        For Each kvp In dynRecords(0).Object._dynamicProperties
            dt.Columns.Add(kvp.Key, GetType(String))
        Next
        For Each record As FirebaseObject(Of SerializableDynamicObject) In dynRecords
            Dim row As DataRow = dt.NewRow()
            For Each kvp In record.Object._dynamicProperties
                row(kvp.Key) = kvp.Value
            Next
            dt.Rows.Add(row)
        Next

        Return dt
    End Function



End Class
