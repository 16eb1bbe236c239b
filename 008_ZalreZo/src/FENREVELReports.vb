' Provides report management to callers as string arrays: it lists report names, adds and removes
' reports, and applies batches of parameter values to reports held in the shared Reports
' collection. Each Secure method gates the request first, by comparing the caller's instance GUID
' with NewStartInstanceGUID, by checking the user with FENREVELUsers.ValidUserID, or both, and
' then hands off to a private local method that does the work. Every result holds "Success" or
' "Error" in element 0, with an error message in element 1; a success result shrinks to one
' element, except the names list, which follows the status with the names. Exceptions are caught
' at both levels, logged when FENREVELLogs.m_LogErrors is set, and returned as error arrays rather
' than thrown. SetParameterStrings must run before GetReport_ParameterType_Strings can return the
' keyword table.
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports ZalreZo.ModuleCommon
Imports ToolboxVB.ReportingVB
Imports ToolboxVB.DatabaseVB
Imports ToolboxVB.DateTimeVB
Imports ToolboxVB.EMailVB
Imports ToolboxVB.JSONVB
Imports ToolboxVB.LoggingVB
Imports ToolboxVB.OPCSystemsVB
Imports ToolboxVB.SecurityVB
Imports ToolboxVB.TrendingVB
Imports ToolboxVB.TypeConversionVB

