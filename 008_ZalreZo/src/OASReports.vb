' Applies one named setting to a report object by converting a loosely typed value into the type
' of the matching ClassReport property and assigning it. The caller passes a parameter name, the
' raw value, the report by reference, and the configuration file version. The raw value is either
' text read from a configuration file or an already typed enum or number. The version only changes
' how TimeOfDay is read. Text labels for enumerated settings are mapped to enum members before the
' cast, so both display labels and stored names are accepted. A conversion failure is caught and,
' when error logging is on, logged, and the property keeps its previous value.
Imports BrilaRel
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Text.Json
Imports System.Xml
Imports OAS.TagProcessing
Imports OASEngineService.OASNotifications

Partial Class OASReports
    ''' <summary>
    ''' Sets parameter for a report
    ''' </summary>
    Private Shared Function SetReport_Parameter_Value(ParameterType As String, Value As Object, ByRef Report As ClassReport,
                                                      Version As Integer) As Boolean
        ' Two nested Try blocks: the inner one catches a failure while converting a single
        ' parameter and still returns IsDirty, while the outer one returns False with a
        ' differently prefixed log message for anything that escapes.
        Try
            ' IsDirty becomes True only in the Name case, when the incoming text differs from the
            ' current name; every other parameter, and an unknown ParameterType, yields False, so
            ' the result says nothing about whether other settings changed.
            Dim IsDirty As Boolean = False
            Try
                ' Each Case converts Value first and assigns second, so a conversion that throws
                ' jumps to the inner Catch before the assignment and the property keeps its old
                ' value.
                Select Case ParameterType
                    Case "Name"
                        ' The comparison runs before the assignment so the old name is still there
                        ' to compare; e.g. current name "Daily" and Value "Daily" leaves IsDirty
                        ' False, though the name is still reassigned.
                        If CStr(Value) <> Report.Name Then
                            IsDirty = True
                        End If
                        Report.Name = CStr(Value)
                    ' XMLFile and XMLReport are stored as given, with no check that the file or
                    ' report exists.
                    Case "XMLFile"
                        Report.XMLFile = CStr(Value)
                    Case "XMLReport"
                        Report.XMLReport = CStr(Value)
                    ' The three label cases translate user-facing labels; a label not listed
                    ' matches no Case and leaves OutputType unchanged without any error or log
                    ' entry, and classic labels map only to Classic_* members.
                    Case "OutputTypeClassic"
                        Dim s6 As String
                        ' ToString on a Nothing Value throws, which the inner Catch logs before
                        ' the method returns False.
                        s6 = Value.ToString
                        Select Case s6
                            Case "HTML Drilldown"
                                Report.OutputType = ClassReport.OutputTypes.Classic_HTML_Drilldown
                            Case "HTML Paged"
                                Report.OutputType = ClassReport.OutputTypes.Classic_HTML_Paged
                            Case "HTML Plain"
                                Report.OutputType = ClassReport.OutputTypes.Classic_HTML_Plain
                            Case "Microsoft Excel"
                                Report.OutputType = ClassReport.OutputTypes.Classic_Excel
                            Case "PDF with Embedded_x_Fonts"
                                Report.OutputType = ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts
                            Case "PDF with System Fonts"
                                Report.OutputType = ClassReport.OutputTypes.Classic_PDF_SystemFonts
                            Case "Printer"
                                Report.OutputType = ClassReport.OutputTypes.Classic_Printer
                            Case "Rich Text Format"
                                Report.OutputType = ClassReport.OutputTypes.Classic_RTF
                            Case "Tag Image File Format"
                                Report.OutputType = ClassReport.OutputTypes.Classic_TIF
                            Case "Text"
                                Report.OutputType = ClassReport.OutputTypes.Classic_Text
                        End Select
                    ' Section labels map to the non-classic members, so the same label "Microsoft
                    ' Excel" gives Excel here but Classic_Excel in the classic case; the
                    ' ParameterType chosen by the caller decides the family.
                    Case "OutputTypeSection"
                        Dim s6 As String
                        s6 = Value.ToString
                        Select Case s6
                            Case "HTML"
                                Report.OutputType = ClassReport.OutputTypes.HTML
                            Case "Microsoft Excel"
                                Report.OutputType = ClassReport.OutputTypes.Excel
                            Case "PDF"
                                Report.OutputType = ClassReport.OutputTypes.PDF
                            Case "Printer"
                                Report.OutputType = ClassReport.OutputTypes.Printer
                            Case "Rich Text Format"
                                Report.OutputType = ClassReport.OutputTypes.RTF
                            Case "Tag Image File Format"
                                Report.OutputType = ClassReport.OutputTypes.TIFF
                            Case "Text"
                                Report.OutputType = ClassReport.OutputTypes.Text
                        End Select
                    ' Page labels cover every section label plus Images, Word and XML.
                    Case "OutputTypePage"
                        Dim s6 As String
                        s6 = Value.ToString
                        Select Case s6
                            Case "HTML"
                                Report.OutputType = ClassReport.OutputTypes.HTML
                            Case "Images"
                                Report.OutputType = ClassReport.OutputTypes.Images
                            Case "Microsoft Excel"
                                Report.OutputType = ClassReport.OutputTypes.Excel
                            Case "PDF"
                                Report.OutputType = ClassReport.OutputTypes.PDF
                            Case "Printer"
                                Report.OutputType = ClassReport.OutputTypes.Printer
                            Case "Rich Text Format"
                                Report.OutputType = ClassReport.OutputTypes.RTF
                            Case "Tag Image File Format"
                                Report.OutputType = ClassReport.OutputTypes.TIFF
                            Case "Text"
                                Report.OutputType = ClassReport.OutputTypes.Text
                            Case "Word"
                                Report.OutputType = ClassReport.OutputTypes.Word
                            Case "XML"
                                Report.OutputType = ClassReport.OutputTypes.XML
                        End Select
                    ' OutputType takes either a stored enum name or an already typed value; only
                    ' strings are remapped, and anything else goes straight to the cast below.
                    Case "OutputType"
                        If Value.GetType Is GetType(String) Then
                            Dim s6 As String
                            s6 = Value.ToString
                            Select Case s6
                                ' "Excel" maps to the non-classic member, while "TIF" gives
                                ' Classic_TIF and "TIFF" gives TIFF, so the two spellings are not
                                ' interchangeable.
                                Case "Excel"
                                    Value = ClassReport.OutputTypes.Excel
                                Case "HTML_Drilldown"
                                    Value = ClassReport.OutputTypes.Classic_HTML_Drilldown
                                Case "HTML_Paged"
                                    Value = ClassReport.OutputTypes.Classic_HTML_Paged
                                Case "HTML_Plain"
                                    Value = ClassReport.OutputTypes.Classic_HTML_Plain
                                Case "PDF_EmbeddedFonts"
                                    Value = ClassReport.OutputTypes.Classic_PDF_EmbeddedFonts
                                Case "PDF_SystemFonts"
                                    Value = ClassReport.OutputTypes.Classic_PDF_SystemFonts
                                Case "PDF"
                                    Value = ClassReport.OutputTypes.PDF
                                Case "Printer"
                                    Value = ClassReport.OutputTypes.Printer
                                Case "RTF"
                                    Value = ClassReport.OutputTypes.RTF
                                Case "Text"
                                    Value = ClassReport.OutputTypes.Text
                                Case "TIF"
                                    Value = ClassReport.OutputTypes.Classic_TIF
                                Case "Word"
                                    Value = ClassReport.OutputTypes.Word
                                Case "HTML"
                                    Value = ClassReport.OutputTypes.HTML
                                Case "Images"
                                    Value = ClassReport.OutputTypes.Images
                                Case "XML"
                                    Value = ClassReport.OutputTypes.XML
                                Case "TIFF"
                                    Value = ClassReport.OutputTypes.TIFF
                            End Select
                        End If
                        ' A string that matched no Case reaches this cast unchanged; VB converts
                        ' text held in an Object to an enum by parsing it as a number, so "3"
                        ' becomes member 3, while non-numeric text throws, is logged, and leaves
                        ' OutputType as before.
                        Report.OutputType = CType(Value, ClassReport.OutputTypes)
                    Case "ImageType"
                        ' Same pattern as OutputType: known names are replaced by ImageTypes
                        ' members and anything else is cast as is, e.g. "PNG" becomes
                        ' ImageTypes.PNG while a boxed enum from an earlier save is cast directly.
                        If Value.GetType Is GetType(String) Then
                            Dim s6 As String
                            s6 = CStr(Value)
                            Select Case s6
                                Case "BMP"
                                    Value = ImageTypes.BMP
                                Case "EMF"
                                    Value = ImageTypes.EMF
                                Case "GIF"
                                    Value = ImageTypes.GIF
                                Case "JPEG"
                                    Value = ImageTypes.JPEG
                                Case "PNG"
                                    Value = ImageTypes.PNG
                                Case "TIFF"
                                    Value = ImageTypes.TIFF
                                Case "XML"
                                    Value = ImageTypes.XML
                            End Select
                        End If
                        Report.ImageType = CType(Value, ImageTypes)
                    Case "ExcelType"
                        ' Only "XLS" and "XLSX" are recognized as text; other strings follow the
                        ' numeric-cast rule and non-numeric text fails and is logged.
                        If Value.GetType Is GetType(String) Then
                            Dim s6 As String
                            s6 = CStr(Value)
                            Select Case s6
                                Case "XLS"
                                    Value = ClassReport.ExcelTypes.XLS
                                Case "XLSX"
                                    Value = ClassReport.ExcelTypes.XLSX
                            End Select
                        End If
                        Report.ExcelType = CType(Value, ClassReport.ExcelTypes)
                    Case "OutputPath"
                        Report.OutputPath = CStr(Value)
                    Case "AppendDateToFileName"
                        Report.AppendDateToFileName = CBool(Value)
                    Case "AppendHourToFileName"
                        Report.AppendHourToFileName = CBool(Value)
                    Case "AppendMinuteToFileName"
                        Report.AppendMinuteToFileName = CBool(Value)
                    Case "UseTagValueForOutputPath"
                        Report.UseTagValueForOutputPath = CBool(Value)
                    Case "TagForOutputPath"
                        Report.TagForOutputPath = CStr(Value)
                    Case "ExecutionType"
                        ' Both "EventTag" and the spaced label "Event Tag" map to the same member,
                        ' so values from either a stored file or a display list work.
                        If Value.GetType Is GetType(String) Then
                            Dim s6 As String
                            s6 = CStr(Value)
                            Select Case s6
                                Case "Continuous"
                                    Value = ClassReport.ExecutionTypes.Continuous
                                Case "Daily"
                                    Value = ClassReport.ExecutionTypes.Daily
                                Case "EventTag", "Event Tag"
                                    Value = ClassReport.ExecutionTypes.EventTag
                                Case "Hourly"
                                    Value = ClassReport.ExecutionTypes.Hourly
                                Case "Monthly"
                                    Value = ClassReport.ExecutionTypes.Monthly
                                Case "None"
                                    Value = ClassReport.ExecutionTypes.None
                                Case "Weekly"
                                    Value = ClassReport.ExecutionTypes.Weekly
                            End Select
                        End If
                        Report.ExecutionType = CType(Value, ClassReport.ExecutionTypes)
                    Case "ExecutionRate"
                        ' CInt rounds a fractional number to the nearest even integer, e.g. 2.5
                        ' gives 2 and 3.5 gives 4; non-numeric text throws and is logged, and no
                        ' range is checked here or in OffsetTime.
                        Report.ExecutionRate = CInt(Value)
                    Case "OffsetTime"
                        Report.OffsetTime = CInt(Value)
                    Case "TimeOfDay"
                        ' Version 2 and later store a full date-time whose date part is discarded,
                        ' e.g. "2000-01-01 06:30:00" gives a TimeOfDay of 06:30:00.
                        If Version >= 2 Then 'Version 2 of the configuation file
                            Report.TimeOfDay = CDate(Value).TimeOfDay
                        Else ' read a time span 
                            ' Older files store "H:M:S" text; parts missing from the end default
                            ' to zero and parts beyond the third are ignored.
                            If Value.GetType Is GetType(String) Then
                                Try
                                    ' e.g. "6:30" splits into {"6","30"}, giving Hour 6, Minute 30
                                    ' and Second 0, which builds a TimeSpan of 06:30:00.
                                    Dim s4 As String() = CStr(Value).Split(":", StringSplitOptions.None)
                                    Dim Hour As Integer = 0
                                    Dim Minute As Integer = 0
                                    Dim Second As Integer = 0
                                    If s4.GetLength(0) > 0 Then Hour = Convert.ToInt32(s4(0))
                                    If s4.GetLength(0) > 1 Then Minute = Convert.ToInt32(s4(1))
                                    If s4.GetLength(0) > 2 Then Second = Convert.ToInt32(s4(2))
                                    ' Components are added rather than range-checked, so "25:90"
                                    ' becomes 25 hours plus 90 minutes, i.e. 1 day 02:30:00,
                                    ' instead of being rejected.
                                    Dim TS As TimeSpan = TimeSpan.FromHours(Hour)
                                    TS = TS.Add(TimeSpan.FromMinutes(Minute))
                                    TS = TS.Add(TimeSpan.FromSeconds(Second))
                                    Value = TS
                                Catch ex As Exception
                                    Value = TimeSpan.FromHours(0)
                                End Try
                            End If
                            ' In an old-version file a non-string value must already be a boxed
                            ' TimeSpan; anything else makes DirectCast throw, which is logged and
                            ' leaves TimeOfDay unchanged.
                            Report.TimeOfDay = DirectCast(Value, TimeSpan)
                        End If
                    Case "DayOfWeek"
                        ' Only full English day names are mapped; an abbreviation such as "Mon"
                        ' stays a string and fails the numeric cast below.
                        If Value.GetType Is GetType(String) Then
                            Dim s6 As String
                            s6 = CStr(Value)
                            Select Case s6
                                Case "Monday"
                                    Value = DayOfWeekTypes.Monday
                                Case "Tuesday"
                                    Value = DayOfWeekTypes.Tuesday
                                Case "Wednesday"
                                    Value = DayOfWeekTypes.Wednesday
                                Case "Thursday"
                                    Value = DayOfWeekTypes.Thursday
                                Case "Friday"
                                    Value = DayOfWeekTypes.Friday
                                Case "Saturday"
                                    Value = DayOfWeekTypes.Saturday
                                Case "Sunday"
                                    Value = DayOfWeekTypes.Sunday
                            End Select
                        End If
                        Report.DayOfWeek = CType(Value, DayOfWeekTypes)
                    Case "DayOfMonth"
                        ' DayOfMonth is converted with CInt and not range-checked here, so values
                        ' such as 0 or 31 are stored as given.
                        Report.DayOfMonth = CInt(Value)
                    Case "TagForExecution"
                        Report.TagForExecution = CStr(Value)
                    Case "FilterType"
                        If Value.GetType Is GetType(String) Then
                            Dim s6 As String
                            s6 = CStr(Value)
                            Select Case s6
                                ' Both compact and spaced spellings are accepted, e.g.
                                ' "PreviousDay" and "Previous Day" both give PreviousDay; "Custom"
                                ' and "None" each have a single spelling.
                                Case "CurrentDay", "Current Day"
                                    Value = ClassReport.FilterTypes.CurrentDay
                                Case "CurrentHour", "Current Hour"
                                    Value = ClassReport.FilterTypes.CurrentHour
                                Case "CurrentMonth", "Current Month"
                                    Value = ClassReport.FilterTypes.CurrentMonth
                                Case "CurrentWeek", "Current Week"
                                    Value = ClassReport.FilterTypes.CurrentWeek
                                Case "CurrentYear", "Current Year"
                                    Value = ClassReport.FilterTypes.CurrentYear
                                Case "Custom"
                                    Value = ClassReport.FilterTypes.Custom
                                Case "None"
                                    Value = ClassReport.FilterTypes.None
                                Case "PreviousDay", "Previous Day"
                                    Value = ClassReport.FilterTypes.PreviousDay
                                Case "PreviousHour", "Previous Hour"
                                    Value = ClassReport.FilterTypes.PreviousHour
                                Case "PreviousMonth", "Previous Month"
                                    Value = ClassReport.FilterTypes.PreviousMonth
                                Case "PreviousYear", "Previous Year"
                                    Value = ClassReport.FilterTypes.PreviousYear
                            End Select
                        End If
                        Report.FilterType = CType(Value, ClassReport.FilterTypes)
                    Case "FilterField"
                        ' FilterField, FilterChar and CustomTime are stored after plain CStr or
                        ' CInt conversion with no cross-check against FilterType.
                        Report.FilterField = CStr(Value)
                    Case "CustomTime"
                        Report.CustomTime = CInt(Value)
                    Case "FilterChar"
                        Report.FilterChar = CStr(Value)
                    Case "EmailEnable"
                        ' Boolean settings use CBool, which accepts "True"/"False" text and
                        ' numeric values (non-zero is True); other text throws and is logged.
                        Report.EmailEnable = CBool(Value)
                    Case "EmailWithoutGeneratingReport"
                        Report.EmailWithoutGeneratingReport = CBool(Value)
                    Case "EmailFrom"
                        ' Address, subject and body strings are stored unchanged; no address
                        ' format or list syntax is checked.
                        Report.EmailFrom = CStr(Value)
                    Case "EmailTo"
                        Report.EmailTo = CStr(Value)
                    Case "UseTagValueForEMailToAddress"
                        Report.UseTagValueForEMailToAddress = CBool(Value)
                    Case "TagForEMailToAddress"
                        Report.TagForEMailToAddress = CStr(Value)
                    Case "EmailSubject"
                        Report.EmailSubject = CStr(Value)
                    Case "EmailSubjectAppendFileName"
                        Report.EmailSubjectAppendFileName = CBool(Value)
                    Case "EmailSubjectAppendDateTime"
                        Report.EmailSubjectAppendDateTime = CBool(Value)
                    Case "EmailSubjectAppendDateTimeFormat"
                        ' The date-time format strings are stored as text and are not tried
                        ' against a date here, so a bad pattern passes through.
                        Report.EmailSubjectAppendDateTimeFormat = CStr(Value)
                    Case "EmailBody"
                        Report.EmailBody = CStr(Value)
                    Case "EmailBodyAppendFileName"
                        Report.EmailBodyAppendFileName = CBool(Value)
                    Case "EmailBodyAppendDateTime"
                        Report.EmailBodyAppendDateTime = CBool(Value)
                    Case "EmailBodyAppendDateTimeFormat"
                        Report.EmailBodyAppendDateTimeFormat = CStr(Value)
                    Case "EmailMailEncoding"
                        Report.EmailMailEncoding = CBool(Value)
                    Case "EmailSmtpServer"
                        Report.EmailSmtpServer = CStr(Value)
                    Case "PrinterNameToUse"
                        Report.PrinterNameToUse = CStr(Value)
                    Case "EMailUseCredentials"
                        Report.EMailUseCredentials = CBool(Value)
                    Case "EMailOutgoingPortNumber"
                        ' The port number is converted with CInt and stored without a range check.
                        Report.EMailOutgoingPortNumber = CInt(Value)
                    Case "EMailUsername"
                        Report.EMailUsername = CStr(Value)
                    Case "EMailPassword"
                        Report.EMailPassword = CStr(Value)
                    Case "PrinterUseCustomSize"
                        Report.PrinterUseCustomSize = CBool(Value)
                    Case "PrinterCustomHeight"
                        ' CDbl parses text with the current culture, so whether "8.5" or "8,5" is
                        ' read as eight and a half depends on the machine settings.
                        Report.PrinterCustomHeight = CDbl(Value)
                    Case "PrinterCustomWidth"
                        Report.PrinterCustomWidth = CDbl(Value)
                    Case "QueryString"
                        ' The query string and its tag name are stored separately; which one is
                        ' used is decided elsewhere by the UseTagValueForQueryString and
                        ' OverrideWithQueryString flags.
                        Report.QueryString = CStr(Value)
                    Case "UseTagValueForQueryString"
                        Report.UseTagValueForQueryString = CBool(Value)
                    Case "TagForQueryString"
                        Report.TagForQueryString = CStr(Value)
                    Case "OverrideWithQueryString"
                        Report.OverrideWithQueryString = CBool(Value)
                    Case "UseTagValueForConfirmation"
                        Report.UseTagValueForConfirmation = CBool(Value)
                    Case "TagForConfirmation"
                        Report.TagForConfirmation = CStr(Value)
                    Case "UseTagValueForErrors"
                        Report.UseTagValueForErrors = CBool(Value)
                    Case "TagForErrors"
                        Report.TagForErrors = CStr(Value)
                    Case "EMailCCAddress"
                        Report.EMailCCAddress = CStr(Value)
                    Case "EMailSSL"
                        Report.EMailSSL = CBool(Value)
                    ' Each SSL/TLS flag is set on its own; nothing here keeps the flags consistent
                    ' with one another.
                    Case "EmailSSL3"
                        Report.EmailSSL3 = CBool(Value)
                    Case "EmailTLS"
                        Report.EmailTLS = CBool(Value)
                    Case "EmailTLS11"
                        Report.EmailTLS11 = CBool(Value)
                    Case "EmailTLS12"
                        Report.EmailTLS12 = CBool(Value)
                    Case "AlternateMailConnection"
                        Report.AlternateMailConnection = CBool(Value)
                    ' An unrecognized ParameterType is not logged and returns False, the same
                    ' result a successful assignment of any setting other than Name produces.
                    Case Else
                        Return False
                End Select
            Catch ex As Exception
                ' Logging happens only when OASLogs.m_LogErrors is set, otherwise the failure is
                ' silent; the message holds the parameter name and exception text but not the
                ' offending value.
                If OASLogs.m_LogErrors Then OASLogs.LogError("SetReport_Parameter_Value: ParameterType: " & ParameterType & "Exception: " & ex.Message)
            End Try
            ' Reached both after success and after a logged inner failure; in the Name case a
            ' failed comparison leaves IsDirty False.
            Return IsDirty
        Catch ex As Exception
            ' The outer handler uses its own prefix so its log entries can be told apart from
            ' per-parameter failures, and it always reports no change.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SetReport_Parameter_Value: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function
End Class
