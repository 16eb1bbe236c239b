' Provides an abstract base for database connections and the shared helpers it uses to turn typed
' column values into SQL text. Derived classes implement the connect, query, table and index
' operations declared as MustOverride. The base class supplies date formatting, value-to-literal
' conversion, INSERT statement building and batched multi-row inserts. TableColumn carries a
' column's name, type and value between callers and these helpers. InsertManyRecords takes its
' header from ConvertTableColumnToString and each row from CreateRowValues, which hands date
' values to ConvertValueToString. Failures add a key to m_NoSQLSystemErrors, and the next success
' removes that key and logs a recovery message.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Globalization
Imports System.Linq
Imports System.Text

''' <summary>
''' One column of a record or table definition. Type decides how Value is formatted by the
''' conversion helpers, and Name is the identifier written into column lists and parameter names.
''' </summary>
Public Class TableColumn
    Public Name As String
    Public RawName As String
    Public Type As ClassFENREVELProperties.DataTypeDBTypes
    Public Value As Object
    Public Indexed As Boolean

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Indexed and Value are optional, so a column can be declared for a table definition with no
    ''' value attached.
    ''' </summary>
    Public Sub New(myName As String, myRawName As String, myType As ClassFENREVELProperties.DataTypeDBTypes, Optional myIndexed As Boolean = False, Optional myValue As Object = Nothing)
        Me.Name = myName
        Me.RawName = myRawName
        Me.Type = myType
        Me.Indexed = myIndexed
        Me.Value = myValue
    End Sub
End Class

