' Exposes the stored settings of configured reports to callers and accepts requests to save the
' report configuration file. Each public entry point first checks the caller's rights through
' OASUsers.ValidUserID and then hands off to a private worker. localGetReport_Parameter_Values
' reads one ClassReport from Reports and returns its settings in one of two forms: a fixed
' positional array for Version below 2, or a named property list passed through
' ClassOASProperties.ConvertPropertiesToArray. localGetReportProperties wraps that worker for one
' report, for every report, or for the default configuration. Every method reports failure as a
' two-element array holding "Error" and a message rather than throwing.
Imports System.Drawing.Printing
Imports System.Xml.Serialization
Imports System.IO
Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports BrilaRel


Partial Class OASReports
    ''' <summary>
    ''' Returns a two-element array whose first slot is "Success" or "Error". On an access failure
    ''' the second slot holds a message, and on success it holds the report settings built by
    ''' localGetReport_Parameter_Values. The function has no declared return type, so callers
    ''' receive an Object. The error paths build a String array, while the success path passes
    ''' through the worker's Object array.
    ''' </summary>
    Friend Shared Function SecureGetReport_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, _
                                                 ByVal ReportName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean)
        Try
            Dim passwordstring As String = ""
            ' The caller needs the "GetReportParameter" right. Whatever passwordstring holds after
            ' the check is appended to the denial message after a blank line, so the caller sees
            ' the reason the check gave.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportParameter", passwordstring, False) = False Then
                Dim UserReturnValus(1) As String
                UserReturnValus(0) = "Error"
                UserReturnValus(1) = "Invalid Security Access for Obtaining Report Parameters" & vbCrLf & vbCrLf & passwordstring
                Return UserReturnValus
            End If
            ' ReportName is not checked here. A missing report is detected by the worker, which
            ' returns its own "Error" pair.
            Return localGetReport_Parameter_Values(ReportName, Version, ConvertPropertiesVersion, UseProtobuf)
        Catch ex As Exception
            ' Any exception from the access check or the worker is logged only when m_LogErrors is
            ' set. The caller always gets the same generic message, whatever the cause.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetReport_Parameter_Values: Main Exception: " & ex.Message)
            Dim ReturnValues(1) As String
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Obtaining Report Parameters"
            Return ReturnValues
        End Try
    End Function
    ''' <summary>
    ''' Builds the same report data in two parallel forms while walking the report's fields once.
    ''' ParameterValuesArray is a positional array whose index order must match
    ''' ReportParameterTypesArray. ParameterNames and ParameterValues are paired lists used for
    ''' Version 2 and above. Several fields are converted from ClassReport enums to
    ''' ClassOASProperties enums along the way. The result is a two-element Object array: "Success"
    ''' or "Error", then either the data or a message.
    ''' </summary>
    Private Shared Function localGetReport_Parameter_Values(ByVal ReportName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean)
        Try
            Dim ReturnValues(1) As Object
            Dim temp As ClassReport
            ' An exception from Reports.GetReport is treated the same as a missing report. The
            ' caller gets the "does not exist" message instead of the generic failure from the
            ' outer Catch.
            Try
                temp = Reports.GetReport(ReportName)
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetReport_Parameter_Values: Report does not exist ReportName: " & ReportName)
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Obtain Report Parameters, Report does not exist"
                Return ReturnValues
            End Try

            ' Handles the case where GetReport returns Nothing rather than throwing. It logs and
            ' returns the same message as the exception path.
            If temp Is Nothing Then
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetReport_Parameter_Values: Report does not exist ReportName: " & ReportName)
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Obtain Report Parameters, Report does not exist"
                Return ReturnValues
            End If
            ' These two lists must stay aligned: the Version 2 loop pairs the name and value at
            ' the same index. Every ParameterNames.Add below is therefore followed by exactly one
            ' ParameterValues.Add.
            Dim ParameterNames As New List(Of Object)
            Dim ParameterValues As New List(Of Object)
            ' The positional array takes its length from the first dimension of
            ' ReportParameterTypesArray, so a table of N rows gives indexes 0 to N-1. Index 62 is
            ' the highest written below, so the table needs at least 63 rows. Otherwise an
            ' assignment throws and the outer Catch returns the generic error.
            Dim ParameterValuesArray(ReportParameterTypesArray.GetLength(0) - 1) As Object

            ' Slot 0 of the positional array carries the status itself, so the report's own fields
            ' start at index 1.
            ParameterValuesArray(0) = "Success"                 'Success'
            ParameterValuesArray(1) = temp.Name                 '"Name"
            ParameterNames.Add("Name")
            ParameterValues.Add(temp.Name)

            ParameterValuesArray(2) = temp.XMLFile              '"XMLFile"
            ParameterNames.Add("XMLFile")
            ParameterValues.Add(temp.XMLFile)

            ParameterValuesArray(3) = temp.XMLReport            '"XMLReport"
            ParameterNames.Add("XMLReport")
            ParameterValues.Add(temp.XMLReport)

            Dim itmp As Integer
            ' These three hold the output type split into classic, section and page choices for
            ' the property form. They start at PDF defaults, and each case below replaces only the
            ' choices that apply to its output type. The others keep these defaults.
            Dim ReportOTC As ClassOASProperties.ReportOutputClassicTypes = ClassOASProperties.ReportOutputClassicTypes.PDF_x_with_x_System_x_Fonts
            Dim ReportOTS As ClassOASProperties.ReportOutputSectionTypes = ClassOASProperties.ReportOutputSectionTypes.PDF
            Dim ReportOTP As ClassOASProperties.ReportOutputPageTypes = ClassOASProperties.ReportOutputPageTypes.PDF

            ' The positional array stores the raw integer value of the enum, while the named list
            ' later stores the converted ClassOASProperties values.
            itmp = temp.OutputType
            ParameterValuesArray(4) = itmp
            ' Classic_ output types set only the classic choice. The newer types set the section
            ' and page choices and leave the classic choice at its default. For example,
            ' Classic_RTF yields Rich_x_Text_x_Format for the classic choice and leaves section
            ' and page at PDF, while RTF does the reverse.
            Select Case temp.OutputType
                Case ClassReport.OutputTypes.Classic_Excel
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.Microsoft_x_Excel
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_HTML_Drilldown
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.HTML_x_Drilldown
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_HTML_Paged
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.HTML_x_Paged
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_HTML_Plain
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.HTML_x_Plain
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.PDF_x_with_x_Embedded_x_Fonts
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_PDF_SystemFonts
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.PDF_x_with_x_System_x_Fonts
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_Printer
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.Printer
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_RTF
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.Rich_x_Text_x_Format
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_Text
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.Text
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                Case ClassReport.OutputTypes.Classic_TIF
                    ReportOTC = ClassOASProperties.ReportOutputClassicTypes.Tag_x_Image_x_File_x_Format
                    ReportOTS = ReportOTS
                    ReportOTP = ReportOTP
                ' From here on the classic choice stays at PDF_x_with_x_System_x_Fonts. Only the
                ' section and page choices follow the report's output type.
                Case ClassReport.OutputTypes.Excel
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.Microsoft_x_Excel
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Microsoft_x_Excel
                Case ClassReport.OutputTypes.HTML
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.HTML
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.HTML
                ' Images, Word and XML change only the page choice, so the section choice stays at
                ' its PDF default for them.
                Case ClassReport.OutputTypes.Images
                    ReportOTC = ReportOTC
                    ReportOTS = ReportOTS
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Images
                Case ClassReport.OutputTypes.PDF
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.PDF
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.PDF
                Case ClassReport.OutputTypes.Printer
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.Printer
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Printer
                Case ClassReport.OutputTypes.RTF
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.Rich_x_Text_x_Format
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Rich_x_Text_x_Format
                Case ClassReport.OutputTypes.Text
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.Text
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Text
                Case ClassReport.OutputTypes.TIFF
                    ReportOTC = ReportOTC
                    ReportOTS = ClassOASProperties.ReportOutputSectionTypes.Tag_x_Image_x_File_x_Format
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Tag_x_Image_x_File_x_Format
                Case ClassReport.OutputTypes.Word
                    ReportOTC = ReportOTC
                    ReportOTS = ReportOTS
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.Word
                Case ClassReport.OutputTypes.XML
                    ReportOTC = ReportOTC
                    ReportOTS = ReportOTS
                    ReportOTP = ClassOASProperties.ReportOutputPageTypes.XML
            End Select

            ' The report type is decided first from the XMLFile extension and only then from the
            ' output type. The test uses ToUpper, so it ignores case; for example "daily.rpx"
            ' becomes "DAILY.RPX" and is classed as Section. A report whose XMLFile matches
            ' neither extension and whose output type is not Classic_ is classed as RDLorPage.
            ParameterNames.Add("ReportType")
            ' EndsWith checks only the trailing letters, with no dot required, so a name ending in
            ' "xml" is Classic even without an extension. An XMLFile of Nothing makes ToUpper
            ' throw, which sends the whole call to the outer Catch.
            If temp.XMLFile.ToUpper.EndsWith("XML") Then
                ParameterValues.Add(ClassOASProperties.ReportTypes.Classic)
            ElseIf temp.XMLFile.ToUpper.EndsWith("RPX") Then
                ParameterValues.Add(ClassOASProperties.ReportTypes.Section)
            ElseIf (temp.OutputType = ClassReport.OutputTypes.Classic_Excel) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_HTML_Drilldown) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_HTML_Paged) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_HTML_Plain) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_PDF_SystemFonts) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_Printer) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_RTF) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_Text) Or _
                (temp.OutputType = ClassReport.OutputTypes.Classic_TIF) Then
                ParameterValues.Add(ClassOASProperties.ReportTypes.Classic)
            Else
                ParameterValues.Add(ClassOASProperties.ReportTypes.RDLorPage)
            End If
            ' The three output choices and ReportType exist only in the named list; the positional
            ' array carries just the raw OutputType at index 4. So from here on the list positions
            ' no longer equal the array indexes.
            ParameterNames.Add("OutputTypeClassic")
            ParameterValues.Add(ReportOTC)
            ParameterNames.Add("OutputTypeSection")
            ParameterValues.Add(ReportOTS)
            ParameterNames.Add("OutputTypePage")
            ParameterValues.Add(ReportOTP)

            ' Indexes 5 to 10 hold the output path settings, copied unchanged into both forms.
            ParameterValuesArray(5) = temp.OutputPath           '"OutputPath"
            ParameterNames.Add("OutputPath")
            ParameterValues.Add(temp.OutputPath)
            ParameterValuesArray(6) = temp.AppendDateToFileName '"AppendDateToFileName"
            ParameterNames.Add("AppendDateToFileName")
            ParameterValues.Add(temp.AppendDateToFileName)
            ParameterValuesArray(7) = temp.AppendHourToFileName '"AppendHourToFileName"
            ParameterNames.Add("AppendHourToFileName")
            ParameterValues.Add(temp.AppendHourToFileName)
            ParameterValuesArray(8) = temp.AppendMinuteToFileName '"AppendMinuteToFileName"
            ParameterNames.Add("AppendMinuteToFileName")
            ParameterValues.Add(temp.AppendMinuteToFileName)
            ParameterValuesArray(9) = temp.UseTagValueForOutputPath '"UseTagValueForOutputPath"
            ParameterNames.Add("UseTagValueForOutputPath")
            ParameterValues.Add(temp.UseTagValueForOutputPath)
            ParameterValuesArray(10) = temp.TagForOutputPath    '"TagForOutputPath"
            ParameterNames.Add("TagForOutputPath")
            ParameterValues.Add(temp.TagForOutputPath)

            ' The same pattern as OutputType applies: the raw integer goes to the positional
            ' array, and the matching ClassOASProperties value goes to the named list.
            itmp = temp.ExecutionType
            ParameterValuesArray(11) = itmp                     '"ExecutionType"
            ParameterNames.Add("ExecutionType")
            Select Case temp.ExecutionType
                Case ClassReport.ExecutionTypes.Continuous
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.Continuous)
                Case ClassReport.ExecutionTypes.Daily
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.Daily)
                Case ClassReport.ExecutionTypes.EventTag
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.Event_x_Tag)
                Case ClassReport.ExecutionTypes.Hourly
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.Hourly)
                Case ClassReport.ExecutionTypes.Monthly
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.Monthly)
                Case ClassReport.ExecutionTypes.None
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.None)
                Case ClassReport.ExecutionTypes.Weekly
                    ParameterValues.Add(ClassOASProperties.ReportExecutionTypes.Weekly)
            End Select

            ParameterValuesArray(12) = temp.ExecutionRate       '"ExecutionRate"
            ParameterNames.Add("ExecutionRate")
            ParameterValues.Add(temp.ExecutionRate)
            ParameterValuesArray(13) = temp.OffsetTime          '"OffsetTime"
            ParameterNames.Add("OffsetTime")
            ParameterValues.Add(temp.OffsetTime)
            ParameterValuesArray(14) = temp.TimeOfDay           '"TimeOfDay"
            ParameterNames.Add("TimeOfDay")
            ' New Date(0) is the zero-tick date, midnight on 1 January of year 1. Adding the
            ' stored time of day gives a Date that carries only that time. For example, a time of
            ' 6:30 becomes 01/01/0001 06:30. The positional array still receives the unconverted
            ' value at index 14.
            Dim dtconvert As New Date(0)
            dtconvert = dtconvert + temp.TimeOfDay
            ParameterValues.Add(dtconvert)

            ' DayOfWeekTypes here is the enum referenced without qualification. It is mapped case
            ' by case onto ClassOASProperties.DayOfWeekTypes, one value for each of the seven
            ' days.
            itmp = temp.DayOfWeek
            ParameterValuesArray(15) = itmp                     '"DayOfWeek"
            ParameterNames.Add("DayOfWeek")
            Select Case temp.DayOfWeek
                Case DayOfWeekTypes.Sunday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Sunday)
                Case DayOfWeekTypes.Monday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Monday)
                Case DayOfWeekTypes.Tuesday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Tuesday)
                Case DayOfWeekTypes.Wednesday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Wednesday)
                Case DayOfWeekTypes.Thursday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Thursday)
                Case DayOfWeekTypes.Friday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Friday)
                Case DayOfWeekTypes.Saturday
                    ParameterValues.Add(ClassOASProperties.DayOfWeekTypes.Saturday)
            End Select

            ParameterValuesArray(16) = temp.DayOfMonth          '"DayOfMonth"
            ParameterNames.Add("DayOfMonth")
            ParameterValues.Add(temp.DayOfMonth)
            ParameterValuesArray(17) = temp.TagForExecution     '"TagForExecution"
            ParameterNames.Add("TagForExecution")
            ParameterValues.Add(temp.TagForExecution)

            ' Each ClassReport filter type maps to the ClassOASProperties name with the same
            ' meaning. For example, PreviousWeek becomes Previous_x_Week, and None stays None.
            itmp = temp.FilterType
            ParameterValuesArray(18) = itmp                     '"FilterType"
            ParameterNames.Add("FilterType")
            Select Case temp.FilterType
                Case ClassReport.FilterTypes.CurrentDay
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Current_x_Day)
                Case ClassReport.FilterTypes.CurrentHour
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Current_x_Hour)
                Case ClassReport.FilterTypes.CurrentMonth
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Current_x_Month)
                Case ClassReport.FilterTypes.CurrentWeek
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Current_x_Week)
                Case ClassReport.FilterTypes.CurrentYear
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Current_x_Year)
                Case ClassReport.FilterTypes.Custom
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Custom)
                Case ClassReport.FilterTypes.None
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.None)
                Case ClassReport.FilterTypes.PreviousDay
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Previous_x_Day)
                Case ClassReport.FilterTypes.PreviousHour
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Previous_x_Hour)
                Case ClassReport.FilterTypes.PreviousMonth
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Previous_x_Month)
                Case ClassReport.FilterTypes.PreviousWeek
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Previous_x_Week)
                Case ClassReport.FilterTypes.PreviousYear
                    ParameterValues.Add(ClassOASProperties.ReportFilterTypes.Previous_x_Year)
            End Select

            ' Indexes 19 to 32 hold the filter and e-mail text settings, copied unchanged into
            ' both forms.
            ParameterValuesArray(19) = temp.FilterField         '"FilterField"
            ParameterNames.Add("FilterField")
            ParameterValues.Add(temp.FilterField)
            ParameterValuesArray(20) = temp.CustomTime          '"CustomTime"
            ParameterNames.Add("CustomTime")
            ParameterValues.Add(temp.CustomTime)
            ParameterValuesArray(21) = temp.FilterChar          '"FilterChar"
            ParameterNames.Add("FilterChar")
            ParameterValues.Add(temp.FilterChar)
            ParameterValuesArray(22) = temp.EmailEnable         '"EmailEnable"
            ParameterNames.Add("EmailEnable")
            ParameterValues.Add(temp.EmailEnable)
            ParameterValuesArray(23) = temp.EmailFrom           '"EmailFrom"
            ParameterNames.Add("EmailFrom")
            ParameterValues.Add(temp.EmailFrom)
            ParameterValuesArray(24) = temp.EmailTo             '"EmailTo"
            ParameterNames.Add("EmailTo")
            ParameterValues.Add(temp.EmailTo)
            ParameterValuesArray(25) = temp.EmailSubject        '"EmailSubject"
            ParameterNames.Add("EmailSubject")
            ParameterValues.Add(temp.EmailSubject)
            ParameterValuesArray(26) = temp.EmailSubjectAppendFileName '"EmailSubjectAppendFileName"
            ParameterNames.Add("EmailSubjectAppendFileName")
            ParameterValues.Add(temp.EmailSubjectAppendFileName)
            ParameterValuesArray(27) = temp.EmailSubjectAppendDateTime '"EmailSubjectAppendDateTime"
            ParameterNames.Add("EmailSubjectAppendDateTime")
            ParameterValues.Add(temp.EmailSubjectAppendDateTime)
            ParameterValuesArray(28) = temp.EmailSubjectAppendDateTimeFormat '"EmailSubjectAppendDateTimeFormat"
            ParameterNames.Add("EmailSubjectAppendDateTimeFormat")
            ParameterValues.Add(temp.EmailSubjectAppendDateTimeFormat)
            ParameterValuesArray(29) = temp.EmailBody           '"EmailBody"
            ParameterNames.Add("EmailBody")
            ParameterValues.Add(temp.EmailBody)
            ParameterValuesArray(30) = temp.EmailBodyAppendFileName '"EmailBodyAppendFileName"
            ParameterNames.Add("EmailBodyAppendFileName")
            ParameterValues.Add(temp.EmailBodyAppendFileName)
            ParameterValuesArray(31) = temp.EmailBodyAppendDateTime '"EmailBodyAppendDateTime"
            ParameterNames.Add("EmailBodyAppendDateTime")
            ParameterValues.Add(temp.EmailBodyAppendDateTime)
            ParameterValuesArray(32) = temp.EmailBodyAppendDateTimeFormat '"EmailBodyAppendDateTimeFormat"
            ParameterNames.Add("EmailBodyAppendDateTimeFormat")
            ParameterValues.Add(temp.EmailBodyAppendDateTimeFormat)
            ' EmailMailEncoding is written only to the positional array at index 33. No name or
            ' value is added for it, so the named list skips straight to EmailSmtpServer.
            ParameterValuesArray(33) = temp.EmailMailEncoding   '"EmailMailEncoding"
            ParameterValuesArray(34) = temp.EmailSmtpServer     '"EmailSmtpServer"
            ParameterNames.Add("EmailSmtpServer")
            ParameterValues.Add(temp.EmailSmtpServer)
            ' Indexes 35 to 54 hold printer, credential, query-string and tag settings, each
            ' copied unchanged into both forms.
            ParameterValuesArray(35) = temp.PrinterNameToUse    '"PrinterNameToUse"
            ParameterNames.Add("PrinterNameToUse")
            ParameterValues.Add(temp.PrinterNameToUse)
            ParameterValuesArray(36) = temp.EMailUseCredentials  '"EMailUseCredentials"
            ParameterNames.Add("EMailUseCredentials")
            ParameterValues.Add(temp.EMailUseCredentials)
            ParameterValuesArray(37) = temp.EMailOutgoingPortNumber  '"EMailOutgoingPortNumber"
            ParameterNames.Add("EMailOutgoingPortNumber")
            ParameterValues.Add(temp.EMailOutgoingPortNumber)
            ParameterValuesArray(38) = temp.EMailUsername        '"EMailUsername"
            ParameterNames.Add("EMailUsername")
            ParameterValues.Add(temp.EMailUsername)
            ParameterValuesArray(39) = temp.EMailPassword  '"EMailPassword"
            ParameterNames.Add("EMailPassword")
            ParameterValues.Add(temp.EMailPassword)
            ParameterValuesArray(40) = temp.PrinterUseCustomSize  '"PrinterUseCustomSize"
            ParameterNames.Add("PrinterUseCustomSize")
            ParameterValues.Add(temp.PrinterUseCustomSize)
            ParameterValuesArray(41) = temp.PrinterCustomHeight  '"PrinterCustomHeight"
            ParameterNames.Add("PrinterCustomHeight")
            ParameterValues.Add(temp.PrinterCustomHeight)
            ParameterValuesArray(42) = temp.PrinterCustomWidth  '"PrinterCustomWidth"
            ParameterNames.Add("PrinterCustomWidth")
            ParameterValues.Add(temp.PrinterCustomWidth)
            ParameterValuesArray(43) = temp.QueryString         '"QueryString"
            ParameterNames.Add("QueryString")
            ParameterValues.Add(temp.QueryString)
            ParameterValuesArray(44) = temp.UseTagValueForQueryString  '"UseTagValueForQueryString"
            ParameterNames.Add("UseTagValueForQueryString")
            ParameterValues.Add(temp.UseTagValueForQueryString)
            ParameterValuesArray(45) = temp.TagForQueryString         '"TagForQueryString"
            ParameterNames.Add("TagForQueryString")
            ParameterValues.Add(temp.TagForQueryString)
            ParameterValuesArray(46) = temp.UseTagValueForConfirmation         '"UseTagValueForConfirmation"
            ParameterNames.Add("UseTagValueForConfirmation")
            ParameterValues.Add(temp.UseTagValueForConfirmation)
            ParameterValuesArray(47) = temp.TagForConfirmation  '"TagForConfirmation"
            ParameterNames.Add("TagForConfirmation")
            ParameterValues.Add(temp.TagForConfirmation)
            ParameterValuesArray(48) = temp.UseTagValueForErrors  '"UseTagValueForErrors"
            ParameterNames.Add("UseTagValueForErrors")
            ParameterValues.Add(temp.UseTagValueForErrors)
            ParameterValuesArray(49) = temp.TagForErrors          '"TagForErrors"
            ParameterNames.Add("TagForErrors")
            ParameterValues.Add(temp.TagForErrors)
            ParameterValuesArray(50) = temp.UseTagValueForEMailToAddress  '"UseTagValueForEMailToAddress"
            ParameterNames.Add("UseTagValueForEMailToAddress")
            ParameterValues.Add(temp.UseTagValueForEMailToAddress)
            ParameterValuesArray(51) = temp.TagForEMailToAddress  '"TagForEMailToAddress"
            ParameterNames.Add("TagForEMailToAddress")
            ParameterValues.Add(temp.TagForEMailToAddress)
            ParameterValuesArray(52) = temp.EMailCCAddress          '"EMailCCAddress"
            ParameterNames.Add("EMailCCAddress")
            ParameterValues.Add(temp.EMailCCAddress)
            ParameterValuesArray(53) = temp.EMailSSL        '"EMailSSL"
            ParameterNames.Add("EMailSSL")
            ParameterValues.Add(temp.EMailSSL)
            ParameterValuesArray(54) = temp.OverrideWithQueryString  '"OverrideWithQueryString"
            ParameterNames.Add("OverrideWithQueryString")
            ParameterValues.Add(temp.OverrideWithQueryString)

            ' The raw ImageType integer goes to index 55, and the matching
            ' ClassOASProperties.ImageTypes value goes to the named list.
            itmp = temp.ImageType
            ParameterValuesArray(55) = itmp                   '"ImageType"
            ParameterNames.Add("ImageType")
            Select Case temp.ImageType
                Case ImageTypes.BMP
                    ParameterValues.Add(ClassOASProperties.ImageTypes.BMP)
                Case ImageTypes.EMF
                    ParameterValues.Add(ClassOASProperties.ImageTypes.EMF)
                Case ImageTypes.GIF
                    ParameterValues.Add(ClassOASProperties.ImageTypes.GIF)
                Case ImageTypes.JPEG
                    ParameterValues.Add(ClassOASProperties.ImageTypes.JPEG)
                Case ImageTypes.PNG
                    ParameterValues.Add(ClassOASProperties.ImageTypes.PNG)
                Case ImageTypes.TIFF
                    ParameterValues.Add(ClassOASProperties.ImageTypes.TIFF)
                Case ImageTypes.XML
                    ParameterValues.Add(ClassOASProperties.ImageTypes.XML)
            End Select

            ' Only the XLS and XLSX formats are mapped. Each adds the matching
            ' ClassOASProperties.ExcelFileTypes value.
            itmp = temp.ExcelType
            ParameterValuesArray(56) = itmp                     '"ExcelType"
            ParameterNames.Add("ExcelType")
            Select Case temp.ExcelType
                Case ClassReport.ExcelTypes.XLS
                    ParameterValues.Add(ClassOASProperties.ExcelFileTypes.XLS)
                Case ClassReport.ExcelTypes.XLSX
                    ParameterValues.Add(ClassOASProperties.ExcelFileTypes.XLSX)
            End Select

            ' Indexes 57 to 62 are the last positional slots. They hold the send-without-report
            ' flag, the per-protocol security flags and AlternateMailConnection.
            ParameterValuesArray(57) = temp.EmailWithoutGeneratingReport '"EmailWithoutGeneratingReport"
            ParameterNames.Add("EmailWithoutGeneratingReport")
            ParameterValues.Add(temp.EmailWithoutGeneratingReport)
            ParameterValuesArray(58) = temp.EmailSSL3
            ParameterNames.Add("EmailSSL3")
            ParameterValues.Add(temp.EmailSSL3)
            ParameterValuesArray(59) = temp.EmailTLS
            ParameterNames.Add("EmailTLS")
            ParameterValues.Add(temp.EmailTLS)
            ParameterValuesArray(60) = temp.EmailTLS11
            ParameterNames.Add("EmailTLS11")
            ParameterValues.Add(temp.EmailTLS11)
            ParameterValuesArray(61) = temp.EmailTLS12
            ParameterNames.Add("EmailTLS12")
            ParameterValues.Add(temp.EmailTLS12)
            ParameterValuesArray(62) = temp.AlternateMailConnection
            ParameterNames.Add("AlternateMailConnection")
            ParameterValues.Add(temp.AlternateMailConnection)
            ' The status is set only after every field has been read. An exception anywhere above
            ' therefore returns the generic error and never a partly filled result.
            ReturnValues(0) = "Success"

            ' Callers asking for Version 2 or later get the named property form; older versions
            ' get the positional array. The same report data backs both.
            If Version >= 2 Then
                Dim tempReportProperties As New ClassOASProperties
                Dim tempPropList As New List(Of BrateRa.ClassProperty)
                ' The loop walks ParameterNames by index and reads the value at the same index
                ' from ParameterValues. This depends on the one-to-one Add pairing kept above.
                For i = 0 To ParameterNames.Count - 1
                    Dim tempProp As New BrateRa.ClassProperty
                    tempProp.PropName = ParameterNames(i)
                    ' XMLReport is the only property built through CreateDelayedEnumProp. It is
                    ' given an empty choice list and the current value cast to String; every other
                    ' property just gets its value assigned.
                    If tempProp.PropName = "XMLReport" Then
                        tempProp = tempReportProperties.CreateDelayedEnumProp(tempProp.PropName, Array.Empty(Of String), CType(ParameterValues(i), String))
                    Else
                        tempProp.PropValue = ParameterValues(i)
                    End If
                    tempPropList.Add(tempProp)
                Next
                ' The converted form depends on ConvertPropertiesVersion and UseProtobuf, both of
                ' which come straight from the caller.
                ReturnValues(1) = tempReportProperties.ConvertPropertiesToArray(tempPropList, ConvertPropertiesVersion, UseProtobuf)
            Else
                ' Legacy callers receive the raw positional array, whose slot 0 repeats "Success".
                ReturnValues(1) = ParameterValuesArray
            End If
            Return ReturnValues
        Catch ex As Exception
            ' The message names ModuleCommon as its source, as in the other handlers in this file.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetReport_Parameter_Values: Main Exception: " & ex.Message)
            Dim ReturnValues(1) As Object
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error obtaining Report parameter values"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Returns the report settings for one report, for all reports, or the default configuration.
    ''' GroupName is passed on as the report name. The caller must hold both the "GetReportNames"
    ''' and "GetReportParameter" rights, and a successful result has three elements.
    ''' </summary>
    Friend Shared Function SecureGetReportProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String, _
                                                     ByVal Version As Integer, ByVal CallDirectly As Boolean,
                                                     ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()
        Try
            Dim passwordstring As String = ""
            ' The rights are checked one after the other. The first failure decides which denial
            ' message is returned, and the second check runs only if the first passes.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportNames", passwordstring, False) = False Then
                Dim UserReturnValus(1) As Object
                UserReturnValus(0) = "Error"
                UserReturnValus(1) = "Invalid Security Access for Obtaining Report Group Names" & vbCrLf & vbCrLf & passwordstring
                Return UserReturnValus
            ElseIf OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportParameter", passwordstring, False) = False Then
                Dim UserReturnValus(1) As Object
                UserReturnValus(0) = "Error"
                UserReturnValus(1) = "Invalid Security Access for Obtaining Report Parameters" & vbCrLf & vbCrLf & passwordstring
                Return UserReturnValus
            End If
            ' Version, ConvertPropertiesVersion and ReturnAllGroups are passed through unchanged.
            Return localGetReportProperties(GroupName, Version, ConvertPropertiesVersion, ReturnAllGroups)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetReportProperties: Main Exception: " & ex.Message)
            Dim ReturnValues(1) As Object
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error obtaining report groups"
            Return ReturnValues
        End Try
    End Function
    ''' <summary>
    ''' Chooses among three result shapes. For the name "return_defaults" it returns the default
    ''' configuration as names plus a nested success pair of values. With ReturnAllGroups it returns
    ''' the type strings plus one worker result per report. Otherwise it returns the type strings
    ''' plus the single named report's result. Every success result has three elements, and every
    ''' failure has two.
    ''' </summary>
    Private Shared Function localGetReportProperties(ByVal Name As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal ReturnAllGroups As Boolean) As Object()

        Try
            ' "return_defaults" is matched before any report lookup, so a report configured with
            ' that exact name cannot be fetched through this path.
            If Name = "return_defaults" Then
                Dim tempClassProperties As New ClassOASProperties
                ' The defaults come from ClassOASProperties itself, not from any stored report.
                ' ConvertPropertiesToNamesAndValues is asked for a two-part result: names at index
                ' 0 and values at index 1.
                Dim tempProperties = tempClassProperties.GetDefaultReportsConfig
                Dim tempNamesAndValues = tempClassProperties.ConvertPropertiesToNamesAndValues(tempProperties, False)
                Dim propertyNamesArray() As String = tempNamesAndValues(0)
                Dim propertyObjectArray() As Object = tempNamesAndValues(1)
                ' The values are wrapped in their own "Success" pair, so slot 2 has the same
                ' two-element shape as a worker result.
                Dim returnValues(2) As Object   'we have returned its success, then names followed by the values.
                returnValues(0) = "Success"
                returnValues(1) = propertyNamesArray
                Dim returnValues2(1) As Object
                returnValues2(0) = "Success"
                returnValues2(1) = propertyObjectArray
                returnValues(2) = returnValues2
                Return returnValues
            End If

            ' ReturnAllGroups makes Name irrelevant. Every name from Reports.GetReportNames is
            ' fetched in order.
            If ReturnAllGroups Then
                Dim reportNames = Reports.GetReportNames
                Dim results(reportNames.GetLength(0) - 1) As Object
                Dim reportIndex As Integer = 0
                Dim reportname As String
                For reportIndex = 0 To reportNames.GetLength(0) - 1
                    reportname = reportNames(reportIndex)
                    ' Each report is fetched separately, with UseProtobuf always False. A report
                    ' that fails contributes its own "Error" pair at its index while the others
                    ' still succeed, so callers must check each entry.
                    results(reportIndex) = localGetReport_Parameter_Values(reportname, Version, ConvertPropertiesVersion, False)
                Next
                Dim ReturnValues(2) As Object
                ReturnValues(0) = "Success"
                ' Both success shapes put the parameter type strings in slot 1. This lets a caller
                ' read the positional values in slot 2 against them.
                ReturnValues(1) = GetReport_ParameterType_Strings()
                ReturnValues(2) = results
                Return ReturnValues
            Else
                Dim tmpReport As ClassReport
                tmpReport = Reports.GetReport(Name)
                ' The report is looked up here before calling the worker. A missing name therefore
                ' gives "Group Does Not Exist" instead of the worker's nested "does not exist"
                ' pair.
                If tmpReport Is Nothing Then
                    Dim ErrorValues(1) As Object
                    ErrorValues(0) = "Error"
                    ErrorValues(1) = "Group Does Not Exist"
                    Return ErrorValues
                End If

                Dim ReturnValues(2) As Object
                ReturnValues(0) = "Success"
                ReturnValues(1) = GetReport_ParameterType_Strings()
                ' The worker looks the report up again, so the result reflects Reports at that
                ' moment.
                ReturnValues(2) = localGetReport_Parameter_Values(Name, Version, ConvertPropertiesVersion, False)
                Return ReturnValues
            End If

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetReportProperties: Main Exception: " & ex.Message)
            Dim ReturnValues(1) As Object
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error obtaining Report Properties"
            Return ReturnValues
        End Try
    End Function
    ''' <summary>
    ''' Saves the report configuration, but only for a caller presenting the current instance GUID.
    ''' The target path is normalised under configFilesDir or baseDir and must survive
    ''' OASConvert.SetConfigFilePath unchanged apart from letter case. The caller must also hold the
    ''' "SaveReportConfiguration" right. Every refusal is a two-element String array starting with
    ''' "Error".
    ''' </summary>
    Friend Shared Function SecureSaveReportConfiguration(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ConfigurationFilePath As String, ByVal CheckInstanceGUID As String) As String()
        Try
            ' The GUID must equal ModuleCommon.NewStartInstanceGUID exactly. A caller without it
            ' is refused before the path or the credentials are examined.
            If CheckInstanceGUID <> ModuleCommon.NewStartInstanceGUID Then
                Dim ReturnValues(1) As String
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Reports can only be saved using local configuration application."
                Return ReturnValues
            End If
            ' An empty path, or the bare folder name "ConfigFiles" with no file after it, is
            ' rejected before any path rewriting.
            If ConfigurationFilePath = "" Then
                Dim ReturnValues(1) As String
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Save Report Configuration, File Name is Blank"
                Return ReturnValues
            ElseIf (ConfigurationFilePath = "ConfigFiles") Then
                Dim ReturnValues(1) As String
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Save Report Configuration, File Name is not specified"
                Return ReturnValues
            End If
            ' The prefix "ConfigFiles" plus its separator is 12 characters, hence Remove(0, 12).
            ' For example, "ConfigFiles\Plant.Reports" becomes "Plant.Reports" and is then joined
            ' to configFilesDir with the platform separator.
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)  'remove the first 12 characters.
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If
            ' A single leading backslash means a path relative to baseDir. For example,
            ' "\ConfigFiles\Plant.Reports" becomes baseDir followed by
            ' "ConfigFiles\Plant.Reports". A leading "\\" network path is left as it is.
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then  'remove the first character \ if followed  by some other character besides another \.
                    ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If
            ' CheckCF keeps the path as rewritten above, so it can be compared with what
            ' SetConfigFilePath returns.
            Dim CheckCF = ConfigurationFilePath
            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".Reports")
            Dim passwordstring As String = ""
            ' Credentials are checked only after the path has been normalised. Any exception
            ' raised while rewriting the path still ends in the Catch below.
            If OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveReportConfiguration", passwordstring, False) = False Then
                Dim ReturnValues(1) As String
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Saving Report Configuration" & vbCrLf & vbCrLf & passwordstring
                Return ReturnValues
            End If
            ' The comparison ignores case. Any other change SetConfigFilePath made to the path
            ' means the requested location or extension was not acceptable, and the save is
            ' refused.
            If CheckCF.ToLower <> ConfigurationFilePath.ToLower Then
                Dim ReturnValues(1) As String
                ReturnValues(0) = "Error"
                ReturnValues(1) = "File must be saved to " & OASSystem.configFilesDir & " directory with file extension .Reports"
                Return ReturnValues
            End If
            ' Only a path that passed every check above reaches localSaveReportConfiguration, and
            ' its result is returned unchanged.
            Return localSaveReportConfiguration(ConfigurationFilePath)
        Catch ex As Exception
            ' Any exception here, including one from the path handling, is reported to the caller
            ' as a security-access failure. The exception's own message is written only to the
            ' log.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSaveReportConfiguration: Main Exception: " & ex.Message)
            Dim ReturnValues(1) As String
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Invalid Security Access for Saving Report Configuration"
            Return ReturnValues
        End Try
    End Function

End Class
