' Manages data-logging groups: removing them, adding fields and tag aliases, testing a group's
' connection, verifying its table and setting its parameters, each behind a user-permission check.
' The Secure* entry points call OASUsers.ValidUserID with a permission name, then pass the request
' to a local* method. A local* method does the work on the calling thread when CallDirectly is
' True or OASRuntime.m_Stopped is set. Otherwise it places a ClassNameAndObject (operation name,
' payload, new GUID) on the shared m_DBConfigQueue and polls m_DBConfigResponses every 50 ms for
' the reply with that GUID. Replies are string arrays led by "Success" or "Error", with an error
' message in the second element.
Imports BrilaRel

Partial Class OASDataLog

    ''' <summary>
    ''' Exceptions are logged when error logging is on and then passed on, so the caller reports
    ''' the failure.
    ''' </summary>
    Private Shared Sub AddDataLoggingTagAliases(TagNames() As String, TagAliases() As String, ByRef DB As ClassDB, CallDirectly As Boolean)
        Try
            ' The call goes straight to the given ClassDB instance and never passes through
            ' m_DBConfigQueue, unlike the local* methods below.
            DB.AddDataLoggingTagAliases(TagNames, TagAliases)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: AddDataLoggingTagAliases: Main Exception: " & ex.Message)
            ' A bare Throw rethrows the same exception with its stack trace, after the log entry
            ' has been written.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Needs the "SetDataLoggingParameter" permission. On success it returns
    ''' localAddDataLoggingField's array unchanged. A denial or an exception becomes a two-element
    ''' {"Error", message} array, so no exception reaches the caller.
    ''' </summary>
    Friend Shared Function SecureAddDataLoggingField(SecUserName As String, SecPasswordEncrypted As String, FieldName As String, TagName As String, DataType As String, StringLength As Integer, DBName As String, CallDirectly As Boolean) As String()
        Dim errMessage As String = ""
        ' In VB, errResponse(1) declares two slots, indices 0 and 1: the status and the message.
        Dim errResponse(1) As String
        Try
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", errMessage, False) = False Then
                errResponse(0) = "Error"
                ' errMessage is appended after two line breaks, so whatever text ValidUserID
                ' leaves in it reaches the caller.
                errResponse(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            Else
                Dim resp() As String = Nothing
                resp = localAddDataLoggingField(FieldName, TagName, DataType, StringLength, DBName, CallDirectly)
                Return resp
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataLoggingField: Main Exception: " & ex.Message)
            errResponse(0) = "Error" : errResponse(1) = "Error Setting Data Logging Group Parameter"
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Plural form of the field add. The four arrays go to localAddDataLoggingFields unchanged,
    ''' with no length or null check here. Any exception from that call is logged and turned into
    ''' "Error Adding Data Logging Fields".
    ''' </summary>
    Friend Shared Function SecureAddDataLoggingFields(SecUserName As String, SecPasswordEncrypted As String, FieldNames() As String, TagNames() As String, DataTypes() As String, StringLengths() As Integer, DBName As String, CallDirectly As Boolean) As String()
        Dim errMessage As String = ""
        Dim errResponse(1) As String
        Try
            'check validity of user
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", errMessage, False) = False Then
                errResponse(0) = "Error"
                errResponse(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            End If

            Return localAddDataLoggingFields(FieldNames, TagNames, DataTypes, StringLengths, DBName, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataLoggingFields: Main Exception: " & ex.Message)
            errResponse(0) = "Error" : errResponse(1) = "Error Adding Data Logging Fields"
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Same permission and reply shape as SecureAddDataLoggingField, for a single tag alias.
    ''' </summary>
    Friend Shared Function SecureAddDataLoggingTagAlias(SecUserName As String, SecPasswordEncrypted As String, TagName As String, TagAlias As String, DBName As String, CallDirectly As Boolean) As String()
        Dim errMessage As String = ""
        Dim errResponse(1) As String
        Try
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", errMessage, False) = False Then
                errResponse(0) = "Error"
                errResponse(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            Else
                Dim resp() As String = Nothing
                resp = localAddDataLoggingTagAlias(TagName, TagAlias, DBName, CallDirectly)
                Return resp
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataLoggingTagAlias: Main Exception: " & ex.Message)
            errResponse(0) = "Error" : errResponse(1) = "Error Setting Data Logging Group Parameter"
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Batch form: both arrays go to localAddDataLoggingTagAliases as given.
    ''' </summary>
    Friend Shared Function SecureAddDataLoggingTagAliases(SecUserName As String, SecPasswordEncrypted As String, TagNames() As String, TagAliases() As String, DBName As String, CallDirectly As Boolean) As String()
        Dim errMessage As String = ""
        Dim errResponse(1) As String
        Try
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", errMessage, False) = False Then
                errResponse(0) = "Error"
                errResponse(1) = "Invalid Security Access for Setting Data Logging Group Parameter" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            Else
                Return localAddDataLoggingTagAliases(TagNames, TagAliases, DBName, CallDirectly)
            End If
        Catch ex As Exception
            ' The log label reads SecureAddDataLoggingTagAlias, so entries from this method and
            ' the single-alias method share one name.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureAddDataLoggingTagAlias: Main Exception: " & ex.Message)
            errResponse(0) = "Error" : errResponse(1) = "Error Setting Data Logging Group Parameter"
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Deleting a group needs the separate "DeleteDataLoggingGroup" permission, not the
    ''' SetDataLoggingParameter one.
    ''' </summary>
    Friend Shared Function SecureRemoveDB(SecUserName As String, SecPasswordEncrypted As String, DBName As String, CallDirectly As Boolean) As String()
        Dim errMessage As String = ""
        Dim errResponse(1) As String

        Try
            'check validity of user
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteDataLoggingGroup", errMessage, False) = False Then
                errResponse(0) = "Error"
                errResponse(1) = "Invalid Security Access for Deleting Data Logging Group" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            End If

            Return localRemoveDB(DBName, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureRemoveDB: Main Exception: " & ex.Message)
            errResponse(0) = "Error" : errResponse(1) = "Error Deleting Data Logging Group"
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Needs only the read permission "GetDataLoggingParameter". It uses a lowercase "error"
    ''' status. It never queues, so the test runs on the calling thread, and its failures are
    ''' returned without being logged.
    ''' </summary>
    Friend Shared Function SecureTestDBConnection(SecUserName As String, SecPasswordEncrypted As String, DBName As String) As String()
        Dim errMessage As String = ""
        Dim errResponse(1) As String

        Try
            'check validity of user
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", errMessage, False) = False Then
                errResponse(0) = "error"
                errResponse(1) = "Invalid Security Access for Testing the Data Logging Connection" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            End If

            ' Check if DBName is empty
            If DBName = "" Then
                ' Guards before the lookup. In VB, = "" is also True for a Nothing string, so a
                ' missing name lands here as well.
                errResponse(0) = "error"
                errResponse(1) = "No logging group specified."
                Return errResponse
            End If

            ' Try to get the DB instance by name
            Dim db As ClassDB = Nothing
            Try
                ' A throwing lookup is treated like a Nothing result, so both cases give the same
                ' "not found" reply below.
                db = DBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            ' If the DB instance is not found, return an error
            If db Is Nothing Then
                errResponse(0) = "error"
                ' The doubled quotes produce literal quotes; for DBName Line1 the text reads: Data
                ' Logging group "Line1" was not found.
                errResponse(1) = "Data Logging group """ & DBName & """ was not found. Save the group before testing its connection."
                Return errResponse
            End If

            ' If everything is fine, test the connection using the DB instance
            Return db.TestConnection()
        Catch ex As Exception
            ' If there's an error, return the error message
            errResponse(0) = "error"
            ' The exception text goes back to the caller as-is.
            errResponse(1) = "Error testing the database connection: " & ex.Message
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Returns Object rather than String(). Failures are anonymous objects with status and message
    ''' properties, and success returns whatever db.VerifyTable gives back, so callers must handle
    ''' both shapes.
    ''' </summary>
    Friend Shared Function SecureVerifyTable(SecUserName As String, SecPasswordEncrypted As String, DBName As String) As Object
        Dim errMessage As String = ""

        Try
            'check validity of user
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", errMessage, False) = False Then
                ' Same permission and guards as SecureTestDBConnection, but each failure is an
                ' anonymous object instead of a string array.
                Return New With {.status = "error", .message = "Invalid Security Access for Verifying the Data Logging Table" & vbNewLine & vbNewLine & errMessage}
            End If

            ' Check if DBName is empty
            If DBName = "" Then
                Return New With {.status = "error", .message = "No logging group specified."}
            End If

            Dim db As ClassDB = Nothing
            Try
                db = DBs.GetDB(DBName)
            Catch
                db = Nothing
            End Try

            If db Is Nothing Then
                Return New With {.status = "error", .message = "Data Logging group """ & DBName & """ was not found. Save the group before verifying its table."}
            End If

            ' The ClassDB's own result is passed through untouched.
            Return db.VerifyTable()
        Catch ex As Exception
            Return New With {.status = "error", .message = "Error verifying the table: " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' Rejects a blank name before anything is queued, so no worker round trip is spent on it.
    ''' </summary>
    Private Shared Function localRemoveDB(DBName As String, CallDirectly As Boolean) As String()
        Dim errResponse(1) As String
        Try
            If DBName = "" Then
                errResponse(0) = "Error"
                errResponse(1) = "Cannot Delete Data Logging Group, Logging Group Name is Blank"
                Return errResponse
            End If

            ' Or evaluates both operands. When either flag is True, the removal runs here,
            ' synchronously.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localRemoveDBProcess(DBName)
            Else
                ' The GUID is the key that picks this request's reply out of m_DBConfigResponses
                ' among replies to other callers.
                Dim tempID As String = Guid.NewGuid.ToString
                ' Enqueues happen under a lock on the queue object, so concurrent callers cannot
                ' interleave inside Enqueue.
                SyncLock m_DBConfigQueue
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("localRemoveDB", DBName, tempID))
                End SyncLock

                ' Do…Loop While sleeps before the first check, so every queued call waits at least
                ' 50 ms. The loop ends only once a reply keyed by tempID appears.
                Do
                    System.Threading.Thread.Sleep(50)
                Loop While m_DBConfigResponses.ContainsKey(tempID) = False

                Dim resp As ClassNameAndObject = m_DBConfigResponses.Item(tempID)
                ' The reply is removed once read, so the dictionary keeps no entry for a finished
                ' request.
                m_DBConfigResponses.Remove(tempID)

                Return resp.Value
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDB: Main Exception: " & ex.Message)
            errResponse = New String() {"Error", "Error Removing Data Logging Group"}
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Converts DBs.RemoveDB's Boolean into a reply. Success is a one-element array, so callers
    ''' must check the length before reading index 1.
    ''' </summary>
    Private Shared Function localRemoveDBProcess(DBName As String) As String()
        Dim errResponse(1) As String
        Try
            If DBs.RemoveDB(DBName) Then
                Return New String() {"Success"}
            Else
                errResponse(0) = "Error"
                errResponse(1) = "Cannot Delete Data Logging Group"
                Return errResponse
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDB: Main Exception: " & ex.Message)
            errResponse = New String() {"Error", "Error Removing Data Logging Group"}
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Batch removal under the same "DeleteDataLoggingGroup" permission as SecureRemoveDB.
    ''' </summary>
    Friend Shared Function SecureRemoveDBs(SecUserName As String, SecPasswordEncrypted As String, DBNames() As String, CallDirectly As Boolean) As String()
        Dim errMessage As String = ""
        Dim errResponse(1) As String

        Try
            'check validity of user
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteDataLoggingGroup", errMessage, False) = False Then
                errResponse(0) = "Error"
                errResponse(1) = "Invalid Security Access for Deleting Data Logging Groups" & vbNewLine & vbNewLine & errMessage
                Return errResponse
            End If

            Return localRemoveDBs(DBNames, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureRemoveDBs: Main Exception: " & ex.Message)
            errResponse(0) = "Error" : errResponse(1) = "Error Deleting Data Logging Groups"
            Return errResponse
        End Try
    End Function

    Private Shared Function localRemoveDBs(DBNames() As String, CallDirectly As Boolean) As String()
        Dim errResponse(1) As String
        Try
            ' An empty array is rejected here. A Nothing array throws at GetLength, which the
            ' Catch turns into "Error deleting data logging groups".
            If DBNames.GetLength(0) < 1 Then
                errResponse(0) = "Error"
                errResponse(1) = "Cannot Delete Data Logging Groups, Logging Group Names are not specified"
                Return errResponse
            End If

            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localRemoveDBsProcess(DBNames)
            Else
                Dim tempID As String = Guid.NewGuid.ToString
                SyncLock m_DBConfigQueue
                    ' The whole name array travels as one payload, so the batch is one queued
                    ' request rather than one per group.
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("localRemoveDBs", DBNames, tempID))
                End SyncLock

                Do
                    System.Threading.Thread.Sleep(50)
                Loop While m_DBConfigResponses.ContainsKey(tempID) = False

                Dim resp As ClassNameAndObject = m_DBConfigResponses.Item(tempID)
                m_DBConfigResponses.Remove(tempID)

                Return resp.Value
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDBs: Main Exception: " & ex.Message)
            errResponse = New String() {"Error", "Error deleting data logging groups"}
            Return errResponse
        End Try
    End Function

    Private Shared Function localRemoveDBsProcess(DBNames() As String) As String()
        Dim errResponse(1) As String
        Try
            Dim success As Boolean = True
            Dim DBName As String
            Dim index As Integer = 0

            ' Each name is tried even after an earlier failure, and success stays True only if all
            ' calls return True. For {"A","B","C"} with B failing, A and C are removed and the
            ' reply is "Could not delete one or more". A thrown exception instead jumps to the
            ' Catch, and names after it are not tried.
            For index = 0 To DBNames.GetLength(0) - 1
                DBName = DBNames(index)
                If DBs.RemoveDB(DBName) = False Then success = False
            Next

            If success Then
                Return New String() {"Success"}
            Else
                errResponse(0) = "Error"
                errResponse(1) = "Could not delete one or more of the Data Logging Groups"
                Return errResponse
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localRemoveDBs: Main Exception: " & ex.Message)
            errResponse = New String() {"Error", "Error deleting data logging groups"}
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' The five arguments are packed by position (0 types, 1 values, 2 name, 3 version, 4 adding),
    ''' so the queue consumer must unpack in that order. The operation name is
    ''' "SetDB_Parameter_Values", without the local prefix. Only the queued path is inside this Try.
    ''' </summary>
    Private Shared Function localSetDB_Parameter_Values(ParameterTypes() As String, Values() As Object, DBName As String, Version As Integer, Adding As Boolean, CallDirectly As Boolean) As String()
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return localSetDB_Parameter_ValuesProcess(ParameterTypes, Values, DBName, Version, Adding)
        Else
            Try
                Dim send(4) As Object
                send(0) = ParameterTypes : send(1) = Values : send(2) = DBName : send(3) = Version : send(4) = Adding
                Dim tempID As String = Guid.NewGuid.ToString
                SyncLock m_DBConfigQueue
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("SetDB_Parameter_Values", send, tempID))
                End SyncLock

                Do
                    System.Threading.Thread.Sleep(50)
                Loop While m_DBConfigResponses.ContainsKey(tempID) = False

                Dim resp As ClassNameAndObject = m_DBConfigResponses.Item(tempID)
                m_DBConfigResponses.Remove(tempID)

                Return resp.Value
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Values: Main Exception: " & ex.Message)
                Return New String() {"Error", "Error setting data logging parameter values"}
            End Try
        End If
    End Function

    ''' <summary>
    ''' Adding chooses the rule. With Adding True the group must not exist yet and is created first;
    ''' with Adding False it must already exist. Either mismatch returns an error before any
    ''' parameter is touched.
    ''' </summary>
    Private Shared Function localSetDB_Parameter_ValuesProcess(ParameterTypes() As String, Values() As Object, DBName As String, Version As Integer, Adding As Boolean) As String()
        Dim saveData As Boolean = False
        Dim errResponse(1) As String
        Try
            Dim success As Boolean = True
            Dim DB As ClassDB
            Try
                DB = DBs.GetDB(DBName)
            Catch ex As Exception
                DB = Nothing
            End Try

            If DB Is Nothing Then
                If Adding Then
                    ' The add's reply is checked two ways. Nothing fails, and a first element
                    ' other than "Success" fails with resp(1) prefixed by DBName, which assumes
                    ' such a reply has two elements.
                    Dim resp() As String = localAddDB(DBName, True)
                    If resp Is Nothing Then
                        errResponse(0) = "Error"
                        errResponse(1) = "Cannot Add Data Logging Group " & DBName
                        Return errResponse
                    ElseIf resp(0) <> "Success" Then
                        errResponse(0) = "Error"
                        errResponse(1) = DBName & " " & resp(1)
                        Return errResponse
                    End If

                    Try
                        ' The group is looked up again after creation. A lookup that throws or
                        ' returns Nothing still yields the "does not exist" error.
                        DB = DBs.GetDB(DBName)
                    Catch
                        errResponse(0) = "Error"
                        errResponse(1) = "Cannot Set Data Logging Parameters, Data Logging Group " & DBName & " does not exist"
                        Return errResponse
                    End Try

                    If DB Is Nothing Then
                        errResponse(0) = "Error"
                        errResponse(1) = "Cannot Set Data Logging Parameters, Data Logging Group " & DBName & " does not exist"
                        Return errResponse
                    End If
                Else
                    errResponse(0) = "Error"
                    errResponse(1) = "Cannot Set Data Logging Parameters, Data Logging Group " & DBName & " does not exist"
                    Return errResponse
                End If
            ElseIf Adding = True Then
                errResponse(0) = "Error"
                errResponse(1) = "Cannot Add Data Logging Group " & DBName & " it already exists."
                Return errResponse
            End If

            ' The loop count comes from Values, and ParameterTypes is read at the same index. If
            ' ParameterTypes is shorter, the out-of-range read throws inside the inner Try, so
            ' that parameter counts as a failure and the loop goes on.
            For index As Integer = 0 To Values.GetLength(0) - 1
                Try
                    ' Each value is applied with CallDirectly True, so it runs here and is not
                    ' queued again. Only an exception clears success; a False return does not. A
                    ' True return from any parameter sets saveData.
                    If SetDB_Parameter_Value(ParameterTypes(index), Values(index), DB, Version, True) Then saveData = True
                Catch ex As Exception
                    success = False
                End Try
            Next

            ' Runs at most once, after all parameters are applied. It receives the name used for
            ' the lookup and DB.Name as read after the updates.
            If saveData Then DBs.ChangeDBName(DBName, DB.Name)

            If success Then
                Return New String() {"Success"}
            Else
                errResponse(0) = "Error"
                errResponse(1) = "Could not set one or more of the Data Logging Parameters"
                Return errResponse
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Values: Main Exception: " & ex.Message)
            errResponse = New String() {"Error", "Error setting data logging parameter values"}
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Single-parameter form. The four arguments are packed by position (0 type, 1 value, 2 name, 3
    ''' version), and the Try covers both the direct and the queued path.
    ''' </summary>
    Private Shared Function localSetDB_Parameter_Value(ParameterType As String, Value As Object, DBName As String, Version As Integer, CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localSetDB_Parameter_ValueProcess(ParameterType, Value, DBName, Version)
            Else
                Dim send(3) As Object
                send(0) = ParameterType : send(1) = Value : send(2) = DBName : send(3) = Version
                Dim tempID As String = Guid.NewGuid.ToString
                SyncLock m_DBConfigQueue
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("localSetDB_Parameter_Value", send, tempID))
                End SyncLock

                Do
                    System.Threading.Thread.Sleep(50)
                Loop While m_DBConfigResponses.ContainsKey(tempID) = False

                Dim resp As ClassNameAndObject = m_DBConfigResponses.Item(tempID)
                m_DBConfigResponses.Remove(tempID)

                Return resp.Value
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Value: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error setting data logging parameter value"}
        End Try
    End Function

    Private Shared Function localSetDB_Parameter_ValueProcess(ParameterType As String, Value As Object, DBName As String, Version As Integer) As String()
        Dim errResponse(1) As String
        Try
            Dim DB As ClassDB
            Try
                ' A Nothing result and a thrown lookup give the same "does not exist" reply.
                DB = DBs.GetDB(DBName)
                If DB Is Nothing Then
                    errResponse(0) = "Error"
                    errResponse(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                    Return errResponse
                End If
            Catch
                errResponse(0) = "Error"
                errResponse(1) = "Cannot Set Data Logging Parameter, Data Logging Group does not exist"
                Return errResponse
            End Try

            ' The Boolean from SetDB_Parameter_Value only decides whether ChangeDBName runs. The
            ' reply below is "Success" whenever no exception was thrown.
            If SetDB_Parameter_Value(ParameterType, Value, DB, Version, True) Then DBs.ChangeDBName(DBName, DB.Name)

            Return New String() {"Success"}
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSetDB_Parameter_Value: Main Exception: " & ex.Message)
            errResponse = New String() {"Error", "Error setting data logging parameter value"}
            Return errResponse
        End Try
    End Function

    ''' <summary>
    ''' Both callers in this file pass True for CallDirectly, so they always take the direct branch.
    ''' DB is passed ByRef, and in the queued branch the ClassDB object itself is placed in the
    ''' payload.
    ''' </summary>
    Private Shared Function SetDB_Parameter_Value(ParameterType As String, Value As Object, ByRef DB As ClassDB, Version As Integer, CallDirectly As Boolean) As Boolean
        If CallDirectly Or OASRuntime.m_Stopped Then
            Return SetDB_Parameter_ValueProcess(ParameterType, Value, DB, Version)
        Else
            Try
                Dim send(3) As Object
                send(0) = ParameterType : send(1) = Value : send(2) = DB : send(3) = Version
                Dim tempID As String = Guid.NewGuid.ToString
                SyncLock m_DBConfigQueue
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("SetDB_Parameter_Value", send, tempID))
                End SyncLock

                Do
                    System.Threading.Thread.Sleep(50)
                Loop While m_DBConfigResponses.ContainsKey(tempID) = False

                Dim resp As ClassNameAndObject = m_DBConfigResponses.Item(tempID)
                m_DBConfigResponses.Remove(tempID)

                ' The reply's Value is converted with CBool. An exception in the queued path also
                ' returns False, so the caller cannot tell it from an ordinary False result.
                Return CBool(resp.Value)
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SetDB_Parameter_Value: Main Exception: " & ex.Message)
                Return False
            End Try
        End If
    End Function

End Class
