' Exports each non-Nothing alarm logging group as one delimited text row, and each row's 81
' columns line up one for one with the header built by CSVAlarmDBHeaderString.
' SecureGetCSVAlarmDBStrings checks two permissions for the caller and whether passwords may be
' exported, then hands off to localGetCSVAlarmDBStrings. That function either builds the rows at
' once or queues a request keyed by a new GUID and polls for the matching answer.
' localGetCSVAlarmDBStringsProcess copies the alarm DB collection under its lock and writes one
' row per group. Every result is a string array whose first element is "Success" or "Error"; on
' error the second element holds the message.
Imports Microsoft.VisualBasic.Logging
Imports System.IO
Imports System.Threading
Imports OASTagAlarmRuntime
Imports opc_opcproxy_v1_0_CA

Imports System.Net.Sockets.Socket
Imports Com.Ctreeinc.Core.Encryption
Imports System.Threading.Thread
Imports TotalCTree

Imports System.Text.Json
Imports System.Net.Mail

Imports System.IntPtr
Imports BrateRa.ClassDriverCollection
Imports EvviRen.ClassCIPDriver
Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Data.SqlClient

Imports System.Xml.Serialization

Imports CustomSocketUtility
Imports System.Net.NetworkInformation

Imports NormeTra.UaClient
Imports System.ComponentModel.TypeConverter
Imports System.Runtime.CompilerServices
Imports NormeTra.UaBase
Imports System.Text.RegularExpressions
Imports System.IO.Ports

Imports OASAPILibrary.ModGlobalsAPI
Imports OASAPILibrary.ModResourceHandling
Imports OASAPI_Function

Imports System.Threading.CancellationTokenSource
Imports System.Security.Cryptography
Imports System.Text.Json.Serialization
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports OASAPILibrary
Imports OASAPILibrary.ModGlobalLogging
Imports System.Net.Http
Imports Newtonsoft.Json

