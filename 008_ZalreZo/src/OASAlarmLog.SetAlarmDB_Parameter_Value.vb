' Applies one named setting, given as a parameter name and a loosely typed value, to a
' ClassAlarmDB alarm logging configuration. A Select Case on the name picks the one property to
' write. Most values are assigned directly and converted implicitly to the property's type. List
' settings, provider names and enumerated modes are first normalised from their stored forms. The
' Boolean result reports only whether the configuration's Name changed, and any conversion failure
' is logged rather than thrown, so callers can apply many settings in a row without one bad entry
' stopping the rest.
Imports ZalreZo.OASLogs
Imports ZalreZo.StaticAlarmLog_Module
Imports ZalreZo.OAS_General_Functions
Imports System.Collections.Concurrent


Partial Friend Class OASAlarmLog

    ''' <summary>
    ''' AlarmDB is updated in place, so the caller's object holds the result. Version tells how list
    ''' values are encoded: 2 and above pass an Object array, and lower versions pass one
    ''' semicolon-separated string. The return value is True only when "Name" is given a different
    ''' value; every other parameter returns False even when it changes the object.
    ''' </summary>
    Private Shared Function SetAlarmDB_Parameter_Value(ParameterType As String, Value As Object, ByRef AlarmDB As ClassAlarmDB, Version As Integer) As Boolean
        Try
            ' Starts False and is set only by the "Name" branch, so it doubles as the rename flag
            ' returned on both the normal path and the inner error path.
            Dim l_NewValue As Boolean = False
            ' The inner handler logs the failure and still returns the flag. A bad value for one
            ' parameter therefore leaves that property unchanged and reports no change, and the
            ' method does not throw.
            Try
                ' Names match exactly as written. An unrecognised name falls to Case Else and no
                ' property is touched.
                Select Case ParameterType
                    Case "Name"
                        ' The old and new names are compared before the assignment. For example,
                        ' changing "Alarms1" to "Alarms2" returns True, while setting "Alarms1"
                        ' again returns False.
                        If CStr(Value) <> AlarmDB.Name Then
                            l_NewValue = True
                        End If
                        AlarmDB.Name = Value
                    Case "NetworkNodes"

                        ' Version 2 and above send the node list as an Object array. Copying it
                        ' into a String array gives NetworkNodes a typed array instead of the raw
                        ' object list.
                        If Version >= 2 Then
                            If Value Is Nothing Then
                                ' A missing node list defaults to the single local node, so
                                ' logging always has at least one node to use.
                                Value = New String() {"localhost"}
                            Else
                                ' The String array is sized to match the incoming array. For a
                                ' 3-element source the upper bound is 2, giving 3 slots.
                                Dim arr((DirectCast(Value, Object()).GetLength(0)) - 1) As String
                                ' Array copying casts each element to String. An element that
                                ' cannot be cast throws, and the inner handler catches it, so
                                ' NetworkNodes keeps its previous value.
                                DirectCast(Value, Object()).CopyTo(arr, 0)
                                ' An empty array is treated the same as a missing one. It is
                                ' resized to one slot holding "localhost", so an empty list never
                                ' reaches NetworkNodes.
                                If arr.GetLength(0) = 0 Then
                                    ReDim arr(0)
                                    arr(0) = "localhost"
                                End If
                                Value = arr
                            End If
                        Else
                            ' Older versions store the list as one string. For example,
                            ' "NodeA;NodeB" becomes {"NodeA", "NodeB"}. A value that is not a
                            ' String is passed through unchanged.
                            If Value.GetType() Is GetType(String) Then
                                Value = CStr(Value).Split(";")
                            End If
                        End If
                        AlarmDB.NetworkNodes = Value
                    Case "IncludeActiveAlarm"
                        ' The Include flags and most of the settings below are assigned straight
                        ' from Object. A value that cannot be converted to the property's type
                        ' throws and is caught by the inner handler, leaving the property as it
                        ' was.
                        AlarmDB.IncludeActiveAlarm = Value
                    Case "IncludeNotActiveAlarm"
                        AlarmDB.IncludeNotActiveAlarm = Value
                    Case "IncludeActiveAckedAlarm"

                        AlarmDB.IncludeActiveAckedAlarm = Value
                    Case "IncludeNotActiveAckedAlarm"

                        AlarmDB.IncludeNotActiveAckedAlarm = Value
                    Case "IncludeSystemAlarm"

                        AlarmDB.IncludeSystemAlarm = Value
                    Case "IncludeOPCAlarm"

                        AlarmDB.IncludeOPCAlarm = Value
                    Case "IncludeTagClientAlarm"

                        AlarmDB.IncludeTagClientAlarm = Value
                    Case "IncludeHighHighAlarm"

                        AlarmDB.IncludeHighHighAlarm = Value
                    Case "IncludeHighAlarm"

                        AlarmDB.IncludeHighAlarm = Value
                    Case "IncludeLowAlarm"

                        AlarmDB.IncludeLowAlarm = Value
                    Case "IncludeLowLowAlarm"

                        AlarmDB.IncludeLowLowAlarm = Value
                    Case "IncludeDigitalAlarm"

                        AlarmDB.IncludeDigitalAlarm = Value
                    Case "IncludeROCAlarm"

                        AlarmDB.IncludeROCAlarm = Value
                    Case "IncludeTagEvents"

                        AlarmDB.IncludeTagEvents = Value
                    Case "IncludeOperatorEvents"

                        AlarmDB.IncludeOperatorEvents = Value
                    Case "MinPriority"

                        AlarmDB.MinPriority = Value
                    Case "MaxPriority"

                        AlarmDB.MaxPriority = Value
                    Case "AlarmGroups"
                        ' Alarm groups use the same version split as NetworkNodes, but with no
                        ' "localhost" default.
                        If Version >= 2 Then
                            If Value Is Nothing Then
                                ' A missing group list becomes an empty array rather than Nothing.
                                ' An empty incoming array also stays empty.
                                Value = New String() {}
                            Else
                                Dim arr((DirectCast(Value, Object()).GetLength(0)) - 1) As String
                                DirectCast(Value, Object()).CopyTo(arr, 0)
                                Value = arr
                            End If
                        Else
                            ' The same semicolon split as for NetworkNodes. For example,
                            ' "Group1;Group2" becomes two groups.
                            If Value.GetType() Is GetType(String) Then
                                Value = CStr(Value).Split(";")
                            End If
                        End If
                        AlarmDB.AlarmGroups = Value
                    Case "LoggingActive"

                        AlarmDB.LoggingActive = Value
                    Case "UseTagValueToActivateLogging"
                        AlarmDB.UseTagValueToActivateLogging = Value
                    Case "TagForActivateLogging"

                        AlarmDB.TagForActivateLogging = Value
                    Case "RemoveOldData"

                        AlarmDB.RemoveOldData = Value
                    Case "RemoveOldDataDays"

                        AlarmDB.RemoveOldDataDays = Value
                    Case "WebHistoryTimeOffset"
                        AlarmDB.WebHistoryTimeOffset = Value
                    Case "LogToCSV"

                        AlarmDB.LogToCSV = Value
                    Case "AppendDateToCSVFileName"
                        AlarmDB.AppendDateToCSVFileName = Value
                    Case "AppendHourToCSVFileName"
                        AlarmDB.AppendHourToCSVFileName = Value
                    Case "AppendMinuteToCSVFileName"
                        AlarmDB.AppendMinuteToCSVFileName = Value
                    Case "PathForCSVFileName"

                        AlarmDB.PathForCSVFileName = Value
                    Case "UseTagValueToChangePathForCSVFileName"
                        AlarmDB.UseTagValueToChangePathForCSVFileName = Value
                    Case "TagForPathForCSVFileName"

                        AlarmDB.TagForPathForCSVFileName = Value
                    Case "CSVFileName"

                        AlarmDB.CSVFileName = Value
                    Case "UseTagValueToChangeCSVFileName"
                        AlarmDB.UseTagValueToChangeCSVFileName = Value
                    Case "TagForCSVFileName"

                        AlarmDB.TagForCSVFileName = Value
                    Case "LogToDB"

                        AlarmDB.LogToDB = Value
                    Case "LogOneRecordPerAlarm"
                        AlarmDB.LogOneRecordPerAlarm = Value
                    Case "MongoDBSrv"
                        AlarmDB.MongoDBSrv = Value
                    Case "EnableSSL"

                        AlarmDB.EnableSSL = Value
                    Case "SSLCertificate"

                        AlarmDB.SSLCertificate = Value
                    Case "SSLKey"

                        AlarmDB.SSLKey = Value
                    Case "DateTimeFieldHighRes"

                        AlarmDB.DateTimeFieldHighRes = Value
                    Case "DBProvider"

                        ' Maps the provider's text form to the enumeration. A string that matches
                        ' no case leaves DBProvider unchanged, with no error logged.
                        Select Case Value.ToString()
                            ' Several spellings are accepted for the same provider, so stored text
                            ' in any of these forms selects the same enum value.
                            Case "MSAccess", "MS_Access", "MS Access", "MS_x_Access"
                                AlarmDB.DBProvider = DBProviderTypes.MSAccess
                            Case "ODBC"
                                AlarmDB.DBProvider = DBProviderTypes.ODBC
                            Case "Oracle"
                                AlarmDB.DBProvider = DBProviderTypes.Oracle
                            ' All three spellings select SQLServerDesktop_MDSE. Plain "SQLServer"
                            ' forms are handled separately by the next case.
                            Case "SQLServerDesktop_MDSE", "SQL Server MSDE", "SQL_x_Server_x_MDSE"
                                AlarmDB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                            Case "SQLServer", "SQL Server", "SQL_x_Server"
                                AlarmDB.DBProvider = DBProviderTypes.SQLServer
                            Case "mySQL"
                                AlarmDB.DBProvider = DBProviderTypes.mySQL
                            Case "MongoDB"
                                AlarmDB.DBProvider = DBProviderTypes.MongoDB
                            Case "Cassandra"
                                AlarmDB.DBProvider = DBProviderTypes.Cassandra
                            Case "PostgreSQL"
                                AlarmDB.DBProvider = DBProviderTypes.PostgreSQL
                            Case "MariaDB"
                                AlarmDB.DBProvider = DBProviderTypes.MariaDB
                            Case "SQLite"
                                AlarmDB.DBProvider = DBProviderTypes.SQLite
                            Case "InfluxDB"
                                AlarmDB.DBProvider = DBProviderTypes.InfluxDB
                            Case "Firebase"
                                AlarmDB.DBProvider = DBProviderTypes.Firebase
                            Case "Redshift"
                                AlarmDB.DBProvider = DBProviderTypes.Redshift
                        End Select
                    Case "DBServerName"

                        AlarmDB.DBServerName = Value
                    Case "DatabaseName"

                        AlarmDB.DatabaseName = Value
                    Case "TableName"

                        AlarmDB.TableName = Value
                    Case "UseWinNTAuthentication"

                        AlarmDB.UseWinNTAuthentication = Value
                    Case "TrustServerCertificate"
                        AlarmDB.TrustServerCertificate = Value
                    Case "MySQLSSLMode"
                        ' Only the exact texts "None", "Preferred" and "Required" are recognised.
                        ' Any other text leaves MySQLSSLMode as it was.
                        Select Case Value.ToString()
                            Case "None"
                                AlarmDB.MySQLSSLMode = OPCAutoClass.ClassOASProperties.MySQLSSLModes.None
                            Case "Preferred"
                                AlarmDB.MySQLSSLMode = OPCAutoClass.ClassOASProperties.MySQLSSLModes.Preferred
                            Case "Required"
                                AlarmDB.MySQLSSLMode = OPCAutoClass.ClassOASProperties.MySQLSSLModes.Required
                        End Select

                    Case "ConnectTimeout"
                        AlarmDB.ConnectTimeout = Value
                    Case "DBUserName"

                        AlarmDB.DBUserName = Value
                    Case "DBPassword"

                        AlarmDB.DBPassword = Value
                    Case "UseTagValueForDBServerName"
                        AlarmDB.UseTagValueForDBServerName = Value
                    Case "TagForDBServerName"

                        AlarmDB.TagForDBServerName = Value
                    Case "UseTagValueForDatabaseName"
                        AlarmDB.UseTagValueForDatabaseName = Value
                    Case "TagForDatabaseName"

                        AlarmDB.TagForDatabaseName = Value
                    Case "UseTagValueForTableName"
                        AlarmDB.UseTagValueForTableName = Value
                    Case "TagForTableName"

                        AlarmDB.TagForTableName = Value
                    Case "MongoDBPort"
                        AlarmDB.MongoDBPort = Value
                    Case "CassandraPort"
                        AlarmDB.CassandraPort = Value
                    Case "PostgreSQLPort"
                        AlarmDB.PostgreSQLPort = Value
                    Case "SQLServerPort"
                        AlarmDB.SQLServerPort = Value
                    Case "OraclePort"
                        AlarmDB.OraclePort = Value
                    Case "OracleUseTNSNamesFile"
                        AlarmDB.OracleUseTNSNamesFile = Value
                    Case "OracleTNSNamesFolder"
                        AlarmDB.OracleTNSNamesFolder = Value
                    Case "mySQLPort"
                        AlarmDB.mySQLPort = Value
                    Case "MariaDBPort"
                        AlarmDB.MariaDBPort = Value
                    Case "InfluxDBPort"
                        AlarmDB.InfluxDBPort = Value
                    Case "InfluxDBVersion"
                        ' Only "V1" and "V2" set the version. Other text is ignored, and a Nothing
                        ' value throws on ToString and is logged by the inner handler.
                        Select Case Value.ToString()
                            Case "V1"
                                AlarmDB.InfluxDBVersion = OPCAutoClass.ClassOASProperties.VersionTypes.V1
                            Case "V2"
                                AlarmDB.InfluxDBVersion = OPCAutoClass.ClassOASProperties.VersionTypes.V2
                        End Select
                    Case "InfluxDBBucket"
                        AlarmDB.InfluxDBBucket = Value
                    Case "InfluxDBOrg"

                        AlarmDB.InfluxDBOrg = Value
                    Case "InfluxDBUrl"

                        AlarmDB.InfluxDBUrl = Value
                    Case "InfluxDBToken"

                        AlarmDB.InfluxDBToken = Value
                    Case "Url"

                        AlarmDB.Url = Value
                    Case "SecretKey"
                        AlarmDB.SecretKey = Value
                    Case "Cluster"
                        AlarmDB.Cluster = Value
                    Case "AccessKey"
                        AlarmDB.AccessKey = Value
                    Case "AmazonRegion"
                        AlarmDB.AmazonRegion = Value
                    Case "RedshiftPort"
                        AlarmDB.RedshiftPort = Value

                    Case Else
                        ' Returns early for names not in the list. Because only "Name" changes the
                        ' flag, the result here is False.
                        Return l_NewValue
                    End Select
            Catch ex As Exception
                ' Logging depends on m_LogErrors. The message names the parameter so a bad setting
                ' can be traced, and execution continues to the normal return.
                If m_LogErrors Then LogError("SetAlarmDB_Parameter_Value: ParameterType: " & ParameterType & "Exception: " & ex.Message)
            End Try
            ' If the "Name" assignment itself failed after the comparison, the flag may already be
            ' True and is returned as is.
            Return l_NewValue
        Catch ex As Exception
            ' The outer handler covers failures outside the parameter switch. It reports no change
            ' by returning False.
            If m_LogErrors Then LogError("ModuleCommon: SetAlarmDB_Parameter_Value: Main Exception: " & ex.Message)
            Return False
        End Try

    End Function

End Class
