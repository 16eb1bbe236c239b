' Reads alarm notification configuration for callers who pass a user-permission check. Each Secure
' function checks the caller with FENREVELUsers.ValidUserID and then hands off to a private local
' function. Every result is an Object array whose element 0 is "Success" or "Error". A properties
' read returns the defaults, every group, or one named group, and it fills in each group's values
' through localGetAlarmNotification_Parameter_Values. A single-parameter read either runs at once
' or is queued on m_AlarmDBConfigQueue, and the answer is polled from m_AlarmDBConfigResponses by
' a GUID key.
Imports ZalreZo.FENREVELLogs
Imports ZalreZo.FENREVELRuntime
Imports ZalreZo.OASAlarmLog
Imports BrateRa
Imports System.Threading
Partial Friend Class OASAlarmNotification
    
    Friend Shared Function SecureGetAlarmNotificationProperties(
                                        ByVal SecUserName As String,
                                        ByVal SecPasswordEncrypted As String,
                                        ByVal GroupName As String,
                                        ByVal Version As Integer,
                                        ByVal CallDirectly As Boolean,
                                        ByVal ConvertPropertiesVersion As Integer,
                                        ByVal ReturnAllGroups As Boolean) As Object()

        ' This two-element array only carries error results; a success result is whatever
        ' localGetAlarmNotificationProperties returns.
        Dim retvalues(1) As Object

        Try

            Dim ErrString As String = ""

            ' The caller needs both the group-names and the parameter permission. The checks run
            ' in order, and the first failure returns its message with ErrString appended.
            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationGroupNames", ErrString, False) = False Then
                retvalues(0) = "Error"
                retvalues(1) = "Invalid Security Access for Obtaining Alarm Notification Group Names" & vbCrLf & vbCrLf & ErrString
                Return retvalues
            End If

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationParameter", ErrString, False) = False Then
                retvalues(0) = "Error"
                retvalues(1) = "Invalid Security Access for Obtaining Alarm Notification Parameters" & vbCrLf & vbCrLf & ErrString
                Return retvalues
            End If

            Return localGetAlarmNotificationProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)

        Catch ex As Exception
            ' The exception text goes only to the log, and only when m_LogErrors is set. The
            ' caller always receives the fixed message.
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetAlarmNotificationProperties: Main Exception: " & ex.Message)
            retvalues(0) = "Error"
            retvalues(1) = "Error obtaining alarm notification groups"
            Return retvalues
        End Try

    End Function

    ''' <summary>
    ''' Result shapes: defaults give {"Success", names(), {"Success", values()}}; all groups give
    ''' {"Success", type strings, per-group results()}; one group gives {"Success", type strings,
    ''' its values}; an unknown name gives {"Error", "Group Does Not Exist"}.
    ''' </summary>
    Private Shared Function localGetAlarmNotificationProperties(ByVal Name As String, ByVal Version As Integer,
                                                  ByVal ConvertPropertiesVersion As Integer,
                                                  ByVal ReturnAllGroups As Boolean) As Object()

        Dim retvalues(1) As Object

        Try

            'return the list of default configs
            If Name = "return_defaults" Then

                ' The name "return_defaults" is tested before ReturnAllGroups. So
                ' Name="return_defaults" with ReturnAllGroups=True still returns the defaults.
                Dim FENREVELProperties As New ClassFENREVELProperties
                Dim dProperties As List(Of ClassProperty) = FENREVELProperties.GetDefaultAlarmNotificationConfig
                Dim ndefRetValues() As Object = FENREVELProperties.ConvertPropertiesToNamesAndValues(dProperties, False)
                ' ConvertPropertiesToNamesAndValues yields a pair: index 0 holds the names and
                ' index 1 holds the matching values.
                Dim PropertyNames() As String = ndefRetValues(0)
                Dim PropertyValues() As Object = ndefRetValues(1)

                'return the default properties
                ReDim retvalues(2)
                retvalues(0) = "Success"
                retvalues(1) = PropertyNames
                ' The default values are nested in their own {"Success", values} pair instead of
                ' sitting directly in element 2.
                Dim nretvalues(1) As Object
                nretvalues(0) = "Success"
                nretvalues(1) = PropertyValues
                retvalues(2) = nretvalues
                Return retvalues
            End If

            If ReturnAllGroups = True Then
                'send back all groups
                Dim GroupNames() As String = AlarmNotifications.GetNotificationNames
                ' The array is sized to the group count. With zero groups the upper bound is -1,
                ' which gives an empty array, so the result is still "Success" with no entries.
                Dim retobjs(GroupNames.GetLength(0) - 1) As Object
                Dim i As Integer = 0
                Dim str As String
                For Each str In GroupNames
                    ' The counter i keeps retobjs in the same order as GroupNames. Each group is
                    ' read with the same fixed True and False flags.
                    retobjs(i) = localGetAlarmNotification_Parameter_Values(str, Version, True, ConvertPropertiesVersion, False)
                    i = i + 1
                Next
                ReDim retvalues(2)
                retvalues(0) = "Success"
                retvalues(1) = GetAlarmNotification_ParameterType_Strings()
                retvalues(2) = retobjs
                Return retvalues
            Else
                'send back only one group
                If AlarmNotifications.colNotifications.ContainsKey(Name) = False Then
                    retvalues(0) = "Error"
                    retvalues(1) = "Group Does Not Exist"
                    Return retvalues
                End If
                SyncLock AlarmNotifications.colNotifications
                    Dim dObject As ClassAlarmNotification = AlarmNotifications.colNotifications.Item(Name)
                End SyncLock
                ' ReDim without Preserve replaces the two-element array with three empty slots
                ' before they are filled.
                ReDim retvalues(2)
                retvalues(0) = "Success"
                retvalues(1) = GetAlarmNotification_ParameterType_Strings()
                retvalues(2) = localGetAlarmNotification_Parameter_Values(Name, Version, True, ConvertPropertiesVersion, False)
                Return retvalues
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: localGetAlarmNotificationProperties: Main Exception: " & ex.Message)
            ReDim retvalues(1)
            retvalues(0) = "Error"
            retvalues(1) = "Error obtaining Alarm Notification Properties"
            Return retvalues
        End Try

    End Function

    Friend Shared Function SecureGetAlarmNotification_Parameter_Value(ByVal SecUserName As String,
                                                                ByVal SecPasswordEncrypted As String,
                                                                ByVal ParameterType As String,
                                                                ByVal Name As String,
                                                                ByVal CallDirectly As Boolean) As Object()

        ' A String array can be returned as Object() through array covariance, so error results
        ' from this function hold only strings.
        Dim retvalues(1) As String

        Try

            Dim ErrString As String = ""

            If FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetAlarmNotificationParameter", ErrString, False) = False Then
                retvalues(0) = "Error"
                retvalues(1) = "Invalid Security Access for Obtaining Alarm Notification Parameter" & vbCrLf & vbCrLf & ErrString
                Return retvalues
            End If

            Return localGetAlarmNotification_Parameter_Value(ParameterType, Name, CallDirectly)

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: SecureGetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
            retvalues(0) = "Error"
            retvalues(1) = "Error Obtaining Alarm Notification Parameter"
            Return retvalues
        End Try

    End Function

    ''' <summary>
    ''' When CallDirectly or m_Stopped is True, the value is computed on the calling thread.
    ''' Otherwise the request goes through the config queue and this thread blocks until the answer
    ''' arrives.
    ''' </summary>
    Private Shared Function localGetAlarmNotification_Parameter_Value(ByVal ParameterType As String, ByVal Name As String, ByVal CallDirectly As Boolean) As Object()

        Dim retvalues(1) As Object

        Try

            If CallDirectly = True Or m_Stopped = True Then
                Return localGetAlarmNotification_Parameter_ValueProcess(ParameterType, Name)
            End If

            ' The parameters are ordered ParameterType, then Name, and the queued name string
            ' tells the consumer which operation to run with them.
            Dim Params(1) As Object
            Params(0) = ParameterType
            Params(1) = Name

            ' The new GUID pairs this request with its reply in the shared
            ' m_AlarmDBConfigResponses dictionary.
            Dim UniqueID As String = System.Guid.NewGuid().ToString()
            SyncLock m_AlarmDBConfigQueue
                m_AlarmDBConfigQueue.Enqueue(New ClassNameAndObject("localGetAlarmNotification_Parameter_Value", Params, UniqueID))
            End SyncLock

            'wait for the response to the queued request
            Do
                ' Polls every 50 ms with no timeout, so it returns only once a reply carrying this
                ' UniqueID appears.
                Thread.Sleep(50)
            Loop Until CBool(m_AlarmDBConfigResponses.ContainsKey(UniqueID)) = True

            Dim dobj As ClassNameAndObject = CType(m_AlarmDBConfigResponses.Item(UniqueID), ClassNameAndObject)
            ' Removing the entry keeps answered requests from piling up in the response
            ' dictionary.
            m_AlarmDBConfigResponses.Remove(UniqueID)

            ' The reply's Value must be an Object array. Otherwise CType throws and the caller
            ' gets the error pair.
            Dim Returnvar() As Object = CType(dobj.Value, Object())

            Return Returnvar

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ModuleCommon: localGetAlarmNotification_Parameter_Value: Main Exception: " & ex.Message)
            retvalues(0) = "Error"
            retvalues(1) = "Error obtaining Alarm Notification Parameter Value"
            Return retvalues
        End Try

    End Function

End Class
