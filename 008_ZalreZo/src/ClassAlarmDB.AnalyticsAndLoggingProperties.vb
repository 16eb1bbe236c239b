Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Azure.Devices
Imports Azure.Messaging.EventHubs
Imports Microsoft.Azure.Data.SchemaRegistry.ApacheAvro
Imports Azure.Core
Imports Azure.Identity
Imports Avro.Generic
Imports Avro
Imports Avro.IO
Imports Confluent.SchemaRegistry
Imports Confluent.Kafka
Imports Confluent.SchemaRegistry.Serdes
Imports System.Numerics
Imports Confluent.SchemaRegistry.Encryption
Imports System.Threading.Channels
Imports System.Data.Common


Partial Public Class ClassAlarmDB

#Region "Alarm Analytics Read Actions"
    ' Alarm analytics client actions (bad actors / improvement trend), gated by HasAlarmAnalyticsReads().

    ' Pull the raw persisted fields for a window and rank the worst producers of alarms (badActors).
    ' Returns status/message on any failure path so the web client is guaranteed a response.
    Friend Function BadActors(fromTime As Date, toTime As Date, group As String, cap As Integer, topN As Integer) As Object
        Dim truncated As Boolean
        Try
            ' The guards return a status before any database access, in this order: DB logging
            ' off, tag-driven names, provider without analytics reads, then missing table.
            If Not m_LogToDB Then Return New With {.status = "inactive", .message = "Log to Database is not enabled for this alarm logging group."}
            ' When a tag supplies the table or database name at runtime, the saved names may not
            ' be where rows were written, so no read is attempted.
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName Then
                Return New With {.status = "unsupported", .message = "This group’s table/database name comes from a tag at runtime, so its rows can’t be read from the saved configuration."}
            End If
            ' The provider name is put in the message so the client can show which backend lacks
            ' analytics reads.
            If Not HasAlarmAnalyticsReads() Then Return New With {.status = "unsupported", .message = "Alarm analytics isn't available for " & m_DBProvider.ToString() & "."}
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this alarm logging group."}

            ' An out-of-range cap is reset to 200000 rather than clamped. For example, 0 becomes
            ' 200000, and so does 600000.
            If cap <= 0 OrElse cap > 500000 Then cap = 200000

            Dim rowsList As List(Of Dictionary(Of String, Object))
            If ReadsThroughHistoryReader() Then
                ' Route through the unified History Reader, capped at `cap` records.
                rowsList = ReadAnalyticsSampleThroughHistoryReader(fromTime, toTime, group, cap, truncated, Nothing)
            Else
                ' These are the columns BadActors ranks on. A table lacking any of them fails the
                ' read and lands in the Catch below.
                Dim analyticsFieldList() As String = {"AlarmID", "AlarmType", "AlarmGroup", "Priority", "AlarmDateTime", "ClearedDateTime", "Active", "Acked"}
                rowsList = DBConnectionTester.ReadColumns(m_DBProvider, m_DBServerName, m_DatabaseName, ResolveDBPort(), m_DBUserName, m_DBPassword,
                                                          m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName, analyticsFieldList,
                                                          fromTime, toTime, group, cap, "")
                ' The capped flag is inferred from the count alone. A window holding exactly cap
                ' rows is also reported as capped.
                truncated = (rowsList.Count >= cap)
            End If
            ' truncated is passed through so the ranking can mark a capped sample.
            Dim result As Object = AlarmAnalyticsBadActors.Compute(rowsList, fromTime, toTime, topN, truncated)
            Return New With {.status = "ok", .capped = truncated, .badActors = result}
        Catch ex As Exception
            ' Every failure still returns a status object carrying the exception message, so the
            ' caller always gets a response.
            Return New With {.status = "error", .message = ex.Message}
        End Try
    End Function

    ' Alarm Trend: compare the per-day onset rate of the window before splitAt (fromTime..splitAt)
    ' to the window after (splitAt..toTime) for one alarm. Reads the alarm's Active/Acked rows over
    ' the whole span (capped, mirroring BadActors), partitions onsets by AlarmDateTime < splitAt,
    ' and reports both window rates plus a coarse verdict.
    Friend Function AlarmTrend(alarmId As String, fromTime As Date, toTime As Date, splitAt As Date, cap As Integer) As Object
        Dim truncated As Boolean
        Try
            If Not m_LogToDB Then Return New With {.status = "inactive", .message = "Log to Database is not enabled for this alarm logging group."}
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName Then
                Return New With {.status = "unsupported", .message = "This group’s table/database name comes from a tag at runtime, so its rows can’t be read from the saved configuration."}
            End If
            If Not HasAlarmAnalyticsReads() Then Return New With {.status = "unsupported", .message = "Alarm analytics isn't available for " & m_DBProvider.ToString() & "."}
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this alarm logging group."}
            ' The reads below filter on this id, so an empty id is rejected before any query.
            If String.IsNullOrWhiteSpace(alarmId) Then Return New With {.status = "error", .message = "No alarm specified."}
            If cap <= 0 OrElse cap > 500000 Then cap = 200000

            Dim rowsList As List(Of Dictionary(Of String, Object))
            If ReadsThroughHistoryReader() Then
                ' Bound the read to the one alarm through the unified History Reader
                ' (capacity-capped at `cap`), like the column read below.
                rowsList = ReadAnalyticsSampleThroughHistoryReader(fromTime, toTime, "", cap, truncated, alarmId)
            Else
                ' Only the fields the onset partition reads are requested.
                Dim trendFields() As String = {"AlarmDateTime", "Active", "Acked"}
                rowsList = DBConnectionTester.ReadColumns(m_DBProvider, m_DBServerName, m_DatabaseName, ResolveDBPort(), m_DBUserName, m_DBPassword,
                                                          m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName, trendFields,
                                                          fromTime, toTime, "", cap, alarmId)
                truncated = (rowsList.Count >= cap)
            End If

            ' Partition onsets (Active and not Acked) by when each started (AlarmDateTime < splitAt = before).
            Dim beforeCount = 0, afterCount = 0
            For Each row In rowsList
                Dim active = If(row.ContainsKey("Active"), row("Active"), Nothing)
                Dim acked = If(row.ContainsKey("Acked"), row("Acked"), Nothing)
                ' A row counts as an onset only when Active is a real Boolean True and Acked is
                ' not a Boolean True. Rows whose Active comes back as a number or DBNull are
                ' skipped, and an Acked that is not a Boolean counts as not acked.
                If TypeOf active Is Boolean AndAlso CBool(active) AndAlso Not (TypeOf acked Is Boolean AndAlso CBool(acked)) Then
                    Dim eventStart = If(row.ContainsKey("AlarmDateTime"), row("AlarmDateTime"), Nothing)
                    If TypeOf eventStart Is Date Then
                        ' An onset exactly at splitAt goes to the after window. Rows with no Date
                        ' in AlarmDateTime are not counted on either side.
                        If CDate(eventStart) < splitAt Then beforeCount += 1 Else afterCount += 1
                    End If
                End If
            Next

            ' If splitAt falls outside fromTime..toTime, one side is clamped to 0 minutes rather
            ' than going negative, and that side's rate is 0.
            Dim beforeMinutes = Math.Max((splitAt - fromTime).TotalMinutes, 0.0)
            Dim afterMinutes = Math.Max((toTime - splitAt).TotalMinutes, 0.0)
            ' This is onsets per day, with minutes divided by 1440. For example, 30 onsets over
            ' 10080 minutes (7 days) gives about 4.3/day. A zero-length window gives a rate of 0.
            Dim beforeRate = If(beforeMinutes > 0, beforeCount / (beforeMinutes / 1440.0), 0.0)
            Dim afterRate = If(afterMinutes > 0, afterCount / (afterMinutes / 1440.0), 0.0)
            Dim verdict As String
            ' The too-soon test comes before the no-data test, so an after window shorter than an
            ' hour reports "tooSoon" even when the before window had no onsets.
            If afterMinutes < 60.0 Then
                verdict = "tooSoon"
            ElseIf beforeRate <= 0 Then
                verdict = "noData"
            Else
                ' beforeRate is above zero here, so the division is safe. For example, 10/day
                ' before and 4/day after gives 0.4, which is "improved"; 15/day after gives 1.5,
                ' which is "worse".
                Dim ratio = afterRate / beforeRate
                If ratio <= 0.5 Then
                    verdict = "improved"
                ElseIf ratio >= 1.5 Then
                    verdict = "worse"
                Else
                    verdict = "nochange"
                End If
            End If

            ' splitAt is echoed in 24-hour form. Minutes and per-day rates are rounded to one
            ' decimal, and onset counts are exact.
            Return New With {.status = "ok", .capped = truncated, .alarmId = alarmId,
                             .splitAt = splitAt.ToString("yyyy-MM-dd HH:mm:ss"), .verdict = verdict,
                             .before = New With {.onsets = beforeCount, .minutes = Math.Round(beforeMinutes, 1), .perDay = Math.Round(beforeRate, 1)},
                             .after = New With {.onsets = afterCount, .minutes = Math.Round(afterMinutes, 1), .perDay = Math.Round(afterRate, 1)}}
        Catch ex As Exception
            ' As in BadActors, any failure in reading or computing comes back as status "error"
            ' with the exception message.
            Return New With {.status = "error", .message = ex.Message}
        End Try
    End Function
