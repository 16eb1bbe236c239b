' Keeps a recipe's runtime state in step with its settings and with tag values that come back from
' subscribed event tags. PropertyChanged branches on a property name. It raises restart and reset
' flags, queues a close-connection command, or calls the ProcessTagValue helpers, which subscribe
' or unsubscribe one event tag each. Every subscription key is a 41-character prefix followed by
' the recipe name. DBEventTagUpdate matches incoming values against those same keys, then writes
' the value into a recipe setting or starts execution. UpdateRawClientValues queues raw client
' values under a lock while the recipe and runtime are active.
Option Strict On

Imports System.Runtime.Serialization
Imports System.Text.Json
Imports System.Xml.Serialization
Imports AutomatedSolutions.ASCommStd
Partial Public Class ClassRecipe
    Implements ISerializable


    ''' <summary>
    ''' Names that have an empty Case, and names not listed at all, change no state here; only the
    ''' error-recovery logging at the end still runs.
    ''' </summary>
    Public Sub PropertyChanged(propertyName As String)
        Try
            'This sub needs to manage the current status of a recipe when a value is changed. ALL properties that change need to be addressed
            'here. If there are recipe properties that are pumped back to the OPCSystems via events they need to be managed from here.

            Select Case propertyName

                '----------PROPERTIES TO UPDATE EVENT TAG LIST------------
                Case "RecipeName"
                    ' Every subscription key ends with m_Name, so a rename reruns all six helpers
                    ' to register each enabled tag under the new name.
                    RemoveEventTagsOfUnusedClassRecipes = True
                    ProcessTagValueToActivateRecipe()
                    ProcessTagValueForExecute()
                    ProcessTagValueForDBServerName()
                    ProcessTagValueForDatabaseName()
                    ProcessTagValueForTableName()
                    ProcessTagValueForQueryString()
                    m_DBConnNeedsRestart = True

                ' Changing fields or stored-procedure parameters changes the shape of the data
                ' exchanged, so the connection, client and continuous tags are all flagged for
                ' rework. This connection instance's client subscriptions are also dropped.
                Case "DBFields", "SPInputParameters"
                    m_DBConnNeedsRestart = True
                    m_NeedsClientReset = True
                    m_NeedsContinuousTagsSet = True
                    OASClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)

                ' Recipe type also affects execution, so the execute-tag subscription is
                ' re-evaluated along with the same restart and reset flags as field changes.
                Case "RecipeType"
                    ProcessTagValueForExecute()
                    m_DBConnNeedsRestart = True
                    m_NeedsClientReset = True
                    m_NeedsContinuousTagsSet = True
                    OASClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)

                Case "OEMCode"
                    m_DBConnNeedsRestart = True

                Case "RecipeActive"
                    ' Deactivation clears every execution stage flag. It also forgets the last
                    ' trigger value, so after reactivation DBEventTagUpdate treats the next
                    ' execute-tag value as a first value.
                    If m_RecipeActive = True Then
                    Else
                        m_PreviousEventDrivenTagValue = Nothing
                        m_Executing = False
                        m_WaitingForValues = False
                        m_WaitingForSPValues = False
                        m_WaitingForFinalValues = False
                        m_CompareFinalValues = False
                        m_WaitingForCompletion = False
                        m_NeedsContinuousTagsSet = True
                        RecipeConn_ConnectionState = ConnectionStateTypes.Closed
                        OASClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
                        If m_LogRecipes = True Then OASLogs.LogCustom("Recipe-" & m_Name, "Closing Connection from RecipeActive as false")
                        ' The command string and its empty argument array are enqueued inside one
                        ' lock so they stay adjacent in the queue.
                        SyncLock DataToSendQueue
                            DataToSendQueue.Enqueue("CloseConnection")
                            Dim NoneArray() As Object = {}
                            DataToSendQueue.Enqueue(NoneArray)
                        End SyncLock
                        ' These flags are raised only after both items are already in the queue.
                        NewDataAvialble = True
                        NewRecipeDataToSend_45 = True
                        NewRecipeDataToSend_Local = True
                    End If

                ' Both the enable flag and the tag name feed the same helper, so a change to
                ' either one re-evaluates the subscription.
                Case "UseTagValueToActivateRecipe", "TagForActivateRecipe"
                    ProcessTagValueToActivateRecipe()

                Case "TagForExecute"
                    ProcessTagValueForExecute()

                ' These connection settings need only a restart; no event tag depends on them.
                Case "DBProvider", "DBServerName", "DatabaseName", "TableName", "UseWinNTAuthentication", "TrustServerCertificate", "MySQLSSLMode",
                     "InfluxDBVersion", "InfluxDBUrl", "InfluxDBBucket", "InfluxDBOrg", "InfluxDBToken",
                     "DBUserName", "DBPassword"
                    m_DBConnNeedsRestart = True

                Case "UseTagValueForDBServerName", "TagForDBServerName"
                    ProcessTagValueForDBServerName()

                Case "UseTagValueForDatabaseName", "TagForDatabaseName"

                    ProcessTagValueForDatabaseName()

                Case "UseTagValueForTableName", "TagForTableName"

                    ProcessTagValueForTableName()

                Case "QueryString"
                    m_DBConnNeedsRestart = True

                Case "UseTagValueForQueryString", "TagForQueryString"
                    ProcessTagValueForQueryString()

                Case "TagNameField", "TagValueField"
                    m_DBConnNeedsRestart = True

                ' The execute tag is subscribed only while the execution type is EventDriven, so
                ' switching type adds or removes it.
                Case "ExecutionType"
                    ProcessTagValueForExecute()
                    m_DBConnNeedsRestart = True

                Case "ExecutionRate"

                Case "TimeOfDayToExecute"
                    ' Clears the record of the day last executed.
                    m_LastDayExecuted = 0

                Case "UseTagValueForConfirmation"

                Case "TagForConfirmation"

                Case "UseTagValueForErrors"

                Case "TagForErrors"

                Case "Timeout"

            End Select
            ' After a failure has set the error flag, the first later call that succeeds logs
            ' "Main OK" once and clears the flag.
            If m_SystemError17 = True Then
                m_SystemError17 = False
                OASLogs.LogSystemError(0, False, "Recipe", m_Name, "PropertyChanged", 17, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            ' A failure is logged with its stack frame under error number 17, and the flag is set
            ' so that recovery gets logged later.
            m_SystemError17 = True
            OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "PropertyChanged", 17, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub

    ''' <summary>
    ''' Each helper follows the same pattern: it adds the tag when the feature is enabled and a tag
    ''' name is set, and otherwise removes it. The matching _Added flag mirrors the result. The key
    ''' string must match the case label in DBEventTagUpdate exactly.
    ''' </summary>
    Private Sub ProcessTagValueToActivateRecipe()
        If m_UseTagValueToActivateRecipe = True And m_TagForActivateRecipe <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassRecipe_TagForActivateReci_" & m_Name, m_TagForActivateRecipe)
            m_OPCSystemsClassRecipe_TagForActivateReci_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForActivateReci_" & m_Name)
            m_OPCSystemsClassRecipe_TagForActivateReci_Added = False
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other helpers, this one is gated on the execution type being EventDriven rather
    ''' than on a Use flag.
    ''' </summary>
    Private Sub ProcessTagValueForExecute()
        If m_ExecutionType = ExecutionTypes.EventDriven And m_TagForExecute <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassRecipe_TagForExceuteXXXXX_" & m_Name, m_TagForExecute)
            m_OPCSystemsClassRecipe_TagForExceuteXXXXX_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForExceuteXXXXX_" & m_Name)
            m_OPCSystemsClassRecipe_TagForExceuteXXXXX_Added = False
        End If
    End Sub

    Private Sub ProcessTagValueForDBServerName()
        If m_UseTagValueForDBServerName = True And m_TagForDBServerName <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassRecipe_TagForDBServerName_" & m_Name, m_TagForDBServerName)
            m_OPCSystemsClassRecipe_TagForDBServerName_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForDBServerName_" & m_Name)
            m_OPCSystemsClassRecipe_TagForDBServerName_Added = False
        End If
    End Sub

    Private Sub ProcessTagValueForDatabaseName()
        If m_UseTagValueForDatabaseName = True And m_TagForDatabaseName <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassRecipe_TagForDatabaseName_" & m_Name, m_TagForDatabaseName)
            m_OPCSystemsClassRecipe_TagForDatabaseName_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForDatabaseName_" & m_Name)
            m_OPCSystemsClassRecipe_TagForDatabaseName_Added = False
        End If
    End Sub

    Private Sub ProcessTagValueForTableName()
        If m_UseTagValueForTableName = True And m_TagForTableName <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassRecipe_TagForTableNameXXX_" & m_Name, m_TagForTableName)
            m_OPCSystemsClassRecipe_TagForTableNameXXX_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForTableNameXXX_" & m_Name)
            m_OPCSystemsClassRecipe_TagForTableNameXXX_Added = False
        End If
    End Sub

    ''' <summary>
    ''' The query-string tag is routed back to m_QueryStringToUse in DBEventTagUpdate, not to the
    ''' QueryString setting.
    ''' </summary>
    Private Sub ProcessTagValueForQueryString()
        If m_UseTagValueForQueryString = True And m_TagForQueryString <> "" Then
            OASEventTags.AddEventTag("OPCSystemsClassRecipe_TagForQueryStringX_" & m_Name, m_TagForQueryString)
            m_OPCSystemsClassRecipe_TagForQueryStringX_Added = True
        Else
            OASEventTags.RemoveEventTag("OPCSystemsClassRecipe_TagForQueryStringX_" & m_Name)
            m_OPCSystemsClassRecipe_TagForQueryStringX_Added = False
        End If
    End Sub

    ''' <summary>
    ''' Called with every event-tag update. It ignores updates for other recipes and bad-quality
    ''' values, then branches on the full key to apply the value.
    ''' </summary>
    Friend Sub DBEventTagUpdate(ByVal TargetName As String, ByVal Value As Object, ByVal TagQuality As Boolean, ByVal TimeStamp As Date)

        'This needs to update the appropriate recipe setting of the recipe to which the TargetName corresponds.

        Try
            ' Every key prefix is exactly 41 characters. For example,
            ' "OPCSystemsClassRecipe_TagForDBServerName_Mix1" has length 45, and Substring(41)
            ' gives "Mix1". Shorter targets cannot carry a name.
            If TargetName.Length < 42 Then Exit Sub
            Dim RecipeName As String = TargetName.Substring(41)
            If RecipeName <> m_Name Then Exit Sub

            ' Values with bad quality are dropped without updating any state, including the stored
            ' trigger value.
            If TagQuality = False Then Exit Sub

            Try
                Dim NewString As String

                Select Case TargetName

                    Case "OPCSystemsClassRecipe_TagForActivateReci_" & RecipeName
                        ' The settings are checked again because an update may arrive after the
                        ' feature was disabled or the tag was cleared.
                        If m_UseTagValueToActivateRecipe = True And m_TagForActivateRecipe <> "" Then
                            If CBool(Value) Then
                                'If bool is true then make it true
                                Me.RecipeActive = True
                            Else
                                Me.RecipeActive = False
                            End If
                        End If

                    Case "OPCSystemsClassRecipe_TagForExceuteXXXXX_" & RecipeName
                        If m_ExecutionType = ExecutionTypes.EventDriven And m_TagForExecute <> "" Then
                            ' Triggers are evaluated only while the recipe and the runtime are
                            ' both active. Otherwise the value is not even stored as the previous
                            ' value.
                            If m_RecipeActive = True And m_OPCSystemsRuntimeActive = True Then

                                Dim ExecuteNow As Boolean = False

                                ' If Value is Nothing, Value.GetType throws here and is caught, so
                                ' nothing executes and the previous value stays unchanged.
                                Try 'Need TryCatch block in case instrument was reset and reported a ushort value for tag of type int, causing a crash
                                    ' This is the first value since the last deactivation. A true
                                    ' Boolean or any nonzero integer executes at once, and the
                                    ' value is stored for later edge checks.
                                    If m_PreviousEventDrivenTagValue Is Nothing Then

                                        If Value.GetType Is GetType(Boolean) Then

                                            ExecuteNow = Convert.ToBoolean(Value)
                                            m_PreviousEventDrivenTagValue = ExecuteNow

                                        Else
                                            Try
                                                ' A value that cannot be converted to Long is
                                                ' swallowed. The previous value stays Nothing, so
                                                ' the next value is again treated as a first value.
                                                Dim TagAsLong As Long = Convert.ToInt64(Value)
                                                m_PreviousEventDrivenTagValue = TagAsLong

                                                If TagAsLong <> 0 Then
                                                    ExecuteNow = True
                                                End If
                                            Catch ex As Exception
                                            End Try
                                        End If
                                    Else
                                        If Value.GetType Is GetType(Boolean) Then

                                            Dim TagAsBool As Boolean = Convert.ToBoolean(Value)

                                            If m_PreviousEventDrivenTagValue.GetType Is GetType(Boolean) Then
                                                ' Boolean triggers fire only on a rising edge. With
                                                ' previous False and new True the recipe executes;
                                                ' True followed by True does not.
                                                ExecuteNow = TagAsBool And Not CBool(m_PreviousEventDrivenTagValue)
                                            Else
                                                ' The previous value was an integer, so there is no
                                                ' Boolean edge to compare against, and any True
                                                ' executes.
                                                ExecuteNow = TagAsBool
                                            End If

                                            m_PreviousEventDrivenTagValue = TagAsBool


                                        Else

                                            Try
                                                Dim TagAsLong As Long = Convert.ToInt64(Value)

                                                If m_PreviousEventDrivenTagValue.GetType Is GetType(Long) Then

                                                    ' Integer triggers fire when the value changes to a
                                                    ' nonzero number. With previous 3, a new 5 executes,
                                                    ' a repeated 5 does not, and 0 does not.
                                                    If CStr(TagAsLong) <> CStr(m_PreviousEventDrivenTagValue) Then
                                                        If TagAsLong <> 0 Then
                                                            ExecuteNow = True
                                                        End If
                                                    End If

                                                Else
                                                    If TagAsLong <> 0 Then
                                                        ExecuteNow = True
                                                    End If
                                                End If
                                                ' The new value is stored even when nothing
                                                ' executes, so a later change is measured against
                                                ' it.
                                                m_PreviousEventDrivenTagValue = TagAsLong
                                            Catch ex As Exception
                                            End Try

                                        End If
                                    End If

                                Catch ex As Exception

                                End Try

                                ' Execution is started only after the stored trigger value has
                                ' been updated.
                                If ExecuteNow = True Then StartExecute()

                            End If

                        End If

                    Case "OPCSystemsClassRecipe_TagForDBServerName_" & RecipeName
                        If m_UseTagValueForDBServerName = True And m_TagForDBServerName <> "" Then
                            Try
                                ' Values that CStr cannot convert are ignored, leaving the current
                                ' setting unchanged.
                                NewString = CStr(Value)
                                DBServerName = NewString
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassRecipe_TagForDatabaseName_" & RecipeName
                        If m_UseTagValueForDatabaseName = True And m_TagForDatabaseName <> "" Then
                            Try
                                NewString = CStr(Value)
                                DatabaseName = NewString
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassRecipe_TagForTableNameXXX_" & RecipeName
                        If m_UseTagValueForTableName = True And m_TagForTableName <> "" Then
                            Try
                                NewString = CStr(Value)
                                TableName = NewString
                            Catch ex As Exception
                            End Try
                        End If

                    Case "OPCSystemsClassRecipe_TagForQueryStringX_" & RecipeName
                        If m_UseTagValueForQueryString = True And m_TagForQueryString <> "" Then
                            Try
                                NewString = CStr(Value)
                                ' The query text is stored and marked ready. The stored
                                ' QueryString setting is left untouched.
                                m_QueryStringToUse = NewString
                                m_QueryStringReady = CBool(CStr(True))
                            Catch ex As Exception
                            End Try
                        End If

                End Select

            Catch ex As Exception
            End Try

            ' Same recovery-logging scheme as in PropertyChanged, using error number 18.
            If m_SystemError18 = True Then
                m_SystemError18 = False
                OASLogs.LogSystemError(0, False, "Recipe", m_Name, "DBEventTagUpdate", 18, "Main OK", False, False, "")
            End If
        Catch ex As Exception
            m_SystemError18 = True
            OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "DBEventTagUpdate", 18, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub

    ''' <summary>
    ''' Raw client values are dropped unless the recipe and the runtime are both active. Accepted
    ''' arrays are queued under a lock on the queue itself.
    ''' </summary>
    Friend Sub UpdateRawClientValues(ByVal localRawValues() As Object)
        If m_RecipeActive = True And m_OPCSystemsRuntimeActive = True Then
            SyncLock DataChangeRawValues
                DataChangeRawValues.Enqueue(localRawValues)
            End SyncLock
        End If
    End Sub

End Class
