' Saves this alarm-log configuration into a SerializationInfo under fixed key names, after a
' format version number. It also filters batches of incoming alarm records against the configured
' state, priority, group and type rules. Records that pass are packed into one object array that
' starts with a five-entry header, and that array is queued for the database writer, written to
' CSV, or both. Licensing gates the writing, and m_PrevNotLicensedAlarm carries the license state
' between calls so that a system alarm is raised only when that state changes. Property changes
' that involve tags re-register the matching event tags, whose IDs include m_Name.
Imports System.Runtime.Serialization

Partial Public Class ClassAlarmDB
Implements ISerializable

 ''' <summary>
 ''' Each setting goes under a fixed string key, so whatever reads this data back must use the same
 ''' names. Arrays are flattened into a count key followed by indexed keys. Any exception is logged
 ''' and swallowed, which leaves info holding only the keys added before the failure.
 ''' </summary>
 Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
     Try
         'Used to serialize the class.
         Dim Temp As Integer

         ' Temp is an Integer scratch variable, first for the format version and later for
         ' DBProvider, MySQLSSLMode and InfluxDBVersion, so those values are stored as Integers.
         Temp = 18
         info.AddValue("AlarmDBVersionNumber", Temp)
         '---------- General --------------------------------------
         info.AddValue("DBName", m_Name)

         'Network Nodes
         Dim iLoop As Integer
         ' The count is written before the elements, and element keys carry no padding: index 12
         ' becomes "NetworkNode12". m_NetworkNodes must not be Nothing, because GetLength would
         ' throw and every later key would be skipped.
         info.AddValue("NetworkNodeCount", m_NetworkNodes.GetLength(0))
         For iLoop = 0 To m_NetworkNodes.GetLength(0) - 1
             ' ToString("0") writes the loop index as plain digits, so keys run NetworkNode0,
             ' NetworkNode1 and onwards up to the count minus one.
             info.AddValue("NetworkNode" & iLoop.ToString("0"), m_NetworkNodes(iLoop))
         Next

         'Alarm Types To Log
         info.AddValue("IncludeActiveAlarm", m_IncludeActiveAlarm)
         info.AddValue("IncludeNotActiveAlarm", m_IncludeNotActiveAlarm)
         info.AddValue("IncludeActiveAckedAlarm", m_IncludeActiveAckedAlarm)
         info.AddValue("IncludeNotActiveAckedAlarm", m_IncludeNotActiveAckedAlarm)
         'Alarm Types Processing
         info.AddValue("IncludeSystemAlarm", m_IncludeSystemAlarm)
         info.AddValue("IncludeOPCAlarm", m_IncludeOPCAlarm)
         info.AddValue("IncludeTagClientAlarm", m_IncludeTagClientAlarm)
         info.AddValue("IncludeHighHighAlarm", m_IncludeHighHighAlarm)
         info.AddValue("IncludeHighAlarm", m_IncludeHighAlarm)
         info.AddValue("IncludeLowAlarm", m_IncludeLowAlarm)
         info.AddValue("IncludeLowLowAlarm", m_IncludeLowLowAlarm)
         info.AddValue("IncludeDigitalAlarm", m_IncludeDigitalAlarm)
         info.AddValue("IncludeROCAlarm", m_IncludeROCAlarm)

         'Priority
         info.AddValue("MinPriority", m_MinPriority)
         info.AddValue("MaxPriority", m_MaxPriority)

         'Alarm Groups
         info.AddValue("AlarmGroupCount", m_AlarmGroups.GetLength(0))
         For iLoop = 0 To m_AlarmGroups.GetLength(0) - 1
             info.AddValue("AlarmGroup" & iLoop.ToString("0"), m_AlarmGroups(iLoop))
         Next

         'Logging
         info.AddValue("LoggingActive", m_LoggingActive)
         info.AddValue("UseTagValueToActivateLogging", m_UseTagValueToActivateLogging)
         info.AddValue("TagForActivateLogging", m_TagForActivateLogging)
         info.AddValue("RemoveOldData", m_RemoveOldData)
         info.AddValue("RemoveOldDataDays", m_RemoveOldDataDays)

         'Location To Save Data
         info.AddValue("LogToCSV", m_LogToCSV)
         info.AddValue("AppendDateToCSVFileName", m_AppendDateToCSVFileName)
         info.AddValue("AppendHourToCSVFileName", m_AppendHourToCSVFileName)
         info.AddValue("AppendMinuteToCSVFileName", m_AppendMinuteToCSVFileName)
         info.AddValue("PathForCSVFileName", m_PathForCSVFileName)
         info.AddValue("UseTagValueToChangePathForCSVFileName", m_UseTagValueToChangePathForCSVFileName)
         info.AddValue("TagForPathForCSVFileName", m_TagForPathForCSVFileName)
         info.AddValue("CSVFileName", m_CSVFileName)
         info.AddValue("UseTagValueToChangeCSVFileName", m_UseTagValueToChangeCSVFileName)
         info.AddValue("TagForCSVFileName", m_TagForCSVFileName)
         info.AddValue("LogToDB", m_LogToDB)
         ' Assigning to the Integer scratch variable stores the provider setting as an Integer
         ' rather than in its own type.
         Temp = m_DBProvider
         info.AddValue("DBProvider", Temp)
         info.AddValue("DBServerName", m_DBServerName)
         info.AddValue("DatabaseName", m_DatabaseName)
         info.AddValue("TableName", m_TableName)
         info.AddValue("UseWinNTAuthentication", m_UseWinNTAuthentication)
         info.AddValue("DBUserName", m_DBUserName)

         ' The password is never stored as plain text. It is replaced by the output of
         ' ClassSecEncrypt.EncryptData before being added.
         Dim SecEncrypt As New ClassSecEncrypt("YOUR_ENCRYPTION_KEY")
         Dim EncryptedPassword As String = SecEncrypt.EncryptData(m_DBPassword)
         info.AddValue("DBPassword", EncryptedPassword)

         info.AddValue("UseTagValueForDBServerName", m_UseTagValueForDBServerName)
         info.AddValue("TagForDBServerName", m_TagForDBServerName)
         info.AddValue("UseTagValueForDatabaseName", m_UseTagValueForDatabaseName)
         info.AddValue("TagForDatabaseName", m_TagForDatabaseName)
         info.AddValue("UseTagValueForTableName", m_UseTagValueForTableName)
         info.AddValue("TagForTableName", m_TagForTableName)

         info.AddValue("IncludeTagEvents", m_IncludeTagEvents)
         info.AddValue("IncludeOperatorEvents", m_IncludeOperatorEvents)

         info.AddValue("LogOneRecordPerAlarm", m_LogOneRecordPerAlarm)

         'Ports
         info.AddValue("MongoDBPort", m_MongoDBPort)
         info.AddValue("CassandraPort", m_CassandraPort)
         info.AddValue("PostgreSQLPort", m_PostgreSQLPort)
         info.AddValue("SQLServerPort", m_SQLServerPort)
         info.AddValue("OraclePort", m_OraclePort)
         info.AddValue("mySQLPort", m_mySQLPort)
         info.AddValue("MariaDBPort", m_MariaDBPort)
         info.AddValue("InfluxDBPort", m_InfluxDBPort)

         'Connection Timeout
         info.AddValue("ConnectTimeout", m_ConnectTimeout)
         'Time Offset
         info.AddValue("WebHistoryTimeOffset", m_WebHistoryTimeOffset)
         'Times Stamp Resolution
         info.AddValue("DateTimeFieldHighRes", m_DateTimeFieldHighRes)
         'Oracle
         info.AddValue("OracleUseTNSNamesFile", m_OracleUseTNSNamesFile)
         info.AddValue("OracleTNSNamesFolder", m_OracleTNSNamesFolder)

         'Mongo DB SRV (Service Record) Connection
         info.AddValue("MongoDBSrv", m_MongoDBSrv)
         'Enable SSL
         info.AddValue("EnableSSL", m_EnableSSL)
         info.AddValue("SSLCertificate", m_SSLCertificate)
         info.AddValue("SSLKey", m_SSLKey)
         ' Like DBProvider, the SSL mode goes through the Integer scratch variable.
         Temp = m_MySQLSSLMode
         info.AddValue("MySQLSSLMode", Temp)
         info.AddValue("TrustServerCertificate", m_TrustServerCertificate)

         'InfluxDB
         Temp = m_InfluxDBVersion
         info.AddValue("InfluxDBVersion", Temp)
         info.AddValue("InfluxDBBucket", m_InfluxDBBucket)
         info.AddValue("InfluxDBOrg", m_InfluxDBOrg)
         info.AddValue("InfluxDBUrl", m_InfluxDBUrl)
         info.AddValue("InfluxDBToken", m_InfluxDBToken)

         info.AddValue("Url", m_Url)
         info.AddValue("SecretKey", m_SecretKey)
         info.AddValue("Cluster", m_Cluster)
         info.AddValue("AccessKey", m_AccessKey)
         info.AddValue("AmazonRegion", m_AmazonRegion)
         info.AddValue("RedshiftPort", m_RedshiftPort)

     Catch ex As Exception
         ' Serialization errors are logged only when OASLogs.m_LogErrors is set, and are not
         ' rethrown to the serializer.
         If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDB: GetObjectData: Main Exception: " & ex.Message)
     End Try
 End Sub

 ''' <summary>
 ''' A GUID is created only when DBConnInstanceGUID is empty, so repeated calls keep the first
 ''' identifier.
 ''' </summary>
 Private Sub Init()
     If DBConnInstanceGUID = "" Then
         DBConnInstanceGUID = Guid.NewGuid.ToString
     End If
 End Sub

 ''' <summary>
 ''' Takes one batch of alarm records from the node named by NetworkNodeAndRemotSCADAHost. Matching
 ''' records are appended to a single object array, which is then queued for the database, written
 ''' to CSV, or both.
 ''' </summary>
 Friend Sub ProcessValues(ByVal NetworkNodeAndRemotSCADAHost As String,
                          ByVal AlarmDataArray() As ClassAlarmLogData)
     Dim logVersion As Integer
     ' Not (A = False Or B = False) is the same as A And B, so batches are processed only while
     ' logging is active and the runtime is active.
     If Not (m_LoggingActive = False Or m_OPCSystemsRuntimeActive = False) Then
         Try
             ' Batches from nodes that are not keys of m_NetworkNodesAsRemoteSCADAHost are dropped
             ' before any filtering or timing.
             If Not m_NetworkNodesAsRemoteSCADAHost.ContainsKey(NetworkNodeAndRemotSCADAHost) Then
                 Exit Sub
             End If

             'Created a list of values to be logged
             Dim AlarmDBStartTimeTicks As Long = Stopwatch.GetTimestamp
             ' The first five entries are a header. Only index 4 is changed later, when it is set
             ' to the number of matched alarms; the other header values pass through unchanged.
             Dim TempList As New List(Of Object) From {2, 1, 0, 0, 0}
             Dim Temp As ClassAlarmLogData
             Dim TagValuesIndex As Integer = 0
             Dim AlarmGroupMatch As Boolean
             Dim AlarmTypeToLog As Boolean
             'Check if alarm matches our criteria
             For Each Temp In AlarmDataArray
                 AlarmTypeToLog = False
                 Try
                     ' And binds tighter than Or, so each line is one state combination plus its
                     ' flag. For example, Active True, Acked False and m_IncludeActiveAlarm True
                     ' pass. VB And and Or do not short-circuit, so every term is evaluated.
                     If Temp.Active And (Not Temp.Acked) And m_IncludeActiveAlarm Or
                         Temp.Active And Temp.Acked And m_IncludeActiveAckedAlarm Or
                         Not Temp.Active And Not Temp.Acked And m_IncludeNotActiveAlarm Or
                         Not Temp.Active And Temp.Acked And m_IncludeNotActiveAckedAlarm Then
                         '
                         'Check Priority
                         If Temp.Priority >= m_MinPriority And Temp.Priority <= m_MaxPriority Then
                             'Check Alarms Group Match
                             AlarmGroupMatch = False
                             ' An empty group collection means no group filter, so every group
                             ' matches.
                             If m_colAlarmGroups.Count < 1 Then
                                 AlarmGroupMatch = True
                             Else
                                 ' The collection is read under a lock on itself, so this lookup
                                 ' does not overlap with other code that locks the same object.
                                 SyncLock m_colAlarmGroups
                                     If m_colAlarmGroups.ContainsKey(Temp.Group) Then
                                         AlarmGroupMatch = True
                                     End If
                                 End SyncLock
                             End If


                             ' Continue For skips to the next alarm. AlarmTypeToLog is already
                             ' False, so nothing is appended.
                             If Not AlarmGroupMatch Then
                                 Continue For
                             End If


                             'Check Type
                             Select Case Temp.AlarmType
                                 ' Type names must match exactly, and a type not listed here
                                 ' leaves AlarmTypeToLog False. Tag and operator events are gated
                                 ' by m_IncludeTagEvents and m_IncludeOperatorEvents, not by the
                                 ' alarm-type flags.
                                 Case "System"
                                     If m_IncludeSystemAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "Tag Event"
                                     If m_IncludeTagEvents Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "Operator Event"
                                     If m_IncludeOperatorEvents Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "OPC"
                                     If m_IncludeOPCAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "Tag Client"
                                     If m_IncludeTagClientAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "High High"
                                     If m_IncludeHighHighAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "High"
                                     If m_IncludeHighAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "Low"
                                     If m_IncludeLowAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "Low Low"
                                     If m_IncludeLowLowAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "Digital"
                                     If m_IncludeDigitalAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                                 Case "ROC"
                                     If m_IncludeROCAlarm Then
                                         AlarmTypeToLog = True
                                     End If
                             End Select
                         End If
                     End If
                     ' Each matched alarm appends all of its AllValuesToLog entries, and
                     ' TagValuesIndex counts matched alarms, not values. For example, three alarms
                     ' with two passing give five header entries, then both alarms' values, and a
                     ' count of 2.
                     If AlarmTypeToLog Then
                         TempList.AddRange(Temp.AllValuesToLog)
                         TagValuesIndex += 1
                     End If
                 Catch ex As Exception
                     ' An exception here affects only the current alarm; the rest of the batch is
                     ' still filtered.
                     If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDB: ProcessValues: Alarm Exception: " & ex.Message)
                 End Try
             Next
             ' Filtering time is recorded for every processed batch, including batches where
             ' nothing matched.
             OASAlarmLog.AlarmLogFilterMs.Record(Stopwatch.GetElapsedTime(AlarmDBStartTimeTicks).TotalMilliseconds())

             ' If nothing matched, nothing is written and the license-state alarm is left
             ' untouched.
             If TagValuesIndex > 0 Then
                 OASAlarmLog.AlarmLogAlarmsFiltered.Add(CType(TagValuesIndex, Long))
                 ' The list is copied into an array sized exactly to its count, then index 4
                 ' receives the matched-alarm count.
                 Dim ListSizeAdjusted(TempList.Count - 1) As Object
                 TempList.CopyTo(ListSizeAdjusted, 0)
                 ListSizeAdjusted(4) = TagValuesIndex

                 ' While either license is present, data is written. If the previous batch found
                 ' no license, a "Licensed" system alarm is queued once first. It uses the same
                 ' alarm name as the not-licensed alarm, but different text and False instead of
                 ' True.
                 If OASLicense.AlarmNET_License Or OASLicense.WebAlarm_License Then
                     If m_PrevNotLicensedAlarm Then
                         Dim OPCSystemsAlarm As ClassAlarmToProcess
                         ' TimeStampIsUTC chooses whether the system alarm is stamped with UTC or
                         ' local time.
                         If TimeStampIsUTC Then
                             OPCSystemsAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Licensed", False, 0, DateTime.UtcNow, 0, False, False)
                         Else
                             OPCSystemsAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Licensed", False, 0, DateTime.Now, 0, False, False)
                         End If
                         ' The shared alarm queue is locked around Enqueue because it is used
                         ' outside this method.
                         SyncLock OASAlarms.AlarmsToProcessQueue
                             OASAlarms.AlarmsToProcessQueue.Enqueue(OPCSystemsAlarm)
                         End SyncLock
                         ' Clearing the flag means the next unlicensed batch will raise the
                         ' not-licensed alarm again.
                         m_PrevNotLicensedAlarm = False
                     End If
                     'Write to the database or the file
                     Try
                         If m_LogToDB Then
                             ' Until m_DBConnParametersSent is set, every batch raises
                             ' SendAllParameters and both change flags again before it is queued.
                             If Not m_DBConnParametersSent Then
                                 SendAllParameters = True
                                 AlarmDBConnParameterHasChanged_45 = True
                                 AlarmDBConnParameterHasChanged_Local = True
                             End If
                             ' WriteValuesQueue is locked during Enqueue. The database write
                             ' itself happens wherever the queue is drained, not in this method.
                             SyncLock WriteValuesQueue
                                 WriteValuesQueue.Enqueue(ListSizeAdjusted)
                             End SyncLock
                         End If
                         ' The CSV write runs on the calling thread, and uses the same array that
                         ' may already have been queued for the database.
                         If m_LogToCSV Then
                             m_CSVFile.WriteValues(m_Name,
                                                   m_PathForCSVFileName,
                                                   m_CSVFileName,
                                                   m_AppendDateToCSVFileName,
                                                   m_AppendHourToCSVFileName,
                                                   m_AppendMinuteToCSVFileName,
                                                   ListSizeAdjusted)
                         End If
                     Catch ex As Exception
                         ' Write errors are only logged. The batch is not retried here.
                         If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDB: ProcessValues: Write Exception: " & ex.Message)
                     End Try


                 Else
                     ' While unlicensed, batches are discarded. The not-licensed system alarm is
                     ' queued only on the first such batch, until a licensed batch clears
                     ' m_PrevNotLicensedAlarm.
                     If m_PrevNotLicensedAlarm = False Then
                         m_PrevNotLicensedAlarm = True
                         Dim OPCSystemsAlarm As ClassAlarmToProcess
                         If TimeStampIsUTC Then
                             OPCSystemsAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Not Licensed", True, 0, DateTime.UtcNow, 0, False, False)
                         Else
                             OPCSystemsAlarm = New ClassAlarmToProcess(m_Name & "_AlarmLogDB_NotLicensed", "System", "System", 0, m_Name & " " & OEMSettings.OEM_Short_Product_Name & " Alarm Not Licensed", True, 0, DateTime.Now, 0, False, False)
                         End If
                         SyncLock OASAlarms.AlarmsToProcessQueue
                             OASAlarms.AlarmsToProcessQueue.Enqueue(OPCSystemsAlarm)
                         End SyncLock

                     End If
                 End If
             End If
         Catch ex As Exception
             ' logVersion is included in the message along with the exception text.
             If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDB: ProcessValues: Main Exception: logVersion: " & logVersion.ToString & " Exception: " & ex.Message)
         End Try
     End If
 End Sub

 ''' <summary>
 ''' Property names that need no follow-up are listed with empty Case bodies, and unknown names do
 ''' nothing. Only tag-driven settings trigger re-registration of event tags.
 ''' </summary>
 Public Sub PropertyChanged(propertyName As String)
     Try
         Select Case propertyName
             ' Event-tag IDs embed m_Name, so a rename re-registers every tag-driven setting under
             ' the new name. RemoveEventTagsOfUnusedClassAlarmDBs is raised as well.
             Case "DBName"
                 RemoveEventTagsOfUnusedClassAlarmDBs = True
                 ProcessTagValueToActivateLogging()

                 ProcessTagValueToChangePathForCSVFileName()
                 ProcessTagTagValueToChangeCSVFileName()
                 ProcessTagValueForDBServerName()
                 ProcessTagValueForDatabaseName()
                 ProcessTagValueForTableName()

             Case "NetworkNodes"
             Case "IncludeActiveAlarm"
             Case "IncludeNotActiveAlarm"
             Case "IncludeActiveAckedAlarm"
             Case "IncludeNotActiveAckedAlarm"

             Case "IncludeSystemAlarm"
             Case "IncludeOPCAlarm"
             Case "IncludeTagClientAlarm"
             Case "IncludeHighHighAlarm"
             Case "IncludeHighAlarm"
             Case "IncludeLowAlarm"
             Case "IncludeLowLowAlarm"
             Case "IncludeDigitalAlarm"
             Case "IncludeROCAlarm"
             Case "IncludeTagEvents"
             Case "IncludeOperatorEvents"

             Case "MinPriority"
             Case "MaxPriority"
             Case "AlarmGroups"

             Case "LoggingActive"
             ' The enable flag and the tag name both lead to the same re-evaluation, which adds or
             ' removes the event tag depending on both values.
             Case "UseTagValueToActivateLogging"
                 ProcessTagValueToActivateLogging()

             Case "TagForActivateLogging"
                 ProcessTagValueToActivateLogging()

             Case "RemoveOldData"
             Case "RemoveOldDataDays"
             Case "WebHistoryTimeOffset"

             Case "LogToCSV"
             Case "AppendDateToCSVFileName"
             Case "AppendHourToCSVFileName"
             Case "AppendMinuteToCSVFileName"
             Case "PathForCSVFileName"
             Case "UseTagValueToChangePathForCSVFileName"
                 ProcessTagValueToChangePathForCSVFileName()

             Case "TagForPathForCSVFileName"
                 ProcessTagValueToChangePathForCSVFileName()


             Case "CSVFileName"
             Case "UseTagValueToChangeCSVFileName"
                 ProcessTagTagValueToChangeCSVFileName()
             Case "TagForCSVFileName"
                 ProcessTagTagValueToChangeCSVFileName()

             Case "UseTagValueForDBServerName"
                 ProcessTagValueForDBServerName()
             Case "TagForDBServerName"
                 ProcessTagValueForDBServerName()

             Case "UseTagValueForDatabaseName"
                 ProcessTagValueForDatabaseName()
             Case "TagForDatabaseName"
                 ProcessTagValueForDatabaseName()

             Case "UseTagValueForTableName"
                 ProcessTagValueForTableName()
             Case "TagForTableName"
                 ProcessTagValueForTableName()

         End Select
     Catch ex As Exception
         ' Exceptions from the re-registration calls are logged and swallowed, so the property
         ' change itself still stands.
         If OASLogs.m_LogErrors Then OASLogs.LogError("ClassAlarmDB: PropertyChanged: Main Exception: " & ex.Message)
     End Try
 End Sub

 ''' <summary>
 ''' The event tag is registered only when the feature is enabled and a tag name is set; otherwise
 ''' it is removed, even if it was never added. With m_Name "Log1", the ID is
 ''' "OPCSystemsClassAlarmDB_TagForActivateLog_Log1".
 ''' </summary>
 Private Sub ProcessTagValueToActivateLogging()
     If m_UseTagValueToActivateLogging And Not m_TagForActivateLogging = "" Then
         OASEventTags.AddEventTag("OPCSystemsClassAlarmDB_TagForActivateLog_" & m_Name, m_TagForActivateLogging)
         ' m_OPCSystemsClassAlarmDB_TagForActivateLog_Added records which of the two branches ran
         ' last.
         m_OPCSystemsClassAlarmDB_TagForActivateLog_Added = True
     Else
         OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForActivateLog_" & m_Name)
         m_OPCSystemsClassAlarmDB_TagForActivateLog_Added = False
     End If
 End Sub

End Class
