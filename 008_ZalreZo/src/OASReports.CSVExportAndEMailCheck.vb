' Exports every configured report as delimited text rows, and lets an authorised user send a test
' e-mail for one named report. Each Friend entry point first checks the caller's rights with
' OASUsers.ValidUserID and then hands off to a Private worker. Every result is a string array
' whose first element is "Success" or "Error"; on error the second element holds the message. The
' export copies the shared Reports collection while holding a lock, orders the copy by key, and
' writes one row per report in the same column order that CSVReportHeaderString names. Each method
' catches its own exceptions, logs them only when m_LogErrors is set, and turns them into a
' generic two-element error array.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Web
Imports System.Text.RegularExpressions

Partial Class OASReports
#Region "Variables"
#If 1 = 1 Then
    ''' <summary>
    ''' The one report collection that both the CSV export and the e-mail test read. The export
    ''' locks on the object that GetReports returns, and then walks that same object as key/value
    ''' pairs.
    ''' </summary>
    Friend Shared Reports As ClassReports
#End If

#End Region
#Region "Common"
#Region "CSV Functions"
#Region "Reports"
#If 1 = 1 Then

    ''' <summary>
    ''' Builds the single header line. It holds no data, so it is kept apart from the rows. The
    ''' order of the titles must match, one for one, the order in which localGetCSVReportStrings
    ''' appends fields; adding, removing or moving a column in one place without the other shifts
    ''' every later value under the wrong title.
    ''' </summary>
    Friend Shared Function CSVReportHeaderString() As String
        Dim ReturnValue As String

        ' Ends with the literal "Last Column", just as every data row does, so the final sentinel
        ' cell lines up under its own title and the real fields before it end at "EMail Password".
        ReturnValue = "Report Name" & CSVDelimiter & _
            "XML File" & CSVDelimiter & _
            "XML Report" & CSVDelimiter & _
            "Output Type" & CSVDelimiter & _
            "Image Type" & CSVDelimiter & _
            "Excel Type" & CSVDelimiter & _
            "Output Path" & CSVDelimiter & _
            "Use Tag Value For Output Path" & CSVDelimiter & _
            "Tag For Output Path" & CSVDelimiter & _
            "Append Date To File Name" & CSVDelimiter & _
            "Append Hour To File Name" & CSVDelimiter & _
            "Append Minute To File Name" & CSVDelimiter & _
            "Printer Name To Use" & CSVDelimiter & _
            "Printer Use Custom Size" & CSVDelimiter & _
            "Printer Custom Height" & CSVDelimiter & _
            "Printer Custom Width" & CSVDelimiter & _
            "Execution Type" & CSVDelimiter & _
            "Execution Rate" & CSVDelimiter & _
            "Offset Time" & CSVDelimiter & _
            "Time Of Day" & CSVDelimiter & _
            "Day Of Week" & CSVDelimiter & _
            "Day Of Month" & CSVDelimiter & _
            "Tag For Execution" & CSVDelimiter & _
            "Filter Type" & CSVDelimiter & _
            "Filter Field" & CSVDelimiter & _
            "Filter Char" & CSVDelimiter & _
            "Custom Time" & CSVDelimiter & _
            "Query String" & CSVDelimiter & _
            "Use Tag Value For Query String" & CSVDelimiter & _
            "Tag For Query String" & CSVDelimiter & _
            "Override Entire DataSource With QueryString" & CSVDelimiter & _
            "Use Tag Value For Confirmation" & CSVDelimiter & _
            "Tag For Confirmation" & CSVDelimiter & _
            "Use Tag Value For Errors" & CSVDelimiter & _
            "Tag For Errors" & CSVDelimiter & _
            "Email Enable" & CSVDelimiter & _
            "Alternate Mail Connection" & CSVDelimiter & _
            "Email Without Generating Report" & CSVDelimiter & _
            "Email From" & CSVDelimiter & _
            "Email To" & CSVDelimiter & _
            "Use Tag Value For EMail To Address" & CSVDelimiter & _
            "Tag For EMail To Address" & CSVDelimiter & _
            "EMail CC Address" & CSVDelimiter & _
            "Email Subject" & CSVDelimiter & _
            "Email Subject Append File Name" & CSVDelimiter & _
            "Email Subject Append Date Time" & CSVDelimiter & _
            "Email Subject Append Date Time Format" & CSVDelimiter & _
            "Email Body" & CSVDelimiter & _
            "Email Body Append File Name" & CSVDelimiter & _
            "Email Body Append Date Time" & CSVDelimiter & _
            "Email Body Append Date Time Format" & CSVDelimiter & _
            "Email Smtp Server" & CSVDelimiter & _
            "EMail Outgoing Port Number" & CSVDelimiter & _
            "EMail SSL" & CSVDelimiter & _
            "EMail SSL3" & CSVDelimiter & _
            "EMail TLS" & CSVDelimiter & _
            "EMail TLS11" & CSVDelimiter & _
            "EMail TLS12" & CSVDelimiter & _
            "EMail Use Credentials" & CSVDelimiter & _
            "EMail Username" & CSVDelimiter & _
            "EMail Password" & CSVDelimiter & _
            "Last Column"

        Return ReturnValue

    End Function
    ''' <summary>
    ''' Gatekeeper for the export, with three checks in a fixed order: the caller's instance GUID,
    ''' then the "GetReportNames" right, then the "GetReportParameter" right. Both rights are
    ''' needed. The first check that fails returns a two-element error array at once, and later
    ''' checks do not run.
    ''' </summary>
    Friend Shared Function SecureGetCSVReportStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal CheckInstanceGUID As String) As String()
        Try

            Dim Ret(1) As String

            ' A plain string comparison against NewStartInstanceGUID. Any mismatch, an empty value
            ' included, is refused before any user credential is looked at.
            If CheckInstanceGUID <> NewStartInstanceGUID Then
                Ret(0) = "Error"
                Ret(1) = "Reports can only be accessed using local configuration application."
                Return Ret
            End If

            Dim VerificationErrors As String = ""
            Dim myReturnValue As Boolean
            'Check User Security Access
            myReturnValue = OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportNames", VerificationErrors, False)
            If myReturnValue = False Then
                Ret(0) = "Error"
                Ret(1) = "Invalid Security Access for Obtaining Report Names" & vbCrLf & vbCrLf & VerificationErrors

                Return Ret
            End If

            ' The second right is checked only after the first has passed, so a user who has the
            ' names right but not the parameters right is still refused, with a message naming
            ' parameters.
            myReturnValue = OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetReportParameter", VerificationErrors, False)
            If myReturnValue = False Then
                Ret(0) = "Error"
                Ret(1) = "Invalid Security Access for Obtaining Report Parameters" & vbCrLf & vbCrLf & VerificationErrors

                Return Ret
            End If

            ' On success this returns the worker's array unchanged. Element 0 is "Success" and
            ' each following element is one data row. The header line is not included; it comes
            ' separately from CSVReportHeaderString.
            Return localGetCSVReportStrings()

        Catch ex As Exception
            ' Whatever the fault, the caller sees only the generic "Error Obtaining Report Names".
            ' The exception text reaches the log, and only when m_LogErrors is on.
            If m_LogErrors Then LogError("ModuleCommon: SecureGetCSVReportStrings: Main Exception: " & ex.Message)

            Dim Ret(1) As String
            Ret(0) = "Error"
            Ret(1) = "Error Obtaining Report Names"

            Return Ret
        End Try
    End Function
    ''' <summary>
    ''' Builds the export rows. It copies the report collection under a lock into a key-sorted list,
    ''' then formats each non-Nothing report into one delimited line. Enum values become fixed
    ''' labels, Booleans become "1" or "0", and free text and most numbers go through
    ''' FullConvertForExcel. Returns "Success" followed by the rows, or an error pair when no row
    ''' was written.
    ''' </summary>
    Private Shared Function localGetCSVReportStrings() As String()
        Try

            ' Used only on the path where no rows are written; the success path returns
            ' listOfRecords instead.
            Dim Ret(1) As String

            Dim listOfRecords As New List(Of String)
            ' The success marker takes index 0, so the first report row is at index 1, the second
            ' at index 2, and so on.
            listOfRecords.Add("Success")

            'Write values
            Dim myCount As Integer = 0
            Dim OneReport As ClassReport
            Dim OneRecord As String
            Dim idx As Integer
            ' The non-generic SortedList keeps its entries ordered by key, so rows come out sorted
            ' by report key whatever order GetReports gives. Its Add throws on a duplicate key,
            ' and such an exception would end up in the outer Catch as the generic export error.
            Dim myReports As New SortedList
            ' Only the copy is made while the lock is held. All the string building below works on
            ' the private copy, so the shared collection is locked for the copy loop alone.
            SyncLock Reports.GetReports
                For Each OneEntry As KeyValuePair(Of String, Object) In Reports.GetReports()
                    myReports.Add(OneEntry.Key, OneEntry.Value)
                Next
            End SyncLock
            If myReports.Count > 0 Then
                For idx = 0 To myReports.Count - 1
                    ' GetByIndex returns Object, and the assignment converts it to ClassReport. A
                    ' value of another type would throw here and fall to the outer Catch.
                    OneReport = myReports.GetByIndex(idx)

                    ' Entries that are Nothing are skipped without writing a row and without
                    ' raising myCount, so the count reflects only the rows actually produced.
                    If OneReport IsNot Nothing Then
                        OneRecord = ""
                        ' Free-text fields go through FullConvertForExcel before being joined with
                        ' CSVDelimiter. Enum labels and "1"/"0" flags are appended as they are.
                        OneRecord &= FullConvertForExcel(OneReport.Name)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.XMLFile)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.XMLReport)
                        OneRecord &= CSVDelimiter
                        ' Classic and newer output types share one label where they have the same
                        ' name: Classic_RTF and RTF both write "RTF", and Classic_Excel and Excel
                        ' both write "Excel", so the export does not tell such pairs apart. Any
                        ' value not listed falls through to "HTML", the same text as the real HTML
                        ' type.
                        Select Case OneReport.OutputType
                            Case ClassReport.OutputTypes.Classic_HTML_Paged : OneRecord &= "HTML_Paged"
                            Case ClassReport.OutputTypes.Classic_HTML_Drilldown : OneRecord &= "HTML_Drilldown"
                            Case ClassReport.OutputTypes.Classic_HTML_Plain : OneRecord &= "HTML_Plain"
                            Case ClassReport.OutputTypes.Classic_PDF_SystemFonts : OneRecord &= "PDF_SystemFonts"
                            Case ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts : OneRecord &= "PDF_EmbeddedFonts"
                            Case ClassReport.OutputTypes.Classic_RTF, ClassReport.OutputTypes.RTF : OneRecord &= "RTF"
                            Case ClassReport.OutputTypes.Classic_Excel, ClassReport.OutputTypes.Excel : OneRecord &= "Excel"
                            Case ClassReport.OutputTypes.Classic_TIF : OneRecord &= "TIF"
                            Case ClassReport.OutputTypes.Classic_Text, ClassReport.OutputTypes.Text : OneRecord &= "Text"
                            Case ClassReport.OutputTypes.Classic_Printer, ClassReport.OutputTypes.Printer : OneRecord &= "Printer"
                            Case ClassReport.OutputTypes.HTML : OneRecord &= "HTML"
                            Case ClassReport.OutputTypes.PDF : OneRecord &= "PDF"
                            Case ClassReport.OutputTypes.Images : OneRecord &= "Images"
                            Case ClassReport.OutputTypes.XML : OneRecord &= "XML"
                            Case ClassReport.OutputTypes.Word : OneRecord &= "Word"
                            Case ClassReport.OutputTypes.TIFF : OneRecord &= "TIFF"
                            Case Else : OneRecord &= "HTML"
                        End Select
                        OneRecord &= CSVDelimiter
                        ' Enum ToString gives the member name. An undefined value prints as its
                        ' number, and the value is not passed through FullConvertForExcel.
                        OneRecord &= OneReport.ImageType.ToString
                        OneRecord &= CSVDelimiter
                        OneRecord &= OneReport.ExcelType.ToString
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.OutputPath)
                        OneRecord &= CSVDelimiter
                        ' Each Boolean flag is written as "1" for True and "0" for False. The same
                        ' pattern repeats for every flag column below.
                        If OneReport.UseTagValueForOutputPath = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TagForOutputPath)
                        OneRecord &= CSVDelimiter
                        If OneReport.AppendDateToFileName = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.AppendHourToFileName = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.AppendMinuteToFileName = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.PrinterNameToUse)
                        OneRecord &= CSVDelimiter
                        If OneReport.PrinterUseCustomSize = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        ' Numeric size values are turned to text with their default ToString and
                        ' then passed through FullConvertForExcel, like the text fields.
                        OneRecord &= FullConvertForExcel(OneReport.PrinterCustomHeight.ToString)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.PrinterCustomWidth.ToString)
                        OneRecord &= CSVDelimiter
                        ' An ExecutionType that matches none of the listed members is written as
                        ' "None", the same label as a real None.
                        Select Case OneReport.ExecutionType
                            Case ClassReport.ExecutionTypes.None : OneRecord &= "None"
                            Case ClassReport.ExecutionTypes.EventTag : OneRecord &= "EventTag"
                            Case ClassReport.ExecutionTypes.Continuous : OneRecord &= "Continuous"
                            Case ClassReport.ExecutionTypes.Hourly : OneRecord &= "Hourly"
                            Case ClassReport.ExecutionTypes.Daily : OneRecord &= "Daily"
                            Case ClassReport.ExecutionTypes.Weekly : OneRecord &= "Weekly"
                            Case ClassReport.ExecutionTypes.Monthly : OneRecord &= "Monthly"
                            Case Else : OneRecord &= "None"
                        End Select
                        OneRecord &= CSVDelimiter
                        ' ExecutionRate, OffsetTime and TimeOfDay are written with their default
                        ' ToString, so the text takes whatever form each value's own type gives
                        ' it.
                        OneRecord &= FullConvertForExcel(OneReport.ExecutionRate.ToString)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.OffsetTime.ToString)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TimeOfDay.ToString)
                        OneRecord &= CSVDelimiter
                        ' Any DayOfWeek value outside the seven named days is written as "Monday",
                        ' so such a value reads back the same as a real Monday.
                        Select Case OneReport.DayOfWeek
                            Case DayOfWeekTypes.Monday : OneRecord &= "Monday"
                            Case DayOfWeekTypes.Tuesday : OneRecord &= "Tuesday"
                            Case DayOfWeekTypes.Wednesday : OneRecord &= "Wednesday"
                            Case DayOfWeekTypes.Thursday : OneRecord &= "Thursday"
                            Case DayOfWeekTypes.Friday : OneRecord &= "Friday"
                            Case DayOfWeekTypes.Saturday : OneRecord &= "Saturday"
                            Case DayOfWeekTypes.Sunday : OneRecord &= "Sunday"
                            Case Else : OneRecord &= "Monday"
                        End Select
                        OneRecord &= CSVDelimiter
                        ' The custom format "0" writes DayOfMonth as a whole number with no group
                        ' separators or decimals; for example, 15 becomes "15".
                        OneRecord &= FullConvertForExcel(OneReport.DayOfMonth.ToString("0"))
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TagForExecution)
                        OneRecord &= CSVDelimiter
                        ' A FilterType that matches none of the listed members is written as
                        ' "None", the same text as a real None.
                        Select Case OneReport.FilterType
                            Case ClassReport.FilterTypes.None : OneRecord &= "None"
                            Case ClassReport.FilterTypes.PreviousHour : OneRecord &= "PreviousHour"
                            Case ClassReport.FilterTypes.CurrentHour : OneRecord &= "CurrentHour"
                            Case ClassReport.FilterTypes.PreviousDay : OneRecord &= "PreviousDay"
                            Case ClassReport.FilterTypes.CurrentDay : OneRecord &= "CurrentDay"
                            Case ClassReport.FilterTypes.PreviousWeek : OneRecord &= "PreviousWeek"
                            Case ClassReport.FilterTypes.CurrentWeek : OneRecord &= "CurrentWeek"
                            Case ClassReport.FilterTypes.PreviousMonth : OneRecord &= "PreviousMonth"
                            Case ClassReport.FilterTypes.CurrentMonth : OneRecord &= "CurrentMonth"
                            Case ClassReport.FilterTypes.PreviousYear : OneRecord &= "PreviousYear"
                            Case ClassReport.FilterTypes.CurrentYear : OneRecord &= "CurrentYear"
                            Case ClassReport.FilterTypes.Custom : OneRecord &= "Custom"
                            Case Else : OneRecord &= "None"
                        End Select
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.FilterField)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.FilterChar)
                        OneRecord &= CSVDelimiter
                        ' CustomTime uses its default ToString, like the other time values, before
                        ' going through FullConvertForExcel.
                        OneRecord &= FullConvertForExcel(OneReport.CustomTime.ToString)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.QueryString)
                        OneRecord &= CSVDelimiter
                        If OneReport.UseTagValueForQueryString = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TagForQueryString)
                        OneRecord &= CSVDelimiter
                        ' The OverrideWithQueryString property fills the column titled "Override
                        ' Entire DataSource With QueryString".
                        If OneReport.OverrideWithQueryString = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.UseTagValueForConfirmation = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TagForConfirmation)
                        OneRecord &= CSVDelimiter
                        If OneReport.UseTagValueForErrors = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TagForErrors)
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailEnable = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.AlternateMailConnection = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailWithoutGeneratingReport = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        ' The e-mail address and subject fields that follow are free text, so each
                        ' one goes through FullConvertForExcel.
                        OneRecord &= FullConvertForExcel(OneReport.EmailFrom)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EmailTo)
                        OneRecord &= CSVDelimiter
                        If OneReport.UseTagValueForEMailToAddress = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.TagForEMailToAddress)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EMailCCAddress)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EmailSubject)
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailSubjectAppendFileName = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailSubjectAppendDateTime = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EmailSubjectAppendDateTimeFormat)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EmailBody)
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailBodyAppendFileName = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailBodyAppendDateTime = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EmailBodyAppendDateTimeFormat)
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EmailSmtpServer)
                        OneRecord &= CSVDelimiter
                        ' The port number is appended straight from ToString, without
                        ' FullConvertForExcel, unlike the other numeric columns.
                        OneRecord &= OneReport.EMailOutgoingPortNumber.ToString
                        OneRecord &= CSVDelimiter
                        ' Each of the five transport flags (SSL, SSL3, TLS, TLS11, TLS12) gets its
                        ' own "1" or "0" column in this order, matching the header's order.
                        If OneReport.EMailSSL = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailSSL3 = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailTLS = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailTLS11 = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EmailTLS12 = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        If OneReport.EMailUseCredentials = True Then
                            OneRecord &= "1"
                        Else
                            OneRecord &= "0"
                        End If
                        OneRecord &= CSVDelimiter
                        OneRecord &= FullConvertForExcel(OneReport.EMailUsername)
                        OneRecord &= CSVDelimiter
                        ' The password column is written from the report's EMailPassword property
                        ' in the same way as the other text fields.
                        OneRecord &= FullConvertForExcel(OneReport.EMailPassword)
                        OneRecord &= CSVDelimiter
                        ' A fixed closing cell that matches the header's last title and ends each
                        ' row.
                        OneRecord &= "Last Column"

                        ' Rows are added in the key order of myReports, so the output order
                        ' follows the sorted keys.
                        listOfRecords.Add(OneRecord)
                        myCount += 1
                    End If
                Next
            End If

            ' When no row was written, because there were no reports or every entry was Nothing,
            ' the caller gets an error pair instead of an array holding only "Success".
            If myCount > 0 Then
                Return listOfRecords.ToArray
            Else
                Ret(0) = "Error"
                Ret(1) = "There are no Reports to Export"
                Return Ret
            End If

        Catch ex As Exception
            ' Any formatting or conversion fault for any report drops the whole export. No partial
            ' rows are returned.
            If m_LogErrors Then LogError("ModuleCommon: localGetCSVReportStrings: Main Exception: " & ex.Message)

            Dim Ret(1) As String
            Ret(0) = "Error"
            Ret(1) = "Error performing CSV Export for Reports"

            Return Ret
        End Try
    End Function

