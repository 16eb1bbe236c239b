Imports System.Threading

Partial Friend Class OASAlarmNotification

#Region "Alarm Condition Getters"

    ''' <summary>
    ''' Securely obtain an Alarm Condition Parameter value.
    ''' </summary>
    ''' <param name="SecUserName">Security related: security user name</param>
    ''' <param name="SecPasswordEncrypted">Security related: security user password encrypted</param>
    ''' <param name="Name">Name of Alarm Condition.</param>
    ''' <param name="Version">Version of Alarm Condition.</param>
    ''' <param name="CallDirectly">Flag indicating if the call is to be made directly or indirectly.</param>
    ''' <param name="ConvertPropertiesVersion">Version of Alarm Condition.</param>
    ''' <param name="UseProtobuf">Flag indicating if the response should be returned with Protobuf (true) or in Native form (false).</param>
    Friend Shared Function SecureGetAlarmNotification_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, Name As String, Version As Integer, CallDirectly As Boolean, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean)

        ' Failures return a two-element pair: "Error" at index 0 and the message at index 1.
        Dim ResponseValues(1) As String
        Try

            Dim ErrorString As String = ""
            ' Credentials are checked before any lookup, and any reason in ErrorString is appended
            ' after a blank line.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationParameter", ErrorString, False) Then
                ResponseValues(0) = "Error"
                ResponseValues(1) = "Invalid Security Access for Getting Alarm Notification Parameters" & vbCrLf & vbCrLf & ErrorString
                SecureGetAlarmNotification_Parameter_Values = ResponseValues
                Exit Function
            End If

            SecureGetAlarmNotification_Parameter_Values = localGetAlarmNotification_Parameter_Values(Name, Version, CallDirectly, ConvertPropertiesVersion, UseProtobuf)

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetAlarmNotification_Parameter_Values: Main Exception: " & ex.Message)
            ResponseValues(0) = "Error"
            ResponseValues(1) = "Error Getting Alarm Notification Parameters"
            SecureGetAlarmNotification_Parameter_Values = ResponseValues
        End Try

    End Function

    ''' <summary>
    ''' Obtain an Alarm Condition Parameter value by queuing a request for localGetAlarmNotification_Parameter_ValuesProcess,
    ''' then waiting for the response.
    ''' </summary>
    ''' <param name="Name">Name of Alarm Condition.</param>
    ''' <param name="Version">Version of Alarm Condition.</param>
    ''' <param name="CallDirectly">Flag indicating if the call is to be made directly or indirectly.</param>
    ''' <param name="ConvertPropertiesVersion">Version of Alarm Condition.</param>
    ''' <param name="UseProtobuf">Flag indicating if the response should be returned with Protobuf (true) or in Native form (false).</param>
    Private Shared Function localGetAlarmNotification_Parameter_Values(Name As String, Version As Integer, CallDirectly As Boolean, ConvertPropertiesVersion As Integer, UseProtobuf As Boolean)

        Dim ResponseValues(1) As Object
        Try

            ' A direct call, or a stopped runtime, runs the process inline and skips the queue and
            ' the wait.
            If CallDirectly Or OASRuntime.m_Stopped Then
                localGetAlarmNotification_Parameter_Values = localGetAlarmNotification_Parameter_ValuesProcess(Name, Version, ConvertPropertiesVersion, UseProtobuf)
                Exit Function
            End If

            ' A fresh GUID tags the request, so each caller picks out only its own reply among
            ' concurrent ones.
            Dim ReferenceString As String = System.Guid.NewGuid.ToString

            ' Other threads also enqueue, so adding to the shared queue is done under its lock.
            SyncLock OASAlarmLog.m_AlarmDBConfigQueue
                ' Carries the same arguments as the inline call, without CallDirectly, plus the
                ' reference.
                OASAlarmLog.m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmNotification_Parameter_Values", {Name, Version, ConvertPropertiesVersion, UseProtobuf}, ReferenceString))
            End SyncLock

            ' Polls every 50 ms and leaves the loop only once a reply under this reference is
            ' present.
            Do
                Thread.Sleep(50)
            Loop While Not OASAlarmLog.m_AlarmDBConfigResponses.ContainsKey(ReferenceString)

            Dim CNO As ClassNameAndObject = OASAlarmLog.m_AlarmDBConfigResponses(ReferenceString)
            ' Removing the reply keeps the shared response dictionary from holding answers already
            ' collected.
            OASAlarmLog.m_AlarmDBConfigResponses.Remove(ReferenceString)

            localGetAlarmNotification_Parameter_Values = CNO.Value

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetAlarmNotification_Parameter_Values: Main Exception: " & ex.Message)
            ResponseValues(0) = "Error"
            ResponseValues(1) = "Error obtaining Alarm Notification Parameter Value"
            localGetAlarmNotification_Parameter_Values = ResponseValues
        End Try

    End Function

#End Region

End Class
