Imports System.Globalization
Imports System.Reflection
Imports System.Threading

Namespace oBIXServer

    ''' <summary>
    ''' The server's view of the engine: security, tag reads and writes,
    ''' alarms, alarm and history logs, watches, configuration, identity,
    ''' clocks and logging.
    ''' </summary>
    Friend Class ObixServerEngine

#Region "Settings block"
        ''' <summary>
        ''' The one shared instance is created when the type is first used.
        ''' </summary>
        Private Shared _Live As New ObixServerEngine
#End Region

        Private _AlarmSubscriptions As New ObixServerAlarmSubscriptions

        Private _Watches As New ObixServerWatches
        Private _Downloads As New ObixServerDownloads
        Private m_WatchSerial As Long
#Region "Properties"
        Friend Shared ReadOnly Property Live As ObixServerEngine
            Get
                Return _Live
            End Get
        End Property

        ''' <summary>
        ''' The names of the groups directly under a group.
        ''' </summary>
        ''' <param name="user">The user whose security decides which groups are visible.</param>
        ''' <param name="groupRef">The group to list, as a full dotted reference,
        ''' or "" for the root.</param>
        ''' <returns>The names directly under the group.</returns>
        Friend Overridable Function GroupNames(user As ObixServerUser, groupRef As String) As IReadOnlyList(Of String)
            ArgumentNullException.ThrowIfNull(user)
            ' A missing group reference becomes "", which lists the root.
            Return FromEngine(OASTagGroups.SecureGetGroupNames(user.Name, user.CryptPassword, If(groupRef, ""), False, False), "Success")
        End Function

        ''' <summary>
        ''' The names of the tags directly in a group.
        ''' </summary>
        ''' <param name="user">The user whose security decides which tags are visible.</param>
        ''' <param name="groupRef">The group to list, as a full dotted reference.</param>
        ''' <returns>The names of the tags directly in the group, the read's
        ''' "Success" header stripped.</returns>
        Friend Overridable Function TagNames(user As ObixServerUser, groupRef As String) As IReadOnlyList(Of String)
            ArgumentNullException.ThrowIfNull(user)
            Return FromEngine(OASTags.SecureGetTagNames(user.Name, user.CryptPassword, If(groupRef, ""), False, False, False), "Success")
        End Function

        ''' <summary>
        ''' The columns a group's listing shows for its points, read in one
        ''' call for every point.
        ''' </summary>
        ''' <param name="user">The user whose security decides which tags are visible.</param>
        ''' <param name="fullNames">The full dotted references of the points.</param>
        ''' <returns>The columns of those points keyed by full name, empty for
        ''' no points.</returns>
        Friend Overridable Function TagInfo(user As ObixServerUser, fullNames As IReadOnlyList(Of String)) As IReadOnlyDictionary(Of String, ObixServerTagInfo)
            ArgumentNullException.ThrowIfNull(user)
            ' No names, or Nothing, returns the shared empty set without an engine call.
            If fullNames Is Nothing OrElse fullNames.Count = 0 Then Return ObixServerTagInfo.None
            ' The names are copied into an array because the engine call takes a String array.
            Dim names(fullNames.Count - 1) As String
            For index = 0 To fullNames.Count - 1
                names(index) = fullNames(index)
            Next
            Return ObixServerTagInfo.FromEngine(TryCast(OASTags.SecureGetTagProperties(user.Name, user.CryptPassword, {}, ObixServerTagInfo.Columns, names, True, False, False), Object()))
        End Function

        ''' <summary>
        ''' The columns one point reads to fill its page.
        ''' </summary>
        ''' <param name="user">The user whose security decides which tags are visible.</param>
        ''' <param name="fullName">The full dotted reference of the point.</param>
        ''' <returns>The point's columns.</returns>
        Friend Overridable Function PointInfo(user As ObixServerUser, fullName As String) As ObixServerPointInfo
            ArgumentNullException.ThrowIfNull(user)
            Return ObixServerPointInfo.FromEngine(TryCast(OASTags.SecureGetTagProperties(user.Name, user.CryptPassword, {}, ObixServerPointInfo.Columns, {fullName}, True, False, False), Object()), fullName)
        End Function

        ''' <summary>
        ''' The columns of several points, read in one call rather than one
        ''' call per point.
        ''' </summary>
        ''' <param name="user">The user whose security decides which tags are visible.</param>
        ''' <param name="fullNames">The full dotted references of the points.</param>
        ''' <returns>The columns of those points keyed by full name, empty for
        ''' no names.</returns>
        Friend Overridable Function PointInfos(user As ObixServerUser, fullNames As IReadOnlyList(Of String)) As IReadOnlyDictionary(Of String, ObixServerPointInfo)
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(fullNames)
            ' Empty input returns an empty ordinal dictionary without an engine call. Nothing
            ' throws, unlike in TagInfo.
            If fullNames.Count = 0 Then Return New Dictionary(Of String, ObixServerPointInfo)(StringComparer.Ordinal)
            Return ObixServerPointInfo.AllFromEngine(TryCast(OASTags.SecureGetTagProperties(user.Name, user.CryptPassword, {}, ObixServerPointInfo.Columns, fullNames.ToArray(), True, False, False), Object()))
        End Function

        Friend Overridable Function Read(user As ObixServerUser, names As IReadOnlyList(Of String)) As IReadOnlyList(Of ObixServerReading)
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(names)
            ' The count is passed so that the readings line up one for one with the names asked
            ' for.
            Return ObixServerReading.FromEngine(OASTags.SyncReadTags(user.Name, user.CryptPassword, names.ToArray(), True, False), names.Count, TimeStampIsUTC, TimeZone)
        End Function

        Friend Overridable Function Readable(user As ObixServerUser, fullNames As IReadOnlyList(Of String)) As IReadOnlyList(Of Boolean)
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(fullNames)

            Dim parameterNames(fullNames.Count - 1) As String
            For index = 0 To fullNames.Count - 1
                ' Read permission is checked on each tag's ".Value" parameter, as Writable does
                ' for writes.
                parameterNames(index) = fullNames(index) & ".Value"
            Next

            Dim parameterTagData As ClassClientTagDataSource() = Nothing
            Dim serverRoundtrip As Boolean
            ' A non-empty entry in the returned array marks a readable parameter. If the array is
            ' shorter than the names, the rest stay False, and if it is Nothing every name is
            ' unreadable.
            Dim histories = OASSecurity.Securities.CheckReadTags(user.Name, user.CryptPassword, parameterNames, parameterTagData, "", False, False, serverRoundtrip)

            Dim readOK(fullNames.Count - 1) As Boolean
            If histories Is Nothing Then Return readOK

            For index = 0 To Math.Min(histories.Length, fullNames.Count) - 1
                readOK(index) = Not String.IsNullOrEmpty(histories(index))
            Next
            Return readOK
        End Function

        ''' <summary>
        ''' The write permission of tags, keyed by their full dotted references.
        ''' </summary>
        ''' <param name="user">The user the permission checks.</param>
        ''' <param name="fullNames">The full dotted references of the tags.</param>
        ''' <returns>For every tag in the same order whether the user may write
        ''' it, checked on the tag's ".Value" parameter.</returns>
        Friend Overridable Function Writable(user As ObixServerUser, fullNames As IReadOnlyList(Of String)) As IReadOnlyList(Of Boolean)
            ArgumentNullException.ThrowIfNull(fullNames)

            Dim parameterNames(fullNames.Count - 1) As String
            For index = 0 To fullNames.Count - 1
                parameterNames(index) = fullNames(index) & ".Value"
            Next
            Return WritableParameters(user, parameterNames)
        End Function

        Friend Overridable Function WritableParameters(user As ObixServerUser, parameterNames As IReadOnlyList(Of String)) As IReadOnlyList(Of Boolean)
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(parameterNames)

            Dim writeOK(parameterNames.Count - 1) As Boolean
            Dim securities = OASSecurity.Securities
            ' Without ready security, every entry stays False, so nothing is reported as writable.
            If securities Is Nothing OrElse Not securities.Ready() Then Return writeOK

            Dim baseChecks = securities.GetReadSecurity("", "")
            ' Writes count as open to everyone when the base security enables all, or when it
            ' neither disables all writes nor lists any disabled tag. In that case the user's own
            ' group is never looked up.
            Dim universallyWritable = baseChecks.EnableAll OrElse (Not baseChecks.WriteTagsDisableAll AndAlso baseChecks.WriteTagsDisableListCount() < 1)

            ' The group stays Nothing only when universallyWritable is true, and OrElse then skips
            ' the IsOKToWrite call.
            Dim group = If(universallyWritable, Nothing, securities.GetReadSecurity(user.Name, user.CryptPassword))
            For index = 0 To parameterNames.Count - 1
                writeOK(index) = universallyWritable OrElse group.IsOKToWrite(parameterNames(index))
            Next
            Return writeOK
        End Function

        Friend Overridable Function Write(user As ObixServerUser, names As IReadOnlyList(Of String), values As IReadOnlyList(Of Object)) As IReadOnlyList(Of Integer)
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(names)
            ArgumentNullException.ThrowIfNull(values)
            ' Names and values are paired by position, so the counts must match before anything is
            ' written.
            If names.Count <> values.Count Then Throw New ArgumentException("Each name needs one value.", "values")
            Return OASWriteTagValues.WriteTagsWithResults(user.Name, user.CryptPassword, names.ToArray(), values.ToArray(), True)
        End Function

        Friend Overridable Function DriverStatus(name As String) As String
            Try
                ' Any failure to get the status, including an unknown driver, gives "" rather than
                ' an error.
                Dim runtime = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(name)
                If runtime Is Nothing Then Return ""
                Return If(runtime.GetUIStatus(), "")
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Whether the user has a limit alarm on the point that is no longer
        ''' active but not yet acknowledged.
        ''' </summary>
        ''' <param name="user">The user whose alarms are read.</param>
        ''' <param name="fullName">The full dotted reference of the point.</param>
        ''' <returns>True when such an alarm exists; false otherwise or when
        ''' the alarms cannot be read.</returns>
        Friend Overridable Function UnackedCleared(user As ObixServerUser, fullName As String) As Boolean
            ArgumentNullException.ThrowIfNull(user)
            Try
                ' Only engine exceptions are treated as "no such alarm"; any other exception still
                ' reaches the caller.
                Return AlarmSubscriptions.AnyAlarm(Me, user, Function(alarm) Not alarm.Active AndAlso Not alarm.Acked AndAlso String.Equals(alarm.SourceTag, fullName, StringComparison.Ordinal) AndAlso LimitAlarmTypes.Contains(alarm.Type))
            Catch ex As ObixServerEngineException
                Return False
            End Try
        End Function

        ''' <summary>
        ''' These are the limit types found in AlarmTypes, and matching them is ordinal and
        ''' case-sensitive.
        ''' </summary>
        Private Shared ReadOnly LimitAlarmTypes As New HashSet(Of String)(New String() {"High High", "High", "Low", "Low Low", "Digital", "ROC"}, StringComparer.Ordinal)

        ''' <summary>
        ''' The alarms of the user's alarm subscription.
        ''' </summary>
        Friend Overridable Function Alarms(user As ObixServerUser) As IReadOnlyList(Of ObixServerAlarm)
            ArgumentNullException.ThrowIfNull(user)
            Return AlarmSubscriptions.Alarms(Me, user)
        End Function

        Friend ReadOnly Property AlarmSubscriptions As ObixServerAlarmSubscriptions
            Get
                Return _AlarmSubscriptions
            End Get
        End Property

        Private Shared _AlarmTypes As IReadOnlyList(Of String) = {"System", "OPC", "Tag Client", "High High", "High", "Low", "Low Low", "Digital", "ROC", "Tag Event", "Operator Event"}

        Friend Shared ReadOnly Property AlarmTypes As IReadOnlyList(Of String)
            Get
                Return _AlarmTypes
            End Get
        End Property

        ''' <summary>
        ''' Registers an engine alarm thread instance that gathers the user's
        ''' alarms of every alarm type.
        ''' </summary>
        ''' <param name="user">The user whose alarms are read.</param>
        ''' <param name="guid">The alarm thread instance.</param>
        Friend Overridable Sub AlarmSubscribe(user As ObixServerUser, guid As String)
            ArgumentNullException.ThrowIfNull(user)
            ' AlarmTypes is passed whole, so every type it lists is gathered for this thread
            ' instance.
            OASAlarms.SecureSyncRefreshAlarmDataWithUserAndFilter(user.Name, user.CryptPassword, guid, {}, Integer.MinValue, Integer.MaxValue, AlarmTypes.ToArray(), True, True, True, True, 6, False, False, True)
        End Sub

        Friend Overridable Function AlarmSubscribed(guid As String) As Boolean
            ' The check locks the same collection the engine keys its alarm threads on, so it
            ' reads a consistent view while threads are added or removed.
            SyncLock OASAlarms.m_colAlarmThreadInstanceGUIDs
                Return OASAlarms.m_colAlarmThreadInstanceGUIDs.ContainsKey(guid)
            End SyncLock
        End Function

        ''' <summary>
        ''' The alarm data gathered for an alarm thread instance.
        ''' </summary>
        ''' <param name="guid">The alarm thread instance.</param>
        Friend Overridable Function AlarmDrain(guid As String) As Object()
            Return TryCast(OASAlarms.SyncGetAlarmData(guid, False), Object())
        End Function

        Friend Overridable Sub AlarmUnsubscribe(guid As String)
            OASAlarms.RemoveAlarmBroadcasts("", guid)
        End Sub

        ''' <summary>
        ''' The tag an alarm keys on, as a full dotted reference.
        ''' </summary>
        ''' <param name="id">The engine's alarm identifier.</param>
        ''' <returns>The tag path of the alarm's source tag, or empty when the
        ''' alarm is gone or its tag has no name.</returns>
        Friend Overridable Function AlarmSourceOf(id As String) As String
            Try
                Dim alarm = OASAlarms.GetAlarm(id)
                If alarm Is Nothing Then Return ""
                Dim tagName = If(alarm.TagName, "")
                If tagName.Length = 0 Then Return ""
                ' A tag without a reference is at the root, so its name alone is its path.
                Return If(String.IsNullOrEmpty(alarm.TagReference), tagName, alarm.TagReference & "." & tagName)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' An alarm identifier without its trailing time stamp.
        ''' </summary>
        ''' <param name="id">The engine's alarm identifier.</param>
        ''' <returns>The identifier without its last eighteen characters, or
        ''' nothing when the id does not end in an underscore followed by
        ''' seventeen digits.</returns>
        Friend Shared Function WithoutTime(id As String) As String
            ' The id must end in an underscore and seventeen digits and have at least one
            ' character before them. For example, "Tank1_12345678901234567" gives "Tank1", while
            ' an id of exactly eighteen characters gives Nothing.
            If id Is Nothing OrElse id.Length <= 18 OrElse id(id.Length - 18) <> "_"c Then Return Nothing
            For index = id.Length - 18 + 1 To id.Length - 1
                If id(index) < "0"c OrElse id(index) > "9"c Then Return Nothing
            Next
            Return id.Substring(0, id.Length - 18)
        End Function

        Friend Overridable ReadOnly Property AlarmIdsCarryTime As Boolean
            Get
                ' Ids carry a trailing time stamp only while every realtime alarm is retained, and
                ' WithoutTime removes that stamp.
                Return RetainAllRealtimeAlarms
            End Get
        End Property

        ''' <summary>
        ''' How long the host waits for the engine's alarm thread to post its
        ''' first alarms.
        ''' </summary>
        Friend Overridable ReadOnly Property AlarmPrimeWait As TimeSpan
            Get
                Return TimeSpan.FromSeconds(5)
            End Get
        End Property

        Friend Overridable Sub AlarmPause(pause As TimeSpan)
            Thread.Sleep(pause)
        End Sub

#End Region

#Region "Alarm history"
        Friend Overridable Function MayAck(user As ObixServerUser, alarm As ObixServerAlarm) As Boolean
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(alarm)
            ' With all security enabled, every alarm may be acknowledged, even if the security
            ' object is not ready.
            If SecurityEnableAll Then Return True

            Dim securities = OASSecurity.Securities
            If securities Is Nothing OrElse Not securities.Ready() Then Return False

            Dim readSecurity = securities.GetSecurityGroupForUser(user.Name, user.CryptPassword, False)
            ' Acknowledging is allowed per alarm group and priority, and a user with no security
            ' group may acknowledge nothing.
            Return readSecurity IsNot Nothing AndAlso readSecurity.IsOKToAck(alarm.Group, alarm.Priority)
        End Function

        ''' <summary>
        ''' Acknowledges one alarm as the user.
        ''' </summary>
        ''' <param name="user">The user the acknowledge runs as.</param>
        ''' <param name="id">The engine's alarm identifier.</param>
        ''' <returns>Nothing on an engine success, else the engine's reason.</returns>
        Friend Overridable Function Ack(user As ObixServerUser, id As String) As String
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(id)
            Dim result = OASAlarms.SecureAckAlarmsWithUser(user.Name, user.CryptPassword, {id}, user.Name, False, False)
            ' Only "Success" in the first slot counts as acknowledged. Otherwise the second slot
            ' is the reason, or a fixed message when the engine returns fewer than two entries.
            If result IsNot Nothing AndAlso result.Length > 0 AndAlso result(0) = "Success" Then Return Nothing
            Return If(result IsNot Nothing AndAlso result.Length > 1, result(1), "The engine gave no result.")
        End Function

        ''' <summary>
        ''' How long the host waits after an acknowledge before rereading the
        ''' alarms.
        ''' </summary>
        Friend Overridable ReadOnly Property AckWait As TimeSpan
            Get
                Return TimeSpan.FromSeconds(2)
            End Get
        End Property

        Friend Overridable Function MayReadAlarmLogs(user As ObixServerUser) As Boolean
            ArgumentNullException.ThrowIfNull(user)
            Dim reason = ""
            Return OASUsers.ValidUserID(user.Name, user.CryptPassword, "GetAlarmLoggingParameter", reason, False)
        End Function

        ''' <summary>
        ''' The alarm-logging databases whose logged alarms can be read.
        ''' </summary>
        ''' <returns>The names of the alarm logs that log to a supported
        ''' database under a fixed table and database name.</returns>
        Friend Overridable Function AlarmLogNames() As IReadOnlyList(Of String)
            Dim dbs = OASAlarmLog.AlarmDBs
            If dbs Is Nothing Then Return Array.Empty(Of String)()

            Dim names As New List(Of String)
            For Each dbName In dbs.GetDBNames()
                Dim db As ClassAlarmDB
                Try
                    ' A name listed but no longer found when fetched is skipped rather than
                    ' failing the whole listing.
                    db = dbs.GetDB(dbName)
                Catch ex As System.Collections.Generic.KeyNotFoundException
                    Continue For
                End Try
                ' Logs whose table or database name comes from a tag value have no fixed location
                ' to read from, so they are skipped.
                If db Is Nothing OrElse Not db.LogToDB OrElse db.UseTagValueForTableName OrElse db.UseTagValueForDatabaseName Then Continue For
                If String.IsNullOrWhiteSpace(db.TableName) Then Continue For
                Select Case db.DBProvider
                    Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer, DBProviderTypes.Oracle, DBProviderTypes.mySQL, DBProviderTypes.PostgreSQL, DBProviderTypes.MariaDB, DBProviderTypes.SQLite
                    Case Else
                        Continue For
                End Select
                names.Add(dbName)
            Next

            Return names
        End Function

        ''' <summary>
        ''' The logged alarms of the named alarm log, filtered and limited by
        ''' the engine, that the user may read.
        ''' </summary>
        ''' <param name="user">The user the read is permitted as.</param>
        ''' <param name="name">The name of the alarm-logging database.</param>
        ''' <returns>The records.</returns>
        Friend Overridable Function AlarmHistory(user As ObixServerUser, name As String, start As DateTimeOffset?, [end] As DateTimeOffset?, group As String, minPriority As Integer?, maxPriority As Integer?, limit As Integer) As IReadOnlyList(Of ObixServerAlarm)
            ArgumentNullException.ThrowIfNull(user)
            ArgumentNullException.ThrowIfNull(name)
            Dim zone = TimeZone
            Dim utc = TimeStampIsUTC
            ' The last argument of BasisOf marks the bound as an end (True) or a start (False).
            Dim result = OASAlarmLog.SecureGetAlarmHistory(user.Name, user.CryptPassword, name, ObixServerAlarmLogs.BasisOf(start, utc, zone, False), ObixServerAlarmLogs.BasisOf([end], utc, zone, True), If(group, ""), minPriority, maxPriority, limit)
            Dim status = TryCast(MemberOf(result, "status"), String)
            ' Any status other than "ok" throws. This includes a missing status, which shows as
            ' "no status" in the message.
            If status <> "ok" Then Throw New ObixServerEngineException(If(TryCast(MemberOf(result, "message"), String), "The engine gave no result.") & " (" & If(status, "no status") & ")")

            Dim readSecurity As ClassSecurity = Nothing
            ' When all security is enabled, readSecurity stays Nothing and every row passes the
            ' filter below.
            If Not SecurityEnableAll Then
                Dim securities = OASSecurity.Securities
                ' Missing security or a missing user group returns no records rather than
                ' unfiltered ones.
                If securities Is Nothing Then Return Array.Empty(Of ObixServerAlarm)()
                readSecurity = securities.GetSecurityGroupForUser(user.Name, user.CryptPassword, False)
                If readSecurity Is Nothing Then Return Array.Empty(Of ObixServerAlarm)()
            End If

            Dim records As New List(Of ObixServerAlarm)
            Dim rows = TryCast(MemberOf(result, "rows"), IEnumerable(Of Dictionary(Of String, Object)))
            If rows Is Nothing Then Return records
            For Each reply In rows
                If reply Is Nothing Then Continue For
                Dim alarm = ObixServerAlarmLogs.RecordOf(reply, utc, zone)
                If readSecurity Is Nothing OrElse readSecurity.IsOKToReadAlarmHistory(alarm.Group, alarm.Priority) Then records.Add(alarm)
            Next
            Return records
        End Function

        ''' <summary>
        ''' Whether the user may read the history tag names.
        ''' </summary>
        ''' <param name="user">The user the check runs as.</param>
        Friend Overridable Function MayReadHistories(user As ObixServerUser) As Boolean
            ArgumentNullException.ThrowIfNull(user)
            Dim reason = ""
            Return OASUsers.ValidUserID(user.Name, user.CryptPassword, "GetHistoryTagNames", reason, False)
        End Function

        Friend Overridable Function HistoryLogs(user As ObixServerUser) As IReadOnlyList(Of ObixServerHistoryLog)
            ArgumentNullException.ThrowIfNull(user)

            Dim securities = OASSecurity.Securities
            If securities Is Nothing Then Return Array.Empty(Of ObixServerHistoryLog)()

            Dim logs As New List(Of ObixServerHistoryLog)
            For Each log In ServedDataLogs()
                Dim tags = HistoryTagsOf(log)
                If tags.Count = 0 Then Continue For

                Dim names = tags.Select(Function(pair) pair.Key).ToArray()
                Dim references = tags.Select(Function(pair) pair.Value).ToArray()
                Dim groupSelected(names.Length - 1) As Integer
                securities.CheckTrendHistoryTags(user.Name, user.CryptPassword, names, references, groupSelected)
                ' The check runs against references after the call, so a log the user may see no
                ' tags of is left out entirely.
                If references Is Nothing OrElse references.Length = 0 Then Continue For

                logs.Add(New ObixServerHistoryLog(log.Name, references))
            Next

            Return logs
        End Function

        ''' <summary>
        ''' The names of the served history logs that record a point and that
        ''' the user may read.
        ''' </summary>
        ''' <param name="user">The user the security decides for.</param>
        ''' <param name="tagPath">The full dotted reference of the point.</param>
        ''' <returns>The names of the logs, empty when the server is not
        ''' running or the user may not read histories.</returns>
        Friend Overridable Function HistoryLogsOf(user As ObixServerUser, tagPath As String) As IReadOnlyList(Of String)
            ArgumentNullException.ThrowIfNull(user)
            ' Nothing is listed while the server is stopped or for an empty path, and the
            ' histories are not read.
            If Not ObixServerHost.IsRunning OrElse String.IsNullOrEmpty(tagPath) Then Return Array.Empty(Of String)()
            If Not MayReadHistories(user) Then Return Array.Empty(Of String)()
            Return HistoryLogs(user).Where(Function(log) log.TagPaths.Contains(tagPath, StringComparer.Ordinal)).Select(Function(log) log.Name).ToList()
        End Function

        Private Shared Function ServedDataLogs() As IReadOnlyList(Of ClassDB)
            Dim dbs = OASDataLog.DBs
            If dbs Is Nothing Then Return Array.Empty(Of ClassDB)()

            Dim logs As New List(Of ClassDB)
            Dim dbNames = dbs.GetDBNames()
            If dbNames Is Nothing Then Return logs
            For Each dbName In dbNames
                Dim db As ClassDB
                Try
                    ' A name listed but no longer found when fetched is skipped rather than
                    ' failing the whole listing.
                    db = dbs.GetDB(dbName)
                Catch ex As System.Collections.Generic.KeyNotFoundException
                    Continue For
                End Try
                If db Is Nothing OrElse Not ObixServerEngine.IsReadable(db) Then Continue For
                Select Case db.LoggingType
                    Case LoggingTypeTypes.Continuous
                        logs.Add(db)
                End Select
            Next

            ' Sorting by ordinal name keeps the listing order stable between calls.
            logs.Sort(Function(a, b) String.CompareOrdinal(a.Name, b.Name))
            Return logs
        End Function

        ''' <summary>
        ''' Whether a data log's rows can be read back.
        ''' </summary>
        ''' <param name="log">The data log.</param>
        ''' <returns>For a database log, whether it logs to a fixed table with a
        ''' date and time field and without query strings or stored procedures;
        ''' for a CSV log, whether it has a file name without an appended hour
        ''' or minute.</returns>
        Private Shared Function IsReadable(log As ClassDB) As Boolean
            ' Database logs must have a fixed table and a date and time field so rows can be
            ' selected by time. CSV logs must use one file name with no hour or minute appended.
            If log.LogToDB Then
                If String.IsNullOrWhiteSpace(log.TableName) OrElse Not log.UseDateAndTimeField Then Return False
                If log.UseTagValueForTableName OrElse log.UseTagValueForDatabaseName Then Return False
                Return Not log.UpdateWithQueryString AndAlso Not log.StoredProcedureLogging
            Else
                If Not log.LogToCSV OrElse String.IsNullOrWhiteSpace(log.CSVFileName) Then Return False
                Return Not log.AppendHourToCSVFileName AndAlso Not log.AppendMinuteToCSVFileName
            End If
        End Function

        ''' <summary>
        ''' The records a served data log holds for a point between start and
        ''' end.
        ''' </summary>
        ''' <param name="user">The user the read runs as.</param>
        ''' <param name="logName">The name of the data log.</param>
        ''' <param name="tagPath">The full dotted reference of the logged
        ''' point.</param>
        ''' <param name="start">The start of the range, nothing for no bound.</param>
        ''' <param name="end">The end of the range, nothing for no bound.</param>
        ''' <param name="limit">The most records that may be returned.</param>
        ''' <exception cref="ObixServerEngineException">When the name names no served
        ''' data log, the log does not record the point, or the engine's read
        ''' fails.</exception>
        ''' <exception cref="TimeoutException">When the engine's read times out.</exception>
        Friend Overridable Function HistoryRecords(user As ObixServerUser, logName As String, tagPath As String, start As DateTimeOffset?, [end] As DateTimeOffset?, limit As Integer) As IReadOnlyList(Of ObixServerHistoryRecord)
            ArgumentNullException.ThrowIfNull(user)

            Dim db = ServedDataLogs().FirstOrDefault(Function(served) String.Equals(served.Name, logName, StringComparison.Ordinal))
            If db Is Nothing Then Throw New ObixServerEngineException("The data log " & logName & " is not served.")
            ' The point is matched by its reference, and the first matching key gives the field
            ' whose rows are read.
            Dim tag = HistoryTagsOf(db).Where(Function(pair) String.Equals(pair.Value, tagPath, StringComparison.Ordinal)).Select(Function(pair) pair.Key).FirstOrDefault()
            If tag Is Nothing Then Throw New ObixServerEngineException("The data log " & logName & " does not record " & tagPath & ".")

            Dim zone = TimeZone
            ' The time basis comes from the log's own ConvertTimestampsToUTC setting, not from
            ' TimeStampIsUTC, because each log stores its stamps its own way.
            Dim utc = db.ConvertTimestampsToUTC
            ' One instant is shared by both bounds so that an open start and an open end are
            ' resolved against the same moment.
            Dim current = DateTime.UtcNow
            Dim from = ObixServerHistories.AskedOf(start, utc, zone, False, current)
            Dim till = ObixServerHistories.AskedOf([end], utc, zone, True, current)
            ' An inverted range returns no records without calling the engine.
            If from > till Then Return Array.Empty(Of ObixServerHistoryRecord)()

            Dim result = OASTrends.SecureGetDataLoggingData(user.Name, user.CryptPassword, db.Name, from, till)
            Dim outcome = TryCast(If(result Is Nothing OrElse result.Length = 0, Nothing, result(0)), String)
            Dim data = If(result IsNot Nothing AndAlso result.Length > 1, result(1), Nothing)
            If outcome <> "Success" Then
                Dim message = TryCast(data, String)
                ' A "Timeout" reply becomes a TimeoutException so callers can handle it apart from
                ' other engine failures.
                If TryCast(data, String) = "Timeout" Then Throw New TimeoutException("The history read timed out.")
                Throw New ObixServerEngineException(If(message, "The engine gave no result."))
            End If

            Dim records = ObixServerHistories.RecordsOf(TryCast(data, Object()), tag, start, [end], utc, zone, limit)
            ' A Boolean field's logged values are returned as true or false.
            Dim fieldName = tag.Substring(db.Name.Length + 1)
            Dim aspect = db.DBFields?.FirstOrDefault(Function(f) f IsNot Nothing AndAlso String.Equals(f.DBFieldName, fieldName, StringComparison.Ordinal))
            Return If(aspect IsNot Nothing AndAlso aspect.DataType = ClassOASProperties.DataTypeDBTypes.BooleanData, ObixServerHistories.AsBooleans(records), records)
        End Function

        ''' <summary>
        ''' The tags a data log records.
        ''' </summary>
        ''' <param name="log">The data log.</param>
        ''' <returns>For every tag of the log's fields, first occurrence only,
        ''' a pair of the field's name qualified by the log's name and the
        ''' tag's reference.</returns>
        Private Shared Function HistoryTagsOf(log As ClassDB) As List(Of KeyValuePair(Of String, String))
            Dim tags As New List(Of KeyValuePair(Of String, String))
            Dim fields = log.DBFields
            If fields Is Nothing Then Return tags

            Dim appended As New HashSet(Of String)(StringComparer.Ordinal)
            For Each aspect In fields
                If aspect Is Nothing OrElse String.IsNullOrEmpty(aspect.DBFieldName) Then Continue For
                Dim aspectTags = aspect.Tags
                If aspectTags Is Nothing Then Continue For
                For Each reference In aspectTags
                    ' A reference logged by several fields is kept only for the first field, so
                    ' every reference maps to exactly one key.
                    If String.IsNullOrEmpty(reference) OrElse Not appended.Add(reference) Then Continue For
                    tags.Add(New KeyValuePair(Of String, String)(log.Name & "." & aspect.DBFieldName, reference))
                Next
            Next

            Return tags
        End Function

        ''' <summary>
        ''' The engine's result type is not named here, so its members are read by name through
        ''' reflection. A missing member, or a Nothing result, gives Nothing.
        ''' </summary>
        Private Shared Function MemberOf(result As Object, name As String) As Object
            If result Is Nothing Then Return Nothing
            Dim [property] = result.GetType().GetProperty(name)
            Return If([property] Is Nothing, Nothing, [property].GetValue(result))
        End Function
#End Region

#Region "Configuration"
        Friend Overridable ReadOnly Property RootGroup As String
            Get
                Return oBIXServerRootGroup
            End Get
        End Property

        Friend Overridable ReadOnly Property ExposeAlarms As Boolean
            Get
                Return oBIXServerExposeAlarms
            End Get
        End Property

        Friend Overridable ReadOnly Property ExposeAlarmLogs As Boolean
            Get
                Return oBIXServerExposeAlarmLogs
            End Get
        End Property

        Friend Overridable ReadOnly Property ExposeHistories As Boolean
            Get
                Return oBIXServerExposeHistories
            End Get
        End Property

        Friend Overridable ReadOnly Property Licensed As Boolean
            Get
                Return OASLicense.oBIX_License
            End Get
        End Property

        Friend Overridable ReadOnly Property AllowAnonymous As Boolean
            Get
                Return oBIXServerAllowAnonymous
            End Get
        End Property

        Friend Overridable ReadOnly Property AllowWrites As Boolean
            Get
                Return oBIXServerAllowWrites
            End Get
        End Property
#End Region

#Region "Watches"
        Friend ReadOnly Property Watches As ObixServerWatches
            Get
                Return _Watches
            End Get
        End Property

        Friend ReadOnly Property Downloads As ObixServerDownloads
            Get
                Return _Downloads
            End Get
        End Property

        ''' <summary>
        ''' Gets the configured maximum number of watches.
        ''' </summary>
        Friend Overridable ReadOnly Property MaxWatches As Integer
            Get
                Return oBIXServerMaxWatches
            End Get
        End Property

        ''' <summary>
        ''' Gets the configured maximum lease time.
        ''' </summary>
        Friend Overridable ReadOnly Property MaxLease As Integer
            Get
                Return oBIXServerMaxLease
            End Get
        End Property

        ''' <summary>
        ''' Gets the configured maximum buffer delay.
        ''' </summary>
        Friend Overridable ReadOnly Property MaxBufferDelay As Integer
            Get
                Return oBIXServerMaxBufferDelay
            End Get
        End Property

        ''' <summary>
        ''' Gets the configured maximum number of items in a watch.
        ''' </summary>
        Friend Overridable ReadOnly Property MaxWatchItems As Integer
            Get
                Return oBIXServerMaxWatchItems
            End Get
        End Property

        ''' <summary>
        ''' The engine-backed tag set a new watch uses.
        ''' </summary>
        ''' <param name="user">The user the watch's points refresh for.</param>
        ''' <returns>A new tag set, closed by the watch.</returns>
        Friend Overridable Function NewWatchTags(user As ObixServerUser) As ObixServerWatchTags
            ArgumentNullException.ThrowIfNull(user)
            ' Interlocked.Increment gives every watch a distinct serial, starting at 1, even when
            ' watches are created concurrently.
            Return New LiveWatchTags(user, Threading.Interlocked.Increment(m_WatchSerial))
        End Function

        ''' <summary>
        ''' Gets the configured maximum number of items in a batch.
        ''' </summary>
        Friend Overridable ReadOnly Property MaxBatchItems As Integer
            Get
                Return oBIXServerMaxBatchItems
            End Get
        End Property

#End Region

#Region "User check"
        Friend Overridable Function CheckUser(name As String, cryptPassword As String) As Boolean
            Return OASSecurity.Securities.CheckIfValidUser(name, cryptPassword)
        End Function

        Friend Shared Function CryptPasswordOf(name As String, password As String) As String
            ' The result is built from the name and the locally encrypted password, so both steps
            ' must match what the engine stores.
            Return BrilaRel.ABFunctions.ComputeABAsString(name, LocalPasswordOf(password))
        End Function

        Friend Shared Function LocalPasswordOf(password As String) As String
            Dim pswEnc As New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey)
            Return pswEnc.EncryptData(password)
        End Function
#End Region

#Region "Server identity"
        Friend Overridable ReadOnly Property ServerName As String
            Get
                Return Environment.MachineName
            End Get
        End Property

        Friend Overridable ReadOnly Property VendorName As String
            Get
                Return OEMSettings.OEM_Company_Name
            End Get
        End Property

        Friend Overridable ReadOnly Property ProductName As String
            Get
                Return OEMSettings.OEM_Product_Name
            End Get
        End Property

        Friend Overridable ReadOnly Property ProductVersion As String
            Get
                ' A set product version takes precedence, and the entry assembly's version is only
                ' the fallback.
                If Not String.IsNullOrEmpty(myProductVersion) Then Return myProductVersion
                Dim entryAssembly = Assembly.GetEntryAssembly()
                Return If(entryAssembly Is Nothing, "", entryAssembly.GetName().Version.ToString())
            End Get
        End Property

        ''' <summary>
        ''' Gets the monotonic clock watch leases are measured against, which
        ''' does not jump when the system time changes.
        ''' </summary>
        Friend Overridable ReadOnly Property LeaseClock As TimeSpan
            Get
                ' TickCount64 does not wrap, so lease arithmetic stays valid however long the
                ' process runs.
                Return TimeSpan.FromMilliseconds(Environment.TickCount64)
            End Get
        End Property

        Friend Overridable ReadOnly Property Now As DateTimeOffset
            Get
                Return DateTimeOffset.UtcNow
            End Get
        End Property

        Friend Overridable ReadOnly Property BootTime As DateTimeOffset
            Get
                Return s_BootTime
            End Get
        End Property

        ''' <summary>
        ''' The boot time is read once, so every request reports the same value.
        ''' </summary>
        Private Shared ReadOnly s_BootTime As DateTimeOffset = BootTimeOfProcess()

        Friend Overridable ReadOnly Property TimeZone As TimeZoneInfo
            Get
                Return TimeZoneInfo.Local
            End Get
        End Property

        Private Shared Function BootTimeOfProcess() As DateTimeOffset
            Try
                Using ourProcess = Process.GetCurrentProcess()
                    Return New DateTimeOffset(ourProcess.StartTime.ToUniversalTime(), TimeSpan.Zero)
                End Using
            Catch ex As Exception
                ' If the process start time cannot be read, the time the type was initialised is
                ' used instead.
                Return DateTimeOffset.UtcNow
            End Try
        End Function
