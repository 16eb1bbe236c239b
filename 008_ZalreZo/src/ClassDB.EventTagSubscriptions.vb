' Keeps a ClassDB's settings in step with live tag values. The Process methods subscribe or
' unsubscribe one event tag per setting, and record each subscription in an _Added flag. Each
' subscription key is a fixed 41-character prefix plus m_Name, and Startup runs these methods.
' When a subscribed tag changes, DBEventTagUpdate receives the key, checks the object name and the
' tag quality, and copies the value into the matching setting. Shutdown uses the _Added flags to
' unsubscribe, then clears any raised system error flags with a reset log entry.
Partial Public Class ClassDB
    Implements System.Runtime.Serialization.ISerializable

    'Private Process Variables

    '---SystemError---
    'SetParameters
    'GetParameters
    'Process

    Friend Sub DBEventTagUpdate(ByVal TargetName As String, ByVal Value As Object, ByVal TagQuality As Boolean, ByVal TimeStamp As DateTime)
        Try

            ' Every key prefix, such as "OPCSystemsClassDB_TagForActivateLoggingX_", is padded to
            ' exactly 41 characters, so a key needs at least one more character to carry an object
            ' name.
            If TargetName.Length < 42 Then
                Exit Sub
            End If

            'Get Name
            Dim Name As String = TargetName.Substring(41)
            ' Substring(41) strips the prefix, so "OPCSystemsClassDB_TagForTableNameXXXXXXX_Line1"
            ' gives "Line1". Updates keyed for another ClassDB instance are ignored here.
            If Name <> m_Name Then Exit Sub

            'Check TagQuality of event
            If TagQuality = False Then
                ' Bad-quality updates leave every setting at its current value.
                Exit Sub
            End If


            ' Exceptions from conversions or logging in the dispatch are swallowed here, so they
            ' never raise the Process 021 error, and execution still reaches the reset check
            ' below.
            Try

                'is the eventdriven tag a variable
                Dim tagout As String

                ' Each Case rebuilds a key exactly as the matching Process method registered it,
                ' so the prefixes here and in the AddEventTag and RemoveEventTag calls must stay
                ' identical.
                Select Case TargetName

                    Case "OPCSystemsClassDB_TagForActivateLoggingX_" + Name
                        ' The enable flag and tag name are rechecked at event time, so an update
                        ' that arrives after the option was turned off or its tag cleared is
                        ' ignored.
                        If m_UseTagValueToActivateLogging = True And m_TagForActivateLogging <> "" Then

                            If FENREVELLogs.m_LogTransactionsDataLog = True Then
                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    ' A transaction entry is written only when transaction logging
                                    ' is on and its group filter is empty or names this object.
                                    FENREVELLogs.LogCustomString(m_Name, "Tag for Activate Logging: " & m_TagForActivateLogging & " Value: " & Value.ToString)
                                End If
                            End If

                            Dim tChanged As Boolean = False
                            ' Comparing string forms means an incoming True against an active
                            ' state of True gives "True" = "True", so no change is reported.
                            If CStr(Value) <> CStr(m_LoggingActiveActual) Then
                                tChanged = True
                            End If

                            ' A value that cannot convert to Boolean throws, is caught by the
                            ' inner Try, and leaves the active state as it was.
                            If CType(Value, Boolean) = True Then
                                m_LoggingActiveActual = True
                            Else
                                m_LoggingActiveActual = False
                            End If

                            If tChanged = True Then
                                ' LoggingActive is announced only when the string comparison above
                                ' found a difference, after the new state has been stored.
                                PropertyChanged("LoggingActive")
                            End If

                        End If

                    Case "OPCSystemsClassDB_TagForLoggingRateXXXXX_" + Name
                        If m_UseTagValueForLoggingRate = True And m_TagForLoggingRate <> "" Then
                            Try
                                ' A value that cannot convert to Double fails here, and the
                                ' current LoggingRate is kept.
                                Dim tdouble As Double = CType(Value, Double)
                                LoggingRate = tdouble
                            Catch ex As Exception
                            End Try
                        End If

                    ' This key is matched so it falls into no other case, but no setting is
                    ' changed.
                    Case "OPCSystemsClassDB_TagForEventDrivenLoggi_" + Name
                    'Reserve for future use

                    Case "OPCSystemsClassDB_TagForPathForCSVFileNa_" + Name
                        'NOTE: Check for sub folder in driver properties when specifying PathForCSVFileName
                        If m_UseTagValueToChangePathForCSVFileName = True And m_TagForPathForCSVFileName <> "" Then
                            Try
                                ' A failed conversion in this and the following string cases is
                                ' swallowed, and the previous setting is kept.
                                tagout = CType(Value, String)
                                PathForCSVFileName = tagout
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassDB_TagForCSVFileNameXXXXX_" + Name
                        If m_UseTagValueToChangeCSVFileName = True And m_TagForCSVFileName <> "" Then
                            Try
                                tagout = CType(Value, String)
                                CSVFileName = tagout
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassDB_TagForDBServerNameXXXX_" + Name
                        If m_UseTagValueForDBServerName = True And m_TagForDBServerName <> "" Then
                            Try
                                tagout = CType(Value, String)
                                DBServerName = tagout
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassDB_TagForDatabaseNameXXXX_" + Name
                        If m_UseTagValueForDatabaseName = True And m_TagForDatabaseName <> "" Then
                            Try
                                tagout = CType(Value, String)
                                DatabaseName = tagout
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassDB_TagForTableNameXXXXXXX_" + Name
                        If m_UseTagValueForTableName = True And m_TagForTableName <> "" Then
                            Try
                                tagout = CType(Value, String)
                                TableName = tagout
                            Catch ex As Exception
                            End Try
                        End If

                End Select

            Catch ex As Exception
            End Try

            'RESET-SystemError
            '---------
            If m_SystemErrorProcess21 = True Then
                ' Reached after any call that did not hit the outer Catch, so the first clean
                ' update after a failure logs the Process 021 error as cleared, and only once.
                m_SystemErrorProcess21 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 021", 21, "ClassDB: DBEventTagUpdate: Main OK", False, False, "")
            End If

        Catch ex As Exception
            'LOG-ERROR
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 021", 21, "ClassDB: DBEventTagUpdate: Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            ' Marks the error as active so the next clean update, or Shutdown, logs its reset.
            m_SystemErrorProcess21 = True
        End Try
    End Sub

    ''' <summary>
    ''' Subscriptions follow the current settings. Each step either adds its event tag or removes
    ''' it, so calling Startup again after a settings change brings every subscription up to date.
    ''' </summary>
    Friend Sub Startup()

        'Startup Configure 
        ProcessTagValueToActivateLogging()
        ProcessTagForLoggingRate()

        'Filename 
        ProcessTagValueToChangePathForCSVFileName()
        ProcessTagTagValueToChangeCSVFileName()

        'Database 
        ProcessTagValueForDBServerName()
        ProcessTagValueForDatabaseName()
        ProcessTagValueForTableName()

    End Sub

    ''' <summary>
    ''' Only keys whose _Added flag is set are removed, matching what the Process methods registered
    ''' for this m_Name.
    ''' </summary>
    Friend Sub Shutdown()

        'Remove all Tag/Handle references
        'CLEAR-TAGS
        '----------
        If m_OPCSystemsClassDB_TagForActivateLoggingX_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForActivateLoggingX_" + m_Name)
        End If
        If m_OPCSystemsClassDB_TagForLoggingRateXXXXX_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForLoggingRateXXXXX_" + m_Name)
        End If
        If m_OPCSystemsClassDB_TagForPathForCSVFileNa_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForPathForCSVFileNa_" + m_Name)
        End If
        If m_OPCSystemsClassDB_TagForCSVFileNameXXXXX_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForCSVFileNameXXXXX_" + m_Name)
        End If
        If m_OPCSystemsClassDB_TagForDBServerNameXXXX_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForDBServerNameXXXX_" + m_Name)
        End If
        If m_OPCSystemsClassDB_TagForDatabaseNameXXXX_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForDatabaseNameXXXX_" + m_Name)
        End If
        If m_OPCSystemsClassDB_TagForTableNameXXXXXXX_Added = True Then
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForTableNameXXXXXXX_" + m_Name)
        End If

        'RESET-SystemError
        '---------
        If m_SystemErrorSetParameters1 = True Then
            ' Each raised error flag is cleared and a reset entry with the "ClassDB: Removed"
            ' message is logged, so no error stays shown as active for an object being removed.
            m_SystemErrorSetParameters1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 001", 1, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorProcess5 = True Then
            m_SystemErrorProcess5 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 005", 5, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorProcess6 = True Then
            m_SystemErrorProcess6 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 006", 6, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorGetParameters1 = True Then
            m_SystemErrorGetParameters1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "GetParameters - 001", 1, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorSetParameters4 = True Then
            m_SystemErrorSetParameters4 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 004", 4, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorFile1 = True Then
            m_SystemErrorFile1 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "File - 001", 1, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorFile2 = True Then
            m_SystemErrorFile2 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "File - 002", 2, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorSetParameters5 = True Then
            m_SystemErrorSetParameters5 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 005", 5, "ClassDB: Removed", False, False, "")
        End If
        If m_SystemErrorSetParameters6 = True Then
            m_SystemErrorSetParameters6 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "SetParameters - 006", 6, "ClassDB: Removed", False, False, "")
        End If

        ' The Process 021 flag set by DBEventTagUpdate is cleared the same way, so a failure that
        ' was never followed by a clean update is still reset on removal.
        If m_SystemErrorProcess21 = True Then
            m_SystemErrorProcess21 = False
            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 021", 21, "ClassDB: Removed", False, False, "")
        End If

    End Sub

    'Private variables for Logging properties 
    'Private variables for Logging File Options


