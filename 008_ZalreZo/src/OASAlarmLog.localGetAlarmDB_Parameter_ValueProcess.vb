' Answers a request for one configuration setting of a named alarm logging group, and never hands
' an exception from its two inner handlers back to the caller. Control runs in a fixed order:
' AlarmDBs.GetDB resolves the group, a Select Case on the setting name reads the matching
' property, and the outcome is packed into the status/value array. Most settings pass through in
' their own type, while the three enum-typed settings are turned into name strings. Each failure
' stage has its own Try block and message text, and errors are written through OASLogs.LogError
' only while OASLogs.m_LogErrors is True.
Partial Friend Class OASAlarmLog

    ''' <summary>
    ''' Looks up one setting of a named alarm logging group and returns a two-element array. Element
    ''' 0 is "Success" or "Error", and element 1 is the value on success or a message on error.
    ''' Callers must check element 0 first, because a successful value can itself be Nothing.
    ''' </summary>
    Private Shared Function localGetAlarmDB_Parameter_ValueProcess(ParameterType As String, DBName As String) As Object()

        ' Starts as Nothing, so any branch that assigns nothing returns Nothing as the value.
        Dim DBValue As Object = Nothing
        ' Upper bound 1, so the array always has exactly two slots.
        Dim Out(1) As Object
        ' The outer Try catches what the inner handlers cannot, such as an exception thrown by
        ' LogError inside one of the inner Catch blocks. Those failures still come back in the
        ' two-element form rather than propagating, unless logging throws again in the outer
        ' Catch.
        Try
            ' No initializer is needed, because the only path that leaves oDB unassigned returns
            ' from the Catch below before the Select Case can use it.
            Dim oDB As ClassAlarmDB
            ' Any exception from GetDB is reported as a missing group, so the caller cannot tell
            ' an unknown name from any other lookup failure.
            Try
                ' If GetDB returns Nothing instead of throwing, the lookup counts as successful. A
                ' recognised parameter then fails on the property read and is reported through the
                ' second Catch with the exception message, while an unrecognised name still gets
                ' "Parameter does not exist" because Case Else never touches oDB.
                oDB = AlarmDBs.GetDB(DBName)
            Catch ex As Exception
                ' Both inputs are written to the log, but the exception is not. When this message
                ' appears, the log alone cannot show why GetDB failed.
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetAlarmDB_Parameter_Value: Alarm Logging Group does not exist ParameterType: " & ParameterType & " DBName: " & DBName)
                Out(0) = "Error"
                ' The caller gets this fixed text whatever GetDB threw, so every lookup failure
                ' looks the same from outside.
                Out(1) = "Cannot Obtain Alarm Logging Group Parameter, Alarm Logging Group does not exist"
                Return Out
            End Try

            ' This block wraps the property reads as well as the enum-to-name conversions. A
            ' getter that throws therefore becomes an "Error" result carrying its message, and
            ' never reaches the success assignment.
            Try
                ' The parameter name must equal one of these literal case strings.
                Select Case ParameterType
                    ' Plain settings are stored as-is into the Object, with no conversion to
                    ' string. A Boolean or numeric property therefore reaches the caller still
                    ' typed, unlike the three enum cases further down.
                    Case "Name"
                        DBValue = oDB.Name
                    Case "NetworkNodes"
                        DBValue = oDB.NetworkNodes
                    Case "IncludeActiveAlarm"
                        DBValue = oDB.IncludeActiveAlarm
                    Case "IncludeNotActiveAlarm"
                        DBValue = oDB.IncludeNotActiveAlarm
                    Case "IncludeActiveAckedAlarm"
                        DBValue = oDB.IncludeActiveAckedAlarm
                    Case "IncludeNotActiveAckedAlarm"
                        DBValue = oDB.IncludeNotActiveAckedAlarm
                    Case "IncludeSystemAlarm"
                        DBValue = oDB.IncludeSystemAlarm
                    Case "IncludeOPCAlarm"
                        DBValue = oDB.IncludeOPCAlarm
                    Case "IncludeTagClientAlarm"
                        DBValue = oDB.IncludeTagClientAlarm
                    Case "IncludeHighHighAlarm"
                        DBValue = oDB.IncludeHighHighAlarm
                    Case "IncludeHighAlarm"
                        DBValue = oDB.IncludeHighAlarm
                    Case "IncludeLowAlarm"
                        DBValue = oDB.IncludeLowAlarm
                    Case "IncludeLowLowAlarm"
                        DBValue = oDB.IncludeLowLowAlarm
                    Case "IncludeDigitalAlarm"
                        DBValue = oDB.IncludeDigitalAlarm
                    Case "IncludeROCAlarm"
                        DBValue = oDB.IncludeROCAlarm
                    Case "IncludeTagEvents"
                        DBValue = oDB.IncludeTagEvents
                    Case "IncludeOperatorEvents"
                        DBValue = oDB.IncludeOperatorEvents
                    Case "MinPriority"
                        DBValue = oDB.MinPriority
                    Case "MaxPriority"
                        DBValue = oDB.MaxPriority
                    Case "AlarmGroups"
                        DBValue = oDB.AlarmGroups
                    Case "LoggingActive"
                        DBValue = oDB.LoggingActive
                    Case "UseTagValueToActivateLogging"
                        DBValue = oDB.UseTagValueToActivateLogging
                    Case "TagForActivateLogging"
                        DBValue = oDB.TagForActivateLogging
                    Case "RemoveOldData"
                        DBValue = oDB.RemoveOldData
                    Case "RemoveOldDataDays"
                        DBValue = oDB.RemoveOldDataDays
                    Case "WebHistoryTimeOffset"
                        DBValue = oDB.WebHistoryTimeOffset
                    Case "LogToCSV"
                        DBValue = oDB.LogToCSV
                    Case "AppendDateToCSVFileName"
                        DBValue = oDB.AppendDateToCSVFileName
                    Case "AppendHourToCSVFileName"
                        DBValue = oDB.AppendHourToCSVFileName
                    Case "AppendMinuteToCSVFileName"
                        DBValue = oDB.AppendMinuteToCSVFileName
                    Case "PathForCSVFileName"
                        DBValue = oDB.PathForCSVFileName
                    Case "UseTagValueToChangePathForCSVFileName"
                        DBValue = oDB.UseTagValueToChangePathForCSVFileName
                    Case "TagForPathForCSVFileName"
                        DBValue = oDB.TagForPathForCSVFileName
                    Case "CSVFileName"
                        DBValue = oDB.CSVFileName
                    Case "UseTagValueToChangeCSVFileName"
                        DBValue = oDB.UseTagValueToChangeCSVFileName
                    Case "TagForCSVFileName"
                        DBValue = oDB.TagForCSVFileName
                    Case "LogToDB"
                        DBValue = oDB.LogToDB
                    Case "LogOneRecordPerAlarm"
                        DBValue = oDB.LogOneRecordPerAlarm
                    ' Connection settings for every provider are readable whatever DBProvider is
                    ' set to. Asking for a setting that belongs to another provider returns
                    ' whatever that property holds, not an error.
                    Case "MongoDBSrv"
                        DBValue = oDB.MongoDBSrv
                    Case "EnableSSL"
                        DBValue = oDB.EnableSSL
                    Case "SSLCertificate"
                        DBValue = oDB.SSLCertificate
                    Case "SSLKey"
                        DBValue = oDB.SSLKey
                    Case "DateTimeFieldHighRes"
                        DBValue = oDB.DateTimeFieldHighRes
                    ' Enum settings are returned as name strings, not numbers; for example
                    ' DBProviderTypes.SQLServer gives "SQLServer". A provider not listed here
                    ' yields "Success" with a value of Nothing.
                    Case "DBProvider"
                        ' Each provider is mapped to a name by an explicit Case, so adding a new
                        ' DBProviderTypes member needs a matching Case here. Without one, that
                        ' provider reports "Success" with Nothing.
                        Select Case oDB.DBProvider
                            Case DBProviderTypes.MSAccess
                                DBValue = "MSAccess"
                            Case DBProviderTypes.ODBC
                                DBValue = "ODBC"
                            Case DBProviderTypes.SQLServerDesktop_MDSE
                                DBValue = "SQLServerDesktop_MDSE"
                            Case DBProviderTypes.SQLServer
                                DBValue = "SQLServer"
                            Case DBProviderTypes.Oracle
                                DBValue = "Oracle"
                            Case DBProviderTypes.mySQL
                                DBValue = "mySQL"
                            Case DBProviderTypes.MongoDB
                                DBValue = "MongoDB"
                            Case DBProviderTypes.Cassandra
                                DBValue = "Cassandra"
                            Case DBProviderTypes.PostgreSQL
                                DBValue = "PostgreSQL"
                            Case DBProviderTypes.MariaDB
                                DBValue = "MariaDB"
                            Case DBProviderTypes.SQLite
                                DBValue = "SQLite"
                            Case DBProviderTypes.InfluxDB
                                DBValue = "InfluxDB"
                            Case DBProviderTypes.Firebase
                                DBValue = "Firebase"
                            Case DBProviderTypes.Redshift
                                DBValue = "Redshift"
                            Case Else
                                DBValue = Nothing
                        End Select
                    Case "DBServerName"
                        DBValue = oDB.DBServerName
                    Case "DatabaseName"
                        DBValue = oDB.DatabaseName
                    Case "TableName"
                        DBValue = oDB.TableName
                    Case "UseWinNTAuthentication"
                        DBValue = oDB.UseWinNTAuthentication
                    Case "TrustServerCertificate"
                        DBValue = oDB.TrustServerCertificate
                    ' There is no Case Else here. A mode outside these three leaves DBValue at its
                    ' initial Nothing, and the call still reports "Success".
                    Case "MySQLSSLMode"
                        ' The mode is converted on every call, even when the group's provider is a
                        ' different database.
                        Select Case oDB.MySQLSSLMode
                            Case ClassOASProperties.MySQLSSLModes.None
                                DBValue = "None"
                            Case ClassOASProperties.MySQLSSLModes.Preferred
                                DBValue = "Preferred"
                            Case ClassOASProperties.MySQLSSLModes.Required
                                DBValue = "Required"
                        End Select
                    Case "ConnectTimeout"
                        DBValue = oDB.ConnectTimeout
                    Case "DBUserName"
                        DBValue = oDB.DBUserName
                    Case "DBPassword"
                        DBValue = oDB.DBPassword
                    Case "UseTagValueForDBServerName"
                        DBValue = oDB.UseTagValueForDBServerName
                    Case "TagForDBServerName"
                        DBValue = oDB.TagForDBServerName
                    Case "UseTagValueForDatabaseName"
                        DBValue = oDB.UseTagValueForDatabaseName
                    Case "TagForDatabaseName"
                        DBValue = oDB.TagForDatabaseName
                    Case "UseTagValueForTableName"
                        DBValue = oDB.UseTagValueForTableName
                    Case "TagForTableName"
                        DBValue = oDB.TagForTableName
                    ' The port settings are independent per provider, so reading SQLServerPort on
                    ' a group that uses another provider still succeeds with the stored number.
                    Case "MongoDBPort"
                        DBValue = oDB.MongoDBPort
                    Case "CassandraPort"
                        DBValue = oDB.CassandraPort
                    Case "PostgreSQLPort"
                        DBValue = oDB.PostgreSQLPort
                    Case "SQLServerPort"
                        DBValue = oDB.SQLServerPort
                    Case "OraclePort"
                        DBValue = oDB.OraclePort
                    Case "OracleUseTNSNamesFile"
                        DBValue = oDB.OracleUseTNSNamesFile
                    Case "OracleTNSNamesFolder"
                        DBValue = oDB.OracleTNSNamesFolder
                    Case "mySQLPort"
                        DBValue = oDB.mySQLPort
                    Case "MariaDBPort"
                        DBValue = oDB.MariaDBPort
                    Case "InfluxDBPort"
                        DBValue = oDB.InfluxDBPort
                    ' As with the provider, a version other than V1 or V2 yields "Success" with
                    ' Nothing.
                    Case "InfluxDBVersion"
                        ' Only V1 and V2 are mapped, so a caller that treats Nothing as "not set"
                        ' cannot tell it apart from an unmapped version.
                        Select Case oDB.InfluxDBVersion
                            Case ClassOASProperties.VersionTypes.V1
                                DBValue = "V1"
                            Case ClassOASProperties.VersionTypes.V2
                                DBValue = "V2"
                            Case Else
                                DBValue = Nothing
                        End Select
                    Case "InfluxDBBucket"
                        DBValue = oDB.InfluxDBBucket
                    Case "InfluxDBOrg"
                        DBValue = oDB.InfluxDBOrg
                    Case "InfluxDBUrl"
                        DBValue = oDB.InfluxDBUrl
                    Case "InfluxDBToken"
                        DBValue = oDB.InfluxDBToken
                    Case "Url"
                        DBValue = oDB.Url
                    Case "SecretKey"
                        DBValue = oDB.SecretKey
                    Case "Cluster"
                        DBValue = oDB.Cluster
                    Case "AccessKey"
                        DBValue = oDB.AccessKey
                    Case "AmazonRegion"
                        DBValue = oDB.AmazonRegion
                    Case "RedshiftPort"
                        DBValue = oDB.RedshiftPort
                    ' An unrecognised parameter name returns here before the success assignment,
                    ' and this path is never logged.
                    Case Else
                        ' Because this branch returns directly, a bad parameter name leaves
                        ' DBValue unused and the result never says "Success".
                        Out(0) = "Error"
                        Out(1) = "Cannot Obtain Alarm Logging Group Parameter, Parameter does not exist"
                        Return Out
                End Select
            Catch ex As Exception
                ' Unlike the lookup failure, this log line includes ex.Message. The DBName text
                ' runs straight into "Exception:" with no separator.
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetAlarmDB_Parameter_Value: ParameterType: " & ParameterType & " DBName: " & DBName & "Exception: " & ex.Message)
                Out(0) = "Error"
                ' vbNewLine splits the caller's text into two lines. For example, a getter
                ' throwing with message "x" gives "Cannot Obtain Alarm Logging Group Parameter", a
                ' line break, then "Exception: x".
                Out(1) = "Cannot Obtain Alarm Logging Group Parameter" & vbNewLine & "Exception: " & ex.Message
                Return Out
            End Try

            ' Reached only after a recognised parameter was read without an exception.
            Out(0) = "Success"
            ' Element 1 is typed Object, so callers must convert it back to the type they expect
            ' for the parameter they asked for.
            Out(1) = DBValue
            Return Out
        Catch ex As Exception
            ' This log prefix differs from the two inner ones, so a log search on the inner
            ' messages' text will not find failures that reach this handler.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetAlarmDB_Parameter_Value: Main Exception: " & ex.Message)
            Out(0) = "Error"
            ' The exception message is logged but not returned, so the caller sees only this
            ' generic text.
            Out(1) = "Error obtaining alarm logging group parameter value"
            Return Out
        End Try
    End Function

End Class