Partial Class OASReports

    ''' <summary>
    ''' Shared across the whole partial class; as a Boolean field it starts False until some code
    ''' sets it.
    ''' </summary>
    Friend Shared m_LoadDefaultReportConfiguration As Boolean

    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so it can be compared or concatenated before
    ''' any path has been assigned.
    ''' </summary>
    Friend Shared m_ReportConfigurationFilePath As String = ""

    ''' <summary>
    ''' Has no initializer, so it holds Nothing until assigned; code that reads it must allow for
    ''' that, unlike the field above.
    ''' </summary>
    Friend Shared m_LastUsedReportConfigurationFilePath As String

    ''' <summary>
    ''' Keyword table filled by SetParameterStrings; it is Nothing until that method has run.
    ''' </summary>
    Private Shared ReportParameterTypesArray() As String

    ' ***************************************************

    Friend Shared Sub SetParameterStrings()

        ' An upper bound of 62 creates 63 slots, indices 0 to 62, matching the assignments below;
        ' a new keyword needs this bound raised too, or its assignment throws
        ' IndexOutOfRangeException. Calling the method again replaces the array with a fresh one.
        ReDim ReportParameterTypesArray(62)

        ' Each keyword's index is its position in the array handed out by
        ' GetReport_ParameterType_Strings, so inserting an entry mid-list shifts the index of
        ' every later keyword.
        ReportParameterTypesArray(0) = "ReturnSuccess"
        ReportParameterTypesArray(1) = "Name"
        ReportParameterTypesArray(2) = "XMLFile"
        ReportParameterTypesArray(3) = "XMLReport"
        ReportParameterTypesArray(4) = "OutputType"
        ReportParameterTypesArray(5) = "OutputPath"
        ReportParameterTypesArray(6) = "AppendDateToFileName"
        ReportParameterTypesArray(7) = "AppendHourToFileName"
        ReportParameterTypesArray(8) = "AppendMinuteToFileName"
        ReportParameterTypesArray(9) = "UseTagValueForOutputPath"
        ReportParameterTypesArray(10) = "TagForOutputPath"
        ReportParameterTypesArray(11) = "ExecutionType"
        ReportParameterTypesArray(12) = "ExecutionRate"
        ReportParameterTypesArray(13) = "OffsetTime"
        ReportParameterTypesArray(14) = "TimeOfDay"
        ReportParameterTypesArray(15) = "DayOfWeek"
        ReportParameterTypesArray(16) = "DayOfMonth"
        ReportParameterTypesArray(17) = "TagForExecution"
        ReportParameterTypesArray(18) = "FilterType"
        ReportParameterTypesArray(19) = "FilterField"
        ReportParameterTypesArray(20) = "CustomTime"
        ReportParameterTypesArray(21) = "FilterChar"
        ReportParameterTypesArray(22) = "EmailEnable"
        ReportParameterTypesArray(23) = "EmailFrom"
        ReportParameterTypesArray(24) = "EmailTo"
        ReportParameterTypesArray(25) = "EmailSubject"
        ReportParameterTypesArray(26) = "EmailSubjectAppendFileName"
        ReportParameterTypesArray(27) = "EmailSubjectAppendDateTime"
        ReportParameterTypesArray(28) = "EmailSubjectAppendDateTimeFormat"
        ReportParameterTypesArray(29) = "EmailBody"
        ReportParameterTypesArray(30) = "EmailBodyAppendFileName"
        ReportParameterTypesArray(31) = "EmailBodyAppendDateTime"
        ReportParameterTypesArray(32) = "EmailBodyAppendDateTimeFormat"
        ReportParameterTypesArray(33) = "EmailMailEncoding"
        ReportParameterTypesArray(34) = "EmailSmtpServer"
        ReportParameterTypesArray(35) = "PrinterNameToUse"
        ReportParameterTypesArray(36) = "EMailUseCredentials"
        ReportParameterTypesArray(37) = "EMailOutgoingPortNumber"
        ReportParameterTypesArray(38) = "EMailUsername"
        ReportParameterTypesArray(39) = "EMailPassword"
        ReportParameterTypesArray(40) = "PrinterUseCustomSize"
        ReportParameterTypesArray(41) = "PrinterCustomHeight"
        ReportParameterTypesArray(42) = "PrinterCustomWidth"
        ReportParameterTypesArray(43) = "QueryString"
        ReportParameterTypesArray(44) = "UseTagValueForQueryString"
        ReportParameterTypesArray(45) = "TagForQueryString"
        ReportParameterTypesArray(46) = "UseTagValueForConfirmation"
        ReportParameterTypesArray(47) = "TagForConfirmation"
        ReportParameterTypesArray(48) = "UseTagValueForErrors"
        ReportParameterTypesArray(49) = "TagForErrors"
        ReportParameterTypesArray(50) = "UseTagValueForEMailToAddress"
        ReportParameterTypesArray(51) = "TagForEMailToAddress"
        ReportParameterTypesArray(52) = "EMailCCAddress"
        ReportParameterTypesArray(53) = "EMailSSL"
        ReportParameterTypesArray(54) = "OverrideWithQueryString"
        ReportParameterTypesArray(55) = "ImageType"
        ReportParameterTypesArray(56) = "ExcelType"
        ReportParameterTypesArray(57) = "EmailWithoutGeneratingReport"
        ReportParameterTypesArray(58) = "EmailSSL3"
        ReportParameterTypesArray(59) = "EmailTLS"
        ReportParameterTypesArray(60) = "EmailTLS11"
        ReportParameterTypesArray(61) = "EmailTLS12"
        ReportParameterTypesArray(62) = "AlternateMailConnection"

    End Sub

    ' ***************************************************
    '
    ' GetReportNames Returns the Names of All Reports
    '
    ' Returns: String()array: element 0 = "Success" or "Error"
    '              If "Success" then elements 1 ... array length are Report names
    '              If "Error" then element 1 contains Error Description
    '
    ' ***************************************************
    Friend Shared Function SecureGetReportNames(
                                        SecUserName As String,
                                        SecPasswordEncrypted As String
                                        ) As String()

        ' Two slots cover both error shapes; the success path returns the array built by
        ' localGetReportNames instead.
        Dim ReturnStrings(1) As String

        Try

            Dim ErrorString As String = ""
            ' ErrorString, as ValidUserID leaves it, is appended after a blank line so the caller
            ' sees both the generic refusal and the specific reason; the operation key checked
            ' here is GetReportNames.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportNames", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Obtaining Report Names" & vbNewLine & vbNewLine & ErrorString
                Return ReturnStrings
            End If

            ' Listing has no instance GUID check; only the user check gates it.
            Return localGetReportNames()

        Catch ex As Exception
            ' Any exception, including one raised by the validation call, becomes a generic error
            ' array instead of propagating.
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureGetReportNames: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Obtaining Report Names"
            Return ReturnStrings
        End Try

    End Function
    Private Shared Function localGetReportNames() As String()

        Dim ReturnStrings(1) As String

        Try

            Dim ReportNames() As String = {}

            ' The empty initializer is replaced straight away by the collection's result; a
            ' Nothing result is treated as failure just below.
            ReportNames = Reports.GetReportNames()
            If ReportNames Is Nothing Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Could not return Report Names"
                Return ReturnStrings
            End If

            ' An upper bound equal to the name count gives one extra slot for the status. Example:
            ' names {"A","B"} give three elements, "Success","A","B"; an empty name list gives one
            ' element holding only "Success".
            ReDim ReturnStrings(ReportNames.GetLength(0))
            ReturnStrings(0) = "Success"
            ' The copy starts at index 1 so the status stays in slot 0, and it is skipped when
            ' there are no names.
            If ReportNames.GetLength(0) > 0 Then ReportNames.CopyTo(ReturnStrings, 1)
            Return ReturnStrings

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localGetReportNames: Main Exception: " & ex.Message)
            ' The array is reset to two slots because the try block may already have resized it to
            ' another length before the failure.
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error obtaining Report Names"
            Return ReturnStrings
        End Try

    End Function

    Friend Shared Function GetReport_ParameterType_Strings() As String()

        ' Returns the shared array itself, not a copy, so writing into the result changes the
        ' table for every later caller; it returns Nothing if SetParameterStrings has not run.
        Return ReportParameterTypesArray

    End Function


    ' ***************************************************
    ' SecureAddReport() Adds A Report and Instantiates A Report Class 
    '
    '
    '   Inputs:             ReportName - the Name of the Report to Add
    '
    '   Return Value:       A String() Array with the following results:
    '                       "Success"                 - This indicates the Report was successfully created.
    '                       "Error", Error_Message    - This indicates that an Error occurred creating the Report.
    '                               Return Parameter is an Error Message describing the Error
    '
    ' ***************************************************

    Friend Shared Function SecureAddReport(
                                            SecUserName As String,
                                            SecPasswordEncrypted As String,
                                            ReportName As String,
                                            CheckInstanceGUID As String,
                                            localMasterOverride As Boolean) As String()

        ' Sized for the error shape; success is returned by localAddReport as a one-element array.
        Dim ReturnStrings(1) As String

        Try

            ' The GUID test runs before any credential check, so a request carrying another
            ' instance's GUID is refused whatever its credentials, and localMasterOverride does
            ' not bypass it.
            If CheckInstanceGUID <> NewStartInstanceGUID Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Report can only be added using local configure application."
                Return ReturnStrings
            End If

            Dim ErrorString As String = ""
            ' When localMasterOverride is True the user check is skipped entirely and SecUserName
            ' and SecPasswordEncrypted are not used.
            If Not localMasterOverride Then
                If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddReport", ErrorString, False) Then
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Invalid Security Access for Adding Report" & vbNewLine & vbNewLine & ErrorString
                    Return ReturnStrings
                End If
            End If

            Return localAddReport(ReportName)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureAddReport: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Adding Report"
            Return ReturnStrings
        End Try

    End Function

    Private Shared Function localAddReport(ReportName As String) As String()

        Dim ReturnStrings(1) As String

        Try

            ' In VB, comparing with "" also matches Nothing, so a null name is rejected here as
            ' well; a name made of spaces still passes on to ClassReport.
            If ReportName = "" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Add Report, Report Name is Blank"
                Return ReturnStrings
            End If

            ' *** Add Report ***
            Dim NewReport As New ClassReport(ReportName)
            ' The Boolean from AddReport alone decides the outcome; a False result gives the
            ' generic Cannot Add Report message with no further detail.
            If Reports.AddReport(NewReport) Then
                ' Success shrinks the result to a single element, so callers must check element 0
                ' before reading element 1.
                ReDim ReturnStrings(0)
                ReturnStrings(0) = "Success"
                Return ReturnStrings
            End If

            ' *** Failure ***
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Cannot Add Report"
            Return ReturnStrings

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localAddReport: Main Exception: " & ex.Message)
            ' Reset so that element 1 exists whatever size the array had when the exception
            ' occurred.
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error adding Report"
            Return ReturnStrings
        End Try

    End Function
    ' ***************************************************
    ' End AddReport()
    ' ***************************************************


    ' ***************************************************

    Friend Shared Function SecureRemoveReport(
                                    SecUserName As String,
                                    SecPasswordEncrypted As String,
                                    ReportName As String,
                                    CheckInstanceGUID As String
                                    ) As String()

        Dim ReturnStrings(1) As String

        Try

            Dim ErrorString As String = ""
            ' Removal has no override flag: the instance GUID and then the user must both pass, in
            ' that order.
            If CheckInstanceGUID <> NewStartInstanceGUID Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Reports can only be removed using local configuration application."
                Return ReturnStrings
            End If

            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteReport", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Deleting Report" & vbNewLine & vbNewLine & ErrorString
                Return ReturnStrings
            End If

            Return localRemoveReport(ReportName)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureRemoveReport: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Deleting Report"
            Return ReturnStrings
        End Try

    End Function

    Private Shared Function localRemoveReport(ReportName As String) As String()

        Dim ReturnStrings(1) As String

        Try

            ' Blank and Nothing names are both refused here, before the collection is touched.
            If ReportName = "" Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Delete Report, Report Name is Blank"
                Return ReturnStrings
            End If

            ' *** Remove Report ***
            If Reports.RemoveReport(ReportName) Then
                ReDim ReturnStrings(0)
                ReturnStrings(0) = "Success"
                Return ReturnStrings
            End If

            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Cannot Delete Report"
            Return ReturnStrings

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localRemoveReport: Main Exception: " & ex.Message)
            ' Resized back to two slots so the error message has a place, matching the other local
            ' methods.
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error removing Report"
            Return ReturnStrings
        End Try

    End Function

    Friend Shared Function SecureRemoveReports(
                                            SecUserName As String,
                                            SecPasswordEncrypted As String,
                                            ReportNames() As String
                                            ) As String()

        Dim ReturnStrings(1) As String

        Try

            Dim ErrorString As String = ""
            ' This bulk path checks only the user, under the same DeleteReport key as single
            ' removal; it takes no instance GUID.
            If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteReport", ErrorString, False) Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Invalid Security Access for Deleting Reports" & vbNewLine & vbNewLine & ErrorString
                Return ReturnStrings
            End If

            Return localRemoveReports(ReportNames)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureRemoveReports: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Deleting Reports"
            Return ReturnStrings
        End Try

    End Function

    Private Shared Function localRemoveReports(ReportNames() As String) As String()

        Dim ReturnStrings(1) As String

        Try

            ' An empty array is refused before anything is removed; GetLength(0) on a Nothing
            ' array throws, and the outer Catch turns that into the generic error.
            If ReportNames.GetLength(0) < 1 Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Delete Reports, Report Names are not specified"
                Return ReturnStrings
            End If

            ' *** Remove Reports ***
            Dim ReportName As String
            Dim RemoveSuccess As Boolean = True
            ' Every name is attempted, even after a failure; RemoveSuccess only records that at
            ' least one removal failed. Example: for {"A","B","C"} where B fails, A and C are
            ' still removed and the call returns the error, without saying which name failed.
            For i As Integer = 0 To ReportNames.GetLength(0) - 1
                ReportName = ReportNames(i)
                If Not Reports.RemoveReport(ReportName) Then RemoveSuccess = False
            Next
            If RemoveSuccess Then
                ' All removals succeeded, so the result shrinks to the single "Success" element.
                ReDim ReturnStrings(0)
                ReturnStrings(0) = "Success"
                Return ReturnStrings
            End If

            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Could not delete one or more of the Reports"
            Return ReturnStrings

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localRemoveReports: Main Exception: " & ex.Message)
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error removing Reports"
            Return ReturnStrings
        End Try

    End Function


    ' ***************************************************
    ' SecureSetReport_Parameter_Values() Sets A Parameter Value in A Previously 
    '  Instantiated Report.
    '
    '   Inputs:         ReportName - the Name of the Report
    '                   ParameterTypes() - the list of Parameters to Set
    '                   Values() - the list of Values to record
    '                   localMasterOverride - Whether this is coming from a Configuration "override" of Security
    '                   CheckInstanceGUID - the unique ID of the requesting Service instance
    '                       - used to ensure that dynamic report updates can only be made locally through the configuration process
    '
    '   Return Value:   a String() array with the following results
    '                   "Success" - successful setting of the parameter
    '                   "Error", Error_Message - that indicates a problem in setting the parameter
    '                       the Error_Message will indicate the problem
    ' ***************************************************

    Friend Shared Function SecureSetReport_Parameter_Values(
                                                            SecUserName As String,
                                                            SecPasswordEncrypted As String,
                                                            ParameterTypes() As String,
                                                            Values() As Object,
                                                            ReportName As String,
                                                            Version As Integer,
                                                            localMasterOverride As Boolean,
                                                            CheckInstanceGUID As String) As String()

        Dim ReturnStrings(1) As String

        Try

            ' The GUID test comes first and is not bypassed by localMasterOverride, so both adding
            ' and updating parameters are tied to the instance that issued NewStartInstanceGUID.
            If CheckInstanceGUID <> NewStartInstanceGUID Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Reports can only be added or updated using local configuration application."
                Return ReturnStrings
            End If

            Dim ErrorString As String = ""
            ' With localMasterOverride set, the SetReportParameter permission check is skipped.
            If Not localMasterOverride Then
                If Not FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetReportParameter", ErrorString, False) Then
                    ReturnStrings(0) = "Error"
                    ReturnStrings(1) = "Invalid Security Access for Setting Report Parameter" & vbNewLine & vbNewLine & ErrorString
                    Return ReturnStrings
                End If

            End If

            ' Version is passed through unchanged to every SetReport_Parameter_Value call made for
            ' this batch.
            Return localSetReport_Parameter_Values(ParameterTypes, Values, ReportName, Version)

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: SecureSetReport_Parameter_Values: Main Exception: " & ex.Message)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error Setting Report Parameter"
            Return ReturnStrings
        End Try

    End Function

    Private Shared Function localSetReport_Parameter_Values(ParameterTypes() As String,
                                                               Values() As Object,
                                                               ReportName As String,
                                                               Version As Integer) As String()

        Dim ReturnStrings(1) As String

        Try

            ' *** Get the Report from its Name ***
            Dim ReportNameChange As Boolean
            Dim returnReport As ClassReport
            Dim returnSuccess As Boolean = True
            ' The lookup has its own Try so that an exception from GetReport yields the same "does
            ' not exist" message as a Nothing result, rather than the generic error from the outer
            ' Catch.
            Try
                returnReport = Reports.GetReport(ReportName)
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SetReport_Parameter_Values: Report does not exist ReportName: " & ReportName)
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Set Report Parameters, Report does not exist"
                Return ReturnStrings
            End Try
            If returnReport Is Nothing Then
                ReturnStrings(0) = "Error"
                ReturnStrings(1) = "Cannot Set Report Parameters, Report does not exist"
                Return ReturnStrings
            End If

            ' *** Set the Report Parameter ***
            For j As Integer = 0 To Values.GetLength(0) - 1
                ' The loop runs over the length of Values and indexes ParameterTypes in step, so a
                ' shorter ParameterTypes throws here and counts as a failed parameter, while extra
                ' ParameterTypes entries are ignored.
                Try
                    ' A True return from SetReport_Parameter_Value sets ReportNameChange; once
                    ' set, it stays True for the rest of the loop.
                    If SetReport_Parameter_Value(ParameterTypes(j), Values(j), returnReport, Version) Then
                        ReportNameChange = True
                    End If
                Catch ex As Exception
                    ' A failing parameter is logged and marked, but the loop continues, so values
                    ' applied before and after it stay in effect even though the call reports an
                    ' error.
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("SetReport_Parameter_Values: ReportName: " & ReportName & "Exception: " & ex.Message)
                    returnSuccess = False
                End Try
            Next
            ' The collection is re-keyed once, after all values are applied, from the name the
            ' caller used to the report's current Name. Example: a request for "Daily" whose
            ' values leave returnReport.Name as "Shift" ends with
            ' ChangeReportName("Daily","Shift"). This runs even when another parameter failed.
            If ReportNameChange Then
                Reports.ChangeReportName(ReportName, returnReport.Name)
            End If

            ' Success requires every parameter call to finish without an exception; the Boolean
            ' each call returns is used only for the rename decision.
            If returnSuccess Then
                ReDim ReturnStrings(0)
                ReturnStrings(0) = "Success"
                Return ReturnStrings
            End If

            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Could not set one or more of the Report Parameters"
            Return ReturnStrings

        Catch ex As Exception
            If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("ModuleCommon: localSetReport_Parameter_Values: Main Exception: " & ex.Message)
            ' Reset so element 1 is available even if an earlier branch had already resized the
            ' array.
            ReDim ReturnStrings(1)
            ReturnStrings(0) = "Error"
            ReturnStrings(1) = "Error setting Report parameter values"
            Return ReturnStrings
        End Try

    End Function

End Class