Partial Class OASAlarmLog

    ''' <summary>
    ''' Builds the header row. Its 81 names, joined by CSVDelimiter, must stay in the same order as
    ''' the fields appended in localGetCSVAlarmDBStringsProcess, so adding, removing or moving a
    ''' column means changing both functions together.
    ''' </summary>
    Friend Shared Function CSVAlarmDBHeaderString() As String
        ' The result is assigned to the function name rather than returned with Return. With a
        ' delimiter of "," the text begins "Logging Group Name,Logging Active,..." and ends with
        ' "Last Column", the same literal written as the final field of each data row.
        CSVAlarmDBHeaderString = "Logging Group Name" &
    CSVDelimiter & "Logging Active" &
    CSVDelimiter & "Use Tag Value To Activate Logging" &
    CSVDelimiter & "Tag For Activate Logging" &
    CSVDelimiter & "Remove Old Data" &
    CSVDelimiter & "Remove Old Data Days" &
    CSVDelimiter & "Web History Time Offset" &
    CSVDelimiter & "Include Active Alarm" &
    CSVDelimiter & "Include Not Active Alarm" &
    CSVDelimiter & "Include Active Acked Alarm" &
    CSVDelimiter & "Include Not Active Acked Alarm" &
    CSVDelimiter & "Include System Alarm" &
    CSVDelimiter & "Include OPC Alarm" &
    CSVDelimiter & "Include Tag Client Alarm" &
    CSVDelimiter & "Include High High Alarm" &
    CSVDelimiter & "Include High Alarm" &
    CSVDelimiter & "Include Low Alarm" &
    CSVDelimiter & "Include Low Low Alarm" &
    CSVDelimiter & "Include Digital Alarm" &
    CSVDelimiter & "Include ROC Alarm" &
    CSVDelimiter & "Include Tag Events" &
    CSVDelimiter & "Include Operator Events" &
    CSVDelimiter & "Min Priority" &
    CSVDelimiter & "Max Priority" &
    CSVDelimiter & "Alarm Groups" &
    CSVDelimiter & "Network Nodes" &
    CSVDelimiter & "Log To DB" &
    CSVDelimiter & "DB Provider" &
    CSVDelimiter & "DB Server Name" &
    CSVDelimiter & "Use Tag Value For DB Server Name" &
    CSVDelimiter & "Tag For DB Server Name" &
    CSVDelimiter & "MongoDB Srv" &
    CSVDelimiter & "Enable SSL" &
    CSVDelimiter & "SSL Certificate" &
    CSVDelimiter & "SSL Key" &
    CSVDelimiter & "MySQL SSL Mode" &
    CSVDelimiter & "MongoDB Port" &
    CSVDelimiter & "Cassandra Port" &
    CSVDelimiter & "PostgreSQL Port" &
    CSVDelimiter & "SQL Server Port" &
    CSVDelimiter & "Oracle Port" &
    CSVDelimiter & "mySQL Port" &
    CSVDelimiter & "MariaDB Port" &
    CSVDelimiter & "InfluxDB Port" &
    CSVDelimiter & "InfluxDB Version" &
    CSVDelimiter & "InfluxDB Bucket" &
    CSVDelimiter & "InfluxDB Org" &
    CSVDelimiter & "InfluxDB Url" &
    CSVDelimiter & "InfluxDB Token" &
    CSVDelimiter & "Url" &
    CSVDelimiter & "Secret Key" &
    CSVDelimiter & "Cluster" &
    CSVDelimiter & "Access Key" &
    CSVDelimiter & "Amazon Region" &
    CSVDelimiter & "Redshift Port" &
    CSVDelimiter & "Oracle Use TNS Names File" &
    CSVDelimiter & "Oracle TNS Names Folder" &
    CSVDelimiter & "Database Name" &
    CSVDelimiter & "Use Tag Value For Database Name" &
    CSVDelimiter & "Tag For Database Name" &
    CSVDelimiter & "Table Name" &
    CSVDelimiter & "Use Tag Value For Table Name" &
    CSVDelimiter & "Tag For Table Name" &
    CSVDelimiter & "Use WinNT Authentication" &
    CSVDelimiter & "DB User Name" &
    CSVDelimiter & "DB Password" &
    CSVDelimiter & "Trust Server Certificate" &
    CSVDelimiter & "Connect Timeout" &
    CSVDelimiter & "Log One Record Per Alarm" &
    CSVDelimiter & "Date Time Field High Res" &
    CSVDelimiter & "Log To CSV" &
    CSVDelimiter & "Path For CSV File Name" &
    CSVDelimiter & "Use Tag Value To Change Path For CSV File Name" &
    CSVDelimiter & "Tag For Path For CSV File Name" &
    CSVDelimiter & "CSV File Name" &
    CSVDelimiter & "Use Tag Value To Change CSV File Name" &
    CSVDelimiter & "Tag For CSV File Name" &
    CSVDelimiter & "Append Date To CSV File Name" &
    CSVDelimiter & "Append Hour To CSV File Name" &
    CSVDelimiter & "Append Minute To CSV File Name" &
    CSVDelimiter & "Last Column"
    End Function

    ''' <summary>
    ''' Entry point for exporting alarm logging groups under a user's credentials. Both permission
    ''' checks must pass before anything is read. The caller's right to the
    ''' ExportAlarmLoggingPassword feature then decides whether the secret columns are filled.
    ''' CallDirectly is passed through unchanged to choose between building the rows at once and
    ''' going through the request queue.
    ''' </summary>
    Friend Shared Function SecureGetCSVAlarmDBStrings(SecUserName As String, SecPasswordEncrypted As String, CallDirectly As Boolean) As String()
        ' ReturnStrings(1) declares a two-element array (indices 0 and 1), enough for the status
        ' word plus one message.
        Dim ReturnStrings(1) As String
        Try
            ' ErrorString collects the reason text from ValidUserID, and that text is appended
            ' after two line breaks in the message returned to the caller.
            Dim ErrorString As String = ""
            '===============================================================================
            'Validate against security for obtaining CSV logging group strings to export
            '===============================================================================
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingGroupNames", ErrorString, False) Then
                ' The status goes in element 0 and the readable reason in element 1, the same
                ' two-element shape used by every error path in this file.
                ReturnStrings(0) = "Error"
                ' The two vbCrLf pairs leave a blank line between the fixed sentence and the
                ' reason text, so the reason appears as a separate paragraph.
                ReturnStrings(1) = "Invalid Security Access for Obtaining Alarm Logging Group Names" & vbCrLf & vbCrLf & ErrorString
                ' Returning here means the parameter check below is never made when the caller
                ' lacks the group-names right.
                Return ReturnStrings
            End If
            '===============================================================================
            'Validate against security for obtaining CSV logging group detail strings to export
            '===============================================================================
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorString, False) Then
                ' This second right is checked only after the first passes, so a caller needs
                ' both. The export reveals both the group names and their full parameter sets.
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Alarm Logging Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnStrings
            End If
            '=================================================================
            'Obtain the CSV logging group strings
            '=================================================================
            Return localGetCSVAlarmDBStrings(CallDirectly, OASUsers.ExplicitFeatureEnabled(SecUserName, SecPasswordEncrypted, "ExportAlarmLoggingPassword"))
        Catch ex As Exception
            ' Any exception from the checks or the export ends here. The message is logged only
            ' when OASLogs.m_LogErrors is set, and the caller always receives the generic
            ' two-element error below without the exception text.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetCSVAlarmDBStrings: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Obtaining Alarm Logging Group Names"
            Return ReturnStrings
        End Try
    End Function

    ''' <summary>
    ''' Decides where the rows are built. A direct call or a stopped runtime builds them on the
    ''' current thread. Otherwise the work is posted to m_AlarmDBConfigQueue, and this thread blocks
    ''' until a response carrying the same GUID appears in m_AlarmDBConfigResponses. Either way the
    ''' result has the same Success/Error array shape.
    ''' </summary>
    Private Shared Function localGetCSVAlarmDBStrings(CallDirectly As Boolean, IncludePassword As Boolean) As String()
        Dim ReturnStrings(1) As String
        Try

            ' With CallDirectly False but the runtime stopped, the rows are still built here on
            ' the calling thread instead of through the queue.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetCSVAlarmDBStringsProcess(IncludePassword)
            End If

            ' A fresh GUID per request lets several callers wait at the same time, with each
            ' picking out only its own entry from the shared response collection.
            Dim ProcessGUID As String = System.Guid.NewGuid.ToString
            ' The queue is shared with other threads, so the enqueue is done under a lock on the
            ' queue object itself. Other code that touches the queue has to lock the same object
            ' for this to serialize with it.
            SyncLock m_AlarmDBConfigQueue
                ' The request carries the text "localGetCSVAlarmDBStrings" as its name,
                ' IncludePassword as its object and the GUID as its key. Whatever services the
                ' queue can then tell the request kind and post the result under that GUID.
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetCSVAlarmDBStrings", IncludePassword, ProcessGUID))
            End SyncLock

            ' The loop checks for a response after each 50 ms sleep. A response added 120 ms after
            ' the first sleep starts is seen at the third check, about 150 ms in.
            Do
                Thread.Sleep(50)
            Loop While Not m_AlarmDBConfigResponses.ContainsKey(ProcessGUID)
            ' The response's Value is the string array built for this request. Reading it before
            ' removing the entry means it is taken out exactly once.
            Dim NameAndObject As ClassNameAndObject = m_AlarmDBConfigResponses.Item(ProcessGUID)
            ' Removing the entry keeps finished responses from piling up in the shared collection
            ' across exports.
            m_AlarmDBConfigResponses.Remove(ProcessGUID)
            ' Value is converted to String() on return. A response holding anything else raises an
            ' exception, which yields the error pair from the Catch.
            Return NameAndObject.Value

        Catch ex As Exception
            ' Failures while queuing, waiting or reading the response are logged when error
            ' logging is on and turned into the standard two-element error result.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetCSVAlarmDBStrings: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error performing CSV Import for Alarm Logging Groups"}
        End Try
    End Function

    ''' <summary>
    ''' Builds the export rows. Element 0 of the result is "Success", and each following element is
    ''' one delimited row for one alarm DB, in the key order of a sorted copy. The header is not
    ''' included; CSVAlarmDBHeaderString supplies it. When no row is written, a two-element error is
    ''' returned instead. IncludePassword controls whether the InfluxDB token, secret key and DB
    ''' password columns carry values or are left empty.
    ''' </summary>
    Private Shared Function localGetCSVAlarmDBStringsProcess(IncludePassword As Boolean) As String()
        ' Holds the two-element error result for the empty case and the Catch.
        Dim ReturnStrings(1) As String
        Try
            ' Rows are gathered in a List because the number of groups is not known until the copy
            ' is taken; ToArray converts the list for the return.
            Dim ReturnStringsList As New List(Of String)
            ' The status word goes first, so callers can check element 0 before reading rows from
            ' index 1 onward. With three groups the array holds four strings.
            ReturnStringsList.Add("Success")
            ' Counts only rows actually written. Entries that are Nothing are skipped and not
            ' counted, so this can be zero even when the collection has entries.
            Dim DBsCount As Integer = 0

            '=================================================================
            'Write out the data to the list
            '=================================================================

            Dim DBConnections As New SortedList
            ' The alarm DB collection is locked only while its entries are copied into
            ' DBConnections. The long string building below runs without holding that lock, and
            ' later changes to the collection do not affect this export.
            SyncLock AlarmDBs.GetDBs
                For Each KVP As KeyValuePair(Of String, Object) In AlarmDBs.GetDBs
                    ' SortedList keeps entries ordered by key, so rows come out sorted by the
                    ' collection keys rather than in enumeration order. Add throws on a duplicate
                    ' key, which ends in the Catch.
                    DBConnections.Add(KVP.Key, KVP.Value)
                Next
            End SyncLock
            ' An empty copy skips the loop and falls through to the "no groups" error below.
            If DBConnections.Count > 0 Then
                For i As Integer = 0 To DBConnections.Count - 1
                    ' GetByIndex walks the copy in sorted key order and returns Object, which is
                    ' converted to ClassAlarmDB here.
                    Dim DBConnection As ClassAlarmDB = DBConnections.GetByIndex(i)
                    ' A Nothing value produces no row at all, so it neither leaves a blank line
                    ' nor raises DBsCount.
                    If DBConnection IsNot Nothing Then
                        ' Each row is built field by field. The first field is written bare, and
                        ' every later field is preceded by CSVDelimiter, so a finished row holds
                        ' 80 delimiters and 81 fields, matching the header.
                        Dim DBLine As String = ""

                        '=================================================================
                        'Export the alarm logging group name
                        '=================================================================
                        DBLine &= FullConvertForExcel(DBConnection.Name)

                        '=================================================================
                        'Export the logging active flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Boolean settings are written as "1" for True and "0" for False rather
                        ' than as True/False text, and they are appended without
                        ' FullConvertForExcel.
                        If DBConnection.LoggingActive Then
                            DBLine &= "1"
                        Else
                            DBLine &= "0"
                        End If

                        '=================================================================
                        'Export the use tag value to activate logging flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The flag and the tag name in the next field are independent columns; the
                        ' tag name is exported whether or not this flag is set.
                        If DBConnection.UseTagValueToActivateLogging Then
                            DBLine &= "1"
                        Else
                            DBLine &= "0"
                        End If

                        '=================================================================
                        'Export the tag for activate logging
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' An empty tag name still produces an empty field between two delimiters,
                        ' so the positions of later columns never shift.
                        DBLine &= FullConvertForExcel(DBConnection.TagForActivateLogging)

                        '=================================================================
                        'Export the remove old data flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Remove Old Data and Remove Old Data Days are separate columns, and the
                        ' day count is exported even when this flag is 0.
                        If DBConnection.RemoveOldData Then
                            DBLine &= "1"
                        Else
                            DBLine &= "0"
                        End If

                        '=================================================================
                        'Export the remove old data days
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The "0" format writes the number with no decimals and no group
                        ' separators, rounding any fraction. A value of 30 becomes "30", and 1433
                        ' becomes "1433" rather than "1,433".
                        DBLine &= FullConvertForExcel(DBConnection.RemoveOldDataDays.ToString("0"))

                        '=================================================================
                        'Export the web history time offset for old data
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The offset uses the same whole-number format, and a negative offset
                        ' keeps its sign, so -5 becomes "-5".
                        DBLine &= FullConvertForExcel(DBConnection.WebHistoryTimeOffset.ToString("0"))

                        '=================================================================
                        'Export the include active alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' From here on, the flags use the single-line If ... : ... : Else form,
                        ' which behaves the same as the multi-line blocks above.
                        If DBConnection.IncludeActiveAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the include not active alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeNotActiveAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the active acked alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeActiveAckedAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the not active acked alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeNotActiveAckedAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the system alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeSystemAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the opc alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeOPCAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the tag client alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeTagClientAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the high high alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeHighHighAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the high alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeHighAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the low alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeLowAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the low low alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeLowLowAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the digital alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeDigitalAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the ROC alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeROCAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the tag events flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.IncludeTagEvents Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the Operator Events flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' This is the last of the fifteen include flags, which fill columns 8
                        ' through 22 of the row.
                        If DBConnection.IncludeOperatorEvents Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the min priority
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Min and max priority are exported as whole numbers and are not compared
                        ' here, so a minimum larger than the maximum is written out as stored.
                        DBLine &= FullConvertForExcel(DBConnection.MinPriority.ToString("0"))

                        '=================================================================
                        'Export the max priority
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.MaxPriority.ToString("0"))

                        '=================================================================
                        'Export the alarm groups
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Alarm groups are joined with semicolons so the whole list occupies one
                        ' field. For example, {"Boilers","Pumps","Tanks"} becomes
                        ' "Boilers;Pumps;Tanks", and an empty collection gives an empty field.
                        Dim AlarmGroupsString As String = ""
                        For Each AlarmGroup As String In DBConnection.AlarmGroups
                            ' The separator is skipped while the accumulated string is still
                            ' empty, so an empty first entry also suppresses it: {"", "B"} yields
                            ' "B".
                            If AlarmGroupsString = "" Then
                                AlarmGroupsString &= AlarmGroup
                            Else
                                AlarmGroupsString &= ";" & AlarmGroup
                            End If
                        Next
                        ' The joined list goes through FullConvertForExcel as a whole, not item by
                        ' item.
                        DBLine &= FullConvertForExcel(AlarmGroupsString)

                        '=================================================================
                        'Export the network nodes
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Network nodes use the same semicolon joining as alarm groups, so
                        ' {"NodeA","NodeB"} becomes "NodeA;NodeB".
                        Dim NetworkNodesString As String = ""
                        For Each NetworkNode As String In DBConnection.NetworkNodes
                            If NetworkNodesString = "" Then
                                NetworkNodesString &= NetworkNode
                            Else
                                NetworkNodesString &= ";" & NetworkNode
                            End If
                        Next
                        DBLine &= FullConvertForExcel(NetworkNodesString)

                        '=================================================================
                        'Export the log to db flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.LogToDB Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the DB Provider
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The provider is written as the enum member's name from ToString, for
                        ' example "PostgreSQL" or "SQLServerDesktop_MDSE". Reading the file back
                        ' means matching these exact spellings. Fourteen providers are listed
                        ' explicitly.
                        Select Case DBConnection.DBProvider
                            Case DBProviderTypes.SQLServerDesktop_MDSE : DBLine &= DBProviderTypes.SQLServerDesktop_MDSE.ToString
                            Case DBProviderTypes.SQLServer : DBLine &= DBProviderTypes.SQLServer.ToString
                            Case DBProviderTypes.MSAccess : DBLine &= DBProviderTypes.MSAccess.ToString
                            Case DBProviderTypes.Oracle : DBLine &= DBProviderTypes.Oracle.ToString
                            Case DBProviderTypes.ODBC : DBLine &= DBProviderTypes.ODBC.ToString
                            Case DBProviderTypes.mySQL : DBLine &= DBProviderTypes.mySQL.ToString
                            Case DBProviderTypes.MongoDB : DBLine &= DBProviderTypes.MongoDB.ToString
                            Case DBProviderTypes.Cassandra : DBLine &= DBProviderTypes.Cassandra.ToString
                            Case DBProviderTypes.PostgreSQL : DBLine &= DBProviderTypes.PostgreSQL.ToString
                            Case DBProviderTypes.MariaDB : DBLine &= DBProviderTypes.MariaDB.ToString
                            Case DBProviderTypes.SQLite : DBLine &= DBProviderTypes.SQLite.ToString
                            Case DBProviderTypes.InfluxDB : DBLine &= DBProviderTypes.InfluxDB.ToString
                            Case DBProviderTypes.Firebase : DBLine &= DBProviderTypes.Firebase.ToString
                            Case DBProviderTypes.Redshift : DBLine &= DBProviderTypes.Redshift.ToString
                            ' Any provider value not listed above is exported as SQLServer, so
                            ' this field always holds one of the listed names and is never empty.
                            Case Else : DBLine &= DBProviderTypes.SQLServer.ToString
                        End Select

                        '=================================================================
                        'Export the DB Server name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.DBServerName)

                        '=================================================================
                        'Export the use tag value for DB server name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Both the fixed server name above and this flag are exported, so the row
                        ' keeps the fixed name even when the tag value is chosen.
                        If DBConnection.UseTagValueForDBServerName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the tag for DB server name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.TagForDBServerName)

                        '=================================================================
                        'Export the MongoDB Srv flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.MongoDBSrv Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the enable SSL flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The SSL flag, certificate and key are written as three separate columns;
                        ' the certificate and key go through FullConvertForExcel like other text.
                        If DBConnection.EnableSSL Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the SSL Certificate
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.SSLCertificate)

                        '=================================================================
                        'Export the SSL Key
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.SSLKey)

                        '=================================================================
                        'Export the MySQL SSL Mode
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Only None, Preferred and Required are mapped. For any other value no
                        ' text is appended, which leaves this column empty while the delimiter
                        ' already written keeps later columns aligned.
                        Select Case DBConnection.MySQLSSLMode
                            Case ClassOASProperties.MySQLSSLModes.None : DBLine &= "None"
                            Case ClassOASProperties.MySQLSSLModes.Preferred : DBLine &= "Preferred"
                            Case ClassOASProperties.MySQLSSLModes.Required : DBLine &= "Required"
                        End Select

                        '=================================================================
                        'Export the MongoDB Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Every provider's port is exported regardless of which provider is
                        ' selected. A row therefore carries all eight port columns from MongoDB
                        ' through InfluxDB, plus the Redshift port further on.
                        DBLine &= FullConvertForExcel(DBConnection.MongoDBPort.ToString("0"))

                        '=================================================================
                        'Export the Cassandra Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.CassandraPort.ToString("0"))

                        '=================================================================
                        'Export the PostgreSQL Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.PostgreSQLPort.ToString("0"))

                        '=================================================================
                        'Export the SQL Server Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.SQLServerPort.ToString("0"))

                        '=================================================================
                        'Export the Oracle Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.OraclePort.ToString("0"))

                        '=================================================================
                        'Export the MySQL Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.mySQLPort.ToString("0"))

                        '=================================================================
                        'Export the MariaDB Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.MariaDBPort.ToString("0"))

                        '=================================================================
                        'Export the InfluxDB Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.InfluxDBPort.ToString("0"))

                        '=================================================================
                        'Export the InfluxDBVersion
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Only V2 is written as "V2"; every other version value is exported as
                        ' "V1".
                        Select Case DBConnection.InfluxDBVersion
                            Case ClassOASProperties.VersionTypes.V2 : DBLine &= "V2"
                            Case Else : DBLine &= "V1"
                        End Select

                        '=================================================================
                        'Export the InfluxDBBucket
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.InfluxDBBucket)

                        '=================================================================
                        'Export the InfluxDBOrg
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.InfluxDBOrg)

                        '=================================================================
                        'Export the InfluxDBUrl
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.InfluxDBUrl)

                        '=================================================================
                        'Export the InfluxDBToken
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Without the export-password right, the token column is left empty, but
                        ' its delimiter is still written. The row keeps 81 fields, and the
                        ' following Url value stays in column 50.
                        If IncludePassword Then
                            DBLine &= FullConvertForExcel(DBConnection.InfluxDBToken)
                        End If

                        '=================================================================
                        'Export the Url
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.Url)

                        '=================================================================
                        'Export the SecretKey
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The secret key follows the same rule as the InfluxDB token: it is blank
                        ' unless IncludePassword is True.
                        If IncludePassword Then
                            DBLine &= FullConvertForExcel(DBConnection.SecretKey)
                        End If

                        '=================================================================
                        'Export the Cluster
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.Cluster)

                        '=================================================================
                        'Export the AccessKey
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.AccessKey)

                        '=================================================================
                        'Export the AmazonRegion
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.AmazonRegion)

                        '=================================================================
                        'Export the Redshift Port
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The Redshift port sits apart from the other ports, after the Amazon
                        ' fields, matching its place in the header.
                        DBLine &= FullConvertForExcel(DBConnection.RedshiftPort.ToString("0"))

                        '=================================================================
                        'Export the use Oracle TNS Names flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.OracleUseTNSNamesFile Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the Oracle TNS Names Folder
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.OracleTNSNamesFolder)

                        '=================================================================
                        'Export the Database Name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Database name, table name and their tag settings follow the same pattern
                        ' as the server name: fixed value, 1/0 flag, then tag name, each in its
                        ' own column.
                        DBLine &= FullConvertForExcel(DBConnection.DatabaseName)

                        '=================================================================
                        'Export the Use Tag Value for Database Name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.UseTagValueForDatabaseName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the Tag for Database Name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.TagForDatabaseName)

                        '=================================================================
                        'Export the Table Name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.TableName)

                        '=================================================================
                        'Export the Use Tag Value for Table Name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.UseTagValueForTableName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the Tag for Table Name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.TagForTableName)

                        '=================================================================
                        'Export the use win nt authentication flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' With Windows authentication on, the user name and password columns are
                        ' still written from the stored values; this flag does not blank them.
                        If DBConnection.UseWinNTAuthentication Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the DB user name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.DBUserName)

                        '=================================================================
                        'Export the db password
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The DB password is the third and last value in the row gated on
                        ' IncludePassword. The user name above is always written.
                        If IncludePassword Then
                            DBLine &= FullConvertForExcel(DBConnection.DBPassword)
                        End If

                        '=================================================================
                        'Export the trust server certificate flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.TrustServerCertificate Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the initiate connection timeout
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' ConnectTimeout is appended with plain ToString and without
                        ' FullConvertForExcel, unlike the other numeric fields, so it uses the
                        ' general format of its type.
                        DBLine &= DBConnection.ConnectTimeout.ToString

                        '=================================================================
                        'Export the log one record per alarm flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.LogOneRecordPerAlarm Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the date/time high res flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.DateTimeFieldHighRes Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the log to csv flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Log To CSV starts the file-output block. The path, the file name and
                        ' their tag settings follow in a fixed order, ending with the three append
                        ' flags.
                        If DBConnection.LogToCSV Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the path for csv file name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.PathForCSVFileName)

                        '=================================================================
                        'Export the use tag value to change path for CSV file name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.UseTagValueToChangePathForCSVFileName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the tag for path for CSV file name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.TagForPathForCSVFileName)

                        '=================================================================
                        'Export the CSV File Name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.CSVFileName)

                        '=================================================================
                        'Export the use tag value to change CSV file name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.UseTagValueToChangeCSVFileName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the Tag For CSV File Name
                        '=================================================================
                        DBLine &= CSVDelimiter
                        DBLine &= FullConvertForExcel(DBConnection.TagForCSVFileName)

                        '=================================================================
                        'Export the append date to CSV file name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' The append flags for date, hour and minute are exported independently of
                        ' one another and of the file name fields.
                        If DBConnection.AppendDateToCSVFileName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the append hour to CSV file name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.AppendHourToCSVFileName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Export the append minute to CSV file name flag
                        '=================================================================
                        DBLine &= CSVDelimiter
                        If DBConnection.AppendMinuteToCSVFileName Then : DBLine &= "1" : Else : DBLine &= "0" : End If

                        '=================================================================
                        'Add the last column
                        '=================================================================
                        DBLine &= CSVDelimiter
                        ' Every row ends with the literal "Last Column", the same text as the
                        ' header's last name. A row whose earlier fields are empty therefore still
                        ' ends in a known non-empty field, and its 81-field count can be checked.
                        DBLine &= "Last Column"

                        '=================================================================
                        'Add the DB line to the CSV lines
                        '=================================================================
                        ReturnStringsList.Add(DBLine)
                        ' The count is raised only after the row has been added, so DBsCount
                        ' always equals the number of rows after the "Success" element.
                        DBsCount += 1

                    End If
                Next
            End If

            '=================================================================
            'Process the return information
            '=================================================================
            If DBsCount > 0 Then
                ' With two groups exported, for example, the array is {"Success", row1, row2}.
                Return ReturnStringsList.ToArray
            Else
                ' Reached when the copy was empty or every entry was Nothing. The result then has
                ' the same two-element error shape as the other failures rather than a "Success"
                ' with no rows.
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "There are no Alarm Logging Groups to Export"
                Return ReturnStrings
            End If

        Catch ex As Exception
            ' Any failure while reading a group's properties discards the rows built so far.
            ' Nothing partial is returned, only the logged message and the generic error pair.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetCSVAlarmDBStrings: Main Exception: " & ex.Message)
            ReturnStrings = New String() {"Error", "Error performing CSV Import for Alarm Logging Groups"}
            Return ReturnStrings
        End Try
    End Function
End Class
