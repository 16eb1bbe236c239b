' Reads a time range, or a caller-supplied query, from a mySQL, SQL Server or Oracle table into
' the flat result array m_ResultData. Rows are stored either one record per row (full history) or
' reduced to fixed-width time buckets, each holding a per-field average, maximum, minimum or last
' value. OpenComplete first cleans the configured column names for the provider and assembles the
' SELECT with its date filter and ordering. When a query string is used, it reads the result once
' to find the first and last timestamps and derive the bucket width and sample count, then
' executes the command again for the real pass. The main pass writes each row or finished bucket
' past the header region. Unless m_EventData is set, a field's value is carried forward between
' samples and zeroed or cleared once it goes stale. Finally the method stores the sample count in
' slot 3, grows the array for full history, sets m_DataReady and flushes the buffered transaction
' log.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.SqlClient
Imports Newtonsoft.Json
Imports BrateRa.OASModule

Partial Class ClassReadDB

	''' <summary>
	''' Works entirely through the class's fields, not through parameters or a return value. It
	''' expects m_DBFieldNamesArray, m_DBFieldTypesArray and m_TypeOfStatProcess to hold one entry
	''' for each of the m_NumberOfFields fields, and the provider connection to be open. Outside
	''' query-string mode, m_ResultData, m_ProcessSampleRate and m_ProcessNumberOfSamples must
	''' already be set, because only the query-string path resizes the array and recomputes those
	''' values. Results come back in m_ResultData, m_StartDateTime, m_EndDateTime and m_DataReady.
	''' </summary>
	Private Sub OpenComplete()
		' Trace lines are collected here and written in a single call after the outer Try. A run
		' that fails part way therefore still leaves its partial trace in the log.
		Dim sbLog As New System.Text.StringBuilder

		Try

			' Setting the thread culture to en-CA changes how the later CDate conversions and the
			' culture-sensitive parts of the date ToString calls behave on this thread. The
			' setting is not restored when the method returns.
			If m_ForceToenCA Then
				Thread.CurrentThread.CurrentCulture = New CultureInfo("en-CA")
			End If

			' Every trace line is guarded by the same flag. When m_LogTransactionsReadDB is off,
			' the StringBuilder stays empty and nothing is written at the end.
			If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete")

			' Scratch values for one row: the timestamp and its optional sub-second parts, plus
			' one typed holder per supported column type. They are reused for every field of every
			' row.
			Dim localTimeStamp As Date
			Dim localMilliseconds As Integer
			Dim localMicroseconds As Integer
			Dim localNanoseconds As Integer
			Dim localSingleData As Single
			Dim localDoubleData As Double
			Dim localIntegerData As Integer
			Dim localULongData As ULong
			Dim localBooleanData As Boolean
			Dim localStringData As String
			Dim localLongData As Long
			Dim localShortData As Short
			Dim localSByteData As SByte

			' localNullData marks a row or field whose value must not count toward the bucket
			' statistics. localStartDateTime is the current row's full timestamp, while
			' localProcessDateTime and localEndDateTime are the start and exclusive end of the
			' bucket being filled.
			Dim localNullData As Boolean
			Dim localStartDateTime As DateTime
			Dim localEndDateTime As DateTime
			Dim localProcessDateTime As DateTime

			' stopProcess is used only by the SQL Server main pass, where it skips a row's fields
			' after the row's time could not be read. The mySQL and Oracle passes reuse
			' localNullData for the same purpose.
			Dim localStartFieldNumber As Integer
			Dim stopProcess As Boolean

			' Four per-field arrays, indexed like m_DBFieldNamesArray. They hold how many values
			' entered the current bucket, the running sum or extreme, the time of the field's
			' latest accepted value, and the value that will be written for the field into the
			' next output slot.
			Dim localStatNumberUsed(-1) As Integer
			Dim localStatResultData(-1) As Double
			Dim localSampleDateAndTime(-1) As Date
			Dim localProcessData() As Object = {}

			' Outside query-string mode the first bucket starts at the requested m_StartDateTime
			' and ends one m_ProcessSampleRate later. For example, a rate of 60 seconds gives a
			' first bucket from the start up to, but not including, start plus 60 s. In
			' query-string mode these values are set after the counting pass instead.
			If m_UseQueryString = False Then
				localProcessDateTime = m_StartDateTime
				localEndDateTime = m_StartDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
			End If

			' Index of the output record or bucket being filled. Its final value is also the
			' sample count stored in m_ResultData(3).
			Dim localProcessNumberOfSamples As Integer = 0
			' The arrays are sized to m_NumberOfFields. A field count of 0 gives empty arrays, and
			' every per-field loop below then does nothing.
			ReDim localStatNumberUsed(m_NumberOfFields - 1)
			ReDim localStatResultData(m_NumberOfFields - 1)
			ReDim localProcessData(m_NumberOfFields - 1)
			ReDim localSampleDateAndTime(m_NumberOfFields - 1)


			' A date column is in use unless its name is empty or the literal DoNotUse. Without
			' one there are no timestamps to bucket by.
			Dim useDateTime As Boolean = (m_DateTimeFieldName <> "" And m_DateTimeFieldName <> "DoNotUse")
			Dim fieldIndexStart As Integer = 0
			' With no date column, fieldIndexStart drops to -1 so that the SQL Server pass reads
			' column ordinal 0 as data. Full history is forced here because the bucketing code
			' needs a timestamp for every row.
			If (useDateTime = False) Then
				fieldIndexStart = -1
				m_ReturnFullHistory = True
			End If

			' Clears the per-field state. The last-sample time starts at m_StartDateTime only when
			' a date column is used without a query string, because the query-string path resets
			' it once it learns the real first timestamp.
			For localStartFieldNumber = 0 To m_NumberOfFields - 1
				localStatNumberUsed(localStartFieldNumber) = 0
				localStatResultData(localStartFieldNumber) = 0
				localProcessData(localStartFieldNumber) = Nothing
				If useDateTime And (m_UseQueryString = False) Then
					localSampleDateAndTime(localStartFieldNumber) = m_StartDateTime
				End If
			Next

			' Copies m_DBProvider into a separate variable that is passed to the name-cleaning
			' calls. Any provider value not listed keeps the SQLServer default.
			Dim useDBProviderType As DBProviderTypes = DBProviderTypes.SQLServer

			Select Case m_DBProvider
				Case DBProviderTypes.ODBC
					useDBProviderType = DBProviderTypes.ODBC
				Case DBProviderTypes.MSMQ
					useDBProviderType = DBProviderTypes.MSMQ
				Case DBProviderTypes.SQLServerDesktop_MDSE
					useDBProviderType = DBProviderTypes.SQLServerDesktop_MDSE
				Case DBProviderTypes.SQLServer
					useDBProviderType = DBProviderTypes.SQLServer
				Case DBProviderTypes.MSAccess
					useDBProviderType = DBProviderTypes.MSAccess
				Case DBProviderTypes.Oracle
					useDBProviderType = DBProviderTypes.Oracle
				Case DBProviderTypes.ODBC
					useDBProviderType = DBProviderTypes.ODBC
				Case DBProviderTypes.mySQL
					useDBProviderType = DBProviderTypes.mySQL
				Case DBProviderTypes.MongoDB
					useDBProviderType = DBProviderTypes.MongoDB
				Case DBProviderTypes.Cassandra
					useDBProviderType = DBProviderTypes.Cassandra
				Case DBProviderTypes.PostgreSQL
					useDBProviderType = DBProviderTypes.PostgreSQL
				Case DBProviderTypes.MariaDB
					useDBProviderType = DBProviderTypes.MariaDB
				Case DBProviderTypes.SQLite
					useDBProviderType = DBProviderTypes.SQLite
				Case DBProviderTypes.InfluxDB
					useDBProviderType = DBProviderTypes.InfluxDB
			End Select

			' Each configured column gets two cleaned forms from OASDataLog.CleanDBFieldName. The
			' Complete form is placed into the SQL text; the CleanWithoutWrap form is used to find
			' the column in a reader by name. Keys are the raw names, and ContainsKey prevents a
			' duplicate-key exception when the same name is configured twice, for example as both
			' the date field and a data field.
			Dim cleanFieldNames As New Dictionary(Of String, Object)
			Dim cleanFieldOrdinals As New Dictionary(Of String, Object)
			Dim localFieldName As String
			If m_DateTimeFieldName <> "" Then
				If Not cleanFieldNames.ContainsKey(m_DateTimeFieldName) Then
					cleanFieldNames.Add(m_DateTimeFieldName, OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
					cleanFieldOrdinals.Add(m_DateTimeFieldName, OASDataLog.CleanDBFieldName(m_DateTimeFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap))
				End If
			End If
			' Sub-second names are cleaned whenever they are non-empty. They enter the SQL only
			' when the matching m_UseMilliSecondFieldName, m_UseMicroSecondFieldName or
			' m_UseNanoSecondFieldName flag is set. A flag that is set while its name is empty
			' makes the later dictionary lookup fail.
			If m_MilliSecondFieldName <> "" Then
				If Not cleanFieldNames.ContainsKey(m_MilliSecondFieldName) Then
					cleanFieldNames.Add(m_MilliSecondFieldName, OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
					cleanFieldOrdinals.Add(m_MilliSecondFieldName, OASDataLog.CleanDBFieldName(m_MilliSecondFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap))
				End If
			End If
			If m_MicroSecondFieldName <> "" Then
				If Not cleanFieldNames.ContainsKey(m_MicroSecondFieldName) Then
					cleanFieldNames.Add(m_MicroSecondFieldName, OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
					cleanFieldOrdinals.Add(m_MicroSecondFieldName, OASDataLog.CleanDBFieldName(m_MicroSecondFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap))
				End If
			End If
			If m_NanoSecondFieldName <> "" Then
				If Not cleanFieldNames.ContainsKey(m_NanoSecondFieldName) Then
					cleanFieldNames.Add(m_NanoSecondFieldName, OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
					cleanFieldOrdinals.Add(m_NanoSecondFieldName, OASDataLog.CleanDBFieldName(m_NanoSecondFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap))
				End If
			End If
			' Data fields are cleaned in the order of m_DBFieldNamesArray. The index into that
			' array is what ties each value to its type, its statistic and its output slot further
			' down.
			For Each localFieldName In m_DBFieldNamesArray
				If Not cleanFieldNames.ContainsKey(localFieldName) Then
					cleanFieldNames.Add(localFieldName, OASDataLog.CleanDBFieldName(localFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.Complete))
					cleanFieldOrdinals.Add(localFieldName, OASDataLog.CleanDBFieldName(localFieldName, True, useDBProviderType, False, (useDBProviderType = DBProviderTypes.PostgreSQL), ModuleCommon.CleanDBFieldTypes.CleanWithoutWrap))
				End If
			Next

			Dim stringCmd As String
			' Oracle and mySQL start with a bare SELECT, followed by the date column and any
			' enabled sub-second columns. Without a date column the text stays exactly "SELECT ",
			' which the comma test below relies on.
			If (m_DBProvider = DBProviderTypes.Oracle) Or (m_DBProvider = DBProviderTypes.mySQL) Then
				stringCmd = "SELECT "
				If useDateTime Then
					stringCmd = stringCmd & CStr(cleanFieldNames(m_DateTimeFieldName))
					If m_UseMilliSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MilliSecondFieldName))
					If m_UseMicroSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MicroSecondFieldName))
					If m_UseNanoSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_NanoSecondFieldName))
				End If
			ElseIf useDateTime Then
				If (m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE) Then ' this is to set the transaction isolation to read uncommitted.  This stops blocking between readdb and updatedb which can cause issues with sqlqueue filling up.
					stringCmd = "SET TRANSACTION ISOLATION LEVEL READ UNCOMMITTED SET NOCOUNT ON SELECT " & CStr(cleanFieldNames(m_DateTimeFieldName))
				Else
					stringCmd = "SELECT " & CStr(cleanFieldNames(m_DateTimeFieldName))
				End If

				If m_UseMilliSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MilliSecondFieldName))
				If m_UseMicroSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MicroSecondFieldName))
				If m_UseNanoSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_NanoSecondFieldName))
			Else
				' Without a date column no prefix is added, so SQL Server queries in this case run
				' without the isolation statement.
				stringCmd = "SELECT "
			End If

			' A comma is added unless nothing has been appended after SELECT yet. For date column
			' TS and fields A and B the text becomes SELECT TS, A, B. With no date column it
			' becomes SELECT A, B.
			For Each localFieldName In m_DBFieldNamesArray
				If stringCmd <> "SELECT " Then stringCmd = stringCmd & ", "
				stringCmd = stringCmd & CStr(cleanFieldNames(localFieldName))
			Next


			' A caller's query string may name the date column with the placeholder
			' TheDateAndTimeFieldName right after WHERE. It is swapped here for the cleaned date
			' column, before any provider-specific rewriting. This changes m_QueryString itself,
			' so the replacement persists in the field after the call.
			If m_UseQueryString Then
				m_QueryString = m_QueryString.Replace("WHERE TheDateAndTimeFieldName", "WHERE " & CStr(cleanFieldNames(m_DateTimeFieldName)))
			End If

			' Appends FROM, the WHERE filter and ORDER BY. Only mySQL, ODBC, Oracle and SQL Server
			' get a FROM clause; for every other provider stringCmd ends after the column list.
			Select Case m_DBProvider
				' mySQL: a query string is appended unchanged after the table name. Otherwise the
				' date range is formatted with OASDataLog.SQLDateFormat, and both bounds are
				' inclusive.
				Case DBProviderTypes.mySQL
					If m_UseQueryString Then
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
					ElseIf useDateTime Then
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " WHERE " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " >= '" & m_StartDateTime.ToString(OASDataLog.SQLDateFormat) & "' And " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " <= '" & m_EndDateTime.ToString(OASDataLog.SQLDateFormat) & "'"
					Else
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal
					End If
					' Rows must arrive in ascending time, ordered by date and then by each finer
					' sub-second column. The bucket logic below only ever moves forward, so an
					' out-of-order row would simply be added to whichever bucket is current.
					If useDateTime Then
						stringCmd = stringCmd & " ORDER BY " & CStr(cleanFieldNames(m_DateTimeFieldName))
						If m_UseMilliSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MilliSecondFieldName))
						If m_UseMicroSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MicroSecondFieldName))
						If m_UseNanoSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_NanoSecondFieldName))
					End If
				' ODBC: every single quote in the query string becomes #, the same delimiter this
				' branch puts around its own date literals.
				Case DBProviderTypes.ODBC
					If m_UseQueryString Then
						m_QueryString = m_QueryString.Replace("'", "#")
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
					ElseIf useDateTime Then
						Dim localStartDateString, localEndDateString As String
						' When EnableHistoryDateFormat is set, HistoryDateFormat replaces
						' OASDataLog.SQLDateFormat for the range bounds. Both bounds always use
						' the same one of the two formats.
						If EnableHistoryDateFormat Then
							localStartDateString = m_StartDateTime.ToString(HistoryDateFormat)
							localEndDateString = m_EndDateTime.ToString(HistoryDateFormat)
						Else
							localStartDateString = m_StartDateTime.ToString(OASDataLog.SQLDateFormat)
							localEndDateString = m_EndDateTime.ToString(OASDataLog.SQLDateFormat)
						End If
						' Dates are enclosed in # rather than quotes in this branch, and both
						' bounds are inclusive.
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " WHERE " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " >= #" & localStartDateString & "# And " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " <= #" & localEndDateString & "#"
					Else
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal
					End If
					If useDateTime Then
						stringCmd = stringCmd & " ORDER BY " & CStr(cleanFieldNames(m_DateTimeFieldName))
						If m_UseMilliSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MilliSecondFieldName))
						If m_UseMicroSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MicroSecondFieldName))
						If m_UseNanoSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_NanoSecondFieldName))
					End If
				' Oracle: in a query string, date-looking string literals are rewritten into
				' explicit conversions, and bracketed identifiers are given double quotes.
				Case DBProviderTypes.Oracle
					If m_UseQueryString Then
						If useDateTime Then
							' The pattern matches a quoted value shaped like yyyy-MM-dd HH:mm:ss
							' with an optional fractional part, and skips one that already follows
							' TO_DATE( or TO_TIMESTAMP(. Group 2 is the fraction. When it is
							' present the literal becomes TO_TIMESTAMP with an FF mask; otherwise
							' it becomes TO_DATE with a whole-second mask. The rewrite runs only
							' when a date column is in use.
							m_QueryString = Regex.Replace(m_QueryString, "(?<!TO_DATE\(|TO_TIMESTAMP\()'(\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2})(\.\d+)?'",
								Function(m)
									Return If(m.Groups(2).Success,
										"TO_TIMESTAMP('" & m.Groups(1).Value & m.Groups(2).Value & "','YYYY-MM-DD HH24:MI:SS.FF')",
										"TO_DATE('" & m.Groups(1).Value & "','YYYY-MM-DD HH24:MI:SS')")
								End Function, RegexOptions.IgnoreCase)
						End If
						' Each [ and ] becomes a double quote, so a bracketed identifier [Name]
						' reaches Oracle as "Name".
						m_QueryString = m_QueryString.Replace("[", """")
						m_QueryString = m_QueryString.Replace("]", """")
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
					ElseIf useDateTime Then
						' Without a query string the bounds are formatted as MM-dd-yyyy HH:mm:ss
						' and passed to TO_DATE with the matching mask. The format carries no
						' fractional seconds, so both bounds are whole seconds.
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " WHERE " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " >= TO_DATE('" & m_StartDateTime.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS') AND " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " <= TO_DATE('" & m_EndDateTime.ToString("MM-dd-yyyy HH:mm:ss") & "','MM-DD-YYYY HH24:MI:SS')"
					Else
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal
					End If
					If useDateTime Then
						stringCmd = stringCmd & " ORDER BY " & CStr(cleanFieldNames(m_DateTimeFieldName))
						If m_UseMilliSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MilliSecondFieldName))
						If m_UseMicroSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MicroSecondFieldName))
						If m_UseNanoSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_NanoSecondFieldName))
					End If
				' SQL Server and its desktop variant follow the ODBC shape but use quoted bounds.
				' The chosen format and the formatted bounds are traced when logging is on.
				Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE
					If m_UseQueryString Then
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " " & m_QueryString
					ElseIf useDateTime Then
						Dim localStartDateString, localEndDateString As String
						If EnableHistoryDateFormat Then
							localStartDateString = m_StartDateTime.ToString(HistoryDateFormat)
							localEndDateString = m_EndDateTime.ToString(HistoryDateFormat)
							If OASLogs.m_LogTransactionsReadDB = True Then
								sbLog.AppendLine("OpenComplete: HistoryDateFormat: " & HistoryDateFormat)
								sbLog.AppendLine("OpenComplete: localStartDateString: " & localStartDateString)
								sbLog.AppendLine("OpenComplete: localEndDateString: " & localEndDateString)
							End If
						Else
							localStartDateString = m_StartDateTime.ToString(OASDataLog.SQLDateFormat)
							localEndDateString = m_EndDateTime.ToString(OASDataLog.SQLDateFormat)
						End If
						' The bounds go in as quoted strings in whichever format was chosen above,
						' and both are inclusive.
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal & " WHERE " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " >= '" & localStartDateString & "' And " & CStr(cleanFieldNames(m_DateTimeFieldName)) & " <= '" & localEndDateString & "'"
					Else
						stringCmd = stringCmd & " FROM " & m_TableNameCompleteFinal
					End If
					If useDateTime Then
						stringCmd = stringCmd & " ORDER BY " & CStr(cleanFieldNames(m_DateTimeFieldName))
						If m_UseMilliSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MilliSecondFieldName))
						If m_UseMicroSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_MicroSecondFieldName))
						If m_UseNanoSecondFieldName Then stringCmd = stringCmd & ", " & CStr(cleanFieldNames(m_NanoSecondFieldName))
					End If

			End Select

			' The full command text is traced together with the date format, so the exact SQL sent
			' can be compared with the rows that came back.
			If OASLogs.m_LogTransactionsReadDB = True Then
				sbLog.AppendLine("OpenComplete: SQLDateFormat: " & OASDataLog.SQLDateFormat)
				sbLog.AppendLine("OpenComplete: ReadCmdString: " & stringCmd)
			End If

			' One command and reader pair per supported client library. Only the pair for
			' m_DBProvider is created; the others stay Nothing, and the Is Nothing tests below use
			' that to skip passes.
			Dim MySqlCmd As MySql.Data.MySqlClient.MySqlCommand = Nothing
			Dim mySqlDR As MySql.Data.MySqlClient.MySqlDataReader = Nothing
			Dim myCmd As SqlCommand = Nothing
			Dim myDR As SqlDataReader = Nothing
			Dim OraCmd As Oracle.ManagedDataAccess.Client.OracleCommand = Nothing
			Dim OraDR As Oracle.ManagedDataAccess.Client.OracleDataReader = Nothing

			' expectedProcessNumberOfSamples starts at -1 and records how many records the array
			' has room for. step_Renamed records how far the read got and is reported if the inner
			' Try fails.
			Dim numberOfRecordsReturned As Integer = 0
			Dim expectedProcessNumberOfSamples As Integer = -1
			Dim step_Renamed As Integer = 0
			' The inner Try covers execution and both passes. Its Catch logs the failure and then
			' lets the method finish normally.
			Try
				step_Renamed = 1
				' Readers are opened for mySQL, SQL Server and Oracle only. For any other provider
				' every reader stays Nothing, so both passes are skipped, while the tail fill, the
				' count in slot 3 and m_DataReady still follow. The 600-second timeout applies to
				' each command execution.
				If m_DBProvider = DBProviderTypes.mySQL Then
					MySqlCmd = New MySql.Data.MySqlClient.MySqlCommand(stringCmd, m_mySQLConn)
					MySqlCmd.CommandTimeout = 600
					mySqlDR = MySqlCmd.ExecuteReader
				ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
					step_Renamed = 2
					myCmd = New SqlCommand(stringCmd, m_sqlCn)
					myCmd.CommandTimeout = 600
					myDR = myCmd.ExecuteReader
				ElseIf m_DBProvider = DBProviderTypes.Oracle Then
					OraCmd = New Oracle.ManagedDataAccess.Client.OracleCommand(stringCmd, m_OracleConn)
					OraCmd.CommandTimeout = 600
					OraDR = OraCmd.ExecuteReader
				End If

				' Query-string mode reads the result set twice. The first pass only counts rows
				' and captures the first and last timestamps, from which the time span, bucket
				' width and array size are derived. Because a data reader is forward-only, the
				' command is then executed again for the real pass.
				If m_UseQueryString Then
					If m_DBProvider = DBProviderTypes.mySQL Then
						If Not (mySqlDR Is Nothing) Then

							' Only timestamps are read in this pass; data columns are ignored.
							While mySqlDR.Read() = True

								numberOfRecordsReturned = numberOfRecordsReturned + 1

								If useDateTime Then
									' Columns are read by their unwrapped name through Item and
									' converted with CDate and CInt. A NULL timestamp or
									' sub-second value therefore throws and ends the whole inner
									' Try.
									localTimeStamp = CDate(mySqlDR.Item(CStr(cleanFieldOrdinals(m_DateTimeFieldName))))
									If m_UseMilliSecondFieldName Then
										localMilliseconds = CInt(mySqlDR.Item(CStr(cleanFieldOrdinals(m_MilliSecondFieldName))))
									Else
										localMilliseconds = 0
									End If
									If m_UseMicroSecondFieldName Then
										localMicroseconds = CInt(mySqlDR.Item(CStr(cleanFieldOrdinals(m_MicroSecondFieldName))))
									Else
										localMicroseconds = 0
									End If
									If m_UseNanoSecondFieldName Then
										localNanoseconds = CInt(mySqlDR.Item(CStr(cleanFieldOrdinals(m_NanoSecondFieldName))))
									Else
										localNanoseconds = 0
									End If

									' Sub-second parts are converted to 100 ns ticks: ms × 10000 +
									' µs × 10 + ns / 100. For 5 ms, 250 µs and 700 ns that gives
									' 50000 + 2500 + 7 = 52507 ticks added to the stored time. The
									' nanosecond division yields a Double that CLng rounds, so 750
									' ns alone (7.5) becomes 8 ticks.
									localStartDateTime = localTimeStamp.AddTicks(CLng(localMilliseconds * 10000 + (localMicroseconds * 10) + (localNanoseconds / 100)))

									' m_FirstRecordRead is a field, so the first timestamp is
									' taken only if no earlier read has set it. After that,
									' m_StartDateTime and header slot 6 hold the first row's time
									' instead of the requested start.
									If m_FirstRecordRead = False Then
										m_FirstRecordRead = True
										m_StartDateTime = localStartDateTime
										m_ResultData(6) = localStartDateTime
									End If

									' Each row overwrites the end time. After the loop,
									' m_EndDateTime and slot 7 hold the last row's time, which
									' with the ORDER BY is the latest.
									m_EndDateTime = localStartDateTime
									m_ResultData(7) = localStartDateTime

								End If

							End While

							' Sizing runs only when the last timestamp is later than
							' m_StartDateTime. With no rows, or a single distinct time, it is
							' skipped and expectedProcessNumberOfSamples stays -1.
							If useDateTime Then
								If localStartDateTime > m_StartDateTime Then
									' The span in seconds between the first and last rows is
									' stored in m_TimeFrame and in slot 9.
									m_TimeFrame = m_EndDateTime.Subtract(m_StartDateTime).TotalSeconds
									m_ResultData(9) = m_TimeFrame

									If (m_ReturnFullHistory = False) Then
										' Sampled mode aims for one bucket per
										' m_ExpectedSampleRate seconds but caps the count at 3600
										' unless WEBTrendHistoryReturnAllValues is set. For a span
										' of 86400 s at 1 s, 86400 buckets would be needed, so the
										' width becomes 86400 / 3600 = 24 s with 3600 buckets. At
										' 30 s the cap is not reached and the count is CInt(86400
										' / 30) = 2880.
										m_ExpectedNumberOfSamples = CInt(m_TimeFrame / m_ExpectedSampleRate)

										If m_ExpectedNumberOfSamples > 3600 And WEBTrendHistoryReturnAllValues = False Then
											m_ExpectedNumberOfSamples = 3600
											m_ProcessSampleRate = m_TimeFrame / 3600
											m_ProcessNumberOfSamples = 3600
										Else
											m_ProcessSampleRate = m_ExpectedSampleRate
											m_ProcessNumberOfSamples = CInt(m_TimeFrame / m_ProcessSampleRate)
										End If

										' Slot 8 receives the bucket width actually used, which
										' differs from m_ExpectedSampleRate whenever the cap
										' applied.
										m_ResultData(8) = m_ProcessSampleRate
									Else
										' In full history each row becomes its own record, so the
										' row count is the sample count and slot 8 is 0.
										m_ProcessNumberOfSamples = numberOfRecordsReturned
										m_ResultData(8) = 0

									End If

									' Init New Sampled Results

									localProcessDateTime = m_StartDateTime

									If (m_ReturnFullHistory = False) Then

										localEndDateTime = m_StartDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))

									End If

									' Each field's last-sample time restarts at the new start, so
									' the staleness test measures from the first row.
									For localStartFieldNumber = 0 To m_NumberOfFields - 1
										' Init new Sampled Result Date and Times
										localSampleDateAndTime(localStartFieldNumber) = m_StartDateTime
									Next

									' expectedProcessNumberOfSamples only grows from its initial
									' -1; the array resize after the passes uses it.
									If expectedProcessNumberOfSamples < m_ProcessNumberOfSamples Then
										expectedProcessNumberOfSamples = m_ProcessNumberOfSamples
									End If

								End If
							Else
								' Without a date column there is nothing to measure, so the row
								' count alone sizes the array and slot 8 is 0. Full history is
								' always on in this case.
								m_ProcessNumberOfSamples = numberOfRecordsReturned
								m_ResultData(8) = 0
								If expectedProcessNumberOfSamples < m_ProcessNumberOfSamples Then
									expectedProcessNumberOfSamples = m_ProcessNumberOfSamples
								End If

							End If
							' The counting reader is closed before the same command runs again, so
							' the second pass gets a fresh reader positioned before the first row.
							If Not (mySqlDR Is Nothing) Then mySqlDR.Close()
							mySqlDR = MySqlCmd.ExecuteReader
						End If

					ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then

						' The SQL Server counting pass resolves column ordinals once and reads
						' with typed getters. The mySQL and Oracle passes instead look columns up
						' by name on every row.
						If Not (myDR Is Nothing) Then
							' localIndex and the time ordinals here are local to this pass; the
							' main pass resolves them again on its new reader.
							Dim localIndex(m_NumberOfFields - 1) As Integer
							Dim errMissingColumn As Boolean = False
							Dim dateIndex As Integer
							Dim millisecondIndex As Integer
							Dim microsecondIndex As Integer
							Dim nanosecondIndex As Integer

							'Ordinal the regular fields in the db

							For localStartFieldNumber = 0 To m_NumberOfFields - 1
								' A missing data column is only logged. It does not stop the
								' count, since this pass never reads data columns.
								Try
									localFieldName = CStr(cleanFieldOrdinals(m_DBFieldNamesArray(localStartFieldNumber)))
									localIndex(localStartFieldNumber) = myDR.GetOrdinal(localFieldName)
								Catch ex As Exception
									If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Column " & localFieldName & " is missing in the table")
									If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Column " & localFieldName & " is missing in the table")
								End Try
							Next

							'Ordinal the Date And Time Fields
							If useDateTime Then
								' A missing date or enabled sub-second column sets
								' errMissingColumn. That skips the counting loop and its sizing,
								' leaving expectedProcessNumberOfSamples at -1.
								Try
									dateIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_DateTimeFieldName)))
								Catch ex As Exception
									If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Date and Time Column " & CStr(cleanFieldOrdinals(m_DateTimeFieldName)) & " is missing in the table")
									If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Date and Time Column " & CStr(cleanFieldOrdinals(m_DateTimeFieldName)) & " is missing in the table")
									errMissingColumn = True
								End Try
								If m_UseMilliSecondFieldName Then
									Try
										millisecondIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_MilliSecondFieldName)))
									Catch ex As Exception
										If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Millisecond Column " & CStr(cleanFieldOrdinals(m_MilliSecondFieldName)) & " is missing in the table")
										If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Millisecond Column " & CStr(cleanFieldOrdinals(m_MilliSecondFieldName)) & " is missing in the table")
										errMissingColumn = True
									End Try
								End If
								If m_UseMicroSecondFieldName Then
									Try
										microsecondIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_MicroSecondFieldName)))
									Catch ex As Exception
										If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Microsecond Column " & CStr(cleanFieldOrdinals(m_MicroSecondFieldName)) & " is missing in the table")
										If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Microsecond Column " & CStr(cleanFieldOrdinals(m_MicroSecondFieldName)) & " is missing in the table")
										errMissingColumn = True
									End Try
								End If
								If m_UseNanoSecondFieldName Then
									Try
										nanosecondIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_NanoSecondFieldName)))
									Catch ex As Exception
										If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Nanosecond Column " & CStr(cleanFieldOrdinals(m_NanoSecondFieldName)) & " is missing in the table")
										If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Nanosecond Column " & CStr(cleanFieldOrdinals(m_NanoSecondFieldName)) & " is missing in the table")
										errMissingColumn = True
									End Try
								End If
							End If

							If (errMissingColumn = False) Then
								While myDR.Read() = True

									numberOfRecordsReturned = numberOfRecordsReturned + 1

									If useDateTime Then
										If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " Before GetDateTime")
										' GetDateTime needs a date/time column, and GetInt32 needs
										' an int column for each sub-second part. A NULL or a type
										' mismatch throws out of the inner Try.
										localTimeStamp = myDR.GetDateTime(dateIndex)
										If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " After GetDateTime")

										If m_UseMilliSecondFieldName Then
											localMilliseconds = myDR.GetInt32(millisecondIndex)
										Else
											localMilliseconds = 0
										End If
										If m_UseMicroSecondFieldName Then
											localMicroseconds = myDR.GetInt32(microsecondIndex)
										Else
											localMicroseconds = 0
										End If
										If m_UseNanoSecondFieldName Then
											localNanoseconds = myDR.GetInt32(nanosecondIndex)
										Else
											localNanoseconds = 0
										End If

										' Ticks are added only when at least one sub-second column
										' is enabled; otherwise the result would be the same as
										' adding zero ticks.
										If m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName Then
											localStartDateTime = localTimeStamp.AddTicks(CLng(localMilliseconds * 10000 + (localMicroseconds * 10) + (localNanoseconds / 100)))
										Else
											localStartDateTime = localTimeStamp
										End If

										If m_FirstRecordRead = False Then
											m_FirstRecordRead = True
											m_StartDateTime = localStartDateTime
											m_ResultData(6) = localStartDateTime
										End If

										m_EndDateTime = localStartDateTime
										m_ResultData(7) = localStartDateTime
									End If

								End While

								' Same sizing as the mySQL pass: the span goes into slot 9, then
								' either the capped bucket grid or one record per row is chosen.
								If useDateTime Then
									If localStartDateTime > m_StartDateTime Then
										m_TimeFrame = m_EndDateTime.Subtract(m_StartDateTime).TotalSeconds
										m_ResultData(9) = m_TimeFrame

										If (m_ReturnFullHistory = False) Then
											m_ExpectedNumberOfSamples = CInt(m_TimeFrame / m_ExpectedSampleRate)

											If m_ExpectedNumberOfSamples > 3600 And WEBTrendHistoryReturnAllValues = False Then
												m_ExpectedNumberOfSamples = 3600
												m_ProcessSampleRate = m_TimeFrame / 3600
												m_ProcessNumberOfSamples = 3600
											Else
												m_ProcessSampleRate = m_ExpectedSampleRate
												m_ProcessNumberOfSamples = CInt(m_TimeFrame / m_ProcessSampleRate)
											End If

											m_ResultData(8) = m_ProcessSampleRate
										Else
											m_ProcessNumberOfSamples = numberOfRecordsReturned
											m_ResultData(8) = 0
										End If

										' Init New Sampled Results

										localProcessDateTime = m_StartDateTime

										If (m_ReturnFullHistory = False) Then

											localEndDateTime = m_StartDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))

										End If

										For localStartFieldNumber = 0 To m_NumberOfFields - 1
											' Init new Sampled Result Date and Times
											localSampleDateAndTime(localStartFieldNumber) = m_StartDateTime
										Next

										If expectedProcessNumberOfSamples < m_ProcessNumberOfSamples Then
											expectedProcessNumberOfSamples = m_ProcessNumberOfSamples
										End If

									End If
								Else
									' As in the mySQL pass, a table read without a date column is
									' sized by row count alone.
									m_ProcessNumberOfSamples = numberOfRecordsReturned
									m_ResultData(8) = 0
									If expectedProcessNumberOfSamples < m_ProcessNumberOfSamples Then
										expectedProcessNumberOfSamples = m_ProcessNumberOfSamples
									End If
								End If
							End If

							' The counting reader is replaced by a fresh one for the main pass,
							' which resolves its ordinals again.
							If Not (myDR Is Nothing) Then myDR.Close()
							myDR = myCmd.ExecuteReader

						End If

					ElseIf m_DBProvider = DBProviderTypes.Oracle Then
						' The Oracle counting pass mirrors the mySQL one, reading the timestamp
						' and sub-second columns by unwrapped name.
						If Not (OraDR Is Nothing) Then

							While OraDR.Read() = True

								numberOfRecordsReturned = numberOfRecordsReturned + 1

								If useDateTime Then
									localTimeStamp = CDate(OraDR.Item(CStr(cleanFieldOrdinals(m_DateTimeFieldName))))
									If m_UseMilliSecondFieldName Then
										localMilliseconds = CInt(OraDR.Item(CStr(cleanFieldOrdinals(m_MilliSecondFieldName))))
									Else
										localMilliseconds = 0
									End If
									If m_UseMicroSecondFieldName Then
										localMicroseconds = CInt(OraDR.Item(CStr(cleanFieldOrdinals(m_MicroSecondFieldName))))
									Else
										localMicroseconds = 0
									End If
									If m_UseNanoSecondFieldName Then
										localNanoseconds = CInt(OraDR.Item(CStr(cleanFieldOrdinals(m_NanoSecondFieldName))))
									Else
										localNanoseconds = 0
									End If

									localStartDateTime = localTimeStamp.AddTicks(CLng(localMilliseconds * 10000 + (localMicroseconds * 10) + (localNanoseconds / 100)))

									If m_FirstRecordRead = False Then
										m_FirstRecordRead = True
										m_StartDateTime = localStartDateTime
										m_ResultData(6) = localStartDateTime
									End If

									m_EndDateTime = localStartDateTime
									m_ResultData(7) = localStartDateTime

								End If

							End While

							' Sizing, bucket reset and count tracking follow the mySQL pass
							' exactly.
							If useDateTime Then
								If localStartDateTime > m_StartDateTime Then
									m_TimeFrame = m_EndDateTime.Subtract(m_StartDateTime).TotalSeconds
									m_ResultData(9) = m_TimeFrame

									If (m_ReturnFullHistory = False) Then
										m_ExpectedNumberOfSamples = CInt(m_TimeFrame / m_ExpectedSampleRate)

										If m_ExpectedNumberOfSamples > 3600 And WEBTrendHistoryReturnAllValues = False Then
											m_ExpectedNumberOfSamples = 3600
											m_ProcessSampleRate = m_TimeFrame / 3600
											m_ProcessNumberOfSamples = 3600
										Else
											m_ProcessSampleRate = m_ExpectedSampleRate
											m_ProcessNumberOfSamples = CInt(m_TimeFrame / m_ProcessSampleRate)
										End If

										m_ResultData(8) = m_ProcessSampleRate
									Else
										m_ProcessNumberOfSamples = numberOfRecordsReturned
										m_ResultData(8) = 0
									End If

									' Init New Sampled Results

									localProcessDateTime = m_StartDateTime

									If (m_ReturnFullHistory = False) Then

										localEndDateTime = m_StartDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))

									End If

									For localStartFieldNumber = 0 To m_NumberOfFields - 1
										' Init new Sampled Result Date and Times
										localSampleDateAndTime(localStartFieldNumber) = m_StartDateTime
									Next

									If expectedProcessNumberOfSamples < m_ProcessNumberOfSamples Then
										expectedProcessNumberOfSamples = m_ProcessNumberOfSamples
									End If

								End If
							Else
								m_ProcessNumberOfSamples = numberOfRecordsReturned
								m_ResultData(8) = 0
								If expectedProcessNumberOfSamples < m_ProcessNumberOfSamples Then
									expectedProcessNumberOfSamples = m_ProcessNumberOfSamples
								End If
							End If

							' The command is reopened for the main pass, which reads these time
							' columns by position instead of by name.
							If Not (OraDR Is Nothing) Then OraDR.Close()
							OraDR = OraCmd.ExecuteReader

						End If
					End If
					' The array is grown, keeping its header, to fit the computed number of
					' records. Full history needs m_NumberOfFields + 1 slots per record (timestamp
					' plus values); sampled mode needs m_NumberOfFields. With a header region of
					' 20 slots, 2 fields and 100 samples, the upper bound is 20 + 3 × 100 + 2 =
					' 322 for full history and 20 + 2 × 100 + 2 = 222 when sampled. The trailing +
					' m_NumberOfFields leaves room for record index 100, which the bucket writes
					' allow because they test <= m_ProcessNumberOfSamples.
					If m_ReturnFullHistory = True Then
						ReDim Preserve m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * expectedProcessNumberOfSamples) + m_NumberOfFields)
					Else
						ReDim Preserve m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * expectedProcessNumberOfSamples) + m_NumberOfFields)
					End If

				End If

				' Main pass: every row is read again with its data columns. Each row is either
				' stored as a full-history record or folded into the current bucket.
				step_Renamed = 3
				If m_DBProvider = DBProviderTypes.mySQL Then
					If Not (mySqlDR Is Nothing) Then
						' Each iteration handles one row in three steps. First it reads the time
						' and, in sampled mode, flushes any buckets the row has passed. Then it
						' reads and accumulates each data field. Finally it recomputes the field
						' outputs, or in full history advances the record index.
						While mySqlDR.Read() = True

							' localNullData starts False for each row. If reading the time fails
							' it becomes True, and the row's data fields are skipped.
							localNullData = False

							Try

								If useDateTime Then
									localTimeStamp = CDate(mySqlDR.Item(CStr(cleanFieldOrdinals(m_DateTimeFieldName))))
									If m_UseMilliSecondFieldName Then
										localMilliseconds = CInt(mySqlDR.Item(CStr(cleanFieldOrdinals(m_MilliSecondFieldName))))
									Else
										localMilliseconds = 0
									End If
									If m_UseMicroSecondFieldName Then
										localMicroseconds = CInt(mySqlDR.Item(CStr(cleanFieldOrdinals(m_MicroSecondFieldName))))
									Else
										localMicroseconds = 0
									End If
									If m_UseNanoSecondFieldName Then
										localNanoseconds = CInt(mySqlDR.Item(CStr(cleanFieldOrdinals(m_NanoSecondFieldName))))
									Else
										localNanoseconds = 0
									End If

									localStartDateTime = localTimeStamp.AddTicks(CLng(localMilliseconds * 10000 + (localMicroseconds * 10) + (localNanoseconds / 100)))

								End If

								' Full history grows the array on demand when the next record
								' index passes the room recorded in
								' expectedProcessNumberOfSamples. Below 500 the room grows by
								' m_ExpectedNumberOfSamples, or by 1000 when that is not positive;
								' from 500 on it doubles. Starting from -1 with no expected count,
								' record 0 raises it to 999 and record 1000 raises it to 1998.
								If m_ReturnFullHistory Then
									If (expectedProcessNumberOfSamples < localProcessNumberOfSamples) Then
										If expectedProcessNumberOfSamples < 500 Then

											If m_ExpectedNumberOfSamples > 0 Then
												expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + m_ExpectedNumberOfSamples
											Else
												expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + 1000
											End If

										Else
											expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + expectedProcessNumberOfSamples
										End If

										' The + 1 on the record count sizes the array for one more
										' record than the room value, so the record at index
										' expectedProcessNumberOfSamples also fits.
										ReDim Preserve m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * (expectedProcessNumberOfSamples + 1)) + m_NumberOfFields)

									End If
									If useDateTime Then
										' Full-history record k occupies m_NumberOfFields + 1
										' slots starting at base + (m_NumberOfFields + 1) × k,
										' where base is m_NumberOfHeaderRows + m_NumberOfFields ×
										' m_NumberOfFieldsPerPoint. The timestamp comes first,
										' then one slot per field. With base 20 and 2 fields,
										' record 3 puts its time at 29 and its values at 30 and
										' 31.
										m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples)) = localStartDateTime

										If OASLogs.m_LogTransactionsReadDB = True Then
											Try
												sbLog.AppendLine("DateAndTime: " & localStartDateTime.ToString("yyyy-MM-dd HH:mm:ss.ffffff"))
											Catch ex As Exception
												sbLog.AppendLine("DateAndTime: null")
											End Try
										End If
									End If
								Else

									If localStartDateTime >= localEndDateTime Then  ' This is the first sample not in the range so after loading the stats, we need to do the calculation
										' Flushes every bucket whose start precedes the row: the
										' carried values go into slot base + m_NumberOfFields × k,
										' and each field's statistics are reset. With 60 s buckets
										' from T and a row at T + 120 s, buckets 0 and 1 are
										' written. The loop stops when the cursor reaches T + 120
										' s, leaving the row in bucket 2. The sample limit stops
										' writes past the sized array.
										While localProcessDateTime < localStartDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples
											For localStartFieldNumber = 0 To m_NumberOfFields - 1
												m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
												localStatNumberUsed(localStartFieldNumber) = 0
												localStatResultData(localStartFieldNumber) = 0
												If m_EventData = False Then
													' For non-event data, a field whose latest value is
													' more than one m_ExpectedSampleRate older than the
													' bucket start is set to 0 for the buckets that
													' follow. With a rate of 10 s and a last value at T
													' + 5 s, a bucket starting at T + 20 s is past T +
													' 15 s, so the field becomes 0. Event data keeps its
													' last value instead.
													If localProcessDateTime > localSampleDateAndTime(localStartFieldNumber).AddTicks(CLng(m_ExpectedSampleRate * TimeSpan.TicksPerSecond)) Then
														localProcessData(localStartFieldNumber) = 0
													End If
												End If
											Next
											localProcessDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
											localProcessNumberOfSamples = localProcessNumberOfSamples + 1
										End While
										' The current bucket's end is recomputed from the advanced
										' cursor.
										localEndDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
									End If
								End If

							Catch exStep_Renamed As Exception

								' A failure while reading the time or flushing marks the row as
								' unusable and its fields are skipped. The statistic recompute
								' and, in full history, the record index increment still run for
								' it.
								localNullData = True

							End Try
							If localNullData = False Then
								' Fields are read by their unwrapped name. An empty cleaned name
								' skips the field, leaving its slot and statistics untouched.
								For localStartFieldNumber = 0 To m_NumberOfFields - 1
									Try
										localFieldName = CStr(cleanFieldOrdinals(m_DBFieldNamesArray(localStartFieldNumber)))
										' Resets the per-field flag to False before each field is
										' examined.
										localNullData = CBool(CStr(False))

										If localFieldName <> "" Then
											' A NULL leaves the bucket statistics unchanged and is
											' not counted. In full history it stores Nothing in
											' the field's slot of the current record.
											If mySqlDR(localFieldName) Is DBNull.Value Then
												localNullData = True

												If m_ReturnFullHistory = True Then m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = Nothing
												If OASLogs.m_LogTransactionsReadDB = True Then
													Try
														sbLog.AppendLine(localFieldName & ": null")
													Catch ex As Exception
														sbLog.AppendLine(localFieldName & ": null")
													End Try
												End If
											Else
												' Dispatches on the configured type. The value is
												' traced, then either stored in the record (full
												' history) or folded into the field's running
												' statistic.
												Select Case m_DBFieldTypesArray(localStartFieldNumber)

													Case ClassOASProperties.DataTypeDBTypes.BooleanData
														If m_DBProvider = DBProviderTypes.mySQL Then
															' mySQL booleans are read as an unsigned integer,
															' and only a value of exactly 1 counts as true; any
															' other number, including 2, is false. A value that
															' cannot convert to ULong, such as a negative
															' number, throws and the field is skipped.
															localULongData = CULng(mySqlDR.Item(localFieldName))
															If localULongData.Equals(ULong.Parse("1")) Then
																localBooleanData = True
															Else
																localBooleanData = False
															End If
														Else
															localBooleanData = CBool(mySqlDR.Item(localFieldName))
														End If

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localBooleanData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														' Full history stores booleans as the numbers 1 and
														' 0 rather than True and False.
														If m_ReturnFullHistory = True Then
															If localBooleanData = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = 1
															Else
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = 0
															End If
														Else
															' Boolean statistics are kept as numbers. Avg counts
															' the trues, Max becomes 1 after any true, and
															' LastSample holds 1 or 0 for the latest value.
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	If localBooleanData = True Then
																		localStatResultData(localStartFieldNumber) += 1.0
																	End If
																Case TypeOfStatProcessTypes.Max

																	If localBooleanData = True Then
																		localStatResultData(localStartFieldNumber) = 1.0
																	End If

																' Min uses -1 to remember that a false was seen; a
																' later true cannot undo it, because 1.0 is set only
																' while the value is non-negative. For true, false,
																' true the value goes 1, -1, -1 and the bucket
																' reports 0. For true, true it reports 1.
																Case TypeOfStatProcessTypes.Min
																	If localBooleanData = True Then
																		If localStatResultData(localStartFieldNumber) >= 0.0 Then localStatResultData(localStartFieldNumber) = 1.0
																	Else
																		localStatResultData(localStartFieldNumber) = -1.0
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	If localBooleanData = True Then
																		localStatResultData(localStartFieldNumber) = 1.0
																	Else
																		localStatResultData(localStartFieldNumber) = 0.0
																	End If
															End Select
														End If

													' Numeric statistics: Avg sums here and divides by
													' the count later. Max and Min take the first value
													' of a bucket as their seed, because the count is
													' still 0 at that point.
													Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
														localDoubleData = CDbl(mySqlDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localDoubleData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localDoubleData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localDoubleData
																Case TypeOfStatProcessTypes.Max
																	' Seeding on the first value matters because the
																	' statistic is reset to 0 at every flush; without
																	' it, a bucket of only negative values would report
																	' a maximum of 0.
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localDoubleData
																	Else
																		If localStatResultData(localStartFieldNumber) < localDoubleData Then
																			localStatResultData(localStartFieldNumber) = localDoubleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localDoubleData
																	Else
																		If localStatResultData(localStartFieldNumber) > localDoubleData Then
																			localStatResultData(localStartFieldNumber) = localDoubleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localDoubleData
															End Select
														End If

													' Single values are widened to Double in the
													' statistic; the CSng calls on an already-Single
													' value leave it unchanged.
													Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
														localSingleData = CSng(mySqlDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localSingleData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localSingleData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localSingleData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = CSng(localSingleData)
																	Else
																		If localStatResultData(localStartFieldNumber) < localSingleData Then
																			localStatResultData(localStartFieldNumber) = localSingleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localSingleData
																	Else
																		If localStatResultData(localStartFieldNumber) > localSingleData Then
																			localStatResultData(localStartFieldNumber) = localSingleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = CSng(localSingleData)
															End Select
														End If

													' Integer columns accumulate exactly like doubles,
													' widened to Double in localStatResultData.
													Case ClassOASProperties.DataTypeDBTypes.IntegerData
														localIntegerData = CInt(mySqlDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localIntegerData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localIntegerData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localIntegerData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localIntegerData
																	Else
																		If localStatResultData(localStartFieldNumber) < localIntegerData Then
																			localStatResultData(localStartFieldNumber) = localIntegerData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localIntegerData
																	Else
																		If localStatResultData(localStartFieldNumber) > localIntegerData Then
																			localStatResultData(localStartFieldNumber) = localIntegerData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localIntegerData
															End Select
														End If

													' Strings have no statistic: the latest non-NULL
													' string of the bucket becomes the field's output
													' directly. The count still rises, and the recompute
													' step has no string case, so the string is left in
													' place.
													Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
														localStringData = CStr(mySqlDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localStringData)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localStringData
														Else
															localProcessData(localStartFieldNumber) = localStringData
														End If

													' Date/time data columns are not read. The field is
													' treated as NULL for the statistics, and full
													' history stores Nothing in its slot.
													Case ClassOASProperties.DataTypeDBTypes.DateTimeData

														localNullData = True

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = Nothing
														End If

													' Longs are widened to Double in the statistic,
													' which represents integers exactly only up to 2^53.
													Case ClassOASProperties.DataTypeDBTypes.LongInteger
														localLongData = CLng(mySqlDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localLongData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localLongData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localLongData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localLongData
																	Else
																		If localStatResultData(localStartFieldNumber) < localLongData Then
																			localStatResultData(localStartFieldNumber) = localLongData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localLongData
																	Else
																		If localStatResultData(localStartFieldNumber) > localLongData Then
																			localStatResultData(localStartFieldNumber) = localLongData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localLongData
															End Select
														End If

													' Short values go through CShort; a value outside
													' its range throws, and the field is skipped for
													' this row.
													Case ClassOASProperties.DataTypeDBTypes.ShortInteger
														localShortData = CShort(mySqlDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localShortData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localShortData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localShortData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localShortData
																	Else
																		If localStatResultData(localStartFieldNumber) < localShortData Then
																			localStatResultData(localStartFieldNumber) = localShortData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localShortData
																	Else
																		If localStatResultData(localStartFieldNumber) > localShortData Then
																			localStatResultData(localStartFieldNumber) = localShortData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localShortData
															End Select
														End If

													' CSByte accepts -128 to 127; a column value outside
													' that range throws, and the per-field Catch skips
													' it.
													Case ClassOASProperties.DataTypeDBTypes.SByteInteger
														localSByteData = CSByte(mySqlDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localSByteData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localSByteData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localSByteData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localSByteData
																	Else
																		If localStatResultData(localStartFieldNumber) < localSByteData Then
																			localStatResultData(localStartFieldNumber) = localSByteData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localSByteData
																	Else
																		If localStatResultData(localStartFieldNumber) > localSByteData Then
																			localStatResultData(localStartFieldNumber) = localSByteData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localSByteData
															End Select
														End If
												End Select
												' A field counts toward its bucket, and its
												' last-sample time moves to the row's time, only
												' after its value was accepted. NULL, date/time and
												' failed fields do not count.
												If (m_ReturnFullHistory = False) Then
													If (localNullData = False) Then
														localStatNumberUsed(localStartFieldNumber) += 1
														localSampleDateAndTime(localStartFieldNumber) = localStartDateTime
													End If
												End If
											End If
										End If
									Catch ex As Exception
										' A conversion error affects only this field of this row;
										' the remaining fields are still read.
										localNullData = True
									End Try
								Next
							End If
							' After each row, every field's output value is rebuilt from its
							' current statistic, so localProcessData always reflects the bucket so
							' far.
							If (m_ReturnFullHistory = False) Then
								For localStartFieldNumber = 0 To m_NumberOfFields - 1
									If localStatNumberUsed(localStartFieldNumber) > 0 Then
										localFieldName = CStr(cleanFieldOrdinals(m_DBFieldNamesArray(localStartFieldNumber)))
										Select Case m_DBFieldTypesArray(localStartFieldNumber)
											Case ClassOASProperties.DataTypeDBTypes.BooleanData
												Select Case m_TypeOfStatProcess(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Avg

														' Boolean Avg yields the share of true values; 3
														' trues out of 4 values give 0.75.
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber) / localStatNumberUsed(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Max
														' Max, Min and LastSample reduce to 1 when the
														' stored statistic is positive and to 0 otherwise,
														' which also maps Min's -1 marker to 0.
														If localStatResultData(localStartFieldNumber) > 0 Then
															localProcessData(localStartFieldNumber) = 1
														Else
															localProcessData(localStartFieldNumber) = 0
														End If
													Case TypeOfStatProcessTypes.Min
														If localStatResultData(localStartFieldNumber) > 0 Then
															localProcessData(localStartFieldNumber) = 1
														Else
															localProcessData(localStartFieldNumber) = 0
														End If
													Case TypeOfStatProcessTypes.LastSample
														If localStatResultData(localStartFieldNumber) > 0 Then
															localProcessData(localStartFieldNumber) = 1
														Else
															localProcessData(localStartFieldNumber) = 0
														End If
												End Select

											Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData, ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.SingleFloatData, ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
												Select Case m_TypeOfStatProcess(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Avg
														' Numeric Avg divides the sum by the number of
														' accepted values; for example, 10, 20 and 30 give
														' 60 / 3 = 20. The other statistics are already
														' final.
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber) / localStatNumberUsed(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Max
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Min
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
													Case TypeOfStatProcessTypes.LastSample
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
												End Select
										End Select
									Else
										' A field with no value in the current bucket keeps its
										' previous output. For non-event data, once the bucket
										' start is more than one expected interval past its latest
										' value, the output becomes 0.
										If (m_EventData = False) Then
											If (localProcessDateTime > localSampleDateAndTime(localStartFieldNumber).AddTicks(CLng(m_ExpectedSampleRate * TimeSpan.TicksPerSecond))) Then
												localProcessData(localStartFieldNumber) = 0
											End If
										End If
									End If
								Next
								' If the row lies in the current bucket and the index is within
								' range, the bucket's provisional values are written now. Later
								' rows in the same bucket overwrite them, and the flush writes the
								' final ones.
								If localStartDateTime >= localProcessDateTime And localStartDateTime < localEndDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples Then
									For localStartFieldNumber = 0 To m_NumberOfFields - 1
										m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
									Next
								End If
							Else
								' In full history every row advances the record index by one, even
								' a row whose time or fields failed.
								localProcessNumberOfSamples = localProcessNumberOfSamples + 1
							End If
						End While
						If Not (mySqlDR Is Nothing) Then mySqlDR.Close()
					End If

				ElseIf m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
					' The SQL Server main pass resolves column ordinals once on this reader, then
					' reads each field with a getter matching its configured type.
					step_Renamed = 4
					If Not (myDR Is Nothing) Then

						Dim localIndex(m_NumberOfFields - 1) As Integer
						Dim localDateIndex As Integer
						Dim localMillisecondIndex As Integer
						Dim localMicrosecondIndex As Integer
						Dim localNanosecondIndex As Integer
						Dim errMissingColumn As Boolean = False

						' A data column that is not found is logged and its localIndex entry stays
						' 0. When a date column is used, the fieldIndexStart test below treats
						' that entry as a column to skip.
						For localStartFieldNumber = 0 To m_NumberOfFields - 1
							Try
								localFieldName = CStr(cleanFieldOrdinals(m_DBFieldNamesArray(localStartFieldNumber)))
								localIndex(localStartFieldNumber) = myDR.GetOrdinal(localFieldName)
								If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: Field: " & localFieldName & " Field Index: " & localIndex(localStartFieldNumber).ToString)
							Catch ex As Exception
								If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Column " & localFieldName & " is missing in the table")
								If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Column " & localFieldName & " is missing in the table")
							End Try
						Next

						' The date ordinal and every enabled sub-second ordinal must exist. If any
						' is missing, errMissingColumn is set and no rows are read, though the
						' reader is still closed and the tail fill still runs.
						If useDateTime Then
							Try
								localDateIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_DateTimeFieldName)))
								If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: Field: " & CStr(cleanFieldOrdinals(m_DateTimeFieldName)) & " Field Index: " & localDateIndex.ToString)
								' step_Renamed values 5 and 51 to 53 show which ordinal lookup was
								' reached when a later failure is reported.
								step_Renamed = 5
							Catch ex As Exception
								If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Date and Time Column " & CStr(cleanFieldOrdinals(m_DateTimeFieldName)) & " is missing in the table")
								If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Date and Time Column " & CStr(cleanFieldOrdinals(m_DateTimeFieldName)) & " is missing in the table")
								errMissingColumn = True
							End Try
							If m_UseMilliSecondFieldName Then
								step_Renamed = 51
								Try
									localMillisecondIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_MilliSecondFieldName)))
								Catch ex As Exception
									If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Millisecond Column " & CStr(cleanFieldOrdinals(m_MilliSecondFieldName)) & " is missing in the table")
									If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Millisecond Column " & CStr(cleanFieldOrdinals(m_MilliSecondFieldName)) & " is missing in the table")
									errMissingColumn = True
								End Try
							End If
							If m_UseMicroSecondFieldName Then
								step_Renamed = 52
								Try
									localMicrosecondIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_MicroSecondFieldName)))
								Catch ex As Exception
									If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Microsecond Column " & CStr(cleanFieldOrdinals(m_MicroSecondFieldName)) & " is missing in the table")
									If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Microsecond Column " & CStr(cleanFieldOrdinals(m_MicroSecondFieldName)) & " is missing in the table")
									errMissingColumn = True
								End Try
							End If
							If m_UseNanoSecondFieldName Then
								step_Renamed = 53
								Try
									localNanosecondIndex = myDR.GetOrdinal(CStr(cleanFieldOrdinals(m_NanoSecondFieldName)))
								Catch ex As Exception
									If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: m_Name: " & m_Name & " The Nanosecond Column " & CStr(cleanFieldOrdinals(m_NanoSecondFieldName)) & " is missing in the table")
									If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: m_Name: " & m_Name & " The Nanosecond Column " & CStr(cleanFieldOrdinals(m_NanoSecondFieldName)) & " is missing in the table")
									errMissingColumn = True
								End Try
							End If
						End If
						If (errMissingColumn = False) Then
							step_Renamed = 6
							If OASLogs.m_LogTransactionsReadDB = True Then
								' HasRows and FieldCount are traced before reading, showing
								' whether the query returned anything and how many columns it has.
								If myDR.HasRows = True Then sbLog.AppendLine("OpenComplete: HasRows")
								sbLog.AppendLine("OpenComplete: FieldCount: " & myDR.FieldCount.ToString)
							End If

							While myDR.Read() = True

								step_Renamed = 7

								' stopProcess is reset for each row and set when the row's time
								' cannot be read or its buckets cannot be flushed; the row's
								' fields are then skipped.
								stopProcess = False

								Try
									If useDateTime Then
										' GetDateTime throws on a NULL or non-date column, and
										' GetInt32 throws on a NULL or non-int sub-second column.
										' Both failures land in the row Catch below.
										localTimeStamp = myDR.GetDateTime(localDateIndex)
										If m_UseMilliSecondFieldName Then
											localMilliseconds = myDR.GetInt32(localMillisecondIndex)
										Else
											localMilliseconds = 0
										End If
										If m_UseMicroSecondFieldName Then
											localMicroseconds = myDR.GetInt32(localMicrosecondIndex)
										Else
											localMicroseconds = 0
										End If
										If m_UseNanoSecondFieldName Then
											localNanoseconds = myDR.GetInt32(localNanosecondIndex)
										Else
											localNanoseconds = 0
										End If

										If m_UseMilliSecondFieldName Or m_UseMicroSecondFieldName Or m_UseNanoSecondFieldName Then
											localStartDateTime = localTimeStamp.AddTicks(CLng(localMilliseconds * 10000 + (localMicroseconds * 10) + (localNanoseconds / 100)))
										Else
											localStartDateTime = localTimeStamp

										End If
										step_Renamed = 8
									End If

									' Full-history growth follows the same rule as the mySQL pass,
									' driven by the room value in expectedProcessNumberOfSamples.
									If m_ReturnFullHistory Then
										If (expectedProcessNumberOfSamples < localProcessNumberOfSamples) Then
											If expectedProcessNumberOfSamples < 500 Then

												If m_ExpectedNumberOfSamples > 0 Then
													expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + m_ExpectedNumberOfSamples
												Else
													expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + 1000
												End If

											Else
												expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + expectedProcessNumberOfSamples
											End If

											ReDim Preserve m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * (expectedProcessNumberOfSamples + 1)) + m_NumberOfFields)

										End If
										If useDateTime Then
											' The record's first slot holds the row's time.
											' Without a date column that slot is left unwritten.
											m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples)) = localStartDateTime

											If OASLogs.m_LogTransactionsReadDB = True Then
												Try
													sbLog.AppendLine("DateAndTime: " & localStartDateTime.ToString("yyyy-MM-dd HH:mm:ss.ffffff"))
												Catch ex As Exception
													sbLog.AppendLine("DateAndTime: null")
												End Try
											End If
										End If

									Else
										If localStartDateTime >= localEndDateTime Then  ' This is the first sample not in the range so after loading the stats, we need to do the calculation
											' The same forward flush as the mySQL pass. It uses
											' the bucket width in m_ProcessSampleRate and stops at
											' the row's time or at the sample limit.
											While localProcessDateTime < localStartDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples
												For localStartFieldNumber = 0 To m_NumberOfFields - 1
													m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
													localStatNumberUsed(localStartFieldNumber) = 0
													localStatResultData(localStartFieldNumber) = 0
													If m_EventData = False Then
														If localProcessDateTime > localSampleDateAndTime(localStartFieldNumber).AddTicks(CLng(m_ExpectedSampleRate * TimeSpan.TicksPerSecond)) Then
															localProcessData(localStartFieldNumber) = 0
														End If
													End If
												Next
												localProcessDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
												localProcessNumberOfSamples = localProcessNumberOfSamples + 1
											End While
											localEndDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
										End If
									End If

								Catch
									' Any failure reading the time or flushing lands here and
									' marks the row so its fields are not examined.
									stopProcess = True
								End Try
								If stopProcess = False Then
									For localStartFieldNumber = 0 To m_NumberOfFields - 1
										' Ordinal 0 is the date column whenever useDateTime is
										' set. With fieldIndexStart at 0, neither that column nor
										' a field whose lookup failed is read as data. Without a
										' date column the bound is -1, so ordinal 0 is read.
										If localIndex(localStartFieldNumber) > fieldIndexStart Then
											Try
												localNullData = False

												' Fields are reached by ordinal here, not by name as
												' in the mySQL and Oracle passes.
												If myDR(localIndex(localStartFieldNumber)) Is DBNull.Value Then

													localNullData = True

													If m_ReturnFullHistory = True Then m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = Nothing
													If OASLogs.m_LogTransactionsReadDB = True Then
														Try
															sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
														Catch ex As Exception
															sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
														End Try
													End If
												Else

													Select Case m_DBFieldTypesArray(localStartFieldNumber)

														Case ClassOASProperties.DataTypeDBTypes.BooleanData
															' CBool is applied to the boxed value, so a bit
															' column converts directly without the integer
															' comparison the mySQL pass uses.
															localBooleanData = CBool(myDR(localIndex(localStartFieldNumber)))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localBooleanData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If

															If m_ReturnFullHistory = True Then
																If localBooleanData = True Then
																	m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = 1
																Else
																	m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = 0
																End If
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		If localBooleanData = True Then
																			localStatResultData(localStartFieldNumber) += 1.0
																		End If
																	Case TypeOfStatProcessTypes.Max

																		If localBooleanData = True Then
																			localStatResultData(localStartFieldNumber) = 1.0
																		End If

																	Case TypeOfStatProcessTypes.Min
																		If localBooleanData = True Then
																			If localStatResultData(localStartFieldNumber) >= 0.0 Then localStatResultData(localStartFieldNumber) = 1.0
																		Else
																			localStatResultData(localStartFieldNumber) = -1.0
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		If localBooleanData = True Then
																			localStatResultData(localStartFieldNumber) = 1.0
																		Else
																			localStatResultData(localStartFieldNumber) = 0.0
																		End If
																End Select
															End If

														Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
															' GetDouble requires a float column; a real or
															' decimal column throws, and the field is skipped
															' for this row.
															localDoubleData = myDR.GetDouble(localIndex(localStartFieldNumber))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localDoubleData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localDoubleData
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		localStatResultData(localStartFieldNumber) += localDoubleData
																	Case TypeOfStatProcessTypes.Max
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localDoubleData
																		Else
																			If localStatResultData(localStartFieldNumber) < localDoubleData Then
																				localStatResultData(localStartFieldNumber) = localDoubleData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.Min
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localDoubleData
																		Else
																			If localStatResultData(localStartFieldNumber) > localDoubleData Then
																				localStatResultData(localStartFieldNumber) = localDoubleData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		localStatResultData(localStartFieldNumber) = localDoubleData
																End Select
															End If

														Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
															' Single values go through CSng on the boxed value,
															' so this branch converts rather than requiring a
															' real column.
															localSingleData = CSng(myDR(localIndex(localStartFieldNumber)))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localSingleData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localSingleData
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		localStatResultData(localStartFieldNumber) += localSingleData
																	Case TypeOfStatProcessTypes.Max
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = CSng(localSingleData)
																		Else
																			If localStatResultData(localStartFieldNumber) < localSingleData Then
																				localStatResultData(localStartFieldNumber) = localSingleData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.Min
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localSingleData
																		Else
																			If localStatResultData(localStartFieldNumber) > localSingleData Then
																				localStatResultData(localStartFieldNumber) = localSingleData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		localStatResultData(localStartFieldNumber) = CSng(localSingleData)
																End Select
															End If

														Case ClassOASProperties.DataTypeDBTypes.IntegerData
															' GetInt32 requires an int column. The long and
															' short branches below likewise need bigint and
															' smallint columns for GetInt64 and GetInt16.
															localIntegerData = myDR.GetInt32(localIndex(localStartFieldNumber))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localIntegerData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localIntegerData
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		localStatResultData(localStartFieldNumber) += localIntegerData
																	Case TypeOfStatProcessTypes.Max
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localIntegerData
																		Else
																			If localStatResultData(localStartFieldNumber) < localIntegerData Then
																				localStatResultData(localStartFieldNumber) = localIntegerData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.Min
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localIntegerData
																		Else
																			If localStatResultData(localStartFieldNumber) > localIntegerData Then
																				localStatResultData(localStartFieldNumber) = localIntegerData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		localStatResultData(localStartFieldNumber) = localIntegerData
																End Select
															End If

														Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
															' GetString requires a character column; any other
															' type throws and the field is skipped.
															localStringData = myDR.GetString(localIndex(localStartFieldNumber))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localStringData)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localStringData
															Else
																localProcessData(localStartFieldNumber) = localStringData
															End If

														' Date/time data fields are skipped, as in the mySQL
														' pass.
														Case ClassOASProperties.DataTypeDBTypes.DateTimeData

															localNullData = True

															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = Nothing
															End If

														Case ClassOASProperties.DataTypeDBTypes.LongInteger
															localLongData = myDR.GetInt64(localIndex(localStartFieldNumber))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localLongData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localLongData
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		localStatResultData(localStartFieldNumber) += localLongData
																	Case TypeOfStatProcessTypes.Max
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localLongData
																		Else
																			If localStatResultData(localStartFieldNumber) < localLongData Then
																				localStatResultData(localStartFieldNumber) = localLongData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.Min
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localLongData
																		Else
																			If localStatResultData(localStartFieldNumber) > localLongData Then
																				localStatResultData(localStartFieldNumber) = localLongData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		localStatResultData(localStartFieldNumber) = localLongData
																End Select
															End If

														Case ClassOASProperties.DataTypeDBTypes.ShortInteger
															localShortData = myDR.GetInt16(localIndex(localStartFieldNumber))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localShortData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localShortData
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		localStatResultData(localStartFieldNumber) += localShortData
																	Case TypeOfStatProcessTypes.Max
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localShortData
																		Else
																			If localStatResultData(localStartFieldNumber) < localShortData Then
																				localStatResultData(localStartFieldNumber) = localShortData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.Min
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localShortData
																		Else
																			If localStatResultData(localStartFieldNumber) > localShortData Then
																				localStatResultData(localStartFieldNumber) = localShortData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		localStatResultData(localStartFieldNumber) = localShortData
																End Select
															End If

														Case ClassOASProperties.DataTypeDBTypes.SByteInteger
															' The column is read as an unsigned byte and then
															' converted with CSByte. Stored values from 0 to 127
															' pass; larger ones throw and are skipped.
															localSByteData = CSByte(myDR.GetByte(localIndex(localStartFieldNumber)))
															If OASLogs.m_LogTransactionsReadDB = True Then
																Try
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": " & localSByteData.ToString)
																Catch ex As Exception
																	sbLog.AppendLine(m_DBFieldNamesArray(localStartFieldNumber) & ": null")
																End Try
															End If
															If m_ReturnFullHistory = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localSByteData
															Else
																Select Case m_TypeOfStatProcess(localStartFieldNumber)
																	Case TypeOfStatProcessTypes.Avg
																		localStatResultData(localStartFieldNumber) += localSByteData
																	Case TypeOfStatProcessTypes.Max
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localSByteData
																		Else
																			If localStatResultData(localStartFieldNumber) < localSByteData Then
																				localStatResultData(localStartFieldNumber) = localSByteData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.Min
																		If localStatNumberUsed(localStartFieldNumber) = 0 Then
																			localStatResultData(localStartFieldNumber) = localSByteData
																		Else
																			If localStatResultData(localStartFieldNumber) > localSByteData Then
																				localStatResultData(localStartFieldNumber) = localSByteData
																			End If
																		End If
																	Case TypeOfStatProcessTypes.LastSample
																		localStatResultData(localStartFieldNumber) = localSByteData
																End Select
															End If
													End Select
													' Only accepted values count toward the bucket and
													' move the field's last-sample time.
													If (m_ReturnFullHistory = False) Then
														If (localNullData = False) Then
															localStatNumberUsed(localStartFieldNumber) += 1
															localSampleDateAndTime(localStartFieldNumber) = localStartDateTime
														End If
													End If
												End If
											Catch
												' Any read or conversion failure on this field marks
												' it unusable, and processing continues with the
												' next field.
												localNullData = True
											End Try
										End If
									Next
								End If
								' The per-row recompute, staleness test and provisional write
								' match the mySQL pass.
								If (m_ReturnFullHistory = False) Then
									For localStartFieldNumber = 0 To m_NumberOfFields - 1
										If localStatNumberUsed(localStartFieldNumber) > 0 Then
											Select Case m_DBFieldTypesArray(localStartFieldNumber)
												Case ClassOASProperties.DataTypeDBTypes.BooleanData
													Select Case m_TypeOfStatProcess(localStartFieldNumber)
														Case TypeOfStatProcessTypes.Avg

															localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber) / localStatNumberUsed(localStartFieldNumber)
														Case TypeOfStatProcessTypes.Max
															If localStatResultData(localStartFieldNumber) > 0 Then
																localProcessData(localStartFieldNumber) = 1
															Else
																localProcessData(localStartFieldNumber) = 0
															End If
														Case TypeOfStatProcessTypes.Min
															If localStatResultData(localStartFieldNumber) > 0 Then
																localProcessData(localStartFieldNumber) = 1
															Else
																localProcessData(localStartFieldNumber) = 0
															End If
														Case TypeOfStatProcessTypes.LastSample
															If localStatResultData(localStartFieldNumber) > 0 Then
																localProcessData(localStartFieldNumber) = 1
															Else
																localProcessData(localStartFieldNumber) = 0
															End If
													End Select

												Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData, ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.SingleFloatData, ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
													Select Case m_TypeOfStatProcess(localStartFieldNumber)
														Case TypeOfStatProcessTypes.Avg
															localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber) / localStatNumberUsed(localStartFieldNumber)
														Case TypeOfStatProcessTypes.Max
															localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
														Case TypeOfStatProcessTypes.Min
															localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
														Case TypeOfStatProcessTypes.LastSample
															localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
													End Select
											End Select
										Else
											If (m_EventData = False) Then
												If (localProcessDateTime > localSampleDateAndTime(localStartFieldNumber).AddTicks(CLng(m_ExpectedSampleRate * TimeSpan.TicksPerSecond))) Then
													localProcessData(localStartFieldNumber) = 0
												End If
											End If
										End If
									Next
									If localStartDateTime >= localProcessDateTime And localStartDateTime < localEndDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples Then
										For localStartFieldNumber = 0 To m_NumberOfFields - 1
											m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
										Next
									End If
								Else
									' Full history advances to the next record after every row,
									' including rows flagged by stopProcess.
									localProcessNumberOfSamples = localProcessNumberOfSamples + 1
								End If
							End While
						End If
						If Not (myDR Is Nothing) Then myDR.Close()

					End If

				ElseIf m_DBProvider = DBProviderTypes.Oracle Then
					' The Oracle main pass reads the time columns by position and the data fields
					' by name. The positional reads rely on the SELECT listing the date first and
					' the enabled sub-second columns after it.
					If Not (OraDR Is Nothing) Then
						' localColumnNumber holds the position of the next column to read and is
						' reset for each row.
						Dim localColumnNumber As Integer

						While OraDR.Read() = True

							localColumnNumber = 0
							localNullData = False

							Try
								If useDateTime Then
									' The timestamp at position 0 is first converted with CDate
									' and then read again with GetDateTime, which replaces the
									' first result. A NULL or non-date value throws into the row
									' Catch.
									localTimeStamp = CDate(OraDR.Item(localColumnNumber))
									localTimeStamp = OraDR.GetDateTime(localColumnNumber)

									localColumnNumber += 1

									' Each enabled sub-second column takes the next position, so
									' the order here must match the order in which the SELECT was
									' built.
									If m_UseMilliSecondFieldName Then
										localMilliseconds = CInt(OraDR.Item(localColumnNumber))
										localColumnNumber += 1
									Else
										localMilliseconds = 0
									End If
									If m_UseMicroSecondFieldName Then
										localMicroseconds = CInt(OraDR.Item(localColumnNumber))
										localColumnNumber += 1
									Else
										localMicroseconds = 0
									End If
									If m_UseNanoSecondFieldName Then
										localNanoseconds = CInt(OraDR.Item(localColumnNumber))
										localColumnNumber += 1
									Else
										localNanoseconds = 0
									End If

									localStartDateTime = localTimeStamp.AddTicks(CLng(localMilliseconds * 10000 + (localMicroseconds * 10) + (localNanoseconds / 100)))

								End If
								' Full-history growth and timestamp storage match the other
								' passes.
								If m_ReturnFullHistory = True Then
									If (expectedProcessNumberOfSamples < localProcessNumberOfSamples) Then
										If expectedProcessNumberOfSamples < 500 Then

											If m_ExpectedNumberOfSamples > 0 Then
												expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + m_ExpectedNumberOfSamples
											Else
												expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + 1000
											End If

										Else
											expectedProcessNumberOfSamples = expectedProcessNumberOfSamples + expectedProcessNumberOfSamples
										End If

										ReDim Preserve m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * (expectedProcessNumberOfSamples + 1)) + m_NumberOfFields)

									End If
									If useDateTime Then
										m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples)) = localStartDateTime

										If OASLogs.m_LogTransactionsReadDB = True Then
											Try
												sbLog.AppendLine("DateAndTime: " & localStartDateTime.ToString("yyyy-MM-dd HH:mm:ss.ffffff"))
											Catch ex As Exception
												sbLog.AppendLine("DateAndTime: null")
											End Try
										End If
									End If
								Else

									If localStartDateTime >= localEndDateTime Then  ' This is the first sample not in the range so after loading the stats, we need to do the calculation
										' Bucket flush as in the other passes, with the same
										' stale-value zeroing for non-event data.
										While localProcessDateTime < localStartDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples
											For localStartFieldNumber = 0 To m_NumberOfFields - 1
												m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
												localStatNumberUsed(localStartFieldNumber) = 0
												localStatResultData(localStartFieldNumber) = 0
												If m_EventData = False Then
													If localProcessDateTime > localSampleDateAndTime(localStartFieldNumber).AddTicks(CLng(m_ExpectedSampleRate * TimeSpan.TicksPerSecond)) Then
														localProcessData(localStartFieldNumber) = 0
													End If
												End If
											Next
											localProcessDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
											localProcessNumberOfSamples = localProcessNumberOfSamples + 1
										End While
										localEndDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
									End If
								End If

							Catch exStep_Renamed As Exception
								' A failure on the time or the flush skips the row's fields; the
								' recompute and record advance below still run.
								localNullData = True
							End Try
							If localNullData = False Then
								For localStartFieldNumber = 0 To m_NumberOfFields - 1
									Try
										' Data fields are looked up by their unwrapped name, so
										' their position in the reader does not matter here.
										localFieldName = CStr(cleanFieldOrdinals(m_DBFieldNamesArray(localStartFieldNumber)))
										localNullData = CBool(CStr(False))
										If localFieldName <> "" Then
											If OraDR(localFieldName) Is DBNull.Value Then
												localNullData = True

												If m_ReturnFullHistory = True Then m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = Nothing

												If OASLogs.m_LogTransactionsReadDB = True Then
													Try
														sbLog.AppendLine(localFieldName & ": null")
													Catch ex As Exception
														sbLog.AppendLine(localFieldName & ": null")
													End Try
												End If
											Else
												Select Case m_DBFieldTypesArray(localStartFieldNumber)

													Case ClassOASProperties.DataTypeDBTypes.BooleanData
														' Oracle booleans go through CBool on the boxed
														' value, so a numeric 0 is false and any other
														' number is true.
														localBooleanData = CBool(OraDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localBooleanData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															If localBooleanData = True Then
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = 1
															Else
																m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = 0
															End If
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	If localBooleanData = True Then
																		localStatResultData(localStartFieldNumber) += 1.0
																	End If
																Case TypeOfStatProcessTypes.Max

																	If localBooleanData = True Then
																		localStatResultData(localStartFieldNumber) = 1.0
																	End If

																Case TypeOfStatProcessTypes.Min
																	If localBooleanData = True Then
																		If localStatResultData(localStartFieldNumber) >= 0.0 Then localStatResultData(localStartFieldNumber) = 1.0
																	Else
																		localStatResultData(localStartFieldNumber) = -1.0
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	If localBooleanData = True Then
																		localStatResultData(localStartFieldNumber) = 1.0
																	Else
																		localStatResultData(localStartFieldNumber) = 0.0
																	End If
															End Select
														End If

													Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
														localDoubleData = CDbl(OraDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localDoubleData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localDoubleData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localDoubleData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localDoubleData
																	Else
																		If localStatResultData(localStartFieldNumber) < localDoubleData Then
																			localStatResultData(localStartFieldNumber) = localDoubleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localDoubleData
																	Else
																		If localStatResultData(localStartFieldNumber) > localDoubleData Then
																			localStatResultData(localStartFieldNumber) = localDoubleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localDoubleData
															End Select
														End If

													Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
														localSingleData = CSng(OraDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localSingleData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localSingleData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localSingleData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = CSng(localSingleData)
																	Else
																		If localStatResultData(localStartFieldNumber) < localSingleData Then
																			localStatResultData(localStartFieldNumber) = localSingleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localSingleData
																	Else
																		If localStatResultData(localStartFieldNumber) > localSingleData Then
																			localStatResultData(localStartFieldNumber) = localSingleData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = CSng(localSingleData)
															End Select
														End If

													Case ClassOASProperties.DataTypeDBTypes.IntegerData
														localIntegerData = CInt(OraDR.Item(localFieldName))

														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localIntegerData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localIntegerData

														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localIntegerData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localIntegerData
																	Else
																		If localStatResultData(localStartFieldNumber) < localIntegerData Then
																			localStatResultData(localStartFieldNumber) = localIntegerData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localIntegerData
																	Else
																		If localStatResultData(localStartFieldNumber) > localIntegerData Then
																			localStatResultData(localStartFieldNumber) = localIntegerData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localIntegerData
															End Select
														End If

													Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
														localStringData = CStr(OraDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localStringData)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localStringData
														Else
															localProcessData(localStartFieldNumber) = localStringData
														End If

													Case ClassOASProperties.DataTypeDBTypes.DateTimeData

														localNullData = True

														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = Nothing
														End If

													Case ClassOASProperties.DataTypeDBTypes.LongInteger
														localLongData = CLng(OraDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localLongData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localLongData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localLongData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localLongData
																	Else
																		If localStatResultData(localStartFieldNumber) < localLongData Then
																			localStatResultData(localStartFieldNumber) = localLongData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localLongData
																	Else
																		If localStatResultData(localStartFieldNumber) > localLongData Then
																			localStatResultData(localStartFieldNumber) = localLongData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localLongData
															End Select
														End If

													Case ClassOASProperties.DataTypeDBTypes.ShortInteger
														localShortData = CShort(OraDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localShortData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localShortData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localShortData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localShortData
																	Else
																		If localStatResultData(localStartFieldNumber) < localShortData Then
																			localStatResultData(localStartFieldNumber) = localShortData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localShortData
																	Else
																		If localStatResultData(localStartFieldNumber) > localShortData Then
																			localStatResultData(localStartFieldNumber) = localShortData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localShortData
															End Select
														End If

													Case ClassOASProperties.DataTypeDBTypes.SByteInteger
														localSByteData = CSByte(OraDR.Item(localFieldName))
														If OASLogs.m_LogTransactionsReadDB = True Then
															Try
																sbLog.AppendLine(localFieldName & ": " & localSByteData.ToString)
															Catch ex As Exception
																sbLog.AppendLine(localFieldName & ": null")
															End Try
														End If
														If m_ReturnFullHistory = True Then
															m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + localStartFieldNumber + 1) = localSByteData
														Else
															Select Case m_TypeOfStatProcess(localStartFieldNumber)
																Case TypeOfStatProcessTypes.Avg
																	localStatResultData(localStartFieldNumber) += localSByteData
																Case TypeOfStatProcessTypes.Max
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localSByteData
																	Else
																		If localStatResultData(localStartFieldNumber) < localSByteData Then
																			localStatResultData(localStartFieldNumber) = localSByteData
																		End If
																	End If
																Case TypeOfStatProcessTypes.Min
																	If localStatNumberUsed(localStartFieldNumber) = 0 Then
																		localStatResultData(localStartFieldNumber) = localSByteData
																	Else
																		If localStatResultData(localStartFieldNumber) > localSByteData Then
																			localStatResultData(localStartFieldNumber) = localSByteData
																		End If
																	End If
																Case TypeOfStatProcessTypes.LastSample
																	localStatResultData(localStartFieldNumber) = localSByteData
															End Select
														End If
												End Select
												' Same counting rule as the other passes: only
												' accepted values count.
												If (m_ReturnFullHistory = False) Then
													If (localNullData = False) Then
														localStatNumberUsed(localStartFieldNumber) += 1
														localSampleDateAndTime(localStartFieldNumber) = localStartDateTime
													End If
												End If
											End If
										End If
									Catch exStep_Renamed As Exception
										localNullData = True
									End Try
									localColumnNumber += 1
								Next
							End If
							' The per-row recompute, staleness test and provisional write are the
							' same as in the mySQL pass.
							If (m_ReturnFullHistory = False) Then
								For localStartFieldNumber = 0 To m_NumberOfFields - 1
									If localStatNumberUsed(localStartFieldNumber) > 0 Then
										localFieldName = CStr(cleanFieldOrdinals(m_DBFieldNamesArray(localStartFieldNumber)))
										Select Case m_DBFieldTypesArray(localStartFieldNumber)
											Case ClassOASProperties.DataTypeDBTypes.BooleanData
												Select Case m_TypeOfStatProcess(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Avg

														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber) / localStatNumberUsed(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Max
														If localStatResultData(localStartFieldNumber) > 0 Then
															localProcessData(localStartFieldNumber) = 1
														Else
															localProcessData(localStartFieldNumber) = 0
														End If
													Case TypeOfStatProcessTypes.Min
														If localStatResultData(localStartFieldNumber) > 0 Then
															localProcessData(localStartFieldNumber) = 1
														Else
															localProcessData(localStartFieldNumber) = 0
														End If
													Case TypeOfStatProcessTypes.LastSample
														If localStatResultData(localStartFieldNumber) > 0 Then
															localProcessData(localStartFieldNumber) = 1
														Else
															localProcessData(localStartFieldNumber) = 0
														End If
												End Select

											Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData, ClassOASProperties.DataTypeDBTypes.IntegerData, ClassOASProperties.DataTypeDBTypes.SingleFloatData, ClassOASProperties.DataTypeDBTypes.LongInteger, ClassOASProperties.DataTypeDBTypes.ShortInteger, ClassOASProperties.DataTypeDBTypes.SByteInteger
												Select Case m_TypeOfStatProcess(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Avg
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber) / localStatNumberUsed(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Max
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
													Case TypeOfStatProcessTypes.Min
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
													Case TypeOfStatProcessTypes.LastSample
														localProcessData(localStartFieldNumber) = localStatResultData(localStartFieldNumber)
												End Select
										End Select
									Else
										If (m_EventData = False) Then
											If (localProcessDateTime > localSampleDateAndTime(localStartFieldNumber).AddTicks(CLng(m_ExpectedSampleRate * TimeSpan.TicksPerSecond))) Then
												localProcessData(localStartFieldNumber) = 0
											End If
										End If
									End If
								Next
								If localStartDateTime >= localProcessDateTime And localStartDateTime < localEndDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples Then
									For localStartFieldNumber = 0 To m_NumberOfFields - 1
										m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
									Next
								End If
							Else
								localProcessNumberOfSamples = localProcessNumberOfSamples + 1
							End If
						End While
						If Not (OraDR Is Nothing) Then OraDR.Close()
					End If

				End If

				' After the last row, the remaining buckets up to m_EndDateTime are written, so
				' the series covers the whole range. Each bucket keeps the last computed values.
				' For non-event data, though, a field is set to Nothing once a bucket starts at or
				' after its latest value, so later buckets hold Nothing. In query-string mode
				' m_EndDateTime is the last row's time.
				If (m_ReturnFullHistory = False) Then
					While localProcessDateTime <= m_EndDateTime And localProcessNumberOfSamples <= m_ProcessNumberOfSamples
						For localStartFieldNumber = 0 To m_NumberOfFields - 1
							m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + (m_NumberOfFields * localProcessNumberOfSamples) + localStartFieldNumber) = localProcessData(localStartFieldNumber)
							localStatNumberUsed(localStartFieldNumber) = 0
							localStatResultData(localStartFieldNumber) = 0
							If (m_EventData = False) Then
								If (localProcessDateTime >= localSampleDateAndTime(localStartFieldNumber)) Then
									localProcessData(localStartFieldNumber) = Nothing
								End If
							End If
						Next
						' The cursor moves one bucket width per iteration, and the sample limit
						' keeps writes inside the sized array.
						localProcessDateTime = localProcessDateTime.AddTicks(CLng(m_ProcessSampleRate * TimeSpan.TicksPerSecond))
						localProcessNumberOfSamples = localProcessNumberOfSamples + 1
					End While
				End If

				' Header slot 3 receives the number of records or buckets reached by the passes
				' and the tail fill.
				m_ResultData(3) = localProcessNumberOfSamples

				If OASLogs.m_LogTransactionsReadDB = True Then
					Dim localString As String = Convert.ToString(localProcessNumberOfSamples)
					sbLog.AppendLine("OpenComplete: localProcessNumberOfSamples: " & localString)
				End If

			Catch exStep_Renamed As Exception
				' An exception from the reads is logged with the step reached. Execution then
				' continues, so the rows stored before the failure are kept and m_DataReady is
				' still set below.
				If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: Step: " & step_Renamed.ToString & " Exception 2: " & exStep_Renamed.Message)
				If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: Step: " & step_Renamed.ToString & " Exception 2: " & exStep_Renamed.Message)
			End Try
			' Full history makes sure the array covers every record written, including when the
			' inner Try stopped early. The array is only grown here, never shrunk.
			If m_ReturnFullHistory = True Then
				If m_ResultData.Length < (m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + m_NumberOfFields) Then
					ReDim Preserve m_ResultData(m_NumberOfHeaderRows + (m_NumberOfFields * m_NumberOfFieldsPerPoint) + ((m_NumberOfFields + 1) * localProcessNumberOfSamples) + m_NumberOfFields)
				End If
			End If
			' m_DataReady is set whenever the code above finished or its inner failures were
			' caught. An exception outside the inner Try leaves it unchanged.
			m_DataReady = True
		Catch ex As Exception
			' Errors raised before the reads end up here. One example is a missing key in the
			' cleaned-name dictionaries when a sub-second flag is set but its name is empty.
			If OASLogs.m_LogTransactionsReadDB = True Then sbLog.AppendLine("OpenComplete: Main Exception: " & ex.Message)
			If OASLogs.m_LogErrors Then OASLogs.LogError("ClassReadDB: OpenComplete: Main Exception: " & ex.Message)
		End Try

		' The buffered trace is written in one block under a name built from m_Name, whether or
		' not the method failed.
		If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & m_Name, sbLog.ToString)

	End Sub

End Class
