' Answers queries for one setting of a named report, returning a two-element array whose first
' element is the status "Success" or "Error" and whose second is either the setting's value or an
' error text. The public entry point checks the caller's user name and encrypted password through
' OASUsers.ValidUserID before it passes the parameter name and report name to the private worker.
' The worker looks the report up through Reports.GetReport and picks a property by matching the
' parameter name. It turns enumeration-valued settings into fixed text names and returns all other
' settings as their raw property values. Exceptions raised inside either method's Try blocks are
' caught there. Each one is logged when OASLogs.m_LogErrors is set and then reported through the
' array.
Option Strict Off

#Region "         &&&&&&&&&&&&&&&  MODULE  OASREPORTS   &&&&&&&&&&&&&&&&"

Partial Friend Class OASReports

#Region "REPORT VARIABLES"

#End Region

#Region "                      %%%%%%%%%%%%%%    REPORT MODULES    %%%%%%%%%%%%%%%%%%%%%%%%%%"

#Region "GET REPORT PARAMETER VALUE"

    ''' <summary>
    ''' Public entry point. It authorises the caller for the "GetReportParameter" operation and only
    ''' then delegates to localGetReport_Parameter_Value, so no report data is read for a caller who
    ''' fails the check. The return value always has the same shape: element 0 is the status and
    ''' element 1 is the payload or the message.
    ''' </summary>
    Friend Shared Function SecureGetReport_Parameter_Value(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ParameterType As String, ByVal ReportName As String) As Object()

        Dim SecurityAccessMessage As String
        ' String(1) gives two slots, indices 0 and 1, for the status and the message. It can be
        ' returned where Object() is expected because an array of String converts to an array of
        ' Object.
        Dim Params() As String = New String(1) {}

        Try
            ' Starts the message empty before it is handed to ValidUserID and later appended to
            ' the failure text.
            SecurityAccessMessage = ""
            ' A failed check returns right away with the error pair, so
            ' localGetReport_Parameter_Value is never reached for such a caller.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportParameter", SecurityAccessMessage, False) = False Then
                Params(0) = "Error"
                ' The two line breaks set the fixed text apart from the detail text. For example,
                ' a detail of "Bad password" gives "Invalid Security Access for Obtaining Report
                ' Parameter", a blank line, then "Bad password".
                Params(1) = "Invalid Security Access for Obtaining Report Parameter" & vbCrLf & vbCrLf & SecurityAccessMessage
                Return Params
            End If

            ' The worker's array is passed through unchanged, so its "Success" or "Error" pair
            ' reaches the caller as is.
            Return localGetReport_Parameter_Value(ParameterType, ReportName)
        Catch ex As Exception
            ' Only exceptions from the validation call or the delegation end up here. The worker
            ' catches its own exceptions, so this is a last-resort path with a generic message.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetReport_Parameter_Value: Main Exception: " & ex.Message)
            Params(0) = "Error"
            Params(1) = "Error Obtaining Report Parameter"
            Return Params
        End Try
    End Function

    ''' <summary>
    ''' Resolves the report and reads one property of it. Each exit path fills both slots of the
    ''' same two-element array: "Error" plus a message for a missing report, an unknown parameter
    ''' name or a failing property read, and "Success" plus the value otherwise.
    ''' </summary>
    Private Shared Function localGetReport_Parameter_Value(ByVal ParameterType As String, ByVal ReportName As String) As Object()

        ' Declared as Object, not String, so that element 1 can carry Boolean, numeric or other
        ' property values as well as text.
        Dim Params(1) As Object
        ' Every branch of the Select below either assigns this or returns early, so it is always
        ' set by the time the success pair is built.
        Dim RetVal As Object

        Try
            Dim oReports As ClassReport
            ' The lookup has its own Try so that any exception from GetReport is reported as
            ' "Report does not exist", whatever the exception actually was.
            Try
                oReports = Reports.GetReport(ReportName)
            Catch ex1 As Exception
                ' The log entry records both the parameter name and the report name so the failed
                ' request can be matched later.
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetReport_Parameter_Value: Report does not exist" & " ParameterType: " & ParameterType & " ReportName: " & ReportName)
                Params(0) = "Error"
                Params(1) = "Cannot Obtain Report Parameter, Report does not exist"
                Return Params
            End Try

            ' If GetReport returns Nothing instead of throwing, the first property access here
            ' throws, and that case is reported through this block's handler rather than the "does
            ' not exist" branch.
            Try
                ' The parameter name must equal one of the Case labels exactly as written. Any
                ' other text falls through to Case Else and gets the "Parameter does not exist"
                ' error.
                Select Case ParameterType
                    Case "Name"
                        RetVal = oReports.Name
                    Case "XMLFile"
                        RetVal = oReports.XMLFile
                    Case "XMLReport"
                        RetVal = oReports.XMLReport
                    Case "OutputType"
                        ' Both the Classic and the newer variants of Excel, Printer, RTF and Text
                        ' map to the same name, so the caller cannot tell them apart. Classic_TIF
                        ' gives "TIF" while TIFF gives "TIFF". For example, a report with
                        ' OutputType Classic_Excel yields {"Success", "Excel"}.
                        Select Case oReports.OutputType
                            Case ClassReport.OutputTypes.Classic_Excel, ClassReport.OutputTypes.Excel
                                RetVal = "Excel"
                            Case ClassReport.OutputTypes.Classic_HTML_Drilldown
                                RetVal = "HTML_Drilldown"
                            Case ClassReport.OutputTypes.Classic_HTML_Paged
                                RetVal = "HTML_Paged"
                            Case ClassReport.OutputTypes.Classic_HTML_Plain
                                RetVal = "HTML_Plain"
                            Case ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts
                                RetVal = "PDF_EmbeddedFonts"
                            Case ClassReport.OutputTypes.Classic_PDF_SystemFonts
                                RetVal = "PDF_SystemFonts"
                            Case ClassReport.OutputTypes.Classic_Printer, ClassReport.OutputTypes.Printer
                                RetVal = "Printer"
                            Case ClassReport.OutputTypes.Classic_RTF, ClassReport.OutputTypes.RTF
                                RetVal = "RTF"
                            Case ClassReport.OutputTypes.Classic_Text, ClassReport.OutputTypes.Text
                                RetVal = "Text"
                            Case ClassReport.OutputTypes.Classic_TIF
                                RetVal = "TIF"
                            Case ClassReport.OutputTypes.HTML
                                RetVal = "HTML"
                            Case ClassReport.OutputTypes.Images
                                RetVal = "Images"
                            Case ClassReport.OutputTypes.PDF
                                RetVal = "PDF"
                            Case ClassReport.OutputTypes.TIFF
                                RetVal = "TIFF"
                            Case ClassReport.OutputTypes.Word
                                RetVal = "Word"
                            Case ClassReport.OutputTypes.XML
                                RetVal = "XML"
                            ' An enumeration value not listed above yields Nothing, and the
                            ' request is still reported as "Success" with an empty payload.
                            Case Else
                                RetVal = Nothing
                        End Select
                    Case "ImageType"
                        ' The same scheme applies here: each known image type becomes its
                        ' upper-case name, and an unlisted value becomes Nothing.
                        Select Case oReports.ImageType
                            Case ImageTypes.BMP
                                RetVal = "BMP"
                            Case ImageTypes.EMF
                                RetVal = "EMF"
                            Case ImageTypes.GIF
                                RetVal = "GIF"
                            Case ImageTypes.JPEG
                                RetVal = "JPEG"
                            Case ImageTypes.PNG
                                RetVal = "PNG"
                            Case ImageTypes.TIFF
                                RetVal = "TIFF"
                            Case ImageTypes.XML
                                RetVal = "XML"
                            Case Else
                                RetVal = Nothing
                        End Select
                    Case "ExcelType"
                        ' Only XLS and XLSX are recognised here. Any other stored value comes back
                        ' as Nothing with a "Success" status.
                        Select Case oReports.ExcelType
                            Case ClassReport.ExcelTypes.XLS
                                RetVal = "XLS"
                            Case ClassReport.ExcelTypes.XLSX
                                RetVal = "XLSX"
                            Case Else
                                RetVal = Nothing
                        End Select
                    Case "OutputPath"
                        ' From here on, settings without a listed enumeration are returned as the
                        ' property's own value, with no conversion to text.
                        RetVal = oReports.OutputPath
                    Case "AppendDateToFileName"
                        RetVal = oReports.AppendDateToFileName
                    Case "AppendHourToFileName"
                        RetVal = oReports.AppendHourToFileName
                    Case "AppendMinuteToFileName"
                        RetVal = oReports.AppendMinuteToFileName
                    Case "UseTagValueForOutputPath"
                        RetVal = oReports.UseTagValueForOutputPath
                    Case "TagForOutputPath"
                        RetVal = oReports.TagForOutputPath
                    Case "ExecutionType"
                        ' The execution schedule kind is converted to its name. The related
                        ' ExecutionRate, OffsetTime, TimeOfDay and DayOfMonth settings below are
                        ' returned raw.
                        Select Case oReports.ExecutionType
                            Case ClassReport.ExecutionTypes.Continuous
                                RetVal = "Continuous"
                            Case ClassReport.ExecutionTypes.Daily
                                RetVal = "Daily"
                            Case ClassReport.ExecutionTypes.EventTag
                                RetVal = "EventTag"
                            Case ClassReport.ExecutionTypes.Hourly
                                RetVal = "Hourly"
                            Case ClassReport.ExecutionTypes.Monthly
                                RetVal = "Monthly"
                            Case ClassReport.ExecutionTypes.None
                                RetVal = "None"
                            Case ClassReport.ExecutionTypes.Weekly
                                RetVal = "Weekly"
                            Case Else
                                RetVal = Nothing
                        End Select
                    Case "ExecutionRate"
                        RetVal = oReports.ExecutionRate
                    Case "OffsetTime"
                        RetVal = oReports.OffsetTime
                    Case "TimeOfDay"
                        RetVal = oReports.TimeOfDay
                    Case "DayOfWeek"
                        ' Maps DayOfWeekTypes to English day names. For example,
                        ' DayOfWeekTypes.Friday becomes "Friday".
                        Select Case oReports.DayOfWeek
                            Case DayOfWeekTypes.Monday
                                RetVal = "Monday"
                            Case DayOfWeekTypes.Tuesday
                                RetVal = "Tuesday"
                            Case DayOfWeekTypes.Wednesday
                                RetVal = "Wednesday"
                            Case DayOfWeekTypes.Thursday
                                RetVal = "Thursday"
                            Case DayOfWeekTypes.Friday
                                RetVal = "Friday"
                            Case DayOfWeekTypes.Saturday
                                RetVal = "Saturday"
                            Case DayOfWeekTypes.Sunday
                                RetVal = "Sunday"
                            Case Else
                                RetVal = Nothing
                        End Select
                    Case "DayOfMonth"
                        RetVal = oReports.DayOfMonth
                    Case "TagForExecution"
                        RetVal = oReports.TagForExecution
                    Case "FilterType"
                        ' Ten filter kinds are named here. Any other FilterTypes value gives
                        ' Nothing.
                        Select Case oReports.FilterType
                            Case ClassReport.FilterTypes.CurrentDay
                                RetVal = "CurrentDay"
                            Case ClassReport.FilterTypes.CurrentHour
                                RetVal = "CurrentHour"
                            Case ClassReport.FilterTypes.CurrentMonth
                                RetVal = "CurrentMonth"
                            Case ClassReport.FilterTypes.CurrentWeek
                                RetVal = "CurrentWeek"
                            Case ClassReport.FilterTypes.CurrentYear
                                RetVal = "CurrentYear"
                            Case ClassReport.FilterTypes.Custom
                                RetVal = "Custom"
                            Case ClassReport.FilterTypes.None
                                RetVal = "None"
                            Case ClassReport.FilterTypes.PreviousDay
                                RetVal = "PreviousDay"
                            Case ClassReport.FilterTypes.PreviousHour
                                RetVal = "PreviousHour"
                            Case ClassReport.FilterTypes.PreviousMonth
                                RetVal = "PreviousMonth"
                            Case Else
                                RetVal = Nothing
                        End Select
                    Case "FilterField"
                        RetVal = oReports.FilterField
                    Case "CustomTime"
                        RetVal = oReports.CustomTime
                    Case "FilterChar"
                        RetVal = oReports.FilterChar
                    ' The e-mail settings that follow are plain pass-throughs of the report's
                    ' properties.
                    Case "EmailEnable"
                        RetVal = oReports.EmailEnable
                    Case "EmailWithoutGeneratingReport"
                        RetVal = oReports.EmailWithoutGeneratingReport
                    Case "EmailFrom"
                        RetVal = oReports.EmailFrom
                    Case "EmailTo"
                        RetVal = oReports.EmailTo
                    Case "UseTagValueForEMailToAddress"
                        RetVal = oReports.UseTagValueForEMailToAddress
                    Case "TagForEMailToAddress"
                        RetVal = oReports.TagForEMailToAddress
                    Case "EmailSubject"
                        RetVal = oReports.EmailSubject
                    Case "EmailSubjectAppendFileName"
                        RetVal = oReports.EmailSubjectAppendFileName
                    Case "EmailSubjectAppendDateTime"
                        RetVal = oReports.EmailSubjectAppendDateTime
                    Case "EmailSubjectAppendDateTimeFormat"
                        RetVal = oReports.EmailSubjectAppendDateTimeFormat
                    Case "EmailBody"
                        RetVal = oReports.EmailBody
                    Case "EmailBodyAppendFileName"
                        RetVal = oReports.EmailBodyAppendFileName
                    Case "EmailBodyAppendDateTime"
                        RetVal = oReports.EmailBodyAppendDateTime
                    Case "EmailBodyAppendDateTimeFormat"
                        RetVal = oReports.EmailBodyAppendDateTimeFormat
                    Case "EmailMailEncoding"
                        RetVal = oReports.EmailMailEncoding
                    Case "EmailSmtpServer"
                        RetVal = oReports.EmailSmtpServer
                    Case "PrinterNameToUse"
                        RetVal = oReports.PrinterNameToUse
                    Case "EMailUseCredentials"
                        RetVal = oReports.EMailUseCredentials
                    Case "EMailOutgoingPortNumber"
                        RetVal = oReports.EMailOutgoingPortNumber
                    Case "EMailUsername"
                        RetVal = oReports.EMailUsername
                    Case "EMailPassword"
                        RetVal = oReports.EMailPassword
                    ' The printer size, query-string, tag and mail-security settings below are
                    ' also pass-throughs, each keyed by its exact property name.
                    Case "PrinterUseCustomSize"
                        RetVal = oReports.PrinterUseCustomSize
                    Case "PrinterCustomHeight"
                        RetVal = oReports.PrinterCustomHeight
                    Case "PrinterCustomWidth"
                        RetVal = oReports.PrinterCustomWidth
                    Case "QueryString"
                        RetVal = oReports.QueryString
                    Case "UseTagValueForQueryString"
                        RetVal = oReports.UseTagValueForQueryString
                    Case "TagForQueryString"
                        RetVal = oReports.TagForQueryString
                    Case "OverrideWithQueryString"
                        RetVal = oReports.OverrideWithQueryString
                    Case "UseTagValueForConfirmation"
                        RetVal = oReports.UseTagValueForConfirmation
                    Case "TagForConfirmation"
                        RetVal = oReports.TagForConfirmation
                    Case "UseTagValueForErrors"
                        RetVal = oReports.UseTagValueForErrors
                    Case "TagForErrors"
                        RetVal = oReports.TagForErrors
                    Case "EMailCCAddress"
                        RetVal = oReports.EMailCCAddress
                    Case "EMailSSL"
                        RetVal = oReports.EMailSSL
                    Case "EmailSSL3"
                        RetVal = oReports.EmailSSL3
                    Case "EmailTLS"
                        RetVal = oReports.EmailTLS
                    Case "EmailTLS11"
                        RetVal = oReports.EmailTLS11
                    Case "EmailTLS12"
                        RetVal = oReports.EmailTLS12
                    Case "AlternateMailConnection"
                        RetVal = oReports.AlternateMailConnection
                    ' An unrecognised parameter name returns here without touching RetVal, so the
                    ' success assignments below are skipped.
                    Case Else
                        Params(0) = "Error"
                        Params(1) = "Cannot Obtain Report Parameter, Parameter does not exist"
                        Return Params
                End Select
            Catch ex As Exception
                ' Catches exceptions thrown by the property getters, including the case where the
                ' report lookup returned Nothing.
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetReport_Parameter_Value: ParameterType: " & ParameterType & " ReportName: " & ReportName & "Exception: " & ex.Message)
                Params(0) = "Error"
                ' Unlike the outer handlers, this message includes the exception text, so the
                ' caller sees why the read failed.
                Params(1) = "Cannot Obtain Report Parameter" & vbCrLf & "Exception: " & ex.Message
                Return Params
            End Try

            ' Reached only after one Case branch has assigned RetVal. A Nothing payload here means
            ' an unmapped enumeration value, not a failure.
            Params(0) = "Success"
            Params(1) = RetVal
            Return Params
        Catch ex As Exception
            ' Catches anything outside the two inner Try blocks and returns a generic message
            ' without the exception detail.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetReport_Parameter_Value: Main Exception: " & ex.Message)
            Params(0) = "Error"
            Params(1) = "Error obtaining Report parameter value"
            Return Params
        End Try
    End Function

#End Region

#End Region

End Class

#End Region
