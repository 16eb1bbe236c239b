' Binds an alarm-database logger's settings to live tag values and releases its database
' connection when logging stops. StartUp registers an event tag for each tag-driven feature that
' is enabled and has a tag set, named as a fixed prefix plus the instance name, and records that
' in an Added flag. Tag changes arrive in DBEventTagUpdate, which routes on that name and writes
' the value into the matching setting, such as CSV path, server, database or table name. On each
' call, ProcessValuesMaster queues this instance's connection GUID on two shared turn-off lists
' once database logging goes off. Shutdown removes only the tags whose Added flag is set.
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Collections.Concurrent
Imports System.Net.Mail
Imports Newtonsoft.Json
Imports System.Text.Encodings
Imports System.Text.Json.Serialization
Imports OASLogger
Imports System.Threading.Thread
Imports MongoDB.Driver
Imports MongoDB.Bson
Imports System.Text.Json
Imports System.Timers
Imports System.Net.Security
Imports System.Security.Authentication
Imports Confluent.Kafka
Imports Confluent.SchemaRegistry
Imports System.IO.Ports


Partial Public Class ClassAlarmDB
    Implements ISerializable

    ''' <summary>
    ''' Registering and removing share one key, prefix plus m_Name, so renaming the instance between
    ''' the two calls would leave the old tag registered. The Added flag is what Shutdown checks
    ''' later.
    ''' </summary>
    Private Sub ProcessTagValueToChangePathForCSVFileName()

        ' Both conditions are needed. An enabled feature with an empty tag name falls to the Else
        ' branch and removes any earlier registration.
        If m_UseTagValueToChangePathForCSVFileName = True And m_TagForPathForCSVFileName <> "" Then
            Call OASEventTags.AddEventTag("OPCSystemsClassAlarmDB_TagForPathForCSVF_" & m_Name, m_TagForPathForCSVFileName)
            m_OPCSystemsClassAlarmDB_TagForPathForCSVF_Added = True
        Else
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForPathForCSVF_" & m_Name)
            m_OPCSystemsClassAlarmDB_TagForPathForCSVF_Added = False
        End If

    End Sub

    Private Sub ProcessTagTagValueToChangeCSVFileName()

        If m_UseTagValueToChangeCSVFileName = True And m_TagForCSVFileName <> "" Then
            Call OASEventTags.AddEventTag("OPCSystemsClassAlarmDB_TagForCSVFileName_" & m_Name, m_TagForCSVFileName)
            m_OPCSystemsClassAlarmDB_TagForCSVFileName_Added = True
        Else
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForCSVFileName_" & m_Name)
            m_OPCSystemsClassAlarmDB_TagForCSVFileName_Added = False
        End If

    End Sub

    Private Sub ProcessTagValueForDBServerName()

        If m_UseTagValueForDBServerName = True And m_TagForDBServerName <> "" Then
            Call OASEventTags.AddEventTag("OPCSystemsClassAlarmDB_TagForDBServerNam_" & m_Name, m_TagForDBServerName)
            m_OPCSystemsClassAlarmDB_TagForDBServerNam_Added = True
        Else
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForDBServerNam_" & m_Name)
            m_OPCSystemsClassAlarmDB_TagForDBServerNam_Added = False
        End If

    End Sub

    Private Sub ProcessTagValueForDatabaseName()

        If m_UseTagValueForDatabaseName = True And m_TagForDatabaseName <> "" Then
            Call OASEventTags.AddEventTag("OPCSystemsClassAlarmDB_TagForDatabaseNam_" & m_Name, m_TagForDatabaseName)
            m_OPCSystemsClassAlarmDB_TagForDatabaseNam_Added = True
        Else
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForDatabaseNam_" & m_Name)
            m_OPCSystemsClassAlarmDB_TagForDatabaseNam_Added = False
        End If

    End Sub

    Private Sub ProcessTagValueForTableName()

        If m_UseTagValueForTableName = True And m_TagForTableName <> "" Then
            Call OASEventTags.AddEventTag("OPCSystemsClassAlarmDB_TagForTableNameXX_" & m_Name, m_TagForTableName)
            m_OPCSystemsClassAlarmDB_TagForTableNameXX_Added = True
        Else
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForTableNameXX_" & m_Name)
            m_OPCSystemsClassAlarmDB_TagForTableNameXX_Added = False
        End If

    End Sub


    ''' <summary>
    ''' Callback for every registered event tag. It returns early unless the name belongs to this
    ''' instance and the quality is good, then applies the value to the matching setting.
    ''' </summary>
    Friend Sub DBEventTagUpdate(TargetName As String, Value As Object, TagQuality As Boolean, TimeStamp As DateTime)

        Try


            ' Each prefix used here is exactly 41 characters, for example
            ' "OPCSystemsClassAlarmDB_TagForActivateLog_". A name shorter than 42 therefore has no
            ' instance part and cannot be one of ours.
            If TargetName.Length < 42 Then
                Return
            End If

            Dim ClassAlarmDBName As String


            ' Taking everything after character 41 yields the instance name for any of the six
            ' prefixes. Changing the length of any prefix would break this routing.
            ClassAlarmDBName = TargetName.Substring(41)

            If ClassAlarmDBName <> m_Name Then
                Return
            End If


            ' Bad-quality updates are dropped, so the current setting keeps its last good value
            ' instead of taking a stale or default one.
            If TagQuality = False Then
                Return
            End If

            Try

                ' Each case checks the enable flag and tag name again. An update still in flight
                ' after the feature was turned off is ignored rather than applied.
                Select Case TargetName

                    Case "OPCSystemsClassAlarmDB_TagForActivateLog_" & ClassAlarmDBName
                        If m_UseTagValueToActivateLogging = True And m_TagForActivateLogging <> "" Then
                            If CBool(Value) = True Then
                                LoggingActive = True
                            Else
                                LoggingActive = False
                            End If
                        End If

                    Case "OPCSystemsClassAlarmDB_TagForPathForCSVF_" & ClassAlarmDBName
                        ' A failed CStr conversion is swallowed, so a value that cannot become a
                        ' string leaves the existing path unchanged without logging anything.
                        If m_UseTagValueToChangePathForCSVFileName = True And m_TagForPathForCSVFileName <> "" Then

                            Try

                                Dim valueReadString As String = CStr(Value)
                                PathForCSVFileName = valueReadString

                            Catch ex As Exception

                            End Try

                        End If

                    Case "OPCSystemsClassAlarmDB_TagForCSVFileName_" & ClassAlarmDBName
                        If m_UseTagValueToChangeCSVFileName = True And m_TagForCSVFileName <> "" Then

                            Try

                                Dim valueReadString As String = CStr(Value)
                                CSVFileName = valueReadString

                            Catch ex As Exception

                            End Try

                        End If


                    Case "OPCSystemsClassAlarmDB_TagForDBServerNam_" & ClassAlarmDBName
                        If m_UseTagValueForDBServerName = True And m_TagForDBServerName <> "" Then

                            Try

                                Dim valueReadString As String = CStr(Value)
                                DBServerName = valueReadString

                            Catch ex As Exception

                            End Try

                        End If


                    Case "OPCSystemsClassAlarmDB_TagForDatabaseNam_" & ClassAlarmDBName
                        If m_UseTagValueForDatabaseName = True And m_TagForDatabaseName <> "" Then

                            Try

                                Dim valueReadString As String = CStr(Value)
                                DatabaseName = valueReadString

                            Catch ex As Exception

                            End Try

                        End If


                    Case "OPCSystemsClassAlarmDB_TagForTableNameXX_" & ClassAlarmDBName
                        If m_UseTagValueForTableName = True And m_TagForTableName <> "" Then

                            Try

                                Dim valueReadString As String = CStr(Value)
                                TableName = valueReadString

                            Catch ex As Exception

                            End Try

                        End If

                End Select


            Catch ex As Exception

            End Try

            ' Errors inside the Select are already swallowed by the inner Try, so the outer
            ' handler only logs failures from the name checks above.
            Return

        Catch ex As Exception

            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassAlarmDB: DBEventTagUpdate: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Runs the connection turn-off logic and advances a cycle counter. The turn-off fires in two
    ''' cases: direct database logging is disabled while logging as a whole is active, or logging or
    ''' the runtime becomes inactive.
    ''' </summary>
    Friend Sub ProcessValuesMaster()


        Try

            If m_LoggingActive = True And m_OPCSystemsRuntimeActive = True Then

                ' m_PreviousDBConnActive makes this a one-time transition. After it is cleared,
                ' later calls skip the queueing until something sets it again.
                If m_LogToDB = False Then
                    If m_PreviousDBConnActive = True Then
                        m_PreviousDBConnActive = False
                        ' The GUID is queued only if connection parameters were actually sent. A
                        ' connection that was never opened has nothing to turn off.
                        If m_DBConnParametersSent = True Then
                            SyncLock AlarmDBConnsTurnOff_45
                                ' The ContainsKey check under the lock stops the same GUID from
                                ' being queued twice while a turn-off is still pending.
                                If AlarmDBConnsTurnOff_45.ContainsKey(DBConnInstanceGUID) = False Then
                                    AlarmDBConnsTurnOff_45.Add(DBConnInstanceGUID, DBConnInstanceGUID)
                                End If
                            End SyncLock
                            SyncLock AlarmDBConnsTurnOff_Local
                                If AlarmDBConnsTurnOff_Local.ContainsKey(DBConnInstanceGUID) = False Then
                                    AlarmDBConnsTurnOff_Local.Add(DBConnInstanceGUID, DBConnInstanceGUID)
                                End If
                            End SyncLock
                            ' The two lists and their flags are kept in step, so both consumers
                            ' see the same turn-off request.
                            ThereIsAAlarmDBConnToTurnOff_45 = True
                            ThereIsAAlarmDBConnToTurnOff_Local = True
                        End If
                        m_DBConnParametersSent = False
                    End If
                End If

                ' The counter cycles from 1 to ProcessValuesTarget + 1. With a target of 3, it
                ' runs 1, 2, 3, 4; at 4 the check resets it to 0 and the increment makes it 1.
                If ProcessValuesCount > ProcessValuesTarget Then
                    ProcessValuesCount = 0
                End If

                ProcessValuesCount += 1

            Else
                ' Same turn-off sequence as above, for when logging or the runtime is no longer
                ' active.
                If m_PreviousDBConnActive = True Then
                    m_PreviousDBConnActive = False
                    If m_DBConnParametersSent = True Then
                        SyncLock AlarmDBConnsTurnOff_45
                            If AlarmDBConnsTurnOff_45.ContainsKey(DBConnInstanceGUID) = False Then
                                AlarmDBConnsTurnOff_45.Add(DBConnInstanceGUID, DBConnInstanceGUID)
                            End If
                        End SyncLock
                        SyncLock AlarmDBConnsTurnOff_Local
                            If AlarmDBConnsTurnOff_Local.ContainsKey(DBConnInstanceGUID) = False Then
                                AlarmDBConnsTurnOff_Local.Add(DBConnInstanceGUID, DBConnInstanceGUID)
                            End If
                        End SyncLock
                        ThereIsAAlarmDBConnToTurnOff_45 = True
                        ThereIsAAlarmDBConnToTurnOff_Local = True
                    End If
                    m_DBConnParametersSent = False
                End If
            End If


            ' Stores the combined state of this call, so later code can compare it with the next
            ' call's state.
            m_LoggingActivePrevious = m_LoggingActive And m_OPCSystemsRuntimeActive


        Catch ex As Exception

            If OASLogs.m_LogErrors = True Then
                OASLogs.LogError("ClassAlarmDB: ProcessValuesMaster: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Applies the tag-driven settings once: each call registers or removes its event tag according
    ''' to the current configuration. A later configuration change needs the matching call again to
    ''' take effect.
    ''' </summary>
    Friend Sub StartUp()


        ProcessTagValueToActivateLogging()
        ProcessTagValueToChangePathForCSVFileName()
        ProcessTagTagValueToChangeCSVFileName()
        ProcessTagValueForDBServerName()
        ProcessTagValueForDatabaseName()
        ProcessTagValueForTableName()

    End Sub


    ''' <summary>
    ''' Cleans up on shutdown. Because of the Added flags, a tag that was never registered is not
    ''' removed again here.
    ''' </summary>
    Friend Sub Shutdown()

        If m_OPCSystemsClassAlarmDB_TagForActivateLog_Added = True Then
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForActivateLog_" & m_Name)
        End If

        If m_OPCSystemsClassAlarmDB_TagForPathForCSVF_Added = True Then
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForPathForCSVF_" & m_Name)
        End If

        If m_OPCSystemsClassAlarmDB_TagForCSVFileName_Added = True Then
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForCSVFileName_" & m_Name)
        End If

        If m_OPCSystemsClassAlarmDB_TagForDBServerNam_Added = True Then
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForDBServerNam_" & m_Name)
        End If

        If m_OPCSystemsClassAlarmDB_TagForDatabaseNam_Added = True Then
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForDatabaseNam_" & m_Name)
        End If

        If m_OPCSystemsClassAlarmDB_TagForTableNameXX_Added = True Then
            Call OASEventTags.RemoveEventTag("OPCSystemsClassAlarmDB_TagForTableNameXX_" & m_Name)
        End If

        ' The flag is cleared before logging, so repeated Shutdown calls report this system error
        ' state through LogSystemError only once.
        If m_SystemErrorLinux01 = True Then
            m_SystemErrorLinux01 = False
            Call OASLogs.LogSystemError(0, False, "AlarmLog", m_Name, "Linux", 1, "Shutdown", False, False, "")
        End If

    End Sub

End Class
