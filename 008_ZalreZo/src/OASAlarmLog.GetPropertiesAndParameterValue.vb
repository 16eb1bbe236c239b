' Serves the properties and single parameter values of alarm logging groups to callers who pass a
' credential check. The public entry points validate the user, then either run the work on the
' calling thread or put a named request with a fresh GUID on m_AlarmDBConfigQueue. In the queued
' case they poll m_AlarmDBConfigResponses every 50 ms until an entry under that GUID appears.
' Every result is an object array whose first element is "Success" or "Error", and on failure the
' second element holds the message.
Imports System.Collections.Concurrent
Imports BrateRa

Partial Class OASAlarmLog

    Friend Shared Function SecureGetAlarmLogProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String, ByVal Version As Integer, ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Try
            '----------------------------------------------------------------------
            'Test For Valid User Login to OAS
            '----------------------------------------------------------------------
            Dim ReturnMessage As String = ""
            ' Both permissions are required. The group names check runs first, so a user lacking
            ' it is rejected with that message before the parameter permission is ever tested.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingGroupNames", ReturnMessage, False) Then
                ' Whatever ValidUserID left in ReturnMessage is appended after a blank line so the
                ' caller sees the reason for the rejection.
                Return {"Error", "Invalid Security Access for Obtaining Alarm Logging Group Names" & vbCrLf & vbCrLf & ReturnMessage}
            End If
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ReturnMessage, False) Then
                Return {"Error", "Invalid Security Access for Obtaining Alarm Logging Parameters" & vbCrLf & vbCrLf & ReturnMessage}
            End If
            '----------------------------------------------------------------------

            If CallDirectly Or OASRuntime.m_Stopped Then
                ' The work runs inline when the caller asks for it or when the runtime is flagged
                ' as stopped. Otherwise it goes through the queue.
                Return localGetAlarmLogPropertiesProcess(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)
            End If
            Return localGetAlarmLogProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetAlarmLogProperties: Main Exception: " & ex.Message)
            Return {"Error", "Error obtaining alarm logging groups"}
        End Try
    End Function

    Private Shared Function localGetAlarmLogProperties(ByVal Name As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Try
            ' The GUID is the only link between this request and its response, so each call gets
            ' its own key in the shared response dictionary.
            Dim ID As String = Guid.NewGuid.ToString
            ' The queue is locked while enqueueing, so callers on other threads add their requests
            ' one at a time.
            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmLogProperties", {Name, Version, ConvertPropertiesVersion, ReturnAllGroups}, ID))
            End SyncLock
            ' The loop has no time limit. The calling thread stays here until a response with this
            ' ID is stored.
            Do
                Threading.Thread.Sleep(50)
            Loop Until m_AlarmDBConfigResponses.ContainsKey(ID)
            Dim CO As ClassNameAndObject = m_AlarmDBConfigResponses(ID)
            ' The entry is removed after it is read, so the shared dictionary does not keep
            ' answered requests.
            m_AlarmDBConfigResponses.Remove(ID)
            Return CO.Value
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetAlarmLogProperties: Main Exception: " & ex.Message)
            Return {"Error", "Error obtaining alarm logging properties"}
        End Try
    End Function
    Private Shared Function localGetAlarmLogPropertiesProcess(ByVal Name As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Try
            Dim ReturnObject(1) As Object
            'Special call to return default parameters
            If Name = "return_defaults" Then
                Dim OP As New ClassOASProperties
                Dim PS As List(Of ClassProperty) = OP.GetDefaultAlarmLoggingConfig
                Dim PSANDV() As Object = OP.ConvertPropertiesToNamesAndValues(PS, False)
                Dim PN() As String = PSANDV(0)
                Dim PV() As Object = PSANDV(1)
                ReturnObject = {"Success", PN, New Object() {"Success", PV}}
                Return ReturnObject
            End If
            'End special call
            If ReturnAllGroups Then
                ' Values are collected in the order GetDBNames returns, so DBValues(i) belongs to
                ' DBNames(i). If there are no groups, DBNames.Length - 1 is -1 and DBValues is an
                ' empty array.
                Dim DBNames() As String = AlarmDBs.GetDBNames()
                Dim DBValues(DBNames.Length - 1) As Object
                Dim DBName As String
                Dim DBNamesIndex As Integer = 0
                For Each DBName In DBNames
                    DBValues(DBNamesIndex) = localGetAlarmDB_Parameter_Values(DBName, Version, True, ConvertPropertiesVersion, False)
                    DBNamesIndex += 1
                Next
                ' The all-groups shape is {"Success", parameter type strings, one value array per
                ' group}.
                ReturnObject = {"Success", GetAlarmDB_ParameterType_Strings(), DBValues}
                Return ReturnObject
            End If
            ' A name that matches no group returns the two-element array declared above with
            ' "Error" and "Group Does Not Exist".
            If AlarmDBs.GetDB(Name) Is Nothing Then
                ReturnObject(0) = "Error"
                ReturnObject(1) = "Group Does Not Exist"
                Return ReturnObject
            End If
            ' The single-group shape matches the all-groups shape, except the third element holds
            ' one group's values instead of an array of them.
            ReturnObject = {"Success", GetAlarmDB_ParameterType_Strings(), localGetAlarmDB_Parameter_Values(Name, Version, True, ConvertPropertiesVersion, False)}
            Return ReturnObject
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetAlarmLogPropertiesProcess: Main Exception: " & ex.Message)
            Return {"Error", "Error obtaining Alarm Logging Properties"}
        End Try
    End Function

    Friend Shared Function SecureGetAlarmDB_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ParameterType As String, ByVal DBName As String, ByVal CallDirectly As Boolean) As Object()
        ' The String array is returned through an Object() result by array covariance. It is used
        ' only for error replies.
        Dim ReturnObject(1) As String

        Try
            '----------------------------------------------------------------------
            'Test For Valid User Login to OAS
            '----------------------------------------------------------------------
            Dim ReturnMessage As String = ""
            ' Only the parameter permission is checked here, unlike the properties call, which
            ' also requires the group names permission.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmLoggingParameter", ReturnMessage, False) Then
                ReturnObject(0) = "Error"
                ReturnObject(1) = "Invalid Security Access for Obtaining Alarm Logging Parameters" & vbCrLf & vbCrLf & ReturnMessage
                Return ReturnObject
            End If
            '----------------------------------------------------------------------

            Return localGetAlarmDB_Parameter_Value(ParameterType, DBName, CallDirectly)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetAlarmDB_Parameter_Value: Main Exception: " & ex.Message)
            ReturnObject(0) = "Error"
            ReturnObject(1) = "Error Obtaining Alarm Logging Parameters"
            Return ReturnObject
        End Try
    End Function

    Private Shared Function localGetAlarmDB_Parameter_Value(ByVal ParameterType As String, ByVal DBName As String, ByVal CallDirectly As Boolean) As Object()
        Try

            ' The routing rule is the same as for the properties request: run inline when asked to
            ' or when the runtime is stopped, and queue otherwise.
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetAlarmDB_Parameter_ValueProcess(ParameterType, DBName)
            Else
                Dim ID As String = Guid.NewGuid.ToString
                SyncLock m_AlarmDBConfigQueue
                    ' The request carries the ParameterType and DBName pair under the name
                    ' "localGetAlarmDB_Parameter_Value" together with its GUID.
                    m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmDB_Parameter_Value", {ParameterType, DBName}, ID))
                End SyncLock
                Do
                    Threading.Thread.Sleep(50)
                Loop Until m_AlarmDBConfigResponses.ContainsKey(ID)
                Dim CO As ClassNameAndObject = m_AlarmDBConfigResponses(ID)
                ' The entry is removed after it is read, for the same reason as in the properties
                ' request.
                m_AlarmDBConfigResponses.Remove(ID)
                Return CO.Value
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetAlarmDB_Parameter_Value: Main Exception: " & ex.Message)
            Return {"Error", "Error obtaining alarm logging group parameter value"}
        End Try
    End Function

End Class
