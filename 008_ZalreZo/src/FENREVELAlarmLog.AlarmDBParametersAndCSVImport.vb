' Checks a caller's permissions and then either reads back one alarm logging group's settings or
' imports alarm logging groups from CSV strings. Each Secure entry point calls
' FENREVELUsers.ValidUserID and only then passes control to a local function. That function runs
' the work at once when CallDirectly is set or FENREVELRuntime.m_Stopped is true. Otherwise it
' queues a ClassNameAndObject request tagged with a new GUID on m_AlarmDBConfigQueue, then polls
' m_AlarmDBConfigResponses every 50 ms until an entry with that GUID appears. The parameter reader
' builds the same settings twice: once as a positional array and once as parallel name and value
' lists, and the Version argument picks which one is returned. The error paths shown return a
' two-element array holding "Error" and a message.
Imports BrateRa
Imports ZalreZo.ClassOASProperties
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Confluent.Kafka
Imports NModbus
Imports System.ServiceProcess
Imports System.Security.Cryptography
Imports System.Device.Gpio
Imports System.Collections.Concurrent

Imports NormeTra.UaClient
Imports NormeTra.UaBase
Imports NormeTra.UaServer
Imports System.Runtime.Serialization.Formatters
Imports System.Text.Encodings
Imports System.Net.Mail
Imports ToolboxVB

Partial Friend Class OASAlarmLog

#Region "Alarm Logging Parameter Functions"

