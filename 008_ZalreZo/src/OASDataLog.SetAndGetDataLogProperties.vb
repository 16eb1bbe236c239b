' Reads and writes the settings of data logging groups, checking user permissions before any work
' is done. The Secure methods validate the caller and then hand off to local methods. When
' CallDirectly is set or the runtime is stopped, those local methods run the Process routine on
' the caller's thread. Otherwise they put a ClassNameAndObject holding the method name, arguments
' and a GUID on m_DBConfigQueue, then poll m_DBConfigResponses until an entry under that GUID
' appears. Results are arrays whose first element is "Success" or "Error", and on error the second
' element carries the message.
Imports System.Collections.Concurrent
Imports BrateRa

Partial Friend Class OASDataLog

    ''' <summary>
    ''' Only the "Name" parameter is handled, and the result is True only when the new value differs
    ''' from the current name. For example, with DB.Name "Line1", a Value of "Line1" gives False and
    ''' "Line2" gives True. Any other ParameterType leaves DB untouched and returns False.
    ''' </summary>
    Private Shared Function SetDB_DBField_Value(ParameterType As String, Value As Object, ByRef DB As ClassDB, DBFieldName As String) As Boolean
        Try


            Dim ParameterChanged As Boolean = False

            Try
                Select Case ParameterType
                    Case "Name"
                        ' The comparison has to run before the assignment, because once DB.Name is
                        ' overwritten a change can no longer be detected.
                        If CStr(Value) <> DB.Name Then ParameterChanged = True
                        DB.Name = CStr(Value)

                    Case Else
                        ' Exit Function in a Boolean function returns the default value, False.
                        Exit Function

                End Select
            Catch ex As Exception
                ' A failed conversion or assignment is only logged. Execution then falls through
                ' to return whatever ParameterChanged held at that point, typically False.
                If OASLogs.m_LogErrors Then OASLogs.LogError("SetDB_DBField_Value: ParameterType: " & ParameterType & " DBFieldName: " & DBFieldName & " Exception: " & ex.Message)
            End Try

            Return ParameterChanged
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SetDB_DBField_Value: Main Exception: " & ex.Message)
            ' Nothing converted to Boolean is False, so outer failures look the same as "no
            ' change".
            Return Nothing
        End Try


    End Function


    ''' <summary>
    ''' Permission checks run before any change is made. When localMasterOverride is True, both
    ''' checks are skipped entirely. Adding a group needs the "AddDataLoggingGroup" permission in
    ''' addition to "SetDataLoggingParameter". A failed check returns {"Error", reason plus the
    ''' validator's message}.
    ''' </summary>
    Friend Shared Function SecureSetDB_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, ParameterTypes() As String, Values() As Object, _
                                                            DBName As String, Version As Integer, Adding As Boolean, CallDirectly As Boolean, localMasterOverride As Boolean) As String()
        Try

            Dim ErrorMessage As String = ""

            If Not localMasterOverride Then
                If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", ErrorMessage, False) Then
                    Return New String() {"Error", "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & ErrorMessage}
                End If

                ' This second check runs only when a group is being added, so plain edits need
                ' just the first permission.
                If Adding Then
                    If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddDataLoggingGroup", ErrorMessage, False) Then
                        Return New String() {"Error", "Invalid Security Access for Adding Data Logging Group" & vbCrLf & vbCrLf & ErrorMessage}
                    End If
                End If
            End If

            ' The result of the local setter is passed back unchanged.
            Return localSetDB_Parameter_Values(ParameterTypes, Values, DBName, Version, Adding, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSetDB_Parameter_Values: Main Exception: " & ex.Message)
            ' Any exception here is reduced to a generic error pair, with the detail sent only to
            ' the log.
            Return New String() {"Error", "Error Setting Data Logging Group Parameter"}
        End Try

    End Function

    ''' <summary>
    ''' The single-value setter always requires "SetDataLoggingParameter" and has no override flag.
    ''' </summary>
    Friend Shared Function SecureSetDB_Parameter_Value(SecUserName As String, SecPasswordEncrypted As String, ParameterType As String, Value As Object, _
                                                           DBName As String, Version As Integer, CallDirectly As Boolean) As String()
        Try

            Dim ErrorMessage As String = ""

            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetDataLoggingParameter", ErrorMessage, False) Then
                Return New String() {"Error", "Invalid Security Access for Setting Data Logging Group Parameter" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            Return localSetDB_Parameter_Value(ParameterType, Value, DBName, Version, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSetDB_Parameter_Value: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error Setting Data Logging Group Parameter"}
        End Try

    End Function

    ''' <summary>
    ''' The caller must hold both the "GetDataLoggingGroupNames" and "GetDataLoggingParameter"
    ''' permissions; failing either returns an Object array of {"Error", message}.
    ''' </summary>
    Friend Shared Function SecureGetDataLogProperties(SecUserName As String, SecPasswordEncrypted As String, GroupName As String, Version As Integer, CallDirectly As Boolean, _
                                                      ConvertPropertiesVersion As Integer, ReturnAllGroups As Boolean) As Object()
        Try

            Dim ErrorMessage As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingGroupNames", ErrorMessage, False) Then
                Return New Object() {"Error", "Invalid Security Access for Obtaining Data Logging Group Names" & vbCrLf & vbCrLf & ErrorMessage}
            End If
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetDataLoggingParameter", ErrorMessage, False) Then
                Return New Object() {"Error", "Invalid Security Access for Obtaining Data Logging Parameters" & vbCrLf & vbCrLf & ErrorMessage}
            End If

            ' When the call is direct or the runtime is stopped, the properties are computed on
            ' this thread. Otherwise the request goes through the queue and waits for a response
            ' posted under its ID.
            If CallDirectly Or OASRuntime.m_Stopped Then Return localGetDataLogPropertiesProcess(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)
            Return localGetDataLogProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetDataLogProperties: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error obtaining data logging groups"}
        End Try

    End Function

    Private Shared Function localGetDataLogProperties(Name As String, Version As Integer, ConvertPropertiesVersion As Integer, ReturnAllGroups As Boolean) As Object()
        Try
            ' A fresh GUID keys the response, so concurrent callers waiting on m_DBConfigResponses
            ' each pick up only their own answer.
            Dim DataReferenceID As String = Guid.NewGuid.ToString

            ' The lock serialises this Enqueue with other producers that lock the same queue.
            SyncLock m_DBConfigQueue
                m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetDataLogProperties", New Object() {Name, Version, ConvertPropertiesVersion, ReturnAllGroups}, DataReferenceID))
            End SyncLock

            ' The loop polls every 50 ms and ends only once an entry under this ID exists. The
            ' calling thread is blocked for the whole wait.
            Do
                System.Threading.Thread.Sleep(50)
            Loop Until m_DBConfigResponses.ContainsKey(DataReferenceID)

            Dim Response As ClassNameAndObject = CType(m_DBConfigResponses(DataReferenceID), ClassNameAndObject)

            ' The entry is removed after it is read, so m_DBConfigResponses does not keep growing
            ' with answered requests.
            m_DBConfigResponses.Remove(DataReferenceID)

            ' If the response value is not an Object array, CType throws and the catch below
            ' returns an error pair.
            Return CType(Response.Value, Object())

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataLogProperties: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error obtaining data logging properties"}
        End Try
    End Function

    ''' <summary>
    ''' The name "return_defaults" is checked first and wins over ReturnAllGroups. Its result is
    ''' {"Success", names, {"Success", values}}. With ReturnAllGroups, Name is ignored and one value
    ''' set is built per group. Otherwise the named group must exist.
    ''' </summary>
    Private Shared Function localGetDataLogPropertiesProcess(Name As String, Version As Integer, ConvertPropertiesVersion As Integer, ReturnAllGroups As Boolean) As Object()
        Try

            If Name = "return_defaults" Then

                Dim OASProps As New ClassOASProperties

                Dim DefaultPositionDisplayProperties As List(Of ClassProperty) = OASProps.GetDefaultDataLoggingConfig(False)

                Dim DefaultPositionDisplayArrays() As Object = OASProps.ConvertPropertiesToNamesAndValues(DefaultPositionDisplayProperties, False)

                Dim DefaultDisplayParameterNames() As String = CType(DefaultPositionDisplayArrays(0), String())
                Dim DefaultDisplayParameterValues() As Object = CType(DefaultPositionDisplayArrays(1), Object())

                ' Unlike the per-group results, the default values are nested in their own
                ' {"Success", values} array.
                Return New Object() {"Success", DefaultDisplayParameterNames, New Object() {"Success", DefaultDisplayParameterValues}}

            End If


            If ReturnAllGroups Then

                Dim DBNames() As String = DBs.GetDBNames
                ' VB array bounds are inclusive, so three groups give indices 0 to 2. Zero groups
                ' give an upper bound of -1: an empty array, and the loop never runs.
                Dim Values1(DBNames.GetLength(0) - 1) As Object

                Dim CurrentDBName As String
                For i As Integer = 0 To DBNames.GetLength(0) - 1
                    CurrentDBName = DBNames(i)
                    ' Values1(i) lines up with DBNames(i), which lets callers match each value set
                    ' to its group by position.
                    Values1(i) = localGetDB_Parameter_Values(CurrentDBName, Version, True, ConvertPropertiesVersion, False)
                Next i

                Return New Object() {"Success", GetDB_ParameterType_Strings, Values1}

            End If

            ' Only the single-group path checks that the group exists.
            If DBs.GetDB(Name) Is Nothing Then Return New Object() {"Error", "Group Does Not Exist"}

            Dim Values2() As Object
            Values2 = localGetDB_Parameter_Values(Name, Version, True, ConvertPropertiesVersion, False)

            Return New Object() {"Success", GetDB_ParameterType_Strings, Values2}

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDataLogPropertiesProcess: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error obtaining Data Logging Properties"}
        End Try
    End Function

    ''' <summary>
    ''' Dispatch works as in SecureGetDataLogProperties: direct or stopped calls run in place, and
    ''' all others are queued and polled.
    ''' </summary>
    Private Shared Function localGetDB_Parameter_Value(ParameterType As String, DBName As String, CallDirectly As Boolean) As Object()
        Try


            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetDB_Parameter_ValueProcess(ParameterType, DBName)
            Else
                ' The array is declared with upper bound 1, so it holds two elements: the
                ' parameter type at 0 and the group name at 1.
                Dim ParametersAndValues(1) As Object
                ParametersAndValues(0) = ParameterType
                ParametersAndValues(1) = DBName

                Dim DataReferenceID As String = Guid.NewGuid.ToString

                SyncLock m_DBConfigQueue
                    m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetDB_Parameter_Value", ParametersAndValues, DataReferenceID))
                End SyncLock

                Do
                    System.Threading.Thread.Sleep(50)
                Loop Until m_DBConfigResponses.ContainsKey(DataReferenceID)

                Dim Response As ClassNameAndObject = CType(m_DBConfigResponses(DataReferenceID), ClassNameAndObject)

                m_DBConfigResponses.Remove(DataReferenceID)

                Return CType(Response.Value, Object())

            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetDB_Parameter_Value: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error obtaining Data Logging parameter value"}
        End Try


    End Function

    ' One setting of a data logging group: the flat (version 1) form of all its settings is read
    ' and the entry whose name in DBParameterTypesArray equals ParameterType is returned as
    ' {"Success", value}; a missing group or an unknown name gives {"Error", message}.
    Private Shared Function localGetDB_Parameter_ValueProcess(ParameterType As String, DBName As String) As Object()
        ' TryCast yields Nothing rather than throwing if the result is not an Object array. That
        ' case is handled by the check below.
        Dim AllValues As Object() = TryCast(localGetDB_Parameter_ValuesProcess(DBName, 1, 0, False), Object())
        If AllValues Is Nothing OrElse CStr(AllValues(0)) <> "Success" Then
            ' When the full read already failed, its own message in AllValues(1) is passed
            ' through.
            Return New Object() {"Error", If(AllValues Is Nothing, "Error obtaining Data Logging parameter value", AllValues(1))}
        End If
        Dim FlatValues As Object() = CType(AllValues(1), Object())
        ' Array.IndexOf returns -1 for an unknown name, so Index < 1 rejects unknown names as well
        ' as position 0. The upper bound check guards against a value array shorter than the name
        ' list. For example, a type found at position 3 returns FlatValues(3).
        Dim Index As Integer = Array.IndexOf(DBParameterTypesArray, ParameterType)
        If Index < 1 OrElse Index >= FlatValues.Length Then
            Return New Object() {"Error", "Cannot Obtain Data Logging Parameter, Invalid Parameter Type " & ParameterType}
        End If
        Return New Object() {"Success", FlatValues(Index)}
    End Function


End Class