#End Region ' Alarm Analytics Read Actions

#Region "Config Review"
    ' Per-group consistency checks surfaced in the "Config Review" tab, fed with the
    ' group's saved settings by name.
    Friend Function GetConfigReviewIssues() As List(Of String())
        ' The validator pulls each saved setting by name through this lookup. Booleans are passed
        ' as "True"/"False" and numbers through ToString.
        Return ZalreZo.ConfigValidators.ValidateDBLoggingProps(
            Function(k As String) As String
                Select Case k
                    Case "LogToDB"
                        Return If(m_LogToDB, "True", "False")
                    Case "LogToCSV"
                        Return If(m_LogToCSV, "True", "False")
                    Case "DBProvider"
                        Return m_DBProvider.ToString()
                    Case "DBServerName"
                        Return m_DBServerName
                    Case "DatabaseName"
                        Return m_DatabaseName
                    Case "TableName"
                        Return m_TableName
                    Case "CSVFileName"
                        Return m_CSVFileName
                    Case "UseWinNTAuthentication"
                        Return If(m_UseWinNTAuthentication, "True", "False")
                    Case "DBUserName"
                        Return m_DBUserName
                    Case "UseTagValueToChangeCSVFileName"
                        Return If(m_UseTagValueToChangeCSVFileName, "True", "False")
                    Case "InfluxDBVersion"
                        Return m_InfluxDBVersion.ToString()
                    Case "InfluxDBUrl"
                        Return m_InfluxDBUrl
                    Case "InfluxDBBucket"
                        Return m_InfluxDBBucket
                    Case "InfluxDBOrg"
                        Return m_InfluxDBOrg
                    Case "InfluxDBToken"
                        Return m_InfluxDBToken
                    Case "Cluster"
                        Return m_Cluster
                    Case "AccessKey"
                        Return m_AccessKey
                    Case "SecretKey"
                        ' Only whether a secret key is present is exposed. Empty stays empty so
                        ' the validator can still tell it is unset.
                        Return If(m_SecretKey = "", "", "***")
                    Case "RedshiftPort"
                        Return m_RedshiftPort.ToString()
                    Case "Url"
                        Return m_Url
                    Case "OracleUseTNSNamesFile"
                        Return If(m_OracleUseTNSNamesFile, "True", "False")
                    Case "OracleTNSNamesFolder"
                        Return m_OracleTNSNamesFolder
                    Case "SQLServerPort"
                        Return m_SQLServerPort.ToString()
                    Case "OraclePort"
                        Return m_OraclePort.ToString()
                    Case "mySQLPort"
                        Return m_mySQLPort.ToString()
                    Case "MariaDBPort"
                        Return m_MariaDBPort.ToString()
                    Case "PostgreSQLPort"
                        Return m_PostgreSQLPort.ToString()
                    Case "CassandraPort"
                        Return m_CassandraPort.ToString()
                    Case "MongoDBPort"
                        Return m_MongoDBPort.ToString()
                    Case "InfluxDBPort"
                        Return m_InfluxDBPort.ToString()
                    ' Any key not listed reads as "", so a key spelled differently from the
                    ' validator's name looks unset rather than failing.
                    Case Else
                        Return ""
                End Select
            End Function)
    End Function