Friend NotInheritable Class StaticTableColumn
    ''' <summary>
    ''' Builds a column with a value in one call, leaving Indexed at its default of False.
    ''' </summary>
    Public Shared Function AddColumn(myName As String, myRawName As String, myType As ClassFENREVELProperties.DataTypeDBTypes, myValue As Object) As TableColumn
        Dim myColumn As TableColumn = New TableColumn()
        myColumn.Name = myName
        myColumn.RawName = myRawName
        myColumn.Type = myType
        myColumn.Value = myValue
        Return myColumn
    End Function
End Class

''' <summary>
''' Derived classes implement the MustOverride members, and the Friend helpers below share the SQL
''' text building. The date flags and DBatchSize change how that text is produced.
''' </summary>
Public MustInherit Class ClassNoSQLDatabaseConnection_45
    Inherits ClassEnumerations_45

    ''' <summary>
    ''' Keys have the form GroupType_+_Name_+_Tag. A key is added on the first failure of an
    ''' operation and removed on its next success, so each operation logs its recovery message only
    ''' once per failure episode.
    ''' </summary>
    Friend m_NoSQLSystemErrors As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    Friend MinConnectionPoolSize As Integer = 1
    Friend MaxConnectionPoolSize As Integer = 5
    Public State As ClassEnumerations_45.ConnectionStateTypes_45 = ClassEnumerations_45.ConnectionStateTypes_45.NotIntialized

    ''' <summary>
    ''' Maps each connection name to a Boolean set by SetDBConnNameState.
    ''' </summary>
    Friend DBConnNames As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds the connection name only while State is Pending, and is cleared by SetState in every
    ''' other state.
    ''' </summary>
    Friend DBConnPendingName As String
    Public DBTable As DataTable
    ''' <summary>
    ''' Used as the target table name in the multi-row INSERT text that InsertManyRecords builds.
    ''' </summary>
    Public DBTableComplete As String
    Public DBTableRecordCount As Integer = 0
    Public DBRow As List(Of TableColumn)
    Public DBtypeProvider As IDictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
    Public DBtypes As IDictionary(Of String, DbType)
    Public DBConnection As DbConnection
    Public DBConnectionString As String
    Public DBSqlCmd As DbCommand = Nothing
    Public DBSqlStmt As DbCommand = Nothing
    Public DBDataAdapter As DbDataAdapter = Nothing
    Public DBDataSet As DataSet = Nothing
    Public Name As String
    Public GroupType As String
    Public DBName As String
    Public DBPort As Integer
    Public DBUsername As String
    Public DBPassword As String
    Public DBSqlCmdInsert As DbCommand

    Public DBSqlCmdInsertMult As DbCommand

    Public DBInsertRow As List(Of TableColumn) = New List(Of TableColumn)
    Public DBConnectionProps As ClassDBConnectionProperties
    Public DBColumns As List(Of TableColumn)


    ''' <summary>
    ''' WithTimeZone and LogWithTimeZone must both be True before ConvertValueToString appends an
    ''' hour offset to date literals.
    ''' </summary>
    Public WithTimeZone As Boolean = True
    Public LogWithTimeZone As Boolean = False
    Public BulkCopyTimeout As Integer = 30

    Public Timeout As Integer = 30
    Public NumberOfRetries As Integer = 3
    Public ReconnectTime As Integer = 60

    ''' <summary>
    ''' Number of rows per INSERT statement in InsertManyRecords. A value of zero makes the Mod test
    ''' there throw, and the method then returns False.
    ''' </summary>
    Public DBatchSize As Integer = 1000
    ''' <summary>
    ''' DBDateNoZ, DBDataNoZUnlessUTC and DBDateUnix select the date literal form produced by
    ''' ConvertValueToString.
    ''' </summary>
    Public DBDateLowRes As Boolean = False
    Public DBDateNoZ As Boolean = False
    Public DBDataNoZUnlessUTC As Boolean = False
    Public DBDateUnix As Boolean = False

    ''' <summary>
    ''' These fields hold the message of the last failure so callers can read it after a False
    ''' result.
    ''' </summary>
    Public Last_Execute_Error As String
    Public Last_InsertRecord_Error As String
    Public Last_InsertManyRecords_Error As String

    ''' <summary>
    ''' Derived classes supply these operations for a specific database. The helpers below only
    ''' build text and values for them.
    ''' </summary>
    Public MustOverride Sub Connect(dbConnProps As ClassDBConnectionProperties)
    Public MustOverride Sub CloseConnection()

    Public MustOverride Function ExecuteStmt(SQLCmd As String) As Boolean
    Public MustOverride Function ExecuteReader(SQLCmd As String, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
    Public MustOverride Function ExecuteStoredProc(Record As List(Of TableColumn)) As Boolean
    Public MustOverride Sub GetTable(TableName As String, Optional Limit As Integer = 1)
    Public MustOverride Function GetTableData(TableData As Object, Columns As List(Of TableColumn)) As List(Of Dictionary(Of String, Object))
    Public MustOverride Sub CreateTable(TableName As String, Columns As List(Of TableColumn))
    Public MustOverride Function TableExists(TableName As String) As Boolean
    Public MustOverride Sub AddColumns(Columns As List(Of TableColumn))
    Public MustOverride Sub DropIndex(IndexName As String)
    Public MustOverride Sub CreateIndex(IndexName As String, Unique As Boolean, Keys As String)
    Public MustOverride Function DeleteRecord(Query As String) As Integer
    Public MustOverride Function DeleteManyRecords(Field As String, DateTime As Date) As Integer
    Public MustOverride Function InsertRecord(Record As List(Of TableColumn)) As Boolean

    Public MustOverride Function ColumnsInIndex(IndexName As String) As List(Of String)
    Public MustOverride Function ColumnsInTable() As List(Of TableColumn)
    Public MustOverride Function IsColumnInTable(TableName As Object, ColumnName As String) As Boolean
    Public MustOverride Function GetDotNetToDBField() As IDictionary(Of ClassFENREVELProperties.DataTypeDBTypes, String)
    Public MustOverride Function GetDBFieldType(DBFieldType As ClassFENREVELProperties.DataTypeDBTypes) As String
    Public MustOverride Function GetDBFieldName(DBFieldName As String) As ClassFENREVELProperties.DataTypeDBTypes
    Public MustOverride Function RowCount(TableName As String) As Integer

    ''' <summary>
    ''' Records the new state and keeps DBConnPendingName in step with it, so the name is only
    ''' meaningful while a connection is pending.
    ''' </summary>
    Friend Sub SetState(DesiredState As ClassEnumerations_45.ConnectionStateTypes_45, DBConnName As String)
        State = DesiredState


        If State = ClassEnumerations_45.ConnectionStateTypes_45.Pending Then


            DBConnPendingName = DBConnName
        Else
            DBConnPendingName = ""


        End If

    End Sub
    ''' <summary>
    ''' Adds or overwrites the flag for DBConnName. After a success it clears any earlier failure
    ''' key and logs an OK message. An exception is always logged, and the failure key is added only
    ''' once.
    ''' </summary>
    Friend Sub SetDBConnNameState(DBConnName As String, Value As Boolean)
        Try

            If DBConnNames.ContainsKey(DBConnName) Then
                DBConnNames(DBConnName) = Value
            Else
                DBConnNames.Add(DBConnName, Value)
            End If

            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1")
                    ZalreZo.OASLogs.LogSystemError(0, False, "DBConnection", DBConnName, "Connection - 001", 1, "ClassSQLDatabaseConnection: SetDBConnNameState: Main OK", False, False, "")
                End If
            End SyncLock

        Catch ex As Exception
            ZalreZo.OASLogs.LogSystemErrorWithStack(0, True, "DBConnection", DBConnName, "Connection - 001", 1, "ClassSQLDatabaseConnection: SetDBConnNameState: " & DBConnName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "DatabaseConnection1", True)
                End If
            End SyncLock
        End Try
    End Sub
    ''' <summary>
    ''' Always writes six fractional digits and a literal Z. Local and Unspecified values go through
    ''' ToUniversalTime, which treats Unspecified as local time. UTC values are formatted as they
    ''' are.
    ''' </summary>
    Friend Overridable Function ConvertDate(dt As DateTime) As String
        If Not (dt.Kind = DateTimeKind.Utc) Then
            Return dt.ToUniversalTime().ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffffff'Z'")
        Else
            Return dt.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffffff'Z'")
        End If
    End Function
    ''' <summary>
    ''' When isLocalTime is False, the offset's own clock time is printed with a Z appended. So a
    ''' value carrying a +02:00 offset is printed two hours ahead of UTC.
    ''' </summary>
    Friend Function ConvertDate(dt As DateTimeOffset, isLocalTime As Boolean) As String
        If (isLocalTime) Then
            Return dt.ToUniversalTime().ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffffff'Z'")
        Else
            Return dt.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffffff'Z'")
        End If
    End Function
    ''' <summary>
    ''' Convert.ToDateTime parses with the current culture, so the accepted input layout depends on
    ''' the machine's regional settings.
    ''' </summary>
    Friend Overridable Function ConvertDate(dt As String, isLocalTime As Boolean) As String
        Dim myDate As DateTime
        If (isLocalTime) Then
            myDate = Convert.ToDateTime(dt)
            myDate = myDate.ToUniversalTime()
            Return myDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffffff'Z'")
        Else
            myDate = Convert.ToDateTime(dt)
            Return myDate.ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss.ffffff'Z'")
        End If
    End Function

    ''' <summary>
    ''' Returns the SQL literal for one value followed by ", " so callers can concatenate several
    ''' values. With DBDateUnix set, the epoch milliseconds are returned bare, with no separator.
    ''' </summary>
    Friend Function ConvertValueToString(Type As ClassFENREVELProperties.DataTypeDBTypes, Value As Object) As String
        Dim part2 As String = ""
        Select Case Type
            Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData

                If DBDateUnix Then

                    Return ToUnixEpochDate(Value).ToString
                Else
                    ' By default, six fractional digits and a Z are used. DBDateNoZ drops the Z
                    ' and cuts the fraction to milliseconds.
                    Dim dateFormat As String = ".ffffff"
                    Dim dateEnd As String = "Z"
                    If DBDateNoZ Then dateEnd = ""
                    If DBDateNoZ Then dateFormat = ".fff"


                    Dim dt As DateTime = Convert.ToDateTime(Value)

                    ' With DBDataNoZUnlessUTC set, only values whose Kind is Utc keep the Z
                    ' suffix.
                    If DBDataNoZUnlessUTC AndAlso Not (dt.Kind = DateTimeKind.Utc) Then dateEnd = ""


                    If WithTimeZone And LogWithTimeZone Then

                        Dim ts As TimeSpan
                        If Not (dt.Kind = DateTimeKind.Utc) Then
                            ' The offset is local time minus UTC. In a zone five hours behind UTC,
                            ' ts.Hours is -5, the suffix becomes -05, and the literal ends in
                            ' -05'. Minutes of the offset are not written.
                            ts = dt.Subtract(dt.ToUniversalTime())
                        Else
                            ' A UTC value minus itself gives a zero offset, so the suffix is +00.
                            ts = dt.Subtract(dt)
                        End If
                        Dim hour As String = ts.Hours.ToString("00")
                        If ts.Hours >= 0 Then
                            hour = "+" & hour
                        End If

                        part2 &= "'" & dt.ToString(FENREVELDataLog.SQLDateFormat & dateFormat & dateEnd) & hour & "', "

                    Else

                        ' Unspecified values are left unconverted even when a Z is appended.
                        If dateEnd = "Z" AndAlso dt.Kind = DateTimeKind.Local Then dt = dt.ToUniversalTime()
                        part2 &= "'" & dt.ToString(FENREVELDataLog.SQLDateFormat & dateFormat & dateEnd) & "', "

                    End If
                End If
            Case ClassFENREVELProperties.DataTypeDBTypes.StringData
                ' Null characters are removed and single quotes are doubled, so O'Brien becomes
                ' 'O''Brien'. The same text handling is used by the three cases below.
                part2 &= "'" & Value.ToString.Replace(ChrW(0), "").Replace("'", "''") & "', "
            Case ClassFENREVELProperties.DataTypeDBTypes.NVarchar
                part2 &= "'" & Value.ToString.Replace(ChrW(0), "").Replace("'", "''") & "', "
            Case ClassFENREVELProperties.DataTypeDBTypes.NChar
                part2 &= "'" & Value.ToString.Replace(ChrW(0), "").Replace("'", "''") & "', "
            Case ClassFENREVELProperties.DataTypeDBTypes.Varchar
                part2 &= "'" & Value.ToString.Replace(ChrW(0), "").Replace("'", "''") & "', "
            Case ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData

                ' The decimal comma is replaced with a point, so 3,5 from a comma-decimal culture
                ' is written as 3.5.
                part2 &= Value.ToString.Replace(",", ".") & ", "
            Case ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
                part2 &= Value.ToString.Replace(",", ".") & ", "
            Case ClassFENREVELProperties.DataTypeDBTypes.Guid
                part2 &= "'" & Value.ToString & "', "
            ' Any other type, including Boolean and the integer types, is written unquoted through
            ' its ToString.
            Case Else
                part2 &= Value.ToString & ", "
        End Select
        Return part2
    End Function

    ''' <summary>
    ''' Requires the Pacific Standard Time zone id to exist on the host. Otherwise
    ''' FindSystemTimeZoneById throws TimeZoneNotFoundException.
    ''' </summary>
    Public Shared Function GmtToPacific(dateTime As DateTime) As DateTime
        Return TimeZoneInfo.ConvertTimeFromUtc(dateTime, TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time"))
    End Function


    ''' <summary>
    ''' Converts a stored or text value into the .NET type that matches its column type. Values that
    ''' are already DateTime pass through unchanged.
    ''' </summary>
    Friend Function ConvertStringToObject(Type As ClassFENREVELProperties.DataTypeDBTypes, ByVal Value As Object) As Object
        Select Case Type
            Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
                If TypeOf Value Is DateTime Then
                    Return Value
                Else
                    Dim strValue As String = Value.ToString()

                    ' An a.m./p.m. marker becomes AM/PM, which the invariant parse below reads
                    If strValue.Contains(".") Then
                        If strValue.Contains("a.m.") Then
                            strValue = strValue.Substring(0, strValue.IndexOf("a.m.")) & "AM"
                        End If
                        If strValue.Contains("p.m.") Then
                            strValue = strValue.Substring(0, strValue.IndexOf("p.m.")) & "PM"
                        End If

                        ' Check if the string has fractions of a second
                        If strValue.Contains(".") Then
                            ' The digit count is taken from all the text after the first dot. So
                            ' 10:15:30.123 gives the format ss.fff, and the string must end with
                            ' the fraction.
                            Dim parts() As String = strValue.Split(New Char() {"."c})

                            ' Ensure there are fractions of a second
                            If parts.Length > 1 AndAlso Not String.IsNullOrEmpty(parts(1)) Then
                                Dim fractionDigits As Integer = parts(1).Length
                                Dim format As String = "yyyy-MM-dd HH:mm:ss." & StrDup(fractionDigits, "f"c)

                                ' Parse with the specific format
                                Return DateTime.ParseExact(strValue, format, CultureInfo.InvariantCulture)
                            End If
                        End If
                    End If

                    ' Use standard parse if no fractional seconds are present or other formats fail
                    Return DateTime.Parse(strValue, CultureInfo.InvariantCulture)
                End If
            Case ClassFENREVELProperties.DataTypeDBTypes.StringData
                ' Single quotes are removed rather than escaped. This differs from
                ' ConvertValueToString, which doubles them.
                Return Value.ToString().Replace("'", "")
            ' Both float types come back as Decimal, and not as Single or Double.
            Case ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData
                Return Convert.ToDecimal(Value)
            Case ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
                Return Convert.ToDecimal(Value)
            Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData
                Return Convert.ToBoolean(Value)
            Case ClassFENREVELProperties.DataTypeDBTypes.IntegerData
                Return Convert.ToInt32(Value)
            Case ClassFENREVELProperties.DataTypeDBTypes.LongInteger
                Return Convert.ToInt64(Value)
            Case ClassFENREVELProperties.DataTypeDBTypes.ShortInteger
                Return Convert.ToInt16(Value)
            Case Else
                Return Value
        End Select
    End Function
    ''' <summary>
    ''' The base returns Nothing, so callers must handle a missing key list unless a derived class
    ''' overrides this.
    ''' </summary>
    Public Overridable Function PrimaryKeyColumns() As List(Of String)
        Return Nothing
    End Function

    ''' <summary>
    ''' The base reports success without writing anything. Derived classes override it to do the
    ''' insert.
    ''' </summary>
    Public Overridable Function InsertManyRecords(Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Splits Values into INSERT statements of DBatchSize rows each and runs them on the supplied
    ''' command. With 2500 rows and a batch of 1000, statements run at i = 999, 1999 and 2499,
    ''' carrying 1000, 1000 and 500 rows. An empty Values runs nothing and returns True.
    ''' </summary>
    Public Overridable Function InsertManyRecords(dbCommand As DbCommand, Columns As List(Of TableColumn), Values As List(Of List(Of Object))) As Boolean
        Try
            Dim columnNames As List(Of String) = ConvertTableColumnToString(Columns)
            Dim insertStatement As New StringBuilder

            For i = 0 To Values.Count - 1

                Dim Record As List(Of Object) = Values.Item(i)
                ' A new statement and header start at each batch boundary. The previous batch has
                ' already been executed by then.
                If i Mod DBatchSize = 0 Then
                    insertStatement = New StringBuilder
                    insertStatement.Append("INSERT INTO " & DBTableComplete & " (")
                    insertStatement.Append(String.Join(",", columnNames))
                    insertStatement.Append(") VALUES ")
                End If
                insertStatement.Append(CreateRowValues(DBTableComplete, Columns, Record) & ",")


                ' A batch is closed either by the last record or by a full batch of rows.
                If i = Values.Count - 1 Or (i + 1) Mod DBatchSize = 0 Then

                    ' Removes the trailing comma left after the last row tuple.
                    insertStatement.Remove(insertStatement.Length - 1, 1)


                    If ZalreZo.OASLogs.m_LogTransactionsAlarmLog OrElse ZalreZo.OASLogs.m_LogTransactionsAlarmLog OrElse (ZalreZo.OASLogs.m_LogTransactionsDataLog AndAlso (ZalreZo.OASLogs.m_LogTransactionsDataLog_Group = "" OrElse ZalreZo.OASLogs.m_LogTransactionsDataLog_Group = Me.Name)) Then ZalreZo.OASLogs.LogCustomString(Me.Name, "InsertManyRecords CommandText: " & insertStatement.ToString)

                    dbCommand.CommandText = insertStatement.ToString

                    ' Zero affected rows only records a message. The method still continues and
                    ' returns True.
                    If dbCommand.ExecuteNonQuery() < 1 Then
                        Last_InsertManyRecords_Error = "InsertManyRecords: no rows affected"
                    End If
                End If
            Next

            ' On success, a recorded earlier failure is cleared and an OK message is logged once.
            SyncLock m_NoSQLSystemErrors
                If m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Remove(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords")
                    ZalreZo.OASLogs.LogSystemError(0, False, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType().Name & ": " & DBName & " OK", False, False, "")
                End If
            End SyncLock
            Return True

        Catch ex As Exception
            If ZalreZo.OASLogs.m_LogTransactionsAlarmLog OrElse (ZalreZo.OASLogs.m_LogTransactionsDataLog AndAlso (ZalreZo.OASLogs.m_LogTransactionsDataLog_Group = "" OrElse ZalreZo.OASLogs.m_LogTransactionsDataLog_Group = "ClassNoSQLDatabaseConnection")) Then ZalreZo.OASLogs.LogCustomString("ClassNoSQLDatabaseConnection", ex, "")
            ZalreZo.OASLogs.LogSystemErrorWithStack(0, True, GroupType, Name, System.Reflection.MethodBase.GetCurrentMethod().Name, 1, Me.GetType().Name & ": " & DBName & " Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            SyncLock m_NoSQLSystemErrors
                If Not m_NoSQLSystemErrors.ContainsKey(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords") Then
                    m_NoSQLSystemErrors.Add(GroupType & "_+_" & Name & "_+_" & "InsertManyRecords", True)
                End If
            End SyncLock
            Last_InsertManyRecords_Error = ex.Message
            Return False
        End Try

    End Function
    ''' <summary>
    ''' The map is built on the first call and reused after that. Keys are the DataTypeDBTypes
    ''' member names as strings, and both SingleFloatData and DoubleFloatData map to numeric
    ''' DbTypes.
    ''' </summary>
    Friend Function GetDBTypeToDBField() As IDictionary(Of String, DbType)
        If DBtypes Is Nothing Then
            DBtypes = New Dictionary(Of String, DbType)
            DBtypes.Add("DoubleFloatData", DbType.Double)
            DBtypes.Add("BooleanData", DbType.Boolean)
            DBtypes.Add("IntegerData", DbType.Int32)
            DBtypes.Add("StringData", DbType.String)
            DBtypes.Add("DateTimeData", DbType.DateTime)
            DBtypes.Add("SingleFloatData", DbType.Decimal)
            DBtypes.Add("LongInteger", DbType.Int64)
            DBtypes.Add("ShortInteger", DbType.Int16)
            DBtypes.Add("SByteInteger", DbType.SByte)
            DBtypes.Add("Guid", DbType.Guid)
            DBtypes.Add("NChar", DbType.String)
            DBtypes.Add("Varchar", DbType.String)
            DBtypes.Add("NVarchar", DbType.String)
        End If
        Return DBtypes
    End Function

    Friend Function GetDBType(DBFieldType As String) As DbType
        ' The indexer throws KeyNotFoundException for a type name missing from the map.
        Return GetDBTypeToDBField.Item(DBFieldType)
    End Function

    ''' <summary>
    ''' Keeps column order, so the names line up with the value order that CreateRowValues produces.
    ''' </summary>
    Friend Function ConvertTableColumnToString(Columns As List(Of TableColumn)) As List(Of String)
        Dim stringColumns As New List(Of String)
        For Each column As TableColumn In Columns
            stringColumns.Add(column.Name)
        Next
        Return stringColumns
    End Function
    ''' <summary>
    ''' Returns milliseconds since the Unix epoch. Non-UTC values are read as local time by the
    ''' DateTimeOffset constructor, so one second past the epoch in UTC gives 1000.
    ''' </summary>
    Friend Function ToUnixEpochDate(ByVal dt As DateTime) As Long

        If Not (dt.Kind = DateTimeKind.Utc) Then


            Dim myDateTimeOffset = New DateTimeOffset(dt)
            myDateTimeOffset = myDateTimeOffset.ToUniversalTime

            Return myDateTimeOffset.ToUnixTimeMilliseconds

        Else

            Dim myDateTimeOffset = New DateTimeOffset(dt)

            Return myDateTimeOffset.ToUnixTimeMilliseconds


        End If
    End Function
    ''' <summary>
    ''' Parses with the current culture and writes to whole seconds inside single quotes, so any
    ''' fractional seconds are dropped.
    ''' </summary>
    Friend Function SetDateTime(value As Object) As String
        Return "'" & DateTime.Parse(value.ToString()).ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function
    Friend Function ConvertToDataTable(Of T)(data As IEnumerable(Of T)) As DataTable
        ' Every item must be castable to IDataRecord, otherwise Cast throws InvalidCastException
        ' while the list is built.
        Dim adoDataBases As List(Of IDataRecord) = data.Cast(Of IDataRecord).ToList()
        Dim propertyDescriptorCollection As PropertyDescriptorCollection = Nothing
        Dim table As New DataTable()
        'Create Columns for the datatable based on the columns retrieved from the Property Descriptor Collection. '
        'To create columns, you should specify the ColumnName and also specified the DataType of the column.
        'As of now, System.Nullable.GetUnderlyingType does not support multiple underlying types. A nullable type can only be created from an underlying value type.
        If adoDataBases IsNot Nothing AndAlso adoDataBases.Count > 0 Then
            ' The schema comes only from the first record's properties. Nullable property types
            ' are unwrapped so the DataTable column gets the underlying value type.
            propertyDescriptorCollection = TypeDescriptor.GetProperties(adoDataBases(0))
            For index As Integer = 0 To propertyDescriptorCollection.Count - 1
                Dim propertyDescriptor As PropertyDescriptor = propertyDescriptorCollection(index)
                table.Columns.Add(propertyDescriptor.Name, If(Nullable.GetUnderlyingType(propertyDescriptor.PropertyType), propertyDescriptor.PropertyType))
            Next
        End If

        ' Empty input leaves the descriptor collection as Nothing, and the method returns a table
        ' with no columns and no rows.
        If propertyDescriptorCollection IsNot Nothing Then
            Dim values As Object() = New Object(propertyDescriptorCollection.Count - 1) {}

            For Each row As T In data
                For indx As Integer = 0 To values.Length - 1
                    ' Null property values are stored as DBNull so the DataTable accepts them.
                    values(indx) = If(propertyDescriptorCollection(indx).GetValue(row), DBNull.Value)
                Next
                table.Rows.Add(values)
            Next
        End If

        'return the table. '
        Return table
    End Function
    ''' <summary>
    ''' Scans a SQL text word by word for the word after FROM and the number after LIMIT or TOP. For
    ''' SELECT TOP (10) * FROM Tags, this yields TableName Tags and LimitAmount 10.
    ''' </summary>
    Friend Shared Sub ParseTableName(SQLCmd As String, ByRef TableName As String, ByRef LimitAmount As Integer)
        Dim GotName As Boolean = False
        Dim GotLimitAmount As Boolean = False
        TableName = ""
        LimitAmount = 0

        ' Splitting is on single spaces only, so a double space after FROM produces an empty word,
        ' and TableName becomes empty.
        For Each Word In SQLCmd.Split(" ").ToList
            ' The name check runs before the FROM test, so the word is taken on the iteration
            ' after FROM is seen.
            If GotName Then
                TableName = Word
                GotName = False
            End If
            If Word.ToLower.Equals("from") Then
                GotName = True
            End If
            If GotLimitAmount Then
                ' The implicit String-to-Integer conversion throws if the word after LIMIT or TOP
                ' is not numeric once the parentheses are removed.
                LimitAmount = Word.Replace("(", "").Replace(")", "")
                GotLimitAmount = False
            End If
            If Word.ToLower.Equals("limit") Or Word.ToLower.Equals("top") Then
                GotLimitAmount = True
            End If
        Next

    End Sub
    ''' <summary>
    ''' Builds one parenthesised row tuple for a multi-row INSERT. For example,
    ''' (1.5,True,'abc',NULL) comes from a Double, a Boolean, a string and an empty value.
    ''' </summary>
    Friend Overridable Function CreateRowValues(TableName As String, Columns As List(Of TableColumn), Record As List(Of Object)) As String
        Dim Column As New TableColumn
        Dim builder As StringBuilder = New StringBuilder
        builder.Append("(")
        For i = 0 To Record.Count - 1

            Column = Columns.Item(i)



            ' Null and empty-string values are written as NULL. Values are matched to Columns
            ' by index, so Columns needs at least Record.Count entries.
            If Not String.IsNullOrEmpty(Record.Item(i)) Then

                ' Numeric values are converted to the column's .NET type and formatted with the
                ' invariant culture, so the decimal separator is always a point.
                If Column.Type = ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData Then

                    Dim dVal As Double = Record.Item(i)
                    builder.Append(dVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData Then

                    Dim sVal As Single = Record.Item(i)
                    builder.Append(sVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.IntegerData Then

                    Dim iVal As Integer = Record.Item(i)
                    builder.Append(iVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.LongInteger Then

                    Dim lVal As Long = Record.Item(i)
                    builder.Append(lVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.ShortInteger Then

                    Dim shrtVal As Short = Record.Item(i)
                    builder.Append(shrtVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.SByteInteger Then

                    ' The SByteInteger value is held in an SByte before it is formatted.
                    Dim uShrtVal As SByte = Record.Item(i)
                    builder.Append(uShrtVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.BooleanData Then

                    ' Booleans are written as the words True or False.
                    Dim blnVal As Boolean = Record.Item(i)
                    builder.Append(blnVal.ToString(System.Globalization.CultureInfo.InvariantCulture))
                ElseIf Column.Type = ClassFENREVELProperties.DataTypeDBTypes.DateTimeData Then

                    ' The date literal comes from ConvertValueToString. Removing commas strips its
                    ' trailing separator, which leaves only a trailing space.
                    builder.Append(ConvertValueToString(Column.Type, Record.Item(i)).Replace(",", ""))
                Else
                    ' Other types are quoted, with null characters removed and single quotes
                    ' doubled.
                    builder.Append("'" & Record.Item(i).ToString.Replace(ChrW(0), "").Replace("'", "''") & "'")

                End If

                builder.Append(",")
            Else
                builder.Append("NULL,")
            End If
        Next
        ' Removes the comma after the last value before the tuple is closed.
        builder.Remove(builder.Length - 1, 1)
        builder.Append(")")

        Return builder.ToString
    End Function

    ''' <summary>
    ''' Sets a non-null placeholder value for the column's type. Numeric types get the Integer 0,
    ''' Boolean gets False, DateTime gets the current local time, and every other type gets an empty
    ''' string.
    ''' </summary>
    Friend Sub SetColumnValueToDefault(ByRef column As TableColumn)

        If column.Type = ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData Then

            column.Value = 0
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData Then

            column.Value = 0
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.IntegerData Then

            column.Value = 0
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.LongInteger Then

            column.Value = 0
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.ShortInteger Then

            column.Value = 0
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.SByteInteger Then

            column.Value = 0
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.BooleanData Then

            column.Value = False
        ElseIf column.Type = ClassFENREVELProperties.DataTypeDBTypes.DateTimeData Then

            column.Value = Date.Now
        Else
            column.Value = ""
        End If

    End Sub
    Friend Function GetPrepareStmt(record As List(Of TableColumn), TableName As String, Optional PlaceHolder As Boolean = False, Optional ExcludeNulls As Boolean = False) As String
        Dim tblStmt As String = "INSERT INTO " & TableName & " ("
        Dim ValueStmt As String = " ) VALUES ("

        For Each column As TableColumn In record
            ' With ExcludeNulls set, a column is skipped when its Value is Nothing or equals the
            ' lowercase string null.
            If (Not ExcludeNulls) OrElse (column.Value IsNot Nothing AndAlso Not column.Value.Equals("null")) Then

                If PlaceHolder Then
                    ValueStmt = ValueStmt & "?,"
                Else
                    ValueStmt = ValueStmt & "@" & column.Name & ","
                End If
                tblStmt = tblStmt & column.Name & ","
            End If
        Next

        ' Both trims remove the comma after the last included column.
        tblStmt = tblStmt.Substring(0, tblStmt.Length - 1)
        ValueStmt = ValueStmt.Substring(0, ValueStmt.Length - 1) & ")"

        Return (tblStmt & ValueStmt)
    End Function

End Class