#Region "ProcessProperties"


    'Private variable to control the added event tags 


    Private Sub ProcessTagTagValueToChangeCSVFileName()

        'Add event Tag
        '-------------
        If m_UseTagValueToChangeCSVFileName = True And m_TagForCSVFileName <> "" Then
            ' The key combines the fixed prefix with m_Name, so DBEventTagUpdate can route the
            ' update back to this instance and to this setting.
            FENREVELEventTags.AddEventTag("OPCSystemsClassDB_TagForCSVFileNameXXXXX_" + m_Name, m_TagForCSVFileName)
            m_OPCSystemsClassDB_TagForCSVFileNameXXXXX_Added = True
        Else
            ' Removal runs even when nothing was added, for example when the tag name is empty.
            ' The flag is cleared so Shutdown skips this key.
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForCSVFileNameXXXXX_" + m_Name)
            m_OPCSystemsClassDB_TagForCSVFileNameXXXXX_Added = False
        End If

    End Sub

    ''' <summary>
    ''' Subscribes only when the option is on and a tag name is given. Otherwise it unsubscribes and
    ''' clears the _Added flag, so Shutdown will not try to remove it again.
    ''' </summary>
    Private Sub ProcessTagValueForDBServerName()

        'Add event Tag
        '-------------
        If m_UseTagValueForDBServerName = True And m_TagForDBServerName <> "" Then
            FENREVELEventTags.AddEventTag("OPCSystemsClassDB_TagForDBServerNameXXXX_" + m_Name, m_TagForDBServerName)
            m_OPCSystemsClassDB_TagForDBServerNameXXXX_Added = True
        Else
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForDBServerNameXXXX_" + m_Name)
            m_OPCSystemsClassDB_TagForDBServerNameXXXX_Added = False
        End If

    End Sub

    ''' <summary>
    ''' Follows the same add-or-remove rule for the database name key, keeping its _Added flag in
    ''' step with the registration.
    ''' </summary>
    Private Sub ProcessTagValueForDatabaseName()

        'Add event Tag
        '-------------
        If m_UseTagValueForDatabaseName = True And m_TagForDatabaseName <> "" Then
            FENREVELEventTags.AddEventTag("OPCSystemsClassDB_TagForDatabaseNameXXXX_" + m_Name, m_TagForDatabaseName)
            m_OPCSystemsClassDB_TagForDatabaseNameXXXX_Added = True
        Else
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForDatabaseNameXXXX_" + m_Name)
            m_OPCSystemsClassDB_TagForDatabaseNameXXXX_Added = False
        End If

    End Sub

    ''' <summary>
    ''' Follows the same add-or-remove rule for the table name key. The prefix here must match the
    ''' table name Case in DBEventTagUpdate and the removal in Shutdown.
    ''' </summary>
    Private Sub ProcessTagValueForTableName()

        'Add event Tag
        '-------------
        If m_UseTagValueForTableName = True And m_TagForTableName <> "" Then
            FENREVELEventTags.AddEventTag("OPCSystemsClassDB_TagForTableNameXXXXXXX_" + m_Name, m_TagForTableName)
            m_OPCSystemsClassDB_TagForTableNameXXXXXXX_Added = True
        Else
            FENREVELEventTags.RemoveEventTag("OPCSystemsClassDB_TagForTableNameXXXXXXX_" + m_Name)
            m_OPCSystemsClassDB_TagForTableNameXXXXXXX_Added = False
        End If

    End Sub

#End Region

End Class