#End Region ' Config Review

#Region "RemoveOldData Property"
    Public Property RemoveOldData As Boolean
        Get
            Return m_RemoveOldData
        End Get
        Set(value As Boolean)
            ' The value is always stored and the UI always notified. The resend and reconnect
            ' flags are raised only when the value actually differs, so re-setting the same value
            ' costs nothing.
            Dim paramChanged As Boolean = False
            If m_RemoveOldData <> value Then
                paramChanged = True
            End If
            m_RemoveOldData = value
            PropertyChanged("RemoveOldData")
            If paramChanged Then
                SendAllParameters = True ' this will ensure that all parameters for this object will be sent
                ' VB's And binds tighter than Or, so Oracle is paired only with the 4.5-routines
                ' flag and every other provider stands alone. A provider in neither list raises
                ' neither flag, though SendAllParameters is still set.
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' RemoveOldData Property
#Region "RemoveOldDataDays Property"
    Public Property RemoveOldDataDays As Integer
        Get
            Return m_RemoveOldDataDays
        End Get
        Set(value As Integer)
            ' The clamp runs before the compare, so any value below 1 is stored as 1. Setting 0
            ' while the value is already 1 is therefore not a change.
            If value < 1 Then value = 1
            Dim paramChanged As Boolean = False
            If m_RemoveOldDataDays <> value Then
                paramChanged = True
            End If
            m_RemoveOldDataDays = value
            PropertyChanged("RemoveOldDataDays")
            If paramChanged Then
                SendAllParameters = True ' this will ensure that all parameters for this object will be sent
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' RemoveOldDataDays Property
    ''' <summary>
    ''' WebHistoryTimeOffset
    ''' </summary>
    Public Property WebHistoryTimeOffset As Integer
        Get
            Return m_WebHistoryTimeOffset
        End Get
        Set(value As Integer)
            ' no changing of various config parameters
            m_WebHistoryTimeOffset = value ' value is in hours
        End Set
    End Property
#Region "LogToCSV Property"
    Public Property LogToCSV As Boolean
        Get
            Return m_LogToCSV
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_LogToCSV = value ' Boolean value is not being modified in Property Set
            PropertyChanged("LogToCSV") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' LogToCSV Property
#Region "AppendDateToCSVFileName Property"
    Public Property AppendDateToCSVFileName As Boolean
        Get
            Return m_AppendDateToCSVFileName
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_AppendDateToCSVFileName = value ' Boolean value is not being modified in Property Set
            PropertyChanged("AppendDateToCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' AppendDateToCSVFileName Property
#Region "AppendHourToCSVFileName Property"
    Public Property AppendHourToCSVFileName As Boolean
        Get
            Return m_AppendHourToCSVFileName
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_AppendHourToCSVFileName = value ' Boolean value is not being modified in Property Set
            PropertyChanged("AppendHourToCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' AppendHourToCSVFileName Property
#Region "AppendMinuteToCSVFileName Property"
    Public Property AppendMinuteToCSVFileName As Boolean
        Get
            Return m_AppendMinuteToCSVFileName
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_AppendMinuteToCSVFileName = value ' Boolean value is not being modified in Property Set
            PropertyChanged("AppendMinuteToCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' AppendMinuteToCSVFileName Property
#Region "PathForCSVFileName Property"
    Public Property PathForCSVFileName As String
        Get
            Return m_PathForCSVFileName
        End Get
        Set(value As String)
            ' going to GUI via PropertyChanged
            m_PathForCSVFileName = value
            PropertyChanged("PathForCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' PathForCSVFileName Property
#Region "UseTagValueToChangePathForCSVFileName Property"
    Public Property UseTagValueToChangePathForCSVFileName As Boolean
        Get
            Return m_UseTagValueToChangePathForCSVFileName
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_UseTagValueToChangePathForCSVFileName = value ' Boolean value is not being modified in Property Set
            PropertyChanged("UseTagValueToChangePathForCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' UseTagValueToChangePathForCSVFileName Property
#Region "TagForPathForCSVFileName Property"
    Public Property TagForPathForCSVFileName As String
        Get
            Return m_TagForPathForCSVFileName
        End Get
        Set(value As String)
            ' going to GUI via PropertyChanged
            m_TagForPathForCSVFileName = value
            PropertyChanged("TagForPathForCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' TagForPathForCSVFileName Property
#Region "CSVFileName Property"
    Public Property CSVFileName As String
        Get
            Return m_CSVFileName
        End Get
        Set(value As String)
            ' going to GUI via PropertyChanged
            m_CSVFileName = value
            PropertyChanged("CSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' CSVFileName Property
#Region "UseTagValueToChangeCSVFileName Property"
    Public Property UseTagValueToChangeCSVFileName As Boolean
        Get
            Return m_UseTagValueToChangeCSVFileName
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_UseTagValueToChangeCSVFileName = value ' Boolean value is not being modified in Property Set
            PropertyChanged("UseTagValueToChangeCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' UseTagValueToChangeCSVFileName Property
#Region "TagForCSVFileName Property"
    Public Property TagForCSVFileName As String
        Get
            Return m_TagForCSVFileName
        End Get
        Set(value As String)
            ' going to GUI via PropertyChanged
            m_TagForCSVFileName = value
            PropertyChanged("TagForCSVFileName") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' TagForCSVFileName Property
#Region "LogToDB Property"
    Public Property LogToDB As Boolean
        Get
            Return m_LogToDB
        End Get
        Set(value As Boolean)
            ' going to GUI via PropertyChanged
            m_LogToDB = value ' Boolean value is not being modified in Property Set
            ' Turning DB logging on or off only notifies the UI here. The analytics reads above
            ' check m_LogToDB directly.
            PropertyChanged("LogToDB") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' LogToDB Property

#Region "LogOneRecordPerAlarm Property"
    Public Property LogOneRecordPerAlarm As Boolean
        Get
            Return m_LogOneRecordPerAlarm
        End Get
        Set(value As Boolean)
            Dim paramChanged As Boolean = False
            If m_LogOneRecordPerAlarm <> value Then
                paramChanged = True
            End If
            ' This setter raises no PropertyChanged; it only stores the value and sets the resend
            ' and connection flags.
            m_LogOneRecordPerAlarm = value
            If paramChanged Then
                SendAllParameters = True
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True _
                    Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB _
                    Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' LogOneRecordPerAlarm Property

#Region "MongoDBSrv Property"
    Public Property MongoDBSrv As Boolean
        Get
            Return m_MongoDBSrv
        End Get
        Set(value As Boolean)
            Dim paramChanged As Boolean = False
            If m_MongoDBSrv <> value Then
                ' The value is always stored, but a change only flags a reconnect while the
                ' provider is MongoDB. Switching to MongoDB later does not re-flag it by itself.
                If m_DBProvider = DBProviderTypes.MongoDB Then
                    paramChanged = True
                End If
            End If
            m_MongoDBSrv = value
            If paramChanged Then
                SendAllParameters = True
                AlarmDBConnParameterHasChanged_45 = True
            End If
        End Set
    End Property
#End Region

#Region "EnableSSL PostgreSQL"
    Public Property EnableSSL As Boolean
        Get
            Return m_EnableSSL
        End Get
        Set(value As Boolean)
            Dim paramChanged As Boolean = False
            If m_EnableSSL <> value Then
                ' This only flags a reconnect while the provider is PostgreSQL. PostgreSQL is in
                ' the 4.5 list, so the _45 flag is the one set.
                If m_DBProvider = DBProviderTypes.PostgreSQL Then
                    paramChanged = True
                End If
            End If
            m_EnableSSL = value
            If paramChanged Then
                SendAllParameters = True
                AlarmDBConnParameterHasChanged_45 = True
            End If
        End Set
    End Property
#End Region

#Region "SSLCertificate PostgreSQL"
    Public Property SSLCertificate As String
        Get
            Return m_SSLCertificate
        End Get
        Set(value As String)
            Dim paramChanged As Boolean = False
            ' VB string <> treats Nothing and "" as equal, so going from Nothing to "" is not seen
            ' as a change.
            If m_SSLCertificate <> value Then
                If m_DBProvider = DBProviderTypes.PostgreSQL Then
                    paramChanged = True
                End If
            End If
            m_SSLCertificate = value
            If paramChanged Then
                SendAllParameters = True
                AlarmDBConnParameterHasChanged_45 = True
            End If
        End Set
    End Property
#End Region

#Region "SSLKey PostgreSQL"
    Public Property SSLKey As String
        Get
            Return m_SSLKey
        End Get
        Set(value As String)
            Dim paramChanged As Boolean = False
            If m_SSLKey <> value Then
                If m_DBProvider = DBProviderTypes.PostgreSQL Then
                    paramChanged = True
                End If
            End If
            m_SSLKey = value
            If paramChanged Then
                SendAllParameters = True
                AlarmDBConnParameterHasChanged_45 = True
            End If
        End Set
    End Property
#End Region

#Region "DateTimeFieldHighRes"
    Public Property DateTimeFieldHighRes As Boolean
        Get
            Return m_DateTimeFieldHighRes
        End Get
        Set(value As Boolean)
            Dim paramChanged As Boolean = False
            If m_DateTimeFieldHighRes <> value Then
                paramChanged = True
            End If
            m_DateTimeFieldHighRes = value
            If paramChanged Then
                SendAllParameters = True ' this will ensure that all parameters for this object will be sent
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True _
                    Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB _
                    Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' DateTimeFieldHighRes Resolution
#Region "DBProvider Property"
    Public Property DBProvider As DBProviderTypes
        Get
            Return m_DBProvider
        End Get
        Set(value As DBProviderTypes)
            ' going to GUI via PropertyChanged
            m_DBProvider = value
            ' causes parent control to change to Relational or InfluxDB UI
            PropertyChanged("DBProvider") ' this tells the UI config pages to update
        End Set
    End Property
#End Region ' DBProvider Property
#Region "DBServerName Property"
    Public Property DBServerName As String
        Get
            Return m_DBServerName
        End Get
        Set(value As String)
            Dim paramChanged As Boolean = False
            If m_DBServerName <> value Then
                paramChanged = True
            End If
            m_DBServerName = value
            ' The UI is notified on every set, while the resend and reconnect flags follow only a
            ' real change.
            PropertyChanged("DBServerName") ' this tells the UI config pages to update
            If paramChanged Then
                SendAllParameters = True ' this will ensure that all parameters for this object will be sent
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True _
                    Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB _
                    Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' DBServerName Property
#Region "DatabaseName Property"
    Public Property DatabaseName As String
        Get
            Return m_DatabaseName
        End Get
        Set(value As String)
            Dim paramChanged As Boolean = False
            If m_DatabaseName <> value Then
                paramChanged = True
            End If
            m_DatabaseName = value
            PropertyChanged("DatabaseName") ' this tells the UI config pages to update
            If paramChanged Then
                SendAllParameters = True ' this will ensure that all parameters for this object will be sent
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True _
                    Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB _
                    Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' DatabaseName Property
#Region "TableName Property"
    Public Property TableName As String
        Get
            Return m_TableName
        End Get
        Set(value As String)
            Dim paramChanged As Boolean = False
            If m_TableName <> value Then
                paramChanged = True
            End If
            m_TableName = value
            PropertyChanged("TableName") ' this tells the UI config pages to update
            If paramChanged Then
                SendAllParameters = True ' this will ensure that all parameters for this object will be sent
                If m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = True _
                    Or m_DBProvider = DBProviderTypes.MongoDB Or m_DBProvider = DBProviderTypes.Cassandra Or m_DBProvider = DBProviderTypes.PostgreSQL Or m_DBProvider = DBProviderTypes.MariaDB _
                    Or m_DBProvider = DBProviderTypes.SQLite Or m_DBProvider = DBProviderTypes.InfluxDB Or m_DBProvider = DBProviderTypes.Firebase Or m_DBProvider = DBProviderTypes.Redshift Then ' 4.5 Oracle and others
                    AlarmDBConnParameterHasChanged_45 = True
                ElseIf m_DBProvider = DBProviderTypes.Oracle And FENREVELAlarmLog.UseOracle45Routines_AlarmDB = False Or m_DBProvider = DBProviderTypes.mySQL Or m_DBProvider = DBProviderTypes.SQLServer Or m_DBProvider = DBProviderTypes.SQLServerDesktop_MDSE Then
                    AlarmDBConnParameterHasChanged_Local = True ' local version for sqlserver, mysql, and previous 4x Oracle versions
                End If
            End If
        End Set
    End Property
#End Region ' TableName Property
End Class
