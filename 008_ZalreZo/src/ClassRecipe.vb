' Holds one recipe's settings and run state and moves data between the recipe and its recipe
' connection. GetRecipeConnData empties the outgoing queue under a lock. SetReturndData checks
' that a returned array belongs to this connection instance, splits it into command and payload
' pairs, and hands each pair to the failure, read-values, confirmation or connection-state
' handling. SetFailure ends the current run and stops further reads for this instance. Each method
' sets an m_SystemErrorNN flag when it throws, and some later log a single "OK" entry and clear
' the flag once they succeed again.
Imports System.Net.Security
Imports Google.Protobuf
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports Newtonsoft.Json.Linq
Imports ToolboxVB

<Serializable>
Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable

    '****************************
    'System Error variables
    '****************************
    Private m_SystemErrorLinux01 As Boolean
    ''' <summary>
    ''' Each flag belongs to one method's error path: 01 to GetRecipeConnData, 02 to SetReturndData,
    ''' 03 to SetFailure. While a flag is True, the next successful run of that method may log a
    ''' recovery message and reset it.
    ''' </summary>
    Private m_SystemError01 As Boolean
    Private m_SystemError02 As Boolean
    Private m_SystemError03 As Boolean
    Private m_SystemError04 As Boolean
    Private m_SystemError05 As Boolean
    Private m_SystemError06 As Boolean
    Private m_SystemError07 As Boolean
    Private m_SystemError08 As Boolean
    Private m_SystemError09 As Boolean
    Private m_SystemError10 As Boolean
    Private m_SystemError11 As Boolean
    Private m_SystemError12 As Boolean
    Private m_SystemError13 As Boolean
    Private m_SystemError14 As Boolean
    Private m_SystemError15 As Boolean
    Private m_SystemError16 As Boolean
    Private m_SystemError17 As Boolean
    Private m_SystemError18 As Boolean
    Private m_SystemError19 As Boolean
    Private m_SystemError20 As Boolean
    Private m_SystemError21 As Boolean
    Private m_SystemError22 As Boolean
    Private m_SystemError23 As Boolean
    Private m_SystemError24 As Boolean
    Private m_SystemError25 As Boolean
    Private m_SystemError26 As Boolean
    Private m_SystemError27 As Boolean
    Private m_SystemError28 As Boolean
    Private m_SystemError29 As Boolean
    Private m_SystemError30 As Boolean
    Private m_SystemError31 As Boolean
    Private m_SystemError32 As Boolean
    Private m_SystemError33 As Boolean
    Private m_SystemError34 As Boolean
    Private m_SystemError35 As Boolean
    Private m_SystemError36 As Boolean
    Private m_SystemError37 As Boolean
    Private m_SystemError38 As Boolean
    Private m_SystemError39 As Boolean
    Private m_SystemError40 As Boolean
    Private m_SystemError41 As Boolean
    Private m_SystemError42 As Boolean
    Private m_SystemError43 As Boolean
    Private m_SystemError44 As Boolean
    Private m_SystemError45 As Boolean
    Private m_SystemError46 As Boolean
    Private m_SystemError47 As Boolean
    Private m_SystemError48 As Boolean
    Private m_SystemError49 As Boolean
    Private m_SystemError50 As Boolean
    Private m_SystemError51 As Boolean
    Private m_SystemError52 As Boolean
    Private m_SystemError53 As Boolean
    Private m_SystemError54 As Boolean
    Private m_SystemError55 As Boolean
    Private m_SystemError56 As Boolean
    Private m_SystemError57 As Boolean
    Private m_SystemError58 As Boolean
    Private m_SystemError59 As Boolean
    Private m_SystemError60 As Boolean
    Private m_SystemError61 As Boolean
    Private m_SystemError62 As Boolean
    Private m_SystemError63 As Boolean
    Private m_SystemError64 As Boolean
    Private m_SystemError65 As Boolean
    Private m_SystemError66 As Boolean
    Private m_SystemError67 As Boolean
    Private m_SystemError68 As Boolean
    Private m_SystemError69 As Boolean
    Private m_SystemError70 As Boolean
    Private m_SystemError71 As Boolean
    Private m_SystemError72 As Boolean
    Private m_SystemError73 As Boolean
    Private m_SystemError74 As Boolean
    Private m_SystemError75 As Boolean
    Private m_SystemError76 As Boolean
    Private m_SystemError77 As Boolean
    Private m_SystemError78 As Boolean
    Private m_SystemError79 As Boolean
    Private m_SystemError80 As Boolean
    Private m_SystemError81 As Boolean
    Private m_SystemError82 As Boolean
    Private m_SystemError83 As Boolean
    Private m_SystemError84 As Boolean
    Private m_SystemError85 As Boolean
    Private m_SystemError86 As Boolean
    Private m_SystemError87 As Boolean
    Private m_SystemError88 As Boolean
    Private m_SystemError89 As Boolean
    Private m_SystemError90 As Boolean
    Private m_SystemError91 As Boolean
    Private m_SystemError92 As Boolean
    Private m_SystemError93 As Boolean
    Private m_SystemError94 As Boolean
    Private m_SystemError95 As Boolean
    Private m_SystemError96 As Boolean
    Private m_SystemError97 As Boolean
    Private m_SystemError98 As Boolean
    Private m_SystemError99 As Boolean


    ''' <summary>
    ''' The recipe name is used in every log entry as the "Recipe-" custom log category and as the
    ''' object name in system error logs.
    ''' </summary>
    Private m_Name As String
    Private m_OEMCode As String
    Private m_TagForActivateRecipe As String
    'Install new variables
    Private m_DBProvider As DBProviderTypes
    Private m_DatabaseName As String
    Private m_TableName As String

    Private m_TableNameComplete As String     'Contains TableName as was entered (minus brackets)
    Private m_TableNameClean As String        'Does not contain schema or shortname, just table name or if also has schema, then just the schema and table name
    Private m_TableCleanShortName As String
    Private m_TableNameCompleteFinal As String   'Contains the actual final name of the table after replacing <ShortName> with the ShortName, 
    'actually by definition the final table name should not contain <ShortName>, but here for completeness

    Private m_DBUserName As String
    Private m_DBPassword As String
    Private m_TagForDBServerName As String
    Private m_TagForDatabaseName As String
    Private m_TagForTableName As String
    Private m_TagForExecute As String         'Only needed when running as RecipeTypes.GenerateRead
    Private m_QueryStringForDelete As String
    Private m_QueryString As String           'Build the complete query string to be sent to the DB for both GenerateWrite and GenerateRead
    Private m_UseTagValueForQueryString As Boolean
    Private m_TagForQueryString As String
    Private m_TimeOfDayToExecute As TimeSpan
    Private m_UseTagValueForConfirmation As Boolean
    Private m_TagForConfirmation As String
    Private m_UseTagValueForErrors As Boolean
    Private m_TagForErrors As String
    Private m_WriteAlwaysWithNoCheck As Boolean
    Private m_AllowDeleteWithoutOrderBy As Boolean
    Private m_SkipNullDBValues As Boolean
    Private m_KeepDBConnectionOpen As Boolean
    Private m_UseStoredProcedure As Boolean
    ''' <summary>
    ''' Run-state fields. SetFailure clears m_AllValuesWritten and m_WaitingForCompletion and sets
    ''' m_StoppedOnFailure, which marks the run as ended by an error.
    ''' </summary>
    Private m_PreviousEventDrivenTagValue As Object
    Private m_WaitingForCompletion As Boolean
    Private m_ProcessValuesReportCount As Int32
    Private m_AllValuesWritten As Boolean
    Private m_StoppedOnFailure As Boolean

    Private m_VisionaryDataArrays As ClassRecipeVisionary

    'Keeps from logging missing tags / values multiple times


    Friend ReadOnly Property SavedWithMongoDBNumberBefore22 As Boolean
        Get
            'With an older saved version number the MongoDB2 driver number = 6
            Return m_SavedVersionNumber >= 0 AndAlso m_SavedVersionNumber <= 25 AndAlso m_SavedProviderNumber = 6
        End Get
    End Property

    'Previously the provider numbers were defined in ClassFENREVELProperties so with an older saved version we need to convert

    Friend Function UseProviderNumberBefore22() As Boolean
        ' Only saved version numbers 0 through 25 use the old provider numbering. Any other saved
        ' version keeps the current provider and reports no change.
        If m_SavedVersionNumber < 0 OrElse m_SavedVersionNumber > 25 Then Return False
        ' The saved number is converted, then set to -1. After this call
        ' SavedWithMongoDBNumberBefore22 can no longer return True, because it needs the saved
        ' number to equal 6. Callers that need that property must read it before calling this
        ' function.
        Dim ProviderType As DBProviderTypes = ProviderNumbersBefore22.ToCurrent(m_SavedProviderNumber)
        m_SavedProviderNumber = -1
        ' Returns True only when the converted provider differs from the current one, so the
        ' caller can tell whether the settings really changed.
        If ProviderType = m_DBProvider Then Return False

        ' The database provider and the data log provider type are set together so the two stay
        ' consistent after conversion.
        m_DBProvider = ProviderType
        m_DataLogProviderType = ProviderType
        Return True
    End Function

    ''' <summary>
    ''' Drops any outgoing data that has not been collected yet and clears the new-data flag.
    ''' GetRecipeConnData will then return an empty array until more data is queued.
    ''' </summary>
    Friend Sub ClearRecipeConnData()
        NewDataAvialble = False
        If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "ClearRecipeConnData")
        ' Locks the same queue object as GetRecipeConnData, so a clear cannot interleave with a
        ' copy-and-drain.
        SyncLock DataToSendQueue
            DataToSendQueue.Clear()
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns a snapshot of the queued outgoing items and empties the queue in the same locked
    ''' step, so no item is returned twice. It returns Nothing only when an exception is caught.
    ''' </summary>
    Friend Function GetRecipeConnData() As Object

        Try
            ' The flag is cleared before the drain. Data queued after this point is handled by
            ' whatever code sets the flag again.
            NewDataAvialble = False
            Dim ReturnArray() As Object
            If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "GetRecipeConnData")

            SyncLock DataToSendQueue
                Dim Count As Int32 = DataToSendQueue.Count
                ' ReDim with upper bound Count - 1 yields an empty array when Count is 0, so
                ' callers get a zero-length array rather than Nothing. For example, 3 queued items
                ' give indices 0 to 2.
                ReDim ReturnArray(0 To Count - 1)
                If Count > 0 Then
                    DataToSendQueue.CopyTo(ReturnArray, 0)
                    DataToSendQueue.Clear()
                End If
                Return ReturnArray
            End SyncLock

        Catch ex As Exception
            m_SystemError01 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "GetData", 1, "GetRecipeConnData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Expects element 0 to hold this connection's instance GUID as a string, followed by pairs of
    ''' a command name and an Object array payload.
    ''' </summary>
    Friend Sub SetReturndData(objectArrays() As Object)

        Try
            If objectArrays Is Nothing Then Exit Sub
            ' An empty array has no GUID to check, so it is ignored the same way as Nothing.
            If objectArrays.GetLength(0) < 1 Then Exit Sub
            ' Arrays stamped with another connection instance's GUID, such as replies from an
            ' earlier connection, are dropped without any processing.
            If CType(objectArrays(0), String) <> RecipeConnInstanceGUID Then Exit Sub

            ' The pair count leaves out the GUID element. For example, a length of 5 gives (5 - 1)
            ' / 2 = 2 pairs, at indices 1-2 and 3-4. A length of 1 gives 0 pairs, and only the
            ' recovery check below runs.
            Dim Count As Int32 = CInt((objectArrays.GetLength(0) - 1) / 2)
            If Count > 0 Then
                Dim index As Integer = 1
                Dim sCmdTag As String
                Dim ValuesArray() As Object
                For i As Int32 = 0 To Count - 1
                    sCmdTag = CType(objectArrays(index), String)
                    index += 1
                    ValuesArray = CType(objectArrays(index), Object())
                    index += 1
                    ' Command names are matched exactly, and any unknown name is skipped with no
                    ' log entry.
                    Select Case sCmdTag
                        Case "Failure"
                            ' Failure payload layout: [0] is the error code, [1] is the open
                            ' index, [2] is the new connection state. The state is applied only
                            ' when [1] matches the current m_OpenIndex, compared as strings.
                            ' SetFailure runs whether or not the index matches.
                            Dim ErrorCode As Int32 = CType(ValuesArray(0), Int32)
                            If CStr(m_OpenIndex) = CStr(ValuesArray(1)) Then
                                If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "SetReturndData: Failure: RecipeConn_ConnectionState before set: " & RecipeConn_ConnectionState.ToString)
                                RecipeConn_ConnectionState = CType(ValuesArray(2), ConnectionStateTypes)
                                If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "SetReturndData: Failure: RecipeConn_ConnectionState changed to: " & RecipeConn_ConnectionState.ToString)
                            End If
                            SetFailure(ErrorCode)
                        Case "ReadValuesReturned"
                            SetReadValuesReturned(ValuesArray)
                        Case "SetConfirmation"
                            ' SetConfirmation payload layout: [0] is the confirmed flag, [1] is
                            ' the open index, [2] is the connection state. As with Failure, the
                            ' confirmation is passed on even when the index does not match.
                            Dim Confirmed As Boolean = CType(ValuesArray(0), Boolean)      'Need array(0) = true / false
                            If CStr(m_OpenIndex) = CStr(ValuesArray(1)) Then
                                If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "SetReturndData: SetConfirmation: RecipeConn_ConnectionState before set: " & RecipeConn_ConnectionState.ToString)
                                RecipeConn_ConnectionState = CType(ValuesArray(2), ConnectionStateTypes)
                                If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "SetReturndData: SetConfirmation: RecipeConn_ConnectionState changed to: " & RecipeConn_ConnectionState.ToString)
                            End If
                            SetConfirmation(Confirmed)
                        Case "ConnectionState"
                            ' ConnectionState payload layout: [0] is the open index, [1] is the
                            ' state. A report carrying an index that does not match m_OpenIndex is
                            ' ignored.
                            If CStr(m_OpenIndex) = CStr(ValuesArray(0)) Then
                                If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "SetReturndData: ConnectionState: RecipeConn_ConnectionState before set: " & RecipeConn_ConnectionState.ToString)
                                RecipeConn_ConnectionState = CType(ValuesArray(1), ConnectionStateTypes)
                                If m_LogRecipes Then FENREVELLogs.LogCustom("Recipe-" & m_Name, "SetReturndData: ConnectionState: RecipeConn_ConnectionState changed to: " & RecipeConn_ConnectionState.ToString)
                            End If
                    End Select
                Next

            End If

            ' The recovery message is written only on the first successful pass after an
            ' exception, so repeated successes do not fill the log.
            If m_SystemError02 Then
                m_SystemError02 = False
                FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "SetData", 2, "SetReturnedData: Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError02 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "SetData", 2, "SetReturnedData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub


    ''' <summary>
    ''' Ends the current run after an error. It resets the completion flags, optionally publishes
    ''' the error code to a tag, marks the recipe as stopped, and removes this instance's GUID from
    ''' client tag reads.
    ''' </summary>
    Friend Sub SetFailure(ByVal errorCodeToWrite As Int32)

        Try
            m_AllValuesWritten = False
            m_WaitingForCompletion = False

            ' An empty tag name skips the error write even when m_UseTagValueForErrors is True.
            If m_UseTagValueForErrors And m_TagForErrors <> "" Then     'The ErrorCode tag is optional
                ' Tag names beginning with \\ are written at once through RecipeClientTags as
                ' one-element arrays. All other names are queued through FENREVELWriteTagValues.
                If m_TagForErrors.StartsWith("\\") Then
                    ' In VB, (0) declares one-element arrays, so exactly one tag and its value are
                    ' written together.
                    Dim TagsArray(0) As String
                    Dim ValuesArray(0) As Object
                    TagsArray(0) = m_TagForErrors
                    ValuesArray(0) = errorCodeToWrite
                    FENREVELClientTags.RecipeClientTags.WriteValues(TagsArray, ValuesArray)
                Else
                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, errorCodeToWrite)
                End If
            End If

            'At this point we do not need to trigger a SetTagValue since the DBErrors.Execute tag value was already set.
            m_StoppedOnFailure = True                                       'Set now in case we are between reads and writes
            m_NeedsContinuousTagsSet = True                                      'The execute tag may need to be re-added
            FENREVELClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)  'Make sure no more values are read once we see a failure

            ' Clears the exception flag and logs recovery once, using the same pattern as
            ' SetReturndData.
            If m_SystemError03 Then
                m_SystemError03 = False
                FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "SetFailure", 3, "SetFailure: Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError03 = True
            FENREVELLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "SetFailure", 3, "SetFailure: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub

End Class