'====================================================================================================================================================
    ' Secure Get Alarm Logging Parameter Values function
    '====================================================================================================================================================
    Friend Shared Function SecureGetAlarmDB_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, _
                                                            ByVal DBName As String, ByVal Version As Integer, _
                                                            ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object

        ' Two slots in the error form: index 0 is "Error" and index 1 is the message. A successful
        ' call instead returns whatever localGetAlarmDB_Parameter_Values produces, so callers must
        ' check index 0 before reading index 1.
        Dim ReturnValues(1) As String

        Try

            'Validate Security
            Dim ErrorStr As String = ""
            ' Only the "GetAlarmLoggingParameter" right is checked here. Whatever text ErrorStr
            ' holds afterwards is appended after a blank line, so the caller can see why the check
            ' failed.
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ErrorStr, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Getting Alarm Logging Parameters" & vbCrLf & vbCrLf & ErrorStr
                Return ReturnValues
            End If

            'Security Validated so set Value
            Return localGetAlarmDB_Parameter_Values(DBName, Version, CallDirectly, ConvertPropertiesVersion, UseProtobuf)

        Catch ex As Exception
            ' The exception text goes only to the log, and only when m_LogErrors is on. The caller
            ' gets a fixed message either way.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureGetAlarmDB_Parameter_Values: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Obtaining Alarm Logging Parameters"
            Return ReturnValues
        End Try

    End Function

    ''' <summary>
    ''' Returns an Object rather than a String array, because the success value can be either the
    ''' positional settings array or a converted property array.
    ''' </summary>
    Private Shared Function localGetAlarmDB_Parameter_Values(ByVal DBName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object
        Dim ReturnObj(1) As Object

        Try

            'Call back directly if flag set or if stopped so that stoopped message can get through
            If CallDirectly = True Or FENREVELRuntime.m_Stopped = True Then
                ' The direct route runs the processing synchronously on the calling thread and
                ' skips the queue and the GUID bookkeeping below. Its return value is passed
                ' straight through.
                Return localGetAlarmDB_Parameter_ValuesProcess(DBName, Version, ConvertPropertiesVersion, UseProtobuf)
            End If

            'Use Queues so that no deadlocks can occur
            Dim ID As String = Guid.NewGuid.ToString
            ' Parameters travel as an untyped four-slot array: DBName, Version,
            ' ConvertPropertiesVersion, UseProtobuf. Whatever handles the
            ' "localGetAlarmDB_Parameter_Values" request must unpack them in this order.
            ' CallDirectly is not included.
            Dim ParamObj(3) As Object
            ParamObj(0) = DBName
            ParamObj(1) = Version
            ParamObj(2) = ConvertPropertiesVersion
            ParamObj(3) = UseProtobuf
            ' The lock serializes enqueues from concurrent callers on the shared queue object.
            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmDB_Parameter_Values", ParamObj, ID))
            End SyncLock

            'Wait for Response
            Do
                ' The loop has no time limit. It ends only once a response keyed by this call's
                ' GUID exists, so each request waits at least about 50 ms.
                Thread.Sleep(50)
            Loop Until m_AlarmDBConfigResponses.ContainsKey(ID)

            ' Because every call uses a fresh GUID, no other waiting caller can match this entry.
            ' The response is cast to ClassNameAndObject to get at its Value.
            Dim NameAndObject As ClassNameAndObject = CType(m_AlarmDBConfigResponses(ID), ClassNameAndObject)
            ' Removing the entry once it is read keeps the responses store from growing by one
            ' item per request.
            m_AlarmDBConfigResponses.Remove(ID)

            ' Value is handed back exactly as the handler stored it. This method adds no status
            ' wrapping of its own on the queued route.
            Return NameAndObject.Value

        Catch ex As Exception
            ' An exception here, for example from a response of the wrong type, is turned into the
            ' two-element "Error" form instead of being thrown to the caller.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetAlarmDB_Parameter_Values: Main Exception: " & ex.Message)
            ReturnObj(0) = "Error"
            ReturnObj(1) = "Error obtaining alarm logging group parameter values"
            Return ReturnObj
        End Try
    End Function

    ''' <summary>
    ''' Builds the result for one named group. It returns a two-element Object array: "Success" plus
    ''' either the positional array or a converted property array, or "Error" plus a message.
    ''' </summary>
    Private Shared Function localGetAlarmDB_Parameter_ValuesProcess(ByVal DBName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtbuf As Boolean) As Object()
        'Version = 1 return all parameters in current alarm control window format
        'Version = 2 return MinPriority and MaxPriority in control parameters, Also fix interger parameters to be number instead of strings

        Dim ReturnObj(1) As Object

        Try
            Dim AlarmDB As ClassAlarmDB
            ' A lookup that throws and a lookup that returns Nothing both lead to the same "Group
            ' does not exist" reply.
            Try
                AlarmDB = AlarmDBs.GetDB(DBName)
            Catch sys_ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("GetAlarmDB_Parameter_Values: Alarm Logging Group does not exist DBName: " & DBName)
                ReturnObj(0) = "Error"
                ReturnObj(1) = "Cannot Obtain Alarm Logging Parameters, Group does not exist"
                Return ReturnObj
            End Try

            ' Covers a GetDB call that returns without throwing but finds no group.
            If AlarmDB Is Nothing Then
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("GetAlarmDB_Parameter_Values: Alarm Logging Group does not exist DBName: " & DBName)
                ReturnObj(0) = "Error"
                ReturnObj(1) = "Cannot Obtain Alarm Logging Parameters, Group does not exist"
                Return ReturnObj
            End If

            ' The positional array is sized from the first dimension of
            ' AlarmDBParameterTypesArray, and indices up to 80 are written below. That table
            ' therefore needs at least 81 rows; otherwise an index error lands in the outer Catch
            ' and the generic error is returned.
            Dim ReturnValues(AlarmDBParameterTypesArray.GetLength(0) - 1) As Object

            'New Code for Version 2 (Sorted, change priorities to integers, Add TagClientAlarms, Fix Alphabetical)

            Dim ParamList As New List(Of Object)
            ' ParamList and ValueList are parallel: entry i of one names entry i of the other.
            ' Every setting must add to both lists, in the same order, for the Version 2
            ' conversion to pair names with values correctly.
            Dim ValueList As New List(Of Object)

            ' Slot 0 carries the status, so setting n sits at index n. For example, Name is at 1
            ' and LogToDB is at 34, matching the numbered notes.
            ReturnValues(0) = "Success"

            '1        Name As String
            ReturnValues(1) = AlarmDB.Name
            ParamList.Add("Name")
            ValueList.Add(AlarmDB.Name)

            '2        NetworkNodes As StringCollection
            ReturnValues(2) = AlarmDB.NetworkNodes
            ParamList.Add("NetworkNodes")
            ValueList.Add(AlarmDB.NetworkNodes)

            '3        IncludeActiveAlarm As Boolean
            ReturnValues(3) = AlarmDB.IncludeActiveAlarm
            ParamList.Add("IncludeActiveAlarm")
            ValueList.Add(AlarmDB.IncludeActiveAlarm)

            '4        IncludeNotActiveAlarm As Boolean
            ReturnValues(4) = AlarmDB.IncludeNotActiveAlarm
            ParamList.Add("IncludeNotActiveAlarm")
            ValueList.Add(AlarmDB.IncludeNotActiveAlarm)

            '5        IncludeActiveAckedAlarm As Boolean
            ReturnValues(5) = AlarmDB.IncludeActiveAckedAlarm
            ParamList.Add("IncludeActiveAckedAlarm")
            ValueList.Add(AlarmDB.IncludeActiveAckedAlarm)

            '6        IncludeNotActiveAckedAlarm As Boolean
            ReturnValues(6) = AlarmDB.IncludeNotActiveAckedAlarm
            ParamList.Add("IncludeNotActiveAckedAlarm")
            ValueList.Add(AlarmDB.IncludeNotActiveAckedAlarm)

            '7        IncludeSystemAlarm As Boolean
            ReturnValues(7) = AlarmDB.IncludeSystemAlarm
            ParamList.Add("IncludeSystemAlarm")
            ValueList.Add(AlarmDB.IncludeSystemAlarm)

            '8        IncludeOPCAlarm As Boolean
            ReturnValues(8) = AlarmDB.IncludeOPCAlarm
            ParamList.Add("IncludeOPCAlarm")
            ValueList.Add(AlarmDB.IncludeOPCAlarm)

            '9        IncludeTagClientAlarm As Boolean
            ReturnValues(9) = AlarmDB.IncludeTagClientAlarm
            ParamList.Add("IncludeTagClientAlarm")
            ValueList.Add(AlarmDB.IncludeTagClientAlarm)

            '10        IncludeHighHighAlarm As Boolean
            ReturnValues(10) = AlarmDB.IncludeHighHighAlarm
            ParamList.Add("IncludeHighHighAlarm")
            ValueList.Add(AlarmDB.IncludeHighHighAlarm)

            '11        IncludeHighAlarm As Boolean
            ReturnValues(11) = AlarmDB.IncludeHighAlarm
            ParamList.Add("IncludeHighAlarm")
            ValueList.Add(AlarmDB.IncludeHighAlarm)

            '12        IncludeLowAlarm As Boolean
            ReturnValues(12) = AlarmDB.IncludeLowAlarm
            ParamList.Add("IncludeLowAlarm")
            ValueList.Add(AlarmDB.IncludeLowAlarm)

            '13        IncludeLowLowAlarm As Boolean
            ReturnValues(13) = AlarmDB.IncludeLowLowAlarm
            ParamList.Add("IncludeLowLowAlarm")
            ValueList.Add(AlarmDB.IncludeLowLowAlarm)

            '14        IncludeDigitalAlarm As Boolean
            ReturnValues(14) = AlarmDB.IncludeDigitalAlarm
            ParamList.Add("IncludeDigitalAlarm")
            ValueList.Add(AlarmDB.IncludeDigitalAlarm)

            '15        IncludeROCAlarm As Boolean
            ReturnValues(15) = AlarmDB.IncludeROCAlarm
            ParamList.Add("IncludeROCAlarm")
            ValueList.Add(AlarmDB.IncludeROCAlarm)

            '16        MinPriority As Integer
            ReturnValues(16) = AlarmDB.MinPriority
            ParamList.Add("MinPriority")
            ValueList.Add(AlarmDB.MinPriority)

            '17        MaxPriority As Integer
            ReturnValues(17) = AlarmDB.MaxPriority
            ParamList.Add("MaxPriority")
            ValueList.Add(AlarmDB.MaxPriority)

            '18        AlarmGroups As StringCollection
            ReturnValues(18) = AlarmDB.AlarmGroups
            ParamList.Add("AlarmGroups")
            ValueList.Add(AlarmDB.AlarmGroups)

            '19        LoggingActive As Boolean
            ReturnValues(19) = AlarmDB.LoggingActive
            ParamList.Add("LoggingActive")
            ValueList.Add(AlarmDB.LoggingActive)

            '20        UseTagValueToActivateLogging As Boolean
            ReturnValues(20) = AlarmDB.UseTagValueToActivateLogging
            ParamList.Add("UseTagValueToActivateLogging")
            ValueList.Add(AlarmDB.UseTagValueToActivateLogging)

            '21        TagForActivateLogging As String
            ReturnValues(21) = AlarmDB.TagForActivateLogging
            ParamList.Add("TagForActivateLogging")
            ValueList.Add(AlarmDB.TagForActivateLogging)

            '22        RemoveOldData As Boolean
            ReturnValues(22) = AlarmDB.RemoveOldData
            ParamList.Add("RemoveOldData")
            ValueList.Add(AlarmDB.RemoveOldData)

            '23        RemoveOldDataDays As Integer
            ReturnValues(23) = AlarmDB.RemoveOldDataDays
            ParamList.Add("RemoveOldDataDays")
            ValueList.Add(AlarmDB.RemoveOldDataDays)

            '24        LogToCSV As Boolean
            ReturnValues(24) = AlarmDB.LogToCSV
            ParamList.Add("LogToCSV")
            ValueList.Add(AlarmDB.LogToCSV)

            '25        AppendDateToCSVFileName As Boolean
            ReturnValues(25) = AlarmDB.AppendDateToCSVFileName
            ParamList.Add("AppendDateToCSVFileName")
            ValueList.Add(AlarmDB.AppendDateToCSVFileName)

            '26        AppendHourToCSVFileName As Boolean
            ReturnValues(26) = AlarmDB.AppendHourToCSVFileName
            ParamList.Add("AppendHourToCSVFileName")
            ValueList.Add(AlarmDB.AppendHourToCSVFileName)

            '27        AppendMinuteToCSVFileName As Boolean
            ReturnValues(27) = AlarmDB.AppendMinuteToCSVFileName
            ParamList.Add("AppendMinuteToCSVFileName")
            ValueList.Add(AlarmDB.AppendMinuteToCSVFileName)

            '28        PathForCSVFileName As String
            ReturnValues(28) = AlarmDB.PathForCSVFileName
            ParamList.Add("PathForCSVFileName")
            ValueList.Add(AlarmDB.PathForCSVFileName)

            '29        UseTagValueToChangePathForCSVFileName As Boolean
            ReturnValues(29) = AlarmDB.UseTagValueToChangePathForCSVFileName
            ParamList.Add("UseTagValueToChangePathForCSVFileName")
            ValueList.Add(AlarmDB.UseTagValueToChangePathForCSVFileName)

            '30        TagForPathForCSVFileName As String
            ReturnValues(30) = AlarmDB.TagForPathForCSVFileName
            ParamList.Add("TagForPathForCSVFileName")
            ValueList.Add(AlarmDB.TagForPathForCSVFileName)

            '31        CSVFileName As String
            ReturnValues(31) = AlarmDB.CSVFileName
            ParamList.Add("CSVFileName")
            ValueList.Add(AlarmDB.CSVFileName)

            '32        UseTagValueToChangeCSVFileName As Boolean
            ReturnValues(32) = AlarmDB.UseTagValueToChangeCSVFileName
            ParamList.Add("UseTagValueToChangeCSVFileName")
            ValueList.Add(AlarmDB.UseTagValueToChangeCSVFileName)

            '33        TagForCSVFileName As String
            ReturnValues(33) = AlarmDB.TagForCSVFileName
            ParamList.Add("TagForCSVFileName")
            ValueList.Add(AlarmDB.TagForCSVFileName)

            '34        LogToDB As Boolean
            ReturnValues(34) = AlarmDB.LogToDB
            ParamList.Add("LogToDB")
            ValueList.Add(AlarmDB.LogToDB)

            '35        DBProvider As String
            ParamList.Add("DBProvider")
            ' The positional array gets a plain provider string, while ValueList gets the matching
            ' AlarmDBProviderTypes member. The "DBProvider" name is added before the Select, so
            ' any provider case added later must also add a value to ValueList, or every later
            ' name and value would be off by one.
            Select Case AlarmDB.DBProvider
                Case DBProviderTypes.MSAccess
                    'MS Access Database
                    ReturnValues(35) = "MSAccess"
                    ' MSAccess maps to the MS_x_Access member, and the SQL Server kinds map to
                    ' SQL_x_Server_x_MDSE and SQL_x_Server. The remaining providers use the same
                    ' name in both enums.
                    ValueList.Add(AlarmDBProviderTypes.MS_x_Access)
                Case DBProviderTypes.ODBC
                    'ODBC Database
                    ReturnValues(35) = "ODBC"
                    ValueList.Add(AlarmDBProviderTypes.ODBC)
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    'SQL Server Desktop with Express and above
                    ReturnValues(35) = "SQLServerDesktop_MDSE"
                    ValueList.Add(AlarmDBProviderTypes.SQL_x_Server_x_MDSE)
                Case DBProviderTypes.SQLServer
                    'SQL Server with SQL Express
                    ReturnValues(35) = "SQLServer"
                    ValueList.Add(AlarmDBProviderTypes.SQL_x_Server)
                Case DBProviderTypes.Oracle
                    'Oracle with Managed Data Access Package for .net
                    ReturnValues(35) = "Oracle"
                    ValueList.Add(AlarmDBProviderTypes.Oracle)
                Case DBProviderTypes.mySQL
                    ' mySQL
                    ReturnValues(35) = "mySQL"
                    ValueList.Add(AlarmDBProviderTypes.mySQL)
                Case DBProviderTypes.MongoDB
                    ' MongoDB
                    ReturnValues(35) = "MongoDB"
                    ValueList.Add(AlarmDBProviderTypes.MongoDB)
                Case DBProviderTypes.Cassandra
                    ' Cassandra DB
                    ReturnValues(35) = "Cassandra"
                    ValueList.Add(AlarmDBProviderTypes.Cassandra)
                Case DBProviderTypes.PostgreSQL
                    ' PostgreSQL
                    ReturnValues(35) = "PostgreSQL"
                    ValueList.Add(AlarmDBProviderTypes.PostgreSQL)
                Case DBProviderTypes.MariaDB
                    ' MariaDB
                    ReturnValues(35) = "MariaDB"
                    ValueList.Add(AlarmDBProviderTypes.MariaDB)
                Case DBProviderTypes.SQLite
                    ' SQLite
                    ReturnValues(35) = "SQLite"
                    ValueList.Add(AlarmDBProviderTypes.SQLite)
                Case DBProviderTypes.InfluxDB
                    ' InfluxDB
                    ReturnValues(35) = "InfluxDB"
                    ValueList.Add(AlarmDBProviderTypes.InfluxDB)
                Case DBProviderTypes.Firebase
                    ' Firebase
                    ReturnValues(35) = "Firebase"
                    ValueList.Add(AlarmDBProviderTypes.Firebase)
                Case DBProviderTypes.Redshift
                    ' Redshift
                    ReturnValues(35) = "Redshift"
                    ValueList.Add(AlarmDBProviderTypes.Redshift)
            End Select
            '36        DBServerName As String
            ReturnValues(36) = AlarmDB.DBServerName
            ParamList.Add("DBServerName")
            ValueList.Add(AlarmDB.DBServerName)

            '37        DatabaseName As String
            ReturnValues(37) = AlarmDB.DatabaseName
            ParamList.Add("DatabaseName")
            ValueList.Add(AlarmDB.DatabaseName)

            '38        TableName As String
            ReturnValues(38) = AlarmDB.TableName
            ParamList.Add("TableName")
            ValueList.Add(AlarmDB.TableName)

            '39        UseWinNTAuthentication As Boolean
            ReturnValues(39) = AlarmDB.UseWinNTAuthentication
            ParamList.Add("UseWinNTAuthentication")
            ValueList.Add(AlarmDB.UseWinNTAuthentication)

            '40        DBUserName As String
            ReturnValues(40) = AlarmDB.DBUserName
            ParamList.Add("DBUserName")
            ValueList.Add(AlarmDB.DBUserName)

            '41        DBPassword As String
            ReturnValues(41) = AlarmDB.DBPassword
            ParamList.Add("DBPassword")
            ValueList.Add(AlarmDB.DBPassword)

            '42        UseTagValueForDBServerName As Boolean
            ReturnValues(42) = AlarmDB.UseTagValueForDBServerName
            ParamList.Add("UseTagValueForDBServerName")
            ValueList.Add(AlarmDB.UseTagValueForDBServerName)

            '43        TagForDBServerName As String
            ReturnValues(43) = AlarmDB.TagForDBServerName
            ParamList.Add("TagForDBServerName")
            ValueList.Add(AlarmDB.TagForDBServerName)

            '44        UseTagValueForDatabaseName As Boolean
            ReturnValues(44) = AlarmDB.UseTagValueForDatabaseName
            ParamList.Add("UseTagValueForDatabaseName")
            ValueList.Add(AlarmDB.UseTagValueForDatabaseName)

            '45        TagForDatabaseName As String
            ReturnValues(45) = AlarmDB.TagForDatabaseName
            ParamList.Add("TagForDatabaseName")
            ValueList.Add(AlarmDB.TagForDatabaseName)

            '46        UseTagValueForTableName As Boolean
            ReturnValues(46) = AlarmDB.UseTagValueForTableName
            ParamList.Add("UseTagValueForTableName")
            ValueList.Add(AlarmDB.UseTagValueForTableName)

            '47        TagForTableName As String
            ReturnValues(47) = AlarmDB.TagForTableName
            ParamList.Add("TagForTableName")
            ValueList.Add(AlarmDB.TagForTableName)

            '48        IncludeTagEvents As Boolean
            ReturnValues(48) = AlarmDB.IncludeTagEvents
            ParamList.Add("IncludeTagEvents")
            ValueList.Add(AlarmDB.IncludeTagEvents)

            '49        IncludeOperatorEvents As Boolean
            ReturnValues(49) = AlarmDB.IncludeOperatorEvents
            ParamList.Add("IncludeOperatorEvents")
            ValueList.Add(AlarmDB.IncludeOperatorEvents)

            '50        LogOneRecordPerAlarm As Boolean
            ReturnValues(50) = AlarmDB.LogOneRecordPerAlarm
            ParamList.Add("LogOneRecordPerAlarm")
            ValueList.Add(AlarmDB.LogOneRecordPerAlarm)

            '51        MongoDBPort As StringCollection
            ReturnValues(51) = AlarmDB.MongoDBPort
            ParamList.Add("MongoDBPort")
            ValueList.Add(AlarmDB.MongoDBPort)

            '52        CassandraPort As StringCollection
            ReturnValues(52) = AlarmDB.CassandraPort
            ParamList.Add("CassandraPort")
            ValueList.Add(AlarmDB.CassandraPort)

            '53        PostgreSQLPort As StringCollection
            ReturnValues(53) = AlarmDB.PostgreSQLPort
            ParamList.Add("PostgreSQLPort")
            ValueList.Add(AlarmDB.PostgreSQLPort)

            '54        SQLServerPort As StringCollection
            ReturnValues(54) = AlarmDB.SQLServerPort
            ParamList.Add("SQLServerPort")
            ValueList.Add(AlarmDB.SQLServerPort)

            '55        OraclePort As StringCollection
            ReturnValues(55) = AlarmDB.OraclePort
            ParamList.Add("OraclePort")
            ValueList.Add(AlarmDB.OraclePort)

            '56        mySQLPort As StringCollection
            ReturnValues(56) = AlarmDB.mySQLPort
            ParamList.Add("mySQLPort")
            ValueList.Add(AlarmDB.mySQLPort)

            '57        MariaDBPort As StringCollection
            ReturnValues(57) = AlarmDB.MariaDBPort
            ParamList.Add("MariaDBPort")
            ValueList.Add(AlarmDB.MariaDBPort)

            '58        InfluxDBPort As StringCollection
            ReturnValues(58) = AlarmDB.InfluxDBPort
            ParamList.Add("InfluxDBPort")
            ValueList.Add(AlarmDB.InfluxDBPort)

            '59        ConnectTimeout As Integer
            ReturnValues(59) = AlarmDB.ConnectTimeout
            ParamList.Add("ConnectTimeout")
            ValueList.Add(AlarmDB.ConnectTimeout)

            '60        WebHistoryTimeOffset As Double
            ReturnValues(60) = AlarmDB.WebHistoryTimeOffset
            ParamList.Add("WebHistoryTimeOffset")
            ValueList.Add(AlarmDB.WebHistoryTimeOffset)

            ' From here on the numbered notes stop, but the indices continue one per setting up to
            ' 80, and the names match the property names.
            ReturnValues(61) = AlarmDB.DateTimeFieldHighRes
            ParamList.Add("DateTimeFieldHighRes")
            ValueList.Add(AlarmDB.DateTimeFieldHighRes)

            ReturnValues(62) = AlarmDB.OracleUseTNSNamesFile
            ParamList.Add("OracleUseTNSNamesFile")
            ValueList.Add(AlarmDB.OracleUseTNSNamesFile)

            ReturnValues(63) = AlarmDB.OracleTNSNamesFolder
            ParamList.Add("OracleTNSNamesFolder")
            ValueList.Add(AlarmDB.OracleTNSNamesFolder)

            ReturnValues(64) = AlarmDB.MongoDBSrv
            ParamList.Add("MongoDBSrv")
            ValueList.Add(AlarmDB.MongoDBSrv)

            ReturnValues(65) = AlarmDB.EnableSSL
            ParamList.Add("EnableSSL")
            ValueList.Add(AlarmDB.EnableSSL)

            ReturnValues(66) = AlarmDB.SSLCertificate
            ParamList.Add("SSLCertificate")
            ValueList.Add(AlarmDB.SSLCertificate)

            ReturnValues(67) = AlarmDB.SSLKey
            ParamList.Add("SSLKey")
            ValueList.Add(AlarmDB.SSLKey)

            ' Unlike DBProvider, the positional slot 68 gets a string only for None, Preferred or
            ' Required. ValueList always gets the raw MySQLSSLMode value, whether or not it
            ' matched a case.
            ParamList.Add("MySQLSSLMode")
            Select Case AlarmDB.MySQLSSLMode
                Case MySQLSSLModes.None
                    ReturnValues(68) = "None"
                Case MySQLSSLModes.Preferred
                    ReturnValues(68) = "Preferred"
                Case MySQLSSLModes.Required
                    ReturnValues(68) = "Required"
            End Select
            ' This Add sits outside the Select, so the name and value lists stay the same length
            ' for any mode value.
            ValueList.Add(AlarmDB.MySQLSSLMode)

            ReturnValues(69) = AlarmDB.TrustServerCertificate
            ParamList.Add("TrustServerCertificate")
            ValueList.Add(AlarmDB.TrustServerCertificate)

            ' InfluxDB
            ParamList.Add("InfluxDBVersion")
            ' As with the SSL mode, slot 70 gets "V1" or "V2", while ValueList receives the enum
            ' value itself, added after the Select.
            Select Case AlarmDB.InfluxDBVersion
                Case ClassFENREVELProperties.VersionTypes.V1
                    ReturnValues(70) = "V1"
                Case ClassFENREVELProperties.VersionTypes.V2
                    ReturnValues(70) = "V2"
            End Select
            ValueList.Add(AlarmDB.InfluxDBVersion)

            ReturnValues(71) = AlarmDB.InfluxDBBucket
            ParamList.Add("InfluxDBBucket")
            ValueList.Add(AlarmDB.InfluxDBBucket)

            ReturnValues(72) = AlarmDB.InfluxDBOrg
            ParamList.Add("InfluxDBOrg")
            ValueList.Add(AlarmDB.InfluxDBOrg)

            ReturnValues(73) = AlarmDB.InfluxDBUrl
            ParamList.Add("InfluxDBUrl")
            ValueList.Add(AlarmDB.InfluxDBUrl)

            ReturnValues(74) = AlarmDB.InfluxDBToken
            ParamList.Add("InfluxDBToken")
            ValueList.Add(AlarmDB.InfluxDBToken)

            ReturnValues(75) = AlarmDB.Url
            ParamList.Add("Url")
            ValueList.Add(AlarmDB.Url)

            ReturnValues(76) = AlarmDB.SecretKey
            ParamList.Add("SecretKey")
            ValueList.Add(AlarmDB.SecretKey)

            ReturnValues(77) = AlarmDB.Cluster
            ParamList.Add("Cluster")
            ValueList.Add(AlarmDB.Cluster)

            ReturnValues(78) = AlarmDB.AccessKey
            ParamList.Add("AccessKey")
            ValueList.Add(AlarmDB.AccessKey)

            ReturnValues(79) = AlarmDB.AmazonRegion
            ParamList.Add("AmazonRegion")
            ValueList.Add(AlarmDB.AmazonRegion)

            ReturnValues(80) = AlarmDB.RedshiftPort
            ParamList.Add("RedshiftPort")
            ValueList.Add(AlarmDB.RedshiftPort)
            ' Success is set only after every setting has been read, so any exception above still
            ' yields the "Error" form.
            ReturnObj(0) = "Success"
            ' For Version 2 or higher, the named list is converted. For Version 1, or any lower
            ' number including 0 or a negative value, the positional array is returned.
            If Version >= 2 Then
                Dim LocalClassFENREVELProperties As New ClassFENREVELProperties
                Dim Properties As New List(Of ClassProperty)
                For i As Integer = 0 To ParamList.Count - 1
                    Dim CurrProperty As New ClassProperty
                    CurrProperty.PropName = ParamList(i)
                    ' AmazonRegion is the only setting built as a delayed enum property. Its
                    ' choices come from FENREVELDataLog.localGetAmazonRegions, and its current
                    ' value comes from ValueList(i). Every other setting is a plain name and value
                    ' pair.
                    If CurrProperty.PropName = "AmazonRegion" Then
                        Dim AmazonRegions() As String = FENREVELDataLog.localGetAmazonRegions()
                        CurrProperty = LocalClassFENREVELProperties.CreateDelayedEnumProp(CurrProperty.PropName, AmazonRegions, ValueList(i))
                    Else
                        CurrProperty.PropValue = ValueList(i)
                    End If
                    Properties.Add(CurrProperty)
                Next
                ' The shape of the final array is left to ConvertPropertiesToArray, steered by
                ' ConvertPropertiesVersion and the protobuf flag passed in by the caller.
                ReturnObj(1) = LocalClassFENREVELProperties.ConvertPropertiesToArray(Properties, ConvertPropertiesVersion, UseProtbuf)
            Else
                ' The positional array is returned as built, with "Success" also in its own slot 0
                ' and setting n at index n.
                ReturnObj(1) = ReturnValues
            End If
            Return ReturnObj

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetAlarmDB_Parameter_Values: Main Exception: " & ex.Message)
            ReturnObj(0) = "Error"
            ReturnObj(1) = "Error obtaining alarm logging group parameter values"
            Return ReturnObj
        End Try
    End Function

    ''' <summary>
    ''' Importing needs two rights, "AddAlarmLoggingGroup" and then "SetAlarmLoggingParameter". The
    ''' first failed check returns at once with its own message.
    ''' </summary>
    Friend Shared Function SecureCSVImportAlarmDBs(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBStrings() As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnValues(1) As String

        Try

            ' The same ErrorStr is passed to both checks. The second check is reached only when
            ' the first passed, and each failure message appends the text current at that point.
            Dim ErrorStr As String = ""
            ' A caller who may only adjust parameters, without the right to add groups, is refused
            ' here before the second check runs.
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddAlarmLoggingGroup", ErrorStr, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Adding Alarm Logging Group" & vbCrLf & vbCrLf & ErrorStr
                Return ReturnValues
            End If

            'Validate Security
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAlarmLoggingParameter", ErrorStr, False) = False Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Setting Alarm Logging Parameters" & vbCrLf & vbCrLf & ErrorStr
                Return ReturnValues
            End If

            'Security Validated so set Value
            Return localCSVImportAlarmDBs(DBStrings, CallDirectly)

        Catch ex As Exception
            ' Catches exceptions thrown inside localCSVImportAlarmDBs too, since that function has
            ' no handler of its own, and reports them with one fixed message.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureCSVImportAlarmDBs: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error performing CSV Import for Alarm Logging Groups"
            Return ReturnValues
        End Try

    End Function

    ''' <summary>
    ''' Returns a String array built the same two ways as the parameter reader: processed directly,
    ''' or queued and matched by GUID.
    ''' </summary>
    Private Shared Function localCSVImportAlarmDBs(ByVal DBStrings() As String, ByVal CallDirectly As Boolean) As String()
        'Return values are
        'Index 0:   "Success" or "Error"
        'Index 1:   If "Success" the Names of Successfully Renamed Separated by ,.  If "Error" The Error Message

        'Local Variables
        Dim ReturnValues(1) As String

        'Call back directly if flag set or if stopped so that stoopped message can get through
        If CallDirectly = True Or FENREVELRuntime.m_Stopped = True Then
            ' The direct route returns the process function's array unchanged.
            Return localCSVImportAlarmDBsProcess(DBStrings)
        End If

        'Use Queues so that no deadlocks can occur
        Dim ID As String = Guid.NewGuid.ToString

        SyncLock m_AlarmDBConfigQueue
            ' The caller's array is queued by reference as the request value, not copied here, so
            ' it should stay unchanged until this call returns.
            m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localCSVImportAlarmDBs", DBStrings, ID))
        End SyncLock

        'Wait for Response
        Do
            ' Same unbounded 50 ms poll as the parameter reader. It returns only once a response
            ' with this GUID has been stored.
            Thread.Sleep(50)
        Loop Until m_AlarmDBConfigResponses.ContainsKey(ID)

        ' An invalid cast here is not caught in this function; it reaches the Catch in
        ' SecureCSVImportAlarmDBs.
        Dim NameAndObject As ClassNameAndObject = CType(m_AlarmDBConfigResponses(ID), ClassNameAndObject)
        ' Removing the entry once it is read keeps the shared responses store from holding
        ' finished import results.
        m_AlarmDBConfigResponses.Remove(ID)

        ' Value is returned from a function declared As String(). The stored response must
        ' therefore hold a String array, or the conversion fails and the Secure wrapper reports
        ' the generic import error.
        Return NameAndObject.Value
    End Function

#End Region

End Class