#End If
#End Region
#Region "Reports"
#If 1 = 1 Then

    ''' <summary>
    ''' Gatekeeper for the e-mail test. It needs only the "AddReport" right and, unlike the export,
    ''' makes no instance GUID check. On success it forwards Name and CallDirectly to
    ''' localTestEMailReport unchanged.
    ''' </summary>
    Friend Shared Function SecureTestEMailReport(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try

            Dim Ret(1) As String

            Dim VerificationErrors As String = ""
            Dim myReturnValue As Boolean
            'Check User Security Access
            myReturnValue = OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddReport", VerificationErrors, False)
            If myReturnValue = False Then
                Ret(0) = "Error"
                Ret(1) = "Invalid Security Access for Adding Report Group" & vbCrLf & vbCrLf & VerificationErrors

                Return Ret
            End If

            Return localTestEMailReport(Name, CallDirectly)

        Catch ex As Exception
            ' Exceptions are turned into the generic "Error Testing Report Group" message and
            ' logged only when m_LogErrors is on.
            If m_LogErrors Then LogError("ModuleCommon: SecureTestEMailReport: Main Exception: " & ex.Message)

            Dim Ret(1) As String
            Ret(0) = "Error"
            Ret(1) = "Error Testing Report Group"

            Return Ret
        End Try
    End Function
    ''' <summary>
    ''' Checks that Name is not blank, confirms that a report exists under that name, then calls
    ''' Reports.TestEmail for it. Success is a one-element array holding "Success"; every failure is
    ''' a two-element error pair.
    ''' </summary>
    Private Shared Function localTestEMailReport(ByVal Name As String, ByVal CallDirectly As Boolean) As String()
        Try

            Dim Ret(1) As String

            'Check Name
            If Name = "" Then
                ' In Visual Basic a string compared with = "" is also True for Nothing, so a
                ' Nothing name is refused here too.
                Ret(0) = "Error"
                Ret(1) = "Cannot Test Report Group, Group Name is Blank"

                Return Ret
            End If

            'Try Getting Report
            Dim myReport As ClassReport

            ' A lookup by name can fail in two ways, by throwing or by returning Nothing. Each
            ' gets its own "does not exist" reply below.
            Try
                myReport = Reports.GetReport(Name)

            Catch ex As Exception
                ' The inner Catch turns any lookup exception into "Report does not exist" and
                ' returns early, so lookup errors never reach the outer Catch or the log.
                Ret(0) = "Error"
                Ret(1) = "Cannot Get Report Parameters, Report does not exist"

                Return Ret
            End Try

            ' The Nothing case is checked separately from the exception case and returns its own
            ' message.
            If myReport Is Nothing Then
                Ret(0) = "Error"
                Ret(1) = "Cannot Set Report Parameters, Report does not exist"
                Return Ret
            End If

            'Run Report
            Reports.TestEmail(Name)

            ' Success is a one-element array, while every error path returns two elements, so
            ' callers must check element 0 rather than the length. "Success" means only that
            ' TestEmail returned without throwing.
            Ret = New String(0) {}
            Ret(0) = "Success"

            Return Ret

        Catch ex As Exception
            ' Exceptions raised by TestEmail land here; they are logged when m_LogErrors is on and
            ' reported as a generic error pair.
            If m_LogErrors Then LogError("ModuleCommon: localTestEMailReport: Main Exception: " & ex.Message)

            Dim Ret(1) As String
            Ret(0) = "Error"
            Ret(1) = "Error testing Report Group"

            Return Ret
        End Try
    End Function

#End If
#End Region
#End Region
#End Region
End Class
