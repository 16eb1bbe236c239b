' Option Strict Off lets each Object value be assigned straight to a typed ClassSecurity property,
' with the conversion done at run time. Security groups are managed here only after
' OASUsers.ValidUserID accepts the caller's credentials for the named action. Every public result
' is an array whose first element is "Success" or "Error", followed by a message or by data.
' Writes go through SecureSetSecurity_Parameter_Values, which passes each type/value pair to
' SetSecurity_Parameter_Value and then hands any rename to Securities.ChangeGroupName. Reads pass
' two permission checks before localGetSecurityProperties builds the reply, and a removal saves
' the configuration only when it succeeds.
Option Strict Off
Option Explicit On

Imports System.Runtime.CompilerServices
Imports AutomatedSolutions.ASCommStd
Imports BrateRa

Partial Friend Class OASSecurity

#Region "Private Methods"
    ''' <summary>
    ''' Applies one named parameter to localSecurity. The Boolean result means "the group was
    ''' renamed", not "the call worked": every ordinary assignment returns False. Real failures are
    ''' shown through idError, which holds either ValidateID's text or an exception message. For
    ''' example, setting "ReadTagsDisableAll" to True returns False and leaves idError untouched.
    ''' </summary>
    Private Shared Function SetSecurity_Parameter_Value(ParameterType As String, Value As Object, ByRef localSecurity As ClassSecurity, Version As Integer, ByRef idError As String) As Boolean
        Try
            ' Stays False unless a real rename happens, so it is the function's only route to a
            ' True result.
            Dim ReNameUsers As Boolean
            ReNameUsers = False

            Select Case ParameterType
                Case "GroupName", "Name"
                    ' Any reply other than "Success" is the validation error itself. It is left in
                    ' idError for the caller to report, and nothing is assigned.
                    idError = ValidateID(CStr(Value), ParameterType)

                    If idError <> "Success" Then
                        Return False
                    End If

                    ' The Default group is never renamed. A valid new name for it passes
                    ' validation and is then dropped. The call returns False with idError =
                    ' "Success", and the caller treats that as no error.
                    If localSecurity.GroupName <> "Default" Then
                        ' A rename to the group's current name is not counted, so the caller does
                        ' not call ChangeGroupName for a no-op.
                        If CStr(Value) <> localSecurity.GroupName Then
                            ReNameUsers = True
                        End If

                        localSecurity.GroupName = Value
                    End If
                Case "EnableAll"
                    localSecurity.EnableAll = Value
                Case "ReadTagsDisableAll"
                    localSecurity.ReadTagsDisableAll = Value
                Case "ReadTagsIncludeList"
                    localSecurity.ReadTagsIncludeList = Value
                Case "ReadTagsDisableList"
                    localSecurity.ReadTagsDisableList = Value
                Case "ReadTagsThatStartWithIncludeList"
                    localSecurity.ReadTagsThatStartWithIncludeList = Value
                Case "ReadTagsThatStartWithDisableList"
                    localSecurity.ReadTagsThatStartWithDisableList = Value
                Case "WriteTagsDisableAll"
                    localSecurity.WriteTagsDisableAll = Value
                Case "WriteTagsIncludeList"
                    localSecurity.WriteTagsIncludeList = Value
                Case "WriteTagsDisableList"
                    localSecurity.WriteTagsDisableList = Value
                Case "WriteTagsThatStartWithIncludeList"
                    localSecurity.WriteTagsThatStartWithIncludeList = Value
                Case "WriteTagsThatStartWithDisableList"
                    localSecurity.WriteTagsThatStartWithDisableList = Value
                Case "TrendRealTimeDisableAll"
                    localSecurity.TrendRealTimeDisableAll = Value
                Case "TrendRealTimeIncludeList"
                    localSecurity.TrendRealTimeIncludeList = Value
                Case "TrendRealTimeDisableList"
                    localSecurity.TrendRealTimeDisableList = Value
                Case "TrendHistoryDisableAll"
                    localSecurity.TrendHistoryDisableAll = Value
                Case "TrendHistoryIncludeList"
                    localSecurity.TrendHistoryIncludeList = Value
                Case "TrendHistoryDisableList"
                    localSecurity.TrendHistoryDisableList = Value
                Case "AlarmAckGroupsDisableAll"
                    localSecurity.AlarmAckGroupsDisableAll = Value
                Case "AlarmAckGroupsIncludeList"
                    localSecurity.AlarmAckGroupsIncludeList = Value
                Case "AlarmAckGroupsDisableList"
                    localSecurity.AlarmAckGroupsDisableList = Value
                Case "AlarmAckMinPriority"
                    localSecurity.AlarmAckMinPriority = Value
                Case "AlarmAckMaxPriority"
                    localSecurity.AlarmAckMaxPriority = Value
                Case "AlarmRealTimeGroupsDisableAll"
                    localSecurity.AlarmRealTimeGroupsDisableAll = Value
                Case "AlarmRealTimeGroupsIncludeList"
                    localSecurity.AlarmRealTimeGroupsIncludeList = Value
                Case "AlarmRealTimeGroupsDisableList"
                    localSecurity.AlarmRealTimeGroupsDisableList = Value
                Case "AlarmRealTimeMinPriority"
                    localSecurity.AlarmRealTimeMinPriority = Value
                Case "AlarmRealTimeMaxPriority"
                    localSecurity.AlarmRealTimeMaxPriority = Value
                Case "AlarmHistoryGroupsDisableAll"
                    localSecurity.AlarmHistoryGroupsDisableAll = Value
                Case "AlarmHistoryGroupsIncludeList"
                    localSecurity.AlarmHistoryGroupsIncludeList = Value
                Case "AlarmHistoryGroupsDisableList"
                    localSecurity.AlarmHistoryGroupsDisableList = Value
                Case "AlarmHistoryMinPriority"
                    localSecurity.AlarmHistoryMinPriority = Value
                Case "AlarmHistoryMaxPriority"
                    localSecurity.AlarmHistoryMaxPriority = Value
                Case "BrowseTagsDisableAll"
                    localSecurity.BrowseTagsDisableAll = Value
                Case "BrowseTagsThatStartWithIncludeList"
                    localSecurity.BrowseTagsThatStartWithIncludeList = Value
                Case "BrowseTagsThatStartWithDisableList"
                    localSecurity.BrowseTagsThatStartWithDisableList = Value
                Case "DriversDisableAll"
                    localSecurity.DriversDisableAll = Value
                Case "DriversThatStartWithIncludeList"
                    localSecurity.DriversThatStartWithIncludeList = Value
                Case "DriversThatStartWithDisableList"
                    localSecurity.DriversThatStartWithDisableList = Value
                Case "DashboardAccessLevel"

                    ' Text values are mapped onto the enum. "Editor" and "Access" both give
                    ' Access, and either spelling of no access gives No_x_Access. Any other string
                    ' leaves the level unchanged and raises no error. A Nothing value throws here
                    ' and ends up in idError.
                    Select Case Value.ToString
                        Case "Admin"
                            localSecurity.DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Admin
                        Case "Editor", "Access"
                            localSecurity.DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.Access
                        Case "No_x_Access", "No Access"
                            localSecurity.DashboardAccessLevel = ClassOASProperties.DashboardAccessTypes.No_x_Access
                    End Select
                ' These names are accepted but stored nowhere. They return False with idError
                ' untouched, so the caller reports nothing for them.
                Case "SecurityGroupDisabled", "ReadTagsPlaceHolder", "WriteTagsPlaceHolder"
                    '*********************************************************************************************************************************************************
                    'Place Holder properties
                    '*********************************************************************************************************************************************************
                Case Else
                    '*********************************************************************************************************************************************************
                    'Original version didn't have parameter types, just boolean values. So all parameter types will be in SecurityParameterTypesArray
                    'and treated as boolean values
                    '*********************************************************************************************************************************************************
                    localSecurity.SetEnableFeature(ParameterType, Value)
            End Select

            SetSecurity_Parameter_Value = ReNameUsers
            Exit Function
        Catch ex As Exception
            ' An exception also returns False and puts the exception message in idError, so the
            ' caller can tell it from a normal assignment.
            idError = ex.Message
            ' An exception returns False and puts the exception message in idError, so the caller
            ' can tell it from a normal False result.
            SetSecurity_Parameter_Value = False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Checks run in a fixed order: the caller's permission, then a blank name, then the Default
    ''' group, and only then the removal. Each rejection returns {"Error", message}. Anything thrown
    ''' is logged and replaced by a generic message, so callers never see raw exceptions.
    ''' </summary>
    Friend Shared Function SecureRemoveSecurity(SecUserName As String, SecPasswordEncrypted As String, GroupName As String) As String()
        Try
            Dim idError As String = ""
            'If security is enabled then check that the user is allowed to remove security groups
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "RemoveSecurityGroup", idError, True) = False Then
                Dim ErrorMsg(1) As String
                ErrorMsg(0) = "Error"
                ErrorMsg(1) = "Invalid Security Access for Removing Security Group" & vbNewLine & vbNewLine & idError
                Return ErrorMsg
            End If

            If GroupName = "" Then
                Dim ErrorMsg(1) As String
                ErrorMsg(0) = "Error"
                ErrorMsg(1) = "Group Name is Blank"
                Return ErrorMsg
            End If

            ' The match ignores case, so "default" or "DEFAULT" is refused as well, even though
            ' other comparisons in this class are case-sensitive.
            If GroupName.Equals("Default", StringComparison.OrdinalIgnoreCase) Then
                Return {"Error", "The Default security group cannot be deleted."}
            End If

            ' The result from Securities is passed back unchanged, so its shape is whatever
            ' RemoveSecurity produces.
            Dim SecurityResults() As String = Securities.RemoveSecurity(GroupName)

            If SecurityResults(0) = "Success" Then
                ' The configuration is saved only when the first element is "Success", so a failed
                ' removal leaves the stored configuration as it was.
                localSaveSecurityConfiguration()
            End If

            Return SecurityResults
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: " & NameOf(SecureRemoveSecurity) & ": Main Exception: " & ex.Message)

            Dim ErrorMsg(1) As String
            ErrorMsg(0) = "Error"
            ErrorMsg(1) = "Error Removing Security Group"
            Return ErrorMsg
        End Try
    End Function

    ''' <summary>
    ''' ParameterTypes and Values are parallel arrays, and the loop runs over the length of Values.
    ''' If ParameterTypes is shorter, each missing entry throws inside the per-item Try and becomes
    ''' an error line. Errors are gathered rather than stopping the loop, so the good entries are
    ''' still applied. The result is {"Success"} with one element, or {"Error", all collected
    ''' messages}.
    ''' </summary>
    Friend Shared Function SecureSetSecurity_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, ParameterTypes() As String, Values() As Object, GroupName As String, Version As Integer) As String()
        Try
            Dim idError As String = ""
            'If security is enabled then check that the user is allowed to SetSecurityParameter
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetSecurityParameter", idError, True) = False Then
                Dim AccessMsg(1) As String
                AccessMsg(0) = "Error"
                AccessMsg(1) = "Invalid Security Access for Setting Security Parameters" & vbNewLine & vbNewLine & idError
                Return AccessMsg
            End If

            Dim Success As Boolean = True
            Dim ErrorMsg As String = ""
            ' Set when any entry reports a rename. It triggers a single ChangeGroupName call after
            ' the loop.
            Dim ReCheckIncludeLists As Boolean

            Dim localSecurity As ClassSecurity
            ' A lookup that throws and a lookup that returns Nothing both give the same "not
            ' found" reply.
            Try
                localSecurity = Securities.GetSecurity(GroupName)
            Catch ex As Exception
                Return {"Error", "Security Group " & GroupName & " not found."}
            End Try

            If localSecurity Is Nothing Then
                Return {"Error", "Security Group " & GroupName & " not found."}
            End If

            Dim Count As Integer
            For Count = 0 To Values.GetLength(0) - 1
                Try
                    ' On the Default group, turning EnableAll off is refused unless
                    ' Securities.CheckForUserAndGroup("", "") returns True. Only that entry is
                    ' skipped and the rest of the batch still runs. A value that CBool cannot
                    ' convert throws and is reported by the Catch below.
                    If GroupName = "Default" AndAlso ParameterTypes(Count) = "EnableAll" Then
                        If CBool(Values(Count)) = False Then
                            If Securities.CheckForUserAndGroup("", "") = False Then
                                Success = False
                                ErrorMsg &= "Cannot set Enable All Features to false until a security user is defined to a security group."
                                Continue For
                            End If
                        End If
                    End If

                    Dim error2 As String = ""
                    ' The Version argument is passed through with each entry, and error2 is reset
                    ' so a message from one entry cannot carry over to the next.
                    If SetSecurity_Parameter_Value(ParameterTypes(Count), Values(Count), localSecurity, Version, error2) Then
                        ReCheckIncludeLists = True
                    Else
                        ' A failed name change or a failed assignment (error2 set) is reported. For
                        ' any other parameter a False return with no error2 is the normal result.
                        If ParameterTypes(Count) = "GroupName" Or ParameterTypes(Count) = "Name" Or error2 <> "" Then
                            ' ValidateID's "Success" can reach this point when the Default group
                            ' keeps its name. That case is excluded so it is not reported as an
                            ' error.
                            If error2 <> "Success" Then
                                Success = False
                                ErrorMsg &= "Error Setting Security Parameter, Error: " & error2 & vbNewLine
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Success = False
                    ErrorMsg &= "Error Setting Security Parameter, Exception: " & ex.Message & vbNewLine
                End Try
            Next

            ' The old name is the GroupName argument and the new name is read back from
            ' localSecurity. For example, "Operators" with {"Name"} and {"Ops"} calls
            ' ChangeGroupName("Operators", "Ops"). If one batch holds several renames, only the
            ' last name is used.
            If ReCheckIncludeLists = True Then
                Securities.ChangeGroupName(GroupName, localSecurity.GroupName)
            End If

            If Success = True Then
                Dim SuccessMsg(0) As String
                SuccessMsg(0) = "Success"
                Return SuccessMsg
            Else
                Dim SuccessMsg(1) As String
                SuccessMsg(0) = "Error"
                SuccessMsg(1) = ErrorMsg
                Return SuccessMsg
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: " & NameOf(SecureSetSecurity_Parameter_Values) & ": Main Exception: " & ex.Message)

            Dim outerMsg(1) As String
            outerMsg(0) = "Error"
            outerMsg(1) = "Error Setting Security Parameters"
            Return outerMsg
        End Try
    End Function

    ''' <summary>
    ''' Both permission checks must pass, first for reading group names and then for reading
    ''' parameters. Whichever fails first picks the message. Only then is the work handed to
    ''' localGetSecurityProperties.
    ''' </summary>
    Friend Shared Function SecureGetSecurityProperties(SecUserName As String, SecPasswordEncrypted As String, GroupName As String, ReturnAllGroups As Boolean) As Object()
        Try
            Dim idError As String = ""
            'If security is enabled then check that the user is allowed to see security group names
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityGroupNames", idError, False) = False Then
                Dim ErrorMsg(1) As Object
                ErrorMsg(0) = "Error"
                ErrorMsg(1) = "Invalid Security Access for Obtaining Security Group Names" & vbNewLine & vbNewLine & idError
                Return ErrorMsg
            End If

            'If security is enabled then check that the user is allowed to Get security parameters
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetSecurityParameter", idError, True) = False Then
                Dim ErrorMsg(1) As Object
                ErrorMsg(0) = "Error"
                ErrorMsg(1) = "Invalid Security Access for Obtaining Security Parameters" & vbNewLine & vbNewLine & idError
                Return ErrorMsg
            End If

            Return localGetSecurityProperties(SecUserName, SecPasswordEncrypted, GroupName, ReturnAllGroups)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: " & NameOf(SecureGetSecurityProperties) & ": Main Exception: " & ex.Message)

            Dim outerMsg(1) As Object
            outerMsg(0) = "Error"
            outerMsg(1) = "Error obtaining security groups"
            Return outerMsg
        End Try
    End Function

    ''' <summary>
    ''' Builds one of three reply shapes. The name "return_defaults" is checked before
    ''' ReturnAllGroups, so it wins even when ReturnAllGroups is True. It returns {"Success",
    ''' default names, default values}. ReturnAllGroups returns {"Success",
    ''' SecurityParameterTypesArray, one result per group}. Otherwise the named group is returned,
    ''' or "Group Does Not Exist".
    ''' </summary>
    Private Shared Function localGetSecurityProperties(SecUserName As String, SecPasswordEncrypted As String, Name As String, ReturnAllGroups As Boolean) As Object()
        Try
            If Name = "return_defaults" Then
                Dim m_OASProperties As New ClassOASProperties
                Dim Properties As List(Of ClassProperty) = m_OASProperties.GetDefaultSecurityConfig(1)

                Dim PropertiesParameterTypes() As String
                Dim PropertiesValues() As Object
                ' The conversion result is cast as names at index 0 and values at index 1. Any
                ' other shape throws, and the Catch below turns it into the generic error.
                Dim PropertiesList As Object() = m_OASProperties.ConvertPropertiesToNamesAndValues(Properties, True)
                PropertiesParameterTypes = CType(PropertiesList(0), String())
                PropertiesValues = CType(PropertiesList(1), Object())

                Dim Properties2(2) As Object
                Properties2(0) = "Success"
                Properties2(1) = PropertiesParameterTypes
                Properties2(2) = PropertiesValues
                Return Properties2
            ElseIf ReturnAllGroups Then
                Dim securityGroups As String() = Securities.GetSecurityGroupNames()
                ' The array is sized to the number of groups, so an empty group list gives an
                ' empty values array and still reports "Success".
                Dim values(securityGroups.Length - 1) As Object

                Dim counter As Integer = 0
                For Each securityGroupName As String In securityGroups
                    ' Each element is the whole result of SecureGetSecurity_Parameter_Values for
                    ' that group, in the order of GetSecurityGroupNames. An error for one group is
                    ' nested inside its own element, while the outer reply stays "Success".
                    values(counter) = SecureGetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, securityGroupName, 1, 1, False)
                    counter += 1
                Next

                Dim Properties2(2) As Object
                Properties2(0) = "Success"
                Properties2(1) = SecurityParameterTypesArray
                Properties2(2) = values
                Return Properties2
            ElseIf Securities.GetSecurity(Name) Is Nothing Then
                Dim Properties(1) As Object
                Properties(0) = "Error"
                Properties(1) = "Group Does Not Exist"
                Return Properties
            Else
                Dim Properties(2) As Object
                Properties(0) = "Success"
                Properties(1) = SecurityParameterTypesArray
                Properties(2) = SecureGetSecurity_Parameter_Values(SecUserName, SecPasswordEncrypted, Name, 1, 1, False)
                Return Properties
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: " & NameOf(localGetSecurityProperties) & ": Main Exception: " & ex.Message)

            Dim Properties(1) As Object
            Properties(0) = "Error"
            Properties(1) = "Error obtaining Security Properties"
            Return Properties
        End Try
    End Function
End Class