#End Region

#Region "Logs"
        Friend Overridable ReadOnly Property LogTransactions As Boolean
            Get
                Return OASLogs.m_LogTransactionsoBIXServer
            End Get
        End Property

        Friend Overridable Sub LogTransaction(text As String)
            OASLogs.LogTransaction("oBIX Server: " & text)
        End Sub

        Friend Overridable Sub LogError(text As String)
            ' Errors are written only when error logging is on. LogTransaction is not gated on
            ' LogTransactions here.
            If OASLogs.m_LogErrors Then OASLogs.LogError("oBIX Server: " & text)
        End Sub
#End Region

        Friend Shared Function FromEngine(result As String(), successHeader As String) As IReadOnlyList(Of String)
            ' A Nothing result throws, unlike a security refusal, so callers can tell an engine
            ' failure from an empty listing.
            If result Is Nothing Then Throw New ObixServerEngineException("The engine gave no answer.")
            If result.Length > 0 AndAlso result(0) = "Error" Then
                Dim message = If(result.Length > 1, If(result(1), ""), "")
                ' A security refusal yields an empty list instead of an error, so a user without
                ' access sees no names rather than a failure.
                If message.Contains("Invalid Security Access") Then Return Array.Empty(Of String)()
                Throw New ObixServerEngineException(message)
            End If

            Dim start = 0
            ' The header is removed only when it is the first element. Empty entries are dropped
            ' anywhere in the result.
            If successHeader IsNot Nothing AndAlso result.Length > 0 AndAlso result(0) = successHeader Then start = 1

            Dim names As New List(Of String)(Math.Max(0, result.Length - start))
            For index = start To result.Length - 1
                If Not String.IsNullOrEmpty(result(index)) Then names.Add(result(index))
            Next

            Return names
        End Function

        ''' <summary>
        ''' The engine's live watch point set, its points refreshed into the
        ''' watches as the server's tags change.
        ''' </summary>
        Private NotInheritable Class LiveWatchTags
            Inherits ObixServerWatchTags

            Private ReadOnly m_Tags As ClassClientTags
            Private ReadOnly m_Guid As String
            Private ReadOnly m_Counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

            Friend Sub New(user As ObixServerUser, serial As Long)
                ' The serial makes the id unique per engine instance, for example "oBIXWatch1".
                ' The same id keys the tags added below.
                m_Guid = "oBIXWatch" & serial.ToString(CultureInfo.InvariantCulture)
                m_Tags = New ClassClientTags(m_Guid) With {.UserName = user.Name, .EncrPassword = user.LocalPassword}
                ' The handler is attached before the tag set goes active so that no early change
                ' is missed.
                AddHandler m_Tags.ValuesChanged, AddressOf OnValuesChanged
                m_Tags.RuntimeActive = True
            End Sub

            Private Sub OnValuesChanged(values As Object(), key As String)
                If values Is Nothing Then Return
                Dim names As New List(Of String)(values.Length \ 5)
                ' Values arrive in blocks of five with the tag name first, so only every fifth
                ' slot is read; the bound drops a trailing partial block. For example, 12 values
                ' read slots 0 and 5 and ignore slots 10 and 11.
                For index = 0 To values.Length - 5 Step 5
                    Dim name = TryCast(values(index), String)
                    If name IsNot Nothing Then names.Add(name)
                Next
                If names.Count > 0 Then RaiseChanged(names)
            End Sub

            ''' <summary>
            ''' Each name holds a count, so several watches can share a point. The engine is asked
            ''' only for the distinct names, while a name listed twice in one call is still counted
            ''' twice.
            ''' </summary>
            Friend Overrides Sub Add(names As IReadOnlyList(Of String))
                ArgumentNullException.ThrowIfNull(names)
                If names.Count = 0 Then Return
                SyncLock m_Counts
                    For Each name In names
                        Dim held As Integer
                        m_Counts.TryGetValue(name, held)
                        m_Counts(name) = held + 1
                    Next
                End SyncLock
                ' Refreshes are keyed by this watch's id, so the engine delivers them only to this
                ' tag set.
                m_Tags.AddRefreshTags(names.Distinct(StringComparer.Ordinal).ToArray(), False, m_Guid, "")
            End Sub

            ''' <summary>
            ''' A point leaves the engine only when its last holder removes it. Names that were
            ''' never added are skipped, so an extra remove cannot push a count below zero.
            ''' </summary>
            Friend Overrides Sub Remove(names As IReadOnlyList(Of String))
                ArgumentNullException.ThrowIfNull(names)
                Dim dropped As New List(Of String)
                SyncLock m_Counts
                    For Each name In names
                        Dim held As Integer
                        If Not m_Counts.TryGetValue(name, held) Then Continue For
                        If held > 1 Then
                            m_Counts(name) = held - 1
                        Else
                            m_Counts.Remove(name)
                            dropped.Add(name)
                        End If
                    Next
                End SyncLock
                ' The engine call runs outside the lock so a slow removal does not block Add or
                ' Remove on other threads.
                If dropped.Count > 0 Then m_Tags.RemoveTagsInUse(dropped.ToArray())
            End Sub

            Friend Overrides Sub Close()
                ' The handler is removed before shutdown so that no change is raised into a
                ' closing watch.
                RemoveHandler m_Tags.ValuesChanged, AddressOf OnValuesChanged
                m_Tags.Shutdown()
            End Sub
        End Class
    End Class
End Namespace
